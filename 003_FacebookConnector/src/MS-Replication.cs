/*
 * Copies rows from a source table into a local cache table, one time window at a time, and records
 * each run's progress and errors in a sync status table. The constructor reads provider settings
 * and the request to fix the source and cache tables, the time column, the option flags and the
 * SELECT list. Replicate then makes sure the status table exists, picks a start date, may count
 * deletions, and runs CountRowsInRange (or ReplicateBatches for OleDb) over successive windows of
 * IntervalMinutes, calling UpdateSyncStatus after each one. SelectList is shared state:
 * CountRowsInRange, ApplyAlterSchema and ValidatePrimaryKeys read it, and ReplicateBatches
 * overwrites it. A function base that merges two argument arrays, and an ABS function built on it,
 * follow.
 */
using System;
using System.Data;
namespace FacebookConnector
{
	internal class CacheReplicator
	{
		/// <summary>
		/// Also passed to Connection as its log target, so cache connection messages go through the
		/// provider's LogMessage.
		/// </summary>
		protected internal ProviderConnection Provider;
		protected internal CacheManager Connection;
		/// <summary>
		/// Name of the column that bounds each window, or "*" when no configured time column exists
		/// in the source table; "*" turns off time windows entirely.
		/// </summary>
		protected internal string ReplicationColumn;
		protected internal string SourceTable;
		protected internal string CacheTable;
		/// <summary>
		/// Aggregate name wrapped around ReplicationColumn by GetMinDate; when empty, Replicate
		/// never asks for a minimum date.
		/// </summary>
		protected internal string MinFunction;
		/// <summary>
		/// Column text placed after SELECT in every CACHE statement; ReplicateBatches replaces it
		/// once per batch.
		/// </summary>
		protected internal StringAppender SelectList;
		protected internal CacheQuery Request;
		internal CacheReplicator(ProviderConnection provider, CacheQuery request)
		{
			SupportsDeleted = false;
			IntervalMinutes = 0;
			this.AlterSchema = false;
			SkipCacheSetup = false;
			UseSnapshot = false;
			this.SkipDeletes = false;
			SkipDeleteTables = new ColumnList<string>();
			PrimaryKeys = new ColumnList<string>();
			Provider = provider;
			this.Request = request;
			Connection = Provider.CreateCacheConnection();
			Connection.Log = Provider;
			// When afr is null, source and cache share one table name; otherwise the source name
			// comes from afr.
			SourceTable = request.ml().afr == null ? request.ml().aff : request.ml().afr.afe.t;
			CacheTable = request.ml().aff;
			string[] timeColumns;
			// The setting may list several candidates separated by commas; FindTimeColumn keeps
			// the first one that exists in the source table.
			timeColumns = SplitColumns(OperationRegistry.ProviderSettings.a("ReplicationTimeCheckColumn"));
			ReplicationColumn = FindTimeColumn(Provider.GetColumnsByName(SourceTable), timeColumns);
			// Only an empty setting reaches this throw; a non-empty setting that matches no column
			// leaves ReplicationColumn as "*".
			if (timeColumns == null)
			{
				throw ErrorFactory.s("ReplicationException", "Replication is not currently supported for this data source.", new object[]{});
			}
			if (request.ml().i)
			{
				this.AlterSchema = true;
			}
			if (request.ml().afn)
			{
				SkipCacheSetup = true;
			}
			if (request.ml().k)
			{
				UseSnapshot = true;
			}
			if (request.ml().afp)
			{
				this.SkipDeletes = true;
			}
			SupportsDeleted = OperationRegistry.ProviderSettings.d("ReplicationSupportDeleted", false);
			// Tables listed in ReplicationSkipGetDeleted are only read when deletion tracking is
			// on and the request does not ask to skip deletes; CountDeleted later returns 0 for
			// them.
			if ((SupportsDeleted) && (!(this.SkipDeletes)))
			{
				string skipSetting;
				skipSetting = OperationRegistry.ProviderSettings.a("ReplicationSkipGetDeleted");
				if (!StringHelper.Df(skipSetting))
				{
					string[] skipTables;
					skipTables = StringHelper.DL(skipSetting, ',');
					foreach (string table in skipTables)
					{
						SkipDeleteTables.Add(table);
					}
				}
			}
			MinFunction = OperationRegistry.ProviderSettings.k("ReplicationMinFunction", null);
			// 180 is passed as the fallback interval in minutes for the ReplicateInterval
			// property.
			IntervalMinutes = StringHelper.i(Provider.GetProperty("ReplicateInterval"), 180);
			SelectList = new StringAppender();
			int columnLimit = Connection.GetOptions().r();
			bool quoteColumns = Connection.GetOptions().p();
			// Per-column formatting through PagingInfo.f is used unless names are quoted with no
			// column limit (quoteColumns true and columnLimit -1); only that case falls through to
			// plain quoting with L.
			bool useFormat = (((quoteColumns == false) || (columnLimit != -1)));
			// When afr is set and the list from y is empty, afr writes its own column list (else
			// branch); otherwise the list is built from metadata here.
			if (!(request.ml().afr != null && request.ml().y(request.D.aff).y() == 0))
			{
				if (useFormat || request.ml().y(request.D.aff).y() != 0)
				{
					// Add columns to query in the same order as metadata.
					ColumnList<ColumnInfo> columns = Provider.GetColumnsByName(SourceTable);
					ColumnList<string> columnNames = new ColumnList<string>();
					foreach (ColumnInfo column in columns)
					{
						bool listed = false;
						// Source columns whose names match an entry in this list, ignoring case,
						// are left out; every other column is kept, in metadata order.
						ItemList<string> requested = request.ml().y(request.D.aff);
						for (int index = 0; index < requested.y(); index++)
						{
							string name = requested.V(index);
							if (column.FP("columnname").ToLower().Equals(name.ToLower()))
							{
								listed = true;
							}
						}
						if (!listed)
						{
							columnNames.Add(column.FP("columnname"));
						}
					}
					if (useFormat)
					{
						foreach (string columnName in columnNames)
						{
							PagingInfo.f(SelectList, columnName, columnLimit, quoteColumns);
						}
					}
					else
					{
						foreach (string columnName in columnNames)
						{
							// A comma follows each name except the last, so for columns A, B, C
							// the list reads "A,B,C" after quoting.
							SelectList.Fg(Connection.GetConnection().L(columnName)).Fg((columnNames.IndexOf(columnName) != (columnNames.i() - 1) ? "," : ""));
						}
					}
				}
				else
				{
					// Reached only when no formatting is needed and the list from y is empty, so
					// every source column is selected.
					SelectList.Fg("*");
				}
			}
			else
			{
				if (useFormat)
				{
					request.ml().afr.u(SelectList, SqlDialect.s, Provider.GetColumnsByName(SourceTable), columnLimit, quoteColumns);
				}
				else
				{
					request.ml().afr.g(SelectList, SqlDialect.s);
				}
			}
		}
		protected internal bool SupportsDeleted;
		protected internal int IntervalMinutes;   // Interval
		protected internal bool AlterSchema;
		protected internal bool SkipCacheSetup;
		protected internal bool UseSnapshot;
		protected internal bool SkipDeletes;
		internal ColumnList<string> SkipDeleteTables;
		internal ColumnList<string> PrimaryKeys;

		/// <summary>
		/// aav and aaw are fixed at 1 and 0 for every command this class runs.
		/// </summary>
		private CommandContext CreateContext(ColumnList<ParamSpec> parameters)
		{
			CommandContext context;
			context = new CommandContext();
			context.v = new CommandExecutor();
			context.aau = Provider;
			context.v.SetConnection(Provider);
			context.l(parameters);
			context.aav = 1;
			context.aaw = 0;
			return context;
		}
		private CommandResult ExecuteQuery(ColumnList<ParamSpec> parameters, CacheQuery query, bool cacheOption)
		{
			CommandResult result;
			CommandContext context;
			context = CreateContext(parameters);
			// Sets the cache option on the provider's shared cache connection before running, so
			// it stays set for later queries too.
			context.aau.CacheConnection.GetOptions().DD(cacheOption);
			result = context.X(query);
			return result;
		}
		public bool TableExists()
		{
			bool exists;
			exists = Connection.TableExists(CacheTable);
			return exists;
		}
		/// <summary>
		/// Counts rows of the cache table that have a non-null ReplicationColumn; any error is
		/// logged at level 0 and the method returns 0.
		/// </summary>
		public int CountCacheRows()
		{
			System.Data.IDataReader reader = null;
			int count = 0;
			// Log query info.
			StringAppender log;
			log = new StringAppender();
			long start;
			start = TimeProvider.W();
			try
			{
				Connection.OpenConnection();
				DatabaseProvider dialect;
				dialect = Connection.GetConnection().ky();

				string query;
				query = dialect.BuildQuery(CacheQuery.k("SELECT COUNT(" + ReplicationColumn + ") AS Count FROM [" + CacheTable + "]", true));


				log.Fg("Executed cache query: " + query);
				// The final argument of ExecuteReaderLogged is 3 here, while the status table
				// helpers pass 4.
				reader = Connection.ExecuteReaderLogged(query, System.Data.CommandBehavior.Default, null, 3);
				while (reader.Read())
				{
					int ordinal;
					ordinal = reader.GetOrdinal("Count");
					if (!reader.IsDBNull(ordinal))
					{
						object value;
						value = reader.GetValue(ordinal);
						count = System.Convert.ToInt32(value);
					}
				}
			}
			catch (System.Exception ex)
			{
				log.Fg("Error: " + StringHelper.Tm(ex));
				Provider.LogMessage(log.ToString(), 0);
			}
			finally
			{
				try
				{
					// The connection is released before the reader is closed; errors from either
					// are discarded so the original outcome stands.
					Connection.ReleaseConnection();
				}
				catch (System.Exception)
				{
				}
				if (reader != null)
				{
					try
					{
						reader.Close();
					}
					catch (System.Exception)
					{
					}
				}
			}
			long end;
			end = TimeProvider.W();
			log.Fg(" Success: ");
			log.Fg("(").Fg(end - start).Fg(" ms)");
			Provider.LogMessage(log.ToString(), 1);
			return count;
		}
		/// <summary>
		/// Finds the resume point: first the LastModTime saved in the status table for this cache
		/// table, then, if there is none, the newest ReplicationColumn value already in the cache.
		/// </summary>
		public FacebookDate GetLastModTime()
		{
			System.Data.IDataReader reader = null;
			FacebookDate lastModified = null;
			// Log query info.
			StringAppender log;
			log = new StringAppender();
			long start;
			start = TimeProvider.W();
			try
			{
				Connection.OpenConnection();
				DatabaseProvider dialect;
				dialect = Connection.GetConnection().ky();

				string query;
				ColumnList<ParamSpec> parameters;
				parameters = new ColumnList<ParamSpec>();
				parameters.Add(new ParamSpec("tbl", CacheTable));
				query = dialect.BuildQuery(CacheQuery.k("SELECT LastModTime AS Max FROM EVDEFEN_SYNC_STATUS WHERE TableName=@tbl", true));

				log.Fg("Executed cache query: " + query);
				// This inner try lets a failed status lookup fall through to the MAX query below
				// instead of ending the method.
				try
				{
					reader = Connection.ExecuteReaderLogged(query, System.Data.CommandBehavior.Default, parameters, 3);
					while (reader.Read())
					{
						int ordinal;
						ordinal = reader.GetOrdinal("Max");
						if (!reader.IsDBNull(ordinal))
						{
							object value;
							value = reader.GetValue(ordinal);
							lastModified = FacebookDate.W(StringHelper.DO(value));
						}
					}
				}
				catch (System.Exception ex)
				{
					log.Fg("Error: " + StringHelper.Tm(ex));
					Provider.LogMessage(log.ToString(), 0);
				}
				if (lastModified == null)
				{
					query = dialect.BuildQuery(CacheQuery.k("SELECT MAX(" + ReplicationColumn + ") AS Max FROM [" + CacheTable + "]", true));


					log.Fg("Executed cache query: " + query);
					// The reader from the status lookup is not closed before this one replaces it;
					// only the latest reader is closed in finally.
					reader = Connection.ExecuteReaderLogged(query, System.Data.CommandBehavior.Default, null, 3);
					while (reader.Read())
					{
						int ordinal;
						ordinal = reader.GetOrdinal("Max");
						if (!reader.IsDBNull(ordinal))
						{
							object value;
							value = reader.GetValue(ordinal);
							lastModified = FacebookDate.W(StringHelper.DO(value));
						}
					}
				}
			}
			catch (System.Exception ex)
			{
				log.Fg("Error: " + StringHelper.Tm(ex));
				Provider.LogMessage(log.ToString(), 0);
			}
			finally
			{
				try
				{
					Connection.ReleaseConnection();
				}
				catch (System.Exception)
				{
				}
				if (reader != null)
				{
					try
					{
						reader.Close();
					}
					catch (System.Exception)
					{
					}
				}
			}
			long end;
			end = TimeProvider.W();
			log.Fg(" Success: ");
			log.Fg("(").Fg(end - start).Fg(" ms)");
			Provider.LogMessage(log.ToString(), 1);
			if (lastModified != null)
			{
				lastModified.G(-5);
			}
			return lastModified;
		}
		/// <summary>
		/// Returns null when no time column exists, when the query fails, or when the single result
		/// value is not a DateTime.
		/// </summary>
		public FacebookDate GetMinDate()
		{
			if (StringOps.EqualsIgnoreCase(ReplicationColumn, "*"))
			{
				return null;
			}
			// Time column used.
			CacheQuery query;
			// MinFunction is applied to the source table, not the cache, to find where a first
			// full copy should start.
			query = CacheQuery.k("SELECT " + MinFunction + "(" + ReplicationColumn + ") AS Min FROM [" + SourceTable + "]");
			try
			{
				CommandResult result;
				result = ExecuteQuery(null, query, false);
				while (result.Y())
				{
					bool isDate;
					// A row counts only when it has exactly one column holding a DateTime; other
					// rows are skipped and the loop moves on.
					isDate = ((result.e() == 1) && (result.K(0).GetType() == typeof(System.DateTime)));
					if (isDate)
					{
						return new FacebookDate((System.DateTime)result.K(0));
					}
				}
			}
			catch (System.Exception)
			{
			}
			return null;
		}
		/// <summary>
		/// Returns 0 without querying when the source table is on the skip list, when no start date
		/// exists, or when the cache is empty.
		/// </summary>
		public int CountDeleted(FacebookDate since)
		{
			bool condition;
			condition = (((SkipDeleteTables.i() > 0) && (SkipDeleteTables.Contains(SourceTable))));
			if (condition)
			{
				return 0;
			}
			if (since == null)
			{
				return 0;
			}
			if (this.CountCacheRows() <= 0)
			{
				return 0;
			}
			FacebookDate from = new FacebookDate(since.SB());
			FacebookDate limit;
			limit = FacebookDate.W();
			// X adds minutes (NextEndDate uses it with IntervalMinutes), so -28*24*60 = -40320
			// minutes moves the limit back 28 days.
			limit.X(-28 * 24 * 60);
			// A start date older than the limit is raised to it: with since 60 days ago,
			// GETDELETED only scans the last 28 days.
			if (from.SY(limit) < 0)
			{
				from = limit;
			}
			CacheQuery query;
			query = CacheQuery.k("CACHE [" + CacheTable + "] GETDELETED FROM [" + SourceTable + "] WHERE " + ReplicationColumn + " >= '" + from.ToString() + "'");

			CommandResult result = null;
			try
			{
				result = ExecuteQuery(null, query, false);
			}
			catch (System.Exception ex)
			{
				// When ReplicateIgnoreDeletedErrors is true the error becomes a warning, result
				// stays null, and 0 deleted rows are reported.
				condition = StringHelper.Dh(Provider.GetProperty("ReplicateIgnoreDeletedErrors"), false);
				if (condition == false)
				{
					throw ex;
				}
				else
				{
					Provider.LogMessage("Warning: ReplicateIgnoreDeletedErrors is set to true, an error occured in GETDELETED but was ignored.", 1);
				}
			}
			int deleted = 0;
			if (result is NonQueryResult)
			{
				deleted = ((NonQueryResult)result).d();
			}
			return deleted;
		}
		/// <summary>
		/// Splits the non-key columns into groups so that no statement selects more than 127
		/// columns, keys included, and caches each group with the keys in front.
		/// </summary>
		public int ReplicateBatches(FacebookDate from, FacebookDate to, bool inclusive)
		{
			// The SCHEMA ONLY statement runs first, with SELECT *, so the cache table gets every
			// column before the partial batches fill it.
			CommandResult schemaResult = ExecuteQuery(null, CacheQuery.k("CACHE [" + CacheTable + "] SCHEMA ONLY " + " SELECT * FROM [" + SourceTable + "]"), Connection.GetOptions().DT());

			int maxColumns;
			maxColumns = 127;
			int rows = 0;
			// A key column cannot be listed twice.
			ColumnList<ColumnInfo> columns = Provider.GetColumnsByName(SourceTable);
			string keys = "";
			int keyCount = 0;
			for (int index = 0; index < columns.i(); index++)
			{
				// Only the exact text "True" marks a key. Keys are removed from the list, and
				// index is stepped back so the next column is not skipped.
				if (columns.i(index).FP("iskey").Equals("True"))
				{
					keys = keys + columns.i(index).FP("columnname") + ",";
					columns.RemoveAt(index);
					keyCount = keyCount + 1;
					index--;
				}
			}
			ColumnList<string> batches = new ColumnList<string>();
			int batchIndex = 0;
			// Slot count is columns / (127 - keys) + 1; with 2 keys and 300 other columns that is
			// 300 / 125 + 1 = 3 slots.
			for (int count = 0; count < (columns.i() / (maxColumns - keyCount) + 1); count++)
			{
				batches.Add("");
			}
			StringAppender batch = new StringAppender();
			for (int index = 0; index < columns.i(); index++)
			{
				if (batch.D() > 0)
				{
					batch.Fg(",");
				}
				batch.Fg(columns.i(index).FP("columnname"));
				int position = index % (maxColumns - keyCount);
				// A batch closes when index % (127 - keys) is 0 past the start, or at the last
				// column. With 125 per batch and 300 columns, it closes at 125, 250 and 299,
				// holding 126, 125 and 49 columns.
				if (((position == 0) && (index != 0)) || (index == (columns.i() - 1)))
				{
					batches.Fn(batchIndex, batch.ToString());
					batchIndex++;
					batch.X(0);
				}
			}
			foreach (string batchColumns in batches)
			{
				SelectList = new StringAppender();
				// keys ends with a comma, so the batch columns follow it directly and form one
				// valid list.
				SelectList.Fg(keys);
				SelectList.Fg(batchColumns);
				// Each batch reuses the same window; the value returned is the count from the
				// final batch.
				rows = CountRowsInRange(from, to, inclusive);
			}
			int total;
			total = rows;
			return total;
		}
		/// <summary>
		/// Despite its name, it runs the CACHE ... SELECT for one window and returns the
		/// affected-row count, or -1 when the result is not a NonQueryResult.
		/// </summary>
		public int CountRowsInRange(FacebookDate from, FacebookDate to, bool inclusive)
		{
			int rows = -1;
			string sql;
			sql = "CACHE [" + CacheTable + "]";
			sql += " SELECT " + SelectList;
			sql += " FROM [" + SourceTable + "]";
			if (!((from == null) && (to == null)))
			{
				sql += " WHERE ";
				if (from != null)
				{
					if (inclusive)
					{
						// The lower bound is exclusive unless inclusive is set, so the next
						// window, which starts at the previous end, does not reload the boundary
						// row.
						sql = sql + ReplicationColumn + " >= '" + from.ToString() + "'";
					}
					else
					{
						sql = sql + ReplicationColumn + " > '" + from.ToString() + "'";
					}
				}
				if ((from != null) && (to != null))
				{
					sql += " AND ";
				}
				if (to != null)
				{
					// Dates are written into the SQL as quoted text from ToString. With from
					// 08:00, to 11:00 and inclusive false, the filter reads "col > '08:00' AND col
					// <= '11:00'".
					sql = sql + ReplicationColumn + " <= '" + to.ToString() + "'";
				}
			}
			CacheQuery query;
			query = CacheQuery.k(sql);


			CommandResult result;
			result = ExecuteQuery(null, query, Connection.GetOptions().DT());


			if (result is NonQueryResult)
			{
				rows = ((NonQueryResult)result).d();
			}
			int count;
			count = rows;
			return count;
		}
		/// <summary>
		/// Uses the current SelectList, so the cache schema is altered to match the columns this
		/// replicator will select.
		/// </summary>
		private void ApplyAlterSchema()
		{
			string sql;
			sql = "CACHE [" + CacheTable + "]";
			sql += " ALTER SCHEMA";
			sql += " SCHEMA ONLY";
			sql += " SELECT " + SelectList;
			sql += " FROM [" + SourceTable + "]";
			CacheQuery query;
			query = CacheQuery.k(sql);

			ExecuteQuery(null, query, false);
		}
		public CommandResult Replicate()
		{
			FacebookDate started;
			started = FacebookDate.W();
			bool failed;
			failed = false;
			try
			{
				Provider.LogMessage("Executing query: [" + this.Request.S() + "].", 2);
				// Must run first: GetLastModTime and UpdateSyncStatus both read or write the
				// status table.
				EnsureSyncStatusTable();
				FacebookDate from = null;
				FacebookDate to;
				to = null;
				bool exists;
				exists = TableExists();
				int deleted = 0;
				bool inclusive = false;
				if (exists && (this.AlterSchema))
				{
					ApplyAlterSchema();
				}
				ColumnList<ColumnInfo> columns = Provider.GetColumnsByName(SourceTable);
				// Keys are appended to PrimaryKeys on each call; the list is not cleared between
				// calls.
				foreach (ColumnInfo column in columns)
				{
					string columnName;
					columnName = column.FP("columnname");
					bool isKey;
					isKey = StringHelper.Dh(column.FP("isKey"), false);
					if (isKey)
					{
						PrimaryKeys.Add(columnName);
					}
				}
				if (!(StringOps.EqualsIgnoreCase(ReplicationColumn, "*")))
				{
					// Key validation, the start-date lookup and deletion counting all happen only
					// when a real time column exists.
					ValidatePrimaryKeys();
					if (exists)
					{
						from = GetLastModTime();
					}
					// Start date priority: saved status or cache maximum, then the
					// ReplicateStartDate property, then the MinFunction minimum. If all are null,
					// one unbounded run copies everything.
					if (from == null)
					{
						string startDate;
						startDate = Provider.GetProperty("ReplicateStartDate");
						if (StringHelper.Df(startDate) == false)
						{
							try
							{
								from = FacebookDate.W(startDate);
							}
							catch (System.Exception)
							{
								throw ErrorFactory.s("ReplicationException", "Failed to parse ReplicateStartDate.", new object[]{});
							}
						}
					}
					if ((from) == null && !(StringHelper.Df(this.MinFunction)))
					{
						from = GetMinDate();
						// The minimum itself must be copied, so only this first window uses >=.
						inclusive = true;
					}
					// NextEndDate returns null once from + interval reaches now, which makes this
					// the last, open-ended window.
					to = NextEndDate(IntervalMinutes, from);
					if ((SupportsDeleted) && !(this.SkipDeletes) && exists)
					{
						deleted = CountDeleted(from);
					}
				}
				int rows;
				rows = 0;
				int total;
				total = 0;
				while (true)
				{
					if (Connection.GetConnection().ky().ResolveProviderName().Equals("System.Data.OleDb")) {
						rows = this.ReplicateBatches(from, to, inclusive);
					} else {
						rows = CountRowsInRange(from, to, inclusive);
					}
					// Progress is recorded after every window, so a later failure resumes from the
					// last finished window; with no upper bound the start time is stored.
					UpdateSyncStatus("", to == null ? started : to);
					if (inclusive)
					{
						inclusive = false;
					}
					if (!(rows > -1))
					{
						break;  // Error including SQL Parse.
					}
					total += rows;
					if (to == null)
					{
						break;
					}
					if (rows == 0)
					{
						// An empty window keeps from and extends only the end. With a 180-minute
						// interval, an empty 08:00–11:00 window becomes 08:00–14:00 on the next
						// pass.
						to = NextEndDate(IntervalMinutes, to);
					}
					else
					{
						// After rows are copied, the next window starts at the old end; the
						// exclusive lower bound keeps boundary rows from loading twice.
						from = new FacebookDate(to.SB());
						to = NextEndDate(IntervalMinutes, from);
					}
				}
				if (Provider.CacheConnection.ChangeSet != null)
				{
					Provider.CacheConnection.ChangeSet.s();
				}
				NonQueryResult result;
				result = new NonQueryResult(total);
				Provider.SetCurrentRequest(result);
				FacebookDate finished = FacebookDate.W();
				StringAppender log;
				log = new StringAppender();
				log.Fg("Executed query: [" + this.Request.S() + "].");
				log.Fg(" Success: ");
				log.Fg(deleted + " rows deleted ");
				log.Fg(total + " rows inserted/updated ");
				log.Fg("(").Fg(StringHelper.DT(finished.SB(), started.SB(), "millisecond")).Fg(" ms)");
				Provider.LogMessage(log.ToString(), 1);
				return result;
			}
			catch (System.Exception ex)
			{
				failed = true;
				// The error is saved with status E; LastModTime is not touched on that path, so
				// the next run resumes from the last successful window.
				UpdateSyncStatus(StringHelper.Tm(ex), started);
				throw;
			}
			finally
			{
				if (Provider.CacheConnection.ChangeSet != null)
				{
					if (failed)
					{
						// On failure f() is called on the change set before D(); D() runs on every
						// path whenever a change set exists.
						Provider.CacheConnection.ChangeSet.f();
					}
					Provider.CacheConnection.ChangeSet.D();
				}
			}
		}
		/// <summary>
		/// Probes the status table with a query that can return no rows; any error from the probe
		/// is taken to mean the table is missing, and the table is created.
		/// </summary>
		private void EnsureSyncStatusTable()
		{
			System.Data.IDataReader reader = null;
			// Log query info.
			StringAppender log;
			log = new StringAppender();
			long start;
			start = TimeProvider.W();
			DatabaseProvider dialect = Connection.GetConnection().ky();

			string query;
			try
			{
				Connection.OpenConnection();
				query = dialect.BuildQuery(CacheQuery.k("SELECT * FROM EVDEFEN_SYNC_STATUS WHERE 0=1", true));


				log.Fg("Executed cache query: " + query);
				reader = Connection.ExecuteReaderLogged(query, System.Data.CommandBehavior.Default, null, 4);
			}
			catch (System.Exception ex)
			{
				log.Fg("Error: " + StringHelper.Tm(ex));
				string template;
				template = "CREATE TABLE EVDEFEN_SYNC_STATUS (TableName {0}, LastModTime {1}, LastRunTime {1}, Status {2}, Info {3}, PRIMARY KEY (TableName))";

				DatabaseProvider createDialect = dialect;
				string format;
				format = template;
				// Fills the template placeholders in order: {0} name text, {1} both date columns,
				// {2} a one-character status ('S' or 'E' as written by UpdateSyncStatus), {3} the
				// error text.
				string[] types = new string[]{dialect.VarcharType(100), dialect.DateTimeType(), dialect.VarcharType(1), dialect.MaxTextType()};
				string createSql = createDialect.BuildQuery(CacheQuery.k(StringHelper.Dr(format, types)));

				log.Fg("Executed cache query: " + createSql);
				// Errors from CREATE TABLE are not caught here and pass to the caller after the
				// finally block runs.
				Connection.ExecuteNonQuery(createSql, null);
			}
			finally
			{
				try
				{
					Connection.ReleaseConnection();
				}
				catch (System.Exception)
				{
				}
				if (reader != null)
				{
					try
					{
						reader.Close();
					}
					catch (System.Exception)
					{
					}
				}
			}
			long end;
			end = TimeProvider.W();
			log.Fg(" Success: ");
			log.Fg("(").Fg(end - start).Fg(" ms)");
			Provider.LogMessage(log.ToString(), 4);
		}
		/// <summary>
		/// Writes one status row per table. An empty error means success: LastModTime is set and
		/// Status is S. A non-empty error sets only LastRunTime, Status E and Info. UPDATE or
		/// INSERT is chosen by whether the row already exists.
		/// </summary>
		private void UpdateSyncStatus(string error, FacebookDate lastModified)
		{
			System.Data.IDataReader reader = null;
			// Log query info.
			StringAppender log;
			log = new StringAppender();
			long start;
			start = TimeProvider.W();
			DatabaseProvider dialect = dialectOf();

			bool formatDates;
			formatDates = false;
			// OleDb gets dates as text in this month-first pattern. "HH" is a 24-hour clock.
			string dateFormat = "MM/dd/yyyy HH:mm:ss";
			bool isOleDb;
			isOleDb = dialect.ResolveProviderName().Equals("System.Data.OleDb");
			if (isOleDb)
			{
				formatDates = true;
			}
			try
			{
				Connection.OpenConnection();
				bool found;
				found = false;
				ColumnList<ParamSpec> parameters;
				parameters = new ColumnList<ParamSpec>();
				string query = dialect.BuildQuery(CacheQuery.k("SELECT * FROM EVDEFEN_SYNC_STATUS WHERE TableName=@tbl"));

				string tableName;
				// The row key comes from the request via Z(), not from CacheTable.
				tableName = this.Request.Z().aff;
				parameters.Add(new ParamSpec("tbl", tableName));
				reader = Connection.ExecuteReaderLogged(query, System.Data.CommandBehavior.Default, parameters, 4);

				// Only the first row matters; TableName is the primary key, so there is at most
				// one.
				found = reader.Read();
				if (found && (StringHelper.Df(error)))
				{
					query = dialect.BuildQuery(CacheQuery.k("UPDATE EVDEFEN_SYNC_STATUS SET LastModTime=@lastmod, LastRunTime=@lastrun, Status=@status, Info=@info WHERE TableName=@tbl", true));
					parameters.Clear();
					// lastModified must be non-null on the success paths; Replicate always passes
					// either the window end or the start time.
					parameters.Add(new ParamSpec("lastmod", formatDates ? StringHelper.Ts(lastModified.SB(), dateFormat) : (object)lastModified.SB()));
					// Each "datetime" type mark is set by position, so it must follow the order of
					// the Add calls above it.
					parameters.i(0).l = "datetime";
					parameters.Add(new ParamSpec("lastrun", formatDates ? StringHelper.Ts(FacebookDate.W().SB(), dateFormat) : (object)FacebookDate.W().SB()));
					parameters.i(1).l = "datetime";
					parameters.Add(new ParamSpec("status", "S"));
					parameters.Add(new ParamSpec("info", ""));
					parameters.Add(new ParamSpec("tbl", tableName));
					log.Fg("Executed cache query: " + query + "; @lastmod: " + lastModified.ToString() + ", @lastrun: " + FacebookDate.W().ToString() + ", @status: S, @info: , @tbl: " + tableName);
				}
				else
				{
					if (found)
					{
						query = dialect.BuildQuery(CacheQuery.k("UPDATE EVDEFEN_SYNC_STATUS SET LastRunTime=@lastrun, Status=@status, Info=@info WHERE TableName=@tbl", true));
						parameters.Clear();
						parameters.Add(new ParamSpec("lastrun", formatDates ? StringHelper.Ts(FacebookDate.W().SB(), dateFormat) : (object)FacebookDate.W().SB()));
						parameters.i(0).l = "datetime";
						parameters.Add(new ParamSpec("status", "E"));
						parameters.Add(new ParamSpec("info", error));
						parameters.Add(new ParamSpec("tbl", tableName));
						log.Fg("Executed cache query: " + query + "; @lastrun: " + FacebookDate.W().ToString() + ", @status: E, @info: " + error + ", @tbl: " + tableName);
					}
					else
					{
						if (!found && (StringHelper.Df(error)))
						{
							query = dialect.BuildQuery(CacheQuery.k("INSERT INTO EVDEFEN_SYNC_STATUS (TableName, LastModTime, LastRunTime, Status, Info) VALUES (@tbl, @lastmod, @lastrun, @status, @info)", true));
							parameters.Clear();
							parameters.Add(new ParamSpec("tbl", tableName));
							parameters.Add(new ParamSpec("lastmod", formatDates ? StringHelper.Ts(lastModified.SB(), dateFormat) : (object)lastModified.SB()));
							parameters.i(1).l = "datetime";
							parameters.Add(new ParamSpec("lastrun", formatDates ? StringHelper.Ts(FacebookDate.W().SB(), dateFormat) : (object)FacebookDate.W().SB()));
							parameters.i(2).l = "datetime";
							parameters.Add(new ParamSpec("status", "S"));
							parameters.Add(new ParamSpec("info", ""));
							log.Fg("Executed cache query: " + query + "; @tbl: " + tableName + ", @lastmod: " + lastModified.ToString() + ", @lastrun: " + FacebookDate.W().ToString() + ", @status: S, @info: ''");
						}
						else
						{
							// A first run that fails inserts a row with no LastModTime, so
							// GetLastModTime falls back to the cache maximum later.
							query = dialect.BuildQuery(CacheQuery.k("INSERT INTO EVDEFEN_SYNC_STATUS (TableName, LastRunTime, Status, Info) VALUES (@tbl, @lastrun, @status, @info)", true));
							parameters.Clear();
							parameters.Add(new ParamSpec("tbl", tableName));
							parameters.Add(new ParamSpec("lastrun", formatDates ? StringHelper.Ts(FacebookDate.W().SB(), dateFormat) : (object)FacebookDate.W().SB()));
							parameters.i(1).l = "datetime";
							parameters.Add(new ParamSpec("status", "E"));
							parameters.Add(new ParamSpec("info", error));
							log.Fg("Executed cache query: " + query + "; @tbl: " + tableName + ", @lastrun: " + FacebookDate.W().ToString() + ", @status: E, @info: " + error);
						}
					}
				}
				Connection.ExecuteNonQuery(query, parameters);
			}
			finally
			{
				try
				{
					Connection.ReleaseConnection();
				}
				catch (System.Exception)
				{
				}
				if (reader != null)
				{
					try
					{
						reader.Close();
					}
					catch (System.Exception)
					{
					}
				}
			}
			long end;
			end = TimeProvider.W();
			log.Fg(" Success: ");
			log.Fg("(").Fg(end - start).Fg(" ms)");
			Provider.LogMessage(log.ToString(), 4);
		}
		private DatabaseProvider dialectOf()
		{
			return Connection.GetConnection().ky();
		}
		/// <summary>
		/// Returns from + interval only when that time is still before now. With interval 180 and
		/// now 12:00, from 08:00 gives 11:00, but from 10:00 gives null. An interval of zero or
		/// less, or a null from, also gives null.
		/// </summary>
		private FacebookDate NextEndDate(int interval, FacebookDate from)
		{
			FacebookDate next;
			bool skip;
			skip = (((interval <= 0) || (from == null)));
			if (!(skip))
			{
				next = new FacebookDate(from.SB());
				next.X(interval);
				if (next.SY(FacebookDate.W()) < 0)
				{
					return next;
				}
			}
			return null;
		}
		/// <summary>
		/// Returns null for an empty setting, which makes the constructor throw; a value with no
		/// comma becomes a one-element array.
		/// </summary>
		private string[] SplitColumns(string value)
		{
			string[] columns;
			bool hasValue;
			hasValue = !StringHelper.Df(value);
			if (!(hasValue))
			{
				columns = null;
			}
			else
			{
				if (value.Contains(","))
				{
					columns = StringHelper.r(value, true, ',');
				}
				else
				{
					string[] single = new string[]{value};
					columns = single;
				}
			}
			return columns;
		}
		/// <summary>
		/// Candidates are tried in setting order and compared to column names case-sensitively; the
		/// first match wins, and "*" means none matched.
		/// </summary>
		private string FindTimeColumn(ColumnList<ColumnInfo> columns, string[] names)
		{
			string result;
			result = "*";
			if (names != null)
			{
				foreach (string name in names)
				{
					foreach (ColumnInfo column in columns)
					{
						if (name.Equals(column.FP("ColumnName")))
						{
							result = name;
							break;
						}
					}
					if (!result.Equals("*"))
					{
						break;
					}
				}
			}
			string column_;
			column_ = result;
			return column_;
		}
		/// <summary>
		/// A key passes when its lowercased name appears anywhere in the lowercased select list; a
		/// "*" list passes every key.
		/// </summary>
		private void ValidatePrimaryKeys()
		{
			string selected;
			selected = SelectList.ToString().ToLower();
			bool check;
			check = selected.Equals("*");
			if (!(check))
			{
				foreach (string key in PrimaryKeys)
				{
					check = selected.Contains(key.ToLower());
					if (!(check))
					{
						throw new DateException("ReplicationException", "You must SELECT the primary key '" + key + "' to replicate this table.");
					}
				}
			}
		}
	}
	internal abstract class FunctionBase
	{
		public abstract string Evaluate(string[] p0);
		/// <summary>
		/// Joins first (null allowed) and then second into one array, in that order, and hands it
		/// to Evaluate.
		/// </summary>
		public string Invoke(string[] first, string[] second)
		{
			ColumnList<string> values;
			values = new ColumnList<string>();
			bool hasValues = first != null && (first.Length > 0);
			if (hasValues)
			{
				foreach (string value in first)
				{
					values.Add(value);
				}
			}
			hasValues = second.Length > 0;
			if (hasValues)
			{
				foreach (string value in second)
				{
					values.Add(value);
				}
			}
			string[] arguments;
			arguments = values.A(typeof(string));
			string result;
			result = Evaluate(arguments);
			return result;
		}
	}
	internal class AbsFunction : FunctionBase, NA
	{
		// ABS
		public string GetHelpXml()
		{
			string help;
			help = "<mirorel:info title='ABS ( numeric_expression )' desc='Returns the absolute (positive) value of the specified numeric expression.'><ns prefix=SqlMath        name=http://www.melmetro.com/formatters/string /><input name='numeric_expression' desc='The expression of an indeterminate numeric data type except for the bit data type.' required='true' /><output desc='The absolute (positive) value of the specified numeric expression.' xs:type='double'/></mirorel:info>";
			return help;
		}
		/// <summary>
		/// Accepts exactly one argument. For "-3.5" it returns "3.5", the absolute value as text.
		/// </summary>
		public override string Evaluate(string[] args)
		{
			if(args.Length != 1)
				throw ErrorFactory.s("ABS", "You must set one parameter.", new object[]{});
			
			double[] number;
			number = new double[1];
			bool parsed;
			// QP.I writes the parsed value into number[0]; when it reports failure, QP.f is called
			// with the function name and the raw text.
			parsed = QP.I(args[0], number);
			if (!(parsed))
			{
				QP.f("ABS", args[0]);
			}
			string result;
			result = string.Concat(System.Math.Abs(number[0]));
			return result;
		}
	}
}
