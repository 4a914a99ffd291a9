/*
 * Implements the SSH binary packet transport and connection bookkeeping shared by the concrete
 * transport classes. Outgoing packets are built with CreatePacket and then compressed, padded,
 * MACed and encrypted in SendPacketCore. Incoming bytes are reassembled, decrypted, verified and
 * inflated by OnDataIn and handed to ProcessMessage, which queues what it declines for
 * ReceivePacket and AwaitReply. Key exchange moves KeyExchangeState from 0 to 4 through
 * SendKexInit, ReadRemoteAlgorithms and the NEWKEYS handler. The exchange hash and key derivation
 * are done here, and the algorithm-specific steps are left to abstract hooks. Threads coordinate
 * through Monitor on dnx, the sending and awaitingReply flags, WaitForData and PulseAll.
 */
using System;
using System.Net.Sockets;
using System.Security.Cryptography;

namespace SshTransport
{
	/// <summary>
	/// Abstract base class for the SSH transport classes.
	/// It defines common methods and abstractions shared by all of these classes.
	/// </summary>
	internal abstract class SshTransportBase : SshConnectionBase
	{
		/// <summary>
		/// Receives g^x mod p as computed by SetDhPrivateKey, so each successful call to
		/// SetDhPrivateKey or InitializeDhGroup ends in this hook.
		/// </summary>
		public abstract void SendDhInit(BigNumber e);
		public abstract void ProcessDhReply(BigNumber f);
		/// <summary>
		/// Called by ExchangeVersions with SshVersion just before the identification line is
		/// written to the socket.
		/// </summary>
		public abstract void SendVersion(string version);
		/// <summary>
		/// ExchangeVersions passes every line read up to and including the accepted identification
		/// line, with CRLF between lines, so any text a peer sends before its SSH- line is
		/// included.
		/// </summary>
		public abstract void ReceiveVersion(string version);
		public abstract string GetPeerName();
		/// <summary>
		/// SendKexInit passes the KEXINIT payload from the message type byte onward (offset 5 of
		/// the built packet), which is the form that enters the exchange hash.
		/// </summary>
		public abstract void SendRaw(byte[] data);
		/// <summary>
		/// ReadRemoteAlgorithms passes the complete received KEXINIT payload before it reads any
		/// field, so the copy includes the cookie and every name list.
		/// </summary>
		public abstract void StoreRemoteKexInit(byte[] data);
		/// <summary>
		/// ComputeExchangeHash calls this before it reads the identification strings, the KEXINIT
		/// copies, the host key blob and the DH values.
		/// </summary>
		public abstract void PrepareKeyExchange();
		/// <summary>
		/// Both NEWKEYS hooks are invoked from the SSH_MSG_NEWKEYS branch of ProcessMessage;
		/// OnNewKeysSent is called there only when SendLocalKeysAfterRemoteKeys is true.
		/// </summary>
		protected internal abstract void OnNewKeysSent();
		protected internal abstract void OnNewKeysReceived();
		/// <summary>
		/// Expected to return the chosen name or null; NegotiateOrFail turns null into error 1003,
		/// and FindCommonAlgorithm is a ready local-preference implementation.
		/// </summary>
		protected internal abstract string NegotiateAlgorithm(string[] local, string[] remote);
		protected internal abstract void OnChannelClosed(SshSessionChannel channel);
		protected internal abstract void OnChannelData(SshSessionChannel channel, SshPacket packet);
		/// <summary>
		/// accept is a one-element output array that starts false; leaving it false makes
		/// HandleChannelOpen answer with SSH_MSG_CHANNEL_OPEN_FAILURE.
		/// </summary>
		protected internal abstract void AllowChannelOpen(string channelId, string channelType, byte[] data, bool[] accept);
		protected internal abstract void OnChannelOpened(SshSessionChannel channel);
		/// <summary>
		/// success is a one-element output array; its value chooses between the
		/// SSH_MSG_CHANNEL_SUCCESS and FAILURE replies and decides whether HandleUnknownRequest
		/// runs afterwards.
		/// </summary>
		protected internal abstract void HandleChannelRequest(SshSessionChannel channel, string request, SshPacket packet, bool[] success);
		/// <summary>
		/// Runs after the reply when a request other than the OpenSSH keepalive succeeded, with the
		/// same packet object HandleChannelRequest received.
		/// </summary>
		protected internal abstract void HandleUnknownRequest(SshSessionChannel channel, string request, SshPacket packet);
		/// <summary>
		/// Sink for all progress text produced here, including LogPacket dumps and DebugLog output.
		/// </summary>
		protected internal abstract void Log(string message);

		/// <summary>
		/// Returns whether the value matches one of the comma delimited patterns.
		/// </summary>
		public static bool IsAlgorithmListed(string value, string patterns)
		{
			// The patterns are the comma-separated entries; the loop returns on the first match
			// and gives false when none matches. With the default versionPattern, "SSH-2.0-Server"
			// matches the second entry.
			string[] parts = ByteUtil.SplitNonEmpty(patterns, ",", true);
			for (int index = 0; index < parts.Length; index++)
			{
				if (WildcardMatcher.Matches(value, parts[index]))
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Packets ProcessMessage declined, kept in arrival order; ReceivePacket takes from the
		/// head, and ProcessQueuedPackets replays them after NEWKEYS.
		/// </summary>
		private PacketQueue pendingPackets = new PacketQueue();

		/// <summary>
		/// When false, ExchangeVersions reports an identification line that fails versionPattern
		/// through ReportError and carries on with it instead of throwing 1002.
		/// </summary>
		protected internal Boolean FailOnBadVersion = true;

		/// <summary>
		/// Local identification line; SetSshVersion only stores values that pass versionPattern,
		/// and ExchangeVersions sends it as is.
		/// </summary>
		protected internal String SshVersion = null;
		protected internal String KeyExchangeAlgorithm = "";
		protected internal String ServerHostKeyAlgorithm = "";

		/// <summary>
		/// Open channels keyed by the decimal string of their local id, the same string
		/// GetChannelFromPacket builds from a received recipient id.
		/// </summary>
		protected internal System.Collections.Hashtable Channels = new System.Collections.Hashtable();
		/// <summary>
		/// Where the next free-id search starts; CreateChannel and HandleChannelOpen leave it on
		/// the id they just used.
		/// </summary>
		protected internal int CurrentChannelIndex = 0;
		/// <summary>
		/// Initial local window for channels made by CreateChannel and the level SendWindowAdjust
		/// refills to; OnDataIn also widens its packet length limit when this exceeds 1048576.
		/// </summary>
		private int maxWindowSize = 1048576;
		/// <summary>
		/// Upper limit passed to ComputeSendSize for every outgoing data chunk, and the maximum
		/// packet size announced for channels made by CreateChannel.
		/// </summary>
		private int maxPacketSize = 32768;
		/// <summary>
		/// Key exchange progress: SendKexInit sets 0, reading the remote KEXINIT sets 1, NEWKEYS is
		/// accepted only at 3, and 4 means keys are in use, which is what IsKeysEstablished tests.
		/// </summary>
		protected internal int KeyExchangeState = 0;
		/// <summary>
		/// When true, the NEWKEYS handler calls OnNewKeysSent right after OnNewKeysReceived.
		/// </summary>
		protected internal Boolean SendLocalKeysAfterRemoteKeys = false;
		/// <summary>
		/// Set by ReadRemoteAlgorithms when the peer announced a guessed key exchange packet and
		/// its first choices do not match the negotiated algorithms.
		/// </summary>
		protected internal Boolean KexGuessWrong = false;
		/// <summary>
		/// Byte count after which OnDataIn starts a new key exchange; 1073741824 is 2^30. Zero or
		/// less turns the check off, and a PuTTY winadj channel request sets it to 0 when
		/// puttyCompatible is on.
		/// </summary>
		private long rekeyThreshold = 1073741824;
		/// <summary>
		/// Packet bytes counted since the last NEWKEYS, added by both SendPacketCore and OnDataIn
		/// while KeyExchangeState is 4.
		/// </summary>
		private long bytesSinceRekey = 0;
		/// <summary>
		/// Enables LogPacket; logPacketBytes below adds a hex dump to each logged packet.
		/// </summary>
		private Boolean logPackets = false;

		private Boolean logPacketBytes = true;
		private bool logSftpPackets = false;
		private bool logDebug = false;
		private Boolean puttyCompatible = true;
		private Boolean openSshCompatible = true;
		/// <summary>
		/// Local preference lists, each passed through its AlgorithmNames filter when set and again
		/// in ResetConnectionState; SendKexInit advertises them and ReadRemoteAlgorithms negotiates
		/// against them.
		/// </summary>
		private string[] kexAlgorithms = AlgorithmNames.KeyExchangeAlgorithms;
		private string[] hostKeyAlgorithms = AlgorithmNames.PublicKeyPreferenceOrder;
		private string[] encryptionAlgorithms = AlgorithmNames.CipherPreferenceOrder;
		private string[] macAlgorithms = AlgorithmNames.MacPreferenceOrder;
		private string[] compressionAlgorithms = AlgorithmNames.CompressionPreferenceOrder;
		/// <summary>
		/// Host key used by SignData and the host key blob methods; SetCertificate only accepts
		/// null or a key holding its private part.
		/// </summary>
		private HostKey certificate = null;
		// Value of p of the DH group exchange.
		protected internal BigNumber DhPrime = null;
		// Value of g of the DH group exchange.
		protected internal BigNumber DhGenerator = null;
		/// <summary>
		/// Secret exponent x; SetDhPrivateKey stores it before sending g^x mod p.
		/// </summary>
		protected internal BigNumber DhPrivateExponent = null;
		/// <summary>
		/// Shared secret K; ComputeExchangeHash hashes it and DeriveKey places it at the front of
		/// every key derivation input.
		/// </summary>
		protected internal BigNumber DhSharedSecret = null;
		/// <summary>
		/// e and f of the exchange; both go into the exchange hash in that order, before K.
		/// </summary>
		protected internal BigNumber DhE = null;
		protected internal BigNumber DhF = null;
		protected internal BigNumber DhServerSecret = null;
		/// <summary>
		/// The minimum, preferred and maximum group sizes are written into the exchange hash for
		/// group exchange algorithms; with UseFixedDhGroup only the preferred size is written.
		/// </summary>
		protected internal int DhPreferredGroupSize = 0;
		protected internal int DhMinGroupSize = 1024;
		protected internal int DhMaxGroupSize = 8192;
		protected internal bool UseFixedDhGroup = false;
		/// <summary>
		/// Set by InitializeDhGroup for the fixed groups; it both hashes the exchange data and
		/// derives every key, so it must be set before ComputeExchangeHash or DeriveKey runs.
		/// </summary>
		protected internal System.Security.Cryptography.HashAlgorithm ExchangeHashAlgorithm = null;
		protected internal byte[] ExchangeHash = null; // H (exchange hash)
		protected internal byte[] SessionId = null; // H of the first key exchange
		/// <summary>
		/// Identification strings hashed by ComputeExchangeHash after StripVersionPrefix removes
		/// anything before "SSH-".
		/// </summary>
		protected internal String LocalIdentification = "";
		protected internal String RemoteIdentification = "";
		/// <summary>
		/// KEXINIT payloads hashed as binary strings, client first, so each side must keep exactly
		/// the bytes that went over the wire.
		/// </summary>
		protected internal byte[] ClientKexInit = null;
		protected internal byte[] ServerKexInit = null;
		/// <summary>
		/// Host key blob hashed after the two KEXINIT payloads; SetServerHostKeyBlob sets it.
		/// </summary>
		protected internal byte[] ServerHostKeyBlob = null;
		/// <summary>
		/// True while one thread owns the send path in SendPacketCore; other senders and
		/// CloseConnection wait on dnx until it clears and PulseAll wakes them.
		/// </summary>
		private bool sending = false;
		/// <summary>
		/// True while AwaitReply is collecting packets; CloseConnection waits for it to clear
		/// before closing.
		/// </summary>
		private bool awaitingReply = false;
		/// <summary>
		/// Set by the first CloseConnection call while it waits for in-flight work, so a nested
		/// call does not wait again.
		/// </summary>
		protected internal bool Closing = false;

		// C->S encryption algorithm
		protected internal String ClientEncryption = null;
		// C->S key
		protected internal byte[] EncKeyClientToServer = null;
		// C->S IV
		protected internal byte[] IvClientToServer = null;
		// C->S mac algorithm
		protected internal String ClientMac = null;
		// C->S mac key
		protected internal byte[] MacKeyClientToServer = null;
		/// <summary>
		/// Counter or nonce state per direction: a copy of the IV for CTR and GCM ciphers, the
		/// sequence number for chacha20-poly1305, and null otherwise, in which case
		/// TransformCounterMode runs the cipher directly.
		/// </summary>
		protected internal byte[] IncomingNonce = null;
		protected internal byte[] OutgoingNonce = null;
		public String ClientCompression = null;
		protected internal String ServerEncryption = null; // S->C encryption algorithm
		// S->C key
		protected internal byte[] EncKeyServerToClient = null;

		protected internal byte[] IvServerToClient = null; // S->C IV
		// S->C mac algorithm
		protected internal String ServerMac = null;

		protected internal byte[] MacKeyServerToClient = null; // S->C mac key
		protected internal EcdsaKey EcdsaKey = null;
		public String ServerCompression = null;
		/// <summary>
		/// Either a PacketCipher for AEAD ciphers, which IsOutgoingAead detects by type, or a plain
		/// transform; null means packets go out unencrypted.
		/// </summary>
		private System.Security.Cryptography.ICryptoTransform outgoingCipher = null;
		/// <summary>
		/// Padding granularity used when sizing packets; 8 until keys are installed, then the
		/// cipher's input block size.
		/// </summary>
		private int outgoingBlockSize = 0;

		private System.Security.Cryptography.ICryptoTransform incomingCipher = null;
		private int incomingBlockSize = 0;
		/// <summary>
		/// Receive buffer for one packet, starting at its length field; OnDataIn replaces it with a
		/// larger array when a packet does not fit.
		/// </summary>
		private byte[] inBuffer = new byte[65536];
		/// <summary>
		/// OnDataIn parser state: 0 start a packet, 1 reading the header block, 2 reading the body,
		/// 3 body complete with the MAC still being read.
		/// </summary>
		private int inState = 0;
		/// <summary>
		/// Length field plus the 4 length bytes, so it counts every buffered byte of the packet
		/// before the MAC.
		/// </summary>
		private int inPacketLength = 0;
		/// <summary>
		/// inRead counts bytes buffered for the current packet and inDecrypted how many of them are
		/// already decrypted; decryption always trails reading.
		/// </summary>
		private int inRead = 0;
		private int inDecrypted = 0;
		private System.Security.Cryptography.KeyedHashAlgorithm outgoingMac = null;
		private System.Security.Cryptography.KeyedHashAlgorithm incomingMac = null;

		/// <summary>
		/// MAC lengths in bytes, 0 when the direction has no MAC; OnDataIn expects exactly
		/// incomingMacLength bytes after each packet.
		/// </summary>
		private int outgoingMacLength = 0;
		private int incomingMacLength = 0;
		/// <summary>
		/// Received MAC bytes for the current packet; inMacIndex counts how many have arrived,
		/// since the MAC may span several OnDataIn calls.
		/// </summary>
		private byte[] inMac = SshConstants.k;
		private int inMacIndex = 0;
		/// <summary>
		/// Sequence number fed into the outgoing MAC and the chacha20-poly1305 nonce; it advances
		/// once per packet sent, even when the send was left blocked.
		/// </summary>
		private int outSequence = 0;
		/// <summary>
		/// Incoming packet sequence number.
		/// </summary>
		private int inSequence = 0;
		/// <summary>
		/// Set by InitOutgoingKeys for zlib or by InitializeDecompression; compressBuffer holds the
		/// compressed payload of the current packet.
		/// </summary>
		private DeflateCompressor compressor = null;
		private byte[] compressBuffer = SshConstants.k;
		// Whether the deflater has been initialized.
		private bool compressorInitialized = false;
		/// <summary>
		/// Inflater for incoming payloads; the zlib header of the first compressed packet is
		/// checked once, tracked by decompressorInitialized.
		/// </summary>
		private InflateDecompressor decompressor = null;
		private byte[] decompressBuffer = SshConstants.k;
		// Whether the inflater has been initialized.
		private bool decompressorInitialized = false;

		/// <summary>
		/// When true, VerifySignature treats the whole blob as the signature instead of reading an
		/// algorithm name and a binary string from it.
		/// </summary>
		private bool expectRawSignature = false;
		// Support for buggy HMAC. Only for backwards compatibility with
		// old SSH-2 implementations.
		private bool useBugCompatibleHmac = false;
		/// <summary>
		/// Set after OnDataIn sends a KEXINIT because of the byte threshold; while set,
		/// SendPacketCore holds ordinary packets and ProcessMessage declines everything except
		/// KEXINIT.
		/// </summary>
		protected internal bool RekeyPending = false;
		/// <summary>
		/// Incoming SSH_MSG_CHANNEL_OPEN is declined by ProcessMessage until this is true.
		/// </summary>
		protected internal bool ServiceAccepted = false;
		/// <summary>
		/// Sends an EOF message before closing a channel.
		/// </summary>
		private bool sendEofBeforeClose = true;
		/// <summary>
		/// Whether messages for unknown channels are ignored instead of raising an error.
		/// </summary>
		private bool ignoreInvalidPackets = false;
		/// <summary>
		/// Interval in seconds between keep-alive requests.
		/// </summary>
		private int keepAliveInterval = 0;
		/// <summary>
		/// Specifies the number of keep-alive attempts allowed before closing the connection when the keep-alive interval is nonzero.
		/// </summary>
		private int keepAliveCountMax = 5;
		/// <summary>
		/// Point in time at which the next keep-alive is due.
		/// </summary>
		protected internal long keepAliveDeadline = 0;
		/// <summary>
		/// Keepalives sent with no packet coming back; ProcessMessage resets it to 0 on every
		/// packet, and SendKeepAliveIfDue disconnects once it passes keepAliveCountMax.
		/// </summary>
		protected internal int keepAliveCount = 0;
		/// <summary>
		/// Keeps SendKeepAliveIfDue from starting again while a keepalive is being sent.
		/// </summary>
		private bool sendingKeepAlive = false;

		/// <summary>
		/// Specifies the maximum number of channels allowed per session.
		/// </summary>
		private int maxChannelCount = 1024;
		/// <summary>
		/// Specifies the amount of time before a channel is left inactive and considered idle.
		/// </summary>
		private int defaultChannelIdleTimeout = 0;

		/// <summary>
		/// Bytes of an earlier send that would have blocked; FlushBlockedOutput sends them before
		/// the next packet so the byte stream stays in order.
		/// </summary>
		private ByteBuffer2 blockedOutput = new ByteBuffer2();
		/// <summary>
		/// Specifies a comma delimited list of accepted remote SSH version strings. It supports '*' wildcards.
		/// </summary>
		private String versionPattern = "*SSH-1.99-*,*SSH-2.0-*";

		/// <summary>
		/// Creates an instance of the class.
		/// </summary>
		public SshTransportBase(Object owner, Socket socket, Object context) : base(owner, socket, context)
		{
			// ResetState runs first so values a subclass sets in OnInitialize are not overwritten;
			// OnInitialize is virtual and runs inside the base constructor, before any derived
			// constructor body.
			this.ResetState();
			OnInitialize();
		}

		// Method used to reset class state.
		private void ResetState()
		{
			// Restores every field to its declared default and reapplies the socket settings at
			// the end; ResetSession calls it after the base reset.
			pendingPackets = new PacketQueue();

			this.FailOnBadVersion = true;

			SshVersion = null;
			KeyExchangeAlgorithm = "";
			ServerHostKeyAlgorithm = "";
			Channels = new System.Collections.Hashtable();
			CurrentChannelIndex = 0;
			maxWindowSize = 1048576;
			maxPacketSize = 32768;
			KeyExchangeState = 0;
			SendLocalKeysAfterRemoteKeys = false;
			KexGuessWrong = false;
			rekeyThreshold = 1073741824;
			bytesSinceRekey = 0;
			logPackets = false;

			logPacketBytes = true;
			logDebug = false;
			puttyCompatible = true;
			openSshCompatible = true;

			kexAlgorithms = AlgorithmNames.KeyExchangeAlgorithms;
			hostKeyAlgorithms = AlgorithmNames.PublicKeyPreferenceOrder;
			encryptionAlgorithms = AlgorithmNames.CipherPreferenceOrder;
			macAlgorithms = AlgorithmNames.MacPreferenceOrder;
			compressionAlgorithms = AlgorithmNames.CompressionPreferenceOrder;

			certificate = null;
			DhPrime = null;
			DhGenerator = null;
			DhPrivateExponent = null;
			DhSharedSecret = null;
			DhE = null;
			DhF = null;
			DhServerSecret = null;

			DhPreferredGroupSize = 0;
			DhMinGroupSize = 1024;
			DhMaxGroupSize = 8192;
			UseFixedDhGroup = false;
			ExchangeHashAlgorithm = null;
			ExchangeHash = null;
			SessionId = null;
			LocalIdentification = "";
			RemoteIdentification = "";
			ClientKexInit = null;
			ServerKexInit = null;
			ServerHostKeyBlob = null;

			sending = false;
			awaitingReply = false;
			Closing = false;
			ClientEncryption = null;
			EncKeyClientToServer = null;
			IvClientToServer = null;
			ClientMac = null;
			MacKeyClientToServer = null;
			IncomingNonce = null;
			OutgoingNonce = null;
			ClientCompression = null;
			ServerEncryption = null;
			EncKeyServerToClient = null;
			IvServerToClient = null;
			ServerMac = null;
			MacKeyServerToClient = null;
			ServerCompression = null;
			outgoingCipher = null;
			outgoingBlockSize = 0;
			incomingCipher = null;
			incomingBlockSize = 0;
			inBuffer = new byte[65536];
			inState = 0;
			inPacketLength = 0;
			inRead = 0;
			inDecrypted = 0;
			outgoingMac = null;
			incomingMac = null;
			outgoingMacLength = 0;
			incomingMacLength = 0;
			inMac = SshConstants.k;
			inMacIndex = 0;
			outSequence = 0;
			inSequence = 0;
			compressor = null;
			compressBuffer = SshConstants.k;
			compressorInitialized = false;
			decompressor = null;
			decompressBuffer = SshConstants.k;
			decompressorInitialized = false;

			expectRawSignature = false;
			useBugCompatibleHmac = false;
			RekeyPending = false;

			sendEofBeforeClose = true;
			ignoreInvalidPackets = false;
			// Data acceptance is turned off here and turned back on by StartKeyExchange after the
			// local KEXINIT has been sent.
			this.SetLinger(false);
			this.SetInBufferSize(65536);
			this.SetAcceptData(false);
			SetTcpKeepAlive(true);
			// The timeout also steers later behavior: SendChannelMessage and ProcessChannelWindow
			// branch on whether GetTimeout() is positive or zero.
			SetTimeout(60);
			keepAliveDeadline = 0;
			keepAliveInterval = 0;
			keepAliveCountMax = 5;
			keepAliveCount = 0;
			sendingKeepAlive = false;
			maxChannelCount = 1024;
			defaultChannelIdleTimeout = 0;
			ServiceAccepted = false;
		}

		/// <summary>
		/// Interval in seconds between keep-alive requests.
		/// </summary>
		public int GetKeepAliveInterval()
		{
			int retVal = keepAliveInterval;
			return retVal;
		}

		/// <summary>
		/// Number of keep-alive attempts allowed before closing the connection.
		/// </summary>
		public int GetKeepAliveCountMax()
		{
			int retVal = keepAliveCountMax;
			return retVal;
		}

		public string GetConnectionString()
		{
			string retVal = this.GetRemoteHost();
			return retVal;
		}

		/// <summary>
		/// Indicates the port for the remote host.
		/// </summary>
		public int GetRemotePort()
		{
			int retVal = this.tW();
			return retVal;
		}

		/// <summary>
		/// The preference list of compression algorithms to use.
		/// </summary>
		public string GetCompressionAlgorithms()
		{
			string retVal = ByteUtil.V(",", compressionAlgorithms);
			return retVal;
		}

		/// <summary>
		/// The preference list of encryption algorithms to use.
		/// </summary>
		public string GetEncryptionAlgorithms()
		{
			string retVal = ByteUtil.V(",", encryptionAlgorithms);
			return retVal;
		}

		/// <summary>
		/// The preference list of key exchange algorithms to use.
		/// </summary>
		public string GetKexAlgorithms()
		{
			string retVal = ByteUtil.V(",", kexAlgorithms);
			return retVal;
		}

		/// <summary>
		/// The preference list of mac algorithms to use.
		/// </summary>
		public string GetMacAlgorithms()
		{
			string retVal = ByteUtil.V(",", macAlgorithms);
			return retVal;
		}

		/// <summary>
		/// The preference list of public key algorithms to use.
		/// </summary>
		public string GetHostKeyAlgorithms()
		{
			string retVal = ByteUtil.V(",", hostKeyAlgorithms);
			return retVal;
		}

		/// <summary>
		/// Returns the public key algorithm preference list.
		/// </summary>
		public string[] GetHostKeyAlgorithmArray()
		{
			string[] retVal = hostKeyAlgorithms;
			return retVal;
		}

		/// <summary>
		/// The certificate used to identify this host.
		/// </summary>
		public HostKey GetCertificate()
		{
			HostKey retVal = certificate;
			return retVal;
		}

		/// <summary>
		/// The local SSH identification string sent to the remote host.
		/// </summary>
		public string GetSshVersion()
		{
			string retVal = SshVersion;
			return retVal;
		}

		public System.Collections.Hashtable GetChannels()
		{
			System.Collections.Hashtable retVal = Channels;
			return retVal;
		}

		public int GetMaxChannelCount()
		{
			int retVal = maxChannelCount;
			return retVal;
		}

		public int GetDefaultChannelIdleTimeout()
		{
			int retVal = defaultChannelIdleTimeout;
			return retVal;
		}

		public void SetCompressionAlgorithmsText(String value)
		{
			this.ApplySetting(value);
		}

		public void SetOutputWindow(int value)
		{
			SetRemotePort(value);
		}

		/// <summary>
		/// Sets the comma delimited preference list of compression algorithms.
		/// </summary>
		public void SetCompressionAlgorithms(String value)
		{
			// The text is split on commas and the parts go through SetCompressionList, so only
			// what AlgorithmNames.FilterCompression returns is kept.
			this.SetCompressionList(ByteUtil.SplitNonEmpty(value, ",", true));
		}

		/// <summary>
		/// Sets the comma delimited preference list of encryption algorithms.
		/// </summary>
		public void SetEncryptionAlgorithms(String value)
		{
			SetEncryptionList(ByteUtil.SplitNonEmpty(value, ",", true));
		}

		/// <summary>
		/// Sets the comma delimited preference list of key exchange algorithms.
		/// </summary>
		public void SetKexAlgorithms(String value)
		{
			SetKexList(ByteUtil.SplitNonEmpty(value, ",", true));
		}

		/// <summary>
		/// Sets the comma delimited preference list of mac algorithms.
		/// </summary>
		public void SetMacAlgorithms(String value)
		{
			SetMacList(ByteUtil.SplitNonEmpty(value, ",", true));
		}

		/// <summary>
		/// Sets the comma delimited preference list of public key algorithms.
		/// </summary>
		public void SetHostKeyAlgorithms(String value)
		{
			SetHostKeyList(ByteUtil.SplitNonEmpty(value, ",", true));
		}

		public void SetCompressionList(String[] value)
		{
			// The filtered list replaces the old one and takes effect at the next SendKexInit;
			// algorithms already negotiated stay as they are.
			compressionAlgorithms = AlgorithmNames.FilterCompression(value);
		}

		public void SetEncryptionList(String[] value)
		{
			encryptionAlgorithms = AlgorithmNames.FilterCiphers(value);
		}

		public void SetKexList(String[] value)
		{
			kexAlgorithms = AlgorithmNames.FilterKeyExchange(value);
		}

		public void SetMacList(String[] value)
		{
			macAlgorithms = AlgorithmNames.FilterMacs(value);
		}

		public void SetHostKeyList(String[] value)
		{
			hostKeyAlgorithms = AlgorithmNames.FilterHostKeys(value);
		}

		/// <summary>
		/// Specifies the certificate used to identify this host.
		/// </summary>
		public void SetCertificate(HostKey value)
		{
			// Null clears the host key; otherwise the key must carry its private part because
			// SignData signs with it, and a public-only key throws 223.
			bool valid = value == null || value.HasPrivateKey();
			if (!valid)
			{
				throw new SshException(223, "SSHCert must have a private key.");
			}
			certificate = value;
		}

		/// <summary>
		/// Sets the local SSH host identification string sent to the remote host.
		/// </summary>
		public void SetSshVersion(string value)
		{
			String message;
			// The local value is checked against the same versionPattern used for the peer, so
			// with the default pattern "SSH-2.0-Client" is stored while "SSH-1.5-Client" throws
			// 1002.
			bool matches = IsAlgorithmListed(value, versionPattern);
			if (!matches)
			{
				message = "Unrecognized remote SSH version string format: " + value;
				throw new SshException(1002, message);
			}
			SshVersion = value;
		}

		/// <summary>
		/// Resets the SSH client.
		/// </summary>
		public override void ResetSession()
		{
			// The base reset runs before ResetState, so this class's defaults are the last ones
			// applied.
			base.ResetSession();
			this.ResetState();
		}

		/// <summary>
		/// Checks idle and keep-alive timeouts.
		/// </summary>
		internal override void OnIdleTimeout(int timeout)
		{
			base.OnIdleTimeout(timeout);
			// Nothing is checked before key exchange finishes or after a disconnect, since
			// keepalives and channel closes both need the encrypted connection.
			if (IsKeysEstablished() && IsConnected())
			{
				Object monitor;
				// keep-alive
				if (GetKeepAliveInterval() > 0)
				{
					// Taken on dnx so the keepalive send does not interleave with another thread's
					// send or reply wait.
					System.Threading.Monitor.Enter(monitor = dnx);
					try
					{
						SendKeepAliveIfDue();
					}
					finally
					{
						System.Threading.Monitor.Exit(monitor);
					}
				}

				// idle timeout check
				System.Threading.Monitor.Enter(monitor = dnx);
				// Idle scan: a channel is idle when its flags hold an idle timeout, its byte
				// counter holds a deadline in milliseconds, and the current time is past that
				// deadline; sent and received data push the deadline forward.
				try
				{
					System.Collections.IEnumerator keys = CollectionUtil.GetKeys(Channels);
					SshSessionChannel channel;
					// Matches are collected first and closed in a second pass, so no close runs
					// while the Hashtable enumerator is in use.
					PacketQueue idleChannels = new PacketQueue();
					long now = BufferCopy.UnixTimeMillis();
					while (keys.MoveNext())
					{
						channel = (SshSessionChannel) CollectionUtil.Get(Channels, keys.Current);
						if (channel != null && channel.GetChannelFlags() > 0 && channel.GetByteCounter() > 0 && now > channel.GetByteCounter())
						{
							// enqueue the channel to be closed
							idleChannels.Add(channel);
						}
					}

					// close the channels marked as idle
					for (int index = 0; index < idleChannels.GetCount(); index++)
					{
						try
						{
							// A failed close is reported and the loop moves on, so one failing
							// channel does not keep the others open.
							this.CloseChannel((SshSessionChannel) idleChannels.GetAt(index));
						}
						catch (SshException error)
						{
							// report the failed close attempt
							base.ReportError(error);
						}
					}
				}
				finally
				{
					System.Threading.Monitor.Exit(monitor);
				}
			}
		}

		// sends a keep-alive request if one is due
		private void SendKeepAliveIfDue()
		{
			// Returns when a keepalive is already in progress or the deadline has not passed;
			// ProcessMessage pushes the deadline forward on every incoming packet, so a peer that
			// keeps sending never triggers one.
			if (sendingKeepAlive || !(BufferCopy.UnixTimeMillis() > keepAliveDeadline))
			{
				return;
			}
			// The interval is in seconds; with 30 the next keepalive is due 30000 ms from now.
			keepAliveDeadline = BufferCopy.UnixTimeMillis() + GetKeepAliveInterval() * 1000;
			sendingKeepAlive = true;
			keepAliveCount++;

			try
			{
				// if too many keep alives have been sent, close the SSH connection
				if (GetKeepAliveCountMax() > 0 && keepAliveCount > GetKeepAliveCountMax())
				{
					base.SetSocketConnected(false, false);
				}
				else
				{
					// send the keep-alive request
					SshPacket packet = CreatePacket(80);
					packet.WriteString("keepalive@openssh.com");
					packet.WriteBoolean(true);
					SendPacket(packet);
				}
			}
			catch (Exception error)
			{
				// Errors are reported rather than thrown so the idle timer caller keeps running;
				// the finally block always clears sendingKeepAlive.
				ReportError(SshException.GetCode(error), SshException.GetMessage(error));
			}
			finally
			{
				sendingKeepAlive = false;
			}
		}

		/// <summary>
		/// Gets or sets the config option with the specified key.
		/// </summary>
		/// <param name="option">the config option</param>
		/// <returns>Value of the config option as a String, or an empty string when it was set.</returns>
		protected internal override String ReadOption(IConnectionOptions option)
		{
			// Each recognised option returns its current value as text when queried and otherwise
			// stores the new value and returns an empty string; bool values come back as "True" or
			// "False". Unknown names go to the base class.
			if (option.Matches("X"))
			{
				if (option.IsQuery())
				{
					return this.GetDhPrivateHex();
				}
				// Setting X also sends g^x mod p through SetDhPrivateKey, so DhGenerator and
				// DhPrime must already be set.
				SetDhPrivateHex(option.GetValue());
			}
			else if (option.Matches("SendLocalKeysAfterRemoteKeys"))
			{
				if (option.IsQuery())
				{
					return String.Concat(this.GetLocalKeysAfterRemote());
				}
				this.SetLocalKeysAfterRemote(option.GetBool());
			}
			else if (option.Matches("FailOnBadSSHVersion"))
			{
				if (option.IsQuery())
				{
					return String.Concat(this.FailOnBadVersion);
				}
				this.FailOnBadVersion = option.GetBool();
			}
			else if (option.Matches("SSHVersion"))
			{
				if (option.IsQuery())
				{
					return this.GetSshVersion();
				}
				// SSHVersion goes through SetSshVersion and throws 1002 if the value does not
				// match versionPattern.
				SetSshVersion(option.GetValue());
			}
			else if (option.Matches("KeyRenegotiationThreshold"))
			{
				if (option.IsQuery())
				{
					return String.Concat(GetRekeyThreshold());
				}
				this.SetRekeyThreshold(option.GetLong());
			}
			else if (option.Matches("MaxWindowSize"))
			{
				if (option.IsQuery())
				{
					return String.Concat(maxWindowSize);
				}
				// A new MaxWindowSize affects channels created later and the length limit in
				// OnDataIn; existing channels reach it at their next SendWindowAdjust.
				maxWindowSize = option.GetInt();
			}
			else if (option.Matches("MaxPacketSize"))
			{
				if (option.IsQuery())
				{
					return String.Concat(maxPacketSize);
				}
				maxPacketSize = option.GetInt();
			}
			else if (option.Matches("SSHKeyRenegotiate") && option.IsQuery())
			{
				// Only the query form renegotiates, and it blocks until KeyExchangeState reaches
				// 4; setting SSHKeyRenegotiate falls through the later branches to the base class.
				StartKeyExchange();
			}
			else if (option.Matches("SSHEncryptionAlgorithms"))
			{
				if (option.IsQuery())
				{
					return this.GetEncryptionAlgorithms();
				}
				this.SetEncryptionAlgorithms(option.GetValue());
			}
			else if (option.Matches("SSHMacAlgorithms"))
			{
				if (option.IsQuery())
				{
					return this.GetMacAlgorithms();
				}
				this.SetMacAlgorithms(option.GetValue());
			}
			else if (option.Matches("SSHCompressionAlgorithms"))
			{
				if (option.IsQuery())
				{
					return GetCompressionAlgorithms();
				}
				SetCompressionAlgorithms(option.GetValue());
			}
			else if (option.Matches("SSHKeyExchangeAlgorithms"))
			{
				if (option.IsQuery())
				{
					return this.GetKexAlgorithms();
				}
				this.SetKexAlgorithms(option.GetValue());
			}
			else if (option.Matches("SSHPublicKeyAlgorithms"))
			{
				if (option.IsQuery())
				{
					return GetHostKeyAlgorithms();
				}
				SetHostKeyAlgorithms(option.GetValue());
			}
			else if (option.Matches("PuttyCompatible"))
			{
				if (option.IsQuery())
				{
					return String.Concat(puttyCompatible);
				}
				puttyCompatible = option.GetBool();
			}
			else if (option.Matches("OpenSSHCompatible"))
			{
				if (option.IsQuery())
				{
					return String.Concat(openSshCompatible);
				}
				openSshCompatible = option.GetBool();
			}
			else if (option.Matches("LogSSHPackets"))
			{
				if (option.IsQuery())
				{
					return String.Concat(logPackets);
				}
				logPackets = option.GetBool();
			}
			else if (option.Matches("LogSSHPacketsBytes"))
			{
				if (option.IsQuery())
				{
					return String.Concat(logPacketBytes);
				}
				logPacketBytes = option.GetBool();
			}
			else if (option.Matches("LogSFTPPackets"))
			{
				if (option.IsQuery())
				{
					return String.Concat(logSftpPackets);
				}
				logSftpPackets = option.GetBool();
			}
			else if (option.Matches("LogDebug"))
			{
				if (option.IsQuery())
				{
					return String.Concat(logDebug);
				}
				logDebug = option.GetBool();
			}
			else if (option.Matches("ExpectRawSignature"))
			{
				if (option.IsQuery())
				{
					return String.Concat(expectRawSignature);
				}
				expectRawSignature = option.GetBool();
			}
			else if (option.Matches("UseBugCompatibleHMAC"))
			{
				if (option.IsQuery())
				{
					return String.Concat(useBugCompatibleHmac);
				}
				useBugCompatibleHmac = option.GetBool();
			}
			else if (option.Matches("SSHHostIP") && option.IsQuery())
			{
				// SSHHostIP is read-only; setting it falls through the same way as
				// SSHKeyRenegotiate.
				return GetRemoteAddress();
			}
			else if (option.Matches("SendEOFBeforeCloseChannel"))
			{
				if (option.IsQuery())
				{
					return String.Concat(sendEofBeforeClose);
				}
				sendEofBeforeClose = option.GetBool();
			}
			else if (option.Matches("IgnoreInvalidPackets"))
			{
				if (option.IsQuery())
				{
					return String.Concat(ignoreInvalidPackets);
				}
				ignoreInvalidPackets = option.GetBool();
			}
			else if (option.Matches("RecordLength") && !ByteUtil.IsNullOrEmpty(option.GetIndex()))
			{
				if (option.IsQuery())
				{
					return String.Concat(GetChannelById(option.GetIndex()).GetPendingLength());
				}
				// A positive pending length makes SSH_MSG_CHANNEL_DATA go to the channel's
				// FlushBuffer instead of OnChannelData.
				GetChannelById(option.GetIndex()).SetPendingLength(option.GetInt());
			}
			else if (option.Matches("SSHKeepAliveInterval"))
			{
				if (option.IsQuery())
				{
					return String.Concat(keepAliveInterval);
				}
				// Seconds between keepalives; 0 turns keepalives off in OnIdleTimeout.
				keepAliveInterval = option.GetInt();
			}
			else if (option.Matches("SSHKeepAliveCountMax"))
			{
				if (option.IsQuery())
				{
					return String.Concat(keepAliveCountMax);
				}
				keepAliveCountMax = option.GetInt();
			}
			else if (option.Matches("MaxChannelCount"))
			{
				if (option.IsQuery())
				{
					return String.Concat(maxChannelCount);
				}
				maxChannelCount = option.GetInt();
			}
			else if (option.Matches("DefaultChannelIdleTimeout"))
			{
				if (option.IsQuery())
				{
					return String.Concat(defaultChannelIdleTimeout);
				}
				defaultChannelIdleTimeout = option.GetInt();
			}
			else if (option.Matches("AcceptData") && !ByteUtil.IsNullOrEmpty(option.GetIndex()))
			{
				if (option.IsQuery())
				{
					return String.Concat(GetChannelById(option.GetIndex()).IsReceiveEnabled());
				}
				GetChannelById(option.GetIndex()).SetReceiveEnabled(option.GetBool());
			}
			else if (option.Matches("SSHVersionPattern"))
			{
				if (option.IsQuery())
				{
					return versionPattern;
				}
				// The new pattern applies to the next SetSshVersion call and the next
				// ExchangeVersions.
				versionPattern = option.GetValue();
			}
			else
			{
				return base.ReadOption(option);
			}
			return "";
		}

		/// <summary>
		/// Sends data on a specific SSH channel.
		/// </summary>
		public void SendChannelMessage(String channelId, byte[] data)
		{
			// GetChannelById throws 1021 for an unknown id before anything is sent.
			SshSessionChannel channel = GetChannelById(channelId);
			// A positive timeout selects SendChannelData, which waits for window space; zero or
			// less selects SendChannelBytes, which throws code 135 instead of waiting and records
			// the reason on the channel.
			bool blocking = GetTimeout() <= 0;
			if (!blocking)
			{
				SendChannelData(channel, data);
			}
			else
			{
				this.SendChannelBytes(channel, data);
			}
		}

		/// <summary>
		/// Closes a channel.
		/// </summary>
		public void CloseChannelById(String channelId)
		{
			this.CloseChannel(GetChannelById(channelId));
		}

		/// <summary>
		/// Converts a byte array into its text form.
		/// </summary>
		public string BytesToString(byte[] data)
		{
			string retVal = ChannelRequestFormats.BytesToText(data);
			return retVal;
		}

		/// <summary>
		/// Converts text into a byte array.
		/// </summary>
		public byte[] StringToBytes(string text)
		{
			byte[] retVal = ChannelRequestFormats.TextToBytes(text);
			return retVal;
		}

		/// <summary>
		/// Creates a packet initialized with the given message type.
		/// </summary>
		public static SshPacket CreatePacket(byte messageType)
		{
			// The first five bytes are reserved for the 4-byte length and the padding-length byte;
			// SendPacketCore builds the real header in a new buffer and copies the payload from
			// offset 5, starting with the message type.
			SshPacket packet = new SshPacket();
			packet.WriteUInt32(0);
			packet.WriteByte(0);
			packet.WriteByte(messageType);
			SshPacket retVal = packet;
			return retVal;
		}

		/// <summary>
		/// Called when the object is created; may be overridden by inheriting classes.
		/// </summary>
		protected internal virtual void OnInitialize()
		{
		}
		/// <summary>
		/// Transmits SSH packets.
		/// </summary>
		protected internal void SendPacket(SshPacket packet)
		{
			this.SendPacketEx(packet, false);
		}
		/// <summary>
		/// Transmits SSH packets.
		/// </summary>
		protected internal void SendPacketEx(SshPacket packet, bool duringKeyExchange)
		{
			SendPacketCore(packet, duringKeyExchange, false);
		}
		/// <summary>
		///  Gets whether the connection has been fully established (i.e. kex is finished).
		/// </summary>
		protected internal virtual bool IsKeysEstablished()
		{
			// Only state 4 counts; during a re-exchange started by OnDataIn the state stays 4 and
			// RekeyPending does the holding instead.
			bool retVal = KeyExchangeState == 4;
			return retVal;
		}
		/// <summary>
		/// Transmits SSH packets.
		/// </summary>
		protected internal void SendPacketCore(SshPacket packet, bool duringKeyExchange, bool nonBlocking)
		{
			byte[] output;
			int payloadLength, totalLength, paddingLength, compressedLength;
			byte[] rawData, sequenceBytes;
			Exception error;
			String message;
			SshException blockedError;
			Object monitor;
			// First phase under dnx: wait until no other thread is sending, then, for ordinary
			// packets, until keys are established and no re-exchange is pending, and then claim
			// the send path.
			System.Threading.Monitor.Enter(monitor = dnx);
			try
			{
				while (sending)
				{
					this.WaitForData();
				}
				if (!duringKeyExchange)
				{
					// Key exchange packets pass duringKeyExchange true and skip this wait;
					// otherwise KEXINIT could never go out while RekeyPending holds other traffic.
					while (!this.IsKeysEstablished() || this.RekeyPending)
					{
						// Non-blocking callers get code 1133 instead of waiting;
						// SendChannelWindowed turns it into 135 and sets bit 2 on the channel.
						if (nonBlocking)
						{
							throw new SshException(1133, "would block, reason: key reExchange");
						}
						this.WaitForData();
					}
				}
				sending = true;
			}
			finally
			{
				// The lock is released while compressing and encrypting; the sending flag alone
				// keeps other threads out during that time.
				System.Threading.Monitor.Exit(monitor);
			}
			try
			{
				// Leftover bytes from an earlier blocked send must reach the socket before this
				// packet; on failure the send path is released and the error rethrown.
				this.FlushBlockedOutput(nonBlocking);
			}
			catch (SshException flushError)
			{
				sending = false;
				throw flushError;
			}
			LogPacket(packet, true);

			output = null;
			// Includes the five reserved bytes, so the payload itself is payloadLength - 5 bytes.
			payloadLength = packet.GetLength();

			totalLength = 0;
			paddingLength = 0;

			try
			{
				if (compressor != null)
				{
					compressedLength = 0;
					// The first packet compressed with a new compressor starts with ZlibHeader;
					// later packets continue the same stream.
					if (!compressorInitialized)
					{
						BufferCopy.Copy(ZlibHeader, 0, compressBuffer, 0, ZlibHeader.Length);
						compressedLength += ZlibHeader.Length;
						compressorInitialized = true;
					}
					rawData = packet.GetBuffer();
					// Compresses the payload from offset 5; payloadLength then becomes 5 plus the
					// compressed size, so the code below still subtracts 5 to get the body length.
					compressor.SetInput(rawData, 5, payloadLength - 5);
					do
					{
						compressor.Finish();
						compressedLength += compressor.Process(compressBuffer, compressedLength, compressBuffer.Length - compressedLength);
					}
					while (!((CompressionStream) compressor).IsFinished());
					compressedLength += compressor.WriteSyncFlush(compressBuffer, compressedLength, compressBuffer.Length - compressedLength);
					payloadLength = 5 + compressedLength;
				}
				if (IsOutgoingAead())
				{
					// AEAD layout: a 4-byte length, the padded body, then a 16-byte tag. The
					// length field counts the padding byte, payload and padding but neither the
					// length bytes nor the tag.
					totalLength = 4 + ByteUtil.RoundUpToBlock(System.Math.Max(payloadLength + 4, 16), outgoingBlockSize) + 16;
					paddingLength = totalLength - payloadLength - 16;
					output = new byte[totalLength];
					ByteUtil.WriteBigEndian((long) (totalLength - 4 - 16), output, 0, 4);
					output[4] = (byte) paddingLength;
					if (compressor != null)
					{
						BufferCopy.Copy(compressBuffer, 0, output, 5, payloadLength - 5);
					}
					else
					{
						packet.CopyTo(5, payloadLength - 5, output, 5);
					}
					// Random padding fills the bytes between the end of the payload and the start
					// of the tag.
					CryptoUtil.FillRandom(output, totalLength - paddingLength - 16, paddingLength);
					((PacketCipher) outgoingCipher).ProcessPacket(OutgoingNonce, output, 0, output.Length, output, 0);
				}
				else
				{
					// Non-AEAD layout. With 8-byte blocks and payloadLength 16 (an 11-byte
					// payload), max(20, 16) rounded to the block size is 24, giving 8 padding
					// bytes and a length field of 20; adding 4 before rounding keeps at least four
					// padding bytes.
					totalLength = ByteUtil.RoundUpToBlock(System.Math.Max(payloadLength + 4, 16), outgoingBlockSize);
					paddingLength = totalLength - payloadLength;
					// Room for the MAC is left after totalLength; the MAC is not encrypted.
					output = new byte[totalLength + outgoingMacLength];
					ByteUtil.WriteBigEndian((long) (totalLength - 4), output, 0, 4);
					output[4] = (byte) paddingLength;
					if (compressor != null)
					{
						BufferCopy.Copy(compressBuffer, 0, output, 5, payloadLength - 5);
					}
					else
					{
						packet.CopyTo(5, payloadLength - 5, output, 5);
					}
					CryptoUtil.FillRandom(output, totalLength - paddingLength, paddingLength);
					if (outgoingMac != null)
					{
						// The MAC covers the 4-byte sequence number and then the whole unencrypted
						// packet, from the length field through the padding, and is computed
						// before encryption.
						outgoingMac.Initialize();
						sequenceBytes = ByteUtil.GetInt32Bytes(outSequence);
						outgoingMac.TransformBlock(sequenceBytes, 0, sequenceBytes.Length, sequenceBytes, 0);
						outgoingMac.TransformBlock(output, 0, totalLength, output, 0);
						outgoingMac.TransformFinalBlock(new byte[0], 0, 0);
						BufferCopy.Copy(CryptoUtil.GetHash(outgoingMac), 0, output, totalLength, outgoingMacLength);
					}
					if (outgoingCipher != null)
					{
						// Only the first totalLength bytes are encrypted; TransformCounterMode
						// uses counter mode when OutgoingNonce is set and the plain transform
						// otherwise.
						this.TransformCounterMode(outgoingCipher, OutgoingNonce, output, 0, totalLength, output, 0);
					}
				}
			}
			catch (Exception encryptError)
			{
				// Any compression, MAC or cipher failure drops the connection, releases the send
				// path and wakes waiters before throwing 1014, since the stream would be out of
				// step with the peer.
				error = encryptError;
				message = "Error encrypting packet: " + SshException.GetMessage(error);
				try
				{
					base.SetSocketConnected(false, false);
				}
				finally
				{
					System.Threading.Monitor.Enter(monitor = dnx);
					try
					{
						sending = false;
						CollectionUtil.PulseAll(dnx);
					}
					finally
					{
						System.Threading.Monitor.Exit(monitor);
					}
				}
				throw new SshException(error, 1014, message);
			}
			System.Threading.Monitor.Enter(monitor = dnx);
			try
			{
				blockedError = null;
				try
				{
					if (!nonBlocking)
					{
						SendRawBytes(output, totalLength + outgoingMacLength);
					}
					else
					{
						SendNoWait(output, 0, totalLength + outgoingMacLength, 1);
					}
				}
				catch (Exception sendError)
				{
					error = sendError;
					// Code 135 means the send would block; the packet is treated as sent, with the
					// sequence number advanced and counters updated, and the error is rethrown
					// only after that bookkeeping.
					if ((error is SshException) && (((SshException) error).GetErrorCode() == 135))
					{
						blockedError = (SshException) error;
					}
					else
					{
						// Any other send failure disconnects and releases the send path before
						// throwing 1000.
						try
						{
							base.SetSocketConnected(false, false);
						}
						finally
						{
							sending = false;
						}
						message = "Error sending packet: " + SshException.GetMessage(error);
						throw new SshException(error, 1000, message);
					}
				}
				// The sequence number must advance for every packet the MAC and nonce were
				// computed with, including one left partly in blockedOutput.
				outSequence++;
				sending = false;
				if (KeyExchangeState == 4)
				{
					// Only traffic after a completed exchange counts toward the re-exchange
					// threshold.
					bytesSinceRekey += totalLength;
				}
				if (blockedError != null)
				{
					throw blockedError;
				}
				// Wakes threads waiting in the first phase for the send path.
				CollectionUtil.PulseAll(dnx);
			}
			finally
			{
				System.Threading.Monitor.Exit(monitor);
			}
		}
		/// <summary>
		/// Closes the connection.
		/// </summary>
		internal override void CloseConnection()
		{
			// Closing a connection that is already down does nothing.
			bool connected = IsConnected();
			if (!connected)
			{
				return;
			}
			Object monitor;
			System.Threading.Monitor.Enter(monitor = dnx);
			try
			{
				// The first caller waits for an in-flight send and any AwaitReply loop to finish;
				// a re-entrant call while Closing is set goes straight to the base close.
				if (!Closing)
				{
					Closing = true;
					while (sending || awaitingReply)
					{
						this.WaitForData();
					}
				}
				base.CloseConnection();
				// Closing is cleared and waiters are woken after the base close, so threads
				// blocked in WaitForData can see the disconnect.
				Closing = false;
				CollectionUtil.PulseAll(dnx);
			}
			finally
			{
				System.Threading.Monitor.Exit(monitor);
			}
		}

		/// <summary>
		/// Waits for the next packet to arrive.
		/// </summary>
		protected internal SshPacket ReceivePacket()
		{
			String message;
			SshPacket retVal;
			Object monitor;
			System.Threading.Monitor.Enter(monitor = dnx);
			try
			{
				// Waits for ProcessMessage to decline a packet into the queue; a disconnect seen
				// after any wait throws 1001 even if nothing was queued.
				while (pendingPackets.GetCount() == 0)
				{
					this.WaitForData();
					if (!IsConnected())
					{
						message = "Encountered error while waiting for packet: remote end disconnected.";
						throw new SshException(1001, message);
					}
				}
				try
				{
					retVal = (SshPacket) pendingPackets.GetAt(0);
				}
				finally
				{
					// The head is removed in finally, so even a failed cast does not leave it
					// blocking the queue.
					pendingPackets.RemoveAt(0);
				}
			}
			finally
			{
				System.Threading.Monitor.Exit(monitor);
			}
			return retVal;
		}

		/// <summary>
		/// Verifies a signature against the specified public key.
		/// </summary>
		protected internal bool VerifySignature(HostKey key, String algorithm, byte[] signatureBlob, byte[] data)
		{
			SshPacket reader = new SshPacket(signatureBlob);
			byte[] signature = null;
			String foundAlgorithm, message;
			Object keyParameters;
			String hashName;
			EcdsaKey ecKey;
			SshPacket ecReader;
			ByteBuffer2 ecSignature;
			bool verified;
			// With expectRawSignature the blob is the signature; otherwise it holds an algorithm
			// name and a binary string, and a non-empty algorithm argument must equal that name or
			// 1010 is thrown. An empty algorithm accepts any name.
			if (expectRawSignature)
			{
				signature = signatureBlob;
			}
			else
			{
				foundAlgorithm = reader.ReadString();
				if (algorithm.Length > 0 && !algorithm.Equals(foundAlgorithm))
				{
					String[] parts = new String[5];
					parts[0] = "Cannot verify signature: found public key algorithm \"";
					parts[1] = foundAlgorithm;
					parts[2] = "\" while parsing signature blob; expected \"";
					parts[3] = algorithm;
					parts[4] = "\".";
					message = String.Concat(parts);
					throw new SshException(1010, message);
				}
				signature = reader.ReadBinaryString();
			}
			// Only the public part of the key is needed for verification.
			keyParameters = ToKeyParameters(key, true);
			// SHA1 remains the hash for RSA and DSA keys here.
			hashName = "SHA1";
			// For EC keys, U values 0, 1 and 2 select SHA256, SHA384 and SHA512.
			if (keyParameters is EcdsaKey)
			{
				ecKey = (EcdsaKey) keyParameters;
				if (ecKey.U == 0)
				{
					hashName = "SHA256";
				}
				else if (ecKey.U == 1)
				{
					hashName = "SHA384";
				}
				else if (ecKey.U == 2)
				{
					hashName = "SHA512";
				}
				// When CurveHelper.aS reports true the hash name becomes null and the signature is
				// used as read; otherwise two binary strings are read from it, each passed through
				// EcdsaKey.K with CurveHelper.G(U) and appended, and the result replaces the
				// signature.
				if (CurveHelper.aS(ecKey))
				{
					hashName = null;
				}
				else
				{
					ecReader = new SshPacket(signature);
					ecSignature = new ByteBuffer2();
					ecSignature.j(EcdsaKey.K(ecReader.ReadBinaryString(), CurveHelper.G(ecKey.U)));
					ecSignature.j(EcdsaKey.K(ecReader.ReadBinaryString(), CurveHelper.G(ecKey.U)));
					signature = ecSignature.j();
				}
			}
			verified = CryptoUtil.Verify(keyParameters, signature, data, hashName);
			return verified;
		}


		// Converts a big number into an unsigned byte array.
		private static byte[] ToUnsignedBytes(BigNumber value)
		{
			byte[] bytes, result;
			if (value == null)
			{
				result = null;
			}
			else
			{
				bytes = value.ToByteArray();
				// A single leading zero byte is removed, so 00 80 01 becomes 80 01; never more
				// than one byte is removed.
				if (bytes[0] == 0)
				{
					bytes = ByteUtil.CopyRange(bytes, 1, bytes.Length - 1);
				}
				result = bytes;
			}
			return result;
		}

		/// <summary>
		/// Converts an SSH2 key to a .NET structure representing the RSA, EC, EdDSA or DSA key.
		/// </summary>
		/// <param name="key">the key</param>
		/// <param name="publicOnly">true to return only the public part of the key.</param>
		/// <returns>a RSAParameters, EcdsaKey or DSAParameters value.</returns>
		public static object ToKeyParameters(HostKey key, bool publicOnly)
		{
			RsaKeyMaterial rsaPrivate;
			RsaPublicKeyMaterial rsaPublic;
			System.Security.Cryptography.RSAParameters rsaParameters;
			RsaPrivateKeyMaterial rsaFull;
			EcKeyMaterial ecPrivate;
			EcPublicKeyMaterial ecPublic;
			EdKeyMaterial edPrivate;
			EdPublicKeyMaterial edPublic;
			DsaKeyMaterial dsaPrivate;
			DsaPublicKeyMaterial dsaPublic;
			System.Security.Cryptography.DSAParameters dsaParameters;
			DsaParameters dsaDomain;
			Object result;
			// Key types handled: 1 RSA, 3 EC, 4 EdDSA, and anything else DSA, following the casts
			// in each branch. publicOnly skips the private material, and when neither part exists
			// the result is null.
			if (key.GetKeyType() == 1)
			{
				rsaPrivate = null;
				if (!publicOnly)
				{
					rsaPrivate = (RsaKeyMaterial) key.GetPrivateKey();
				}
				rsaPublic = (RsaPublicKeyMaterial) key.GetPublicKey();
				if (rsaPrivate == null && rsaPublic == null)
				{
					result = null;
				}
				else
				{
					rsaParameters = default(System.Security.Cryptography.RSAParameters);
					// Public values go in first; private material then overwrites Modulus and adds
					// D, and a RsaPrivateKeyMaterial also supplies the public exponent and the CRT
					// values.
					if (rsaPublic != null)
					{
						rsaParameters.Modulus = ToUnsignedBytes(rsaPublic.GetModulus());
						rsaParameters.Exponent = ToUnsignedBytes(rsaPublic.GetExponent());
					}
					if (rsaPrivate != null)
					{
						rsaParameters.Modulus = ToUnsignedBytes(rsaPrivate.GetModulus());
						rsaParameters.D = ToUnsignedBytes(rsaPrivate.GetPrivateExponent());
						if (rsaPrivate is RsaPrivateKeyMaterial)
						{
							rsaFull = (RsaPrivateKeyMaterial) rsaPrivate;
							rsaParameters.Exponent = ToUnsignedBytes(rsaFull.GetPublicExponent());
							rsaParameters.P = ToUnsignedBytes(rsaFull.GetP());
							rsaParameters.Q = ToUnsignedBytes(rsaFull.GetQ());
							rsaParameters.DP = ToUnsignedBytes(rsaFull.GetDP());
							rsaParameters.DQ = ToUnsignedBytes(rsaFull.GetDQ());
							rsaParameters.InverseQ = ToUnsignedBytes(rsaFull.GetInverseQ());
						}
					}
					result = rsaParameters;
				}
			}
			else if (key.GetKeyType() == 3)
			{
				ecPrivate = null;
				if (!publicOnly)
				{
					ecPrivate = (EcKeyMaterial) key.GetPrivateKey();
				}
				ecPublic = (EcPublicKeyMaterial) key.GetPublicKey();
				if (ecPrivate == null && ecPublic == null)
				{
					result = null;
				}
				else
				{
					// EC and EdDSA material is combined by KeyBuilder; VerifySignature and
					// SignData test the result as an EcdsaKey for both.
					result = KeyBuilder.f(ecPrivate, ecPublic);
				}
			}
			else if (key.GetKeyType() == 4)
			{
				edPrivate = null;
				if (!publicOnly)
				{
					edPrivate = (EdKeyMaterial) key.GetPrivateKey();
				}
				edPublic = (EdPublicKeyMaterial) key.GetPublicKey();
				if (edPrivate == null && edPublic == null)
				{
					result = null;
				}
				else
				{
					result = KeyBuilder.y(edPrivate, edPublic);
				}
			}
			else
			{
				dsaPrivate = null;
				if (!publicOnly)
				{
					dsaPrivate = (DsaKeyMaterial) key.GetPrivateKey();
				}
				dsaPublic = (DsaPublicKeyMaterial) key.GetPublicKey();
				if (dsaPrivate == null && dsaPublic == null)
				{
					result = null;
				}
				else
				{
					dsaParameters = default(System.Security.Cryptography.DSAParameters);
					dsaDomain = null;
					// Domain parameters come from the public key when present and from the private
					// key only when there is no public key.
					if (dsaPublic != null)
					{
						dsaParameters.Y = ToUnsignedBytes(dsaPublic.GetY());
						dsaDomain = dsaPublic.GetDomain();
					}
					if (dsaPrivate != null)
					{
						dsaParameters.X = ToUnsignedBytes(dsaPrivate.GetX());
						if (dsaPublic == null)
						{
							dsaDomain = dsaPrivate.GetDomain();
						}
					}
					if (dsaDomain != null)
					{
						dsaParameters.P = ToUnsignedBytes(dsaDomain.GetP());
						dsaParameters.G = ToUnsignedBytes(dsaDomain.GetG());
						dsaParameters.Q = ToUnsignedBytes(dsaDomain.GetQ());
					}
					result = dsaParameters;
				}
			}
			return result;
		}

		/// <summary>
		/// Signs the given data with the host certificate and writes the signature blob.
		/// </summary>
		/// <param name="packet">the packet to write to.</param>
		/// <param name="data">the data to sign.</param>
		/// <param name="algorithm">the public key algorithm name.</param>
		protected internal void SignData(SshPacket packet, byte[] data, String algorithm)
		{
			byte[] signature;
			Object keyParameters;
			String hashName;
			EcdsaKey ecKey;
			SshPacket ecWriter;
			int half;
			String keyType, message;
			try
			{
				signature = null;
				keyParameters = null;
				hashName = "SHA1";
				try
				{
					// The full key is needed to sign; a KeyOperationException from here is handled
					// below.
					keyParameters = ToKeyParameters(certificate, false);
					// Hash choice follows VerifySignature, except that CurveHelper.aS is only
					// consulted when U is not 0, 1 or 2.
					if (keyParameters is EcdsaKey)
					{
						ecKey = (EcdsaKey) keyParameters;
						if (ecKey.U == 0)
						{
							hashName = "SHA256";
						}
						else if (ecKey.U == 1)
						{
							hashName = "SHA384";
						}
						else if (ecKey.U == 2)
						{
							hashName = "SHA512";
						}
						else if (CurveHelper.aS(ecKey))
						{
							hashName = null;
						}
					}

					if (algorithm.Equals("ssh-rsa-cert-v01@openssh.com"))
					{
						algorithm = "ssh-rsa";
					}
					else if (algorithm.Equals("rsa-sha2-256-cert-v01@openssh.com"))
					{
						hashName = "SHA256";
						algorithm = "rsa-sha2-256";
					}
					else if (algorithm.Equals("rsa-sha2-512-cert-v01@openssh.com"))
					{
						hashName = "SHA512";
						algorithm = "rsa-sha2-512";
					}
					signature = CryptoUtil.Sign(keyParameters, data, hashName);

					if ((keyParameters is EcdsaKey) && !CurveHelper.aS((EcdsaKey) keyParameters))
					{
						// RFC 5656, section 3.1.2.
						ecWriter = new SshPacket();

						// The EC signature is split into two equal halves, each written as an
						// mpint binary string; a 64-byte signature becomes two 32-byte values.
						half = signature.Length / 2;
						ecWriter.WriteBinaryString(CryptoUtil.ToMpint(ByteUtil.CopyRange(signature, 0, half)));
						ecWriter.WriteBinaryString(CryptoUtil.ToMpint(ByteUtil.CopyRange(signature, half, half)));
						signature = ecWriter.ToArray();
					}
				}
				catch (KeyOperationException keyError)
				{
					// When SshConstants.L is set, signing is retried with the public parameters
					// through SystemCrypto.SignHash and the handle from certificate.rK(); any
					// failure there rethrows the original KeyOperationException.
					if (SshConstants.L)
					{
						// possibly a hardware-based key; try to use it with the system provider.
						try
						{
							keyParameters = ToKeyParameters(certificate, true);
							if (certificate.rK() != System.IntPtr.Zero)
							{
								signature = nsoftware.Sys.Internal.Public.SystemCrypto.SignHash(data, certificate.rK(), 32772);
							}
						}
						catch
						{
							// if that doesn't work, then re-throw the original exception.
							throw keyError;
						}
					}
					else
					{
						throw keyError;
					}
				}

				// The name written before the signature: RSA and DSA use the algorithm argument
				// when given and ssh-rsa or ssh-dss otherwise, while EC keys take the name
				// matching U from 0 to 4.
				keyType = "";
				if (keyParameters is System.Security.Cryptography.RSAParameters)
				{
					if (!ByteUtil.IsNullOrEmpty(algorithm))
					{
						keyType = algorithm;
					}
					else
					{
						keyType = "ssh-rsa";
					}
				}
				else if (keyParameters is EcdsaKey)
				{
					ecKey = (EcdsaKey) keyParameters;
					if (ecKey.U == 0)
					{
						keyType = "ecdsa-sha2-nistp256";
					}
					else if (ecKey.U == 1)
					{
						keyType = "ecdsa-sha2-nistp384";
					}
					else if (ecKey.U == 2)
					{
						keyType = "ecdsa-sha2-nistp521";
					}
					else if (ecKey.U == 3)
					{
						keyType = "ssh-ed25519";
					}
					else if (ecKey.U == 4)
					{
						keyType = "ssh-ed448";
					}
				}
				else
				{
					if (!ByteUtil.IsNullOrEmpty(algorithm))
					{
						keyType = algorithm;
					}
					else
					{
						keyType = "ssh-dss";
					}
				}
				// Outer length of the signature blob: two 4-byte length prefixes plus the name and
				// signature bytes, so ssh-rsa with a 256-byte signature gives 7 + 256 + 8 = 271.
				packet.WriteUInt32(keyType.Length + signature.Length + 8);
				packet.WriteString(keyType);
				packet.WriteBinaryString(signature);
			}
			catch (System.Security.Cryptography.CryptographicException cryptoError)
			{
				// Only CryptographicException becomes error 1013; other exceptions pass through
				// unchanged.
				message = "Cannot sign data: " + SshException.GetMessage(cryptoError);
				throw new SshException(1013, message);
			}
		}

		/// <summary>
		/// Sends an SSH_MSG_CHANNEL_DATA packet with the given data.
		/// </summary>
		protected internal virtual void SendChannelPacket(SshSessionChannel channel, byte[] data, int offset, int count)
		{
			// SSH_MSG_CHANNEL_DATA carries the peer's channel id and the bytes as a binary string.
			SshPacket packet = CreatePacket(94);
			packet.WriteUInt32(channel.GetRemoteId());
			packet.WriteBinaryString(data, offset, count);
			SendPacket(packet);
			// The remote window is charged only after the packet has been sent.
			channel.ConsumeRemoteWindow(count);
			// Sending data also pushes the idle deadline forward when the channel has an idle
			// timeout.
			if (channel.GetChannelFlags() > 0)
			{
				channel.SetByteCounter(BufferCopy.UnixTimeMillis() + channel.GetChannelFlags() * base.B);
			}
		}

		/// <summary>
		/// Sends the given data to the specified channel, waiting for window space.
		/// </summary>
		protected internal virtual void SendChannelDataChunked(SshSessionChannel channel, byte[] data, int offset, int count)
		{
			// Returns only once the whole count is sent, one chunk per packet.
			int sent = 0, chunk = 0;
			while (sent < count)
			{
				while (channel.GetRemoteWindow() == 0)
				{
					// wait for an SSH_MSG_CHANNEL_WINDOW_ADJUST to come in
					this.WaitForData();
					// After each wait, a disconnect or a close already sent on the channel ends
					// the loop with 1001.
					if (!IsConnected() || channel.IsCloseSent())
					{
						String message = "Cannot send channel data: remote end disconnected before adjusting window.";
						throw new SshException(1001, message);
					}
				}

				// write at most the remote window size and remote max data field size bytes
				Object monitor;
				// The size calculation and the send happen under one lock so no other thread can
				// spend the same window in between.
				System.Threading.Monitor.Enter(monitor = dnx);
				try
				{
					chunk = channel.ComputeSendSize(count - sent, maxPacketSize);
					SendChannelPacket(channel, data, offset + sent, chunk);
					sent += chunk;
				}
				finally
				{
					System.Threading.Monitor.Exit(monitor);
				}
			}
		}

		/// <summary>
		/// Sends the given data to the specified channel.
		/// </summary>
		protected internal void SendChannelData(SshSessionChannel channel, byte[] data)
		{
			this.SendChannelDataChunked(channel, data, 0, data.Length);
		}
		/// <summary>
		/// Sends the given data to the specified channel without blocking.
		/// </summary>
		protected internal void SendChannelBytes(SshSessionChannel channel, byte[] data)
		{
			SendChannelWindowed(channel, data, 0, data.Length);
		}

		/// <summary>
		/// Sends the given data to the specified channel without blocking.
		/// </summary>
		protected internal void SendChannelWindowed(SshSessionChannel channel, byte[] data, int offset, int count)
		{
			// The channel's exit-status field is used as the count of bytes already sent in this
			// call and starts at 0.
			channel.SetExitStatus(0);
			int chunk;
			SshPacket packet;
			// A channel with pending conditions refuses new data with 135 until they clear.
			if (!channel.IsIdle())
			{
				throw new SshException(135, "The channel is blocked. Please try to send later.");
			}
			while (channel.GetExitStatus() < count)
			{
				// Bits in the channel's pending requests record why sending stopped: 1 for a zero
				// remote window, 2 for a key exchange, 4 for a blocked socket.
				// ProcessChannelWindow and ProcessChannelFlags clear them and call
				// OnChannelWritable once the channel is idle again.
				if (!this.IsKeysEstablished())
				{
					channel.SetPendingRequests(channel.GetPendingRequests() | 2);
					throw new SshException(135, "The channel key-reexchange is started. Please try to send later.");
				}
				if (channel.GetRemoteWindow() == 0)
				{
					channel.SetPendingRequests(channel.GetPendingRequests() | 1);
					throw new SshException(135, "The channel's remote window is 0. Please try to send later.");
				}
				chunk = channel.ComputeSendSize(count - channel.GetExitStatus(), maxPacketSize);
				packet = CreatePacket(94);
				packet.WriteUInt32(channel.GetRemoteId());
				packet.WriteBinaryString(data, offset + channel.GetExitStatus(), chunk);
				try
				{
					// Non-blocking send: SendPacketCore throws instead of waiting.
					SendPacketCore(packet, false, true);
				}
				catch (SshException error)
				{
					// Code 135 means the packet went into blockedOutput, so the chunk is counted
					// as sent and bit 4 is set before the error is rethrown below.
					if (error.GetErrorCode() == 135)
					{
						channel.ConsumeRemoteWindow(chunk);
						channel.SetExitStatus(channel.GetExitStatus() + chunk);
						channel.SetPendingRequests(channel.GetPendingRequests() | 4);
					}
					else
					{
						// Code 1133 comes from a key exchange in progress and 1130 from blocked
						// output that could not be flushed; both reach the caller as 135 with the
						// matching bit set.
						if (error.GetErrorCode() == 1133)
						{
							channel.SetPendingRequests(channel.GetPendingRequests() | 2);
							throw new SshException(135, "Operation would block");
						}
						if (error.GetErrorCode() == 1130)
						{
							channel.SetPendingRequests(channel.GetPendingRequests() | 4);
							throw new SshException(135, "Operation would block.");
						}
					}
					throw error;
				}
				// Window and progress are updated only after a send that did not throw.
				channel.ConsumeRemoteWindow(chunk);
				channel.SetExitStatus(channel.GetExitStatus() + chunk);
			}
		}

		/// <summary>
		/// Sends bytes immediately.
		/// </summary>
		protected internal void SendRawBytes(byte[] data, int count)
		{
			try
			{
				// On code 135 every channel gets bit 4, and the unwritten part of the buffer, from
				// GetPartialSendLength to count, is handed to blockedOutput; with count 1000 and
				// 600 bytes written, 400 bytes are kept. The error is rethrown in every case.
				Send(data, 0, count);
			}
			catch (SshException error)
			{
				System.Collections.IEnumerator keys;
				SshSessionChannel channel;
				if (error.GetErrorCode() == 135)
				{
					keys = CollectionUtil.GetKeys(Channels);
					while (keys.MoveNext())
					{
						channel = (SshSessionChannel) CollectionUtil.Get(Channels, keys.Current);
						channel.SetPendingRequests(channel.GetPendingRequests() | 4);
					}
					blockedOutput.O(data, GetPartialSendLength(), count - GetPartialSendLength());
				}
				throw error;
			}
		}

		/// <summary>
		/// Gets the next packet that matches any of the specified message ids.
		/// </summary>
		protected internal SshPacket AwaitReply(byte[] messageTypes)
		{
			// Packets matching none of messageTypes are passed to ProcessMessage and dropped
			// whatever it returns; an empty messageTypes accepts the first packet that arrives.
			awaitingReply = true;
			SshPacket packet = null;
			int index;
			SshPacket retVal;
			Object monitor;
			System.Threading.Monitor.Enter(monitor = dnx);
			try
			{
				try
				{
					while (awaitingReply)
					{
						packet = this.ReceivePacket();
						if (packet != null)
						{
							// The loop stops at the first type that matches, leaving awaitingReply
							// false.
							for (index = 0; index < messageTypes.Length && awaitingReply; index++)
							{
								awaitingReply = !(GetMessageType(packet) == messageTypes[index]);
							}
							if (messageTypes.Length == 0)
							{
								awaitingReply = false;
							}
							if (awaitingReply)
							{
								ProcessMessage(packet);
							}
						}
					}
				}
				finally
				{
					// Cleared and pulsed even on an exception, so CloseConnection waiting on
					// awaitingReply can continue.
					awaitingReply = false;
					CollectionUtil.PulseAll(dnx);
				}
			}
			finally
			{
				System.Threading.Monitor.Exit(monitor);
			}
			retVal = packet;
			return retVal;
		}

		/// <summary>
		/// Sends an SSH packet, and gets the next one with the specified message code.
		/// </summary>
		protected internal SshPacket SendAndReceiveByte(SshPacket packet, byte messageType)
		{
			SshPacket request = packet;
			SshPacket reply;
			byte[] messageTypes = new byte[1] {messageType};
			reply = this.SendAndAwaitReply(request, messageTypes);
			return reply;
		}
		/// <summary>
		/// Sends an SSH packet, and gets the next one with any of the specified message codes.
		/// </summary>
		protected internal SshPacket SendAndAwaitReply(SshPacket packet, byte[] messageTypes)
		{
			SshPacket retVal;
			Object monitor;
			// Monitor is re-entrant, so SendPacket and AwaitReply can take dnx again on this
			// thread while it is held here.
			System.Threading.Monitor.Enter(monitor = dnx);
			try
			{
				SendPacket(packet);
				retVal = this.AwaitReply(messageTypes);
			}
			finally
			{
				System.Threading.Monitor.Exit(monitor);
			}
			return retVal;
		}
		/// <summary>
		/// Resets the connection state and starts the version and key exchange.
		/// </summary>
		protected internal virtual void ResetConnectionState()
		{
			// (Re)set static algorithm preferences
			this.ServiceAccepted = false;
			// The preference lists pass through the AlgorithmNames filters again before they are
			// advertised.
			kexAlgorithms = AlgorithmNames.FilterKeyExchange(kexAlgorithms);
			hostKeyAlgorithms = AlgorithmNames.FilterHostKeys(hostKeyAlgorithms);
			encryptionAlgorithms = AlgorithmNames.FilterCiphers(encryptionAlgorithms);
			macAlgorithms = AlgorithmNames.FilterMacs(macAlgorithms);
			compressionAlgorithms = AlgorithmNames.FilterCompression(compressionAlgorithms);

			// Reset encryption settings
			outSequence = 0;
			// Sequence numbers, ciphers, MACs and compression go back to none, the state the first
			// key exchange runs in.
			inSequence = 0;
			outgoingCipher = null;
			incomingCipher = null;
			outgoingMac = null;
			incomingMac = null;
			outgoingMacLength = 0;
			incomingMacLength = 0;
			inMacIndex = 0;
			compressBuffer = SshConstants.k;
			decompressBuffer = SshConstants.k;
			inMac = SshConstants.k;
			compressor = null;
			decompressor = null;
			compressorInitialized = false;
			decompressorInitialized = false;

			// Reset receive buffer
			inState = 0;
			inPacketLength = 0;
			inRead = 0;
			inDecrypted = 0;
			// Block size 8 is the padding unit for unencrypted packets until keys are installed.
			outgoingBlockSize = 8;
			incomingBlockSize = 8;

			DhPrime = null;
			DhGenerator = null;
			DhPrivateExponent = null;
			DhE = null;
			DhF = null;
			DhSharedSecret = null;
			this.ExchangeHashAlgorithm = null;
			ExchangeHash = null;
			// SessionId is cleared here, so the next exchange's hash becomes the new session id.
			SessionId = null;
			LocalIdentification = "";
			RemoteIdentification = "";
			ClientKexInit = null;
			ServerKexInit = null;
			ServerHostKeyBlob = null;
			CurrentChannelIndex = 0;
			// All channels and queued packets are dropped; nothing from a previous connection
			// survives.
			Channels.Clear();
			pendingPackets.Clear();
			ClearHeld();
			// Versions must be exchanged before KEXINIT, and StartKeyExchange blocks until the
			// exchange completes.
			this.ExchangeVersions();
			StartKeyExchange();
		}
		/// <summary>
		/// Exchanges the SSH identification strings.
		/// </summary>
		protected internal void ExchangeVersions()
		{
			SendVersion(SshVersion);
			Log("Sending local version: \"" + SshVersion + "\".");
			// Line mode with SshConstants.dnr as the line ending is on only while identification
			// lines are read and is switched off at the end.
			SendLine(SshVersion);
			SetEndOfLine(SshConstants.dnr);
			base.SetLineMode(true);

			// read lines until one starts with "SSH-"
			String line = null;
			string received = "";
			for (;;)
			{
				// Each line is read with a limit of 1024 characters.
				line = this.ReadLine(1024);
				received += line;
				// Lines before the SSH- line are collected with CRLF; once 65536 characters have
				// been collected, the next line is tested against versionPattern whether or not it
				// starts with SSH-.
				if (!line.StartsWith("SSH-") && received.Length < 65536)
				{
					received += "\r\n";
					continue;
				}
				// The peer's line must match versionPattern; with FailOnBadVersion false a
				// mismatch is reported and the line is accepted anyway.
				if (IsAlgorithmListed(line, versionPattern))
				{
					break;
				}
				string message = "Unrecognized remote SSH version string format: " + line;
				SshException error = new SshException(1002, message);
				if (this.FailOnBadVersion)
				{
					throw error;
				}
				base.ReportError(error);
				break;
			}
			Log("Read remote version string: \"" + line + "\".");
			// received holds all collected lines, not only the SSH- line.
			ReceiveVersion(received);
			base.SetLineMode(false);
			SetEndOfLine(SshConstants.k);
		}

		/// <summary>
		/// Sends an SSH_MSG_KEXINIT packet with the local enabled algorithm lists.
		/// </summary>
		protected internal void SendKexInit()
		{
			Log("Preparing algorithm negotiation.");
			SshPacket packet = CreatePacket(20);
			// 16 random bytes form the KEXINIT cookie.
			packet.WriteRandomBytes(16);
			packet.WriteString(ByteUtil.Join(kexAlgorithms, ","));
			packet.WriteString(ByteUtil.Join(hostKeyAlgorithms, ","));
			packet.WriteString(ByteUtil.Join(encryptionAlgorithms, ","));
			// The same encryption, MAC and compression lists are offered for both directions.
			packet.WriteString(ByteUtil.Join(encryptionAlgorithms, ","));
			packet.WriteString(ByteUtil.Join(macAlgorithms, ","));
			packet.WriteString(ByteUtil.Join(macAlgorithms, ","));
			packet.WriteString(ByteUtil.Join(compressionAlgorithms, ","));
			packet.WriteString(ByteUtil.Join(compressionAlgorithms, ","));
			// indicate no language support (both directions)
			packet.WriteString("");
			packet.WriteString("");
			// No guessed key exchange packet follows this KEXINIT.
			packet.WriteBoolean(false);
			packet.WriteBinaryString(SshConstants.k);
			// Save value for future exchange computations
			SendRaw(packet.GetBytesFrom(5));
			// The state returns to 0 because a new exchange begins; the packet is sent with
			// duringKeyExchange true so it is not held behind RekeyPending.
			KeyExchangeState = 0;
			Log("Sending local enabled algorithm list.");
			this.SendPacketEx(packet, true);
		}

		/// <summary>
		/// Sets the server host key blob used in the exchange hash.
		/// </summary>
		public void SetServerHostKeyBlob(byte[] blob)
		{
			ServerHostKeyBlob = blob;
		}

		/// <summary>
		/// Returns the Diffie-Hellman value e.
		/// </summary>
		public BigNumber GetDhE()
		{
			BigNumber retVal = DhE;
			return retVal;
		}
		/// <summary>
		/// Sets the Diffie-Hellman secret parameter from a hexadecimal string.
		/// </summary>
		public void SetDhPrivateHex(String value)
		{
			// The hex text is parsed in base 16; SetDhPrivateKey then sends the public value
			// immediately.
			this.SetDhPrivateKey(new BigNumber(value, 16));
		}

		/// <summary>
		/// Returns the Diffie-Hellman secret parameter in hexadecimal format.
		/// </summary>
		public String GetDhPrivateHex()
		{
			String retVal = DhPrivateExponent != null ? DhPrivateExponent.tI(16) : "";
			return retVal;
		}

		/// <summary>
		/// Selects the fixed Diffie-Hellman group for the negotiated algorithm and generates the secret parameter.
		/// </summary>
		public void InitializeDhGroup()
		{
			// Selects one of the fixed groups by KeyExchangeAlgorithm, with generator 2 and the
			// hash tied to the algorithm; bits sets how much randomness goes into x.
			int bits = 0;
			try
			{
				if (KeyExchangeAlgorithm.Equals(AlgorithmNames.KexGroup1Sha1))
				{
					// 1024-bit Diffie-Hellman group1
					DhPrime = new BigNumber("FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE65381FFFFFFFFFFFFFFFF", 16);
					DhGenerator = new BigNumber("2", 10);
					bits = 1024;
					this.ExchangeHashAlgorithm = CryptoUtil.CreateHash("SHA1");
				}
				else if (KeyExchangeAlgorithm.Equals(AlgorithmNames.KexGroup14Sha1))
				{
					// 2048-bit Diffie-Hellman group14 with SHA-1
					DhPrime = new BigNumber("FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA051015728E5A8AACAA68FFFFFFFFFFFFFFFF", 16);
					DhGenerator = new BigNumber("2", 10);
					bits = 2048;
					this.ExchangeHashAlgorithm = CryptoUtil.CreateHash("SHA1");
				}
				else if (KeyExchangeAlgorithm.Equals(AlgorithmNames.KexGroup14Sha256))
				{
					// 2048-bit Diffie-Hellman group14 with SHA-256
					DhPrime = new BigNumber("FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA051015728E5A8AACAA68FFFFFFFFFFFFFFFF", 16);
					DhGenerator = new BigNumber("2", 10);
					bits = 2048;
					this.ExchangeHashAlgorithm = CryptoUtil.CreateHash("SHA256");
				}
				else if (KeyExchangeAlgorithm.Equals(AlgorithmNames.KexGroup16Sha512))
				{
					// 4096-bit Diffie-Hellman group16 with SHA-512
					DhPrime = new BigNumber("FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA051015728E5A8AAAC42DAD33170D04507A33A85521ABDF1CBA64ECFB850458DBEF0A8AEA71575D060C7DB3970F85A6E1E4C7ABF5AE8CDB0933D71E8C94E04A25619DCEE3D2261AD2EE6BF12FFA06D98A0864D87602733EC86A64521F2B18177B200CBBE117577A615D6C770988C0BAD946E208E24FA074E5AB3143DB5BFCE0FD108E4B82D120A92108011A723C12A787E6D788719A10BDBA5B2699C327186AF4E23C1A946834B6150BDA2583E9CA2AD44CE8DBBBC2DB04DE8EF92E8EFC141FBECAA6287C59474E6BC05D99B2964FA090C3A2233BA186515BE7ED1F612970CEE2D7AFB81BDD762170481CD0069127D5B05AA993B4EA988D8FDDC186FFB7DC90A6C08F4DF435C934063199FFFFFFFFFFFFFFFF", 16);
					DhGenerator = new BigNumber("2", 10);
					bits = 4096;
					this.ExchangeHashAlgorithm = CryptoUtil.CreateHash("SHA512");
				}
				else if (KeyExchangeAlgorithm.Equals(AlgorithmNames.KexGroup18Sha512))
				{
					// 8192-bit Diffie-Hellman group18 with SHA-512
					DhPrime = new BigNumber("FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA051015728E5A8AAAC42DAD33170D04507A33A85521ABDF1CBA64ECFB850458DBEF0A8AEA71575D060C7DB3970F85A6E1E4C7ABF5AE8CDB0933D71E8C94E04A25619DCEE3D2261AD2EE6BF12FFA06D98A0864D87602733EC86A64521F2B18177B200CBBE117577A615D6C770988C0BAD946E208E24FA074E5AB3143DB5BFCE0FD108E4B82D120A92108011A723C12A787E6D788719A10BDBA5B2699C327186AF4E23C1A946834B6150BDA2583E9CA2AD44CE8DBBBC2DB04DE8EF92E8EFC141FBECAA6287C59474E6BC05D99B2964FA090C3A2233BA186515BE7ED1F612970CEE2D7AFB81BDD762170481CD0069127D5B05AA993B4EA988D8FDDC186FFB7DC90A6C08F4DF435C93402849236C3FAB4D27C7026C1D4DCB2602646DEC9751E763DBA37BDF8FF9406AD9E530EE5DB382F413001AEB06A53ED9027D831179727B0865A8918DA3EDBEBCF9B14ED44CE6CBACED4BB1BDB7F1447E6CC254B332051512BD7AF426FB8F401378CD2BF5983CA01C64B92ECF032EA15D1721D03F482D7CE6E74FEF6D55E702F46980C82B5A84031900B1C9E59E7C97FBEC7E8F323A97A7E36CC88BE0F1D45B7FF585AC54BD407B22B4154AACC8F6D7EBF48E1D814CC5ED20F8037E0A79715EEF29BE32806A1D58BB7C5DA76F550AA3D8A1FBFF0EB19CCB1A313D55CDA56C9EC2EF29632387FE8D76E3C0468043E8F663F4860EE12BF2D5B0B7474D6E694F91E6DBE115974A3926F12FEE5E438777CB6A932DF8CD8BEC4D073B931BA3BC832B68D9DD300741FA7BF8AFC47ED2576F6936BA424663AAB639C5AE4F5683423B4742BF1C978238F16CBE39D652DE3FDB8BEFC848AD922222E04A4037C0713EB57A81A23F0C73473FC646CEA306B4BCBC8862F8385DDFA9D4B7FA2C087E879683303ED5BDD3A062B3CF5B3A278A66D2A13F83F44F82DDF310EE074AB6A364597E899A0255DC164F31CC50846851DF9AB48195DED7EA1B1D510BD7EE74D73FAF36BC31ECFA268359046F4EB879F924009438B481C6CD7889A002ED5EE382BC9190DA6FC026E479558E4475677E9AA9E3050E2765694DFC81F56E880B96E7160C980DD98EDD3DFFFFFFFFFFFFFFFFF", 16);
					DhGenerator = new BigNumber("2", 10);
					bits = 8192;
					this.ExchangeHashAlgorithm = CryptoUtil.CreateHash("SHA512");
				}
			}
			catch (System.Security.Cryptography.CryptographicException cryptoError)
			{
				// A CryptographicException while creating the hash becomes error 1006.
				String message = "Cannot generate X: " + SshException.GetMessage(cryptoError);
				throw new SshException(1006, message);
			}

			// x is built from bits / 8 random bytes, 256 bytes for a 2048-bit group, and
			// SetDhPrivateKey sends g^x mod p.
			this.SetDhPrivateKey(new BigNumber(CryptoUtil.RandomBytes(bits / 8)));
		}

		/// <summary>
		/// Sets the Diffie-Hellman secret parameter and sends the resulting public value.
		/// </summary>
		public void SetDhPrivateKey(BigNumber value)
		{
			// x is stored before the public value is computed; the modular exponentiation needs
			// DhGenerator and DhPrime set.
			DhPrivateExponent = value;

			// Send the value
			SendDhInit(DhGenerator.ModPow(DhPrivateExponent, DhPrime));
		}

		/// <summary>
		/// Reads an SSH_MSG_KEXINIT packet with the remote enabled algorithm lists.
		/// </summary>
		protected internal virtual void ReadRemoteAlgorithms(SshPacket packet)
		{
			Log("Reading remote enabled algorithm list.");
			// The raw payload is stored before any read moves the position.
			StoreRemoteKexInit(packet.ToArray());
			// Skips the 16-byte cookie.
			packet.ReadBytes(16);
			// remoteKex and remoteHostKeys are kept because the guess check below needs the peer's
			// first choices.
			String[] remoteKex = ByteUtil.SplitList(packet.ReadString(), ",");
			String[] remoteHostKeys = ByteUtil.SplitList(packet.ReadString(), ",");

			KeyExchangeAlgorithm = NegotiateOrFail(kexAlgorithms, remoteKex, "key exchange");
			ServerHostKeyAlgorithm = NegotiateOrFail(hostKeyAlgorithms, remoteHostKeys, "server host key");
			// Fields are read in KEXINIT order, client-to-server lists before server-to-client
			// ones, and a failure in any negotiation throws 1003 from NegotiateOrFail.
			ClientEncryption = NegotiateOrFail(encryptionAlgorithms, ByteUtil.SplitList(packet.ReadString(), ","), "client encryption");
			ServerEncryption = NegotiateOrFail(encryptionAlgorithms, ByteUtil.SplitList(packet.ReadString(), ","), "server encryption");
			// For an AEAD cipher the MAC list is read only to advance the position, and the MAC is
			// set to none.
			if (this.IsAeadCipher(ClientEncryption))
			{
				packet.ReadString();
				ClientMac = "none";
			}
			else
			{
				ClientMac = NegotiateOrFail(macAlgorithms, ByteUtil.SplitList(packet.ReadString(), ","), "client MAC");
			}
			if (this.IsAeadCipher(ServerEncryption))
			{
				packet.ReadString();
				ServerMac = "none";
			}
			else
			{
				ServerMac = NegotiateOrFail(macAlgorithms, ByteUtil.SplitList(packet.ReadString(), ","), "server MAC");
			}
			ClientCompression = NegotiateOrFail(compressionAlgorithms, ByteUtil.SplitList(packet.ReadString(), ","), "client compression");
			ServerCompression = NegotiateOrFail(compressionAlgorithms, ByteUtil.SplitList(packet.ReadString(), ","), "server compression");
			// Skips the two language lists.
			packet.ReadString();
			packet.ReadString();
			// a guessed packet follows: the guess is wrong unless both first choices were selected
			KexGuessWrong = false;
			// Example: a remote key exchange list "a,b" with b negotiated and
			// first_kex_packet_follows true sets KexGuessWrong, since the peer guessed a.
			bool guessFollows = packet.ReadBoolean();
			if (guessFollows)
			{
				if (!(ByteUtil.EqualsIgnoreCase(KeyExchangeAlgorithm, remoteKex[0]) && ByteUtil.EqualsIgnoreCase(ServerHostKeyAlgorithm, remoteHostKeys[0])))
				{
					KexGuessWrong = true;
				}
			}

			Log("Algorithm negotiation complete.");
		}

		public void SetLocalKeysAfterRemote(bool value)
		{
			SendLocalKeysAfterRemoteKeys = value;
		}

		public bool GetLocalKeysAfterRemote()
		{
			bool retVal = SendLocalKeysAfterRemoteKeys;
			return retVal;
		}
		/// <summary>
		/// Specifies the number of bytes after which the session keys are renegotiated.
		/// </summary>
		public void SetRekeyThreshold(long value)
		{
			rekeyThreshold = value;
		}
		/// <summary>
		/// Returns the number of bytes after which the session keys are renegotiated.
		/// </summary>
		public long GetRekeyThreshold()
		{
			long retVal = rekeyThreshold;
			return retVal;
		}
		/// <summary>
		/// Begins (or re-begins) a key exchange process.
		/// </summary>
		protected internal void StartKeyExchange()
		{
			String message;
			// Throws 1001 when not connected.
			bool connected = IsConnected();
			if (!connected)
			{
				throw new SshException(1001, "Action impossible while not connected.");
			}
			Object monitor;
			System.Threading.Monitor.Enter(monitor = dnx);
			try
			{
				Log("Beginning key exchange.");

				// SSH_MSG_KEXINIT -- Send
				SendKexInit();

				// SSH_MSG_KEXINIT -- Receive
				this.SetAcceptData(true);

				// ProcessMessage advances the exchange as OnDataIn delivers packets; this thread
				// only waits, checking for a disconnect after each wait.
				while (KeyExchangeState != 4)
				{
					connected = IsConnected();
					if (!connected)
					{
						message = "Other end disconnected during key negotiation.";
						throw new SshException(1001, message);
					}
					this.WaitForData();
				}
			}
			finally
			{
				System.Threading.Monitor.Exit(monitor);
			}
		}

		// Returns the identification string starting at "SSH-".
		private String StripVersionPrefix(String identification)
		{
			// The search is case-insensitive; text before "SSH-" is dropped, so
			// "banner\r\nSSH-2.0-X" becomes "SSH-2.0-X", and a string without SSH- is returned
			// unchanged.
			int index = identification.ToUpper().IndexOf("SSH-");
			String retVal;
			if (index > 0)
			{
				retVal = ByteUtil.SubstringFrom(identification, index);
			}
			else
			{
				retVal = identification;
			}
			return retVal;
		}

		/// <summary>
		/// Calculates the key exchange hash H.
		/// </summary>
		protected internal void ComputeExchangeHash()
		{
			// PrepareKeyExchange runs first so the hook can fill the fields read below.
			PrepareKeyExchange();
			// Field order is fixed: local identification, remote identification, ClientKexInit,
			// ServerKexInit, ServerHostKeyBlob, then the DH values; both sides must hash identical
			// bytes.
			SshPacket data = new SshPacket();
			data.WriteString(this.StripVersionPrefix(LocalIdentification));
			data.WriteString(this.StripVersionPrefix(RemoteIdentification));
			data.WriteBinaryString(ClientKexInit);
			data.WriteBinaryString(ServerKexInit);
			data.WriteBinaryString(ServerHostKeyBlob);
			String message;
			if (AlgorithmNames.IsGroupExchangeName(KeyExchangeAlgorithm))
			{
				// Group exchange adds the requested sizes, only the preferred one with
				// UseFixedDhGroup, then p and g before e, f and K.
				if (!this.UseFixedDhGroup)
				{
					data.WriteUInt32(DhMinGroupSize);
				}
				data.WriteUInt32(DhPreferredGroupSize);
				if (!this.UseFixedDhGroup)
				{
					data.WriteUInt32(DhMaxGroupSize);
				}
				data.WriteBinaryString(DhPrime.ToByteArray());
				data.WriteBinaryString(DhGenerator.ToByteArray());
				data.WriteBinaryString(DhE.ToByteArray());
				data.WriteBinaryString(DhF.ToByteArray());
				data.WriteBinaryString(DhSharedSecret.ToByteArray());
			}
			else
			{
				// Fixed groups hash only e, f and K.
				data.WriteBinaryString(DhE.ToByteArray());
				data.WriteBinaryString(DhF.ToByteArray());
				data.WriteBinaryString(DhSharedSecret.ToByteArray());
			}
			try
			{
				// A CryptographicException becomes error 1011.
				ExchangeHash = this.ExchangeHashAlgorithm.ComputeHash(data.ToArray());
			}
			catch (System.Security.Cryptography.CryptographicException cryptoError)
			{
				message = "Failed to generate exchange hash: " + SshException.GetMessage(cryptoError);
				throw new SshException(1011, message);
			}
			// only save the H value the first time
			if (SessionId == null)
			{
				SessionId = ExchangeHash;
			}
		}

		/// <summary>
		/// Returns the exchange hash, computing it if needed.
		/// </summary>
		public byte[] GetExchangeHash()
		{
			// ExchangeHash is computed on first use; ResetConnectionState clears it.
			if (ExchangeHash == null)
			{
				this.ComputeExchangeHash();
			}
			byte[] retVal = ExchangeHash;
			return retVal;
		}
		/// <summary>
		/// Returns the session id, computing the exchange hash if needed.
		/// </summary>
		public byte[] GetSessionId()
		{
			if (SessionId == null)
			{
				this.ComputeExchangeHash();
			}
			byte[] retVal = SessionId;
			return retVal;
		}

		/// <summary>
		/// Derives the IVs and keys using the key exchange hash H.
		/// </summary>
		protected internal void DeriveKeys()
		{
			// Letters follow the SSH key derivation: A and B are IVs, C and D encryption keys, E
			// and F MAC keys, client-to-server first. Sizes come from AlgorithmSizes for the
			// negotiated names.
			IvClientToServer = DeriveKey('A', AlgorithmSizes.GetCipherBlockSize(ClientEncryption));
			EncKeyClientToServer = DeriveKey('C', AlgorithmSizes.GetCipherKeySize(ClientEncryption));
			// AEAD ciphers get no MAC key.
			if (!this.IsAeadCipher(ClientEncryption))
			{
				MacKeyClientToServer = DeriveKey('E', AlgorithmSizes.GetMacKeySize(ClientMac, useBugCompatibleHmac));
			}
			IvServerToClient = DeriveKey('B', AlgorithmSizes.GetCipherBlockSize(ServerEncryption));
			EncKeyServerToClient = DeriveKey('D', AlgorithmSizes.GetCipherKeySize(ServerEncryption));
			if (!this.IsAeadCipher(ServerEncryption))
			{
				MacKeyServerToClient = DeriveKey('F', AlgorithmSizes.GetMacKeySize(ServerMac, useBugCompatibleHmac));
			}
		}
		/// <summary>
		/// Derives a key of the given length for the given letter using the key exchange hash H.
		/// </summary>
		public byte[] DeriveKey(char letter, int length)
		{
			byte[] key, hash, secret;
			SshPacket data;
			byte[] digest;
			int filled;
			String message;
			byte[] result;
			try
			{
				// The key is exactly length bytes; a longer final digest is cut.
				key = new byte[length];
				hash = this.GetExchangeHash();
				secret = DhSharedSecret.ToByteArray();

				// HASH(K || H || letter || session_id)
				data = new SshPacket();
				// K is written as a length-prefixed binary string, while H and the session id are
				// raw bytes.
				data.WriteBinaryString(secret);
				data.WriteBytes(hash);
				data.WriteByte((byte) letter);
				data.WriteBytes(SessionId);
				digest = this.ExchangeHashAlgorithm.ComputeHash(data.ToArray());
				// The first digest fills up to length bytes.
				filled = System.Math.Min(digest.Length, length);
				BufferCopy.Copy(digest, 0, key, 0, filled);
				// Each further block hashes K, H and all key bytes so far. With a 32-byte digest
				// and length 40, the first pass copies 32 bytes, the second copies 8, and filled
				// becomes 64, ending the loop.
				while (filled < key.Length)
				{
					data = new SshPacket();
					data.WriteBinaryString(secret);
					data.WriteBytes(hash);
					data.WriteBytes(key, 0, filled);
					digest = this.ExchangeHashAlgorithm.ComputeHash(data.ToArray());
					BufferCopy.Copy(digest, 0, key, filled, System.Math.Min(length - filled, digest.Length));
					filled += digest.Length;
				}

				result = key;
			}
			catch (System.Security.Cryptography.CryptographicException cryptoError)
			{
				// A CryptographicException becomes 1012, with the letter in the message.
				object[] parts = new object[4];
				parts[0] = "Failed to calculate key '";
				parts[1] = letter;
				parts[2] = "': ";
				parts[3] = SshException.GetMessage(cryptoError);
				message = string.Concat(parts);
				throw new SshException(1012, message);
			}
			return result;
		}

		/// <summary>
		/// Sets up the cipher, MAC and compression used for outgoing packets.
		/// </summary>
		protected internal void InitOutgoingKeys(String cipherName, byte[] iv, byte[] key, String macName, byte[] macKey, String compressionName)
		{
			String[] macParts;
			String macAlgorithm;
			int truncated;
			String message;
			try
			{
				// OutgoingNonce is cleared first because CreateCipherTransform sets it as a side
				// effect for counter and AEAD ciphers.
				OutgoingNonce = null;
				outgoingCipher = CreateCipherTransform(cipherName, 1, key, iv);
				// The cipher's block size becomes the padding unit used by SendPacketCore.
				outgoingBlockSize = CryptoUtil.GetInputBlockSize(outgoingCipher);

				// For the arcfour variants the first 1536 keystream bytes are encrypted and thrown
				// away; a failure in that step is ignored.
				if (cipherName.Equals("arcfour128") || cipherName.Equals("arcfour256"))
				{
					// discard the first 1536 bytes of keystream (RFC 4345)
					try
					{
						outgoingCipher.TransformBlock(new byte[1536], 0, 1536, new byte[1536], 0);
					}
					catch (Exception)
					{
					}
				}
				if (macName.Equals("none"))
				{
					outgoingMac = null;
					outgoingMacLength = 0;
				}
				else
				{
					// MAC names are split on '-' and the first two parts joined: hmac-sha1 gives
					// hmacsha1, hmac-sha2-512 gives hmacsha512, and hmac-sha2 alone gives
					// hmacsha256.
					macParts = ByteUtil.SplitList(macName, "-");
					macAlgorithm = ByteUtil.JoinRange("", macParts, 0, 2);
					if (macAlgorithm.Equals("hmacsha2"))
					{
						if (macParts.Length < 3)
						{
							macAlgorithm = "hmacsha256";
						}
						else
						{
							macAlgorithm = "hmacsha" + macParts[2];
						}
					}
					outgoingMac = null;
					// With a managed crypto provider the managed HMAC is tried first; CreateHmac
					// is the fallback whenever that fails or returns null.
					if (CryptoProvider.GetInstance() is ManagedCryptoProvider)
					{
						try
						{
							outgoingMac = CryptoUtil.CreateManagedHmac(macAlgorithm, true);
						}
						catch (Exception)
						{
						}
					}
					if (outgoingMac == null)
					{
						outgoingMac = CryptoUtil.CreateHmac(macAlgorithm);
					}
					CryptoUtil.SetKey(outgoingMac, macKey);
					// The hash size is in bits and divided by 8 below: SHA-1 gives 20 bytes, and a
					// name containing -96 is cut to 96 bits, 12 bytes.
					outgoingMacLength = CryptoUtil.GetHashSize((System.Security.Cryptography.HashAlgorithm) outgoingMac);
					truncated = macName.IndexOf("-96");
					if (truncated > -1)
					{
						outgoingMacLength = 96;
					}
					outgoingMacLength /= 8;
				}

				// set up the compressor
				if (compressionName.Equals("zlib"))
				{
					// Only the exact name zlib enables compression here; any other name leaves it
					// off.
					compressor = new DeflateCompressor();
					compressBuffer = new byte[65536];
				}
				else
				{
					compressor = null;
					compressBuffer = null;
				}
				// The next compressed packet will start with ZlibHeader.
				compressorInitialized = false;
			}
			catch (System.Security.Cryptography.CryptographicException cryptoError)
			{
				// A CryptographicException becomes error 1006.
				message = "Error calculating encryption keyset: " + SshException.GetMessage(cryptoError);
				throw new SshException(1006, message);
			}
		}

		/// <summary>
		/// Creates the transform used for encryption (direction 1) or decryption (direction 0).
		/// </summary>
		protected internal System.Security.Cryptography.ICryptoTransform CreateCipherTransform(String cipherName, int direction, byte[] key, byte[] iv)
		{
			System.Security.Cryptography.SymmetricAlgorithm algorithm = null;
			bool counterMode = false;
			byte[] transformIv = iv;
			Exception lastError;
			ICryptoTransform transform;
			// Three routes: GCM and chacha20-poly1305 get a PacketCipher that encrypts and tags
			// whole packets, and all other names get a SymmetricAlgorithm in CTR or CBC form.
			if (cipherName.EndsWith("-gcm@openssh.com") && cipherName.StartsWith("aes"))
			{
				// When SshConstants.X is true these AEAD ciphers are refused with 702.
				if (SshConstants.X)
				{
					throw new SshException(702, "Could not create symmetric algorithm: " + cipherName + ". Not supported in FIPS mode.");
				}
				// GCM uses a copy of the IV as its nonce, so later changes to the nonce leave iv
				// untouched.
				if (direction == 0)
				{
					IncomingNonce = (byte[]) iv.Clone();
				}
				else
				{
					OutgoingNonce = (byte[]) iv.Clone();
				}
				transform = new PacketCipher(key, transformIv, 128, direction != 0, false);
			}
			else if (cipherName.ToLower().Equals("chacha20-poly1305@openssh.com"))
			{
				if (SshConstants.X)
				{
					throw new SshException(702, "Could not create symmetric algorithm: " + cipherName + ". Not supported in FIPS mode.");
				}
				if (direction == 0)
				{
					// chacha20-poly1305 uses the current sequence number, masked to 32 bits, as an
					// 8-byte value; with inSequence 5 the nonce encodes 5.
					IncomingNonce = ByteUtil.GetInt64Bytes(inSequence & 4294967295L);
				}
				else
				{
					OutgoingNonce = ByteUtil.GetInt64Bytes(outSequence & 4294967295L);
				}
				transform = new PacketCipher(key, transformIv, 128, direction != 0, true);
			}
			else
			{
				if (cipherName.EndsWith("-ctr"))
				{
					// ByteUtil.D receives the name and its length less four, the size of "-ctr".
					cipherName = ByteUtil.D(cipherName, 0, cipherName.Length - 4);
					// The managed cipher is tried first when the provider is managed, with
					// CreateCipher as the fallback; the caught error is not rethrown.
					if (CryptoProvider.GetInstance() is ManagedCryptoProvider)
					{
						try
						{
							algorithm = CryptoUtil.CreateManagedCipher(cipherName, true);
						}
						catch (Exception error)
						{
							lastError = error;
						}
					}
					if (algorithm == null)
					{
						algorithm = CryptoUtil.CreateCipher(cipherName);
					}
					// CTR runs the block cipher in ECB with no IV; TransformCounterMode encrypts
					// counter blocks and XORs them with the data.
					CryptoUtil.SetMode(algorithm, System.Security.Cryptography.CipherMode.ECB);
					transformIv = null;
					counterMode = true;
				}
				else
				{
					if (CryptoProvider.GetInstance() is ManagedCryptoProvider)
					{
						try
						{
							algorithm = CryptoUtil.CreateManagedCipher(cipherName, true);
						}
						catch (Exception error)
						{
							lastError = error;
						}
					}
					if (algorithm == null)
					{
						algorithm = CryptoUtil.CreateCipher(cipherName);
					}
					CryptoUtil.SetMode(algorithm, System.Security.Cryptography.CipherMode.CBC);
				}
				// No padding mode: SendPacketCore already sizes packets to whole blocks.
				CryptoUtil.SetPadding(algorithm, System.Security.Cryptography.PaddingMode.None);
				// switch between encryption & decryption streams
				if (direction == 0)
				{
					// In CTR mode even the decrypting side needs an encryptor, because decryption
					// is the same keystream XOR.
					if (counterMode)
					{
						IncomingNonce = (byte[]) iv.Clone();
						transform = algorithm.CreateEncryptor(key, transformIv);
					}
					else
					{
						// CBC keeps its chaining state inside the transform, so no nonce is
						// tracked.
						IncomingNonce = null;
						transform = algorithm.CreateDecryptor(key, transformIv);
					}
				}
				else
				{
					if (counterMode)
					{
						OutgoingNonce = (byte[]) iv.Clone();
					}
					else
					{
						OutgoingNonce = null;
					}
					transform = algorithm.CreateEncryptor(key, transformIv);
				}
			}
			return transform;
		}

		/// <summary>
		/// Sets up the cipher, MAC and decompression used for incoming packets.
		/// </summary>
		protected internal void InitIncomingKeys(String cipherName, byte[] iv, byte[] key, String macName, byte[] macKey, String compressionName)
		{
			String[] macParts;
			String macAlgorithm;
			int truncated;
			String message;
			try
			{
				IncomingNonce = null;
				// Mirrors InitOutgoingKeys for received data; the same MAC name parsing and length
				// rules apply.
				incomingCipher = CreateCipherTransform(cipherName, 0, key, iv);
				incomingBlockSize = CryptoUtil.GetInputBlockSize(incomingCipher);

				if (cipherName.Equals("arcfour128") || cipherName.Equals("arcfour256"))
				{
					// discard the first 1536 bytes of keystream (RFC 4345)
					try
					{
						incomingCipher.TransformBlock(new byte[1536], 0, 1536, new byte[1536], 0);
					}
					catch (Exception)
					{
					}
				}

				if (macName.Equals("none"))
				{
					incomingMac = null;
					incomingMacLength = 0;
				}
				else
				{
					macParts = ByteUtil.SplitList(macName, "-");
					macAlgorithm = ByteUtil.JoinRange("", macParts, 0, 2);
					if (macAlgorithm.Equals("hmacsha2"))
					{
						if (macParts.Length < 3)
						{
							macAlgorithm = "hmacsha256";
						}
						else
						{
							macAlgorithm = "hmacsha" + macParts[2];
						}
					}
					incomingMac = null;
					if (CryptoProvider.GetInstance() is ManagedCryptoProvider)
					{
						try
						{
							incomingMac = CryptoUtil.CreateManagedHmac(macAlgorithm, true);
						}
						catch (Exception)
						{
						}
					}
					if (incomingMac == null)
					{
						incomingMac = CryptoUtil.CreateHmac(macAlgorithm);
					}
					CryptoUtil.SetKey(incomingMac, macKey);
					incomingMacLength = CryptoUtil.GetHashSize((System.Security.Cryptography.HashAlgorithm) incomingMac);
					truncated = macName.IndexOf("-96");
					if (truncated > -1)
					{
						incomingMacLength = 96;
					}
					incomingMacLength /= 8;
				}

				// inMac is resized to the new MAC length, zero-length when there is no MAC.
				inMac = new byte[incomingMacLength];

				// set up the decompressor
				if (compressionName.Equals("zlib"))
				{
					// As on the send side, only zlib enables decompression here, and the header
					// check in OnDataIn runs again on the next compressed packet.
					decompressor = new InflateDecompressor();
					decompressBuffer = new byte[65536];
				}
				else
				{
					decompressor = null;
					decompressBuffer = null;
				}
				decompressorInitialized = false;
			}
			catch (System.Security.Cryptography.CryptographicException cryptoError)
			{
				message = "Error calculating decryption keyset: " + SshException.GetMessage(cryptoError);
				throw new SshException(1006, message);
			}
		}

		/// <summary>
		/// Transforms data with the given transform, in counter mode when a counter is given.
		/// </summary>
		protected internal int TransformCounterMode(System.Security.Cryptography.ICryptoTransform transform, byte[] counter, byte[] input, int inputOffset, int count, byte[] output, int outputOffset)
		{
			int blocks;
			byte[] keyStream;
			int index, result;
			if (counter != null)
			{
				// Rounds up to whole counter blocks: 40 bytes with a 16-byte counter needs 3
				// blocks, so 48 keystream bytes are made and the counter advances by 3. The 8
				// spare bytes are discarded, so callers pass whole blocks to keep both sides'
				// counters aligned, as SendPacketCore and AppendIncoming do.
				blocks = (count + counter.Length - 1) / counter.Length;
				keyStream = new byte[blocks * counter.Length];
				for (index = 0; index < blocks; index++)
				{
					BufferCopy.Copy(counter, 0, keyStream, counter.Length * index, counter.Length);
					IncrementCounter(counter);
				}

				// All counter blocks are encrypted in one call.
				transform.TransformBlock(keyStream, 0, keyStream.Length, keyStream, 0);
				for (index = 0; index < count; index++)
				{
					output[outputOffset + index] = (byte) (keyStream[index] ^ input[inputOffset + index]);
				}

				result = count;
			}
			else
			{
				// Without a counter the transform works on the data directly.
				result = transform.TransformBlock(input, inputOffset, count, output, outputOffset);
			}
			return result;
		}

		/// <summary>
		/// Increments a big-endian byte array by one in place.
		/// </summary>
		public static void IncrementCounter(byte[] counter)
		{
			// Carries from the last byte: 00 FF FF becomes 01 00 00, and an all-FF array wraps to
			// all zeros.
			int index = counter.Length - 1;
			while (index >= 0)
			{
				if ((counter[index] & 0xff) == 0xff)
				{
					counter[index] = (byte) 0x00;
				}
				else
				{
					counter[index] = (byte) (counter[index] + 1);
					break;
				}
				index--;
			}
		}

		// Returns the identity type of the host certificate.
		protected internal int GetHostKeyType()
		{
			int retVal;
			// Returns 0 when there is no host key or it lacks its private part, otherwise the key
			// type from the certificate.
			bool hasKey = certificate != null && certificate.HasPrivateKey();
			if (!hasKey)
			{
				retVal = 0;
			}
			else
			{
				retVal = certificate.GetKeyType();
			}
			return retVal;
		}

		/// <summary>
		/// Returns a byte array representing our public key.
		/// </summary>
		protected internal byte[] GetHostKeyBlob()
		{
			SshPacket blob = new SshPacket();
			object keyParameters = ToKeyParameters(certificate, true);
			System.Security.Cryptography.RSAParameters rsaParameters;
			System.Security.Cryptography.DSAParameters dsaParameters;
			byte[] result;
			// RSA: name ssh-rsa, then e and n; DSA: ssh-dss, then p, q, g and y. The values are
			// turned back into BigNumber with sign 1 before encoding.
			if (keyParameters is System.Security.Cryptography.RSAParameters)
			{
				rsaParameters = (System.Security.Cryptography.RSAParameters) keyParameters;
				blob.WriteString("ssh-rsa");
				blob.WriteBinaryString(new BigNumber(1, rsaParameters.Exponent).ToByteArray());
				blob.WriteBinaryString(new BigNumber(1, rsaParameters.Modulus).ToByteArray());
			}
			else if (keyParameters is EcdsaKey)
			{
				// EC keys are written by EcPublicKeyWriter.T when CurveHelper.aS is true and by
				// EcPublicBlobWriter.y otherwise.
				if (CurveHelper.aS((EcdsaKey) keyParameters))
				{
					EcPublicKeyWriter.T((EcdsaKey) keyParameters, blob);
				}
				else
				{
					EcPublicBlobWriter.y((EcdsaKey) keyParameters, blob);
				}
			}
			else
			{
				dsaParameters = (System.Security.Cryptography.DSAParameters) keyParameters;
				blob.WriteString("ssh-dss");
				blob.WriteBinaryString(new BigNumber(1, dsaParameters.P).ToByteArray());
				blob.WriteBinaryString(new BigNumber(1, dsaParameters.Q).ToByteArray());
				blob.WriteBinaryString(new BigNumber(1, dsaParameters.G).ToByteArray());
				blob.WriteBinaryString(new BigNumber(1, dsaParameters.Y).ToByteArray());
			}
			result = blob.ToArray();
			return result;
		}

		protected internal byte[] GetHostKeyForAlgorithm(String algorithm)
		{
			byte[] result;
			// The plain public key blob is used for ssh-rsa, ssh-dss and key types 3 and 4; every
			// other name uses the value of GetCertificate().X().
			bool usePublicKey =
				ByteUtil.EqualsIgnoreCase("ssh-rsa", algorithm) ||
				ByteUtil.EqualsIgnoreCase("ssh-dss", algorithm) ||
				this.GetHostKeyType() == 3 ||
				this.GetHostKeyType() == 4;
			if (usePublicKey)
			{
				result = GetHostKeyBlob();
			}
			else
			{
				result = GetCertificate().X();
			}
			return result;
		}

		/// <summary>
		/// Asks the SSH server for a new channel to be used for port forwarding.
		/// </summary>
		public SshSessionChannel OpenChannel(String host, int port, String originHost, int originPort)
		{
			// Registers a direct-tcpip channel and then requests it from the peer.
			SshSessionChannel channel = this.CreateDirectChannel();
			this.SendChannelOpenRequest(channel, host, port, originHost, originPort);
			SshSessionChannel retVal = channel;
			return retVal;
		}
		/// <summary>
		/// Makes a forwarding request to the server for a channel.
		/// </summary>
		public void SendChannelOpenRequest(SshSessionChannel channel, String host, int port, String originHost, int originPort)
		{
			object[] extra;
			// The order host, port, originHost, originPort is the order SendChannelRequest reads
			// from extra.
			object[] values = new object[4];
			values[0] = host;
			values[1] = port;
			values[2] = originHost;
			values[3] = originPort;
			extra = values;
			SendChannelRequest(channel, extra);
		}
		/// <summary>
		/// Makes a generic request to the server for a channel.
		/// </summary>
		/// <remarks>
		/// For "direct-tcpip" and "forwarded-tcpip" channels, extra holds the host and port to connect to
		/// followed by the originating host and port (see IETF RFC 4254).
		/// </remarks>
		public void SendChannelRequest(SshSessionChannel channel, object[] extra)
		{
			string channelType;
			SshPacket request, reply;
			bool connected = IsConnected();
			if (!connected)
			{
				throw new SshException(1001, "Action impossible while not connected.");
			}
			channelType = channel.GetChannelType();
			// SSH_MSG_CHANNEL_OPEN with the channel type, local id, local window and maximum
			// packet size; tcpip types append the two host and port pairs, with ports cast from
			// int.
			request = CreatePacket(90);
			request.WriteString(channelType);
			request.WriteUInt32(channel.GetLocalId());
			request.WriteUInt32(channel.GetLocalWindow());
			request.WriteUInt32(channel.GetLocalMaxPacket());
			if (ByteUtil.EqualsIgnoreCase(channelType, "direct-tcpip") || ByteUtil.EqualsIgnoreCase(channelType, "forwarded-tcpip"))
			{
				request.WriteString((String) extra[0]);
				request.WriteUInt32((int) extra[1]);
				request.WriteString((String) extra[2]);
				request.WriteUInt32((int) extra[3]);
			}
			// Waits for either open confirmation or open failure; other packets that arrive in
			// between are processed by AwaitReply.
			byte[] replyTypes = new byte[2] {91, 92};
			reply = this.SendAndAwaitReply(request, replyTypes);
			int messageType = GetMessageType(reply);
			switch (messageType)
			{
				case 91:
				{
					// SSH_MSG_CHANNEL_OPEN_CONFIRMATION
					channel = GetChannelFromPacket(reply, false);
					// The reply names the channel by our local id; if it is unknown and
					// ignoreInvalidPackets is on, the method returns without error.
					if (channel == null)
					{
						break;
					}
					// Stores the peer's channel id, its initial window read as unsigned 32-bit,
					// and its maximum packet size.
					channel.SetRemote(reply.ReadUInt32(), reply.ReadUnsigned(4), reply.ReadUInt32());
					Log("Successfully opened \"" + channel.GetChannelType() + "\" channel [" + channel.GetChannelArgs() + "].");
					OnChannelOpened(channel);
					OnChannelWritable(channel);
					break;
				}
				case 92:
				{
					// SSH_MSG_CHANNEL_OPEN_FAILURE
					channel = GetChannelFromPacket(reply, false);
					if (channel == null)
					{
						break;
					}
					// The channel is removed using GetChannelArgs as the key before 1020 is
					// thrown.
					Channels.Remove(channel.GetChannelArgs());
					throw new SshException(1020, "Could not open channel.");
				}
			}
		}

		/// <summary>
		/// Generates a new forwarding channel not bound to any port.
		/// </summary>
		public SshSessionChannel CreateDirectChannel()
		{
			SshSessionChannel retVal = CreateChannel("direct-tcpip");
			return retVal;
		}
		/// <summary>
		/// Creates and registers a local channel of the given type.
		/// </summary>
		public virtual SshSessionChannel CreateChannel(String channelType)
		{
			// Searches from CurrentChannelIndex for an id with no entry, wrapping modulo the
			// maximum channel count. With a maximum of 4, CurrentChannelIndex 2 and ids 2 and 3
			// taken, the search returns 0; coming back to the start throws 1020.
			int index = CurrentChannelIndex;
			while (CollectionUtil.Get(Channels, String.Concat(index)) != null)
			{
				index = (index + 1) % this.GetMaxChannelCount();
				if (index == CurrentChannelIndex)
				{
					throw new SshException(1020, "No channels available.");
				}
			}

			CurrentChannelIndex = index;
			Log("Attempting to open \"" + channelType + "\" channel [" + index + "].");
			SshSessionChannel channel = this.CreateChannelObject(this, channelType, String.Concat(index));
			// Locally created channels get maxWindowSize and maxPacketSize.
			channel.SetLocal(index, maxWindowSize, maxPacketSize);
			CollectionUtil.Put(Channels, String.Concat(index), channel);
			SshSessionChannel retVal = channel;
			return retVal;
		}

		/// <summary>
		/// Handles an incoming channel open request and sends the confirmation or failure packet.
		/// </summary>
		protected internal virtual void HandleChannelOpen(SshPacket packet)
		{
			// Same free-id search as CreateChannel, done before the request is examined, so
			// CurrentChannelIndex moves even when the open is refused.
			int index = CurrentChannelIndex;
			while (CollectionUtil.Get(Channels, String.Concat(index)) != null)
			{
				index = (index + 1) % this.GetMaxChannelCount();
				if (index == CurrentChannelIndex)
				{
					throw new SshException(1020, "No channels available.");
				}
			}

			CurrentChannelIndex = index;
			string channelType = packet.ReadString();
			int remoteId = packet.ReadUInt32();
			long remoteWindow = packet.ReadUInt32();
			int remoteMaxPacket = packet.ReadUInt32();
			// Everything after the fixed fields is passed to AllowChannelOpen as type-specific
			// data.
			byte[] data = packet.GetBytes(packet.GetPosition(), packet.GetLength() - packet.GetPosition());
			bool[] accept = new bool[1];
			AllowChannelOpen(String.Concat(index), channelType, data, accept);
			if (!accept[0])
			{
				// A refusal uses reason code 2 with a fixed description and an empty language tag.
				packet = CreatePacket(92);
				packet.WriteUInt32(remoteId);
				packet.WriteUInt32(2);
				packet.WriteString("Connection denied by software.");
				packet.WriteString("");
			}
			else
			{
				SshSessionChannel channel = this.CreateChannelObject(this, channelType, String.Concat(index));
				// Channels opened by the peer get a fixed 1048576-byte window and 16384-byte
				// packet limit, not maxWindowSize and maxPacketSize.
				channel.SetLocal(CurrentChannelIndex, 1048576, 16384);
				channel.SetRemote(remoteId, remoteWindow, remoteMaxPacket);
				CollectionUtil.Put(Channels, String.Concat(index), channel);
				packet = CreatePacket(91);
				packet.WriteUInt32(channel.GetRemoteId());
				packet.WriteUInt32(channel.GetLocalId());
				packet.WriteUInt32(channel.GetLocalWindow());
				packet.WriteUInt32(channel.GetLocalMaxPacket());
				// OnChannelOpened runs before the confirmation is sent.
				OnChannelOpened(channel);
			}
			// Exactly one reply, confirmation or failure, is sent per request.
			SendPacket(packet);
		}

		/// <summary>
		/// Instantiates a new channel.
		/// </summary>
		protected internal virtual SshSessionChannel CreateChannelObject(SshTransportBase transport, String channelType, String channelId)
		{
			// A null id becomes an empty string.
			SshSessionChannel channel = new SshSessionChannel(transport, channelType, channelId ?? "");
			return channel;
		}

		/// <summary>
		/// Retrieves a channel.
		/// </summary>
		protected internal SshSessionChannel GetChannelById(String channelId)
		{
			SshSessionChannel retVal;
			// Unknown ids throw 1021.
			if (!Channels.ContainsKey(channelId))
			{
				throw new SshException(1021, "Invalid channel id.");
			}
			retVal = (SshSessionChannel) CollectionUtil.Get(Channels, channelId);
			return retVal;
		}

		/// <summary>
		/// Retrieves the channel that the packet refers to.
		/// </summary>
		protected internal SshSessionChannel GetChannelFromPacket(SshPacket packet, bool consumeWindow)
		{
			// Reads the recipient channel id, so the packet must be positioned just after the
			// message type.
			string channelId = string.Concat(packet.ReadUInt32());
			SshSessionChannel channel;
			SshSessionChannel result;
			if (!Channels.ContainsKey(channelId))
			{
				// Unknown ids give null when ignoreInvalidPackets is on, and every caller in
				// ProcessMessage skips a null; otherwise 1023 is thrown.
				if (ignoreInvalidPackets)
				{
					result = null;
				}
				else
				{
					string message = "Received channel message with an invalid channel id.";
					throw new SshException(1023, message);
				}
			}
			else
			{
				channel = (SshSessionChannel) CollectionUtil.Get(Channels, channelId);
				if (consumeWindow)
				{
					int length = packet.GetLength();
					// The local window is charged with the whole packet length, not only the data
					// bytes.
					channel.ConsumeLocalWindow(length);
					if (channel.GetLocalWindow() <= 0)
					{
						// A window adjust is sent once the window reaches zero or less, but not
						// during a re-exchange, before keys exist, or while receiving is disabled;
						// the NEWKEYS handler later adjusts every channel whose window is still
						// zero or less.
						if (!(this.RekeyPending || !this.IsKeysEstablished() || !channel.IsReceiveEnabled()))
						{
							SendWindowAdjust(channel);
						}
					}
				}
				result = channel;
			}
			return result;
		}

		/// <summary>
		/// Sends an SSH_MSG_CHANNEL_WINDOW_ADJUST packet.
		/// </summary>
		protected internal void SendWindowAdjust(SshSessionChannel channel)
		{
			// Raises the window back to maxWindowSize: a window of -100 with the default maximum
			// gives an increment of 1048676.
			int increment = maxWindowSize - channel.GetLocalWindow();

			SshPacket packet = CreatePacket(93);

			packet.WriteUInt32(channel.GetRemoteId());
			packet.WriteUInt32(increment);
			SendPacket(packet);

			channel.ReplenishLocalWindow(increment);
		}

		/// <summary>
		/// Closes the specified channel, sending an EOF first if configured.
		/// </summary>
		public void CloseChannel(SshSessionChannel channel)
		{
			if (sendEofBeforeClose)
			{
				channel.SendEof();
			}
			channel.SendClose();
		}

		/// <summary>
		/// Requests a service from the SSH server.
		/// </summary>
		protected internal void RequestService(String service)
		{
			Log("Requesting service: \"" + service + "\".");
			// SSH_MSG_SERVICE_REQUEST, then a wait for SSH_MSG_SERVICE_ACCEPT; packets in between
			// are processed, and the method returns only after the accept arrives.
			SshPacket packet = CreatePacket(5);
			packet.WriteString(service);
			SendAndReceiveByte(packet, 6);
			Log("Service request \"" + service + "\" accepted.");
		}

		private String NegotiateOrFail(String[] local, String[] remote, String kind)
		{
			// Logs the choice on success; on failure the message lists what the peer offered.
			String selected = NegotiateAlgorithm(local, remote);
			String message;
			String[] parts;
			if (selected == null)
			{
				parts = new String[5];
				parts[0] = "Could not negotiate ";
				parts[1] = kind;
				parts[2] = " algorithm. Remote host supports the following algorithms: \"";
				parts[3] = ByteUtil.Join(remote, ",");
				parts[4] = "\".";
				message = String.Concat(parts);
				throw new SshException(1003, message);
			}
			Log("Selected " + kind + " algorithm: \"" + selected + "\".");
			return selected;
		}

		/// <summary>
		/// Compares two SSH algorithm name lists, reporting the first common algorithm.
		/// </summary>
		protected internal static String FindCommonAlgorithm(string[] local, string[] remote)
		{
			// Local order decides: with local "b,a" and remote "a,b" the result is b. The
			// comparison ignores case, the local spelling is returned, and null means no common
			// name.
			for (int localIndex = 0; localIndex < local.Length; localIndex++)
			{
				for (int remoteIndex = 0; remoteIndex < remote.Length; remoteIndex++)
				{
					if (ByteUtil.EqualsIgnoreCase(local[localIndex], remote[remoteIndex]))
					{
						return local[localIndex];
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Extracts the message code number from an SSH packet.
		/// </summary>
		/// <param name="packet">the SSH packet data</param>
		/// <returns>
		/// The code.
		/// </returns>
		public static int GetMessageType(SshPacket packet)
		{
			// Reads byte 0, which is the message type for packets built from received payloads;
			// packets from CreatePacket hold a reserved byte there.
			int retVal = packet.GetByteAt(0);
			return retVal;
		}

		protected internal virtual void ProcessChannelWindow(SshSessionChannel channel, int increment)
		{
			// The added window is spent first on data already buffered on the channel.
			channel.ReplenishRemoteWindow(increment);

			// Send outstanding data on the channel
			this.FlushPendingData(channel);

			// Bit 1, remote window zero, is cleared only when window remains and the timeout is 0;
			// OnChannelWritable follows when no other bit is set.
			if (!(channel.GetRemoteWindow() <= 0 || GetTimeout() != 0))
			{
				channel.SetPendingRequests(channel.GetPendingRequests() & -2);
				if (channel.IsIdle())
				{
					OnChannelWritable(channel);
				}
			}
		}

		/// <summary>
		/// Sends the outstanding data buffered on the channel.
		/// </summary>
		private void FlushPendingData(SshSessionChannel channel)
		{
			// Sends from the front of the buffered data and keeps the rest; a zero chunk, meaning
			// no window is left, stops the loop with data still buffered.
			int remaining = channel.GetChannelData().Length;
			while (remaining > 0)
			{
				int chunk = channel.ComputeSendSize(remaining, maxPacketSize);
				if (chunk <= 0)
				{
					break;
				}
				SendChannelPacket(channel, channel.GetChannelData(), 0, chunk);
				if (remaining > chunk)
				{
					channel.SetChannelData(channel.GetChannelData(), chunk, remaining - chunk);
					remaining = channel.GetChannelData().Length;
				}
				else
				{
					channel.SetChannelData(EmptyData.o, 0, 0);
					remaining = 0;
				}
			}
		}

		// Sends out any output that was blocked earlier.
		private void FlushBlockedOutput(bool nonBlocking)
		{
			byte[] data;
			// Nothing to do when blockedOutput.P() is zero or less.
			if (blockedOutput.P() <= 0)
			{
				return;
			}
			// Non-blocking: the bytes are taken and the buffer emptied before resending, so
			// SendRawBytes can put back any part that blocks again; that case reaches the caller
			// as 1130.
			if (nonBlocking)
			{
				try
				{
					data = blockedOutput.j();
					blockedOutput.G();
					SendRawBytes(data, data.Length);
				}
				catch (SshException error)
				{
					if (error.GetErrorCode() == 135)
					{
						throw new SshException(1130, "operation would block");
					}
					throw error;
				}
			}
			else
			{
				// Blocking: the whole buffer goes out through Send and is emptied afterwards.
				this.Send(blockedOutput.j(), 1);
				blockedOutput.G();
			}
		}

		internal void ProcessChannelFlags(int flag)
		{
			try
			{
				// Blocked output goes first; if it still blocks with 135, the channels keep their
				// bits and the method returns.
				this.FlushBlockedOutput(true);
			}
			catch (SshException error)
			{
				if (error.GetErrorCode() == 135)
				{
					return;
				}
				throw error;
			}

			System.Collections.IEnumerator keys = CollectionUtil.GetKeys(Channels);
			SshSessionChannel channel;
			while (keys.MoveNext())
			{
				channel = (SshSessionChannel) CollectionUtil.Get(Channels, keys.Current);
				// flag 1 clears bit 4, blocked socket, and comes from OnReadyToSend; flag 2 clears
				// bit 2, key exchange, and comes from the NEWKEYS handler. Idle channels are then
				// told they can write.
				if (flag == 1)
				{
					channel.SetPendingRequests(channel.GetPendingRequests() & -5);
				}
				else if (flag == 2)
				{
					channel.SetPendingRequests(channel.GetPendingRequests() & -3);
				}
				if (channel.IsIdle())
				{
					OnChannelWritable(channel);
				}
			}
		}

		/// <summary>
		/// Processes SSH packets. Returns false if the packet was not handled.
		/// </summary>
		protected internal virtual bool ProcessMessage(SshPacket packet)
		{
			SshSessionChannel channel = null;
			// Every packet, handled or not, pushes the keepalive deadline forward and resets the
			// unanswered count.
			keepAliveDeadline = BufferCopy.UnixTimeMillis() + GetKeepAliveInterval() * 1000;
			keepAliveCount = 0;
			// During a re-exchange started by OnDataIn only the peer's KEXINIT is handled: it
			// resets the state to 0 and clears RekeyPending. Anything else returns false, is
			// queued by OnDataIn, and is replayed after NEWKEYS.
			if (this.RekeyPending && GetMessageType(packet) == 20)
			{
				KeyExchangeState = 0;
				this.RekeyPending = false;
			}
			else if (this.RekeyPending)
			{
				return false;
			}

			int messageType = GetMessageType(packet);
			switch (messageType)
			{
				case 1:
				{
					// SSH_MSG_DISCONNECT
					int reason = packet.ReadUInt32();
					String description = packet.ReadString();
					packet.ReadString();
					Log("Disconnected: [" + reason + "] " + description);
					// The reason code and description are logged, the language tag is skipped, and
					// the connection is dropped.
					base.SetSocketConnected(false, false);
					break;
				}
				case 2:
				{
					// SSH_MSG_IGNORE
					break;
				}
				case 20:
				{
					// SSH_MSG_KEXINIT
					if (KeyExchangeState == 4)
					{
						// A KEXINIT while keys are established is a peer-started re-exchange:
						// SendKexInit answers first and sets the state to 0. At state 0 the local
						// KEXINIT was already sent; any other state throws 13003.
						Log("Server requested renegotiation of SSH session keys. Beginning key exchange.");
						SendKexInit();
					}
					else if (KeyExchangeState != 0)
					{
						throw new SshException(13003, "Received unexpected message SSH_MSG_KEXINIT during kex exchange.");
					}
					// State 1 marks that both KEXINIT messages have been exchanged and the
					// algorithms chosen.
					ReadRemoteAlgorithms(packet);
					KeyExchangeState = 1;
					break;
				}
				case 21:
				{
					// SSH_MSG_NEWKEYS
					if (KeyExchangeState != 3)
					{
						// NEWKEYS is accepted only at state 3.
						throw new SshException(13003, "Received unexpected message SSH_MSG_NEWKEYS.");
					}
					OnNewKeysReceived();
					if (SendLocalKeysAfterRemoteKeys)
					{
						OnNewKeysSent();
					}
					Log("Key exchange complete.");
					// With the state at 4, held ordinary traffic can flow, and the byte counter
					// restarts for the threshold check.
					KeyExchangeState = 4;
					bytesSinceRekey = 0;
					// Clears bit 2 on every channel, then sends the window adjusts skipped during
					// the exchange, then replays declined packets.
					ProcessChannelFlags(2);

					System.Collections.IEnumerator values = CollectionUtil.Enumerate(Channels.Values);
					while (values.MoveNext())
					{
						SshSessionChannel openChannel = (SshSessionChannel) values.Current;
						if (openChannel.GetLocalWindow() <= 0)
						{
							SendWindowAdjust(openChannel);
						}
					}

					this.ProcessQueuedPackets();
					break;
				}
				case 80:
				{
					// SSH_MSG_GLOBAL_REQUEST
					int position = packet.GetPosition();
					String requestName = packet.ReadString();
					bool wantReply = packet.ReadBoolean();
					// An OpenSSH keepalive is answered with type 82, which LogPacket names
					// SSH_MSG_REQUEST_FAILURE, when a reply is wanted; other global requests get
					// their position restored and are declined, so the next reader sees them from
					// the start.
					if (ByteUtil.EqualsIgnoreCase(requestName, "keepalive@openssh.com"))
					{
						if (wantReply)
						{
							SshPacket reply = CreatePacket(82);
							SendPacket(reply);
						}
						break;
					}
					packet.SetPosition(position);
					return false;
				}
				case 90:
				{
					// SSH_MSG_CHANNEL_OPEN
					if (!this.ServiceAccepted)
					{
						// Channel opens are declined until ServiceAccepted is true.
						return false;
					}
					HandleChannelOpen(packet);
					try
					{
						// HandleChannelOpen leaves CurrentChannelIndex on the new id; after a
						// refusal no channel exists there, so 1021 is reported and channel stays
						// null.
						channel = GetChannelById(string.Concat(CurrentChannelIndex));
						// A default idle timeout starts the channel's idle deadline right away.
						if (GetDefaultChannelIdleTimeout() > 0)
						{
							channel.SetChannelFlags(GetDefaultChannelIdleTimeout());
							channel.SetByteCounter(BufferCopy.UnixTimeMillis() + channel.GetChannelFlags() * base.B);
						}
					}
					catch (SshException error)
					{
						base.ReportError(error);
					}
					if (channel != null)
					{
						OnChannelWritable(channel);
					}
					break;
				}
				case 93:
				{
					// SSH_MSG_CHANNEL_WINDOW_ADJUST
					channel = GetChannelFromPacket(packet, false);
					if (channel != null)
					{
						this.ProcessChannelWindow(channel, packet.ReadUInt32());
					}
					break;
				}
				case 94:
				{
					// SSH_MSG_CHANNEL_DATA
					if (KeyExchangeState != 4)
					{
						// Data before keys are established is declined and queued.
						return false;
					}
					channel = GetChannelFromPacket(packet, true);
					if (channel != null)
					{
						// Incoming data moves the idle deadline forward.
						if (channel.GetChannelFlags() > 0)
						{
							channel.SetByteCounter(BufferCopy.UnixTimeMillis() + channel.GetChannelFlags() * base.B);
						}
						// A positive pending length sends the data bytes to the channel's
						// FlushBuffer; otherwise OnChannelData gets the packet positioned at the
						// data string.
						if (channel.GetPendingLength() > 0)
						{
							channel.FlushBuffer(packet.ReadBinaryString());
						}
						else
						{
							OnChannelData(channel, packet);
						}
					}
					break;
				}
				case 95:
				{
					// SSH_MSG_CHANNEL_EXTENDED_DATA
					channel = GetChannelFromPacket(packet, true);
					if (channel != null)
					{
						// Extended data is also charged to the local window before
						// OnChannelExtendedData runs.
						OnChannelExtendedData(channel, packet);
					}
					break;
				}
				case 96:
				{
					// SSH_MSG_CHANNEL_EOF
					channel = GetChannelFromPacket(packet, false);
					if (channel == null)
					{
						break;
					}
					Log("Reached end of data channel [" + channel.GetChannelArgs() + "].");
					OnChannelEof(channel);
					break;
				}
				case 97:
				{
					// SSH_MSG_CHANNEL_CLOSE
					channel = GetChannelFromPacket(packet, false);
					if (channel == null)
					{
						break;
					}
					// The close is answered through CloseChannel, which sends EOF first when
					// sendEofBeforeClose is on, and the entry is removed under its local id key.
					this.CloseChannel(channel);
					Channels.Remove(string.Concat(channel.GetLocalId()));
					Log("SSH channel [" + channel.GetChannelArgs() + "] closed.");
					OnChannelClosed(channel);
					break;
				}
				case 98:
				{
					// SSH_MSG_CHANNEL_REQUEST
					channel = GetChannelFromPacket(packet, false);
					if (channel == null)
					{
						break;
					}
					String requestName = packet.ReadString();
					bool wantReply = packet.ReadBoolean();
					bool[] success = new bool[1];
					bool isKeepAlive = ByteUtil.EqualsIgnoreCase(requestName, "keepalive@openssh.com");
					// With puttyCompatible, a winadj request sets rekeyThreshold to 0, turning off
					// volume-based re-exchange; success stays false, so a wanted reply is a
					// failure.
					if (puttyCompatible && ByteUtil.EqualsIgnoreCase(requestName, "winadj@putty.projects.tartarus.org"))
					{
						rekeyThreshold = 0;
					}
					else if (isKeepAlive)
					{
						// OpenSSH keepalives succeed without reaching HandleChannelRequest.
						success[0] = true;
					}
					else
					{
						HandleChannelRequest(channel, requestName, packet, success);
					}
					if (wantReply)
					{
						SshPacket reply = success[0] ? CreatePacket(99) : CreatePacket(100);
						reply.WriteUInt32(channel.GetRemoteId());
						// The reply goes out through the channel's ForwardMessage rather than
						// SendPacket.
						channel.ForwardMessage(reply);
					}
					// HandleUnknownRequest runs only after a successful request that was not a
					// keepalive, and after the reply has gone out.
					if (success[0] && !isKeepAlive)
					{
						HandleUnknownRequest(channel, requestName, packet);
					}
					break;
				}
				default:
				{
					// Unhandled types return false; OnDataIn queues them and AwaitReply drops
					// them.
					return false;
				}
			}

			return true;
		}

		/// <summary>
		/// Processes queued packets until the queue is empty or a packet is not handled; that
		/// packet stays queued for the caller waiting for it.
		/// </summary>
		private void ProcessQueuedPackets()
		{
			SshPacket packet;
			object monitor;
			// Stops at the first packet ProcessMessage declines and leaves it at the head for the
			// thread waiting on it; handled packets, and one whose processing threw, are removed.
			bool unhandled = false;
			System.Threading.Monitor.Enter(monitor = dnx);
			try
			{
				while (pendingPackets.GetCount() > 0)
				{
					try
					{
						packet = (SshPacket) pendingPackets.GetAt(0);
						if (!ProcessMessage(packet))
						{
							unhandled = true;
							return;
						}
					}
					finally
					{
						if (!unhandled)
						{
							pendingPackets.RemoveAt(0);
						}
					}
				}
			}
			finally
			{
				System.Threading.Monitor.Exit(monitor);
			}
		}

		/// <summary>
		/// Creates new compression and decompression streams.
		/// </summary>
		protected internal void InitializeDecompression()
		{
			// Creates fresh zlib streams for both directions at once; each restarts with a header
			// check or header write on its next packet.
			decompressor = new InflateDecompressor();
			decompressBuffer = new byte[65536];
			decompressorInitialized = false;

			compressor = new DeflateCompressor();
			compressBuffer = new byte[65536];
			compressorInitialized = false;
		}

		/// <summary>
		/// Appends received bytes to the input buffer and decrypts as much as possible.
		/// </summary>
		private void AppendIncoming(byte[] data, int offset, int count)
		{
			Exception error;
			String message;
			try
			{
				// Data goes after the bytes already buffered; a copy past the end of inBuffer
				// becomes error 1015.
				BufferCopy.Copy(data, offset, inBuffer, inRead, count);
			}
			catch (Exception copyError)
			{
				error = copyError;
				message = "Packet processing failed: " + SshException.GetMessage(error);
				throw new SshException(error, 1015, message);
			}
			inRead += count;
			int decryptable;
			if (this.IsIncomingAead())
			{
				// AEAD data is handed to the PacketCipher, which reports how many bytes it
				// processed.
				inDecrypted += ((PacketCipher) incomingCipher).ProcessPacket(IncomingNonce, inBuffer, inDecrypted, inRead - inDecrypted, inBuffer, inDecrypted);
			}
			else if (incomingCipher != null)
			{
				// Only whole blocks are decrypted: with 16-byte blocks, 20 buffered and 16
				// decrypted, 4 bytes wait for more data. Without a cipher nothing is decrypted and
				// inBuffer already holds plaintext.
				decryptable = (inRead - inDecrypted) / incomingBlockSize * incomingBlockSize;
				if (decryptable > 0)
				{
					try
					{
						// decipher as much buffered data as possible
						inDecrypted += this.TransformCounterMode(incomingCipher, IncomingNonce, inBuffer, inDecrypted, decryptable, inBuffer, inDecrypted);
					}
					catch (Exception decryptError)
					{
						// A decryption failure becomes 1015 and, through OnDataIn's catch, closes
						// the connection.
						error = decryptError;
						message = "Packet decryption failed: " + SshException.GetMessage(error);
						throw new SshException(1015, message);
					}
				}
			}
		}

		/// <summary>
		/// Called when data is available and needs to be parsed.
		/// </summary>
		public override void OnDataIn(byte[] data, bool flag)
		{
			try
			{
				int remaining, offset, count, headerSize;
				byte[] grown, sequenceBytes, mac;
				String message;
				byte[] payload;
				int position, cmf, flg, inflated;
				SshPacket packet;
				if (logDebug)
				{
					DebugLog("Received " + data.Length + " bytes:\r\n" + ToHexDump(data));
					DebugLog("Parameters:\r\n  SingleLineMode:  " + IsDeliveringData() + "\r\n  ProcessState:    " + inState + "\r\n  InRead:          " + inRead + "\r\n  InDecrypted:     " + inDecrypted + "\r\n  InPacketLength:  " + inPacketLength + "\r\n  BlockSize:       " + incomingBlockSize + "\r\n  InMacLength:     " + incomingMacLength + "\r\n  InMacIndex:      " + inMacIndex + "\r\n");
				}

				// buffer not processed in single line mode
				if (!IsDeliveringData())
				{
					// While identification lines are being read, the data is left to the line
					// reader.
					return;
				}

				// process all the packets
				remaining = data.Length;
				offset = 0;
				// Loops until the chunk is used up; a packet can span several calls, and the state
				// fields keep the position between them.
				while (remaining > 0)
				{
					if (inState == 0)
					{
						// A new packet starts with empty counters.
						inPacketLength = inRead = inDecrypted = inMacIndex = 0;
						inState = 1;
					}
					if (inState == 1)
					{
						// read the header
						headerSize = this.IsIncomingAead() ? 4 : incomingBlockSize;
						// The header is one full cipher block, or 4 bytes for AEAD, so that it can
						// be decrypted to reveal the length.
						count = Math.Min(remaining, headerSize - inRead);
						AppendIncoming(data, offset, count);
						offset += count;
						remaining -= count;
						if (inRead < headerSize)
						{
							continue;
						}

						// get the packet length
						if (this.IsIncomingAead())
						{
							inPacketLength = ((PacketCipher) incomingCipher).GetPacketLength();
						}
						else
						{
							// Non-AEAD: the decrypted length field plus its own 4 bytes, so a
							// length field of 20 gives inPacketLength 24.
							inPacketLength = ByteUtil.ReadInt32(inBuffer, 0) + 4;
						}

						// a packet never carries more than a full receive window plus framing
						if (inPacketLength < 5 || inPacketLength > Math.Max(maxWindowSize, 1048576) + 65536)
						{
							// Lengths below 5 or above max(maxWindowSize, 1048576) + 65536 end the
							// connection; with the defaults the limit is 1114112 bytes.
							message = "SSH packet verification failed: invalid packet length " + inPacketLength + " (sequence number " + inSequence + ").";
							throw new SshException(1015, message);
						}

						if (logDebug)
						{
							DebugLog("Header Read(" + inRead + ") bytes, Decrypted(" + inDecrypted + ") bytes:\r\n" + FormatHex(inBuffer, 0, inRead) + "\r\nPacket Length: " + inPacketLength);
						}

						// Make room for the rest of the packet in the buffer, if need be
						if (inPacketLength > inBuffer.Length)
						{
							// The buffer grows to the exact packet length and keeps the header
							// bytes already read.
							grown = new byte[inPacketLength];
							BufferCopy.Copy(inBuffer, 0, grown, 0, inRead);
							inBuffer = grown;
						}
						inState = 2;
					}
					if (inState == 2)
					{
						// read the body
						count = Math.Min(remaining, inPacketLength - inRead);
						AppendIncoming(data, offset, count);
						offset += count;
						remaining -= count;

						if (logDebug)
						{
							DebugLog("Body Read(" + inRead + ") bytes, Decrypted(" + inDecrypted + ") bytes:\r\n" + FormatHex(inBuffer, 0, inRead));
						}

						// An incomplete body waits for the next call with inState still 2.
						if (inRead < inPacketLength)
						{
							continue;
						}

						// State 3: the body is in, and the MAC may still be missing.
						inState = 3;
					}

					// read the MAC (only present in non-AEAD modes)
					if (incomingMacLength > 0)
					{
						// MAC bytes come straight from the input and are never decrypted; they can
						// also span calls.
						count = Math.Min(remaining, incomingMacLength - inMacIndex);
						BufferCopy.Copy(data, offset, inMac, inMacIndex, count);
						inMacIndex += count;
						offset += count;
						remaining -= count;
					}

					if (inMacIndex >= incomingMacLength)
					{
						// verify the MAC
						if (incomingMac != null)
						{
							// The expected MAC covers the 4-byte sequence number and the decrypted
							// packet from its length field through its padding, the same input
							// SendPacketCore uses.
							incomingMac.Initialize();
							sequenceBytes = ByteUtil.GetInt32Bytes(inSequence);
							incomingMac.TransformBlock(sequenceBytes, 0, sequenceBytes.Length, sequenceBytes, 0);
							incomingMac.TransformBlock(inBuffer, 0, inPacketLength, inBuffer, 0);
							incomingMac.TransformFinalBlock(SshConstants.k, 0, 0);
							mac = CryptoUtil.GetHash(incomingMac);
							for (int index = 0; index < incomingMacLength; index++)
							{
								if (mac[index] != inMac[index])
								{
									message = "SSH packet verification failed: HMAC mismatch (sequence number " + inSequence + ").";
									throw new SshException(1015, message);
								}
							}
						}

						// The sequence number advances for every packet, with or without a MAC.
						inSequence++;

						// split off the payload
						payload = ByteUtil.CopyRange(inBuffer, 5, inPacketLength - 5 - inBuffer[4] - (this.IsIncomingAead() ? 16 : 0));
						// The payload starts at offset 5 and excludes the padding whose length is
						// at offset 4; in AEAD mode the 16-byte tag is excluded too. A 24-byte
						// packet with 8 padding bytes yields an 11-byte payload.
						position = 0;

						if (decompressor != null)
						{
							if (!decompressorInitialized)
							{
								// check the zlib header
								message = null;
								// The first compressed payload must start with a zlib header:
								// method 8, a window size field of at most 7, no preset
								// dictionary, and a check value making the two bytes a multiple of
								// 31; a failure throws 1016.
								cmf = payload[position++] & 0xff;
								flg = payload[position++] & 0xff;
								if ((cmf & 0x0f) != 8)
								{
									message = "Unsupported compression algorithm, or stream is not in zlib format.";
								}
								else if (cmf > 127)
								{
									message = "Unsupported LZ77 window size.";
								}
								else if ((flg & 0x20) == 0x20)
								{
									message = "Dictionaries are not supported.";
								}
								else if (((cmf << 8) + flg) % 31 != 0)
								{
									message = "FCHECK value is incorrect.";
								}
								if (message != null)
								{
									throw new SshException(1016, message);
								}
								decompressorInitialized = true;
							}

							// The payload is fed to the inflater and output is read until it
							// reports nothing available; the 65536-byte buffer bounds one inflated
							// payload.
							decompressor.ReadOutput(payload, position, payload.Length - position);
							inflated = 0;
							do
							{
								inflated += decompressor.Read(decompressBuffer, inflated, decompressBuffer.Length - inflated);
							}
							while (decompressor.GetAvailable() > 0);

							payload = ByteUtil.CopyRange(decompressBuffer, 0, inflated);
						}

						// The parser is reset before the message is acted on.
						inState = 0;

						// load the SSH packet and act on it
						packet = new SshPacket(payload);
						// The position is moved past the message type so handlers start at the
						// first field.
						packet.SkipMessageType();
						LogPacket(packet, false);

						// Declined packets are queued for ReceivePacket, AwaitReply or
						// ProcessQueuedPackets, and waiting threads are woken either way.
						if (!ProcessMessage(packet))
						{
							pendingPackets.Add(packet);
						}
						CollectionUtil.PulseAll(dnx);

						if (KeyExchangeState == 4)
						{
							// Counts inPacketLength, which includes length, padding and, for AEAD,
							// the tag, but not the MAC.
							bytesSinceRekey += inPacketLength;

							// re-exchange keys when the threshold is exceeded
							if (!(bytesSinceRekey < rekeyThreshold || rekeyThreshold <= 0 || this.RekeyPending || sending))
							{
								// The re-exchange starts when the count reaches rekeyThreshold,
								// the threshold is positive, none is pending and no send is in
								// progress; otherwise the check repeats on the next packet.
								Log("Key renegotiation threshold exceeded. Beginning key renegotiation.");
								SendKexInit();
								// SendKexInit set the state to 0; it is put back to 4 so
								// IsKeysEstablished stays true, while RekeyPending makes
								// SendPacketCore hold ordinary packets and ProcessMessage wait for
								// the peer's KEXINIT.
								this.RekeyPending = true;
								KeyExchangeState = 4;
							}
						}
					}
				}
			}
			catch (Exception error)
			{
				// Any failure while parsing or handling closes the connection through CloseOnError
				// instead of propagating to the caller of OnDataIn.
				this.CloseOnError((error is SshException) ? (SshException) error : new SshException(error));
			}
		}

		/// <summary>
		/// Tells whether outbound data uses an AEAD cipher.
		/// </summary>
		private bool IsOutgoingAead()
		{
			bool retVal = outgoingCipher is PacketCipher;
			return retVal;
		}

		/// <summary>
		/// Tells whether inbound data uses an AEAD cipher.
		/// </summary>
		private bool IsIncomingAead()
		{
			bool retVal = incomingCipher is PacketCipher;
			return retVal;
		}

		/// <summary>
		/// Returns whether the encryption mode works in an authenticated mode.
		/// </summary>
		private bool IsAeadCipher(String cipherName)
		{
			// Exact, case-sensitive names; ReadRemoteAlgorithms and DeriveKeys use this to skip
			// MAC handling.
			bool retVal = cipherName.Equals("aes128-gcm@openssh.com") || cipherName.Equals("aes256-gcm@openssh.com") || cipherName.Equals("chacha20-poly1305@openssh.com");
			return retVal;
		}

		/// <summary>
		/// Masks the password in a copy of a USERAUTH_REQUEST packet.
		/// </summary>
		/// <param name="data">the packet bytes.</param>
		/// <param name="start">the index where the message starts.</param>
		private byte[] MaskPassword(byte[] data, int start)
		{
			// Works on a copy, so the packet being sent or received keeps the real password.
			byte[] copy = new byte[data.Length];
			BufferCopy.Copy(data, 0, copy, 0, copy.Length);

			SshPacket reader = new SshPacket(copy);
			// Skips to the message start, then past the type, the user name and the service name.
			reader.ReadBytes(start);
			reader.SkipMessageType();
			reader.ReadString();
			reader.ReadString();
			String method;
			int length;
			byte[] result;
			// When nothing follows the service name the original bytes are returned.
			if (reader.GetRemaining() != 0)
			{
				method = reader.ReadString();
				// Only the password method is masked; after the boolean flag and the length, each
				// password byte becomes 42, the '*' character.
				if (!method.Equals("password"))
				{
					result = data;
				}
				else
				{
					reader.ReadBoolean();
					length = reader.ReadUInt32();
					for (int index = 0; index < length; index++)
					{
						copy[reader.GetPosition() + index] = (byte) 42;
					}
					result = copy;
				}
			}
			else
			{
				result = data;
			}

			return result;
		}

		/// <summary>
		/// Logs an outgoing or incoming packet when packet logging is enabled.
		/// </summary>
		private void LogPacket(SshPacket packet, bool outgoing)
		{
			TextBuffer line, ascii;
			int start;
			byte[] data;
			int length, paddedLength;
			String name;
			char printable;
			if (!logPackets)
			{
				return;
			}

			line = new TextBuffer();
			ascii = new TextBuffer();
			line.Append("[SSH] ");
			line.Append(outgoing ? "Outgoing" : "Incoming");
			line.Append(" packet type ");
			// Outgoing packets still carry the five reserved bytes, so logging starts at offset 5;
			// received payloads start at 0.
			start = outgoing ? 5 : 0;
			data = packet.GetBuffer();
			length = packet.GetLength() - start;
			// Pads to the next multiple of 16 so the last dump line is full; 20 bytes give 32
			// positions over two lines, the last 12 shown as blanks.
			paddedLength = length + (16 - length % 16);

			// Password masking applies only to USERAUTH_REQUEST, type 50, and only when
			// MasksPasswords is true.
			if (MasksPasswords() && data[start] == 50)
			{
				// USERAUTH_REQUEST may contain a password
				data = this.MaskPassword(data, start);
			}
			line.Append("(" + data[start] + ")");
			name = "Unknown";

			switch (data[start])
			{
				case 1:
					name = "SSH_MSG_DISCONNECT";
					break;
				case 2:
					name = "SSH_MSG_IGNORE";
					break;
				case 3:
					name = "SSH_MSG_UNIMPLEMENTED";
					break;
				case 4:
					name = "SSH_MSG_DEBUG";
					break;
				case 5:
					name = "SSH_MSG_SERVICE_REQUEST";
					break;
				case 6:
					name = "SSH_MSG_SERVICE_ACCEPT";
					break;
				case 20:
					name = "SSH_MSG_KEXINIT";
					break;
				case 21:
					name = "SSH_MSG_NEWKEYS";
					break;
				case 30:
					name = "SSH_MSG_KEXDH_INIT";
					break;
				case 31:
					name = "SSH_MSG_KEXDH_REPLY";
					break;
				case 32:
					name = "SSH_MSG_KEX_DH_GEX_INIT";
					break;
				case 33:
					name = "SSH_MSG_KEX_DH_GEX_REPLY";
					break;
				case 34:
					name = "SSH_MSG_KEX_DH_GEX_REQUEST";
					break;
				case 50:
					name = "SSH_MSG_USERAUTH_REQUEST";
					break;
				case 51:
					name = "SSH_MSG_USERAUTH_FAILURE";
					break;
				case 52:
					name = "SSH_MSG_USERAUTH_SUCCESS";
					break;
				case 53:
					name = "SSH_MSG_USERAUTH_BANNER";
					break;
				case 60:
					name = "SSH_MSG_USERAUTH_PK_OK (or SSH_MSG_USERAUTH_INFO_REQUEST)";
					break;
				case 61:
					name = "SSH_MSG_USERAUTH_INFO_RESPONSE";
					break;
				case 63:
					name = "SSH_MSG_USERAUTH_GSSAPI_EXCHANGE_COMPLETE";
					break;
				case 64:
					name = "SSH_MSG_USERAUTH_GSSAPI_ERROR";
					break;
				case 65:
					name = "SSH_MSG_USERAUTH_GSSAPI_ERRTOK";
					break;
				case 66:
					name = "SSH_MSG_USERAUTH_GSSAPI_MIC";
					break;
				case 80:
					name = "SSH_MSG_GLOBAL_REQUEST";
					break;
				case 81:
					name = "SSH_MSG_REQUEST_SUCCESS";
					break;
				case 82:
					name = "SSH_MSG_REQUEST_FAILURE";
					break;
				case 90:
					name = "SSH_MSG_CHANNEL_OPEN";
					break;
				case 91:
					name = "SSH_MSG_CHANNEL_OPEN_CONFIRMATION";
					break;
				case 92:
					name = "SSH_MSG_CHANNEL_OPEN_FAILURE";
					break;
				case 93:
					name = "SSH_MSG_CHANNEL_WINDOW_ADJUST";
					break;
				case 94:
					name = "SSH_MSG_CHANNEL_DATA";
					break;
				case 95:
					name = "SSH_MSG_CHANNEL_EXTENDED_DATA";
					break;
				case 96:
					name = "SSH_MSG_CHANNEL_EOF";
					break;
				case 97:
					name = "SSH_MSG_CHANNEL_CLOSE";
					break;
				case 98:
					name = "SSH_MSG_CHANNEL_REQUEST";
					break;
				case 99:
					name = "SSH_MSG_CHANNEL_SUCCESS";
					break;
				case 100:
					name = "SSH_MSG_CHANNEL_FAILURE";
					break;
			}
			line.Append(name);
			line.Append(".");

			if (logPacketBytes)
			{
				// log it as hex, 16 bytes per line
				int index = 0;
				// Each line shows the offset, 16 hex bytes and their ASCII form, with '.' for
				// bytes outside 32 to 126 and spaces past the end.
				while (index < paddedLength)
				{
					line.Append("\r\n");
					line.Append(ByteUtil.ToHex((long) index, 4, true));
					line.Append("  ");
					ascii.SetLength(0);
					for (int column = 0; column < 16; column++, index++)
					{
						if (index < length)
						{
							line.Append(ByteUtil.ToHex((long) data[start + index], 1, true));
							if (data[start + index] >= 32 && data[start + index] <= 126)
							{
								printable = (char) data[start + index];
							}
							else
							{
								printable = (char) 46;
							}
						}
						else
						{
							line.Append("  ");
							printable = ' ';
						}
						line.Append(' ');
						ascii.Append(printable);
					}
					line.Append("  ").Append(ascii.ToString());
				}
			}

			Log(line.ToString());
		}

		/// <summary>
		/// Logs a debug message when debug logging is enabled.
		/// </summary>
		private void DebugLog(String message)
		{
			if (logDebug)
			{
				// Messages are ended with CRLF before logging.
				if (!message.EndsWith("\r\n"))
				{
					message += "\r\n";
				}
				Log("[Debug] " + message);
			}
		}

		/// <summary>
		/// Returns a multi-lined hex representation of a byte array.
		/// </summary>
		private String ToHexDump(byte[] data)
		{
			String retVal = FormatHex(data, 0, data.Length);
			return retVal;
		}

		/// <summary>
		/// Returns a hex representation of the requested bytes, 16 per line.
		/// </summary>
		private string FormatHex(byte[] data, int offset, int count)
		{
			TextBuffer text = new TextBuffer();
			int index = offset;
			// Stops at the end of data even if count asks for more.
			int end = Math.Min(data.Length, offset + count);
			while (index < end)
			{
				int column = 0;
				while (column < 16 && index < data.Length)
				{
					text.Append(ByteUtil.ToHex((long) data[index], 1, true));
					text.Append(" ");
					column++;
					index++;
				}
				text.Append("\r\n");
			}
			string retVal = text.ToString();
			return retVal;
		}

		/// <summary>
		/// Returns whether the given algorithm is an X.509 one.
		/// </summary>
		protected internal static bool IsX509Algorithm(String algorithm)
		{
			bool retVal;
			// Null or empty names are not X.509.
			if (ByteUtil.IsNullOrEmpty(algorithm))
			{
				retVal = false;
			}
			else
			{
				// Case-insensitive match on the two x509v3 names.
				retVal = ByteUtil.EqualsIgnoreCase(algorithm, "x509v3-sign-rsa") || ByteUtil.EqualsIgnoreCase(algorithm, "x509v3-sign-dss");
			}
			return retVal;
		}

		/// <summary>
		/// Resets the keep-alive count and the key exchange state.
		/// </summary>
		public override void OnClosed(int code, string description)
		{
			base.OnClosed(code, description);
			keepAliveCount = 0;
			// State 0 makes IsKeysEstablished false after the connection closes, so OnIdleTimeout
			// stops sending keepalives.
			KeyExchangeState = 0;
		}

		/// <summary>
		/// Resets the keep-alive count after a disconnect.
		/// </summary>
		public override void OnDisconnectEvent(int code, string description)
		{
			base.OnDisconnectEvent(code, description);
			keepAliveCount = 0;
		}

		/// <summary>
		/// Called when this object's output becomes unblocked.
		/// </summary>
		public override void OnReadyToSend()
		{
			// Output is writable again: blocked bytes are flushed and bit 4 is cleared on every
			// channel.
			ProcessChannelFlags(1);
		}

		/// <summary>
		/// Called when the remote end sends EOF on a channel.
		/// </summary>
		protected internal virtual void OnChannelEof(SshSessionChannel channel)
		{
		}

		/// <summary>
		/// Called when extended data arrives on a channel.
		/// </summary>
		protected internal virtual void OnChannelExtendedData(SshSessionChannel channel, SshPacket packet)
		{
		}

		/// <summary>
		/// Called when a channel is ready for more data.
		/// </summary>
		protected internal virtual void OnChannelWritable(SshSessionChannel channel)
		{
		}

		/// <summary>
		/// Written once at the start of the outgoing compressed stream, while compressorInitialized
		/// is false.
		/// </summary>
		private static byte[] ZlibHeader = new byte[]{(byte) 0x78, (byte) 0x9C};
	}
}
