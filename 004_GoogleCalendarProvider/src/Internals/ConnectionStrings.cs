using System.Text;

namespace GoogleCalendarProvider {
	/// <summary>
	/// Reads name=value pairs separated by ';' (or the separator set with w). A value may be quoted
	/// with ' or " (a doubled quote inside stands for one); names and unquoted values are trimmed.
	/// Each pair comes back as a NameValueHint whose Name and Value hold the name and whose Hint
	/// holds the value; with Y(true) an entry without '=' comes back as a name with no value.
	/// </summary>
	internal sealed class ConnectionStringParser {
		private readonly string text;
		private int pos;
		private bool allowBareNames;
		private char separator = ';';

		public ConnectionStringParser(string text) { this.text = text ?? ""; }

		/// <summary>Whether an entry without '=' is read as a bare name.</summary>
		public void Y(bool value) { allowBareNames = value; }

		/// <summary>Sets the character between entries.</summary>
		public void w(char value) { separator = value; }

		public NameValueHint Next() { return B(); }

		/// <summary>The next pair, or null at the end.</summary>
		public NameValueHint B() {
			while (pos < text.Length) {
				int start = pos;
				StringBuilder name = new StringBuilder();
				while (pos < text.Length && text[pos] != '=' && text[pos] != separator) name.Append(text[pos++]);
				string key = name.ToString().Trim();
				if (pos >= text.Length || text[pos] == separator) {
					pos++;
					if (allowBareNames && key.Length > 0) return Pair(key, null);
					continue;
				}
				pos++;
				string value = ReadValue();
				if (key.Length > 0) return Pair(key, value);
			}
			return null;
		}

		private static NameValueHint Pair(string name, string value) {
			NameValueHint pair = new NameValueHint();
			pair.Name = name;
			pair.Value = name;
			pair.Hint = value;
			return pair;
		}

		private string ReadValue() {
			while (pos < text.Length && char.IsWhiteSpace(text[pos]) && text[pos] != separator) pos++;
			if (pos < text.Length && (text[pos] == '\'' || text[pos] == '"')) {
				char quote = text[pos++];
				StringBuilder sb = new StringBuilder();
				while (pos < text.Length) {
					char c = text[pos++];
					if (c == quote) {
						if (pos < text.Length && text[pos] == quote) { sb.Append(c); pos++; continue; }
						break;
					}
					sb.Append(c);
				}
				while (pos < text.Length && text[pos] != separator) pos++;
				pos++;
				return sb.ToString();
			}
			int end = text.IndexOf(separator, pos);
			if (end < 0) end = text.Length;
			string v = text.Substring(pos, end - pos).Trim();
			pos = end + 1;
			return v;
		}
	}

	/// <summary>
	/// Writes name=value pairs joined by ';' (a), quoting a value that holds ';', '=', a quote or
	/// leading or trailing spaces; a null value writes nothing. Q returns the text.
	/// </summary>
	internal sealed class ConnectionStringWriter {
		private readonly StringBuilder sb = new StringBuilder();

		public void a(string name, string value) {
			if (value == null) return;
			if (sb.Length > 0) sb.Append(';');
			sb.Append(name).Append('=');
			bool quote = value.IndexOfAny(new char[] { ';', '=', '\'', '"' }) >= 0 || value.Trim().Length != value.Length;
			if (!quote) sb.Append(value);
			else if (value.IndexOf('"') < 0) sb.Append('"').Append(value).Append('"');
			else sb.Append('\'').Append(value.Replace("'", "''")).Append('\'');
		}

		public string Q() { return sb.ToString(); }
	}
}
