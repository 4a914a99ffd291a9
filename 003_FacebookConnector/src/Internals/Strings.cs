using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace FacebookConnector
{
	/// <summary>The provider's string helpers (names as its callers use them).</summary>
	internal static partial class Strings
	{
		/// <summary>A setting name as settings are stored: lower case, without spaces.</summary>
		public static string NormalizeName(string name)
		{
			return name == null ? null : name.Replace(" ", "").ToLowerInvariant();
		}

		public static bool IsNullOrEmpty(string value)
		{
			return string.IsNullOrEmpty(value);
		}

		public static bool EqualsIgnoreCase(string a, string b)
		{
			return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>A name made of a format and a document's value: {0} in the format stands for the value, a format without it is followed by the value (LB).</summary>
		public static string LB(string format, string value)
		{
			if (string.IsNullOrEmpty(format)) return value;
			return format.Contains("{0}") ? format.Replace("{0}", value) : format + value;
		}

		/// <summary>Whether a path fits a pattern in which % stands for any text (pp).</summary>
		public static bool pp(string pattern, string path)
		{
			return path != null && System.Text.RegularExpressions.Regex.IsMatch(path, "^" + System.Text.RegularExpressions.Regex.Escape(pattern ?? "").Replace("%", ".*") + "$");
		}

		/// <summary>Every match of a regular expression replaced (DS).</summary>
		public static string DS(string value, string regex, string replacement)
		{
			return System.Text.RegularExpressions.Regex.Replace(value, regex, replacement);
		}

		/// <summary>A number as text.</summary>
		public static string vO(int value)
		{
			return value.ToString(CultureInfo.InvariantCulture);
		}

		/// <summary>A boolean text ("true", "yes", "1"...), or the default when empty.</summary>
		public static bool xj(string value, bool defaultValue)
		{
			if (string.IsNullOrEmpty(value))
			{
				return defaultValue;
			}
			string v = value.Trim().ToLowerInvariant();
			return v == "true" || v == "yes" || v == "1" || v == "on";
		}

		/// <summary>An integer text, or the default when empty or not a number.</summary>
		public static int xY(string value, int defaultValue)
		{
			int result;
			return int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
		}

		public static int ParseInteger(string value)
		{
			return int.Parse(value, NumberStyles.Integer, CultureInfo.InvariantCulture);
		}

		public static bool IsNumeric(string value)
		{
			double d;
			return !string.IsNullOrEmpty(value) && double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out d);
		}

		/// <summary>The message of an error.</summary>
		public static string LT(Exception e)
		{
			return e == null ? "" : e.Message;
		}

		/// <summary>The value, or the default when it is null or empty.</summary>
		public static string xU(string value, string defaultValue)
		{
			return string.IsNullOrEmpty(value) ? defaultValue : value;
		}

		/// <summary>Lower case.</summary>
		public static string vH(string value)
		{
			return value == null ? null : value.ToLowerInvariant();
		}

		/// <summary>Trimmed.</summary>
		public static string ww(string value)
		{
			return value == null ? null : value.Trim();
		}

		/// <summary>Starts with, optionally without regard to case.</summary>
		public static bool DD(string value, string prefix, bool ignoreCase)
		{
			return value != null && value.StartsWith(prefix, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal);
		}

		/// <summary>Splits on a character; trim removes the blanks around each part.</summary>
		public static string[] DN(string value, bool trim, char separator)
		{
			if (value == null)
			{
				return new string[0];
			}
			string[] parts = value.Split(separator);
			if (trim)
			{
				for (int i = 0; i < parts.Length; i++)
				{
					parts[i] = parts[i].Trim();
				}
			}
			return parts;
		}

		/// <summary>Splits on a string.</summary>
		public static string[] Lp(string value, string separator)
		{
			return value == null ? new string[0] : value.Split(new string[] { separator }, StringSplitOptions.None);
		}

		/// <summary>Splits on a character, dropping empty parts.</summary>
		public static string[] LD(string value, char separator)
		{
			return value == null ? new string[0] : value.Split(new char[] { separator }, StringSplitOptions.RemoveEmptyEntries);
		}

		/// <summary>Replaces every occurrence.</summary>
		public static string Dg(string value, string find, string replacement)
		{
			return value == null ? null : value.Replace(find, replacement);
		}

		/// <summary>Formats with {n} placeholders.</summary>
		public static string LI(string format, string[] args)
		{
			return string.Format(CultureInfo.InvariantCulture, format, (object[])args);
		}

		/// <summary>URL-encodes a value (form and query values).</summary>
		public static string vR(string value)
		{
			return value == null ? "" : Uri.EscapeDataString(value);
		}

		/// <summary>UTF-8 bytes of a text.</summary>
		public static byte[] LA(string value)
		{
			return Encoding.UTF8.GetBytes(value ?? "");
		}

		/// <summary>An item list of an array.</summary>
		public static ItemList<string> Lw(string[] values)
		{
			ItemList<string> list = new ItemList<string>();
			foreach (string v in values)
			{
				list.Add(v);
			}
			return list;
		}
	}
}

namespace FacebookConnector
{
	internal static partial class Strings
	{
		/// <summary>The format numbers are read in.</summary>
		public static readonly NumberFormatInfo aqc = CultureInfo.InvariantCulture.NumberFormat;

		/// <summary>A number text, or the default when empty or not a number.</summary>
		public static double c(string value, double defaultValue, NumberFormatInfo format)
		{
			double result;
			return double.TryParse(value, NumberStyles.Float, format, out result) ? result : defaultValue;
		}

		/// <summary>Whether the text is a whole number (a Unix time).</summary>
		public static bool vG(string value)
		{
			long result;
			return long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out result);
		}

		/// <summary>A whole number text (0 when empty or not a number).</summary>
		public static int vm(string value)
		{
			return (int)c(value, 0, aqc);
		}

		/// <summary>Splits on a separator text; trim removes the blanks around each part.</summary>
		public static string[] Dc(string value, bool trim, string separator)
		{
			string[] parts = Lp(value, separator);
			for (int i = 0; trim && i < parts.Length; i++)
			{
				parts[i] = parts[i].Trim();
			}
			return parts;
		}

		/// <summary>The extension of a file name, with its dot.</summary>
		public static string H(string fileName)
		{
			return System.IO.Path.GetExtension(fileName ?? "");
		}

		/// <summary>Lower case (a key).</summary>
		public static string vq(string value)
		{
			return value == null ? null : value.ToLowerInvariant();
		}

		/// <summary>Splits a comma list; trim removes the blanks around each part.</summary>
		public static string[] Lo(string value, bool trim)
		{
			return DN(value, trim, ',');
		}

		/// <summary>The text of ASCII bytes.</summary>
		public static string wy(byte[] bytes)
		{
			return bytes == null ? null : Encoding.ASCII.GetString(bytes);
		}

		/// <summary>Parses a date text.</summary>
		public static ProviderDateTime xe(string value, string format)
		{
			return string.IsNullOrEmpty(format) ? ProviderDateTime.N(value, true, false) : ProviderDateTime.q(value, format);
		}
	}
}

namespace FacebookConnector
{
	internal static partial class Strings
	{
		/// <summary>
		/// Sets how a request's answer shows an error: the paths of its message, code and retry code,
		/// the codes that mean throttling, how codes compare, and the answer's format.
		/// </summary>
		public static void I(IParameterBag parameters, string[] messagePaths, string[] codePaths, string[] retryPaths, string[] throttleCodes, string comparison, string a, string b, string format)
		{
			Put(parameters, "ErrorPath#", messagePaths);
			Put(parameters, "ErrorCodePath#", codePaths);
			Put(parameters, "ErrorRetryPath#", retryPaths);
			Put(parameters, "ThrottleCode#", throttleCodes);
			parameters.Set("ErrorCodeComparison", comparison);
			parameters.Set("ResponseFormat", format);
		}

		private static void Put(IParameterBag parameters, string name, string[] values)
		{
			for (int i = 0; values != null && i < values.Length; i++)
			{
				parameters.mQ(name, values[i], i);
			}
		}

		/// <summary>Copies the values of one bag into another; overwrite replaces values already set.</summary>
		public static void DZ(IParameterBag from, IParameterBag to, bool overwrite)
		{
			foreach (string name in from.iZ())
			{
				if (overwrite || to.GetValueCount(name) == 0)
				{
					for (int i = 0; i < from.GetValueCount(name); i++)
					{
						to.mQ(name, from.hJ(name, i), i);
					}
				}
			}
		}

		/// <summary>A JSON string literal of a text.</summary>
		public static string wA(string value)
		{
			return new System.Web.Script.Serialization.JavaScriptSerializer().Serialize(value ?? "");
		}

		/// <summary>A column name of a snake_case key ("video_view" gives "VideoView").</summary>
		public static string wC(string value)
		{
			if (string.IsNullOrEmpty(value))
			{
				return "";
			}
			StringBuilder name = new StringBuilder();
			foreach (string part in value.Split(new char[] { '_', '.', ' ', '-' }, StringSplitOptions.RemoveEmptyEntries))
			{
				name.Append(char.ToUpperInvariant(part[0])).Append(part.Substring(1));
			}
			return name.ToString();
		}
	}
}

namespace FacebookConnector
{
	internal static partial class Strings
	{
		/// <summary>Bytes as hexadecimal digits.</summary>
		public static string Lq(byte[] bytes, int offset, int length)
		{
			return BitConverter.ToString(bytes, offset, length).Replace("-", "");
		}

		/// <summary>Padded on the left with zeros to the width, in upper case when asked.</summary>
		public static string DK(string value, int width, bool upper)
		{
			string padded = (value ?? "").PadLeft(width, '0');
			return upper ? padded.ToUpperInvariant() : padded;
		}
	}
}
