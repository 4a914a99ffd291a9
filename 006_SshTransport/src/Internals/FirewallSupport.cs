using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace SshTransport
{
	/// <summary>
	/// The firewall client's socket engine (TcpConnection on ConnectionBase): the settings under
	/// their one/two-letter names, connect/close (oa), the receive switches (ek receive, ea line
	/// mode, eC end of line, eZ line length), sends (Yu, Qs; No raw, before TLS) and the TLS
	/// channel put in front of the socket (NL, NY).
	/// </summary>
	internal interface ITcpConnection
	{
		bool eM(); void NY(bool value);
		bool et(); void NF(bool value);
		bool eI(); void Nv(bool value); void eI(object socket);
		bool NL(); void Nx(bool value); void NL(SecureChannel channel); SecureChannel NY();
		bool Nv(); void Np(bool value);
		bool Ns(); void Nh(bool value);
		void NN(string host); string NJ(); void NW(int port); int Nu();
		void NI(bool value); bool Ne(); void Nk(int version); void Ne(bool value);
		void Ng(string host); void NM(int port);
		void Nt(bool value); bool NW(); void NB(int value); int Ng();
		void NC(bool value); bool Nx(); void NZ(bool value); bool NI();
		void Wd(int value); int Nk(); void WQ(int value); int Nt();
		void WY(int value); int NB(); void Wv(int value); int Na();
		void Ns(long value); long ek();
		bool eh(); void eB(bool value); void eB();
		void ek(bool value); void ea(bool value); bool eL(); void eC(byte[] value); byte[] ee(); void eZ(int value); void eZ();
		void Yu(byte[] data, int offset, int length); void Qs(byte[] data, int offset, int length, int flags); void No(byte[] data);
		object eR();
		void oa(bool connect, bool wait);
	}

	/// <summary>
	/// The event-driven socket engine under TcpConnection: holds the socket (cnj), its state
	/// (j: 0 closed, 1 connected), the receive buffers (R, coj raw under a TLS channel coi),
	/// cuts what arrives into lines or pieces as the client asks and hands them to the client's
	/// events (the virtual members ForwardingConnection overrides).
	/// </summary>
	internal abstract class ConnectionBase
	{
		protected internal object bza;
		protected internal ConnectionSettings cni;
		protected internal Socket cnj;
		protected internal Socket cnk;
		protected internal volatile bool cnl;
		protected internal bool cnm = true;
		protected internal int cnn;
		protected internal int cno;
		protected internal int cnp;
		protected internal volatile bool cnq;
		protected internal volatile bool cnr;
		protected internal object cns;
		protected internal CryptoWrapException cnt;
		protected internal bool cnu;
		protected internal bool cnv;
		protected internal byte[] R = new byte[65536];
		protected internal byte[] coj = new byte[65536];
		protected internal SecureChannel coi;
		protected internal long cod;
		protected internal long coa;
		protected internal int X;
		protected internal int j;
		protected internal bool g;

		private bool shareLocalPort, ignoreResetErrors, mustUseThreadPool, forceDisconnect, gracefulTls = true, noDelay, policyFileMethod;
		private bool acceptData = true, lineMode;
		private byte[] eol = new byte[0];
		private int maxLineLength = 2048;
		private long maxTransferRate;
		private readonly MemoryStream pending = new MemoryStream();

		protected ConnectionBase(ConnectionSettings settings, Socket socket, object state)
		{
			cni = settings;
			bza = settings != null ? settings.bza : new object();
			cnk = socket;
		}

		// Events of the connection, overridden by ForwardingConnection.
		public virtual void SendRequest(CryptoWrapException error) { }
		public virtual void ReceiveResponse(CryptoWrapException error) { }
		public virtual void WriteBuffer(byte[] data, bool endOfLine) { }
		public virtual void CompleteRequest(CryptoWrapException error) { }
		public virtual void Disconnect() { }
		public virtual void Flush() { }
		public virtual void SendChunk(int count, byte[] data) { }

		public abstract void PostReceive();
		public abstract void SendData(byte[] data, int offset, int length, int mode, bool wait);
		protected abstract void OpenSocket();
		protected abstract void CloseSocket();

		// State helpers TcpConnection uses.
		protected internal int b() { return R.Length - cnp; }
		protected internal bool m() { return cnj != null && cnj.Connected; }
		protected internal bool D() { return j == 1 && cnl; }
		public bool eM() { return shareLocalPort; }
		protected internal bool ep() { return false; }
		public bool et() { return ignoreResetErrors; }
		protected internal void G() { if (cnj != null) cnj.NoDelay = noDelay; SendRequest(null); }
		protected internal void c() { CloseSocket(); }
		protected internal void U(CryptoWrapException error) { ReceiveResponse(error ?? new CryptoWrapException(700, "Connection failed.")); }
		protected internal void NR(CryptoWrapException error) { CompleteRequest(error); }
		protected internal void Nu(CryptoWrapException error) { ReceiveResponse(error); }
		protected internal void NQ() { }
		protected internal void Nd() { Disconnect(); }
		protected internal void oZ(int count, byte[] data) { SendChunk(count, data); }

		/// <summary>Keeps the send rate under MaxTransferRate (bytes a second).</summary>
		protected internal void T()
		{
			if (maxTransferRate <= 0 || cod == 0) return;
			long elapsed = ArrayUtil.NowMillis() - cod;
			long due = coa * 1000 / maxTransferRate;
			if (due > elapsed && due - elapsed < 10000) Thread.Sleep((int)(due - elapsed));
			coa = 0;
		}

		/// <summary>Hands count decoded bytes at offset of R on and gives the next free offset.</summary>
		protected internal int A(int offset, int count)
		{
			pending.Write(R, offset, count);
			Deliver();
			return 0;
		}

		/// <summary>A receive finished with count bytes (0: the peer closed).</summary>
		protected internal void H(int count)
		{
			if (count <= 0 || cnt != null)
			{
				CryptoWrapException error = cnt;
				cnt = null;
				if (j != 0)
				{
					CloseSocket();
					ReceiveResponse(error);
				}
				return;
			}
			X += count;
			cni.E(1, coi != null ? coj : R, coi != null ? 0 : cnp, count);
			if (coi != null)
			{
				try
				{
					coi.Feed(coj, 0, count);
				}
				catch (Exception ex)
				{
					CloseSocket();
					ReceiveResponse(ex as CryptoWrapException ?? new CryptoWrapException(ex));
					return;
				}
				cnq = true;
				eB();
				return;
			}
			cnp = A(cnp, count);
			cnq = true;
			eB();
		}

		/// <summary>Gives the buffered data to the client in the pieces it asked for.</summary>
		private void Deliver()
		{
			while (acceptData && pending.Length > 0)
			{
				byte[] data = pending.ToArray();
				byte[] separator = lineMode ? new byte[] { 10 } : eol;
				int take, skip;
				bool endOfLine = false;
				int found = separator.Length > 0 ? IndexOf(data, separator) : -1;
				if (found >= 0 && (maxLineLength <= 0 || found <= maxLineLength))
				{
					take = found;
					skip = found + separator.Length;
					endOfLine = true;
					if (lineMode && take > 0 && data[take - 1] == 13) take--;
				}
				else if (separator.Length > 0 && (maxLineLength <= 0 || data.Length < maxLineLength))
				{
					return;
				}
				else
				{
					take = maxLineLength > 0 ? Math.Min(maxLineLength, data.Length) : data.Length;
					skip = take;
				}
				pending.SetLength(0);
				pending.Write(data, skip, data.Length - skip);
				byte[] piece = new byte[take];
				Array.Copy(data, 0, piece, 0, take);
				WriteBuffer(piece, endOfLine);
			}
		}

		private static int IndexOf(byte[] data, byte[] value)
		{
			for (int i = 0; i <= data.Length - value.Length; i++)
			{
				int k = 0;
				while (k < value.Length && data[i + k] == value[k]) k++;
				if (k == value.Length) return i;
			}
			return -1;
		}

		// ITcpConnection
		public void NY(bool value) { shareLocalPort = value; }
		public void NF(bool value) { ignoreResetErrors = value; }
		public bool eI() { return mustUseThreadPool; }
		public void Nv(bool value) { mustUseThreadPool = value; }
		public void eI(object socket) { lock (bza) cnk = (Socket)socket; }
		public void NL(SecureChannel channel)
		{
			lock (bza)
			{
				coi = channel;
				channel.Start(this);
				cnq = true;
				eB();
			}
		}
		public SecureChannel NY() { return coi; }
		public bool Nv() { return forceDisconnect; }
		public void Np(bool value) { forceDisconnect = value; }
		public bool Ns() { return gracefulTls; }
		public void Nh(bool value) { gracefulTls = value; }
		/// <summary>The TLS channel closed cleanly: Ne(true) marks it, eZ() takes it out of the way.</summary>
		public void Ne(bool value) { cnv = value; }
		public void eZ() { lock (bza) { if (cnv && coi != null && coi.IsClosed()) coi = null; } }
		public void NC(bool value) { noDelay = value; if (m()) cnj.NoDelay = value; }
		public bool Nx() { return noDelay; }
		public void Ns(long value) { maxTransferRate = value; }
		public long ek() { return maxTransferRate; }
		public bool eh() { return policyFileMethod; }
		public void eB(bool value) { policyFileMethod = value; }

		/// <summary>Posts the next receive when the client takes data (or a TLS handshake runs).</summary>
		public void eB()
		{
			lock (bza)
			{
				if (j != 1 || cnj == null) return;
				if (acceptData) Deliver();
				if (acceptData || (coi != null && !coi.IsEstablished())) PostReceive();
			}
		}

		public void ek(bool value) { lock (bza) { acceptData = value; if (value) eB(); } }
		public void ea(bool value) { lineMode = value; }
		public bool eL() { return lineMode; }
		public void eC(byte[] value) { eol = value ?? new byte[0]; }
		public byte[] ee() { return eol; }
		public void eZ(int value) { maxLineLength = value; }

		public void Yu(byte[] data, int offset, int length) { Qs(data, offset, length, 0); }
		public void Qs(byte[] data, int offset, int length, int flags)
		{
			if (coi != null && coi.IsEstablished())
			{
				coi.Send(data, offset, length);
				if (flags != 1) oZ(length, StringHelper.i(data, offset, length));
				return;
			}
			SendData(data, offset, length, flags, true);
		}
		public void No(byte[] data) { SendData(data, 0, data.Length, 1, true); }

		/// <summary>Raw bytes of the TLS channel to the socket.</summary>
		internal void SendRaw(byte[] data) { SendData(data, 0, data.Length, 1, true); }

		public object eR() { return cnj; }

		/// <summary>Connects (the remote host and port set before) or closes.</summary>
		public void oa(bool connect, bool wait)
		{
			lock (bza)
			{
				if (connect)
				{
					pending.SetLength(0);
					coi = null;
					cnv = false;
					OpenSocket();
					return;
				}
				bool open = cnj != null;
				SecureChannel channel = coi;
				if (open && channel != null && gracefulTls)
				{
					try { channel.Close(); } catch (Exception) { }
				}
				coi = null;
				pending.SetLength(0);
				CloseSocket();
				if (open) ReceiveResponse(null);
			}
		}
	}

	/// <summary>
	/// Root of the part's components (CryptoConstants under the socket layer's name): the shared
	/// empty array (byt), the line ends (g "\n", o "\r\n"), whether the platform TLS provider is
	/// chosen (byw), whether this is macOS (V).
	/// </summary>
	internal class PlatformInfo : CryptoConstants
	{
		public static bool byw = false;
		public static readonly byte[] g = new byte[] { 10 };
		public static readonly byte[] o = new byte[] { 13, 10 };

		protected internal PlatformInfo(object owner) : base(owner) { }

		public static bool V() { return Environment.OSVersion.Platform == PlatformID.MacOSX; }

		/// <summary>After the owner's wait: lets the other threads run.</summary>
		public virtual void i() { Thread.Sleep(0); }
	}

	/// <summary>
	/// Base of the firewall client: its lock (bza), the error of the last operation (e), the
	/// timeout (bzd, seconds; k when the timed wait began), the text encoding (x), the owner
	/// thread of events (bzh), the "name=value" configuration (Config over GetConfigValue) and
	/// the wait step (LV) that fails when the timeout passes.
	/// </summary>
	internal class ConnectionSettings : PlatformInfo
	{
		public readonly object bza = new object();
		protected internal bool byz;
		protected internal int bzd;
		protected internal bool bze;
		protected internal int bzf;
		protected internal long bzg;
		protected internal object bzh;
		protected internal long k;
		protected internal bool f;
		protected internal ConnectionException e;
		protected internal TextEncoder x = new TextEncoder();
		protected internal const long M = 1000L;
		private bool fireFromMasterThread;
		private string uiCulture = "", culture = "";

		public ConnectionSettings(object owner) : base(owner) { }

		public virtual void ReleaseResources(bool disposing) { byz = true; }

		/// <summary>Reads ("name") or sets ("name=value") a configuration setting.</summary>
		public string Config(string setting) { return GetConfigValue(new ConfigAccessor(setting)); }

		protected internal virtual string GetConfigValue(ConfigAccessor config)
		{
			if (config.O("Timeout")) { if (config.i()) return Convert.ToString(bzd); ApplyTimeoutSetting(config.G()); return ""; }
			if (config.O("CodePage")) { if (config.i()) return x.Name; x = new TextEncoder(config.X()); return ""; }
			if (config.O("UICulture")) { if (config.i()) return uiCulture; uiCulture = config.X(); return ""; }
			if (config.O("Culture")) { if (config.i()) return culture; culture = config.X(); return ""; }
			throw new ConnectionException(201, "Unknown configuration setting: '" + config.Name + "'.");
		}

		/// <summary>Waits up to timeout ms (0: one step) for the socket threads.</summary>
		internal virtual void WaitWithTimeout(int timeout)
		{
			lock (bza) Monitor.Wait(bza, timeout > 0 ? Math.Min(timeout, 50) : 10);
			CheckTimeout();
		}

		public virtual void ApplyTimeoutSetting(int timeout) { bzd = timeout; }
		public virtual void Disconnect() { }
		public virtual void ReportError(int code, string description) { }

		public bool D() { return fireFromMasterThread; }
		public void G(bool value) { fireFromMasterThread = value; }
		/// <summary>Takes the current thread as the owner of the events.</summary>
		public void S() { bzh = fireFromMasterThread ? (object)Thread.CurrentThread : null; }
		/// <summary>Paces the sender (count bytes just went out).</summary>
		public void S(int count) { if (count == 0) Thread.Sleep(0); }
		/// <summary>Starts the timed wait.</summary>
		public void H() { k = ArrayUtil.NowMillis(); f = bzh != null; }
		/// <summary>Whether the built-in TLS is chosen (no platform provider).</summary>
		public bool l() { return !byw; }
		public int m() { return bzd; }
		/// <summary>Selects the built-in TLS (needed for the TLS 1.3 protocol bits).</summary>
		public void X(bool value) { if (value) byw = false; }

		/// <summary>One wait step; fails with the error recorded meanwhile, or when the timeout has passed.</summary>
		public void LV()
		{
			lock (bza) Monitor.Wait(bza, 20);
			if (e != null) throw e;
			CheckTimeout();
		}

		private void CheckTimeout()
		{
			if (bzd > 0 && k != 0L && ArrayUtil.NowMillis() - k > bzd * M)
			{
				k = 0L;
				throw new ConnectionException(301, "Timeout.");
			}
		}

		/// <summary>Wakes waiting threads after a step of socket work.</summary>
		public void LC(int count) { lock (bza) Monitor.PulseAll(bza); }
		public void LR() { lock (bza) Monitor.PulseAll(bza); }
		/// <summary>The connection is up: the idle clock starts.</summary>
		public void q() { bzg = ArrayUtil.NowMillis(); }
		public void LS() { bze = true; }
		/// <summary>Whether a timed wait also runs the queued events (f).</summary>
		public void O(bool value) { f = value; }
		public void Lo() { bze = false; bzg = 0L; }
		/// <summary>Records the error of the operation (null clears it).</summary>
		public void O(Exception error) { e = error == null ? null : error as ConnectionException ?? new ConnectionException(error, 0, ConnectionException.GetMessage(error)); }
		/// <summary>Raises an error event for the error.</summary>
		public void j(ConnectionException error) { if (error != null) ReportError(error.O(), error.y()); }
		/// <summary>Trace of bytes that came in (1) or went out.</summary>
		public void E(int direction, byte[] data, int offset, int count) { bzg = ArrayUtil.NowMillis(); }
		public string T() { return uiCulture; }
		public string c() { return culture; }

		/// <summary>Before a new exchange the error of the last one is dropped.</summary>
		protected internal override void GetReuseSslSession() { e = null; }
	}

	/// <summary>Text encoding of a component (f encodes, j the bytes of an empty text).</summary>
	internal sealed class TextEncoder
	{
		private readonly Encoding encoding;
		public TextEncoder() : this(null) { }
		public TextEncoder(string name)
		{
			int page;
			encoding = string.IsNullOrEmpty(name) ? Encoding.UTF8 : int.TryParse(name, out page) ? Encoding.GetEncoding(page) : Encoding.GetEncoding(name);
		}
		public string Name { get { return encoding.WebName; } }
		public byte[] f(string text) { return encoding.GetBytes(text ?? ""); }
		public byte[] j() { return new byte[0]; }
	}

	/// <summary>One "name=value" configuration request: O matches the name, i whether it is a read.</summary>
	internal sealed class ConfigAccessor
	{
		internal readonly string Name;
		private readonly string value;

		public ConfigAccessor(string setting)
		{
			int eq = (setting ?? "").IndexOf('=');
			Name = eq < 0 ? (setting ?? "").Trim() : setting.Substring(0, eq).Trim();
			value = eq < 0 ? null : setting.Substring(eq + 1);
		}

		public bool O(string name) { return string.Equals(Name, name, StringComparison.OrdinalIgnoreCase); }
		public bool i() { return value == null; }
		public string T() { return value ?? ""; }
		public string X() { return T().Trim(); }
		public bool l() { string v = X(); return v == "1" || v.Equals("true", StringComparison.OrdinalIgnoreCase) || v.Equals("on", StringComparison.OrdinalIgnoreCase); }
		public int G() { return int.Parse(X()); }
		public long P() { return long.Parse(X()); }
	}

	/// <summary>
	/// The proxy a client goes through: G type (0 none, 1 HTTP tunnel, 2 SOCKS4, 3 SOCKS5,
	/// 4 NTLM, 5 Negotiate, 6 SOCKS4a, 8 Digest), P/c host, E/l port, X/D user, H/S password,
	/// m/w the Basic authorization, q/T auto-detect, j/P(bool) whether it is used for this
	/// connection, f whether the connection through it is up, y the user agent.
	/// </summary>
	internal class FirewallSettings : ICloneable
	{
		private bool autoDetect, used = true, connected;
		private int type, port;
		private string host = "", user = "", password = "", authorization = "", userAgent = "";

		public bool q() { return autoDetect; }
		public void T(bool value) { autoDetect = value; }
		public int G() { return type; }
		public void A(int value) { type = value; }
		public string P() { return host; }
		public void c(string value) { host = value ?? ""; }
		public int E() { return port; }
		public void l(int value) { port = value; }
		public string X() { return user; }
		public void D(string value) { user = value ?? ""; }
		public string H() { return password; }
		public void S(string value) { password = value ?? ""; }
		public string m()
		{
			if (authorization.Length == 0 && user.Length > 0)
				return Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
			return authorization;
		}
		public void w(string value) { authorization = value ?? ""; }
		public void P(bool value) { used = value; }
		public bool j() { return used; }
		public void f(bool value) { connected = value; }
		public string y() { return userAgent; }
		/// <summary>The request target of the proxy (host:port).</summary>
		public string A() { return host + ":" + port; }
		public object Clone() { return MemberwiseClone(); }
	}

	/// <summary>Events of the firewall client: b error, Q status, L data in, M error, N ready, X disconnected.</summary>
	internal interface IClientEvents
	{
		void b(int code, string description);
		void Q(string message, int code, string description);
		void L(byte[] data, bool endOfLine);
		void M(int code, string description);
		void N();
		void X(int code, string description);
	}

	/// <summary>Callbacks of the firewall client's owner: a raised event and the server certificate check.</summary>
	internal interface IEventSink
	{
		void RaiseEvent(string message);
		void SelectClientCertificateCore(byte[] certificateData, string subject, string issuer, string status, bool[] accept);
	}

	/// <summary>Marks the firewall client as a controllable connection.</summary>
	internal interface IConnectionControl
	{
		void Connect();
		bool IsConnected();
	}

	/// <summary>A certificate of the TLS layer: CK has a private key, Cu its native handle, i its encoding.</summary>
	internal class TlsCertificate
	{
		internal readonly X509Certificate2 Certificate;

		public TlsCertificate(byte[] encoded) { Certificate = encoded == null || encoded.Length == 0 ? null : new X509Certificate2(encoded); }
		public TlsCertificate(X509Certificate2 certificate) { Certificate = certificate; }

		public bool CK() { return Certificate != null && Certificate.HasPrivateKey; }
		public IntPtr Cu() { return Certificate == null ? IntPtr.Zero : Certificate.Handle; }
		public byte[] i() { return Certificate == null ? new byte[0] : Certificate.RawData; }
	}

	/// <summary>Extra TLS options of a connection (none are set by the client).</summary>
	internal class ConnectionOptions { }

	/// <summary>A slot of the transfer session's chunk list.</summary>
	internal class ChunkSlot
	{
		public long Offset;
		public byte[] Data;
	}

	/// <summary>Writes a local file (mode "w"): H sets its length, b moves to a position, l/n write, G closes.</summary>
	internal sealed class FileWriter
	{
		private readonly FileStream stream;

		public FileWriter(string path, string mode)
		{
			stream = new FileStream(path, mode.Contains("w") ? FileMode.OpenOrCreate : FileMode.Open, mode.Contains("w") ? FileAccess.ReadWrite : FileAccess.Read);
		}

		public void H(long length) { stream.SetLength(length); }
		public void b(long position) { stream.Seek(position, SeekOrigin.Begin); }
		public void l(byte[] data, int offset, int count) { stream.Write(data, offset, count); }
		public void n(byte[] data) { stream.Write(data, 0, data.Length); }
		public void G() { stream.Close(); }
	}

	/// <summary>Splits text at any of the separator characters: f whether a token is left, S the next.</summary>
	internal sealed class StringTokenizer
	{
		private readonly string[] tokens;
		private int next;

		public StringTokenizer(string text, string separators) { tokens = (text ?? "").Split((separators ?? "").ToCharArray()); }

		public bool f() { return next < tokens.Length; }
		public string S() { return tokens[next++]; }
	}

	/// <summary>Substrings and comparisons of the socket layer.</summary>
	internal static class StringUtil
	{
		public static bool E(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
		public static string U(string value, int start) { return value.Substring(start); }
		public static string b(string value, int start, int end) { return value.Substring(start, end - start); }
	}

	/// <summary>Thread and socket helpers of the socket layer.</summary>
	internal static class ArrayHelper
	{
		public static object U() { return Thread.CurrentThread; }
		public static void U(object sync) { lock (sync) Monitor.PulseAll(sync); }
		public static void O(object sync, int milliseconds) { lock (sync) Monitor.Wait(sync, milliseconds); }
		public static string O(Socket socket) { return ((IPEndPoint)socket.RemoteEndPoint).Address.ToString(); }
		public static int b(Socket socket) { return ((IPEndPoint)socket.RemoteEndPoint).Port; }

		/// <summary>The address of a host name, of the family asked for.</summary>
		public static string V(string host, bool ipv6)
		{
			foreach (IPAddress address in Dns.GetHostAddresses(host))
			{
				if (address.AddressFamily == (ipv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork)) return address.ToString();
			}
			throw new ConnectionException(118, "Could not resolve " + host + ".");
		}
	}

	/// <summary>The system proxy settings: G whether a host goes direct, V whether the exception list names it, S/WW the Windows proxy list.</summary>
	internal static class ProxyUtil
	{
		/// <summary>True when the system would reach the host without a proxy.</summary>
		public static bool G(string host, int port, object reserved)
		{
			IWebProxy proxy = WebRequest.DefaultWebProxy;
			if (proxy == null) return true;
			Uri target = new Uri("http://" + host + ":" + port + "/");
			return proxy.IsBypassed(target);
		}

		/// <summary>Whether host matches the ";"- or ","-separated list (wildcards *).</summary>
		public static bool V(string exceptions, string host, int port, object reserved)
		{
			if (string.IsNullOrEmpty(exceptions)) return false;
			foreach (string entry in exceptions.Split(new char[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries))
			{
				string pattern = "^" + System.Text.RegularExpressions.Regex.Escape(entry.Trim()).Replace("\\*", ".*") + "$";
				if (System.Text.RegularExpressions.Regex.IsMatch(host, pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)) return true;
				if (System.Text.RegularExpressions.Regex.IsMatch(host + ":" + port, pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)) return true;
			}
			return false;
		}

		/// <summary>Whether a system proxy list is configured (the http_proxy/all_proxy variables here).</summary>
		public static bool S(bool raiseErrors) { return WW(raiseErrors).Length > 0; }

		/// <summary>The system proxy list as "scheme=host:port;..." (from all_proxy/socks_proxy).</summary>
		public static string WW(bool raiseErrors)
		{
			string socks = Environment.GetEnvironmentVariable("socks_proxy") ?? Environment.GetEnvironmentVariable("all_proxy") ?? "";
			if (socks.Length == 0) return "";
			Uri uri;
			if (!Uri.TryCreate(socks.Contains("://") ? socks : "socks://" + socks, UriKind.Absolute, out uri))
			{
				if (raiseErrors) throw new ConnectionException(118, "Cannot read the system proxy " + socks + ".");
				return "";
			}
			return "socks=" + uri.Host + ":" + uri.Port;
		}
	}

	/// <summary>Header lines: X the name, n the value.</summary>
	internal static class HeaderParser
	{
		public static string X(string line) { int colon = line.IndexOf(':'); return colon < 0 ? line.Trim() : line.Substring(0, colon).Trim(); }
		public static string n(string line) { int colon = line.IndexOf(':'); return colon < 0 ? "" : line.Substring(colon + 1).Trim(); }
	}

	/// <summary>The version of the runtime (b: its major version).</summary>
	internal static class RuntimeVersion
	{
		public static int b() { return Environment.Version.Major; }
	}

	internal static partial class ByteUtil
	{
		public static string D(byte[] data) { return Encoding.UTF8.GetString(data ?? new byte[0]); }
		public static string V(byte[] data) { return D(data); }
		public static string V(string value, int start, int end) { return value.Substring(start, end - start); }
		public static string LA(string value, int start) { return value.Substring(start); }
		public static string BN(byte[] data, int offset, int count) { return Encoding.UTF8.GetString(data, offset, count); }
		public static string H(string value) { return value ?? ""; }
		public static byte[] GetUtf8Bytes(string text) { return Encoding.UTF8.GetBytes(text ?? ""); }
		public static byte[] Ki(string text) { return GetUtf8Bytes(text); }
		public static bool KP(string text) { return string.IsNullOrEmpty(text); }
		public static string LD(byte[] data, string encoding) { return Encoding.GetEncoding(encoding).GetString(data); }
		public static bool LM(byte[] a, byte[] b) { return BytesEqual(a, b); }
		public static bool LX(byte[] a, byte[] b) { return BytesEqual(a, b); }
		public static string[] S(string value, string separator, bool trim, bool dropEmpty) { return Split(value, separator, trim, dropEmpty); }
		public static byte[] i(byte[] data) { return data == null ? new byte[0] : (byte[])data.Clone(); }
		public static byte[] i(byte[] data, int offset, int count) { byte[] part = new byte[count]; Array.Copy(data, offset, part, 0, count); return part; }
		public static string l(byte value) { return value.ToString("x2"); }
		/// <summary>Base64: G decodes, n encodes, z gives the text.</summary>
		public static byte[] G(byte[] base64) { return base64.Length == 0 ? new byte[0] : Convert.FromBase64String(Encoding.ASCII.GetString(base64)); }
		public static byte[] n(byte[] data) { return Encoding.ASCII.GetBytes(Convert.ToBase64String(data)); }
		public static string z(byte[] data) { return Encoding.ASCII.GetString(data); }
	}

	internal static partial class StringHelper
	{
		public static string BN(byte[] data, int offset, int count) { return Encoding.UTF8.GetString(data, offset, count); }
		public static string H(string value) { return value ?? ""; }
		public static byte[] KK(string text) { return Encoding.UTF8.GetBytes(text ?? ""); }
		public static byte[] Ki(string text) { return KK(text); }
		/// <summary>A four-byte (count) big-endian integer.</summary>
		public static byte[] T(int value, int count)
		{
			byte[] result = new byte[count];
			for (int i = count - 1; i >= 0; i--) { result[i] = (byte)value; value >>= 8; }
			return result;
		}
		/// <summary>Kind 6 hashes with MD5, kind 8 gives lower-case hex text (as bytes).</summary>
		public static byte[] K(int kind, byte[] data)
		{
			if (kind == 6) using (MD5 md5 = MD5.Create()) return md5.ComputeHash(data);
			if (kind == 8)
			{
				StringBuilder hex = new StringBuilder();
				foreach (byte b in data) hex.Append(b.ToString("x2"));
				return Encoding.ASCII.GetBytes(hex.ToString());
			}
			throw new CryptoWrapException(0, "Unsupported digest kind " + kind + ".");
		}
	}

	internal static partial class CollectionHelper
	{
		public static object U() { return Thread.CurrentThread; }
		public static void U(object sync) { lock (sync) Monitor.PulseAll(sync); }
		public static void O(object sync, int milliseconds) { lock (sync) Monitor.Wait(sync, milliseconds); }
	}
}

namespace nsoftware.Sys.Internal.Public
{
	/// <summary>macOS CoreFoundation proxy lookup: not on this platform (IsCFAvailable false).</summary>
	internal static class CFLib
	{
		public static bool IsCFAvailable() { return false; }
		public static void GetMacProxy(string url, ref string host, ref int port) { throw new PlatformNotSupportedException("CoreFoundation is not available."); }
	}
}
