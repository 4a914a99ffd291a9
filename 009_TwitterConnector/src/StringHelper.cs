using System;
using System.Globalization;
using System.Text;

namespace Twitter.Connector
{
    /// <summary>
    /// String, number and record helpers of the part. Several names stand for one helper because
    /// the files of the part call it so.
    /// </summary>
    internal static class StringHelper
    {
        /// <summary>A name as the connection keeps its properties: lower case.</summary>
        public static string ToLower(string s) { return s == null ? null : s.ToLowerInvariant(); }

        /// <summary>The LIKE pattern of a filter value, as LikePattern matches it.</summary>
        public static string ToLikePattern(string s) { return s; }

        /// <summary>
        /// Whether a LIKE pattern needs matching (it holds an unescaped '%' or '_'); when it does
        /// not, the builder (when given) gets the pattern's plain text.
        /// </summary>
        public static bool HasWildcards(string pattern, TextBuilder plain)
        {
            if (plain != null) plain.SetLength(0);
            if (pattern == null) return false;
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                if (c == '\\' && i + 1 < pattern.Length) { i++; if (plain != null) plain.Append(pattern[i]); continue; }
                if (c == '%' || c == '_') return true;
                if (plain != null) plain.Append(c);
            }
            return false;
        }
        public static bool IsNullOrEmpty(string s) { return string.IsNullOrEmpty(s); }
        public static bool IsEmpty(string s) { return string.IsNullOrEmpty(s); }
        public static bool IsNull(string s) { return s == null; }

        /// <summary>Equal without regard to case; null equals only null.</summary>
        public static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
        public static bool SameText(string a, string b) { return EqualsIgnoreCase(a, b); }
        public static bool EqualsOrdinal(string a, string b) { return string.Equals(a, b, StringComparison.Ordinal); }

        /// <summary>true/t/1/yes/on and false/f/0/no/off, any case; anything else gives the default.</summary>
        public static bool ParseBoolean(string s, bool def)
        {
            if (string.IsNullOrEmpty(s))
                return def;
            switch (s.Trim().ToLowerInvariant())
            {
                case "true": case "t": case "1": case "yes": case "on": return true;
                case "false": case "f": case "0": case "no": case "off": return false;
                default: return def;
            }
        }
        public static bool ToBool(string s, bool def) { return ParseBoolean(s, def); }
        public static bool GetBool(string s, bool def) { return ParseBoolean(s, def); }

        public static int ToInt(string s, int def)
        {
            int value;
            return s != null && int.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : def;
        }
        public static int ToInt(string s) { return ToInt(s, 0); }

        public static long ParseInt64(string s, long def)
        {
            long value;
            return s != null && long.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : def;
        }
        public static long ToLong(string s, long def) { return ParseInt64(s, def); }

        /// <summary>s, or def when s is empty.</summary>
        public static string IfEmpty(string s, string def) { return string.IsNullOrEmpty(s) ? def : s; }

        public static string FromBool(bool b) { return b ? "True" : "False"; }

        /// <summary>The message of an exception.</summary>
        public static string GetMessage(Exception ex) { return ex == null ? "" : ex.Message; }
        public static string GetErrDetail(Exception ex) { return GetMessage(ex); }

        /// <summary>Splits at every occurrence of separator.</summary>
        public static string[] Split(string s, string separator)
        {
            return (s ?? "").Split(new string[] { separator }, StringSplitOptions.None);
        }
        public static string[] Split(string s, char separator) { return (s ?? "").Split(separator); }

        public static string Format(string format, string[] args)
        {
            return string.Format(CultureInfo.InvariantCulture, format, (object[])args);
        }

        /// <summary>Escapes '\' and ',' so a value can stand in a comma-joined list.</summary>
        public static string EscapeString(string s)
        {
            return (s ?? "").Replace("\\", "\\\\").Replace(",", "\\,");
        }

        public static string Clean(string s) { return (s ?? "").Trim(); }

        /// <summary>A list value "[a,b]" without its brackets; other values as they are.</summary>
        public static string StripBrackets(string s)
        {
            if (s != null && s.Length >= 2 && s[0] == '[' && s[s.Length - 1] == ']')
                return s.Substring(1, s.Length - 2);
            return s;
        }

        /// <summary>URL-decodes a value.</summary>
        public static string UrlDecode(string s) { return Uri.UnescapeDataString((s ?? "").Replace('+', ' ')); }

        /// <summary>UTF-8 text to bytes and back.</summary>
        public static byte[] GetUtf8Bytes(string s) { return Encoding.UTF8.GetBytes(s ?? ""); }
        /// <summary>The bytes held by a blob.</summary>
        public static byte[] GetBytes(BinaryBlob blob) { return blob.ToArray(); }
        public static string FromUtf8(byte[] b) { return b == null ? null : Encoding.UTF8.GetString(b); }

        /// <summary>A token that differs from call to call.</summary>
        public static string NewToken() { return DateTime.UtcNow.Ticks.ToString(CultureInfo.InvariantCulture); }

        /// <summary>
        /// Copies the values of source into target. With overwrite false, names that target holds
        /// already keep their values.
        /// </summary>
        public static void CopyValues(ExecutionContext2 source, ExecutionContext2 target, bool overwrite)
        {
            foreach (string name in source.GetNames())
            {
                if (!overwrite && target.CountValues(name) > 0)
                    continue;
                target.SetValue(name, null);
                for (int i = 0; i < source.CountValues(name); i++)
                    target.SetValue(name + "#", source.FindValue(name, i));
            }
        }

        /// <summary>
        /// Stores on a request where service errors stand in a response: the paths of the message
        /// and of the code, and the codes that mean the service is unavailable.
        /// </summary>
        public static void SetErrorPaths(ExecutionContext2 request, string[] messagePaths, string[] codePaths, string[] duplicateCodePaths, string[] unavailableCodes, string matchMode)
        {
            foreach (string p in messagePaths) request.SetValue("errormessagepath#", p);
            foreach (string p in codePaths) request.SetValue("errorcodepath#", p);
            foreach (string p in duplicateCodePaths) request.SetValue("duplicateerrorcodepath#", p);
            foreach (string c in unavailableCodes) request.SetValue("unavailablecode#", c);
            request.SetValue("errorcodematch", matchMode);
        }
    }

    /// <summary>
    /// Java-style substring helpers.
    /// </summary>
    internal static class StringHelper2
    {
        /// <summary>The parts of s between the separators.</summary>
        public static string[] Split(string s, string separator) { return StringHelper.Split(s, separator); }
        /// <summary>The text of a builder from start on.</summary>
        public static string Substring(TextBuilder s, int start) { return Substring(s.ToString(), start); }

        /// <summary>The characters from start up to, not including, end.</summary>
        public static string Substring(string s, int start, int end)
        {
            return s.Substring(start, end - start);
        }

        public static string Substring(string s, int start)
        {
            return s.Substring(start);
        }

        public static bool EqualsIgnoreCase(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }
    }

    /// <summary>
    /// An error of the part, with the code or area it comes from.
    /// </summary>
    internal class ConnectorException : Exception
    {
        private readonly string code;
        /// <summary>The count a subclass reports (CounterBase.GetCount).</summary>
        protected internal int Count;

        protected ConnectorException()
        {
        }

        public ConnectorException(string code, string message) : base(message)
        {
            this.code = code;
        }

        public ConnectorException(string code, string message, Exception inner) : base(message, inner)
        {
            this.code = code;
        }

        public string GetCode()
        {
            return code;
        }

        /// <summary>The message.</summary>
        public string GetMessage()
        {
            return Message;
        }
    }

    /// <summary>
    /// An error an operation raises to its caller.
    /// </summary>
    internal class ApiException : ConnectorException
    {
        public ApiException(string message) : base("", message)
        {
        }

        public ApiException(Exception inner) : base("", StringHelper.GetMessage(inner))
        {
        }
    }

    /// <summary>
    /// A catalog of translated messages keyed by the English text.
    /// </summary>
    internal abstract class MessageCatalogBase
    {
    }

    /// <summary>
    /// Builds exceptions from a message catalog: the message is translated when the user
    /// interface language is the catalog's language (CatalogLanguage), then formatted with the arguments.
    /// </summary>
    internal static class ErrorFactory
    {
        public static readonly string CatalogLanguage = "ja";

        public static ConnectorException Create(ErrorMessages catalog, string code, string defaultMessage, object[] args)
        {
            string lookUp = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName;
            string message = catalog.LocalizeMessage(lookUp, defaultMessage);
            if (args != null && args.Length > 0)
                message = string.Format(CultureInfo.InvariantCulture, message, args);
            return new ConnectorException(code, message);
        }
    }

    /// <summary>
    /// Message text of an exception; also the error of a numbered failure (a checksum that doesn't match).
    /// </summary>
    internal class ErrorFormatter : ConnectorException
    {
        public ErrorFormatter(int code, string message) : base(code.ToString(System.Globalization.CultureInfo.InvariantCulture), message)
        {
        }

        public static string GetExceptionMessage(Exception ex)
        {
            return StringHelper.GetMessage(ex);
        }
    }
}
