using System;
using System.Globalization;
using System.Text;

namespace Twitter.Connector
{
    /// <summary>
    /// One key=value pair read from a connection string.
    /// </summary>
    internal sealed class ConnectionStringPair
    {
        public string Key;
        public string Value;

        public ConnectionStringPair(string key, string value)
        {
            Key = key;
            Value = value;
        }
    }

    /// <summary>
    /// Reads key=value pairs separated by ';'. A value may be quoted with ' or ", a doubled quote
    /// inside stands for one; unquoted values are trimmed. Pairs without a key are skipped.
    /// </summary>
    internal sealed class ConnectionStringReader
    {
        private readonly string text;
        private int pos;

        public ConnectionStringReader(string text)
        {
            this.text = text ?? "";
        }

        public ConnectionStringPair ReadNextPair()
        {
            while (pos < text.Length)
            {
                int eq = text.IndexOf('=', pos);
                int semi = text.IndexOf(';', pos);
                if (eq < 0 || (semi >= 0 && semi < eq))
                {
                    // A part without '=' names no setting.
                    if (semi < 0) { pos = text.Length; return null; }
                    pos = semi + 1;
                    continue;
                }
                string key = text.Substring(pos, eq - pos).Trim();
                pos = eq + 1;
                string value = ReadValue();
                if (key.Length > 0)
                    return new ConnectionStringPair(key, value);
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
    /// leading or trailing spaces. A null value writes nothing.
    /// </summary>
    internal sealed class ConnectionStringWriter
    {
        private readonly StringBuilder sb = new StringBuilder();

        public void AppendKeyValuePair(string key, string value)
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

        public string Build()
        {
            return sb.ToString();
        }
    }

    /// <summary>
    /// Formats a message with the invariant culture.
    /// </summary>
    internal static class MessageFormatter2
    {
        public static string Format(string format, object[] args)
        {
            return string.Format(CultureInfo.InvariantCulture, format, args);
        }

        public static string V(string format, object[] args)
        {
            return Format(format, args);
        }

        public static string E(string format, params object[] args)
        {
            return Format(format, args);
        }
    }
}
