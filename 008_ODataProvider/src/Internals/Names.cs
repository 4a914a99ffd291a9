using System;

namespace ODataProvider
{
	/// <summary>Column and setting helpers of the data connection.</summary>
	internal static partial class ColumnProvider
	{
		/// <summary>The name=value pairs of a settings text ("A=1;B=2"), by name.</summary>
		public static NameValueStore O(string text)
		{
			NameValueStore values = new NameValueStore();
			ConnectionStringParser parser = new ConnectionStringParser(text);
			ParsedSettings pair;
			while ((pair = parser.G()) != null) values[pair.E] = pair.M;
			return values;
		}
	}

	/// <summary>Helpers for the names of tables and columns.</summary>
	internal static partial class ColumnInfoFactory
	{
		/// <summary>A table or column name as it is looked up: trimmed and without its quotes ([name], "name", `name`).</summary>
		public static string W(string name)
		{
			if (name == null) return null;
			string value = name.Trim();
			if (value.Length >= 2 && ((value[0] == '[' && value[value.Length - 1] == ']') || (value[0] == '"' && value[value.Length - 1] == '"') || (value[0] == '`' && value[value.Length - 1] == '`')))
			{
				value = value.Substring(1, value.Length - 2);
			}
			return value;
		}
	}
}
