using System;
using System.IO;
using System.Security;

namespace ODataProvider
{
	// The helpers the script-run operations (ListItemOperations.cs, ConnectionSetup.cs, the table and column
	// providers) call, under the names they call them by.
	internal static partial class StringHelper
	{
		/// <summary>A list title as a table name: as SharePoint gives it.</summary>
		public static string bG(string title) { return title; }

		/// <summary>A list or field title as a simple name (Use Simple Names): letters, digits and underscores only, others made underscores.</summary>
		public static string bf(string title)
		{
			if (title == null) return null;
			System.Text.StringBuilder name = new System.Text.StringBuilder(title.Length);
			foreach (char c in title) name.Append(char.IsLetterOrDigit(c) || c == '_' ? c : '_');
			return name.ToString();
		}

		/// <summary>The boolean as the item values write it ("true", "false").</summary>
		public static string FormatBool(bool value) { return value ? "true" : "false"; }

		/// <summary>The text escaped for XML (quotes too where quoted).</summary>
		public static string jv(string text, bool keepLineBreaks, bool quoted)
		{
			string escaped = SecurityElement.Escape(text ?? "");
			return quoted ? escaped : escaped.Replace("&apos;", "'").Replace("&quot;", "\"");
		}

		/// <summary>Writes the text to the file (appends where asked).</summary>
		public static void M(CommandArguments args, string text, string file, bool append)
		{
			if (append) File.AppendAllText(file, text);
			else File.WriteAllText(file, text);
		}

		/// <summary>The first text that is not empty, else the second.</summary>
		public static string Coalesce(string first, string second) { return IsNullOrEmpty(first) ? second : first; }

		public static string a(string text, int start) { return TextHelper.Substring(text, start); }

		public static string a(string text, int start, int end) { return TextHelper.Substring(text, start, end); }

		/// <summary>The text as a whole number, or the default.</summary>
		public static long sU(string text, long defaultValue) { long value; return long.TryParse(text, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out value) ? value : defaultValue; }

		/// <summary>The texts as a list.</summary>
		public static ValueList<string> WG(string[] texts) { return new ValueList<string>(texts ?? new string[0]); }

		/// <summary>The parts of the text between the separators.</summary>
		public static string[] G(string text, string separator) { return Split(text, separator); }

		/// <summary>The parts of the text between the separators.</summary>
		public static string[] Split(string text, string separator) { return text == null ? new string[0] : text.Split(new[] { separator }, StringSplitOptions.None); }
	}

	internal static partial class TextHelper
	{
		public static string substring(string text, int start, int end) { return Substring(text, start, end); }
	}

	internal static partial class ByteEncoding
	{
		/// <summary>The hexadecimal text as a number.</summary>
		public static long XK(string hex) { return Convert.ToInt64(hex, 16); }
	}

	internal sealed partial class PathInfo
	{
		/// <summary>The path separator.</summary>
		public static string O() { return Path.DirectorySeparatorChar.ToString(); }
	}

	internal static partial class ColumnProvider
	{
		/// <summary>The columns of the table on the connection.</summary>
		public static EvdeFen.Sql.ColumnInfo[] GetColumns(SharePointConnection2 connection, string table) { return connection.GetColumns(null, null, table); }

		public static EvdeFen.Sql.ColumnInfo[] GetColumns(SharePointConnection2 connection, string catalog, string schema, string table) { return connection.GetColumns(catalog, schema, table); }

		public static EvdeFen.Sql.ColumnInfo[] n(SharePointConnection2 connection, string catalog, string schema, string table) { return connection.GetColumns(catalog, schema, table); }

		/// <summary>The columns of the table of the connection the arguments run on, found by name.</summary>
		public static ColumnResolver l(CommandArguments args, string table) { return B(args, null, null, table); }

		/// <summary>The connection's request settings an operation takes: its timeout and proxy.</summary>
		public static void c(BuilderState properties, SharePointConnection2 connection)
		{
			properties.PutValue("timeout", connection.GetIntProperty("Timeout", 60) + "");
			string[] proxy = { "ProxyServer", "proxy_server", "ProxyPort", "proxy_port", "ProxyUser", "proxy_user", "ProxyPassword", "proxy_password", "ProxyAuthScheme", "proxy_authscheme" };
			for (int i = 0; i < proxy.Length; i += 2)
			{
				string value = connection.GetConnectionProperty(proxy[i]);
				if (!StringHelper.IsNullOrEmpty(value)) properties.PutValue(proxy[i + 1], value);
			}
		}
	}

	internal static class OperationListExtensions
	{
		/// <summary>BuildViewQuery under the name the list query operation calls it by.</summary>
		public static string G(this CamlQueryBuilder builder, string option, EvdeFen.Sql.SqlQueryStatement statement, ColumnCollection columns, string version, bool useDefaults, bool includeCriteria)
		{
			return builder.BuildViewQuery(option, statement, new ColumnResolver(columns.W()), version, useDefaults, includeCriteria);
		}

		public static void vQ(this ObjectList2 list, int count)
		{
			if (count < list.Count) list.RemoveRange(count, list.Count - count);
			while (list.Count < count) list.Add(null);
		}

		public static object vJ(this ObjectList2 list, int index) { return list[index]; }

		/// <summary>The entries, as a list of their own.</summary>
		public static System.Collections.Generic.List<T> i<T>(this ValueList<T> list) { return new System.Collections.Generic.List<T>(list); }

		/// <summary>Replaces the entries with those of the other list.</summary>
		public static void s<T>(this ValueList<T> list, System.Collections.Generic.List<T> items)
		{
			list.Clear();
			list.AddRange(items);
		}

		/// <summary>Puts the value at the index.</summary>
		public static void a(this ObjectList2 list, int index, object value) { list[index] = value; }

		/// <summary>Puts the value at the index.</summary>
		public static void s(this ObjectList2 list, int index, object value) { list[index] = value; }

		public static bool Contains(this TableInfoList tables, string name) { return tables.e(name); }

		public static void Put(this NameValueStore store, string name, object value) { store[name] = value; }

		public static int GetCount(this NameValueStore store) { return store.Count; }

		// The names the term store lookup (GetTermSetsActivity) calls.
		public static KeyEnumerator keys(this NameValueStore store) { return store.i(); }
		public static object get(this NameValueStore store, object key) { return store.r(key); }
		public static int size(this NameValueStore store) { return store.Count; }
		public static void put(this NameValueStore store, object key, object value) { store[key.ToString()] = value; }

		public static int Size<T>(this ItemCollection<T> list) { return list.Count; }
	}
}
