using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Exchange.Tests {
	/// <summary>
	/// A local Graph endpoint on 127.0.0.1 for the tests: it keeps each request line (method and
	/// URL below the root) and answers with the content type, body and (when given) status the test gives for it.
	/// </summary>
	internal sealed class LocalGraph : IDisposable {
		private readonly HttpListener listener = new HttpListener();
		private readonly Thread thread;
		private readonly Func<string, string[]> answer;
		public readonly string Url;
		public readonly List<string> Requests = new List<string>();
		/// <summary>The body of each request, when the test keeps them.</summary>
		public List<string> Bodies = null;

		public LocalGraph(Func<string, string[]> answer) {
			this.answer = answer;
			TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
			probe.Start();
			int port = ((IPEndPoint)probe.LocalEndpoint).Port;
			probe.Stop();
			Url = "http://127.0.0.1:" + port + "/v1.0/";
			listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
			listener.Start();
			thread = new Thread(Serve) { IsBackground = true };
			thread.Start();
		}

		private void Serve() {
			while (listener.IsListening) {
				HttpListenerContext context;
				try {
					context = listener.GetContext();
				} catch (Exception) {
					return;
				}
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
				byte[] body = Encoding.UTF8.GetBytes(reply[1]);
				context.Response.ContentType = reply[0];
				if (reply.Length > 2) {
					context.Response.StatusCode = int.Parse(reply[2]);
				}
				context.Response.ContentLength64 = body.Length;
				context.Response.OutputStream.Write(body, 0, body.Length);
				context.Response.Close();
			}
		}

		public void Dispose() {
			listener.Close();
		}
	}
}
