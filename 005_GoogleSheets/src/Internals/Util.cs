using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace GoogleSheets {
	/// <summary>
	/// The part's string and value helpers, under the names its callers use: tests for empty text,
	/// case-insensitive comparison, parsing with a default, splitting, joining, formatting and
	/// escaping.
	/// </summary>
	internal static partial class ErrorContext {
		public static bool fY(string value) { return string.IsNullOrEmpty(value); }
		public static bool IsNullOrEmpty(string value) { return string.IsNullOrEmpty(value); }
		public static bool IsEmpty(string value) { return string.IsNullOrEmpty(value); }

		public static bool EqualsIC(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
		public static bool Eq(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }

		/// <summary>A setting's name as the settings table keys it: no spaces, lower case.</summary>
		public static string SpacelessNormalize(string name) {
			if (name == null) return null;
			StringBuilder text = new StringBuilder(name.Length);
			foreach (char c in name) if (!char.IsWhiteSpace(c)) text.Append(char.ToLowerInvariant(c));
			return text.ToString();
		}

		/// <summary>The text, or the default when it is null or empty.</summary>
		public static string YI(string value, string defaultValue) { return string.IsNullOrEmpty(value) ? defaultValue : value; }

		public static int ToInt(string value, int defaultValue) {
			int result;
			return value != null && int.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
		}
		public static int ToInt(string value) { return ToInt(value, 0); }
		public static int PM(string value) { return int.Parse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture); }

		public static double YU(string value, double defaultValue) {
			double result;
			return value != null && double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
		}

		/// <summary>"true"/"false" (any case) as a flag; anything else gives the default.</summary>
		public static bool ToBool(string value, bool defaultValue) {
			if (value == null) return defaultValue;
			string text = value.Trim();
			if (text.Equals("true", StringComparison.OrdinalIgnoreCase)) return true;
			if (text.Equals("false", StringComparison.OrdinalIgnoreCase)) return false;
			return defaultValue;
		}
		public static bool ToBoolean(object value, bool defaultValue) {
			if (value is bool) return (bool)value;
			return ToBool(value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture), defaultValue);
		}

		/// <summary>The bytes of a text in an encoding (KL) and the text of bytes in one (h).</summary>
		public static byte[] KL(string text, string encoding) { return System.Text.Encoding.GetEncoding(encoding).GetBytes(text ?? ""); }
		public static string h(byte[] bytes, int offset, int count, string encoding) { return System.Text.Encoding.GetEncoding(encoding).GetString(bytes, offset, count); }
		public static string fP(int value) { return value.ToString(CultureInfo.InvariantCulture); }
		public static string fP(long value) { return value.ToString(CultureInfo.InvariantCulture); }
		public static string fx(bool value) { return value ? "true" : "false"; }
		public static string fa(double value) { return value.ToString(CultureInfo.InvariantCulture); }
		public static string ff(long value) { return value.ToString(CultureInfo.InvariantCulture); }
		public static string ToSafeString(object value) { return value == null ? "" : Convert.ToString(value, CultureInfo.InvariantCulture); }

		/// <summary>The message of an exception.</summary>
		public static string ar(Exception e) { return e == null ? null : e.Message; }
		public static string GetMessage(Exception e) { return ar(e); }

		/// <summary>Escapes text for a URL part (spaces as %20).</summary>
		public static string UrlEncode(string value) { return value == null ? null : Uri.EscapeDataString(value); }
		public static string UrlDecode(string value) { return value == null ? null : Uri.UnescapeDataString(value.Replace('+', ' ')); }

		/// <summary>Escapes the characters that XML reserves.</summary>
		public static string EscapeXml(string value) {
			if (value == null) return null;
			return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;").Replace("'", "&apos;");
		}

		/// <summary>Splits on a separator string; empty text gives no parts.</summary>
		public static string[] KY(string value, string separator) {
			if (string.IsNullOrEmpty(value)) return new string[0];
			return value.Split(new string[] { separator }, StringSplitOptions.None);
		}
		/// <summary>Splits on a separator string: trim trims each part, dropEmpty leaves out empty parts.</summary>
		public static string[] L(string value, bool trim, string separator, bool dropEmpty) {
			List<string> parts = new List<string>();
			foreach (string part in KY(value, separator)) {
				string item = trim ? part.Trim() : part;
				if (!dropEmpty || item.Length > 0) parts.Add(item);
			}
			return parts.ToArray();
		}
		/// <summary>Splits on a separator string, parts trimmed when asked; empty parts stay.</summary>
		public static string[] aL(string value, bool trim, string separator) { return L(value, trim, separator, false); }
		/// <summary>Splits on a separator character, parts trimmed when asked; empty parts stay.</summary>
		public static string[] ah(string value, bool trim, char separator) { return L(value, trim, separator.ToString(), false); }
		/// <summary>The parts as a list, trimmed, without the empty ones (a list of ids from a setting).</summary>
		public static ExpressionList<string> aH(string[] parts) {
			ExpressionList<string> list = new ExpressionList<string>();
			foreach (string part in parts) if (part != null && part.Trim().Length > 0) list.Add(part.Trim());
			return list;
		}
		/// <summary>The items of a list as an array.</summary>
		public static string[] aD(ExpressionList<string> items) { return items.ToArray(); }
		/// <summary>A value as text (null stays null).</summary>
		public static string PJ(object value) { return value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture); }
		/// <summary>A name as a key that matches without regard to case.</summary>
		public static string Pe(string value) { return value == null ? null : value.ToLowerInvariant(); }
		/// <summary>Whether a from index ai and b from index bi are the same text, without regard to case.</summary>
		public static bool u(string a, int ai, string b, int bi) {
			if (a == null || b == null || ai > a.Length || bi > b.Length) return false;
			return string.Equals(a.Substring(ai), b.Substring(bi), StringComparison.OrdinalIgnoreCase);
		}
		/// <summary>A value for an XML attribute: &amp;, &lt; and &gt; escaped, line breaks as character references when asked, quotes when asked.</summary>
		public static string af(string value, bool lineBreaks, bool quotes) {
			if (value == null) return null;
			string text = value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;");
			if (lineBreaks) text = text.Replace("\r", "&#13;").Replace("\n", "&#10;");
			if (quotes) text = text.Replace("\"", "&quot;").Replace("'", "&apos;");
			return text;
		}
		public static string[] KK(string value, char separator) { return value == null ? new string[0] : value.Split(separator); }
		public static string[] Split(string value, char separator) { return KK(value, separator); }

		/// <summary>Joins the parts with the separator.</summary>
		public static string KV(string separator, string[] parts) { return string.Join(separator, parts); }

		public static string KM(string format, params object[] args) { return string.Format(CultureInfo.InvariantCulture, format, args); }
		public static string Kw(string format, params object[] args) { return string.Format(CultureInfo.InvariantCulture, format, args); }

		/// <summary>Replaces every occurrence of a part of the text.</summary>
		public static string aS(string value, string oldValue, string newValue) { return value == null ? null : value.Replace(oldValue, newValue ?? ""); }

		/// <summary>The names of a key collection (or the items of a string list) as an array.</summary>
		public static string[] aw(ICollection values) {
			string[] result = new string[values.Count];
			int i = 0;
			foreach (object value in values) result[i++] = Convert.ToString(value, CultureInfo.InvariantCulture);
			return result;
		}

		/// <summary>The text without surrounding white space (null stays null).</summary>
		public static string fb(string value) { return value == null ? null : value.Trim(); }

		/// <summary>A JSON value: a quoted, escaped string, or the text as it is.</summary>
		public static string Yz(string value, bool quote) {
			if (!quote) return value;
			StringBuilder text = new StringBuilder("\"");
			foreach (char c in value ?? "") {
				switch (c) {
					case '"': text.Append("\\\""); break;
					case '\\': text.Append("\\\\"); break;
					case '\n': text.Append("\\n"); break;
					case '\r': text.Append("\\r"); break;
					case '\t': text.Append("\\t"); break;
					default:
						if (c < ' ') text.Append("\\u").Append(((int)c).ToString("x4")); else text.Append(c);
						break;
				}
			}
			return text.Append('"').ToString();
		}

		/// <summary>A header cell without surrounding white space.</summary>
		public static string ai(string value) { return value == null ? null : value.Trim(); }

		/// <summary>A header cell on one line: line breaks become spaces.</summary>
		public static object aV(string value) { return value == null ? null : value.Replace("\r\n", " ").Replace('\n', ' ').Replace('\r', ' '); }

		/// <summary>Copies the values of one item into another; without overwrite a value already set stays.</summary>
		public static void az(Item from, Item to, bool overwrite) {
			if (from == null || to == null) return;
			foreach (string name in from.GetNames()) {
				if (overwrite || to.GetValueCount(name) == 0) to.SetRaw(name, from.GetRaw(name));
			}
		}

		/// <summary>Whether the text is a number (digits with an optional sign and decimal point).</summary>
		public static bool ao(string value) {
			double number;
			return value != null && value.Trim().Length > 0 && double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out number);
		}

		/// <summary>A value read from a response, without surrounding white space.</summary>
		public static string fT(string value) { return value == null ? null : value.Trim(); }

		/// <summary>Whether the text ends with the suffix (ignoring case when asked).</summary>
		public static bool aM(string value, string suffix, bool ignoreCase) {
			return value != null && suffix != null && value.EndsWith(suffix, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal);
		}

		/// <summary>
		/// Puts a service's error-response paths into a request's settings: the message and code
		/// paths (errormessagepath, errorcodepath) and, for each value that asks for a retry, the
		/// path it is read at (errorretrypath, the status paths in turn) with the value
		/// (errorretryvalue), how they match (retrymatch) and, when given, the retry count and
		/// wait (errormaxreqretries, errorretrywaittime). The paths stay as written, in the
		/// response format named last.
		/// </summary>
		public static void R(Item settings, string[] messagePaths, string[] codePaths, string[] statusPaths, string[] retryValues, string match, string maxRetries, string waitTime, string format) {
			foreach (string path in messagePaths ?? new string[0]) settings.AddEntry("errormessagepath#", path);
			foreach (string path in codePaths ?? new string[0]) settings.AddEntry("errorcodepath#", path);
			if (retryValues != null && statusPaths != null && statusPaths.Length > 0) {
				for (int i = 0; i < retryValues.Length; i++) {
					settings.AddEntry("errorretrypath#", statusPaths[i < statusPaths.Length ? i : statusPaths.Length - 1]);
					settings.AddEntry("errorretryvalue#", retryValues[i]);
					if (!fY(maxRetries)) settings.AddEntry("errormaxreqretries#", maxRetries);
					if (!fY(waitTime)) settings.AddEntry("errorretrywaittime#", waitTime);
				}
				if (!fY(match)) settings.AddEntry("retrymatch", match);
			}
		}

		/// <summary>A simple name (UseSimpleNames): every character but letters, digits and '_' becomes '_'.</summary>
		public static string fH(string name) {
			if (name == null) return null;
			StringBuilder text = new StringBuilder(name.Length);
			foreach (char c in name) text.Append(char.IsLetterOrDigit(c) || c == '_' ? c : '_');
			return text.ToString();
		}

		/// <summary>The name a library function is called by: its class name without Function, Formatter or a trailing number, in lower case.</summary>
		public static string GetFunctionName(object function) {
			string name = function == null ? "" : function.GetType().Name;
			foreach (string suffix in new string[] { "Function", "Formatter" }) if (name.EndsWith(suffix, StringComparison.Ordinal) && name.Length > suffix.Length) name = name.Substring(0, name.Length - suffix.Length);
			return name.TrimEnd('0', '1', '2', '3', '4', '5', '6', '7', '8', '9').ToLowerInvariant();
		}

		/// <summary>Bytes as base64 text.</summary>
		public static string aU(byte[] value) { return value == null ? null : Convert.ToBase64String(value); }
		/// <summary>Bytes as UTF-8 text.</summary>
		public static string aQ(byte[] value) { return value == null ? null : Encoding.UTF8.GetString(value); }
		/// <summary>Whether two byte arrays hold the same bytes.</summary>
		public static bool OD(byte[] a, byte[] b) {
			if (a == null || b == null) return a == b;
			if (a.Length != b.Length) return false;
			for (int i = 0; i < a.Length; i++) if (a[i] != b[i]) return false;
			return true;
		}
		/// <summary>A new unique id (the request id of a request that must not run twice).</summary>
		public static string t() { return Guid.NewGuid().ToString("N"); }

		/// <summary>
		/// Whether a name from a metadata query is a pattern ('%' as in LIKE) that must be matched on
		/// the listing; else the name with one level of quoting ([name], "name", `name`) removed is
		/// left in the builder.
		/// </summary>
		public static bool OneLevelUnwrap(string value, TextBuilder builder) {
			if (value == null) return false;
			if (value.IndexOf('%') >= 0) return true;
			if (builder != null) {
				string name = value;
				if (name.Length >= 2 && ((name[0] == '[' && name[name.Length - 1] == ']') || (name[0] == '"' && name[name.Length - 1] == '"') || (name[0] == '`' && name[name.Length - 1] == '`')))
					name = name.Substring(1, name.Length - 2);
				builder.t(0);
				builder.Append(name);
			}
			return false;
		}

		/// <summary>A LIKE pattern ('%' any text, '_' one character) as a whole-text regular expression.</summary>
		public static string ToLikePattern(string like) {
			return "^" + System.Text.RegularExpressions.Regex.Escape(like ?? "").Replace("%", ".*").Replace("_", ".") + "$";
		}

		/// <summary>Refuses a required value that is missing.</summary>
		public static void OV(string value, string message) {
			if (string.IsNullOrEmpty(value)) throw new ApiException("500", message);
		}
	}

	/// <summary>Java-style substring and comparison helpers.</summary>
	internal static class StringHelper {
		public static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
		/// <summary>The text from begin up to (not including) end.</summary>
		public static string Substring(string value, int begin, int end) { return value.Substring(begin, end - begin); }
		public static string SubstringFrom(string value, int begin) { return value.Substring(begin); }
		public static string q(TextBuilder value, int begin, int end) { return value.ToString().Substring(begin, end - begin); }
		public static string[] m(string value, string separator) { return ErrorContext.KY(value, separator); }
		/// <summary>The parts of a text between the separators.</summary>
		public static string[] Substring(string value, string separator) { return value.Split(new string[] { separator }, StringSplitOptions.None); }
		public static string m(string value, int begin, int end) { return Substring(value, begin, end); }
	}

	/// <summary>Makes the provider's error for a source and a message.</summary>
	internal static class ApiErrorFactory {
		public static ApiException Create(string source, string message) { return new ApiException(source, message); }
		/// <summary>An error whose message is a format with its arguments.</summary>
		public static ApiException Create(string source, string format, params object[] args) { return new ApiException(source, MessageFormatter.Format(format, args)); }
	}

	/// <summary>Takes the values of a delimited text, one row at a time (CsvParser, FixedWidthParser).</summary>
	internal interface ICsvSink {
		void AddValue(string value);
		void EndRow();
	}

	/// <summary>
	/// An error of the provider: the source (an HTTP status or the failing function) and the
	/// message, which may be a format with its arguments.
	/// </summary>
	internal class ApiException : Exception {
		private readonly string code;

		/// <summary>Where in its text an error was found (PositionedBase reads it).</summary>
		protected internal int X;

		protected ApiException() { }
		public ApiException(string code, string message) : base(message) { this.code = code; }
		public ApiException(string code, string message, Exception inner) : base(message, inner) { this.code = code; }
		public ApiException(string code, string format, params object[] args) : base(string.Format(CultureInfo.InvariantCulture, format, args)) { this.code = code; }

		public string GetCode() { return code; }
		public string s() { return Message; }
	}

	/// <summary>Array copying (Copy, as Array.Copy, overlapping ranges included) and the clock in milliseconds (CurrentMillis).</summary>
	internal static class ArrayHelpers {
		public static void Copy(Array source, int sourceIndex, Array destination, int destinationIndex, int length) { Array.Copy(source, sourceIndex, destination, destinationIndex, length); }
		public static long CurrentMillis() { return DateTime.UtcNow.Ticks / TimeSpan.TicksPerMillisecond; }
	}

	/// <summary>Settings read as values: IsTrue reads a flag ("true", "yes", "1" or "on"), ToInt a whole number (0 when there is none).</summary>
	internal static class BoolParser {
		public static bool IsTrue(string value) {
			if (string.IsNullOrEmpty(value)) return false;
			string v = value.Trim();
			return v.Equals("true", StringComparison.OrdinalIgnoreCase) || v.Equals("yes", StringComparison.OrdinalIgnoreCase) || v == "1" || v.Equals("on", StringComparison.OrdinalIgnoreCase);
		}
		public static int ToInt(string value) { return ErrorContext.ToInt(value, 0); }
		/// <summary>A whole number as long; throws when the text is none.</summary>
		public static long ToLong(string value) { return long.Parse(value.Trim(), System.Globalization.CultureInfo.InvariantCulture); }
	}

	/// <summary>
	/// The log file of a component (Logfile input): ForFile gives the writer of a file; WriteFormat
	/// writes a line of a level from a format and its values, WriteLine a line of text.
	/// </summary>
	internal sealed class LogWriter {
		private readonly string file;
		private LogWriter(string file) { this.file = file; }

		public static LogWriter ForFile(string file) { return string.IsNullOrEmpty(file) ? null : new LogWriter(Environment.ExpandEnvironmentVariables(file)); }

		public void WriteFormat(int level, string format, params string[] values) { WriteLine(level, string.Format(CultureInfo.InvariantCulture, format, (object[])values)); }

		public void WriteLine(int level, string text) {
			lock (typeof(LogWriter)) System.IO.File.AppendAllText(file, DateTime.Now.ToString("s", CultureInfo.InvariantCulture) + " [" + level + "] " + text + Environment.NewLine);
		}
	}
}
