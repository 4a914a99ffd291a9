using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;

namespace GoogleSheets {
	/// <summary>
	/// The base of the formatter library (FormatterFunctions.cs, the *Formatter classes): Evaluate takes the
	/// attribute value (null when the attribute is missing) and the formatter's parameters, and gives
	/// the formatted text.
	/// </summary>
	internal abstract class BaseFormatter {
		public abstract string Evaluate(string value, string[] args);
	}

	/// <summary>A formatter that works on the attribute value it is given.</summary>
	internal abstract class ArgumentFormatter : BaseFormatter {
	}

	/// <summary>YEAR's formatter: the year of the date (the date read as DayOfMonthFormatter reads it, an optional input format first).</summary>
	internal class DateEvaluator : ArgumentFormatter {
		public override string Evaluate(string value, string[] args) {
			try {
				NumberFormatter date = ErrorContext.an(value, NumberFormatter.R(), args != null && args.Length > 0 ? args[0] : null);
				return ErrorContext.fP(date.GetValue().Year);
			} catch (Exception e) {
				throw new ApiException("year", ErrorContext.ar(e));
			}
		}
	}

	/// <summary>TRIM's formatter: the value without leading and trailing blanks (null stays null).</summary>
	internal class TextEvaluator : ArgumentFormatter {
		public override string Evaluate(string value, string[] args) {
			return value == null ? null : value.Trim();
		}
	}

	/// <summary>A file system path (the path formatters): A gives it in full.</summary>
	internal sealed class FilePath {
		private readonly string path;
		public FilePath(string path) { this.path = path; }
		public string A() { return Path.GetFullPath(path); }
		/// <summary>The zip component's: last written (milliseconds since 1970), length (0 when absent), exists, folders made, deleted.</summary>
		public long t() { return TimeConverter.ToEpochMillis(File.GetLastWriteTime(A())); }
		public long L() { return !string.IsNullOrEmpty(path) && File.Exists(A()) ? new FileInfo(A()).Length : 0; }
		public bool K() { return !string.IsNullOrEmpty(path) && File.Exists(A()) || Directory.Exists(A()); }
		public bool h() { return Directory.CreateDirectory(A()).Exists; }
		public bool y() {
			if (File.Exists(A())) File.Delete(A());
			else if (Directory.Exists(A())) Directory.Delete(A());
			else return false;
			return true;
		}
	}

	/// <summary>The formatter library's helpers: dates read from attribute values, paths, HTML, CSV and regular expression text, lists joined.</summary>
	internal static partial class ErrorContext {
		/// <summary>The line break put around an expression in an error message.</summary>
		public static readonly string ary = "\n";

		/// <summary>The date in the text (in the format when one is given); the default when the text is empty or does not read.</summary>
		public static NumberFormatter an(string text, NumberFormatter defaultValue, string format) {
			if (fY(text)) return defaultValue;
			try { return NumberFormatter.K(text, format); } catch (FormatException) { return defaultValue; }
		}

		/// <summary>The date of a Windows file time in the text; the default when the text is empty.</summary>
		public static NumberFormatter Ye(string text, NumberFormatter defaultValue) {
			if (fY(text)) return defaultValue;
			return new NumberFormatter(DateTime.FromFileTime(long.Parse(text.Trim(), CultureInfo.InvariantCulture)));
		}

		/// <summary>The items joined by the separator, the items of a list in the list joined in its place; with skipEmpty empty items are left out.</summary>
		public static string at(IList items, string separator, bool skipEmpty) {
			StringBuilder text = new StringBuilder();
			foreach (object item in items) {
				string value = item is IList ? at((IList)item, separator, skipEmpty) : Convert.ToString(item, CultureInfo.InvariantCulture);
				if (skipEmpty && fY(value)) continue;
				if (text.Length > 0) text.Append(separator);
				text.Append(value);
			}
			return text.ToString();
		}

		public static string PD(FilePath path) { return path.A(); }
		/// <summary>The root directory of a path.</summary>
		public static string Pw(string path) { return Path.GetPathRoot(path); }
		/// <summary>The directory part of a path.</summary>
		public static string Pi(string path) { return Path.GetDirectoryName(path); }
		/// <summary>Whether the path is a directory that exists.</summary>
		public static bool Pb(string path) { return Directory.Exists(path); }
		/// <summary>Whether a file or directory exists at the path.</summary>
		public static bool PV(string path) { return File.Exists(path) || Directory.Exists(path); }

		/// <summary>Text taken literally in a regular expression.</summary>
		public static string aN(string text) { return Regex.Escape(text); }
		public static string fo(string text) { return HttpUtility.HtmlDecode(text); }
		/// <summary>HTML-encoded text, spaces as &amp;nbsp; when escapeSpaces is set.</summary>
		public static string KI(string text, bool escapeSpaces) {
			string encoded = HttpUtility.HtmlEncode(text);
			return escapeSpaces ? encoded.Replace(" ", "&nbsp;") : encoded;
		}
		/// <summary>A CSV field: quoted, with quotes doubled, when it holds a separator, quote or line break.</summary>
		public static string aZ(string text) {
			if (text == null) return "";
			if (text.IndexOfAny(new char[] { ',', '"', '\r', '\n' }) < 0) return text;
			return "\"" + text.Replace("\"", "\"\"") + "\"";
		}
	}
}
