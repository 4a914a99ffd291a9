using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Exchange.Tests {
	/// <summary>
	/// A local EWS endpoint on 127.0.0.1 for the tests: it keeps each SOAP request it gets and
	/// answers with the text the test gives.
	/// </summary>
	internal sealed class LocalEws : IDisposable {
		private readonly HttpListener listener = new HttpListener();
		private readonly Thread thread;
		private readonly Func<string, string> answer;
		public readonly string Url;
		public string LastRequest = "";

		public LocalEws(Func<string, string> answer) {
			this.answer = answer;
			TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
			probe.Start();
			int port = ((IPEndPoint)probe.LocalEndpoint).Port;
			probe.Stop();
			Url = "http://127.0.0.1:" + port + "/EWS/Exchange.asmx";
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
				}
				catch (Exception) {
					return;
				}
				string body;
				using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8)) {
					body = reader.ReadToEnd();
				}
				LastRequest = body;
				byte[] reply = Encoding.UTF8.GetBytes(answer(body));
				context.Response.ContentType = "text/xml; charset=utf-8";
				context.Response.ContentLength64 = reply.Length;
				context.Response.OutputStream.Write(reply, 0, reply.Length);
				context.Response.Close();
			}
		}

		public void Dispose() {
			listener.Close();
		}
	}
}
