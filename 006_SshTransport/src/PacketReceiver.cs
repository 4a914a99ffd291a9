/*
 * Reassembles a byte stream into length-prefixed packets and queues them for a reader, with flow
 * control between the receiving thread and the consumer. ProcessIncoming appends each chunk to a
 * growing buffer, cuts off every complete packet and pulses waiters. HasPendingPackets,
 * WaitForResume and DrainPackets let the reader wait for packets and collect them, sharing one
 * lock with ProcessIncoming and ReturnBuffer. Bytes are counted on arrival and uncounted in
 * ReturnBuffer. Passing the high-water mark pauses the receiving thread until returns drop the
 * count below the low-water mark.
 */
using System;
using System.Threading;

namespace SshTransport
{
	internal sealed class PacketReceiver
	{
		/// <summary>
		/// 64 MiB floor for the high-water mark set by ConfigureBufferLimits.
		/// </summary>
		private static readonly long minBufferBytes = 67108864L;

		public static readonly long maxQueueBytes = 536870912L;

		public static readonly int poolThreshold = 1024;

		/// <summary>
		/// Default high-water mark of 384 MiB; the default low-water mark is one eighth of it, 48
		/// MiB.
		/// </summary>
		public static int defaultBufferBytes = 402653184;

		private PacketQueue<byte[]> packets;

		private byte[] buffer;

		private int bufferLength;

		/// <summary>
		/// Total length of the packet at the start of the buffer once its header has been read, or
		/// -1 while no header is decoded.
		/// </summary>
		private int pendingPacketLength;

		private BufferPool bufferPool;

		private object syncRoot = new object();

		private bool paused = false;

		private int queuedBytes = 0;

		private int timeout = 0;

		private long maxPacketSize = PacketParser.MaxQueuedPacketSize;

		private int highWaterMark = defaultBufferBytes;

		private int lowWaterMark = defaultBufferBytes / 8;

		public PacketReceiver()
		{
			this.packets = null;
			this.buffer = null;
			this.bufferLength = 0;
			this.pendingPacketLength = -1;
		}

		public void ConfigureBufferLimits(int limit)
		{
			// For example, a limit of 100 MiB gives a high mark of 100 MiB and a low mark of
			// max(12.5 MiB, 16 MiB) = 16 MiB. A limit under 64 MiB is raised to 64 MiB.
			this.highWaterMark = Math.Max(limit, (int)minBufferBytes);
			this.lowWaterMark = Math.Max(limit / 8, 16777216);
		}

		public void ApplyLimits(int limit, long size)
		{
		}

		public void SetTimeout(int value)
		{
			this.timeout = value;
		}

		public void ReleaseOwnerBuffers()
		{
			bool flag = this.bufferPool != null;
			if (flag)
			{
				this.bufferPool.Clear();
			}
		}

		public bool HasPendingPackets()
		{
			bool result;
			object syncObject;
			Monitor.Enter(syncObject = this.syncRoot);
			try
			{
				result = (this.packets != null && this.packets.GetCount() > 0);
			}
			finally
			{
				Monitor.Exit(syncObject);
			}
			return result;
		}

		/// <summary>
		/// A pending pause is cleared and the call returns at once. Otherwise, if nothing is
		/// queued, it waits on the lock until the configured timeout passes or ProcessIncoming
		/// pulses.
		/// </summary>
		public void WaitForResume()
		{
			object syncObject;
			Monitor.Enter(syncObject = this.syncRoot);
			try
			{
				bool flag = this.paused;
				if (flag)
				{
					this.paused = false;
				}
				else if (this.packets == null || this.packets.GetCount() == 0)
				{
					SecurityHelpers.Wait(this.syncRoot, this.timeout);
				}
			}
			finally
			{
				Monitor.Exit(syncObject);
			}
		}

		public void ProcessIncoming(byte[] data, int offset, int count)
		{
			// Sleeps outside the lock in 50 ms steps, so ReturnBuffer can take the lock and clear
			// the pause.
			while (this.paused)
			{
				try
				{
					Thread.Sleep(50);
				}
				catch (Exception)
				{
				}
			}
			object syncObject;
			Monitor.Enter(syncObject = this.syncRoot);
			try
			{
				this.queuedBytes += count;
				bool flag = (this.queuedBytes > this.highWaterMark);
				if (flag)
				{
					this.paused = true;
				}
				flag = (this.packets == null);
				if (flag)
				{
					this.packets = new PacketQueue<byte[]>();
				}
				this.AppendToBuffer(data, offset, count);
				int i = 0;
				while (i < this.bufferLength)
				{
					int num = this.bufferLength - i;
					int num2 = this.pendingPacketLength;
					if (num2 == -1 && num >= 3)
					{
						int num3 = (int)((byte)(255 & this.buffer[i]));
						int num4 = (int)((byte)(255 & this.buffer[i + 1]));
						int num5 = (int)((byte)(255 & this.buffer[i + 2]));
						// The header is a three-byte little-endian payload length plus one more
						// byte, so the full packet is payload + 4; bytes 05 00 00 give a 9-byte
						// packet. With fewer than 3 bytes the header cannot be read, and the loop
						// waits for more data.
						num2 = ((num5 << 16 | num4 << 8 | num3) + 3 + 1);
					}
					if (num2 == -1)
					{
						break;
					}
					if (num2 <= num)
					{
						// The size limit is checked only once the whole packet has arrived.
						flag = (num2 > this.maxPacketSize);
						if (flag)
						{
							throw LocalizedMessages.CreateException(null, "Packet larger than {0} bytes are not supported.", new object[]
							{
								this.maxPacketSize
							});
						}
						byte[] value = this.CopyPacket(this.buffer, i, num2);
						this.packets.Add(value);
						SecurityHelpers.PulseAll(this.syncRoot);
						i += num2;
						this.pendingPacketLength = -1;
						// Because i is always 0 when num is computed, the remainder after the
						// packet is bufferLength minus packet length. It is moved to the front so
						// the next header starts at index 0.
						this.CompactBuffer(i, num - i);
						i = 0;
					}
					else
					{
						// An incomplete packet keeps its decoded length, so the next call does not
						// reread the header.
						this.pendingPacketLength = num2;
						break;
					}
				}
			}
			finally
			{
				Monitor.Exit(syncObject);
			}
		}

		public void ReturnBuffer(byte[] packet)
		{
			object syncObject;
			Monitor.Enter(syncObject = this.syncRoot);
			bool flag;
			try
			{
				// Subtracts the packet's array length. Only arrays of at least poolThreshold bytes
				// go back to the pool, matching the rule in CopyPacket.
				this.queuedBytes -= packet.Length;
				flag = (this.queuedBytes < this.lowWaterMark);
				if (flag)
				{
					this.paused = false;
				}
			}
			finally
			{
				Monitor.Exit(syncObject);
			}
			flag = (this.bufferPool != null);
			if (flag)
			{
				flag = (packet.Length >= PacketReceiver.poolThreshold);
				if (flag)
				{
					this.bufferPool.Return(packet);
				}
			}
		}

		private void CompactBuffer(int start, int length)
		{
			ArrayUtil.Copy(this.buffer, start, this.buffer, 0, length);
			this.bufferLength = length;
		}

		private byte[] CopyPacket(byte[] originalBuffer, int offsetInBuffer, int packetLength)
		{
			bool flag = this.bufferPool == null || packetLength < PacketReceiver.poolThreshold;
			byte[] array;
			if (flag)
			{
				array = new byte[packetLength];
			}
			else
			{
				array = this.bufferPool.Take(packetLength);
			}
			ArrayUtil.Copy(originalBuffer, offsetInBuffer, array, 0, packetLength);
			return array;
		}

		private void AppendToBuffer(byte[] data, int offset, int count)
		{
			bool flag = this.buffer == null;
			if (flag)
			{
				// The first allocation takes the full length of the incoming array, not just
				// count.
				this.buffer = new byte[data.Length];
				ArrayUtil.Copy(data, offset, this.buffer, 0, count);
				this.bufferLength = count;
			}
			else
			{
				// Appending in place needs strictly more room than the bytes already used;
				// otherwise an exact-size array replaces the buffer.
				flag = (this.bufferLength + count < this.buffer.Length);
				if (flag)
				{
					ArrayUtil.Copy(data, offset, this.buffer, this.bufferLength, count);
					this.bufferLength += count;
				}
				else
				{
					byte[] destinationArray = new byte[this.bufferLength + count];
					ArrayUtil.Copy(this.buffer, 0, destinationArray, 0, this.bufferLength);
					ArrayUtil.Copy(data, offset, destinationArray, this.bufferLength, count);
					this.buffer = destinationArray;
					this.bufferLength = this.buffer.Length;
				}
			}
		}

		public void DrainPackets(ResponsePackets target)
		{
			object syncObject;
			Monitor.Enter(syncObject = this.syncRoot);
			try
			{
				bool flag = this.packets != null;
				if (flag)
				{
					for (int i = 0; i < this.packets.GetCount(); i++)
					{
						target.Enqueue(this.packets.GetAt(i));
					}
					this.packets.Clear();
				}
			}
			finally
			{
				Monitor.Exit(syncObject);
			}
		}

		public void Reset()
		{
			// Discards queued packets and buffered bytes but keeps the buffer array, the paused
			// flag and the queued-byte count.
			this.packets = null;
			this.bufferLength = 0;
			this.pendingPacketLength = -1;
		}
	}
}
