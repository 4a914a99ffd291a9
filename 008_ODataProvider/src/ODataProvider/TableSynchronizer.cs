/*
 * Reconciles a destination table held by a DatabaseProviderBase with incoming column metadata,
 * then hands the incoming rows to a writer object. Execute drives one pass. When flagged,
 * SyncColumns fixes the schema by creating, dropping, backing up or altering columns through
 * generated statements. When flagged, WriteRows writes the rows: it may truncate first, and it
 * writes again, under mode 5, any rows the first writer reports as duplicated. A SyncContext holds
 * the resolved columns, the backup object and the table-state flags between these steps and across
 * Execute calls, and WriteRows needs the columns SyncColumns stored there.
 */
using System;
using EvdeFen.Sql;
namespace ODataProvider
{
	/// <summary>
	/// Subclasses can override the hooks, the statement builders and the comparison methods;
	/// everything except the write modes and autoCommit lives in Context.
	/// </summary>
	internal class TableSynchronizer : ll
	{
		/// <summary>
		/// Destination that receives the generated schema statements here and, through the writers,
		/// the row data.
		/// </summary>
		protected internal DatabaseProviderBase Provider;
		/// <summary>
		/// May be null; every logging path in this class checks for null before use.
		/// </summary>
		protected internal ILogger Logger;
		/// <summary>
		/// Null between passes; Execute creates it lazily and discards it only when objBulkInfo.j
		/// is false, so one context can span several Execute calls.
		/// </summary>
		protected internal SyncContext Context;
		/// <summary>
		/// The override wins when non-zero, so 0 means no override; see GetWriteMode.
		/// </summary>
		private int defaultWriteMode, overrideWriteMode;
		/// <summary>
		/// Handed to each writer that WriteRows creates, including the writer that re-applies
		/// duplicated rows.
		/// </summary>
		private bool autoCommit;
		/// <summary>
		/// Uses write mode 1 as the default.
		/// </summary>
		public TableSynchronizer(DatabaseProviderBase objDestProvider, ILogger objLogger)
			: this(objDestProvider, objLogger, 1)
		{
		}
		/// <summary>
		/// The override starts at 0, so GetWriteMode returns intActionOnlyOnce until
		/// SetOverrideMode is given a non-zero value.
		/// </summary>
		public TableSynchronizer(DatabaseProviderBase objDestProvider, ILogger objLogger, int intActionOnlyOnce)
		{
			this.Provider = objDestProvider;
			this.Logger = objLogger;
			this.defaultWriteMode = intActionOnlyOnce;
			this.overrideWriteMode = 0;
			this.Context = null;
			this.autoCommit = true;
		}
		
		/// <summary>
		/// Read when WriteRows creates its writers, so they receive the value current at that
		/// moment.
		/// </summary>
		public void SetAutoCommit(bool value_0)
		{
			this.autoCommit = value_0;
		}
		
		/// <summary>
		/// Example: with default 1 and override 0 this returns 1; after SetOverrideMode(4) it
		/// returns 4 until the override is set back to 0.
		/// </summary>
		public int GetWriteMode()
		{
			return ((0 != (this.overrideWriteMode)) ? this.overrideWriteMode : this.defaultWriteMode);
		}
		
		/// <summary>
		/// Passing 0 clears the override and restores the constructor's mode.
		/// </summary>
		public void SetOverrideMode(int value_0)
		{
			this.overrideWriteMode = value_0;
		}
		
		/// <summary>
		/// Empty virtual hook that subclasses may override.
		/// </summary>
		public virtual void OnTableOpening(SqlTable objSourceTable)
		{
		}
		
		public virtual void OnTableClosing(SqlTable objSourceTable)
		{
		}
		
		/// <summary>
		/// Steps run in this order: create the context if needed, sync columns when
		/// objBulkInfo.q(1), write rows when objBulkInfo.W exceeds 1, then finish the context when
		/// objBulkInfo.j is false. If neither step runs, an empty AlterResult is returned.
		/// </summary>
		public virtual AlterResult Execute(IResultSet objTransferResults, SqlTable objSourceTable, ColumnFlags objBulkInfo)
		{
			if ((this.Context == null))
			{
				this.Context = new SyncContext();
			}
			AlterResult objResult = new AlterResult();
			// Columns are replaced only here, so a later call with q(1) false reuses the columns
			// an earlier call stored in the same context.
			if (objBulkInfo.q(1))
			{
				this.Context.Columns = SyncColumns(this.Context, objSourceTable, objTransferResults.GetMetadata(), objBulkInfo);
			}
			// Example: W of 1 skips writing and leaves only the schema work; 2 or more writes
			// rows.
			if (objBulkInfo.W > 1)
			{
				objResult = WriteRows(objTransferResults, objSourceTable, objBulkInfo);
			}
			// Finishing calls Backup.r with the table once, then clears Backup and Context so the
			// next Execute starts with fresh state.
			if (!objBulkInfo.j)
			{
				if ((this.Context.Backup != null))
				{
					this.Context.Backup.r(objSourceTable);
					this.Context.Backup = null;
				}
				this.Context = null;
			}
			return objResult;
		}
		
		/// <summary>
		/// OptimizeWriteMode does not rewrite mode 4, and mode 4 also bypasses truncation; modes 1
		/// and 2 may become 3.
		/// </summary>
		protected internal virtual AlterResult WriteRows(IResultSet objTransferResults, SqlTable objSourceTable, ColumnFlags objBulkInfo)
		{
			int intActionOnlyOnce = this.GetWriteMode();
			// Truncation needs objBulkInfo.d(1), an existing table, and a table this context did
			// not just create. It runs before the try, so a failure here does not reach the gn
			// call in the catch below.
			if ((4 != (intActionOnlyOnce)))
			{
				if (objBulkInfo.d(1) && Context.TableExists && (!this.Context.TableCreated))
				{
					this.TruncateTable(this.Context, objSourceTable, objBulkInfo);
				}
			}
			try
			{
				// Context.Columns must be set by then, because OptimizeWriteMode enumerates it and
				// a null array would throw.
				if (objBulkInfo.q(2))
				{
					intActionOnlyOnce = OptimizeWriteMode(this.Logger, objSourceTable, this.Context, intActionOnlyOnce);
				}
				// The writer receives this synchronizer through G and the autoCommit flag through
				// b before v transfers the rows with the synchronized columns.
				le objBulkActionDelegate = this.CreateWriter(objBulkInfo, intActionOnlyOnce);
				objBulkActionDelegate.G(this);
				objBulkActionDelegate.b(this.autoCommit);
				AlterResult objResult = objBulkActionDelegate.v(objTransferResults, objSourceTable, this.Context.Columns, objBulkInfo);
				// Rows reported by the first writer are copied into an xw built on the same
				// metadata and written again by a mode 5 writer. Entries that are null or not
				// object arrays are ignored, and if none remain no second writer is created.
				StringDictionary<string, object> objDuplicatedRows = objBulkActionDelegate.b();
				if (null != (objDuplicatedRows) && objDuplicatedRows.q() > 0)
				{
					bool bolHasData = false;
					xw objCachedData = new xw(objTransferResults.GetMetadata());
					foreach (object varRow in objDuplicatedRows.Values)
					{
						if (null != (varRow) && (varRow is Object[]))
						{
							objCachedData.q((object[])varRow);
							bolHasData = true;
						}
					}
					if (bolHasData)
					{
						if (null != (this.Logger))
						{
							this.Logger.Log(DatabaseProviderBase.atb, "", "Starting update the duplicated rows.");
						}
						// The second writer's result is discarded; the method returns the first
						// writer's AlterResult.
						le objUpdateDelegate = this.CreateWriter(objBulkInfo, 5);
						objUpdateDelegate.G(this);
						objUpdateDelegate.b(this.autoCommit);
						objUpdateDelegate.v(objCachedData, objSourceTable, this.Context.Columns, objBulkInfo);
					}
				}
				return objResult;
			}
			catch (Exception)
			{
				// After a failure in optimizing, writing or duplicate handling, Backup.gn is
				// called with the table when a backup exists, and the original exception is
				// rethrown unchanged.
				if ((null != (Context.Backup)))
				{
					Context.Backup.gn(objSourceTable);
				}
				throw;
			}
		}
		
		/// <summary>
		/// Returns the columns the writers should use and records in objBufferInfo whether the
		/// table exists and whether it was created. A failed column lookup counts the same as an
		/// empty one, so the table is then treated as missing.
		/// </summary>
		protected internal virtual ColumnInfo[] SyncColumns(SyncContext objBufferInfo, SqlTable objSourceTable, ColumnInfo[] saSourceColumns, ColumnFlags objBulkInfo)
		{
			bool bolTableExist = true;
			ColumnInfo[] saCachedColumns = null;			
			try
			{
				saCachedColumns = this.Provider.GetColumns(objSourceTable.GetCatalog(), objSourceTable.GetSchema(), objSourceTable.GetName());
			}
			catch (Exception)
			{
				saCachedColumns = null;
			}
			bolTableExist = (null != (saCachedColumns) && saCachedColumns.Length > 0);
			// Mode 4 issues no statements: it only records existence and merges the source and
			// cached column lists in memory.
			if (4 == GetWriteMode())
			{
				objBufferInfo.TableExists = bolTableExist;
				return MergeColumns(saSourceColumns, saCachedColumns, objBulkInfo);
			}
			// With objBulkInfo.b(1), an existing table is dropped when g is 0 and Provider.Y(4)
			// holds, only logged when g is 0 otherwise, or backed up through gS when g is
			// non-zero. Dropping and backing up both mark it missing so the creation branch can
			// rebuild it.
			if (bolTableExist && objBulkInfo.b(1))
			{
				if (objBulkInfo.g == 0)
				{
					if (this.Provider.Y(4))
					{
						DropTable(objSourceTable);
						bolTableExist = false;
					}
					else
					{
						this.LogMessage(DatabaseProviderBase.g, "", "Skipped table dropping operation.", null);
					}
				}
				else
				{
					if (null == (this.Context.Backup))
					{
						objBufferInfo.Backup = new lw(this.Provider, this.Logger);
					}
					this.LogMessage(4, "", "Backup the table '{0}'", new string[] { objSourceTable.GetFullName() });
					objBufferInfo.Backup.gS(objSourceTable);
					bolTableExist = false;
				}
			}
			bool bolStructureModified = false;
			// An existing table is altered only when Provider.Y(2) holds, and a missing one is
			// created only when Provider.Y(1) holds; otherwise the skip is just logged.
			if (bolTableExist)
			{
				if (this.Provider.Y(2)) {
					if (AlterColumns(objSourceTable, saSourceColumns, saCachedColumns, objBulkInfo)) {
						bolStructureModified = true;
					}
				}
				else
				{
					this.LogMessage(DatabaseProviderBase.g, "", "Skipped table schema alteration operation.", null);
				}
			}
			else if (this.Provider.Y(1)) {
				// CreateTable returns the same table object it was given.
				objSourceTable = CreateTable(objSourceTable, saSourceColumns);
				bolStructureModified = true;
				bolTableExist = true;
				objBufferInfo.TableCreated = true;
			}
			else
			{
				this.LogMessage(DatabaseProviderBase.g, "", "Skipped table creation operation.", null);
			}
			objBufferInfo.TableExists = bolTableExist;
			// After any structural change the column list is read again, so the result reflects
			// the table as the provider now reports it.
			if (bolStructureModified)
			{
				saCachedColumns = this.Provider.GetColumns(objSourceTable.GetCatalog(), objSourceTable.GetSchema(), objSourceTable.GetName());
			}
			// Trace for an empty lookup: with Provider.Y(1) false and three source columns, the
			// source columns are returned; with Y(1) true, or with no source columns, the
			// exception below is thrown.
			if (null == (saCachedColumns) || saCachedColumns.Length == 0)
			{
				if (false == (this.Provider.Y(1) || null == (saSourceColumns) || saSourceColumns.Length <= 0))
				{
					return saSourceColumns;
				}
				else
				{
					throw new Exception(StringHelper.Format("Unable to retrieve the column information of '{0}' table from '{1}' cache provider.", new string[] { objSourceTable.GetName(), this.Provider.UD() }));
				}
			}
			return saCachedColumns;
		}
		
		/// <summary>
		/// Backs up first when objBulkInfo.g is non-zero, reusing an existing Backup or creating an
		/// lr. Truncated is set only after ly.W returns, so OptimizeWriteMode sees it only for a
		/// truncation that completed.
		/// </summary>
		protected internal void TruncateTable(SyncContext objBufferInfo, SqlTable objSourceTable, ColumnFlags objBulkInfo)
		{
			if (0 != (objBulkInfo.g))
			{
				if (null == (objBufferInfo.Backup))
				{
					objBufferInfo.Backup = new lr(this.Provider, this.Logger);
				}
				this.LogMessage(4, "", "Backup the table '{0}'", new string[] { objSourceTable.GetFullName() });
				objBufferInfo.Backup.gS(objSourceTable);
				this.LogMessage(4, "", "Truncate the table '{0}'.", new string[] { objSourceTable.GetFullName() });
			}
			try
			{
				ly.W(this.Provider, objSourceTable);
				objBufferInfo.Truncated = true;
			}
			catch (Exception)
			{
				// The failure is logged and rethrown, leaving Truncated false.
				this.LogMessage(4, "", "Unable to truncate the table '{0}'.", new string[] { objSourceTable.GetFullName() });
				throw;
			}
		}
		
		/// <summary>
		/// Builds a create-table statement with every column forced nullable, using the builder
		/// created for "Sqlite", then logs and executes it. A null table or an empty column list
		/// throws before any query is built.
		/// </summary>
		protected internal virtual SqlTable CreateTable(SqlTable objSourceTable, ColumnInfo[] saSourceColumns)
		{
			if (null == (objSourceTable) || null == (saSourceColumns) || saSourceColumns.Length < 1)
			{
				throw new Exception("Lack of table name or the column information for creating table.");
			}
			SqlCollection<SqlColumnDefinition> objColumnList = new SqlCollection<SqlColumnDefinition>();
			for (int index = 0; index < saSourceColumns.Length; index++)
			{
				ColumnInfo objColumn = saSourceColumns[index];
				SqlColumnDefinition objColumnDef = CIr.N(objColumn);
				objColumnDef.IsNullable = true;
				objColumnList.Add(objColumnDef);
			}
			SqlCreateTableStatement objStmt = new SqlCreateTableStatement();
			objStmt.SetTable(objSourceTable);
			objStmt.SetColumnDefinition(objColumnList);
			SqlBuilder objBuilder = SqlBuilder.CreateBuilder("Sqlite");
			SQLQuery query = new SQLQuery(SqlParser.Parse(objBuilder.Build(objStmt)), 1);
			TableSynchronizer.LogQuery(this.Logger, 4, query.GetQuery(), null);
			IResultSet objResults = null;
			try
			{
				// The result set is closed in finally, and errors from Close are swallowed so they
				// cannot replace an exception already thrown by ExecuteQuery.
				objResults = this.Provider.ExecuteQuery(query, new QueryParameterCollection(), 0);
			}
			finally
			{
				if ((objResults != null))
				{
					try
					{
						objResults.Close();
					}
					catch (Exception)
					{
					}
				}
			}
			return objSourceTable;
		}
		
		/// <summary>
		/// Builds the drop statement through SetStatement and the parameterless Build, logs it, and
		/// executes it with an empty parameter collection; close errors are ignored as in
		/// CreateTable.
		/// </summary>
		protected internal virtual void DropTable(SqlTable objSourceTable)
		{
			SqlDropStatement objStmt = new SqlDropStatement();
			objStmt.SetTable(objSourceTable);
			SqlBuilder objBuilder = SqlBuilder.CreateBuilder();
			objBuilder.SetStatement(objStmt);
			SQLQuery query = new SQLQuery(SqlParser.Parse(objBuilder.Build()), 1);
			TableSynchronizer.LogQuery(this.Logger, 4, query.GetQuery(), null);
			IResultSet objResults = null;
			try
			{
				objResults = this.Provider.ExecuteQuery(query, new QueryParameterCollection(), 0);
			}
			finally
			{
				if ((objResults != null))
				{
					try
					{
						objResults.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}
		
		/// <summary>
		/// Returns true when at least one column was added, renamed or had its type or size
		/// changed; dropped columns leave the result unchanged. Any failed statement is logged and
		/// rethrown, ending the pass.
		/// </summary>
		protected internal virtual bool AlterColumns(SqlTable objSourceTable, ColumnInfo[] saSourceColumns, ColumnInfo[] saCachedColumns, ColumnFlags objBulkInfo)
		{
			if ((null == (saSourceColumns) || null == (saCachedColumns)))
			{
				return false;
			}
			bool bolModified = false;
			// objBulkInfo.O becomes the cs argument used for every name comparison.
			ColumnMatchResult objDiffSet = MatchColumns(saSourceColumns, saCachedColumns, objBulkInfo.O);
			foreach (ColumnInfo objColumnInfo in objDiffSet.AddedColumns)
			{
				if (null != (Logger))
				{
					this.Logger.Log(DatabaseProviderBase.atb, "", "Column [{0}] can't be found in the cache.", new string[] { objColumnInfo.GetColumnAlias() });
				}
				// Without objBulkInfo.b(2), a new source column aborts the whole synchronization
				// instead of being skipped.
				if (!objBulkInfo.b(2))
				{
					throw ErrorFactory2.Create("", "Unable to cache data. The table schema has been modified.");
				}
				try
				{
					this.AddColumn(objSourceTable, objColumnInfo);
					if ((null != (this.Logger)))
					{
						this.Logger.Log(DatabaseProviderBase.atb, "", "The column [{0}] has been added to the schema.", new string[] { objColumnInfo.GetColumnAlias() });
					}
					bolModified = true;
				}
				catch (Exception objEx)
				{
					if ((null != (this.Logger)))
					{
						this.Logger.Log(DatabaseProviderBase.f, "", "Unable to add the column [{0}] to the schema. {1}", new string[] { objColumnInfo.GetColumnAlias(), StringHelper.GetMessage(objEx) });
					}
					throw;
				}
			}
			// Each entry is checked against the values CompareColumn ORs together: 4 for the name
			// test, 2 for data type, 1 for size.
			foreach (lh objDiffInfo in objDiffSet.ChangedColumns)
			{
				ColumnInfo objCachedColumn = objDiffInfo.f;
				if (objDiffInfo.G(4))
				{
					if ((null != (this.Logger)))
					{
						this.Logger.Log(DatabaseProviderBase.atb, "", "Column name [{0}] does not match the name [{1}] found in the cache.", new string[] { objDiffInfo.C.GetColumnAlias(), objDiffInfo.f.GetColumnName() });
					}
					// The continue also skips the type and size checks for this column, not just
					// the rename.
					if (!objBulkInfo.b(8))
					{
						if ((null != (this.Logger)))
						{
							this.Logger.Log(DatabaseProviderBase.g, "", "Skip the rename operation for column [{0}].", new string[] { objDiffInfo.f.GetColumnName() });
						}
						continue;
					}
					try
					{
						this.RenameColumn(objSourceTable, objDiffInfo.f, objDiffInfo.C);
						// The working copy is rebuilt with the new alias as both name and alias,
						// so a later ChangeColumnType in this iteration targets the renamed
						// column.
						objCachedColumn = ColumnInfo.CreateFrom(objCachedColumn, objCachedColumn.GetOrdinal(), objCachedColumn.GetCatalogName(), objCachedColumn.GetSchemaName(), objCachedColumn.GetTableName(), objCachedColumn.GetTableAlias(),
						                                        objDiffInfo.C.GetColumnAlias(), objDiffInfo.C.GetColumnAlias(), objCachedColumn.GetDataType(), objCachedColumn.GetBinaryDataType(),
						                                        objCachedColumn.GetColumnSize(), objCachedColumn.GetPrecision(), objCachedColumn.GetScale(), objCachedColumn.GetIsDbGenerated(), objCachedColumn.GetIsOwnedByDB(),
						                                        objCachedColumn.GetIsHidden(), objCachedColumn.GetIsNullable(), objCachedColumn.GetIsReadonly(), objCachedColumn.GetIsKey(), objCachedColumn.GetIsAutoIncrement(), objCachedColumn.GetDescription(), objCachedColumn.GetReference());
						if ((null != (this.Logger)))
						{
							this.Logger.Log(DatabaseProviderBase.atb, "", "The column [{0}] has been modify from the schema.", new string[] { objDiffInfo.C.GetColumnAlias() });
						}
						bolModified = true;
					}
					catch (Exception objEx)
					{
						if ((null != (this.Logger)))
						{
							this.Logger.Log(DatabaseProviderBase.f, "", "Unable to modify the column [{0}] from the schema. {1}", new string[] { objDiffInfo.C.GetColumnAlias(), StringHelper.GetMessage(objEx) });
						}
						throw;
					}
				}
				// Type and size are handled as alternatives: a size difference is acted on only
				// when the type check did not fire, and both cases call ChangeColumnType.
				if (objDiffInfo.G(2))
				{
					if ((null != (this.Logger)))
					{
						this.Logger.Log(DatabaseProviderBase.atb, "", "Column [{0}] data type ({1}) mismatches to the data type found in the cache ({2}).", new string[] { objDiffInfo.C.GetColumnAlias(), objDiffInfo.C.GetDataType() + "", objDiffInfo.f.GetDataType() + "" });
					}
					if (!objBulkInfo.b(32))
					{
						if ((null != (this.Logger)))
						{
							this.Logger.Log(DatabaseProviderBase.g, "", "Skip the data type alteration for column [{0}].", new string[] { objDiffInfo.f.GetColumnName() });
						}
					}
					else 
					{
						try
						{
							this.ChangeColumnType(objSourceTable, objCachedColumn, objDiffInfo.C);
							if ((null != (this.Logger)))
							{
								this.Logger.Log(DatabaseProviderBase.atb, "", "The column [{0}] data type has been modified from the schema.", new string[] { objDiffInfo.C.GetColumnAlias() });
							}
							bolModified = true;
						}
						catch (Exception objEx)
						{
							if ((null != (this.Logger)))
							{
								this.Logger.Log(DatabaseProviderBase.f, "", "Unable to modify the column [{0}] data type from the schema. {1}", new string[] { objDiffInfo.C.GetColumnAlias(), StringHelper.GetMessage(objEx) });
							}
							throw;
						}
					}
				}
				else if (objDiffInfo.G(1))
				{
					if ((null != (this.Logger)))
					{
						this.Logger.Log(DatabaseProviderBase.g, "", "Column [{0}] size ({1}) mismatches the column size found in the cache ({2}).", new string[] { objDiffInfo.C.GetColumnAlias(), objDiffInfo.C.GetColumnSize() + "", objDiffInfo.f.GetColumnSize() + "" });
					}
					if (!objBulkInfo.b(16))
					{
						if ((null != (this.Logger)))
						{
							this.Logger.Log(DatabaseProviderBase.g, "", "Skip the column size alteration for column [{0}].", new string[] { objDiffInfo.f.GetColumnName() });
						}
					}
					else 
					{
						try
						{
							this.ChangeColumnType(objSourceTable, objCachedColumn, objDiffInfo.C);
							if ((null != (this.Logger)))
							{
								this.Logger.Log(DatabaseProviderBase.atb, "", "The column [{0}] size has been modify from the schema.", new string[] { objDiffInfo.C.GetColumnAlias() });
							}
							bolModified = true;
						}
						catch (Exception objEx)
						{
							if ((null != (this.Logger)))
							{
								this.Logger.Log(DatabaseProviderBase.f, "", "Unable to modify the column [{0}] size from the schema. {1}", new string[] { objDiffInfo.C.GetColumnAlias(), StringHelper.GetMessage(objEx) });
							}
							throw;
						}
					}
				}
			}
			// These are cached columns that no source column matched by alias or by name.
			foreach (ColumnInfo objExtraDiffInfo in objDiffSet.RemovedColumns)
			{
				if (null != (this.Logger))
				{
					this.Logger.Log(DatabaseProviderBase.atb, "", "Column [{0}] in the cache can't be found from the schema.", new string[] { objExtraDiffInfo.GetColumnName() });
				}
				// Dropping needs objBulkInfo.b(4); without it the column stays in the table and is
				// only logged.
				if (!objBulkInfo.b(4))
				{
					if ((null != (this.Logger)))
					{
						this.Logger.Log(DatabaseProviderBase.g, "", "Skip the drop column operation for column [{0}].", new string[] { objExtraDiffInfo.GetColumnName() });
					}
				}
				else 
				{
					try
					{
						this.DropColumn(objSourceTable, objExtraDiffInfo);
						if ((null != (this.Logger)))
						{
							this.Logger.Log(DatabaseProviderBase.atb, "", "The column [{0}] has been drop from the schema.", new string[] { objExtraDiffInfo.GetColumnAlias() });
						}
					}
					catch (Exception objEx)
					{
						if ((null != (this.Logger)))
						{
							this.Logger.Log(DatabaseProviderBase.f, "", "Unable to drop the column [{0}] from the schema. {1}", new string[] { objExtraDiffInfo.GetColumnAlias(), StringHelper.GetMessage(objEx) });
						}
						throw;
					}
				}
			}
			return bolModified;
		}
		
		/// <summary>
		/// Adds one nullable column built by CIr.N, using the "Sqlite" builder; a null table or
		/// column throws before any statement is built.
		/// </summary>
		protected internal virtual void AddColumn(SqlTable objSourceTable, ColumnInfo objMissingCachedColumnInfo)
		{
			if (null == (objSourceTable) || null == (objMissingCachedColumnInfo))
			{
				throw new Exception("Lack of table name or the column information for adding column.");
			}
			SqlCollection<SqlColumnDefinition> objColumnList = new SqlCollection<SqlColumnDefinition>();
			SqlColumnDefinition objColumnDef = CIr.N(objMissingCachedColumnInfo);
			objColumnDef.IsNullable = true;
			objColumnList.Add(objColumnDef);
			AddColumnAction objAction = new AddColumnAction(objColumnList, false, false);
			SqlAlterTableStatement objStmt = new SqlAlterTableStatement(false, objAction);
			objStmt.SetTable(objSourceTable);
			SqlBuilder objBuilder = SqlBuilder.CreateBuilder("Sqlite");
			SQLQuery query = new SQLQuery(SqlParser.Parse(objBuilder.Build(objStmt)), 1);
			TableSynchronizer.LogQuery(this.Logger, 4, query.GetQuery(), null);
			IResultSet objResults = null;
			try
			{
				objResults = this.Provider.ExecuteQuery(query, new QueryParameterCollection(), 0);
			}
			finally
			{
				if ((objResults != null))
				{
					try
					{
						objResults.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}
		
		/// <summary>
		/// Keeps the cached column's name but takes data type, size and scale from the source
		/// column; size and scale become strings by concatenation, so 255 and 0 become "255" and
		/// "0".
		/// </summary>
		protected internal virtual void ChangeColumnType(SqlTable objSourceTable, ColumnInfo objOldCachedColumnInfo, ColumnInfo objNewSourceColumnInfo)
		{
			if (null == (objSourceTable) || null == (objOldCachedColumnInfo) || null == (objNewSourceColumnInfo))
			{
				throw new Exception("Lack of the table name or the column information for changing column data type or column size or scale.");
			}
			SqlCollection<SqlColumnDefinition> objColumnList = new SqlCollection<SqlColumnDefinition>();
			SqlColumnDefinition objColumnDef = new SqlColumnDefinition();
			objColumnDef.ColumnName = objOldCachedColumnInfo.GetColumnName();
			objColumnDef.DataType = SqlUtilities.GetSqlType(objNewSourceColumnInfo.GetDataType());
			objColumnDef.ColumnSize = objNewSourceColumnInfo.GetColumnSize() + "";
			objColumnDef.Scale = objNewSourceColumnInfo.GetScale() + "";
			objColumnList.Add(objColumnDef);
			AlterColumnAction objAction = new AlterColumnAction(objColumnList);
			SqlAlterTableStatement objStmt = new SqlAlterTableStatement();
			objStmt.SetTable(objSourceTable);
			objStmt.SetAlterTableAction(objAction);
			SqlBuilder objBuilder = SqlBuilder.CreateBuilder();
			objBuilder.SetStatement(objStmt);
			SQLQuery query = new SQLQuery(SqlParser.Parse(objBuilder.Build()), 1);
			TableSynchronizer.LogQuery(this.Logger, 4, query.GetQuery(), null);
			IResultSet objResults = null;
			try
			{
				objResults = this.Provider.ExecuteQuery(query, new QueryParameterCollection(), 0);
			}
			finally
			{
				if ((objResults != null))
				{
					try
					{
						objResults.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}
		
		/// <summary>
		/// Renames from the cached column's name to the source column's alias.
		/// </summary>
		protected internal virtual void RenameColumn(SqlTable objSourceTable, ColumnInfo objOldCachedColumnInfo, ColumnInfo objNewSourceColumnInfo)
		{
			if (null == (objSourceTable) || null == (objOldCachedColumnInfo) || null == (objNewSourceColumnInfo))
			{
				throw new Exception("Lack of the table name or the column information for changing column name.");
			}
			SqlColumn objOldCol = new SqlGeneralColumn(objOldCachedColumnInfo.GetColumnName());
			SqlColumn objNewCol = new SqlGeneralColumn(objNewSourceColumnInfo.GetColumnAlias());
			ReNameColumnAction objAction = new ReNameColumnAction(objOldCol, objNewCol);
			SqlAlterTableStatement objStmt = new SqlAlterTableStatement();
			objStmt.SetTable(objSourceTable);
			objStmt.SetAlterTableAction(objAction);
			SqlBuilder objBuilder = SqlBuilder.CreateBuilder();
			objBuilder.SetStatement(objStmt);
			SQLQuery query = new SQLQuery(SqlParser.Parse(objBuilder.Build()), 1);
			IResultSet objResults = null;
			try
			{
				objResults = this.Provider.ExecuteQuery(query, new QueryParameterCollection(), 0);
			}
			finally
			{
				if ((objResults != null))
				{
					try
					{
						objResults.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}
		
		/// <summary>
		/// Reads the column name before validating, then rejects a null table or a name for which
		/// StringHelper.GD returns true.
		/// </summary>
		protected internal virtual void DropColumn(SqlTable objSourceTable, ColumnInfo objCachedColumnInfo)
		{
			string strColName = objCachedColumnInfo.GetColumnName();
			if (null == (objSourceTable) || StringHelper.GD(strColName))
			{
				throw new Exception("Lack of the table name or the column name for dropping column.");
			}
			SqlColumnDefinition objColumnDef = new SqlColumnDefinition();
			SqlCollection<SqlColumnDefinition> objDropColumnList = new SqlCollection<SqlColumnDefinition>();
			objDropColumnList.Add(objColumnDef);
			objColumnDef.ColumnName = strColName;
			DropColumnAction objAction = new DropColumnAction(objDropColumnList, false);
			SqlAlterTableStatement objStmt = new SqlAlterTableStatement(false, objAction);
			objStmt.SetTable(objSourceTable);
			SqlBuilder objBuilder = SqlBuilder.CreateBuilder("Sqlite");
			SQLQuery query = new SQLQuery(SqlParser.Parse(objBuilder.Build(objStmt)), 1);
			TableSynchronizer.LogQuery(this.Logger, 4, query.GetQuery(), null);
			IResultSet objResults = null;
			try
			{
				objResults = this.Provider.ExecuteQuery(query, new QueryParameterCollection(), 0);
			}
			finally
			{
				if ((objResults != null))
				{
					try
					{
						objResults.Close();
					}
					catch (Exception)
					{
					}
				}
			}
		}
		
		/// <summary>
		/// Returns 2 when the data types differ and 0 otherwise, so the result can be ORed into
		/// CompareColumn's flag.
		/// </summary>
		protected internal virtual int CompareDataType(ColumnInfo objInfo1, ColumnInfo objInfo2)
		{
			if ((objInfo1.GetDataType() != objInfo2.GetDataType()))
			{
				return 2;
			}
			else
			{
				return  0;
			}
		}
		
		/// <summary>
		/// A size difference counts only when the first column's data type is 16 and its size is
		/// larger. Example: 100 against a cached 50 gives 1; 50 against 100 gives 0, so shrinking
		/// is not reported.
		/// </summary>
		protected internal virtual int CompareColumnSize(ColumnInfo objInfo1, ColumnInfo objInfo2)
		{
			if ((objInfo1.GetDataType() == 16))
			{
				if ((objInfo1.GetColumnSize() > objInfo2.GetColumnSize()))
				{
					return 1;
				}
				else
				{
					return  0;
				}
			}
			else
			{
				return  0;
			}
		}
		
		/// <summary>
		/// Merges the three checks into one set of bits. Example: a name mismatch plus a type
		/// change gives 4 | 2 = 6, and the size check can add 1 on its own, so 7 is possible.
		/// </summary>
		protected internal virtual lh CompareColumn(ColumnInfo objLocalInfo, ColumnInfo objCachedInfo, bool cs)
		{
			int intDiffFlag = 0;
			string strLocalColumnName = objLocalInfo.GetColumnName();
			string strLocalColumnAlias = objLocalInfo.GetColumnAlias();
			string strCachedColumnName = objCachedInfo.GetColumnName();			
			// This works out to: bit 4 is set when ly.c returns false for the local alias against
			// the cached name and true for the local name against the cached name.
			if (false == (ly.c(strLocalColumnAlias, strCachedColumnName, cs)
			        || ly.c(strLocalColumnName, strCachedColumnName, cs) == false))
			{
				intDiffFlag |= 4;
			}
			intDiffFlag |= CompareDataType(objLocalInfo, objCachedInfo);
			intDiffFlag |= CompareColumnSize(objLocalInfo, objCachedInfo);
			return new lh(objLocalInfo, objCachedInfo, intDiffFlag);
		}
		
		/// <summary>
		/// Null-safe wrapper so callers need not check Logger themselves.
		/// </summary>
		protected internal void LogMessage(int intLevel, string strAdapter, string strMsg, string[] saArgs)
		{
			if ((null != (this.Logger)))
			{
				this.Logger.Log(intLevel, strAdapter, strMsg, saArgs);
			}
		}
		
		/// <summary>
		/// Writes each parameter as name='value', with a comma before an entry when objSB.X() is
		/// positive. Unnamed parameters get "p" plus their 1-based position, and null values appear
		/// as NULL inside the quotes. A null collection yields the empty builder's text.
		/// </summary>
		protected internal static string FormatParameters(QueryParameterCollection objParams)
		{
			CamlStringBuilder objSB = new CamlStringBuilder();
			if ((null != (objParams)))
			{
				int intCount = 1;
				foreach (QueryParameter objParam in objParams)
				{
					if (objSB.X() > 0)
					{
						objSB.vQ(",");
					}
					// The counter advances for named parameters too, so an unnamed third parameter
					// is p3 whatever the others are called.
					string strName = objParam.GetName() == null ? "p" + intCount : objParam.GetName();
					string strValue = objParam.GetValueAsString();
					if (null == (strValue))
					{
						strValue = "NULL";
					}
					objSB.vQ(strName).vQ("=").vQ("'").vQ(strValue).vQ("'");
					intCount ++;
				}
			}
			return objSB.ToString();
		}
		
		/// <summary>
		/// Nothing is logged when the logger or the parser is null; the Args part is added only
		/// when StringHelper.GD returns false for the formatted parameters.
		/// </summary>
		protected internal static void LogQuery(ILogger objLogger, int intLevel, SqlParser objParser, QueryParameterCollection objParams)
		{
			if ((null != (objLogger) && null != (objParser)))
			{
				CamlStringBuilder objSB = new CamlStringBuilder();
				objSB.vQ(MessageFormatter2.O("Executing cache query: [{0}]", new object[] { objParser.GetOriginal() }));
				string strParams = TableSynchronizer.FormatParameters(objParams);
				if (false == StringHelper.GD(strParams))
				{
					objSB.vQ(" ").vQ(MessageFormatter2.O("Args: [{0}].", new object[] { strParams }));
				}
				objLogger.Log(intLevel, "", objSB.ToString());
			}
		}
		
		/// <summary>
		/// Changes only modes 1 and 2. They become 3 when this context created or truncated the
		/// table, or when no column in Columns is marked as a key. Example: mode 2 on an existing,
		/// untouched table with a key column stays 2.
		/// </summary>
		private static int OptimizeWriteMode(ILogger objLogger, SqlTable objSourceTable, SyncContext objBufferInfo, int intActionOnlyOnce)
		{
			if ((intActionOnlyOnce == 1) || (intActionOnlyOnce == 2))
			{
				if (objBufferInfo.TableCreated || objBufferInfo.Truncated)
				{
					return 3;
				}
				bool bolHasKeys = false;
				foreach (ColumnInfo objColumn in objBufferInfo.Columns)
				{
					if (objColumn.GetIsKey())
					{
						bolHasKeys = true;
						break;
					}
				}
				if (!bolHasKeys)
				{
					if ((null != (objLogger)))
					{
						objLogger.Log(DatabaseProviderBase.atb, "", "Optimize the action to Insert Only since there's no primary key found in the table '" + objSourceTable.GetFullName('[', ']') + "'");
					}
					return 3;
				}
			}
			return intActionOnlyOnce;
		}
		
		/// <summary>
		/// For each source column, looks up the cached column by alias first and then by name
		/// through ly.m, where -1 means not found. Matched pairs go through CompareColumn and are
		/// kept only when their w is positive, and unmatched source columns become AddedColumns.
		/// </summary>
		private ColumnMatchResult MatchColumns(ColumnInfo[] saSourceColumns, ColumnInfo[] saCachedColumns, bool cs)
		{
			ValueList<ColumnInfo> objMissingCachedColumnList = new ValueList<ColumnInfo>();
			ValueList<lh> objDiffSchemaColumnList = new ValueList<lh>();					   
			// The resolver starts from the full cached list; matched cached columns are passed to
			// G, and W() then supplies RemovedColumns.
			ColumnResolver objCloneCacheList = new ColumnResolver(saCachedColumns);
			foreach (ColumnInfo objSourceInfo in saSourceColumns)
			{
				int intRef = ly.m(saCachedColumns, objSourceInfo.GetColumnAlias(), cs);
				if (-1 == intRef)
				{
					intRef = ly.m(saCachedColumns, objSourceInfo.GetColumnName(), cs);
				}
				if (intRef > -1)
				{
					ColumnInfo objCachedInfo = saCachedColumns[intRef];
					lh objDiffInfo = this.CompareColumn(objSourceInfo, objCachedInfo, cs);
					objCloneCacheList.G(objCachedInfo);	//MARK AS SYNCHED
					if (objDiffInfo.w > 0)
					{
						objDiffSchemaColumnList.Add(objDiffInfo);
					}
				} else
				{
					objMissingCachedColumnList.Add(objSourceInfo);
				}
			}
			ColumnMatchResult objResult = new ColumnMatchResult();
			objResult.AddedColumns = objMissingCachedColumnList.O();
			objResult.ChangedColumns = objDiffSchemaColumnList.O();
			objResult.RemovedColumns = objCloneCacheList.W();
			return objResult;
		}
		
		/// <summary>
		/// Under objBulkInfo.q(2) the writer class follows the mode from 1 through 5, and any other
		/// mode throws. Otherwise q(4) gives lf whatever the mode, and with neither flag an
		/// exception is thrown.
		/// </summary>
		private le CreateWriter(ColumnFlags objBulkInfo, int intActionOnlyOnce)
		{
			if (objBulkInfo.q(2))
			{
				switch(intActionOnlyOnce)
				{
					case 1:
						return new lb(this.Provider, this.Logger);
					case 2:
						return new lU(this.Provider, this.Logger);
					case 3:
						return new lP(this.Provider, this.Logger);
					case 4:
						return new lm(this.Provider, this.Logger);
					case 5:
						return new ld(this.Provider, this.Logger);
					default:
						throw new Exception("Unable the transfer rows because the 'Bulk Write Mode' is not supported.");
				}
			}
			else if (objBulkInfo.q(4))
			{
				return new lf(this.Provider, this.Logger);
			}
			else
			{
				throw new Exception("Unable the transfer rows because the 'Bulk Transfer Action' is not supported.");
			}
		}
		
		/// <summary>
		/// Mode 4 counterpart of AlterColumns: it applies the same permission flags to an in-memory
		/// copy of the cached columns instead of issuing statements, and returns that copy. A
		/// missing or empty cache returns the source columns unchanged.
		/// </summary>
		private ColumnInfo[] MergeColumns(ColumnInfo[] saSourceColumns, ColumnInfo[] saCachedColumns, ColumnFlags objBulkInfo)
		{
			if (null == (saCachedColumns) || saCachedColumns.Length == 0)
			{
				return saSourceColumns;
			}
			ColumnMatchResult objDiffSet = this.MatchColumns(saSourceColumns, saCachedColumns, objBulkInfo.O);
			// A fresh resolver, separate from the one inside MatchColumns, so the cached list
			// starts complete here.
			ColumnResolver objCloneCacheList = new ColumnResolver(saCachedColumns);
			foreach (ColumnInfo objColumnInfo in objDiffSet.AddedColumns)
			{
				if(!objBulkInfo.b(2))
				{
					throw ErrorFactory2.Create("", "Unable to cache data. The table schema has been modified.");
				}
				objCloneCacheList.Y(objColumnInfo);
			}
			foreach (lh objDiffInfo in objDiffSet.ChangedColumns)
			{
				if (objDiffInfo.G(4))
				{
					// As in AlterColumns, a disallowed rename also skips type and size handling
					// for this column.
					if (!objBulkInfo.b(8))
					{
						continue;
					}
					ColumnInfo objSourceInfo = objDiffInfo.f;
					int intIndex = objCloneCacheList.O(objSourceInfo);
					if (intIndex > -1)
					{
						// The replacement takes objDiffInfo.f's alias as both name and alias; its
						// other properties stay the same.
						objCloneCacheList.Y(intIndex, ColumnInfo.CreateFrom(objSourceInfo, objSourceInfo.GetOrdinal(), objSourceInfo.GetCatalogName(), objSourceInfo.GetSchemaName(), objSourceInfo.GetTableName(), objSourceInfo.GetTableAlias(),
						                                                    objDiffInfo.f.GetColumnAlias(), objDiffInfo.f.GetColumnAlias(), objSourceInfo.GetDataType(), objSourceInfo.GetBinaryDataType(),
						                                                    objSourceInfo.GetColumnSize(), objSourceInfo.GetPrecision(), objSourceInfo.GetScale(), objSourceInfo.GetIsDbGenerated(), objSourceInfo.GetIsOwnedByDB(),
						                                                    objSourceInfo.GetIsHidden(), objSourceInfo.GetIsNullable(), objSourceInfo.GetIsReadonly(), objSourceInfo.GetIsKey(), objSourceInfo.GetIsAutoIncrement(), objSourceInfo.GetDescription(), objSourceInfo.GetReference()));
					}
				}
				if ((objDiffInfo.G(2)))
				{
					if (!objBulkInfo.b(32))
					{
						continue;
					}
					ColumnInfo objSourceInfo = objDiffInfo.f;
					int intIndex = objCloneCacheList.O(objSourceInfo);
					if (intIndex > -1)
					{
						// Data type, binary type, size, precision and scale come from
						// objDiffInfo.C; every other property stays from objDiffInfo.f.
						objCloneCacheList.Y(intIndex, ColumnInfo.CreateFrom(objSourceInfo, objSourceInfo.GetOrdinal(), objSourceInfo.GetCatalogName(), objSourceInfo.GetSchemaName(), objSourceInfo.GetTableName(), objSourceInfo.GetTableAlias(),
						                                                    objSourceInfo.GetColumnName(), objSourceInfo.GetColumnAlias(), objDiffInfo.C.GetDataType(), objDiffInfo.C.GetBinaryDataType(),
						                                                    objDiffInfo.C.GetColumnSize(), objDiffInfo.C.GetPrecision(), objDiffInfo.C.GetScale(), objSourceInfo.GetIsDbGenerated(), objSourceInfo.GetIsOwnedByDB(),
						                                                    objSourceInfo.GetIsHidden(), objSourceInfo.GetIsNullable(), objSourceInfo.GetIsReadonly(), objSourceInfo.GetIsKey(), objSourceInfo.GetIsAutoIncrement(), objSourceInfo.GetDescription(), objSourceInfo.GetReference()));
					}
				}
				else if ((objDiffInfo.G(1)))
				{
					if (!objBulkInfo.b(16))
					{
						continue;
					}
					ColumnInfo objSourceInfo = objDiffInfo.f;
					int intIndex = objCloneCacheList.O(objSourceInfo);
					if (intIndex > -1)
					{
						// Only the column size comes from objDiffInfo.C.
						objCloneCacheList.Y(intIndex, ColumnInfo.CreateFrom(objSourceInfo, objSourceInfo.GetOrdinal(), objSourceInfo.GetCatalogName(), objSourceInfo.GetSchemaName(), objSourceInfo.GetTableName(), objSourceInfo.GetTableAlias(),
						                                                    objSourceInfo.GetColumnName(), objSourceInfo.GetColumnAlias(), objSourceInfo.GetDataType(), objSourceInfo.GetBinaryDataType(),
						                                                    objDiffInfo.C.GetColumnSize(), objSourceInfo.GetPrecision(), objSourceInfo.GetScale(), objSourceInfo.GetIsDbGenerated(), objSourceInfo.GetIsOwnedByDB(),
						                                                    objSourceInfo.GetIsHidden(), objSourceInfo.GetIsNullable(), objSourceInfo.GetIsReadonly(), objSourceInfo.GetIsKey(), objSourceInfo.GetIsAutoIncrement(), objSourceInfo.GetDescription(), objSourceInfo.GetReference()));
					}
				}
			}
			foreach (ColumnInfo objInfo in objDiffSet.RemovedColumns)
			{
				if(!objBulkInfo.b(4))
				{
					continue;
				}
				// Without objBulkInfo.b(4) the cached column stays in the returned list.
				objCloneCacheList.G(objInfo);
			}
			return objCloneCacheList.W();
		}
		
		/// <summary>
		/// Output of MatchColumns: source columns with no cached match, cached columns that no
		/// source column matched, and matched pairs whose comparison flag is non-zero.
		/// </summary>
		internal sealed class ColumnMatchResult
		{
			public ColumnInfo[] AddedColumns;
			public ColumnInfo[] RemovedColumns;
			public lh[] ChangedColumns;
		}
		
		/// <summary>
		/// Per-pass state shared by SyncColumns, TruncateTable, WriteRows and OptimizeWriteMode.
		/// </summary>
		internal sealed class SyncContext
		{
			/// <summary>
			/// Set when SyncColumns or TruncateTable takes a backup; Execute calls r on it and
			/// clears it at the end of a pass.
			/// </summary>
			public lN Backup = null;
			public ColumnInfo[] Columns = null;
			/// <summary>
			/// TableCreated and Truncated make OptimizeWriteMode switch modes 1 and 2 to 3, and
			/// TableCreated also stops WriteRows from truncating a table it just created.
			/// </summary>
			public bool TableExists = false;
			public bool TableCreated = false;
			public bool Truncated = false;
		}
	
	}
}
