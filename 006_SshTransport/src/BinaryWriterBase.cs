/*
 * Provides the encoding half of a byte writer. Subclasses supply WriteRaw, GetLength, ToArray and
 * Clear, and this class turns integers, floats, doubles and strings into big-endian or
 * little-endian bytes and passes them to WriteRaw. Integer writes fill a shared 255-byte scratch
 * array and hand over a prefix of it. WriteRaw therefore has to be done with the bytes before it
 * returns, because the next write reuses the array.
 */
using System;
using System.IO;
using System.Text;

namespace SshTransport
{
	internal abstract class BinaryWriterBase : IByteWriter
	{
		private byte[] scratch;

		public abstract void WriteRaw(byte[] source, int offset, int count);

		public abstract int GetLength();

		public abstract byte[] ToArray();

		public abstract void Clear();

		protected BinaryWriterBase()
		{
			scratch = new byte[255];
		}

		public void WriteByte(int value)
		{
			scratch[0] = (byte)(255 & value);
			WriteRaw(scratch, 0, 1);
		}

		/// <summary>
		/// Writes the most significant byte first, so 0x1234 becomes 12 34, whereas WriteUInt16
		/// gives 34 12.
		/// </summary>
		public void WriteUInt16BigEndian(int value)
		{
			scratch[1] = (byte)(255 & value);
			scratch[0] = (byte)(255 & (value >> 8));
			WriteRaw(scratch, 0, 2);
		}

		public void WriteUInt24BigEndian(int value)
		{
			scratch[2] = (byte)(255 & value);
			scratch[1] = (byte)(255 & (value >> 8));
			scratch[0] = (byte)(255 & (value >> 16));
			WriteRaw(scratch, 0, 3);
		}

		public void WriteUInt32BigEndian(int value)
		{
			scratch[3] = (byte)(255 & value);
			scratch[2] = (byte)(255 & (value >> 8));
			scratch[1] = (byte)(255 & (value >> 16));
			scratch[0] = (byte)(255 & (value >> 24));
			WriteRaw(scratch, 0, 4);
		}

		/// <summary>
		/// Each byte comes from shifting the long right and masking, so negative values write their
		/// two's complement bytes; -1 gives eight FF bytes.
		/// </summary>
		public void WriteInt64BigEndian(long value)
		{
			scratch[7] = (byte)(255L & value);
			scratch[6] = (byte)(255L & (value >> 8));
			scratch[5] = (byte)(255L & (value >> 16));
			scratch[4] = (byte)(255L & (value >> 24));
			scratch[3] = (byte)(255L & (value >> 32));
			scratch[2] = (byte)(255L & (value >> 40));
			scratch[1] = (byte)(255L & (value >> 48));
			scratch[0] = (byte)(255L & (value >> 56));
			WriteRaw(scratch, 0, 8);
		}

		public void WriteUInt16(int value)
		{
			scratch[0] = (byte)(255 & value);
			scratch[1] = (byte)(255 & (value >> 8));
			WriteRaw(scratch, 0, 2);
		}

		public void WriteUInt24(int value)
		{
			scratch[0] = (byte)(255 & value);
			scratch[1] = (byte)(255 & (value >> 8));
			scratch[2] = (byte)(255 & (value >> 16));
			WriteRaw(scratch, 0, 3);
		}

		public void WriteUInt32(int value)
		{
			scratch[0] = (byte)(255 & value);
			scratch[1] = (byte)(255 & (value >> 8));
			scratch[2] = (byte)(255 & (value >> 16));
			scratch[3] = (byte)(255 & (value >> 24));
			WriteRaw(scratch, 0, 4);
		}

		public void WriteInt64(long value)
		{
			scratch[0] = (byte)(255L & value);
			scratch[1] = (byte)(255L & (value >> 8));
			scratch[2] = (byte)(255L & (value >> 16));
			scratch[3] = (byte)(255L & (value >> 24));
			scratch[4] = (byte)(255L & (value >> 32));
			scratch[5] = (byte)(255L & (value >> 40));
			scratch[6] = (byte)(255L & (value >> 48));
			scratch[7] = (byte)(255L & (value >> 56));
			WriteRaw(scratch, 0, 8);
		}

		public void WriteBytes(byte[] bytes)
		{
			WriteRaw(bytes, 0, bytes.Length);
		}

		/// <summary>
		/// Returns the number of bytes written, which for multibyte encodings can differ from
		/// text.Length. A null text makes EncodeString return null, so text must not be null here.
		/// </summary>
		public int WriteString(string text, Encoding encoding)
		{
			byte[] bytes = EncodeString(text, encoding);
			WriteBytes(bytes);
			return bytes.Length;
		}

		/// <summary>
		/// BitConverter gives host-order bytes, and reversing them gives big-endian output on a
		/// little-endian host.
		/// </summary>
		public void WriteFloatBigEndian(float value)
		{
			byte[] bytes = FloatToBytes(value);
			bytes = ReverseBytes(bytes);
			WriteBytes(bytes);
		}

		public void WriteFloat(float value)
		{
			byte[] bytes = FloatToBytes(value);
			WriteBytes(bytes);
		}

		public void WriteDoubleBigEndian(double value)
		{
			byte[] bytes = DoubleToBytes(value);
			bytes = ReverseBytes(bytes);
			WriteBytes(bytes);
		}

		public void WriteDouble(double value)
		{
			byte[] bytes = DoubleToBytes(value);
			WriteBytes(bytes);
		}

		public static byte[] FloatToBytes(float value)
		{
			return BitConverter.GetBytes(value);
		}

		public static byte[] DoubleToBytes(double value)
		{
			return BitConverter.GetBytes(value);
		}

		public static byte[] EncodeString(string text, Encoding encoding)
		{
			if (text != null)
			{
				try
				{
					return encoding.GetBytes(text);
				}
				catch (Exception ex)
				{
					throw new IOException(ErrorMessageTranslator.GetExceptionMessage(ex));
				}
			}
			return null;
		}

		/// <summary>
		/// Always throws. An inner error contributes only its message; without one, the fixed
		/// stream-write message is used.
		/// </summary>
		protected void ThrowWriteError(Exception error)
		{
			if (error != null)
			{
				throw new IOException(error.Message);
			}
			throw new IOException("Cannot write bytes to the stream.");
		}

		/// <summary>
		/// Leaves the input untouched and returns a reversed copy.
		/// </summary>
		public static byte[] ReverseBytes(byte[] bytes)
		{
			byte[] reversed = new byte[bytes.Length];
			int index = bytes.Length - 1;
			byte[] source = bytes;
			foreach (byte value in source)
			{
				reversed[index--] = value;
			}
			return reversed;
		}
	}
}
