/*
 * Holds the packets of one server response in arrival order. When bound to a messenger, it fetches
 * the next batch once they run out.
 */
using System.Collections.Generic;

namespace SshTransport
{
	internal class ResponsePackets
	{
		private MySqlMessenger messenger;

		private LinkedList<byte[]> packets;

		public ResponsePackets()
		{
			this.packets = new LinkedList<byte[]>();
		}

		internal ResponsePackets(MySqlMessenger owner)
		{
			this.messenger = owner;
			this.packets = new LinkedList<byte[]>();
		}

		public void Enqueue(byte[] packet)
		{
			this.packets.AddLast(packet);
		}

		public byte[] ReadNext(bool wait)
		{
			return this.DequeueOrFetch(wait, false);
		}

		/// <summary>
		/// Returns the first packet, removing it unless peek is set. On an empty list, wait false
		/// yields null; wait true blocks in ReadResponse, adopts the new batch's list and tries
		/// again.
		/// </summary>
		public byte[] DequeueOrFetch(bool wait, bool peek)
		{
			if (this.packets.Count > 0)
			{
				byte[] value = this.packets.First.Value;
				if (!peek)
				{
					this.packets.RemoveFirst();
				}
				return value;
			}
			byte[] result;
			if (!wait)
			{
				result = null;
			}
			else
			{
				ResponsePackets response = this.messenger.ReadResponse();
				this.packets = response.packets;
				result = this.DequeueOrFetch(wait, peek);
			}
			return result;
		}

		/// <summary>
		/// Handing a packet back lowers the receiver's queued-byte count and may let a paused
		/// receiving thread resume.
		/// </summary>
		public void ReturnToOwner(byte[] packet)
		{
			this.messenger.ReturnReceiveBuffer(packet);
		}

		public void ResetReceiverState()
		{
			this.messenger.GetReceiver().ReleaseOwnerBuffers();
		}

		public LinkedList<byte[]> GetPackets()
		{
			return this.packets;
		}
	}
}
