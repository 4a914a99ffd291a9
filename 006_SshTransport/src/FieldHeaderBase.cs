/*
 * Base for packet classes; it reads the packet length and sequence number from a PacketReader.
 */
namespace SshTransport
{
	internal class FieldHeaderBase
	{
		private int packetLength;

		private byte sequenceNumber;

		public FieldHeaderBase()
		{
			packetLength = 0;
			sequenceNumber = 0;
		}

		public int ReadHeader(PacketReader packet)
		{
			int result = 0;
			// The length read has to come before the sequence byte.
			packetLength = packet.ReadUInt24();
			sequenceNumber = (byte)packet.ReadByte();
			int result2 = result;
			return result2;
		}
	}
}
