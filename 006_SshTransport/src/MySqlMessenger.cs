/*
 * Carries request bytes to a database server over a socket facade that can tunnel through SSH, and
 * collects the replies as framed packets. Outgoing bytes go through SendRequest to the socket.
 * Incoming bytes arrive at HandleDataIn, because this instance is the socket's data sink, and a
 * shared PacketReceiver splits them into packets. ReadResponse blocks until that receiver holds
 * packets, then moves them into a new ResponsePackets that can call back here for more. A parse
 * failure during receipt is recorded in a status field, and the waiting reader turns it into an
 * exception.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace SshTransport
{
	internal sealed class MySqlMessenger : IDataSink
	{
		/// <summary>
		/// Set to 3 when incoming data cannot be parsed and back to 0 at the start of each request;
		/// ReadResponse checks it while waiting.
		/// </summary>
		private int status;

		private PacketReceiver receiver;

		/// <summary>
		/// Last response built by ReadResponse, handed out by GetCurrentResponse.
		/// </summary>
		private ResponsePackets currentResponse;

		private SqlLogger tracer;

		private string pattern;

		private SocketFacade socket;

		/// <summary>
		/// Remembered from SetUseSsh so SetConnected knows whether to reset or flush the socket
		/// around connection changes.
		/// </summary>
		private bool tunnelEnabled;

		public MySqlMessenger(string host, int port)
		{
			this.socket = new SocketFacade(host, port);
			this.socket.Config("ReduceMemoryAllocation=true");
			// Registers this instance as the sink for received data, so bytes read by the socket
			// arrive in HandleDataIn.
			this.socket.SetDataSink(this);
			this.receiver = new PacketReceiver();
			this.currentResponse = null;
			this.pattern = "*";
			this.socket.Config("SSLEnabledProtocols=192");
		}

		public PacketReceiver GetReceiver()
		{
			return this.receiver;
		}

		public void ReturnReceiveBuffer(byte[] packet)
		{
			this.receiver.ReturnBuffer(packet);
		}

		/// <summary>
		/// After the transport mode is switched, this instance is registered again as data sink so
		/// received bytes keep reaching HandleDataIn.
		/// </summary>
		public void SetUseSsh(bool value)
		{
			this.tunnelEnabled = value;
			this.socket.SwitchToSsh(value);
			this.socket.SetDataSink(this);
		}

		public void SetConnectionHandler(IConnectionListener listener)
		{
			this.socket.SetListener(listener);
		}

		public void SetSshHost(string value)
		{
			this.socket.SetSshHost(value);
		}

		public void SetSshPort(int value)
		{
			this.socket.SetSshPort(value);
		}

		public void SetSshUser(string value)
		{
			this.socket.SetSshUser(value);
		}

		public void SetSshPassword(string value)
		{
			this.socket.SetSshPassword(value);
		}

		public void SetSshFingerprint(string value)
		{
			this.socket.SetSshFingerprint(value);
		}

		public void SetSshClientCert(int storeType, string store, string password, string subject)
		{
			this.socket.SetSshClientCert(storeType, store, password, subject);
		}

		public void SetSslServerCert(string value)
		{
			this.socket.SetSslServerCert(value);
		}

		public void SetTracer(SqlLogger logger)
		{
			this.tracer = logger;
			this.socket.SetLogger(logger);
		}

		/// <summary>
		/// Runs on the receiving side and hands each chunk to the packet receiver, which sleeps
		/// while it is paused over its high-water mark. A SerializationException does not
		/// propagate: it sets status to 3, so the thread waiting in ReadResponse stops with a parse
		/// error.
		/// </summary>
		public void HandleDataIn(byte[] data, bool complete, int offset, int count)
		{
			bool flag = this.tracer != null;
			if (flag)
			{
				this.tracer.Log(2, "MySqlMessenger", "DataIn");
				this.tracer.Log(3, "MySqlMessenger", "Length: " + ((data != null) ? data.Length : 0));
			}
			try
			{
				flag = (this.tracer != null);
				if (flag)
				{
					this.tracer.LogHexDump(100, "MySqlMessenger.FireDataIn", data, 0, -1);
				}
				this.receiver.ProcessIncoming(data, offset, count);
			}
			catch (SerializationException ex)
			{
				this.status = 3;
				flag = (this.tracer != null);
				if (flag)
				{
					this.tracer.Log(0, "Error: MySqlMessenger.FireDataIn", MySqlError.GetExceptionMessage(ex));
				}
			}
		}

		/// <summary>
		/// Waits until at least one complete packet is queued. On each pass it checks, in this
		/// order, for a parse failure, an expired deadline and a closed connection, and only then
		/// sleeps in WaitForResume. For example, a timeout of 30 puts the deadline 30000 ms after
		/// the call.
		/// </summary>
		public ResponsePackets ReadResponse()
		{
			// The deadline is the current time plus GetTimeout multiplied by 1000; the timeout fires
			// only when GetTimeout is positive, so zero waits without limit.
			long num = ArrayUtil.NowMillis() + 1000 * this.socket.GetTimeout();
			bool flag;
			while (!this.receiver.HasPendingPackets())
			{
				if (this.status == 3)
				{
					throw LocalizedMessages.CreateException("Receiving", "The received data could not be parsed.", new object[0]);
				}
				long num2 = ArrayUtil.NowMillis();
				if (num2 > num && this.socket.GetTimeout() > 0)
				{
					if (this.socket.IsConnected())
					{
						// On timeout the socket is flushed before the exception is thrown, but
						// only if it is still connected.
						this.socket.Flush();
					}
					throw LocalizedMessages.CreateException("Receiving", "The operation timed out.", new object[0]);
				}
				if (!this.socket.IsConnected())
				{
					throw LocalizedMessages.CreateException("Receiving", "The connection has been closed.", new object[0]);
				}
				this.receiver.WaitForResume();
			}
			// A fresh ResponsePackets is bound to this messenger so it can call ReadResponse again
			// when its packets run out; every packet queued so far is moved into it.
			this.currentResponse = new ResponsePackets(this);
			this.receiver.DrainPackets(this.currentResponse);
			// Hex dumps of each received packet are written only at trace level 3 or higher.
			if ((flag = (this.tracer != null && this.tracer.GetLevel() >= 3)))
			{
				IEnumerator<byte[]> enumerator = this.currentResponse.GetPackets().GetEnumerator();
				while (enumerator.MoveNext())
				{
					byte[] current = enumerator.Current;
					this.tracer.LogHexDump(3, "MySqlMessenger", current, 0, -1);
				}
			}
			return this.currentResponse;
		}

		public ResponsePackets SendRequest(byte[] data, bool waitForReply)
		{
			// Clearing the receiver and the status first drops queued packets and partial bytes
			// from an earlier exchange, so the reply read below belongs to this request.
			this.receiver.Reset();
			this.status = 0;
			bool flag = this.tracer != null;
			if (flag)
			{
				this.tracer.Log(3, "MySqlMessenger", "Send Begin.");
				this.tracer.Log(3, "MySqlMessenger", "Send Data Length: " + data.Length);
				this.tracer.LogHexDump(3, "MySqlMessenger", data, 0, -1);
			}
			flag = (this.tracer != null);
			if (flag)
			{
				this.tracer.Log(3, "MySqlMessenger", "Send Timeout: " + this.GetSendTimeout());
			}
			this.WriteBytes(data);
			flag = (this.tracer != null);
			if (flag)
			{
				this.tracer.Log(3, "MySqlMessenger", "Sent Length: " + this.GetSentLength());
			}
			ResponsePackets result;
			// Without waitForReply the method returns null and does not read; any reply stays in
			// the receiver.
			if (flag = waitForReply)
			{
				flag = (this.tracer != null);
				if (flag)
				{
					this.tracer.Log(3, "MySqlMessenger", "Sent Wait Single Reply.");
				}
				result = this.ReadResponse();
			}
			else
			{
				flag = (this.tracer != null);
				if (flag)
				{
					this.tracer.Log(3, "MySqlMessenger", "Send End.");
				}
				result = null;
			}
			return result;
		}

		public ResponsePackets GetCurrentResponse()
		{
			return this.currentResponse;
		}

		public string Config(string name)
		{
			return this.socket.Config(name);
		}

		public void SetConnectionName(string value)
		{
			this.socket.SetConnectionName(value);
		}

		public void SetHost(string value)
		{
			this.socket.SetTarget(value);
		}

		public void SetPort(int value)
		{
			this.socket.SetPort(value);
		}

		/// <summary>
		/// One value sets both the socket timeout and the receiver's wait timeout used in
		/// WaitForResume.
		/// </summary>
		public void SetTimeoutOption(int value)
		{
			this.socket.SetTimeoutMs(value);
			this.receiver.SetTimeout(value);
		}

		public void SetSslStartMode(string value)
		{
			this.socket.SetSslStartMode(value);
		}

		public void SetFirewallHost(string value)
		{
			this.socket.SetFirewallHost(value);
		}

		public void SetFirewallPort(int value)
		{
			this.socket.SetFirewallPort(value);
		}

		public void SetFirewallUser(string value)
		{
			this.socket.SetFirewallUser(value);
		}

		public void SetFirewallPassword(string value)
		{
			this.socket.SetFirewallPassword(value);
		}

		public void SetFirewallType(int value)
		{
			this.socket.SetFirewallType(value);
		}

		public void SetSslClientCert(int storeType, string store, string password, string subject)
		{
			this.socket.SetSslClientCert(storeType, store, password, subject);
		}

		/// <summary>
		/// Order matters for the tunnel. On connect the socket is connected first and then reset;
		/// on disconnect it is flushed before being disconnected. Without SSH only the connected
		/// state changes.
		/// </summary>
		public void SetConnected(bool value)
		{
			bool flag = value;
			if (flag)
			{
				this.socket.SetConnected(value);
				flag = this.tunnelEnabled;
				if (flag)
				{
					this.socket.Reset();
				}
			}
			else
			{
				flag = this.tunnelEnabled;
				if (flag)
				{
					this.socket.Flush();
				}
				this.socket.SetConnected(value);
			}
		}

		public void StartSsl()
		{
			this.socket.StartSsl();
		}

		public int GetSendTimeout()
		{
			return this.socket.GetTimeout();
		}

		public void WriteBytes(byte[] data)
		{
			this.socket.Send(data);
		}

		public int GetSentLength()
		{
			return this.socket.GetSentLength();
		}

		/// <summary>
		/// Feeds the given bytes into HandleDataIn as though they had been received, and returns
		/// true in every case.
		/// </summary>
		public bool TrySendData(byte[] data, int offset, int count)
		{
			this.HandleDataIn(data, true, offset, count);
			return true;
		}
	}
}
