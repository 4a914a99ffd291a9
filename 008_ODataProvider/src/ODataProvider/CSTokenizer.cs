using System;
using System.Text;

namespace System.Data.CData.SharePoint
{
	/// <summary>One key=value pair of a connection string.</summary>
	internal class CSToken
	{
		public string key;
		public string value;

		public CSToken(string key, string value)
		{
			this.key = key;
			this.value = value;
		}
	}
	/// <summary>
	/// Reads key=value pairs separated by ';'. A value may be quoted with ' or ", a doubled quote
	/// inside standing for one; unquoted values are trimmed. Parts without a key are skipped.
	/// </summary>
	internal class CSTokenizer
	{
		private readonly string text;
		private int pos;
		/// <summary>The character between pairs (';' unless set otherwise).</summary>
		protected char separator = ';';
		/// <summary>Whether a part without '=' is a key with no value (else it is skipped).</summary>
		protected bool bareKeys;

		public CSTokenizer(string text) { this.text = text ?? ""; }

		/// <summary>The next pair, or null at the end.</summary>
		public CSToken Next()
		{
			while (this.pos < this.text.Length)
			{
				int eq = this.text.IndexOf('=', this.pos);
				int semi = this.text.IndexOf(this.separator, this.pos);
				if (eq < 0 || (semi >= 0 && semi < eq))
				{
					if (this.bareKeys)
					{
						int end = semi < 0 ? this.text.Length : semi;
						string bare = this.text.Substring(this.pos, end - this.pos).Trim();
						this.pos = end + 1;
						if (bare.Length > 0) return new ODataProvider.ParsedSettings(bare, null);
						continue;
					}
					if (semi < 0) { this.pos = this.text.Length; return null; }
					this.pos = semi + 1;
					continue;
				}
				string key = this.text.Substring(this.pos, eq - this.pos).Trim();
				this.pos = eq + 1;
				string value = this.ReadValue();
				if (key.Length > 0) return new ODataProvider.ParsedSettings(key, value);
			}
			return null;
		}

		private string ReadValue()
		{
			while (this.pos < this.text.Length && char.IsWhiteSpace(this.text[this.pos])) this.pos++;
			if (this.pos < this.text.Length && (this.text[this.pos] == '\'' || this.text[this.pos] == '"'))
			{
				char quote = this.text[this.pos++];
				StringBuilder value = new StringBuilder();
				while (this.pos < this.text.Length)
				{
					char c = this.text[this.pos++];
					if (c == quote)
					{
						if (this.pos < this.text.Length && this.text[this.pos] == quote) { value.Append(c); this.pos++; continue; }
						break;
					}
					value.Append(c);
				}
				int next = this.text.IndexOf(this.separator, this.pos);
				this.pos = next < 0 ? this.text.Length : next + 1;
				return value.ToString();
			}
			int end = this.text.IndexOf(this.separator, this.pos);
			if (end < 0) end = this.text.Length;
			string plain = this.text.Substring(this.pos, end - this.pos).Trim();
			this.pos = end + 1;
			return plain;
		}
	}
	/// <summary>Connection string helpers.</summary>
	internal static class Utils
	{
		/// <summary>
		/// Appends key=value, ';' between pairs, quoting a value that holds ';', '=', a quote or
		/// leading or trailing spaces; a null value writes nothing.
		/// </summary>
		public static void AppendKeyValuePair(StringBuilder builder, string key, string value)
		{
			if (value == null) return;
			if (builder.Length > 0) builder.Append(';');
			builder.Append(key).Append('=');
			bool quote = value.IndexOfAny(new char[] { ';', '=', '\'', '"' }) >= 0 || value.Trim().Length != value.Length;
			if (!quote) builder.Append(value);
			else if (value.IndexOf('"') < 0) builder.Append('"').Append(value).Append('"');
			else builder.Append('\'').Append(value.Replace("'", "''")).Append('\'');
		}
	}
}

namespace ODataProvider
{
	/// <summary>A key=value pair of a connection string, as the connection's licence and option readers take it.</summary>
	internal sealed class ParsedSettings : System.Data.CData.SharePoint.CSToken
	{
		public ParsedSettings(string key, string value) : base(key, value) { }

		/// <summary>The key.</summary>
		public string E { get { return this.key; } }

		/// <summary>The value.</summary>
		public string M { get { return this.value; } }
	}
	/// <summary>The connection string reader the connection's licence and option code use.</summary>
	internal sealed class ConnectionStringParser : System.Data.CData.SharePoint.CSTokenizer
	{
		public ConnectionStringParser(string text) : base(text) { }

		/// <summary>The next pair, or null at the end.</summary>
		public ParsedSettings G() { return (ParsedSettings)this.Next(); }

		/// <summary>Sets the character between pairs.</summary>
		public void b(char value) { this.separator = value; }

		/// <summary>Sets whether a part without '=' is read as a key with no value.</summary>
		public void r(bool value) { this.bareKeys = value; }
	}
}
