using System;
using System.Security;

namespace ODataProvider
{
	/// <summary>The part's text helpers: empty checks, comparisons, formatting and escaping.</summary>
	internal static class StringHelper
	{
		/// <summary>Whether the text is null or empty.</summary>
		public static bool GD(string text) { return string.IsNullOrEmpty(text); }

		/// <summary>Whether the text is null or empty.</summary>
		public static bool IsNullOrEmpty(string text) { return string.IsNullOrEmpty(text); }

		/// <summary>Whether the text is null or empty.</summary>
		public static bool isEmpty(string text) { return string.IsNullOrEmpty(text); }

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool sN(string first, string second) { return string.Equals(first, second, StringComparison.OrdinalIgnoreCase); }

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool EqualsIgnoreCase(string first, string second) { return sN(first, second); }

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool equalsIgnoreCase(string first, string second) { return sN(first, second); }

		/// <summary>The name in the form names are kept in: lower case ("" for null).</summary>
		public static string GO(string name) { return name == null ? "" : name.ToLowerInvariant(); }

		/// <summary>The text as a boolean ("true", "1", "yes", "on"; case ignored), or the default when it is empty.</summary>
		public static bool sh(string text, bool defaultValue)
		{
			if (string.IsNullOrEmpty(text)) return defaultValue;
			string value = text.Trim().ToLowerInvariant();
			if (value == "true" || value == "1" || value == "yes" || value == "on") return true;
			if (value == "false" || value == "0" || value == "no" || value == "off") return false;
			return defaultValue;
		}

		/// <summary>The text as an integer, or the default when it is none.</summary>
		public static int ss(string text, int defaultValue)
		{
			int value;
			return int.TryParse((text ?? "").Trim(), out value) ? value : defaultValue;
		}

		/// <summary>The format with its {n} places filled from the values.</summary>
		public static string Uo(string format, string[] values) { return string.Format(format, (object[])values); }

		/// <summary>The text with the XML special characters escaped.</summary>
		public static string bW(string text) { return SecurityElement.Escape(text ?? ""); }

		/// <summary>The text with the XML special characters escaped.</summary>
		public static string escapeXml(string text) { return bW(text); }

		/// <summary>The text, or the default when it is empty.</summary>
		public static string sB(string text, string defaultValue) { return string.IsNullOrEmpty(text) ? defaultValue : text; }

		/// <summary>The text with every occurrence of the old text replaced.</summary>
		public static string jk(string text, string oldText, string newText) { return text == null ? null : text.Replace(oldText, newText ?? ""); }

		/// <summary>The text URL-encoded.</summary>
		public static string GI(string text) { return Uri.EscapeDataString(text ?? ""); }

		/// <summary>The message of the exception.</summary>
		public static string WL(Exception error) { return error == null ? "" : error.Message; }
	}

	/// <summary>More text helpers of the part.</summary>
	internal static class TextHelper
	{
		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool e(string first, string second) { return string.Equals(first, second, StringComparison.OrdinalIgnoreCase); }

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool equalsIgnoreCase(string first, string second) { return e(first, second); }

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool EqualsIgnoreCase(string first, string second) { return e(first, second); }
	}

	/// <summary>The provider's SQL options (DbOptions), as the connections configure them.</summary>
	internal static class ConfigAccess
	{
		/// <summary>The options every data source starts from.</summary>
		public static readonly EvdeFen.Sql.DbOptionBuilder v = new EvdeFen.Sql.DbOptionBuilder();

		/// <summary>The options every data source starts from.</summary>
		public static EvdeFen.Sql.DbOptionBuilder Instance { get { return v; } }

		/// <summary>Gives a data source's options the common ones.</summary>
		public static void q(EvdeFen.Sql.DbOptionBuilder options) { options.Copy(v); }
	}
}
