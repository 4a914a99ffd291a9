using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Exchange.Tests {
	/// <summary>
	/// An HTTP endpoint on a free port of 127.0.0.1 for the tests: it takes each request on a thread
	/// of its own and hands it to the subclass, which answers it.
	/// </summary>
	internal abstract class LocalServer : IDisposable {
		private readonly HttpListener listener = new HttpListener();
		/// <summary>The root the endpoint listens on (http://127.0.0.1:port/).</summary>
		protected readonly string Root;

		protected LocalServer() {
			TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
			probe.Start();
			int port = ((IPEndPoint)probe.LocalEndpoint).Port;
			probe.Stop();
			Root = "http://127.0.0.1:" + port + "/";
			listener.Prefixes.Add(Root);
			listener.Start();
			new Thread(Serve) { IsBackground = true }.Start();
		}

		protected abstract void Answer(HttpListenerContext context);

		/// <summary>Sends the text as the response, with its content type.</summary>
		protected static void Reply(HttpListenerContext context, string contentType, string text) {
			byte[] body = Encoding.UTF8.GetBytes(text);
			context.Response.ContentType = contentType;
			context.Response.ContentLength64 = body.Length;
			context.Response.OutputStream.Write(body, 0, body.Length);
			context.Response.Close();
		}

		private void Serve() {
			while (listener.IsListening) {
				HttpListenerContext context;
				try {
					context = listener.GetContext();
				} catch (Exception) {
					return;
				}
				Answer(context);
			}
		}

		public void Dispose() {
			listener.Close();
		}
	}
}
