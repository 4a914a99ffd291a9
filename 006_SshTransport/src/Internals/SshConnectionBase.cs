using System;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace SshTransport
{
	/// <summary>
	/// The TCP connection under the SSH transport (SshTransportBase), over the part's socket client
	/// (SocketEngine): connects to the remote host and port (SetSocketConnected(true, true), GetRemoteHost, tW, SetRemotePort), sends
	/// (Send, SendNoWait), and hands received bytes on: in line mode (SetLineMode(true)) to the line reader ReadLine, else,
	/// while data is accepted (SetAcceptData), to OnDataIn. Waiting (WaitForData) and every state change go through the lock
	/// dnx, which the receiving thread takes too.
	/// </summary>
	internal abstract class SshConnectionBase
	{
		protected internal readonly object dnx = new object();

		/// <summary>Milliseconds in a second (idle times are kept in seconds).</summary>
		protected internal int B = 1000;

		private SocketEngine engine;
		private string remoteHost = "";
		private int remotePort;
		private int timeout = 60;
		private bool lineMode;
		private bool acceptData = true;
		private byte[] endOfLine = SshConstants.dnr;
		private readonly MemoryStream held = new MemoryStream();
		private Timer idleTimer;
		private long idleStart;
		private int firewallType;
		private string firewallHost, firewallUser, firewallPassword;
		private int firewallPort;
		private bool tcpKeepAlive, linger;
		private int inBufferSize;
		private SshException closeError;
		private long lastReceived;

		public SshConnectionBase(object owner, Socket socket, object context)
		{
		}

		public virtual void SetEventTargets(object target) { }
		public virtual void ClearEventTargets() { }
		public virtual void OnDebugMessage(string message, int level, string data, string extra) { }
		public virtual void OnErrorMessage(int code, string message) { }
		public virtual void OnClosed(int code, string description) { }
		public virtual void OnDisconnectEvent(int code, string description) { }

		/// <summary>Called when blocked output can be sent again (sends here never block).</summary>
		public virtual void OnReadyToSend() { }

		/// <summary>Called with the received bytes while they are accepted and not read as lines.</summary>
		public virtual void OnDataIn(byte[] data, bool endOfData) { }

		/// <summary>Called every second while connected (StartIdleTimer starts the timer).</summary>
		internal virtual void OnIdleTimeout(int elapsed) { }

		/// <summary>Reads or sets a "Name=Value" configuration setting; none of its own.</summary>
		protected internal virtual string ReadOption(IConnectionOptions option) { return ""; }

		/// <summary>Back to the settings of a new connection.</summary>
		public virtual void ResetSession()
		{
			SetSocketConnected(false, false);
			timeout = 60;
			lineMode = false;
			acceptData = true;
			endOfLine = SshConstants.dnr;
		}

		/// <summary>Closes the connection.</summary>
		internal virtual void CloseConnection() { SetSocketConnected(false, false); }

		// settings

		public void SetRemoteHost(string value) { remoteHost = value ?? ""; }
		public void SetRemotePort(int value) { remotePort = value; }
		public string GetRemoteHost() { return remoteHost; }
		public int tW() { return remotePort; }

		/// <summary>The remote host's address once connected.</summary>
		public string GetRemoteAddress()
		{
			try { return System.Net.Dns.GetHostAddresses(remoteHost)[0].ToString(); }
			catch (Exception) { return remoteHost; }
		}

		/// <summary>Timeout in seconds (0: none).</summary>
		public void SetTimeout(int value) { timeout = value; }
		public int GetTimeout() { return timeout; }

		public void SetLinger(bool value) { linger = value; }
		public void SetInBufferSize(int value) { inBufferSize = value; }
		public void SetTcpKeepAlive(bool value) { tcpKeepAlive = value; }

		/// <summary>Accepts received data (true) or holds it until accepted.</summary>
		public void SetAcceptData(bool value)
		{
			acceptData = value;
			DeliverHeld();
		}

		/// <summary>Line mode: received bytes wait for ReadLine instead of going to OnDataIn.</summary>
		public void SetLineMode(bool value)
		{
			lock (dnx)
			{
				lineMode = value;
				DeliverHeld();
			}
		}

		/// <summary>Whether received bytes go to OnDataIn (not in line mode, data accepted).</summary>
		public bool IsDeliveringData() { return !lineMode && acceptData; }

		/// <summary>The line end that SendLine writes and ReadLine reads up to.</summary>
		public void SetEndOfLine(byte[] value) { endOfLine = value ?? SshConstants.k; }

		/// <summary>Compares two texts ignoring case (0 when equal).</summary>
		public int CompareIgnoreCase(string a, string b) { return string.Compare(a, b, StringComparison.OrdinalIgnoreCase); }

		/// <summary>Whether logged user-authentication requests have their password masked.</summary>
		public bool MasksPasswords() { return true; }

		/// <summary>Applies a "Name=Value" setting.</summary>
		public string ApplySetting(string setting) { return ReadOption(new ConnectionOption(setting)); }

		/// <summary>The firewall the connection goes through (type 1 HTTP tunnel, 2 SOCKS4, 3 SOCKS5).</summary>
		public void SetFirewall(int type, string host, int port, string user, string password)
		{
			firewallType = type;
			firewallHost = host;
			firewallPort = port;
			firewallUser = user;
			firewallPassword = password;
		}

		// connection

		public bool IsConnected() { return engine != null && engine.IsConnected(); }

		/// <summary>Connects (true) or disconnects (false).</summary>
		public void SetSocketConnected(bool connect, bool wait)
		{
			if (!connect)
			{
				StopTimer();
				SocketEngine open = engine;
				if (open != null && open.IsConnected()) open.SetConnected(false);
				return;
			}
			lock (dnx)
			{
				if (IsConnected()) return;
				closeError = null;
				lastReceived = ByteUtil.NowMillis();
				engine = new SocketEngine(new Listener(this));
				engine.SetHost(remoteHost);
				engine.SetPort(remotePort);
				engine.SetTimeout(timeout);
				if (firewallType != 0 && !string.IsNullOrEmpty(firewallHost))
				{
					engine.SetFirewallHost(firewallHost);
					engine.SetFirewallPort(firewallPort);
					engine.SetFirewallUser(firewallUser);
					engine.SetFirewallPassword(firewallPassword);
					engine.SetFirewallType(firewallType);
				}
				try
				{
					engine.SetConnected(true);
				}
				catch (Exception error)
				{
					throw new SshException(error, 1001, "Cannot connect to " + remoteHost + ":" + remotePort + ": " + error.Message);
				}
			}
		}

		public void SetSocketConnected(bool connect) { SetSocketConnected(connect, true); }

		/// <summary>Drops the bytes held from an earlier connection.</summary>
		public void ClearHeld()
		{
			lock (dnx) { held.SetLength(0); }
		}

		/// <summary>Starts the idle timer (OnIdleTimeout every second).</summary>
		public void StartIdleTimer()
		{
			StopTimer();
			idleStart = ByteUtil.NowMillis();
			idleTimer = new Timer(state =>
			{
				lock (dnx)
				{
					if (!IsConnected()) return;
					try { OnIdleTimeout((int)((ByteUtil.NowMillis() - idleStart) / 1000)); }
					catch (Exception error) { OnErrorMessage(SshException.GetCode(error), SshException.GetMessage(error)); }
				}
			}, null, 1000, 1000);
		}

		private void StopTimer()
		{
			Timer timer = idleTimer;
			idleTimer = null;
			if (timer != null) timer.Dispose();
		}

		/// <summary>
		/// Waits until received data or a state change wakes it, or the timeout ends. A caller that
		/// holds the lock dnx has checked its condition under it and waits the whole timeout; one that
		/// doesn't waits in short steps (its condition may change before it gets the lock) and times
		/// out when nothing has arrived for the timeout.
		/// </summary>
		protected internal void WaitForData()
		{
			if (Monitor.IsEntered(dnx))
			{
				int wait = timeout > 0 ? timeout * 1000 : Timeout.Infinite;
				if (!Monitor.Wait(dnx, wait)) throw TimedOut();
				return;
			}
			lock (dnx)
			{
				Monitor.Wait(dnx, 50);
				if (timeout > 0 && ByteUtil.NowMillis() - lastReceived > timeout * 1000L) throw TimedOut();
			}
		}

		private SshException TimedOut()
		{
			return new SshException(301, "Timeout: no answer from the SSH server in " + timeout + " seconds.");
		}

		// sending

		public void Send(byte[] data, int offset, int count)
		{
			try
			{
				engine.Send(data, offset, count);
			}
			catch (Exception error)
			{
				throw new SshException(error, 1000, "Cannot send: " + error.Message);
			}
		}

		/// <summary>Sends without waiting for the peer (the socket write completes at once here).</summary>
		public void SendNoWait(byte[] data, int offset, int count, int flags) { Send(data, offset, count); }

		public void Send(byte[] data, int flags) { Send(data, 0, data.Length); }

		/// <summary>Bytes of the last send that went out before it blocked (sends never block here).</summary>
		public int GetPartialSendLength() { return 0; }

		/// <summary>Sends a text line.</summary>
		public void SendLine(string line)
		{
			byte[] text = System.Text.Encoding.ASCII.GetBytes(line);
			byte[] data = new byte[text.Length + endOfLine.Length];
			Array.Copy(text, data, text.Length);
			Array.Copy(endOfLine, 0, data, text.Length, endOfLine.Length);
			Send(data, 0, data.Length);
		}

		/// <summary>Reads a line (without its end) of at most max bytes, waiting for it.</summary>
		public string ReadLine(int max)
		{
			lock (dnx)
			{
				while (true)
				{
					byte[] data = held.ToArray();
					int end = IndexOf(data, endOfLine);
					if (end >= 0 || data.Length >= max)
					{
						int length = end >= 0 ? Math.Min(end, max) : max;
						int skip = end >= 0 && end <= max ? end + endOfLine.Length : length;
						held.SetLength(0);
						held.Write(data, skip, data.Length - skip);
						return System.Text.Encoding.ASCII.GetString(data, 0, length);
					}
					if (!IsConnected())
					{
						throw new SshException(1001, "The connection closed before a line was read.");
					}
					WaitForData();
				}
			}
		}

		private static int IndexOf(byte[] data, byte[] pattern)
		{
			if (pattern.Length == 0) return -1;
			for (int index = 0; index + pattern.Length <= data.Length; index++)
			{
				int match = 0;
				while (match < pattern.Length && data[index + match] == pattern[match]) match++;
				if (match == pattern.Length) return index;
			}
			return -1;
		}

		// errors

		/// <summary>Reports an error that leaves the connection open.</summary>
		public void ReportError(SshException error) { OnErrorMessage(error.GetErrorCode(), error.Message); }

		public void ReportError(int code, string message) { OnErrorMessage(code, message); }

		/// <summary>Reports an error in the received data and closes the connection; GetCloseError keeps it.</summary>
		public void CloseOnError(SshException error)
		{
			closeError = error;
			OnErrorMessage(error.GetErrorCode(), error.Message);
			SetSocketConnected(false, false);
		}

		/// <summary>The error in the received data that closed the last connection, if one did.</summary>
		public SshException GetCloseError() { return closeError; }

		// receiving

		private void DeliverHeld()
		{
			lock (dnx)
			{
				if (!IsDeliveringData() || held.Length == 0) return;
				byte[] data = held.ToArray();
				held.SetLength(0);
				OnDataIn(data, false);
				Monitor.PulseAll(dnx);
			}
		}

		private void Received(byte[] data)
		{
			lock (dnx)
			{
				// Bytes read before a close that another thread has made since are of no use.
				if (!IsConnected()) return;
				lastReceived = ByteUtil.NowMillis();
				if (IsDeliveringData() && held.Length == 0)
				{
					OnDataIn(data, false);
				}
				else
				{
					held.Write(data, 0, data.Length);
					DeliverHeld();
				}
				Monitor.PulseAll(dnx);
			}
		}

		private void Closed(int code, string description)
		{
			StopTimer();
			lock (dnx)
			{
				OnDisconnectEvent(code, description);
				OnClosed(code, description);
				Monitor.PulseAll(dnx);
			}
		}

		/// <summary>Takes the socket client's events to the connection.</summary>
		private sealed class Listener : IConnectionListener
		{
			private readonly SshConnectionBase owner;

			public Listener(SshConnectionBase owner) { this.owner = owner; }

			public void OnConnected(int statusCode, string description) { }
			public void OnServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) { }
			public void OnDataIn(byte[] data, bool end) { owner.Received(data); }
			public void OnConnectionStatus(string connectionEvent, int statusCode, string description) { }
			public void OnDisconnected(int statusCode, string description) { owner.Closed(statusCode, description); }
			public void OnError(int errorCode, string description) { owner.OnErrorMessage(errorCode, description); }
			public void OnReady() { }
			public void OnSslStatus(string message) { }
		}
	}
}
