using System;
using System.Security;

namespace ODataProvider
{
	/// <summary>The part's text helpers: empty checks, comparisons, formatting and escaping.</summary>
	internal static partial class StringHelper
	{
		/// <summary>Whether the text is null or empty.</summary>
		public static bool GD(string text) { return string.IsNullOrEmpty(text); }

		/// <summary>
		/// Whether a metadata name filter is a LIKE pattern (null, or an unescaped % or _); when it is
		/// not, the name it stands for (escapes removed, backslash escapes the next character) is
		/// written to the builder, if one is given.
		/// </summary>
		public static bool IsLikePattern(string filter, System.Text.StringBuilder name)
		{
			if (filter == null) return true;
			System.Text.StringBuilder literal = new System.Text.StringBuilder();
			for (int i = 0; i < filter.Length; i++)
			{
				char c = filter[i];
				if (c == '\\' && i + 1 < filter.Length) { literal.Append(filter[++i]); continue; }
				if (c == '%' || c == '_') return true;
				literal.Append(c);
			}
			if (name != null) name.Append(literal.ToString());
			return false;
		}

		/// <summary>The parts of the text between the separators, trimmed, empty ones left out; none for null.</summary>
		public static string[] Uw(string text, char separator)
		{
			if (text == null) return new string[0];
			System.Collections.Generic.List<string> parts = new System.Collections.Generic.List<string>();
			foreach (string part in text.Split(separator)) if (part.Trim().Length > 0) parts.Add(part.Trim());
			return parts.ToArray();
		}

		/// <summary>Whether the text is null or empty.</summary>
		public static bool IsNullOrEmpty(string text) { return string.IsNullOrEmpty(text); }

		/// <summary>Whether the text is null or empty.</summary>
		public static bool isEmpty(string text) { return string.IsNullOrEmpty(text); }

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool EqualsIgnoreCase(string first, string second) { return string.Equals(first, second, StringComparison.OrdinalIgnoreCase); }

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool equalsIgnoreCase(string first, string second) { return EqualsIgnoreCase(first, second); }

		/// <summary>Whether two texts are equal, case ignored (the name the OEM key check of SharePointConnection calls).</summary>
		public static bool sN(string first, string second) { return EqualsIgnoreCase(first, second); }

		/// <summary>The name in the form names are kept in: lower case ("" for null).</summary>
		public static string ToLowerCase(string name) { return name == null ? "" : name.ToLowerInvariant(); }

		/// <summary>The text as a boolean ("true", "1", "yes", "on"; case ignored), or the default when it is empty.</summary>
		public static bool ToBool(string text, bool defaultValue)
		{
			if (string.IsNullOrEmpty(text)) return defaultValue;
			string value = text.Trim().ToLowerInvariant();
			if (value == "true" || value == "1" || value == "yes" || value == "on") return true;
			if (value == "false" || value == "0" || value == "no" || value == "off") return false;
			return defaultValue;
		}

		/// <summary>The text as an integer, or the default when it is none.</summary>
		public static int ToInt(string text, int defaultValue)
		{
			int value;
			return int.TryParse((text ?? "").Trim(), out value) ? value : defaultValue;
		}

		/// <summary>The format with its {n} places filled from the values.</summary>
		public static string Format(string format, string[] values) { return string.Format(format, (object[])values); }

		/// <summary>The text with the XML special characters escaped.</summary>
		public static string EscapeXml(string text) { return SecurityElement.Escape(text ?? ""); }

		/// <summary>The text with the XML special characters escaped.</summary>
		public static string escapeXml(string text) { return EscapeXml(text); }

		/// <summary>The text, or the default when it is empty.</summary>
		public static string IfEmpty(string text, string defaultValue) { return string.IsNullOrEmpty(text) ? defaultValue : text; }

		/// <summary>The text with every occurrence of the old text replaced.</summary>
		public static string Replace(string text, string oldText, string newText) { return text == null ? null : text.Replace(oldText, newText ?? ""); }

		/// <summary>The message of the exception.</summary>
		public static string GetMessage(Exception error) { return error == null ? "" : error.Message; }

		/// <summary>The format with two values filled in.</summary>
		public static string Format(string format, object first, object second) { return string.Format(format, first, second); }

		/// <summary>The path of a folder within a location.</summary>
		public static string G(string location, string folder, bool unused) { return IsNullOrEmpty(location) ? folder : System.IO.Path.Combine(location, folder); }

		/// <summary>Whether two texts compare as expected under the comparison (a System.StringComparison value).</summary>
		public static bool G(string first, int comparison, string second, int expected) { return string.Compare(first, second, (StringComparison)comparison) == expected; }

		/// <summary>The folder of a file path ("" when it has none).</summary>
		public static string Y(string path) { return IsNullOrEmpty(path) ? "" : (System.IO.Path.GetDirectoryName(path) ?? ""); }

		/// <summary>The upper-case form of an identifier (null stays null).</summary>
		public static string ToUpperCase(string text) { return text == null ? null : text.ToUpperInvariant(); }

		/// <summary>The scheme of a location ("file" of "file://c:/data", "http" of a URL), lower case; "" when it has none.</summary>
		public static string Wm(string location)
		{
			if (location == null) return "";
			int end = location.IndexOf("://", StringComparison.Ordinal);
			return end <= 0 ? "" : location.Substring(0, end).ToLowerInvariant();
		}

		/// <summary>The local path of a file:// location.</summary>
		public static string W(string location)
		{
			Uri uri;
			if (Uri.TryCreate(location, UriKind.Absolute, out uri) && uri.IsFile) return uri.LocalPath;
			return location.Substring(location.IndexOf("://", StringComparison.Ordinal) + 3);
		}

		/// <summary>The location with its environment variables (%APPDATA%) expanded.</summary>
		public static string EG(string location) { return location == null ? null : Environment.ExpandEnvironmentVariables(location); }

		/// <summary>Whether a file or folder stands at the path.</summary>
		public static bool j(string path) { return !IsNullOrEmpty(path) && (System.IO.Directory.Exists(path) || System.IO.File.Exists(path)); }

		/// <summary>Creates the folder (and the folders above it).</summary>
		public static void CreateDirectory(string path) { System.IO.Directory.CreateDirectory(path); }

		/// <summary>The path of a location without a closing separator.</summary>
		public static string Gb(string path) { return path == null ? null : path.TrimEnd('/', '\\'); }

		/// <summary>Whether the path is absolute.</summary>
		public static bool Gx(string path) { return !IsNullOrEmpty(path) && System.IO.Path.IsPathRooted(path); }

		/// <summary>The path of a file within a folder.</summary>
		public static string N(string folder, string file) { return IsNullOrEmpty(folder) ? file : System.IO.Path.Combine(folder, file); }

		/// <summary>The text of a file.</summary>
		public static string s(string path) { return System.IO.File.ReadAllText(path); }

		/// <summary>Whether the text ends with the suffix.</summary>
		public static bool z(string text, string suffix, bool ignoreCase)
		{
			return text != null && suffix != null && text.EndsWith(suffix, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal);
		}

		/// <summary>The position of a text in a list, case ignored; -1 when it is not there.</summary>
		public static int sM(string[] list, string text)
		{
			if (list != null) for (int index = 0; index < list.Length; index++) if (EqualsIgnoreCase(list[index], text)) return index;
			return -1;
		}

		/// <summary>Whether a list holds the text, case ignored.</summary>
		public static bool ContainsIgnoreCase(string[] list, string text) { return sM(list, text) > -1; }

		/// <summary>The number as text.</summary>
		public static string Gj(int value) { return value.ToString(System.Globalization.CultureInfo.InvariantCulture); }

		/// <summary>Replaces each match of the pattern.</summary>
		public static string jn(string text, string pattern, string replacement) { return System.Text.RegularExpressions.Regex.Replace(text, pattern, replacement); }

		/// <summary>Joins the items with the separator, leaving out empty ones when skipEmpty is set.</summary>
		public static string jR(string separator, string[] items, bool skipEmpty)
		{
			System.Collections.Generic.List<string> kept = new System.Collections.Generic.List<string>();
			foreach (string item in items) if (!skipEmpty || !IsNullOrEmpty(item)) kept.Add(item);
			return string.Join(separator, kept.ToArray());
		}

		/// <summary>The parts of a text between the separators, trimmed and without empty ones as asked.</summary>
		public static string[] i(string text, bool trim, char separator, bool skipEmpty, bool unused)
		{
			return Split(text, trim, separator.ToString(), skipEmpty);
		}

		/// <summary>The parts of a text between the separators, trimmed and without empty ones as asked.</summary>
		public static string[] Split(string text, bool trim, string separator, bool skipEmpty)
		{
			System.Collections.Generic.List<string> parts = new System.Collections.Generic.List<string>();
			if (text != null)
				foreach (string part in text.Split(new string[] { separator }, StringSplitOptions.None))
				{
					string item = trim ? part.Trim() : part;
					if (!skipEmpty || item.Length > 0) parts.Add(item);
				}
			return parts.ToArray();
		}

		/// <summary>The value of a secret setting hidden ("********"); other settings unchanged.</summary>
		public static string jS(string name, string value, string[] secretNames)
		{
			if (EqualsIgnoreCase(name, "password") || sM(secretNames, name) > -1) return IsNullOrEmpty(value) ? value : "********";
			return value;
		}

		/// <summary>A connection string with the values of its secret settings hidden.</summary>
		public static string jy(string connectionString, bool unused, string[] secretNames)
		{
			if (IsNullOrEmpty(connectionString)) return connectionString;
			System.Text.StringBuilder result = new System.Text.StringBuilder();
			foreach (string pair in connectionString.Split(';'))
			{
				if (pair.Length == 0) continue;
				int equals = pair.IndexOf('=');
				string name = equals < 0 ? pair : pair.Substring(0, equals);
				string compact = name.Replace(" ", "").Trim();
				if (result.Length > 0) result.Append(';');
				result.Append(equals < 0 ? pair : name + "=" + jS(compact, pair.Substring(equals + 1), secretNames));
			}
			return result.ToString();
		}

		/// <summary>A cache connection string with its password hidden.</summary>
		public static string Ud(string connectionString, bool unused) { return jy(connectionString, unused, new string[] { "pwd" }); }

		/// <summary>The parts of the text between the separators (empty parts kept).</summary>
		public static string[] sZ(string text, string separator) { return text.Split(new string[] { separator }, StringSplitOptions.None); }

		/// <summary>A name read from XML, its _xHHHH_ escapes (characters an XML name cannot hold) decoded.</summary>
		public static string DecodeXmlName(string name) { return System.Xml.XmlConvert.DecodeName(name); }
	}

	/// <summary>More text helpers of the part.</summary>
	internal static partial class TextHelper
	{
		/// <summary>Whether the text is null or empty.</summary>
		public static bool IsNullOrEmpty(string text) { return string.IsNullOrEmpty(text); }

		/// <summary>The builder's text from the start up to the end.</summary>
		public static string Substring(CamlStringBuilder text, int start, int end) { return text.ToString().Substring(start, end - start); }

		/// <summary>The text split at each separator.</summary>
		public static string[] Split(string text, string separator) { return (text ?? "").Split(new string[] { separator }, StringSplitOptions.None); }

		/// <summary>The text from the start, under the name the list item listing (ListItemsActivity) calls.</summary>
		public static string substring(string text, int start) { return text.Substring(start); }

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool equalsIgnoreCase(string first, string second) { return EqualsIgnoreCase(first, second); }

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool EqualsIgnoreCase(string first, string second) { return string.Equals(first, second, StringComparison.OrdinalIgnoreCase); }

		/// <summary>The text of the builder from start on.</summary>
		public static string Substring(CamlStringBuilder text, int start) { return text.ToString().Substring(start); }
	}

	/// <summary>The provider's SQL options (DbOptions), as the connections configure them.</summary>
	internal static partial class ConfigAccess
	{
		/// <summary>The options every data source starts from.</summary>
		public static readonly EvdeFen.Sql.DbOptionBuilder v = new EvdeFen.Sql.DbOptionBuilder();

		/// <summary>The connection asks the schemas' own options first (Schema=REST: RestProviderOptions); the lists' query evaluation is what the CAML of a SOAP list query carries (RestProviderOptions sets the REST one over it); the pseudo columns are the SOAP lists' (SYS_TABLECOLUMNS.RSD), inputs of GetListItems that the CAML does not filter on.</summary>
		static ConfigAccess()
		{
			v.Config(EvdeFen.Sql.DbOptions.ProviderOptionsExtensionClass, typeof(RestProviderOptions));
			v.Config(EvdeFen.Sql.DbOptions.QueryEvaluation, typeof(CamlQueryEvaluator));
			v.Config(EvdeFen.Sql.DbOptions.PseudoColumns, new string[] { "CAMLQuery", "QueryOptions", "ViewId" });
		}

		/// <summary>The options every data source starts from.</summary>
		public static EvdeFen.Sql.DbOptionBuilder Instance { get { return v; } }

		/// <summary>Gives a data source's options the common ones.</summary>
		public static void q(EvdeFen.Sql.DbOptionBuilder options) { options.Copy(v); }
	}
}
