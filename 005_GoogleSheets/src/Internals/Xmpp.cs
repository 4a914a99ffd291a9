using System;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Text;
using Org.BouncyCastle.Utilities.Zlib;

namespace GoogleSheets {
	/// <summary>Text to bytes and back in the stream's encodings (the XMPP client's Codec).</summary>
	internal sealed class CharsetCodec {
		private Encoding input = Encoding.UTF8;
		private Encoding output = Encoding.UTF8;
		public void SetInputEncoding(string name) { input = Encoding.GetEncoding(name); }
		public void SetOutputEncoding(string name) { output = Encoding.GetEncoding(name); }
		public string GetString(byte[] data) { return input.GetString(data); }
		public byte[] GetBytes(string text) { return output.GetBytes(text); }
		/// <summary>The component base's names (ApiClientBase.U): u sets both encodings, p the input's, q the output's; E gives the input encoding, g the output's name.</summary>
		public void u(string name) { SetInputEncoding(name); SetOutputEncoding(name); }
		public void p(string name) { SetInputEncoding(name); }
		public void q(string name) { SetOutputEncoding(name); }
		public Encoding E() { return input; }
		public string g() { return output.WebName; }
		/// <summary>The Drive client's names: X the bytes of text, F the text of bytes.</summary>
		public byte[] X(string text) { return GetBytes(text ?? ""); }
		public string F(byte[] data) { return input.GetString(data); }
		public string F(byte[] data, int offset, int count) { return input.GetString(data, offset, count); }
	}

	/// <summary>A configuration setting given as name=value (or asked for by name): IsName, IsGet and the value read as text, flag or number.</summary>
	internal sealed class RequestArguments {
		private readonly string name;
		private readonly string value;
		private readonly bool get;
		private readonly int index = -1;
		public RequestArguments(string setting) {
			int eq = setting.IndexOf('=');
			get = eq < 0;
			name = (get ? setting : setting.Substring(0, eq)).Trim();
			value = get ? null : setting.Substring(eq + 1).Trim().Trim('"');
			int open = name.IndexOf('[');
			if (open > 0 && name.EndsWith("]")) {
				int.TryParse(name.Substring(open + 1, name.Length - open - 2), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out index);
				name = name.Substring(0, open);
			}
		}
		/// <summary>The index a setting's name gives (Name[2]), -1 when none.</summary>
		public int K() { return index; }
		public bool IsName(string other) { return string.Equals(name, other, StringComparison.OrdinalIgnoreCase); }
		public bool IsGet() { return get; }
		public string GetName() { return name; }
		public string GetString() { return value ?? ""; }
		public bool GetBool() { return BoolParser.IsTrue(value); }
		public int GetInt() { return ErrorContext.ToInt(value, 0); }
		/// <summary>The crypto component's names: p IsName, O IsGet, I the text, L the flag, C the number, F the long number.</summary>
		public bool p(string other) { return IsName(other); }
		public bool O() { return IsGet(); }
		public string I() { return GetString(); }
		public string q() { return GetString(); }
		public bool L() { return GetBool(); }
		public int C() { return GetInt(); }
		public long F() { long number; return long.TryParse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out number) ? number : 0L; }
	}

	/// <summary>
	/// The owner of an XMPP client, told of what happens on the connection (connected, messages,
	/// presence, the roster, file transfers, errors, the log). Each event does nothing unless a
	/// subclass takes it.
	/// </summary>
	internal class XmppEventSink {
		public virtual void FireConnected() { }
		public virtual void FireDisconnected(int code, string description) { }
		public virtual void FireStatusChanged(int code, string description) { }
		public virtual void FireProgress(string name, int percent, string text) { }
		public virtual void FireError(int code, string description) { }
		public virtual void FireLog(int level, string message) { }
		public virtual void FireBuddyUpdate(int index) { }
		public virtual void FireSync() { }
		public virtual void FireMessageIn(string id, string user, string domain, string resource, int type, string subject, string thread, string body, string html, string other) { }
		public virtual void FireIqIn(string iq, string id, string from, string type, bool[] processed) { }
		public virtual void FirePresence(string user, string domain, string resource, int presence, string status) { }
		public virtual void FireSubscriptionRequest(string user, string domain, bool[] accept) { }
		public virtual void FireFileTransferRequest(int direction, string sessionId, string user, string domain, string resource, string[] fileName, string date, long size, bool[] accept) { }
		public virtual void FireFileData(int direction, string sessionId, string fileName, long bytesTransferred, int percent, byte[] data, bool[] cancel) { }
		public virtual void FireEndTransfer(int direction, string sessionId, string fileName, bool success) { }
	}

	/// <summary>
	/// A TCP connection of a protocol component (the XMPP client): the remote host and port, an
	/// optional tunnelling (HTTP CONNECT) firewall, SSL from the start or negotiated later (TLS),
	/// sending bytes, and DoEvents, which hands what has arrived to OnBytesReceived and fails an
	/// operation that waits longer than the timeout. Errors met while reading are kept (PendingError)
	/// and thrown by ThrowIfError.
	/// </summary>
	internal class TcpConnectionBase {
		private string remoteHost = "";
		private int remotePort;
		private int timeout = 60;
		private bool keepAlive;
		private int connectMode;
		private int sslStartMode;
		private string firewallHost = "";
		private int firewallPort;
		private int firewallType;
		private string firewallUser = "";
		private string firewallPassword = "";
		private string recordFile;
		private TcpClient client;
		private Stream stream;
		private bool operating;
		private readonly byte[] buffer = new byte[32768];

		protected internal readonly object SyncRoot = new object();
		protected internal readonly CharsetCodec Codec = new CharsetCodec();
		protected internal int TransferMode;
		protected internal int State;
		protected internal int HandlerState;
		protected internal long IdleTime;
		protected internal string LastStanza = "";
		protected internal ComponentException PendingError;
		/// <summary>The state handed to file transfers that end (none is kept).</summary>
		protected internal object EmptyState { get { return null; } }

		public TcpConnectionBase(object owner, object context) { SetProtocolSettings(owner); }

		public virtual void SetProtocolSettings(object settings) { }
		public virtual void Reset() { }
		public virtual void DisposeResources(bool disposing) { CloseConnection(); }
		internal virtual void ResetHandlerState() { HandlerState = 0; }

		public virtual void OnConnected() { }
		public virtual void OnDisconnect() { }
		public virtual void OnClosed(int code, string description) { }
		public virtual void OnBytesReceived(byte[] data, bool final) { }
		public virtual void OnProgress(string name, int percent, string text, string extra) { }
		public virtual void OnStatusChanged(int code, string description) { }
		public virtual void OnError(int code, string description) { }
		public virtual void OnLog(int level, string message) { }

		/// <summary>The connection's own settings (RecordToFile: a file every byte sent and received is added to); another name is refused.</summary>
		protected internal virtual string GetPropertyOverride(RequestArguments args) {
			if (args.IsName("RecordToFile")) {
				if (args.IsGet()) return recordFile ?? "";
				recordFile = args.GetString();
				return "";
			}
			throw new ComponentException(202, "Unknown configuration setting: " + args.GetName() + ".");
		}

		/// <summary>Applies a setting name=value, or gives a setting's value.</summary>
		public string Config(string setting) { return GetPropertyOverride(new RequestArguments(setting)); }

		public string GetRemoteHost() { return remoteHost; }
		public void SetRemoteHost(string host) { remoteHost = host ?? ""; }
		public int GetRemotePort() { return remotePort; }
		public void SetRemotePort(int port) { remotePort = port; }
		public void SetTimeout(int seconds) { timeout = seconds; }
		public void SetKeepAlive(bool value) { keepAlive = value; }
		public void SetConnectMode(int mode) { connectMode = mode; }
		/// <summary>0 automatic (SSL from the start on any port but the protocol's own, else negotiated), 1 SSL from the start, 2 negotiated, 3 none.</summary>
		public int GetSslStartMode() { return sslStartMode; }
		public void SetSslStartMode(int mode) { sslStartMode = mode; }
		public void SetFirewallHost(string host) { firewallHost = host ?? ""; }
		public void SetFirewallPort(int port) { firewallPort = port; }
		/// <summary>0 none, 1 tunnel (HTTP CONNECT), 2 SOCKS4, 3 SOCKS5 (the SOCKS kinds are refused).</summary>
		public void SetFirewallType(int type) { firewallType = type; }
		public void SetFirewallUser(string user) { firewallUser = user ?? ""; }
		public void SetFirewallPassword(string password) { firewallPassword = password ?? ""; }
		public void ClearFirewall() { firewallHost = firewallUser = firewallPassword = ""; firewallPort = 0; firewallType = 0; }

		public bool SupportsTls() { return true; }
		public bool IsConnected() { return client != null && client.Client != null && client.Connected; }

		public void BeginOperation() { operating = true; IdleTime = 0L; }
		public void EndOperation() { operating = false; }

		/// <summary>Connects to the remote host (through the firewall, if any).</summary>
		public void OpenConnection(bool wait, bool notify) {
			if (ErrorContext.fY(remoteHost)) throw new ComponentException(202, "No remote host is set.");
			try {
				if (firewallType >= 2 && !ErrorContext.fY(firewallHost)) throw new ComponentException(202, "A SOCKS firewall is not supported; use a tunnelling firewall.");
				bool tunnel = firewallType == 1 && !ErrorContext.fY(firewallHost);
				client = new TcpClient();
				client.ReceiveTimeout = client.SendTimeout = timeout * 1000;
				client.Connect(tunnel ? firewallHost : remoteHost, tunnel ? (firewallPort > 0 ? firewallPort : 80) : remotePort);
				client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, keepAlive);
				stream = client.GetStream();
				if (tunnel) Tunnel();
			} catch (SocketException e) {
				client = null;
				throw new ComponentException(e, 301, "Could not connect to " + remoteHost + ": " + e.Message);
			}
			State = 1;
			IdleTime = 0L;
			if (notify) OnConnected();
			OnStatusChanged(0, "Connected to " + remoteHost + ".");
		}

		private void Tunnel() {
			StringBuilder request = new StringBuilder("CONNECT " + remoteHost + ":" + remotePort + " HTTP/1.1\r\nHost: " + remoteHost + ":" + remotePort + "\r\n");
			if (!ErrorContext.fY(firewallUser)) request.Append("Proxy-Authorization: Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(firewallUser + ":" + firewallPassword)) + "\r\n");
			byte[] data = Encoding.ASCII.GetBytes(request.Append("\r\n").ToString());
			stream.Write(data, 0, data.Length);
			StringBuilder reply = new StringBuilder();
			while (!reply.ToString().EndsWith("\r\n\r\n")) {
				int b = stream.ReadByte();
				if (b < 0) break;
				reply.Append((char)b);
			}
			string status = reply.ToString();
			if (!status.StartsWith("HTTP/") || status.Length < 12 || status[9] != '2') throw new ComponentException(301, "The firewall refused the tunnel: " + status.Split('\r')[0]);
		}

		/// <summary>SSL from the start of the connection.</summary>
		public void NegotiateSsl() { NegotiateTls(); }

		/// <summary>Turns the connection into TLS (the server's certificate checked as the framework does).</summary>
		public void NegotiateTls() {
			SslStream ssl = new SslStream(stream, false);
			try {
				ssl.AuthenticateAsClient(remoteHost);
			} catch (Exception e) {
				throw new ComponentException(e, 302, "TLS negotiation failed: " + e.Message);
			}
			stream = ssl;
			OnStatusChanged(0, "TLS negotiated with " + remoteHost + ".");
		}

		public void SendBytes(byte[] data) {
			if (!IsConnected()) throw new ComponentException(301, "Not connected.");
			Record(data);
			stream.Write(data, 0, data.Length);
			stream.Flush();
			IdleTime = 0L;
		}

		/// <summary>
		/// Hands what has arrived (waiting at most a tenth of a second) to OnBytesReceived; notes a
		/// closed connection; throws when an operation has waited for longer than the timeout.
		/// </summary>
		public void DoEvents() {
			if (!IsConnected()) return;
			long started = Environment.TickCount;
			bool readable;
			try {
				readable = client.Client.Poll(100000, SelectMode.SelectRead);
			} catch (ObjectDisposedException) {
				readable = false;
			}
			if (readable) {
				int read;
				try {
					read = stream.Read(buffer, 0, buffer.Length);
				} catch (IOException) {
					read = 0;
				}
				if (read <= 0) {
					CloseConnection();
					return;
				}
				byte[] data = new byte[read];
				Array.Copy(buffer, data, read);
				Record(data);
				IdleTime = 0L;
				OnBytesReceived(data, false);
				return;
			}
			IdleTime += Math.Max(1L, Environment.TickCount - started);
			if (operating && timeout > 0 && IdleTime > timeout * 1000L) {
				operating = false;
				throw new ComponentException(301, "Timeout.");
			}
		}

		/// <summary>Closes the connection and reports it.</summary>
		public void CloseConnection() {
			if (client == null) return;
			try { if (stream != null) stream.Close(); client.Close(); } catch (IOException) { }
			client = null;
			stream = null;
			State = 0;
			OnClosed(0, "Connection closed.");
			OnDisconnect();
		}

		protected internal void SetPendingError(ComponentException error) { PendingError = error; }
		protected internal void ThrowIfError() {
			ComponentException error = PendingError;
			PendingError = null;
			if (error != null) throw error;
		}
		protected internal void ReportError(ComponentException error) { if (error != null) OnError(error.GetCode(), error.Message); }

		/// <summary>NTLM and Kerberos tokens come from the Windows security provider, which is not here: refused.</summary>
		protected internal string GetAuthToken(string mechanism, string user, string password, string target, string challenge) {
			throw new ComponentException(607, mechanism + " authentication needs the Windows security provider, which is not available.");
		}
		protected internal string GetKerberosSpn() { return ""; }
		protected internal string UnwrapKerberosToken(string token, string user) { return GetAuthToken("Kerberos", user, null, null, token); }

		private void Record(byte[] data) {
			if (!ErrorContext.fY(recordFile)) using (FileStream file = new FileStream(recordFile, FileMode.Append, FileAccess.Write)) file.Write(data, 0, data.Length);
		}
	}

	/// <summary>An XMPP address user@domain/resource; a bare address lacks the resource.</summary>
	internal sealed class Jid {
		public string User = "";
		public string Domain = "";
		public string Resource = "";

		public Jid(string user, string domain, string resource) { Set(user, domain, resource); }
		public Jid(string address) : this(address, "") { }
		/// <summary>Reads an address; one without a domain takes the default domain.</summary>
		public Jid(string address, string defaultDomain) {
			address = address ?? "";
			int slash = address.IndexOf('/');
			if (slash >= 0) { Resource = address.Substring(slash + 1); address = address.Substring(0, slash); }
			int at = address.IndexOf('@');
			if (at >= 0) { User = address.Substring(0, at); Domain = address.Substring(at + 1); }
			else { User = address; Domain = defaultDomain ?? ""; }
		}

		public void Clear() { User = Domain = Resource = ""; }
		/// <summary>Sets the parts; a whole address given as the user alone (the server's bound address) is read into its parts.</summary>
		public void Set(string user, string domain, string resource) {
			User = user ?? ""; Domain = domain ?? ""; Resource = resource ?? "";
			if (Domain.Length == 0 && Resource.Length == 0 && User.IndexOfAny(new char[] { '@', '/' }) >= 0) {
				Jid address = new Jid(User);
				User = address.User; Domain = address.Domain; Resource = address.Resource;
			}
		}
		public string BareJid { get { return Domain.Length == 0 ? User : User.Length > 0 ? User + "@" + Domain : Domain; } }
		public string FullJid { get { return Resource.Length > 0 ? BareJid + "/" + Resource : BareJid; } }
	}

	/// <summary>A contact of the roster: its address, name, nickname, groups (comma separated), subscription (0 none ... 4 remove) and pending request.</summary>
	internal sealed class BuddyItem {
		public Jid Jid = new Jid("", "", "");
		public string Name = "";
		public string Nickname = "";
		public string Group = "";
		public string Ask = "";
		public int Subscription;

		public BuddyItem(object owner) { }

		/// <summary>Two contacts are one when their bare addresses are.</summary>
		public override bool Equals(object other) {
			BuddyItem buddy = other as BuddyItem;
			return buddy != null && string.Equals(Jid.BareJid, buddy.Jid.BareJid, StringComparison.OrdinalIgnoreCase);
		}
		public override int GetHashCode() { return Jid.BareJid.ToLowerInvariant().GetHashCode(); }
	}

	/// <summary>The progress of a file transfer.</summary>
	internal abstract class TransferBase {
		public long FileSize;
		/// <summary>How much of the file the bytes are, in percent (0 when the size is not known).</summary>
		public int GetPercentComplete(long bytes) { return FileSize > 0 ? (int)Math.Min(100L, bytes * 100L / FileSize) : 0; }
	}

	/// <summary>
	/// A file sent (direction 0) or received (1) over in-band bytestreams: a received file is
	/// written to a file in a folder (or to an output stream), a sent one read block by block.
	/// </summary>
	internal sealed class FileTransfer : TransferBase {
		public readonly int Direction;
		public string SessionId = "";
		public string FileName = "";
		public string Date = "";
		public string IqId = "";
		public long BytesTransferred;
		public int Sequence;
		public bool IsOpen;
		public IStream OutputStream;
		private Stream file;

		public FileTransfer(int direction) { Direction = direction; }

		public int GetPercentComplete() { return GetPercentComplete(BytesTransferred); }

		/// <summary>Starts receiving: into the output stream when one is given, else into the file of the folder (refused when it exists and overwrite is off).</summary>
		public void Open(string folder, IStream output, bool overwrite) {
			OutputStream = output;
			if (output == null) {
				string path = Path.Combine(ErrorContext.fY(folder) ? "." : folder, Path.GetFileName(FileName));
				if (File.Exists(path) && !overwrite) throw new ComponentException(611, "The file " + path + " exists.");
				file = new FileStream(path, FileMode.Create, FileAccess.Write);
			}
			IsOpen = true;
		}

		public void Write(byte[] data) {
			if (OutputStream != null) OutputStream.PS(data, 0, data.Length);
			else if (file != null) file.Write(data, 0, data.Length);
			BytesTransferred += data.Length;
		}

		/// <summary>The next block of a file being sent; 0 at its end.</summary>
		public int ReadBlock(byte[] block) {
			if (file == null) return 0;
			int read = file.Read(block, 0, block.Length);
			BytesTransferred += read;
			return read;
		}

		public void Close(object state) {
			IsOpen = false;
			if (file != null) { file.Close(); file = null; }
			if (OutputStream != null) OutputStream.rZ();
		}

		public void Abort(object state) {
			try { Close(state); } catch (IOException) { }
		}
	}

	/// <summary>A field of a registration form (its name and value).</summary>
	internal sealed class XmlFormData {
		public readonly string Name;
		public readonly string Value;
		public XmlFormData(string name, string value) { Name = name; Value = value; }
	}

	/// <summary>Stream compression (zlib, as XMPP negotiates it): each piece sent is compressed and flushed, what arrives inflated as it comes.</summary>
	internal sealed class CompressionStream {
		private readonly ZStream deflater = new ZStream();
		private readonly ZStream inflater = new ZStream();

		public CompressionStream() {
			deflater.deflateInit(JZlib.Z_DEFAULT_COMPRESSION);
			inflater.inflateInit();
		}

		public byte[] Compress(byte[] data) { return Run(deflater, data, 0, data.Length, true); }
		public byte[] Decompress(byte[] data, int offset, int count) { return Run(inflater, data, offset, count, false); }

		private static byte[] Run(ZStream z, byte[] data, int offset, int count, bool deflate) {
			MemoryStream output = new MemoryStream();
			byte[] chunk = new byte[8192];
			z.next_in = data;
			z.next_in_index = offset;
			z.avail_in = count;
			do {
				z.next_out = chunk;
				z.next_out_index = 0;
				z.avail_out = chunk.Length;
				int result = deflate ? z.deflate(JZlib.Z_SYNC_FLUSH) : z.inflate(JZlib.Z_SYNC_FLUSH);
				if (result != JZlib.Z_OK && result != JZlib.Z_BUF_ERROR && result != JZlib.Z_STREAM_END) throw new ComponentException(603, "Compressed stream error: " + z.msg);
				output.Write(chunk, 0, chunk.Length - z.avail_out);
			} while (z.avail_out == 0);
			return output.ToArray();
		}

		public void Close() {
			deflater.deflateEnd();
			inflater.inflateEnd();
		}
	}

	/// <summary>The operation a talk session reports to (GetContactsOperation, SendMessageOperation).</summary>
	internal interface ITalkCallback {
	}

	/// <summary>The receiver of a talk session's events (the operations take none).</summary>
	internal interface IResultSink {
	}

	/// <summary>
	/// A Google Talk session (the talk operations): an XMPP client it owns, set up with the server,
	/// port, SSL mode, timeout, domain, firewall and settings the operations give; s signs in, abn
	/// asks for the roster (or, with text, sets the message), z sends the message, b signs out; A
	/// counts the contacts and n, k, s, W, d give a contact's groups, address, name, nickname and
	/// subscription.
	/// </summary>
	internal sealed class TalkSession : XmppEventSink {
		private readonly XmppClient client;

		public TalkSession(object owner) { client = new XmppClient(this, null); }

		public void F(string server) { client.SetServerHost(server); }
		public void r(int port) { client.SetPort(port); }
		public void t(int sslStartMode) { client.SetSslStartMode(sslStartMode); }
		public void v(int timeout) { client.SetTimeout(timeout); }
		public void H(string domain) { client.SetUserDomain(domain); }
		public void F() { client.ClearFirewall(); }
		public void I(string host) { client.SetFirewallHost(host); }
		public void e(int type) { client.SetFirewallType(type); }
		public void B(int port) { client.SetFirewallPort(port); }
		public void G(string user) { client.SetFirewallUser(user); }
		public void J(string password) { client.SetFirewallPassword(password); }
		public string O(string setting) { return client.Config(setting); }
		public void M(int messageType) { client.SetMessageSequence(messageType); }

		public void s(string user, string password) { client.ConnectAs(user, password); }
		public void abn() { client.RequestRoster(); }
		public void abn(string text) { client.SetStatusText(text); }
		public string z(string to) { return client.SendMessage(to); }
		public void b() { client.LogoutSequence(); }

		public int A() { return client.GetBuddyCount(); }
		public string n(int index) { return client.GetBuddy(index).Group; }
		public string k(int index) { return client.GetBuddy(index).Jid.BareJid; }
		public string s(int index) { return client.GetBuddy(index).Name; }
		public string W(int index) { return client.GetBuddy(index).Nickname; }
		public int d(int index) { return client.GetBuddy(index).Subscription; }
	}

	/// <summary>Shared values of the protocol components: the empty byte array an event gives when the data went elsewhere.</summary>
	internal partial class ApiClientBase {
		public static readonly byte[] EmptyBytes = new byte[0];
	}
}
