using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace ODataProvider
{
	/// <summary>The events of the embedded HTTP server, as its listener takes them.</summary>
	internal interface IHttpEventListener
	{
		void OnConnectionOpened(string connectionId, int code, string description);
		void OnConnectionStateChanged(string connectionId, int state, bool[] accept);
		/// <summary>The bytes of a request (complete once the header block has ended).</summary>
		void HandleRequest(string connectionId, byte[] data, bool complete);
		void OnConnectionClosed(string connectionId, int code, string description);
		void OnMessageReceived(string connectionId, int code, string message);
		void OnStarted(string connectionId);
		void OnHeaderReceived(string name, string value);
		void OnResponseSent(string connectionId, byte[] data, string path, string method, string version, bool[] handled);
	}

	/// <summary>The base of the embedded HTTP server's listeners (it adds nothing to them).</summary>
	internal class HttpEventBase
	{
	}

	/// <summary>
	/// The embedded HTTP server (the OAuth callback listener's): listens on a host and port (0: a
	/// free port), over TLS when a certificate is set, reads each request's header block and hands
	/// it to the listener, which answers with the raw response text (I); f() serves what has arrived.
	/// </summary>
	internal sealed class HttpServer
	{
		private readonly IHttpEventListener events;
		private readonly Dictionary<string, Stream> connections = new Dictionary<string, Stream>();
		private readonly Dictionary<string, string> settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private TcpListener listener;
		private string host = "127.0.0.1";
		private int port;
		private int threads = 1;
		private int bufferSize = 65536;
		private bool wholeRequests;
		private X509Certificate2 certificate;
		private int nextId;

		public HttpServer(IHttpEventListener events) { this.events = events; }

		/// <summary>The number of connections served at once.</summary>
		public void W(int count) { threads = count; }

		/// <summary>The server certificate (type 7: a PFX blob with its password).</summary>
		public void W(int storeType, byte[] data, string password, string subject)
		{
			if (storeType != 7) throw new CompileException("HttpServer", "Unsupported certificate store type " + storeType + ".");
			certificate = new X509Certificate2(data, password);
		}

		/// <summary>The size of the read buffer.</summary>
		public void y(int size) { bufferSize = size; }

		/// <summary>Whether a request is handed on only once its header block is complete.</summary>
		public void I(bool value) { wholeRequests = value; }

		/// <summary>The host (name or address) to listen on.</summary>
		public void T(string value) { host = string.IsNullOrEmpty(value) ? "127.0.0.1" : value; }

		/// <summary>The port to listen on; once listening, the port taken.</summary>
		public void A(int value) { port = value; }
		public int B() { return listener != null ? ((IPEndPoint)listener.LocalEndpoint).Port : port; }

		/// <summary>The address listened on.</summary>
		public string k() { return listener != null ? ((IPEndPoint)listener.LocalEndpoint).Address.ToString() : host; }

		public bool C() { return listener != null; }

		/// <summary>Starts (or stops) listening.</summary>
		public void V(bool listening)
		{
			if (!listening) { A(); return; }
			if (listener != null) return;
			IPAddress address;
			if (!IPAddress.TryParse(host, out address)) address = host.Equals("localhost", StringComparison.OrdinalIgnoreCase) ? IPAddress.Loopback : Dns.GetHostAddresses(host)[0];
			listener = new TcpListener(address, port);
			listener.Start();
			events.OnStarted("");
		}

		/// <summary>Stops listening and closes the open connections.</summary>
		public void A()
		{
			if (listener == null) return;
			listener.Stop();
			listener = null;
			foreach (string id in new List<string>(connections.Keys)) Close(id);
		}

		/// <summary>A setting ("name=value" sets it; "name" gives its value).</summary>
		public string o(string setting)
		{
			int eq = setting.IndexOf('=');
			if (eq >= 0) { settings[setting.Substring(0, eq)] = setting.Substring(eq + 1); return ""; }
			string value;
			return settings.TryGetValue(setting, out value) ? value : "";
		}

		/// <summary>Serves the connections that have arrived (waits a moment when none has).</summary>
		public void f()
		{
			if (listener == null || !listener.Pending()) { Thread.Sleep(50); return; }
			TcpClient client = listener.AcceptTcpClient();
			string id = (++nextId).ToString();
			Stream stream = client.GetStream();
			if (certificate != null)
			{
				SslStream ssl = new SslStream(stream, false);
				ssl.AuthenticateAsServer(certificate);
				stream = ssl;
			}
			connections[id] = stream;
			events.OnConnectionOpened(id, 0, "");
			MemoryStream request = new MemoryStream();
			byte[] buffer = new byte[bufferSize];
			client.ReceiveTimeout = 30000;
			while (true)
			{
				int count = stream.Read(buffer, 0, buffer.Length);
				if (count <= 0) break;
				request.Write(buffer, 0, count);
				bool complete = Encoding.ASCII.GetString(request.ToArray()).Contains("\r\n\r\n");
				if (!wholeRequests) events.HandleRequest(id, Slice(buffer, count), complete);
				if (complete) break;
			}
			if (wholeRequests) events.HandleRequest(id, request.ToArray(), true);
			if (connections.ContainsKey(id)) Close(id);
		}

		private static byte[] Slice(byte[] buffer, int count)
		{
			byte[] data = new byte[count];
			Array.Copy(buffer, data, count);
			return data;
		}

		/// <summary>Sends the text to the connection and closes it.</summary>
		public void I(string connectionId, string text)
		{
			Stream stream;
			if (!connections.TryGetValue(connectionId, out stream)) return;
			byte[] data = Encoding.UTF8.GetBytes(text);
			stream.Write(data, 0, data.Length);
			stream.Flush();
			Close(connectionId);
		}

		private void Close(string id)
		{
			Stream stream = connections[id];
			connections.Remove(id);
			stream.Close();
			events.OnConnectionClosed(id, 0, "");
		}
	}

	/// <summary>
	/// Stands in for the decrypter of the embedded (hidden) certificate, whose class stays out in
	/// rsbwrap190_csharp4_x86.Crypto.cs: the certificate is not decoded, so it refuses.
	/// </summary>
	internal static class CryptoHelper2
	{
		public static byte[] Decrypt(string key, string data)
		{
			throw new CompileException("OAuthException", "The embedded certificate is not available; set the SSL certificate of the callback.");
		}
	}
}
