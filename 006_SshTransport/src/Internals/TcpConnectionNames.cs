/*
 * Gives TcpConnection's socket settings short method names, and each one is a single call to the
 * matching getter or setter elsewhere in the partial class, with no state or logic of its own. The
 * names overload by signature, so the getter and setter that share a name can belong to different
 * settings.
 */
namespace SshTransport
{
	/// <summary>
	/// The settings of TcpConnection under the names its client (FirewallTcpClient, through
	/// ITcpConnection and ForwardingConnection) calls them.
	/// </summary>
	internal partial class TcpConnection
	{
		public bool NL() { return GetBlocking(); }
		public void Nx(bool value) { SetBlocking(value); }
		public void NN(string host) { SetLocalHost(host); }
		public string NJ() { return GetLocalHost(); }
		public void NW(int port) { SetLocalPort(port); }
		public int Nu() { return GetLocalPort(); }
		public void NI(bool value) { SetUseIPv6(value); }
		public bool Ne() { return GetUseIPv6(); }
		public void Nk(int version) { SetIPVersion(version); }
		public void Ng(string host) { SetRemoteHost(host); }
		public void NM(int port) { SetRemotePort(port); }
		public void Nt(bool value) { SetLinger(value); }
		/// <summary>
		/// This overloads NW(int) above, which sets the local port; the parameterless form reads
		/// whether linger is on, not the port.
		/// </summary>
		public bool NW() { return GetLingerEnabled(); }
		public void NB(int value) { SetLingerTime(value); }
		/// <summary>
		/// Ng() reads the linger time while Ng(string) sets the remote host, so the argument list
		/// alone picks the setting.
		/// </summary>
		public int Ng() { return GetLingerTime(); }
		public void NZ(bool value) { ApplyKeepAlive(value); }
		public bool NI() { return GetKeepAlive(); }
		public void Wd(int value) { SetKeepAliveTime(value); }
		public int Nk() { return GetKeepAliveTime(); }
		public void WQ(int value) { SetKeepAliveInterval(value); }
		public int Nt() { return GetKeepAliveInterval(); }
		public void WY(int value) { SetReceiveBufferSize(value); }
		public int NB() { return GetReceiveBufferSize(); }
		public void Wv(int value) { SetSendBufferSize(value); }
		public int Na() { return GetSendBufferSize(); }
		/// <summary>RecvBufferSize: the size of the receive buffers.</summary>
		public int U() { return GetReceiveBufferLength(); }
		public void l(int size) { ResizeReceiveBuffers(size); }
	}
}
