/*
 * Reads null and empty handling settings, runs updategram, empty, kill and reset statements,
 * checks whether a query touches cache tables or aggregates, clears cached metadata tables, and
 * moves a connection to another server after cluster failures. NullHandlingMode turns a
 * comma-separated option string into one flag word, with read, update and insert each forced to
 * exactly one choice. UpdategramExecutor runs each sync block as a single query or as a batch, and
 * collects all failures into one exception at the end. FailoverConnection forwards nearly every
 * call to an inner connection. It reports the current entry of its own server and port lists, and
 * OnError and ShouldFailover work together to decide when to move to another entry.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider {

	/// <summary>
	/// Holds one flag word for how null or empty values are read, updated and inserted; instances
	/// come only from the two defaults or from Parse.
	/// </summary>
	sealed class NullHandlingMode {
		/// <summary>
		/// Maps each upper-case mode name to its flag bit; AddMode looks names up here, so any new
		/// mode must be registered in the static constructor.
		/// </summary>
		private static StringDictionary<string, int> modeValues;

		public static NullHandlingMode NullDefault;

		public static NullHandlingMode EmptyDefault;

		/// <summary>
		/// Read choices sit in bits 16 to 23, update choices in bits 8 to 15 and insert choices in
		/// bits 0 to 7; the Get*Mode methods slice out one byte each.
		/// </summary>
		internal int modeFlags;

		static NullHandlingMode() {
			modeValues = new StringDictionary<string, int>();
			// 65793 is 65536 + 256 + 1, the READASNULL, UPDATETONULL and INSERTASNULL bits; 131586
			// is 131072 + 512 + 2, the three EMPTY bits.
			NullDefault = new NullHandlingMode(65793);
			EmptyDefault = new NullHandlingMode(131586);
			modeValues.Put("READASNULL", 65536);
			modeValues.Put("READASEMPTY", 131072);
			modeValues.Put("UPDATETONULL", 256);
			modeValues.Put("UPDATETOEMPTY", 512);
			modeValues.Put("IGNOREINUPDATE", 1024);
			modeValues.Put("INSERTASNULL", 1);
			modeValues.Put("INSERTASEMPTY", 2);
			modeValues.Put("IGNOREININSERT", 4);
		}

		private NullHandlingMode(int flags) {
			modeFlags = flags;
		}

		/// <summary>
		/// A null or empty string returns the shared EmptyDefault instance. Otherwise any group
		/// left unset is filled with its EMPTY choice.
		/// </summary>
		public static NullHandlingMode ParseEmptyMode(string value) {
			if (value == null || value.Length == 0) {
				return EmptyDefault;
			}
			int[] defaults = new int[3];
			defaults[0] = modeValues.Get("READASEMPTY");
			defaults[1] = modeValues.Get("UPDATETOEMPTY");
			defaults[2] = modeValues.Get("INSERTASEMPTY");
			return Parse(value, defaults);
		}

		public static NullHandlingMode ParseNullMode(string value) {
			if (value == null || value.Length == 0) {
				return NullDefault;
			}
			int[] defaults = new int[3];
			defaults[0] = modeValues.Get("READASNULL");
			defaults[1] = modeValues.Get("UPDATETONULL");
			defaults[2] = modeValues.Get("INSERTASNULL");
			return Parse(value, defaults);
		}

		/// <summary>
		/// Starts from zero flags and ORs in every listed mode. Then, for read, update and insert
		/// in turn, it fills an empty group from defaults (read, update, insert order) or throws if
		/// the group holds more than one bit.
		/// </summary>
		private static NullHandlingMode Parse(string value, int[] defaults) {
			NullHandlingMode mode = new NullHandlingMode(0);
			mode.AddModes(value);

			int readMode = mode.GetReadMode();
			// Example: ParseNullMode("ReadAsEmpty") gives 131072. The read byte is 2, so it is
			// kept; update and insert are 0, so 256 and 1 are added, giving 131329.
			if (readMode == 0) {
				mode.modeFlags |= defaults[0];
			} else if (CountBits(readMode) > 1) {
				throw ErrorFactory2.Create("ConnectionException", "Only one value can be specified. Possible values are ReadAsNull and ReadAsEmpty.");
			}

			int updateMode = mode.GetUpdateMode();
			if (updateMode == 0) {
				mode.modeFlags |= defaults[1];
			} else if (CountBits(updateMode) > 1) {
				throw ErrorFactory2.Create("ConnectionException", "Only one value can be specified. Possible values are UpdateToNull, UpdateToEmpty, and IgnoreInUpdate.");
			}

			int insertMode = mode.GetInsertMode();
			if (insertMode == 0) {
				mode.modeFlags |= defaults[2];
			} else if (CountBits(insertMode) > 1) {
				throw ErrorFactory2.Create("ConnectionException", "Only one value can be specified. Possible values are InsertAsNull, InsertAsEmpty, and IgnoreInInsert.");
			}
			return mode;
		}

		/// <summary>
		/// Counts set bits by clearing the lowest one each pass: 5 (binary 101) becomes 4, then 0,
		/// so the result is 2.
		/// </summary>
		private static int CountBits(int value) {
			int count = 0;
			while (value != 0) {
				count++;
				value &= value - 1;
			}
			return count;
		}

		/// <summary>
		/// Adds to the flags already set; it never clears any.
		/// </summary>
		public void AddModes(string value) {
			string[] parts = StringHelper.Split(value, true, ',');
			foreach (string part in parts) {
				AddMode(part);
			}
		}

		private void AddMode(string value) {
			// Matching is case-insensitive, but an unknown name is reported in the caller's
			// original spelling.
			string key = value.ToUpper();
			if (!modeValues.ContainsKey(key)) {
				throw ErrorFactory2.Create("ConnectionException", "Unknown mode encountered: [{0}]", new object[] { value });
			}
			modeFlags |= modeValues.Get(key);
		}

		private int GetReadMode() {
			return modeFlags >> 16 & 255;
		}

		private int GetUpdateMode() {
			return modeFlags >> 8 & 255;
		}

		private int GetInsertMode() {
			return modeFlags & 255;
		}
	}

	/// <summary>
	/// Runs the sync blocks parsed from the statement's XML. A block with one item runs at once
	/// through a new executor, while a block with several items is queued into a batch manager. A
	/// failure in one block does not stop the later blocks.
	/// </summary>
	sealed class UpdategramExecutor : StatementExecutor {
		protected internal override void OnStart() { }

		protected internal override IResultSet ApplyResult(IResultSet result) {
			return result;
		}

		protected internal override IResultSet ExecuteSyncBlocks() {
			IBatchOperationMgr batch = null;
			SqlXmlStatement xml = statement.GetXml();
			SyncBlockParser parser = new SyncBlockParser(xml.GetXmlString());
			CamlStringBuilder errors = new CamlStringBuilder();
			int syncIndex = 1;
			SyncBlock[] blocks = parser.GetSyncBlocks();
			// Multiple blocks are rejected only when EnableMultipleSyncs is explicitly turned off;
			// a single block is always allowed.
			if (blocks.Length > 1 && !IsMultipleSyncsEnabled()) {
				throw ErrorFactory2.Create("ExecutionException", "Multiple sync blocks were detected but EnableMultipleSyncs was set to false.");
			}
			int rowsAffected = 0;
			foreach (SyncBlock block in blocks) {
				try {
					if (block.GetItemCount() == 1) {
						SyncItem item = block.GetItem(0);
						string query = item.GetQuery();
						// parameters is a shared field, so it is cleared before each item to keep
						// values from leaking between items.
						parameters.Clear();
						foreach (NameValue value in item.Parameters) {
							parameters.Add(new QueryParameter(value.Name, (object)value.Value));
						}
						IResultSet result = null;
						try {
							result = RunQuery(query, parameters);
							// Only positive counts are added, so a negative "unknown" count cannot
							// lower the total.
							if (result.GetRowsAffected() > 0) {
								rowsAffected += result.GetRowsAffected();
							}
						} finally {
							if (result != null) {
								result.Close();
							}
						}
					} else {
						// Every item is parsed and queued first; nothing runs until ExecuteBatch
						// below.
						for (int i = 0; i < block.GetItemCount(); i++) {
							string query = block.GetItem(i).GetQuery();
							SqlParser parsed = SqlParser.Parse(query);
							// The batch manager is created once, from the first parsed statement,
							// and is then kept across later blocks.
							if (batch == null) {
								batch = connection.CreateBatchManager(parsed.GetStatement());
							}
							parameters.Clear();
							foreach (NameValue value in block.GetItem(i).Parameters) {
								parameters.Add(new QueryParameter(value.Name, (object)value.Value));
							}
							batch.AddBatch(parsed, parameters);
						}
					}
				} catch (Exception ex) {
					// The error text is recorded with the 1-based block number, and the loop moves
					// on to the next block instead of rethrowing.
					if (errors.GetLength() > 0) {
						errors.Append(Environment.NewLine);
					}
					errors.Append("Sync[" + syncIndex + "]: " + StringHelper.GetMessage(ex));
				}

				// Runs even when queuing threw part way, so items queued before the failure still
				// execute.
				if (batch != null) {
					int[] counts = batch.ExecuteBatch();
					if (counts != null) {
						for (int i = 0; i < counts.Length; i++) {
							Exception batchError = batch.GetBatchError(i);
							// Rows are counted only for batch entries without an error; each
							// failed entry adds its own Sync line to the error text.
							if (batchError == null) {
								rowsAffected += counts[i];
							} else {
								if (errors.GetLength() > 0) {
									errors.Append(Environment.NewLine);
								}
								errors.Append("Sync[" + syncIndex + "]: " + StringHelper.GetMessage(batchError));
							}
						}
					}
				}
				syncIndex++;
			}

			// All collected messages, one per line, are raised together after every block has run;
			// the row count is then lost.
			if (errors.GetLength() > 0) {
				throw ErrorFactory2.Create("ExecutionException", "Updategrams error: {0}", new object[] { errors.ToString() });
			}
			return new ResultSetOperation(rowsAffected);
		}

		/// <summary>
		/// Builds a fresh executor for the query on the same connection, so each single-item sync
		/// goes through normal statement handling.
		/// </summary>
		private IResultSet RunQuery(string query, QueryParameterCollection queryParameters) {
			StatementExecutor executor = new StatementBuilder2().Build(connection, 1, query);
			return executor.Execute(queryParameters);
		}

		/// <summary>
		/// Defaults to true when the property is missing or empty. Otherwise StringHelper.ParseBool
		/// decides, with false as its second argument.
		/// </summary>
		private bool IsMultipleSyncsEnabled() {
			string value = connection.GetConnectionProperty("enablemultiplesyncs");
			bool enabled = true;
			if (value != null && value.Length > 0) {
				enabled = StringHelper.ParseBool(value, false);
			}
			return enabled;
		}
	}

	/// <summary>
	/// Answers a statement with no work to do with a zero-row operation result.
	/// </summary>
	sealed class EmptyResultOperation : StatementExecutor {
		protected internal override void OnStart() { }

		protected internal override IResultSet ApplyResult(IResultSet result) {
			return result;
		}

		protected internal override IResultSet ExecuteEmpty() {
			return new ResultSetOperation(0);
		}
	}

	sealed class KillStatementOperation : StatementExecutor {
		protected internal override void OnStart() { }

		protected internal override IResultSet ApplyResult(IResultSet result) {
			return result;
		}

		/// <summary>
		/// A null or empty query id skips the cancel; either way, the caller gets a zero-row
		/// result.
		/// </summary>
		protected internal override IResultSet ExecuteKill() {
			SqlKillStatement kill = statement.GetKill();
			string queryId = kill.GetQueryId();
			if (!StringHelper.IsNullOrEmpty(queryId)) {
				CacheManager.CancelQuery(queryId, false);
			}
			return new ResultSetOperation(0);
		}
	}

	sealed class ResetStatementOperation : StatementExecutor {
		/// <summary>
		/// Clears the schema cache only when the reset asks for it, then rebuilds metadata whenever
		/// the cachemetadata property is true.
		/// </summary>
		protected internal override IResultSet ExecuteReset() {
			SqlResetStatement reset = statement.GetReset();
			if (reset.GetResetSchemaCache()) {
				SchemaCache2.Clear();
			}
			if (connection.GetBoolProperty("cachemetadata", false)) {
				MetadataRefresher refresher = new MetadataRefresher(connection, null);
				refresher.Refresh();
			}
			return new ResultSetOperation(0);
		}
	}

	/// <summary>
	/// Walks a statement and records whether it reads a cache or temp table, or uses a known
	/// aggregate function. Visit must run over the statement before NeedsRewrite is asked.
	/// </summary>
	sealed class CacheTableVisitor : SqlModifier {

		/// <summary>
		/// True only when the walk found neither a cache or temp table nor an aggregate.
		/// </summary>
		public bool NeedsRewrite() {
			return !usesCacheTable && !usesAggregation;
		}

		protected override SqlTable Visit(SqlTable table) {
			// Nested query and join tables are not checked by name and are passed to the base
			// visitor instead.
			if (table != null && !table.IsNestedQueryTable() && !table.IsNestedJoinTable()) {
				string name = table.GetName();
				if (SqlUtilities.IsCacheTable(name) || SqlUtilities.IsTempTable(name)) {
					// A match returns without calling the base visitor, so the table is not walked
					// further.
					usesCacheTable = true;
					return table;
				}
			}
			return base.Visit(table);
		}

		protected override SqlColumn Visit(SqlColumn column) {
			SqlFormulaColumn formula = column as SqlFormulaColumn;
			// A formula column named after a known aggregate sets the flag and stops the descent
			// into that column.
			if (formula != null && SqlUtilities.IsKnownAggragation(formula.GetColumnName())) {
				usesAggregation = true;
				return column;
			}
			return base.Visit(column);
		}

		private bool usesCacheTable = false;

		private bool usesAggregation = false;
	}

	/// <summary>
	/// Drops or empties the metadata cache tables that match a requested cache type. Failures to
	/// drop or delete are logged rather than thrown.
	/// </summary>
	sealed class CacheTableCleaner : ConnectionCommandBase {
		private SharePointConnection2 connection;

		private ILogger logger;

		public string GetCacheFilter() {
			return null;
		}

		/// <summary>
		/// Sets the connection and logger fields that DropTable and DeleteRows log through, so it
		/// must run before either helper.
		/// </summary>
		public void ClearCache(CommandArguments args) {
			string cacheType = args.GetString("CacheType");
			connection = (SharePointConnection2)args.GetObject("connection");
			logger = connection.GetLogger();
			IDataAccess dataAccess;
			try {
				dataAccess = connection.CreateCacheDataAccess(false);
			} catch (Exception e) {
				// A failure to open the cache store is rethrown as a CompileException carrying the
				// original message and exception.
				throw new CompileException("", StringHelper.GetMessage(e), e);
			}

			// "ALL" or a missing type drops all five tables; a type not listed below does nothing.
			if (StringHelper.EqualsIgnoreCase("ALL", cacheType) || StringHelper.IsNullOrEmpty(cacheType)) {
				DropTable(dataAccess, "sys_tables");
				DropTable(dataAccess, "sys_views");
				DropTable(dataAccess, "sys_sps");
				DropTable(dataAccess, "sys_tablecolumns");
				DropTable(dataAccess, "sys_spparams");
			} else if (StringHelper.EqualsIgnoreCase("TABLES", cacheType)) {
				DropTable(dataAccess, "sys_tables");
			} else if (StringHelper.EqualsIgnoreCase("VIEWS", cacheType)) {
				DropTable(dataAccess, "sys_views");
			} else if (StringHelper.EqualsIgnoreCase("PROCEDURES", cacheType)) {
				DropTable(dataAccess, "sys_sps");
			} else if (StringHelper.EqualsIgnoreCase("TABLECOLUMNS", cacheType)) {
				// With a name, only that table's column rows are deleted; without one, the whole
				// table is dropped.
				string tableName = args.GetString("Name");
				if (StringHelper.IsNullOrEmpty(tableName)) {
					DropTable(dataAccess, "sys_tablecolumns");
				} else {
					DeleteRows(dataAccess, "sys_tablecolumns", "TableName", tableName);
				}
			} else if (StringHelper.EqualsIgnoreCase("PROCEDUREPARAMETERS", cacheType)) {
				string procedureName = args.GetString("Name");
				if (StringHelper.IsNullOrEmpty(procedureName)) {
					DropTable(dataAccess, "sys_spparams");
				} else {
					DeleteRows(dataAccess, "sys_spparams", "ProcedureName", procedureName);
				}
			}
		}

		/// <summary>
		/// Treats a lookup that throws, returns null or returns no columns as "table absent", so
		/// the helpers skip it quietly.
		/// </summary>
		private bool TableExists(IDataAccess dataAccess, string table) {
			try {
				ColumnInfo[] columns = dataAccess.GetColumns(null, null, table);
				return columns != null && columns.Length > 0;
			} catch (Exception) {
				return false;
			}
		}

		/// <summary>
		/// Deletes every row, or with a column and value only the matching rows, binding the value
		/// as parameter p1 rather than into the SQL text.
		/// </summary>
		private void DeleteRows(IDataAccess dataAccess, string table, string column, string value) {
			if (!TableExists(dataAccess, table)) {
				return;
			}
			IResultSet result = null;
			CamlStringBuilder query = new CamlStringBuilder();
			try {
				QueryParameterCollection queryParameters = new QueryParameterCollection();
				query.Append("DELETE FROM [").Append(table).Append("]");
				if (!StringHelper.IsNullOrEmpty(column) && !StringHelper.IsNullOrEmpty(value)) {
					query.Append(" WHERE ").Append("[").Append(column).Append("] = @p1");
					queryParameters.Add(new QueryParameter("p1", 16, (object)value));
				}
				result = dataAccess.ExecuteQuery(new SQLQuery(SqlParser.Parse(query.ToString()), 1), queryParameters, 0);
				if (logger != null) {
					logger.Log(3, "", "[Connection: {0}]\tCleared the cache table '{1}.'", new string[] { connection.GetInstanceId(), table });
				}
			} catch (Exception e) {
				// The error is logged with the built query and not rethrown, so one bad table does
				// not stop the others.
				if (logger != null) {
					logger.Log(1, "", "[Connection: {0}]\tUnable to delete rows from the cache table '{1}'. Query:'{2}', Error: '{3}'",
						new string[] { connection.GetInstanceId(), table, query.ToString(), StringHelper.GetMessage(e) });
				}
			} finally {
				if (result != null) {
					// Errors from closing are swallowed so they cannot replace the outcome logged
					// above.
					try {
						result.Close();
					} catch (Exception) {
					}
				}
			}
		}

		/// <summary>
		/// Checks TableExists first, then also uses IF EXISTS; errors are logged, not thrown, as in
		/// DeleteRows.
		/// </summary>
		private void DropTable(IDataAccess dataAccess, string table) {
			if (!TableExists(dataAccess, table)) {
				return;
			}
			IResultSet result = null;
			CamlStringBuilder query = new CamlStringBuilder();
			try {
				QueryParameterCollection queryParameters = new QueryParameterCollection();
				query.Append("DROP TABLE IF EXISTS [").Append(table).Append("]");
				result = dataAccess.ExecuteQuery(new SQLQuery(SqlParser.Parse(query.ToString()), 1), queryParameters, 0);
				if (logger != null) {
					logger.Log(3, "", "[Connection: {0}]\tDropped the cache table '{1}'.", new string[] { connection.GetInstanceId(), table });
				}
			} catch (Exception e) {
				if (logger != null) {
					logger.Log(1, "", "[Connection: {0}]\tUnable to drop the cache table '{1}'. Query:'{2}', Error: '{3}'",
						new string[] { connection.GetInstanceId(), table, query.ToString(), StringHelper.GetMessage(e) });
				}
			} finally {
				if (result != null) {
					try {
						result.Close();
					} catch (Exception) {
					}
				}
			}
		}
	}

	/// <summary>
	/// Wraps an inner connection and passes calls through, but while failover is on, Server and
	/// Port come from its own lists at serverIndex.
	/// </summary>
	class FailoverConnection : ConnectionBase, IDataConnection, IConnectionEvents {
		private ConnectionBase inner;

		private int serverIndex;

		private bool failoverEnabled;

		private ValueList<string> ports;

		private ValueList<string> servers;

		/// <summary>
		/// Set by OnError from connection events; ShouldFailover uses it when the exception itself
		/// carries no cluster error, and a successful switch clears it.
		/// </summary>
		private Exception pendingError;

		/// <summary>
		/// Returns false at once when failover is off. Otherwise it tries another server when the
		/// error is a refused connection whose message contains "actively refused", when a
		/// ClusterException is found anywhere in the inner-exception chain, or when a cluster error
		/// is pending from OnError.
		/// </summary>
		public bool ShouldFailover(Exception error, IDataAccess dataAccess) {
			if (!failoverEnabled) {
				return false;
			}
			if (error is ConnectionRefusedException) {
				// Lower-casing makes the "actively refused" match case-insensitive; a refused
				// error without that text falls through to the chain check.
				string message = error.Message.ToLower();
				if (message.Contains("actively refused")) {
					return SwitchServer(error, dataAccess);
				}
			}
			Exception current = error;
			while (current != null && !(current is ClusterException)) {
				current = current.InnerException;
			}
			if (current != null) {
				return SwitchServer(error, dataAccess);
			}
			if (pendingError != null && pendingError is ClusterException) {
				return SwitchServer(pendingError, dataAccess);
			}
			return false;
		}

		public string GetCatalogName() {
			return inner.GetCatalogName();
		}

		public string GetSchemaName() {
			return inner.GetSchemaName();
		}

		public ValueList<string> ListConnectionPropertyNames() {
			return inner.ListConnectionPropertyNames();
		}

		public IDataAccess GetDataAccess() {
			return inner.GetDataAccess();
		}

		public IDataAccess CreateCacheDataAccess(bool value) {
			return inner.CreateCacheDataAccess(value);
		}

		/// <summary>
		/// Because Server and Port are read here from serverIndex, moving the index changes which
		/// server these properties report.
		/// </summary>
		public string GetConnectionProperty(string name) {
			if (failoverEnabled && StringHelper.EqualsIgnoreCase(name, "Server")) {
				return servers.GetItem(serverIndex);
			}
			if (failoverEnabled && StringHelper.EqualsIgnoreCase(name, "Port")) {
				return ports.GetItem(serverIndex);
			}
			return inner.GetConnectionProperty(name);
		}

		public bool GetBoolProperty(string name, bool defaultValue) {
			return inner.GetBoolProperty(name, defaultValue);
		}

		public string GetDbOptionStringOr(DbOptions option, string defaultValue) {
			return inner.GetDbOptionStringOr(option, defaultValue);
		}

		public bool GetDbOptionBoolOr(DbOptions option, bool defaultValue) {
			return inner.GetDbOptionBoolOr(option, defaultValue);
		}

		public EvaluationOptions GetPrimaryCache() {
			return inner.GetPrimaryCache();
		}

		public EvaluationOptions GetSecondaryCache() {
			return inner.GetSecondaryCache();
		}

		public void SetConnectionProperty(string name, string value) {
			inner.SetConnectionProperty(name, value);
		}

		public TableInfo[] GetTables(string catalog, string schema, string table) {
			return inner.GetTables(catalog, schema, table);
		}

		public TableInfo[] GetViews(string catalog, string schema, string view) {
			return inner.GetViews(catalog, schema, view);
		}

		public ColumnInfo[] GetColumns(string catalog, string schema, string table) {
			return inner.GetColumns(catalog, schema, table);
		}

		public SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
			return inner.GetProcedures(catalog, schema, procedure);
		}

		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
			return inner.GetProcedureParameters(catalog, schema, procedure);
		}

		public object GetDbOption(DbOptions option) {
			return inner.GetDbOption(option);
		}

		public void RegisterFunction(IFunction function) {
			inner.RegisterFunction(function);
		}

		public IFunctionResolver GetFunctionResolver(SqlStatement statement) {
			return inner.GetFunctionResolver(statement);
		}

		public IQueryEvaluation CreateQueryEvaluation() {
			return inner.CreateQueryEvaluation();
		}

		public MetadataStore GetSchemaCache() {
			return inner.GetSchemaCache();
		}

		public object GetExtensionObject(Type type) {
			return inner.GetExtensionObject(type);
		}

		public ILogger GetLogger() {
			return inner.GetLogger();
		}

		public void OnConnected(int statusCode, string description) {
		}

		public void OnHeader(string field, int code, string value) {
		}

		public void OnDataIn(byte[] data, bool endOfLine) {
		}

		/// <summary>
		/// Only this event has an effect; it stores the description as a pending ClusterException
		/// for ShouldFailover.
		/// </summary>
		public void OnError(int errorCode, string description) {
			pendingError = new ClusterException("ClusterConnection", description);
		}

		public void OnDisconnected(int statusCode, string description) {
		}

		public void OnEnd() {
		}

		public void OnServerCertificate(byte[] certificate, string subject, string issuer, string status, bool[] accept) {
		}

		public void OnLog(string message) {
		}

		/// <summary>
		/// Tries each other server once, in list order and wrapping around, and stops at the first
		/// one whose connection test passes; it logs the switch and the cause.
		/// </summary>
		private bool SwitchServer(Exception cause, IDataAccess dataAccess) {
			bool switched = false;
			int start = serverIndex;
			int next = start + 1;
			// Example: three servers and start 0 try indexes 1 and 2, then next becomes 3, and 3 %
			// 3 equals 0, so the loop ends. With one server, no index is tried.
			while (next % servers.GetCount() != start % servers.GetCount()) {
				// The index moves before the test, so GetConnectionProperty already reports the
				// candidate's Server and Port. If every test fails, the index stays on the last
				// server tried.
				serverIndex = next % servers.GetCount();
				next++;
				try {
					dataAccess.TestConnection();
				} catch (Exception) {
					continue;
				}
				switched = true;
				CamlStringBuilder message = new CamlStringBuilder();
				string server = servers.GetItem(serverIndex);
				string port = ports.GetItem(serverIndex);
				message.Append("Switch to Server [").Append(server).Append(":").Append(port).Append("], caused by [").Append(StringHelper.GetMessage(cause)).Append("]");
				ILogger logger = inner.GetLogger();
				if (logger != null) {
					logger.Log(2, "Cluster", message.ToString());
				}
				break;
			}
			// pendingError is cleared only after a successful switch, so a failed attempt leaves
			// it to trigger another try later.
			if (switched) {
				pendingError = null;
			}
			return switched;
		}
	}
}
