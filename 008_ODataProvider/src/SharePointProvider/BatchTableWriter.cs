/*
 * Copies rows from a query result into a cache table by way of a staging table named after the
 * target with a "_TEMP" suffix. BeginBatch opens its own connection, builds the insert, update and
 * column-list SQL, creates the staging table and sets up a DbDataAdapter whose insert parameters
 * map to DataTable columns. WriteRow is then called once per row: rows are buffered in dataTable
 * and flushed by adapter.Update in transactions of commitInterval rows, and Finish flushes the
 * rest when the result set runs out. MergeToTarget then moves the staged rows into the target,
 * drops the staging table and releases the connection.
 */
using System;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace SharePointProvider {
	internal class BatchTableWriter {
		/// <summary>
		/// Rows per adapter batch; Initialize replaces it with the cache's batch-size option.
		/// </summary>
		private int batchSize = 100;

		private int commandTimeout = 300;

		/// <summary>
		/// Rows handled since the last Initialize; it decides when transactions start and commit
		/// and whether Finish and MergeToTarget have anything to do.
		/// </summary>
		private long rowCount = 0L;

		private CacheManager cache;

		private EvdeFen.Sql.ColumnInfo[] columns;

		private EvdeFen.Sql.SqlStatement statement;

		public string TableName;

		public string TempTableName;

		private TableSchemaReader schemaReader;

		/// <summary>
		/// When true, the next WriteRow or BindParameters builds a new TableSchemaReader; it stays
		/// true afterwards only while both the result set and the reader given to that reader are
		/// null.
		/// </summary>
		private bool resetReader;

		private string updateClause;

		private string insertClause;

		private string insertSql;

		private string updateSql;

		/// <summary>
		/// Positions in ColumnNames of the columns flagged as keys, filled by BuildSqlStatements;
		/// an empty array makes MergeToTarget append staging rows without matching them.
		/// </summary>
		public int[] keyColumnIndexes = null;

		public string[] keyColumnNames = null;

		public ItemList<string> ColumnNames;

		private string columnList;

		/// <summary>
		/// Current transaction on connection; null between a commit and the next SetTransaction.
		/// </summary>
		public System.Data.Common.DbTransaction transaction;

		private System.Data.Common.DbConnection connection = null;

		/// <summary>
		/// Reader given to TableSchemaReader; MergeWithoutUpsert points it at the staging-table
		/// rows so BindParameters reads values from them.
		/// </summary>
		private System.Data.IDataReader reader;

		private string parameterPrefix;

		private string connectionString;

		private DatabaseProvider provider;

		private IConnectionHost logger;

		private System.Data.Common.DbDataAdapter adapter = null;

		private System.Data.DataTable dataTable;

		/// <summary>
		/// Rows per transaction; must be nonzero because WriteRow and Finish take rowCount modulo
		/// it.
		/// </summary>
		public int commitInterval = 50000;

		/// <summary>
		/// Cleared when a leftover staging table is found or a merge fails.
		/// </summary>
		public bool Ok = true;

		public bool supportsUpsert = true;

		public bool initialized = false;

		public bool tempTableCreated = false;

		public BatchTableWriter(CacheManager cacheManager, EvdeFen.Sql.ColumnInfo[] columnInfos, EvdeFen.Sql.SqlStatement sqlStatement) {
			cache = cacheManager;
			columns = columnInfos;
			TableName = sqlStatement.GetTableName();
			TempTableName = TableName + "_TEMP";
		}

		public void BeginBatch(EvdeFen.Sql.SqlStatement sqlStatement) {
			// Forces the first row of this batch to build a fresh schema reader.
			resetReader = true;
			// A staging table left from an earlier run is handled before a new one is made:
			// Initialize(false) opens the connection and SQL a merge needs without creating a
			// table, then the leftover is dropped when the options ask to drop or truncate, or
			// else merged with force. If the target is missing, CreateTempTable drops the leftover
			// later.
			if (cache.TableExists(TempTableName)) {
				Initialize(false);
				Ok = false;
				tempTableCreated = true;
				if (cache.TableExists(TableName)) {
					if (cache.GetOptions().GetDropExisting() || cache.GetOptions().GetWithTruncate()) {
						DropTempTable(TempTableName);
					}
					else {
						MergeToTarget(true);
					}
				}
			}
			// Stored before Initialize(true) because CreateTempTable passes it to EnsureSchema.
			statement = sqlStatement;
			Initialize(true);
		}

		private void Initialize(bool createTable) {
			this.logger = cache.Logger;
			provider = cache.GetConnection().kA();
			connectionString = cache.GetConnection().P();
			parameterPrefix = cache.GetConnection().kT();
			batchSize = cache.GetOptions().GetBatchSize();
			commandTimeout = cache.GetOptions().GetCommandTimeout();
			// A new connection is created on every call to Initialize.
			connection = provider.CreateConnection2(connectionString);
			commitInterval = cache.GetOptions().GetTransactionRows();
			//Open connection
			connection.Open();
			// Checked after Open because the server version is read from the open connection.
			supportsUpsert = IsUpsertSupported();
			BuildSqlStatements();
			rowCount = 0;
			initialized = true;
			if (createTable) {
				CreateTempTable(cache.GetOptions().GetAlterSchema());
				// The adapter inserts into the staging table, not the target; rows reach the
				// target only through MergeToTarget.
				this.insertSql = "INSERT INTO " + provider.QuoteIdentifier2(TempTableName) + insertClause;
				string connType = provider.GetProviderName();
				// For this SQLite client type the adapter comes from EvdeFen.Sql.olr.e instead of
				// DbProviderFactories, which looks the factory up by provider name.
				if (connType == "Community.CsharpSqlite.SQLiteClient.SqliteConnection") {
					this.adapter = EvdeFen.Sql.olr.e.CreateDataAdapter();
				}
				else {
					this.adapter = DbProviderFactories.GetFactory(connType).CreateDataAdapter();
				}
				// Setting UpdateBatchSize throws on adapters without batch support; the error is
				// logged and the load continues with single statements.
				try {
					adapter.UpdateBatchSize = batchSize;
				}
				catch (Exception) {
					logger.V("Batch Processor: Cache server or cache driver does not support batch operations. Using single statements."
						, 1);
				}
				// The select command only supplies the schema for FillSchema; rows are not read
				// back through it.
				adapter.SelectCommand = connection.CreateCommand();
				adapter.SelectCommand.CommandText = "SELECT " + columnList + " FROM " + provider.QuoteName(TempTableName);
				adapter.SelectCommand.CommandTimeout = commandTimeout;
				adapter.InsertCommand = connection.CreateCommand();
				adapter.InsertCommand.CommandText = this.insertSql;
				// UpdateRowSource.None keeps the adapter from reading values back into each
				// DataRow after an insert, which batched updates require.
				adapter.InsertCommand.UpdatedRowSource = UpdateRowSource.None;
				adapter.InsertCommand.CommandTimeout = commandTimeout;
				// Parameters are created without values but with SourceColumn set, so
				// adapter.Update fills them from each buffered DataRow.
				BindParameters(null, adapter.InsertCommand, true, null, false);

				dataTable = new DataTable();
				// Gives dataTable the staging table's columns in columnList order, so rows added
				// in WriteRow have a matching column set.
				adapter.FillSchema(dataTable, SchemaType.Source);

				//Lift the length limit of every column when the cache is a SQL Server database.
				if (provider is global::SqlServerDialect) {
					for (int i = 0; i < dataTable.Columns.Count; i++) {
						dataTable.Columns[i].MaxLength = -1;
					}
				}
			}
		}

		/// <summary>
		/// Compares element 0 of the arrays derived from the server and minimum versions, then
		/// element 1 when those are equal; the server passes when its element 1 is not lower. A
		/// null minimum or any exception gives false, which sends keyed merges to
		/// MergeWithoutUpsert.
		/// </summary>
		private bool IsUpsertSupported() {
			try {
				string minimumVersion = provider.GetMinimumVersion();
				if (minimumVersion == null) {
					return false;
				}
				string serverVersion = null;
				serverVersion = connection.ServerVersion;
				string[] serverParts = CamlHelpers.h(serverVersion, true, ".");
				string[] minimumParts = CamlHelpers.h(minimumVersion, true, ".");
				int serverMajor = CamlHelpers.kQ(serverParts[0]);
				int minimumMajor = CamlHelpers.kQ(minimumParts[0]);
				if (serverMajor > minimumMajor) {
					return true;
				}
				if (serverMajor == minimumMajor) {
					if (CamlHelpers.kQ(serverParts[1]) < CamlHelpers.kQ(minimumParts[1])) {
						return false;
					}
					else {
						return true;
					}
				}
				else {
					return false;
				}
			}
			catch (Exception) {
				return false;
			}
		}

		/// <summary>
		/// Expects results positioned on a row: the current row is buffered, then results.Next()
		/// advances and the return says whether another row is ready. Example with commitInterval
		/// 50000 and 120000 rows: flushes and commits happen at rows 50000 and 100000, a new
		/// transaction opens after each, and Finish sends the last 20000. With exactly 100000 rows
		/// the last flush has already committed and Finish skips its own.
		/// </summary>
		public bool WriteRow(EvdeFen.Sql.IResultSet results, bool flag) {
			bool committed = false;
			rowCount++;
			// Start transaction if this is the first row
			if (rowCount == 1) {
				SetTransaction(null);
				logger.V("Batch Processor: Started transaction", 1);
			}
			if (resetReader) {
				schemaReader = new TableSchemaReader(reader, results, cache, connection, TableName);
				resetReader = results == null && reader == null;
			}
			schemaReader.ReadRecords(results, reader);
			dataTable.Rows.Add(schemaReader.GetValues(dataTable.Columns.Count));

			// Every commitInterval rows, write the buffered rows to the cache.
			if ((rowCount % commitInterval) == 0) {
				adapter.Update(dataTable);
				CommitTransaction();
				logger.V("Batch Processor: Ended transaction", 1);

				// Clear the data in the DataTable before loading the next rows.
				dataTable.Rows.Clear();
				committed = true;
			}
			bool hasNext = results.Next();
			// No transaction is opened after the last row, so Finish never inherits an empty
			// transaction after an exact multiple.
			if (hasNext == true && committed == true) {
				// Start transaction for the next set of records
				SetTransaction(null);
				logger.V("Batch Processor: Started transaction", 1);
			}
			if (hasNext == false) {
				Finish();
			}
			return hasNext;
		}

		public void DropTempTable(string table) {
			DropTable(table, true);
		}

		/// <summary>
		/// With throwOnError false a failed DROP is swallowed; with true it is logged and rethrown.
		/// </summary>
		public void DropTable(string table, bool throwOnError) {
			try {
				ExecuteSql("DROP TABLE " + provider.QuoteIdentifier2(table));
			}
			catch (Exception ex) {
				if (throwOnError) {
					logger.V(CamlHelpers.mf("Batch Processor: Failed to drop table [{0}]. Error message: [{1}]."
						, table, CamlHelpers.Yk(ex)), 1);
					throw ex;
				}
			}
			logger.V(CamlHelpers.mf("Batch Processor: Executed query: DROP TABLE [{0}].", table), 1);
		}

		/// <summary>
		/// Disposes in order the reader, buffered table, any open transaction without committing,
		/// adapter and connection; each field but the reader is set to null so a second call skips
		/// it.
		/// </summary>
		public void Release() {
			CloseReader(reader);
			if (dataTable != null) {
				try {
					dataTable.Dispose();
				}
				catch (Exception) {
				}
				dataTable = null;
			}
			if (transaction != null) {
				transaction.Dispose();
				transaction = null;
			}
			if (this.adapter != null) {
				this.adapter.Dispose();
				this.adapter = null;
			}
			if (connection != null) {
				try {
					if (connection.State != ConnectionState.Closed) {
						connection.Close();
					}
				}
				catch (Exception) {
				}
				connection.Dispose();
				connection = null;
			}
		}

		/// <summary>
		/// An existing staging table is dropped first. When the target exists and the provider is
		/// not SqlServerDialect, the staging table copies the target's columns through a
		/// provider-specific statement whose WHERE 1=0 copies no rows; otherwise cache.EnsureSchema
		/// builds it from the column infos and stored statement, with alterSchema passed through.
		/// </summary>
		public void CreateTempTable(bool alterSchema) {
			SqlTextBuilder2 sql = new SqlTextBuilder2();
			string target = provider.QuoteIdentifier2(TableName);
			string temp = provider.QuoteIdentifier2(TempTableName);
			if (cache.TableExists(TempTableName)) {
				DropTempTable(TempTableName);
			}
			if ((!(provider is global::SqlServerDialect)) && cache.TableExists(TableName)) {
				if (provider is MySqlProvider) {
					sql.fV("CREATE TABLE ").fV(temp).fV(" SELECT * FROM ").fV(target).fV
						(" WHERE 1=0");
				}
				else {
					if (provider is SqlServerProvider || (provider is SqlServerDialect)) {
						sql.fV("SELECT * INTO ").fV(temp).fV(" FROM ").fV(target).fV(" WHERE 1=0"
							);
					}
					else {
						if (provider is global::MySqlProvider) {
							sql.fV("CREATE TABLE ").fV(temp).fV(" ( LIKE ").fV(target).fV(" INCLUDING DEFAULTS INCLUDING CONSTRAINTS INCLUDING INDEXES)"
								);
						}
						else {
							sql.fV("CREATE TABLE ").fV(temp).fV(" AS SELECT * FROM ").fV
								(target).fV(" WHERE 1=0");
						}
					}
				}
				ExecuteSql(sql.ToString());
				logger.V(MessageFormatter.L("Executed query: [{0}].", sql.ToString()), 3);
			}
			else {
				cache.EnsureSchema(TempTableName, statement, columns, alterSchema);
			}
		}

		/// <summary>
		/// force merges even when rowCount is 0, which BeginBatch relies on since Initialize has
		/// just reset the count. With no key columns the staging rows are appended to the target;
		/// otherwise the provider's upsert SQL runs, or MergeWithoutUpsert when the server is below
		/// the provider's minimum version or CamlHelpers.kn holds for the generated text. All of it
		/// runs in one transaction.
		/// </summary>
		public void MergeToTarget(bool force) {
			bool noKeys = keyColumnIndexes.Length == 0;
			if (force || (rowCount > 0)) {
				transaction = connection.BeginTransaction();
				try {
					if (noKeys) {
						string insertAll = "INSERT INTO " + provider.QuoteIdentifier2(TableName) + " SELECT * FROM " + provider.QuoteIdentifier2(TempTableName);
						logger.V("Batch Processor: Executing query: " + insertAll, 1);
						ExecuteSql(insertAll);
					}
					else {
						logger.V(CamlHelpers.mf("Batch Processor: Executing merge from [{0}] to [{1}]", TempTableName, TableName
							), 1);
						string upsert = provider.BuildUpsertSql(TableName, ColumnNames, keyColumnIndexes);
						if (CamlHelpers.kn(upsert) || (!supportsUpsert)) {
							MergeWithoutUpsert();
						}
						else {
							logger.V("Batch Processor: Merge query: " + upsert, 1);
							ExecuteSql(upsert);
						}
					}
				}
				catch (Exception ex) {
					Ok = false;
					Release();
					throw ex;
				}
				CommitTransaction();
				logger.V(CamlHelpers.mf("Batch Processor: Executed merge from [{0}] to [{1}]. Transaction ended."
					, TempTableName, TableName), 1);
			}
			// Reached whether or not a merge ran, so the staging table is dropped and the
			// connection closed in both cases.
			DropTempTable(TempTableName);
			Release();
		}

		//Execute last records
		public void Finish() {
			// With no rows the staging table is dropped, resources released and the cache dialect
			// cleared.
			if (rowCount == 0) {
				DropTempTable(TempTableName);
				Release();
				cache.Dialect = null;
			}
			else {
				//Execute the remaining records in the data table.
				if ((rowCount % commitInterval) != 0) {
					adapter.Update(dataTable);
					CommitTransaction();
					logger.V("Batch Processor: Ended transaction", 1);
				}

				//Clean-up
				if (adapter != null) {
					if (adapter.SelectCommand != null) {
						adapter.SelectCommand.Dispose();
					}
					if (adapter.InsertCommand != null) {
						adapter.InsertCommand.Dispose();
					}
					adapter.Dispose();
				}
			}
		}

		public static void CloseReader(System.Data.IDataReader dataReader) {
			if (dataReader != null) {
				try {
					// Close errors are ignored.
					dataReader.Close();
					dataReader = null;
				}
				catch (Exception) {
				}
			}
		}
		//Method for binding data and input parameters while performing inserts and updates
		public void BindParameters(EvdeFen.Sql.IResultSet results, System.Data.Common.DbCommand command, bool isInsert, Object
			[] keyValues, bool setValues) {
			// Values come from the schema reader over results or the reader field. Parameters
			// follow BuildSqlStatements' order: one per column for an insert; for an update the
			// non-key columns first, then the supplied key values for WHERE. Example with columns
			// Id (key), Name, Age: an update binds p0=Name, p1=Age, p2=keyValues[0], matching SET
			// Name=p0, Age=p1 WHERE Id=p2.
			if (resetReader) {
				schemaReader = new TableSchemaReader(reader, results, cache, connection, TableName);
				resetReader = results == null && reader == null;
			}
			schemaReader.ReadRecords(results, reader);
			Object[] values = schemaReader.GetAllValues();
			int paramIndex = 0;
			for (int col = 0; col < ColumnNames.e(); col++) {
				bool isKey = false;
				// Key columns are skipped only for updates, where they belong to the WHERE clause
				// instead of SET.
				if (!(isInsert)) {
					int[] keys = keyColumnIndexes;
					for (int k = 0; k < keys.Length; k++) {
						int keyIndex = keys[k];
						if (col == keyIndex) {
							isKey = true;
						}
					}
				}
				if (!(isKey)) {
					AddParameter(command, paramIndex++, values[col], setValues);
				}
			}
			if (!(isInsert)) {
				//Bind params to update if any.
				for (int col = 0; col < keyColumnIndexes.Length; col++) {
					AddParameter(command, paramIndex++, keyValues[col], setValues);
				}
			}
		}

		//To bind data to parameters while executing Inserts and Updates.
		private void AddParameter(System.Data.Common.DbCommand command, int index, Object value, bool setValue) {
			// The name is the prefix plus p and the running index, matching the placeholders in
			// the generated SQL. With setValue false the value is left for the adapter to fill
			// from SourceColumn. The parameter is added only when its index is below the column
			// count.
			System.Data.Common.DbParameter parameter = command.CreateParameter();
			parameter.ParameterName = parameterPrefix + "p" + index;
			if (setValue) {
				parameter.Value = value;
			}
			if (index < ColumnNames.e()) {
				parameter.SourceColumn = ColumnNames.cf(index);
				ConnectionWrapper.s(provider, parameter);
				command.Parameters.Add(parameter);
			}
		}
		//Gets columns DML and Parameters for insert, update
		public void BuildSqlStatements()
		{
			// Rebuilt on each call. Insert placeholders are numbered by column position, while SET
			// placeholders count only non-key columns and WHERE placeholders continue that count,
			// so every update parameter has a distinct name.
			ColumnNames = new ItemList<string>();

			SqlTextBuilder2 insertCols = new SqlTextBuilder2();
			SqlTextBuilder2 params_1 = new SqlTextBuilder2();
			SqlTextBuilder2 updates = new SqlTextBuilder2();
			int columnCount = columns.Length;
			ItemList<int> upI = new ItemList<int>();
			ItemList<string> upC = new ItemList<string>();
			int paramC = 0;
			for (int i = 0; i < columnCount; i++)
			{
				string colName = columns[i].GetColumnAlias();
				ColumnNames.Add(colName);
				if (insertCols.b() > 0)
				{
					insertCols.fV(",");
				}
				insertCols.fV(provider.QuoteIdentifier2(colName));
				if (params_1.b() > 0)
				{
					params_1.fV(",");
				}
				params_1.fV(parameterPrefix + "p" + i);
				// Key columns stay in the insert lists but are held out of SET and later form the
				// WHERE clause.
				if (columns[i].GetIsKey())
				{
					upC.Add(colName);
					upI.Add(i);
					continue;
				}
				if (updates.b() > 0)
				{
					updates.fV(",");
				}
				updates.fV(provider.QuoteIdentifier2(colName)).fV("=").fV(parameterPrefix + "p" + paramC++
					);
			}
			SqlTextBuilder2 wheres = new SqlTextBuilder2();
			keyColumnIndexes = new int[upI.e()];
			this.keyColumnNames = new string[upC.e()];
			for (int i = 0; i < upC.e(); i++)
			{
				if (wheres.b() > 0)
				{
					wheres.fV(" AND ");
				}
				wheres.fV(provider.QuoteIdentifier2(upC.cf(i))).fV("="
					).fV(parameterPrefix + "p" + paramC++);
				keyColumnIndexes[i] = upI.cf(i);
				keyColumnNames[i] = upC.cf(i);
			}
			// columnList is also the SELECT list for the staging table, so reads and inserts share
			// one column order.
			columnList = insertCols.ToString();
			updateClause = " SET " + updates.ToString() + " WHERE " + wheres;
			insertClause = "(" + insertCols.ToString() + ") VALUES (" + params_1.ToString
				() + ")";
		}

		//To execute any query with default timeout
		public void ExecuteSql(string sql)
		{
			System.Data.Common.DbCommand command = connection.CreateCommand();
			command.CommandText = sql;
			// Runs inside the current transaction when one is open.
			command.Transaction = transaction;
			command.CommandTimeout = commandTimeout;
			command.ExecuteNonQuery();
		}
		//To rollback if transaction was still active and not closed.
		public void Rollback()
		{
			// Errors are ignored, and the field is cleared only after a successful rollback.
			try
			{
				if (transaction != null)
				{
					transaction.Rollback();
					transaction.Dispose();
					transaction = null;
				}
			}
			catch (Exception)
			{
			}
		}

		public void MergeWithoutUpsert()
		{
			System.Data.Common.DbConnection tempConnection = null;
			rowCount = 0;
			try
			{
				logger.V("Batch processor: Executing merge without upsert", 1);
				this.insertSql = "INSERT INTO " + provider.QuoteIdentifier2(TableName) + insertClause;
				// updateSql is null when every column is a key, since there is nothing to SET;
				// matching rows are then skipped.
				this.updateSql = keyColumnIndexes.Length == ColumnNames.e() ? null : "UPDATE " + provider.QuoteIdentifier2(TableName) + updateClause;
				TypedHashtable<string, string> existingKeys = new TypedHashtable<string, string>();
				SqlTextBuilder2 keyList = new SqlTextBuilder2();
				for (int k = 0; k < this.keyColumnNames.Length; k++)
				{
					if (keyList.b() > 0)
					{
						keyList.fV(",");
					}
					keyList.fV(provider.QuoteIdentifier2(keyColumnNames[k]));
				}
				string selectKeys = "SELECT " + keyList + " FROM " + provider.QuoteIdentifier2(TableName);
				System.Data.Common.DbCommand keyCommand = connection.CreateCommand();
				keyCommand.CommandText = selectKeys;
				keyCommand.Transaction = transaction;
				keyCommand.CommandTimeout = commandTimeout;
				reader = keyCommand.ExecuteReader();
				// Loads every target key tuple; only membership in the table matters, the stored
				// values are empty.
				while (reader.Read())
				{
					SqlTextBuilder2 key = new SqlTextBuilder2();
					for (int k = 0; k < keyColumnIndexes.Length; k++)
					{
						// Each key value is prefixed with its length, so distinct key tuples give
						// distinct key strings.
						string part = ((System.Data.IDataRecord)reader)[k].ToString();
						key.fV(part.Length + ":" + part);
					}
					// Example: ("ab","c") gives 2:ab1:c and ("a","bc") gives 1:a2:bc.
					existingKeys.Put(key.ToString(), "");
				}
				CloseReader(reader);
				keyCommand.Dispose();
				string selectTemp = "SELECT " + columnList + " FROM " + provider.QuoteIdentifier2(TempTableName);
				// A second connection keeps the staging-table reader open while commands run on
				// the main connection in its transaction.
				tempConnection = provider.CreateConnection2(connectionString);
				tempConnection.Open();
				System.Data.Common.DbCommand tempCommand = tempConnection.CreateCommand();
				tempCommand.CommandText = selectTemp;
				tempCommand.CommandTimeout = commandTimeout;
				System.Data.Common.DbCommand command = null;
				// Stored in the field because BindParameters reads each staging row through it.
				reader = tempCommand.ExecuteReader();
				System.Data.Common.DbCommand insertCommand = connection.CreateCommand();
				insertCommand.CommandText = insertSql;
				insertCommand.UpdatedRowSource = UpdateRowSource.None;
				insertCommand.Transaction = transaction;
				insertCommand.CommandTimeout = commandTimeout;
				System.Data.Common.DbCommand updateCommand = null;
				if (updateSql != null)
				{
					updateCommand = connection.CreateCommand();
					updateCommand.CommandText = updateSql;
					updateCommand.UpdatedRowSource = UpdateRowSource.None;
					updateCommand.Transaction = transaction;
					updateCommand.CommandTimeout = commandTimeout;
				}
				while (reader.Read())
				{
					SqlTextBuilder2 rowKey = new SqlTextBuilder2();
					object[] keyValues = new object[keyColumnIndexes.Length];
					for (int k = 0; k < keyColumnIndexes.Length; k++)
					{
						// Keys are compared as text, so a staging value matches a target value
						// only when both render the same ToString result.
						string rowPart = ((System.Data.IDataRecord)reader)[keyColumnIndexes[k]].ToString();
						rowKey.fV(rowPart.Length + ":" + rowPart);
						keyValues[k] = ((System.Data.IDataRecord)reader)[keyColumnIndexes[k]];
					}
					bool isNew = !(existingKeys.ContainsKey(rowKey.ToString()));
					// New keys are inserted; existing ones are updated, or left alone when
					// updateSql is null.
					if (isNew || (updateSql != null))
					{
						command = isNew ? insertCommand : updateCommand;
						// Cleared on each row because BindParameters adds a new set of parameters
						// with values every time.
						command.Parameters.Clear();
						BindParameters(null, command, isNew, keyValues, true);
						command.ExecuteNonQuery();
					}
				}
				CloseReader(reader);
				insertCommand.Dispose();
				if (updateCommand != null)
				{
					updateCommand.Dispose();
				}
				tempCommand.Dispose();
			}
			finally
			{
				// Only the second connection is closed; the main connection and its transaction
				// stay for MergeToTarget to commit.
				if (tempConnection != null)
				{
					tempConnection.Close();
				}
			}
		}
		//To start a transaction
		public void SetTransaction(System.Data.Common.DbTransaction dbTransaction)
		{
			// A null argument starts a new transaction. Both adapter commands are attached so
			// adapter.Update runs inside it, which needs the adapter set up by Initialize(true).
			transaction = dbTransaction;
			if (transaction == null)
			{
				transaction = connection.BeginTransaction();
			}
			adapter.InsertCommand.Transaction = transaction;
			adapter.SelectCommand.Transaction = transaction;
		}
		//To commit a transaction
		public void CommitTransaction()
		{
			// Requires an open transaction; the field is cleared so later commands see none until
			// SetTransaction runs.
			transaction.Commit();
			transaction.Dispose();
			transaction = null;
		}
	}
}
