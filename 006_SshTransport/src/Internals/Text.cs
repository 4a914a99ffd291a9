using System;
using System.Text;

namespace SshTransport
{
	/// <summary>
	/// Mutable text of the MySQL layer. SetText/eY replace the text, Append adds to it, GetText
	/// reads it, Clear empties it, GetLength measures it, KeepRange cuts it; SetBytes/AppendBytes/
	/// GetBytes hold raw bytes (one char per byte).
	/// </summary>
	internal class SqlTextBuilder
	{
		private StringBuilder text = new StringBuilder();

		public void SetText(string value) { text.Length = 0; if (value != null) text.Append(value); }
		public string GetText() { return text.ToString(); }
		public void Append(string value) { text.Append(value); }
		public void Clear() { text.Length = 0; }
		public int GetLength() { return text.Length; }
		public bool EqualsIgnoreCase(string value) { return string.Equals(GetText(), value, StringComparison.OrdinalIgnoreCase); }
		public bool IsSameText(string value) { return EqualsIgnoreCase(value); }
		public bool Matches(string value) { return EqualsIgnoreCase(value); }
		/// <summary>Trims the text and makes it upper case.</summary>
		public void Normalize() { SetText(GetText().Trim().ToUpperInvariant()); }
		public bool StartsWith(string value) { return GetText().StartsWith(value, StringComparison.Ordinal); }

		public void SetBytes(byte[] data, int count) { text.Length = 0; AppendBytes(data, count); }
		public void AppendBytes(byte[] data, int count) { for (int i = 0; i < count; i++) text.Append((char)data[i]); }
		public byte[] GetBytes()
		{
			byte[] result = new byte[text.Length];
			for (int i = 0; i < result.Length; i++) result[i] = (byte)text[i];
			return result;
		}

		public int eY(string value) { SetText(value); return text.Length; }
		public void Append(int value) { text.Append(value); }
		/// <summary>Keeps length characters from start.</summary>
		public void KeepRange(int start, int length) { SetText(GetText().Substring(start, length)); }

		public override string ToString() { return GetText(); }
	}

	/// <summary>
	/// String builder of the part; Append appends and returns the buffer.
	/// </summary>
	internal class TextBuffer
	{
		private StringBuilder builder = new StringBuilder();

		public TextBuffer() { }
		public TextBuffer(string value) { builder.Append(value); }

		public TextBuffer Append(string value) { builder.Append(value); return this; }
		public TextBuffer Append(char value) { builder.Append(value); return this; }
		public TextBuffer Append(object value) { builder.Append(value); return this; }
		public void SetLength(int length) { builder.Length = length; }
		public int Length() { return builder.Length; }
		public override string ToString() { return builder.ToString(); }
	}

	/// <summary>
	/// Growable byte buffer: pg appends a byte or bytes, Qx a range, i copies the content out, D
	/// gives its length, V empties it.
	/// </summary>
	internal class ByteBuffer2
	{
		private byte[] buffer = new byte[256];
		private int length;

		private void Ensure(int extra)
		{
			if (length + extra > buffer.Length)
			{
				byte[] grown = new byte[Math.Max(buffer.Length * 2, length + extra)];
				Array.Copy(buffer, 0, grown, 0, length);
				buffer = grown;
			}
		}

		public void pg(int value) { Ensure(1); buffer[length++] = (byte)value; }
		public void pg(byte[] data) { if (data != null) Qx(data, 0, data.Length); }
		public void Qx(byte[] data, int offset, int count)
		{
			Ensure(count);
			Array.Copy(data, offset, buffer, length, count);
			length += count;
		}
		public byte[] i()
		{
			byte[] result = new byte[length];
			Array.Copy(buffer, 0, result, 0, length);
			return result;
		}
		public long D() { return length; }
		public void V() { length = 0; }
		public void G() { length = 0; }
		public int P() { return length; }
		public void j(byte[] data) { pg(data); }
		public byte[] j() { return i(); }
		public void O(byte[] data, int offset, int count) { Qx(data, offset, count); }
		public byte[] w(int offset, int count) { byte[] result = new byte[count]; Array.Copy(buffer, offset, result, 0, count); return result; }

		/// <summary>The content without count bytes from offset.</summary>
		public ByteBuffer2 X(int offset, int count)
		{
			ByteBuffer2 rest = new ByteBuffer2();
			rest.Qx(buffer, 0, offset);
			rest.Qx(buffer, offset + count, length - offset - count);
			return rest;
		}
	}

	/// <summary>
	/// Byte source over an array: ReadByte reads one byte (-1 at the end), Read reads a range,
	/// Remaining counts the bytes left.
	/// </summary>
	internal class ByteSource
	{
		private byte[] data;
		private int position;

		public ByteSource(byte[] data) { this.data = data ?? new byte[0]; }

		public int ReadByte() { return position < data.Length ? data[position++] : -1; }
		public long Remaining() { return data.Length - position; }
		public int Read(byte[] target, int offset, int count)
		{
			if (count > data.Length - position)
			{
				throw new System.IO.IOException(LocalizedMessages.FormatMessage("Cannot read bytes from the stream.", new object[0]));
			}
			Array.Copy(data, position, target, offset, count);
			position += count;
			return count;
		}
	}

	/// <summary>
	/// Pool of large receive buffers: Take takes one of the size, Return(buffer) gives one back,
	/// Clear() drops them all.
	/// </summary>
	internal class BufferPool
	{
		private System.Collections.Generic.List<byte[]> free = new System.Collections.Generic.List<byte[]>();

		public byte[] Take(int size)
		{
			lock (free)
			{
				for (int i = 0; i < free.Count; i++)
				{
					if (free[i].Length == size)
					{
						byte[] found = free[i];
						free.RemoveAt(i);
						return found;
					}
				}
			}
			return new byte[size];
		}

		public void Return(byte[] buffer) { lock (free) free.Add(buffer); }
		public void Clear() { lock (free) free.Clear(); }
	}

	internal interface IByteReader
	{
		int ReadRaw(byte[] target, int offset, int count);
	}

	internal interface IByteWriter
	{
		void WriteRaw(byte[] source, int offset, int count);
	}

	/// <summary>
	/// Byte buffer read by BufferedStreamAdapter: Q marks, V resets to the mark, r sets the
	/// position, P counts the bytes left, v/K read.
	/// </summary>
	internal interface IByteBuffer
	{
		void Q();
		void V();
		void r(int position);
		int P();
		int v(byte[] target, int count);
		int K(byte[] target, int offset, int count);
	}
}
