using System;
using System.Collections.Generic;
using System.Text;

namespace ODataProvider
{
	/// <summary>
	/// The growable byte and text holder that the clients build request paths, bodies and values
	/// in. Text goes in and out as UTF-8; the text members work on the decoded text.
	/// </summary>
	internal sealed class ByteBuffer
	{
		private List<byte> data = new List<byte>();

		public ByteBuffer() { }

		public ByteBuffer(string text) { this.O(text); }

		private string Text() { return Encoding.UTF8.GetString(this.data.ToArray()); }

		private void SetText(string text)
		{
			this.data.Clear();
			if (text != null) this.data.AddRange(Encoding.UTF8.GetBytes(text));
		}

		/// <summary>Replaces the content with the text.</summary>
		public void O(string text) { this.SetText(text); }

		/// <summary>Replaces the content with the bytes.</summary>
		public void O(byte[] bytes) { this.W(bytes); }

		/// <summary>Replaces the content with the bytes.</summary>
		public void W(byte[] bytes)
		{
			this.data.Clear();
			if (bytes != null) this.data.AddRange(bytes);
		}

		/// <summary>Replaces the content with another buffer's content.</summary>
		public void Ka(ByteBuffer other) { this.W(other == null ? null : other.m()); }

		/// <summary>The content as text.</summary>
		public string l() { return this.Text(); }

		/// <summary>Replaces the content with the number as text.</summary>
		public void l(long value) { this.SetText(value.ToString()); }

		public override string ToString() { return this.Text(); }

		/// <summary>The content as bytes.</summary>
		public byte[] m() { return this.data.ToArray(); }

		/// <summary>The content as bytes.</summary>
		public byte[] h() { return this.data.ToArray(); }

		/// <summary>The length in bytes.</summary>
		public int b() { return this.data.Count; }

		/// <summary>Empties the buffer.</summary>
		public void X() { this.data.Clear(); }

		/// <summary>Appends text.</summary>
		public void K(string text) { if (text != null) this.data.AddRange(Encoding.UTF8.GetBytes(text)); }

		/// <summary>Appends text as it is.</summary>
		public void Ky(string text) { this.K(text); }

		/// <summary>Appends an integer as text.</summary>
		public void P(int value) { this.K(value.ToString()); }

		/// <summary>Appends a character.</summary>
		public void T(char value) { this.K(value.ToString()); }

		/// <summary>Appends a byte.</summary>
		public void d(byte value) { this.data.Add(value); }

		/// <summary>Appends bytes.</summary>
		public void a(byte[] bytes) { if (bytes != null) this.data.AddRange(bytes); }

		/// <summary>Appends bytes.</summary>
		public void b(byte[] bytes) { this.a(bytes); }

		/// <summary>Appends text escaped for XML (&amp;, &lt;, &gt;, quotes), as the SOAP bodies and their attributes carry it.</summary>
		public void KT(string text) { this.K(System.Security.SecurityElement.Escape(text ?? "")); }

		/// <summary>Appends text URL-encoded, as form and RPC bodies carry it.</summary>
		public void Km(string text) { this.K(System.Web.HttpUtility.UrlEncode(text ?? "")); }

		/// <summary>The character at the index of the text.</summary>
		public char KB(int index) { return this.Text()[index]; }

		/// <summary>The first index of the text, or -1.</summary>
		public int d(string text) { return this.Text().IndexOf(text, StringComparison.Ordinal); }

		/// <summary>The last index of the text, or -1 (a URL's last segment, a path's last attribute step).</summary>
		public int Kv(string text) { return this.Text().LastIndexOf(text, StringComparison.Ordinal); }

		/// <summary>The first index of the text at or after start, or -1.</summary>
		public int kC(string text, int start) { return this.Text().IndexOf(text, start, StringComparison.Ordinal); }

		/// <summary>The last index of the character, or -1.</summary>
		public int KK(char c) { return this.Text().LastIndexOf(c); }

		/// <summary>Keeps the text from start on.</summary>
		public void q(int start) { this.SetText(this.Text().Substring(start)); }

		/// <summary>Keeps the text from start up to end.</summary>
		public void q(int start, int end) { this.SetText(this.Text().Substring(start, end - start)); }

		/// <summary>Keeps the text from start on.</summary>
		public void KW(int start) { this.q(start); }

		/// <summary>The text from start on.</summary>
		public string Kc(int start) { return this.Text().Substring(start); }

		/// <summary>Cuts the text to the length.</summary>
		public void KO(int length)
		{
			string text = this.Text();
			if (length < text.Length) this.SetText(text.Substring(0, length));
		}

		/// <summary>Replaces every occurrence of the name with the value.</summary>
		public void kB(string name, string value) { this.SetText(this.Text().Replace(name, value ?? "")); }

		/// <summary>Trims white space.</summary>
		public void s() { this.SetText(this.Text().Trim()); }

		/// <summary>Trims white space.</summary>
		public void j() { this.s(); }

		/// <summary>Trims white space.</summary>
		public void G() { this.s(); }

		/// <summary>Lower-cases the text.</summary>
		public void c() { this.SetText(this.Text().ToLowerInvariant()); }

		/// <summary>Trims the character from both ends.</summary>
		public void KH(char c) { this.SetText(this.Text().Trim(c)); }

		/// <summary>Whether the text starts with the prefix.</summary>
		public bool s(string prefix) { return this.Text().StartsWith(prefix, StringComparison.Ordinal); }

		/// <summary>Whether the text ends with the suffix.</summary>
		public bool i(string suffix) { return this.Text().EndsWith(suffix, StringComparison.Ordinal); }

		/// <summary>Whether the text is the other.</summary>
		public bool X(string other) { return this.Text() == (other ?? ""); }

		/// <summary>The text as an integer, 0 when it is none.</summary>
		public int Y() { return this.F(); }

		/// <summary>Whether the text equals the other, ignoring case.</summary>
		public bool e(string other) { return string.Equals(this.Text(), other, StringComparison.OrdinalIgnoreCase); }

		/// <summary>The text as an integer, 0 when it is none.</summary>
		public int F()
		{
			int value;
			return int.TryParse(this.Text().Trim(), out value) ? value : 0;
		}
	}
}
