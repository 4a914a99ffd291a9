using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	/// <summary>
	/// The statement side of an operation. The data access that starts an operation puts the
	/// parsed statement ("query"), the table ("table") and its columns ("columns") into the
	/// context; v (also called addSchema) takes them: F (qspSelect) is the statement,
	/// oRequestProtocol the table, oTableInfo its columns and dra (uriHelper) the request builder
	/// made from them. Q (buildPostData) writes the JSON body of an insert or update.
	/// </summary>
	internal abstract partial class OperationBase {
		protected SqlParser F;
		protected CalendarQueryBuilder dra;
		protected TableInfo oRequestProtocol;
		protected TableColumns oTableInfo;

		protected SqlParser qspSelect { get { return F; } }
		protected CalendarQueryBuilder uriHelper { get { return dra; } }

		protected void v(HttpClientHelper context, StatementType type) {
			g(context);
			F = (SqlParser)context.GetObject("query");
			oRequestProtocol = (TableInfo)context.GetObject("table");
			ColumnInfoCollection columns = (ColumnInfoCollection)context.GetObject("columns") ?? new ColumnInfoCollection();
			oTableInfo = new TableColumns(columns);
			dra = new CalendarQueryBuilder();
			dra.SetTableInfo(oRequestProtocol);
			dra.SetTableMap(columns);
			dra.SetStatement(F.GetStatement(), type);
		}

		protected void addSchema(HttpClientHelper context, StatementType type) { v(context, type); }

		protected string buildPostData(SimpleList<CalendarQueryBuilder.ColumnValue> values) { return Q(values); }

		/// <summary>
		/// The JSON object of the given column values. A value goes under the column's internal
		/// name (other:internalncolumname) or else its name with a small first letter; '_' and '/'
		/// in that name nest objects (start_dateTime gives {"start":{"dateTime":...}}), a part
		/// ending in [index] makes an array with one object a comma-separated item, and a
		/// pipe-separated list of a plain name makes an array of strings. Boolean and number
		/// columns are written unquoted, an empty or NULL value as null.
		/// </summary>
		protected string Q(SimpleList<CalendarQueryBuilder.ColumnValue> values) {
			SortedObject root = new SortedObject();
			foreach (CalendarQueryBuilder.ColumnValue value in values) {
				string path = value.Column == null ? null : value.Column.GetExtraInfo("other:internalncolumname");
				if (string.IsNullOrEmpty(path)) path = char.ToLowerInvariant(value.Name[0]) + value.Name.Substring(1);
				object json = JsonValue(value);
				int arrayPart = path.IndexOf("[index]", StringComparison.Ordinal);
				if (arrayPart >= 0 && value.Value != null) {
					string listPath = path.Substring(0, arrayPart);
					string itemPath = path.Substring(arrayPart + "[index]".Length).TrimStart('/', '_');
					List<object> list = root.List(Split(listPath));
					string[] items = value.Value.Split(',');
					for (int i = 0; i < items.Length; i++) {
						while (list.Count <= i) list.Add(new SortedObject());
						((SortedObject)list[i]).Put(Split(itemPath), items[i].Trim());
					}
				} else if (value.Value != null && value.Value.IndexOf('|') >= 0 && path.IndexOfAny(new char[] { '_', '/' }) < 0) {
					root.Put(Split(path), new List<object>(value.Value.Split('|')));
				} else {
					root.Put(Split(path), json);
				}
			}
			StringBuilder sb = new StringBuilder();
			Write(root, sb);
			return sb.ToString();
		}

		private static string[] Split(string path) { return path.Split(new char[] { '_', '/' }, StringSplitOptions.RemoveEmptyEntries); }

		private static object JsonValue(CalendarQueryBuilder.ColumnValue value) {
			if (string.IsNullOrEmpty(value.Value) || ConnectionStringUtil.EqualsIgnoreCase(value.Value, "null")) return null;
			int type = value.Column == null ? ColumnInfo.DATA_TYPE_VARCHAR : value.Column.GetDataType();
			if (type == ColumnInfo.DATA_TYPE_BOOLEAN) return ConnectionStringUtil.ParseBool(value.Value, false);
			double d;
			if ((type == ColumnInfo.DATA_TYPE_INTEGER || type == ColumnInfo.DATA_TYPE_BIGINT || type == ColumnInfo.DATA_TYPE_DOUBLE || type == ColumnInfo.DATA_TYPE_DECIMAL)
				&& double.TryParse(value.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
			return value.Value;
		}

		private static void Write(object v, StringBuilder sb) {
			SortedObject o = v as SortedObject;
			List<object> list = v as List<object>;
			if (o != null) {
				sb.Append('{');
				for (int i = 0; i < o.Names.Count; i++) {
					if (i > 0) sb.Append(',');
					Quote(o.Names[i], sb);
					sb.Append(':');
					Write(o.Values[i], sb);
				}
				sb.Append('}');
			} else if (list != null) {
				sb.Append('[');
				for (int i = 0; i < list.Count; i++) { if (i > 0) sb.Append(','); Write(list[i], sb); }
				sb.Append(']');
			} else if (v == null) sb.Append("null");
			else if (v is bool) sb.Append((bool)v ? "true" : "false");
			else if (v is double) sb.Append(((double)v).ToString(CultureInfo.InvariantCulture));
			else Quote(Convert.ToString(v, CultureInfo.InvariantCulture), sb);
		}

		private static void Quote(string s, StringBuilder sb) {
			sb.Append('"');
			foreach (char c in s) {
				if (c == '"' || c == '\\') sb.Append('\\').Append(c);
				else if (c < ' ') sb.Append("\\u").Append(((int)c).ToString("x4"));
				else sb.Append(c);
			}
			sb.Append('"');
		}

		/// <summary>A JSON object that keeps its names in the order they were added.</summary>
		private sealed class SortedObject {
			public readonly List<string> Names = new List<string>();
			public readonly List<object> Values = new List<object>();

			private SortedObject Child(string name) {
				int i = Names.IndexOf(name);
				if (i >= 0 && Values[i] is SortedObject) return (SortedObject)Values[i];
				SortedObject child = new SortedObject();
				Set(name, child);
				return child;
			}

			private void Set(string name, object value) {
				int i = Names.IndexOf(name);
				if (i >= 0) Values[i] = value;
				else { Names.Add(name); Values.Add(value); }
			}

			public void Put(string[] path, object value) {
				SortedObject o = this;
				for (int i = 0; i < path.Length - 1; i++) o = o.Child(path[i]);
				o.Set(path[path.Length - 1], value);
			}

			public List<object> List(string[] path) {
				SortedObject o = this;
				for (int i = 0; i < path.Length - 1; i++) o = o.Child(path[i]);
				string last = path[path.Length - 1];
				int index = o.Names.IndexOf(last);
				if (index >= 0 && o.Values[index] is List<object>) return (List<object>)o.Values[index];
				List<object> list = new List<object>();
				o.Set(last, list);
				return list;
			}
		}

		/// <summary>The columns of the operation's table, by place or by name (without regard to case).</summary>
		protected internal sealed class TableColumns {
			private readonly ColumnInfoCollection columns;
			public TableColumns(ColumnInfoCollection columns) { this.columns = columns; }
			public ColumnInfo[] getColumns() { return columns.ToArray(); }
			public ColumnInfo getColumnByOrdinal(int index) { return columns.GetColumnAt(index); }
			public ColumnInfo getColumn(string name) { return columns.ContainsName(name); }
		}
	}
}
