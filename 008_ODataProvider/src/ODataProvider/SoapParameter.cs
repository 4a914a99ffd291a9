using System;
using System.Text;

namespace ODataProvider
{
	/// <summary>A parameter of a SOAP method: its element name, attributes and value (text or bytes).</summary>
	internal sealed class SoapParameter
	{
		private string name;
		private string attributes;
		private byte[] value;

		public SoapParameter(string name, string value) : this(name, value, "") { }

		public SoapParameter(string name, string value, string attributes)
		{
			this.name = name;
			this.value = Encoding.UTF8.GetBytes(value ?? "");
			this.attributes = attributes ?? "";
		}

		public SoapParameter(string name, byte[] value, int length)
		{
			this.name = name;
			this.value = ByteUtils.CopyRange(value ?? MimeContext.EmptyBytes, 0, length);
			this.attributes = "";
		}

		/// <summary>The element name.</summary>
		public string a() { return this.name; }

		/// <summary>The attributes, as written in the element.</summary>
		public string q() { return this.attributes; }

		/// <summary>The length of the value in bytes.</summary>
		public int V() { return this.value.Length; }

		/// <summary>The value as text.</summary>
		public string Y() { return Encoding.UTF8.GetString(this.value); }

		/// <summary>count bytes of the value from offset.</summary>
		public byte[] N(int offset, int count) { return ByteUtils.CopyRange(this.value, offset, count); }
	}

	/// <summary>Receives the events of a SOAP client (the HTTP transfer's, passed on).</summary>
	internal interface ISoapEventSink
	{
		void S(int level, string name);
		void t(string name, int index, string value);
		void o(string name, bool[] values);
		void m(int code, string text);
		void G(string name, string value);
		void t(string first, string second, string third, string fourth, string fifth, bool flag);
		void H(int direction);
		void b(int direction, long count, int percent);
		void G(int direction);
		void b(int code, string text);
		void a(int code, string name, string value);
	}

	/// <summary>Two values of the calling context that a reset of a client keeps.</summary>
	internal static class CallContext
	{
		[ThreadStatic] private static string first;
		[ThreadStatic] private static string second;

		public static string G() { return first; }

		public static void G(string value) { first = value; }

		public static string q() { return second; }

		public static void q(string value) { second = value; }
	}

	/// <summary>Splits a text at any of the delimiter characters.</summary>
	internal sealed class StringTokenizer
	{
		private string[] tokens = new string[0];
		private int next;

		/// <summary>Starts on the text.</summary>
		public void q(string text, string delimiters)
		{
			this.tokens = (text ?? "").Split((delimiters ?? "").ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
			this.next = 0;
		}

		/// <summary>Whether a token is left.</summary>
		public bool yp() { return this.next < this.tokens.Length; }

		/// <summary>The next token.</summary>
		public string yz() { return this.tokens[this.next++]; }
	}

	/// <summary>A moment in UTC, formatted as asked.</summary>
	internal sealed class DateFormatter
	{
		private DateTime value = DateTime.UtcNow;

		/// <summary>The moment minutes later.</summary>
		public DateFormatter a(int minutes)
		{
			this.value = this.value.AddMinutes(minutes);
			return this;
		}

		/// <summary>The moment minutes later.</summary>
		public DateFormatter AddMinutes(int minutes) { return this.a(minutes); }

		/// <summary>The moment in the format.</summary>
		public string N(string format) { return this.value.ToString(format, System.Globalization.CultureInfo.InvariantCulture); }

		/// <summary>The moment in the format.</summary>
		public string Format(string format) { return this.N(format); }
	}

	/// <summary>A growable byte buffer that is read from its start.</summary>
	internal sealed class MemoryBuffer
	{
		private System.Collections.Generic.List<byte> data = new System.Collections.Generic.List<byte>();

		/// <summary>Appends bytes.</summary>
		public void a(byte[] bytes) { if (bytes != null) this.data.AddRange(bytes); }

		/// <summary>The bytes held.</summary>
		public byte[] yB() { return this.data.ToArray(); }

		/// <summary>The number of bytes held.</summary>
		public int yz() { return this.data.Count; }

		/// <summary>Holds the bytes instead of its content.</summary>
		public void Y(byte[] bytes)
		{
			this.data.Clear();
			this.a(bytes);
		}

		/// <summary>Takes count bytes from the start.</summary>
		public byte[] Y(int count)
		{
			count = Math.Min(count, this.data.Count);
			byte[] result = this.data.GetRange(0, count).ToArray();
			this.data.RemoveRange(0, count);
			return result;
		}

		/// <summary>Empties the buffer.</summary>
		public void yp() { this.data.Clear(); }
	}
}
