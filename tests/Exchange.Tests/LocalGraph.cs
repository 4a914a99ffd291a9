using System;
using System.Collections.Generic;
using System.Net;
using System.Text;

namespace Exchange.Tests {
	/// <summary>
	/// A local Graph endpoint on 127.0.0.1 for the tests: it keeps each request line (method and
	/// URL below the root) and answers with the content type, body and (when given) status the test gives for it.
	/// </summary>
	internal sealed class LocalGraph : LocalServer {
		private readonly Func<string, string[]> answer;
		public readonly string Url;
		public readonly List<string> Requests = new List<string>();
		/// <summary>The body of each request, when the test keeps them.</summary>
		public List<string> Bodies = null;

		public LocalGraph(Func<string, string[]> answer) {
			this.answer = answer;
			Url = Root + "v1.0/";
		}

		protected override void Answer(HttpListenerContext context) {
			string request = context.Request.HttpMethod + " " + Uri.UnescapeDataString(context.Request.Url.PathAndQuery.Substring("/v1.0/".Length));
			lock (Requests) {
				Requests.Add(request);
				if (Bodies != null) {
					using (System.IO.StreamReader reader = new System.IO.StreamReader(context.Request.InputStream, Encoding.UTF8)) {
						Bodies.Add(reader.ReadToEnd());
					}
				}
			}
			string[] reply = answer(request);
			if (reply.Length > 2) {
				context.Response.StatusCode = int.Parse(reply[2]);
			}
			Reply(context, reply[0], reply[1]);
		}
	}
}
