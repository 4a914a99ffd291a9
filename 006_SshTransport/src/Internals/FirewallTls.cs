/*
 * Provides the TLS layer and NTLM proxy sign-in for a firewall TCP client. SecureChannel drives
 * BouncyCastle's non-blocking TlsClientProtocol: Start queues the ClientHello, Feed pushes socket
 * bytes in and reports handshake success or failure to the FirewallTcpClient, and Send and Close
 * queue records, with each of these draining the protocol's pending output to the engine's raw
 * socket. A nested DefaultTlsClient subclass maps the channel's settings (protocol bits, SNI,
 * ALPN, session to resume) onto the handshake. A TlsAuthentication checks the server certificate
 * against the system store or a PEM CA file and the host name, then lets the client change the
 * verdict. NtlmSession builds the NTLM negotiate and authenticate messages by hand.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;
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
		/// <summary>
		/// Equality is by the wrapped session instance, so handles made by separate GetSession
		/// calls for the same session compare equal.
		/// </summary>
		public override bool Equals(object other) { return other is TlsSessionHandle && ((TlsSessionHandle)other).Session == Session; }
		public override int GetHashCode() { return Session == null ? 0 : Session.GetHashCode(); }
	}

	/// <summary>
	/// The TLS channel the firewall client puts in front of its socket (engine.NL): record-level
	/// TLS by BouncyCastle's non-blocking client protocol. Raw bytes from the socket go in (Feed),
	/// the handshake's and the records' bytes go out through the engine, the application data
	/// comes out (HasData whether any, Read reads it). The client's settings: SetClient the client, SetCertificate its
	/// certificate, SetSession a session to resume, SetProtocols the protocols (bits: 192 TLS 1.0, 768 TLS 1.1,
	/// 3072 TLS 1.2, 12288 TLS 1.3), SetServerName the server name, SetCipherSuites the cipher suites ("*": the default).
	/// </summary>
	internal abstract class SecureChannel
	{
		/// <summary>
		/// Feed and the certificate check call into this client, so it must be set before Start.
		/// </summary>
		private FirewallTcpClient client;
		private TlsCertificate certificate;
		/// <summary>
		/// Any object is accepted, but GetSessionToResume only uses it when it is a
		/// TlsSessionHandle and reuse is on.
		/// </summary>
		private object session;
		/// <summary>
		/// The default 4032 is 192 + 768 + 3072, so TLS 1.0 to 1.2 are offered and TLS 1.3 only
		/// once SetProtocols adds its bits.
		/// </summary>
		private int protocols = 4032;
		private string serverName = "";
		private bool reuseSession;
		protected internal string alpn = "";
		protected internal string caFiles = "";
		/// <summary>
		/// Set by Start; FlushOutput writes through it, so nothing that flushes may run before
		/// Start.
		/// </summary>
		private ConnectionBase engine;
		private TlsClientProtocol protocol;
		private ChannelClient tls;
		/// <summary>
		/// Set to true by ChannelClient.NotifyHandshakeComplete from inside the protocol's input
		/// processing.
		/// </summary>
		private bool established;
		protected internal ConnectionException ctv;

		public void SetClient(FirewallTcpClient value) { client = value; }
		public void SetCertificate(TlsCertificate value) { certificate = value; }
		public void Wp(bool value) { }
		public void SetSession(object value) { session = value; }
		public void WN(ConnectionOptions value) { }
		public void SetProtocols(int value) { protocols = value; }
		public void SetServerName(string value) { serverName = value ?? ""; }
		public void SetReuseSession(bool value) { reuseSession = value; }
		public void Wg(bool value) { }
		public void SetCipherSuites(string value) { }
		public void Wx(bool value) { }

		/// <summary>The channel binding (tls-server-end-point) for extended protection.</summary>
		public object GetChannelBinding() { return established && tls != null ? tls.Binding() : null; }
		/// <summary>The session of the finished handshake.</summary>
		public object GetSession() { return established && tls != null && tls.Session() != null ? new TlsSessionHandle(tls.Session()) : null; }

		internal bool IsEstablished() { return established; }
		internal bool IsClosed() { return protocol == null || protocol.IsClosed; }

		/// <summary>Starts the handshake over the engine's socket.</summary>
		internal void Start(ConnectionBase engine)
		{
			this.engine = engine;
			// A new client per Start; its callbacks read the owner's fields when the handshake
			// invokes them.
			tls = new ChannelClient(this, new BcTlsCrypto(new SecureRandom()));
			// Created without a stream, so the protocol is non-blocking: input arrives only
			// through OfferInput and output waits in its buffer until read.
			protocol = new TlsClientProtocol();
			try
			{
				// In this mode Connect does not wait for the server; it queues the ClientHello and
				// returns.
				protocol.Connect(tls);
			}
			catch (Exception ex)
			{
				throw new ConnectionException(ex, 273, "SSL negotiation failed: " + ex.Message);
			}
			// Sends the queued ClientHello; without it the server never sees the handshake start.
			FlushOutput();
		}

		/// <summary>Bytes from the socket.</summary>
		internal void Feed(byte[] data, int offset, int count)
		{
			// Captured before the input is offered, because OfferInput can finish the handshake
			// and set established during this call.
			bool handshaking = !established;
			try
			{
				// May call back into ChannelClient and Authentication; decrypted application data
				// and reply records are buffered.
				protocol.OfferInput(data, offset, count);
				// Replies must leave before returning, or the peer stalls waiting for them.
				FlushOutput();
			}
			catch (Exception ex)
			{
				ctv = new ConnectionException(ex, 273, "SSL negotiation failed: " + ex.Message);
				// Tries to send whatever the failure queued, such as an alert; a second failure
				// here is ignored so the first error is kept.
				try { FlushOutput(); } catch (Exception) { }
				// After the handshake, errors reach the caller as exceptions; during it they go to
				// the client callback instead.
				if (!handshaking) throw ctv;
				client.OnSslHandshakeComplete(ctv);
				return;
			}
			// True only on the call whose input completed the handshake, so success is reported
			// once.
			if (handshaking && established)
			{
				client.OnSslHandshakeComplete(null);
			}
		}

		public bool HasData() { return protocol != null && protocol.GetAvailableInputBytes() > 0; }

		public int Read(byte[] buffer, int offset, int length)
		{
			// The request is capped at what is buffered; for example, length 4096 with 100 bytes
			// waiting reads 100.
			return protocol.ReadInput(buffer, offset, Math.Min(length, protocol.GetAvailableInputBytes()));
		}

		internal void Send(byte[] data, int offset, int length)
		{
			protocol.WriteApplicationData(data, offset, length);
			FlushOutput();
		}

		internal void Close()
		{
			// Closing twice or before Start does nothing.
			if (protocol != null && !protocol.IsClosed)
			{
				protocol.Close();
				FlushOutput();
			}
		}

		private void FlushOutput()
		{
			// Drains everything queued in one piece; nothing is sent when the buffer is empty.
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
				// Each version is enabled if either of its bits is set; for example, 3072 | 192
				// offers TLS 1.2 and TLS 1.0.
				if ((owner.protocols & 12288) != 0) versions.Add(ProtocolVersion.TLSv13);
				if ((owner.protocols & 3072) != 0) versions.Add(ProtocolVersion.TLSv12);
				if ((owner.protocols & 768) != 0) versions.Add(ProtocolVersion.TLSv11);
				if ((owner.protocols & 192) != 0) versions.Add(ProtocolVersion.TLSv10);
				// With no known bit set, TLS 1.2 alone is offered.
				if (versions.Count == 0) versions.Add(ProtocolVersion.TLSv12);
				return versions.ToArray();
			}

			protected override IList<ServerName> GetSniServerNames()
			{
				System.Net.IPAddress address;
				// No SNI is sent for an empty name or an IP literal, since SNI carries host names
				// only.
				if (owner.serverName.Length == 0 || System.Net.IPAddress.TryParse(owner.serverName, out address)) return null;
				return new List<ServerName> { new ServerName(NameType.host_name, System.Text.Encoding.ASCII.GetBytes(owner.serverName)) };
			}

			protected override IList<ProtocolName> GetProtocolNames()
			{
				if (owner.alpn.Length == 0) return null;
				List<ProtocolName> names = new List<ProtocolName>();
				// Names are comma-separated, trimmed and blank ones skipped: "h2, http/1.1" yields
				// two names; all-blank input yields an empty list, not null.
				foreach (string name in owner.alpn.Split(',')) if (name.Trim().Length > 0) names.Add(ProtocolName.AsUtf8Encoding(name.Trim()));
				return names;
			}

			public override TlsSession GetSessionToResume()
			{
				// Resumption needs both the reuse flag and a handle from an earlier channel's
				// GetSession; otherwise a full handshake runs.
				return owner.reuseSession && owner.session is TlsSessionHandle ? ((TlsSessionHandle)owner.session).Session : null;
			}

			public override TlsAuthentication GetAuthentication() { return new Authentication(owner); }

			public override void NotifyHandshakeComplete()
			{
				base.NotifyHandshakeComplete();
				// Set after the base bookkeeping; Feed sees this change and reports success.
				owner.established = true;
			}

			public TlsSession Session() { return m_context.Session; }
			/// <summary>
			/// Prefers tls-server-end-point and falls back to tls-unique when that cannot be
			/// exported.
			/// </summary>
			public object Binding() { return m_context.ExportChannelBinding(ChannelBinding.tls_server_end_point) ?? m_context.ExportChannelBinding(ChannelBinding.tls_unique); }
			public string Info() { return m_context.ServerVersion + ";" + CipherSuiteName(m_context.SecurityParameters.CipherSuite); }

			private static string CipherSuiteName(int suite)
			{
				foreach (System.Reflection.FieldInfo field in typeof(CipherSuite).GetFields())
				{
					// Finds the CipherSuite constant equal to the negotiated suite; an unmatched
					// suite comes back as its decimal number.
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
				// An empty certificate list aborts the handshake with a bad_certificate alert.
				if (serverCertificate.Certificate == null || serverCertificate.Certificate.IsEmpty)
					throw new TlsFatalAlert(AlertDescription.bad_certificate);
				// Index 0 is the server's own certificate; the rest are offered below as
				// intermediates.
				byte[] encoded = serverCertificate.Certificate.GetCertificateAt(0).GetEncoded();
				X509Certificate2 certificate = new X509Certificate2(encoded);
				string status = "OK";
				// A one-element array so the client callback can change the verdict in place.
				bool[] accept = new bool[1];
				using (X509Chain chain = new X509Chain())
				{
					// Revocation is not consulted.
					chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
					for (int i = 1; i < serverCertificate.Certificate.Length; i++)
						chain.ChainPolicy.ExtraStore.Add(new X509Certificate2(serverCertificate.Certificate.GetCertificateAt(i).GetEncoded()));
					// The platform trust store is tried first; the CA file is checked only if that
					// build fails.
					accept[0] = chain.Build(certificate) || TrustedByCaFile(chain, certificate, owner.caFiles);
					if (!accept[0])
					{
						status = chain.ChainStatus.Length > 0 ? chain.ChainStatus[0].StatusInformation.Trim() : "The certificate chain is not trusted.";
					}
				}
				// The host name is checked only for an accepted chain with a server name set, so a
				// trust failure message is not overwritten.
				if (accept[0] && owner.serverName.Length > 0 && !NameMatches(certificate, owner.serverName))
				{
					accept[0] = false;
					status = "The server name " + owner.serverName + " does not match the certificate.";
				}
				// The client gets the encoded certificate, subject, issuer and status text and may
				// flip accept[0] either way.
				owner.client.SelectClientCertificate(encoded, certificate.Subject, certificate.Issuer, status, accept);
				// Whatever the client left in accept[0] decides whether the handshake goes on.
				if (!accept[0]) throw new TlsFatalAlert(AlertDescription.bad_certificate);
			}

			public TlsCredentials GetClientCredentials(Org.BouncyCastle.Tls.CertificateRequest certificateRequest) { return null; }

			/// <summary>Whether the chain ends at a root of the first CA file found (CACertFilePaths, ";"-separated PEM bundles).</summary>
			private static bool TrustedByCaFile(X509Chain chain, X509Certificate2 certificate, string files)
			{
				foreach (string file in (files ?? "").Split(';'))
				{
					// Blank entries and paths that do not exist are skipped.
					if (file.Trim().Length == 0 || !System.IO.File.Exists(file.Trim())) continue;
					X509Certificate2Collection roots = new X509Certificate2Collection();
					string pem = System.IO.File.ReadAllText(file.Trim());
					const string begin = "-----BEGIN CERTIFICATE-----", end = "-----END CERTIFICATE-----";
					// Walks each BEGIN/END pair in order; the next search starts one character
					// after the last BEGIN.
					for (int at = pem.IndexOf(begin); at >= 0; at = pem.IndexOf(begin, at + 1))
					{
						// A BEGIN with no later END ends the scan of this file.
						int stop = pem.IndexOf(end, at);
						if (stop < 0) break;
						// Base64 between the markers is decoded with its line breaks, which
						// Convert ignores; a block that is not valid base64 is skipped.
						try { roots.Add(new X509Certificate2(Convert.FromBase64String(pem.Substring(at + begin.Length, stop - at - begin.Length)))); } catch (FormatException) { }
					}
					// The chain object still holds the failed platform build, so it is reset
					// before building again.
					chain.Reset();
					chain.ChainPolicy.ExtraStore.AddRange(roots);
					// Lets the build end at a root the platform does not trust, so the thumbprint
					// check below can decide.
					chain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority;
					if (!chain.Build(certificate)) return false;
					X509Certificate2 root = chain.ChainElements[chain.ChainElements.Count - 1].Certificate;
					// Trusted only if the chain's final root has the thumbprint of a certificate
					// from the file.
					foreach (X509Certificate2 trusted in roots) if (trusted.Thumbprint == root.Thumbprint) return true;
					return false;
				}
				return false;
			}

			/// <summary>
			/// Compares the host case-insensitively with the certificate's DNS name, then with each
			/// value in the formatted entries of one extension.
			/// </summary>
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
						// A value is whatever follows an entry's first '=' or ':'; entries with
						// neither are compared whole.
						string value = eq < 0 ? entry : entry.Substring(eq + 1).Trim();
						if (string.Equals(value, host, StringComparison.OrdinalIgnoreCase)) return true;
						// A wildcard covers exactly one label: "*.b.c" matches "a.b.c", since both
						// give ".b.c", but not "x.a.b.c" or "b.c".
						if (value.StartsWith("*.") && host.IndexOf('.') > 0 && string.Equals(value.Substring(1), host.Substring(host.IndexOf('.')), StringComparison.OrdinalIgnoreCase)) return true;
					}
				}
				return false;
			}
		}
	}

	/// <summary>
	/// The client of the platform TLS provider (SSLProvider other than "Internal"): there is no
	/// platform provider here, so it runs on the same TLS engine. GetError the error, GetInfo the session info.
	/// </summary>
	internal sealed class SslClient : SecureChannel
	{
		public SslClient(bool clientMode, bool useDefaultCredentials, int cipherStrength, string provider, int securityFlags, bool reuseSession, int chainFlags, bool includeChain) { }

		public void SetAlpn(string value) { alpn = value ?? ""; }
		public ConnectionException GetError() { return ctv; }
		public string GetInfo() { return Info(); }
	}

	/// <summary>The built-in TLS client (SSLProvider "Internal"); GetInfo the session info.</summary>
	internal sealed class TlsClient : SecureChannel
	{
		public TlsClient(bool clientMode, int securityFlags) { }

		public void E(string tls12SignatureAlgorithms) { }
		public void V(string tls13SignatureAlgorithms) { }
		public void b(string tls13Groups) { }
		public void SetAlpn(string value) { alpn = value ?? ""; }
		public void D(bool allowWeakDhKeys) { }
		public void X(int bufferSize) { }
		public void SetCaFiles(string caCertFilePaths) { caFiles = caCertFilePaths ?? ""; }
		public string GetInfo() { return Info(); }
	}

	/// <summary>
	/// NTLM sign-in to an HTTP proxy (FirewallType 4 NTLM, 5 Negotiate with raw NTLM tokens), as
	/// MS-NLMP has it: d gives the negotiate message for an empty challenge, else the
	/// authenticate message for the proxy's challenge message: NTLMv2 (S(true)), else NTLMv1 with
	/// the extended session security the proxy offers, the LM response left out when D(true).
	/// Hashes by BouncyCastle (MD4, DES) and the framework (MD5, HMAC-MD5). i/j the user signed in.
	/// </summary>
	internal sealed class NtlmSession
	{
		private const uint Unicode = 0x1, Oem = 0x2, RequestTarget = 0x4, Ntlm = 0x200, AlwaysSign = 0x8000, ExtendedSecurity = 0x80000, TargetInfo = 0x800000, Negotiate128 = 0x20000000, Negotiate56 = 0x80000000;
		private bool useNtlmV2;
		/// <summary>
		/// True by default, so the LM hash is used only after D(false).
		/// </summary>
		private bool noLmResponse = true;
		private string user = "";

		public NtlmSession(bool server, bool useSystemSspi, bool extendedProtection) { }

		public void S(bool value) { useNtlmV2 = value; }
		public void i(TlsCertificate serverCertificate) { }
		public void D(bool value) { noLmResponse = value; }
		public string i() { return user; }
		public string j() { return user; }

		/// <summary>
		/// Called first with no challenge, then with the proxy's type-2 message; each call returns
		/// the bytes to send.
		/// </summary>
		public byte[] d(string scheme, string user, string domain, string password, string host, byte[] challenge, object channelBinding)
		{
			if (challenge == null || challenge.Length == 0)
			{
				// The 32-byte negotiate message holds the signature, type 1 and flags at offset
				// 12; its domain and workstation buffers stay zero.
				byte[] negotiate = new byte[32];
				Header(negotiate, 1);
				PutInt(negotiate, 12, Unicode | Oem | RequestTarget | Ntlm | AlwaysSign | ExtendedSecurity | Negotiate128 | Negotiate56);
				return negotiate;
			}
			// Rejects challenges shorter than the 32-byte fixed part, without the signature, or
			// not of type 2.
			if (challenge.Length < 32 || Encoding.ASCII.GetString(challenge, 0, 7) != "NTLMSSP" || GetInt(challenge, 8) != 2)
				throw new ConnectionException(118, "Invalid NTLM challenge from the proxy.");
			uint flags = (uint)GetInt(challenge, 20);
			byte[] serverChallenge = Part(challenge, 24, 8);
			// Target information comes from the descriptor at offset 40 only when its flag is set
			// and the message can hold it; otherwise it is empty.
			byte[] targetInfo = (flags & TargetInfo) != 0 && challenge.Length >= 48 ? Buffer(challenge, 40) : new byte[0];
			bool unicode = (flags & Unicode) != 0;
			user = user ?? "";
			domain = domain ?? "";
			int slash = user.IndexOf('\\');
			if (slash >= 0 && domain.Length == 0) { domain = user.Substring(0, slash); user = user.Substring(slash + 1); }
			this.user = domain.Length > 0 ? domain + "\\" + user : user;

			byte[] clientChallenge = new byte[8];
			new SecureRandom().NextBytes(clientChallenge);
			byte[] ntHash = NtHash(password ?? "");
			byte[] lmResponse, ntResponse;
			if (useNtlmV2)
			{
				// The NTLMv2 key is HMAC-MD5 under the NT hash over the upper-cased user name
				// followed by the domain, as UTF-16.
				byte[] key = HmacMd5(ntHash, Encoding.Unicode.GetBytes(user.ToUpperInvariant() + domain));
				byte[] time = Timestamp(targetInfo);
				// Blob: version bytes 1,1 and six zeros, 8-byte time, client challenge, four
				// zeros, target info, four zeros.
				byte[] blob = Concat(new byte[] { 1, 1, 0, 0, 0, 0, 0, 0 }, time, clientChallenge, new byte[4], targetInfo, new byte[4]);
				// The 16-byte proof over server challenge and blob, followed by the blob itself.
				ntResponse = Concat(HmacMd5(key, Concat(serverChallenge, blob)), blob);
				// Always 24 bytes: a 16-byte proof over both challenges plus the client challenge.
				lmResponse = Concat(HmacMd5(key, Concat(serverChallenge, clientChallenge)), clientChallenge);
			}
			else if ((flags & ExtendedSecurity) != 0)
			{
				byte[] sessionHash;
				using (MD5 md5 = MD5.Create()) sessionHash = md5.ComputeHash(Concat(serverChallenge, clientChallenge));
				// DES under the NT hash over the first 8 bytes of MD5(server challenge + client
				// challenge).
				ntResponse = Desl(ntHash, Part(sessionHash, 0, 8));
				// The LM field carries the client challenge padded with 16 zeros to 24 bytes.
				lmResponse = Concat(clientChallenge, new byte[16]);
			}
			else
			{
				ntResponse = Desl(ntHash, serverChallenge);
				// With D(true) the LM field repeats the NT response.
				lmResponse = noLmResponse ? ntResponse : Desl(LmHash(password ?? ""), serverChallenge);
			}

			Encoding text = unicode ? Encoding.Unicode : Encoding.ASCII;
			// Order matches the six security buffers: LM response, NT response, domain, user,
			// workstation, and an empty session key.
			byte[][] fields = { lmResponse, ntResponse, text.GetBytes(domain), text.GetBytes(user), text.GetBytes(host ?? ""), new byte[0] };
			// The payload starts after the 64-byte fixed part of six 8-byte descriptors and the
			// flags at 60.
			int length = 64;
			foreach (byte[] field in fields) length += field.Length;
			byte[] message = new byte[length];
			Header(message, 3);
			int offset = 64;
			for (int f = 0; f < fields.Length; f++)
			{
				// Each descriptor holds length, the same value as maximum length, and the payload
				// offset; field f's starts at 12 + 8f.
				PutShort(message, 12 + f * 8, fields[f].Length);
				PutShort(message, 14 + f * 8, fields[f].Length);
				PutInt(message, 16 + f * 8, (uint)offset);
				Array.Copy(fields[f], 0, message, offset, fields[f].Length);
				offset += fields[f].Length;
			}
			// Echoes only the listed flags the server set, dropping OEM when Unicode is in use.
			PutInt(message, 60, (flags & (Unicode | Oem | Ntlm | AlwaysSign | ExtendedSecurity | Negotiate128 | Negotiate56 | TargetInfo)) & (unicode ? ~Oem : ~0u));
			return message;
		}

		/// <summary>The time of the challenge's target information (MsvAvTimestamp), else now.</summary>
		private static byte[] Timestamp(byte[] targetInfo)
		{
			// Walks id/length pairs; the list ends at id 0 or when fewer than 4 bytes remain.
			for (int at = 0; at + 4 <= targetInfo.Length;)
			{
				int id = targetInfo[at] | targetInfo[at + 1] << 8, size = targetInfo[at + 2] | targetInfo[at + 3] << 8;
				if (id == 0) break;
				// Only an id-7 entry exactly 8 bytes long is taken.
				if (id == 7 && size == 8) return Part(targetInfo, at + 4, 8);
				at += 4 + size;
			}
			return BitConverter.GetBytes(DateTime.UtcNow.ToFileTimeUtc());
		}

		private static byte[] NtHash(string password)
		{
			Org.BouncyCastle.Crypto.Digests.MD4Digest md4 = new Org.BouncyCastle.Crypto.Digests.MD4Digest();
			byte[] data = Encoding.Unicode.GetBytes(password);
			md4.BlockUpdate(data, 0, data.Length);
			byte[] hash = new byte[16];
			md4.DoFinal(hash, 0);
			return hash;
		}

		private static byte[] LmHash(string password)
		{
			byte[] oem = new byte[14];
			// Non-ASCII characters become '?'; the upper-cased password is cut or zero-padded to
			// 14 bytes.
			byte[] upper = Encoding.ASCII.GetBytes(password.ToUpperInvariant());
			Array.Copy(upper, 0, oem, 0, Math.Min(14, upper.Length));
			byte[] magic = Encoding.ASCII.GetBytes("KGS!@#$%");
			// Each 7-byte half encrypts the same constant, giving a 16-byte hash.
			return Concat(Des(Part(oem, 0, 7), magic), Des(Part(oem, 7, 7), magic));
		}

		/// <summary>The 16-byte hash (zero-padded to 21) as three DES keys over the 8 bytes.</summary>
		private static byte[] Desl(byte[] hash, byte[] data)
		{
			// Zero-padding 16 bytes to 21 gives three 7-byte keys, so the response is 3 × 8 = 24
			// bytes.
			byte[] key = new byte[21];
			Array.Copy(hash, 0, key, 0, 16);
			return Concat(Des(Part(key, 0, 7), data), Des(Part(key, 7, 7), data), Des(Part(key, 14, 7), data));
		}

		private static byte[] Des(byte[] key7, byte[] data)
		{
			// Spreads the 56 key bits over 8 bytes, seven at the top of each; DES treats each low
			// bit as parity and ignores it.
			byte[] key = new byte[8];
			key[0] = key7[0];
			// For b = 1, key[1] gets key7[0]'s low bit at the top and key7[1]'s high seven bits
			// below it.
			for (int b = 1; b < 7; b++) key[b] = (byte)(key7[b - 1] << (8 - b) | key7[b] >> b);
			key[7] = (byte)(key7[6] << 1);
			Org.BouncyCastle.Crypto.Engines.DesEngine des = new Org.BouncyCastle.Crypto.Engines.DesEngine();
			des.Init(true, new Org.BouncyCastle.Crypto.Parameters.KeyParameter(key));
			byte[] output = new byte[8];
			// Encrypts exactly one 8-byte block of data.
			des.ProcessBlock(data, 0, output, 0);
			return output;
		}

		private static byte[] HmacMd5(byte[] key, byte[] data) { using (HMACMD5 hmac = new HMACMD5(key)) return hmac.ComputeHash(data); }

		private static void Header(byte[] message, int type)
		{
			Array.Copy(Encoding.ASCII.GetBytes("NTLMSSP\0"), message, 8);
			PutInt(message, 8, (uint)type);
		}

		/// <summary>
		/// NTLM integers are little-endian; these helpers write and read them byte by byte.
		/// </summary>
		private static void PutShort(byte[] data, int at, int value) { data[at] = (byte)value; data[at + 1] = (byte)(value >> 8); }
		private static void PutInt(byte[] data, int at, uint value) { for (int b = 0; b < 4; b++) data[at + b] = (byte)(value >> (8 * b)); }
		private static int GetInt(byte[] data, int at) { return data[at] | data[at + 1] << 8 | data[at + 2] << 16 | data[at + 3] << 24; }
		private static byte[] Part(byte[] data, int at, int count) { byte[] part = new byte[count]; Array.Copy(data, at, part, 0, count); return part; }
		private static byte[] Buffer(byte[] message, int at)
		{
			// A descriptor is a 2-byte length and a 4-byte offset at +4; one reaching past the end
			// of the message yields an empty array.
			int length = message[at] | message[at + 1] << 8, offset = GetInt(message, at + 4);
			return offset + length <= message.Length ? Part(message, offset, length) : new byte[0];
		}
		private static byte[] Concat(params byte[][] parts)
		{
			int length = 0;
			foreach (byte[] part in parts) length += part.Length;
			byte[] result = new byte[length];
			int at = 0;
			foreach (byte[] part in parts) { Array.Copy(part, 0, result, at, part.Length); at += part.Length; }
			return result;
		}
	}
}
