using System;
using System.IO;
using System.Net;
using System.Text;

namespace Exchange.Tests {
	/// <summary>
	/// A local EWS endpoint on 127.0.0.1 for the tests: it keeps each SOAP request it gets and
	/// answers with the text the test gives.
	/// </summary>
	internal sealed class LocalEws : LocalServer {
		private readonly Func<string, string> answer;
		public readonly string Url;
		public string LastRequest = "";

		public LocalEws(Func<string, string> answer) {
			this.answer = answer;
			Url = Root + "EWS/Exchange.asmx";
		}

		protected override void Answer(HttpListenerContext context) {
			string body;
			using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8)) {
				body = reader.ReadToEnd();
			}
			LastRequest = body;
			Reply(context, "text/xml; charset=utf-8", answer(body));
		}
	}
}
