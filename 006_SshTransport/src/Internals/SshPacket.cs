/*
 * Builds and parses SSH wire data in a growable byte array. Writes append at length and grow the
 * array as needed; reads move a separate position forward and never past length, throwing
 * SshException 1015 when too few bytes remain. Because writing and reading use different cursors,
 * a packet can be filled and then read back after Rewind. SshDataBuffer separately writes and
 * reads DER object identifiers over a MemoryStream, with its own read position.
 */
using System;
using System.Text;

namespace SshTransport
{
	/// <summary>
	/// An SSH message in the binary forms of RFC 4251: written at the end (WriteUInt32, WriteByte,
	/// WriteBoolean, WriteString text string, WriteBinaryString byte string, WriteBytes raw bytes,
	/// WriteRandomBytes) and read from a position (ReadUInt32, ReadUnsigned of n bytes, ReadUInt64,
	/// ReadBoolean, ReadString text string, ReadBinaryString byte string, ReadBytes raw bytes).
	/// Numbers are big-endian; a string is its uint32 length and bytes.
	/// </summary>
	internal class SshPacket
	{
		/// <summary>
		/// Can be longer than length; bytes past length are spare capacity, and GetBuffer returns
		/// them too.
		/// </summary>
		private byte[] data;
		private int length;
		/// <summary>
		/// Read cursor; reads check it against length, not against data.Length.
		/// </summary>
		private int position;

		public SshPacket() { data = new byte[256]; }

		public SshPacket(byte[] content)
		{
			// The caller's array is held, not copied; since length equals its size, the first
			// write grows into a new array.
			data = content ?? new byte[0];
			length = data.Length;
		}

		private void Ensure(int extra)
		{
			if (length + extra > data.Length)
			{
				// Doubles, or grows to exactly what is needed if that is more: 250 used of 256
				// plus 10 more gives 512.
				byte[] grown = new byte[Math.Max(data.Length * 2, length + extra)];
				Array.Copy(data, 0, grown, 0, length);
				data = grown;
			}
		}

		private void Need(int count)
		{
			if (position + count > length)
			{
				// For example, asking for 4 bytes at position 6 of a 8-byte packet throws here
				// before anything is read.
				throw new SshException(1015, "SSH packet ended early (" + count + " bytes wanted at " + position + " of " + length + ").");
			}
		}

		// writing

		public void WriteByte(byte value) { Ensure(1); data[length++] = value; }
		public void WriteByte(int value) { WriteByte((byte)value); }
		public void WriteBoolean(bool value) { WriteByte((byte)(value ? 1 : 0)); }

		public void WriteUInt32(int value)
		{
			Ensure(4);
			// The mask keeps the low 32 bits, so -1 is written as ff ff ff ff.
			ByteUtil.WriteBigEndian(value & 0xffffffffL, data, length, 4);
			length += 4;
		}

		public void WriteBytes(byte[] bytes, int offset, int count)
		{
			Ensure(count);
			Array.Copy(bytes, offset, data, length, count);
			length += count;
		}

		public void WriteBytes(byte[] bytes) { WriteBytes(bytes, 0, bytes.Length); }

		public void WriteBinaryString(byte[] bytes, int offset, int count)
		{
			WriteUInt32(count);
			WriteBytes(bytes, offset, count);
		}

		public void WriteBinaryString(byte[] bytes) { WriteBinaryString(bytes, 0, bytes.Length); }
		public void WriteString(string text, string encoding) { WriteBinaryString(Encoding.GetEncoding(encoding).GetBytes(text ?? "")); }
		public void WriteString(string text) { WriteString(text, "UTF-8"); }
		public void WriteRandomBytes(int count) { WriteBytes(CryptoUtil.RandomBytes(count)); }

		// reading

		public int GetPosition() { return position; }
		public void SetPosition(int value) { position = value; }

		/// <summary>Steps over the message type.</summary>
		public void SkipMessageType() { position++; }

		/// <summary>Back to the start.</summary>
		public void Rewind() { position = 0; }

		/// <summary>Bytes left to read.</summary>
		public int GetRemaining() { return length - position; }

		/// <summary>The byte at an index.</summary>
		public int GetByteAt(int index) { return data[index]; }

		public bool ReadBoolean() { Need(1); return data[position++] != 0; }

		public long ReadUnsigned(int count)
		{
			Need(count);
			long value = 0;
			// Big-endian: bytes 00 00 01 00 read as 256.
			for (int index = 0; index < count; index++) value = (value << 8) | data[position++];
			return value;
		}

		/// <summary>
		/// Values of 0x80000000 and above come out negative after the cast.
		/// </summary>
		public int ReadUInt32() { return (int)ReadUnsigned(4); }
		public long ReadUInt64() { return ReadUnsigned(8); }

		public byte[] ReadBytes(int count)
		{
			Need(count);
			byte[] result = ByteUtil.CopyRange(data, position, count);
			position += count;
			return result;
		}

		/// <summary>
		/// Reads the uint32 length, then exactly that many bytes as a copy.
		/// </summary>
		public byte[] ReadBinaryString() { return ReadBytes(ReadUInt32()); }
		public string ReadString(string encoding) { return Encoding.GetEncoding(encoding).GetString(ReadBinaryString()); }
		public string ReadString() { return ReadString("UTF-8"); }

		// the whole

		public int GetLength() { return length; }
		/// <summary>
		/// Keeps the array, so the capacity stays for the next writes.
		/// </summary>
		public void Clear() { length = 0; position = 0; }
		public byte[] GetBuffer() { return data; }
		public byte[] GetBytesFrom(int offset) { return ByteUtil.CopyRange(data, offset, length - offset); }
		public byte[] ToArray() { return ByteUtil.CopyRange(data, 0, length); }
		public void CopyTo(int offset, int count, byte[] target, int targetOffset) { Array.Copy(data, offset, target, targetOffset, count); }
		public byte[] GetBytes(int offset, int count) { return ByteUtil.CopyRange(data, offset, count); }
	}

	/// <summary>
	/// DER data of the GSSAPI exchange: qM writes an object identifier, pT reads one, pA gives the
	/// bytes.
	/// </summary>
	internal class SshDataBuffer
	{
		private readonly System.IO.MemoryStream stream;
		private int position;

		public SshDataBuffer() { stream = new System.IO.MemoryStream(); }
		public SshDataBuffer(byte[] data) { stream = new System.IO.MemoryStream(); stream.Write(data, 0, data.Length); }

		public byte[] pA() { return stream.ToArray(); }

		public void qM(string oid)
		{
			string[] parts = oid.Split('.');
			System.IO.MemoryStream body = new System.IO.MemoryStream();
			// The first two arcs share one byte: "1.2.840" starts with 1*40+2 = 42.
			body.WriteByte((byte)(int.Parse(parts[0]) * 40 + int.Parse(parts[1])));
			for (int index = 2; index < parts.Length; index++)
			{
				long value = long.Parse(parts[index]);
				byte[] digits = new byte[10];
				int count = 0;
				// Splits the arc into 7-bit groups, least significant first.
				do { digits[count++] = (byte)(value & 0x7f); value >>= 7; } while (value > 0);
				// Written most significant first, with 0x80 on every group but the last: 840 gives
				// 0x86 0x48.
				for (int digit = count - 1; digit >= 0; digit--) body.WriteByte((byte)(digits[digit] | (digit > 0 ? 0x80 : 0)));
			}
			stream.WriteByte(6);
			// The length is written as a single byte.
			stream.WriteByte((byte)body.Length);
			body.WriteTo(stream);
		}

		public string pT()
		{
			byte[] data = stream.ToArray();
			// Needs the tag 6 and a length byte at the read position.
			if (data.Length < position + 2 || data[position] != 6) throw new SshException(1005, "Not an object identifier.");
			int count = data[position + 1];
			int start = position + 2;
			// Moves past the whole identifier first, so the next call reads what follows.
			position = start + count;
			StringBuilder text = new StringBuilder();
			// Reverses the first byte: 42 gives "1.2".
			text.Append(data[start] / 40).Append('.').Append(data[start] % 40);
			long value = 0;
			for (int index = start + 1; index < start + count; index++)
			{
				value = (value << 7) | (long)(data[index] & 0x7f);
				// A byte without 0x80 ends an arc: 0x86 0x48 gives 6*128+72 = 840.
				if ((data[index] & 0x80) == 0) { text.Append('.').Append(value); value = 0; }
			}
			return text.ToString();
		}
	}
}
