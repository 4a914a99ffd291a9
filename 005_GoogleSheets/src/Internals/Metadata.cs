using System;
using System.Collections;
using EvdeFen.Sql;
using RequestParameters = SharePointProvider.RequestParameters;

namespace GoogleSheets {
	/// <summary>The kinds of metadata the metadata cache keeps (CachingDataAccess).</summary>
	internal enum MetadataKind {
		Catalogs,
		Schemas,
		Tables,
		Views,
		Columns,
		Procedures,
		ProcedureParameters,
		Indexes
	}

	/// <summary>How much of a kind of metadata a cache entry holds: all of it or a part.</summary>
	internal enum CacheOperation {
		Complete,
		Partial
	}

	/// <summary>A "Table=Column" pair of the PseudoColumns setting; '*' stands for any table or column.</summary>
	internal sealed class PseudoColumnInfo {
		public readonly string Table;
		public readonly string Column;

		public PseudoColumnInfo(string table, string column) {
			Table = table;
			Column = column;
		}
	}

	/// <summary>
	/// An error of the zip component with its code (h), and the helpers of the metadata layer:
	/// the text of an error with its stack trace, the message of an error.
	/// </summary>
	internal class ChecksumException : Exception {
		private readonly int code;

		public ChecksumException(int code, string message) : base(message) { this.code = code; }

		public int h() { return code; }

		public static string GetStackTrace(Exception e) {
			return e == null ? null : e.ToString();
		}

		/// <summary>The message of an error, as the operations pass it on.</summary>
		public static string h(Exception e) { return e == null ? null : e.Message; }
	}

	/// <summary>
	/// Column helpers of the metadata: Create makes a column description of a metadata table,
	/// CreateWithExtraInfo one with extra information, A gives the type name of a data type,
	/// ParsePseudoColumns reads the PseudoColumns setting for a table and ContainsPseudoColumn
	/// tells whether a column is among its pairs.
	/// </summary>
	internal static class ColumnFactory {
		public static ColumnInfo Create(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
			bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, RequestParameters extra, bool isAutoIncrement) {
			return new ColumnInfo(ordinal, null, catalog, schema, table, table, name, name, DataType(typeName), ErrorContext.ToInt(size, 0), 0, 0, typeName,
				false, false, ErrorContext.ToBool(hidden, false), isNullable, isReadonly, isKey, isAutoIncrement, description, reference, extra);
		}

		public static ColumnInfo CreateWithExtraInfo(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
			bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, RequestParameters extra, bool isAutoIncrement,
			bool isDbGenerated, object source, IDictionary extraInfo) {
			RequestParameters values = new RequestParameters();
			if (extraInfo != null) foreach (DictionaryEntry e in extraInfo) values.Add(Convert.ToString(e.Key), e.Value);
			return Create(catalog, schema, table, name, size, ordinal, typeName, isKey, isNullable, hidden, description, reference, defaultValue, isReadonly, values, isAutoIncrement);
		}

		public static ExpressionList<PseudoColumnInfo> ParsePseudoColumns(string setting, string table) {
			ExpressionList<PseudoColumnInfo> pairs = new ExpressionList<PseudoColumnInfo>();
			if (ErrorContext.fY(setting)) return pairs;
			foreach (string item in setting.Split(',')) {
				string pair = item.Trim();
				int eq = pair.IndexOf('=');
				if (eq <= 0) continue;
				string t = pair.Substring(0, eq).Trim();
				if (t == "*" || ErrorContext.EqualsIC(t, table)) pairs.Add(new PseudoColumnInfo(t, pair.Substring(eq + 1).Trim()));
			}
			return pairs;
		}

		public static bool ContainsPseudoColumn(ExpressionList<PseudoColumnInfo> pairs, string column) {
			for (int i = 0; i < pairs.GetCount(); i++) {
				string name = pairs.ItemAt(i).Column;
				if (name == "*" || ErrorContext.EqualsIC(name, column)) return true;
			}
			return false;
		}

		/// <summary>The type name of a data type, as schema files write it.</summary>
		public static string A(int dataType) {
			switch (dataType) {
				case ColumnInfo.DATA_TYPE_BOOLEAN: return "boolean";
				case ColumnInfo.DATA_TYPE_INTEGER: case ColumnInfo.DATA_TYPE_SMALLINT: case ColumnInfo.DATA_TYPE_TINYINT: return "int";
				case ColumnInfo.DATA_TYPE_BIGINT: return "long";
				case ColumnInfo.DATA_TYPE_DATE: return "date";
				case ColumnInfo.DATA_TYPE_TIMESTAMP: return "datetime";
				case ColumnInfo.DATA_TYPE_TIME: return "time";
				case ColumnInfo.DATA_TYPE_DECIMAL: return "decimal";
				case ColumnInfo.DATA_TYPE_DOUBLE: return "double";
				case ColumnInfo.DATA_TYPE_FLOAT: return "float";
				case ColumnInfo.DATA_TYPE_BINARY: return "binary";
				default: return "string";
			}
		}

		/// <summary>The engine data type of a type name (DataType).</summary>
		public static int X(string typeName) { return DataType(typeName); }

		internal static int DataType(string typeName) {
			switch ((typeName ?? "").ToLowerInvariant()) {
				case "boolean": case "bool": return ColumnInfo.DATA_TYPE_BOOLEAN;
				case "int": case "integer": return ColumnInfo.DATA_TYPE_INTEGER;
				case "long": case "bigint": return ColumnInfo.DATA_TYPE_BIGINT;
				case "date": return ColumnInfo.DATA_TYPE_DATE;
				case "datetime": case "timestamp": return ColumnInfo.DATA_TYPE_TIMESTAMP;
				case "time": return ColumnInfo.DATA_TYPE_TIME;
				case "decimal": return ColumnInfo.DATA_TYPE_DECIMAL;
				case "double": return ColumnInfo.DATA_TYPE_DOUBLE;
				case "float": return ColumnInfo.DATA_TYPE_FLOAT;
				default: return ColumnInfo.DATA_TYPE_VARCHAR;
			}
		}
	}
}

namespace GoogleSheets {
	/// <summary>
	/// The columns of a table as the metadata gives them, in order; IsKeyAt tells whether the
	/// column at a place is a key (the key-columns listing reads it through this view).
	/// </summary>
	internal class ColumnSetFilter {
		protected readonly System.Collections.Generic.List<ColumnInfo> columns = new System.Collections.Generic.List<ColumnInfo>();

		public bool IsKeyAt(int index) { return columns[index].GetIsKey(); }
	}

	/// <summary>
	/// The column set of a table (SqlApiHelpers.GetColumnSet, the operations' TableColumns, the metadata's
	/// sys_* tables): the columns in order, found by place (GetColumn), by name (R, which fails
	/// for an unknown name, IndexOf, Contains), added to (Add), counted (Count), tested for none (IsEmpty),
	/// narrowed to the columns whose SchemaName, TableName or ColumnName fits a pattern (ApplyFilter).
	/// </summary>
	internal class ColumnSet : ColumnSetFilter {
		public ColumnSet() { }

		public ColumnSet(ColumnInfo[] infos) {
			if (infos != null) columns.AddRange(infos);
		}

		public int Count() { return columns.Count; }
		public bool IsEmpty() { return columns.Count == 0; }
		public ColumnInfo GetColumn(int index) { return columns[index]; }
		public string GetColumnName(int index) { return columns[index].GetColumnName(); }
		/// <summary>The table name of the column at a place.</summary>
		public string n(int index) { return columns.Count > index ? columns[index].GetTableName() : null; }
		public void Add(ColumnInfo column) { columns.Add(column); }
		public ColumnInfo[] R() { return columns.ToArray(); }
		public ColumnInfo[] ToArray() { return columns.ToArray(); }

		/// <summary>The place of the column with a name or alias, or -1.</summary>
		public int IndexOf(string name, string alias) {
			for (int i = 0; i < columns.Count; i++) {
				if (ErrorContext.EqualsIC(columns[i].GetColumnName(), name) || (alias != null && ErrorContext.EqualsIC(columns[i].GetColumnName(), alias))) return i;
			}
			return -1;
		}

		public bool Contains(string name, string alias) { return IndexOf(name, alias) >= 0; }

		/// <summary>The column with a name; an unknown name fails.</summary>
		public ColumnInfo R(string name) {
			int index = IndexOf(name, null);
			if (index < 0) throw new ApiException("SQLParser", "Unrecognized column [" + name + "].");
			return columns[index];
		}

		/// <summary>
		/// Keeps the columns whose SchemaName, TableName or ColumnName fits the pattern: '%' and '_'
		/// as in LIKE, any case (kind 5, the only one callers pass).
		/// </summary>
		public void ApplyFilter(int kind, string pattern, string property) {
			System.Text.RegularExpressions.Regex like = new System.Text.RegularExpressions.Regex("^" + System.Text.RegularExpressions.Regex.Escape(pattern).Replace("%", ".*").Replace("_", ".") + "$",
				System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Singleline);
			columns.RemoveAll(delegate(ColumnInfo column) {
				string value = ErrorContext.EqualsIC(property, "SchemaName") ? column.GetSchemaName() : ErrorContext.EqualsIC(property, "TableName") ? column.GetTableName() : column.GetColumnName();
				return value == null || !like.IsMatch(value);
			});
		}
	}
}
