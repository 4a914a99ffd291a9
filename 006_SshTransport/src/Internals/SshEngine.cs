using System;

namespace SshTransport
{
	/// <summary>
	/// Base of the SSH channel adapter (SshChannel) that SshEngine reports its events to.
	/// </summary>
	internal abstract class SshChannelBase
	{
	}

	/// <summary>
	/// The SSH client under SshChannel, over the SSH session (SshClientSession): holds the SSH host,
	/// port, user, password, client key, timeout and the firewall of the
	/// SSH connection (host, port, type, user, password); connects (SetConnected(true)), opens
	/// direct-tcpip channels (OpenChannel), sends on them (Send) and closes them (CloseChannel). It
	/// takes the session's events and hands them to SshChannel.
	/// </summary>
	internal sealed class SshEngine : IDisposable, ISshEventSink, ISshAuthListener
	{
		private readonly SshChannel owner;
		private readonly SshClientSession session;
		private string sshHost;
		private int sshPort = 22;
		private int timeout = 30;
		private string firewallHost;
		private int firewallPort;
		private int firewallType;
		private string firewallUser;
		private string firewallPassword;

		public SshEngine(SshChannelBase owner)
		{
			this.owner = owner as SshChannel;
			session = new SshClientSession(this, null);
		}

		public void SetHost(string value) { sshHost = value; }
		public void SetPort(int value) { sshPort = value; }
		public void SetUser(string value) { session.SetUserName(value); }
		public void SetPassword(string value) { session.SetPassword(value); }

		/// <summary>The client key: store type, store (a file or the key itself), password, subject.</summary>
		public void SetClientKey(int storeType, string store, string password, string subject)
		{
			session.SetCertificate(new HostKey(storeType, SecurityHelpers.ReadSettingBytes(store), password, subject));
		}

		public void SetTimeout(int value) { timeout = value; }
		public int GetTimeout() { return timeout; }
		public void SetFirewallPort(int value) { firewallPort = value; }
		public void SetFirewallHost(string value) { firewallHost = value; }
		public void SetFirewallUser(string value) { firewallUser = value; }
		public void SetFirewallPassword(string value) { firewallPassword = value; }
		public void SetFirewallType(int value) { firewallType = value; }

		/// <summary>Reads a "Name" or sets a "Name=Value" setting of the session.</summary>
		public string Config(string option) { return session.ReadOption(new ConnectionOption(option)); }

		public bool IsConnected() { return session.IsConnected(); }

		/// <summary>Connects (true) or disconnects (false).</summary>
		public void SetConnected(bool connect)
		{
			if (connect)
			{
				session.SetRemoteHost(sshHost);
				session.SetRemotePort(sshPort);
				session.SetTimeout(timeout);
				session.SetFirewall(firewallType, firewallHost, firewallPort, firewallUser, firewallPassword);
			}
			try
			{
				session.SetConnected(connect);
			}
			catch (SshException error)
			{
				// An error in what the server sent (a refused host key) closes the connection under the
				// waiting call; that error is the one to report.
				SshException cause = session.GetCloseError();
				if (cause != null) throw cause;
				throw error;
			}
		}

		/// <summary>Opens a direct-tcpip channel to host:port and gives its id.</summary>
		public string OpenChannel(string host, int port, string originHost, int originPort)
		{
			return session.OpenTunnelChannel(host, port, originHost, originPort);
		}

		public void Send(string channel, byte[] data) { session.SendChannelMessage(channel, data); }
		public void Send(string channel, byte[] data, int offset, int length) { Send(channel, ByteUtil.CopyRange(data, offset, length)); }

		/// <summary>Closes a channel.</summary>
		public void CloseChannel(string channel)
		{
			if (session.IsConnected()) session.CloseChannelById(channel);
		}

		/// <summary>Lets pending events run; the session's receiving thread hands data on by itself.</summary>
		public void DoEvents() { System.Threading.Thread.Sleep(0); }

		public void Dispose()
		{
			if (session.IsConnected()) session.SetConnected(false);
		}

		// session events, handed to the channel adapter

		void ISshEventSink.OnDisconnected(int code, string description) { if (owner != null) owner.OnDisconnected(code, description); }
		void ISshEventSink.OnDebugMessage(string message, int level, string data) { if (owner != null) owner.OnStatus(message); }
		void ISshEventSink.OnClosed(int code, string description) { }
		void ISshEventSink.OnError(int code, string message) { if (owner != null) owner.OnError(code, message); }
		void ISshEventSink.OnChannelOpened(string channelId) { if (owner != null) owner.OnChannelOpened(channelId); }
		void ISshEventSink.OnChannelClosed(string channelId) { if (owner != null) owner.OnChannelClosed(channelId); }
		void ISshEventSink.OnChannelEof(string channelId) { if (owner != null) owner.OnChannelEof(channelId); }
		void ISshEventSink.OnChannelData(string channelId, byte[] data) { if (owner != null) owner.OnChannelData(channelId, data); }
		void ISshEventSink.OnChannelRequest(string channelId, string requestType, byte[] data, bool[] handled) { }
		void ISshEventSink.OnUnknownRequest(string channelId, string requestType, byte[] data) { }
		void ISshEventSink.OnChannelWritable(string channelId) { }
		void ISshEventSink.OnChannelOpenRequest(string channelType, string originator, byte[] data, bool[] accept) { accept[0] = false; }

		void ISshAuthListener.OnAuthMethods(string[] methods) { if (owner != null) owner.OnAuthMethods(methods); }
		void ISshAuthListener.OnLog(string message) { if (owner != null) owner.OnStatus(message); }
		void ISshAuthListener.OnPrompt(string name, string instruction, string prompt, string[] response, bool echo) { }

		void ISshAuthListener.OnHostKeyVerify(byte[] hostKey, string fingerprint, string keyAlgorithm, string certSubject, string certIssuer, string status, bool[] accept)
		{
			if (owner != null) owner.ValidateHostKey(hostKey, fingerprint, keyAlgorithm, certSubject, certIssuer, status, accept);
		}
	}
}
