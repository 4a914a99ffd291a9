/*
 * Sends one HTTP request with a string body and registers itself as the listener for the handler's
 * callbacks. When autocharset is set, OnData feeds response chunks that arrive with a 200 status
 * into a BatchWriter. A CompileException raised there is held and rethrown as ClientException only
 * after the request has finished and mFilter.e() has run. The other callbacks do nothing.
 */
using System;

namespace ODataProvider
{
	internal class JsonRequestSender : ConnectionCommandBase, ScriptSource, IHeaderSink, IBodySink
	{
		protected internal HttpRequestHandler Sender;
		private BatchWriter mFilter;
		private System.Exception error = null;

		public void SendRequest(CommandArguments sm, string postdata, string method, string url, IRequestEvents transformer, bool autocharset, bool grabcookie)
		{
			HttpRequest sc = new HttpRequest(sm.GetVariables());
			sc.ly(grabcookie);
			sc.lJ("application/json");
			sc.iO(url);

			// A new handler is made per call and kept in Sender so that subclasses can read it
			// afterwards, as SessionLoginHandler does for cookies.
			this.Sender = new HttpRequestHandler(sc);
			this.Sender.SetRequestBody(postdata);
			this.Sender.SetListener(this);

			if (autocharset)
			{
				this.mFilter = new BatchWriter(sm);
				this.mFilter.b(true);
				this.mFilter.K(BatchWriter.X);
				this.mFilter.Y(false);
				this.mFilter.mG(false);
				if (transformer != null)
					this.mFilter.Z(transformer);
				this.mFilter.s(new NameValueStore(), "/json", true);
			}

			try
			{
				this.Sender.ExecuteMethod(method);
			}
			finally
			{
				// Reset runs even when ExecuteMethod throws; in that case the exception propagates
				// and the steps below are skipped.
				this.Sender.Reset();
			}

			if (this.mFilter != null)
				this.mFilter.e();

			if (error != null)
				throw new ClientException(error);
		}

		public void Execute(CommandArguments sm)
		{
			// The postdata, requesttype and url variables become the body, HTTP method and
			// address, with autocharset on and cookie grabbing off.
			this.SendRequest(sm, sm.GetVariable("postdata"), sm.GetVariable("requesttype"), sm.GetVariable("url"), null, true, false);
		}

		public void OnStatus(int a, string b)
		{

		}

		public void OnInfo(string a, int b, string c)
		{

		}

		public void OnWarning(int a, string b)
		{

		}

		public void OnCompleted(int a)
		{

		}

		public void OnErrorMessage(int a, string b)
		{

		}

		public void OnHeader(string a, string b)
		{

		}

		public void OnAuthentication(int a, string b, string c)
		{

		}

		public void OnRedirect(string a, bool[] b)
		{

		}

		public void OnCookie(string a, string b, string c, string d, string e, bool i)
		{

		}

		public void OnResponseStored(byte[] buf, string s1, string s2, string s, bool[] r)
		{

		}

		public void OnLogLine(string a)
		{

		}

		public void OnRequestStage(int a)
		{

		}

		public void OnResponseStatus(string a, int b, string c)
		{

		}

		protected internal ByteBuffer Buffer = new ByteBuffer();

		public void OnData(int a, long b, int c, byte[] d)
		{

			// Once error is set, later chunks are ignored; without a BatchWriter, as when
			// autocharset is false, incoming data is never examined.
			if ((mFilter != null) && (error == null) && (a == 1))
			{
				if (Sender.GetStatusCode() == 200)
				{
					try
					{
						Buffer.b(d);

						this.mFilter.G(Buffer.W());

					}
					catch (CompileException compileException)
					{
						error = compileException;
					}
				}
			}

		}

		public void OnResponseHeaders(BuilderState pLg)
		{
		}

		public string GetResponseBody()
		{
			return "";
		}
	}
}
