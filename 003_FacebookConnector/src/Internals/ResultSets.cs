using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using EvdeFen.Sql;

namespace FacebookConnector
{
	/// <summary>The base of the results a data access layer gives: no rows, a count.</summary>
	internal class ExecutionResult : IResultSet
	{
		protected int affected;

		public virtual bool Previous() { return false; }
		public virtual bool Next() { return false; }
		public virtual bool Absolute(int row) { return false; }
		public virtual void Close() { }
		public virtual EvdeFen.Sql.ColumnInfo[] GetMetadata() { return new EvdeFen.Sql.ColumnInfo[0]; }
		public virtual object GetValue(int colIndex) { throw new IndexOutOfRangeException(); }
		public virtual object GetValue(int colIndex, int dataType) { throw new IndexOutOfRangeException(); }
		public virtual int GetColumnCount() { return GetMetadata().Length; }
		public virtual int GetRowsAffected() { return affected; }
		public virtual void AddNextPageWatcher(INextPageWatcher watcher) { }
	}

	/// <summary>The count of rows a statement changed (and the rows it returned, if any).</summary>
	internal sealed class RowsAffectedResult : ExecutionResult
	{
		public readonly ResultList<IParameterBag> Rows;

		public RowsAffectedResult(int affected) : this(null, affected)
		{
		}

		public RowsAffectedResult(ResultList<IParameterBag> rows, int affected)
		{
			Rows = rows;
			this.affected = affected;
		}
	}

	/// <summary>A statement with nothing to report.</summary>
	internal sealed class EmptyResult : ExecutionResult
	{
	}

	/// <summary>
	/// The rows of a query as a result set: the columns are those of the select statement (their
	/// metadata set by MetadataVisitor); each value is the row's value under the column's name,
	/// converted to the column's type.
	/// </summary>
	internal sealed class PagedResultSet : ExecutionResult
	{
		private readonly SqlStatement select;
		private ResultList<IParameterBag> rows;
		private ResultSource source;
		private EvdeFen.Sql.ColumnInfo[] columns = new EvdeFen.Sql.ColumnInfo[0];
		private int index = -1;
		private int flags;
		private bool fullColumnNames;
		private bool aliasAsPrefix;
		private bool join;
		private readonly List<INextPageWatcher> watchers = new List<INextPageWatcher>();

		public PagedResultSet(SqlStatement select, IConnectionContext connection, AdoStatement statement) : this((ResultList<IParameterBag>)null, select, connection, statement)
		{
		}

		/// <summary>The rows of a metadata table, under the columns the select names (all of the table's for *).</summary>
		public PagedResultSet(ItemList<ResultRow> rows, SqlStatement select, IConnectionContext connection, AdoStatement statement) : this(new ResultList<IParameterBag>(), select, connection, statement)
		{
			this.rows.AddRange(rows);
			H();
			if (select != null && select.GetColumns() != null && select.GetColumns().Size() == 1 && select.GetColumns().Get(0) is SqlWildcardColumn)
			{
				columns = ((IDataConnection)connection).GetColumns(null, null, select.GetTableName());
			}
		}

		public PagedResultSet(ResultList<IParameterBag> rows, SqlStatement select, IConnectionContext connection, AdoStatement statement)
		{
			this.select = select;
			this.rows = rows;
			affected = -1;
		}

		public void r(ResultList<IParameterBag> value) { rows = value; }
		public void A(ResultSource value) { source = value; }
		public ResultSource O() { return source; }
		public void j(int value) { affected = value; }
		public void H(int value) { flags = value; }
		public void u(bool value) { fullColumnNames = value; }
		public void G(bool value) { aliasAsPrefix = value; }
		public void x(bool value) { join = value; }

		/// <summary>Adds a row at the end.</summary>
		public void N(IParameterBag row)
		{
			if (rows == null)
			{
				rows = new ResultList<IParameterBag>();
			}
			rows.Add(row);
		}

		/// <summary>Takes the columns from the select statement.</summary>
		public void H()
		{
			List<EvdeFen.Sql.ColumnInfo> list = new List<EvdeFen.Sql.ColumnInfo>();
			if (select != null && select.GetColumns() != null)
			{
				foreach (SqlColumn column in select.GetColumns())
				{
					SqlColumnMeta meta = column.GetMetadata();
					EvdeFen.Sql.ColumnInfo info = meta == null ? null : meta.GetInfo();
					if (info == null)
					{
						info = new EvdeFen.Sql.ColumnInfo(column.GetColumnName(), EvdeFen.Sql.ColumnInfo.DATA_TYPE_VARCHAR, 2000);
					}
					if (column.HasAlias())
					{
						info = Aliased(info, column.GetAlias());
					}
					list.Add(info);
				}
			}
			columns = list.ToArray();
		}

		private static EvdeFen.Sql.ColumnInfo Aliased(EvdeFen.Sql.ColumnInfo info, string alias)
		{
			return EvdeFen.Sql.ColumnInfo.CreateFrom(info, info.GetOrdinal(), info.GetCatalogName(), info.GetSchemaName(), info.GetTableName(), info.GetTableAlias(), info.GetColumnName(), alias, info.GetDataType(), info.GetBinaryDataType(), info.GetColumnSize(), info.GetPrecision(), info.GetScale(), info.GetIsDbGenerated(), info.GetIsOwnedByDB(), info.GetIsHidden(), info.GetIsNullable(), info.GetIsReadonly(), info.GetIsKey(), info.GetIsAutoIncrement(), info.GetDescription(), info.GetReference());
		}

		private int Count { get { return rows == null ? 0 : rows.H(); } }

		public override bool Previous() { if (index < 0) return false; index--; return index >= 0; }

		public override bool Next()
		{
			if (index < Count)
			{
				index++;
			}
			if (index >= Count)
			{
				foreach (INextPageWatcher watcher in watchers)
				{
					watcher.OnPageEnd(null);
				}
			}
			return index < Count;
		}

		public override bool Absolute(int row) { index = row - 1; return index >= 0 && index < Count; }
		public override void Close() { index = Count; }
		public override EvdeFen.Sql.ColumnInfo[] GetMetadata() { return columns; }
		public override int GetColumnCount() { return columns.Length; }
		public override void AddNextPageWatcher(INextPageWatcher watcher) { watchers.Add(watcher); }

		public override object GetValue(int colIndex)
		{
			return GetValue(colIndex, columns[colIndex].GetDataType());
		}

		public override object GetValue(int colIndex, int dataType)
		{
			IParameterBag row = rows.RK(index);
			string text = row.GetValue(columns[colIndex].GetColumnName());
			if (text == null && columns[colIndex].GetColumnAlias() != null)
			{
				text = row.GetValue(columns[colIndex].GetColumnAlias());
			}
			if (text == null)
			{
				return null;
			}
			try
			{
				switch (dataType)
				{
					case EvdeFen.Sql.ColumnInfo.DATA_TYPE_BOOLEAN: return Strings.xj(text, false);
					case EvdeFen.Sql.ColumnInfo.DATA_TYPE_SMALLINT: return short.Parse(text, CultureInfo.InvariantCulture);
					case EvdeFen.Sql.ColumnInfo.DATA_TYPE_INTEGER: return int.Parse(text, CultureInfo.InvariantCulture);
					case EvdeFen.Sql.ColumnInfo.DATA_TYPE_BIGINT: return long.Parse(text, CultureInfo.InvariantCulture);
					case EvdeFen.Sql.ColumnInfo.DATA_TYPE_FLOAT: return float.Parse(text, CultureInfo.InvariantCulture);
					case EvdeFen.Sql.ColumnInfo.DATA_TYPE_DOUBLE: return double.Parse(text, CultureInfo.InvariantCulture);
					case EvdeFen.Sql.ColumnInfo.DATA_TYPE_DECIMAL: return decimal.Parse(text, CultureInfo.InvariantCulture);
					case EvdeFen.Sql.ColumnInfo.DATA_TYPE_DATE:
					case EvdeFen.Sql.ColumnInfo.DATA_TYPE_TIMESTAMP: return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
					default: return text;
				}
			}
			catch (FormatException)
			{
				return text;
			}
		}
	}

	/// <summary>
	/// Sets each column of a select statement to the table's column of that name (from the
	/// connection's column map); a column the table lacks is a text column.
	/// </summary>
	internal sealed class MetadataVisitor : ISqlQueryVisitor
	{
		private readonly ConnectionSession connection;
		private readonly FormulaBuilder builder;
		private readonly string table;
		private readonly SqlParserCache<string, ColumnMetadata> columnMap;

		/// <summary>The visitor over a column map the caller keeps by table name.</summary>
		public MetadataVisitor(ConnectionSession connection, FormulaBuilder builder, string catalog, string schema, string table, CountingMap<string, ColumnMetadata> columnMap) : this(connection, builder, catalog, schema, table, new SqlParserCache<string, ColumnMetadata>())
		{
			foreach (KeyValuePair<string, ColumnMetadata> entry in columnMap)
			{
				this.columnMap.Set(entry.Key, entry.Value);
			}
		}

		public MetadataVisitor(ConnectionSession connection, FormulaBuilder builder, string catalog, string schema, string table, SqlParserCache<string, ColumnMetadata> columnMap)
		{
			this.connection = connection;
			this.builder = builder;
			this.table = table;
			this.columnMap = columnMap;
		}

		public void Visit(SqlStatement statement) { }
		public void Visit(SqlTable table) { }
		public void Visit(SqlConditionNode condition) { }

		public void Visit(SqlColumn column)
		{
			string tableName = column.GetTableName();
			ColumnMetadata columns = columnMap == null ? null : columnMap.H((tableName ?? table ?? "").ToLowerInvariant());
			if (columns == null && columnMap != null && table != null)
			{
				columns = columnMap.H(table.ToLowerInvariant());
			}
			int i = columns == null ? -1 : columns.C(column.GetColumnName());
			EvdeFen.Sql.ColumnInfo info = i >= 0 ? columns.Info(i) : new EvdeFen.Sql.ColumnInfo(column.GetColumnName(), EvdeFen.Sql.ColumnInfo.DATA_TYPE_VARCHAR, 2000);
			SqlColumnMeta meta = new SqlColumnMeta(info);
			if (column is SqlFormulaColumn && builder != null)
			{
				meta.Formula = builder.Formula((SqlFormulaColumn)column);
			}
			column.SetMetadata(meta);
		}

		/// <summary>SELECT of the given columns from the table (l).</summary>
		public static SqlParser l(ColumnMetadata columns, string table, bool all)
		{
			return X(columns, table, all, null);
		}

		/// <summary>SELECT of the given columns from the table (X).</summary>
		public static SqlParser X(ColumnMetadata columns, string table, bool all, SqlStatement statement)
		{
			StringBuilder sql = new StringBuilder("SELECT ");
			int n = columns == null ? 0 : columns.x();
			for (int i = 0; i < n; i++)
			{
				if (i > 0) sql.Append(", ");
				sql.Append('[').Append(columns.u(i).Replace("]", "]]")).Append(']');
			}
			if (n == 0) sql.Append('*');
			sql.Append(" FROM [").Append(table.Replace("]", "]]")).Append(']');
			return SqlParser.Parse(sql.ToString());
		}
	}

	/// <summary>The columns a response declares (its fields), as a column map (b).</summary>
	internal sealed class SchemaSqlVisitor : ISqlQueryVisitor
	{
		private readonly string table;
		private readonly ColumnMetadata columns;

		public SchemaSqlVisitor(ConnectionSession connection, string table, ResultList<IParameterBag> rows, ResultList<IParameterBag> fields)
		{
			this.table = table;
			List<EvdeFen.Sql.ColumnInfo> list = new List<EvdeFen.Sql.ColumnInfo>();
			if (fields != null)
			{
				foreach (IParameterBag field in fields)
				{
					string name = field.GetValue("ColumnName") ?? field.GetValue("Name");
					if (!Strings.IsNullOrEmpty(name))
					{
						list.Add(new EvdeFen.Sql.ColumnInfo(name, EvdeFen.Sql.ColumnInfo.DATA_TYPE_VARCHAR, 2000));
					}
				}
			}
			columns = new ColumnMetadata(list.ToArray());
		}

		public ColumnMetadata b() { return columns; }

		public void Visit(SqlStatement statement) { }
		public void Visit(SqlTable table) { }
		public void Visit(SqlConditionNode condition) { }

		public void Visit(SqlColumn column)
		{
			int i = columns.C(column.GetColumnName());
			column.SetMetadata(new SqlColumnMeta(i >= 0 ? columns.Info(i) : new EvdeFen.Sql.ColumnInfo(column.GetColumnName(), EvdeFen.Sql.ColumnInfo.DATA_TYPE_VARCHAR, 2000)));
		}
	}

	/// <summary>SELECT * written out as the table's columns (F).</summary>
	internal static class SqlSelectBuilder
	{
		public static SqlParser F(SqlParser parser, SqlParserCache<string, ColumnMetadata> columnMap, object options)
		{
			SqlQueryStatement select = parser.GetSelect();
			SqlTable table = select.GetTable();
			ColumnMetadata columns = columnMap == null ? null : columnMap.H(table.GetName().ToLowerInvariant());
			if (columns == null || columns.x() == 0 || select.IsJoinQuery())
			{
				return parser;
			}
			string text = parser.GetOriginal();
			int star = text.IndexOf('*');
			StringBuilder list = new StringBuilder();
			for (int i = 0; i < columns.x(); i++)
			{
				if (i > 0) list.Append(", ");
				list.Append('[').Append(columns.u(i).Replace("]", "]]")).Append(']');
			}
			return SqlParser.Parse(text.Substring(0, star) + list + text.Substring(star + 1));
		}
	}
}
