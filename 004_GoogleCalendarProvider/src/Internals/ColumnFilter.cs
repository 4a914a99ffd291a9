using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	/// <summary>
	/// Column helpers of the metadata: p reads the PseudoColumns setting ("Table=Column" pairs
	/// separated by commas, '*' standing for any table or column) into the keys that name a table,
	/// a tells whether a column is among them, B makes a column description.
	/// </summary>
	internal static class ColumnFilter {
		public static SimpleList<ColumnKey> p(string setting, string table) {
			SimpleList<ColumnKey> keys = new SimpleList<ColumnKey>();
			if (string.IsNullOrEmpty(setting)) return keys;
			foreach (string item in setting.Split(',')) {
				string pair = item.Trim();
				int eq = pair.IndexOf('=');
				if (eq <= 0) continue;
				string t = pair.Substring(0, eq).Trim();
				string c = pair.Substring(eq + 1).Trim();
				if (t == "*" || ConnectionStringUtil.EqualsIgnoreCase(t, table)) keys.Add(new ColumnKey(t, c));
			}
			return keys;
		}

		public static bool a(SimpleList<ColumnKey> keys, string column) {
			foreach (ColumnKey key in keys) {
				if (key.Column == "*" || ConnectionStringUtil.EqualsIgnoreCase(key.Column, column)) return true;
			}
			return false;
		}

		/// <summary>
		/// A column of a metadata table: its place, size and type name, whether it is a key and
		/// nullable, whether it is hidden ("true"), its description, reference and default, whether
		/// it is read-only, its extra information and whether it counts up by itself.
		/// </summary>
		public static ColumnInfo B(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
			bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, global::SharePointProvider.RequestParameters extra, bool isAutoIncrement) {
			int dataType = DataType(typeName);
			return new ColumnInfo(ordinal, null, catalog, schema, table, table, name, name, dataType, ConnectionStringUtil.WM(size, 0), 0, 0, typeName,
				false, false, ConnectionStringUtil.ParseBool(hidden, false), isNullable, isReadonly, isKey, isAutoIncrement, description, reference, extra);
		}

		/// <summary>A column of a metadata table as B makes it, with extra information.</summary>
		public static ColumnInfo n(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
			bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, global::SharePointProvider.RequestParameters extra, bool isAutoIncrement,
			bool isDbGenerated, object source, ObjectDictionary extraInfo) {
			global::SharePointProvider.RequestParameters values = new global::SharePointProvider.RequestParameters();
			if (extraInfo != null) foreach (System.Collections.DictionaryEntry e in extraInfo) values.Add((string)e.Key, e.Value);
			return B(catalog, schema, table, name, size, ordinal, typeName, isKey, isNullable, hidden, description, reference, defaultValue, isReadonly, values, isAutoIncrement);
		}

		/// <summary>The type name of a data type, as schema files write it.</summary>
		public static string a(int dataType) {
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

		/// <summary>
		/// A column from a row that describes it (ColumnName, DataTypeName, IsKey, IsReadOnly,
		/// IsNullable, Description); its other:* and IsPseudoColumn values become extra information.
		/// </summary>
		public static ColumnInfo FromRow(HttpHeaderSet row, string table, int ordinal) {
			global::SharePointProvider.RequestParameters extra = new global::SharePointProvider.RequestParameters();
			foreach (string name in row.getNames())
				if (name.StartsWith("other:") || name == "ispseudocolumn") extra.Add(name, row.getValue(name));
			string typeName = row.getValue("DataTypeName") ?? "string";
			return new ColumnInfo(ordinal, null, "EvdeFen", "GoogleCalendar", table, table, row.getValue("ColumnName"), row.getValue("ColumnName"), DataType(typeName), 2000, 0, 0, typeName,
				false, false, false, ConnectionStringUtil.ParseBool(row.getValue("IsNullable"), true), ConnectionStringUtil.ParseBool(row.getValue("IsReadOnly"), false),
				ConnectionStringUtil.ParseBool(row.getValue("IsKey"), false), false, row.getValue("Description"), null, extra);
		}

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

	/// <summary>
	/// Tells whether an error means the connection under a data access was lost, so that the call
	/// is worth repeating after a reconnect: a network or I/O failure.
	/// </summary>
	internal class ConnectionRecovery {
		public bool Q(Exception e, IDataAccess dataAccess) {
			for (Exception x = e; x != null; x = x.InnerException) {
				if (x is System.IO.IOException || x is System.Net.Sockets.SocketException) return true;
				System.Net.WebException web = x as System.Net.WebException;
				if (web != null && (web.Status == System.Net.WebExceptionStatus.ConnectFailure || web.Status == System.Net.WebExceptionStatus.ConnectionClosed
					|| web.Status == System.Net.WebExceptionStatus.KeepAliveFailure)) return true;
			}
			return false;
		}
	}
}
