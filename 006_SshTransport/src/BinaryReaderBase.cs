/*
 * Provides the decoding half of a byte reader. Subclasses supply positioning and ReadRaw, and this
 * class turns raw bytes into integers, floats, doubles and strings, little-endian for the plain
 * names and big-endian for the BigEndian names. Fixed-size reads go through GetBufferedBytes,
 * which fills one shared 128-byte buffer. The array a read works on is therefore overwritten by
 * the next read and must be decoded at once. The static helpers convert bytes already in memory
 * and need no reader.
 */
using System;
using System.IO;
using System.Text;

namespace SshTransport
{
	internal abstract class BinaryReaderBase : IByteReader
	{
		/// <summary>
		/// Reads of up to this many bytes reuse buffer; longer ones allocate a new array through
		/// ReadBytes.
		/// </summary>
		private readonly int bufferSize = 128;

		private byte[] buffer;

		public abstract void Mark();

		public abstract void Reset();

		public abstract void SetPosition(int position);

		public abstract int GetRemainingLength();

		public abstract bool HasRemaining();

		public abstract void Skip(int count);

		public abstract int ReadRaw(byte[] target, int offset, int count);

		protected BinaryReaderBase()
		{
			buffer = new byte[bufferSize];
		}

		public int ReadInto(byte[] target, int count)
		{
			return ReadRaw(target, 0, count);
		}

		public virtual int ReadByte()
		{
			byte[] array = GetBufferedBytes(1);
			return 255 & array[0];
		}

		public int ReadUInt16()
		{
			byte[] array = GetBufferedBytes(2);
			return (65280 & (array[1] << 8)) | (255 & array[0]);
		}

		public int ReadUInt24()
		{
			byte[] array = GetBufferedBytes(3);
			return (16711680 & (array[2] << 16)) | (65280 & (array[1] << 8)) | (255 & array[0]);
		}

		public int ReadUInt32()
		{
			byte[] array = GetBufferedBytes(4);
			// Byte 3 lands in the sign bit, so a top byte of 0x80 or more gives a negative int.
			// Bytes {04, 03, 02, 01} give 0x01020304.
			return ((int)(4278190080L & (array[3] << 24))) | (16711680 & (array[2] << 16)) | (65280 & (array[1] << 8)) | (255 & array[0]);
		}

		public long ReadInt64()
		{
			byte[] array = GetBufferedBytes(8);
			// The high four bytes are built as a ulong and the low four as a uint masked to 32
			// bits, so the low half can't sign-extend over the high half.
			return (long)((18374686479671623680uL & ((ulong)array[7] << 56)) | (71776119061217280uL & ((ulong)array[6] << 48)) | (280375465082880uL & ((ulong)array[5] << 40)) | (1095216660480uL & ((ulong)array[4] << 32))) | (4294967295L & ((uint)(4278190080u & ((uint)array[3] << 24)) | (16711680u & ((uint)array[2] << 16)) | (65280u & ((uint)array[1] << 8)) | (255u & array[0])));
		}

		public float ReadFloat()
		{
			byte[] array = GetBufferedBytes(4);
			// BitConverter uses the host byte order, so this reads little-endian on a
			// little-endian host. The BigEndian variants reverse the bytes before converting.
			return BytesToFloat(array, 0);
		}

		public double ReadDouble()
		{
			byte[] array = GetBufferedBytes(8);
			return BytesToDouble(array, 0);
		}

		public int ReadUInt16BigEndian()
		{
			byte[] array = GetBufferedBytes(2);
			return (65280 & (array[0] << 8)) | (255 & array[1]);
		}

		public int ReadUInt24BigEndian()
		{
			byte[] array = GetBufferedBytes(3);
			return (16711680 & (array[0] << 16)) | (65280 & (array[1] << 8)) | (255 & array[2]);
		}

		public int ReadUInt32BigEndian()
		{
			byte[] array = GetBufferedBytes(4);
			return ((int)(4278190080L & (array[0] << 24))) | (16711680 & (array[1] << 16)) | (65280 & (array[2] << 8)) | (255 & array[3]);
		}

		public long ReadInt64BigEndian()
		{
			byte[] array = GetBufferedBytes(8);
			return (long)((18374686479671623680uL & ((ulong)array[0] << 56)) | (71776119061217280uL & ((ulong)array[1] << 48)) | (280375465082880uL & ((ulong)array[2] << 40)) | (1095216660480uL & ((ulong)array[3] << 32))) | (4294967295L & ((uint)(4278190080u & ((uint)array[4] << 24)) | (16711680u & ((uint)array[5] << 16)) | (65280u & ((uint)array[6] << 8)) | (255u & array[7])));
		}

		public float ReadFloatBigEndian()
		{
			byte[] array = GetBufferedBytes(4);
			return BytesToFloatBigEndian(array, 0);
		}

		public double ReadDoubleBigEndian()
		{
			byte[] array = GetBufferedBytes(8);
			return BytesToDoubleBigEndian(array, 0);
		}

		public byte[] ReadBytes(int count)
		{
			byte[] bytes = new byte[count];
			_ = ReadInto(bytes, count);
			return bytes;
		}

		public virtual string ReadString(int count, Encoding encoding)
		{
			// For counts up to 128 the shared buffer is decoded straight away, before another read
			// can overwrite it.
			byte[] array = GetBufferedBytes(count);
			return DecodeString(array, 0, count, encoding);
		}

		public static float BytesToFloat(byte[] data, int offset)
		{
			return BitConverter.ToSingle(data, offset);
		}

		public static float BytesToFloatBigEndian(byte[] data, int offset)
		{
			byte[] bytes = new byte[4];
			Array.Copy(data, offset, bytes, 0, 4);
			bytes = ReverseBytesAt(bytes, 0);
			return BitConverter.ToSingle(bytes, 0);
		}

		public static double BytesToDouble(byte[] data, int offset)
		{
			return BitConverter.ToDouble(data, offset);
		}

		public static double BytesToDoubleBigEndian(byte[] data, int offset)
		{
			byte[] bytes = new byte[8];
			Array.Copy(data, offset, bytes, 0, 8);
			bytes = ReverseBytesAt(bytes, 0);
			return BitConverter.ToDouble(bytes, 0);
		}

		/// <summary>
		/// Null data gives null, and a decoding failure becomes an IOException carrying the
		/// original message.
		/// </summary>
		public static string DecodeString(byte[] data, int offset, int count, Encoding encoding)
		{
			if (data != null)
			{
				try
				{
					return encoding.GetString(data, offset, count);
				}
				catch (Exception ex)
				{
					throw new IOException(ErrorMessageTranslator.GetExceptionMessage(ex));
				}
			}
			return null;
		}

		/// <summary>
		/// Builds a new reversed array of the whole input. The callers here pass offset 0, which
		/// gives a plain reversal: {1, 2, 3, 4} becomes {4, 3, 2, 1}.
		/// </summary>
		public static byte[] ReverseBytesAt(byte[] data, int offset)
		{
			int length = data.Length;
			byte[] reversed = new byte[length];
			for (int i = 0; i < length; i++)
			{
				reversed[i] = data[length - i - 1 + offset];
			}
			return reversed;
		}

		/// <summary>
		/// The do-while reads at least one byte even for count 0. Bytes {01, 02} with count 2 give
		/// 0x0102 = 258. Past eight bytes, the earliest bytes shift out of the long.
		/// </summary>
		public static long BytesToBigEndianInteger(byte[] data, int offset, int count)
		{
			long result = 0L;
			int index = 0;
			do
			{
				result <<= 8;
				result |= 255 & data[offset + index];
				index++;
			}
			while (--count > 0);
			return result;
		}

		public static long BytesToInt64(byte[] data, int offset)
		{
			return (long)((18374686479671623680uL & ((ulong)data[offset + 7] << 56)) | (71776119061217280uL & ((ulong)data[offset + 6] << 48)) | (280375465082880uL & ((ulong)data[offset + 5] << 40)) | (1095216660480uL & ((ulong)data[offset + 4] << 32))) | (4294967295L & ((uint)(4278190080u & ((uint)data[offset + 3] << 24)) | (16711680u & ((uint)data[offset + 2] << 16)) | (65280u & ((uint)data[offset + 1] << 8)) | (255u & data[offset])));
		}

		/// <summary>
		/// The returned array may be the shared buffer, with only its first count bytes valid. It
		/// stays valid only until the next buffered read.
		/// </summary>
		protected byte[] GetBufferedBytes(int count)
		{
			byte[] array;
			if (count <= bufferSize)
			{
				_ = ReadInto(buffer, count);
				array = buffer;
			}
			else
			{
				array = ReadBytes(count);
			}
			return array;
		}
	}
}
