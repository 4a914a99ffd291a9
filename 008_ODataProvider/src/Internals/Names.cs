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

		private static string foreignKeyNameFormat = "FK_{0}_{1}_REF_{2}_{3}";

		/// <summary>The name a foreign key is given from its column and the column it refers to (the catalog and schema take no part).</summary>
		public static string N(EvdeFen.Sql.ColumnInfo column, string pkCatalog, string pkSchema, string pkTable, string pkColumn)
		{
			return string.Format(foreignKeyNameFormat, column.GetTableName(), column.GetColumnName(), pkTable, pkColumn);
		}
	}
}

namespace ODataProvider
{
	/// <summary>A file or folder path: whether it stands, its length, its full path; creating and deleting it.</summary>
	internal sealed partial class PathInfo
	{
		private readonly string path;

		public PathInfo(string path) { this.path = path; }

		/// <summary>Whether a file or folder stands at the path.</summary>
		public bool F() { return System.IO.File.Exists(this.path) || System.IO.Directory.Exists(this.path); }

		/// <summary>The full path.</summary>
		public string N() { return System.IO.Path.GetFullPath(this.path); }

		/// <summary>The length of the file in bytes (0 when there is none).</summary>
		public long a() { return System.IO.File.Exists(this.path) ? new System.IO.FileInfo(this.path).Length : 0; }

		/// <summary>Creates the folder and those above it; whether it stands then.</summary>
		public bool l()
		{
			System.IO.Directory.CreateDirectory(this.path);
			return System.IO.Directory.Exists(this.path);
		}

		/// <summary>Deletes the file or (empty) folder; whether it is gone.</summary>
		public bool m()
		{
			if (System.IO.File.Exists(this.path)) System.IO.File.Delete(this.path);
			else if (System.IO.Directory.Exists(this.path)) System.IO.Directory.Delete(this.path);
			return !this.F();
		}
	}
}

namespace ODataProvider
{
	/// <summary>The names of the schema collections the connection serves.</summary>
	internal static class SchemaCollections
	{
		/// <summary>The collection that lists the collections.</summary>
		public const string X = "MetaDataCollections";

		public const string ProcedureParameters = "ProcedureParameters";
	}

	/// <summary>The name=value pairs of a configuration text (SharePointConnection.Config), in their order.</summary>
	internal sealed class ConfigQuery
	{
		public readonly System.Collections.Generic.List<ParsedSettings> Pairs = new System.Collections.Generic.List<ParsedSettings>();

		public ConfigQuery(string config)
		{
			ConnectionStringParser parser = new ConnectionStringParser(config);
			for (ParsedSettings pair = parser.G(); pair != null; pair = parser.G()) this.Pairs.Add(pair);
		}
	}
}
