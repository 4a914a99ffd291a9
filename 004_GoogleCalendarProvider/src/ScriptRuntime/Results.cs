// Stands in for the schema-script runtime that the part's source lacks: the result side of
// DataAccessBase (and of the CACHE statement): the result writer's settings as the runtime sets
// them, results that only carry columns and a count, a connection's named results, the visitors
// that give a statement's columns their descriptions, and SELECT * made into a column list.
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	/// <summary>The connection a result writer is made for.</summary>
	internal interface IProviderHost
	{
	}

	internal partial class ResultSetWriter
	{
		private SqlStatement statement;
		private NativeConnection2 host;
		private PagedResult source;
		private int executionMode;
		private bool fullColumnNamesForJoins;
		private bool tableAliasAsPrefix = true;
		private bool joinQuery;
		private readonly SimpleList<INextPageWatcher> watchers = new SimpleList<INextPageWatcher>();
		private readonly SimpleList<HttpHeaderSet> statusRows = new SimpleList<HttpHeaderSet>();

		public ResultSetWriter(SqlStatement statement, IProviderHost host, SqlExecutor executor) : this(null, statement, host, executor) { }

		/// <summary>A writer set up step by step (SetRows ... Initialize).</summary>
		public ResultSetWriter(SimpleList<HttpHeaderSet> rows, SqlStatement statement, IProviderHost host, SqlExecutor executor)
		{
			this.rows = rows ?? new SimpleList<HttpHeaderSet>();
			this.statement = statement;
			this.host = host as NativeConnection2;
			this.rowLimit = this.host == null ? -1 : this.host.RowLimit;
			this.rowsAffected = -1;
			this.metadata = new ColumnInfo[0];
		}

		public void SetRows(SimpleList<HttpHeaderSet> rows) { this.rows = rows ?? new SimpleList<HttpHeaderSet>(); }
		public void SetSource(PagedResult source) { this.source = source; }
		public PagedResult GetSource() { return source; }
		public void SetAffectedRows(int count) { rowsAffected = count; }
		public void SetExecutionMode(int mode) { executionMode = mode; }
		public void SetFullColumnNamesForJoins(bool value) { fullColumnNamesForJoins = value; }
		public void SetTableAliasAsPrefix(bool value) { tableAliasAsPrefix = value; }
		public void SetJoinQuery(bool value) { joinQuery = value; }

		/// <summary>A row of page status (the next page token) after the rows.</summary>
		public void AddStatusRow(HttpHeaderSet row) { statusRows.Add(row); }
		public SimpleList<HttpHeaderSet> GetStatusRows() { return statusRows; }

		/// <summary>
		/// Works out the result's columns from its statement: the descriptions its columns carry,
		/// else the connection's columns of the statement's table (all of them for *); a column
		/// with no description is text.
		/// </summary>
		public void Initialize()
		{
			SqlQueryStatement select = statement as SqlQueryStatement;
			if (select == null && statement != null && statement.GetColumns() != null)
			{
				List<ColumnInfo> named = new List<ColumnInfo>();
				foreach (SqlColumn c in statement.GetColumns()) named.Add(c.GetMetadata() != null ? c.GetMetadata().GetInfo() : new ColumnInfo(c.GetColumnName(), ColumnInfo.DATA_TYPE_VARCHAR, 2000));
				metadata = named.ToArray();
				return;
			}
			if (select == null) return;
			// Columns described by a resolver (or made with their description) keep it; otherwise
			// the connection's columns of the table are the result's.
			bool described = false;
			if (select.GetColumns() != null)
				foreach (SqlColumn c in select.GetColumns())
					if (!(c is SqlWildcardColumn) && c.GetMetadata() != null) described = true;
			if (!described && host != null && select.GetTableName() != null) metadata = ChooseColumns(select, host, null);
			else if (select.GetColumns() != null)
			{
				List<ColumnInfo> named = new List<ColumnInfo>();
				foreach (SqlColumn c in select.GetColumns()) named.Add(c.GetMetadata() != null ? c.GetMetadata().GetInfo() : new ColumnInfo(c.GetColumnName(), ColumnInfo.DATA_TYPE_VARCHAR, 2000));
				metadata = named.ToArray();
			}
		}

		// The name CacheExecutor sets the count by (a long).
		public void M(long count) { SetAffectedRows((int)count); }
	}

	/// <summary>A result with no rows to read: the columns of its rows (if any) and a count of rows affected.</summary>
	internal sealed class EmptyResultSet : IResultSet, RowCountResultSet
	{
		private readonly ColumnInfo[] metadata;
		private readonly int rowsAffected;

		public EmptyResultSet(int rowsAffected) : this(null, rowsAffected) { }

		public EmptyResultSet(SimpleList<HttpHeaderSet> rows, int rowsAffected)
		{
			List<ColumnInfo> columns = new List<ColumnInfo>();
			if (rows != null)
				foreach (HttpHeaderSet row in rows)
					foreach (string name in row.getNames())
						if (!columns.Exists(c => ConnectionStringUtil.EqualsIgnoreCase(c.GetColumnName(), name))) columns.Add(new ColumnInfo(name, ColumnInfo.DATA_TYPE_VARCHAR, 2000));
			metadata = columns.ToArray();
			this.rowsAffected = rowsAffected;
		}

		public bool Next() { return false; }
		public bool Previous() { return false; }
		public bool Absolute(int row) { return false; }
		public void Close() { }
		public ColumnInfo[] GetMetadata() { return metadata; }
		public int GetColumnCount() { return metadata.Length; }
		public int GetRowsAffected() { return rowsAffected; }
		public object GetValue(int colIndex) { throw new InvalidOperationException("The result has no rows."); }
		public object GetValue(int colIndex, int dataType) { return GetValue(colIndex); }
		public long XP() { return 0; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }
	}

	/// <summary>The results a connection keeps by name (such as LastResultInfo).</summary>
	internal sealed class StackedResults
	{
		private readonly KeyedRows<string, IResultSet> results = new KeyedRows<string, IResultSet>(StringComparer.OrdinalIgnoreCase);

		public void Put(string name, IResultSet result) { results[name] = result; }

		public IResultSet GetResult(string name)
		{
			IResultSet result = results.getValue(name);
			if (result == null) throw new KeywordException("ExecutionException", MessageFormatter.Format("There is no result named [{0}].", name));
			return result;
		}
	}

	/// <summary>The columns of the tables a statement reads (Prepare), for the column resolver.</summary>
	internal sealed class MetadataQuery
	{
		private readonly NativeConnection2 connection;
		private KeyedRows<string, ColumnInfoCollection> columns;

		public MetadataQuery(NativeConnection2 connection) { this.connection = connection; }

		public void Prepare(SqlParser command, KeyedRows<string, ColumnInfoCollection> known)
		{
			columns = known ?? (command.GetStatement() == null ? new KeyedRows<string, ColumnInfoCollection>() : connection.GetColumnMap(command.GetStatement()));
		}

		public ColumnInfoCollection GetColumns(string table)
		{
			return columns == null || table == null ? null : columns.Get(table.ToLower());
		}
	}

	/// <summary>
	/// Gives each column of a statement its description: from the column map (table name in lower
	/// case), else from the table's columns the metadata query read.
	/// </summary>
	internal class ColumnResolver : ISqlQueryVisitor
	{
		private readonly NativeConnection2 connection;
		private readonly MetadataQuery metadata;
		private readonly string catalog;
		private readonly string schema;
		private readonly string table;
		private readonly KeyedRows<string, ColumnInfoCollection> map;

		public ColumnResolver(NativeConnection2 connection, MetadataQuery metadata, string catalog, string schema, string table, KeyedRows<string, ColumnInfoCollection> map)
		{
			this.connection = connection;
			this.metadata = metadata;
			this.catalog = catalog;
			this.schema = schema;
			this.table = table;
			this.map = map;
		}

		protected virtual ColumnInfoCollection TableColumns()
		{
			ColumnInfoCollection columns = map == null || table == null ? null : map.Get(table.ToLower());
			return columns ?? (metadata == null ? null : metadata.GetColumns(table));
		}

		public void Visit(SqlStatement statement)
		{
			if (statement.GetColumns() == null) return;
			foreach (SqlColumn column in statement.GetColumns()) Visit(column);
		}

		public void Visit(SqlTable table) { }

		public void Visit(SqlColumn column)
		{
			ColumnInfoCollection columns = TableColumns();
			ColumnInfo info = columns == null ? null : columns.ContainsName(column.GetColumnName());
			if (info != null) column.SetMetadata(new SqlColumnMeta(info));
		}

		public void Visit(SqlConditionNode condition) { }

		/// <summary>SELECT of the columns from the table.</summary>
		public static SqlParser BuildSelect(ColumnInfoCollection columns, string table, bool quoted)
		{
			return BuildSelectFor(columns, table, quoted, null);
		}

		/// <summary>SELECT of the columns from the table (all of them, *, with none), keeping the statement's WHERE.</summary>
		public static SqlParser BuildSelectFor(ColumnInfoCollection columns, string table, bool quoted, SqlStatement statement)
		{
			TextBuffer sb = new TextBuffer();
			if (columns != null)
				foreach (ColumnInfo c in columns.ToArray())
				{
					if (sb.Length() > 0) sb.Append(", ");
					sb.Append("[").Append(c.GetColumnName()).Append("]");
				}
			string text = "SELECT " + (sb.Length() > 0 ? sb.ToString() : "*") + " FROM [" + table + "]";
			SqlParser parser = SqlParser.Parse(text);
			if (statement != null && statement.GetCriteria() != null && parser.GetSelect() != null) parser.GetSelect().SetCriteria(statement.GetCriteria());
			return parser;
		}
	}

	/// <summary>The columns a script described (its schema rows) as the result's columns.</summary>
	internal sealed class SchemaColumnResolver : ColumnResolver
	{
		private readonly ColumnInfoCollection columns;

		public SchemaColumnResolver(NativeConnection2 connection, string table, SimpleList<HttpHeaderSet> rows, SimpleList<HttpHeaderSet> schema)
			: base(connection, null, null, null, table, null)
		{
			List<ColumnInfo> list = new List<ColumnInfo>();
			foreach (HttpHeaderSet row in schema)
			{
				if (row.getValue("ColumnName") == null) row.setValue("ColumnName", row.getValue("name"));
				if (row.getValue("DataTypeName") == null) row.setValue("DataTypeName", row.getValue("xs:type") ?? "string");
				list.Add(ColumnFilter.FromRow(row, table, list.Count));
			}
			columns = new ColumnInfoCollection(list.ToArray());
		}

		public ColumnInfoCollection GetColumns() { return columns; }

		protected override ColumnInfoCollection TableColumns() { return columns; }
	}

	/// <summary>SELECT * made into the list of the table's columns.</summary>
	internal static class AsteriskExpander
	{
		public static SqlParser Expand(SqlParser command, KeyedRows<string, ColumnInfoCollection> map, SqlExecutor executor)
		{
			string table = command.GetStatement().GetTableName();
			ColumnInfoCollection columns = map == null || table == null ? null : map.Get(table.ToLower());
			if (columns == null) return command;
			return ColumnResolver.BuildSelectFor(columns, table, false, command.GetStatement());
		}
	}
}
