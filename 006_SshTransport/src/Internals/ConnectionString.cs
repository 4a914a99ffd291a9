using System;
using System.Globalization;
using System.Text;

namespace SshTransport
{
	/// <summary>
	/// One key=value pair read from a connection string.
	/// </summary>
	internal sealed class ParsedConnectionInfo
	{
		public string Key;
		public string Value;

		public ParsedConnectionInfo(string key, string value)
		{
			Key = key;
			Value = value;
		}
	}

	/// <summary>
	/// Reads key=value pairs separated by ';'. A value may be quoted with ' or " (a doubled quote
	/// inside stands for one); unquoted values are trimmed. Parts without '=' or without a key are
	/// skipped. NextElement and NextEntry both give the next pair, null at the end.
	/// </summary>
	internal sealed class ConnectionStringParser
	{
		private readonly string text;
		private int pos;

		public ConnectionStringParser(string text)
		{
			this.text = text ?? "";
		}

		public ParsedConnectionInfo NextEntry() { return NextElement(); }

		public ParsedConnectionInfo NextElement()
		{
			while (pos < text.Length)
			{
				int eq = text.IndexOf('=', pos);
				int semi = text.IndexOf(';', pos);
				if (eq < 0 || (semi >= 0 && semi < eq))
				{
					if (semi < 0) { pos = text.Length; return null; }
					pos = semi + 1;
					continue;
				}
				string key = text.Substring(pos, eq - pos).Trim();
				pos = eq + 1;
				string value = ReadValue();
				if (key.Length > 0)
					return new ParsedConnectionInfo(key, value);
			}
			return null;
		}

		private string ReadValue()
		{
			while (pos < text.Length && char.IsWhiteSpace(text[pos])) pos++;
			if (pos < text.Length && (text[pos] == '\'' || text[pos] == '"'))
			{
				char quote = text[pos++];
				StringBuilder sb = new StringBuilder();
				while (pos < text.Length)
				{
					char c = text[pos++];
					if (c == quote)
					{
						if (pos < text.Length && text[pos] == quote) { sb.Append(c); pos++; continue; }
						break;
					}
					sb.Append(c);
				}
				int next = text.IndexOf(';', pos);
				pos = next < 0 ? text.Length : next + 1;
				return sb.ToString();
			}
			int end = text.IndexOf(';', pos);
			if (end < 0) end = text.Length;
			string v = text.Substring(pos, end - pos).Trim();
			pos = end + 1;
			return v;
		}
	}

	/// <summary>
	/// Writes key=value pairs joined by ';', quoting a value that holds ';', '=', a quote or
	/// leading or trailing blanks. A null value writes nothing.
	/// </summary>
	internal sealed class KeyValueWriter
	{
		private readonly StringBuilder sb = new StringBuilder();

		public void Set(string key, string value)
		{
			if (value == null)
				return;
			if (sb.Length > 0)
				sb.Append(';');
			sb.Append(key).Append('=');
			bool quote = value.IndexOfAny(new char[] { ';', '=', '\'', '"' }) >= 0 || value.Trim().Length != value.Length;
			if (!quote)
				sb.Append(value);
			else if (value.IndexOf('"') < 0)
				sb.Append('"').Append(value).Append('"');
			else
				sb.Append('\'').Append(value.Replace("'", "''")).Append('\'');
		}

		public string ToConnectionString()
		{
			return sb.ToString();
		}
	}

	/// <summary>Formats a message with the invariant culture.</summary>
	internal static class MessageFormatter
	{
		public static string Format(string format, object[] args)
		{
			return string.Format(CultureInfo.InvariantCulture, format, args);
		}

		public static string y(string format, object[] args)
		{
			return Format(format, args);
		}
	}
}
