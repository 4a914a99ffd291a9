/*
 * Routes a database client's byte traffic either straight over TCP or through a forwarded SSH
 * channel, and adds a small symmetric-cipher framework. SocketFacade holds one IConnection and
 * forwards each call to it: a TcpChannel over SocketEngine from construction, replaced by an
 * SshChannel over SshEngine when SwitchToSsh(true) is called. Each channel passes itself to its
 * engine as the event receiver, logs the engine's events, and hands incoming bytes to the data
 * handler if one is set, else to the data sink. Settings made before the switch stay on the
 * discarded TCP channel, so SwitchToSsh has to come first, then the SSH and common settings, then
 * Reset (which opens the SSH channel) before sending. CipherTransformBase dispatches block work by
 * cipher mode to routines its subclasses supply, and buffers input for CTS.
 */
namespace SshTransport {
    using System;
    using System.Security.Cryptography;
    using System.Runtime.InteropServices;
    using System.ComponentModel;
    using System.Threading;

    using EvdeFen.Sql;
    /// <summary>
    /// Keeps host and port so that they can be handed to an SSH channel created later; every other
    /// member forwards to whichever channel is current.
    /// </summary>
    internal class SocketFacade {
        /// <summary>
        /// A TcpChannel from construction on; replaced only by SwitchToSsh(true), after which the
        /// SSH-only setters take effect.
        /// </summary>
        private IConnection connection;
        private String host;
        private int port;
        /// <summary>
        /// The TCP channel is built at once, so Config, logger and firewall calls made before any
        /// switch go to it.
        /// </summary>
        public SocketFacade(String host, int port) {
            this.host = host;
            this.port = port;
            connection = new TcpChannel(host, port); 
        }
        /// <summary>
        /// With false nothing changes. With true a new SshChannel replaces the current one and
        /// receives only the stored host and port, which become the destination of the forwarded
        /// channel rather than the SSH server. Timeout, logger, data sink, firewall or certificate
        /// settings given to the earlier channel are not carried over and must be set again after
        /// this call.
        /// </summary>
        public void SwitchToSsh(bool secure) {
            if (secure) {
                connection = new SshChannel();
                connection.SetTarget(host);
                connection.SetPort(port);
            }
        }
        /// <summary>
        /// Each SSH-only setter is silently ignored while the current channel is the TCP one, so
        /// these calls only work after SwitchToSsh(true).
        /// </summary>
        public void SetSshHost(String value) { if (connection is SshChannel) (( SshChannel)connection).SetSshHost(value); }
        public void SetSshPort(int value) { if (connection is SshChannel) (( SshChannel)connection).SetSshPort(value); }
        public void SetSshUser(String value) { if (connection is SshChannel) (( SshChannel)connection).SetSshUser(value); }
        public void SetSshPassword(String value) { if (connection is SshChannel) (( SshChannel)connection).SetSshPassword(value); }
        public void SetSshFingerprint(String value) { if (connection is SshChannel) (( SshChannel)connection).SetSshFingerprint(value); }
        /// <summary>
        /// Passes a setting string such as "Name=value" to the current channel's engine and returns
        /// the engine's answer.
        /// </summary>
        public String Config(String property) {
            return connection.Config(property);
        }
        public void SetTimeoutMs(int timeout) {
            connection.SetTimeoutMs(timeout);
        }
        /// <summary>
        /// On an SSH channel this is a no-op; the SSH client key goes through SetSshClientCert
        /// instead.
        /// </summary>
        public void SetSslClientCert(int storeType, String store, String password, String subject) {
            connection.SetSslClientCert(storeType, store, password, subject);
        }
        /// <summary>
        /// Reaches SshEngine.SetClientKey with the same four arguments; ignored on TCP.
        /// </summary>
        public void SetSshClientCert(int storeType, String store, String password, String subject) { if (connection is SshChannel) (( SshChannel)connection).SetSshClientCert(storeType, store, password, subject); }
        /// <summary>
        /// On TCP the value is stored for server authentication and loaded as file, encoded
        /// certificate and CA list; on SSH it is ignored, and host keys are checked by fingerprint
        /// instead.
        /// </summary>
        public void SetSslServerCert(String trustedCertsFile) {
            connection.LoadServerCertificate(trustedCertsFile);
        }
        public void SetLogger(ILogger argument) {
            connection.SetLogger(argument);
        }
        public void SetConnectionName(String argument) {
            connection.SetConnectionName(argument);
        }
        public void SetDataSink(IDataSink argument) {
            connection.SetDataSink(argument);
        }
        /// <summary>
        /// Writes to the engine on TCP, or to the open forwarded channel on SSH.
        /// </summary>
        public void Send(byte[] data) {
            connection.Send(data);
        }
        public void SetSslStartMode(String mode) {
            connection.SetSslStartMode(mode);
        }
        public void SetFirewallHost(String firewallHost) {
            connection.SetFirewallHost(firewallHost);
        }
        public void SetFirewallPort(int firewallPort) {
            connection.SetFirewallPort(firewallPort);
        }
        public void SetFirewallUser(String firewallUser) {
            connection.SetFirewallUser(firewallUser);
        }
        public void SetFirewallPassword(String firewallPassword) {
            connection.SetFirewallPassword(firewallPassword);
        }
        public void SetFirewallType(int firewallType) {
            connection.SetFirewallType(firewallType);
        }
        public bool IsConnected() {
            return connection.IsConnected();
        }
        /// <summary>
        /// Connecting or disconnecting is delegated to the engine, whose events then arrive on the
        /// channel's On... methods.
        /// </summary>
        public void SetConnected(bool connect) {
            connection.SetConnected(connect);
        }
        /// <summary>
        /// Behaves differently by channel: TCP flushes the engine, while SSH closes its forwarded
        /// channel and then processes pending engine events.
        /// </summary>
        public void Flush() {
            connection.Flush();
        }
        /// <summary>
        /// Read back from the engine of the current channel.
        /// </summary>
        public int GetTimeout() {
            return connection.GetTimeout();
        }
        public void SetTarget(String host) {
            connection.SetTarget(host);
        }
        public void SetPort(int port) {
            connection.SetPort(port);
        }
        /// <summary>
        /// Only the TCP channel starts TLS; on SSH this does nothing.
        /// </summary>
        public void StartSsl() {
            connection.StartSsl();
        }
        /// <summary>
        /// On SSH this is always 0.
        /// </summary>
        public int GetSentLength() {
            return connection.GetSentLength();
        }
        /// <summary>
        /// Calls Initialize on the channel: nothing on TCP, while on SSH it opens the forwarded
        /// channel that Send and WriteBytes write to, once the SSH connection is up.
        /// </summary>
        public void Reset() {
            connection.Initialize();
        }
        /// <summary>
        /// Only a TCP channel keeps a listener, and it hears of disconnects; on SSH the listener is
        /// dropped.
        /// </summary>
        public void SetListener(IConnectionListener listener) {
            if (connection is TcpChannel) (( TcpChannel)connection).SetListener(listener);
        }
    }
    /// <summary>
    /// Exposes an IByteBuffer through the BinaryReaderBase interface; each override forwards to a
    /// method of the buffer, and HasRemaining is true when the remaining length is above zero.
    /// </summary>
    internal class BufferedStreamAdapter : BinaryReaderBase {
        private IByteBuffer buffer;
        public override void Mark() { this.buffer.Q(); }
        public override void Reset() { this.buffer.V(); }
        public override void SetPosition(int value) {this.buffer.r(value); }
        public override int GetRemainingLength() { return this.buffer.P(); }
        public override bool HasRemaining() { return this.buffer.P() > 0; }
        /// <summary>
        /// Consumes c bytes by reading them into a throwaway array of size c; a c of 0 makes an
        /// empty array, and a negative c throws when the array is created.
        /// </summary>
        public override void Skip(int c) { byte[] skipped = new byte[c]; this.buffer.v(skipped,c); }
        public override int ReadRaw(byte[] BlockArray, int Pos, int Num) { return this.buffer.K(BlockArray,Pos,Num); }
    }
    /// <summary>
    /// Passes itself to SocketEngine as the receiver of connection, data, TLS and error events.
    /// </summary>
    internal sealed class TcpChannel : IConnectionListener, IConnection {
        private String serverCertificate;
        private String serverHostName;
        private int bufferSize;
        private int bufferOffset;
        /// <summary>
        /// When both the handler and the sink are set, incoming data goes only to the handler.
        /// </summary>
        private IDataHandler dataHandler;
        private IDataSink dataSink;
        /// <summary>
        /// "ClientPort" until SetConnectionName gives a name; every log line of this channel
        /// carries it.
        /// </summary>
        private String logPrefix;
        private IConnectionListener listener;
        private ILogger logger=null;
        private readonly SocketEngine engine;
        /// <summary>
        /// IPv6 is chosen from the host text alone: "::1" contains a colon and sets UseIPv6=true,
        /// while "db.local" or a null host sets false. The engine starts disabled and with SSL
        /// start mode NONE, so traffic is plain TCP unless StartSsl or another start mode is set
        /// later.
        /// </summary>
        public TcpChannel(String host, int port) {
            engine = new SocketEngine(this);
            engine.Config("MaxLineLength=" + 4096);
            if (host != null && host.IndexOf(":") > -1) {
                engine.Config("UseIPv6=true");
            } else {
                engine.Config("UseIPv6=false");
            }
            engine.SetEnabled(false);
            engine.SetHost(host);
            engine.SetPort(port);
            engine.SetSslStartMode("NONE");
            bufferSize = 40960;
            bufferOffset = 0;
            logPrefix = "ClientPort";
        }
        public void SetListener(IConnectionListener dataReceiver) {
            listener = dataReceiver;
        }
        public String Config(String property) {
            return engine.Config(property);
        }
        public void SetEnabled(bool value) {
	    	engine.SetEnabled(value);
        }
        public void SetTimeoutMs(int timeout) {
            engine.SetTimeout(timeout);
        }
        public void SetSslClientCert(int storeType, String store, String password, String subject) {
            engine.SetClientCert(storeType, store, password, subject);
        }
        /// <summary>
        /// The value is stored first because OnServerAuthentication reads it again during the TLS
        /// handshake. It is tried as a file path; if it is empty or that load fails, it is tried as
        /// an encoded certificate with store type 9 and subject "*". It is then also set as the CA
        /// certificate list. Each failure is only logged at Detailed level and never rethrown.
        /// </summary>
        public void LoadServerCertificate(String trustedCertsFile) {
            serverCertificate = trustedCertsFile;
            bool args = false;
            if (!SecurityHelpers.IsNullOrEmpty(trustedCertsFile)) {
                try {
                    engine.LoadServerCertFile(trustedCertsFile);
                    args = true;
                } catch(Exception e) { if (logger != null) logger.Log(LogLevel.Detailed, "SSLServerCert File", SecurityHelpers.GetMessage(e)); }
            }
            if (args == false) {
                try {
                    engine.SetServerCert(9, SecurityHelpers.S(trustedCertsFile, false), "", "*");
                }                catch(Exception e) { if (logger != null) logger.Log(LogLevel.Detailed, "SSLServerCert Encoded", SecurityHelpers.GetMessage(e)); }
            }
            try {
                engine.Config("SSLServerCACerts=" + SecurityHelpers.S(trustedCertsFile, false));
            } catch(Exception e) { if (logger != null) logger.Log(LogLevel.Detailed, "SSLServerCACert", SecurityHelpers.GetMessage(e)); }
        }
        public void SetLogger(ILogger log) {
            logger = log;
        }
        public void SetServerHostName(String hostnameVerification) {
            serverHostName = hostnameVerification;
        }
        /// <summary>
        /// A null name keeps the earlier prefix; "main" gives "[Connection: main]".
        /// </summary>
        public void SetConnectionName(String value) {
            if (value != null) {
                logPrefix = "[Connection: " + value + "]";
            }
        }
        public void SetDataHandler(IDataHandler sink) {
            dataHandler = sink;
        }
        public void SetDataSink(IDataSink sink) {
            dataSink = sink;
        }
        /// <summary>
        /// Length and bytes are logged at Verbose before sending; the "Send End." line appears only
        /// when engine.Send returns without throwing.
        /// </summary>
        public void Send(byte[] data) {
            if (logger != null) {
                logger.Log(LogLevel.Verbose, logPrefix, "Send Begin.");
                logger.Log(LogLevel.Verbose, logPrefix, "Send Data Length: " + data.Length);
                logger.Log(LogLevel.Verbose, logPrefix, data);
            }
            engine.Send(data);
            if (logger != null) {
                logger.Log(LogLevel.Verbose, logPrefix, "Send End.");
            }
        }
        public void SetSslStartMode(String mode) {
  	    	engine.SetSslStartMode(mode);
        }
        public void SetFirewallHost(String firewallHost) {
        	engine.SetFirewallHost(firewallHost);
        }
        public void SetFirewallPort(int firewallPort) {
		    engine.SetFirewallPort(firewallPort);
        }
        public void SetFirewallUser(String firewallUser) {
        	engine.SetFirewallUser(firewallUser);
        }
        public void SetFirewallPassword(String firewallPassword) {
            engine.SetFirewallPassword(firewallPassword);
        }
        public void SetFirewallType(int firewallType) {
    	    engine.SetFirewallType(firewallType);
        }
        public bool IsConnected() {
		    return engine.IsConnected();
        }
        public void SetConnected(bool connect) {
    	    engine.SetConnected(connect);
        }
        public void Flush() {
        	engine.Flush();
        }
        public int GetTimeout() {
      	    return engine.GetTimeout();
        }
        /// <summary>
        /// Lets the engine process pending socket events on the calling thread.
        /// </summary>
        public void Poll() {
            engine.Poll();
        }
        /// <summary>
        /// Monitor.PulseAll requires the caller to hold the engine's monitor lock; without it the
        /// call throws SynchronizationLockException.
        /// </summary>
        public void NotifyWaiters() {
            System.Threading.Monitor.PulseAll(engine);
        }
        public void SetTarget(String host) {
            engine.SetHost(host);
        }
        public void SetPort(int port) {
	        engine.SetPort(port);
        }
        public void StartSsl() {
	        engine.StartSsl();
        }
        /// <summary>
        /// A TCP connection needs no extra step after connecting, unlike SshChannel, whose
        /// Initialize opens its channel.
        /// </summary>
        public void Initialize() {}
        public int GetSentLength() {
            return engine.GetSentLength();
        }
        public void Release() {
            engine.Dispose();
        }
        public String GetValue() {
            return engine.GetHost();
        }
        /// <summary>
        /// Sends only the slice from pos of the given length, and logs nothing, unlike Send.
        /// </summary>
        public void WriteBytes(byte[] bytes, int pos, int length) {
	        engine.Send(bytes, pos, length);
        }
        public void OnConnected(int statusCode, String description) {
			if (logger != null) {
	      		logger.Log(LogLevel.Information, logPrefix, "Connected");
				logger.Log(LogLevel.Verbose, logPrefix, "StatusCode: " + statusCode);
	      		logger.Log(LogLevel.Verbose, logPrefix, "Description: " + description);
			}
		}
        /// <summary>
        /// argument[0] is the accept flag shared with the engine. If the engine already accepted
        /// the certificate it is kept; otherwise the stored server certificate setting, the
        /// expected host name and the presented certificate go to CertificateValidator and its
        /// result becomes the flag. A validation exception is logged at Error and leaves the flag
        /// false, so the handshake is refused.
        /// </summary>
        public void OnServerAuthentication(byte[] certEncoded, String certSubject, String certIssuer, String status, bool[] argument) {
			if (!argument[0]) {
            	try {
				  	argument[0] = CertificateValidator.q(SecurityHelpers.ReadSettingBytes(serverCertificate), serverHostName, certEncoded, argument[0]);
				} catch (Exception e) {
					if (logger != null) {
						logger.Log(LogLevel.Error, logPrefix, CryptoWrapException.GetMessage(e));
					}
				}
			}
	  		if (logger != null) {
	    		logger.Log(LogLevel.Information, logPrefix, "SSLServerAuthentication");
	    		logger.Log(LogLevel.Verbose, logPrefix, "CertEncoded: ");
	    		logger.Log(LogLevel.Verbose, logPrefix, certEncoded);
	    		logger.Log(LogLevel.Verbose, logPrefix, "Subject: " + certSubject);
	    		logger.Log(LogLevel.Verbose, logPrefix, "Issuer: " + certIssuer);
	    		logger.Log(LogLevel.Verbose, logPrefix, "Status: " + status);
	    		logger.Log(LogLevel.Verbose, logPrefix, "Accept: " + (argument[0] ? "true" : "false"));
	  		}
        }
        /// <summary>
        /// With a data sink set, the logged length and the length given to the sink both come from
        /// the engine's received length rather than the array length. The handler takes precedence
        /// over the sink. Exceptions from either are caught and logged, so they do not end the
        /// engine's event.
        /// </summary>
        public void OnDataIn(byte[] data, bool end) {
		  	int length = data == null ? 0 : data.Length;
		  	if (dataSink != null) {
				 length = this.engine.GetReceivedLength();
			}
	  		if (logger != null) {
	    		logger.Log(LogLevel.Verbose, logPrefix, "DataIn, Length: " + length);
			    logger.Log(LogLevel.Detailed, logPrefix, data,0,length);
	  		}
		  	if (dataHandler != null) {
	          	try {
			 		dataHandler.N(data);
	          	} catch (Exception e) {
	            	if (logger != null) {
	              		logger.Log(LogLevel.Error, logPrefix, "Error: FireDataIn " + ErrorMessageTranslator.GetExceptionMessage(e));
	            	}
	          	}
			}
		  	else if (dataSink != null) {
				try {
					dataSink.TrySendData(data, 0, this.engine.GetReceivedLength());
				} catch (Exception e) {
	            	if (logger != null) {
	              		logger.Log(LogLevel.Error, logPrefix, "Error: FireDataIn " + ErrorMessageTranslator.GetExceptionMessage(e));
	            	}
				}
			}
        }
        public void OnConnectionStatus(String connectionEvent, int statusCode, String description) {
			if (logger != null) {
	    		logger.Log(LogLevel.Information, logPrefix, "ConnectionStatus");
		  		logger.Log(LogLevel.Verbose, logPrefix, "ConnectionEvent: " + connectionEvent);
	    		logger.Log(LogLevel.Verbose, logPrefix, "StatusCode: " + statusCode);
	    		logger.Log(LogLevel.Verbose, logPrefix, "Description: " + description);
	  		}
        }
        /// <summary>
        /// The listener is told first, and an exception it throws is only logged, so the disconnect
        /// is still logged afterwards.
        /// </summary>
        public void OnDisconnected(int statusCode, String description) {
			try {
				if (listener != null) {
					listener.OnDisconnected(statusCode, description);
				}
			} catch (Exception ex) {
	            if (logger != null) {
	              logger.Log(LogLevel.Error, logPrefix, "Error: FireDisconnected " + ErrorMessageTranslator.GetExceptionMessage(ex));
	            }
			}
			if (logger != null) {
	    		logger.Log(LogLevel.Information, logPrefix, "Disconnected");
		  		logger.Log(LogLevel.Verbose, logPrefix, "StatusCode: " + statusCode);
	    		logger.Log(LogLevel.Verbose, logPrefix, "Description: " + description);
	  		}
        }
        /// <summary>
        /// Errors are only logged at Verbose; nothing is thrown from here.
        /// </summary>
        public void OnError(int errorCode, String description) {
			if (logger != null) {
		  		logger.Log(LogLevel.Verbose, logPrefix, "ErrorCode: " + errorCode);
	    		logger.Log(LogLevel.Verbose, logPrefix, "Description: " + description);
	  		}
        }
        public void OnReady() {}
        public void OnSslStatus(String message) {
			if (logger != null) {
	    		logger.Log(LogLevel.Information, logPrefix, "SSLStatus");
	    		logger.Log(LogLevel.Verbose, logPrefix, "Message: " + message);
	  		}
        }
    }
    /// <summary>
    /// Tunnels the client's traffic: SshEngine connects to the SSH server set by SetSshHost and
    /// SetSshPort with the given user, password or client key, then OpenChannel forwards a channel
    /// to the host and port set by SetTarget and SetPort. Passes itself to the engine as the event
    /// receiver.
    /// </summary>
    internal sealed class SshChannel : SshChannelBase, IConnection {
        private readonly SshEngine engine;
        private IDataHandler dataHandler;
        private IDataSink dataSink;
        private ILogger logger;
        /// <summary>
        /// Channel id returned by SshEngine.OpenChannel; null until the channel is opened, and used
        /// by Send, WriteBytes and Flush.
        /// </summary>
        private String channel;
        private String logPrefix;
        /// <summary>
        /// Destination reached through the forwarded channel, not the SSH server's address.
        /// </summary>
        private String host;
        private int port;
        /// <summary>
        /// Pattern checked in ValidateHostKey; null or empty accepts any host key.
        /// </summary>
        private String allowedFingerprint;
        public SshChannel() {
            engine = new SshEngine(this);
        }
        public void SetSshHost(String value) { engine.SetHost(value); }
        public void SetSshPort(int value) { engine.SetPort(value); }
        public void SetSshUser(String value) { engine.SetUser(value); }
        public void SetSshPassword(String value) { engine.SetPassword(value); }
        public void SetSshFingerprint(String value) { this.allowedFingerprint = value; }

        /// <summary>
        /// Sends on the current channel id, so Initialize (the facade's Reset) must have opened it
        /// first.
        /// </summary>
        public void Send(byte[] data) {
            if (this.logger!= null) {
                this.logger.Log(LogLevel.Verbose, this.logPrefix, "Send Begin.");
                this.logger.Log(LogLevel.Verbose, this.logPrefix, "Send Data Length: " + data.Length);
                this.logger.Log(LogLevel.Verbose, this.logPrefix, data);
            }
            this.engine.Send(this.channel,data);
        }

        public void SetSslStartMode(String mode) {
            // NA
        }

        public void SetFirewallHost(String firewallHost) {
        	this.engine.SetFirewallHost(firewallHost);
        }

        public void SetFirewallPort(int firewallPort) {
		    this.engine.SetFirewallPort(firewallPort);
        }

        public void SetFirewallUser(String firewallUser) {
        	this.engine.SetFirewallUser(firewallUser);
        }

        public void SetFirewallPassword(String firewallPassword) {
            this.engine.SetFirewallPassword(firewallPassword);
        }

        public void SetFirewallType(int firewallType) {
    	    this.engine.SetFirewallType(firewallType);
        }

        public bool IsConnected() {
		    return this.engine.IsConnected();
        }

        public void SetConnected(bool connect) {
    	    this.engine.SetConnected(connect);
        }

        public void SetDataHandler(IDataHandler sink) {
            this.dataHandler = sink;
        }
        public void SetDataSink(IDataSink sink) {
            this.dataSink = sink;
        }
        /// <summary>
        /// Closes the forwarded channel when one is open, then pumps engine events so the close is
        /// processed.
        /// </summary>
        public void Flush() {
            if (null != this.channel) {
                this.engine.CloseChannel(channel);
            }

            this.engine.DoEvents();
        }

        public int GetTimeout() {
            return this.engine.GetTimeout();
        }

        /// <summary>
        /// Same event pumping as the end of Flush, without closing anything.
        /// </summary>
        public void Poll() {
            this.engine.DoEvents();
        }

        public void NotifyWaiters() {
            System.Threading.Monitor.PulseAll(this.engine);
        }

        /// <summary>
        /// Only stored; the value is used when OpenChannel runs, not on connect.
        /// </summary>
        public void SetTarget(String host) {
            this.host = host;
        }

        public void SetPort(int port) {
	        this.port = port;
        }

        public void StartSsl() {
	        // NA
        }

        public void OpenChannel() {
            if (null == this.channel) {
                this.channel = this.engine.OpenChannel(this.host, this.port, "127.0.0.1", 0);
            }
        }

        /// <summary>
        /// Reached through SocketFacade.Reset, which is how the facade opens the forwarded channel.
        /// </summary>
        void IConnection.Initialize() {
            OpenChannel();
        }

        /// <summary>
        /// No sent-byte count is kept for SSH, so this is always 0.
        /// </summary>
        public int GetSentLength() {
            int status = 0;
            return status;
        }

        public void Release() {
            this.engine.Dispose();
        }

        /// <summary>
        /// No value is kept for SSH, so this is always null.
        /// </summary>
        public String GetValue() {
            String value = null;
            return value;
        }

        /// <summary>
        /// Sends the slice from pos of the given length on the current channel, without logging.
        /// </summary>
        public void WriteBytes(byte[] bytes, int pos, int length) {
	        this.engine.Send(this.channel,bytes,pos,length);
        }

        public String Config(String property) {
            return engine.Config(property);
        }

        /// <summary>
        /// The SSH engine has no enabled switch here, so the value is ignored.
        /// </summary>
        public void SetEnabled(bool value) {
            // NA
        }

        public void SetTimeoutMs(int timeout) {
            this.engine.SetTimeout(timeout);
        }

        public void SetSslClientCert(int storeType, String store, String password, String subject) {
            // NA
        }

        /// <summary>
        /// The store type, store, password and subject describe the client key used for SSH
        /// sign-in.
        /// </summary>
        public void SetSshClientCert(int storeType, String store, String password, String subject) {
            this.engine.SetClientKey(storeType, store, password, subject);
        }

        public void LoadServerCertificate(String trustedCertsFile) {
            // NA
        }

        public void SetLogger(ILogger log) {
            this.logger = log;
        }

        public void SetServerHostName(String hostnameVerification) {
            // NA
        }

        /// <summary>
        /// A null name leaves the prefix unchanged; before any name is set it stays null.
        /// </summary>
        public void SetConnectionName(String value) {
            if (value != null) {
                this.logPrefix = "[Connection: " + value + "]";
            }
        }

        #region Event implementation

        public void OnConnected(int statusCode, String description) {
			if (this.logger != null) {
	      		this.logger.Log(LogLevel.Information, logPrefix, "Connected");
                this.logger.Log(LogLevel.Verbose, logPrefix, "StatusCode: " + statusCode);
	      		this.logger.Log(LogLevel.Verbose, logPrefix, "Description: " + description);
			}
        }

        public void OnConnectionStatus(String connectionEvent, int statusCode, String description) {
			if (this.logger != null) {
	    		this.logger.Log(LogLevel.Information, logPrefix, "ConnectionStatus");
		  		this.logger.Log(LogLevel.Verbose, logPrefix, "ConnectionEvent: " + connectionEvent);
	    		this.logger.Log(LogLevel.Verbose, logPrefix, "StatusCode: " + statusCode);
	    		this.logger.Log(LogLevel.Verbose, logPrefix, "Description: " + description);
	  		}
        }

        public void OnDisconnected(int statusCode, String description) {
			if (this.logger != null) {
	    		this.logger.Log(LogLevel.Information, logPrefix, "Disconnected");
		  		this.logger.Log(LogLevel.Verbose, logPrefix, "StatusCode: " + statusCode);
	    		this.logger.Log(LogLevel.Verbose, logPrefix, "Description: " + description);
	  		}
        }

        /// <summary>
        /// Besides the Verbose log, the description is also written to standard output, with or
        /// without a logger.
        /// </summary>
        public void OnError(int errorCode, String description) {
			if (this.logger != null) {
		  		this.logger.Log(LogLevel.Verbose, logPrefix, "ErrorCode: " + errorCode);
	    		this.logger.Log(LogLevel.Verbose, logPrefix, "Description: " + description);
	  		}

            Console.Out.WriteLine(description);
        }

        public void OnChannelClosed(String channelId) {
			if (this.logger != null) {
	    		this.logger.Log(LogLevel.Verbose, logPrefix, "SSHChannelClosed: " + channelId);
	  		}
        }

        /// <summary>
        /// Data from any channel id is handled the same way. The handler takes precedence over the
        /// sink, and the sink is given the whole array length. Exceptions from either, including
        /// those from a null array, are caught and logged at Detailed level.
        /// </summary>
        public void OnChannelData(String channelId, byte[] data) {
			if (this.logger != null) {
	    		this.logger.Log(LogLevel.Detailed, logPrefix, "SSHChannelData:" + channelId);
	    		this.logger.Log(LogLevel.Detailed, logPrefix, "Length: " + (data == null ? 0 : data.Length));
	    		this.logger.Log(LogLevel.Detailed, logPrefix, data);
			}
		  	if (dataHandler != null) {
	          	try {
					dataHandler.N(data);
	          	} catch (Exception ex) {
	          	    if (this.logger != null) {
	             	    this.logger.Log(LogLevel.Detailed, logPrefix, "SSHChannelData," + SecurityHelpers.GetMessage(ex));
	          	    }
	            }
			} else if (dataSink != null) {
				try {
					dataSink.TrySendData(data, 0, data.Length);
				} catch (Exception ex) {
	          	    if (this.logger != null) {
	             	    this.logger.Log(LogLevel.Detailed, logPrefix, "SSHChannelData," + SecurityHelpers.GetMessage(ex));
	          	    }
	            }
			}
        }

        public void OnChannelEof(String channelId) {
			if (this.logger != null) {
	    		this.logger.Log(LogLevel.Verbose, logPrefix, "SSHChannelEOF:" + channelId);
	  		}
        }

        public void OnChannelOpened(String channelId) {
			if (this.logger != null) {
	    		this.logger.Log(LogLevel.Verbose, logPrefix, "SSHChannelOpened:" + channelId);
	  		}
        }

        /// <summary>
        /// Host keys are decided in ValidateHostKey, so this event does nothing.
        /// </summary>
        public void OnHostKey(String connectionId, String fingerprint, byte[] argument, bool[] arguments) {
            // NA
        }

        public void OnBanner(String connectionId) {
            // NA
        }

        /// <summary>
        /// Sign-in uses the user, password or key given to the engine; no prompts are answered
        /// here.
        /// </summary>
        public void OnUserAuth(String prompt, String name, byte[] arguments, bool[] argument) {
            // NA
        }

        public void OnKeyboardPrompt(String name, String instructions, byte[] arguments) {
            // NA
        }

        public void OnAuthMethods(String[] argument) {
            // NA
        }

        public void OnPrompt(String hostAddress, String hostName, String meta, String[] allowedAuthMethods, bool partialSuccess) {
            // NA
        }

        /// <summary>
        /// accept[0] is the flag returned to the engine. With a fingerprint pattern set, the key is
        /// refused when SecurityHelpers.MatchesWildcard does not match the presented fingerprint
        /// against it. With no pattern, every host key is accepted.
        /// </summary>
        public void ValidateHostKey(byte[] key, String fingerprint, String keyAlgorithm, String certSubject, String certIssuer, String status, bool[] accept) {
            if(this.allowedFingerprint != null && this.allowedFingerprint.Length > 0) {
                if(!SecurityHelpers.MatchesWildcard(this.allowedFingerprint,fingerprint)) {
                    accept[0] = false;
                    return;
                }
            }

            accept[0] = true;
        }

        public void OnStatus(String message) {
			if (this.logger != null) {
	    		this.logger.Log(LogLevel.Verbose, logPrefix, "SSHStatus:" + message);
	  		}
        }

        #endregion
    }
    //Internal libs
    internal abstract class CipherAlgorithmBase: SymmetricAlgorithm {
        /// <summary>
        /// These accessors read and write the SymmetricAlgorithm properties, so the base class
        /// checks sizes against the legal sizes the subclass declares.
        /// </summary>
        public virtual int GetKeySize() {return this.KeySize;}
        public virtual void SetKeySize(int value) {this.KeySize = value;}
        public virtual int GetBlockSize() {return this.BlockSize;}
        public virtual void SetBlockSize(int value) {this.BlockSize = value;}
        public virtual int GetFeedbackSize() {return this.FeedbackSize;}
        public virtual void SetFeedbackSize(int value) {this.FeedbackSize = value;}

        public virtual byte[] GetIV() {return this.IV;}
        /// <summary>
        /// The array is cloned so that later changes by the caller do not alter the stored IV; the
        /// same holds for SetKey.
        /// </summary>
        public virtual void SetIV(byte[] value) {this.IV = (byte[]) value.Clone();}
        public virtual byte[] GetKey() {return this.Key;}
        public virtual void SetKey(byte[] value) {this.Key = (byte[]) value.Clone();}

        /// <summary>
        /// For CBC, ECB, OFB, CFB and CTS the base setter is skipped and ModeValue is written
        /// directly. Any other mode goes through the base setter first, which may reject it, and is
        /// then stored as well.
        /// </summary>
        public override System.Security.Cryptography.CipherMode Mode {
            get {return base.Mode;}
            set {
                if ((value != CipherMode.CBC) && (value != CipherMode.ECB) && (value != CipherMode.OFB) && (value != CipherMode.CFB) && (value != CipherMode.CTS))
                    base.Mode = value;
                this.ModeValue = value;
            }
        }
    }
    /// <summary>
    /// AES with a fixed 128-bit block, keys of 128, 192 or 256 bits in 64-bit steps, and by default
    /// a 256-bit key, CBC mode and no padding.
    /// </summary>
    internal class AesCipher: CipherAlgorithmBase {
        public AesCipher() {
            this.LegalKeySizesValue = new KeySizes[] { new KeySizes(128, 256, 64) };
            this.LegalBlockSizesValue = new KeySizes[] { new KeySizes(128, 128, 0) };
            this.BlockSizeValue = 128;
            this.FeedbackSizeValue = this.BlockSizeValue;
            this.KeySizeValue = 256;
            this.ModeValue = CipherMode.CBC;
            this.PaddingValue = PaddingMode.None;
        }
        /// <summary>
        /// KeySizeValue is in bits, so a 256-bit key gives 32 random bytes; GenerateIV likewise
        /// gives 128 / 8 = 16 bytes.
        /// </summary>
        public override void GenerateKey() {this.SetKey(CryptoUtil.RandomBytes(this.KeySizeValue/8));}
        public override void GenerateIV() {this.SetIV(CryptoUtil.RandomBytes(this.BlockSizeValue/8));}

        /// <summary>
        /// The current mode, padding and feedback size in bits are passed along, so they must be
        /// set before the transform is created.
        /// </summary>
        public override ICryptoTransform CreateDecryptor(byte[] key, byte[] iv) {return new AesDecryptor(key, iv, this.ModeValue, this.PaddingValue, this.FeedbackSizeValue);}

        public override ICryptoTransform CreateEncryptor(byte[] key, byte[] iv) {return new AesEncryptor(key, iv, this.ModeValue, this.PaddingValue, this.FeedbackSizeValue);}
    }
    /// <summary>
    /// Abstract base class for encryption and Decryption
    /// </summary>
    internal abstract class CipherTransformBase: ICryptoTransform {
			/// <summary>
			/// Subclasses supply the block routine for each mode and the final block;
			/// TransformBlock checks bounds and trims the length, TransformByMode chooses the
			/// routine, and CTS input is buffered here.
			/// </summary>
			abstract public  byte[]  TransformFinalBlock(byte[]  args, int mode, int code);
	    protected bool Reusable = false;
	    protected bool MultiBlock = false;
	    /// <summary>
	    /// Block size in bytes, which sizes BlockBuffer and PendingBuffer and is the unit that
	    /// TransformBlock rounds down to.
	    /// </summary>
	    protected int BlockSizeBytes = 0;
	    /// <summary>
	    /// Taken from the constructor's feedbackSize argument and reported as the output block
	    /// size.
	    /// </summary>
	    protected int OutputBlockBytes = 0;
	    /// <summary>
	    /// In bits; a value of 8 selects the byte-wise OFB and CFB routines.
	    /// </summary>
	    protected int FeedbackSizeBits = 0;
	    protected Byte[] BlockBuffer = null;
	    protected byte[] InitialVector = null;
	    protected CipherMode CurrentMode = CipherMode.ECB;
	    protected PaddingMode Padding = PaddingMode.None;
	    /// <summary>
	    /// When true, TransformBlock hands the full length to ProcessDirect and skips rounding and
	    /// mode dispatch.
	    /// </summary>
	    protected bool AlignBlocks = false;
	    /// <summary>
	    /// Holds CTS input not yet encrypted; at most two blocks, which is why it is twice the
	    /// block size.
	    /// </summary>
	    protected byte[] PendingBuffer = null;
	    protected int PendingCount = 0;
	    protected abstract void ProcessEcb(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset);
	    protected abstract void ProcessCbc(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset);
	    protected abstract void ProcessOfb(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset);
	    protected abstract void ProcessOfb8(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset);
	    protected abstract void ProcessCfb(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset);
	    protected abstract void ProcessCfb8(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset);
	    protected abstract void ProcessDirect(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset);
	    protected abstract byte[] ProcessFinalBlock(byte[] rgbIn, int inputOffset, int inputCount);
	    private bool disposed = false;
	    /// <summary>
	    /// blockSize is in bytes: 16 gives a 16-byte BlockBuffer and a 32-byte PendingBuffer. The
	    /// IV is cloned, and a null IV stays null.
	    /// </summary>
	    protected CipherTransformBase(byte[] rgbIV, int blockSize, int feedbackSize, CipherMode ciphermode, PaddingMode paddingmode, int num_bits) {
	      this.BlockSizeBytes = blockSize;
	      this.OutputBlockBytes = feedbackSize;
	      this.FeedbackSizeBits = num_bits;
	      this.CurrentMode = ciphermode;
	      this.Padding = paddingmode;
	      this.InitialVector = rgbIV != null ? ((byte[]) rgbIV.Clone()) : null;
	      this.BlockBuffer = new byte[this.BlockSizeBytes];
	      this.PendingBuffer = new byte[this.BlockSizeBytes * 2];
	      this.PendingCount = 0;
	    }
        public virtual bool IsReusable() { return this.Reusable;}
        public virtual bool AllowsMultiBlock() { return this.MultiBlock;}
        public virtual int GetInputBlockSize() { return this.BlockSizeBytes;}
        public virtual int GetOutputBlockSize() { return this.OutputBlockBytes;}
        public virtual bool CanReuseTransform { get { return this.IsReusable();} }
        public virtual bool CanTransformMultipleBlocks { get { return this.AllowsMultiBlock();} }
        public virtual int InputBlockSize { get { return this.GetInputBlockSize();} }
        public virtual int OutputBlockSize { get { return this.GetOutputBlockSize();} }
        /// <summary>
        /// Only sets the disposed flag, once; both Dispose and the finalizer end here.
        /// </summary>
        protected virtual void ReleaseResources(bool disposing) {
            if (this.disposed)
              return;
            this.disposed = true;
        }
        ~CipherTransformBase() { this.ReleaseResources(false); }
        public void Dispose() {
            this.ReleaseResources(true);
        }
        /// <summary>
        /// Both bounds checks use the length as given, before rounding. Outside CFB and OFB the
        /// length is cut to whole blocks: 40 bytes with 16-byte blocks processes and returns 32,
        /// and the caller must resubmit the other 8. The returned count is the number of bytes
        /// written.
        /// </summary>
        public int TransformBlock(byte[] inputBuffer, int inputOffset, int inputLength, byte[] outputBuffer, int outputOffset) {
            if (inputOffset + inputLength > inputBuffer.Length)
                throw new Exception("Input offset and length combination goes beyond bounds of array.");
            if (outputOffset + inputLength > outputBuffer.Length)
                throw new Exception("Output offset and length combination goes beyond bounds of array.");
            if (this.AlignBlocks) {
                this.ProcessDirect(inputBuffer, inputOffset, inputLength, outputBuffer, outputOffset);
                return inputLength;
            }
            if ((this.CurrentMode != CipherMode.CFB) && (this.CurrentMode != CipherMode.OFB))
                inputLength = inputLength / this.BlockSizeBytes * this.BlockSizeBytes;
            return this.TransformByMode(inputBuffer, inputOffset, inputLength, outputBuffer, outputOffset);
        }
        /// <summary>
        /// OFB and CFB use their byte-wise routines when FeedbackSizeBits is 8. CTS returns what
        /// ProcessCtsBlocks actually wrote, while the other modes return inputLength.
        /// </summary>
        public int TransformByMode(byte[] inputBuffer, int inputOffset, int inputLength, byte[] outputBuffer, int outputOffset) {
            if (this.CurrentMode == CipherMode.ECB)
                this.ProcessEcb(inputBuffer, inputOffset, inputLength, outputBuffer, outputOffset);
            else if (this.CurrentMode == CipherMode.CBC)
                this.ProcessCbc(inputBuffer, inputOffset, inputLength, outputBuffer, outputOffset);
            else if (this.CurrentMode == CipherMode.OFB) {
                if (this.FeedbackSizeBits == 8)
                    this.ProcessOfb8(inputBuffer, inputOffset, inputLength, outputBuffer, outputOffset);
                else
                    this.ProcessOfb(inputBuffer, inputOffset, inputLength, outputBuffer, outputOffset);
            } else if (this.CurrentMode == CipherMode.CFB) {
                if (this.FeedbackSizeBits == 8)
                    this.ProcessCfb8(inputBuffer, inputOffset, inputLength, outputBuffer, outputOffset);
                else
                    this.ProcessCfb(inputBuffer, inputOffset, inputLength, outputBuffer, outputOffset);
            } else if (this.CurrentMode == CipherMode.CTS)
                return this.ProcessCtsBlocks(inputBuffer, inputOffset, inputLength, outputBuffer, outputOffset);
            return inputLength;
        }
        /// <summary>
        /// Holds back the last one to two blocks, which CTS needs at the final block, and
        /// CBC-encrypts the rest. With 16-byte blocks, nothing pending and 40 bytes in, 40 &gt; 32
        /// gives cbWork 16, while 24 ≤ 32 stops, so 16 bytes are written and 24 kept. A further 8
        /// bytes make 32, which is not above 32, so they are only appended. After either branch at
        /// most 32 bytes are pending, which fits PendingBuffer.
        /// </summary>
        protected int ProcessCtsBlocks(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset) {
            int cbWork = 0;
            while (this.PendingCount + inputCount - cbWork > (2 * this.BlockSizeBytes))
                cbWork += this.BlockSizeBytes;
            if (cbWork > 0) {
                byte[] rgb = new byte[PendingCount+inputCount];
                Array.Copy(PendingBuffer, 0, rgb, 0, this.PendingCount);
                Array.Copy(rgbIn, inputOffset, rgb, this.PendingCount, inputCount);
                this.ProcessCbc(rgb, 0, cbWork, rgbOut, outputOffset);
                this.PendingCount = (rgb).Length-cbWork;
                Array.Copy(rgb, cbWork, this.PendingBuffer, 0, this.PendingCount);
            } else {
                Array.Copy(rgbIn, inputOffset, this.PendingBuffer, this.PendingCount, inputCount);
                this.PendingCount += inputCount;
            }
            return cbWork;
        }
    }
}
