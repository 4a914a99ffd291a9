/*
 * Opens a TCP connection, optionally through an HTTP, Digest, NTLM/Negotiate, SOCKS4, SOCKS4a or
 * SOCKS5 proxy, and optionally secures it with TLS, then hands received data to callbacks or to a
 * blocking line reader. ConnectWithOptions calls OpenConnection, which points the engine at the
 * proxy or at the target and marks the connection as connecting. OnConnectionCompleted then sends
 * the first proxy message for the configured firewall type, and ProcessIncomingData routes each
 * reply to that protocol's handler until one calls CompleteConnection. StartSecureSession may run
 * NegotiateSsl before OnConnectResult moves `state` to connected. `state` (0 idle, 1 connecting, 2
 * connected, 3 closing) is read and written under the `bza` lock, and most settings can change
 * only at 0 or 3. Callbacks raised while `bzh` is set and differs from ArrayHelper.U() are queued
 * on the dispatcher, and the caller waits in WaitForEventQueue.
 */
using System;
using System.Globalization;
using System.Net.Sockets;

namespace SshTransport
{
	internal class FirewallTcpClient : ConnectionSettings, IConnectionControl, IEventSink
	{
		/// <summary>
		/// Indexed directly by the SOCKS5 reply code (0 to 8). Any code beyond the table fails the
		/// lookup and is reported as "Unassigned".
		/// </summary>
		private static string[] Socks5Errors;
		/// <summary>
		/// Indexed by the SOCKS4 reply code minus 90, so codes 91 to 93 map to entries 1 to 3. Any
		/// other code falls outside the table and is reported as "&lt;not known&gt;".
		/// </summary>
		private static string[] Socks4Errors;
		/// <summary>
		/// Holds the UTF-8 bytes of "*". A cached or preferred certificate whose encoding
		/// ByteUtil.LM matches against this marker makes SelectClientCertificateCore accept any
		/// server certificate.
		/// </summary>
		private static byte[] AnyCertificateMarker;
		/// <summary>
		/// Stored even while not connected. It is pushed to the engine only in state 2, and
		/// RestoreReceiveSettings reapplies it once the connection completes.
		/// </summary>
		private bool paused;
		/// <summary>
		/// 0 idle, 1 connecting, 2 connected, 3 closing. Only OnConnectResult sets 2, and the
		/// blocking wait in OpenConnection loops until this value moves away from where it started.
		/// </summary>
		private int state = 0;
		/// <summary>
		/// Step counter inside the current proxy handshake. Each protocol handler gives its own
		/// meaning to the numbers.
		/// </summary>
		private int proxyState = 0;
		/// <summary>
		/// 1 when OpenConnection waits for the connect or disconnect to finish, 2 when it returns
		/// at once. In mode 1, handshake errors reset `state` to 0 so that the waiting loop ends.
		/// </summary>
		private int connectMode = 0;
		/// <summary>
		/// Remembered receive setting. It is applied to the engine while connected, and
		/// StartSecureSession reapplies it after connecting.
		/// </summary>
		private bool receiveEnabled = true;
		private byte[] preamble = PlatformInfo.byt;
		/// <summary>
		/// Default line limit. The SOCKS handshakes replace the engine's value, and
		/// RestoreReceiveSettings writes this value back afterwards.
		/// </summary>
		private int maxLineLength = 2048;
		private int remotePort = 0;
		private string remoteHost = "";
		/// <summary>
		/// Besides user settings, the first SOCKS5 BIND reply writes the proxy's bound address and
		/// port here when resolving on the proxy.
		/// </summary>
		protected internal int localPort = 0;
		protected internal string localHost = "";
		/// <summary>
		/// Set by SignalCompletion and cleared only by ResetPending.
		/// </summary>
		protected internal bool closeAfterSend = false;
		/// <summary>
		/// Null means the SOCKS5 reply needs no address decoding. Otherwise it holds the start of
		/// the bound address text built by ReadSocks5AddressHeader.
		/// </summary>
		private string boundAddress = "";
		protected ITcpConnection engine = null;
		protected internal string domain = "";
		/// <summary>
		/// Created on first use by GenerateAuthToken and kept, so the challenge round continues the
		/// same exchange. It is also read for the current NTLM user and the log settings.
		/// </summary>
		private NtlmSession ntlmSession = null;
		private bool noLmResponseNtlmV1 = true;
		protected internal bool useSystemSspi = false;
		protected internal bool extendedProtection = false;
		protected internal int connectFlags = 0;
		private string kerberosSpn = "";
		/// <summary>
		/// May be null after SetFirewall(null), which turns off all proxy handling. The config
		/// branches for firewall settings recreate it on demand.
		/// </summary>
		protected internal FirewallSettings firewall = new FirewallSettings();
		/// <summary>
		/// Extra raw bytes written to the proxy after the CONNECT request headers.
		/// </summary>
		private byte[] firewallData = PlatformInfo.byt;
		/// <summary>
		/// The engine's paused state and preamble are saved here before a proxy handshake changes
		/// them. The Digest handler writes them back before completing.
		/// </summary>
		private bool savedPaused = false;
		private byte[] savedPreamble = PlatformInfo.byt;
		private DigestAuthenticator digestAuth = new DigestAuthenticator();
		private string proxyExceptions = "";
		private ByteBuffer lineBuffer = new ByteBuffer();
		/// <summary>
		/// Holds the HTTP status line for the plain CONNECT tunnel, or the collected NTLM challenge
		/// text for the NTLM flow.
		/// </summary>
		private ByteBuffer responseBuffer = new ByteBuffer();
		/// <summary>
		/// Body length of the proxy's challenge response, or of the current chunk when chunked.
		/// bytesReceived counts toward it.
		/// </summary>
		private int contentLength = 0;
		private int bytesReceived = 0;
		private bool chunked = false;
		/// <summary>
		/// Null while the first status line of the HTTP CONNECT reply is still being collected.
		/// Once set, the handler waits for the blank line that ends the headers.
		/// </summary>
		private byte[] firewallResponse = PlatformInfo.byt;
		/// <summary>
		/// When true, SOCKS5 sends BIND instead of CONNECT and takes both the local and the remote
		/// endpoint from the proxy's two replies.
		/// </summary>
		private bool resolveOnProxy = false;
		/// <summary>
		/// Queues callbacks raised from outside the `bzh` context. The Schedule* methods enqueue
		/// them and Execute runs them.
		/// </summary>
		private ActionDispatcher dispatcher = null;
		private bool fireStatusFromMainThread = false;
		private DataStream receiveStream = null;
		protected internal bool closeStreamAfterTransfer = true;
		private bool stopReceiveOnPause = true;
		private bool countSentBytes = false;
		private bool reconnecting = false;
		private int sentBytes = 0;
		/// <summary>
		/// Seconds. NegotiateSsl multiplies it by 1000 to get milliseconds. When positive it
		/// replaces `bzd` during a blocking connect and sets the TLS wait in StartSecureSession.
		/// </summary>
		private int connectionTimeout = 0;
		internal int cipherStrength = 40;
		internal int securityFlags = 0;
		internal int certChainFlags = 0;
		/// <summary>
		/// True while NegotiateSsl runs. It keeps the wait loop in OpenConnection going even after
		/// `state` has changed.
		/// </summary>
		private bool negotiating = false;
		/// <summary>
		/// The last TLS session object received. It is disposed when a different session replaces
		/// it and in ReleaseResources.
		/// </summary>
		private object sessionHandle = null;
		public string cipherSuiteList = "*";
		public int enabledProtocols = 4032;
		public int tlsBufferSize = 1024;
		private TlsCertificate serverCertificate = null;
		private ConnectionOptions connectionOptions = null;
		/// <summary>
		/// Passed to the next TLS channel for reuse. NegotiateSsl drops it when its type does not
		/// match the chosen TLS implementation.
		/// </summary>
		private object sslSession = null;
		private string tls12SignatureAlgorithms = "sha1-rsa,sha1-dsa,sha224-rsa,sha224-dsa,sha256-rsa,sha256-dsa,sha384-rsa,sha384-dsa,sha512-rsa,sha512-dsa";
		private string alpnExtension = "";
		private string sessionInfo = "";
		private bool allowWeakDhKeys = false;
		private string tls13SignatureAlgorithms = "rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512";
		private string tls13DheGroups = "ffdhe_2048,ffdhe_3072";
		public string sslProvider = "*";
		private TlsCertificate cachedCertificate = null;
		protected internal TlsCertificate preferredCertificate = null;
		protected internal TlsCertificate sslCertificate = null;
		/// <summary>
		/// 3 means the TLS handshake has finished, with or without error. In SSL mode 2, values 1
		/// and 2 step StartSecureSession through a two-phase start.
		/// </summary>
		protected internal int handshakeState = 0;
		/// <summary>
		/// 3 means TLS is off, per IsSslEnabled. A value of 0 is treated as 1 for each connection
		/// through effectiveSslMode.
		/// </summary>
		private int sslMode = 3;
		protected internal int effectiveSslMode = 3;
		private bool sslClientMode = true;
		private bool useDefaultCredentials = false;
		private bool reuseSslSession = false;
		private bool includeCertChain = false;
		/// <summary>
		/// Which of the two include-chain flags applies depends on base.l(), the same flag
		/// NegotiateSsl uses to choose TlsClient over SslClient.
		/// </summary>
		private bool includeCertChainInternal = true;
		private bool acceptAnyServerCert = false;
		private bool renegotiationEnabled = true;
		private IEventSink eventSink = null;
		protected internal string responseText = "";
		private string responseEncoding = null;
		private IClientEvents clientEvents = null;
		protected internal bool raiseProxyReadErrors = true;
		private bool useNtlmV2 = false;
		/// <summary>
		/// When positive, ReadResponse returns once this many bytes have collected, even without an
		/// end of line.
		/// </summary>
		private int responseLength = 0;
		/// <summary>
		/// When positive, connected data is regrouped into pieces of exactly this size by
		/// DeliverInChunks before it is delivered.
		/// </summary>
		private int dataChunkSize = 0;
		private ByteBuffer pendingData = new ByteBuffer();
		private bool deliveringChunks = false;
		private string errorEncoding = "UTF-8";
		/// <summary>
		/// Semicolon-separated candidate CA bundle files. Only the TlsClient path receives them.
		/// </summary>
		private string caCertFilePaths = "/etc/ssl/ca-bundle.pem;/etc/pki/tls/certs/ca-bundle.crt;/etc/ssl/certs/ca-certificates.crt;/etc/pki/tls/cacert.pem";
		private bool released = false;

		/// <summary>
		/// Assigns callbacks before the engine exists, so events raised during setup can reach
		/// them. With an existing socket, remoteHost and remotePort are read from that socket.
		/// </summary>
		public FirewallTcpClient(object callbacks, Socket socket, object owner) : base(owner)
		{
			AssignCallbacks(callbacks);
			sslMode = 3;
			dispatcher = new ActionDispatcher(this);
			engine = new ForwardingConnection(this, socket, owner);
			if (socket != null)
			{
				remoteHost = ArrayHelper.O(socket);
				remotePort = ArrayHelper.b(socket);
			}
			// Turns extendedProtection on for Windows NT 6.1 and later. For example, version 6.1
			// passes because the minor version is above 0, 10.0 passes on its major version, and
			// 6.0 stays false.
			if (Environment.OSVersion.Platform == PlatformID.Win32NT && (Environment.OSVersion.Version.Major > 6 || Environment.OSVersion.Version.Major == 6 && Environment.OSVersion.Version.Minor > 0))
			{
				extendedProtection = true;
			}
		}

		/// <summary>
		/// Restores fields to their declared starting values but keeps engine, dispatcher,
		/// clientEvents and eventSink. Unlike the constructor, it leaves extendedProtection false
		/// whatever the platform.
		/// </summary>
		public virtual void ResetState()
		{
			state = 0;
			proxyState = 0;
			connectMode = 0;
			receiveEnabled = true;
			preamble = PlatformInfo.byt;
			maxLineLength = 2048;
			paused = false;
			remotePort = 0;
			remoteHost = "";
			localPort = 0;
			localHost = "";
			closeAfterSend = false;
			boundAddress = "";
			domain = "";
			ntlmSession = null;
			noLmResponseNtlmV1 = true;
			useSystemSspi = false;
			extendedProtection = false;
			connectFlags = 0;
			kerberosSpn = "";
			firewall = new FirewallSettings();
			firewallData = PlatformInfo.byt;
			savedPaused = false;
			savedPreamble = PlatformInfo.byt;
			digestAuth = new DigestAuthenticator();
			proxyExceptions = "";
			lineBuffer = new ByteBuffer();
			responseBuffer = new ByteBuffer();
			contentLength = 0;
			bytesReceived = 0;
			chunked = false;
			firewallResponse = PlatformInfo.byt;
			resolveOnProxy = false;
			fireStatusFromMainThread = false;
			receiveStream = null;
			closeStreamAfterTransfer = true;
			stopReceiveOnPause = true;
			countSentBytes = false;
			reconnecting = false;
			sentBytes = 0;
			connectionTimeout = 0;
			bzf = 0;
			bzg = 0L;
			cipherStrength = 40;
			securityFlags = 0;
			certChainFlags = 0;
			negotiating = false;
			sessionHandle = null;
			cipherSuiteList = "*";
			enabledProtocols = 4032;
			tlsBufferSize = 1024;
			serverCertificate = null;
			connectionOptions = null;
			sslSession = null;
			tls12SignatureAlgorithms = "sha1-rsa,sha1-dsa,sha224-rsa,sha224-dsa,sha256-rsa,sha256-dsa,sha384-rsa,sha384-dsa,sha512-rsa,sha512-dsa";
			alpnExtension = "";
			sessionInfo = "";
			allowWeakDhKeys = false;
			tls13SignatureAlgorithms = "rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512";
			tls13DheGroups = "ffdhe_2048,ffdhe_3072";
			sslProvider = "*";
			cachedCertificate = null;
			preferredCertificate = null;
			sslCertificate = null;
			handshakeState = 0;
			sslMode = 3;
			effectiveSslMode = 3;
			sslClientMode = true;
			useDefaultCredentials = false;
			reuseSslSession = false;
			includeCertChain = false;
			includeCertChainInternal = true;
			acceptAnyServerCert = false;
			renegotiationEnabled = true;
			responseText = "";
			responseEncoding = null;
			raiseProxyReadErrors = true;
			useNtlmV2 = false;
			responseLength = 0;
			dataChunkSize = 0;
			pendingData = new ByteBuffer();
			errorEncoding = "UTF-8";
			caCertFilePaths = "/etc/ssl/ca-bundle.pem;/etc/pki/tls/certs/ca-bundle.crt;/etc/ssl/certs/ca-certificates.crt;/etc/pki/tls/cacert.pem";
			released = false;
		}

		/// <summary>
		/// One object may implement both interfaces and fill both slots. A callback of neither type
		/// leaves the existing slots unchanged rather than clearing them.
		/// </summary>
		public virtual void AssignCallbacks(object callbacks)
		{
			if (callbacks is IClientEvents)
			{
				clientEvents = (IClientEvents)callbacks;
			}
			if (callbacks is IEventSink)
			{
				eventSink = (IEventSink)callbacks;
			}
		}

		public virtual void ClearCallbacks()
		{
			clientEvents = null;
			eventSink = null;
		}

		/// <summary>
		/// When disposing and `byz` is false, it disconnects first and swallows any error so that
		/// disposal still goes on. The engine and the last TLS session handle are then disposed
		/// before the base class runs.
		/// </summary>
		public override void ReleaseResources(bool disposing)
		{
			if (disposing && !byz)
			{
				try
				{
					OpenConnection(false, false);
				}
				catch (Exception)
				{
				}
			}
			if (engine != null && engine is IDisposable)
			{
				((IDisposable)engine).Dispose();
			}
			if (sessionHandle is IDisposable)
			{
				((IDisposable)sessionHandle).Dispose();
			}
			base.ReleaseResources(disposing);
		}

		public void SetSessionInfo(string value)
		{
			this.sessionInfo = value;
		}

		public string GetSessionInfo()
		{
			string text = this.sessionInfo;
			return text;
		}

		public string GetNtlmUserName()
		{
			string userName = this.ntlmSession == null ? "" : this.ntlmSession.j();
			return userName;
		}

		/// <summary>
		/// One entry point both reads and writes named settings. config.O picks the branch by name.
		/// When config.i() is true, the branch returns the current value as text; otherwise it
		/// stores a value taken from config and the method falls through to return "". Names not
		/// listed here go to the base class.
		/// </summary>
		protected internal override string GetConfigValue(ConfigAccessor config)
		{
			if (config.O("Domain"))
			{
				if (config.i())
				{
					return domain;
				}
				domain = config.T();
			}
			else if (config.O("ShareLocalPort"))
			{
				if (config.i())
				{
					return Convert.ToString(engine.eM());
				}
				engine.NY(config.l());
			}
			else if (config.O("LocalHost"))
			{
				if (config.i())
				{
					return GetLocalHost();
				}
				SetLocalHost(config.X());
			}
			else if (config.O("LocalPort"))
			{
				if (config.i())
				{
					return Convert.ToString(GetLocalPort());
				}
				SetLocalPort(config.G());
			}
			else if (config.O("FirewallData"))
			{
				if (config.i())
				{
					return ByteUtil.D(GetFirewallData());
				}
				SetFirewallData(ByteUtil.GetUtf8Bytes(config.T()));
			}
			else if (config.O("FirewallListener"))
			{
				if (config.i())
				{
					return Convert.ToString(GetResolveOnProxy());
				}
				SetResolveOnProxy(config.l());
			}
			else if (config.O("SingleLineMode"))
			{
				if (config.i())
				{
					return Convert.ToString(IsPaused());
				}
				SetPauseState(config.l());
			}
			else if (config.O("TcpNoDelay"))
			{
				if (config.i())
				{
					return Convert.ToString(GetTcpNoDelay());
				}
				SetTcpNoDelay(config.l());
			}
			else if (config.O("InBufferSize"))
			{
				if (config.i())
				{
					return Convert.ToString(GetInBufferSize());
				}
				SetInBufferSize(config.G());
			}
			else if (config.O("OutBufferSize"))
			{
				if (config.i())
				{
					return Convert.ToString(GetOutBufferSize());
				}
				SetOutBufferSize(config.G());
			}
			else if (config.O("MaxLineLength"))
			{
				if (config.i())
				{
					return Convert.ToString(GetMaxLineLength());
				}
				SetMaxLineLength(config.G());
			}
			else if (config.O("UseHTTPPolicyFileMethod"))
			{
				if (config.i())
				{
					return Convert.ToString(GetUseHttpPolicyFileMethod());
				}
				SetUseHttpPolicyFileMethod(config.l());
			}
			else if (config.O("hf13FireConnectionStatusFromMainThread"))
			{
				if (config.i())
				{
					return Convert.ToString(fireStatusFromMainThread);
				}
				fireStatusFromMainThread = config.l();
			}
			else if (config.O("HF12FireFromMasterThread"))
			{
				if (config.i())
				{
					return Convert.ToString(base.D());
				}
				base.G(config.l());
			}
			else if (config.O("UseIPv6"))
			{
				if (config.i())
				{
					return Convert.ToString(IsIpv6Enabled());
				}
				// A value of exactly "2" is passed on as an integer IP version. Any other value is
				// read as a boolean. Reads always report the boolean IPv6 flag only.
				if (config.X().Trim().Equals("2"))
				{
					SetIpVersion(config.G());
				}
				else
				{
					SetIpv6Enabled(config.l());
				}
			}
			else if (config.O("MaxTransferRate"))
			{
				if (config.i())
				{
					return Convert.ToString(GetMaxTransferRate());
				}
				SetMaxTransferRate(config.P());
			}
			else if (config.O("RaiseProxyReadErrors"))
			{
				if (config.i())
				{
					return Convert.ToString(raiseProxyReadErrors);
				}
				raiseProxyReadErrors = config.l();
			}
			else if (config.O("RecvBufferSize"))
			{
				// Handled only when the engine is a ForwardingConnection. Otherwise a read returns
				// "" and a write is ignored.
				if (engine is ForwardingConnection)
				{
					ForwardingConnection connection = (ForwardingConnection)engine;
					if (config.i())
					{
						return Convert.ToString(connection.U());
					}
					connection.l(config.G());
				}
			}
			else if (config.O("IgnoreResetErrors"))
			{
				if (config.i())
				{
					return Convert.ToString(engine.et());
				}
				engine.NF(config.l());
			}
			else if (config.O("MustUseThreadPool"))
			{
				if (config.i())
				{
					return Convert.ToString(engine.eI());
				}
				engine.Nv(config.l());
			}
			else if (config.O("Blocking"))
			{
				if (config.i())
				{
					return Convert.ToString(engine.NL());
				}
				engine.Nx(config.l());
			}
			else if (config.O("ForceDisconnectOnSSLExpiredContext"))
			{
				if (config.i())
				{
					return Convert.ToString(IsForceDisconnectOnExpiredContext());
				}
				SetForceDisconnectOnExpiredContext(config.l());
			}
			else if (config.O("CertChainFlags"))
			{
				if (config.i())
				{
					return Convert.ToString(certChainFlags);
				}
				certChainFlags = config.G();
			}
			else if (config.O("GracefullyShutDownSSL"))
			{
				if (config.i())
				{
					return Convert.ToString(engine.Ns());
				}
				engine.Nh(config.l());
			}
			else if (config.O("SSLAlgorithmList"))
			{
				if (config.i())
				{
					return GetCipherSuiteList();
				}
				SetCipherSuiteList(config.T());
			}
			else if (config.O("SSLSecurityFlags"))
			{
				if (config.i())
				{
					return Convert.ToString(GetSecurityFlags());
				}
				SetSecurityFlags(config.G());
			}
			else if (config.O("CurrentNTLMUser") && config.i())
			{
				return ntlmSession == null ? "" : ntlmSession.j();
			}
			else if (config.O("TLS12SignatureAlgorithms"))
			{
				if (config.i())
				{
					return tls12SignatureAlgorithms;
				}
				// The validator throws code 202 before the assignment, so an invalid list leaves
				// the old value in place. The same holds for the TLS 1.3 lists.
				tls12SignatureAlgorithms = ValidateTls12SignatureAlgorithms(config.X());
			}
			else if (config.O("ALPNExtension"))
			{
				if (config.i())
				{
					return alpnExtension;
				}
				alpnExtension = config.X();
			}
			else if (config.O("AllowWeakDHKeys"))
			{
				if (config.i())
				{
					return Convert.ToString(allowWeakDhKeys);
				}
				allowWeakDhKeys = config.l();
			}
			else if (config.O("SSLIncludeCertChain"))
			{
				if (config.i())
				{
					return Convert.ToString(GetIncludeCertChain());
				}
				SetIncludeCertChain(config.l());
			}
			else if (config.O("SSLEnabledCipherSuites"))
			{
				if (config.i())
				{
					// Shares cipherSuiteList with "SSLAlgorithmList", so either name reads and
					// writes the same value.
					return GetCipherSuiteList();
				}
				SetCipherSuiteList(config.T());
			}
			else if (config.O("ReuseSSLSession"))
			{
				if (config.i())
				{
					return Convert.ToString(GetReuseSslSession());
				}
				SetReuseSslSession(config.l());
			}
			else if (config.O("SSLProvider"))
			{
				if (config.i())
				{
					return GetSslProvider() ?? "";
				}
				SetSslProvider(config.X());
			}
			else if (config.O("SSLCipherStrength"))
			{
				if (config.i())
				{
					return Convert.ToString(GetCipherStrength());
				}
				SetCipherStrength(config.G());
			}
			else if (config.O("SSLEnabledProtocols"))
			{
				if (config.i())
				{
					return Convert.ToString(GetEnabledProtocols());
				}
				SetEnabledProtocols(config.G());
			}
			else if (config.O("SSLClientMode"))
			{
				if (config.i())
				{
					return Convert.ToString(IsSslClientMode());
				}
				SetSslClientMode(config.l());
			}
			else if (config.O("UseDefaultCredentials"))
			{
				if (config.i())
				{
					return Convert.ToString(UsesDefaultCredentials());
				}
				SetUseDefaultCredentials(config.l());
			}
			else if (config.O("AcceptAnyServerCert"))
			{
				if (config.i())
				{
					return Convert.ToString(AcceptsAnyServerCert());
				}
				SetAcceptAnyServerCert(config.l());
			}
			else if (config.O("SSLEnableRenegotiation"))
			{
				if (config.i())
				{
					return Convert.ToString(IsRenegotiationEnabled());
				}
				SetRenegotiationEnabled(config.l());
			}
			else if (config.O("ExtendedProtection"))
			{
				if (config.i())
				{
					return Convert.ToString(extendedProtection);
				}
				extendedProtection = config.l();
			}
			else if (config.O("FirewallAutoDetect"))
			{
				// Recreates the settings object if SetFirewall(null) cleared it, so each firewall
				// setting still works. This branch and the ones after it do the same.
				if (firewall == null)
				{
					firewall = new FirewallSettings();
				}
				if (config.i())
				{
					return Convert.ToString(firewall.q());
				}
				firewall.T(config.l());
			}
			else if (config.O("FirewallType"))
			{
				if (firewall == null)
				{
					firewall = new FirewallSettings();
				}
				if (config.i())
				{
					return Convert.ToString(firewall.G());
				}
				firewall.A(config.G());
			}
			else if (config.O("FirewallHost"))
			{
				if (firewall == null)
				{
					firewall = new FirewallSettings();
				}
				if (config.i())
				{
					return firewall.P();
				}
				firewall.c(config.X());
			}
			else if (config.O("FirewallPort"))
			{
				if (firewall == null)
				{
					firewall = new FirewallSettings();
				}
				if (config.i())
				{
					return Convert.ToString(firewall.E());
				}
				firewall.l(config.G());
			}
			else if (config.O("FirewallUser"))
			{
				if (firewall == null)
				{
					firewall = new FirewallSettings();
				}
				if (config.i())
				{
					return firewall.X();
				}
				firewall.D(config.X());
			}
			else if (config.O("FirewallPassword"))
			{
				if (firewall == null)
				{
					firewall = new FirewallSettings();
				}
				if (config.i())
				{
					return firewall.H();
				}
				firewall.S(config.X());
			}
			else if (config.O("FirewallAuthorization"))
			{
				if (firewall == null)
				{
					firewall = new FirewallSettings();
				}
				if (config.i())
				{
					return firewall.m();
				}
				firewall.w(config.X());
			}
			else if (config.O("CloseStreamAfterTransfer"))
			{
				if (config.i())
				{
					return Convert.ToString(closeStreamAfterTransfer);
				}
				closeStreamAfterTransfer = config.l();
			}
			else if (config.O("UseSystemSSPI"))
			{
				if (config.i())
				{
					return Convert.ToString(useSystemSspi);
				}
				useSystemSspi = config.l();
			}
			else if (config.O("KerberosSPN"))
			{
				if (config.i())
				{
					return kerberosSpn;
				}
				kerberosSpn = config.X();
			}
			else if (config.O("TCPKeepAlive"))
			{
				if (config.i())
				{
					return Convert.ToString(GetTcpKeepAlive());
				}
				SetTcpKeepAlive(config.l());
			}
			else if (config.O("KeepAliveTime"))
			{
				if (config.i())
				{
					return Convert.ToString(GetKeepAliveTime());
				}
				SetKeepAliveTime(config.G());
			}
			else if (config.O("KeepAliveInterval"))
			{
				if (config.i())
				{
					return Convert.ToString(GetKeepAliveInterval());
				}
				SetKeepAliveInterval(config.G());
			}
			else if (config.O("LingerTime"))
			{
				if (config.i())
				{
					return Convert.ToString(GetLingerTime());
				}
				SetLingerTime(config.G());
			}
			else if (config.O("Linger"))
			{
				if (config.i())
				{
					return Convert.ToString(GetLinger());
				}
				SetLinger(config.l());
			}
			else if (config.O("NoLMResponseNTLMv1"))
			{
				if (config.i())
				{
					return Convert.ToString(noLmResponseNtlmV1);
				}
				noLmResponseNtlmV1 = config.l();
			}
			else if (config.O("UseNTLMV2"))
			{
				if (config.i())
				{
					return Convert.ToString(GetUseNtlmV2());
				}
				SetUseNtlmV2(config.l());
			}
			else if ((config.O("KerberosLog") || config.O("NegotiateLog")) && config.i())
			{
				if (ntlmSession != null)
				{
					return ntlmSession.i();
				}
			}
			else if (config.O("HTTPErrorEncoding"))
			{
				if (config.i())
				{
					return errorEncoding;
				}
				errorEncoding = config.X();
			}
			else if (config.O("ConnectionTimeout"))
			{
				if (config.i())
				{
					return Convert.ToString(connectionTimeout);
				}
				connectionTimeout = config.G();
			}
			else if (config.O("CACertFilePaths"))
			{
				if (config.i())
				{
					return caCertFilePaths ?? "";
				}
				caCertFilePaths = config.T();
			}
			else if (config.O("TLS13SignatureAlgorithms"))
			{
				if (config.i())
				{
					return tls13SignatureAlgorithms;
				}
				tls13SignatureAlgorithms = ValidateTls13SignatureAlgorithms(config.X());
			}
			else if (config.O("TLS13DHEGroups"))
			{
				if (config.i())
				{
					return tls13DheGroups;
				}
				tls13DheGroups = ValidateTls13DheGroups(config.X());
			}
			else if (config.O("ProxyExceptionsList"))
			{
				if (config.i())
				{
					return GetProxyExceptions();
				}
				SetProxyExceptions(config.T());
			}
			else
			{
				return base.GetConfigValue(config);
			}
			return "";
		}

		internal bool IsForceDisconnectOnExpiredContext()
		{
			bool value = engine.Nv();
			return value;
		}

		internal void SetForceDisconnectOnExpiredContext(bool value)
		{
			engine.Np(value);
		}

		public int GetConnectionTimeout()
		{
			int value = connectionTimeout;
			return value;
		}

		public void SetUseNtlmV2(bool value)
		{
			useNtlmV2 = value;
		}

		public bool GetUseNtlmV2()
		{
			bool value = useNtlmV2;
			return value;
		}

		public void SetIpv6Enabled(bool value)
		{
			engine.NI(value);
		}

		public bool IsIpv6Enabled()
		{
			bool value = engine.Ne();
			return value;
		}

		public void SetIpVersion(int value)
		{
			engine.Nk(value);
		}

		public string GetErrorEncoding()
		{
			string value = errorEncoding;
			return value;
		}

		/// <summary>
		/// Runs the queued dispatcher actions right away only when `bzh` is null.
		/// </summary>
		internal void ResetEventQueue()
		{
			base.S();
			if (bzh == null)
			{
				dispatcher.Execute();
			}
		}

		/// <summary>
		/// After the base wait, it checks a deadline of bzg + bzf * M against NowMillis while
		/// connected and disconnects once the deadline has passed. In the finally block, when
		/// ArrayHelper.U() is `bzh`, it runs engine.eB under the lock and then drains the
		/// dispatcher, even if the wait threw.
		/// </summary>
		internal override void WaitWithTimeout(int timeout)
		{
			try
			{
				base.WaitWithTimeout(timeout);
				if (bzf > 0 && bzg > 0L && IsConnected())
				{
					long remaining = bzg + bzf * M - ArrayUtil.NowMillis();
					if (remaining <= 0L)
					{
						OpenConnection(false, false);
					}
				}
			}
			finally
			{
				if ((object)ArrayHelper.U() == (object)bzh)
				{
					lock (bza)
					{
						engine.eB();
					}
					dispatcher.Execute();
					((PlatformInfo)this).i();
				}
			}
		}

		public bool GetCloseStreamAfterTransfer()
		{
			bool value = closeStreamAfterTransfer;
			return value;
		}

		public bool IsPaused()
		{
			bool value = this.paused;
			return value;
		}

		/// <summary>
		/// Pausing also turns receiving off when stopReceiveOnPause is set, which is the default.
		/// Unpausing does not turn it back on; SetReceiveEnabled must do that. The engine sees the
		/// change only while connected.
		/// </summary>
		public void SetPauseState(bool value)
		{
			lock (bza)
			{
				this.paused = value;
				if (value && stopReceiveOnPause)
				{
					SetReceiveEnabled(false);
				}
				if (state == 2)
				{
					engine.ea(value);
				}
			}
		}

		/// <summary>
		/// Allowed only when idle or closing (state 0 or 3). At other times it throws code 211.
		/// </summary>
		public void SetResolveOnProxy(bool value)
		{
			lock (bza)
			{
				if (state != 0 && state != 3)
				{
					throw new ConnectionException(211, "Action impossible in control's present state.");
				}
				resolveOnProxy = value;
			}
		}

		public bool GetResolveOnProxy()
		{
			bool value = resolveOnProxy;
			return value;
		}

		public void SetProxyExceptions(string value)
		{
			proxyExceptions = value;
		}

		public string GetProxyExceptions()
		{
			string value = proxyExceptions;
			return value;
		}

		public string GetKerberosSpn()
		{
			string value = kerberosSpn;
			return value;
		}

		public bool GetIncludeCertChain()
		{
			bool value = base.l() ? includeCertChainInternal : includeCertChain;
			return value;
		}

		/// <summary>
		/// Writes whichever of the two flags GetIncludeCertChain would read, so a set followed by a
		/// get round-trips.
		/// </summary>
		public void SetIncludeCertChain(bool value)
		{
			if (base.l())
			{
				includeCertChainInternal = value;
			}
			else
			{
				includeCertChain = value;
			}
		}

		public bool GetReuseSslSession()
		{
			bool value = reuseSslSession;
			return value;
		}

		public void SetReuseSslSession(bool value)
		{
			reuseSslSession = value;
		}

		/// <summary>
		/// Refused while connecting or connected. OnModeChanged is called only when the mode
		/// actually changes.
		/// </summary>
		public void SetSslMode(int mode)
		{
			lock (bza)
			{
				if (state == 1 || state == 2)
				{
					throw new ConnectionException(212, "Action impossible while connected.");
				}
				if (mode != sslMode)
				{
					sslMode = mode;
					OnModeChanged();
				}
			}
		}

		public int GetSslMode()
		{
			int value = sslMode;
			return value;
		}

		public bool IsSslEnabled()
		{
			bool value = sslMode != 3;
			return value;
		}

		/// <summary>
		/// Called at the start of every connect, so a mode of 0 always runs as 1. sslMode itself is
		/// left unchanged.
		/// </summary>
		internal virtual void NormalizeSslMode()
		{
			effectiveSslMode = sslMode == 0 ? 1 : sslMode;
		}

		public bool IsSslClientMode()
		{
			bool value = sslClientMode;
			return value;
		}

		public void SetSslClientMode(bool value)
		{
			sslClientMode = value;
		}

		public bool IsRenegotiationEnabled()
		{
			bool value = renegotiationEnabled;
			return value;
		}

		public void SetRenegotiationEnabled(bool value)
		{
			renegotiationEnabled = value;
		}

		public bool UsesDefaultCredentials()
		{
			bool value = useDefaultCredentials;
			return value;
		}

		public void SetUseDefaultCredentials(bool value)
		{
			useDefaultCredentials = value;
		}

		public TlsCertificate GetCachedCertificate()
		{
			TlsCertificate value = cachedCertificate;
			return value;
		}

		public TlsCertificate GetSslCertificate()
		{
			TlsCertificate value = sslCertificate;
			return value;
		}

		/// <summary>
		/// Null clears the certificate. A non-null one is rejected with code 223 when CK() returns
		/// false, or with code 281 when PlatformInfo.byw is set and Cu() is IntPtr.Zero; it is
		/// stored only if both checks pass.
		/// </summary>
		public void SetSslCertificate(TlsCertificate certificate)
		{
			if (certificate != null)
			{
				if (!certificate.CK())
				{
					throw new ConnectionException(223, "SSLCert must have a private key.");
				}
				if (PlatformInfo.byw && certificate.Cu() == IntPtr.Zero)
				{
					throw new ConnectionException(281, "SSLCert must have an X509 certificate.");
				}
			}
			sslCertificate = certificate;
		}

		/// <summary>
		/// "Internal", as matched by StringUtil.E, clears the static PlatformInfo.byw and returns
		/// without touching sslProvider. Any other value sets byw and stores the provider. Because
		/// byw is static, the choice applies to every instance.
		/// </summary>
		public void SetSslProvider(string provider)
		{
			lock (bza)
			{
				if (StringUtil.E(provider, "Internal"))
				{
					PlatformInfo.byw = false;
					return;
				}
				PlatformInfo.byw = true;
				sslProvider = ByteUtil.H(provider);
			}
		}

		/// <summary>
		/// Reports "Internal" when base.l() is true. The default "*" is shown as a fixed provider
		/// name; any other value is returned as stored.
		/// </summary>
		public string GetSslProvider()
		{
			string text;
			if (base.l())
			{
				text = "Internal";
			}
			else if (sslProvider.Equals("*"))
			{
				text = "Microsoft Unified Security Protocol Provider";
			}
			else
			{
				text = sslProvider;
			}
			return text;
		}

		public void SetAcceptAnyServerCert(bool value)
		{
			acceptAnyServerCert = value;
		}

		public bool AcceptsAnyServerCert()
		{
			bool value = acceptAnyServerCert;
			return value;
		}

		public virtual void OnSecureModeChanged(bool secure)
		{
		}

		public virtual bool SupportsAdvancedTls()
		{
			bool value = false;
			return value;
		}

		public TlsCertificate GetServerCertificate()
		{
			TlsCertificate value = serverCertificate;
			return value;
		}

		public void SetCipherStrength(int value)
		{
			cipherStrength = value;
		}

		public int GetCipherStrength()
		{
			int value = cipherStrength;
			return value;
		}

		public string GetCipherSuiteList()
		{
			string value = cipherSuiteList;
			return value;
		}

		public void SetCipherSuiteList(string value)
		{
			cipherSuiteList = value;
		}

		/// <summary>
		/// Stores the value as given. When every bit of mask 12288 is set, X(true) is called first.
		/// </summary>
		public void SetEnabledProtocols(int value)
		{
			if ((value & 12288) == 12288)
			{
				this.X(true);
			}
			enabledProtocols = value;
		}

		public int GetEnabledProtocols()
		{
			int value = enabledProtocols;
			return value;
		}

		public void SetSecurityFlags(int value)
		{
			securityFlags = value;
		}

		public int GetSecurityFlags()
		{
			int value = securityFlags;
			return value;
		}

		/// <summary>
		/// Any exception from the native library call yields false.
		/// </summary>
		public bool IsCfAvailable()
		{
			try
			{
				return nsoftware.Sys.Internal.Public.CFLib.IsCFAvailable();
			}
			catch (Exception)
			{
				return false;
			}
		}

		/// <summary>
		/// Errors are swallowed and no value is reported. Callers seed the ref arguments with ""
		/// and -1 and treat them as "not found".
		/// </summary>
		public void QueryMacProxy(string url, ref string proxyHost, ref int proxyPort)
		{
			try
			{
				nsoftware.Sys.Internal.Public.CFLib.GetMacProxy(url, ref proxyHost, ref proxyPort);
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Only allowed while idle (state 0), because the engine must not already own a connection.
		/// </summary>
		public virtual void AttachSocket(Socket socket)
		{
			lock (bza)
			{
				if (state != 0)
				{
					throw new ConnectionException(211, "Action impossible in control's present state.");
				}
				engine.eI((object)socket);
			}
		}

		public void Connect()
		{
			ConnectWithOptions(true);
		}

		/// <summary>
		/// Blocking read of one line, or of responseLength bytes when positive, while connected.
		/// Setting responseText to null puts ProcessIncomingData into collecting mode, and that
		/// method disables receiving again once the text is ready. The loop calls LV until the text
		/// arrives. If the connection drops, it throws the stored error or code 32000.
		/// </summary>
		internal string ReadResponse(int length, string encoding)
		{
			if (state != 2)
			{
				throw new ConnectionException(1117, "Action impossible while not connected.");
			}
			responseLength = length;
			responseEncoding = encoding;
			responseText = null;
			lineBuffer.O();
			lineBuffer.O(base.x.j());
			SetReceiveEnabled(true);
			while (responseText == null)
			{
				if (!IsConnected())
				{
					throw base.e == null ? new ConnectionException(32000, "Connection closed.") : base.e;
				}
				this.LV();
			}
			responseLength = 0;
			responseEncoding = null;
			string result = responseText;
			return result;
		}

		public virtual FirewallSettings GetFirewall()
		{
			FirewallSettings result = firewall;
			return result;
		}

		/// <summary>
		/// Stores a clone, so later changes to the caller's object do not affect an open
		/// connection. If Clone throws, the caller's object is kept instead. Null turns proxying
		/// off, because every proxy path checks for null.
		/// </summary>
		public virtual void SetFirewall(FirewallSettings settings)
		{
			lock (bza)
			{
				if (state != 0 && state != 3)
				{
					throw new ConnectionException(211, "Action impossible in control's present state.");
				}
				if (settings != null)
				{
					try
					{
						firewall = (FirewallSettings)settings.Clone();
					}
					catch (Exception)
					{
						firewall = settings;
					}
					firewall.f(false);
				}
				else
				{
					firewall = null;
				}
			}
		}

		public byte[] GetFirewallData()
		{
			byte[] result = firewallData;
			return result;
		}

		/// <summary>
		/// Copies the requested range into a new array, so the caller may reuse its buffer. A null
		/// array stores the empty default. Only allowed in state 0 or 3.
		/// </summary>
		public void SetFirewallData(byte[] data, int offset, int length)
		{
			lock (bza)
			{
				if (state != 0 && state != 3)
				{
					throw new ConnectionException(211, "Action impossible in control's present state.");
				}
				if (data == null)
				{
					firewallData = PlatformInfo.byt;
				}
				else
				{
					firewallData = new byte[length];
					ArrayUtil.Copy(data, offset, firewallData, 0, length);
				}
			}
		}

		public void SetFirewallData(byte[] data)
		{
			SetFirewallData(data, 0, data == null ? 0 : data.Length);
		}

		public virtual void SetLocalHost(string value)
		{
			lock (bza)
			{
				if (state != 0 && state != 3)
				{
					string text = "Cannot change the LocalHost at this time. A connection is in progress.";
					throw new ConnectionException(107, text);
				}
				localHost = value;
				engine.NN(ByteUtil.H(value));
			}
		}

		/// <summary>
		/// While connected, a non-empty localHost, set by the user or by a SOCKS5 BIND reply, is
		/// returned instead of the engine's value.
		/// </summary>
		public virtual string GetLocalHost()
		{
			string result;
			lock (bza)
			{
				result = state == 2 && localHost.Length > 0 ? localHost : engine.NJ();
			}
			return result;
		}

		public virtual void SetLocalPort(int value)
		{
			lock (bza)
			{
				if (state != 0 && state != 3)
				{
					string text = "Cannot change the LocalPort at this time. A connection is in progress.";
					throw new ConnectionException(106, text);
				}
				engine.NW(value);
			}
		}

		/// <summary>
		/// Same rule as GetLocalHost: a non-zero localPort wins only in state 2.
		/// </summary>
		public virtual int GetLocalPort()
		{
			int result;
			lock (bza)
			{
				result = state == 2 && localPort != 0 ? localPort : engine.Nu();
			}
			return result;
		}

		public void SetRemoteHost(string value)
		{
			lock (bza)
			{
				if (state != 0 && state != 3)
				{
					string text = "Cannot change the RemoteHost at this time. A connection is in progress.";
					throw new ConnectionException(101, text);
				}
				remoteHost = ByteUtil.H(value);
			}
		}

		public string GetRemoteHost()
		{
			string result = remoteHost;
			return result;
		}

		public void SetRemotePort(int value)
		{
			lock (bza)
			{
				if (state != 0 && state != 3)
				{
					string text = "Cannot change the RemotePort at this time. A connection is in progress.";
					throw new ConnectionException(100, text);
				}
				remotePort = value;
			}
		}

		public int GetRemotePort()
		{
			int result = remotePort;
			return result;
		}

		internal void ResetHandshakeState()
		{
			base.H();
			handshakeState = 0;
		}

		/// <summary>
		/// connect=false disconnects. A timer is involved when `bzd` is positive, or when
		/// connecting with a connectionTimeout. If base.k is still 0, the handshake timer is reset
		/// here and base.k is cleared again in finally, so nested calls do not restart it.
		/// </summary>
		public void ConnectWithOptions(bool connect)
		{
			lock (bza)
			{
				bool useTimeout = bzd > 0 || connect && connectionTimeout > 0;
				bool resetTimer = useTimeout && base.k == 0L;
				if (connect)
				{
					// Connecting twice is refused: state 1 gives code 1105 and state 2 gives code
					// 104.
					if (state == 1)
					{
						throw new ConnectionException(1105, "Already connecting. If you want to reconnect, close the current connection first.");
					}
					if (state == 2)
					{
						throw new ConnectionException(104, "Already connected. If you want to reconnect, close the current connection first.");
					}
					if (resetTimer)
					{
						ResetHandshakeState();
					}
					else
					{
						handshakeState = 0;
					}
				}
				try
				{
					OpenConnection(connect, useTimeout);
				}
				finally
				{
					if (resetTimer)
					{
						base.k = 0L;
						if (base.f)
						{
							ResetEventQueue();
						}
					}
				}
			}
		}

		/// <summary>
		/// Core connect and disconnect. During a blocking connect with connectionTimeout set, `bzd`
		/// takes that value, for example 30 over 0, and the finally block restores it (and base.k
		/// when `bze` is set). In mode 1 it then loops on LV until `state` leaves its starting
		/// value and no TLS negotiation is running.
		/// </summary>
		internal void OpenConnection(bool connect, bool waitForCompletion)
		{
			int savedTimeout = bzd;
			long savedStart = base.k;
			bool timeoutChanged = false;
			if (connect && waitForCompletion && connectionTimeout > 0)
			{
				bzd = connectionTimeout;
				timeoutChanged = true;
				ResetHandshakeState();
			}
			try
			{
				if (connect)
				{
					NormalizeSslMode();
					// Auto-detection runs only when firewall.q() is set and not yet connected.
					// When ProxyUtil.G returns true, the type is forced to 0 (direct); otherwise
					// DetectSystemProxy may fill in a proxy.
					if (!IsConnected() && firewall != null && firewall.q())
					{
						if (!ProxyUtil.G(remoteHost, remotePort, null))
						{
							DetectSystemProxy();
						}
						else
						{
							firewall.A(0);
						}
					}
					// A target matching the exceptions list connects directly even when a proxy is
					// configured. firewall.P is given the negated result.
					bool bypassProxy = ProxyUtil.V(GetProxyExceptions(), remoteHost, remotePort, null);
					if (firewall != null)
					{
						firewall.P(!bypassProxy);
					}
					if (firewall != null && firewall.G() != 0 && !bypassProxy)
					{
						engine.Ng(firewall.P());
						engine.NM(firewall.E());
					}
					else
					{
						engine.Ng(remoteHost);
						engine.NM(remotePort);
					}
					// Clears the previous session info and line buffer before the new attempt, so
					// stale data from a prior connection is not reused.
					sessionInfo = "";
					state = 1;
					proxyState = 0;
					lineBuffer.O();
					O(null);
					engine.ek(true);
				}
				else
				{
					// Closing an idle client just tells the engine to close and returns, without
					// entering state 3.
					if (state == 0)
					{
						engine.oa(false, false);
						return;
					}
					state = 3;
				}
				connectMode = waitForCompletion ? 1 : 2;
				int startState = state;
				try
				{
					engine.oa(connect, waitForCompletion);
				}
				catch (ConnectionException)
				{
					state = 0;
					throw;
				}
				if (connectMode == 1)
				{
					while (startState == state || negotiating)
					{
						try
						{
							LV();
						}
						catch (ConnectionException)
						{
							state = 0;
							engine.oa(false, false);
							throw;
						}
					}
				}
			}
			finally
			{
				if (timeoutChanged)
				{
					bzd = savedTimeout;
					if (bze)
					{
						base.k = savedStart;
					}
				}
			}
		}

		/// <summary>
		/// Null or blank input gives "". Each comma-separated entry must be a hash-signature pair
		/// from fixed lists, compared case-insensitively, and "all" is allowed on either side. For
		/// example, "SHA256-ecdsa" passes, while "sha256" (one part) and "sha3-rsa" throw code 202.
		/// The trimmed input is returned with its case kept.
		/// </summary>
		private string ValidateTls12SignatureAlgorithms(string value)
		{
			if (value == null)
			{
				return "";
			}
			value = value.Trim();
			if (value.Length == 0)
			{
				return "";
			}
			string[] entries = ByteUtil.S(value, ",", true, false);
			for (int i = 0; i < entries.Length; i++)
			{
				string[] parts = ByteUtil.S(entries[i], "-", true, false);
				if (parts.Length != 2)
				{
					throw new ConnectionException(202, "Invalid TLS12SignatureAlgorithms value '" + entries[i] + "'.");
				}
				string hash = parts[0].Trim().ToLower();
				string signature = parts[1].Trim().ToLower();
				bool hashValid = hash.Equals("none") || hash.Equals("md5") || hash.Equals("sha1") || hash.Equals("sha224") || hash.Equals("sha256") || hash.Equals("sha384") || hash.Equals("sha512") || hash.Equals("all");
				bool signatureValid = signature.Equals("anonymous") || signature.Equals("rsa") || signature.Equals("dsa") || signature.Equals("ecdsa") || signature.Equals("all");
				if (!hashValid || !signatureValid)
				{
					throw new ConnectionException(202, "Invalid TLS12SignatureAlgorithms value '" + entries[i] + "'.");
				}
			}
			return value;
		}

		/// <summary>
		/// Null or blank input gives "". Each comma-separated entry must appear within the fixed
		/// text of accepted names, or code 202 is thrown.
		/// </summary>
		private string ValidateTls13SignatureAlgorithms(string value)
		{
			if (value == null)
			{
				return "";
			}
			value = value.Trim();
			if (value.Length == 0)
			{
				return "";
			}
			string[] entries = ByteUtil.S(value, ",", true, false);
			for (int i = 0; i < entries.Length; i++)
			{
				if (!"rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512".Contains(entries[i]))
				{
					throw new ConnectionException(202, "Invalid TLS13SignatureAlgorithms value '" + entries[i] + "'.");
				}
			}
			return value;
		}

		/// <summary>
		/// Same checks as the TLS 1.3 signature list, against a wider set of ffdhe group names than
		/// the default value holds.
		/// </summary>
		private string ValidateTls13DheGroups(string value)
		{
			if (value == null)
			{
				return "";
			}
			value = value.Trim();
			if (value.Length == 0)
			{
				return "";
			}
			string[] entries = ByteUtil.S(value, ",", true, false);
			for (int i = 0; i < entries.Length; i++)
			{
				if (!"ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192".Contains(entries[i]))
				{
					throw new ConnectionException(202, "Invalid TLS13DHEGroups value '" + entries[i] + "'.");
				}
			}
			return value;
		}

		/// <summary>
		/// When PlatformInfo.V() is true and the CF library loads, it first asks the system for an
		/// HTTPS proxy (type 1) and then for a SOCKS proxy (type 3), stopping at the first hit.
		/// Otherwise it scans the ';'-separated text from ProxyUtil.WW for entries starting with
		/// "socks=" that contain ':', so the last such entry wins. A non-numeric port makes
		/// int.Parse throw. With no match, the firewall settings are left unchanged.
		/// </summary>
		private void DetectSystemProxy()
		{
			if (PlatformInfo.V() && IsCfAvailable())
			{
				string proxyHost = "";
				int proxyPort = -1;
				QueryMacProxy("https://" + remoteHost, ref proxyHost, ref proxyPort);
				if (proxyHost.Length > 0 && proxyPort > -1)
				{
					firewall.c(proxyHost);
					firewall.l(proxyPort);
					firewall.A(1);
					return;
				}
				QueryMacProxy("socks://" + remoteHost + ":" + remotePort, ref proxyHost, ref proxyPort);
				if (proxyHost.Length > 0 && proxyPort > -1)
				{
					firewall.c(proxyHost);
					firewall.l(proxyPort);
					firewall.A(3);
					return;
				}
			}
			if (ProxyUtil.S(raiseProxyReadErrors))
			{
				StringTokenizer tokens = new StringTokenizer(ProxyUtil.WW(raiseProxyReadErrors), ";");
				string socksHost = "";
				int socksPort = -1;
				while (tokens.f())
				{
					string entry = tokens.S();
					int equalsIndex = entry.IndexOf("=");
					int colonIndex = entry.IndexOf(":");
					if (equalsIndex > -1 && colonIndex > -1 && entry.StartsWith("socks="))
					{
						socksHost = ByteUtil.V(entry, equalsIndex + 1, colonIndex);
						socksPort = int.Parse(ByteUtil.LA(entry, colonIndex + 1).Trim());
					}
				}
				if (socksHost.Length > 0 && socksPort > -1)
				{
					firewall.c(socksHost);
					firewall.l(socksPort);
					firewall.A(3);
				}
			}
		}

		public void SetIsReconnecting(bool value)
		{
			reconnecting = value;
		}

		/// <summary>
		/// Only state 2 counts. A connection that is still negotiating a proxy or TLS reports
		/// false.
		/// </summary>
		public bool IsConnected()
		{
			bool result = state == 2;
			return result;
		}

		/// <summary>
		/// Always remembered. The engine is told only while connected, and StartSecureSession
		/// applies the remembered value when the connection completes.
		/// </summary>
		public void SetReceiveEnabled(bool value)
		{
			lock (bza)
			{
				receiveEnabled = value;
				if (state == 2)
				{
					engine.ek(value);
				}
			}
		}

		public bool IsReceiveEnabled()
		{
			bool result = receiveEnabled;
			return result;
		}

		/// <summary>
		/// The stored value goes through ByteUtil.i and is pushed to the engine only while
		/// connected. RestoreReceiveSettings reapplies it after a proxy handshake.
		/// </summary>
		public void SetPreamble(byte[] value)
		{
			lock (bza)
			{
				preamble = ByteUtil.i(value);
				if (state == 2)
				{
					engine.eC(preamble);
				}
			}
		}

		public byte[] GetPreamble()
		{
			byte[] result = preamble;
			return result;
		}

		/// <summary>
		/// Despite the name, this reads the stream and sends its contents. Buffers are the engine's
		/// out-buffer size, or 65536 when that is 0, and each is sent by SendSegment with flags 1
		/// until a read returns 0. A non-blocking engine is refused with code 702 unless base.m()
		/// is non-zero. Read IOExceptions become code 305, and closing the stream ignores its own
		/// IOException.
		/// </summary>
		public virtual void ReceiveStream(DataStream stream, bool closeStream)
		{
			try
			{
				try
				{
					if (!engine.NL() && base.m() == 0)
					{
						throw new ConnectionException(702, "This operation cannot be performed in a non-blocking manner.");
					}
					bool resetTimer = bzd > 0 && base.k == 0L;
					if (resetTimer)
					{
						ResetHandshakeState();
					}
					try
					{
						byte[] buffer = new byte[GetOutBufferSize() == 0 ? 65536 : GetOutBufferSize()];
						int bytesRead;
						while ((bytesRead = stream.QM(buffer, 0, buffer.Length)) > 0)
						{
							lock (bza)
							{
								SendSegment(buffer, 0, bytesRead, 1);
								if (countSentBytes)
								{
									sentBytes += bytesRead;
								}
							}
						}
					}
					finally
					{
						if (resetTimer)
						{
							base.k = 0L;
							if (base.f)
							{
								ResetEventQueue();
							}
						}
					}
				}
				catch (System.IO.IOException ex)
				{
					throw new ConnectionException(305, "Cannot read from stream: " + ConnectionException.GetMessage(ex));
				}
			}
			finally
			{
				try
				{
					if (closeStream && stream != null)
					{
						stream.pW();
					}
				}
				catch (System.IO.IOException)
				{
				}
			}
		}

		protected internal virtual void TryDisconnect()
		{
			try
			{
				OpenConnection(false, false);
			}
			catch (ConnectionException)
			{
			}
		}

		/// <summary>
		/// A null or empty buffer returns without checking the connection. Otherwise the call must
		/// be connected (code 1117) and is serialized with other sends by the lock.
		/// </summary>
		public virtual void SendBytes(byte[] data, int offset, int length)
		{
			this.countSentBytes = false;
			if (data != null && length != 0)
			{
				lock (bza)
				{
					if (state != 2)
					{
						throw new ConnectionException(1117, "Action impossible while not connected.");
					}
					bool resetTimer = bzd > 0 && base.k == 0L;
					if (resetTimer)
					{
						ResetHandshakeState();
					}
					try
					{
						engine.Yu(data, offset, length);
					}
					finally
					{
						if (resetTimer)
						{
							base.k = 0L;
							if (base.f)
							{
								ResetEventQueue();
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Splits the range into pieces of at most chunkSize bytes; for example, 150000 bytes at
		/// 65536 go out as 65536, 65536 and 18928. The connection is re-checked before each piece,
		/// so a drop throws after the earlier pieces have gone out. Holding the lock for the whole
		/// loop keeps other senders from interleaving.
		/// </summary>
		internal void SendChunked(byte[] data, int offset, int length, int flags, int chunkSize)
		{
			lock (bza)
			{
				while (length > 0)
				{
					if (state != 2)
					{
						throw new ConnectionException(1117, "Action impossible while not connected.");
					}
					int size = length > chunkSize ? chunkSize : length;
					engine.Qs(data, offset, size, flags);
					offset += size;
					length -= size;
				}
			}
		}

		/// <summary>
		/// A null array throws when its Length is read. Both wrappers use 65536-byte pieces.
		/// </summary>
		internal void SendBuffer(byte[] data, int flags)
		{
			SendChunked(data, 0, data.Length, flags, 65536);
		}

		internal void SendSegment(byte[] data, int offset, int length, int flags)
		{
			SendChunked(data, offset, length, flags, 65536);
		}

		public void SetMaxLineLength(int value)
		{
			lock (bza)
			{
				maxLineLength = value;
				engine.eZ(value);
			}
		}

		public int GetMaxLineLength()
		{
			int result = maxLineLength;
			return result;
		}

		public bool GetUseHttpPolicyFileMethod()
		{
			bool result = engine.eh();
			return result;
		}

		public void SetUseHttpPolicyFileMethod(bool value)
		{
			lock (bza)
			{
				engine.eB(value);
			}
		}

		public void SetLinger(bool value)
		{
			lock (bza)
			{
				engine.Nt(value);
			}
		}

		public bool GetLinger()
		{
			bool result = engine.NW();
			return result;
		}

		public void SetLingerTime(int value)
		{
			lock (bza)
			{
				engine.NB(value);
			}
		}

		public int GetLingerTime()
		{
			int result = engine.Ng();
			return result;
		}

		public void SetTcpNoDelay(bool value)
		{
			lock (bza)
			{
				engine.NC(value);
			}
		}

		public bool GetTcpNoDelay()
		{
			bool result = engine.Nx();
			return result;
		}

		public void SetTcpKeepAlive(bool value)
		{
			lock (bza)
			{
				engine.NZ(value);
			}
		}

		public bool GetTcpKeepAlive()
		{
			bool result = engine.NI();
			return result;
		}

		public void SetKeepAliveTime(int value)
		{
			lock (bza)
			{
				engine.Wd(value);
			}
		}

		public int GetKeepAliveTime()
		{
			int result = engine.Nk();
			return result;
		}

		public void SetKeepAliveInterval(int value)
		{
			lock (bza)
			{
				engine.WQ(value);
			}
		}

		public int GetKeepAliveInterval()
		{
			int result = engine.Nt();
			return result;
		}

		public virtual void SetInBufferSize(int value)
		{
			lock (bza)
			{
				engine.WY(value);
			}
		}

		public int GetInBufferSize()
		{
			int result = engine.NB();
			return result;
		}

		public virtual void SetOutBufferSize(int value)
		{
			lock (bza)
			{
				engine.Wv(value);
			}
		}

		public int GetOutBufferSize()
		{
			int result = engine.Na();
			return result;
		}

		internal void SetMaxTransferRate(long value)
		{
			lock (bza)
			{
				engine.Ns(value);
			}
		}

		internal long GetMaxTransferRate()
		{
			long result = engine.ek();
			return result;
		}

		/// <summary>
		/// Besides the base timeout handling, it calls engine.Nx with true for any positive timeout
		/// and false for 0.
		/// </summary>
		public override void ApplyTimeoutSetting(int timeout)
		{
			base.ApplyTimeoutSetting(timeout);
			engine.Nx(timeout > 0);
		}

		/// <summary>
		/// Gives an empty string when ByteUtil.KP is true for the configured agent. Otherwise it
		/// gives a full header line with CRLF, ready to concatenate into any CONNECT request.
		/// </summary>
		private string BuildUserAgentHeader()
		{
			string userAgent = firewall.y();
			string header;
			if (!ByteUtil.KP(userAgent))
			{
				header = "User-Agent: " + userAgent + "\r\n";
			}
			else
			{
				header = "";
			}
			return header;
		}

		/// <summary>
		/// HTTP/1.0 CONNECT to the target. Basic credentials are added from firewall.m() as stored,
		/// only when non-empty. The extra firewallData goes after the header lines, and
		/// PlatformInfo.o is written last.
		/// </summary>
		private void SendHttpConnect()
		{
			string request = "CONNECT " + remoteHost + ":" + remotePort + " HTTP/1.0\r\n";
			string authorization = firewall.m();
			if (authorization.Length > 0)
			{
				request = request + "Proxy-Authorization: Basic " + authorization + "\r\n";
			}
			request += BuildUserAgentHeader();
			WriteBytes(ByteUtil.GetUtf8Bytes(request));
			if (firewallData.Length > 0)
			{
				WriteBytes(firewallData);
			}
			WriteBytes(PlatformInfo.o);
		}

		/// <summary>
		/// The first complete line, the status line, is saved without its trailing carriage return
		/// (13). Later lines are ignored until a blank line, which is empty or starts with 13,
		/// triggers the status check.
		/// </summary>
		private void ProcessHttpTunnelResponse(byte[] data, bool endOfLine)
		{
			int length = data.Length;
			if (firewallResponse == null)
			{
				if (endOfLine)
				{
					responseBuffer.G(data, 0, data.Length);
					int count = responseBuffer.A();
					if (responseBuffer.YO(count - 1) == 13)
					{
						count--;
						length--;
					}
					firewallResponse = responseBuffer.A(0, count);
				}
				else
				{
					responseBuffer.l(data);
				}
			}
			else if (endOfLine && (data.Length == 0 || data[0] == 13))
			{
				try
				{
					// Byte 9 of the saved status line is the first digit of the status code
					// ("HTTP/1.x NNN"): 50 is '2' (tunnel open). Any other code is rejected, and
					// a status line shorter than ten bytes throws and is reported as a firewall
					// error.
					if (firewallResponse[9] == 50)
					{
						CompleteConnection();
					}
					else
					{
						throw new ConnectionException(118, "Firewall error. " + ByteUtil.LD(firewallResponse, errorEncoding) + ".");
					}
				}
				catch (Exception)
				{
					throw new ConnectionException(118, "Firewall error. " + ByteUtil.LD(firewallResponse, errorEncoding) + ".");
				}
			}
			// length was reduced only when a trailing 13 was dropped, so the raw callback then
			// receives a copy without that byte.
			if (length == data.Length)
			{
				OnRawData(data);
			}
			else
			{
				OnRawData(ByteUtil.i(data, 0, length));
			}
		}

		/// <summary>
		/// Type 4 uses "NTLM" and any other type here, in practice 5, uses "Negotiate". The same
		/// text prefixes both the request header and the challenge in Proxy-Authenticate.
		/// </summary>
		private string GetProxyAuthScheme()
		{
			string scheme = firewall.G() == 4 ? "NTLM" : "Negotiate";
			return scheme;
		}

		/// <summary>
		/// Null when engine.NY() returns null; otherwise it is that object's channel binding. It is
		/// passed to every token the NTLM session generates.
		/// </summary>
		private object GetChannelBinding()
		{
			object binding = engine.NY() == null ? null : engine.NY().GetChannelBinding();
			return binding;
		}

		/// <summary>
		/// The first call builds the NTLM session with the current NTLMv2, SSPI and
		/// extended-protection settings and the server certificate; later calls reuse it. An empty
		/// challenge produces the first message, and a challenge produces the response. A null
		/// token gives "". CRLFs are removed so the token fits on one header line. Any failure is
		/// rethrown as code 0.
		/// </summary>
		internal string GenerateAuthToken(string scheme, string user, string password, string host, string challenge)
		{
			if (ntlmSession == null)
			{
				ntlmSession = new NtlmSession(false, useSystemSspi, extendedProtection);
				ntlmSession.S(GetUseNtlmV2());
				ntlmSession.i(GetServerCertificate());
			}
			string result;
			try
			{
				ntlmSession.D(noLmResponseNtlmV1);
				byte[] challengeBytes = ByteUtil.G(ByteUtil.Ki(challenge));
				byte[] token = ntlmSession.d(scheme, user, domain, password, host, challengeBytes, GetChannelBinding());
				if (token == null)
				{
					result = "";
				}
				else
				{
					string encoded = ByteUtil.z(ByteUtil.n(token));
					result = encoded.Replace("\r\n", "");
				}
			}
			catch (Exception ex)
			{
				throw new ConnectionException(0, ConnectionException.GetMessage(ex));
			}
			return result;
		}

		protected virtual void WriteBytes(byte[] data)
		{
			engine.No(data);
		}

		/// <summary>
		/// First leg of the NTLM/Negotiate CONNECT, with an empty challenge. proxyState 1 tells
		/// ProcessNtlmResponse to expect a status line next.
		/// </summary>
		private void SendNtlmConnect()
		{
			string token = GenerateAuthToken(GetProxyAuthScheme(), firewall.X(), firewall.H(), GetRemoteHost(), "");
			string request = "CONNECT " + remoteHost + ":" + remotePort + " HTTP/1.0\r\nProxy-Authorization: " + GetProxyAuthScheme() + " " + token + "\r\nProxy-Connection: Keep-Alive\r\n" + BuildUserAgentHeader() + "\r\n";
			WriteBytes(ByteUtil.GetUtf8Bytes(request));
			if (firewallData.Length > 0)
			{
				WriteBytes(firewallData);
			}
			proxyState = 1;
		}

		/// <summary>
		/// Sends a CONNECT without credentials to obtain the proxy's Digest challenge. proxyState 1
		/// makes the next line be read as a status line.
		/// </summary>
		private void SendDigestConnect()
		{
			string request = "CONNECT " + remoteHost + ":" + remotePort + " HTTP/1.0\r\nHost: " + remoteHost + ":" + remotePort + "\r\nContent-Length: 0\r\nProxy-Connection: Keep-Alive\r\nPragma: no-cache\r\n" + BuildUserAgentHeader() + "\r\n";
			WriteBytes(ByteUtil.GetUtf8Bytes(request));
			if (firewallData.Length > 0)
			{
				WriteBytes(firewallData);
			}
			proxyState = 1;
		}

		/// <summary>
		/// State machine: 1 status line, 2 headers, 7 chunk-size line, 3 body counting, 4 send the
		/// authenticated CONNECT, 5 final status, 6 done. Data is added to lineBuffer first; a
		/// partial line is held back only when engine.eL() is true. lineBuffer is cleared after
		/// each step.
		/// </summary>
		private void ProcessDigestResponse(byte[] data, bool endOfLine)
		{
			lineBuffer.l(data);
			if (!endOfLine && engine.eL())
			{
				return;
			}
			string line;
			int first;
			int second;
			string code;
			string reason;
			string name;
			string value;
			switch (proxyState)
			{
				case 1:
					line = lineBuffer.S();
					first = line.IndexOf(" ");
					second = line.IndexOf(" ", first + 1);
					code = StringUtil.b(line, first + 1, second);
					reason = StringUtil.U(line, second + 1);
					int status = int.Parse(code.Trim());
					// A 2xx reply means no authentication is needed, and 401 or 407 means a
					// challenge follows. Anything else disconnects, reports the line and throws
					// code 118.
					if (status != 401 && status != 407 && code[0] != '2')
					{
						OpenConnection(false, false);
						ReportError(118, line);
						throw new ConnectionException(118, "Firewall error while attempting digest authentication. Expected 401 or 407 but got: " + status + " " + reason);
					}
					lineBuffer.O();
					if (code[0] == '2')
					{
						proxyState = 6;
						engine.ea(savedPaused);
						engine.eC(savedPreamble);
						CompleteConnection();
					}
					else
					{
						proxyState = 2;
						contentLength = 0;
					}
					break;
				case 2:
					line = lineBuffer.S();
					// A blank line ends the headers. A chunked body goes to the size line (7);
					// otherwise the engine leaves line mode to count body bytes, and an empty body
					// jumps straight to sending credentials.
					if (line.Length == 0)
					{
						if (chunked)
						{
							proxyState = 7;
							break;
						}
						proxyState = 3;
						engine.ea(false);
						engine.eC(PlatformInfo.byt);
						if (contentLength == 0)
						{
							proxyState = 4;
							goto case 4;
						}
					}
					// When a body follows, the blank line is also passed to the header parser. It
					// matches no header name, so it changes nothing.
					name = HeaderParser.X(line);
					value = HeaderParser.n(line);
					if (StringUtil.E(name, "Content-Length"))
					{
						contentLength = int.Parse(value.Trim());
						bytesReceived = 0;
						chunked = false;
					}
					else if (StringUtil.E(name, "Proxy-Authenticate"))
					{
						// Only a Digest challenge is parsed. Other schemes offered in
						// Proxy-Authenticate are ignored.
						if (value.ToLower().Trim().StartsWith("digest"))
						{
							digestAuth.ParseChallenge(value);
						}
					}
					else if (StringUtil.E(name, "Transfer-Encoding"))
					{
						if (value.Length > 0 && StringUtil.E(value, "Chunked"))
						{
							chunked = true;
						}
					}
					break;
				case 7:
					try
					{
						// The size line is hexadecimal, so "1a" gives 26. A size of 0 ends the
						// body and leaves line mode.
						contentLength = int.Parse(lineBuffer.S().Trim(), NumberStyles.HexNumber);
						bytesReceived = 0;
						if (contentLength == 0)
						{
							engine.ea(false);
							engine.eC(PlatformInfo.byt);
							proxyState = 4;
						}
						else
						{
							proxyState = 3;
						}
					}
					catch (Exception ex)
					{
						throw new ConnectionException(118, "Failed to parse trunked length: " + ConnectionException.GetMessage(ex));
					}
					break;
				case 3:
					// Counts raw bytes. For example, Content-Length 120 arriving as 80 and then 40
					// reaches 120 on the second call and falls into case 4. A chunked body goes
					// back to the size line once the chunk is complete.
					bytesReceived += data.Length;
					if (!chunked && bytesReceived < contentLength)
					{
						break;
					}
					if (chunked)
					{
						if (bytesReceived >= contentLength)
						{
							proxyState = 7;
						}
						else
						{
							bytesReceived += 2;
						}
						break;
					}
					proxyState = 4;
					goto case 4;
				case 4:
					// Builds the Authorization value from the stored user and password and the
					// challenge parsed in state 2, then waits in state 5 for the final status.
					digestAuth.SetCredentials(firewall.X(), firewall.H());
					digestAuth.SetRequestInfo("CONNECT", firewall.A(), PlatformInfo.byt);
					string authorization = digestAuth.BuildAuthorizationHeader();
					string request = "CONNECT " + GetRemoteHost() + ":" + GetRemotePort() + " HTTP/1.0\r\nContent-Length: 0\r\nProxy-Connection: Keep-Alive\r\nPragma: no-cache\r\nProxy-Authorization: " + authorization + "\r\n" + BuildUserAgentHeader() + "\r\n";
					WriteBytes(ByteUtil.GetUtf8Bytes(request));
					proxyState = 5;
					break;
				case 5:
					line = lineBuffer.S();
					first = line.IndexOf(" ");
					second = line.IndexOf(" ", first + 1);
					code = StringUtil.b(line, first + 1, second);
					reason = StringUtil.U(line, second + 1);
					// Only the first digit is checked, so any 2xx opens the tunnel. Any other code
					// disconnects and throws code 118.
					if (code[0] != '2')
					{
						OpenConnection(false, false);
						ReportError(118, responseBuffer.S());
						throw new ConnectionException(118, "Firewall error after digest authentication. Expected a status code beginning with 2 but got: " + code + " " + reason);
					}
					lineBuffer.O();
					proxyState = 6;
					engine.ea(savedPaused);
					engine.eC(savedPreamble);
					CompleteConnection();
					break;
			}
			lineBuffer.O();
		}

		/// <summary>
		/// State machine: 1 status line, 2 headers, 6 chunk-size line, 3 body counting, 4 status
		/// after the authenticated CONNECT, 5 remaining headers until a blank line completes the
		/// tunnel. Partial lines are held in lineBuffer until an end of line arrives.
		/// </summary>
		private void ProcessNtlmResponse(byte[] data, bool endOfLine)
		{
			lineBuffer.l(data);
			if (!endOfLine)
			{
				return;
			}
			string line;
			int first;
			int second;
			string code;
			string reason;
			string name;
			string value;
			switch (proxyState)
			{
				case 1:
					line = lineBuffer.S();
					first = line.IndexOf(" ");
					second = line.IndexOf(" ", first + 1);
					code = StringUtil.b(line, first + 1, second);
					reason = StringUtil.U(line, second + 1);
					int status = int.Parse(code.Trim());
					if (status != 401 && status != 407 && code[0] != '2')
					{
						OpenConnection(false, false);
						ReportError(118, line);
						throw new ConnectionException(118, "Firewall error while attempting NTLM authentication. Expected 401 or 407 but got: " + status + " " + reason);
					}
					lineBuffer.O();
					// A 2xx here means the proxy needs no authentication, so the authentication
					// states are skipped and the remaining headers are read in state 5.
					proxyState = code[0] == '2' ? 5 : 2;
					return;
				case 2:
					line = lineBuffer.S();
					name = HeaderParser.X(line);
					value = HeaderParser.n(line);
					if (StringUtil.E(name, "Content-Length"))
					{
						contentLength = int.Parse(value.Trim());
						bytesReceived = 0;
					}
					else if (StringUtil.E(name, "Proxy-Authenticate"))
					{
						string scheme = GetProxyAuthScheme();
						// Keeps the text after the scheme name and one space as the challenge,
						// appended to responseBuffer for GenerateAuthToken. A header no longer
						// than that prefix is ignored.
						if (value.Length > scheme.Length + 1)
						{
							responseBuffer.r(StringUtil.U(value, scheme.Length + 1));
						}
					}
					else if (StringUtil.E(name, "Transfer-Encoding"))
					{
						if (value.Length > 0 && StringUtil.E(value, "Chunked"))
						{
							chunked = true;
						}
					}
					// An empty line ends the headers: state 6 for a chunked body, otherwise 3.
					// With Content-Length 0 the code jumps into state 3 at once, so the response
					// is sent without waiting for more data.
					if (endOfLine && data.Length == 0)
					{
						proxyState = chunked ? 6 : 3;
					}
					lineBuffer.O();
					if (proxyState == 3 && contentLength == 0)
					{
						goto case 3;
					}
					return;
				case 3:
					// Each body line counts as its length plus 2 for the CRLF. For example,
					// Content-Length 50 sent as one 48-byte line gives 48 + 2 = 50, which triggers
					// the response.
					bytesReceived += lineBuffer.A() + 2;
					lineBuffer.O();
					if (bytesReceived >= contentLength)
					{
						// After a non-empty chunk it returns to state 6 for the next size line. A
						// zero-size chunk leaves contentLength at 0, so the next line sends the
						// response.
						if (chunked && contentLength > 0)
						{
							proxyState = 6;
							return;
						}
						string token = GenerateAuthToken(GetProxyAuthScheme(), firewall.X(), firewall.H(), GetRemoteHost(), responseBuffer.S());
						string request = "CONNECT " + GetRemoteHost() + ":" + GetRemotePort() + " HTTP/1.0\r\nProxy-Authorization: " + GetProxyAuthScheme() + " " + token + "\r\nProxy-Connection: Keep-Alive\r\n" + BuildUserAgentHeader() + "\r\n";
						WriteBytes(ByteUtil.GetUtf8Bytes(request));
						chunked = false;
						bytesReceived = contentLength = 0;
						proxyState = 4;
					}
					return;
				case 6:
					if (lineBuffer.A() > 0)
					{
						contentLength = int.Parse(lineBuffer.S().Trim(), NumberStyles.HexNumber);
						bytesReceived = 0;
						proxyState = 3;
					}
					lineBuffer.O();
					return;
				case 4:
					line = lineBuffer.S();
					first = line.IndexOf(" ");
					second = line.IndexOf(" ", first + 1);
					code = StringUtil.b(line, first + 1, second);
					reason = StringUtil.U(line, second + 1);
					// Checks the reply to the authenticated CONNECT. Only a 2xx opens the tunnel;
					// anything else disconnects and throws code 118 with the collected text.
					if (code[0] != '2')
					{
						OpenConnection(false, false);
						ReportError(118, responseBuffer.S());
						throw new ConnectionException(118, "Firewall error after NTLM authentication. Expected a status code beginning with 2 but got: " + code + " " + reason);
					}
					lineBuffer.O();
					proxyState = 5;
					return;
				case 5:
					lineBuffer.O();
					// The tunnel counts as open only after the blank line that ends this final
					// header block.
					if (endOfLine && data.Length == 0)
					{
						CompleteConnection();
					}
					return;
				default:
					return;
			}
		}

		/// <summary>
		/// SOCKS4 takes only a numeric IPv4 address. A host that does not encode as one is resolved
		/// locally, and remoteHost is overwritten with the result. Any failure there becomes code
		/// 118, which SendSocks4aConnect uses to fall back.
		/// </summary>
		private void SendSocks4Connect()
		{
			byte[] address = EncodeSocksAddress(remoteHost);
			if (address[0] != 1)
			{
				try
				{
					remoteHost = ArrayHelper.V(remoteHost, IsIpv6Enabled());
					address = EncodeSocksAddress(remoteHost);
				}
				catch (Exception)
				{
					throw new ConnectionException(118, "Firewall error. Only resolved ip addresses are accepted.");
				}
			}
			byte[] user = ByteUtil.GetUtf8Bytes(firewall.X());
			// Layout: version 4, command 1 (connect), port high byte then low byte (1080 gives 4
			// and 56), four address bytes, user id, and a terminating 0. This is why the size is
			// the user length plus 9.
			byte[] request = new byte[user.Length + 9];
			request[0] = 4;
			request[1] = 1;
			request[2] = (byte)(remotePort >> 8);
			request[3] = (byte)(remotePort & 255);
			ArrayUtil.Copy(address, 1, request, 4, 4);
			ArrayUtil.Copy(user, 0, request, 8, user.Length);
			request[request.Length - 1] = 0;
			WriteBytes(request);
		}

		/// <summary>
		/// Byte 1 is the reply code, and 90 means granted. Other codes are looked up in
		/// Socks4Errors, with unknown codes reported as "&lt;not known&gt;", and any rejection
		/// throws code 118.
		/// </summary>
		private void ProcessSocks4Response(byte[] data, bool endOfLine)
		{
			if (data[1] == 90)
			{
				CompleteConnection();
			}
			else
			{
				string reason;
				try
				{
					reason = data[1] + ": " + Socks4Errors[data[1] - 90];
				}
				catch (Exception)
				{
					reason = data[1] + ": <not known>";
				}
				throw new ConnectionException(118, "Firewall error. " + reason + ".");
			}
		}

		/// <summary>
		/// Tries plain SOCKS4 first. Only a code 118 failure, meaning the host did not resolve to
		/// IPv4, falls back to SOCKS4a; any other error is rethrown.
		/// </summary>
		private void SendSocks4aConnect()
		{
			try
			{
				SendSocks4Connect();
			}
			catch (ConnectionException ex)
			{
				if (ex.O() != 118)
				{
					throw;
				}
				byte[] user = ByteUtil.GetUtf8Bytes(firewall.X());
				byte[] address = EncodeSocksAddress(remoteHost);
				int addressLength = address.Length;
				byte[] request = new byte[8 + user.Length + 1 + (addressLength - 2) + 1];
				request[0] = 4;
				request[1] = 1;
				request[2] = (byte)(remotePort >> 8);
				request[3] = (byte)(remotePort & 255);
				request[4] = request[5] = request[6] = 0;
				request[7] = 1;
				ArrayUtil.Copy(user, 0, request, 8, user.Length);
				request[8 + user.Length] = 0;
				ArrayUtil.Copy(address, 2, request, 9 + user.Length, addressLength - 2);
				request[request.Length - 1] = 0;
				WriteBytes(request);
			}
		}

		/// <summary>
		/// SOCKS5 greeting offering two methods: 0 (no authentication) and 2 (user name and
		/// password). The proxy's choice arrives in byte 1 of its 2-byte reply.
		/// </summary>
		private void SendSocks5Greeting()
		{
			byte[] request = new byte[4];
			request[0] = 5;
			request[1] = 2;
			request[2] = 0;
			request[3] = 2;
			WriteBytes(request);
		}

		/// <summary>
		/// User name and password sub-negotiation, version 1, with each value preceded by its
		/// length in one byte.
		/// </summary>
		private void SendSocks5Credentials()
		{
			byte[] user = ByteUtil.GetUtf8Bytes(firewall.X());
			byte[] password = ByteUtil.GetUtf8Bytes(firewall.H());
			byte[] request = new byte[3 + user.Length + password.Length];
			request[0] = 1;
			request[1] = (byte)user.Length;
			ArrayUtil.Copy(user, 0, request, 2, user.Length);
			request[2 + user.Length] = (byte)password.Length;
			ArrayUtil.Copy(password, 0, request, 3 + user.Length, password.Length);
			WriteBytes(request);
		}

		private byte[] EncodeSocksAddress(string host)
		{
			StringTokenizer tokens = new StringTokenizer(host, ".");
			byte[] address = new byte[5];
			address[0] = 1;
			int index = 1;
			while (tokens.f())
			{
				try
				{
					if (index > 4)
					{
						index = 6;
						break;
					}
					address[index++] = (byte)int.Parse(tokens.S().Trim());
				}
				catch (FormatException)
				{
					index = 6;
				}
			}
			if (index == 1 || index == 6)
			{
				byte length = (byte)host.Length;
				address = new byte[length + 2];
				address[0] = 3;
				address[1] = length;
				ArrayUtil.Copy(ByteUtil.GetUtf8Bytes(host), 0, address, 2, length);
			}
			return address;
		}

		/// <summary>
		/// Setting boundAddress to null makes a plain CONNECT reply complete without decoding its
		/// address. With resolveOnProxy, the endpoints are cleared so the BIND replies can fill
		/// them in.
		/// </summary>
		private void SendSocks5Request()
		{
			boundAddress = null;
			engine.eZ(5);
			if (resolveOnProxy)
			{
				localHost = "";
				localPort = 0;
				remoteHost = "";
				remotePort = 0;
				SendSocks5Bind();
			}
			else
			{
				SendSocks5Connect();
			}
		}

		/// <summary>
		/// Version 5, command 1 (connect), reserved 0, the encoded address, then the port high byte
		/// first. An IPv4 target therefore gives a 10-byte request.
		/// </summary>
		private void SendSocks5Connect()
		{
			byte[] address = EncodeSocksAddress(remoteHost);
			int length = address.Length;
			byte[] request = new byte[length + 5];
			request[0] = 5;
			request[1] = 1;
			request[2] = 0;
			ArrayUtil.Copy(address, 0, request, 3, length);
			request[3 + length] = (byte)(remotePort >> 8);
			request[4 + length] = (byte)(remotePort & 255);
			WriteBytes(request);
		}

		/// <summary>
		/// BIND request with an empty domain address and port 0, so the proxy chooses where to
		/// listen. The result is the 7 bytes 5,2,0,3,0,0,0.
		/// </summary>
		private void SendSocks5Bind()
		{
			byte[] address = EncodeSocksAddress("");
			int length = address.Length;
			byte[] request = new byte[length + 5];
			request[0] = 5;
			request[1] = 2;
			request[2] = 0;
			ArrayUtil.Copy(address, 0, request, 3, length);
			request[3 + length] = 0;
			request[4 + length] = 0;
			WriteBytes(request);
		}

		/// <summary>
		/// Takes the address type and the first address byte from the reply header and works out
		/// how many bytes remain. IPv4 needs 3 address bytes plus 2 port bytes (5), a domain needs
		/// its length plus 2, and IPv6 needs 15 plus 2 (17). Unknown types throw code 118. The text
		/// prefix is kept only for BIND, where the address matters.
		/// </summary>
		private void ReadSocks5AddressHeader(byte addressType, byte firstByte)
		{
			int length;
			string prefix;
			switch (addressType)
			{
				case 1:
					prefix = (firstByte & 255) + ".";
					length = 5;
					break;
				case 3:
					prefix = "";
					length = (byte)(firstByte + 2);
					break;
				case 4:
					prefix = ByteUtil.l(firstByte) + ":";
					length = 17;
					break;
				default:
					throw new ConnectionException(118, "Firewall error. " + ByteUtil.V(firewallResponse) + ".");
			}
			if (resolveOnProxy)
			{
				boundAddress = prefix;
			}
			proxyState = 4;
			engine.eZ(length);
		}

		private void ProcessSocks5Address(byte[] data)
		{
			if (boundAddress == null)
			{
				CompleteConnection();
				return;
			}
			int port;
			int offset;
			try
			{
				if (boundAddress.EndsWith("."))
				{
					offset = 3;
					boundAddress = boundAddress + (data[0] & 255) + "." + (data[1] & 255) + "." + (data[2] & 255);
				}
				else if (boundAddress.Length == 0)
				{
					offset = data.Length - 2;
					boundAddress = ByteUtil.BN(data, 0, offset);
				}
				else
				{
					for (offset = 0; offset < 15; offset++)
					{
						boundAddress += ByteUtil.l(data[offset]);
						if (offset < 14)
						{
							boundAddress += ":";
						}
					}
				}
				port = (data[offset] & 255) << 8 | data[offset + 1] & 255;
			}
			catch (Exception)
			{
				throw new ConnectionException(118, "Firewall error. " + ByteUtil.V(firewallResponse) + ".");
			}
			if (localHost.Length == 0)
			{
				localHost = boundAddress;
				localPort = port;
				proxyState = 3;
			}
			else
			{
				remoteHost = boundAddress;
				remotePort = port;
				CompleteConnection();
			}
			boundAddress = null;
		}

		/// <summary>
		/// Drives the SOCKS5 exchange with proxyState: 1 method choice, 2 authentication result, 3
		/// reply header, 4 rest of the bound address.
		/// </summary>
		private void ProcessSocks5Response(byte[] data, bool endOfLine)
		{
			switch (proxyState)
			{
				case 1:
					if (data[1] == 2)
					{
						proxyState = 2;
						SendSocks5Credentials();
					}
					else if (data[1] == 0)
					{
						proxyState = 3;
						SendSocks5Request();
					}
					else
					{
						// 255 means the proxy accepted no offered method; the step counter is
						// reset before throwing. Any other unexpected method also fails with code
						// 118.
						if (data[1] == 255)
						{
							proxyState = 0;
						}
						throw new ConnectionException(118, "Firewall error. Authentication method not accepted by server.");
					}
					break;
				case 2:
					if (data[1] == 0)
					{
						proxyState = 3;
						SendSocks5Request();
					}
					else
					{
						throw new ConnectionException(118, "Firewall error. User " + firewall.X() + " not accepted.");
					}
					break;
				case 3:
					if (data[1] == 0)
					{
						ReadSocks5AddressHeader(data[3], data[4]);
					}
					else
					{
						string reason;
						try
						{
							// Codes 1 to 8 have texts; anything larger fails the lookup and is
							// reported as "Unassigned".
							reason = data[1] + ": " + Socks5Errors[data[1]];
						}
						catch (Exception)
						{
							reason = data[1] + ": Unassigned";
						}
						throw new ConnectionException(118, "Firewall error." + reason + ".");
					}
					break;
				case 4:
					ProcessSocks5Address(data);
					break;
			}
		}

		/// <summary>
		/// Writes back the preamble, line length and pause settings that the proxy handshakes
		/// replaced, before data reaches the user.
		/// </summary>
		private void RestoreReceiveSettings()
		{
			engine.eC(preamble);
			engine.eZ(maxLineLength);
			engine.ea(this.paused);
		}

		/// <summary>
		/// An error here is reported as a failed connect. Otherwise, with a proxy active, the
		/// engine's pause and preamble are saved and the first proxy message for the type is sent:
		/// 1 HTTP, 8 Digest, 4 or 5 NTLM/Negotiate, 2 SOCKS4, 6 SOCKS4a, 3 SOCKS5. Without a proxy
		/// the connection completes at once. Failures record the error, reset the state in blocking
		/// mode so OpenConnection stops waiting, and close the engine.
		/// </summary>
		internal void OnConnectionCompleted(ConnectionException error)
		{
			if (error != null)
			{
				ReportStatus("Remote host disconnected.", error);
				O(error);
				OnConnectResult(error);
				return;
			}
			q();
			LS();
			try
			{
				if (firewall != null && firewall.G() != 0 && firewall.j())
				{
					savedPaused = engine.eL();
					savedPreamble = engine.ee();
					engine.ea(false);
					switch (firewall.G())
					{
						case 1:
							engine.eC(PlatformInfo.g);
							responseBuffer.O();
							firewallResponse = null;
							SendHttpConnect();
							break;
						case 8:
							engine.ea(true);
							responseBuffer.O();
							firewallResponse = null;
							digestAuth.Initialize();
							SendDigestConnect();
							break;
						case 4:
						case 5:
							engine.ea(true);
							responseBuffer.O();
							firewallResponse = null;
							SendNtlmConnect();
							break;
						case 2:
							engine.eC(PlatformInfo.byt);
							// The SOCKS4 and SOCKS4a replies are 8 bytes and the SOCKS5 greeting
							// reply is 2 bytes, which is why the engine gets engine.eZ(8) or
							// engine.eZ(2) and an empty preamble first.
							engine.eZ(8);
							SendSocks4Connect();
							break;
						case 6:
							engine.eC(PlatformInfo.byt);
							engine.eZ(8);
							SendSocks4aConnect();
							break;
						case 3:
							proxyState = 1;
							engine.eC(PlatformInfo.byt);
							engine.eZ(2);
							SendSocks5Greeting();
							break;
					}
				}
				else
				{
					CompleteConnection();
				}
			}
			catch (ConnectionException ex)
			{
				O(ex);
				if (connectMode == 1)
				{
					state = 0;
				}
				try
				{
					engine.oa(false, false);
				}
				catch (ConnectionException)
				{
				}
			}
		}

		/// <summary>
		/// Drops everything once base.e is set. While connected, data feeds a pending ReadResponse
		/// or the receive stream and is also delivered to OnDataReceived or DeliverInChunks. Before
		/// that, data goes to the proxy handler for the firewall type.
		/// </summary>
		internal void ProcessIncomingData(byte[] data, bool endOfLine)
		{
			if (base.e != null)
			{
				return;
			}
			if (state == 2)
			{
				if (responseText == null)
				{
					lineBuffer.l(data);
					// Completes on an end of line, or once responseLength bytes have collected.
					// Without an encoding the buffer's own text conversion is used.
					if (endOfLine || responseLength > 0 && lineBuffer.A() >= responseLength)
					{
						if (responseEncoding == null)
						{
							responseText = lineBuffer.X();
						}
						else
						{
							responseText = ByteUtil.LD(lineBuffer.E(), responseEncoding);
						}
						lineBuffer.O();
						SetReceiveEnabled(false);
					}
				}
				else
				{
					try
					{
						if (receiveStream != null)
						{
							receiveStream.pg(data);
						}
					}
					catch (Exception ex)
					{
						O(ex);
					}
				}
				if (dataChunkSize > 0)
				{
					DeliverInChunks(data, endOfLine);
				}
				else
				{
					OnDataReceived(data, endOfLine);
				}
				return;
			}
			try
			{
				// Without a proxy, data can arrive before OnConnectResult sets state 2. The loop
				// calls ArrayHelper.O(bza, 100) while engine.eR() is unchanged and not closing,
				// and re-enters once connected so the data is not lost.
				if (!(firewall != null && firewall.G() != 0 && firewall.j()))
				{
					object marker = engine.eR();
					while (marker == engine.eR() && state != 3)
					{
						ArrayHelper.O(bza, 100);
						if (state == 2)
						{
							ProcessIncomingData(data, endOfLine);
							break;
						}
					}
				}
				else
				{
					// Every type except plain HTTP gets the raw bytes first. The HTTP handler
					// calls OnRawData itself after removing the trailing carriage return.
					if (firewall.G() != 1)
					{
						OnRawData(data);
					}
					switch (firewall.G())
					{
						case 1:
							ProcessHttpTunnelResponse(data, endOfLine);
							break;
						case 8:
							ProcessDigestResponse(data, endOfLine);
							break;
						case 4:
						case 5:
							ProcessNtlmResponse(data, endOfLine);
							break;
						case 2:
						case 6:
							ProcessSocks4Response(data, endOfLine);
							break;
						case 3:
							ProcessSocks5Response(data, endOfLine);
							break;
					}
				}
			}
			catch (ConnectionException ex)
			{
				O(ex);
				if (connectMode == 1)
				{
					state = 0;
				}
				try
				{
					engine.oa(false, false);
				}
				catch (ConnectionException)
				{
				}
			}
		}

		protected virtual void OnRawData(byte[] data)
		{
		}

		/// <summary>
		/// A failure while connecting is reported as a connect result, using code 32000 when no
		/// error is stored. A failure later is reported as a disconnect. The proxy-active flag is
		/// cleared in both cases.
		/// </summary>
		internal void OnConnectFailed(ConnectionException error)
		{
			if (error != null)
			{
				O(error);
			}
			Lo();
			handshakeState = 0;
			if (state == 1)
			{
				OnConnectResult(base.e == null ? new ConnectionException(32000, "Could not establish connection.") : base.e);
			}
			else if (state != 0)
			{
				OnDisconnected(base.e);
			}
			if (firewall != null)
			{
				firewall.f(false);
			}
		}

		/// <summary>
		/// Passed to j only while connected. Errors in other states are ignored here.
		/// </summary>
		internal void OnDisconnectError(ConnectionException error)
		{
			if (state == 2)
			{
				j(error);
			}
		}

		/// <summary>
		/// In SSL mode 1, TLS completion (handshakeState 3) matters rather than the TCP state.
		/// </summary>
		internal void CheckHandshakeComplete()
		{
			bool ready = state == 2;
			if (sslMode == 1)
			{
				ready = handshakeState == 3;
			}
			if (ready)
			{
				SignalCompletion();
			}
		}

		internal void ResetPending()
		{
			closeAfterSend = false;
		}

		/// <summary>
		/// Builds SslClient when base.l() is false, otherwise TlsClient with the TLS 1.2/1.3 lists,
		/// ALPN, DH and CA-file settings. The earlier session is kept only if its callback type
		/// suits the chosen implementation. The channel is installed with engine.NL. With a
		/// positive timeout it waits until handshakeState is 3 or state changes, up to timeout *
		/// 1000 ms (20 gives 20000). With 0 it returns at once.
		/// </summary>
		private bool NegotiateSsl(int timeout)
		{
			lock (bza)
			{
				bool internalTls = base.l();
				try
				{
					negotiating = true;
					SecureChannel channel = null;
					if (!internalTls)
					{
						channel = new SslClient(sslClientMode, useDefaultCredentials, GetCipherStrength(), GetSslProvider(), GetSecurityFlags(), reuseSslSession, certChainFlags, includeCertChain);
						((SslClient)channel).SetAlpn(alpnExtension);
						if (sslSession != null && !(sslSession is ILegacySslCallback))
						{
							sslSession = null;
						}
					}
					else
					{
						channel = new TlsClient(sslClientMode, GetSecurityFlags());
						((TlsClient)channel).E(tls12SignatureAlgorithms);
						((TlsClient)channel).V(tls13SignatureAlgorithms);
						((TlsClient)channel).b(tls13DheGroups);
						((TlsClient)channel).SetAlpn(alpnExtension);
						((TlsClient)channel).D(allowWeakDhKeys);
						((TlsClient)channel).X(tlsBufferSize);
						((TlsClient)channel).SetCaFiles(caCertFilePaths);
						if (sslSession != null && !(sslSession is ISslCallback))
						{
							sslSession = null;
						}
					}
					channel.SetClient(this);
					channel.SetCertificate(sslCertificate);
					channel.Wp(SupportsAdvancedTls());
					channel.SetSession(sslSession);
					channel.WN(connectionOptions);
					channel.SetProtocols(enabledProtocols);
					channel.SetServerName(sslClientMode ? GetRemoteHost() : GetLocalHost());
					channel.SetReuseSession(reuseSslSession);
					channel.Wg(internalTls ? includeCertChainInternal : includeCertChain);
					channel.SetCipherSuites(cipherSuiteList);
					channel.Wx(renegotiationEnabled);
					engine.NL(channel);
					if (timeout > 0)
					{
						long deadline = ArrayUtil.NowMillis() + timeout * 1000;
						int startState = state;
						while (handshakeState != 3 && state == startState)
						{
							WaitWithTimeout((int)(deadline - ArrayUtil.NowMillis()));
						}
						// State 0 means the connection dropped during negotiation. The channel's
						// own error is preferred over the generic code 32000.
						if (state == 0)
						{
							if (!internalTls)
							{
								SslClient client = (SslClient)channel;
								if (client.GetError() != null)
								{
									throw client.GetError();
								}
							}
							else
							{
								TlsClient client = (TlsClient)channel;
								if (client.ctv != null)
								{
									throw client.ctv;
								}
							}
							throw new ConnectionException(32000, "Remote host disconnected during SSL negotiation.");
						}
						if (!internalTls)
						{
							sessionInfo = ((SslClient)channel).GetInfo();
						}
						else
						{
							sessionInfo = ((TlsClient)channel).GetInfo();
						}
					}
					return true;
				}
				finally
				{
					negotiating = false;
				}
			}
		}

		/// <summary>
		/// The firewall message is reported only when a proxy was used. TLS then starts through
		/// StartSecureSession.
		/// </summary>
		private void CompleteConnection()
		{
			q();
			if (firewall != null && firewall.G() != 0 && firewall.j())
			{
				ReportStatus("Firewall connection complete.", null);
			}
			ReportStatus("Remote host connection complete.", null);
			StartSecureSession();
		}

		/// <summary>
		/// Receiving is off while TLS is set up. The wait is `bzd` when base.k is non-zero,
		/// otherwise 20, and a positive connectionTimeout overrides both. Mode 1 negotiates at
		/// once. In mode 2, handshakeState 1 turns into 2, receiving is switched back on, and the
		/// method returns without reporting a connection; a later call at 2 negotiates. Any other
		/// mode is ready immediately.
		/// </summary>
		private void StartSecureSession()
		{
			try
			{
				engine.ek(false);
				bool ready = true;
				int timeout = base.k != 0L ? bzd : 20;
				if (GetConnectionTimeout() > 0)
				{
					timeout = GetConnectionTimeout();
				}
				switch (effectiveSslMode)
				{
					case 1:
						ready = NegotiateSsl(timeout);
						break;
					case 2:
						if (handshakeState == 1)
						{
							handshakeState = 2;
							engine.eC(PlatformInfo.o);
							engine.ek(true);
							return;
						}
						if (handshakeState == 2)
						{
							ready = NegotiateSsl(timeout);
						}
						break;
				}
				// Success restores the receive settings, reports the connection (which sets state
				// 2), then applies the remembered receive setting. Any exception is reported as a
				// failed connect and closes the engine.
				if (ready)
				{
					RestoreReceiveSettings();
					OnConnectResult(null);
					engine.ek(receiveEnabled);
					ArrayHelper.U(bza);
				}
			}
			catch (Exception ex)
			{
				O(ex);
				OnConnectResult(base.e);
				try
				{
					engine.oa(false, false);
				}
				catch (ConnectionException)
				{
				}
			}
		}

		/// <summary>
		/// Loops, calling ArrayHelper.O(bza, 20) each pass, until the dispatcher is idle or base.e
		/// is set, so a queued callback finishes before the caller continues.
		/// </summary>
		internal void WaitForEventQueue()
		{
			ArrayHelper.U(bza);
			while (base.e == null && !dispatcher.IsIdle())
			{
				ArrayHelper.O(bza, 20);
			}
		}

		/// <summary>
		/// Adds incoming bytes to pendingData and delivers pieces of exactly dataChunkSize, each
		/// with endOfLine false. With a size of 100, 250 bytes give two 100-byte pieces and keep 50
		/// for the next call.
		/// </summary>
		private void DeliverInChunks(byte[] data, bool endOfLine)
		{
			deliveringChunks = true;
			try
			{
				if (data != null && data.Length > 0)
				{
					pendingData.i(data);
				}
				while (pendingData.A() >= dataChunkSize && pendingData.A() > 0)
				{
					if (dataChunkSize > 0)
					{
						byte[] chunk = pendingData.A(0, dataChunkSize);
						pendingData = pendingData.X(0, dataChunkSize);
						OnDataReceived(chunk, false);
					}
					else
					{
						data = pendingData.E();
						pendingData.O();
						OnDataReceived(data, endOfLine);
					}
				}
			}
			finally
			{
				deliveringChunks = false;
			}
		}

		/// <summary>
		/// Disconnect errors are ignored so that LR always runs under the lock.
		/// </summary>
		public override void Disconnect()
		{
			lock (bza)
			{
				try
				{
					OpenConnection(false, false);
				}
				catch (ConnectionException)
				{
				}
				this.LR();
			}
		}

		internal void NotifyEventInternal(string message)
		{
			this.RaiseEvent(message);
		}

		public virtual void OnModeChanged()
		{
		}

		/// <summary>
		/// A call from outside the `bzh` context is queued and the caller waits. Otherwise it goes
		/// to eventSink, if one is set.
		/// </summary>
		public virtual void RaiseEvent(string message)
		{
			if (bzh != null && (object)ArrayHelper.U() != (object)bzh)
			{
				dispatcher.ScheduleRemove(message);
				WaitForEventQueue();
			}
			else if (eventSink != null)
			{
				eventSink.RaiseEvent(message);
			}
		}

		internal void SelectClientCertificate(byte[] certificateData, string subject, string issuer, string status, bool[] accept)
		{
			this.SelectClientCertificateCore(certificateData, subject, issuer, status, accept);
		}

		/// <summary>
		/// accept[0] is both input and result. acceptAnyServerCert accepts outright. Otherwise a
		/// cached certificate, and then preferredCertificate, accepts either as the "*" marker or
		/// when ByteUtil.LX matches its encoding to the received one. The received certificate is
		/// always stored, and eventSink has the last word on the same array.
		/// </summary>
		public virtual void SelectClientCertificateCore(byte[] certificateData, string subject, string issuer, string status, bool[] accept)
		{
			bool onMainThread = bzh == null || (object)ArrayHelper.U() == (object)bzh;
			if (!onMainThread)
			{
				dispatcher.ScheduleUpload(certificateData, subject, issuer, status, accept);
				WaitForEventQueue();
				return;
			}
			TlsCertificate cached = this.GetCachedCertificate();
			TlsCertificate received = new TlsCertificate(certificateData);
			if (acceptAnyServerCert)
			{
				accept[0] = true;
			}
			else if (cached != null)
			{
				byte[] encoded = cached.i();
				if (!accept[0] && encoded.Length > 0)
				{
					if (ByteUtil.LM(encoded, AnyCertificateMarker))
					{
						accept[0] = true;
					}
					else
					{
						accept[0] = ByteUtil.LX(encoded, received.i());
					}
				}
			}
			if (!accept[0] && preferredCertificate != null)
			{
				byte[] encoded = preferredCertificate.i();
				if (encoded.Length > 0)
				{
					if (ByteUtil.LM(encoded, AnyCertificateMarker))
					{
						accept[0] = true;
					}
					else
					{
						accept[0] = ByteUtil.LX(encoded, received.i());
					}
				}
			}
			serverCertificate = received;
			if (eventSink != null)
			{
				eventSink.SelectClientCertificateCore(certificateData, subject, issuer, status, accept);
			}
		}

		/// <summary>
		/// On success, the engine's session is kept for reuse, and a different session replaces and
		/// disposes the previous handle. An error disconnects instead. Either way handshakeState
		/// becomes 3, which ends the wait loop in NegotiateSsl.
		/// </summary>
		internal void OnSslHandshakeComplete(ConnectionException error)
		{
			if (bzh != null && (object)ArrayHelper.U() != (object)bzh)
			{
				dispatcher.ScheduleClose(error);
				WaitForEventQueue();
				return;
			}
			if (error == null)
			{
				ReportStatus("SSL handshake complete.", base.e);
				if (engine.NY() != null)
				{
					object session = engine.NY().GetSession();
					if (session != null && !session.Equals(sslSession))
					{
						if (sessionHandle is IDisposable)
						{
							((IDisposable)sessionHandle).Dispose();
						}
						sessionHandle = session;
					}
					sslSession = session;
				}
			}
			else
			{
				O(error);
				ReportStatus("SSL connection broken.", base.e);
				try
				{
					OpenConnection(false, false);
				}
				catch (ConnectionException)
				{
				}
			}
			if (state == 2 || error != null)
			{
				OnConnectResult(error);
			}
			handshakeState = 3;
		}

		internal void FinishSslClose(ConnectionException error, object first, object second)
		{
			if (error != null)
			{
				O(error);
				ReportStatus("SSL connection broken.", base.e);
			}
			else
			{
				ReportStatus("SSL handshake complete.", base.e);
			}
			FinishSslCloseCore(error, first, second, true);
		}

		/// <summary>
		/// Without a stored error, the engine receives Ne(true) and eZ(). With one, it is
		/// disconnected and errors are ignored. The connect result is reported when connected or on
		/// error, and handshakeState ends at 3.
		/// </summary>
		internal void FinishSslCloseCore(ConnectionException error, object first, object second, bool notify)
		{
			if (base.e == null)
			{
				engine.Ne(true);
				engine.eZ();
			}
			else
			{
				try
				{
					OpenConnection(false, false);
				}
				catch (ConnectionException)
				{
				}
			}
			if (base.e == null)
			{
				engine.Ne(true);
				engine.eZ();
			}
			else
			{
				try
				{
					OpenConnection(false, false);
				}
				catch (ConnectionException)
				{
				}
			}
			if (state == 2 || error != null)
			{
				OnConnectResult(error);
			}
			handshakeState = 3;
		}

		/// <summary>
		/// Also reached after a successful proxied connect, through OnConnectResult.
		/// </summary>
		private void SignalCompletion()
		{
			closeAfterSend = true;
			OnClosed();
		}

		/// <summary>
		/// Queued only when fireStatusFromMainThread is set and the call comes from outside the
		/// `bzh` context. Success is reported as code 0 with "OK".
		/// </summary>
		public void ReportStatus(string message, ConnectionException error)
		{
			if (fireStatusFromMainThread && bzh != null && (object)ArrayHelper.U() != (object)bzh)
			{
				dispatcher.ScheduleCreate(message, error);
				WaitForEventQueue();
			}
			else if (error == null)
			{
				OnStatusEvent(message, 0, "OK", "");
			}
			else
			{
				OnStatusEvent(message, error.O(), error.y(), "");
			}
		}

		/// <summary>
		/// The only place that sets state 2. The proxy-active flag follows the result. A success
		/// through a proxy also calls SignalCompletion.
		/// </summary>
		public void OnConnectResult(ConnectionException error)
		{
			if (bzh != null && (object)ArrayHelper.U() != (object)bzh)
			{
				dispatcher.ScheduleSend(error);
				WaitForEventQueue();
				return;
			}
			state = error == null ? 2 : 0;
			if (firewall != null)
			{
				firewall.f(state == 2);
			}
			if (error != null)
			{
				OnErrorEvent(error.O(), error.y());
			}
			else
			{
				OnErrorEvent(0, "OK");
				if (firewall != null && firewall.G() != 0 && firewall.j())
				{
					SignalCompletion();
				}
			}
		}

		/// <summary>
		/// Resets both the connection and the handshake state before the events fire, so handlers
		/// see an idle client and may reconnect.
		/// </summary>
		public void OnDisconnected(ConnectionException error)
		{
			if (bzh != null && (object)ArrayHelper.U() != (object)bzh)
			{
				dispatcher.ScheduleReceive(error);
				WaitForEventQueue();
				return;
			}
			handshakeState = 0;
			state = 0;
			if (firewall != null)
			{
				firewall.f(false);
			}
			ReportStatus("Remote host disconnected.", error);
			if (error != null)
			{
				OnConnectionLost(error.O(), error.y());
			}
			else
			{
				OnConnectionLost(0, "OK");
			}
		}

		/// <summary>
		/// This forwarder and those that follow drop the event when no IClientEvents callback is
		/// assigned.
		/// </summary>
		public virtual void OnErrorEvent(int code, string description)
		{
			if (clientEvents != null)
			{
				clientEvents.b(code, description);
			}
		}

		public virtual void OnStatusEvent(string message, int code, string description, string detail)
		{
			if (clientEvents != null)
			{
				clientEvents.Q(message, code, description);
			}
		}

		public virtual void OnDataReceived(byte[] data, bool endOfLine)
		{
			if (clientEvents != null)
			{
				clientEvents.L(data, endOfLine);
			}
		}

		public virtual void OnRawEvent(int code, byte[] data)
		{
		}

		public override void ReportError(int code, string description)
		{
			if (clientEvents != null)
			{
				clientEvents.M(code, description);
			}
		}

		public virtual void OnClosed()
		{
			if (clientEvents != null)
			{
				clientEvents.N();
			}
		}

		public virtual void OnConnectionLost(int code, string description)
		{
			if (clientEvents != null)
			{
				clientEvents.X(code, description);
			}
		}

		/// <summary>
		/// Fills the SOCKS reply text tables and the "*" marker used for certificate matching
		/// before any instance exists.
		/// </summary>
		static FirewallTcpClient()
		{
			string[] errors = new string[9];
			errors[0] = "";
			errors[1] = "General SOCKS server failure.";
			errors[2] = "Connection not allowed by ruleset.";
			errors[3] = "Network unreachable.";
			errors[4] = "Host unreachable.";
			errors[5] = "Connection refused.";
			errors[6] = "TTL expired.";
			errors[7] = "Command not supported.";
			errors[8] = "Address type not supported.";
			Socks5Errors = errors;
			errors = new string[4];
			errors[0] = "";
			errors[1] = "Request rejected or failed.";
			errors[2] = "Request rejected because SOCKS server cannot connect to identd on the client.";
			errors[3] = "Request rejected because the client program and identd report different user-ids.";
			Socks4Errors = errors;
			AnyCertificateMarker = ByteUtil.GetUtf8Bytes("*");
		}
	}
}
