using System;
using System.Text;

namespace GoogleSheets {
	/// <summary>
	/// The part's string builder: Append appends, K gives the length, m the character at an index, t
	/// sets the length, YJ inserts at an index.
	/// </summary>
	public class TextBuilder {
		private readonly StringBuilder text;

		public TextBuilder() { text = new StringBuilder(); }
		public TextBuilder(int capacity) { text = new StringBuilder(capacity); }
		public TextBuilder(string value) { text = new StringBuilder(value); }

		public TextBuilder Append(object value) { text.Append(value); return this; }
		public TextBuilder Append(char value) { text.Append(value); return this; }
		public TextBuilder AppendLine(string value) { text.Append(value).Append('\n'); return this; }
		public int K() { return text.Length; }
		public char m(int index) { return text[index]; }
		public void t(int length) { text.Length = length; }
		public void F(int length) { text.Length = length; }
		public int GetLength() { return text.Length; }
		public TextBuilder Append(string value) { text.Append(value); return this; }
		public TextBuilder YJ(int index, object value) { text.Insert(index, Convert.ToString(value)); return this; }
		public override string ToString() { return text.ToString(); }
	}

	/// <summary>
	/// A string that callers set and read back: K sets, W reads, F trims, s is the
	/// length, Nq the character at an index, NK the rest from an index.
	/// </summary>
	public class StringHolder {
		private string value = "";

		public void K(string value) { this.value = value ?? ""; }
		public string W() { return value; }
		public void F() { value = value.Trim(); }
		public int s() { return value.Length; }
		public char Nq(int index) { return value[index]; }
		public string NK(int index) { return value.Substring(index); }
		public override string ToString() { return value; }
		/// <summary>The readable names a query-string builder uses: Load sets the text, AppendText and AppendChar add to it, GetText gives it.</summary>
		public void Load(string text) { K(text); }
		public void SetSeparator(char separator) { this.separator = separator; }
		public void AppendText(string text) { value += text; }
		public void AppendChar(char c) { value += c; }
		public string GetText() { return value; }
		private char separator = '&';

		/// <summary>
		/// The crypto component's names: the text also holds bytes, one character a byte (u sets and
		/// I gives them, n the first so many, m adds one); p empties it; m and j give it in lower or
		/// upper case, j(text) adds text; z finds text, d and R compare (R without case), g compares
		/// bytes; F replaces, Nh copies another, Nm cuts or pads to a length, s(format, values) sets it
		/// from a format whose %s are the values.
		/// </summary>
		public void u(byte[] bytes) { value = Latin1(bytes, bytes == null ? 0 : bytes.Length); }
		public byte[] I() {
			byte[] bytes = new byte[value.Length];
			for (int i = 0; i < bytes.Length; i++) bytes[i] = (byte)value[i];
			return bytes;
		}
		public void p() { value = ""; }
		public void n(byte[] bytes, int length) { value = Latin1(bytes, length); }
		public void m(byte b) { value += (char)b; }
		public void m() { value = value.ToLowerInvariant(); }
		public void j() { value = value.ToUpperInvariant(); }
		public void j(string text) { value += text; }
		public int z(string text) { return value.IndexOf(text, StringComparison.Ordinal); }
		public bool d(string text) { return string.Equals(value, text, StringComparison.Ordinal); }
		public bool R(string text) { return string.Equals(value, text, StringComparison.OrdinalIgnoreCase); }
		public bool g(byte[] bytes, int length) { return value == Latin1(bytes, length); }
		public void F(string oldText, string newText) { value = value.Replace(oldText, newText); }
		public void Nh(StringHolder other) { value = other.value; }
		public void Nm(int length) { value = value.Length >= length ? value.Substring(0, length) : value.PadRight(length, '\0'); }
		public void s(string format, object[] values) {
			StringBuilder text = new StringBuilder();
			int next = 0, at;
			while ((at = format.IndexOf("%s", StringComparison.Ordinal)) >= 0) {
				text.Append(format, 0, at).Append(next < values.Length ? Convert.ToString(values[next++]) : "");
				format = format.Substring(at + 2);
			}
			value = text.Append(format).ToString();
		}
		/// <summary>
		/// The Drive client's names: q adds a character, Nd text escaped for a URL, t and E a number;
		/// Nj finds a character, NE whether text is in it, y whether it ends with text; C keeps the
		/// part from start to end, O drops so many characters from the front; h trims; g reads it as a
		/// whole number (0 when it is none).
		/// </summary>
		public void q(char c) { value += c; }
		public void Nd(string text) { value += Uri.EscapeDataString(text ?? ""); }
		public void t(long number) { value += number.ToString(System.Globalization.CultureInfo.InvariantCulture); }
		public void E(int number) { value += number.ToString(System.Globalization.CultureInfo.InvariantCulture); }
		public int Nj(char c) { return value.IndexOf(c); }
		public bool NE(string text) { return value.IndexOf(text ?? "", StringComparison.Ordinal) >= 0; }
		public bool y(string text) { return value.EndsWith(text ?? "", StringComparison.Ordinal); }
		public void C(int start, int end) {
			if (end < start || end > value.Length) end = value.Length;
			value = start >= value.Length ? "" : value.Substring(start, end - start);
		}
		public void O(int count) { value = count >= value.Length ? "" : value.Substring(count); }
		public void h() { value = value.Trim(); }
		public long g() { long number; return long.TryParse(value.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out number) ? number : 0L; }

		private static string Latin1(byte[] bytes, int length) {
			StringBuilder text = new StringBuilder(length);
			for (int i = 0; i < length; i++) text.Append((char)bytes[i]);
			return text.ToString();
		}
	}

	/// <summary>A string builder for header values: JM appends, O gives the text.</summary>
	public class StringBuilderWrapper {
		private readonly StringBuilder text;
		public StringBuilderWrapper() { text = new StringBuilder(); }
		public StringBuilderWrapper(string value) { text = new StringBuilder(value); }
		public StringBuilderWrapper JM(string value) { text.Append(value); return this; }
		public string O() { return text.ToString(); }
		public override string ToString() { return text.ToString(); }
		/// <summary>The readable names the XMPP client uses: Append, GetString, SetLength.</summary>
		public StringBuilderWrapper Append(string value) { text.Append(value); return this; }
		public StringBuilderWrapper Append(char value) { text.Append(value); return this; }
		public string GetString() { return text.ToString(); }
		public void SetLength(int length) { text.Length = length; }
	}
}
