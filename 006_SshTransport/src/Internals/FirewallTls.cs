using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tls;
using Org.BouncyCastle.Tls.Crypto;
using Org.BouncyCastle.Tls.Crypto.Impl.BC;

namespace SshTransport
{
	/// <summary>A TLS session kept for reuse (both TLS clients take it).</summary>
	internal interface ISslCallback { }
	internal interface ILegacySslCallback { }

	internal sealed class TlsSessionHandle : ISslCallback, ILegacySslCallback
	{
		internal readonly TlsSession Session;
		internal TlsSessionHandle(TlsSession session) { Session = session; }
		public override bool Equals(object other) { return other is TlsSessionHandle && ((TlsSessionHandle)other).Session == Session; }
		public override int GetHashCode() { return Session == null ? 0 : Session.GetHashCode(); }
	}

	/// <summary>
	/// The TLS channel the firewall client puts in front of its socket (engine.NL): record-level
	/// TLS by BouncyCastle's non-blocking client protocol. Raw bytes from the socket go in (Feed),
	/// the handshake's and the records' bytes go out through the engine, the application data
	/// comes out (Wd whether any, Yp reads it). The client's settings: WM the client, Wh its
	/// certificate, WL a session to resume, We the protocols (bits: 192 TLS 1.0, 768 TLS 1.1,
	/// 3072 TLS 1.2, 12288 TLS 1.3), WR the server name, Wu the cipher suites ("*": the default).
	/// </summary>
	internal abstract class SecureChannel
	{
		private FirewallTcpClient client;
		private Certificate2 certificate;
		private object session;
		private int protocols = 4032;
		private string serverName = "";
		private bool reuseSession;
		private ConnectionBase engine;
		private TlsClientProtocol protocol;
		private ChannelClient tls;
		private bool established;
		protected internal ConnectionException ctv;

		public void WM(FirewallTcpClient value) { client = value; }
		public void Wh(Certificate2 value) { certificate = value; }
		public void Wp(bool value) { }
		public void WL(object value) { session = value; }
		public void WN(ConnectionOptions value) { }
		public void We(int value) { protocols = value; }
		public void WR(string value) { serverName = value ?? ""; }
		public void WW(bool value) { reuseSession = value; }
		public void Wg(bool value) { }
		public void Wu(string value) { }
		public void Wx(bool value) { }

		/// <summary>The channel binding (tls-server-end-point) for extended protection.</summary>
		public object WY() { return established && tls != null ? tls.Binding() : null; }
		/// <summary>The session of the finished handshake.</summary>
		public object WQ() { return established && tls != null && tls.Session() != null ? new TlsSessionHandle(tls.Session()) : null; }

		internal bool IsEstablished() { return established; }
		internal bool IsClosed() { return protocol == null || protocol.IsClosed; }

		/// <summary>Starts the handshake over the engine's socket.</summary>
		internal void Start(ConnectionBase engine)
		{
			this.engine = engine;
			tls = new ChannelClient(this, new BcTlsCrypto(new SecureRandom()));
			protocol = new TlsClientProtocol();
			try
			{
				protocol.Connect(tls);
			}
			catch (Exception ex)
			{
				throw new ConnectionException(ex, 273, "SSL negotiation failed: " + ex.Message);
			}
			FlushOutput();
		}

		/// <summary>Bytes from the socket.</summary>
		internal void Feed(byte[] data, int offset, int count)
		{
			bool handshaking = !established;
			try
			{
				protocol.OfferInput(data, offset, count);
				FlushOutput();
			}
			catch (Exception ex)
			{
				ctv = new ConnectionException(ex, 273, "SSL negotiation failed: " + ex.Message);
				try { FlushOutput(); } catch (Exception) { }
				if (!handshaking) throw ctv;
				client.OnSslHandshakeComplete(ctv);
				return;
			}
			if (handshaking && established)
			{
				client.OnSslHandshakeComplete(null);
			}
		}

		public bool Wd() { return protocol != null && protocol.GetAvailableInputBytes() > 0; }

		public int Yp(byte[] buffer, int offset, int length)
		{
			return protocol.ReadInput(buffer, offset, Math.Min(length, protocol.GetAvailableInputBytes()));
		}

		internal void Send(byte[] data, int offset, int length)
		{
			protocol.WriteApplicationData(data, offset, length);
			FlushOutput();
		}

		internal void Close()
		{
			if (protocol != null && !protocol.IsClosed)
			{
				protocol.Close();
				FlushOutput();
			}
		}

		private void FlushOutput()
		{
			int available = protocol.GetAvailableOutputBytes();
			if (available <= 0) return;
			byte[] output = new byte[available];
			protocol.ReadOutput(output, 0, available);
			engine.SendRaw(output);
		}

		/// <summary>The negotiated protocol and cipher suite.</summary>
		protected string Info()
		{
			return established && tls != null ? tls.Info() : "";
		}

		private sealed class ChannelClient : DefaultTlsClient
		{
			private readonly SecureChannel owner;

			public ChannelClient(SecureChannel owner, TlsCrypto crypto) : base(crypto) { this.owner = owner; }

			protected override ProtocolVersion[] GetSupportedVersions()
			{
				List<ProtocolVersion> versions = new List<ProtocolVersion>();
				if ((owner.protocols & 12288) != 0) versions.Add(ProtocolVersion.TLSv13);
				if ((owner.protocols & 3072) != 0) versions.Add(ProtocolVersion.TLSv12);
				if ((owner.protocols & 768) != 0) versions.Add(ProtocolVersion.TLSv11);
				if ((owner.protocols & 192) != 0) versions.Add(ProtocolVersion.TLSv10);
				if (versions.Count == 0) versions.Add(ProtocolVersion.TLSv12);
				return versions.ToArray();
			}

			protected override IList<ServerName> GetSniServerNames()
			{
				System.Net.IPAddress address;
				if (owner.serverName.Length == 0 || System.Net.IPAddress.TryParse(owner.serverName, out address)) return null;
				return new List<ServerName> { new ServerName(NameType.host_name, System.Text.Encoding.ASCII.GetBytes(owner.serverName)) };
			}

			public override TlsSession GetSessionToResume()
			{
				return owner.reuseSession && owner.session is TlsSessionHandle ? ((TlsSessionHandle)owner.session).Session : null;
			}

			public override TlsAuthentication GetAuthentication() { return new Authentication(owner); }

			public override void NotifyHandshakeComplete()
			{
				base.NotifyHandshakeComplete();
				owner.established = true;
			}

			public TlsSession Session() { return m_context.Session; }
			public object Binding() { return m_context.ExportChannelBinding(ChannelBinding.tls_server_end_point) ?? m_context.ExportChannelBinding(ChannelBinding.tls_unique); }
			public string Info() { return m_context.ServerVersion + ";" + CipherSuiteName(m_context.SecurityParameters.CipherSuite); }

			private static string CipherSuiteName(int suite)
			{
				foreach (System.Reflection.FieldInfo field in typeof(CipherSuite).GetFields())
				{
					if (field.IsLiteral && (int)field.GetValue(null) == suite) return field.Name;
				}
				return suite.ToString();
			}
		}

		/// <summary>Checks the server certificate (the client's SSLServerAuthentication) and offers the client certificate.</summary>
		private sealed class Authentication : TlsAuthentication
		{
			private readonly SecureChannel owner;

			public Authentication(SecureChannel owner) { this.owner = owner; }

			public void NotifyServerCertificate(TlsServerCertificate serverCertificate)
			{
				if (serverCertificate.Certificate == null || serverCertificate.Certificate.IsEmpty)
					throw new TlsFatalAlert(AlertDescription.bad_certificate);
				byte[] encoded = serverCertificate.Certificate.GetCertificateAt(0).GetEncoded();
				X509Certificate2 certificate = new X509Certificate2(encoded);
				string status = "OK";
				bool[] accept = new bool[1];
				using (X509Chain chain = new X509Chain())
				{
					chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
					for (int i = 1; i < serverCertificate.Certificate.Length; i++)
						chain.ChainPolicy.ExtraStore.Add(new X509Certificate2(serverCertificate.Certificate.GetCertificateAt(i).GetEncoded()));
					accept[0] = chain.Build(certificate);
					if (!accept[0])
					{
						status = chain.ChainStatus.Length > 0 ? chain.ChainStatus[0].StatusInformation.Trim() : "The certificate chain is not trusted.";
					}
				}
				if (accept[0] && owner.serverName.Length > 0 && !NameMatches(certificate, owner.serverName))
				{
					accept[0] = false;
					status = "The server name " + owner.serverName + " does not match the certificate.";
				}
				owner.client.SelectClientCertificate(encoded, certificate.Subject, certificate.Issuer, status, accept);
				if (!accept[0]) throw new TlsFatalAlert(AlertDescription.bad_certificate);
			}

			public TlsCredentials GetClientCredentials(Org.BouncyCastle.Tls.CertificateRequest certificateRequest) { return null; }

			private static bool NameMatches(X509Certificate2 certificate, string host)
			{
				string name = certificate.GetNameInfo(X509NameType.DnsName, false) ?? "";
				if (string.Equals(name, host, StringComparison.OrdinalIgnoreCase)) return true;
				foreach (X509Extension extension in certificate.Extensions)
				{
					if (extension.Oid.Value != "2.5.29.17") continue;
					foreach (string part in extension.Format(false).Split(','))
					{
						string entry = part.Trim();
						int eq = entry.IndexOfAny(new char[] { '=', ':' });
						string value = eq < 0 ? entry : entry.Substring(eq + 1).Trim();
						if (string.Equals(value, host, StringComparison.OrdinalIgnoreCase)) return true;
						if (value.StartsWith("*.") && host.IndexOf('.') > 0 && string.Equals(value.Substring(1), host.Substring(host.IndexOf('.')), StringComparison.OrdinalIgnoreCase)) return true;
					}
				}
				return false;
			}
		}
	}

	/// <summary>
	/// The client of the platform TLS provider (SSLProvider other than "Internal"): there is no
	/// platform provider here, so it runs on the same TLS engine. f the error, b the session info.
	/// </summary>
	internal sealed class SslClient : SecureChannel
	{
		public SslClient(bool clientMode, bool useDefaultCredentials, int cipherStrength, string provider, int securityFlags, bool reuseSession, int chainFlags, bool includeChain) { }

		public void H(string alpn) { }
		public ConnectionException f() { return ctv; }
		public string b() { return Info(); }
	}

	/// <summary>The built-in TLS client (SSLProvider "Internal"); X() the session info.</summary>
	internal sealed class TlsClient : SecureChannel
	{
		public TlsClient(bool clientMode, int securityFlags) { }

		public void E(string tls12SignatureAlgorithms) { }
		public void V(string tls13SignatureAlgorithms) { }
		public void b(string tls13Groups) { }
		public void l(string alpn) { }
		public void D(bool allowWeakDhKeys) { }
		public void X(int bufferSize) { }
		public void j(string caCertFilePaths) { }
		public string X() { return Info(); }
	}

	/// <summary>
	/// NTLM/Negotiate sign-in to an HTTP proxy (FirewallType 4 and 5): no NTLM package is to be
	/// had for this framework, so the token is refused with a clear error.
	/// </summary>
	internal sealed class NtlmSession
	{
		private string user = "";

		public NtlmSession(bool server, bool useSystemSspi, bool extendedProtection) { }

		public void S(bool useNtlmV2) { }
		public void i(Certificate2 serverCertificate) { }
		public void D(bool noLmResponse) { }
		public string i() { return user; }
		public string j() { return user; }

		public byte[] d(string scheme, string user, string domain, string password, string host, byte[] challenge, object channelBinding)
		{
			this.user = user;
			throw new ConnectionException(118, scheme + " proxy authentication is not available.");
		}
	}
}
