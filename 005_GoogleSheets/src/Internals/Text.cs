using System;
using System.Text;

namespace GoogleSheets {
	/// <summary>
	/// The part's string builder: bH appends, K gives the length, m the character at an index, t
	/// sets the length, YJ inserts at an index.
	/// </summary>
	public class DescriptionBuilder {
		private readonly StringBuilder text;

		public DescriptionBuilder() { text = new StringBuilder(); }
		public DescriptionBuilder(int capacity) { text = new StringBuilder(capacity); }
		public DescriptionBuilder(string value) { text = new StringBuilder(value); }

		public DescriptionBuilder bH(object value) { text.Append(value); return this; }
		public DescriptionBuilder bH(char value) { text.Append(value); return this; }
		public DescriptionBuilder bH(string value) { text.Append(value); return this; }
		public DescriptionBuilder AppendLine(string value) { text.Append(value).Append('\n'); return this; }
		public int K() { return text.Length; }
		public char m(int index) { return text[index]; }
		public void t(int length) { text.Length = length; }
		public void F(int length) { text.Length = length; }
		public int GetLength() { return text.Length; }
		public DescriptionBuilder Append(string value) { text.Append(value); return this; }
		public DescriptionBuilder YJ(int index, object value) { text.Insert(index, Convert.ToString(value)); return this; }
		public override string ToString() { return text.ToString(); }
	}

	/// <summary>
	/// A string that callers set and read back (not an encoder): K sets, W reads, F trims, s is the
	/// length, Nq the character at an index, NK the rest from an index.
	/// </summary>
	public class FacebookUrlEncoder {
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
