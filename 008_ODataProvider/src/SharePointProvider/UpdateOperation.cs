/*
 * Turns parsed SQL statements into provider work. For UPDATE, preparation checks the SET columns
 * and, when the statement has no SELECT source and the AllowNonKeyColumnInWhereClause option is
 * off, builds a SELECT of the table's key columns into keySelect. Execution reads those keys and
 * updates rows either one at a time with parameterized WHERE clauses or in one batch through a
 * "#TEMP" table in the connection context, so PrepareReadOnly must run before ExecuteReadOnly.
 * Delete and upsert reuse that preparation but never build a key select, so they fall back to
 * criteria validation. The other commands run reads: straight through the data access layer, over
 * rows held in the transaction context, through a cache with a live fallback, or against the
 * metadata store.
 */
using System;
using System.Globalization;
using EvdeFen.Sql;

namespace SharePointProvider
{
	/// <summary>
	/// Runs an UPDATE either through the base read-only path or, when preparation produced a key
	/// select, as a keyed update. DeleteOperation and UpsertOperation derive from it and disable
	/// the keyed path.
	/// </summary>
	internal class UpdateOperation : ReadOnlyQueryCommand
	{
		/// <summary>
		/// Set by ValidateUpdate and reset to null after each keyed execution, so the keyed path
		/// runs at most once per preparation.
		/// </summary>
		private SqlParser keySelect;

		override protected internal IResultSet ExecuteReadOnly()
		{
			IResultSet result;
			// A null keySelect means preparation found no usable keys, the criteria already name
			// exactly the key columns, or validation was skipped.
			if (keySelect != null)
				result = ExecuteKeyedUpdate();
			else
				result = base.ExecuteReadOnly();

			return result;
		}

		override protected internal void PrepareReadOnly()
		{
			n();

			// When the statement is rewritten, the command's table is refreshed from I() so later
			// steps such as CreateKeySelect and the SQL builders see the rewritten table.
			if (RewriteReadOnlyStatement())
				((Command)this).b = I();

			// SET columns are processed before ValidateUpdate, which may build a key select that
			// reads the same statement.
			ProcessUpdateColumns(base.P, this.i.GetUpdate(), u);
			ValidateUpdate();
		}

		override protected internal bool HasInsertSelect()
		{
			return this.i != null && this.i.GetUpdate() != null && this.i.GetUpdate().GetSelect() != null;
		}
	
		/// <summary>
		/// Builds the batch statement used by BulkUpdate: the SET column list followed by each key
		/// column in brackets, then a sub-select of the same list from the table name suffixed with
		/// "#TEMP", which is the name BulkUpdate fills.
		/// </summary>
		virtual protected internal string BuildMergeSql(SqlCollection<SqlColumn> columns, ColumnInfo[] metadata)
		{
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			string columnList = builder.BuildColumns(columns);
			SqlTextBuilder2 text = new SqlTextBuilder2(columnList);

			// Key columns are appended so the sub-select carries the values that identify each
			// row.
			foreach (ColumnInfo info in metadata)
				text.fV(", [").fV(info.GetColumnName()).fV("]");

			columnList = text.ToString();
			text.n(0);

			string table = builder.BuildTable(((Command)this).b);
			text.fV("UPDATE ").fV(table).fV(" (").fV(columnList).fV(") (SELECT ").fV(columnList).fV(" FROM ").fV(((Command)this).b.GetFullName()).fV("#TEMP").fV(")");

			string sql = text.ToString();
			return sql;
		}

		/// <summary>
		/// Criteria are cleared, so the SQL ends without a WHERE clause; UpdateRowByRow appends its
		/// own key condition for each row.
		/// </summary>
		virtual protected internal string BuildUpdateSql(SqlCollection<SqlColumn> columns)
		{
			SqlUpdateStatement update = GetQuery().GetUpdate();
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetUpdateStatement(update);
			builder.SetUpdateColumns(columns);
			builder.SetCriteria(null);

			string sql = builder.Build();
			return sql;
		}

		/// <summary>
		/// Collects every filter entry that passes both od and e as a key column and turns them
		/// into a key select. It returns null when the table name is rejected by CamlHelpers.kn,
		/// when no column qualifies, or when BuildKeySelect finds the criteria already name exactly
		/// those keys.
		/// </summary>
		virtual protected internal SqlParser CreateKeySelect()
		{
			string tableName = ((Command)this).b.GetName();
			if (CamlHelpers.kn(tableName))
				return null;
			
			ColumnFilter filter = u.Get(tableName.ToLower());
			SqlCollection<SqlColumn> keys = new SqlCollection<SqlColumn>();
			
			for (int index = 0; index < filter.k(); index++)
			{
				if (!filter.od(index))
					continue;

				string name = filter.W(index);

				if (!filter.e(name))
					continue;
				
				keys.Add(new SqlGeneralColumn(name, name));
			}
		
			SqlParser parser;
			// With zero keys null is returned here rather than calling BuildKeySelect, which would
			// throw on an empty list.
			if (keys.Size() == 0)
				parser = null;
			else
				parser = BuildKeySelect(keys);
			return parser;
		}

		/// <summary>
		/// Statements that take rows from a SELECT are not checked here. Otherwise the option
		/// AllowNonKeyColumnInWhereClause, which defaults to false, turns the checks off when set.
		/// </summary>
		protected internal void ValidateUpdate()
		{
			if (!HasInsertSelect() && !AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.AllowNonKeyColumnInWhereClause, false))
			{
				this.keySelect = CreateKeySelect();
				// Without a key select the statement must be run as written, so the table is
				// modified and its criteria are checked instead.
				if (this.keySelect == null)
				{
					if (new TableModifier(u, I(), true).Modify(this.i))
						this.G(this.i);
					ValidateCriteria(this.i.GetStatement(), u);
				}
			}
		}

		/// <summary>
		/// The statement is rebuilt into SQL text and parsed again before it runs, so the data
		/// access layer receives text produced by SqlBuilder rather than the caller's original
		/// text.
		/// </summary>
		private IResultSet ExecuteStatement(SqlParser parser, ItemList<QueryParameter> parameters)
		{
			SqlStatement statement = parser.GetStatement();
			parser = SqlParser.Parse(SqlBuilder.CreateBuilder().Build(statement));
			
			IDataAccess dataAccess = base.P.GetDataAccess();
			SQLQuery query = new SQLQuery(parser, GetCommandType());
			IResultSet result = dataAccess.ExecuteQuery(query, parameters, GetBehavior());
			
			return result;
		}

		/// <summary>
		/// Accepts an UPDATE or DELETE only when it has a WHERE clause and the table's filter
		/// yields at least one key column, all of which pass filter.e. Select-based statements and
		/// statements of any other kind return without a check.
		/// </summary>
		private static void ValidateCriteria(SqlStatement statement, TypedHashtable<string, ColumnFilter> columnMap)
		{
			if (statement == null || columnMap == null)
				return;

			bool isUpdateSelect = statement is SqlUpdateStatement && ((SqlUpdateStatement) statement).GetSelect() != null;
			bool isDeleteSelect = statement is SqlDeleteStatement && ((SqlDeleteStatement) statement).GetSelect() != null;
			
			if (isUpdateSelect || isDeleteSelect)
				return;

			if (!(statement is SqlUpdateStatement) && !(statement is SqlDeleteStatement))
				return;

			ColumnFilter filter = columnMap.Get(statement.GetTableName().ToLower());
	
			if (statement.GetCriteria() != null)
			{
				int keyCount = 0;
				bool allKeysUsable = true;
				
				for (int index = 0; index < filter.k(); index++)
				{
					if (!filter.od(index))
						continue;

					keyCount++;
					
					string name = filter.W(index);
					
					if (filter.e(name))
						continue;

					allKeysUsable = false;
					break;
				}

				// Error 405 is thrown both when the filter has no key column and when any key
				// fails e. For example, with keys ID and Ver where Ver fails e, the loop stops at
				// Ver and the error is raised.
				if (keyCount == 0 || !allKeysUsable)
					throw ErrorFactory.X(405);
			}
			else
			{
				// A statement with no WHERE clause is always rejected.
				throw ErrorFactory.X(405);
			}
		}

		/// <summary>
		/// Passes each SET column of a plain UPDATE, with the table's filter, to Command.X.
		/// Select-based updates and tables missing from the map are skipped.
		/// </summary>
		private static void ProcessUpdateColumns(SharePointConnection2 connection, SqlUpdateStatement update, TypedHashtable<string, ColumnFilter> columnMap)
		{
			if (update == null || columnMap == null)
				return;

			bool noSelect = update.GetSelect() == null;
			if (!noSelect)
				return;

			ColumnFilter filter = columnMap.Get(update.GetTableName().ToLower());
			if (filter != null)
				foreach (SqlColumn column in update.GetColumns())
					Command.X(connection, column, filter);
		}

		/// <summary>
		/// Builds SELECT keys FROM [table] WHERE criteria, reusing the statement's own criteria so
		/// the same rows are matched.
		/// </summary>
		private SqlParser BuildKeySelect(SqlCollection<SqlColumn> keys)
		{
			if (keys.Size() == 0)
				throw new Exception("There is no PK to use by update, delete or upsert operation");

			SqlBuilder builder = SqlBuilder.CreateBuilder();
			SqlConditionNode criteria = GetQuery().GetStatement().GetCriteria();
			string where = null;

			if (criteria != null)
			{
				// When the criteria name exactly the key columns, null is returned and no key
				// select is used.
				if (CoversAllKeys(criteria, keys))
					return null;

				where = builder.BuildCriteria(criteria);
			}

			SqlTextBuilder2 text = new SqlTextBuilder2();
			
			text.fV("SELECT ").fV(builder.BuildColumns(keys)).fV(" FROM ").fV(((Command)this).b.GetFullName('[', ']'));

			if (where != null)
				text.fV(" WHERE ").fV(where);

			SqlParser parser = SqlParser.Parse(text.ToString());
			return parser;
		}

		/// <summary>
		/// True only when the criteria reference every key and no other column, compared without
		/// case. For example, keys {ID} with criteria ID=1 AND Title='x' give two distinct names
		/// against one key, so the result is false. A column repeated in the criteria counts once.
		/// </summary>
		private bool CoversAllKeys(SqlConditionNode criteria, SqlCollection<SqlColumn> keys)
		{
			ItemList<SqlColumn> criteriaColumns = ho.F(criteria);
			TypedHashtable<string, SqlColumn> byName = new TypedHashtable<string, SqlColumn>();

			using (ItemEnumerator<SqlColumn> columnEnum = criteriaColumns.a())
			{
				while (columnEnum.MoveNext())
				{
					SqlColumn column = columnEnum.Current;
					string name = column.GetColumnName();
					byName.Put(name.ToLower(), column);
				}
			}

			foreach (SqlColumn key in keys)
			{
				if (!byName.ContainsKey(key.GetColumnName().ToLower()))
					return false;
			}

			bool result = keys.Size() == byName.GetCount();
			return result;
		}

		/// <summary>
		/// Picks the table columns for the temp table: every key column, plus each non-key column
		/// that SplitHelper.D matches against a SET column name. The table's column order is kept.
		/// </summary>
		private ColumnInfo[] SelectTargetColumns(SqlCollection<SqlColumn> columns, ColumnInfo[] tableColumns)
		{
			ItemList<ColumnInfo> selected = new ItemList<ColumnInfo>();

			foreach (ColumnInfo info in tableColumns)
			{
				if (info.GetIsKey())
				{
					selected.Add(info);
					continue;
				}

				if (columns == null)
					continue;

				foreach (SqlColumn column in columns)
				{
					string name = column.GetColumnName();
					if (SplitHelper.D(name, info.GetColumnName()))
					{
						selected.Add(info);
						break;
					}
				}
			}

			return selected.n(typeof(ColumnInfo));
		}

		/// <summary>
		/// Adds one entry per SET column to the row, using the evaluated value's original value
		/// through the formatter. A null value, or a formatter result of null, is stored as the
		/// text "NULL".
		/// </summary>
		private IDataNode2 AddColumnValues(SqlCollection<SqlColumn> columns, IDataNode2 row)
		{
			if (columns != null)
			{
				ValueFormatter formatter = base.P.GetValueFormatter();
				foreach (SqlColumn column in columns)
				{
					SqlValue value = column.EvaluateValue();
					string text = value == null ? "NULL" : formatter.s(value.GetOriginalValue());
					string name = CamlHelpers.kZ(column.GetColumnName());
					row.AddEntry(name, text == null ? "NULL" : text);
				}
			}

			IDataNode2 result = row;
			return result;
		}

		/// <summary>
		/// Removes SET columns that match a key column, so key values are never written by the
		/// update. Returns null when the input is null or no column remains, and callers pass that
		/// null on.
		/// </summary>
		private SqlCollection<SqlColumn> ExcludeColumns(SqlCollection<SqlColumn> columns, ColumnInfo[] excluded)
		{
			if (columns == null) return null;

			SqlCollection<SqlColumn> remaining = new SqlCollection<SqlColumn>();
			foreach (SqlColumn column in columns)
			{
				string name = column.GetColumnName();
				bool found = false;
				
				foreach (ColumnInfo info in excluded)
				{
					found = SplitHelper.D(name, info.GetColumnName());
					if (found)
						break;
				}

				if (found)
					continue;

				remaining.Add(column);
			}

			SqlCollection<SqlColumn> result = remaining.Size() == 0 ? null : remaining;
			return result;
		}

		/// <summary>
		/// Reads the key rows, then updates them in bulk or row by row depending on the
		/// IsBulkModeSupport option.
		/// </summary>
		private IResultSet ExecuteKeyedUpdate()
		{
			IResultSet keys = null;
			IResultSet result;

			try
			{
				keys = ExecuteStatement(this.keySelect, base.N);
				if (AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.IsBulkModeSupport))
					result = BulkUpdate(keys);
				else
					result = UpdateRowByRow(keys);
				
				return result;
			}
			finally
			{
				// The key result set is closed and keySelect cleared even when the update throws,
				// so a later execution without new preparation takes the base path.
				if (keys != null)
					keys.Close();
				
				this.keySelect = null;
			}
		}

		/// <summary>
		/// Fills a "#TEMP" table in the connection context, with one row per key row holding the
		/// shared SET values plus that row's key values, then runs the statement from BuildMergeSql
		/// with no parameters.
		/// </summary>
		private IResultSet BulkUpdate(IResultSet keys)
		{
			ResultCache cache = base.P.GetConnectionContext();
			
			try
			{
				ColumnInfo[] metadata = keys.GetMetadata();

				SqlCollection<SqlColumn> setColumns = ExcludeColumns(GetQuery().GetStatement().GetColumns(), metadata);
				ColumnInfo[] tempColumns = SelectTargetColumns(setColumns, base.P.GetColumns(((Command)this).b.GetCatalog(), ((Command)this).b.GetSchema(), ((Command)this).b.GetName()));
				string tempTable = ((Command)this).b.GetName() + "#TEMP";
				// The temp table is passed with its columns before any row is added through
				// cache.t, and cache.G in the finally block runs whether or not the statement
				// succeeds.
				cache.F(tempTable, tempColumns);
				ValueFormatter formatter = base.P.GetValueFormatter();

				// SET values are the same for every key, so they are formatted once into a
				// template, and each row starts from a copy made by DataRowFactory.R.
				IDataNode2 template = AddColumnValues(setColumns, DataRowFactory.C());
				while (keys.Next())
				{
					IDataNode2 row = DataRowFactory.R(template);
					for (int index = 0; index < keys.GetColumnCount(); index++)
					{
						object value = keys.GetValue(index);
						string text = formatter.s(value);
						string name = CamlHelpers.kZ(metadata[index].GetColumnName());
						row.AddEntry(name, text);
					}

					cache.t(tempTable, row);
				}

				string sql = BuildMergeSql(setColumns, metadata);
				IResultSet result = ExecuteStatement(SqlParser.Parse(sql), null);
				return result;
			}
			finally
			{
				cache.G();
			}
		}

		/// <summary>
		/// Runs one UPDATE per key row and returns an EmptyResultSet carrying the summed rows
		/// affected. Each row's WHERE clause matches every key column of that row.
		/// </summary>
		private IResultSet UpdateRowByRow(IResultSet keys)
		{
			ColumnInfo[] metadata = keys.GetMetadata();
			SqlCollection<SqlColumn> setColumns = ExcludeColumns(GetQuery().GetStatement().GetColumns(), metadata);
			string updateSql = BuildUpdateSql(setColumns);
			int affected = 0;
			ItemList<QueryParameter> parameters = base.N;
			
			while (keys.Next())
			{
				SqlTextBuilder2 text = new SqlTextBuilder2(updateSql).fV(" WHERE ");
				// Each row gets a fresh list holding the statement's own parameters, so parameters
				// added for earlier rows do not carry over.
				ItemList<QueryParameter> rowParameters = new ItemList<QueryParameter>();

				// Key parameters are numbered after parameters.e(). If that gives 2 and the key
				// row is (5, null) for ID and Ver, ID is compared with @3 through a parameter
				// named "3", and Ver gets IS NULL with no parameter.
				int next = parameters.e() + 1;
				using (ItemEnumerator<QueryParameter> parameterEnum = parameters.a())
				{
					while (parameterEnum.MoveNext())
						rowParameters.Add(parameterEnum.Current);
				}
				
				for (int index = 0; index < keys.GetColumnCount(); index++)
				{
					object value = keys.GetValue(index);
					if (index > 0)
						text.fV(" AND");
					
					text.fV("[").fV(metadata[index].GetColumnName()).fV("]");
					
					// A null key is tested with IS NULL because an equality test with NULL does
					// not match in SQL.
					if (value == null)
					{
						text.fV(" IS NULL");
						continue;
					}
					else
					{
						string number = next++ + "";
						QueryParameter parameter = new QueryParameter(number, metadata[index].GetDataType(), value);
						rowParameters.Add(parameter);
						text.fV("=").fV("@" + number);
					}
				}
			
				string sql = text.ToString();
				IResultSet result = ExecuteStatement(SqlParser.Parse(sql), rowParameters);
				affected = affected + result.GetRowsAffected();
			}
			
			IResultSet total = new EmptyResultSet(affected);
			return total;
		}
	}

	/// <summary>
	/// Delete path: preparation skips SET column processing, and because CreateKeySelect returns
	/// null the keyed path is never taken, so the statement runs through the base read-only path
	/// after ValidateUpdate's checks.
	/// </summary>
	internal sealed class DeleteOperation : UpdateOperation
	{
		override protected internal void PrepareReadOnly()
		{
			n();

			if (RewriteReadOnlyStatement())
				((Command)this).b = I();

			ValidateUpdate();
		}

		override protected internal bool HasInsertSelect()
		{
			return base.i != null && base.i.GetDelete() != null && base.i.GetDelete().GetSelect() != null;
		}

		override protected internal SqlParser CreateKeySelect()
		{
			return null;
		}

		override protected internal string BuildMergeSql(SqlCollection<SqlColumn> columns, ColumnInfo[] metadata)
		{
			return null;
		}

		override protected internal string BuildUpdateSql(SqlCollection<SqlColumn> columns)
		{
			return null;
		}
	}

	/// <summary>
	/// Upsert path, set up like DeleteOperation: with no key select, ValidateUpdate modifies the
	/// table and validates the criteria unless the upsert takes its rows from a SELECT or the
	/// option is on.
	/// </summary>
	internal sealed class UpsertOperation : UpdateOperation
	{
		override protected internal void PrepareReadOnly()
		{
			n();

			if (RewriteReadOnlyStatement())
				((Command)this).b = I();

			ValidateUpdate();
		}

		override protected internal bool HasInsertSelect()
		{
			return i != null && i.GetUpsert() != null && i.GetUpsert().GetSelect() != null;
		}

		override protected internal SqlParser CreateKeySelect()
		{
			return null;
		}

		override protected internal string BuildMergeSql(SqlCollection<SqlColumn> columns, ColumnInfo[] metadata)
		{
			return null;
		}

		override protected internal string BuildUpdateSql(SqlCollection<SqlColumn> columns)
		{
			return null;
		}
	}

	/// <summary>
	/// Sends the parsed statement to the data access layer with the command's parameters and
	/// behavior, without rewriting it.
	/// </summary>
	internal sealed class PassThroughOperation : QueryCommand
	{
		override protected internal IResultSet CreateResultSet()
		{
			IDataAccess dataAccess = P.GetDataAccess();
			SQLQuery query = new SQLQuery(base.i, GetCommandType());
			int behavior = GetBehavior();
			IResultSet result = dataAccess.ExecuteQuery(query, base.N, behavior);
			return result;
		}

	}

	/// <summary>
	/// Reads rows held in the transaction context. Process rewrites the query and visits its SELECT
	/// with a ColumnMetadataVisitor before any execution.
	/// </summary>
	internal sealed class SelectOperation : Command
	{
		private QueryRewriter2 rewriter;

		override protected internal void Process()
		{
			base.Process();

			rewriter = new QueryRewriter2(P);
			rewriter.D(i, null);

			SqlQueryStatement select = i.GetSelect();
			ColumnMetadataVisitor visitor = new ColumnMetadataVisitor(P, rewriter, null, null, null, null);
			select.Accept(visitor);
		}

		override protected internal IResultSet ExecuteQuery()
		{
			TableCache cache = P.GetTransactionContext();
			// With no transaction context an empty result set is returned instead of querying the
			// source.
			if (cache == null)
				return new EmptyResultSet2();

			ItemList<IDataNode2> rows = cache.n();
			IResultSet result = new PagedResultSet2(rows, i.GetStatement(), P, this);
			return result;
		}
	}

	/// <summary>
	/// Serves a SELECT from rows cached in the transaction context. When a FromLast select asks for
	/// a column the cached rows lack, it re-queries the table by the first cached row's key values.
	/// </summary>
	internal sealed class ResultCacheOperation : QueryCommand
	{
		override protected internal void PrepareStatement()
		{
			base.PrepareStatement();

			this.LoadColumnMap();

			ColumnFilter filter = null;
			string tableName = b == null ? null : b.GetName();
			if (u != null && tableName != null)
			{
				string key = tableName.ToLower();
				if (u.ContainsKey(key))
					filter = u.Get(key);
			}
			
			SqlQueryStatement select = i.GetSelect();
			if (select != null && select.GetFromLast())
			{
				ItemList<IDataNode2> rows = GetCachedRows();
				if (rows != null && rows.e() > 0)
				{
					// Only the first cached row is used, both to detect missing columns and to
					// supply the key values for the lookup.
					IDataNode2 first = rows.cf(0);
					if (filter != null)
					{
						foreach (SqlColumn column in i.GetSelect().GetColumns())
						{
							if (first.FindText(column.GetColumnName()) == null)
							{
								requery = true;
								break;
							}
						}

						if (requery)
						{
							SqlParser lookup = BuildKeyLookup(tableName, filter, first);
							SqlBuilder builder = SqlBuilder.CreateBuilder();
							// FromLast is turned off and the key lookup's criteria replace the
							// statement's, so the rebuilt query set through G reads from the
							// table.
							select.SetFromLast(false);
							builder.SetStatement(select);
							builder.SetCriteria(lookup.GetSelect().GetCriteria());
							G(SqlParser.Parse(builder.Build()));
						}
					}
					else
					{
						// This error is raised only when rows are cached but the table has no
						// column filter.
						string message = ExceptionFactory.O("The table '{0}' was not found in the metadata database.", new object[] { tableName });
						throw new ProviderException("", message);
					}
				}
			}
		}

		/// <summary>
		/// requery is set only in PrepareStatement, so it must run first. Without a transaction
		/// context the cached path pages an empty list.
		/// </summary>
		override protected internal IResultSet OpenResultSet()
		{
			IResultSet result;
			
			if (requery)
				result = base.OpenResultSet();
			else
			{
				TableCache cache = P.GetTransactionContext();
				
				ItemList<IDataNode2> rows;
				if (cache != null)
					rows = GetCachedRows();
				else
					rows = new ItemList<IDataNode2>();

				SqlParser parser = ParseStatement();
				result = new PagedResultSet2(rows, parser.GetStatement(), P, this);
			}

			return result;
		}
		
		/// <summary>
		/// Returns null when there is no transaction context. Otherwise it returns the rows stored
		/// for the table via cache.k, or cache.n() when there is no table or CamlHelpers.kn rejects
		/// the name.
		/// </summary>
		private ItemList<IDataNode2> GetCachedRows()
		{
			string tableName = b == null ? null : b.GetName();
			TableCache cache = P.GetTransactionContext();
			
			ItemList<IDataNode2> rows;
			if (cache != null)
			{
				if (b != null && !CamlHelpers.kn(tableName))
					rows = cache.k(tableName);
				else
					rows = cache.n();
			}
			else
			{
				rows = null;
			}

			return rows;
		}

		/// <summary>
		/// Builds SELECT * FROM [table] WHERE with each key column compared to the row's text for
		/// it. For example, keys ID=7 and Code missing give [ID] = 7 AND [Code] IS NULL when ID
		/// maps to an integer type.
		/// </summary>
		private static SqlParser BuildKeyLookup(string tableName, ColumnFilter filter, IDataNode2 row)
		{
			SqlTextBuilder2 text = new SqlTextBuilder2();
			text.fV("SELECT * FROM [").fV(tableName).fV("] WHERE ");
			bool first = true;

			for (int index = 0; index < filter.k(); index++)
			{
				if (!filter.od(index))
					continue;

				if (!first)
					text.fV(" AND ");
				
				string name = filter.W(index);
				System.Type type = TypeMapper.I(filter.q(index));
				string value = FormatKeyValue(row.FindText(name), type);
				text.fV("[").fV(name).fV(value == null ? "] IS NULL" : "] = ");

				if (value != null)
					text.fV(value);

				first = false;
			}

			SqlParser parser = SqlParser.Parse(text.ToString());
			return parser;
		}

		/// <summary>
		/// Integer key text is written bare and anything else as a quoted SQL literal with
		/// apostrophes doubled. With int type, "42" gives 42 and "4.5" gives '4.5'; O'Neil gives
		/// 'O''Neil'.
		/// </summary>
		private static string FormatKeyValue(string value, System.Type type)
		{
			// A null value returns null, and the caller writes IS NULL for it.
			if (value == null)
				return null;

			long number;
			if ((type == typeof(int) || type == typeof(long)) && long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out number))
				return value;

			return "'" + value.Replace("'", "''") + "'";
		}

		private bool requery = false;
	}

	internal sealed class QueryOperation : Command
	{
		/// <summary>
		/// QueryOperation, SystemTablesQuery and SysTableMetadataQuery all build a SQLQuery from
		/// the parsed statement and F and run it through the data access layer with N and l.
		/// </summary>
		override protected internal IResultSet ExecuteQuery3()
		{
			SQLQuery query = new SQLQuery(i, F);
			IResultSet result = P.GetDataAccess().ExecuteQuery(query, N, this.l);
			return result;
		}
	}

	internal sealed class SystemTablesQuery : Command
	{
		override protected internal IResultSet ExecuteQuery4()
		{
			SQLQuery query = new SQLQuery(i, F);
			IResultSet result = P.GetDataAccess().ExecuteQuery(query, N, this.l);
			return result;
		}
	}

	internal sealed class SysTableMetadataQuery : Command
	{
		override protected internal IResultSet ExecuteQuery2()
		{
			SQLQuery query = new SQLQuery(i, F);
			IResultSet result = P.GetDataAccess().ExecuteQuery(query, N, this.l);
			return result;
		}
	}

	/// <summary>
	/// Reads through the cache when cacheEnabled and CanUseCache both allow it. Any exception from
	/// ReadFromCache is logged and answered by a live query instead.
	/// </summary>
	internal sealed class CachedQuery : QueryCommand
	{
		override protected internal IResultSet OpenResultSet()
		{
			IResultSet result;

			if (cacheEnabled && this.CanUseCache())
			{
				try
				{
					result = ReadFromCache();
				}
				catch(Exception ex)
				{
					P.WriteLog(MessageFormatter.L("Cache failed: {0}", new object[]{CamlHelpers.Yk(ex)}), 1);
					result = CreateResultSet();
				}
			}
			else
			{
				result = CreateResultSet();
			}

			return result;
		}

		/// <summary>
		/// The result set is returned unchanged, so nothing is stored.
		/// </summary>
		override protected internal IResultSet CacheResult(IResultSet resultSet)
		{
			IResultSet result = resultSet;
			return result;
		}
	}

	internal sealed class TableSelectOperation : Command
	{
		/// <summary>
		/// The map holds at most one entry, the current table's columns from the metadata store
		/// under its lower-case name.
		/// </summary>
		override protected internal TypedHashtable<string, ColumnFilter> LoadColumnMap()
		{
			TypedHashtable<string, ColumnFilter> columnMap = new TypedHashtable<string, ColumnFilter>();
			if (b != null)
			{
				MetadataProvider store = P.GetMetadataCache().GetMetadataStore();
				string tableName = b.GetName();
				columnMap.Put(tableName.ToLower(), new ColumnFilter(store.GetColumns(null, null, b.GetName())));
			}

			TypedHashtable<string, ColumnFilter> result = columnMap;
			return result;
		}

		/// <summary>
		/// Rebuilds the statement for the normalized table name with the "Sqlite" builder and
		/// parses it again. For a SELECT on a name that passes CamlHelpers.kn, the statement is
		/// then rewritten by QueryRewriter.T. Statements without a table name are left unchanged.
		/// </summary>
		override protected internal void Process()
		{
			string tableName = i.GetStatement().GetTableName();
			if (tableName != null)
			{
				tableName = ColumnBuilder.I(tableName);
				if (CamlHelpers.mm("LastResultInfo", tableName))
				{
					// For LastResultInfo, cache.s() is called when cache.F reports the name as
					// absent.
					ResultCache cache = P.GetConnectionContext();
					bool exists = cache.F("LastResultInfo");
					if (!exists)
						cache.s();
				}

				b = new SqlTable(tableName);
				SqlBuilder builder = SqlBuilder.CreateBuilder("Sqlite");
				builder.SetStatement(this.i.GetStatement());
				builder.SetTable(b);
				this.i = SqlParser.Parse(builder.Build());
				if (i.GetSelect() != null && b != null && !CamlHelpers.kn(b.GetName()))
				{
					SqlParser rewritten = QueryRewriter.T(this.i, this);
					if (!rewritten.Equals(i))
						i = rewritten;
				}

				n();
			}
		}

		/// <summary>
		/// Runs against the metadata store rather than the data access layer used by the other
		/// commands.
		/// </summary>
		override protected internal IResultSet ExecuteQuery()
		{
			CacheManager2 cacheManager = P.GetMetadataCache();
			MetadataProvider store = cacheManager.GetMetadataStore();
			IResultSet result = store.ExecuteQuery(new SQLQuery(i, F), N, l);
			return result;
		}
	}
}
