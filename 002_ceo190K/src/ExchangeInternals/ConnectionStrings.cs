using System.Text;

namespace ceo190K {
	/// <summary>One key=value pair of a connection string: r is the key, E the value.</summary>
	internal sealed class CC {
		public string r;
		public string E;

		public CC(string key, string value) {
			r = key;
			E = value;
		}
	}

	/// <summary>
	/// Reads key=value pairs separated by ';' (K returns the next, null at the end). A value may be
	/// quoted with ' or ", a doubled quote inside standing for one; unquoted values are trimmed.
	/// A part without '=' or without a key is skipped.
	/// </summary>
	internal sealed class CL {
		private readonly string text;
		private int pos;

		public CL(string text) {
			this.text = text ?? "";
		}

		public CC K() {
			while (pos < text.Length) {
				int eq = text.IndexOf('=', pos);
				int semi = text.IndexOf(';', pos);
				if (eq < 0 || (semi >= 0 && semi < eq)) {
					if (semi < 0) {
						pos = text.Length;
						return null;
					}
					pos = semi + 1;
					continue;
				}
				string key = text.Substring(pos, eq - pos).Trim();
				pos = eq + 1;
				string value = ReadValue();
				if (key.Length > 0) {
					return new CC(key, value);
				}
			}
			return null;
		}

		private string ReadValue() {
			while (pos < text.Length && char.IsWhiteSpace(text[pos])) {
				pos++;
			}
			if (pos < text.Length && (text[pos] == '\'' || text[pos] == '"')) {
				char quote = text[pos++];
				StringBuilder value = new StringBuilder();
				while (pos < text.Length) {
					char c = text[pos++];
					if (c == quote) {
						if (pos < text.Length && text[pos] == quote) {
							value.Append(c);
							pos++;
							continue;
						}
						break;
					}
					value.Append(c);
				}
				int next = text.IndexOf(';', pos);
				pos = next < 0 ? text.Length : next + 1;
				return value.ToString();
			}
			int end = text.IndexOf(';', pos);
			if (end < 0) {
				end = text.Length;
			}
			string plain = text.Substring(pos, end - pos).Trim();
			pos = end + 1;
			return plain;
		}

		/// <summary>
		/// Appends key=value to a connection string, quoting a value that holds ';', '=', a quote or
		/// outer spaces; a null value appends nothing.
		/// </summary>
		public static void Append(StringBuilder connectionString, string key, string value) {
			if (value == null) {
				return;
			}
			if (connectionString.Length > 0) {
				connectionString.Append(';');
			}
			connectionString.Append(key).Append('=');
			bool quote = value.IndexOfAny(new char[] { ';', '=', '\'', '"' }) >= 0 || value.Trim().Length != value.Length;
			if (!quote) {
				connectionString.Append(value);
			}
			else if (value.IndexOf('"') < 0) {
				connectionString.Append('"').Append(value).Append('"');
			}
			else {
				connectionString.Append('\'').Append(value.Replace("'", "''")).Append('\'');
			}
		}
	}
}
