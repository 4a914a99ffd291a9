/*
 * Runs authenticated HTTP GET requests, either turning the response into reader rows or returning
 * the raw body bytes. Both paths start in CreateHandler, which requires an OAuth access token or
 * UseSSO and sets a Bearer value when a token is given. In Run the object listens to its own
 * request. OnHeader passes the content type to the reader, and OnData passes body chunks to a
 * decoder built with this object as its text sink; OnCharacters then feeds the text to the
 * XmlItemReader. Exceptions raised in OnData are kept in error and rethrown only after the request
 * ends.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider{
	internal class HttpRequestExecutor : ConnectionCommandBase, IHeaderSink, IBodySink, ITextSink {
		private Exception error = null;
		private TextDecoder decoder = null;
		private XmlItemReader reader;
		private ByteBuffer buffer = new ByteBuffer();
		private CommandArguments context;
		private HttpRequestHandler handler;

		public void Run(CommandArguments a)
		{
			// CreateHandler must run before CreateReader, because CreateReader reads
			// repeatElementXPath from the context that CreateHandler stores.
			CreateHandler(a, a.GetVariable("url"));
			CreateReader(a);
			handler.SetListener(this);
			try
			{
				handler.ExecuteGet();
			}
			finally
			{
				// The handler is reset even when the request throws.
				handler.Reset();
			}

			// Errors caught in OnData are raised here as a CompileException once the request has
			// finished, and FinishRow is then skipped.
			bool flag = error != null;
			if (flag)
			{
				throw new CompileException("ExecuteRequest", StringHelper.GetMessage(error));
			}

			reader.FinishRow();
		}

		public byte[] ExecuteRawRequest(CommandArguments a, string b, string d)
		{
			CreateHandler(a, b);
			return new HttpExecutor().h(this.handler, d);
		}

		private void CreateHandler(CommandArguments a, string b)
		{
			string text = a.GetVariable("OAuthAccessToken");
			// A non-empty OAuthAccessToken or UseSSO set to true lets the request proceed; with
			// neither, a CompileException 500 is thrown, and with SSO alone no Bearer value is
			// set.
			bool flag = !StringHelper.IsNullOrEmpty(text) || StringHelper.ToBool(a.GetVariable("UseSSO"), false);
			if (flag)
			{
				this.context = a;
				this.decoder = new TextDecoder("UTF8", (ITextSink)this);
				HttpRequest cz = new HttpRequest(this.context.GetVariables());
				flag = !StringHelper.IsNullOrEmpty(text);
				if (flag)
				{
					cz.lR("Bearer " + text);
				}

				cz.iO(b);
				this.handler = new HttpRequestHandler(cz);
				return;
			}

			throw new CompileException("500", "Access token is required.");
		}

		private void CreateReader(CommandArguments a)
		{
			this.reader = new XmlItemReader(a);
			this.reader.SetCacheContent(true);
			this.reader.SetRootPath(new NameValueStore(), this.context.GetVariable("repeatElementXPath"), true);
		}

		public string GetDescriptor()
		{
			return null;
		}

		public void OnCharacters(char[] a, int b, int d)
		{
			this.reader.FeedChars(a, b, d);
		}

		public void OnStatus(int a, string b)
		{
		}

		public void OnInfo(string a, int b, string d)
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
			// The Content-Type header, matched without regard to case, is handed to the reader as
			// its expected root.
			bool flag = StringHelper.EqualsIgnoreCase(a, "content-type");
			if (flag)
			{
				this.reader.SetExpectedRoot(b);
			}
		}

		public void OnAuthentication(int a, string b, string d)
		{
		}

		public void OnRedirect(string a, bool[] b)
		{
		}

		public void OnCookie(string a, string b, string d, string e, string i, bool j)
		{
		}

		public void OnResponseStored(byte[] a, string b, string d, string e, bool[] i)
		{
		}

		public void OnLogLine(string a)
		{
		}

		public void OnRequestStage(int a)
		{
		}

		public void OnResponseStatus(string a, int b, string d)
		{
		}

		/// <summary>
		/// Only chunks whose first argument is 1 are handled. The buffer takes a chunk only while
		/// its b value is under 2048, and the decoder gets every chunk. An exception is stored
		/// rather than thrown so that Run can raise it after the request.
		/// </summary>
		public void OnData(int a, long b, int d, byte[] e)
		{
			bool flag = a == 1;
			if (flag)
			{
				try
				{
					bool flag2 = this.buffer.b() < 2048;
					if (flag2)
					{
						this.buffer.b(e);
					}

					this.decoder.s(e, 0, e.Length);
				}
				catch (Exception ex)
				{
					this.error = ex;
				}
			}
		}
	}
}
