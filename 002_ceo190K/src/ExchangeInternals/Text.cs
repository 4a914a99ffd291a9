using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace ceo190K {
	/// <summary>
	/// The part's string builder: Append appends and returns the builder; Delete and Replace take an end index, not a length.
	/// </summary>
	internal class TextBuilder {
		private readonly StringBuilder text = new StringBuilder();
		public TextBuilder() { }
		public TextBuilder(string value) { text.Append(value); }
		public TextBuilder Append(object value) { text.Append(value); return this; }
		/// <summary>Replaces the text.</summary>
		internal void Set(string value) { text.Clear().Append(value); }
		public int Length() { return text.Length; }
		public char CharAt(int index) { return text[index]; }
		/// <summary>Cuts the text to a length (0 empties it).</summary>
		public void SetLength(int length) { text.Length = length; }
		/// <summary>Inserts text at a place.</summary>
		public TextBuilder Insert(int index, string value) { text.Insert(index, value); return this; }
		/// <summary>The place where the text last holds a value, or -1.</summary>
		public int LastIndexOf(string value) { return text.ToString().LastIndexOf(value, StringComparison.Ordinal); }
		/// <summary>Removes the characters from begin to end (end excluded).</summary>
		public TextBuilder Delete(int begin, int end) { text.Remove(begin, end - begin); return this; }
		/// <summary>The place where the text first holds a value, or -1.</summary>
		public int IndexOf(string value) { return text.ToString().IndexOf(value, StringComparison.Ordinal); }
		/// <summary>Replaces the characters from begin to end (end excluded) with a value.</summary>
		public TextBuilder Replace(int begin, int end, string value) { text.Remove(begin, end - begin).Insert(begin, value); return this; }
		public override string ToString() { return text.ToString(); }
	}

	/// <summary>
	/// Substring and comparison helpers with Java-style end indexes: Substring(s, begin, end).
	/// </summary>
	internal static class StringHelpers {
		public static string Substring(string value, int begin) {
			return value.Substring(begin);
		}
		public static string Substring(string value, int begin, int end) {
			return value.Substring(begin, end - begin);
		}
		public static string Substring(TextBuilder value, int begin, int end) {
			return Substring(value.ToString(), begin, end);
		}
		/// <summary>Splits on a separator text.</summary>
		public static string[] Split(string value, string separator) {
			return value.Split(new string[] { separator }, StringSplitOptions.None);
		}
		public static bool EqualsIgnoreCase(string a, string b) {
			return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
		}
	}

	/// <summary>
	/// The part's string, number, file and item helpers, under the short names its callers use.
	/// </summary>
	internal static partial class AL {
		public static bool IsNullOrEmpty(string value) {
			return value == null || value.Length == 0;
		}
		/// <summary>A text escaped for a URL (a query option's value).</summary>
		public static string EscapeUrl(string value) {
			return Uri.EscapeDataString(value ?? "");
		}
		/// <summary>A number read from text (invariant culture), or the default when it is empty or no number.</summary>
		public static double ParseDouble(string value, double defaultValue) {
			double number;
			return double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out number) ? number : defaultValue;
		}
		public static bool EqualsIgnoreCase(string a, string b) {
			return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
		}
		/// <summary>IsNullOrEmpty and EqualsIgnoreCase under the names the OEMKey check of ExchangeConnection calls.</summary>
		public static bool fM(string value) { return IsNullOrEmpty(value); }
		public static bool tS(string a, string b) { return EqualsIgnoreCase(a, b); }
		public static string DefaultIfEmpty(string value, string defaultValue) {
			return IsNullOrEmpty(value) ? defaultValue : value;
		}
		public static bool ParseBool(string value, bool defaultValue) {
			if (IsNullOrEmpty(value)) {
				return defaultValue;
			}
			value = value.Trim();
			if (EqualsIgnoreCase(value, "true") || EqualsIgnoreCase(value, "yes") || EqualsIgnoreCase(value, "on") || value == "1") {
				return true;
			}
			if (EqualsIgnoreCase(value, "false") || EqualsIgnoreCase(value, "no") || EqualsIgnoreCase(value, "off") || value == "0") {
				return false;
			}
			return defaultValue;
		}
		public static int ParseInt(string value, int defaultValue) {
			int result;
			if (!IsNullOrEmpty(value) && int.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out result)) {
				return result;
			}
			return defaultValue;
		}
		public static int ToInt(string value) {
			return int.Parse(value.Trim(), CultureInfo.InvariantCulture);
		}
		public static bool IsDigits(string value) {
			if (IsNullOrEmpty(value)) {
				return false;
			}
			foreach (char c in value) {
				if (!char.IsDigit(c)) {
					return false;
				}
			}
			return true;
		}
		/// <summary>The key a connection property is kept under: its name in lower case.</summary>
		public static string PropertyKey(string name) {
			return name == null ? null : name.ToLowerInvariant();
		}
		/// <summary>Replaces every occurrence of a text.</summary>
		public static string Replace(string value, string oldText, string newText) {
			return value.Replace(oldText, newText);
		}
		/// <summary>Escapes a value for an XML attribute.</summary>
		public static string EscapeXml(string value) {
			return System.Security.SecurityElement.Escape(value ?? "");
		}
		/// <summary>The output name of a column: its name, empty when there is none.</summary>
		public static string ColumnOutputName(string name) {
			return name ?? "";
		}
		/// <summary>A trimmed setting; with trimSlash a trailing '/' is dropped too.</summary>
		public static string TrimSetting(string value, bool trimSlash) {
			value = (value ?? "").Trim();
			return trimSlash ? value.TrimEnd('/') : value;
		}
		public static string Format(string format, params object[] args) {
			return string.Format(CultureInfo.InvariantCulture, format, args);
		}
		/// <summary>The message of an error.</summary>
		public static string ErrorMessage(Exception error) {
			return error == null ? "" : error.Message;
		}
		/// <summary>Splits on one char, each part trimmed (empty parts kept).</summary>
		public static string[] SplitTrimmed(string value, char separator) {
			string[] parts = (value ?? "").Split(separator);
			for (int i = 0; i < parts.Length; i++) {
				parts[i] = parts[i].Trim();
			}
			return parts;
		}
		/// <summary>
		/// Whether a LIKE pattern holds a wildcard ('%' or '_' not escaped by '\'); when it holds
		/// none, builder (when given) is set to the plain name the pattern stands for.
		/// </summary>
		public static bool HasWildcard(string pattern, TextBuilder builder) {
			StringBuilder plain = new StringBuilder();
			bool wildcard = false;
			string text = pattern ?? "";
			for (int i = 0; i < text.Length; i++) {
				char c = text[i];
				if (c == '\\' && i + 1 < text.Length) {
					plain.Append(text[++i]);
				} else if (c == '%' || c == '_') {
					wildcard = true;
				} else {
					plain.Append(c);
				}
			}
			if (builder != null) {
				builder.Set(wildcard ? "" : plain.ToString());
			}
			return wildcard;
		}
		/// <summary>The regular expression of a LIKE pattern: '%' any text, '_' one char, '\' escapes.</summary>
		public static string LikeToRegex(string pattern) {
			StringBuilder regex = new StringBuilder("^");
			string text = pattern ?? "";
			for (int i = 0; i < text.Length; i++) {
				char c = text[i];
				if (c == '\\' && i + 1 < text.Length) {
					regex.Append(Regex.Escape(text[++i].ToString()));
				} else if (c == '%') {
					regex.Append(".*");
				} else if (c == '_') {
					regex.Append('.');
				} else {
					regex.Append(Regex.Escape(c.ToString()));
				}
			}
			return regex.Append('$').ToString();
		}
		/// <summary>Text escaped for a JSON string: quote, backslash and control characters.</summary>
		public static string EscapeJson(string value) {
			StringBuilder escaped = new StringBuilder();
			foreach (char c in value ?? "") {
				if (c == '"' || c == '\\') {
					escaped.Append('\\').Append(c);
				} else if (c < 0x20) {
					escaped.Append("\\u").Append(((int)c).ToString("x4"));
				} else {
					escaped.Append(c);
				}
			}
			return escaped.ToString();
		}
		/// <summary>Splits on one char; with trim set each part is trimmed and empty parts are dropped.</summary>
		public static string[] Split(string value, bool trim, char separator) {
			return Split(value, trim, separator.ToString());
		}
		public static string[] Split(string value, bool trim, string separator) {
			if (value == null) {
				return new string[0];
			}
			string[] parts = value.Split(new string[] { separator }, StringSplitOptions.None);
			if (!trim) {
				return parts;
			}
			List<string> kept = new List<string>();
			foreach (string part in parts) {
				string p = part.Trim();
				if (p.Length > 0) {
					kept.Add(p);
				}
			}
			return kept.ToArray();
		}
		public static string[] Split(string value, string separator) {
			return Split(value, false, separator);
		}
		public static bool FileExists(string path) {
			return File.Exists(path);
		}
		public static byte[] FromBase64(string base64) {
			return Convert.FromBase64String(base64 ?? "");
		}
		public static void WriteFile(OperationContext context, byte[] data, string path) {
			File.WriteAllBytes(path, data);
		}
		/// <summary>Whether this runs on macOS, where requests go through the platform's HTTP client.</summary>
		public static bool IsMacOS() {
			return Environment.OSVersion.Platform == PlatformID.MacOSX
				|| (Environment.OSVersion.Platform == PlatformID.Unix && Directory.Exists("/System/Library/CoreServices"));
		}
		/// <summary>Marks the context's input so that its requests use the platform HTTP client.</summary>
		public static void UsePlatformHttpClient(OperationContext context, object options) {
			context.Input().SetAttribute("UsePlatformHTTPClient", "true");
		}
		/// <summary>Copies every attribute of one item into another; overwrite replaces values already there.</summary>
		public static void CopyAttributes(OperationItem source, OperationItem target, bool overwrite) {
			foreach (string name in source.Names()) {
				if (overwrite || IsNullOrEmpty(target.GetAttribute(name))) {
					target.ReplaceAttribute(name, source.GetAttribute(name));
				}
			}
		}
	}
}
