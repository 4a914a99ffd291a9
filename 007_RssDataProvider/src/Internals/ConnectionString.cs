// The part's connection-string reader and writer, written from their caller
// (RSSConnectionStringBuilder): pairs separated by ';', values optionally quoted with ' or "
// (a doubled quote inside stands for one).
namespace RssDataProvider
{
    using System.Data.Common;
    using System.Text;

    internal class ConnectionStringPair
    {
        /// <summary>
        /// Read by name from the pair returned by ConnectionStringParser.Next.
        /// </summary>
        public string Key;
        public string Value;
    }

    /// <summary>
    /// Each call to Next resumes at position, where the previous call stopped, so the pairs come
    /// out in text order. After the last pair, every further call returns null.
    /// </summary>
    internal class ConnectionStringParser
    {
        private readonly string text;
        private int position;

        /// <summary>
        /// A null text reads as empty, so the first Next returns null.
        /// </summary>
        public ConnectionStringParser(string text) { this.text = text ?? ""; }

        /// <summary>The next pair, or null at the end. A key without '=' gets an empty value.</summary>
        public ConnectionStringPair Next()
        {
            while (position < text.Length && (text[position] == ';' || char.IsWhiteSpace(text[position]))) position++;
            // The loop above skips ';' and whitespace, so empty segments such as ";;" yield no
            // pair.
            if (position >= text.Length) return null;
            int start = position;
            while (position < text.Length && text[position] != '=' && text[position] != ';') position++;
            // The key ends at the first '=' or ';' and is trimmed. For example, " Url = x" gives
            // the key "Url".
            ConnectionStringPair pair = new ConnectionStringPair { Key = text.Substring(start, position - start).Trim(), Value = "" };
            // A segment without '=', as in "Flag;", returns at once with an empty value. The ';'
            // is left for the next call to skip.
            if (position >= text.Length || text[position] == ';') return pair;
            position++;
            while (position < text.Length && char.IsWhiteSpace(text[position])) position++;
            if (position < text.Length && (text[position] == '\'' || text[position] == '"'))
            {
                char quote = text[position++];
                StringBuilder sb = new StringBuilder();
                while (position < text.Length)
                {
                    char c = text[position++];
                    if (c == quote)
                    {
                        // A doubled quote stands for one. For example, 'it''s' reads as it's.
                        if (position < text.Length && text[position] == quote) { sb.Append(c); position++; continue; }
                        // A single closing quote ends the value. If the quote is never closed, the
                        // value runs to the end of the text.
                        break;
                    }
                    sb.Append(c);
                }
                while (position < text.Length && text[position] != ';') position++;
                // Anything between the closing quote and the next ';' has been passed over. For
                // example, Key='a' b; gives the value "a".
                pair.Value = sb.ToString();
            }
            else
            {
                start = position;
                while (position < text.Length && text[position] != ';') position++;
                // Only ';' ends an unquoted value, so it may contain '='. For example, "Q=a=b"
                // gives the value "a=b", trimmed.
                pair.Value = text.Substring(start, position - start).Trim();
            }
            return pair;
        }
    }

    internal class ConnectionStringWriter
    {
        private readonly StringBuilder sb = new StringBuilder();

        public void Add(string key, string value)
        {
            // The framework's AppendKeyValuePair does the quoting and escaping. A null value is
            // written as empty.
            DbConnectionStringBuilder.AppendKeyValuePair(sb, key, value ?? "");
        }

        public string ToConnectionString() => sb.ToString();
    }
}
