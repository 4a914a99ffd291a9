using System;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// A transport under SocketFacade: a plain TCP connection (TcpChannel) or an SSH channel
	/// (SshChannel).
	/// </summary>
	internal interface IConnection
	{
		void SetTarget(string host);
		void SetPort(int port);
		string Config(string property);
		void SetTimeoutMs(int timeout);
		void SetSslClientCert(int storeType, string store, string password, string subject);
		void LoadServerCertificate(string trustedCertsFile);
		void SetLogger(ILogger log);
		void SetConnectionName(string value);
		void SetDataSink(IDataSink sink);
		void Send(byte[] data);
		void SetSslStartMode(string mode);
		void SetFirewallHost(string firewallHost);
		void SetFirewallPort(int firewallPort);
		void SetFirewallUser(string firewallUser);
		void SetFirewallPassword(string firewallPassword);
		void SetFirewallType(int firewallType);
		bool IsConnected();
		void SetConnected(bool connect);
		void Flush();
		int GetTimeout();
		void StartSsl();
		int GetSentLength();
		void Initialize();
	}

	/// <summary>Receives the bytes that arrive on a transport.</summary>
	internal interface IDataSink
	{
		bool TrySendData(byte[] data, int offset, int count);
	}

	/// <summary>Receives whole data blocks from a transport in place of a data sink.</summary>
	internal interface IDataHandler
	{
		void N(byte[] data);
	}

	/// <summary>Events of a socket connection.</summary>
	internal interface IConnectionListener
	{
		void OnConnected(int statusCode, string description);
		void OnServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
		void OnDataIn(byte[] data, bool end);
		void OnConnectionStatus(string connectionEvent, int statusCode, string description);
		void OnDisconnected(int statusCode, string description);
		void OnError(int errorCode, string description);
		void OnReady();
		void OnSslStatus(string message);
	}

	/// <summary>
	/// The TCP client under TcpChannel: connects to the remote host and port (SetConnected(true)), directly
	/// or through a firewall (type 1 HTTP tunnel, 2 SOCKS4, 3 SOCKS5), sends
	/// (Send), hands every block it receives to the listener's OnDataIn from a reader thread, and
	/// switches the open connection to TLS when the SSL start mode is EXPLICIT (StartSsl), using the
	/// framework's SslStream. Settings: host, port, SSL start mode, timeout (seconds), Config "name=value"
	/// options, the server and client certificates, the firewall settings.
	/// </summary>
	internal sealed class SocketEngine : IDisposable
	{
		private readonly IConnectionListener listener;
		private string host;
		private int port;
		private string sslStartMode = "NONE";
		private int timeout = 30;
		private bool useIPv6;
		private string trustedCertFile;
		private string trustedCertEncoded;
		private X509Certificate2 clientCertificate;
		private string firewallHost;
		private int firewallPort;
		private string firewallUser;
		private string firewallPassword;
		private int firewallType;
		private bool enabled;
		private TcpClient client;
		private Stream stream;
		private Thread reader;
		private volatile bool connected;
		private volatile bool switching;
		private volatile bool readerIdle;
		private int lastReceived;
		private int lastSent;

		public SocketEngine(IConnectionListener listener)
		{
			this.listener = listener;
		}

		/// <summary>Sets "name=value" options; a bare name reads the option back.</summary>
		public string Config(string option)
		{
			int eq = option.IndexOf('=');
			string name = eq < 0 ? option : option.Substring(0, eq);
			string value = eq < 0 ? null : option.Substring(eq + 1);
			if (name.Equals("UseIPv6", StringComparison.OrdinalIgnoreCase))
			{
				if (value != null) useIPv6 = SecurityHelpers.ParseBool(value, false);
				return useIPv6 ? "true" : "false";
			}
			if (name.Equals("SSLServerCACerts", StringComparison.OrdinalIgnoreCase))
			{
				if (value != null && trustedCertEncoded == null) trustedCertEncoded = value;
				return trustedCertEncoded;
			}
			return value ?? "";
		}

		public void SetEnabled(bool value) { enabled = value; }
		public void SetHost(string value) { host = value; }
		public void SetPort(int value) { port = value; }
		public void SetSslStartMode(string mode) { sslStartMode = mode ?? "NONE"; }
		public void SetTimeout(int seconds) { timeout = seconds; }
		public int GetTimeout() { return timeout; }

		/// <summary>Server certificate from a file.</summary>
		public void LoadServerCertFile(string file)
		{
			if (!File.Exists(file)) throw new FileNotFoundException(file);
			trustedCertFile = file;
		}

		/// <summary>Server certificate from its encoded form.</summary>
		public void SetServerCert(int storeType, string encoded, string password, string subject)
		{
			trustedCertEncoded = encoded;
		}

		/// <summary>Client certificate: store type, store (file), password, subject.</summary>
		public void SetClientCert(int storeType, string store, string password, string subject)
		{
			clientCertificate = File.Exists(store) ? new X509Certificate2(store, password) : null;
		}

		/// <summary>Lets pending events run; received data is already handed on by the reader thread.</summary>
		public void Poll() { Thread.Sleep(0); }

		public void SetFirewallHost(string value) { firewallHost = value; }
		public void SetFirewallPort(int value) { firewallPort = value; }
		public void SetFirewallUser(string value) { firewallUser = value; }
		public void SetFirewallPassword(string value) { firewallPassword = value; }
		public void SetFirewallType(int value) { firewallType = value; }
		public string GetHost() { return host; }

		public bool IsConnected() { return connected; }
		public int GetSentLength() { return lastSent; }
		public int GetReceivedLength() { return lastReceived; }

		/// <summary>Connects (true) or disconnects (false).</summary>
		public void SetConnected(bool connect)
		{
			if (connect && !connected) Open();
			else if (!connect && connected) Close(0, "Disconnected");
		}

		/// <summary>Drops what the reader holds; no stale bytes are queued here.</summary>
		public void Flush() { }

		public void Send(byte[] data) { Send(data, 0, data.Length); }

		public void Send(byte[] data, int offset, int length)
		{
			if (!connected) throw new IOException(LocalizedMessages.FormatMessage("The connection has been closed.", new object[0]));
			stream.Write(data, offset, length);
			stream.Flush();
			lastSent = length;
		}

		private void Open()
		{
			bool viaFirewall = !string.IsNullOrEmpty(firewallHost) && firewallType != 0;
			client = new TcpClient(useIPv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork);
			IAsyncResult pending = viaFirewall ? client.BeginConnect(firewallHost, FirewallPort(), null, null) : client.BeginConnect(host, port, null, null);
			if (!pending.AsyncWaitHandle.WaitOne(timeout > 0 ? timeout * 1000 : Timeout.Infinite))
			{
				client.Close();
				throw new IOException(LocalizedMessages.FormatMessage("The operation timed out.", new object[0]));
			}
			client.EndConnect(pending);
			client.NoDelay = true;
			stream = client.GetStream();
			if (viaFirewall)
			{
				client.ReceiveTimeout = timeout > 0 ? timeout * 1000 : 0;
				if (firewallType == 1) ConnectHttpTunnel();
				else if (firewallType == 2) ConnectSocks4();
				else ConnectSocks5();
				client.ReceiveTimeout = 0;
			}
			connected = true;
			listener.OnConnected(0, "OK");
			reader = new Thread(ReadLoop);
			reader.IsBackground = true;
			reader.Start();
		}

		/// <summary>The firewall port, or the usual port of its type (80 for a tunnel, 1080 for SOCKS).</summary>
		private int FirewallPort()
		{
			return firewallPort > 0 ? firewallPort : (firewallType == 1 ? 80 : 1080);
		}

		private void ReadFully(byte[] buffer, int count)
		{
			int read = 0;
			while (read < count)
			{
				int n = stream.Read(buffer, read, count - read);
				if (n <= 0) throw new IOException("The firewall closed the connection.");
				read += n;
			}
		}

		/// <summary>HTTP CONNECT through a tunnelling proxy, with Basic credentials when a firewall user is set.</summary>
		private void ConnectHttpTunnel()
		{
			string target = (host.IndexOf(':') >= 0 ? "[" + host + "]" : host) + ":" + port;
			System.Text.StringBuilder request = new System.Text.StringBuilder();
			request.Append("CONNECT ").Append(target).Append(" HTTP/1.1\r\nHost: ").Append(target).Append("\r\n");
			if (!string.IsNullOrEmpty(firewallUser))
			{
				string credentials = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(firewallUser + ":" + firewallPassword));
				request.Append("Proxy-Authorization: Basic ").Append(credentials).Append("\r\n");
			}
			request.Append("\r\n");
			byte[] bytes = System.Text.Encoding.ASCII.GetBytes(request.ToString());
			stream.Write(bytes, 0, bytes.Length);
			// Reads the reply header up to the blank line; only a 2xx status opens the tunnel.
			System.Text.StringBuilder reply = new System.Text.StringBuilder();
			byte[] one = new byte[1];
			while (!reply.ToString().EndsWith("\r\n\r\n"))
			{
				ReadFully(one, 1);
				reply.Append((char)one[0]);
			}
			string status = reply.ToString().Split('\n')[0].Trim();
			string[] parts = status.Split(' ');
			if (parts.Length < 2 || !parts[1].StartsWith("2"))
			{
				throw new IOException("The firewall refused the tunnel: " + status);
			}
		}

		/// <summary>SOCKS4a CONNECT: the host name is sent for the proxy to resolve.</summary>
		private void ConnectSocks4()
		{
			System.IO.MemoryStream request = new System.IO.MemoryStream();
			request.WriteByte(4);
			request.WriteByte(1);
			request.WriteByte((byte)(port >> 8));
			request.WriteByte((byte)port);
			request.Write(new byte[] { 0, 0, 0, 1 }, 0, 4);
			byte[] user = System.Text.Encoding.ASCII.GetBytes(firewallUser ?? "");
			request.Write(user, 0, user.Length);
			request.WriteByte(0);
			byte[] name = System.Text.Encoding.ASCII.GetBytes(host);
			request.Write(name, 0, name.Length);
			request.WriteByte(0);
			byte[] bytes = request.ToArray();
			stream.Write(bytes, 0, bytes.Length);
			byte[] reply = new byte[8];
			ReadFully(reply, 8);
			if (reply[1] != 90)
			{
				throw new IOException("The SOCKS4 firewall refused the connection (code " + reply[1] + ").");
			}
		}

		/// <summary>SOCKS5 CONNECT by host name, without authentication or with user name and password.</summary>
		private void ConnectSocks5()
		{
			bool withPassword = !string.IsNullOrEmpty(firewallUser);
			byte[] greeting = withPassword ? new byte[] { 5, 2, 0, 2 } : new byte[] { 5, 1, 0 };
			stream.Write(greeting, 0, greeting.Length);
			byte[] choice = new byte[2];
			ReadFully(choice, 2);
			if (choice[1] == 2 && withPassword)
			{
				byte[] user = System.Text.Encoding.UTF8.GetBytes(firewallUser);
				byte[] password = System.Text.Encoding.UTF8.GetBytes(firewallPassword ?? "");
				byte[] auth = new byte[3 + user.Length + password.Length];
				auth[0] = 1;
				auth[1] = (byte)user.Length;
				Array.Copy(user, 0, auth, 2, user.Length);
				auth[2 + user.Length] = (byte)password.Length;
				Array.Copy(password, 0, auth, 3 + user.Length, password.Length);
				stream.Write(auth, 0, auth.Length);
				byte[] status = new byte[2];
				ReadFully(status, 2);
				if (status[1] != 0) throw new IOException("The SOCKS5 firewall refused the user name or password.");
			}
			else if (choice[1] != 0)
			{
				throw new IOException("The SOCKS5 firewall offers no usable authentication method.");
			}
			byte[] name = System.Text.Encoding.ASCII.GetBytes(host);
			byte[] request = new byte[7 + name.Length];
			request[0] = 5;
			request[1] = 1;
			request[3] = 3;
			request[4] = (byte)name.Length;
			Array.Copy(name, 0, request, 5, name.Length);
			request[5 + name.Length] = (byte)(port >> 8);
			request[6 + name.Length] = (byte)port;
			stream.Write(request, 0, request.Length);
			byte[] head = new byte[4];
			ReadFully(head, 4);
			if (head[1] != 0) throw new IOException("The SOCKS5 firewall refused the connection (code " + head[1] + ").");
			int rest = head[3] == 1 ? 4 : head[3] == 4 ? 16 : -1;
			if (rest < 0)
			{
				byte[] length = new byte[1];
				ReadFully(length, 1);
				rest = length[0];
			}
			ReadFully(new byte[rest + 2], rest + 2);
		}

		/// <summary>Starts TLS on the open connection (SSL start mode EXPLICIT).</summary>
		public void StartSsl()
		{
			if (!connected) return;
			if (!"EXPLICIT".Equals(sslStartMode, StringComparison.OrdinalIgnoreCase))
			{
				Close(0, "Disconnected");
				return;
			}
			switching = true;
			while (!readerIdle && connected) Thread.Sleep(1);
			SslStream ssl = new SslStream(stream, true, ValidateServer);
			X509CertificateCollection certificates = new X509CertificateCollection();
			if (clientCertificate != null) certificates.Add(clientCertificate);
			ssl.AuthenticateAsClient(host, certificates, System.Security.Authentication.SslProtocols.Tls12, false);
			stream = ssl;
			listener.OnSslStatus("TLS " + ssl.SslProtocol + " " + ssl.CipherAlgorithm);
			switching = false;
		}

		private bool ValidateServer(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors)
		{
			bool[] accept = new bool[] { errors == SslPolicyErrors.None };
			byte[] encoded = certificate == null ? null : certificate.GetRawCertData();
			listener.OnServerAuthentication(encoded, certificate == null ? null : certificate.Subject, certificate == null ? null : certificate.Issuer, errors.ToString(), accept);
			return accept[0];
		}

		private void ReadLoop()
		{
			byte[] buffer = new byte[40960];
			try
			{
				while (connected)
				{
					if (switching || !(stream is SslStream))
					{
						// Before TLS the socket is polled, so that x can take the stream over between reads.
						if (switching)
						{
							readerIdle = true;
							Thread.Sleep(1);
							continue;
						}
						readerIdle = false;
						if (!client.Client.Poll(20000, SelectMode.SelectRead))
						{
							readerIdle = true;
							continue;
						}
						if (switching) { readerIdle = true; continue; }
					}
					int count = stream.Read(buffer, 0, buffer.Length);
					if (count <= 0)
					{
						break;
					}
					byte[] data = new byte[count];
					Array.Copy(buffer, 0, data, 0, count);
					lastReceived = count;
					listener.OnDataIn(data, false);
				}
			}
			catch (Exception ex)
			{
				if (connected) listener.OnError(1, ex.Message);
			}
			if (connected) Close(0, "Connection closed by the server.");
		}

		private void Close(int code, string description)
		{
			connected = false;
			try { if (stream != null) stream.Close(); } catch (Exception) { }
			try { if (client != null) client.Close(); } catch (Exception) { }
			listener.OnDisconnected(code, description);
		}

		public void Dispose()
		{
			if (connected) Close(0, "Disposed");
		}
	}
}
