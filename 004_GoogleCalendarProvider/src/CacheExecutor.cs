/*
 * Runs CACHE statements: it copies rows selected from the provider into a local table, writes the
 * rows returned by a GetDeleted query, renames tables, and opens, commits or rolls back named
 * transactions held in a static map that every executor shares. An builds the write options from
 * the connection's cache settings, Ak checks the statement against them, AF picks the data access
 * (an open transaction or a newly connected one), Aj dispatches on the statement kind, and Am
 * disconnects the connection AF created. Selected rows can pass through ResultTransform objects,
 * wrapped by TransformingResultSet, that rename columns or expand or drop rows. Each write answers
 * with a single row holding the affected count and the last error.
 */
using System;
using System.Xml.Serialization;
using System.Security.Cryptography;
using System.Linq;

using System.Data.CData;
using EvdeFen.Sql;
using ConnectionHandle = GoogleCalendarProvider.NativeConnection2;
using DataRecord = GoogleCalendarProvider.HttpHeaderSet;
using StringUtil = GoogleCalendarProvider.ConnectionStringUtil;






#pragma warning disable 1591

namespace GoogleCalendarProvider
{
	internal class CacheExecutor : SqlExecutor
	{
		/// <summary>
		/// Write settings for the current statement. AX clears them, and PreparingSchemaLoader
		/// rebuilds them during An, so Ak and the write paths must run after An.
		/// </summary>
		public WriteOptions Options;

		/// <summary>
		/// Data access given by the caller or taken from an open transaction in AF. It takes
		/// priority over bulkTransfer in GetBulkTransferObject and GetDataAccess.
		/// </summary>
		private IDataAccess dataAccess;
		/// <summary>
		/// Connection created and connected by AF when no data access is available. Am disconnects
		/// it and clears it.
		/// </summary>
		private IBulkTransfer bulkTransfer;
		/// <summary>
		/// Caller-supplied transform. CreateTransform runs it ahead of the column-name transform.
		/// </summary>
		private ResultTransform transform;
		/// <summary>
		/// Columns handed to CachedRowsResultSet. A non-empty collection alone is enough to make
		/// CacheSelectInto wrap the rows.
		/// </summary>
		private SqlCollection<SqlColumnDefinition> replaceColumns;

		/// <summary>
		/// Defaults clientDidOpen to true, so Ak applies the FeatureFlag.Cache check.
		/// </summary>
		public CacheExecutor() : this(true){}

		/// <summary>
		/// Column metadata of target tables, loaded once per normalized full name and kept for the
		/// life of this executor. A later change to a table's columns is therefore not seen by this
		/// instance.
		/// </summary>
		private CaseInsensitiveMap<String, ColumnInfoCollection> tableMetadataCache = new CaseInsensitiveMap<String, ColumnInfoCollection>();

		public CacheExecutor(bool clientDidOpen)
		{
			// When true, Ak rejects the statement unless E.il(FeatureFlag.Cache) returns true.
			awj = clientDidOpen;
		}

		public void SetDataAccess(IDataAccess dataAccess)
		{
			this.dataAccess = dataAccess;
		}

		public void SetTransform(ResultTransform transform)
		{
			this.transform = transform;
		}

		public void SetReplaceColumns(SqlCollection<SqlColumnDefinition> replaceColumns)
		{
			this.replaceColumns = replaceColumns;
		}

		public override void AX(SqlParser query)
		{
			base.AX(query);
			// Dropping the previous statement's options makes PreparingSchemaLoader build fresh
			// ones on the next An call.
			this.Options = null;
		}

		public override void An()
		{
			base.An();
			PreparingSchemaLoader();
		}

		/// <summary>
		/// Disconnects only the connection AF created. dataAccess may belong to an open
		/// transaction, and such connections are disconnected only by CommitTransaction or
		/// RollbackTransaction.
		/// </summary>
		public override void Am()
		{
			if (bulkTransfer is IDataAccess)
			{
				((IDataAccess) bulkTransfer).Disconnect();
			}
			bulkTransfer = null;
			base.Am();
		}

		protected internal override void Ak()
		{
			base.Ak();

			// Checks, in order, the feature flag, a missing query, a missing cache statement, and
			// then the statement shape and option ranges.
			if (awj && !E.il(FeatureFlag.Cache))
			{
				throw ErrorFactory.T("CacheStatement", "The provider does not allow the {0} operation.", "CACHE");
			}

			if (awf == null)
			{
				throw ErrorFactory.T("ExecutionException", "Invalid query [{0}].", "<NULL>");
			}

			if (awf.GetCache() == null)
			{
				throw ErrorFactory.T("ExecutionException", "Invalid query [{0}].", awf.GetOriginal());
			}

			SqlCacheStatement cacheStatement = awf.GetCache();
			SqlStatement statement = cacheStatement.GetCacheStatement();

			if (statement == null)
			{
				// Rename and transaction statements carry no inner statement, so a null one is
				// accepted for them alone.
				if (cacheStatement.IsRenameStatement() || cacheStatement.IsTransactionStatement())
				{
					return;
				}
				throw ErrorFactory.T("ExecutionException", "Invalid query [{0}].", awf.GetOriginal());
			}

			// Accepts a GetDeleted statement, or a plain SELECT over exactly one table that is not
			// SELECT INTO. A join, or a statement of any other kind, is rejected.
			if ((!(statement is SqlGetDeletedStatement)) && ((!(statement is SqlSelectStatement)) || ((SqlSelectStatement) statement).GetTables().Size() != 1 || (statement is SqlSelectIntoStatement)))
			{
				throw ErrorFactory.T("ExecutionException", "Unsupported cache query: {0}", SqlExecutor.D().Build(statement));
			}
			else
			{
				// Options.y comes from cOptions.c. Any value below 1, such as 0, is reported as an
				// invalid batch size.
				if (this.Options.y < 1)
				{
					throw new Exception(ErrorFactory.D("Invalid batch size: [{0}]", this.Options.y));
				}

				// Options.b is true only when the statement has no transaction id. In that case -1
				// passes and -2 is rejected.
				if (this.Options.b && this.Options.i < -1)
				{
					throw new Exception(ErrorFactory.D("Invalid transaction size: [{0}]", this.Options.i));
				}
			}
		}

		protected internal override void AF()
		{
			SqlCacheStatement cacheStatement = awf.GetCache();

			String transactionId = cacheStatement.GetTransactionId();

			// Open, commit and rollback statements manage their own connections in Aj, so no data
			// access is prepared for them.
			if (cacheStatement.IsTransactionStatement())
			{
				return;
			}

			if (StringUtil.IsNullOrEmpty(transactionId))
			{
				// Reuses an existing data access or connection. Only when both are missing is a
				// new one created, cast to IBulkTransfer and then connected.
				if ((this.dataAccess == null) && (bulkTransfer == null))
				{
					IDataAccess dataAccess1 = E.hV(true);
					bulkTransfer = (IBulkTransfer)dataAccess1;
					dataAccess1.Connect();
				}
			}
			else
			{
				// Overwrites any data access set earlier with the connection registered for this
				// transaction id.
				this.dataAccess = GetActiveTransaction(transactionId);
				if (this.dataAccess == null)
				{
					throw ErrorFactory.T("ExecutionException", "The transaction [{0}] does not exist.", transactionId);
				}
			}
		}

		protected internal override IResultSet Aj()
		{
			// Transaction control is tested before statement type, so a transaction or rename
			// statement never reaches the SELECT or GetDeleted branches.
			SqlCacheStatement cacheStatementToExecute = SetupCacheStatement(awf.GetCache());
			SqlStatement statementToExecute = cacheStatementToExecute.GetCacheStatement();
			String transactionId = cacheStatementToExecute.GetTransactionId();

			// Returns a name only when this call set Options.G. EndSequenceId therefore releases
			// only what this call created, on success or failure.
			String sequenceId = BeginSequenceId();

			try
			{
				if (cacheStatementToExecute.IsOpenTransaction())
				{
					return OpenTransaction(transactionId);
				}
				else
				{
					if (cacheStatementToExecute.IsCommitTransaction())
					{
						return CommitTransaction(transactionId);
					}
					else
					{
						if (cacheStatementToExecute.IsRollbackTransaction())
						{
							return RollbackTransaction(transactionId);
						}
						else
						{
							if (cacheStatementToExecute.IsRenameStatement())
							{
								return Rename(cacheStatementToExecute.GetTable(), cacheStatementToExecute.GetNewTableName());
							}
							else
							{
								if (statementToExecute is SqlSelectStatement)
								{
									return CacheSelectInto();
								}
								else
								{
									if (statementToExecute is SqlGetDeletedStatement)
									{
										return GetDeleted();
									}
									else
									{
										throw ErrorFactory.T("CacheStatement", "Unsupported cache query: {0}", SqlExecutor.D().Build(cacheStatementToExecute.GetCacheStatement()));
									}
								}
							}
						}
					}
				}
			}
			finally
			{
				EndSequenceId(sequenceId);
			}
		}

		protected internal override IResultSet As(IResultSet sourceResult)
		{
			// The row count is read before base.As runs, and it goes into either the cache message
			// or the executed-query log.
			long rowsInsertedOrUpdated = QueryHelper.GetResultRowCount(sourceResult);

			if (awf.GetCache() != null)
			{
				E.RC(MessageFormatter.Format("Cache: {0} rows inserted or updated.", rowsInsertedOrUpdated), 1);
			}
			else
			{
				if (E.Jp())
				{
					QueryHelper.LogQueryExecuted(E, awf, base.x, rowsInsertedOrUpdated, b);
				}
			}

			sourceResult = base.As(sourceResult);

			// After the base processing, the result is passed with L() and the statement to the
			// object returned by E.AA().
			CacheTableWriter tableWriter = E.AA();
			tableWriter.v(L(), awf, sourceResult);

			return sourceResult;
		}

		private void PreparingSchemaLoader()
		{
			// Builds options once per statement. It does nothing if they already exist or if E is
			// null.
			if ((this.Options == null) && (E != null))
			{
				CacheSourceOptions cOptions = E.FW();

				// An empty temporary table name is replaced with a fixed default in cOptions
				// itself before being copied to Options.a.
				if (StringUtil.IsNullOrEmpty(cOptions.bqf))
				{
					cOptions.bqf = "cdata_cache_temporary_table";
				}

				SqlCacheStatement cacheStatement = awf.GetCache();
				if (cacheStatement == null)
				{
					// With no cache statement, an empty SqlCacheStatement is used so the flag
					// checks below still run.
					cacheStatement = new SqlCacheStatement(null);
				}

				SqlStatement statement = cacheStatement.GetCacheStatement();

				this.Options = new WriteOptions();

				// Options.B takes 1 for schema-only statements, otherwise 3 for a query statement,
				// 4 for GetDeleted and 0 for anything else. CacheSelectInto treats values of 1 or
				// less specially.
				if (!cacheStatement.IsSchemaOnly())
				{
					if (statement is SqlQueryStatement)
					{
						this.Options.B = 3;
					}
					else
					{
						if (statement is SqlGetDeletedStatement)
						{
							this.Options.B = 4;
						}
						else
						{
							this.Options.B = 0;
						}
					}
				}
				else
				{
					this.Options.B = 1;
				}

				// bpm is a bit set that starts at 0 or 58. For example, with cOptions.n true, no
				// keep-schema flag and a drop-existing flag, it becomes 58 | 1 = 59.
				if ((cacheStatement.IsKeepSchema() || (!cOptions.n)))
				{
					this.Options.bpm = 0;
				}
				else
				{
					this.Options.bpm = 58;
				}

				if ((cacheStatement.IsDropExisting() || cOptions.F))
				{
					this.Options.bpm = this.Options.bpm | 1;
				}

				// p collects bits: 1 for truncate, 2 for bpp and 4 for bpw. Truncate together with
				// bpw gives 1 | 4 = 5.
				this.Options.p = 0;

				if ((cacheStatement.IsTruncate() || cOptions.l))
				{
					this.Options.p = this.Options.p | 1;
				}

				if (cOptions.bpp)
				{
					this.Options.p = this.Options.p | 2;
				}

				if (cOptions.bpw)
				{
					this.Options.p = this.Options.p | 4;
				}

				// bpz takes precedence over a, so Q is 1 whenever bpz is set, even if a is also
				// set.
				if (cOptions.bpz)
				{
					this.Options.Q = 1;
				}
				else
				{
					if (cOptions.a)
					{
						this.Options.Q = 2;
					}
					else
					{
						this.Options.Q = 0;
					}
				}

				this.Options.o = false;
				this.Options.y = cOptions.c;
				this.Options.i = cOptions.bqb;
				this.Options.O = cOptions.U;
				// Clearing G lets BeginSequenceId allocate a new temporary name for this
				// statement.
				this.Options.G = null;
				this.Options.v = !cOptions.h;
				this.Options.bpn = cOptions.bpt;
				// True only when the statement names no transaction, which is the case where Ak
				// checks the transaction size.
				this.Options.b = StringUtil.IsNullOrEmpty(cacheStatement.GetTransactionId());
				this.Options.h = (cOptions.b ? 0 : 1);
				this.Options.g = cOptions.bqe;
				this.Options.bpo = true;
				this.Options.a = cOptions.bqf;
			}
		}

		/// <summary>
		/// Configures a StatementModifier from E with a(7) and applies it through a CACHE-typed
		/// parser. It returns the same statement instance it received.
		/// </summary>
		private SqlCacheStatement SetupCacheStatement(SqlCacheStatement inputStatement)
		{
			StatementModifier cacheQueryMod = new StatementModifier();
			cacheQueryMod.o(this.E.WF());
			cacheQueryMod.x(this.E.WU());
			cacheQueryMod.a(7);
			SqlParser parser = new SqlParser(null, inputStatement, StatementType.CACHE);
			cacheQueryMod.Modify(parser);

			SqlCacheStatement cacheStatement = inputStatement;
			
			return cacheStatement;
		}

		private IResultSet OpenTransaction(String transactionId)
		{
			if (StringUtil.IsNullOrEmpty(transactionId))
			{
				throw ErrorFactory.T("ExecutionException", "Transaction Id was missing.");
			}

			// The check and the insert share one lock on the static map, so two executors cannot
			// register the same id. The connection is opened and its transaction begun inside the
			// lock.
			lock(openTransactions) 
			{
				string transactionKey = StringUtil.mW(transactionId);

				if (openTransactions.ContainsKey(transactionKey))
				{
					throw ErrorFactory.T("ExecutionException", "Transaction [{0}] is already open.", transactionId);
				}

				var dataPlugin1 = this.E.hV(true);
				dataPlugin1.Connect();
				dataPlugin1.BeginTransaction();

				openTransactions.Put(transactionKey, dataPlugin1);
			}
			
			if (awe != null)
			{
				awe.Log(3, "", "The transaction '" + transactionId + "' is opened.");
			}

			return new EmptyResultSet(0);
		}

		private IResultSet CommitTransaction(String transactionId) 
		{
			if (StringUtil.IsNullOrEmpty(transactionId))
			{
				throw ErrorFactory.T("ExecutionException", "Transaction Id was missing.");
			}
			IDataAccess activeTransaction;
			String floorKey;
			// Lookup, commit, disconnect and removal happen under one lock. If CommitTransaction
			// throws, the entry stays in the map and the connection stays open.
			lock (openTransactions) {
				floorKey = StringUtil.mW(transactionId);
				if (openTransactions.ContainsKey (floorKey)) {
					activeTransaction = openTransactions.getValue(floorKey);
				} 
				else {
					throw ErrorFactory.T("ExecutionException", "The transaction [{0}] does not exist.", transactionId);
				}

				activeTransaction.CommitTransaction();
				activeTransaction.Disconnect();

				openTransactions.Remove(floorKey);
			}
			
			if (awe != null)
			{
				awe.Log(3, "", "The transaction '" + transactionId + "' is committed.");
			}

			return new EmptyResultSet(0);
		}


		private IResultSet RollbackTransaction(String transactionId) 
		{
			if (StringUtil.IsNullOrEmpty(transactionId))
			{
				throw ErrorFactory.T("ExecutionException", "Transaction Id was missing.");
			}
			IDataAccess activeTransaction;
			String floorKey;
			// Mirrors CommitTransaction, but rolls back. A failing rollback also leaves the entry
			// in place.
			lock (openTransactions) {
				floorKey = StringUtil.mW(transactionId);
				if (openTransactions.ContainsKey (floorKey)) {
					activeTransaction = openTransactions.getValue(floorKey);
				} 
				else {
					throw ErrorFactory.T("ExecutionException", "The transaction [{0}] does not exist.", transactionId);
				}

				activeTransaction.RollbackTransaction();
				activeTransaction.Disconnect();

				openTransactions.Remove(floorKey);
			}

			if (awe != null)
			{
				awe.Log(3, "", "The transaction '" + transactionId + "' is rollbacked.");
			}

			return new EmptyResultSet(0);
		}

		/// <summary>
		/// Builds an ALTER TABLE rename with SqlBuilder, parses the generated text again, and runs
		/// it on GetDataAccess. The outcome is logged at level 3 and a failure at level 1 before
		/// the failure is rethrown.
		/// </summary>
		private IResultSet Rename(SqlTable ORIGINAL_TABLE, string NEW_NAME){
			if (ORIGINAL_TABLE == null || StringUtil.IsNullOrEmpty (ORIGINAL_TABLE.GetName ()) || StringUtil.IsNullOrEmpty (NEW_NAME)) {
				throw new Exception ("Cannot rename table without original name and new name");
			}

			var alterTableAction = new ReNameTableAction (new SqlTable (NEW_NAME));

			var alterStatement = new SqlAlterTableStatement (null);
			alterStatement.SetAlterTableAction (alterTableAction);
			alterStatement.SetTable (ORIGINAL_TABLE);

			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetStatement(alterStatement);
			String query = builder.Build();

			SQLQuery renameQuery = new SQLQuery(SqlParser.Parse(query), 1, null, null);

			if (awe != null)
			{
				awe.Log(4, "", "Executing SQL: '" + renameQuery.GetQuery().GetOriginal() + "'.");
			}

			try
			{
				var returnValue = this.GetDataAccess().ExecuteQuery(renameQuery, new QueryParameterCollection(), 0);

				if (awe != null)
				{
					awe.Log(3, "", "Executed SQL: '" + renameQuery.GetQuery().GetOriginal() + "'.");
				}
				return returnValue;
			}
			catch (Exception err)
			{
				if (awe != null)
				{
					awe.Log(1, "", "Error: " + StringUtil.On(err));
				}

				throw;
			}
		}

		/// <summary>
		/// Runs generated SQL through a fresh executor from QueryCommandFactory rather than through
		/// this one, applying the timeout before executing with the given parameters.
		/// </summary>
		private IResultSet ExecuteQuery(String query, QueryParameterCollection parameters, int queryTimeout)
		{
			SqlExecutor preprocessor = new QueryCommandFactory().Ry(this.E, 1, query);

		    if (preprocessor is IFetchable)
		    {
		        ((IFetchable)preprocessor).o(1);
		    }

            preprocessor.Y(queryTimeout);
			return preprocessor.AA(parameters);
		}

		/// <summary>
		/// Selects rows from the provider and streams them into the cache table through the bulk
		/// writer. The rows may first be wrapped by CachedRowsResultSet, then
		/// TransformingResultSet, then LimitedResultSet, and the writer reads the outermost
		/// wrapper.
		/// </summary>
		private IResultSet CacheSelectInto()
		{
			IBulkTransfer writeTransfer = GetBulkTransferObject();

			SqlCacheStatement cacheStatement = awf.GetCache();
			SqlQueryStatement queryToSelect = (SqlQueryStatement)cacheStatement.GetCacheStatement();

			int timeout = base.x;

			// Options.B of 0 or 1 (the schema-only or unknown cases) runs the select with a
			// timeout of 2 instead of the statement timeout.
			if (Options.B <= 1) {
				timeout = 2;
			}

			ColumnInfoCollection destinationTableMeta = null;

			// When Options.J(1) is true, the target table's columns are fetched from E and cached
			// by normalized full name, so repeated statements against one table query them once.
			bool keepColumnMeta = Options.J(1);
			if (keepColumnMeta) {
				SqlTable targetTable = queryToSelect.GetTable();

				String targetTableName = StringUtil.my(targetTable.GetFullName());

				if (!tableMetadataCache.ContainsKey (targetTableName)) {
					tableMetadataCache.Put(targetTableName, new ColumnInfoCollection(E.GetColumns(targetTable.GetCatalog(), targetTable.GetSchema(), targetTable.GetName())));
				}

				destinationTableMeta = tableMetadataCache.getValue(targetTableName);
			}

			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetBuildOptions(E.JQ());
			builder.SetStatement(queryToSelect);
			String query = builder.Build();

			IResultSet rs = ExecuteQuery(query, awd, timeout);

			// Wrapping is skipped only when no metadata is kept, Options.g is 0 or below, and no
			// replace columns are set.
			if (keepColumnMeta || this.Options.g > 0 || (replaceColumns != null && replaceColumns.Size() > 0)) {
				rs = new CachedRowsResultSet(rs, destinationTableMeta, replaceColumns, this.Options.g);
			}

			ResultTransform transformer = this.CreateTransform(writeTransfer);
			if (transformer != null) {
				SqlParser parser = new SqlParser(query, queryToSelect, StatementType.SELECT);

				rs = new TransformingResultSet(transformer, parser, rs);
			}

			try
			{
				// A positive E.auj limits the rows handed to the writer, and it is applied outside
				// the transforms, so it counts rows after expansion or dropping.
				if (E.auj > 0)
				{
					rs = new LimitedResultSet(rs, E.auj);
				}

				WriteResult writeResult = writeTransfer.V(rs, cacheStatement.GetTable(), this.Options);

				return CreateResultSet(writeResult, E);
			}
			catch (Exception err)
			{
				if (awe != null)
				{
					awe.Log(0, "", "Cache failed: " + StringUtil.On(err));
				}
				throw;
			}
			finally
			{
				try
				{
					// Closing the outermost wrapper closes the inner sets through
					// TransformingResultSet.Close. Errors while closing are discarded so they do
					// not hide the write result or failure.
					if (rs != null)
					{
						rs.Close();
					}
				}
				catch (Exception err)
				{
				}
			}
		}

		public IResultSet GetDeleted()
		{
			SqlCacheStatement cacheStatement = awf.GetCache();

			ColumnInfo[] columnInfos;

			SqlTable destinationTable;
			// GetDataAccess is inside the try, so a missing data access is handled like a missing
			// table: the statement is skipped.
			try
			{
				destinationTable = cacheStatement.GetTable();
				columnInfos = GetDataAccess().GetColumns(destinationTable.GetCatalog(), destinationTable.GetSchema(), destinationTable.GetName()); // The columns in the local table
			}
			catch (Exception err)
			{
				columnInfos = null;
			}

			if ((columnInfos == null) || (columnInfos.Length == 0))
			{
				if (awe != null)
				{
					awe.Log(2, "", "Skipping GetDeleted: The Destination table does not exist.");
				}
				// A skipped statement still returns the one-row summary, built from a default
				// WriteResult.
				return CreateResultSet(new WriteResult(), E);
			}

			IBulkTransfer writeTransfer = GetBulkTransferObject();
			SqlGetDeletedStatement query = (SqlGetDeletedStatement) cacheStatement.GetCacheStatement();

			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetBuildOptions(E.JQ());
			builder.SetStatement(query);
			String queryString = builder.Build();

			// Unlike CacheSelectInto, the rows go straight to the writer with no transforms, row
			// limit or metadata wrapping.
			IResultSet queriedRows = ExecuteQuery(queryString, awd, base.x);
			try
			{
				WriteResult writeResult = writeTransfer.V(queriedRows, cacheStatement.GetTable(), this.Options);
				return CreateResultSet(writeResult, E);
			}
			catch (Exception err)
			{
				if (awe != null)
				{
					awe.Log(0, "", "Delete from Cache failed: " + StringUtil.On(err));
				}
				throw;
			}
			finally
			{
				try
				{
					if (queriedRows != null)
					{
						queriedRows.Close();
					}
				}
				catch (Exception err)
				{
				}
			}
		}

		private String BeginSequenceId()
		{
			if (StringUtil.IsNullOrEmpty (Options.G)) {
				String tempTableName = TransactionHelper.B(this, DateValue.p());
				TransactionHelper.U(tempTableName, true);
				Options.G = tempTableName;
				return tempTableName;
			} else {
				return null;
			}
		}

		private void EndSequenceId(String tempTableName)
		{
			if (!StringUtil.IsNullOrEmpty(tempTableName))
			{
				TransactionHelper.H(tempTableName);
			}
		}

		/// <summary>
		/// Prefers dataAccess, which must then also implement IBulkTransfer. Otherwise it falls
		/// back to the connection AF created, and it throws if neither exists.
		/// </summary>
		private IBulkTransfer GetBulkTransferObject()
		{
			if (this.dataAccess != null)
			{
				if (this.dataAccess is IBulkTransfer)
				{
					return (IBulkTransfer) this.dataAccess;
				}
				else
				{
					throw new Exception("Unable to cast the DataContext to IBulkTransfer");
				}
			}
			else
			{
				if (this.bulkTransfer != null)
				{
					return this.bulkTransfer;
				}
				else
				{
					throw new Exception("Unable to cast the DataContext to IBulkTransfer");
				}
			}
		}

		private IDataAccess GetDataAccess()
		{
			if (this.dataAccess != null)
			{
				return this.dataAccess;
			}
			if (!(this.bulkTransfer is IDataAccess))
			{
				throw new Exception("Unable to cast the Transfer to IDataAccess");
			}
			return (IDataAccess) this.bulkTransfer;
		}

		/// <summary>
		/// Looks up an open transaction without removing it. An empty id or an unknown key yields
		/// null, and AF turns that null into an error.
		/// </summary>
		private static IDataAccess GetActiveTransaction(String transactionId)
		{
			if (StringUtil.IsNullOrEmpty(transactionId))
			{
				return null;
			}
			String transactionKey = StringUtil.mW(transactionId);
			lock (openTransactions)
			{
				if (openTransactions.ContainsKey(transactionKey))
				{
					return openTransactions.getValue(transactionKey);
				}
			}
			return null;
		}

		

		/// <summary>
		/// Returns the caller's transform alone, a ColumnNameTransform alone, the two chained with
		/// the caller's first, or null when nothing applies.
		/// </summary>
		private ResultTransform CreateTransform(IBulkTransfer touch)
		{
			ResultTransform transformer = transform;

			// Options.bpn comes from cOptions.bpt, and Options.v is the negation of cOptions.h.
			bool adjustColumns = this.Options.bpn > 0 || this.Options.v;
			bool flag = touch is IQueryExecutor;

			if (adjustColumns || flag)
			{
				ColumnNameTransform aatransform = new ColumnNameTransform();

				if (adjustColumns)
				{
					aatransform.SetMaxLength(this.Options.bpn);
					aatransform.SetNormalizeColumnNames(this.Options.v);
				}

				if (flag)
				{
					String pattern = null;

					// Asks the destination for its identifier pattern. If the query fails, the
					// failure is logged at level 3 and the pattern stays unset, so column names
					// are then left unadjusted by a pattern.
					SQLQuery check = new SQLQuery(SqlParser.Parse("SELECT [VALUE] FROM [SYS_SQLINFO] WHERE [NAME] = 'IDENTIFIER_PATTERN'"), 1, null, null);
					IResultSet rs = null;
					try
					{
						rs = ((IQueryExecutor) touch).ExecuteQuery(check, null, 0);
						if (rs.Next())
						{
							pattern = (string) rs.GetValue(0, 16);
						}
					}
					catch (Exception err)
					{
						if (awe != null)
						{
							awe.Log(3, "", "Unable to get the identifier pattern to normalize the column name, error: {0}", StringUtil.On(err));
						}
					}
					finally
					{
						try
						{
							rs.Close();
						}
						catch (Exception err)
						{
						}
					}

					if (!(StringUtil.IsNullOrEmpty(pattern)))
					{
						aatransform.SetIdentifierPattern(pattern);
					}
				}

				if (transformer == null)
				{
					transformer = aatransform;
				}
				else
				{
					transformer = new TransformChain(transformer, aatransform);
				}
			}

			return transformer;
		}

		/// <summary>
		/// Builds a single-row result whose columns are last record time, affected rows, error code
		/// and error message. The error fields are filled only when writeResult.n is set.
		/// </summary>
		private static ResultSetWriter CreateResultSet(WriteResult writeResult, ConnectionHandle props)
		{
			SqlStatement statement = new SqlSelectStatement(null);

			SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
			columns.Add(CreateSelectColumn("LAST_RECORD_MAX_TIME", 6, 0));
			columns.Add(CreateSelectColumn("AFFECTED_ROWS", 11, 0));
			columns.Add(CreateSelectColumn("LAST_ERROR_CODE", 16, 50));
			columns.Add(CreateSelectColumn("LAST_ERROR_MESSAGE", 16, 2000));
			statement.SetColumns(columns);

			SimpleList<DataRecord> import = new SimpleList<DataRecord>();
			DataRecord row = RowFactory.CreateRow();
			// A null w leaves the time column null. Otherwise sd("") supplies the text.
			row.setValue("LAST_RECORD_MAX_TIME", writeResult.w == null ? (String) null : writeResult.w.sd(""));
			row.setValue("AFFECTED_ROWS", "" + writeResult.bpl);
			if (writeResult.n != null)
			{
				row.setValue("LAST_ERROR_CODE", "");
				row.setValue("LAST_ERROR_MESSAGE", StringUtil.On(writeResult.n));
			}
			import.Add(row);

			ResultSetWriter viewer = new ResultSetWriter(statement, props, null);
			viewer.SetRows(import);
			viewer.M(writeResult.bpl);
			viewer.SetFullColumnNamesForJoins(false);
			viewer.SetTableAliasAsPrefix(true);
			viewer.SetJoinQuery(false);
			viewer.Initialize();
			return viewer;
		}

		/// <summary>
		/// Wraps a column name in metadata of the given type and length, using the name as both
		/// column name and alias.
		/// </summary>
		private static SqlColumn CreateSelectColumn(String name, int type, int length)
		{
			SqlGeneralColumn sqlColumn = new SqlGeneralColumn(name);
			SqlColumnMeta timeColumn = new SqlColumnMeta(new MetaInfo(-1, "", "", "", "", name, name, type, 0, length, 0, 0, false, false, false, true, true, false, false, null, null, null));
			timeColumn.OriginalName = name;
			sqlColumn.SetMetadata(timeColumn);
			return sqlColumn;
		}

		/// <summary>
		/// Static and therefore shared by every executor in the process. Each access locks the map
		/// itself, and keys pass through StringUtil.mW first.
		/// </summary>
		public static CaseInsensitiveMap<String, IDataAccess> openTransactions = new CaseInsensitiveMap<String, IDataAccess>();
	}
}

namespace GoogleCalendarProvider
{
	/// <summary>
	/// Result set that feeds each source row to a ResultTransform and returns the rows it produces.
	/// A transform can pass a row on unchanged, replace it with several rows, or drop it.
	/// </summary>
	internal sealed class TransformingResultSet : IResultSet
	{
		private SqlParser query;
		private ResultTransform transform;
		private IResultSet source;
		private ColumnInfo[] columns;
		private TransformRow[] pendingRows;
		private TransformEventArgs eventArgs;

		/// <summary>
		/// A single array reused for every source row, so its values are overwritten on the next
		/// read. A transform that keeps a row must copy its values.
		/// </summary>
		private object[] rowBuffer;
		/// <summary>
		/// Position within pendingRows. When pendingRows is null, its value is ignored.
		/// </summary>
		private int pendingIndex;
		private TransformRow currentRow;

		public TransformingResultSet(ResultTransform provider, SqlParser parser, IResultSet result)
		{
			this.query = parser;
			this.transform = provider;
			this.source = result;
			this.eventArgs = new TransformEventArgs(this.query, this.source.GetMetadata());
			this.rowBuffer = new object[this.source.GetMetadata().Length];
		}

		public Boolean Previous()
		{
			Boolean IsPrevious = false;


			return IsPrevious;
		}

		/// <summary>
		/// Queued rows from the last expansion are drained first. For three transformed rows, index
		/// 0 is returned when they are queued, the next two calls return indexes 1 and 2, and the
		/// call after that (index 3) clears the queue and reads the next source row.
		/// </summary>
		public Boolean Next()
		{
			this.currentRow = null;
			if (this.pendingRows != null)
			{
				if ((++this.pendingIndex) < this.pendingRows.Length)
				{
					this.currentRow = this.pendingRows[this.pendingIndex];
					return true;
				}
				this.pendingRows = null;
				this.pendingIndex = (-1);
			}

			if (this.source.Next())
			{
				// One event object is reused across rows, and only the first row allocates a
				// TransformRow.
				if (this.eventArgs.Row == null)
				{
					this.eventArgs.Row = new TransformRow(ReadSourceRow());
				}
				else
				{
					this.eventArgs.Row.Values = ReadSourceRow();
				}

				this.transform.hk(this.eventArgs);

				// Null TransformedRows means the transform left the source row as it is.
				if (this.eventArgs.TransformedRows == null)
				{
					this.currentRow = this.eventArgs.Row;
					return true;
				}

				// An empty array drops the row, and the call moves straight on to the next source
				// row.
				if (this.eventArgs.TransformedRows.Length == 0)
				{
					return Next();
				}

				this.pendingRows = this.eventArgs.TransformedRows;
				this.pendingIndex = 0;
				this.currentRow = this.pendingRows[0];
				return true;
			}

			return false;
		}

		public Boolean Absolute(int index)
		{
			Boolean IsAbs = false;

			return IsAbs;
		}

		public void Close()
		{
			this.source.Close();
		}

		public ColumnInfo[] GetMetadata()
		{
			// Column metadata is computed once, on first request, by calling the transform's hu
			// with the shared event. If the transform supplies no columns, the source metadata is
			// used.
			if (this.columns == null)
			{
				this.transform.hu(this.eventArgs);
				this.columns = (this.eventArgs.TransformedColumns == null ? this.source.GetMetadata() : this.eventArgs.TransformedColumns);
			}

			return this.columns;
		}

		/// <summary>
		/// Reads from the current row, which may be a transformed row whose length differs from the
		/// source row.
		/// </summary>
		public Object GetValue(int columnIndex)
		{
			return this.currentRow.Values[columnIndex];
		}

		public Object GetValue(int columnIndex, int columnType)
		{
			throw new Exception("Transform does not support getting value with specified type");
		}

		public int GetColumnCount()
		{
			try
			{
				// A failing metadata computation is reported as zero columns rather than as an
				// error.
				return GetMetadata().Length;
			}
			catch (Exception err)
			{
				return 0;
			}
		}


		public int GetRowsAffected()
		{
			int RowsAffected = this.source.GetRowsAffected();

			return RowsAffected;
		}

		public void AddNextPageWatcher(INextPageWatcher nextPageWatcher)
		{
		}

		private Object[] ReadSourceRow()
		{
			int rowSize = this.rowBuffer.Length;
			for (int colIndex = 0; colIndex < rowSize; colIndex++)
			{
				this.rowBuffer[colIndex] = this.source.GetValue(colIndex);
			}
			Object[] RowData = this.rowBuffer;

			return RowData;
		}
	}

}

namespace GoogleCalendarProvider
{
	/// <summary>
	/// Combines two transforms. Column metadata passes through both in order, while row events go
	/// only to the first transform in the list.
	/// </summary>
	internal sealed class TransformChain : ResultTransform
	{
		private SimpleList<ResultTransform> sequence;

		public TransformChain(ResultTransform first, ResultTransform second)
		{
			sequence = new SimpleList<ResultTransform>();
			sequence.Add(first);
			sequence.Add(second);
		}

		/// <summary>
		/// Each transform sees the columns produced by the previous one. The result is the last
		/// non-null output, or null when no transform changed the columns; for example, if the
		/// first returns null and the second returns X, the result is X.
		/// </summary>
		public void hu(TransformEventArgs e)
		{
			if (sequence == null)
				return;

			ColumnInfo[] newCols = null;

			TransformEventArgs useArgs = new TransformEventArgs(e.Query, e.Columns);

			var enumerator = sequence.L();
			while (enumerator.MoveNext())
			{
				ResultTransform transformer = enumerator.Current;
				transformer.hu(useArgs);

				if (useArgs.TransformedColumns != null)
				{
					newCols = useArgs.TransformedColumns;
					useArgs = new TransformEventArgs(e.Query, newCols);
				}
				else
				{
					useArgs = new TransformEventArgs(e.Query, useArgs.Columns);
				}
			}

			e.TransformedColumns = newCols;
		}

		/// <summary>
		/// Only the element at index 0 receives the row event. The second transform is not called
		/// here.
		/// </summary>
		public void hk(TransformEventArgs e)
		{
			if (sequence == null)
				return;

			if (0 >= sequence.K())
				return;

			sequence.yO(0).hk(e);
		}
	}
}

namespace GoogleCalendarProvider
{
	/// <summary>
	/// Renames result columns by length limit, normalization and identifier pattern, and leaves row
	/// values untouched (hk does nothing).
	/// </summary>
	internal sealed class ColumnNameTransform : ResultTransform
	{
		private int maxLength;
		private Boolean normalizeColumnNames;
		private String identifierPattern;

		public ColumnNameTransform()
		{
			this.maxLength = 0;
			this.normalizeColumnNames = false;
			this.identifierPattern = null;
		}

		public void SetMaxLength(int maxLength)
		{
			this.maxLength = maxLength;
		}

		public void SetNormalizeColumnNames(Boolean normalizeColumnNames)
		{
			this.normalizeColumnNames = normalizeColumnNames;
		}

		public void SetIdentifierPattern(String identifierPattern)
		{
			this.identifierPattern = identifierPattern;
		}

		/// <summary>
		/// With no setting active, the input array itself is returned as TransformedColumns.
		/// </summary>
		public void hu(TransformEventArgs e)
		{
			Boolean needTransformMeta = this.maxLength > 0 || this.normalizeColumnNames;

			Boolean needTransformColumnName = !StringUtil.IsNullOrEmpty(this.identifierPattern);

			if (needTransformMeta || needTransformColumnName)
			{
				int size = e.Columns.Length;

				e.TransformedColumns = new ColumnInfo[size];

				ColumnNormalizer identifierPatternAdjustor = null;
				CaseInsensitiveMap<String, String> aliasToNameMap = null;
				SqlTable tempTable = null;

				for (int i = 0; i < size; i++)
				{
					ColumnInfo columnInfo = e.Columns[i];
					// An alias, when present, is the starting name; otherwise the column name is.
					String columnName = columnInfo.GetColumnAlias() == null ? columnInfo.GetColumnName() : columnInfo.GetColumnAlias();

					if (needTransformMeta)
					{
						if (aliasToNameMap == null)
						{
							aliasToNameMap = new CaseInsensitiveMap<String, String>();
						}

						if (tempTable == null)
						{
							tempTable = new SqlTable("");
						}

						// The map passed in holds every name produced so far for earlier columns,
						// keyed by the temporary table's full name plus the bracketed normalized
						// name. Each column is therefore resolved against the ones before it.
						columnName = ColumnAliasResolver.o(aliasToNameMap, tempTable, columnName, this.maxLength, this.normalizeColumnNames);

						aliasToNameMap.Put(tempTable.GetFullName() + "[" + StringUtil.my(columnName) + "]", columnName);
					}

					if (needTransformColumnName)
					{
						if (identifierPatternAdjustor == null)
						{
							identifierPatternAdjustor = new ColumnNormalizer(this.identifierPattern);
						}

						// The identifier pattern is applied after the length and normalization
						// step, so it receives the already shortened name.
						columnName = identifierPatternAdjustor.o(columnName);
					}

					// The new metadata keeps the original column name and carries the adjusted
					// name as its alias.
					e.TransformedColumns[i] = MetaInfo.CreateFrom(columnInfo.GetOrdinal(), columnInfo.GetTableName(), columnInfo.GetTableAlias(), columnInfo.GetColumnName(), columnName, columnInfo);
				}
			}
			else
			{
				e.TransformedColumns = e.Columns;
			}
		}

		public void hk(TransformEventArgs e)
		{
		}
	}
}
