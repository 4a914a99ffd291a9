using System;
using System.Collections.Generic;
using System.Text;

namespace ODataProvider
{
	/// <summary>
	/// The growable byte buffer request bodies and MIME parts are built in: text goes in in the
	/// chosen encoding (UTF-8 unless set), bytes as they are.
	/// </summary>
	internal sealed class ByteBuffer2
	{
		private List<byte> data = new List<byte>();
		private Encoding encoding = Encoding.UTF8;

		public ByteBuffer2() { }

		public ByteBuffer2(byte[] bytes) { this.Append(bytes); }

		/// <summary>Sets the text encoding by name.</summary>
		public void SetEncoding(string encodingName) { this.encoding = Encoding.GetEncoding(encodingName); }

		/// <summary>Appends text.</summary>
		public void AppendText(string text) { if (text != null) this.data.AddRange(this.encoding.GetBytes(text)); }

		/// <summary>Appends bytes.</summary>
		public void Append(byte[] bytes) { if (bytes != null) this.data.AddRange(bytes); }

		/// <summary>Appends count bytes from offset.</summary>
		public void Append(byte[] bytes, int offset, int count)
		{
			for (int i = 0; i < count; i++) this.data.Add(bytes[offset + i]);
		}

		/// <summary>The first count bytes.</summary>
		public byte[] GetFirstBytes(long count)
		{
			int n = (int)Math.Min(count, this.data.Count);
			return this.data.GetRange(0, n).ToArray();
		}

		/// <summary>The content.</summary>
		public byte[] ToArray() { return this.data.ToArray(); }

		/// <summary>The index of the pattern in the buffer from the start, searched below the length, or -1.</summary>
		public static int IndexOf(byte[] buffer, byte[] pattern, int start, int length)
		{
			for (int i = Math.Max(start, 0); i + pattern.Length <= length; i++)
			{
				int k = 0;
				while (k < pattern.Length && buffer[i + k] == pattern[k]) k++;
				if (k == pattern.Length) return i;
			}
			return -1;
		}

		/// <summary>The content as text.</summary>
		public string GetText() { return this.encoding.GetString(this.data.ToArray()); }

		/// <summary>Whether the bytes start with the prefix.</summary>
		public static bool StartsWith(byte[] bytes, byte[] prefix)
		{
			if (bytes == null || prefix == null || bytes.Length < prefix.Length) return false;
			for (int i = 0; i < prefix.Length; i++) if (bytes[i] != prefix[i]) return false;
			return true;
		}
	}
}
