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
	/// The SSH client under SshChannel: holds the SSH host (l), port (i), user (z), password (K),
	/// client certificate (P) and timeout (Mw), and opens direct-tcpip channels (i(host, port, ...)).
	/// The SSH session itself (SshClientSession over SshTransportBase) is not in this build yet,
	/// so connecting reports that the tunnel is not available.
	/// </summary>
	internal sealed class SshEngine : IDisposable
	{
		private readonly SshChannelBase owner;
		private string sshHost;
		private int sshPort = 22;
		private string sshUser;
		private string sshPassword;
		private int timeout = 30;
		private bool connected;

		public SshEngine(SshChannelBase owner) { this.owner = owner; }

		public void l(string value) { sshHost = value; }
		public void i(int value) { sshPort = value; }
		public void z(string value) { sshUser = value; }
		public void K(string value) { sshPassword = value; }
		public void P(int storeType, string store, string password, string subject) { }
		public void Mw(int value) { timeout = value; }
		public int n() { return timeout; }
		public void n(int value) { }
		public void X(string value) { }
		public void E(string value) { }
		public void D(string value) { }
		public void c(int value) { }
		public string MX(string option) { return ""; }
		public bool m() { return connected; }

		/// <summary>Connects (true) or disconnects (false).</summary>
		public void w(bool connect)
		{
			if (connect)
			{
				throw new SerializationException("SSH", "The SSH tunnel to " + sshHost + ":" + sshPort + " is not available in this build.");
			}
			connected = false;
		}

		public string i(string host, int port, string originHost, int originPort)
		{
			throw new SerializationException("SSH", "The SSH tunnel to " + sshHost + ":" + sshPort + " is not available in this build.");
		}

		public void O(string channel, byte[] data) { E(channel, data, 0, data.Length); }
		public void E(string channel, byte[] data, int offset, int length)
		{
			throw new SerializationException("SSH", "The SSH channel is not open.");
		}
		public void Mc(string channel) { }
		public void i() { }
		public void K() { }
		public void Dispose() { connected = false; }
	}
}
