// The part's string helpers, written from their callers. The files call the same helper class under
// several names (StringUtil2, StringUtil, JsonText, StringHelper); the other names derive from it.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Text;
    using System.Text.RegularExpressions;

    internal class StringUtil2
    {
        protected StringUtil2() { }

        // --- empty checks and defaults ---
        public static bool IsNullOrEmpty(string s) => string.IsNullOrEmpty(s);
        public static string IfEmpty(string s, string defaultValue) => IsNullOrEmpty(s) ? defaultValue : s;

        // --- parsing ---
        /// <summary>TRUE/FALSE (also YES/NO, 1/0, ON/OFF) in any case; empty gives the default; anything else throws.</summary>
        public static bool ToBoolean(string s, bool defaultValue)
        {
            if (IsNullOrEmpty(s)) return defaultValue;
            switch (s.Trim().ToUpperInvariant())
            {
                case "TRUE": case "YES": case "1": case "ON": return true;
                case "FALSE": case "NO": case "0": case "OFF": return false;
            }
            throw new FormatException("Invalid boolean value: " + s);
        }
        public static bool ParseBoolean(string s, bool defaultValue) => ToBoolean(s, defaultValue);

        /// <summary>An integer; empty gives the default.</summary>
        public static int ToInt(string s, int defaultValue) => IsNullOrEmpty(s) ? defaultValue : int.Parse(s.Trim(), CultureInfo.InvariantCulture);
        /// <summary>An integer; the text must be one.</summary>
        public static int ToInt(string s) => int.Parse(s.Trim(), CultureInfo.InvariantCulture);

        /// <summary>Whether the text is a number.</summary>
        public static bool IsNumber(string s)
        {
            double d;
            return !IsNullOrEmpty(s) && double.TryParse(s.Trim(), NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out d);
        }
        /// <summary>Whether the text is a whole number.</summary>
        public static bool IsWholeNumber(string s)
        {
            long l;
            return !IsNullOrEmpty(s) && long.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out l);
        }
        private static readonly string[] certStoreTypes = { "USER", "MACHINE", "PFXFILE", "PFXBLOB", "JKSFILE", "JKSBLOB", "PEMKEY_FILE", "PEMKEY_BLOB", "PUBLIC_KEY_FILE", "PUBLIC_KEY_BLOB", "SSHPUBLIC_KEY_BLOB", "P7BFILE", "P7BBLOB", "SSHPUBLIC_KEY_FILE", "PPKFILE", "PPKBLOB", "XMLFILE", "XMLBLOB" };
        /// <summary>The number of a certificate store type by name (USER 0, MACHINE 1, PFXFILE 2 ...); none given is USER, an unknown name -1.</summary>
        public static int ToCertStoreType(string name) => IsNullOrEmpty(name) ? 0 : Array.IndexOf(certStoreTypes, name.Trim().ToUpperInvariant());

        // --- formatting ---
        public static string FromInt(int i) => i.ToString(CultureInfo.InvariantCulture);
        public static string FromBool(bool b) => b ? "true" : "false";
        /// <summary>A number as text, without a trailing ".0".</summary>
        public static string FromDouble(double d) => d.ToString("R", CultureInfo.InvariantCulture);
        /// <summary>The message of an exception (its type when it has none).</summary>
        public static string GetMessage(Exception e) => IsNullOrEmpty(e.Message) ? e.GetType().Name : e.Message;
        public static string CheckNull(string s) => s ?? "";
        public static string[] ConvertToStringArray(string s, char separator) => s == null ? new string[0] : s.Split(separator);

        /// <summary>
        /// Whether a LIKE pattern holds a wildcard ('%' or '_' not escaped by '\'); the pattern
        /// without its escapes is written into text (when given), which is emptied first.
        /// </summary>
        public static bool HasWildcards(string pattern, JsonBuilder text)
        {
            if (text != null) text.SetLength(0);
            if (pattern == null) return false;
            bool wildcards = false;
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                if (c == '\\' && i + 1 < pattern.Length)
                {
                    c = pattern[++i];
                }
                else if (c == '%' || c == '_')
                {
                    wildcards = true;
                }
                if (text != null) text.Append(c);
            }
            return wildcards;
        }

        /// <summary>A LIKE pattern as the regular expression TextComparer.Like matches ('%' any run, '_' one character, '\\' escapes).</summary>
        public static string ReplaceLikePatternToStandardPattern(string pattern)
        {
            StringBuilder regex = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                if (c == '\\' && i + 1 < pattern.Length) regex.Append(Regex.Escape(pattern[++i].ToString()));
                else if (c == '%') regex.Append(".*");
                else if (c == '_') regex.Append('.');
                else regex.Append(Regex.Escape(c.ToString()));
            }
            return regex.Append('$').ToString();
        }

        // --- comparing ---
        public static bool EqualsIgnoreCase(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

        // --- cutting and joining ---
        /// <summary>The text from start up to (not including) end.</summary>
        public static string Substring(string s, int start, int end) => s.Substring(start, end - start);
        public static string Substring(string s, int start) => s.Substring(start);
        /// <summary>Part of a byte array (start, count).</summary>
        public static byte[] CopyRange(byte[] a, int start, int count) { byte[] r = new byte[count]; Array.Copy(a, start, r, 0, count); return r; }
        public static bool EqualsOrdinal(string a, string b) => string.Equals(a, b);
        /// <summary>
        /// Rows (each a ValueList) as delimited lines, each ended by CRLF: a value that holds the
        /// delimiter, a quote or a line break is quoted (every value when quoteAll), quotes doubled.
        /// </summary>
        public static string Join(ValueList rows, string delimiter, bool quoteAll)
        {
            StringBuilder text = new StringBuilder();
            foreach (object row in rows)
            {
                bool first = true;
                foreach (object item in (ValueList)row)
                {
                    if (!first) text.Append(delimiter);
                    first = false;
                    string value = item == null ? "" : Convert.ToString(item, CultureInfo.InvariantCulture);
                    if (quoteAll || value.Contains(delimiter) || value.IndexOfAny(new[] { '"', '\r', '\n' }) >= 0)
                    {
                        value = "\"" + value.Replace("\"", "\"\"") + "\"";
                    }
                    text.Append(value);
                }
                text.Append("\r\n");
            }
            return text.ToString();
        }
        /// <summary>Whether a value matches a pattern in which '%' stands for any run, case ignored.</summary>
        public static bool MatchesPattern(string pattern, string value) => value != null && Regex.IsMatch(value, "^" + Regex.Escape(pattern ?? "").Replace("%", ".*") + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        /// <summary>A namespace alias: its prefix and URI (prefix=uri).</summary>
        public static string NamespaceAlias(string prefix, string uri) => prefix + "=" + uri;
        public static string RegexReplace(string s, string pattern, string replacement) => Regex.Replace(s, pattern, replacement);
        public static string[] Split(string s, char separator) => s.Split(separator);
        /// <summary>A URL-encoded value decoded ('+' a space).</summary>
        public static string UrlDecode(string s) => Uri.UnescapeDataString(s.Replace('+', ' '));
        public static string GetString(byte[] bytes, string encoding) => Encoding.GetEncoding(encoding).GetString(bytes);
        public static byte[] FromBase64(string base64) => Convert.FromBase64String(base64);
        /// <summary>The key of hidden data is built from bytes by a helper this build does not hold: none.</summary>
        public static string Ap(byte[] keyBytes) => null;
        /// <summary>A number, or the default when none is given; a text that is no number is an error.</summary>
        public static int ParseInt(string s, int defaultValue)
        {
            int value;
            if (IsNullOrEmpty(s)) return defaultValue;
            if (!int.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out value)) throw new CacheException("ParseInt", "Not a number: " + s);
            return value;
        }
        public static bool IsNullOrWhitespace(string s) => string.IsNullOrWhiteSpace(s);
        /// <summary>The index of a name in the names, case ignored, or -1.</summary>
        public static int LookupIgnoreCase(string[] names, string name) => names == null ? -1 : Array.FindIndex(names, n => EqualsIgnoreCase(n, name));
        // --- Java-style cutting, splitting and joining (the FTP session's) ---
        public static string[] Split(string s, string separator) => s.Split(new[] { separator }, StringSplitOptions.None);
        /// <summary>Splits at a separator, the parts trimmed or not.</summary>
        public static string[] Split(string s, string separator, bool trim) => Split(s, separator, trim, false);
        /// <summary>Splits at a separator, the parts trimmed or not, empty parts kept or not.</summary>
        public static string[] Split(string s, string separator, bool trim, bool keepEmpty)
        {
            string[] parts = Split(s, separator);
            if (trim) parts = Array.ConvertAll(parts, p => p.Trim());
            return keepEmpty ? parts : Array.FindAll(parts, p => p.Length > 0);
        }
        public static string Join(string[] parts, string separator) => string.Join(separator, parts);
        public static string Join(string separator, string[] parts) => string.Join(separator, parts);
        public static string Join(string separator, string[] parts, int start, int count) => string.Join(separator, parts, start, count);
        public static bool Contains(string[] values, string value) => Array.IndexOf(values, value) >= 0;
        /// <summary>Trimmed text; with notNull, never null.</summary>
        public static string Trim(string s, bool notNull) => s == null ? (notNull ? "" : null) : s.Trim();
        /// <summary>Whether the text starts with the prefix (a type name with its size, varchar(255)).</summary>
        public static bool StartsWith(string s, string prefix, bool ignoreCase) => s != null && s.StartsWith(prefix, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal);
        /// <summary>Text formatted with its values ({0}, {1} ...).</summary>
        public static string Format(string format, params object[] values) => string.Format(System.Globalization.CultureInfo.InvariantCulture, format, values);
        public static bool b(string a, string b, bool ignoreCase) => ignoreCase ? EqualsIgnoreCase(a, b) : string.Equals(a, b);
        public static string Replace(string s, string oldValue, string newValue) => s.Replace(oldValue, newValue);

        /// <summary>Splits on a separator, dropping empty parts when asked.</summary>
        public static string[] Split(string s, bool removeEmpty, string separator)
        {
            if (s == null) return new string[0];
            return s.Split(new[] { separator }, removeEmpty ? StringSplitOptions.RemoveEmptyEntries : StringSplitOptions.None);
        }
        public static string[] Split(string s, bool removeEmpty, char separator) => Split(s, removeEmpty, separator.ToString());

        /// <summary>First letter upper case, the rest as it is.</summary>
        public static string Capitalize(string s) => IsNullOrEmpty(s) ? s : char.ToUpperInvariant(s[0]) + s.Substring(1);

        /// <summary>A sorted copy of the names.</summary>
        public static string[] Sorted(string[] names)
        {
            string[] copy = (string[])names.Clone();
            Array.Sort(copy, StringComparer.Ordinal);
            return copy;
        }

        /// <summary>
        /// A name usable as an identifier: characters other than letters, digits and '_' become
        /// '_', runs of them count once, and none stays at either end.
        /// </summary>
        public static string ToIdentifier(string s)
        {
            if (s == null) return null;
            return Regex.Replace(s.Trim(), @"[^\p{L}\p{Nd}_]+", "_").Trim('_');
        }

        /// <summary>A column name from an element path: namespace and path separators become '_', '@' goes.</summary>
        public static string ToColumnName(string s)
        {
            if (s == null) return null;
            return Regex.Replace(s.Replace("@", ""), @"[^\p{L}\p{Nd}_]+", "_").Trim('_');
        }

        // --- maps ---
        public static DictionaryCursor GetCursor(global::ColumnMap map) => map.GetCursor();

        /// <summary>The values whose names start with the prefix before '*', keyed by the rest of the name.</summary>
        public static global::ColumnMap GetPrefixedValues(ConfigReader settings, string pattern)
        {
            string prefix = pattern.EndsWith("*") ? pattern.Substring(0, pattern.Length - 1) : pattern;
            global::ColumnMap map = new global::ColumnMap();
            foreach (string name in settings.GetNames())
            {
                if (name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) && name.Length > prefix.Length)
                {
                    map.Put(name.Substring(prefix.Length), settings.Get(name));
                }
            }
            return map;
        }
        /// <summary>Fills the values a row lacks from another row (the connection's).</summary>
        public static void FillMissing(ConfigReader target, ConfigReader source)
        {
            foreach (string name in source.GetNames())
            {
                if (IsNullOrEmpty(target.Get(name))) target.Push(name, source.Get(name));
            }
        }

        // --- bytes and encodings ---
        public static string GetString(byte[] bytes, int offset, int count, string encoding) => Encoding.GetEncoding(encoding).GetString(bytes, offset, count);
        public static string DecodeBase64(string s) => Encoding.UTF8.GetString(Convert.FromBase64String(s));
        public static string DecodeHtml(string s) => System.Net.WebUtility.HtmlDecode(s);
        public static string DecodeXml(string s) => s.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", "\"").Replace("&apos;", "'").Replace("&amp;", "&");
        public static string UrlEncode(string s) => Uri.EscapeDataString(s ?? "");
        /// <summary>Percent-encoding as OAuth 1.0 signs it (RFC 3986 unreserved characters stay).</summary>
        public static string EncodeOAuth(string s)
        {
            StringBuilder sb = new StringBuilder();
            foreach (byte b in Encoding.UTF8.GetBytes(s ?? ""))
            {
                char c = (char)b;
                if ((c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c >= '0' && c <= '9') || c == '-' || c == '.' || c == '_' || c == '~') sb.Append(c);
                else sb.Append('%').Append(((int)b).ToString("X2"));
            }
            return sb.ToString();
        }

        // --- locations ---
        /// <summary>Checks that an http(s) address is well formed.</summary>
        public static void CheckHttpProtocol(string url)
        {
            Uri u;
            if (!Uri.TryCreate(url, UriKind.Absolute, out u)) throw new RequestException("Invalid URI: " + url);
        }
        /// <summary>A file:// address as a plain path.</summary>
        public static string NormalizePath(string url)
        {
            if (url != null && url.StartsWith("file://", StringComparison.OrdinalIgnoreCase))
            {
                return new Uri(url).LocalPath;
            }
            return url;
        }
        /// <summary>A relative path is taken relative to the folder given; an absolute one stays.</summary>
        public static string CombinePath(string folder, string path)
        {
            if (IsNullOrEmpty(folder) || Path.IsPathRooted(path)) return path;
            return Path.Combine(folder, path);
        }
        public static StreamOpener GetStreamOpener(ConfigSource p) => new LocalStreamOpener();
        /// <summary>Opens a local file for writing (appending when asked).</summary>
        public static OutputStream OpenOutput(ConfigSource p, string path, bool append) => new OutputStream(new System.IO.FileStream(NormalizePath(path), append ? FileMode.Append : FileMode.Create, FileAccess.Write));
        public static byte[] ReadAllBytes(ConfigSource p, string path) => File.ReadAllBytes(path);
    }

    /// <summary>The string helpers under another name.</summary>
    internal class StringUtil : StringUtil2 { }

    /// <summary>The string helpers under another name.</summary>
    internal class JsonText : StringUtil2 { }

    /// <summary>The string helpers under another name.</summary>
    internal class StringHelper : StringUtil2 { }

    /// <summary>Array copy.</summary>
    internal static class ArrayUtil
    {
        /// <summary>The current time in milliseconds.</summary>
        public static long NowMillis() => DateTime.UtcNow.Ticks / TimeSpan.TicksPerMillisecond;
        public static void Copy(Array source, int sourceIndex, Array target, int targetIndex, int length) => Array.Copy(source, sourceIndex, target, targetIndex, length);
    }

    /// <summary>SQL LIKE matching: '%' any run, '_' one character, case ignored.</summary>
    internal static class TextComparer
    {
        /// <summary>Whether a value matches a pattern that ReplaceLikePatternToStandardPattern made.</summary>
        public static bool Like(string value, string regex) => Regex.IsMatch(value, regex, RegexOptions.IgnoreCase | RegexOptions.Singleline);

        public static bool MatchesLike(string value, string pattern)
        {
            string regex = "^" + Regex.Escape(pattern).Replace("%", ".*").Replace("_", ".") + "$";
            return Regex.IsMatch(value, regex, RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }
    }

    /// <summary>Opens a local file for reading ("r") or writing.</summary>
    internal interface StreamOpener
    {
        object OpenLocation(string path, string mode, bool append);
    }

    /// <summary>Opens local files.</summary>
    internal class LocalStreamOpener : StreamOpener
    {
        public object OpenLocation(string path, string mode, bool append)
        {
            System.IO.FileStream fs = mode == "r"
                ? new System.IO.FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                : new System.IO.FileStream(path, append ? FileMode.Append : FileMode.Create, FileAccess.Write);
            return new ResponseStream(fs);
        }
    }

    /// <summary>A stream that reads or writes through to another.</summary>
    internal class ResponseStream : Stream
    {
        private readonly Stream inner;
        public ResponseStream(Stream inner) { this.inner = inner; }
        public override bool CanRead => inner.CanRead;
        public override bool CanSeek => inner.CanSeek;
        public override bool CanWrite => inner.CanWrite;
        public override long Length => inner.Length;
        public override long Position { get => inner.Position; set => inner.Position = value; }
        public override void Flush() => inner.Flush();
        public override int Read(byte[] buffer, int offset, int count) => inner.Read(buffer, offset, count);
        public override long Seek(long offset, SeekOrigin origin) => inner.Seek(offset, origin);
        public override void SetLength(long value) => inner.SetLength(value);
        public override void Write(byte[] buffer, int offset, int count) => inner.Write(buffer, offset, count);
        public override void Close() { inner.Close(); base.Close(); }
    }
}
