using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>The metadata tables answer every query on them themselves.</summary>
	internal sealed class MetadataTablesEvaluation : QueryEvaluationResult
	{
		public MetadataTablesEvaluation(SQLQuery query) : base(query)
		{
		}
	}

	/// <summary>What a cursor type (the command behaviour) asks of a query.</summary>
	internal static class ConnectionModes
	{
		/// <summary>Whether only the shape of the result is asked (CommandBehavior.SchemaOnly).</summary>
		public static bool a(int cursorType)
		{
			return (cursorType & (int)System.Data.CommandBehavior.SchemaOnly) != 0;
		}
	}

	/// <summary>How a metadata result is read (no options are set by its callers).</summary>
	internal sealed class ResultOptions
	{
	}

	/// <summary>
	/// The rows of a metadata table as the result of a SELECT on it: the select list's columns (all
	/// the row's values for *), read by name from each row.
	/// </summary>
	internal sealed class MetadataResultSet : BaseResultSet
	{
		private readonly ValueList<BuilderState> rows;
		private readonly SqlQueryStatement select;
		private ColumnInfo[] columns;
		private int position = -1;

		public MetadataResultSet(ValueList<BuilderState> rows, SqlQueryStatement select, SharePointConnection2 connection, ResultOptions options)
			: base(select, connection, null)
		{
			this.rows = rows ?? new ValueList<BuilderState>();
			this.select = select;
		}

		public override ColumnInfo[] GetMetadata()
		{
			if (columns == null)
			{
				List<ColumnInfo> list = new List<ColumnInfo>();
				SqlCollection<SqlColumn> selected = select == null ? null : select.GetColumns();
				bool all = selected == null || selected.Size() == 0;
				if (!all)
				{
					foreach (SqlColumn column in selected)
					{
						if (column.GetColumnName() == "*") { all = true; break; }
					}
				}
				if (all)
				{
					string[] names = rows.Count > 0 ? rows[0].GetNames() : new string[0];
					foreach (string name in names) list.Add(new ColumnInfo(name, ColumnInfo.DATA_TYPE_VARCHAR, 2000));
				}
				else
				{
					foreach (SqlColumn column in selected)
					{
						SqlColumnMeta meta = column.GetMetadata();
						ColumnInfo info = meta == null ? null : meta.GetInfo();
						string alias = column.GetAlias() ?? column.GetColumnName();
						list.Add(info != null ? new ColumnInfo(info.GetColumnName(), alias) : new ColumnInfo(column.GetColumnName(), alias));
					}
				}
				columns = list.ToArray();
			}
			return columns;
		}

		public override bool Previous() { if (position <= 0) { position = -1; return false; } position--; return true; }
		public override bool Next() { if (position + 1 >= rows.Count) { position = rows.Count; return false; } position++; return true; }
		public override bool Absolute(int row) { if (row < 0 || row >= rows.Count) return false; position = row; return true; }
		public override void Close() { position = rows.Count; }

		public override object GetValue(int colIndex)
		{
			ColumnInfo[] metadata = GetMetadata();
			if (colIndex < 0 || colIndex >= metadata.Length) throw new IndexOutOfRangeException();
			if (position < 0 || position >= rows.Count) throw new InvalidOperationException("There is no row to read.");
			return rows[position].GetValue(metadata[colIndex].GetColumnName());
		}

		public override object GetTypedValue(int colIndex, int dataType) { return GetValue(colIndex); }
		public override void AddNextPageWatcher(INextPageWatcher watcher) { }
		public override int GetCurrentRow() { return position; }
		public override int GetRowCount() { return rows.Count; }
	}

	/// <summary>
	/// Binds the columns a query on a metadata table names to that table's columns (by name or
	/// alias), so the result describes them.
	/// </summary>
	internal sealed class MetadataQueryVisitor : ISqlQueryVisitor
	{
		private readonly StringDictionary<string, ColumnResolver> columnsByTable;
		private readonly string table;

		public MetadataQueryVisitor(SharePointConnection2 connection, FormulaRegistry formulas, string catalog, string schema, string table, StringDictionary<string, ColumnResolver> columnsByTable)
		{
			this.table = table;
			this.columnsByTable = columnsByTable;
		}

		public void Visit(SqlStatement statement) { }
		public void Visit(SqlTable sqlTable) { }
		public void Visit(SqlConditionNode condition) { }

		public void Visit(SqlColumn column)
		{
			if (column == null || column.GetMetadata() != null || table == null) return;
			ColumnResolver columns;
			if (!columnsByTable.TryGetValue(table.ToLower(), out columns)) return;
			int index = columns.FindIndex(null, column.GetColumnName());
			if (index >= 0) column.SetMetadata(new SqlColumnMeta(columns.h(index)));
		}
	}

	/// <summary>Steps through the entries of a list (MoveNext, Current).</summary>
	internal class ItemEnumerator<T> : IDisposable
	{
		protected readonly IEnumerator<T> items;

		public ItemEnumerator(IEnumerable<T> items) { this.items = new List<T>(items).GetEnumerator(); }

		public bool MoveNext() { return this.items.MoveNext(); }

		public T Current { get { return this.items.Current; } }

		public void Dispose() { this.items.Dispose(); }
	}

	/// <summary>Positions or extra values by name (case ignored).</summary>
	internal sealed class ColumnIndexMap : NameValueStore
	{
		public ColumnIndexMap() { }

		public void s(string name, object value) { this[name] = value; }

		/// <summary>The number of entries.</summary>
		public int e() { return Count; }
	}

	/// <summary>Where a row's values stand: the column positions by name and the values by position.</summary>
	internal sealed class RowSourceOptions
	{
		public readonly bool ReadOnly;
		public readonly ColumnIndexMap Index;
		public readonly ObjectList2 Values;
		public readonly ObjectList2 Extra;

		public RowSourceOptions(bool readOnly, ColumnIndexMap index, ObjectList2 values, ObjectList2 extra)
		{
			ReadOnly = readOnly;
			Index = index;
			Values = values;
			Extra = extra;
		}
	}

	/// <summary>
	/// The values of an operation's item by name (several under a name by index): the item the
	/// runtime hands between operations; its values are those of its BuilderState view (Item).
	/// </summary>
	internal class PropertyBag : NameValueStore
	{
		internal readonly BuilderState Item;

		public PropertyBag()
		{
			this.Item = new BuilderState();
		}

		/// <summary>A bag over the item's values.</summary>
		internal PropertyBag(BuilderState item)
		{
			this.Item = item;
		}

		// A row of a result read by position (the other version's name for this item is ResultRow):
		// its source name and where its values stand.
		public readonly string Source;
		public readonly RowSourceOptions Options;

		public PropertyBag(string source, RowSourceOptions options) : this()
		{
			Source = source;
			Options = options;
		}

		/// <summary>How many values stand under the name.</summary>
		public int F(string name) { return Item.GetIndex(name); }

		/// <summary>The names that begin with the prefix ("" all).</summary>
		public ObjectList2 Z(string prefix)
		{
			ObjectList2 names = new ObjectList2();
			names.AddRange(GetNames(prefix));
			return names;
		}

		/// <summary>The values, as an item.</summary>
		public BuilderState V() { return Item; }

		/// <summary>Takes the names and values of the item (in addition to its own).</summary>
		public void rH(BuilderState values) { Item.CopyFrom(values); }

		/// <summary>An item with a name and its flags (the authentication item of a request).</summary>
		public PropertyBag(string name, bool first, bool second) : this()
		{
			this["name"] = name;
			this.Item.PutValue("name", name);
		}

		/// <summary>The (first) value under the name, or null.</summary>
		public string m(string name) { return this.Item.GetValue(name); }

		public string Get(string name) { return this.Item.GetValue(name); }

		/// <summary>Sets the value under the name.</summary>
		public void AU(string name, string value) { this.Item.PutValue(name, value); }

		/// <summary>The values, as an item.</summary>
		public BuilderState GetProperties() { return this.Item; }

		/// <summary>Takes the names and values of the item (in addition to its own).</summary>
		public void CopyFrom(BuilderState values) { this.Item.CopyFrom(values); }

		/// <summary>The names that begin with the prefix ("" all), in the order first set.</summary>
		public EventQueue GetNames(string prefix)
		{
			EventQueue names = new EventQueue();
			foreach (string name in this.Item.GetNames()) if (name.StartsWith(prefix ?? "", StringComparison.OrdinalIgnoreCase)) names.Add(name);
			return names;
		}

		/// <summary>
		/// A copy of the item for the output; with stripPrefixes each name loses its namespace prefix
		/// ("sps:title" is "title"), the first value under a name winning.
		/// </summary>
		public static PropertyBag Normalize(PropertyBag item, bool stripPrefixes)
		{
			PropertyBag copy = new PropertyBag();
			foreach (string name in item.Item.GetNames())
			{
				string target = stripPrefixes && name.IndexOf(':') >= 0 ? name.Substring(name.IndexOf(':') + 1) : name;
				if (copy.Item.GetIndex(target) > 0) continue;
				foreach (string value in item.Item.GetValues(name)) copy.Item.AddValue(target, value);
			}
			return copy;
		}
	}

	/// <summary>
	/// The item an operation works on: a view of a PropertyBag's values (GetItem/O gives the bag);
	/// s/SetOutput mark it as an item the operation writes its results to.
	/// </summary>
	internal class ArgumentWrapper : BuilderState
	{
		private readonly PropertyBag bag;
		private bool resultRow;

		public ArgumentWrapper(PropertyBag bag) : base(bag.Item)
		{
			this.bag = bag;
		}

		/// <summary>
		/// The item of a result row (the other version's name for it is IRowBuilder): each column's
		/// value, where the row's options place it, under its name; read-only as asked.
		/// </summary>
		public ArgumentWrapper(PropertyBag row, bool readOnly) : this(row)
		{
			RowSourceOptions options = row.Options;
			if (options != null)
			{
				foreach (KeyValuePair<string, object> column in options.Index)
				{
					int index = Convert.ToInt32(column.Value, CultureInfo.InvariantCulture);
					object value = index < options.Values.Count ? options.Values[index] : null;
					PutValue(column.Key, value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture));
				}
			}
			SetReadOnly(readOnly);
		}

		public PropertyBag O() { return bag; }

		public PropertyBag GetItem() { return bag; }

		public void s(bool value) { resultRow = value; }

		public void SetOutput(bool value) { resultRow = value; }

		public bool IsOutput() { return resultRow; }

		public void SetBuffered(bool value) { SetReadOnly(value); }
	}

	/// <summary>A statement running on a connection, as the query statistics list it.</summary>
	internal sealed class RunningQuery
	{
		public string E;
		public string n;
		public string M;
		public bool bid;
		public DateTimeParser g;
		public int bie;
	}

	/// <summary>The statements running in the process (none are tracked by this build's statements), by connection and id.</summary>
	internal static class RunningQueryRegistry
	{
		private static readonly List<RunningQuery> running = new List<RunningQuery>();

		public static void Add(RunningQuery query) { lock (running) running.Add(query); }

		public static void Remove(RunningQuery query) { lock (running) running.Remove(query); }

		public static RunningQuery[] m(string connectionId, string id)
		{
			List<RunningQuery> found = new List<RunningQuery>();
			lock (running)
			{
				foreach (RunningQuery query in running)
				{
					if ((StringHelper.IsNullOrEmpty(connectionId) || query.n == connectionId) && (StringHelper.IsNullOrEmpty(id) || query.E == id)) found.Add(query);
				}
			}
			return found.ToArray();
		}
	}

	/// <summary>
	/// The replication jobs of a connection's cache and their state (sys_syncstatus). No cache
	/// database is part of this build, so there are none to step through.
	/// </summary>
	internal sealed class ReplicationStatus
	{
		private SqlReplicateStatement replicate;

		public static ReplicationStatus K(SharePointConnection2 connection, CacheConfig options) { return new ReplicationStatus(); }

		public void O(SqlReplicateStatement statement) { replicate = statement; }

		/// <summary>Moves to the next job; false when there is none.</summary>
		public bool W() { return false; }

		public string e() { return null; }
		public string m() { return null; }
		public string r() { return null; }
		public string j() { return null; }
		public string G() { return null; }
		public DateTimeParser s() { return null; }
		public DateTimeParser Y() { return null; }
		public int h() { return 0; }
		public string c() { return null; }
		public string N() { return null; }
	}

	/// <summary>LIKE matching of the metadata filters.</summary>
	internal static class PatternMatcher
	{
		/// <summary>Whether the text matches the regular expression (case ignored).</summary>
		public static bool G(string text, string pattern)
		{
			return text != null && Regex.IsMatch(text, pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
		}
	}

	internal static partial class StringHelper
	{
		/// <summary>A LIKE pattern (% any text, _ one character) as a regular expression of the whole text.</summary>
		public static string GA(string pattern)
		{
			StringBuilder regex = new StringBuilder("^");
			foreach (char c in pattern ?? "")
			{
				if (c == '%') regex.Append(".*");
				else if (c == '_') regex.Append('.');
				else regex.Append(Regex.Escape(c.ToString()));
			}
			return regex.Append('$').ToString();
		}

		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool e(string first, string second) { return EqualsIgnoreCase(first, second); }
	}

	/// <summary>A text built piece by piece.</summary>
	internal sealed class TextBuilder
	{
		public readonly StringBuilder Builder = new StringBuilder();

		public static implicit operator StringBuilder(TextBuilder text) { return text == null ? null : text.Builder; }

		public TextBuilder vQ(string value) { Builder.Append(value); return this; }

		public int X() { return Builder.Length; }

		public override string ToString() { return Builder.ToString(); }
	}

	/// <summary>The values a query's WHERE gives a column of a metadata table.</summary>
	internal static class ColumnInfoProvider
	{
		/// <summary>The columns of the table on the connection.</summary>
		public static ColumnInfo[] n(SharePointConnection2 connection, string catalog, string schema, string table) { return connection.GetColumns(catalog, schema, table); }

		/// <summary>The values a column is compared with by = or IN (joined by AND), or none.</summary>
		public static SqlExpression[] e(SqlExpression criteria, string column)
		{
			List<SqlExpression> values = new List<SqlExpression>();
			Collect(criteria, column, values, false);
			return values.ToArray();
		}

		/// <summary>The value a column is compared with by = (by any comparison when asked), or null.</summary>
		public static SqlExpression G(SqlExpression criteria, string column, bool anyOperator)
		{
			List<SqlExpression> values = new List<SqlExpression>();
			Collect(criteria, column, values, anyOperator);
			return values.Count == 0 ? null : values[0];
		}

		/// <summary>The parameter of that name, or null.</summary>
		public static QueryParameter u(QueryParameterCollection parameters, string name)
		{
			return parameters != null && name != null && parameters.ContainsKey(name) ? parameters.Get(name) : null;
		}

		private static void Collect(SqlExpression criteria, string column, List<SqlExpression> values, bool anyOperator)
		{
			SqlCondition condition = criteria as SqlCondition;
			if (condition != null)
			{
				if (condition.GetLogicOp() == SqlLogicalOperator.And)
				{
					Collect(condition.GetLeft(), column, values, anyOperator);
					Collect(condition.GetRight(), column, values, anyOperator);
				}
				return;
			}
			SqlCriteria compare = criteria as SqlCriteria;
			if (compare == null) return;
			SqlGeneralColumn left = compare.GetLeft() as SqlGeneralColumn;
			if (left == null || !StringHelper.EqualsIgnoreCase(left.GetColumnName(), column)) return;
			if (compare.GetOperator() == ComparisonType.IN && compare.GetRight() is SqlExpressionList)
			{
				values.AddRange(((SqlExpressionList)compare.GetRight()).GetExprList());
			}
			else if (compare.GetOperator() == ComparisonType.EQUAL || anyOperator)
			{
				values.Add(compare.GetRight());
			}
		}
	}

	/// <summary>The names of the data types of the metadata tables.</summary>
	internal static class TypeNameMapper
	{
		public static string P(int dataType)
		{
			switch (dataType)
			{
				case ColumnInfo.DATA_TYPE_BINARY: return "binary";
				case ColumnInfo.DATA_TYPE_TINYINT: return "tinyint";
				case ColumnInfo.DATA_TYPE_BOOLEAN: return "bool";
				case ColumnInfo.DATA_TYPE_DATE: return "date";
				case ColumnInfo.DATA_TYPE_TIMESTAMP: return "datetime";
				case ColumnInfo.DATA_TYPE_DECIMAL: return "decimal";
				case ColumnInfo.DATA_TYPE_DOUBLE: return "double";
				case ColumnInfo.DATA_TYPE_SMALLINT: return "smallint";
				case ColumnInfo.DATA_TYPE_INTEGER: return "int";
				case ColumnInfo.DATA_TYPE_BIGINT: return "long";
				case ColumnInfo.DATA_TYPE_FLOAT: return "float";
				case ColumnInfo.DATA_TYPE_TIME: return "time";
				case ColumnInfo.DATA_TYPE_OBJECT: return "object";
				default: return "varchar";
			}
		}

		/// <summary>The data type of a type name ("string", "boolean", "int", "datetime"...).</summary>
		public static int Code(string typeName)
		{
			switch ((typeName ?? "").ToLowerInvariant())
			{
				case "boolean": case "bool": case "bit": return ColumnInfo.DATA_TYPE_BOOLEAN;
				case "int": case "integer": case "int32": return ColumnInfo.DATA_TYPE_INTEGER;
				case "smallint": case "short": return ColumnInfo.DATA_TYPE_SMALLINT;
				case "tinyint": return ColumnInfo.DATA_TYPE_TINYINT;
				case "long": case "bigint": case "int64": return ColumnInfo.DATA_TYPE_BIGINT;
				case "double": return ColumnInfo.DATA_TYPE_DOUBLE;
				case "float": case "real": return ColumnInfo.DATA_TYPE_FLOAT;
				case "decimal": case "numeric": return ColumnInfo.DATA_TYPE_DECIMAL;
				case "date": return ColumnInfo.DATA_TYPE_DATE;
				case "datetime": case "timestamp": return ColumnInfo.DATA_TYPE_TIMESTAMP;
				case "time": return ColumnInfo.DATA_TYPE_TIME;
				case "binary": case "varbinary": return ColumnInfo.DATA_TYPE_BINARY;
				default: return ColumnInfo.DATA_TYPE_VARCHAR;
			}
		}
	}

	/// <summary>A pseudo column a PseudoColumns setting names: its table (or *) and column.</summary>
	internal sealed class PseudoColumnSetting
	{
		public readonly string Table;
		public readonly string Column;

		public PseudoColumnSetting(string table, string column)
		{
			Table = table;
			Column = column;
		}
	}

	internal static partial class ColumnInfoFactory
	{
		/// <summary>The data type of a type name.</summary>
		public static int a(string typeName) { return TypeNameMapper.Code(typeName); }

		/// <summary>
		/// A column of a metadata table: its place, size (a number in text), type name, key and
		/// read-only flags, and the extra info given as name=value pairs.
		/// </summary>
		public static ColumnInfo o(string catalog, string schema, string table, string column, string size, int ordinal, string typeName,
			bool isKey, bool isReadOnly, string extra, string description, string reference, string defaultValue, bool isHidden, object unused, bool isAutoIncrement)
		{
			return C(catalog, schema, table, column, size, ordinal, typeName, isKey, isReadOnly, extra, description, reference, defaultValue, isHidden, unused, isAutoIncrement, false, null, null);
		}

		/// <summary>The same, with the column's extra info entries given as a map.</summary>
		public static ColumnInfo C(string catalog, string schema, string table, string column, string size, int ordinal, string typeName,
			bool isKey, bool isReadOnly, string extra, string description, string reference, string defaultValue, bool isHidden, object unused, bool isAutoIncrement,
			bool isGenerated, object unused2, ColumnIndexMap extraInfo)
		{
			SharePointProvider.RequestParameters info = new SharePointProvider.RequestParameters();
			if (!StringHelper.IsNullOrEmpty(extra))
			{
				foreach (KeyValuePair<string, object> pair in ColumnProvider.O(extra)) info.Add(pair.Key, (string)pair.Value);
			}
			if (extraInfo != null)
			{
				foreach (KeyValuePair<string, object> pair in extraInfo) info.Add(pair.Key, pair.Value == null ? null : pair.Value.ToString());
			}
			int columnSize = StringHelper.ToInt(size, 0);
			return new ColumnInfo(ordinal, column, catalog, schema, table, column, TypeNameMapper.Code(typeName), columnSize, 0, 0, typeName,
				isGenerated, false, isHidden, !isKey, isReadOnly, isKey, isAutoIncrement, description ?? "", reference ?? "", info);
		}

		/// <summary>The pseudo columns a PseudoColumns setting ("Table=Column,*=Column") gives a table name pattern.</summary>
		public static ValueList<PseudoColumnSetting> Uk(string setting, string tablePattern)
		{
			ValueList<PseudoColumnSetting> columns = new ValueList<PseudoColumnSetting>();
			if (StringHelper.IsNullOrEmpty(setting)) return columns;
			foreach (string entry in StringHelper.Split(setting, true, ','))
			{
				int equals = entry.IndexOf('=');
				if (equals <= 0) continue;
				string table = entry.Substring(0, equals).Trim();
				string column = entry.Substring(equals + 1).Trim();
				if (table == "*" || tablePattern == null || StringHelper.EqualsIgnoreCase(table, tablePattern)) columns.Add(new PseudoColumnSetting(table, column));
			}
			return columns;
		}

		/// <summary>Whether the pseudo columns name that column (or all with *).</summary>
		public static bool Uo(ValueList<PseudoColumnSetting> columns, string column)
		{
			foreach (PseudoColumnSetting entry in columns)
			{
				if (entry.Column == "*" || StringHelper.EqualsIgnoreCase(entry.Column, column)) return true;
			}
			return false;
		}
	}
}
