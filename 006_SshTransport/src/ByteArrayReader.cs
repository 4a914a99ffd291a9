/*
 * Reads from an in-memory byte array, with position holding the index of the last byte read (-1
 * before any read), so the next byte is at position + 1. A null source reads as empty.
 */
namespace SshTransport
{
	internal class ByteArrayReader : BinaryReaderBase
	{
		private byte[] data;

		private int position;

		private static byte[] EmptyData = new byte[0];

		private int length;

		private int markPosition;

		public ByteArrayReader(byte[] source)
		{
			markPosition = -1;
			position = -1;
			if (source != null)
			{
				data = source;
				length = source.Length;
			}
			else
			{
				data = EmptyData;
				length = 0;
			}
		}

		public override void Mark()
		{
			markPosition = position;
		}

		/// <summary>
		/// Returns to the mark only if one is set, and clears the mark either way.
		/// </summary>
		public override void Reset()
		{
			if (markPosition > -1)
			{
				position = markPosition;
			}
			markPosition = -1;
		}

		/// <summary>
		/// Stores one less so the next read starts at newPosition: SetPosition(4) makes ReadByte
		/// return data[4].
		/// </summary>
		public override void SetPosition(int newPosition)
		{
			position = newPosition - 1;
		}

		public override int GetRemainingLength()
		{
			return length - (position + 1);
		}

		public override bool HasRemaining()
		{
			return position + 1 < length;
		}

		public override void Skip(int count)
		{
			position += count;
		}

		public override int ReadByte()
		{
			return 255 & data[position = position + 1];
		}

		public override int ReadRaw(byte[] target, int offset, int count)
		{
			ArrayUtil.Copy(data, position + 1, target, offset, count);
			position += count;
			return count;
		}
	}
}
