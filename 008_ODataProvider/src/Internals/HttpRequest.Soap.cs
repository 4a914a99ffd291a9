using System;
using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>
	/// A request used as a whole SOAP client (the term store lookup, GetTermSetsActivity): its URL,
	/// cookies and content type set, the body POSTed through the HTTP layer (HttpRequestHandler),
	/// the answer kept; a failed answer is thrown when the request is closed.
	/// </summary>
	internal partial class HttpRequest
	{
		private string soapResponse;
		private Exception failure;

		/// <summary>A request with the operation's inputs as its settings.</summary>
		public HttpRequest(CommandArguments args) : this(args.GetVariables()) { }

		public void setUrl(string value) { this.iO(value); }

		public void setContentType(string value) { this.lJ(value); }

		/// <summary>The cookies sent (name to value).</summary>
		public void setCookies(NameValueStore values)
		{
			List<string> pairs = new List<string>();
			foreach (KeyValuePair<string, object> cookie in values) pairs.Add(cookie.Key + "=" + cookie.Value);
			this.ly(string.Join("; ", pairs.ToArray()));
		}

		/// <summary>POSTs the body; the answer (also a failed one's) is kept, the failure thrown by close.</summary>
		public void invoke(string body)
		{
			HttpRequestHandler handler = new HttpRequestHandler(this);
			this.failure = null;
			try
			{
				handler.SetRequestBody(body);
				handler.ExecuteMethod("POST");
			}
			catch (Exception e)
			{
				this.failure = e;
			}
			this.soapResponse = handler.GetResponseText();
		}

		/// <summary>Ends the request: throws the failure of the last invoke, if any.</summary>
		public void close()
		{
			if (this.failure != null) throw this.failure;
		}

		/// <summary>The text of the last answer.</summary>
		public string getSoapResponse() { return this.soapResponse; }
	}
}
