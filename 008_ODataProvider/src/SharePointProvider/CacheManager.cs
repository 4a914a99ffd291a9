/*
 * Keeps a relational cache database in step with a query's columns and writes rows into it. It
 * also records table, column, constraint and procedure metadata in the asys_ tables. A change set
 * runs from BeginCaching to EndChangeSet. BeginCaching opens the connection and can reconcile the
 * table schema. The row methods need the table name that BeginCaching stores and EndChangeSet
 * clears, and EndChangeSet calls C() or n() on the connection and then releases it. Connection use
 * is counted in _openCount, so each OpenConnection is paired with a ReleaseConnection, usually in
 * a finally block. Every statement goes through a few execute helpers that log it with its
 * arguments and then bind those arguments in list order.
 */
using System;
using System.Data;
using System.Data.Common;

using EvdeFen.Sql;

namespace SharePointProvider {

	internal class CacheManager {

		/// <summary>
		/// Optional sink for diagnostics; LogMessage does nothing while this is null, so all
		/// logging here can be switched off by leaving it unset.
		/// </summary>
		public IConnectionHost Logger;

		public BatchTableWriter Dialect;

		/// <summary>
		/// True from the end of BeginCaching until EndChangeSet; it blocks a second BeginCaching
		/// and decides whether EndChangeSet calls C() or n().
		/// </summary>
		private Boolean _isCaching;

		/// <summary>
		/// Built by OpenConnection from the provider's connection name and P(), and reused in the
		/// open, release and close log messages.
		/// </summary>
		private String _connectionLabel;

		private ConnectionWrapper _connection;

		/// <summary>
		/// Copy of BeginCaching's alwaysCommit; when true, EndChangeSet takes the C() branch even
		/// if the caller passes shouldCommit false.
		/// </summary>
		private Boolean _commitOnEnd;

		/// <summary>
		/// Set per change set and cleared by EndChangeSet; LogToListener and the row methods skip
		/// their notifications while it is null.
		/// </summary>
		private IResultSink _listener;

		private CommandFactory _commandFactory;

		private SqlStatement _statement;

		/// <summary>
		/// Holds the active change set's table name. EnsureChangeSet checks it, ClearTable deletes
		/// from it, and EndChangeSet nulls it first, so any later row write fails.
		/// </summary>
		private String _tableName = null;

		/// <summary>
		/// Counts nested OpenConnection calls. OpenConnection resets it to 0 before the first
		/// increment after M() reports true, and ReleaseConnection calls kP() only when it drops to
		/// 0 or below.
		/// </summary>
		private Int32 _openCount = 0;

		/// <summary>
		/// When true, ReleaseConnection neither decrements the count nor calls kP(), so the
		/// connection stays as it is; CloseConnection does not check it.
		/// </summary>
		private Boolean _keepOpen = false;

		public Boolean ReleaseOnClose = true;

		/// <summary>
		/// Replaced by ApplyOptions. It supplies the identifier-case flags, primary-key enforcement
		/// in CreateTable and the batch size in AdvanceBatch.
		/// </summary>
		private CacheOptions _options = new CacheOptions();

		/// <summary>
		/// Counts row writes since the last C() issued by AdvanceBatch; it is compared with the
		/// options' transaction size.
		/// </summary>
		private Int32 _batchCount = 0;

		/// <summary>
		/// When true, BeginCaching, EndChangeSet and AdvanceBatch make no v(), C() or n() calls,
		/// leaving those calls to the caller.
		/// </summary>
		public Boolean UseExternalTransaction = false;

		/// <summary>
		/// Static, so the lock in the ALTER and DROP helpers serialises schema changes across all
		/// CacheManager instances in the process, not just within one.
		/// </summary>
		private static object SyncRoot = new object();

		#region "Constructors"

		public CacheManager(String driver, String connstring) : this(driver, connstring, ProviderKind.Default, new CacheOptions()) { }

		/// <summary>
		/// Both strings are validated before anything is built, so a missing setting fails with a
		/// CacheException naming the property to set. ApplyOptions must run after _connection
		/// exists because it calls _connection.kA().
		/// </summary>
		public CacheManager(String driver, String connstring, ProviderKind kind, CacheOptions options) { 

			if ((driver == null) || (driver.Length == 0)) { 
				throw ErrorFactory2.S("CacheException", "No driver for the cache database was configured. Set this with the CacheDriver property."); 
			} 

			if ((connstring == null) || (connstring.Length == 0)) { 
				throw ErrorFactory2.S("CacheException", "The connection string to the cache was not configured. Set this with the CacheConnection property."); 
			} 

			this._connection = new ConnectionWrapper(driver, connstring, kind, options); 

			ApplyOptions(options); 

			this._commandFactory = new CommandFactory(this); 
		}

		#endregion

		#region "Methods"

		/// <summary>
		/// Starts a change set with schema reconciliation always on, since skipEnsureSchema is
		/// passed as false.
		/// </summary>
		public void Cache(String tablename, SqlStatement query, ColumnInfo[] meta, Boolean overrideview, Boolean alwaysCommit, IResultSink listener) { 
			BeginCaching(tablename, query, meta, overrideview, alwaysCommit, listener, false); 
		}

		/// <summary>
		/// Opens the connection and leaves it counted open, because only EndChangeSet releases it.
		/// The schema is reconciled before _isCaching is set. A fresh CommandFactory is created
		/// here, so row commands built for a previous change set are not reused.
		/// </summary>
		public void BeginCaching(String tablename, SqlStatement query, ColumnInfo[] meta, Boolean overrideview, Boolean alwaysCommit, IResultSink listener, Boolean skipEnsureSchema) { 

			if (_isCaching) { 
				throw ErrorFactory2.S("CacheException", "Cannot cache until the previous caching operation has completed."); 
			} 

			_statement = query; 

			_tableName = tablename; 

			this._listener = listener; 

			OpenConnection(); 

			// Callers that know the table already matches can skip the schema query and the ALTER
			// statements by passing true.
			if (skipEnsureSchema == false) { 
				EnsureSchema(tablename, _statement, meta, overrideview); 
			} 

			if (UseExternalTransaction == false) { 
				_connection.v(false); 
			} 

			_isCaching = true; 

			_commandFactory = new CommandFactory(this); 

			_commitOnEnd = alwaysCommit; 
		}

		public SqlStatement GetStatement() { return _statement; }

		/// <summary>
		/// Flag 1 gates the upper-case identifier setting and flag 2 the lower-case one, so an
		/// option that was never set leaves the provider's rebuild options untouched. The
		/// range-error setting is applied whatever the flags are.
		/// </summary>
		internal void ApplyOptions(CacheOptions moptions) { 

			_options = moptions; 

			if (_options.HasFlag(1) == true) { 
				_connection.kA().GetRebuildOptions().SetStoresUpperCaseIdentifiers(_options.GetStoresUpperCaseIdentifiers()); 
			} 

			if (_options.HasFlag(2) == true) { 
				_connection.kA().GetRebuildOptions().SetStoresLowercaseIdentifiers(_options.GetStoresLowerCaseIdentifiers()); 
			} 

			_connection.kA().SetThrowOnRangeError(_options.GetReplaceInvalidDatesWithNull()); 
		} 

		internal CacheOptions GetOptions() { return _options; } 

		public String GetChangeSetName() { return _tableName; }

		/// <summary>
		/// Table name is cleared first so that EnsureChangeSet rejects rows at once. The finally
		/// block resets every per-change-set field and releases the connection taken in
		/// BeginCaching, even when C() or n() throws.
		/// </summary>
		public void EndChangeSet(Boolean shouldCommit) { 

			try { 
				_tableName = null; 

				if ((_isCaching == true) && (UseExternalTransaction == false)) { 

					if ((shouldCommit == true) || (_commitOnEnd == true)) { 
						_connection.C(); 
					} else { 
						_connection.n(); 
					} 
				} 
			} finally { 

				// G() on the factory is wrapped so a failure there cannot skip the state reset and
				// the ReleaseConnection below it.
				if (_commandFactory != null) { 

					try { 
						_commandFactory.G(); 
					} catch (Exception) { 
					} 
				} 

				_isCaching = false; 
				_statement = null; 
				_listener = null; 

				ReleaseConnection(); 
			} 
		}

		/// <summary>
		/// Trace with M() false after the first open: BeginCaching brings the count to 1,
		/// TableExists raises it to 2 and releases back to 1, and EndChangeSet's release reaches 0
		/// and calls kP(). Nested helpers therefore never take the connection away from an outer
		/// caller.
		/// </summary>
		public virtual void OpenConnection() { 

			if (_connection.M() == true) { 
				_connection.T(); 
				_connectionLabel = _connection.kA().GetConnectionName() + "[" + StringUtil.MZ(_connection.P()) + "]"; 
				LogMessage(StringUtil.mf("Opening connection: {0}.", new String[] { _connectionLabel }), 4); 
				// Reset here so a count left over from an earlier connection cannot delay or bring
				// forward the next kP().
				_openCount = 0; 
			} 

			_openCount++; 
		} 

		/// <summary>
		/// Decrements only while M() is false and _keepOpen is off. The &lt;= test also covers a
		/// count pushed below zero by extra releases, and kP() runs again in that case.
		/// </summary>
		public virtual void ReleaseConnection() { 

			if ((_connection.M() == false) && (_keepOpen == false)) { 

				_openCount = _openCount - 1; 

				if (_openCount <= 0) { 
					_connection.kP(); 
					LogMessage(StringUtil.mf("Releasing connection: {0}.", new String[] { _connectionLabel }), 4); 
				} 
			} 
		} 

		/// <summary>
		/// Unlike ReleaseConnection, this ignores both the count and _keepOpen: it zeroes the count
		/// and calls kP() whenever M() is false, so outer holders lose the connection too.
		/// </summary>
		public virtual void CloseConnection() { 

			if ((_connection != null) && (_connection.M() == false)) { 
				LogMessage(StringUtil.mf("Closing connection: {0}.", new String[] { _connectionLabel }), 2); 
				_openCount = 0; 
				_connection.kP(); 
			} 
		} 

		internal ConnectionWrapper GetConnection() { return _connection; } 

		/// <summary>
		/// Logs at level 2; the internal schema probes call ExecuteReaderAt directly with level 4.
		/// </summary>
		public virtual IDataReader ExecuteReader(String sql, CommandBehavior behavior, ItemList<QueryParameter> parameters) { 
			return ExecuteReaderAt(sql, behavior, parameters, 2); 
		} 

		public virtual IDataReader ExecuteReaderAt(String sql, CommandBehavior behavior, ItemList<QueryParameter> parameters, Int32 level) { 
			return ExecuteArgumentsReader(sql, behavior, ToArguments(parameters), level); 
		} 

		/// <summary>
		/// The reader comes from kS() after PrepareQuery has bound the arguments and called kU(),
		/// so the reader belongs to the most recent statement on the shared connection.
		/// </summary>
		private IDataReader ExecuteArgumentsReader(String sql, CommandBehavior behavior, ItemList<QueryArgument> args, Int32 level) { 
			PrepareQuery(sql, behavior, args, level); 
			return _connection.kS(); 
		} 

		/// <summary>
		/// Uses F(sql) where the plain reader path uses O(sql, false). The rest matches
		/// PrepareQuery: the behaviour is set, each argument is bound in order, then kU() and kS()
		/// are called.
		/// </summary>
		public virtual IDataReader ExecuteStoredReader(String sql, CommandBehavior behavior, ItemList<QueryParameter> parameters) { 

			ItemList<QueryArgument> args = ToArguments(parameters); 
			LogMessage(DescribeQuery(sql, args), 2); 

			if (_connection.M() == true) { 
				throw new Exception("You must first connect."); 
			} 

			_connection.F(sql); 
			_connection.e(behavior); 

			// No null check is needed because ToArguments always returns a list, which is empty
			// for null input.
			for (Int32 i = 0; i < args.e(); i++) { 
				_connection.n(args.cf(i)); 
			} 

			_connection.kU(); 
			return _connection.kS(); 
		} 

		public virtual Int32 ExecuteNonQuery(String sql, ItemList<QueryParameter> parameters) { 
			return ExecuteArguments(sql, ToArguments(parameters)); 
		} 

		/// <summary>
		/// Null input gives an empty list rather than null, so the loops that bind arguments can
		/// always call e(). Each parameter's data type is cast straight to DbType, so its integer
		/// must be a DbType value.
		/// </summary>
		private ItemList<QueryArgument> ToArguments(ItemList<QueryParameter> parameters) { 

			ItemList<QueryArgument> args = new ItemList<QueryArgument>(); 

			if (parameters == null) { 
				return args; 
			} 

			for (Int32 i = 0; i < parameters.e(); i++) { 
				QueryParameter parameter = parameters.cf(i); 
				QueryArgument arg = new QueryArgument((DbType) parameter.GetDataType(), parameter.GetOriginalValue()); 
				arg.k(parameter.GetName()); 
				args.Add(arg); 
			} 

			return args; 
		} 

		private Int32 ExecuteArguments(String sql, ItemList<QueryArgument> args) { 
			return ExecuteArguments(sql, args, 4); 
		} 

		/// <summary>
		/// Logs and then checks M(), so a failed statement still appears in the log. Null args are
		/// allowed here and bind nothing. The count returned comes from kd() after kY().
		/// </summary>
		private Int32 ExecuteArguments(String sql, ItemList<QueryArgument> args, Int32 level) { 

			LogMessage(DescribeQuery(sql, args), level); 

			if (_connection.M() == true) { 
				throw ErrorFactory2.S("ExecuteException", "You must first connect."); 
			} 

			_connection.O(sql, false); 

			if (args != null) { 
				for (Int32 i = 0; i < args.e(); i++) { 
					_connection.n(args.cf(i)); 
				} 
			} 

			_connection.kY(); 
			return _connection.kd(); 
		} 

		/// <summary>
		/// Same sequence as ExecuteArguments, but it reuses a DbCommand built by the CommandFactory
		/// through a(command); the sql string is only used for the log line.
		/// </summary>
		private Int32 RunCommand(DbCommand command, String sql, ItemList<QueryArgument> args) { 

			LogMessage(DescribeQuery(sql, args), 4); 

			if (_connection.M() == true) { 
				throw ErrorFactory2.S("ExecuteException", "You must first connect."); 
			} 

			_connection.a(command); 

			if (args != null) { 
				for (Int32 i = 0; i < args.e(); i++) { 
					_connection.n(args.cf(i)); 
				} 
			} 

			_connection.kY(); 
			return _connection.kd(); 
		} 

		/// <summary>
		/// Reader counterpart of RunCommand. It does not return a reader; callers read the outcome
		/// from the connection afterwards, as RowExists does with kw() and kM().
		/// </summary>
		private void PrepareCommand(DbCommand command, String sql, CommandBehavior behavior, ItemList<QueryArgument> args, Int32 level) { 

			LogMessage(DescribeQuery(sql, args), level); 

			if (_connection.M() == true) { 
				throw ErrorFactory2.S("ExecuteException", "You must first connect."); 
			} 

			_connection.a(command); 
			_connection.e(behavior); 

			for (Int32 i = 0; i < args.e(); i++) { 
				_connection.n(args.cf(i)); 
			} 

			_connection.kU(); 
		} 

		private void PrepareCommand(DbCommand command, String sql, CommandBehavior behavior, ItemList<QueryArgument> args) { 
			PrepareCommand(command, sql, behavior, args, 2); 
		} 

		/// <summary>
		/// Returns the same kd() value that ExecuteArguments and RunCommand return, so it only
		/// means something right after one of them.
		/// </summary>
		public Int32 GetRowsAffected() { return _connection.kd(); } 

		private void PrepareQuery(String sql, CommandBehavior behavior, ItemList<QueryArgument> args, Int32 level) { 

			LogMessage(DescribeQuery(sql, args), level); 

			if (_connection.M() == true) { 
				throw ErrorFactory2.S("ExecuteException", "You must first connect."); 
			} 

			_connection.O(sql, false); 
			_connection.e(behavior); 

			for (Int32 i = 0; i < args.e(); i++) { 
				_connection.n(args.cf(i)); 
			} 

			_connection.kU(); 
		} 

		/// <summary>
		/// An argument whose C() is null is labelled p plus its 1-based position, and a null T() is
		/// written as NULL. For example, two unnamed arguments with values 5 and null give the
		/// fragment p1='5',p2='NULL'.
		/// </summary>
		private String DescribeQuery(String sql, ItemList<QueryArgument> args) { 

			TextBuffer text = new TextBuffer(); 
			text.fV(FormatHelper.L("Executing cache query: [{0}]", new object[] { sql })); 

			if ((args != null) && (args.e() > 0)) { 

				Boolean first = true; 
				TextBuffer argText = new TextBuffer(); 

				// Index runs from 1 so the fallback label matches a 1-based position; the list
				// access below subtracts 1.
				for (Int32 i = 1; i <= args.e(); i++) { 

					if (first == false) { 
						argText.fV(","); 
					} 

					QueryArgument arg = args.cf(i - 1); 
					String name = arg.C() == null ? "p" + i : arg.C(); 
					String value = arg.T() == null ? "NULL" : arg.T().ToString(); 

					argText.fV(name).fV("=").fV("'").fV(value).fV("'"); 
					first = false; 
				} 

				text.fV(" ").fV(FormatHelper.L("Args: [{0}].", new object[] { argText.ToString() })); 
			} 

			return text.ToString(); 
		} 

		/// <summary>
		/// SqlGetDeletedStatement queries leave the schema alone. Otherwise a missing table is
		/// created from meta, and an existing one is compared against the query's columns and
		/// altered.
		/// </summary>
		public void EnsureSchema(String tablename, SqlStatement query, ColumnInfo[] meta, Boolean overrideview) { 

			if ((query is SqlGetDeletedStatement) == false) { 

				if (TableExists(tablename) == false) { 
					CreateTable(tablename, meta); 
				} else { 
					AlterSchema(tablename, query, meta, overrideview); 
				} 
			} 
		}

		/// <summary>
		/// Any exception while probing counts as the table being absent, so a bad connection also
		/// reads as no table. Oracle is checked through USER_TABLES with the name upper-cased.
		/// Other providers run a SELECT ... WHERE 0=1 rebuilt into their dialect, and success alone
		/// means the table exists.
		/// </summary>
		public Boolean TableExists(String tablename) { 

			IDataReader reader = null; 
			Boolean exists = false; 

			try { 
				OpenConnection(); 

				DatabaseProvider connector = GetConnection().kA(); 

				if (connector is OracleProvider) { 

					String sqloracle = "SELECT table_name FROM USER_TABLES WHERE table_name = " + ParameterName("p0"); 

					ItemList<QueryArgument> args = new ItemList<QueryArgument>(); 
					args.Add(new QueryArgument(ConnectionWrapper.Q, tablename.ToUpper())); 

					reader = ExecuteArgumentsReader(sqloracle, CommandBehavior.Default, args, 4); 

					if (reader.Read() == true) { 
						exists = true; 
					} 
				} else { 
					// WHERE 0=1 returns no rows, so the probe costs one round trip whatever the
					// table holds; the rows are never read.
					String sqldefault = connector.BuildRebuildSql(SqlParser.Parse("SELECT * FROM [" + tablename + "] WHERE 0=1")); 

					reader = ExecuteReaderAt(sqldefault, CommandBehavior.Default, null, 4); 

					exists = true; 
				} 

			} catch (Exception) { 
				exists = false; 
			} finally { 
				try { 
					ReleaseConnection(); 
				} catch (Exception) { 
				} 

				if (reader != null) { 
					try { 
						reader.Close(); 
					} catch (Exception) { 
					} 
				} 
			} 

			return exists; 
		} 

		/// <summary>
		/// Each meta entry becomes a column, named by GetColumnAlias through IdentifierQuoter.D and
		/// typed by _connection.b from its type, size, precision and scale. Key columns are
		/// collected as well, but the PRIMARY KEY clause is added only when the options enforce
		/// primary keys.
		/// </summary>
		private void CreateTable(String tablename, ColumnInfo[] meta) { 

			OpenConnection(); 

			TextBuffer tableSQL = new TextBuffer(); 
			TextBuffer primarykeys = new TextBuffer(); 

			tableSQL.fV("CREATE TABLE ").fV(_connection.C(tablename)).fV(" ("); 

			Boolean first = true; 

			try { 
				for (Int32 i = 0; i < meta.Length; i++) { 
					if (first == false) { 
						tableSQL.fV(", "); 
					} 

					String alias = meta[i].GetColumnAlias(); 
					String typeName = _connection.b(meta[i].GetDataType(), meta[i].GetColumnSize(), meta[i].GetPrecision(), meta[i].GetScale()); 

					tableSQL.fV(IdentifierQuoter.D(_connection, alias)).fV(" ").fV(typeName); 

					if (meta[i].GetIsKey() == true) { 

						// Separator goes in only after the first key, so two keys a and b give the
						// list a, b.
						if (primarykeys.b() > 0) 
							primarykeys.fV(", "); 

						primarykeys.fV(IdentifierQuoter.D(_connection, alias)); 
					} 

					first = false; 
				} 

				if ((primarykeys.b() > 0) && (_options.GetEnforcePrimaryKeys() == true)) { 
					// Add the primary key information to the table that we are creating 
					tableSQL.fV(", PRIMARY KEY (").fV(primarykeys).fV("))"); 
				} else { 
					// No primary key information, add just the closing paren to the statement 
					tableSQL.fV(")"); 
				} 

				// DDL goes to the listener at level 3 and is logged again at level 2 when it runs.
				LogToListener(3, tableSQL.ToString()); 

				ExecuteArguments(tableSQL.ToString(), new ItemList<QueryArgument>(), 2); 

			} finally { 
				ReleaseConnection(); 
			} 
		} 

		/// <summary>
		/// Reconciles an existing table with CompareSchema's three lists. meta must line up with
		/// query.GetColumns(), because a missing column's type is read from meta at that column's
		/// index. Key columns are never resized, and columns are dropped or resized only when
		/// overrideview is true.
		/// </summary>
		private void AlterSchema(String tablename, SqlStatement query, ColumnInfo[] meta, Boolean overrideview) { 
			ItemList<SqlColumn> missing = new ItemList<SqlColumn>(); 
			ItemList<String> extra = new ItemList<String>(); 
			ItemList<SqlColumn> resized = new ItemList<SqlColumn>(); 

			SqlCollection<SqlColumn> columns = query.GetColumns(); 

			CompareSchema(tablename, query, missing, extra, resized); 

			// Adding columns also needs kQ() and dropping needs kH(), so a provider reporting
			// false for either leaves that step out.
			Boolean addMissing = (missing.e() > 0) && _connection.kQ(); 
			Boolean dropExtra = overrideview && (extra.e() > 0) && _connection.kH(); 
			Boolean resize = overrideview && (resized.e() > 0); 

			for (Int32 a = 0; a < missing.e(); a++) { 
				SqlColumn column = missing.cf(a); 
				String columnName = column.GetMetadata().GetInfo().GetColumnName(); 
				for (Int32 x = 0; x < extra.e(); x++) { 
					String extraName = extra.cf(x); 
					// A drop happens only when all these hold: drops and adds are both allowed,
					// the names match without regard to case, and the missing column is not a key.
					// The break limits it to one drop per missing column.
					if (dropExtra && addMissing && columnName.ToLower().Equals(extraName.ToLower()) && (column.GetMetadata().GetInfo().GetIsKey() == false)) { 
						DropColumn(tablename, extraName); 
						LogToListener(4, "Possible renaming of columns was detected. Columns have been added and removed from the table. Column: [" + columnName + "]."); 
						break;
					} 
				} 
			} 

			try { 

				// Missing columns without overrideview make caching fail. This exception is caught
				// below and rethrown wrapped, so callers see the wrapped EnsureSchemaException
				// message.
				if ((overrideview == false) && addMissing) { 
					throw ErrorFactory2.S("EnsureSchemaException", "Unable to cache data. The table schema has been modified."); 
				} 

				if (addMissing == true) { 
					for (Int32 a = 0; a < missing.e(); a++) { 
						SqlColumn column = missing.cf(a); 
						// Missing columns that are not found in the query's column collection are
						// skipped, and no type is looked up for them.
						Int32 idx = columns.IndexOf(column); 
						if (idx > -1) { 
							String type = _connection.b(meta[idx].GetDataType(), meta[idx].GetColumnSize(), meta[idx].GetPrecision(), meta[idx].GetScale()); 
							AddColumn(tablename, column.GetAlias(), type); 
						} 
					} 
				} 

				if (resize == true) { 
					for (Int32 a = 0; a < resized.e(); a++) { 
						SqlColumn column = resized.cf(a); 
						if (column.GetMetadata().GetInfo().GetIsKey() == false) { 
							AlterColumnSize(tablename, column.GetAlias(), _connection.y(column.GetMetadata().GetInfo().GetDataTypeName(), column.GetMetadata().GetInfo().GetColumnSize())); 
						} 
					} 
				} 
			} catch (Exception e) { 
				throw ErrorFactory2.S("EnsureSchemaException", "Unable to alter the table schema. Error: {0}", StringUtil.GetExceptionMessage(e)); 
			} 
		} 

		/// <summary>
		/// Reads the cached table's columns with a schema-only query. A cached column with a
		/// different type is only logged. A cached String column smaller than the query's size goes
		/// into resized, except on SqlServerDialect. It returns 1 when columns are missing, -1 when
		/// there are only extra columns, and 0 otherwise.
		/// </summary>
		internal Int32 CompareSchema(String tablename, SqlStatement query, ItemList<SqlColumn> missing, ItemList<String> extra, ItemList<SqlColumn> resized) { 

			OpenConnection(); 

			try {
				String sql = "SELECT * FROM " + _connection.C(tablename) + " WHERE 0=1"; 

				IDataReader resultSet = ExecuteReaderAt(sql, CommandBehavior.SchemaOnly, null, 4); 

				ItemList<String> foundColumns = new ItemList<String>(); 

				Int32 cols = resultSet.FieldCount; 

				for (Int32 i = 0; i < cols; i++) { 
					foundColumns.Add(resultSet.GetName(i)); 
				} 

				DataTable schemaTable = resultSet.GetSchemaTable(); 
				Boolean isSqlServer = (_connection.kA() is SqlServerDialect); 

				for (Int32 i = 0; i < cols; i++) { 

					// Schema table rows and reader field positions are assumed to be in the same
					// order, since both are indexed by i.
					Type type = (Type) schemaTable.Rows[i]["DataType"]; 

					Int32 cachedType; 
					try { 
						// Types that SettingsParser.P cannot map fall back to DbType.Object, which
						// normally differs from the query's type and so produces the mismatch log
						// rather than an exception.
						cachedType = (Int32) SettingsParser.P(type); 
					} catch { 
						cachedType = (Int32) DbType.Object; 
					} 

					String columnName = schemaTable.Rows[i]["ColumnName"] as String; 
					Int32 columnSize = (Int32) schemaTable.Rows[i]["ColumnSize"]; 

					foreach (SqlColumn column in query.GetColumns()) { 
						ColumnInfo info = column.GetMetadata().GetInfo(); 
						if (StringUtil.Equals2(columnName, column.GetAlias()) == true) { 
							String cacheTypeName = info.GetDataTypeName(); 
							Int32 typeValue = info.GetDataType(); 
							if (typeValue != cachedType) { 
								LogMessage(FormatHelper.L("Column {0} datatype '{1}' does not match the datatype found in the cache.", new object[] { column.GetAlias(), cacheTypeName }), 1); 
							} else if ((typeValue == (Int32) DbType.String) && (columnSize < info.GetColumnSize()) && (isSqlServer == false)) { 
								resized.Add(column); 
								LogMessage(FormatHelper.L("Column {0} size ({1}) does not match the column size found in the cache ({2}).", new object[] { column.GetAlias(), info.GetColumnSize(), columnSize }), 1); 
							} 
						} 
					} 
				} 
				resultSet.Close(); 

				SqlCollection<SqlColumn> columns2 = query.GetColumns(); 

				// Two passes give the set difference both ways: query aliases with no cached
				// column go into missing, and cached columns with no query alias go into extra.
				foreach (SqlColumn column in columns2) { 
					String alias = column.GetAlias(); 
					Boolean found = false; 
					for (Int32 i = 0; i < foundColumns.e(); i++) { 
						if (HexConverter.a(foundColumns.cf(i), alias) == true) { 
							found = true; 
							break; 
						} 
					} 

					if (found == false) 
						missing.Add(column); 
				} 

				for (Int32 i = 0; i < foundColumns.e(); i++) { 
					String col = foundColumns.cf(i); 
					Boolean found = false; 
					foreach (SqlColumn column in columns2) { 
						if (HexConverter.a(col, column.GetAlias()) == true) { 
							found = true; 
							break; 
						} 
					} 
					if (found == false) 
						extra.Add(col); 
				} 

			} finally { 
				ReleaseConnection(); 
			} 

			Int32 diffCount = 0; 
			if (missing.e() > 0) 
				diffCount = 1; 
			else if (extra.e() > 0) 
				diffCount = -1; 
			return diffCount; 
		} 

		private void DropColumn(String table, String column) { AlterColumn(table, column, null, true); } 

		private void AddColumn(String table, String column, String typedef) { AlterColumn(table, column, typedef, false); } 

		/// <summary>
		/// Adds or drops one column. On the drop path typedef is null, which adds nothing when
		/// concatenated, so the statement ends after the column name and a space.
		/// </summary>
		private void AlterColumn(String table, String column, String typedef, Boolean drop) { 

			String alterSQL = "ALTER TABLE " + _connection.C(table) + (drop == true ? " DROP COLUMN " : " ADD ") + _connection.C(column) + " " + typedef; 
			LogToListener(3, alterSQL); 

			lock (SyncRoot) { 
		
			OpenConnection(); 
			try {
				ExecuteArguments(alterSQL, null); 
			} finally { 
				ReleaseConnection(); 
			} 
			} // lock 
		} 

		/// <summary>
		/// SQL Server, MySQL and Access get ALTER COLUMN, and MySQL also gets TYPE before the new
		/// type; every other provider gets MODIFY COLUMN. The table and column names both go
		/// through C().
		/// </summary>
		private void AlterColumnSize(String table, String column, String typedef) { 

			TextBuffer alterSQL = new TextBuffer("ALTER TABLE "); 
			alterSQL.fV(_connection.C(table)); 

			if ((_connection.kA() is SqlServerProvider) || (_connection.kA() is MySqlProvider) || (_connection.kA() is AccessProvider)) { 
				alterSQL.fV(" ALTER"); 
			} else { 
				alterSQL.fV(" MODIFY"); 
			} 

			alterSQL.fV(" COLUMN "); 
			alterSQL.fV(_connection.C(column)); 

			if (_connection.kA() is MySqlProvider) { 
				alterSQL.fV(" TYPE"); 
			} 

			alterSQL.fV(" "); 
			alterSQL.fV(typedef); 

			LogToListener(3, alterSQL.ToString()); 

			lock (SyncRoot) { 
		
			OpenConnection(); 
			try {
				ExecuteArguments(alterSQL.ToString(), null, 2); 
			} finally { 
				ReleaseConnection(); 
			} 
			} // lock 
		} 

		private void LogToListener(Int32 level, String message) { 
			if (_listener != null) { 
				_listener.SetMessage(level, message); 
			} 
		} 

		/// <summary>
		/// Requires an active change set and deletes every row from its table. It goes through
		/// ExecuteArguments, so it takes part in any open transaction and does not open a
		/// connection itself.
		/// </summary>
		public void ClearTable() { 
			EnsureChangeSet(); 

			String delQuery = "DELETE FROM {0}"; 

			String sql = StringUtil.mf(delQuery, new String[] { _connection.C(_tableName) }); 

			ExecuteArguments(sql, new ItemList<QueryArgument>()); 
		}

		/// <summary>
		/// The existence check and the DROP run under the static lock, so a parallel schema change
		/// cannot slip in between them; a missing table is ignored.
		/// </summary>
		public void DropTable(String tablename) { 

			lock (SyncRoot) { 

			OpenConnection(); 
			try {
				if (TableExists(tablename) == true) { 
					ExecuteArguments("DROP TABLE " + _connection.C(tablename), null); 
				} 
			} finally { 
				ReleaseConnection(); 
			} 
			} // lock 
		} 

		private void EnsureChangeSet() { 

			if (StringUtil.kn(_tableName) == true) { 
				throw ErrorFactory2.S("EnsureChangeSetException", "Can only modify cache while in a changeset that is active"); 
			} 
		} 

		/// <summary>
		/// Commits in groups of the configured size. With size 3 the counter goes 1, 2, 3; the
		/// fourth row finds 3 &gt;= 3, so C() and v(false) are called, the counter is reset, and
		/// that row becomes 1 of the next group. A size of 0 or less, or an external transaction,
		/// turns this off.
		/// </summary>
		private void AdvanceBatch() { 

			if ((UseExternalTransaction == false) && (_options.GetTransactionSize() > 0)) { 

				if (_batchCount >= _options.GetTransactionSize()) { 
					_connection.C(); 
					LogMessage("Submitting Transaction: ", 2); 
					_connection.v(false); 
					_batchCount = 0; 
				} 

				_batchCount++; 
			} 
		} 

		/// <summary>
		/// Tells the listener through ReplaceResult and counts the row toward the batch before
		/// running the command from the factory's e(resultset). The factory's M() supplies only the
		/// logged SQL text.
		/// </summary>
		public void Update(IResultSet resultset) { 

			if (_listener != null) { 
				_listener.ReplaceResult(_tableName, resultset); 
			} 

			EnsureChangeSet(); 

			AdvanceBatch(); 

			DbCommand insertStatement = _commandFactory.e(resultset); 
			ItemList<QueryArgument> insertArgs = _commandFactory.L(); 

			RunCommand(insertStatement, _commandFactory.M(), insertArgs); 
		}

		/// <summary>
		/// Tells the listener through RemoveResult, then runs the command from the factory's
		/// a(resultset), bound with the factory's current L() arguments and logged with j().
		/// </summary>
		public void Insert(IResultSet resultset) { 

			if (_listener != null) { 
				_listener.RemoveResult(_tableName, resultset); 
			} 

			EnsureChangeSet(); 

			AdvanceBatch(); 

			DbCommand deleteStatement = _commandFactory.a(resultset); 
			ItemList<QueryArgument> deleteArgs = _commandFactory.L(); 

			RunCommand(deleteStatement, _commandFactory.j(), deleteArgs); 
		}

		/// <summary>
		/// A null command from the factory counts as the row not existing, so Save then takes its
		/// Update path. The probe logs at level 5, and kM() is called after kw() is read.
		/// </summary>
		private Boolean RowExists(IResultSet resultset) { 

			DbCommand existsStatement = _commandFactory.q(resultset); 

			if (existsStatement == null) { 
				return false; 
			} 

			ItemList<QueryArgument> existsArgs = _commandFactory.L(); 
			PrepareCommand(existsStatement, _commandFactory.P(), CommandBehavior.Default, existsArgs, 5); 

			Boolean exists = _connection.kw(); 

			_connection.kM(); 

			return exists; 
		} 

		/// <summary>
		/// When the factory's y() is true, the command runs through PrepareCommand and the count is
		/// 1 or 0 depending on kw(). Otherwise the count is the affected-row total from RunCommand.
		/// </summary>
		private Int32 UpdateExisting(IResultSet resultset) { 

			if (_listener != null) { 
				_listener.AddResult(_tableName, resultset); 
			} 

			EnsureChangeSet(); 
			AdvanceBatch(); 

			DbCommand updateStatement = _commandFactory.n(resultset); 

			ItemList<QueryArgument> updateArgs = _commandFactory.L(); 

			Int32 updateCnts; 
			if (_commandFactory.y() == true) { 
				PrepareCommand(updateStatement, _commandFactory.e(), CommandBehavior.Default, updateArgs); 
				Boolean exists = _connection.kw(); 

				_connection.kM(); 

				updateCnts = exists == true ? 1 : 0; 
			} else { 
				updateCnts = RunCommand(updateStatement, _commandFactory.e(), updateArgs); 
			} 

			return updateCnts; 
		} 

		public virtual String TranslateQuery(SqlParser query) { 
			String sql = _connection.T(query); 
			return sql; 
		} 

		/// <summary>
		/// Builds the SQL through T(tablename, query) and runs it as a non-query under its own
		/// open/release pair, so it works outside a change set.
		/// </summary>
		public void RunStatement(String tablename, String query) { 
			OpenConnection(); 
			try {
				String sql = _connection.T(tablename, query); 
				ExecuteArguments(sql, null); 
			} finally { 
				ReleaseConnection(); 
			} 
		} 

		/// <summary>
		/// Chooses between UpdateExisting and Update by probing with RowExists. Only the chosen
		/// path calls AdvanceBatch, so the probe does not count toward the batch size.
		/// </summary>
		public void Save(IResultSet resultset) { 
			EnsureChangeSet(); 

			if (RowExists(resultset) == true) 
				UpdateExisting(resultset); 
			else 
				Update(resultset); 
		}

		/// <summary>
		/// Verifies a cache 'exists' by checking for existence of metadata tables.
		/// </summary>
		/// <returns> <code>true</code> if a few of the service metadata tables exist. </returns>
		public Boolean HasUserTables() { 

			// Exceptions are swallowed and read as false. The finally block releases the
			// connection on every path, including the early return.
			try { 
				OpenConnection(); 
				String[] tables = _connection.ko(); 
				Int32 cnt = 0; 
				for (Int32 i = 0; i < tables.Length; i++) { 
					String table = tables[i]; 
					// Both asys_tables and asys_tablecolumns begin with this prefix, which is why
					// two matches are required.
					if (table.ToLower().StartsWith("asys_table") == true) { 
						cnt++; 
					} 
				} 

				if (cnt >= 2) { 
					return true; 
				} 
			} catch (Exception) { 
			} finally { 
				ReleaseConnection(); 
			} 

			return false; 
		} 

		/// <summary>
		/// Creates the metadata tables of the cache, replacing existing ones.
		/// </summary>
		public void CreateSystemTables() { 

			// The six tables are created in a fixed order under one outer open, so the nested
			// opens and releases of each CreateSystemTable never call kP() in between.
			OpenConnection(); 

			try {
				CreateTablesTable(); 
				CreateTableColumnsTable(); 
				CreateProceduresTable(); 
				CreateProcedureParametersTable(); 
				CreateConstraintsTable(); 
				CreateConstraintColumnsTable(); 
			} finally { 
				ReleaseConnection(); 
			} 
		} 

		/// <summary>
		/// args alternates column name and type, so its length must be even or args[typeVar + 1]
		/// goes out of range. An existing table of that name is dropped first, so its rows are
		/// lost.
		/// </summary>
		private void CreateSystemTable(String name, String[] args, String primaryKey) { 

			OpenConnection(); 
			try {
				ItemList<QueryArgument> parms = new ItemList<QueryArgument>(); 

				if (TableExists(name) == true) { 
					ExecuteArguments("DROP TABLE " + _connection.C(name), parms); 
				} 

				TextBuffer buffer = new TextBuffer("CREATE TABLE "); 
				// Create the table 
				buffer.fV(_connection.C(name)).fV(" ("); 

				Int32 typeVar = 0; 
				while (typeVar < args.Length) { 

					if (typeVar > 0) { 
						buffer.fV(", "); 
					} 

					String col = args[typeVar]; 
					String type = args[typeVar + 1]; 

					buffer.fV(IdentifierQuoter.D(_connection, col)).fV(" ").fV(type); 

					typeVar = typeVar + 2; 
				} 

				buffer.fV(", PRIMARY KEY (").fV(IdentifierQuoter.D(_connection, primaryKey)).fV("))"); 
				LogMessage("Running command: " + buffer.ToString(), 2); 

				// Execute the create table statement 
				ExecuteArguments(buffer.ToString(), parms); 

				LogMessage("Command completed successfully: " + buffer.ToString(), 2); 

			} finally { 
				ReleaseConnection(); 
			} 
		} 

		private void CreateConstraintColumnsTable() { 

			// Sizes come from _connection.y, so the column types follow the cache provider's
			// dialect.
			String varcharType = _connection.y("string", 200); 

			String[] constraintsColsArgs = { "Id", varcharType, "ConstraintId", varcharType, "ColumnId", varcharType }; 
			CreateSystemTable("asys_constraintcolumns", constraintsColsArgs, "ConstraintId"); 
		} 

		private void CreateConstraintsTable() { 

			String varcharType = _connection.y("string", 200); 
			String varcharType40 = _connection.y("string", 40); 

			String[] constraintsArgs = { "Id", varcharType, "TableName", varcharType, "ConstraintName", varcharType, "ConstraintType", varcharType40 }; 
			CreateSystemTable("asys_constraints", constraintsArgs, "Id"); 
		} 

		private void CreateProcedureParametersTable() { 
			String varcharType = _connection.y("string", 200); 
			String vcharType10 = _connection.y("string", 10); 
			String intType = _connection.y("int", 0); 

			String[] procColsArgs = { "Id", varcharType, "ParentId", varcharType, "CatalogName", varcharType, "SchemaName", varcharType, "ProcedureName", varcharType, "ParameterName", varcharType, "Ordinal", intType, "Direction", vcharType10, "DataType", varcharType, "Scale", intType }; 
			CreateSystemTable("asys_procedureparameters", procColsArgs, "Id"); 
		} 

		private void CreateProceduresTable() { 

			String varcharType = _connection.y("string", 200); 

			String[] procedureArgs = { "Id", varcharType, "CatalogName", varcharType, "SchemaName", varcharType, "ProcedureName", varcharType, "ProcedureType", varcharType }; 
			CreateSystemTable("asys_procedures", procedureArgs, "Id"); 
		} 

		private void CreateTableColumnsTable() { 

			String varcharType = _connection.y("string", 200); 
			String intType = _connection.y("int", 0); 

			String[] tableColArgs = { "Id", varcharType, "ParentId", varcharType, "CatalogName", varcharType, "SchemaName", varcharType, "ColumnName", varcharType, "Ordinal", intType, "IsNullable", intType, "DataType", varcharType, "IsDbGenerated", intType, "IsOwnedByDB", intType, "Scale", intType }; 
			CreateSystemTable("asys_tablecolumns", tableColArgs, "Id"); 
		} 

		private void CreateTablesTable() { 

			String varcharType = _connection.y("string", 200); 
			String[] tableArgs = { "Id", varcharType, "TableName", varcharType, "TableType", varcharType, "CatalogName", varcharType, "SchemaName", varcharType }; 
			CreateSystemTable("asys_tables", tableArgs, "Id"); 
		} 

		/// <summary>
		/// Writes the table row, then one asys_tablecolumns row for each index from 0 up to
		/// columns.k() - 1, then a constraint pair for each column that od reports true for. The
		/// outer open keeps the connection up across all these inserts.
		/// </summary>
		public void RegisterTable(String catalog, String schema, String table, Boolean view, ColumnSet columns) { 

			try {
				OpenConnection(); 

				InsertTable(catalog, schema, table, view == true ? "VIEW" : "TABLE"); 

				Int32 i = 0; 
				while (i < columns.k()) { 
					InsertColumn(table, columns, i); 
					i++; 
				} 

				InsertConstraints(table, columns); 
			} finally { 
				ReleaseConnection(); 
			} 
		} 

		/// <summary>
		/// Prefixes the key with kT(), so the same p0...pN placeholders work across providers with
		/// different parameter markers.
		/// </summary>
		private String ParameterName(String key) { 

			String prefix = _connection.kT(); 
			String buffer = prefix + key; 

			return buffer; 
		} 

		private void InsertConstraints(String table, ColumnSet columns) { 

			OpenConnection(); 

			try { 

				Int32 i = 0; 
				while (i < columns.k()) { 
					if (columns.od(i) == true) { 

						String columnName = columns.W(i); 

						String insertConstraint = "INSERT INTO asys_constraints VALUES (" + ParameterName("p0") + "," + ParameterName("p1") + "," + ParameterName("p2") + ",'PRIMARY KEY')"; 

						ItemList<QueryArgument> parms = new ItemList<QueryArgument>(); 

						// Each key column gets its own constraint, so a table Orders with key
						// column Id gives pk_Orders_Id. That name is used both as the constraint
						// id and as the constraint name.
						String keyName = "pk_" + table + "_" + columnName; 

						parms.Add(new QueryArgument(ConnectionWrapper.Q, keyName)); 
						parms.Add(new QueryArgument(ConnectionWrapper.Q, table)); 
						parms.Add(new QueryArgument(ConnectionWrapper.Q, keyName)); 

						ExecuteArguments(insertConstraint, parms); 

						parms.Clear(); 

						insertConstraint = "INSERT INTO asys_constraintcolumns VALUES (" + ParameterName("p0") + "," + ParameterName("p1") + "," + ParameterName("p2") + ")"; 

						parms.Add(new QueryArgument(ConnectionWrapper.Q, keyName)); 
						parms.Add(new QueryArgument(ConnectionWrapper.Q, keyName)); 
						parms.Add(new QueryArgument(ConnectionWrapper.Q, JoinBracketed(new String[] { columns.X(i), columns.s(i), columns.R(i), columns.W(i) }))); 

						ExecuteArguments(insertConstraint, parms); 

					} 

					i++; 
				} 

			} finally { 
				ReleaseConnection(); 
			} 
		} 

		private void InsertColumn(String table, ColumnSet columns, Int32 count) { 

			OpenConnection(); 

			try {

				// Values bind by position to the eleven columns of asys_tablecolumns, so their
				// order must follow the column list in CreateTableColumnsTable.
				String insertColumn = "INSERT INTO asys_tablecolumns VALUES (" + ParameterName("p0") + "," + ParameterName("p1") + "," + ParameterName("p2") + "," + ParameterName("p3") + "," + ParameterName("p4") + "," + ParameterName("p5") + "," + ParameterName("p6") + "," + ParameterName("p7") + "," + ParameterName("p8") + "," + ParameterName("p9") + "," + ParameterName("p10") + ")"; 

				String dataTypeName = columns.q(count); 
				String dataTypeLower = dataTypeName.ToLower(); 
				// Only the value passed to ColumnInfoFactory.F is rewritten: bool becomes boolean
				// and decimal becomes double, matched without regard to case.
				if (dataTypeLower.Equals("bool") == true) { 
					dataTypeName = "boolean"; 
				} 
				if (dataTypeLower.Equals("decimal") == true) { 
					dataTypeName = "double"; 
				} 

				ItemList<QueryArgument> parms = new ItemList<QueryArgument>(); 

				parms.Add(new QueryArgument(ConnectionWrapper.Q, JoinBracketed(new String[] { columns.X(count), columns.s(count), columns.R(count), columns.W(count) }))); 
				parms.Add(new QueryArgument(ConnectionWrapper.Q, JoinBracketed(new String[] { columns.X(count), columns.s(count), columns.R(count) }))); 
				parms.Add(new QueryArgument(ConnectionWrapper.Q, columns.X(count))); 
				parms.Add(new QueryArgument(ConnectionWrapper.Q, columns.s(count))); 
				parms.Add(new QueryArgument(ConnectionWrapper.Q, columns.W(count))); 
				parms.Add(new QueryArgument(ConnectionWrapper.alm, columns.G(count))); 
				parms.Add(new QueryArgument(ConnectionWrapper.alm, columns.oV(count))); 
				parms.Add(new QueryArgument(ConnectionWrapper.Q, TypeNames.V(columns.F(count), "varchar"))); 
				parms.Add(new QueryArgument(ConnectionWrapper.alm, columns.ob(count))); 
				parms.Add(new QueryArgument(ConnectionWrapper.alm, columns.oo(count))); 
				parms.Add(new QueryArgument(ConnectionWrapper.alm, ColumnInfoFactory.F(dataTypeName))); 

				ExecuteArguments(insertColumn, parms); 

			} finally { 
				ReleaseConnection(); 
			} 
		} 

		private void InsertTable(String catalog, String schema, String table, String type) { 

			OpenConnection(); 

			try {

				// Id is the bracketed catalog, schema and table, so registering the same table
				// twice fails on the Id primary key.
				String insertTable = "INSERT INTO asys_tables VALUES (" + ParameterName("p0") + "," + ParameterName("p1") + "," + ParameterName("p2") + "," + ParameterName("p3") + "," + ParameterName("p4") + ")"; 

				ItemList<QueryArgument> parms = new ItemList<QueryArgument>(); 

				String nextval = JoinBracketed(new String[] { catalog, schema, table }); 

				parms.Add(new QueryArgument(ConnectionWrapper.Q, nextval)); 
				parms.Add(new QueryArgument(ConnectionWrapper.Q, table)); 
				parms.Add(new QueryArgument(ConnectionWrapper.Q, type)); 
				parms.Add(new QueryArgument(ConnectionWrapper.Q, catalog)); 
				parms.Add(new QueryArgument(ConnectionWrapper.Q, schema)); 

				ExecuteArguments(insertTable, parms); 

			} finally { 
				ReleaseConnection(); 
			} 
		} 

		public void CacheProcedure(String catalog, String schema, String procedure, IProcedureParameters parameters) { 

			OpenConnection(); 
			try {

				InsertProcedure(catalog, schema, procedure, "PROCEDURE"); 

				TypedHashtable<String, Int32> parms = new TypedHashtable<String, Int32>(); 

				Int32 i = 0; 

				while (i < parameters.k()) { 

					String parmName = parameters.O(i).ToUpper(); 

					if (parms.ContainsKey(parmName) == true) { 
						Int32 existing = parameters.Z(parms.Get(parmName)); 
						Int32 current = parameters.Z(i); 

						if ((existing == 1) && (current != 1)) { 
							parms.Put(parmName, i); 
						} 
					} else { 
						parms.Put(parmName, i); 
					} 

					i++; 
				} 

				KeyEnumerator entries = parms.GetKeyList(); 

				while (entries.fo()) { 
					String key = (String) entries.fQ(); 
					Int32 index = parms.Get(key); 
					InsertProcedureParameter(procedure, parameters, index); 
				} 
			} finally { 
				ReleaseConnection(); 
			} 
		} 

		private void InsertProcedureParameter(String procedure, IProcedureParameters parameters, Int32 count) {

			OpenConnection(); 
			try { 
				// The ten values bind by position to the columns made by
				// CreateProcedureParametersTable, so the two lists must change together.
				String insertProcCol =  "INSERT INTO asys_procedureparameters VALUES (" + ParameterName("p0") + "," + ParameterName("p1") + "," + ParameterName("p2") + "," + ParameterName("p3") + "," + ParameterName("p4") + "," + ParameterName("p5") + "," + ParameterName("p6") + "," + ParameterName("p7") + "," + ParameterName("p8") + "," + ParameterName("p9") + ")"; 

				ItemList<QueryArgument> insertArgs = new ItemList<QueryArgument>(); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, parameters.O(count))); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, JoinBracketed(new String[] { parameters.u(count), parameters.R(count), parameters.T(count) }))); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, parameters.u(count))); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, parameters.R(count))); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, parameters.y(count))); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, parameters.T(count))); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.alm, string.Concat(parameters.sf(count)))); 
				// Z() equal to 1 is written as IN, and every other value is written as INOUT.
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, parameters.Z(count) == 1 ? "IN" : "INOUT")); 
				String dataTypeName = parameters.D(count); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, dataTypeName)); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.alm, ColumnInfoFactory.F(dataTypeName))); 

				ExecuteArguments(insertProcCol, insertArgs); 

			} finally { 
				ReleaseConnection(); 
			} 
		} 

		private void InsertProcedure(String catalog, String schema, String procedure, String type) { 

			OpenConnection(); 
			try {
				String insertProc = "INSERT INTO asys_procedures VALUES (" + ParameterName("p0") + "," + ParameterName("p1") + "," + ParameterName("p2") + "," + ParameterName("p3") + "," + ParameterName("p4") + ")"; 

				ItemList<QueryArgument> insertArgs = new ItemList<QueryArgument>(); 

				String nextval = JoinBracketed(new String[] { catalog, schema, procedure }); 

				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, nextval)); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, catalog)); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, schema)); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, procedure)); 
				insertArgs.Add(new QueryArgument(ConnectionWrapper.Q, type)); 

				ExecuteArguments(insertProc, insertArgs); 
			} finally { 
				ReleaseConnection(); 
			} 
		} 

		public void LogMessage(String log, Int32 level) { 
			if (Logger != null) { 
				Logger.V(log, level); 
			} 
		} 

		/// <summary>
		/// Parts for which StringUtil.kn is true are skipped. The rest are bracketed and joined
		/// with no separator, so catalog c, schema s and table t give [c][s][t].
		/// </summary>
		private static String JoinBracketed(String[] parts) { 

			TextBuffer buffer = new TextBuffer(); 

			for (Int32 i = 0; i < parts.Length; i++) { 
				if (StringUtil.kn(parts[i]) == false) { 
					buffer.fV("[").fV(parts[i]).fV("]"); 
				} 
			} 

			return buffer.ToString(); 
		} 

		#endregion
	}
}
