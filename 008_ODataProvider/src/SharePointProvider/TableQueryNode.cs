/*
 * Join stage that fetches one table's rows from a data access object and copies them into join
 * rows. A nested join or a SELECT-type table query runs as a parameterized statement through the
 * factory. Other tables get a SELECT built from the columns the query uses, with the table's
 * filter and parameters added. A table the query does not reference gets an empty result that
 * carries only its column metadata. Rewind must be called before ReadRow returns anything.
 */
using System;
using EvdeFen.Sql;

namespace SharePointProvider
{
	internal class TableQueryNode : JoinRowBuilder<IDataConnection, IResultSet>
	{
		private IDataAccess dataAccess;

		private JoinFactory joinFactory;

		/// <summary>
		/// Set by Rewind and cleared when reading ends, so no rows come back until the next rewind.
		/// </summary>
		private bool canRead = false;

		internal TableQueryNode(IDataConnection connection, IDataAccess access, JoinFactory factory, bool option, int level, int start, int count, int offset, SqlTable table, int position, JoinType joinType) : base(connection, option, level, start, count, offset, table, position, joinType)
		{
			dataAccess = access;
			joinFactory = factory;
		}

		protected override ColumnInfo[] ReadMetadata(IResultSet resultSet, IQueryProvider provider)
		{
			ColumnInfo[] columns = resultSet.GetMetadata();
			return columns;
		}

		protected override void CloseResult(IResultSet resultSet)
		{
			bool isNull = resultSet == null;
			if (!isNull)
			{
				resultSet.Close();
			}
		}

		protected override IResultSet CreateResultSet(IDataConnection connection, QueryContext context, SqlTable table, bool useOption)
		{
			int options = useOption ? 16 : 0;
			SqlQueryStatement statement = null;
			// A nested join is rebuilt as SELECT * over its table text and parsed, so it runs as a
			// statement of its own.
			SqlTable nested = table.GetNestedJoin();
			bool noNested = nested == null;
			if (!noNested)
			{
				SqlBuilder builder = SqlBuilder.CreateBuilder();
				SqlTextBuilder2 sql = new SqlTextBuilder2("SELECT * FROM ");
				sql.Append(builder.BuildTable(nested));
				SqlParser parser = SqlParser.Parse(sql.ToString());
				statement = parser.GetSelect();
			}
			else
			{
				statement = table.GetQuery();
			}
			// Only SELECT or UNION statements go through ExecuteParameterized. A null statement or
			// any other kind falls back to a table query.
			return (statement != null && (statement is SqlSelectStatement || statement is SqlSelectUnionStatement)) ? ExecuteParameterized(statement, options, context.GetProvider().GetPlan()) : ExecuteTableQuery(table, context, options);
		}

		private IResultSet ExecuteTableQuery(SqlTable table, QueryContext context, int options)
		{
			IQueryProvider provider = context.GetProvider();
			IResultSet result;
			// A table the query does not reference is not queried. Its result is empty but keeps
			// the table's column list.
			if (!context.IsTableReferenced(table))
			{
				ColumnInfo[] columns = dataAccess.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
				result = this.CreateEmptyResult(table, columns);
			}
			else
			{
				ItemList<IColumnNode> columnNodes = provider.FindItems(table.GetAlias());
				SqlTextBuilder2 sql = new SqlTextBuilder2();
				sql.Append("SELECT ");
				// If no columns are used, or any column is aliased '*', every column is selected.
				bool selectAll = (columnNodes.Size() == 0);
				bool hasPseudo = false;
				ItemEnumerator<IColumnNode> current = columnNodes.Iterate();
				try
				{
					while (current.MoveNext())
					{
						IColumnNode column = current.Current;
						selectAll = selectAll || StringUtil.EqualsIgnoreCase(column.GetColumnAlias(), "*");
						hasPseudo = hasPseudo || column.IsPseudoColumn();
					}
				}
				finally
				{
					if (current != null)
					{
						((IDisposable)current).Dispose();
					}
				}
				bool needsSeparator = false;
				if (selectAll)
				{
					sql.Append("[*]");
					needsSeparator = true;
				}
				// When not selecting all, the used columns are listed. With [*], pseudo columns
				// are still added, so a '*' plus one pseudo column gives 'SELECT [*], ' followed
				// by that column's SQL text.
				if (!selectAll || hasPseudo)
				{
					current = columnNodes.Iterate();
					try
					{
						while (current.MoveNext())
						{
							IColumnNode column = current.Current;
							if (!selectAll || column.IsPseudoColumn())
							{
								if (needsSeparator)
								{
									sql.Append(", ");
								}
								sql.Append(column.GetSqlText());
								needsSeparator = true;
							}
						}
					}
					finally
					{
						if (current != null)
						{
							((IDisposable)current).Dispose();
						}
					}
				}
				// The table name is bracketed, and AS [alias] is added when an alias exists. The
				// filter clause text follows after a space.
				sql.Append(" FROM ").Append(table.GetFullName('[', ']'));
				if (!StringUtil.IsNullOrEmpty(table.GetAlias()))
				{
					sql.Append(" AS [").Append(table.GetAlias()).Append("]");
				}
				string filter = context.GetFilterClause(table);
				sql.Append(" ").Append(filter);
				ItemList<QueryParameter> parameters = context.GetParameters(table);
				result = dataAccess.ExecuteQuery(new SQLQuery(SqlParser.Parse(sql.ToString()), 1), parameters, options);
			}
			return result;
		}

		private IResultSet CreateEmptyResult(SqlTable table, ColumnInfo[] columns)
		{
			IResultSet result = new TableQueryNode.EmptyResultSet(table, columns);
			return result;
		}

		/// <summary>
		/// Parameters are rebuilt from the statement's own parameter list, keeping each name, type
		/// and value. The statement then runs through the factory's RunQuery with the given
		/// grouper.
		/// </summary>
		protected IResultSet ExecuteParameterized(SqlQueryStatement statement, int options, StatementGrouper grouper)
		{
			ItemList<QueryParameter> parameters = new ItemList<QueryParameter>();
			using (SqlCollectionEnum<SqlValueExpression> enumerator = statement.GetParameterList().GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SqlValueExpression current = enumerator.Current;
					QueryParameter pair = new QueryParameter(current.GetParameterName(), current.GetParameterDataType(), current.GetParameterValue());
					parameters.Add(pair);
				}
			}
			IResultSet result = joinFactory.RunQuery(statement, parameters, options, grouper);
			return result;
		}

		protected override void Rewind(IResultSet resultSet)
		{
			// Moves to the reader's start index and allows reading again.
			resultSet.Absolute(ResultSetReader.RowStartIndex);
			canRead = true;
		}

		protected override Row ReadRow(IResultSet resultSet, Row row)
		{
			// A null result set, no prior rewind or the end of the data all return null and stop
			// further reads.
			bool flag = resultSet == null || !canRead || !resultSet.Next();
			Row result;
			if (flag)
			{
				canRead = false;
				result = null;
			}
			else
			{
				int columnCount = resultSet.GetColumnCount();
				for (int index = 0; index < columnCount; index++)
				{
					// Every column of the current record is appended in order. The row passed in
					// is filled and returned.
					row.AddValue(new RowValue(resultSet.GetValue(index)));
				}
				result = row;
			}
			return result;
		}

		protected override void RegisterPageWatcher(IResultSet resultSet, INextPageWatcher watcher)
		{
			resultSet.AddNextPageWatcher(watcher);
		}

		/// <summary>
		/// Result with no rows: navigation always fails and values are null, but the metadata and
		/// column count come from the supplied columns.
		/// </summary>
		private sealed class EmptyResultSet : IResultSet
		{
			private ColumnInfo[] columns;

			public EmptyResultSet(SqlTable table, ColumnInfo[] columns)
			{
				this.columns = columns;
			}

			public bool Previous()
			{
				return false;
			}

			public bool Next()
			{
				return false;
			}

			public bool Absolute(int row)
			{
				return false;
			}

			public void Close()
			{
			}

			public ColumnInfo[] GetMetadata()
			{
				return columns;
			}

			public object GetValue(int column)
			{
				return null;
			}

			public object GetValue(int column, int row)
			{
				return null;
			}

			public int GetColumnCount()
			{
				return columns.Length;
			}

			public int GetRowsAffected()
			{
				return 0;
			}

			public void AddNextPageWatcher(INextPageWatcher watcher)
			{
			}
		}
	}
}
