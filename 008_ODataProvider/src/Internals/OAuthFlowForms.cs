using System;
using System.Collections.Generic;

namespace ODataProvider
{
	// The readable names the OAuth flow (OAuthFlow.cs, another version's naming) calls, beside the
	// members they stand for.

	internal static partial class StringHelper
	{
		/// <summary>Whether the text holds the other.</summary>
		public static bool Contains(string text, string part) { return text != null && part != null && text.Contains(part); }

		/// <summary>Sets the item's value under the name; a value not given (null) leaves what stands there.</summary>
		public static void SetProperty(BuilderState item, string name, string value) { if (value != null) item.PutValue(name, value); }

		/// <summary>The item's values whose names fit the pattern (prefix*), under the rest of their names (UZ).</summary>
		public static NameValueStore FilterByPattern(BuilderState item, string pattern) { return UZ(item, pattern); }

		/// <summary>The text percent-encoded for a URL.</summary>
		public static string UrlEncode(string text) { return Uri.EscapeDataString(text ?? ""); }

		public static DateTime Now() { return DateTime.Now; }

		public static DateTime AddSeconds(DateTime time, int seconds) { return time.AddSeconds(seconds); }

		/// <summary>-1, 0 or 1 as the first time is before, at or after the second.</summary>
		public static int Compare(DateTime first, DateTime second) { return first.CompareTo(second); }
	}

	internal static partial class StringHelper
	{
		/// <summary>The text (a page given in a setting) with no null.</summary>
		public static string Normalize(string text) { return text ?? ""; }

		/// <summary>The text's UTF-8 bytes, and bytes, in base64url without padding (the parts of a JWT).</summary>
		public static string bT(string text) { return bs(ToUtf8Bytes(text ?? "")); }
		/// <summary>A value the callback relay sent encoded (melmetro=true): base64 (or base64url) of its UTF-8 text.</summary>
		public static string bY(string text)
		{
			string value = (text ?? "").Replace('-', '+').Replace('_', '/');
			return Wq(Convert.FromBase64String(value.PadRight(value.Length + (4 - value.Length % 4) % 4, '=')));
		}

		public static string bs(byte[] data) { return Convert.ToBase64String(data ?? new byte[0]).TrimEnd('=').Replace('+', '-').Replace('/', '_'); }
	}

	internal static partial class StringHelper
	{
		// The forms the REST service and its readers call.

		/// <summary>The text as a number in the culture, or the default.</summary>
		public static double R(string text, double defaultValue, System.Globalization.CultureInfo culture)
		{
			double value;
			return double.TryParse(text, System.Globalization.NumberStyles.Float, culture, out value) ? value : defaultValue;
		}

		public static double q(string text, double defaultValue, System.Globalization.CultureInfo culture) { return R(text, defaultValue, culture); }

		/// <summary>Whether the text is a whole number.</summary>
		public static bool WO(string text) { long value; return long.TryParse(text, out value); }

		/// <summary>The comma-separated items of the text (trimmed if asked).</summary>
		public static string[] Us(string text, bool trim) { return ByteUtils.Split(text, ",", trim, false); }
	}

	internal static partial class TextHelper
	{
		public static string Substring(string text, int start) { return text.Substring(start); }

		/// <summary>The text from the start up to (not including) the end.</summary>
		public static string Substring(string text, int start, int end) { return text.Substring(start, end - start); }
	}

	internal static class OAuthFlowForms
	{
		/// <summary>The item's (first) value under the name.</summary>
		public static string GetProperty(this BuilderState item, string name) { return item.GetValue(name); }

		/// <summary>The item's names that fit the pattern (prefix*).</summary>
		public static string[] GetPropertyNames(this BuilderState item, string pattern)
		{
			string prefix = pattern.TrimEnd('*');
			List<string> names = new List<string>();
			foreach (string name in item.GetNames())
				if (name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)) names.Add(name);
			return names.ToArray();
		}

		public static void Set(this NameValueStore store, string name, object value) { store.s(name, value); }

		public static object Get(this NameValueStore store, string name) { return store.r(name); }

		public static int Count(this NameValueStore store) { return store.Count; }

		public static KeyEnumerator GetKeys(this NameValueStore store) { return store.i(); }

		/// <summary>Removes the characters from the start up to (not including) the end.</summary>
		public static void a(this CamlStringBuilder builder, int start, int end) { string text = builder.ToString(); builder.V(start); builder.vQ(text.Substring(end)); }

		public static bool Contains<TValue>(this StringDictionary<string, TValue> map, string key) { return key != null && map.ContainsKey(key); }

		/// <summary>The index of the text in the builder's text, or -1.</summary>
		public static int h(this CamlStringBuilder builder, string text) { return builder.ToString().IndexOf(text, StringComparison.Ordinal); }

		/// <summary>Sets the output value under the name at the index.</summary>
		public static void Ug(this CommandArguments arguments, string name, string value, int index) { arguments.GetWorkItem().SetValueAt(name, value, index); }

		public static bool HasMoreElements(this KeyEnumerator keys) { return keys.Dn(); }

		public static object NextElement(this KeyEnumerator keys) { return keys.DS(); }

		/// <summary>Sets an output value of the operation's item.</summary>
		public static void SetValue(this CommandArguments arguments, string name, string value) { arguments.SetProperty(name, value); }

		/// <summary>The (first) input under the name.</summary>
		public static string GetValue(this CommandArguments arguments, string name) { return arguments.GetVariable(name); }

		/// <summary>The item of the inputs.</summary>
		public static BuilderState GetValues(this CommandArguments arguments) { return arguments.GetVariables(); }

		/// <summary>Pushes the output item as a row.</summary>
		public static void Flush(this CommandArguments arguments) { arguments.PushResult(); }

		/// <summary>Sets the status and its message on the output item.</summary>
		public static void SetStatus(this CommandArguments arguments, string status, string message)
		{
			arguments.SetProperty("status", status);
			arguments.SetProperty("message", message);
		}
	}
}
