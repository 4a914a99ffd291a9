using System;
using System.Data;
using EvdeFen.Sql;

namespace SharePointProvider {
	/// <summary>
	/// Consolidates common methods for building replication queries.
	/// </summary>
	internal class TableReplicator {
		/// <summary>
		/// The command.
		/// </summary>
		protected internal Command command;

		/// <summary>
		/// The connection.
		/// </summary>
		protected internal SharePointConnection2 connection;

		/// <summary>
		/// The cache database.
		/// </summary>
		protected internal CacheManager database;

		/// <summary>
		/// The time check column.
		/// </summary>
		protected internal string timeColumn;

		/// <summary>
		/// The Source Table Name.
		/// </summary>
		protected internal string cacheTableName;

		/// <summary>
		/// The Destination Table Name.
		/// </summary>
		protected internal string tableName;

		/// <summary>
		/// The minimum function.
		/// </summary>
		protected internal string minFunction;

		/// <summary>
		/// The column list.
		/// </summary>
		protected internal SqlTextBuilder2 selectClause;

		/// <summary>
		/// The replication statement.
		/// </summary>
		protected internal EvdeFen.Sql.SqlParser statement;

		/// <summary>
		/// Constructs a new TableReplicator for the given connection, command, and replication statement.
		/// </summary>
		/// <param name="conn">The connection.</param>
		/// <param name="cmd">The command.</param>
		/// <param name="replicate">The replication statement.</param>
		internal TableReplicator(SharePointConnection2 conn, Command cmd, SqlParser replicate) {
			supportsDeleted = false;
			intervalMinutes = 0;
			this.unitMinutes = 0;
			skipDeleted = false;
			skippedTables = new ItemList<string>();
			keyColumns = new ItemList<string>();
			query = null;
			connection = conn;
			command = cmd;
			CacheManager2 cache = connection.GetMetadataCache();
			this.statement = replicate;
			database = cache.CreateCacheConnection();
			database.Logger = connection;
			cacheTableName = replicate.GetReplicate().GetCacheStatement() == null ? replicate.GetReplicate().GetTableName() : replicate.GetReplicate().GetCacheStatement().GetTableName();
			tableName = replicate.GetReplicate().GetTableName();
			timeColumn = ResolveTimeColumn(conn, cacheTableName);
			skipDeleted = this.statement.GetReplicate().GetSkipDeleted() || cache.GetCacheSettings().y();
			supportsDeleted = AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.ReplicationSupportDeleted, false);
			if (supportsDeleted && !skipDeleted && !CamlHelpers.kn(AppConfig.ConfigReader.GetConfigAsString(DbOptions.ReplicationSkipGetDeleted))) {
				string skipList = AppConfig.ConfigReader.GetConfigAsString(DbOptions.ReplicationSkipGetDeleted);
				string[] tables = CamlHelpers.mP(skipList, ',');
				foreach (string table in tables) {
					skippedTables.Add(table);
				}
			}
			minFunction = AppConfig.ConfigReader.GetConfigAsString(DbOptions.ReplicationMinFunction, (string)null);
			string unit = cache.GetCacheSettings().qm().ToLower();
			// The unit text is matched by prefix, so "minutes" gives 1 and "months" gives 43200.
			// An unmatched unit leaves 0, which makes the interval 0, and then AdvanceDate always
			// returns null and a single unbounded query is run. Example: an interval of 2 with
			// unit "hours" gives 120 minutes.
			if (unit.StartsWith("min")) {
				this.unitMinutes = 1;
			}
			if (unit.StartsWith("h")) {
				this.unitMinutes = 60;
			}
			if (unit.StartsWith("d")) {
				this.unitMinutes = 1440;
			}
			if (unit.StartsWith("w")) {
				this.unitMinutes = 10080;
			}
			if (unit.StartsWith("mon")) {
				this.unitMinutes = 43200;
			}
			if (unit.StartsWith("y")) {
				this.unitMinutes = 525600;
			}
			intervalMinutes = cache.GetCacheSettings().qn();
			intervalMinutes *= this.unitMinutes;
			selectClause = new SqlTextBuilder2();
			// Column names are kept as they are only when vowels are kept and there is no length
			// limit (-1); otherwise every column is aliased through AppendColumnName.
			bool keepNames = cache.GetCacheSettings().G() && cache.GetCacheSettings().u() == -1;
			if (replicate.GetReplicate().GetCacheStatement() != null && replicate.GetReplicate().GetTableExcludedColumns(replicate.GetStatement().GetTableName()).F() == 0) {
				if (!keepNames) {
					AppendSelectColumns(replicate.GetReplicate().GetCacheStatement(), selectClause, RebuildOptions.SQLite, connection.GetColumns(connection.GetCatalogName(), connection.GetSchemaName(), cacheTableName), cache.GetCacheSettings().u(), cache.GetCacheSettings().G());
				} else {
					AppendCacheColumns(replicate.GetReplicate().GetCacheStatement(), selectClause, RebuildOptions.SQLite);
				}
			} else {
				// When columns are excluded, or names must be shortened, the column list is built
				// explicitly from the table's columns minus the exclusions. Names are compared
				// without regard to case.
				if (!keepNames || replicate.GetReplicate().GetTableExcludedColumns(replicate.GetStatement().GetTableName()).F() != 0) {
					ColumnInfo[] columns = connection.GetColumns(null, null, cacheTableName);
					ItemList<string> included = new ItemList<string>();
					foreach (ColumnInfo column in columns) {
						bool isExcluded = false;
						ItemCursor<string> excluded = replicate.GetReplicate().GetTableExcludedColumns(replicate.GetStatement().GetTableName());
						for (int k = 0; k < excluded.F(); k++) {
							string excludedName = excluded.a(k);
							if (column.GetColumnName().ToLower().Equals(excludedName.ToLower()))
								isExcluded = true;
						}
						if (!isExcluded)
							included.Add(column.GetColumnName());
					}
					if (!keepNames) {
						for (int k = 0; k < included.e(); k++) {
							string name = included.cf(k);
							AppendColumnName(selectClause, name, cache.GetCacheSettings().u(), cache.GetCacheSettings().G());
						}
					} else {
						for (int k = 0; k < included.e(); k++) {
							string name = included.cf(k);
							// The comma is decided by position in the list, so each name after the
							// first is preceded by one.
							selectClause.fV(IdentifierQuoter.D(database.GetConnection(), name)).fV(((included.IndexOf(name) != included.e() - 1) ? "," : ""));
						}
					}
				} else {
					// With nothing to exclude and nothing to shorten, every column including
					// pseudo columns is selected under its own quoted name.
					ColumnInfo[] columns = connection.GetColumnsWithPseudo(null, null, cacheTableName).n();
					foreach (EvdeFen.Sql.ColumnInfo column in columns) {
						if (selectClause.b() > 0)
							selectClause.fV(",");
						selectClause.fV(IdentifierQuoter.D(database.GetConnection(), column.GetColumnName()));
					}
				}
			}
		}

		/// <summary>
		/// Indicates whether the data source supports logically deleted rows.
		/// </summary>
		protected internal bool supportsDeleted;

		/// <summary>
		/// The number of minutes covered by one replication interval.
		/// </summary>
		protected internal int intervalMinutes;

		/// <summary>
		/// The number of minutes in one interval unit.
		/// </summary>
		protected internal int unitMinutes;

		/// <summary>
		/// Indicates whether the data source ignores physically deleted rows.
		/// </summary>
		protected internal bool skipDeleted;

		/// <summary>
		/// The tables to not  use the getdeleted filter with.
		/// </summary>
		internal ItemList<string> skippedTables;

		/// <summary>
		/// The table keys.
		/// </summary>
		internal ItemList<string> keyColumns;

		/// <summary>
		/// The query being replicated.
		/// </summary>
		private string query;

		/// <summary>
		/// Executes the given statement with the given parameters.
		/// </summary>
		/// <param name="parameters">The parameters.</param>
		/// <param name="sql">The statement.</param>
		/// <param name="readOnly">The read-only flag passed to the metadata cache.</param>
		/// <returns>The result.</returns>
		private IResultSet ExecuteStatement(ItemList<QueryParameter> parameters, string sql, bool readOnly) {
			Command cmd = new CommandFactory().B(connection, 1, sql);
			if (!CamlHelpers.kn(query) && cmd is ConnectionOption)
				((ConnectionOption)cmd).D(query);
			cmd.h().GetMetadataCache().SetReadOnly(readOnly);
			// The cache is turned off for this command so the statement reads from the source
			// rather than from cached data.
			if (cmd is CacheAwareCommand) {
				((CacheAwareCommand)cmd).SetCacheEnabled(false);
			}
			IResultSet result = cmd.il(parameters);
			return result;
		}

		/// <summary>
		/// Indicates whether the cache table exists.
		/// </summary>
		/// <returns>True if the table exists, False otherwise.</returns>
		public bool TableExists() {
			bool exists = database.TableExists(tableName);
			return exists;
		}

		/// <summary>
		/// Returns an integer indicating the number of rows cached in thte cache table.
		/// </summary>
		/// <returns>An integer indicating the number of rows cached in the cache table.</returns>
		public int CountRows() {
			IDataReader reader = null;
			int count = 0;
			SqlTextBuilder2 log = new SqlTextBuilder2();
			long start = Stopwatch.e();
			try {
				database.OpenConnection();
				DatabaseProvider provider = database.GetConnection().kA();
				// COUNT over the time column counts only rows where that column is not null; when
				// the column is "*" every row is counted.
				string sql = (provider.BuildRebuildSql(SqlParser.Parse("SELECT COUNT(" + timeColumn + ") AS Count FROM [" + tableName + "]")));
				log.fV("Executed cache query: " + sql);
				reader = database.ExecuteReaderAt(sql, CommandBehavior.Default, null, 3);
				while (reader.Read()) {
					int ordinal = reader.GetOrdinal("Count");
					if (!reader.IsDBNull(ordinal)) {
						object value = reader.GetValue(ordinal);
						count = Convert.ToInt32(value);
					}
				}
			} catch (System.Exception ex) {
				log.fV("Error: " + CamlHelpers.Yk(ex));
				connection.WriteLog(log.ToString(), ConnectionLogMessage.Error);
			}
			finally {
				try {
					// The cache connection is released even on failure, and errors from the
					// release or the close are ignored so they cannot hide the result.
					database.ReleaseConnection();
				} catch (System.Exception) {
				}
				if (reader != null) {
					try {
						reader.Close();
					} catch (System.Exception) {
					}
				}
			}
			long end = Stopwatch.e();
			log.fV(" Success: ");
			log.fV("(").fV(end - start).fV(" ms)");
			connection.WriteLog(log.ToString(), ConnectionLogMessage.Query);
			int result = count;
			return result;
		}

		/// <summary>
		/// Returns the date time of the last modification to the source table's records.
		/// </summary>
		/// <returns>The date time of the last modification to the source table's records.</returns>
		public DateTimeParser GetLastModified() {
			// Without a time check column there is nothing to query
			if (SplitHelper.D(timeColumn, "*")) {
				return null;
			}
			IDataReader reader = null;
			DateTimeParser lastModified = null;
			SqlTextBuilder2 log = new SqlTextBuilder2();
			long start = Stopwatch.e();
			try {
				database.OpenConnection();
				// Attempt to retrieve from the Sync Status Table
				DatabaseProvider provider = database.GetConnection().kA();
				// The sync status table is tried first. If it fails or holds no entry for this
				// table, MAX of the time column in the cached table is used instead.
				string sql = (provider.BuildRebuildSql(SqlParser.Parse("SELECT LastModTime AS Max FROM CDATA_SYNC_STATUS WHERE TableName='" + tableName.Replace("'", "''") + "'")));
				log.fV(MessageFormatter.L("Executing cache query: [{0}]", sql));
				try {
					reader = database.ExecuteReaderAt(sql, CommandBehavior.Default, null, 3);
					while (reader.Read()) {
						int ordinal = reader.GetOrdinal("Max");
						if (!reader.IsDBNull(ordinal)) {
							object value = reader.GetValue(ordinal);
							lastModified = new DateTimeParser((DateTime)reader["Max"]);
						}
					}
				} catch (System.Exception ex) {
					log.fV(" ").fV(MessageFormatter.L("Error: {0}", CamlHelpers.Yk(ex)));
					connection.WriteLog(log.ToString(), ConnectionLogMessage.Error);
				}
				// Otherwise run a query
				if (lastModified == null) {
					if (reader != null) {
						reader.Close();
					}
					sql = (provider.BuildRebuildSql(SqlParser.Parse("SELECT MAX(" + IdentifierQuoter.D(database.GetConnection(), timeColumn) + ") AS Max FROM [" + tableName + "]")));
					log.fV(" ").fV(MessageFormatter.L("Executed cache query: [{0}]", sql));
					reader = database.ExecuteReaderAt(sql, CommandBehavior.Default, null, 3);
					while (reader.Read()) {
						int ordinal = reader.GetOrdinal("Max");
						if (!reader.IsDBNull(ordinal)) {
							object value = reader.GetValue(ordinal);
							lastModified = DateTimeParser.n(CamlHelpers.kH(value));
						}
					}
				}
			} catch (System.Exception ex) {
				if (log.b() > 0) {
					log.fV(" ");
				}
				log.fV(MessageFormatter.L("Error: {0}", CamlHelpers.Yk(ex)));
				connection.WriteLog(log.ToString(), ConnectionLogMessage.Error);
			}
			finally {
				try {
					database.ReleaseConnection();
				} catch (System.Exception) {
				}
				if (reader != null) {
					try {
						reader.Close();
					} catch (System.Exception) {
					}
				}
			}
			long end = Stopwatch.e();
			log.fV(" ").fV(MessageFormatter.L("Success: ({0} ms).", end - start));
			connection.WriteLog(log.ToString(), ConnectionLogMessage.Query);
			if (lastModified != null) {
				lastModified.y(-5);
			}
			return lastModified;
		}

		/// <summary>
		/// Returns the min date time of the source table's records.
		/// </summary>
		/// <returns>The min date time of the source table's records.</returns>
		public DateTimeParser GetMinimumTime() {
			if (SplitHelper.D(timeColumn, "*")) {
				return null;
			}
			string sql = "SELECT " + minFunction + "(" + timeColumn + ") AS Min FROM [" + cacheTableName + "]";
			IResultSet result = null;
			try {
				result = ExecuteStatement(null, sql, false);
				if (result.GetColumnCount() == 1) {
					while (result.Next()) {
						return DateTimeParser.n(result.GetValue(0) + "");
					}
				}
			} catch (System.Exception) {
			}
			finally {
				if (result != null) {
					try {
						result.Close();
					} catch (System.Exception) {
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Executes a GETDELETE Statement and returns the number of rows affected.
		/// </summary>
		/// <param name="minDate">The min date time parameter.</param>
		/// <returns>The number of rows affected.</returns>
		public int ReplicateDeleted(DateTimeParser minDate) {
			// Skip tables configured to not use GETDELETED.
			if (skippedTables.e() > 0 && skippedTables.Contains(cacheTableName)) {
				return 0;
			}
			// Do not allow getdeleted without a min date parameter.
			if (minDate == null) {
				return 0;
			}
			// No need to run getdeleted if the cache table holds no rows
			if (this.CountRows() <= 0) {
				return 0;
			}
			DateTimeParser from = new DateTimeParser(minDate.md());
			DateTimeParser earliest = DateTimeParser.a();
			earliest.P(-28);
			if (from.nl(earliest) < 0) {
				from = earliest;
			}
			string sql = "CACHE [" + tableName + "] GETDELETED FROM [" + cacheTableName + "] WHERE " + timeColumn + " >= '" + from + "'";
			IResultSet result = null;
			int affected = 0;
			try {
				result = ExecuteStatement(null, sql, false);
				affected = result.GetRowsAffected();
			} catch (System.Exception ex) {
				// Errors from GETDELETED are rethrown unless ReplicateIgnoreDeletedErrors is true,
				// in which case only a warning is logged.
				if (!CamlHelpers.W(connection.GetConnectionProperty("ReplicateIgnoreDeletedErrors"), false)) {
					throw ex;
				} else {
					connection.WriteLog(MessageFormatter.L("Warning: ReplicateIgnoreDeletedErrors is set to true, an error occured in GETDELETED but was ignored."), ConnectionLogMessage.Query);
				}
			}
			finally {
				if (result != null) {
					try {
						result.Close();
					} catch (System.Exception) {
					}
				}
			}
			return affected;
		}

		/// <summary>
		/// Executes a CACHE TEMP COLUMN LIST replication and returns the number of rows replicated.
		/// </summary>
		/// <param name="minDate">The min date time parameter.</param>
		/// <param name="maxDate">The max date time parameter.</param>
		/// <param name="inclusive">Indicates whether the min date itself is included.</param>
		/// <param name="readOnly">The read-only flag passed to the metadata cache.</param>
		/// <returns>The number of rows replicated.</returns>
		public int ReplicateInBatches(DateTimeParser minDate, DateTimeParser maxDate, bool inclusive, bool readOnly) {
			// The schema-only statement creates or updates the cache table before any column group
			// is written.
			IResultSet schema = this.ExecuteStatement(null, "CACHE [" + tableName + "] SCHEMA ONLY  SELECT * FROM [" + cacheTableName + "]", readOnly);
			int maxColumns = 126;
			int affected = 0;
			string keys = "";
			int keyCount = 0;
			ColumnInfo[] columns = connection.GetColumns(null, null, cacheTableName);
			// Handle key columns
			ItemList<ColumnInfo> others = new ItemList<EvdeFen.Sql.ColumnInfo>();
			for (int idx = 0; idx < columns.Length; idx++) {
				if (columns[idx].GetIsKey()) {
					if (keys.Length > 0) {
						keys += ",";
					}
					keys += IdentifierQuoter.D(database.GetConnection(), columns[idx].GetColumnName());
					keyCount++;
				}
				others.Add(columns[idx]);
			}
			// Every column group is prefixed with the key columns so its rows can be matched with
			// the other groups; a table with no keys and more than 126 columns cannot be split and
			// is refused.
			if (keyCount == 0 && columns.Length > maxColumns) {
				throw new System.Exception("This table cannot be replicated");
			}
			// Handle non-key columns
			for (int idx = 0; idx < others.e(); ) {
				if (others.cf(idx).GetIsKey()) {
					others.RemoveAt(idx);
				}
				else
				{
					idx++;
				}
			}
			ItemList<string> batches = new ItemList<string>();
			SqlTextBuilder2 batch = new SqlTextBuilder2();
			for (int idx = 0; idx < others.e(); idx++) {
				if (batch.b() > 0) {
					batch.fV(",");
				}
				batch.fV(IdentifierQuoter.D(database.GetConnection(), others.cf(idx).GetColumnName()));
				// A group is closed after every (126 - keyCount) columns, or at the last column.
				// For example, with 1 key and 300 non-key columns, groups close after indexes
				// 124, 249 and 299.
				int position = (idx + 1) % (maxColumns - keyCount);
				if (position == 0 || idx == others.e() - 1) {
					batches.Add(batch.ToString());
					batch.n(0);
				}
			}
			// A table made only of key columns still yields one group, so the keys alone are
			// replicated once.
			if (others.e() == 0) {
				batches.Add("");
			}
			// The same time window is replicated once per group, and only the count from the last
			// group is returned.
			for (int idx = 0; idx < batches.e(); idx++) {
				string columnList = batches.cf(idx);
				selectClause = new SqlTextBuilder2();
				selectClause.fV(keys);
				if (selectClause.b() > 0 && columnList.Length > 0) {
					selectClause.fV(",");
				}
				selectClause.fV(columnList);
				affected = ReplicateRange(minDate, maxDate, inclusive, true);
			}
			return affected;
		}

		/// <summary>
		/// Executes a CACHE TEMP replication and returns the number of rows replicated.
		/// </summary>
		/// <param name="minDate">The min date time parameter.</param>
		/// <param name="maxDate">The max date time parameter.</param>
		/// <param name="inclusive">Indicates whether the min date itself is included.</param>
		/// <param name="readOnly">The read-only flag passed to the metadata cache.</param>
		/// <returns>The number of rows replicated.</returns>
		public int ReplicateRange(DateTimeParser minDate, DateTimeParser maxDate, bool inclusive, bool readOnly) {
			int affected = -1;
			string sql = "CACHE";
			// TEMP is added only when the cache options require it; the where clause is built from
			// whichever bounds are present, and no bound means the whole table is copied.
			if (database.GetOptions().qr()) {
				sql += " TEMP";
			}
			sql += " [" + tableName + "]";
			sql += " SELECT " + selectClause;
			sql += " FROM [" + cacheTableName + "]";
			if (minDate != null || maxDate != null) {
				sql += " WHERE ";
				if (minDate != null) {
					if (inclusive) {
						sql += database.GetConnection().kA().QuoteIdentifier2(timeColumn) + " >= '" + minDate.ToString() + "'";
					} else {
						sql += database.GetConnection().kA().QuoteIdentifier2(timeColumn) + " > '" + minDate.ToString() + "'";
					}
				}
				if (minDate != null && maxDate != null) {
					sql += " AND ";
				}
				if (maxDate != null) {
					sql += database.GetConnection().kA().QuoteIdentifier2(timeColumn) + " <= '" + maxDate.ToString() + "'";
				}
			}
			IResultSet result = this.ExecuteStatement(null, sql, readOnly);
			try {
				affected = result.GetRowsAffected();
			} finally {
				result.Close();
			}
			return affected;
		}

		/// <summary>
		/// Performs an CACHE ALTER Statement.
		/// </summary>
		private void AlterSchema() {
			string sql = "CACHE [" + tableName + "]";
			sql += " ALTER SCHEMA";
			sql += " SCHEMA ONLY";
			if (database.GetOptions().s()) {
				sql += " DROP EXISTING";
			}
			if (database.GetOptions().k()) {
				sql += " WITH TRUNCATE";
			}
			sql += " SELECT " + selectClause;
			sql += " FROM [" + cacheTableName + "]";
			this.ExecuteStatement(null, sql, false);
		}

		/// <summary>
		/// Starts replication.
		/// </summary>
		/// <param name="sql">The replication query to report.</param>
		/// <returns>The count of rows replicated.</returns>
		public QueryResult Replicate(String sql) {
			query = sql;
			DateTimeParser started = DateTimeParser.a();
			DateTimeParser lastMin = null;
			try {
				connection.WriteLog(MessageFormatter.L("Executed query: [{0}].", this.statement.GetOriginal()), ConnectionLogMessage.VerboseQuery);
				DateTimeParser minDate = null;
				DateTimeParser maxDate = null;
				bool exists = this.TableExists();
				int deleted = 0;
				bool inclusive = false;
				AlterSchema();
				if ((connection.GetMetadataCache().GetCacheSettings().s() || connection.GetMetadataCache().GetCacheSettings().k()) && exists) {
					SyncStatusCache status = new SyncStatusCache(database.GetConnection().k(), database.GetConnection().P());
					// Dropping or truncating the cache empties it, so the stored sync point is
					// removed and exists is cleared; the run then starts from ReplicateStartDate
					// or the minimum time instead of the last modification.
					status.RemoveEntry(tableName);
					status.CloseConnection();
					exists = false;
				}
				ColumnFilter columns = connection.GetColumnsWithPseudo(null, null, cacheTableName);
				for (int idx = 0; idx < columns.k(); idx++) {
					if (columns.od(idx)) {
						keyColumns.Add(columns.W(idx));
					}
				}
				if (!SplitHelper.D(timeColumn, "*")) {
					EnsureKeysSelected();
					if (exists) {
						minDate = this.GetLastModified();
					}
					if (minDate == null) {
						// ReplicateStartDate is used only when no last modification is known; text
						// that cannot be parsed stops the replication.
						string startDate = connection.GetConnectionProperty("ReplicateStartDate");
						if (!CamlHelpers.kn(startDate)) {
							try {
								minDate = DateTimeParser.n(startDate);
							} catch (System.Exception) {
								throw ExceptionFactory.S("ReplicationException", "Failed to parse ReplicateStartDate.");
							}
						}
					}
					// Without a start date, MinFunction supplies the earliest source time, and
					// that first window includes it.
					if (minDate == null && !CamlHelpers.kn(minFunction)) {
						minDate = GetMinimumTime();
						inclusive = true;
					}
					maxDate = AdvanceDate(minDate);
					if (supportsDeleted && !skipDeleted && exists) {
						deleted = this.ReplicateDeleted(minDate);
					}
				}
				int affected = 0;
				int total = 0;
				if (!CamlHelpers.kn(query)) {
					QueryStatSource.k(query, true);
				}
				// Each pass copies one window. The first window includes minDate only when it came
				// from GetMinimumTime. A pass that copies nothing widens the window by keeping
				// minDate and moving maxDate on; a pass that copies rows slides the window so the
				// old maxDate becomes the new exclusive minDate. The loop ends when maxDate is
				// null, which happens when there is no interval or the next step would reach the
				// current time, so the final window has no upper bound.
				while (true) {
					if (minDate != null) {
						// lastMin keeps the start of the window in progress so that a failure can
						// record where to resume.
						lastMin = new DateTimeParser(minDate.md());
					}
					// SQL Server caches are filled in column groups because wide tables are split
					// there; other databases take the whole select list in one statement.
					if (database.GetConnection().kA() is SqlServerDialect) {
						affected = this.ReplicateInBatches(minDate, maxDate, inclusive, true);
					} else {
						affected = this.ReplicateRange(minDate, maxDate, inclusive, true);
					}
					if (inclusive) {
						inclusive = false;
					}
					if (affected < 0) {
						break;
					}
					total += affected;
					ReportStatus("", (maxDate == null) ? started : maxDate, started, total);
					if (maxDate == null) {
						break;
					}
					if (affected == 0) {
						maxDate = AdvanceDate(maxDate);
					} else {
						minDate = new DateTimeParser(maxDate.md());
						maxDate = AdvanceDate(minDate);
					}
				}
				DateTimeParser finished = DateTimeParser.a();
				SqlTextBuilder2 log = new SqlTextBuilder2();
				log.fV(MessageFormatter.L("Executed query: [{0}].  Success: {1} rows deleted {2}  rows inserted/updated ({3} ms).", this.statement.GetOriginal(), deleted, total, CamlHelpers.P(finished.md(), started.md(), "millisecond")));
				connection.WriteLog(log.ToString(), ConnectionLogMessage.Query);
				return new EmptyResultSet((ItemList<IDataNode2>)null, total);
			} catch (System.Exception ex) {
				if (connection.GetMetadataCache().cacheConnection.t != null && !connection.GetMetadataCache().cacheConnection.t.E && !connection.GetMetadataCache().cacheConnection.t.n) {
					// The error path records either the window after the failed start or no date
					// at all, depending on the state of the cache connection's pending work, which
					// is then discarded before the exception is rethrown.
					DateTimeParser next = AdvanceDate(lastMin);
					lastMin = (next != null) ? next : lastMin;
				} else {
					lastMin = null;
				}
				ReportStatus(CamlHelpers.Yk(ex), lastMin, started, -1);
				if (connection.GetMetadataCache().cacheConnection.t != null) {
					connection.GetMetadataCache().cacheConnection.t.T();
					connection.GetMetadataCache().cacheConnection.t = null;
				}
				throw;
			}
			finally {
				if (query != null) {
					QueryStatSource.k(query, false);
				}
			}
		}

		/// <summary>
		/// Report on the replication.
		/// </summary>
		/// <param name="error">The error message, or an empty string on success.</param>
		/// <param name="minDate">The min date time of the replication.</param>
		/// <param name="maxDate">The max date of the replication.</param>
		/// <param name="records">The number of records affected by the replication.</param>
		private void ReportStatus(string error, DateTimeParser minDate, DateTimeParser maxDate, int records) {
			SyncStatusCache status = new SyncStatusCache(database.GetConnection().k(), database.GetConnection().P());
			string code = "";
			string message = "";
			if (CamlHelpers.kn(error)) {
				// The code is "S" for success with the row count, and "E" with the error text
				// otherwise.
				code = "S";
				message = "Records affected: " + records;
			} else {
				code = "E";
				message = error;
			}
			status.SaveStatus(new SyncStatusCache.SyncStatusEntry(tableName, minDate, maxDate, code, message));
			status.CloseConnection();
		}

		/// <summary>
		/// Moves a date forward by the replication interval if set.
		/// </summary>
		/// <param name="date">The date before moving forward.</param>
		/// <returns>The moved date, or null if it is not before the current time.</returns>
		private DateTimeParser AdvanceDate(DateTimeParser date) {
			// A null result means the caller treats the window as open-ended. This happens when
			// the interval is 0, when the date is null, or when the stepped date is not earlier
			// than the current time.
			if (intervalMinutes > 0 && date != null) {
				DateTimeParser next = new DateTimeParser(date.md());
				next.y(intervalMinutes);
				if (next.nl(DateTimeParser.a()) < 0) {
					return next;
				}
			}
			return null;
		}

		/// <summary>
		/// Returns a String Array for the given table name and the given setting.
		/// </summary>
		/// <param name="table">The table name.</param>
		/// <param name="setting">The setting.</param>
		/// <returns>The resulting String Array.</returns>
		public static string[] GetTableSetting(string table, string setting) {
			// An empty setting returns null, and a setting that does not name the table returns an
			// empty array; in both cases FindTimeColumn returns "*". Entries take the form
			// table=col1,col2 separated by ";", and table names are compared without regard to
			// case.
			if (CamlHelpers.kn(setting)) {
				return null;
			}
			string[] entries = SplitHelper.G(setting, ";");
			foreach (string entry in entries) {
				string name = SplitHelper.G(entry, "=")[0];
				string value = SplitHelper.G(entry, "=")[1];
				if (name.ToLower().Equals(table.ToLower())) {
					return SplitHelper.G(value, ",");
				}
			}
			return new string[0];
		}

		/// <summary>
		/// Returns a String Array for the given String.
		/// </summary>
		/// <param name="list">The comma separated list.</param>
		/// <returns>The resulting String Array.</returns>
		public static string[] SplitList(string list) {
			return (CamlHelpers.kn(list) ? new String[0] : CamlHelpers.b(list, true, ','));
		}

		/// <summary>
		/// Determines an appropriate replication time check column.
		/// </summary>
		/// <param name="columns">The columns of the table.</param>
		/// <param name="checkColumns">A string array of preferred replication time check columns.</param>
		/// <returns>The name of a replication time check column.</returns>
		public static string FindTimeColumn(ColumnFilter columns, string[] checkColumns) {
			// "*" means that no time check column was found. Candidates are tried in the given
			// order, and the first one the table has wins.
			string found = "*";
			// Check options accordingly
			if (checkColumns != null) {
				foreach (string candidate in checkColumns) {
					if (columns.e(candidate)) {
						found = candidate;
					}
					if (!found.Equals("*")) {
						break;
					}
				}
			}
			return found;
		}

		/// <summary>
		/// Only check the given replication time check columns if the table is in the set of
		/// tables.
		/// </summary>
		/// <param name="conn">The connection.</param>
		/// <param name="table">The table name.</param>
		/// <returns>The replation time check column.</returns>
		public static string ResolveTimeColumn(SharePointConnection2 conn, string table) {
			string tables = AppConfig.ConfigReader.GetConfigAsString(DbOptions.ReplicationTimeCheckTables);
			String[] checkColumns = null;
			if (!CamlHelpers.kn(tables)) {
				checkColumns = GetTableSetting(table, tables);
			} else {
				checkColumns = SplitList(AppConfig.ConfigReader.GetConfigAsString(DbOptions.ReplicationTimeCheckColumn));
			}
			string column = FindTimeColumn(conn.GetColumnsWithPseudo(null, null, table), checkColumns);
			return column;
		}

		/// <summary>
		/// Makes sure the primary keys are included in the replication query
		/// </summary>
		private void EnsureKeysSelected() {
			// Keys are checked by substring within the lowercased select text, so a "*" select
			// list always passes and a key whose name appears inside another column name also
			// passes.
			string columns = selectClause.ToString().ToLower();
			if (!columns.Equals("*")) {
				for (int idx = 0; idx < keyColumns.e(); idx++) {
					string key = keyColumns.cf(idx);
					if (!columns.Contains(key.ToLower())) {
						throw new ProviderException("ReplicationException", "You must SELECT the primary key '" + key + "' to replicate this table.");
					}
				}
			}
		}

		/// <summary>
		/// Appends the quoted column name and, if the name is shortened by removing vowels
		/// or by cutting it to the maximum length, an alias with the shortened name.
		/// </summary>
		/// <param name="builder">The builder to append to.</param>
		/// <param name="name">The column name.</param>
		/// <param name="maxColumnLength">The maximum column length.</param>
		/// <param name="keepVowels">Indicates whether vowels are kept in the name.</param>
		/// <returns>The shortened column name.</returns>
		public static string AppendColumnName(SqlTextBuilder2 builder, string name, int maxColumnLength, bool keepVowels) {
			if (builder.b() > 0) {
				builder.fV(",");
			}
			builder.fV(RebuildOptions.SQLite.QuoteIdentifier(name));
			bool shortened = false;
			// Removing vowels always adds an alias, even when the name had none. Example:
			// "Modified" becomes "Mdfd", and with a limit of 3 it becomes "Mdf".
			if (!keepVowels) {
				foreach (string vowel in vowels) {
					name = name.Replace(vowel, "");
				}
				shortened = true;
			}

			// Cut the name to the maximum length
			if (maxColumnLength != -1 && (name.Length > maxColumnLength)) {
				name = SplitHelper.k(name, 0, maxColumnLength);
				shortened = true;
			}

			if (shortened) {
				builder.fV(" AS ").fV(RebuildOptions.SQLite.QuoteIdentifier(name));
			}

			// The shortened name is returned so callers can reuse it as an alias.
			return name;
		}

		/// <summary>
		/// Creates a column list.
		/// </summary>
		/// <param name="cacheStatement">The cache statement.</param>
		/// <param name="builder">A builder to contain the new replication statement.</param>
		/// <param name="options">The rebuild options used for quoting.</param>
		/// <param name="columns">The columns of the table.</param>
		/// <param name="maxColumnLength">The maximum column length.</param>
		/// <param name="keepVowels">Indicates whether vowels are kept in column names.</param>
		public static void AppendSelectColumns(EvdeFen.Sql.SqlStatement cacheStatement, SqlTextBuilder2 builder, EvdeFen.Sql.RebuildOptions options, ColumnInfo[] columns, int maxColumnLength, bool keepVowels) {
			bool appended = false;
			foreach (SqlColumn column in cacheStatement.GetColumns()) {
				if (appended) {
					builder.fV(", ");
				}
				if (column is EvdeFen.Sql.SqlFormulaColumn) {
					builder.fV(column);
					if (column.GetAlias() != null && !column.GetAlias().Equals("")) {
						builder.fV(" AS ").fV(options.QuoteIdentifier(column.GetAlias()));
					}
				} else if (column is EvdeFen.Sql.SqlConstantColumn) {
					builder.fV(SqlLiteralFormatter.R(column.EvaluateValue())).fV(" AS ").fV(options.QuoteIdentifier(column.GetAlias()));
				} else {
					if (column.GetColumnName().Equals("*")) {
						if (!keepVowels || maxColumnLength != -1) {
							foreach (ColumnInfo info in columns) {
								AppendColumnName(builder, info.GetColumnName(), maxColumnLength, keepVowels);
							}
						} else {
							builder.fV(column.GetColumnName());
						}
					} else {
						// Explicit column names are shortened only when shortening is active and
						// the column has no distinct alias; a distinct alias is shortened on its
						// own instead.
						if (keepVowels && maxColumnLength == -1 || column.GetAlias() != null && !column.GetAlias().Equals("") && !column.GetAlias().Equals(column.GetColumnName())) {
							builder.fV(options.QuoteIdentifier(column.GetColumnName()));
						} else {
							SqlTextBuilder2 shortened = new SqlTextBuilder2();
							AppendColumnName(shortened, column.GetColumnName(), maxColumnLength, keepVowels);
							builder.fV(shortened);
						}
					}
					if (column.GetAlias() != null && !column.GetAlias().Equals("") && !column.GetAlias().Equals(column.GetColumnName())) {
						if (!keepVowels || maxColumnLength != -1) {
							string alias = AppendColumnName(new SqlTextBuilder2(), column.GetAlias(), maxColumnLength, keepVowels);
							builder.fV(" AS ").fV(options.QuoteIdentifier(alias));
						} else {
							builder.fV(" AS ").fV(options.QuoteIdentifier(column.GetAlias()));
						}
					}
				}
				appended = true;
			}
		}

		/// <summary>
		/// Creates a column list.
		/// </summary>
		/// <param name="cacheStatement">The cache statement.</param>
		/// <param name="builder">A builder to contain the new replication statement.</param>
		/// <param name="options">The rebuild options used for quoting.</param>
		public static void AppendCacheColumns(EvdeFen.Sql.SqlStatement cacheStatement, SqlTextBuilder2 builder, EvdeFen.Sql.RebuildOptions options) {
			bool appended = false;
			foreach (SqlColumn column in cacheStatement.GetColumns()) {
				if (appended) {
					builder.fV(", ");
				}
				if (column is EvdeFen.Sql.SqlFormulaColumn) {
					builder.fV(column);
					if (column.GetAlias() != null && !column.GetAlias().Equals("")) {
						builder.fV(" AS ").fV(options.QuoteIdentifier(column.GetAlias()));
					}
				} else if (column is EvdeFen.Sql.SqlConstantColumn) {
					builder.fV(SqlLiteralFormatter.R(column.EvaluateValue())).fV(" AS ").fV(options.QuoteIdentifier(column.GetAlias()));
				} else {
					if (column.GetColumnName().Equals("*")) {
						builder.fV(column.GetColumnName());
					} else {
						builder.fV(options.QuoteIdentifier(column.GetColumnName()));
					}
					if (column.GetAlias() != null && !column.GetAlias().Equals("") && !column.GetAlias().Equals(column.GetColumnName())) {
						builder.fV(" AS ").fV(options.QuoteIdentifier(column.GetAlias()));
					}
				}
				appended = true;
			}
		}

		/// <summary>
		/// An array of vowels removed when shortening column names.
		/// </summary>
		private static string[] vowels = { "a", "e", "i", "o", "u", "y", "A", "E", "I", "O", "U", "Y" };
	}
}
