using System;
using System.Text;

namespace GoogleSheets {
	/// <summary>One name=value entry of a connection string (Key/N and Value/m name the same parts).</summary>
	internal sealed class LicenseRecord {
		public readonly string Key;
		public readonly string Value;
		public LicenseRecord(string key, string value) { Key = key; Value = value; }
		public string N { get { return Key; } }
		public string m { get { return Value; } }
		public string B { get { return Key; } }
	}

	/// <summary>
	/// Reads the name=value entries of a connection string one at a time (Next, or F). Entries are
	/// split on ';' (or the separator u sets); a value may be quoted with ' or " (a doubled quote
	/// stands for itself) or wrapped in {}. Empty entries are skipped. An entry without '=' is
	/// refused, unless L(true) lets it stand as a name without a value.
	/// </summary>
	internal sealed class ConnectionInfoParser {
		private readonly string text;
		private int position;
		private char separator = ';';
		private bool allowNameOnly;

		public ConnectionInfoParser(string text) { this.text = text ?? ""; }

		public void L(bool allow) { allowNameOnly = allow; }
		public void u(char value) { separator = value; }

		public LicenseRecord F() { return Next(); }

		public LicenseRecord Next() {
			while (true) {
				SkipWhite();
				if (position >= text.Length) return null;
				if (text[position] == separator) { position++; continue; }
				int start = position;
				while (position < text.Length && text[position] != '=' && text[position] != separator) position++;
				string name = text.Substring(start, position - start).Trim();
				if (position >= text.Length || text[position] == separator) {
					if (position < text.Length) position++;
					if (name.Length == 0) continue;
					if (!allowNameOnly) throw new ArgumentException(string.Format("Format of the connection string is invalid at '{0}'.", name));
					return new LicenseRecord(name, null);
				}
				position++;
				string value = ReadValue();
				return new LicenseRecord(name, value);
			}
		}

		private void SkipWhite() { while (position < text.Length && char.IsWhiteSpace(text[position])) position++; }

		private string ReadValue() {
			SkipWhite();
			if (position < text.Length && (text[position] == '"' || text[position] == '\'' || text[position] == '{')) {
				char open = text[position];
				char close = open == '{' ? '}' : open;
				StringBuilder value = new StringBuilder();
				position++;
				while (position < text.Length) {
					char c = text[position++];
					if (c == close) {
						if (position < text.Length && text[position] == close) { value.Append(c); position++; continue; }
						break;
					}
					value.Append(c);
				}
				while (position < text.Length && text[position] != separator) position++;
				if (position < text.Length) position++;
				return value.ToString();
			}
			int start = position;
			while (position < text.Length && text[position] != separator) position++;
			string plain = text.Substring(start, position - start).Trim();
			if (position < text.Length) position++;
			return plain;
		}
	}
}
