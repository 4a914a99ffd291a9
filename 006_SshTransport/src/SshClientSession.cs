/*
 * Implements the client side of an SSH transport. It holds the connection and authentication
 * settings, answers the server's key-exchange messages, decides whether to accept the server host
 * key, runs the user-authentication loop and forwards transport callbacks to optional listener
 * objects. Settings arrive through ReadOption or the setters, and InitializeDefaults restores them
 * on construction and in ResetSession. SetConnected(true) calls ResetConnectionState, which resets
 * the base state, authenticates with AuthenticateUser and then starts the idle timer.
 * ProcessMessage sends packets to ProcessKeyExchangeMessage until KeyExchangeState is 4. Idle
 * timeouts drive TryReconnect and Reconnect, which share retryCount, nextRetryTime and the
 * reconnecting flag.
 */
namespace SshTransport {
	using System;
	using System.Collections.Generic;
	using System.Collections;
	using System.Text.RegularExpressions;
	using System.Linq;

	internal sealed class SshClientSession:SshTransportBase {
		/// <summary>
		/// When non-null, VerifyDhReply sets acceptance from whether this key's public key equals
		/// the server's, which can override acceptAnyServerCert in either direction.
		/// </summary>
		private HostKey knownHostKey = (HostKey)null;
		/// <summary>
		/// Starting acceptance value in VerifyDhReply, before the known-key, fingerprint, CA and
		/// listener checks are applied.
		/// </summary>
		private bool acceptAnyServerCert = false;
		/// <summary>
		/// Comma-separated fingerprints; a case-insensitive match of the server key's fingerprint
		/// against any entry accepts the host key.
		/// </summary>
		private string acceptedFingerprints = "";
		/// <summary>
		/// Public key text in the three-part form that ParsePublicKey accepts; a non-empty value
		/// also moves the RSA certificate host key algorithm to the front of the offered list.
		/// </summary>
		private string caKey = "";
		/// <summary>
		/// When non-empty, public key authentication sends this parsed blob and its algorithm name
		/// instead of the key chosen by SelectSigningAlgorithm.
		/// </summary>
		private string signedCert = "";
		private string userName = "";
		private string password = "";
		/// <summary>
		/// Null until the first key exchange of a connection; later exchanges must present an equal
		/// public key. ResetConnectionState clears it.
		/// </summary>
		private HostKey serverHostKey = null;
		/// <summary>
		/// Wildcard pattern matched against lowercased keyboard-interactive prompts; a matching
		/// prompt is prefilled with the stored password.
		/// </summary>
		private string passwordPrompt = "";
		/// <summary>
		/// AuthenticateUser treats 6 as the custom prompt loop, and gssapi-with-mic is tried only
		/// when this is 5.
		/// </summary>
		private int authStage=2;
		/// <summary>
		/// When true, the first authentication request names the "none" method, so the reply
		/// carries the server's method list.
		/// </summary>
		private bool useNone = true;
		/// <summary>
		/// When true, each method is marked as attempted after its first try, so the loop moves on
		/// to another method or fails.
		/// </summary>
		private bool doNotRepeatAuthMethods = true;
		private string kerberosRealm = null;
		private bool kerberosDelegation = true;
		/// <summary>
		/// When true, a failure reply to a signed public key request is replaced by a success
		/// packet.
		/// </summary>
		private bool allowRejectedSignature = false;
		private int gssapiMechanism = 0;
		/// <summary>
		/// Values above 0 let OnIdleTimeout start reconnection attempts.
		/// </summary>
		private int autoReconnect = 0;
		/// <summary>
		/// A value of 0 or less means no limit on reconnection attempts.
		/// </summary>
		private int maxRetryCount = 0;
		/// <summary>
		/// Seconds between reconnection attempts; TryReconnect multiplies it by 1000 to get
		/// nextRetryTime.
		/// </summary>
		private int retryInterval = 5;
		private string fingerprintHashAlgorithm = "";
		/// <summary>
		/// Earliest time in milliseconds, from BufferCopy.UnixTimeMillis, at which TryReconnect may
		/// try again.
		/// </summary>
		private long nextRetryTime;
		private int retryCount = 0;
		/// <summary>
		/// Set after a successful connect; cleared by a disconnect, a cancel, error code 301 or
		/// reaching maxRetryCount.
		/// </summary>
		private bool reconnectEnabled = false;
		/// <summary>
		/// Re-entry guard, so an idle timeout during a reconnect does not start a nested attempt.
		/// </summary>
		private bool reconnecting = false;
		/// <summary>
		/// Ordered, comma-separated preference list that SelectSigningAlgorithm walks to pick the
		/// client signing algorithm.
		/// </summary>
		private string pubKeyAuthSigAlgorithms =
				"ssh-rsa,"+
				"ssh-dss,"+
				"ecdsa-sha2-nistp256,"+
				"ecdsa-sha2-nistp384,"+
				"ecdsa-sha2-nistp521,"+
				"ssh-ed25519";
		private ISshAuthListener authListener=null;
		private ISshEventSink eventSink=null;
		/// <summary>
		/// The owner may implement either listener interface, both or neither; a listener that is
		/// missing stays null and its notifications are dropped.
		/// </summary>
		public SshClientSession(object owner, object context):base(owner, null, context) {
			if(owner is ISshEventSink) {
				eventSink=(ISshEventSink)owner;
			}
			if(owner is ISshAuthListener) {
				this.authListener=(ISshAuthListener)owner;
			}
			InitializeDefaults();
		}
		/// <summary>
		/// Repeats the field initializers so ResetSession returns every setting to its starting
		/// value. It also sets the client version string and a preferred group size of 1024, which
		/// SendDhGroupInit sends as the preferred size.
		/// </summary>
		private void InitializeDefaults() {
			knownHostKey=(HostKey)(null);
			acceptAnyServerCert=false;
			acceptedFingerprints="";
			caKey="";
			signedCert="";
			userName="";
			password="";
			serverHostKey=null;
			passwordPrompt="";
			authStage=2;
			useNone=true;
			doNotRepeatAuthMethods=true;
			kerberosRealm=(null);
			kerberosDelegation=true;
			allowRejectedSignature=false;
			gssapiMechanism=0;
			autoReconnect=0;
			maxRetryCount=0;
			retryInterval=5;
			nextRetryTime=0;
			retryCount=0;
			reconnectEnabled=false;
			reconnecting=false;
			this.pubKeyAuthSigAlgorithms=
				"ssh-rsa,"+
				"ssh-dss,"+
				"ecdsa-sha2-nistp256,"+
				"ecdsa-sha2-nistp384,"+
				"ecdsa-sha2-nistp521,"+
				"ssh-ed25519";
			SetSshVersion("SSH-2.0-IP*Works! SSH Client 2016");
			DhPreferredGroupSize=1024;
		}
		/// <summary>
		/// Replaces only the listeners that the target implements; a target that implements just
		/// one interface leaves the other listener as it was.
		/// </summary>
		public override void SetEventTargets( object target) {
			if(target is ISshEventSink) {
				eventSink=(ISshEventSink)target;
			}
			if(target is ISshAuthListener) {
				this.authListener=(ISshAuthListener)target;
			}
			base.SetEventTargets(target);
		}
		public override void ClearEventTargets() {
			eventSink=(null);
			this.authListener=(null);
			base.ClearEventTargets();
		}
		public int GetAutoReconnect() {
			int result=autoReconnect;
			return result;
		}
		public int GetMaxRetryCount() {
			int result=maxRetryCount;
			return result;
		}
		public int GetRetryInterval() {
			int result=retryInterval;
			return result;
		}
		public bool IsAcceptAnyServerCert() {
			bool result=acceptAnyServerCert;
			return result;
		}
		/// <summary>
		/// Returns the stored user name.
		/// </summary>
		public string GetKeepAliveCountMax() {
			string result=userName;
			return result;
		}
		/// <summary>
		/// Returns the stored password; AuthenticateUser uses it for the Kerberos credential test.
		/// </summary>
		public string GetHostKeyAlgorithms() {
			string result=password;
			return result;
		}
		public int GetAuthStage() {
			int result=authStage;
			return result;
		}
		public int GetGssapiMechanism() {
			int result=gssapiMechanism;
			return result;
		}
		/// <summary>
		/// Returns the stored CA key text, which is also the query result of the
		/// SSHAcceptServerCAKey option.
		/// </summary>
		public string GetKeepAliveInterval() {
			string result=caKey;
			return result;
		}
		public void SetAcceptAnyServerCert(bool value) {
			acceptAnyServerCert=value;
		}
		public void SetUserName(string value) {
			userName=value;
		}
		public void SetPassword(string value) {
			password=value;
		}
		public void SetAuthStage(int value) {
			authStage=value;
		}
		public void SetGssapiMechanism(int value) {
			gssapiMechanism=value;
		}
		public void SetCaKey(string key) {
			caKey=key;
			string[] algorithms=base.GetHostKeyAlgorithmArray();
			PacketQueue list=new PacketQueue();
			if(!ByteUtil.IsNullOrEmpty(key)) {
				list.Add("ssh-rsa-cert-v01@openssh.com");
			}
			for(int i=0;i<algorithms.Length;i++) {
				string algorithm=algorithms[i];
				if(!ByteUtil.EqualsIgnoreCase(algorithm,"ssh-rsa-cert-v01@openssh.com")) {
					list.Add(algorithms[i]);
				}
			}
			algorithms=new string[list.GetCount()];
			for(int i=0;i<list.GetCount();i++) {
				algorithms[i]=(string)list.GetAt(i);
			}
			SetHostKeyList(algorithms);
		}
		public void SetFingerprintHashAlgorithm(string value) {
			fingerprintHashAlgorithm=value;
		}
		/// <summary>
		/// Returns the fingerprint hash name used by VerifyDhReply; an empty setting falls back to
		/// "SHA256" or "MD5", depending on the boolean SshConstants.X.
		/// </summary>
		public string GetCompressionAlgorithms() {
			string result;
			if(ByteUtil.IsNullOrEmpty(fingerprintHashAlgorithm)) {
				result=SshConstants.X?"SHA256":"MD5";
			}
			else {
				result=fingerprintHashAlgorithm;
			}
			return result;
		}
		/// <summary>
		/// Resets the base first, then restores this class's defaults, which also clears the
		/// listener-independent reconnect counters.
		/// </summary>
		public override void ResetSession() {
			base.ResetSession();
			InitializeDefaults();
		}
		protected internal void OnReconnected() { }
		protected internal void OnReconnectAttempt(int code, string message, int attempt, int remaining) { }
		/// <summary>
		/// Makes one reconnection attempt. It does nothing when already connected, and it lets the
		/// session event cancel the attempt, which disables further reconnects. remaining is -1
		/// when retries are unlimited; otherwise it is max-retryCount-1, so a max of 5 with
		/// retryCount 1 gives 3.
		/// </summary>
		protected internal void Reconnect() {
			if(IsConnected()) {
				return;
			}
			bool[] cancelHolder=new bool[1];
			bool[] cancel=cancelHolder;
			int remaining=this.GetMaxRetryCount()<=0?
				-1:this.GetMaxRetryCount()-this.retryCount-1;
			this.OnSessionEvent(GetConnectionString(),base.GetRemotePort(),this.retryCount+1,
				remaining,this.GetMaxRetryCount(),GetRetryInterval(),0,0,cancel);
			if(cancel[0]) {
				reconnectEnabled=false;
				return;
			}
			// Connecting runs under the shared dnx lock. On failure the error is reported only if
			// still disconnected, and the exception is always rethrown so TryReconnect counts the
			// failure.
			lock(dnx) {
				try {
					SetConnected(true);
					if(IsConnected()) {
						this.retryCount=0;
						OnReconnected();
					}
				}
				catch(Exception ex) {
					if(!IsConnected()) {
						OnErrorMessage(SshException.GetCode(ex),SshException.GetMessage(ex));
						OnReconnectAttempt(SshException.GetCode(ex),SshException.GetMessage(ex),
							this.retryCount+1,remaining);
					}
					throw new SshException(ex);
				}
			}
		}
		/// <summary>
		/// Throttles and counts reconnect attempts. It returns early while an attempt is running,
		/// when the retry limit is used up, or before nextRetryTime.
		/// </summary>
		protected internal void TryReconnect() {
			if(reconnecting) {
				return;
			}
			if(this.GetMaxRetryCount()<=0||this.retryCount<this.GetMaxRetryCount()) {
				if(BufferCopy.UnixTimeMillis()<nextRetryTime) {
					return;
				}
				try {
					reconnecting=true;
					this.Reconnect();
					this.retryCount=0;
				}
				catch(Exception ex) {
					// Every failed attempt counts. Error code 301 stops reconnection at once and
					// resets the count.
					this.retryCount++;
					if(ex is SshException) {
						if(((SshException)ex).GetErrorCode()==301) {
							reconnectEnabled=false;
							this.retryCount=0;
						}
					}
				}
				finally {
					// Runs after both success and failure. For example, with maxRetryCount 3 the
					// third failure sets retryCount to 3, which disables reconnect and reports
					// error 1037 if still disconnected. The next attempt is then pushed
					// retryInterval seconds ahead, for example 5000 ms with the default of 5.
					if(reconnectEnabled&&this.GetMaxRetryCount()>0&&
							this.retryCount>=this.GetMaxRetryCount()) {
						reconnectEnabled=false;
						if(!IsConnected()) {
							OnErrorMessage(1037,
								"Reconnection attempts stopped. "+
								"MaxRetryCount reached.");
						}
					}
					nextRetryTime=BufferCopy.UnixTimeMillis()+retryInterval*1000;
					reconnecting=false;
				}
			}
		}
		/// <summary>
		/// Any exception from the base timeout handling is held back. When reconnection applies,
		/// the exception is reported as an error rather than thrown and held data is cleared before
		/// the attempt. Otherwise the exception is rethrown, wrapped.
		/// </summary>
		internal override void OnIdleTimeout(int elapsed) {
			Exception error=(null);
			try {
				base.OnIdleTimeout(elapsed);
			}
			catch(Exception ex) {
				error=ex;
			}
			if(!reconnecting&&reconnectEnabled&&this.GetAutoReconnect()>0) {
				if(error!=(null)) {
					OnErrorMessage(SshException.GetCode(error),SshException.GetMessage(error));
					ClearHeld();
				}
				lock(dnx) {
					this.TryReconnect();
				}
				return;
			}
			if(error!=(null)) {
				throw new SshException(error);
			}
		}
		/// <summary>
		/// Each recognised option returns its current value as a string when queried, or stores the
		/// new value and returns "". Unrecognised names go to the base class.
		/// </summary>
		protected internal override string ReadOption(IConnectionOptions option) {
			if(option.Matches("UseNone")) {
				if(option.IsQuery()) {
					return string.Concat((object)useNone);
				}
				useNone=option.GetBool();
			}
			else if(option.Matches("AcceptAnyServerCert")||
				option.Matches("SSHAcceptAnyServerHostKey")) {
				if(option.IsQuery()) {
					return string.Concat((object)IsAcceptAnyServerCert());
				}
				SetAcceptAnyServerCert(option.GetBool());
			}
			else if(option.Matches("SSHAcceptServerHostKeyFingerPrint")) {
				if(option.IsQuery()) {
					return acceptedFingerprints;
				}
				acceptedFingerprints=option.GetValue();
			}
			else if(option.Matches("SSHAcceptServerCAKey")) {
				if(option.IsQuery()) {
					return GetKeepAliveInterval();
				}
				// SetCaKey also reorders the host key algorithm list, so this option affects what
				// the next key exchange offers.
				this.SetCaKey(option.GetValue());
			}
			else if(option.Matches("DoNotRepeatAuthMethods")) {
				if(option.IsQuery()) {
					return string.Concat((object)doNotRepeatAuthMethods);
				}
				doNotRepeatAuthMethods=option.GetBool();
			}
			else if(option.Matches("ClientSSHVersion")||
				option.Matches("ClientSSHVersionString")) {
				if(option.IsQuery()) {
					return this.GetSshVersion();
				}
				SetSshVersion(option.GetValue());
			}
			else if(option.Matches("KerberosRealm")) {
				if(option.IsQuery()) {
					return kerberosRealm;
				}
				kerberosRealm=option.GetValue();
			}
			else if(option.Matches("KerberosDelegation")) {
				if(option.IsQuery()) {
					return string.Concat((object)kerberosDelegation);
				}
				kerberosDelegation=option.GetBool();
			}
			else if(option.Matches("GSSAPIMechanisms")) {
				if(option.IsQuery()) {
					return string.Concat((object)GetGssapiMechanism());
				}
				this.SetGssapiMechanism(option.GetInt());
			}
			else if(option.Matches("KerberosCacheCredentials")) {
				if(option.IsQuery()) {
					return string.Concat(
						(object)KerberosAuthenticator.GetCredentialCaching());
				}
				KerberosAuthenticator.SetCredentialCaching(option.GetBool());
			}
			else if(option.Matches("KerberosCacheExpiration")) {
				if(option.IsQuery()) {
					return string.Concat(
						(object)KerberosAuthenticator.GetCredentialExpiration());
				}
				KerberosAuthenticator.SetCredentialExpiration(option.GetInt());
			}
			else if(option.Matches("KerberosReleaseCachedCredentials")) {
				// Clears the Kerberos cache whether or not the option is a query.
				KerberosAuthenticator.ClearCachedCredentials();
			}
			else if(option.Matches("PreferredDHGroupBits")) {
				if(option.IsQuery()) {
					return string.Concat((object)DhPreferredGroupSize);
				}
				// The value is normalised before storage, so a query may return a number other
				// than the one that was set.
				DhPreferredGroupSize=AlgorithmNames.NormalizeDhKeySize(option.GetInt());
			}
			else if(option.Matches("AllowRejectedSignature")) {
				if(option.IsQuery()) {
					return string.Concat((object)allowRejectedSignature);
				}
				allowRejectedSignature=option.GetBool();
			}
			else if(option.Matches("UpdateTerminalSize")&&!option.IsQuery()) {
				string[] parts=ByteUtil.SplitList(option.GetValue(),",");
				if(parts.Length==4) {
					SendWindowChange(GetChannelById(parts[0]),(int)ByteUtil.z(parts[1]),
						(int)ByteUtil.z(parts[2]),CompareIgnoreCase(parts[3],"true")==0);
				}
			}
			else if(option.Matches("SignedSSHCert")) {
				if(option.IsQuery()) {
					// A null certificate reads back as "" rather than null.
					return signedCert??"";
				}
				signedCert=option.GetValue();
			}
			else if(option.Matches("SSHPubKeyAuthSigAlgorithms")) {
				if(option.IsQuery()) {
					return this.pubKeyAuthSigAlgorithms??"";
				}
				this.pubKeyAuthSigAlgorithms=option.GetValue();
			}
			else if(option.Matches("PasswordPrompt")) {
				if(option.IsQuery()) {
					return passwordPrompt;
				}
				passwordPrompt=option.GetValue();
			}
			else if(option.Matches("AutoReconnect")) {
				if(option.IsQuery()) {
					return string.Concat(
						(object)autoReconnect);
				}
				autoReconnect=option.GetInt();
			}
			else if(option.Matches("MaxRetryCount")) {
				if(option.IsQuery()) {
					return string.Concat(
						(object)maxRetryCount);
				}
				maxRetryCount=option.GetInt();
			}
			else if(option.Matches("RetryInterval")) {
				if(option.IsQuery()) {
					return string.Concat(
						(object)retryInterval);
				}
				retryInterval=option.GetInt();
			}
			else if(option.Matches("SSHFingerprintHashAlgorithm")) {
				if(option.IsQuery()) {
					return GetCompressionAlgorithms();
				}
				this.SetFingerprintHashAlgorithm(option.GetValue());
			}
			else
				return base.ReadOption(option);
			return "";
		}
		/// <summary>
		/// Connect and disconnect both run under the shared dnx lock. Connecting twice throws error
		/// 104. A failed connect closes the socket; an SshException is rewrapped as it is, and any
		/// other exception becomes error 1036.
		/// </summary>
		public void SetConnected(bool connect) {
			string message;
			lock(dnx) {
				if(connect) {
					if(IsConnected()) {
						message=
							"Already connected. If you want to reconnect, "+
							"close the current connection first.";
						throw new SshException(104,message);
					}
					try {
						ResetConnectionState();
						reconnectEnabled=true;
					}
					catch(Exception ex) {
						SetSocketConnected(false);
						if(ex is SshException) {
							throw new SshException(ex);
						}
						message="SSH connection failed: "+SshException.GetMessage(ex);
						throw new SshException(ex,1036,message);
					}
				}
				else {
					// Disconnecting clears reconnectEnabled first, so later idle timeouts do not
					// reconnect. It then drops all channels before closing the socket.
					if(IsConnected()) {
						reconnectEnabled=false;
						Channels.Clear();
						SetSocketConnected(false);
					}
				}
			}
		}
		/// <summary>
		/// Forgets the previous server host key, so the next key exchange does first-time
		/// verification. Line mode and the socket are set before the base reset, user
		/// authentication follows the base reset, and the idle timer starts only after
		/// AuthenticateUser returns.
		/// </summary>
		protected internal override void ResetConnectionState() {
			ClearHeld();
			serverHostKey=(null);
			SetEndOfLine(SshConstants.dnr);
			((SshConnectionBase)this).SetLineMode(true);
			((SshConnectionBase)this).SetSocketConnected(true,true);
			base.ResetConnectionState();
			AuthenticateUser("ssh-connection");
			StartIdleTimer();
		}
		public void Disconnect() {
			SetConnected(false);
		}
		/// <summary>
		/// The channel's local id is returned as a decimal string, the same form the event sink
		/// callbacks receive.
		/// </summary>
		public string OpenTunnelChannel(string remoteHost,int remotePort,string originAddress,int originPort) {
			SshSessionChannel channel=OpenChannel(remoteHost,remotePort,originAddress,originPort);
			string channelId=string.Concat((object)channel.GetLocalId());
			return channelId;
		}
		protected internal override void OnInitialize() {
			SetRemotePort(22);
		}
		protected internal override string NegotiateAlgorithm(string[] local,string[] remote) {
			string result=SshTransportBase.FindCommonAlgorithm(local,remote);
			return result;
		}
		/// <summary>
		/// Only stores the client's exchange value; ReadRemoteAlgorithms and the group reply
		/// handlers write it into packets.
		/// </summary>
		public override void SendDhInit(BigNumber value) {
			DhE=value;
		}
		public override void ProcessDhReply(BigNumber value) {
			DhF=value;
		}
		/// <summary>
		/// For ECDH, DhF holds the server's encoded point. It is split into X and Y coordinates of
		/// (length-1)/2 bytes each, so a 65-byte array gives 32-byte coordinates. The peer key
		/// takes the curve parameter from the local key. Otherwise the shared secret is F raised to
		/// the private exponent, modulo the prime.
		/// </summary>
		public override void PrepareKeyExchange() {
			if(AlgorithmNames.IsEcdhKeyExchangeName(KeyExchangeAlgorithm)) {
				byte[] secret=null;
				EcdsaKey peerKey=new EcdsaKey();
				int coordinateLength=(DhF.ToByteArray().Length-1)/2;
				byte[] pointX=new byte[coordinateLength];
				byte[] pointY=new byte[coordinateLength];
				CurveHelper.O(DhF.ToByteArray(),ref pointX,ref pointY);
				peerKey.B=pointX;
				peerKey.J=pointY;
				peerKey.U=base.EcdsaKey.U;
				try {
					secret=CurveHelper.q(base.EcdsaKey.u,peerKey,false);
				}
				catch(Exception) { }
				DhSharedSecret=new BigNumber(1,secret);
			}
			else {
				DhSharedSecret=DhF.ModPow(DhPrivateExponent,DhPrime);
			}
		}
		public override void SendVersion(string version) {
			LocalIdentification=version;
		}
		public override void ReceiveVersion(string version) {
			RemoteIdentification=version;
		}
		public override string GetPeerName() {
			string result=RemoteIdentification;
			return result;
		}
		/// <summary>
		/// Stores the client's key-exchange-init payload for the exchange hash instead of sending
		/// it.
		/// </summary>
		public override void SendRaw(byte[] data) {
			ClientKexInit=data;
		}
		public override void StoreRemoteKexInit(byte[] data) {
			ServerKexInit=data;
		}
		/// <summary>
		/// After the base reads the server's algorithm lists, sends the first client key-exchange
		/// message for the chosen family: a group request, an ECDH public point, or message 30
		/// carrying E for a fixed group.
		/// </summary>
		protected internal override void ReadRemoteAlgorithms(SshPacket packet) {
			base.ReadRemoteAlgorithms(packet);
			if(AlgorithmNames.IsGroupExchangeName(KeyExchangeAlgorithm)) {
				SendDhGroupInit();
			}
			else if(AlgorithmNames.IsEcdhKeyExchangeName(KeyExchangeAlgorithm)) {
				SendEcdhInit();
			}
			else {
				InitializeDhGroup();
				Log("Sending Diffie-Hellman key exchange initialization "+
					"request.");
				packet=SshTransportBase.CreatePacket(30);
				packet.WriteBinaryString(GetDhE().ToByteArray());
				SendPacketEx(packet,true);
			}
		}
		/// <summary>
		/// Sends three values in order: minimum 1024, the preferred size from DhPreferredGroupSize,
		/// and maximum 8192.
		/// </summary>
		protected internal void SendDhGroupInit() {
			Log(
				"Sending Diffie-Hellman Group key exchange "+
				"initialization request.");
			SshPacket packet=SshTransportBase.CreatePacket(34);
			packet.WriteUInt32(1024);
			packet.WriteUInt32(DhPreferredGroupSize);
			packet.WriteUInt32(8192);
			SendPacketEx(packet,true);
		}
		/// <summary>
		/// Selects a curve index and exchange hash by exact algorithm name; a name that matches
		/// none of the three leaves both unset. A crypto failure becomes error 1038.
		/// </summary>
		protected internal void SendEcdhInit() {
			Log("Sending ECDH key exchange initialization request.");
			try {
				SshPacket packet=SshTransportBase.CreatePacket(30);
				CurveHelper curve=(CurveHelper)CryptoUtil.CreateKeyPairGenerator("ecdh");
				if(KeyExchangeAlgorithm.Equals("ecdh-sha2-nistp256")) {
					curve.H(0);
					ExchangeHashAlgorithm=CryptoUtil.CreateHash("SHA256");
				}
				else if(KeyExchangeAlgorithm.Equals("ecdh-sha2-nistp384")) {
					curve.H(1);
					ExchangeHashAlgorithm=CryptoUtil.CreateHash("SHA384");
				}
				else if(KeyExchangeAlgorithm.Equals("ecdh-sha2-nistp521")) {
					curve.H(2);
					ExchangeHashAlgorithm=CryptoUtil.CreateHash("SHA512");
				}
				base.EcdsaKey=curve.xM(true);
				DhE=new BigNumber(base.EcdsaKey.K(false));
				packet.WriteBinaryString(DhE.ToByteArray());
				SendPacketEx(packet,true);
			}
			catch(System.Security.Cryptography.CryptographicException ex) {
				throw new SshException(1038,SshException.GetMessage(ex));
			}
		}
		/// <summary>
		/// Reads the server's prime and generator, chooses SHA256 only for the SHA256
		/// group-exchange name and SHA1 otherwise, and sends DhE in message 32 after
		/// SetDhPrivateKey. The private key has primeBits/8 random bytes, so a 2048-bit prime gives
		/// 256 bytes.
		/// </summary>
		protected internal void HandleDhGroupReply(SshPacket packet) {
			DhPrime=new BigNumber(1,packet.ReadBinaryString());
			DhGenerator=new BigNumber(1,packet.ReadBinaryString());
			int primeBits=DhPrime.GetBitLength();
			try {
				if(KeyExchangeAlgorithm.Equals(AlgorithmNames.KexGroupExchangeSha256)) {
					ExchangeHashAlgorithm=CryptoUtil.CreateHash("SHA256");
				}
				else {
					ExchangeHashAlgorithm=CryptoUtil.CreateHash("SHA1");
				}
			}
			catch(System.Security.Cryptography.CryptographicException ex) {
				string message="Cannot set diffie-hellman group: "+
					SshException.GetMessage(ex);
				throw new SshException(1034,message);
			}
			SetDhPrivateKey(new BigNumber(CryptoUtil.RandomBytes(primeBits/8)));
			Log("Sending Diffie-Hellman group exchange init message. "+
				"Server selected safe prime with order of "+
				primeBits+" bits.");
			packet=SshTransportBase.CreatePacket(32);
			packet.WriteBinaryString(DhE.ToByteArray());
			SendPacketEx(packet,true);
		}
		/// <summary>
		/// Checks the server's key-exchange reply, then derives keys. The host key blob is
		/// interpreted as an RSA certificate, an X.509 key or a plain key, depending on the
		/// negotiated host key algorithm. Only RSA certificates set certValid and a CA blob.
		/// </summary>
		protected internal void VerifyDhReply(SshPacket packet) {
			Log("Verifying server's Diffie-Hellman key exchange response.");
			byte[] hostKeyBlob=packet.ReadBinaryString();
			SetServerHostKeyBlob(hostKeyBlob);
			byte[] caKeyBlob=SshConstants.k;
			bool certValid=false;
			string certSubject="";
			string certIssuer="";
			HostKey hostKey=null;
			if(ByteUtil.EqualsIgnoreCase(ServerHostKeyAlgorithm,"ssh-rsa-cert-v01@openssh.com")) {
				System.Collections.Hashtable certInfo=ParseSignedHostKey(hostKeyBlob);
				hostKey=new HostKey(10,(byte[])CollectionUtil.Get(certInfo,"HostKey"),"","");
				caKeyBlob=(byte[])CollectionUtil.Get(certInfo,"CAKey");
				certValid=ByteUtil.EqualsIgnoreCase("true",(string)CollectionUtil.Get(certInfo,"Result"));
			}
			else if(SshTransportBase.IsX509Algorithm(ServerHostKeyAlgorithm)) {
				hostKey=new HostKey(hostKeyBlob);
				certSubject=hostKey.z();
				certIssuer=hostKey.rr();
			}
			else {
				hostKey=new HostKey(10,hostKeyBlob,"","");
			}
			// On the first exchange, acceptance starts at acceptAnyServerCert. A known key
			// replaces it with key equality, a fingerprint match can only turn it true, and the CA
			// test is tried only while it is still false.
			if(serverHostKey==(null)) {
				serverHostKey=hostKey;
				bool[] acceptedHolder=new bool[1];
				acceptedHolder[0]=acceptAnyServerCert;
				bool[] accepted=acceptedHolder;
				if(knownHostKey!=(null)) {
					PublicKeyMaterial knownKey=knownHostKey.GetPublicKey();
					PublicKeyMaterial receivedKey=serverHostKey.GetPublicKey();
					if(knownKey!=null&&receivedKey!=null) {
						accepted[0]=knownKey.Equals(receivedKey);
					}
				}
				string fingerprint=serverHostKey.f(GetCompressionAlgorithms());
				if(acceptedFingerprints!=(null)&&acceptedFingerprints.Length>0) {
					string[] fingerprints=ByteUtil.Split(acceptedFingerprints,",",true,false);
					for(int i=0;fingerprints!=null&&
							i<fingerprints.Length;i++) {
						accepted[0]|=ByteUtil.EqualsIgnoreCase(fingerprint,fingerprints[i]);
					}
				}
				if(!accepted[0]) {
					// The CA path needs a certificate that passed ParseSignedHostKey's checks, a
					// non-empty CA blob from that certificate, and a configured caKey whose
					// decoded blob is byte-for-byte equal to it.
					if(certValid&&caKeyBlob.Length>0&&!ByteUtil.IsNullOrEmpty(caKey)) {
						if(ByteUtil.BytesEqual(caKeyBlob,ParsePublicKey(caKey,null))) {
							accepted[0]=true;
						}
					}
				}
				// The listener sees the decision so far and can change it; without a listener the
				// computed value stands. A final false throws error 1030.
				NotifyHostKeyVerify(hostKeyBlob,fingerprint,ServerHostKeyAlgorithm,certSubject,certIssuer,"",accepted);
				if(!accepted[0]) {
					throw new SshException(
						1030,"Server's host key has been rejected by user.");
				}
			}
			else {
				// On renegotiation the stored key is kept, and the new key must have an equal
				// public key or error 1030 is thrown.
				Log("Verifying that server's host key matches original.");
				PublicKeyMaterial currentKey=hostKey.GetPublicKey();
				PublicKeyMaterial originalKey=serverHostKey.GetPublicKey();
				bool matches=false;
				if(currentKey!=null&&originalKey!=null) {
					matches=currentKey.Equals(originalKey);
				}
				if(!matches) {
					throw new SshException(
						1030,
						"Server's host key was different during "+
						"key renegotiation.");
				}
				Log("Verified server's host key matched original.");
			}
			// The server's value F must be stored before the exchange hash is computed. The
			// signature is then checked against that hash with plain "ssh-rsa" for RSA
			// certificates, and a failed check is error 1031.
			ProcessDhReply(new BigNumber(1,packet.ReadBinaryString()));
			byte[] signature=packet.ReadBinaryString();
			ComputeExchangeHash();
			string signatureAlgorithm=
				ServerHostKeyAlgorithm.Equals("ssh-rsa-cert-v01@openssh.com")?
				"ssh-rsa":ServerHostKeyAlgorithm;
			if(!VerifySignature(serverHostKey,signatureAlgorithm,signature,GetExchangeHash())) {
				throw new SshException(1031,"Cannot verify server host key.");
			}
			Log("Diffie-Hellman key exchange complete. "+
				"Calculating key sets.");
			DeriveKeys();
			// When SendLocalKeysAfterRemoteKeys is set, sending the new-keys message is left to
			// other code.
			if(!SendLocalKeysAfterRemoteKeys) {
				OnNewKeysSent();
			}
		}
		/// <summary>
		/// The new-keys message is sent before the outgoing keys are installed, so that message
		/// itself uses the keys already in place.
		/// </summary>
		protected internal override void OnNewKeysSent() {
			Log("Sending new key packet to server. "+
				"Setting client keys.");
			SendPacketEx(SshTransportBase.CreatePacket(21),true);
			InitOutgoingKeys(ClientEncryption,IvClientToServer,base.EncKeyClientToServer,ClientMac,MacKeyClientToServer,ClientCompression);
		}
		protected internal override void OnNewKeysReceived() {
			Log("Received new key packet from server. "+
				"Setting server keys.");
			InitIncomingKeys(ServerEncryption,IvServerToClient,EncKeyServerToClient,ServerMac,MacKeyServerToClient,ServerCompression);
		}
		/// <summary>
		/// Walks the preference list in order and returns the first entry that fits the local key
		/// type. For example, "ssh-ed25519,ssh-rsa" with key type 1 returns "ssh-rsa" on the second
		/// entry. An empty list accepts any listed type. In that case type 4 yields "ssh-ed448",
		/// because that test comes before ed25519. X.509 names are chosen only when listed
		/// explicitly.
		/// </summary>
		private string SelectSigningAlgorithm() {
			string separator=",";
			string list=separator;
			if(this.pubKeyAuthSigAlgorithms!=(null)) {
				list=this.pubKeyAuthSigAlgorithms+list;
			}
			string[] algorithms=ByteUtil.Split(list,",",true,true);
			for(int i=0;i<algorithms.Length;i++) {
				string algorithm=algorithms[i].Trim();
				if((ByteUtil.IsNullOrEmpty(this.pubKeyAuthSigAlgorithms)||
						ByteUtil.EqualsIgnoreCase(algorithm,"ssh-rsa"))&&this.GetHostKeyType()==1) {
					return "ssh-rsa";
				}
				if((ByteUtil.IsNullOrEmpty(this.pubKeyAuthSigAlgorithms)||
						ByteUtil.EqualsIgnoreCase(algorithm,"ssh-dss"))&&this.GetHostKeyType()==2) {
					return "ssh-dss";
				}
				if((ByteUtil.IsNullOrEmpty(this.pubKeyAuthSigAlgorithms)||
						ByteUtil.EqualsIgnoreCase(algorithm,"ecdsa-sha2-nistp256")||
						ByteUtil.EqualsIgnoreCase(algorithm,"ecdsa-sha2-nistp384")||
						ByteUtil.EqualsIgnoreCase(algorithm,"ecdsa-sha2-nistp521"))&&this.GetHostKeyType()==3) {
					// For ECDSA keys, the returned name is the type string at the start of the
					// local key blob, which names the key's own curve.
					byte[] keyBlob=GetHostKeyBlob();
					SshPacket keyPacket=new SshPacket(keyBlob);
					return keyPacket.ReadString();
				}
				if((ByteUtil.IsNullOrEmpty(this.pubKeyAuthSigAlgorithms)||
						ByteUtil.EqualsIgnoreCase(algorithm,"ssh-ed448"))&&this.GetHostKeyType()==4) {
					return "ssh-ed448";
				}
				if((ByteUtil.IsNullOrEmpty(this.pubKeyAuthSigAlgorithms)||
						ByteUtil.EqualsIgnoreCase(algorithm,"ssh-ed25519"))&&this.GetHostKeyType()==4) {
					return "ssh-ed25519";
				}
				if(ByteUtil.EqualsIgnoreCase(algorithm,"x509v3-sign-rsa")&&this.GetHostKeyType()==1&&
						!GetCertificate().re()) {
					return "x509v3-sign-rsa";
				}
				if(ByteUtil.EqualsIgnoreCase(algorithm,"x509v3-sign-dss")&&this.GetHostKeyType()==2&&
						!GetCertificate().re()) {
					return "x509v3-sign-dss";
				}
			}
			// Both failures use error 1032; the message says whether a preference list was
			// configured.
			if(ByteUtil.IsNullOrEmpty(this.pubKeyAuthSigAlgorithms)) {
				string message="Can not find a valid client signing algorithm.";
				throw new SshException(1032,message);
			}
			else {
				string message="The client signing algorithm is not available: "+
					this.pubKeyAuthSigAlgorithms;
				throw new SshException(1032,message);
			}
		}
		/// <summary>
		/// Requests the user-authentication service, then asks for the method list. Success to that
		/// first request (type 52) skips the loop entirely; otherwise the reply's list seeds the
		/// loop.
		/// </summary>
		protected internal void AuthenticateUser(string serviceName) {
			this.RequestService("ssh-userauth");
			Log(
				"Authenticating user for service "+
				"\""+serviceName+"\".");
			SshPacket request=SshTransportBase.CreatePacket(50);
			request.WriteString(userName,"UTF-8");
			request.WriteString(serviceName,"US-ASCII");
			if(useNone) {
				request.WriteString("none","US-ASCII");
			}
			else {
				request.WriteString("");
				request.WriteBoolean(false);
			}
			Log("Requesting user's authentication mechanism list from "+
				"SSH host.");
			SshPacket reply=this.SendAndAwaitReply(request,new byte[]{52,51});
			string methods="";
			if(SshTransportBase.GetMessageType(reply)!=52) {
				methods=reply.ReadString();
			}
			// Per-method flags: index 2 is password, 3 public key, 4 keyboard-interactive and 5
			// gssapi-with-mic. They are set only when doNotRepeatAuthMethods is true.
			bool[] attempted=new bool[7];
			attempted[0]=true;
			string[] methodList;
			string methodName="Anonymous";
			string[] prompt;
			byte[] publicKey=SshConstants.k;
			string keyAlgorithm="";
			string[] certAlgorithm;
			SshPacket signedData;
			KerberosAuthenticator kerberos;
			string[] mechanisms;
			int i;
			SshDataBuffer oidBuffer;
			bool isKerberos;
			string realm;
			bool hasPassword;
			string servicePrincipal;
			SshPacket micData;
			byte[] serverToken,clientToken;
			bool continueNeeded;
			byte[] mic;
			string[] newPassword;
			string name,instruction;
			int promptCount;
			string[] response;
			string promptText;
			bool echo;
			string message;
			bool partialSuccess;
			// Each pass tries the first eligible method in a fixed order: custom (stage 6), public
			// key, gssapi-with-mic (stage 5), password, then keyboard-interactive. When nothing is
			// eligible, error 1032 is thrown with the server's list.
			while(SshTransportBase.GetMessageType(reply)!=52) {
				methodList=ByteUtil.SplitList(methods,",");
				methodName="Anonymous";
				request=SshTransportBase.CreatePacket(50);
				request.WriteString(userName,"UTF-8");
				request.WriteString(serviceName,"US-ASCII");
				if(this.GetAuthStage()==6) {
					Log(
						"Attempting custom authentication.");
					// Custom mode shows the whole reply as text to the listener and sends back the
					// listener's text. It repeats until the server answers with success or
					// failure.
					do {
						prompt=new string[1];
						prompt[0]=
							this.BytesToString(reply.ToArray());
						NotifyAuthMethods(prompt);
						request=new SshPacket();
						request.WriteUInt32(0);
						request.WriteByte(0);
						request.WriteBytes(this.StringToBytes(prompt[0]));
						reply=this.SendAndAwaitReply(request,SshConstants.k);
					} while(SshTransportBase.GetMessageType(reply)!=52&&
							SshTransportBase.GetMessageType(reply)!=51);
				}
				else if(ByteUtil.ContainsIgnoreCase(methodList,"publickey")&&
						this.GetHostKeyType()!=0&&!attempted[3]) {
					methodName="Public key";
					Log("Attempting public key authentication.");
					publicKey=SshConstants.k;
					keyAlgorithm="";
					// A certificate that fails to parse is logged, and the request still goes out
					// with the empty blob it produced.
					if(!ByteUtil.IsNullOrEmpty(signedCert)) {
						certAlgorithm=new string[1];
						publicKey=ParsePublicKey(signedCert,certAlgorithm);
						keyAlgorithm=certAlgorithm[0];
						if(publicKey.Length==0) {
							Log(
								"Failed to parse 'SignedSSHCert': \""+
								signedCert+"\".");
						}
					}
					else {
						keyAlgorithm=SelectSigningAlgorithm();
						publicKey=base.GetHostKeyForAlgorithm(keyAlgorithm);
					}
					request.WriteString("publickey","US-ASCII");
					// The first request has no signature and only asks whether the key is
					// acceptable. Only a type 60 reply leads to the signed request.
					request.WriteBoolean(false);
					request.WriteString(keyAlgorithm);
					request.WriteBinaryString(publicKey);
					reply=this.SendAndAwaitReply(request,new byte[]{60,51,52});
					if(SshTransportBase.GetMessageType(reply)==60) {
						request=SshTransportBase.CreatePacket(50);
						request.WriteString(userName,"UTF-8");
						request.WriteString(serviceName,"US-ASCII");
						request.WriteString("publickey","US-ASCII");
						request.WriteBoolean(true);
						request.WriteString(keyAlgorithm);
						request.WriteBinaryString(publicKey);
						// The signature covers the session id followed by the request bytes from
						// position 5 onward.
						signedData=new SshPacket();
						signedData.WriteBinaryString(GetSessionId());
						signedData.WriteBytes(request.GetBytesFrom(5));
						SignData(request,signedData.ToArray(),
							keyAlgorithm);
						reply=this.SendAndAwaitReply(request,new byte[]{52,51});
						if(SshTransportBase.GetMessageType(reply)==51&&allowRejectedSignature) {
							reply=SshTransportBase.CreatePacket(52);
						}
					}
					if(doNotRepeatAuthMethods) {
						attempted[3]=true;
					}
				}
				else if(SshConstants.L&&ByteUtil.ContainsIgnoreCase(methodList,"gssapi-with-mic")&&
						this.GetAuthStage()==5&&!attempted[5]) {
					methodName="GSS-API with MIC";
					Log(
						"Attempting GSS-API with MIC authentication.");
					request.WriteString("gssapi-with-mic","US-ASCII");
					kerberos=new KerberosAuthenticator();
					try {
						mechanisms=AlgorithmNames.GetGssMechanisms(GetGssapiMechanism());
						// Sends the mechanism OIDs for the configured setting. A type 60 reply
						// names the mechanism the server chose, which decides whether Kerberos
						// rules apply.
						request.WriteUInt32(mechanisms.Length);
						for(i=0;i<mechanisms.Length;i++) {
							oidBuffer=new SshDataBuffer();
							oidBuffer.qM(mechanisms[i]);
							request.WriteBinaryString(oidBuffer.pA());
						}
						reply=this.SendAndAwaitReply(request,new byte[]{60,51});
						if(SshTransportBase.GetMessageType(reply)==60) {
							isKerberos=true;
							realm=kerberosRealm;
							kerberos.SetProtocol(
								AlgorithmNames.GetGssMechanismFromOid(reply.ReadBinaryString()));
							isKerberos=kerberos.IsKerberos();
							hasPassword=GetHostKeyAlgorithms()!=(null)&&GetHostKeyAlgorithms().Length>0;
							// The default realm is looked up only for Kerberos when no realm is
							// configured and either the remote host is empty or a password is
							// stored.
							if(isKerberos&&(realm==null||
										realm.Length==0)&&
										(GetRemoteHost()==null||
										GetRemoteHost().Length==0||
										hasPassword)) {
								Log(
									"Looking up default Kerberos Realm.");
								realm=kerberos.GetDefaultRealm((string)null);
							}
							if(realm!=null&&realm.Length>0) {
								Log(
									"Using Kerberos Realm "+
									"'"+realm+"'.");
							}
							// Explicit credentials are user@realm for Kerberos, or the bare user
							// name for other mechanisms, together with the stored password.
							if(hasPassword) {
								kerberos.SetCredentials(
									GetKeepAliveCountMax()+
									(isKerberos?"@"+realm:"")
								,null,GetHostKeyAlgorithms());
							}
							servicePrincipal=GetRemoteHost();
							if(isKerberos&&(servicePrincipal==null||
										servicePrincipal.Length==0)) {
								servicePrincipal="host/"+
									GetConnectionString()+"@"+realm;
							}
							if(isKerberos) {
								Log(
									"Acquiring client Kerberos "+
									"credentials with service principal "+
									"'"+servicePrincipal+"'.");
							}
							// The MIC input is the session id, byte 50, the user, the service and
							// the method name, in that order.
							micData=new SshPacket();
							micData.WriteBinaryString(GetSessionId());
							micData.WriteByte(50);
							micData.WriteString(userName,"UTF-8");
							micData.WriteString(serviceName,"US-ASCII");
							micData.WriteString("gssapi-with-mic");
							kerberos.AcquireCredentials(servicePrincipal,false);
							serverToken=(null);
							clientToken=(null);
							continueNeeded=true;
							// Token rounds continue while Authenticate asks for more, and each
							// round expects a type 61 reply. Any other reply ends the loop early.
							// A last non-empty client token is sent without waiting for a reply.
							while(continueNeeded) {
								Log("Calling InitializeSecurityContext."+
									(serverToken!=(null)?
									" Server Token has "+
									serverToken.Length+" bytes.":""));
								continueNeeded=kerberos.Authenticate(
									servicePrincipal,kerberosDelegation,false,serverToken,out clientToken);
								if(continueNeeded) {
									request=SshTransportBase.CreatePacket(61);
									request.WriteBinaryString(clientToken);
									reply=this.SendAndAwaitReply(request,new byte[]{61,51});
									if(SshTransportBase.GetMessageType(reply)!=61) {
										Log(
											"GSSAPI-WITH-MIC authentication "+
											"failed - invalid server "+
											"response");
										break;
									}
									serverToken=reply.ReadBinaryString();
								}
							}
							if(clientToken!=(null)&&clientToken.Length>0) {
								request=SshTransportBase.CreatePacket(61);
								request.WriteBinaryString(clientToken);
								SendPacket(request);
							}
							Log(
								"Authenticating with username "+
								"'"+kerberos.GetUserName()+"'.");
							Log("Signing GSSAPI MIC packet.");
							mic=kerberos.SignData(micData.ToArray());
							request=SshTransportBase.CreatePacket(66);
							request.WriteBinaryString(mic);
							reply=this.SendAndAwaitReply(request,new byte[]{52,51,64});
						}
					}
					finally {
						// The Kerberos context is closed even when a step throws.
						kerberos.Close();
					}
					if(doNotRepeatAuthMethods) {
						attempted[5]=true;
					}
				}
				else if(ByteUtil.ContainsIgnoreCase(methodList,"password")&&
						password!=(null)&&password.Length>0&&!attempted[2]) {
					methodName="Password";
					Log(
						"Attempting password authentication.");
					request.WriteString("password","US-ASCII");
					request.WriteBoolean(false);
					request.WriteString(password,"UTF-8");
					reply=this.SendAndAwaitReply(request,new byte[]{52,51,60});
					// A type 60 reply asks for a password change. The listener supplies the new
					// password, or "" if none, and the request carries both old and new. The
					// stored password is replaced unless the server answers with failure.
					if(SshTransportBase.GetMessageType(reply)==60) {
						Log("SSHHost has requested that the user "+
							"change their password.");
						newPassword=new string[1];
						newPassword[0]="";
						PromptUser("",
							"Please enter a new password.","New password: ",
							newPassword,true);
						if(newPassword[0]==(null)) {
							newPassword[0]="";
						}
						Log("Requesting new user password.");
						request=SshTransportBase.CreatePacket(50);
						request.WriteString(userName,"UTF-8");
						request.WriteString(serviceName,"US-ASCII");
						request.WriteString("password","US-ASCII");
						request.WriteBoolean(true);
						request.WriteString(password,"UTF-8");
						request.WriteString(newPassword[0],"UTF-8");
						reply=this.SendAndAwaitReply(
							request,new byte[]{52,51});
						if(SshTransportBase.GetMessageType(reply)!=51) {
							password=newPassword[0];
						}
					}
					if(doNotRepeatAuthMethods) {
						attempted[2]=true;
					}
				}
				else if(ByteUtil.ContainsIgnoreCase(methodList,"keyboard-interactive")&&
						!attempted[4]) {
					methodName="Keyboard-Interactive";
					Log(
						"Attempting keyboard-interactive "+
						"authentication.");
					request.WriteString("keyboard-interactive","US-ASCII");
					request.WriteString("");
					request.WriteString("");
					reply=this.SendAndAwaitReply(request,
						new byte[]{52,60,51});
					// The server may send several rounds. Each round reads the name and
					// instruction, skips the language field and answers every prompt in order. A
					// round with zero prompts still calls the listener once but sends only the
					// zero count.
					while(SshTransportBase.GetMessageType(reply)==60) {
						name=reply.ReadString();
						instruction=reply.ReadString();
						reply.ReadString();
						promptCount=reply.ReadUInt32();
						response=new string[1];
						response[0]="";
						request=SshTransportBase.CreatePacket(61);
						request.WriteUInt32(promptCount);
						if(promptCount==0) {
							PromptUser(name,instruction,
								"",response,false);
						}
						else {
							for(i=0;i<promptCount;i++) {
								promptText=reply.ReadString();
								echo=
									reply.ReadBoolean();
								// A prompt matching passwordPrompt is prefilled with the password.
								// The listener may still change it, a null answer becomes "", and
								// the buffer is cleared before the next prompt.
								if(WildcardMatcher.Matches(
										promptText.ToLower().Trim(),
										passwordPrompt.ToLower())) {
									response[0]=password;
								}
								PromptUser(name,instruction,promptText,response,
									echo);
								if(response[0]==(null)) {
									response[0]="";
								}
								request.WriteString(response[0]);
								response[0]="";
							}
						}
						reply=this.SendAndAwaitReply(request,
							new byte[]{52,60,51});
					}
					if(doNotRepeatAuthMethods) {
						attempted[4]=true;
					}
				}
				else {
					message=
						"Cannot authenticate with provided credentials. "+
						"The following authentication methods are available "+
						"for this user: "+methods+".";
					throw new SshException(1032,message);
				}
				// A failure reply refreshes the method list. Partial success continues the loop
				// with the new list; otherwise error 1032 names the failed method. Replies of
				// other types keep the old list and loop again.
				if(SshTransportBase.GetMessageType(reply)==51) {
					methods=reply.ReadString();
					partialSuccess=reply.ReadBoolean();
					if(!partialSuccess) {
						message=
							methodName+" authentication failed. The following "+
							"authentication methods are available for this "+
							"user: "+methods+".";
						throw new SshException(1032,message);
					}
				}
				Log(
					methodName+" "+
					"authentication succeeded.");
			}
			// Delayed zlib compression starts only after authentication succeeds.
			if(ServerCompression.Equals("zlib@openssh.com")) {
				InitializeDecompression();
			}
			Log(
				"Successfully authenticated user for service "+
				"\""+serviceName+"\".");
			ServiceAccepted=true;
		}
		/// <summary>
		/// Sends a window-change request without asking for a reply. When inPixels is true, the
		/// sizes go in the pixel fields and the character fields are 0. An 80x24 character size
		/// sends 80,24,0,0.
		/// </summary>
		protected internal void SendWindowChange(SshSessionChannel channel,int width,int height,bool inPixels) {
			int channelId=channel.GetLocalId();
			Log(
				"Attempting to update terminal size "+
				"for channel ["+channelId+"].");
			SshPacket packet=SshTransportBase.CreatePacket(98);
			packet.WriteUInt32(channel.GetRemoteId());
			packet.WriteString("window-change");
			packet.WriteBoolean(false);
			packet.WriteUInt32(inPixels?0:width);
			packet.WriteUInt32(inPixels?0:height);
			packet.WriteUInt32(inPixels?width:0);
			packet.WriteUInt32(inPixels?height:0);
			SendPacket(packet);
			Log(
				"Successfully update terminal size for "+
				"channel ["+channelId+"].");
		}
		/// <summary>
		/// Until KeyExchangeState reaches 4, every packet goes to the key-exchange handler. After
		/// that, banners are logged, type 64 is reported as error 1032 with a "(a.b) text" message,
		/// and everything else goes to the base.
		/// </summary>
		protected internal override bool ProcessMessage(SshPacket packet) {
			string message;
			if(KeyExchangeState!=4) {
				return ProcessKeyExchangeMessage(packet);
			}
			switch(SshTransportBase.GetMessageType(packet)) {
				case 53:
					Log(
						"Userauth banner: "+
						packet.ReadString("UTF-8"));
					break;
				case 64:
					message="("+
						packet.ReadUInt32()+
						"."+
						packet.ReadUInt32()+") "+
						packet.ReadString("UTF-8");
					OnErrorMessage(1032,message);
					break;
				default:
					return base.ProcessMessage(packet);
			}
			return true;
		}
		/// <summary>
		/// Expects exactly three space-separated parts, such as "ssh-rsa &lt;base64&gt; comment".
		/// It returns the decoded middle part and writes the first part to algorithm[0] when an
		/// array is given. Empty input, any other part count or a decode error gives
		/// SshConstants.k.
		/// </summary>
		protected internal byte[] ParsePublicKey(string keyText,string[] algorithm) {
			string[] parts;
			try {
				if(ByteUtil.IsNullOrEmpty(keyText)) {
					return SshConstants.k;
				}
				parts=ByteUtil.Split(keyText," ",true,false);
				if(parts.Length!=3) {
					return SshConstants.k;
				}
				if(algorithm!=null&&algorithm.Length>0) {
					algorithm[0]=parts[0];
				}
				return ByteUtil.FromBase64(parts[1]);
			}
			catch(Exception) { }
			return SshConstants.k;
		}
		/// <summary>
		/// Adds the given number of seconds to the Unix epoch and formats the result as "yyyy-MM-dd
		/// HH:mm:ss".
		/// </summary>
		private string FormatUnixTime(long seconds) {
			TimeStamp time=new TimeStamp("19700101000000+00:00").A((int)seconds);
			string text=time.X("yyyy-MM-dd HH:mm:ss");
			return text;
		}
		/// <summary>
		/// Reads the principals buffer as a sequence of strings and compares each
		/// case-insensitively with host. A null host returns false without reading.
		/// </summary>
		private bool PrincipalsContain(byte[] principals,string host) {
			SshPacket names=new SshPacket(principals);
			while(host!=null&&names.GetRemaining()>0) {
				if(string.Equals(names.ReadString(),host,StringComparison.OrdinalIgnoreCase)) {
					return true;
				}
			}
			return false;
		}
		/// <summary>
		/// Reads an RSA host certificate field by field, then checks its validity window,
		/// certificate kind 2, principals (only when some are listed) and the CA signature, in that
		/// order. The first failed check sets Result to "False". After a complete read, HostKey
		/// becomes a plain ssh-rsa blob and CAKey becomes the signature key, even when a check
		/// failed. A read error keeps the defaults and sets "False".
		/// </summary>
		protected internal System.Collections.Hashtable ParseSignedHostKey(byte[] certBlob) {
			System.Collections.Hashtable result=
				new System.Collections.Hashtable();
			CollectionUtil.Put(result,"HostKey",certBlob);
			CollectionUtil.Put(result,"CAKey",SshConstants.k);
			CollectionUtil.Put(result,"Result","True");
			try {
				SshPacket reader=new SshPacket(certBlob);
				string certType=reader.ReadString();
				byte[] nonce=reader.ReadBinaryString();
				byte[] exponent=reader.ReadBinaryString();
				byte[] modulus=reader.ReadBinaryString();
				byte[] serial=reader.ReadBytes(8);
				int certKind=reader.ReadUInt32();
				string keyId=reader.ReadString();
				byte[] principals=reader.ReadBinaryString();
				long validAfter=reader.ReadUInt64();
				long validBefore=reader.ReadUInt64();
				byte[] criticalOptions=reader.ReadBinaryString();
				byte[] extensions=reader.ReadBinaryString();
				byte[] reserved=reader.ReadBinaryString();
				byte[] signatureKey=reader.ReadBinaryString();
				SshPacket keyReader=new SshPacket(signatureKey);
				// The CA key is read as RSA exponent and modulus whatever its type string says.
				string caKeyType=keyReader.ReadString();
				byte[] caExponent=keyReader.ReadBinaryString();
				byte[] caModulus=keyReader.ReadBinaryString();
				long now=ByteUtil.NowMillis();
				if(now<validAfter||now>validBefore) {
					object[] parts=new object[5];
					parts[0]="The server host key is expired.(valid after: ";
					parts[1]=FormatUnixTime(validAfter);
					parts[2]="  valid before: ";
					parts[3]=FormatUnixTime(validBefore);
					parts[4]=").";
					Log(string.Concat(parts));
					CollectionUtil.Put(result,"Result","False");
				}
				else if(certKind!=2) {
					Log("The server host key certificate is not a host certificate.");
					CollectionUtil.Put(result,"Result","False");
				}
				else if(principals.Length>0&&!PrincipalsContain(principals,GetConnectionString())) {
					Log("The server host key certificate is not valid for this host.");
					CollectionUtil.Put(result,"Result","False");
				}
				else {
					// The signed data is every byte up to the end of the signature key field. The
					// reader rewinds, takes that many bytes, and then reads the signature that
					// follows.
					int signedLength=reader.GetPosition();
					reader.Rewind();
					byte[] signedBytes=reader.ReadBytes(signedLength);
					byte[] signatureBlob=reader.ReadBinaryString();
					keyReader=new SshPacket(signatureBlob);
					string signatureType=keyReader.ReadString();
					byte[] signature=keyReader.ReadBinaryString();
					// "rsa-sha2-512" selects SHA512 and "rsa-sha2-256" selects SHA256; any other
					// type falls back to SHA1.
					string hashName=ByteUtil.EqualsIgnoreCase(signatureType,"rsa-sha2-512")?"SHA512":
						ByteUtil.EqualsIgnoreCase(signatureType,"rsa-sha2-256")?"SHA256":"SHA1";
					if(!CryptoUtil.Verify(
							(object)new System.Security.Cryptography.
							RSAParameters() {
								Exponent=caExponent,Modulus=caModulus
							},signature,signedBytes,hashName)) {
						Log("Failed to verify signed host key.");
						CollectionUtil.Put(result,"Result","False");
					}
				}
				SshPacket hostKeyPacket=new SshPacket();
				hostKeyPacket.WriteString("ssh-rsa");
				hostKeyPacket.WriteBinaryString(exponent);
				hostKeyPacket.WriteBinaryString(modulus);
				CollectionUtil.Put(result,"HostKey",hostKeyPacket.ToArray());
				CollectionUtil.Put(result,"CAKey",signatureKey);
			}
			catch(Exception ex) {
				Log(
					"Failed to parse signed host key: "+
					SshException.GetMessage(ex));
				CollectionUtil.Put(result,"Result","False");
			}
			return result;
		}
		/// <summary>
		/// Key-exchange state machine. Group exchange goes from state 1 to 2 on message 31 and to 3
		/// on message 33. Other methods go from state 1 straight to 3 on message 31. A message in
		/// the wrong state throws error 13003, and unlisted types go to the base.
		/// </summary>
		private bool ProcessKeyExchangeMessage(SshPacket packet) {
			string message;
			if(AlgorithmNames.IsGroupExchangeName(KeyExchangeAlgorithm)) {
				switch(SshTransportBase.GetMessageType(packet)) {
					case 31:
						if(KeyExchangeState!=1) {
							message =
								"Received unexpected message SSH_MSG_KEX_DH_GEX_"+
								"GROUP from server.";
							throw new SshException(13003,message);
						}
						HandleDhGroupReply(packet);
						KeyExchangeState=2;
						break;
					case 33:
						if(KeyExchangeState!=2) {
							message =
								"Received unexpected message SSH_MSG_KEX_DH_GEX_"+
								"REPLY from server.";
							throw new SshException(13003,message);
						}
						VerifyDhReply(packet);
						KeyExchangeState=3;
						break;
					default:
						return base.ProcessMessage(packet);
				}
			}
			else {
				switch(SshTransportBase.GetMessageType(packet)) {
					case 31:
						if(KeyExchangeState!=1) {
							message =
								"Received unexpected message SSH_MSG_KEXDH_REPLY "+
								"from server.";
							throw new SshException(13003,message);
						}
						VerifyDhReply(packet);
						KeyExchangeState=3;
						break;
					default:
						return base.ProcessMessage(packet);
				}
			}
			return true;
		}
		protected internal void OnSessionEvent(
				string host,int port,int attempt,int remaining,
				int maxRetries,int interval,int reserved1,int reserved2,bool[] cancel) { }
		public override void OnDisconnectEvent(int code,string description) {
			base.OnDisconnectEvent(code,description);
			if(eventSink!=(null)) {
				eventSink.OnDisconnected(code,description);
			}
		}
		/// <summary>
		/// Only the message, level and data reach the sink; the extra argument is dropped.
		/// </summary>
		public override void OnDebugMessage(
			string message,int level,string data,string extra) {
			if(eventSink!=(null)) {
				eventSink.OnDebugMessage(message,level,data);
			}
		}
		/// <summary>
		/// After the base and the sink are notified, ServiceAccepted is cleared and the channel
		/// table's entries are removed by key.
		/// </summary>
		public override void OnClosed(int code,string description) {
			base.OnClosed(code,description);
			if(eventSink!=(null)) {
				eventSink.OnClosed(code,description);
			}
			ServiceAccepted=false;
			System.Collections.Hashtable channels=GetChannels();
			System.Collections.IEnumerator keys=CollectionUtil.GetKeys(channels);
			while(keys.MoveNext()) {
				channels.Remove((string)keys.Current);
			}
		}
		public override void OnErrorMessage(int code,string message) {
			if(eventSink!=(null)) {
				eventSink.OnError(code,message);
			}
		}
		protected internal override void OnChannelOpened(SshSessionChannel channel) {
			if(eventSink!=(null)) {
				eventSink.OnChannelOpened(string.Concat((object)channel.GetLocalId()));
			}
		}
		protected internal override void OnChannelClosed(SshSessionChannel channel) {
			if(eventSink!=(null)) {
				eventSink.OnChannelClosed(string.Concat((object)channel.GetLocalId()));
			}
		}
		protected internal override void OnChannelEof(SshSessionChannel channel) {
			if(eventSink!=(null)) {
				eventSink.OnChannelEof(string.Concat((object)channel.GetLocalId()));
			}
		}
		/// <summary>
		/// The sink receives the channel's arguments and the next binary string read from the
		/// packet.
		/// </summary>
		protected internal override void OnChannelData(SshSessionChannel channel,SshPacket packet) {
			if(eventSink!=(null)) {
				eventSink.OnChannelData(channel.GetChannelArgs(),packet.ReadBinaryString());
			}
		}
		/// <summary>
		/// The sink may set handled[0]; without a sink the array is left unchanged.
		/// </summary>
		protected internal override void HandleChannelRequest(
			SshSessionChannel channel,string requestType,SshPacket packet,bool[] handled) {
			if(eventSink!=(null)) {
				eventSink.OnChannelRequest(channel.GetChannelArgs(),requestType,packet.ToArray(),handled);
			}
		}
		protected internal override void HandleUnknownRequest(
			SshSessionChannel channel,string requestType,SshPacket packet) {
			if(eventSink!=(null)) {
				eventSink.OnUnknownRequest(channel.GetChannelArgs(),requestType,packet.ToArray());
			}
		}
		protected internal override void OnChannelWritable(SshSessionChannel channel) {
			if(eventSink!=(null)) {
				eventSink.OnChannelWritable(channel.GetChannelArgs());
			}
		}
		protected internal void NotifyAuthMethods(string[] methods) {
			if(this.authListener!=(null)) {
				this.authListener.OnAuthMethods(methods);
			}
		}
		/// <summary>
		/// Without a listener, accept keeps the value VerifyDhReply computed.
		/// </summary>
		protected internal void NotifyHostKeyVerify(
				byte[] hostKey,string fingerprint,string keyAlgorithm,
				string certSubject,string certIssuer,string status,bool[] accept) {
			if(this.authListener!=(null)) {
				this.authListener.OnHostKeyVerify(hostKey,fingerprint,keyAlgorithm,certSubject,certIssuer,status,accept);
			}
		}
		/// <summary>
		/// Log output goes only to the authentication listener; without one, messages are
		/// discarded.
		/// </summary>
		protected internal override void Log(string message) {
			if(this.authListener!=(null)) {
				this.authListener.OnLog(message);
			}
		}
		/// <summary>
		/// Without a listener, response keeps its prefilled value, so callers send the preset
		/// password or "".
		/// </summary>
		protected internal void PromptUser(string name,string instruction,
				string prompt,string[] response,bool echo) {
			if(this.authListener!=(null)) {
				this.authListener.OnPrompt(name,instruction,prompt,response,echo);
			}
		}
		/// <summary>
		/// Without a sink, accept is left as the caller set it.
		/// </summary>
		protected internal override void AllowChannelOpen(
			string channelType,string originator,byte[] data,bool[] accept) {
			if(eventSink!=(null)) {
				eventSink.OnChannelOpenRequest(channelType,originator,data,accept);
			}
		}
	}
}
