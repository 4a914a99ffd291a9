/*
 * Manages a provider's local cache: it picks the cache database provider, connection string and
 * file location, copies query results into cache tables, and keeps table and column metadata
 * caches. ExecuteCachedQuery is the main path. It handles named transactions kept in a static map,
 * runs the source query through a Command, then writes each row to the cache, either directly
 * through CacheManager or through a BatchTableWriter temp table that the finally block merges or
 * rolls back. Schema metadata lives in static TableInfoCache objects keyed by connection key and
 * guarded by SharePointConnection2.SyncRoot. globalTableCache is used when the schema cache
 * duration is zero.
 */
using System;
using System.IO;
using System.Reflection;
using System.Data;

using SharePointProvider;
using EvdeFen.Sql;

namespace SharePointProvider {
    /// <summary>
    /// One instance per SharePointConnection2. The instance fields hold that connection's cache
    /// state, while the static fields declared further down are shared by every instance.
    /// </summary>
    class CacheManager2 {
        private SharePointConnection2 connection;
        /// <summary>
        /// Reset at the start of each ExecuteCachedQuery. For tables listed for individual
        /// replication, it collects the ToString of the identifier column of each row.
        /// </summary>
        private ItemList<string> replicatedIds;
        /// <summary>
        /// Receives table and column metadata only when schemaCacheDuration is 0, and is then read
        /// with a fixed 7200-second limit instead of the configured duration.
        /// </summary>
        public TableInfoCache globalTableCache = new TableInfoCache();

        public MetadataProvider metadataStore = null;
        public CacheManager cacheConnection = null;
        public CacheManager tempDatabase = null;
        public QueryCache queryCache = null;
        public CacheManager metadataConnection = null;
        public CacheManager primaryConnection = null;
        /// <summary>
        /// Appended to a cache folder by GetCacheFilePath and GetCacheConnection; PrepareCacheStore
        /// uses the literal "cache.db" instead of this field.
        /// </summary>
        public string cacheFileName = "cache.db";
        /// <summary>
        /// -1 means the querycache property has not been read. LoadSettings replaces it with the
        /// parsed value, and only a value above 0 leads to a QueryCache being looked up or created.
        /// </summary>
        private int queryCacheSize = -1;
        /// <summary>
        /// Key for the static table caches and for QueryCache; it stays empty until
        /// UpdateCacheLocation fills it from connection.GetConnectionString(true).
        /// </summary>
        private string connectionKey = "";
        /// <summary>
        /// Expiry in seconds passed to the per-connection table and column caches. A value of 0
        /// makes storing also write to globalTableCache and makes lookups read from
        /// globalTableCache.
        /// </summary>
        private int schemaCacheDuration = 3600;
        /// <summary>
        /// When true, ExecuteCachedQuery turns off drop, truncate and alter-schema, and passes the
        /// flag on to BeginCaching.
        /// </summary>
        private bool readOnly = false;

        public CacheManager2(SharePointConnection2 c) {
            connection = c;
        }
        /// <summary>
        /// Reads every row of reader into IDataNode2 entries with all values turned into text. The
        /// reader is closed whether reading succeeds or throws; on an exception nothing is returned
        /// and the exception propagates after the close.
        /// </summary>
        public static ItemList<IDataNode2> ReadRows(IDataReader reader, SharePointConnection2 owner) {
            ItemList<IDataNode2> rows;
            try {
                rows = new ItemList<IDataNode2>();
                // The schema table is needed before any row is read because its BaseTableName
                // column drives the name mapping; row i of it describes column i of the reader.
                DataTable schemaTable = reader.GetSchemaTable();
                string[] columnNames = new string[reader.FieldCount];
                for (int i = 0; i < columnNames.Length; i++) {
                    columnNames[i] = reader.GetName(i);
                }
                // With UseInternalName on, a reader column name is replaced by the
                // internalcolumnname that GetColumnsWithPseudo reports for the same column of its
                // base table. For example, a column from table "Tasks" is looked up in the map
                // built for "tasks".
                if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.UseInternalName)) {
                    TypedHashtable<string, TypedHashtable<string, string>> internalNames = new TypedHashtable<string, TypedHashtable<string, string>>();
                    for (int i = 0; i < columnNames.Length; i++) {
                        string tableName = schemaTable.Rows[i]["BaseTableName"] as string;
                        // Columns whose base table or name is one for which CamlHelpers.kn holds
                        // keep their reader name unchanged.
                        if (CamlHelpers.kn(tableName) || CamlHelpers.kn(columnNames[i])) {
                            continue;
                        }
                        tableName = tableName.ToLower();
                        // Column maps are fetched once per lowercased table name and reused for
                        // later columns. A result that joins two tables therefore costs two
                        // GetColumnsWithPseudo calls, not one per column.
                        if (!internalNames.ContainsKey(tableName)) {
                            ColumnFilter columns = owner.GetColumnsWithPseudo(null, null, tableName);
                            TypedHashtable<string, string> columnMap = new TypedHashtable<string, string>();
                            for (int j = 0; j < columns.k(); j++) {
                                string columnName = columns.W(j);
                                string internalName = columns.EU(j, "internalcolumnname");
                                // Only pairs where both the name and the internal name pass the
                                // CamlHelpers.kn check go into the map.
                                if (!CamlHelpers.kn(columnName) && !CamlHelpers.kn(internalName)) {
                                    columnMap.Put(columnName, internalName);
                                }
                            }
                            internalNames.Put(tableName, columnMap);
                        }
                        // Lookup uses the exact column name returned by the reader; a name missing
                        // from the map keeps its original text.
                        if (internalNames.ContainsKey(tableName) && internalNames.Get(tableName).ContainsKey(columnNames[i])) {
                            columnNames[i] = internalNames.Get(tableName).Get(columnNames[i]);
                        }
                    }
                }
                while (reader.Read()) {
                    DataRecord record = new DataRecord();
                    // Each row is a new DataRecord wrapped in IResponseWrapper with s(true) set,
                    // and the wrapper is what is added to the result list.
                    IResponseWrapper wrapper = new IResponseWrapper(record);
                    wrapper.s(true);
                    IDataNode2 row = wrapper;
                    for (int i = 0; i < columnNames.Length; i++) {
                        string columnName = columnNames[i];
                        object value = reader.GetValue(i);
                        // Null and DBNull both become an empty string, so in the output a missing
                        // value cannot be told apart from an empty one.
                        if (value == null || value == DBNull.Value) {
                            value = "";
                        }
                        // The key comes from CamlHelpers.kZ on the possibly remapped column name,
                        // and the text from CamlHelpers.kH on the value.
                        string key = CamlHelpers.kZ(columnName);
                        string text = CamlHelpers.kH(value);
                        // DateTime values keep the kH text unless ReportsGMTTime is on. In that
                        // case DateTimeParser formats them as yyyy-MM-dd HH:mm:ss.
                        if (value is DateTime) {
                            DateTime date = (DateTime)value;
                            if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.ReportsGMTTime, false)) {
                                DateTimeParser parser = new DateTimeParser(date);
                                text = parser.p("yyyy-MM-dd HH:mm:ss", true);
                            }
                        }
                        row.AddEntry(key, text);
                    }
                    rows.Add(row);
                }
            } finally {
                // Failures while closing are swallowed, so they never replace an exception from
                // the reading loop or discard rows already read.
                try {
                    reader.Close();
                } catch (Exception) {
                }
            }
            return rows;
        }
        /// <summary>
        /// Requires an explicit cache connection string unless the provider is the C# SQLite one,
        /// for which GetCacheConnection builds a file-based string itself. cacheConnection is
        /// created whenever a string results.
        /// </summary>
        public void EnsureConnection() {
            string connectionProvider = GetCacheProvider();
            string connectionString = GetCacheConnection();

            // Any provider other than the SQLite type, according to SplitHelper.Compare2, with a
            // connection string for which CamlHelpers.kn holds raises a ConnectionException.
            if (!SplitHelper.Compare2(connectionProvider, "Community.CsharpSqlite.SQLiteClient.SqliteConnection") && CamlHelpers.kn(connectionString)) {
                throw ExceptionFactory.S("ConnectionException", "The Cache Connection property was not set.", new object[0]);
            }
            if (!CamlHelpers.kn(connectionString)) {
                cacheConnection = CreateCacheConnection();
            }
        }
        /// <summary>
        /// Closes the primary connection, releases the cache connection and calls q() on the
        /// metadata store, in that order, each only when it is set. Only the temp database close is
        /// guarded: its failure is logged at level 3 and rethrown as a new exception.
        /// </summary>
        public void CloseConnections() {
            string str;

            if (primaryConnection != null) {
                primaryConnection.CloseConnection();
            }
            if (cacheConnection != null) {
                cacheConnection.ReleaseConnection();
            }
            if (metadataStore != null) {
                metadataStore.q();
            }
            if (tempDatabase != null) {
                try {
                    tempDatabase.CloseConnection();
                } catch (Exception e) {
                    // The new exception carries only the message of the original error, not the
                    // exception itself.
                    str = "Temp database failed to close. Error: " + CamlHelpers.GetExceptionMessage(e);
                    connection.WriteLog(str, 3);
                    throw new System.Exception(ExceptionFactory.O("Temp database creation failed. Error: {0}", new object[] { CamlHelpers.GetExceptionMessage(e) }));
                }
                connection.WriteLog("Temp database closed successfully.", 3);
            }
        }
        /// <summary>
        /// Makes sure the folder from TypeMapper.C() exists and points metadataConnection at a
        /// SQLite file cache.db inside it. A file last accessed more than 30 minutes ago is deleted
        /// first, so PopulateMetadata rebuilds its contents.
        /// </summary>
        public void PrepareCacheStore() {
            string dataFolder = TypeMapper.C();

            System.IO.DirectoryInfo directoryInfo = new System.IO.DirectoryInfo(dataFolder);

            // A folder that cannot be created is reported as a CacheException with the underlying
            // message as its argument.
            if (!directoryInfo.Exists) {
                try {
                    directoryInfo.Create();
                } catch (Exception e) {
                    throw ExceptionFactory.S("CacheException", "The metadata used for additional design-time integration could not be loaded.", new object[] { e.Message });
                }
            }
            
            String schemaPath = System.IO.Path.Combine(dataFolder, "cache.db");

            System.IO.FileInfo fileInfo = new System.IO.FileInfo(schemaPath);

            // Example: a file last accessed 45 minutes ago is deleted; one accessed 10 minutes ago
            // is kept and reused.
            if (fileInfo.Exists && DateTime.Now.Subtract(fileInfo.LastAccessTime).TotalMinutes > 30) {
                // The existing connection is closed and cleared before the delete, so the null
                // check below opens a new one on the fresh file.
                if (metadataConnection != null) {
                    metadataConnection.CloseConnection();
                    metadataConnection = null;
                }
                try {
                    fileInfo.Delete();
                } catch (Exception e) {
                    throw ExceptionFactory.S("CacheException", "The metadata used for additional design-time integration could not be loaded.", new object[] { e.Message });
                }
            }
            if (metadataConnection == null) {
                metadataConnection = new CacheManager(DatabaseProvider.SqliteCsharp.GetConnectionName(), "data source=file:" + schemaPath);
            }
            // A new FileInfo is made because the earlier instance cached the file state from
            // before the possible delete. Setting LastAccessTime restarts the 30-minute window for
            // the next call.
            fileInfo = new System.IO.FileInfo(schemaPath);
            if (fileInfo.Exists) {
                fileInfo.LastAccessTime = DateTime.Now;
            }
        }
        /// <summary>
        /// Fills the metadata database only while it has no user tables, so this runs once per
        /// fresh cache.db. It creates the system tables, then registers each table and view the
        /// connection returns with their columns, and each procedure with its parameters.
        /// </summary>
        public void PopulateMetadata() {
            if (metadataConnection != null && !metadataConnection.HasUserTables()) {
                metadataConnection.CreateSystemTables();

                ListMetadata tables = connection.FindTables(null, null, null);

                // The catalog, schema and name of each table are read by index, and its columns
                // are fetched with schema, name and catalog in that order.
                for (int i = 0; i < tables.k(); i++) {
                    String tableCatalog = tables.n(i);
                    String tableSchema = tables.k(i);
                    String tableName = tables.W(i);

                    ColumnFilter columns = connection.GetColumnsWithPseudo(tableSchema, tableName, tableCatalog);

                    metadataConnection.RegisterTable(tableSchema, tableName, tableCatalog, false, columns);
                }

                ListMetadata views = connection.FindViews(null, null, null);
                for (int i = 0; i < views.k(); i++) {
                    String viewCatalog = views.n(i);
                    String viewSchema = views.k(i);
                    String viewName = views.W(i);

                    // Views pass the name and schema in the same order as the table call
                    // above.
                    ColumnFilter columns = connection.GetColumnsWithPseudo(viewSchema, viewName, viewCatalog);

                    // Same call as for tables except the flag is true, which is how views are told
                    // apart from tables in the metadata store.
                    metadataConnection.RegisterTable(viewSchema, viewName, viewCatalog, true, columns);
                }

                ProcedureInfoList procedureInfos = connection.GetProcedureList(null, null, null);
                for (int i = 0; i < procedureInfos.k(); i++) {
                    String procCatalog = procedureInfos.T(i);
                    String procSchema = procedureInfos.k(i);
                    String procName = procedureInfos.M(i);

                    // Procedure parameters are stored with CacheProcedure rather than
                    // RegisterTable.
                    ColumnReader parameters = connection.GetProcedureParameterList(procSchema, procName, procCatalog);

                    metadataConnection.CacheProcedure(procSchema, procName, procCatalog, parameters);
                }                
            }
        }
        /// <summary>
        /// Refreshes connectionKey from the full connection string when b is true or when
        /// CamlHelpers.kn does not hold for the current key; otherwise the key is left as it is.
        /// </summary>
        public void UpdateCacheLocation(bool b) {
            if (b || !CamlHelpers.kn(connectionKey)) {
                connectionKey = connection.GetConnectionString(true);
            }
        }
        /// <summary>
        /// Returns -1 until LoadSettings reads a querycache property, and the parsed value after
        /// that. Values of 0 or less leave queryCache unset.
        /// </summary>
        public int GetQueryCacheSize() {
            int cacheLevel = queryCacheSize;

            return cacheLevel;
        }
        /// <summary>
        /// Reads querycache and schemacacheduration from the connection properties. A missing or
        /// empty property keeps the current value, and a non-numeric one throws a
        /// ConnectionException. The query cache is looked up by the current connectionKey.
        /// </summary>
        public void LoadSettings() {
            string queryCacheValue = connection.GetConnectionProperty("querycache");
            if (queryCacheValue != null && queryCacheValue.Length > 0) {
                queryCacheSize = 0;
                try {
                    queryCacheSize = Int32.Parse(queryCacheValue);
                } catch (Exception) {
                    throw ExceptionFactory.S("ConnectionException", "The QueryCache property requires a numeric value.", new object[0]);
                }

                if (queryCacheSize > 0) {
                    // An existing QueryCache for the key, returned by QueryCache.O, is reused;
                    // QueryCache.T is called only when O returns null.
                    queryCache = QueryCache.O(connectionKey);
                    if (queryCache == null) {
                        queryCache = QueryCache.T(connectionKey);
                    }
                }
            }
            string schemaSchemaCacheDuration = connection.GetConnectionProperty("schemacacheduration");
            if (schemaSchemaCacheDuration != null && schemaSchemaCacheDuration.Length > 0) {
                // Example: schemacacheduration=0 sends later table and column info to
                // globalTableCache as well; 600 keeps it per connection with a 600-second
                // duration.
                schemaCacheDuration = 0;
                try {
                    schemaCacheDuration = Int32.Parse(schemaSchemaCacheDuration);
                } catch (Exception) {
                    throw ExceptionFactory.S("ConnectionException", "The SchemaCacheDuration property requires an integer value.", new object[0]);
                }
            }
        }
        /// <summary>
        /// Runs a cache statement. It first handles transaction open, commit or rollback by id and
        /// an optional rename. It then runs the source query and copies every row into the cache
        /// table, returning an EmptyResultSet that carries the number of rows processed. Each
        /// option is ORed between the statement and the connection's cache settings, so either side
        /// can switch it on but neither can switch it off.
        /// </summary>
        public EvdeFen.Sql.IResultSet ExecuteCachedQuery(string queryId, CacheManager cacheConnection, SqlCacheStatement cacheStatement, ItemList<QueryParameter> parameters) {
            // Transaction connections are created through the CacheManager2 the connection
            // reports, so they use that object's provider and connection settings.
            CacheManager2 cacheUtils = connection.GetMetadataCache();

            int totalCacheRows = 0;
            CacheManager transactionConnection = null;

            // Any open, commit or rollback request without a non-empty transaction id is rejected
            // before anything else runs.
            if (cacheStatement.GetOpenTransaction() || cacheStatement.GetCommitTransaction() || cacheStatement.GetRollbackTransaction()) {
                if (cacheStatement.GetTransactionId() == null || cacheStatement.GetTransactionId().Length <= 0) {
                    throw ExceptionFactory.S("ExecutionException", "Transaction Id was missing.", new object[0]);
                }
            }
            // Transaction ids are uppercased as keys of the static transactionConnections map, so
            // ids match regardless of case and are visible to every CacheManager2 instance.
            if (cacheStatement.GetTransactionId() != null && cacheStatement.GetTransactionId().Length > 0) {
                if (cacheStatement.GetOpenTransaction()) {
                    // Opening an id that is already in the map throws instead of replacing the
                    // live connection.
                    if (transactionConnections.ContainsKey(cacheStatement.GetTransactionId().ToUpper())) {
                        throw ExceptionFactory.S("ExecutionException", "Transaction [{0}] is already open.", new object[] { cacheStatement.GetTransactionId() });
                    }
                    transactionConnection = cacheUtils.CreateCacheConnection();
                    transactionConnections.Put(cacheStatement.GetTransactionId().ToUpper(), transactionConnection);
                    // The new connection is flagged for an external transaction, opened, and
                    // v(false) is called on its underlying connection. It then stays open in the
                    // map until a commit or rollback for the same id.
                    transactionConnection.UseExternalTransaction = true;
                    transactionConnection.OpenConnection();
                    transactionConnection.GetConnection().v(false);
                    return new EmptyResultSet(totalCacheRows);
                } else {
                    // A statement with an id that is not an open request replaces the
                    // cacheConnection argument with the stored connection, so its writes below go
                    // through that transaction.
                    cacheConnection = transactionConnections.Get(cacheStatement.GetTransactionId().ToUpper());
                    if (cacheConnection == null) {
                        throw ExceptionFactory.S("ExecutionException", "The transaction [{0}] does not exist.", new object[] { cacheStatement.GetTransactionId() });
                    }
                    // Commit and rollback call C() or n() on the underlying connection, close it
                    // and remove the id. Both return a zero-row result.
                    if (cacheStatement.GetCommitTransaction()) {
                        cacheConnection.GetConnection().C();
                        cacheConnection.CloseConnection();
                        transactionConnections.Take(cacheStatement.GetTransactionId().ToUpper());
                        return new EmptyResultSet(totalCacheRows);
                    } else if (cacheStatement.GetRollbackTransaction()) {
                        cacheConnection.GetConnection().n();
                        cacheConnection.CloseConnection();
                        transactionConnections.Take(cacheStatement.GetTransactionId().ToUpper());
                        return new EmptyResultSet(totalCacheRows);
                    }
                }
            }

            // A rename runs on the cache connection and then continues. When there is no cache
            // statement, the method stops here with zero rows.
            if (cacheStatement.IsRenameStatement()) {
                SqlTable sqlTable = cacheStatement.GetTable();
                string renameTo = cacheStatement.GetRenameTo();
                cacheConnection.RunStatement(sqlTable.GetName(), renameTo);
            }
            if (cacheStatement.GetCacheStatement() == null) {
                return new EmptyResultSet(totalCacheRows);
            }
            // Fetch the results
            EvdeFen.Sql.SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
            // The cache statement is rebuilt to SQL with the connection's rebuild options and run
            // as a new command.
            builder.SetBuildOptions(connection.GetRebuildOptions());
            builder.SetStatement(cacheStatement.GetCacheStatement());
            string sql = builder.Build();

            string tableName = cacheStatement.GetTable().GetName();
            Command command = new CommandFactory().B(connection, 1, sql);
            // When the command supports it, its own caching is turned off, so the source query
            // runs without the command-level cache.
            if (command is CacheAwareCommand) {
                ((CacheAwareCommand)command).SetCacheEnabled(false);
            }
            // Schema-only statements set n(2) on the command and, below, never take the temp table
            // path.
            if (cacheStatement.GetSchemaOnly()) {
                command.n(2);
            }
            IResultSet results = command.il(parameters);

            CacheOptions connConfig = GetCacheSettings();
            // Example: truncate is true when either the statement or the connection's CacheOptions
            // asks for it; a false on one side never cancels a true on the other.
            bool truncate = cacheStatement.GetTruncate() || connConfig.GetWithTruncate();
            bool dropExisting = cacheStatement.GetDropExisting() || connConfig.GetDropExisting();
            bool autocommit = cacheStatement.GetAutoCommit() || connConfig.GetAutoCommit();
            // alterSchema applies only when the table is not being dropped.
            bool alterSchema = !dropExisting && (cacheStatement.GetAlterSchema() || connConfig.GetAlterSchema());
            bool continueOnError = cacheStatement.GetContinueOnError() || connConfig.GetContinueOnError();
            bool rollback = false;
            totalCacheRows = 0;
            // Read-only mode keeps autocommit and continueOnError but never drops, truncates or
            // alters the cache table.
            if (readOnly) {
                dropExisting = false;
                truncate = false;
                alterSchema = false;
            }
            // Rows go through a temp table only when the statement asks for it and returns data
            // rather than just a schema.
            bool useTempTable = cacheStatement.UseTempTable && !cacheStatement.GetSchemaOnly();
            replicatedIds = new ItemList<String>();

            try {
                if (dropExisting) {
                    cacheConnection.DropTable(tableName);
                }
                if (useTempTable) {
                    // The BatchTableWriter is stored as the Dialect of the cacheConnection held by
                    // the connection's metadata cache, while it writes to the argument connection.
                    // The finally block reads it back from the same place.
                    connection.GetMetadataCache().cacheConnection.Dialect = new BatchTableWriter(cacheConnection, results.GetMetadata(), cacheStatement);
                    connection.GetMetadataCache().cacheConnection.Dialect.BeginBatch(cacheStatement);
                    connection.GetMetadataCache().cacheConnection.UseExternalTransaction = true;
                }
                SqlStatement statement = null;
                // BeginCaching gets the SqlStatement from QueryResult.e() when available.
                // Otherwise it uses the command's parsed query: a SELECT * is first rewritten
                // against the actual result columns, then annotated by ColumnMetadataVisitor.
                if (results is QueryResult) {
                    statement = ((QueryResult)results).e();
                }
                else {
                    SqlParser sqlParser = command.GetQuery();
                    if (sqlParser.GetSelect() != null && sqlParser.GetSelect().IsAsteriskQuery()) {
                        sqlParser = QueryRewriter.R(sqlParser, results);
                    }
                    ColumnMetadataVisitor table = new ColumnMetadataVisitor(connection, null, new ColumnFilter(results.GetMetadata()));
                    sqlParser.GetStatement().Accept(table);
                    statement = sqlParser.GetStatement();
                }
                // ClearTable runs only after BeginCaching has prepared, or possibly altered, the
                // target table for this change set.
                cacheConnection.BeginCaching(tableName, statement, results.GetMetadata(), alterSchema, autocommit, null, readOnly);                
                if (truncate) {
                    cacheConnection.ClearTable();
                }
                
                SqlTextBuilder2 sb = new SqlTextBuilder2();
                // The first Next() happens before the loop; each branch inside the loop sets
                // hasNext itself, so every path must update it or the loop would not end.
                bool hasNext = results.Next();
                int indexId = -1;

                // For tables listed in ReplicateQueryIndividualRecords, the first column index for
                // which IdentifierQuoter.G returns true is kept; -1 means no ids are collected.
                if (ShouldReplicateIndividually(tableName)) {
                    for (int i = 0; i < IdentifierQuoter.k(results); i++) {
                        if (IdentifierQuoter.G(cacheConnection, results, i)) {
                            indexId = i;
                            break;
                        }
                    }
                }

                while (hasNext) {
                    // When QueryStatSource.T no longer accepts the query id, caching stops with
                    // "Operation interrupted.", which goes through the rollback path.
                    if (queryId != null && !QueryStatSource.T(queryId)) {
                        throw new Exception("Operation interrupted.");
                    }
                    if (indexId != -1) {
                        replicatedIds.Add(IdentifierQuoter.F(results, indexId).ToString());
                    }
                    if (useTempTable) {
                        // In temp-table mode the return value of WriteRow becomes hasNext, since
                        // the reader is not advanced here. Errors are not caught per row on this
                        // path, so continueOnError has no effect.
                        hasNext = connection.GetMetadataCache().cacheConnection.Dialect.WriteRow(results, true);
                    }
                    else {
                        try {
                            // Each row is written with Update when the table was truncated and
                            // with Save otherwise.
                            if (truncate) {
                                cacheConnection.Update(results);
                            }
                            else {
                                cacheConnection.Save(results);
                            }
                            hasNext = results.Next();
                        }
                        catch (Exception e) {
                            // With continueOnError, a failing row is recorded in sb with its
                            // 1-based position and the loop moves on; the row still counts in
                            // totalCacheRows. For example, a failure on the third row gives
                            // "Failed to cache row [3] ...".
                            if (continueOnError) {
                                // Don't throw exception if continue on error option is set.
                                sb.fV("Failed to cache row [").fV(totalCacheRows + 1).fV("] ").fV(CamlHelpers.GetExceptionMessage(e)).fV(System.Environment.NewLine);
                                hasNext = results.Next();
                            }
                            else {
                                throw;
                            }
                        }
                    }
                    totalCacheRows++;
                    QueryStatSource.L(queryId, 1L);
                }
                // Collected row errors are raised together after all rows are read, so the catch
                // below still marks the change set for rollback even though other rows were
                // written.
                if (sb.b() > 0) {
                    throw new Exception(sb.ToString());
                }
                rollback = false;
                return new EmptyResultSet(totalCacheRows);
            } catch (Exception e) {
                // When rows were already processed and the statement itself set autocommit, the
                // row count is appended to the message, e.g. " Cache update affected: 5.". The
                // exception object is replaced.
                if (totalCacheRows > 0 && cacheStatement.GetAutoCommit()) {
                    e = new Exception(CamlHelpers.GetExceptionMessage(e) + " Cache update affected: " + totalCacheRows +  ".");
                }
                connection.WriteLog("Cache failed: " + CamlHelpers.GetExceptionMessage(e), 0);
                rollback = true;
                throw e;
            } finally {
                try {
                    // On failure, an initialized temp-table writer is rolled back, its temp table
                    // is dropped when Ok, and the writer is released and cleared. On success, any
                    // writer merges into the target and is cleared.
                    if (rollback) {
                        if (connection.GetMetadataCache().cacheConnection.Dialect != null && connection.GetMetadataCache().cacheConnection.Dialect.initialized) {
                            connection.GetMetadataCache().cacheConnection.Dialect.Rollback();
                            if (connection.GetMetadataCache().cacheConnection.Dialect.Ok) {
                                connection.GetMetadataCache().cacheConnection.Dialect.DropTempTable(connection.GetMetadataCache().cacheConnection.Dialect.TempTableName);
                            }
                            connection.GetMetadataCache().cacheConnection.Dialect.Release();
                            connection.GetMetadataCache().cacheConnection.Dialect = null;
                        }
                    }
                    else {
                        if (connection.GetMetadataCache().cacheConnection.Dialect != null) {
                            connection.GetMetadataCache().cacheConnection.Dialect.MergeToTarget(false);
                            connection.GetMetadataCache().cacheConnection.Dialect = null;
                        }
                    }
                } finally {
                    // EndChangeSet is in an inner finally, so it runs even if the temp-table
                    // cleanup throws. It receives true on success and false after a failure.
                    cacheConnection.EndChangeSet(!rollback);
                }
                // The source result set is closed last, after the cache side has been finished.
                results.Close();
            }
        }
        /// <summary>
        /// Inserts the rows of the cache statement's query into an existing cache table, counting
        /// only rows whose Insert reports affected rows. If the table is missing, nothing is
        /// written and zero is returned. Unlike ExecuteCachedQuery, it has no transaction,
        /// temp-table or read-only handling.
        /// </summary>
        public EvdeFen.Sql.IResultSet CacheQueryResults(string queryId, CacheManager cacheConnection, SqlCacheStatement cacheStatement, ItemList<EvdeFen.Sql.QueryParameter> parameters) {
            int totalCacheRows = 0;

            EvdeFen.Sql.SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
            string sql = builder.Build(cacheStatement.GetCacheStatement());

            string tableName = cacheStatement.GetTable().GetName();
            Command command = new CommandFactory().B(connection, 1, sql);

            EvdeFen.Sql.IResultSet results = null;
            try {
                results = command.il(parameters);
            
                // The query has already run when this check fails; the early return still closes
                // results through the finally.
                bool exists = cacheConnection.TableExists(tableName);
                if (!exists) {                
                    return new EmptyResultSet(totalCacheRows);
                }
                // Options come from the cache connection's own CacheOptions rather than from
                // GetCacheSettings.
                bool alterSchema = cacheStatement.GetAlterSchema() || cacheConnection.GetOptions().GetAlterSchema();
                bool autocommit = cacheStatement.GetAutoCommit() || cacheConnection.GetOptions().GetAutoCommit();
                cacheConnection.Cache(tableName, command.GetQuery().GetStatement(), results.GetMetadata(), alterSchema, autocommit, null);
                while (results.Next()) {
                    cacheConnection.Insert(results);
                    // Example: 10 rows read, of which 3 inserts affect no rows, give a count of 7.
                    if (cacheConnection.GetRowsAffected() > 0) {
                        totalCacheRows++;
                    }
                }
                cacheConnection.EndChangeSet(true);
            } catch (Exception e) {
                // A failure ends the change set with false before the exception propagates.
                cacheConnection.EndChangeSet(false);
                throw e;
            } finally {
                if (results != null) {
                    results.Close();
                }
            }
            return new EmptyResultSet(totalCacheRows);
        }
        /// <summary>
        /// Builds a new CacheManager from the provider, connection string, database type and cache
        /// settings resolved on each call, and sets the owning connection as its logger.
        /// GetCacheDbType throws for an unrecognized cachedbtype.
        /// </summary>
        public CacheManager CreateCacheConnection() {
            CacheManager cacheManager = new CacheManager(GetCacheProvider(), GetCacheConnection(), GetCacheDbType(), GetCacheSettings());
            cacheManager.Logger = connection;
            return cacheManager;
        }
        /// <summary>
        /// Static, so open transactions are shared by all instances; keys are uppercased
        /// transaction ids.
        /// </summary>
        private static TypedHashtable<string, CacheManager> transactionConnections = new TypedHashtable<string, CacheManager>();
        /// <summary>
        /// Guards the static maps; it is the same object as SharePointConnection2.SyncRoot, so the
        /// connection class locks on it too.
        /// </summary>
        private static object syncLock = SharePointConnection2.SyncRoot;
        /// <summary>
        /// One lock object per uppercased key, handed out by GetLock; entries are never removed.
        /// </summary>
        public static TypedHashtable<string, object> keyLocks = new TypedHashtable<string, object>();
        /// <summary>
        /// Per-connection metadata caches keyed by lowercased connection key, created on demand by
        /// GetTableCache and aged by ExpireEntries.
        /// </summary>
        public static TypedHashtable<string, TableInfoCache> tableCachesByConnection = new TypedHashtable<string, TableInfoCache>();

        /// <summary>
        /// Returns the same object for keys that differ only in case, e.g. "abc" and "ABC", so
        /// callers can lock on it to serialize work per key. str must not be null, because it is
        /// uppercased.
        /// </summary>
        public static Object GetLock(String str) {
            Object lockObject;
            lock (syncLock) {
                String cacheKey = str.ToUpper();
                if (keyLocks.ContainsKey(cacheKey)) {
                    lockObject = keyLocks.Get(cacheKey);
                }
                else {
                    lockObject = new Object();
                    keyLocks.Put(cacheKey, lockObject);
                }
                return lockObject;
            }
        }
        /// <summary>
        /// Stores under the current connectionKey with schemaCacheDuration; see StoreTableInfo for
        /// the zero-duration case.
        /// </summary>
        public void SetTableInfo(string tableName, EvdeFen.Sql.TableInfo tableInfo, CacheScope level) {
            StoreTableInfo(connectionKey, tableName, tableInfo, level, schemaCacheDuration);
        }
        /// <summary>
        /// A hit is returned as Clone() of the cached entry; null is returned on a miss or an empty
        /// name.
        /// </summary>
        public EvdeFen.Sql.TableInfo GetTableInfo(string tableName, CacheScope level) {
            EvdeFen.Sql.TableInfo result = LoadTableInfo(connectionKey, tableName, level, schemaCacheDuration);

            return result;
        }
        /// <summary>
        /// Passes schemaCacheDuration to the per-connection cache, or reads globalTableCache with
        /// 7200 when the duration is 0.
        /// </summary>
        public EvdeFen.Sql.TableInfo[] GetTableInfos(CacheScope level) {
            EvdeFen.Sql.TableInfo[] tableInfoArray = LoadTableInfos(connectionKey, level, schemaCacheDuration);

            return tableInfoArray;
        }
        /// <summary>
        /// Forwards to StoreColumnInfos with the current connectionKey and schemaCacheDuration.
        /// </summary>
        public void SetColumnInfos(string strTableName, EvdeFen.Sql.ColumnInfo[] columnArray) {
            StoreColumnInfos(connectionKey, strTableName, columnArray, schemaCacheDuration);
        }
        /// <summary>
        /// Forwards to LoadColumnInfos with the current connectionKey and schemaCacheDuration.
        /// </summary>
        public EvdeFen.Sql.ColumnInfo[] GetColumnInfos(string tableName) {
            EvdeFen.Sql.ColumnInfo[] columns = LoadColumnInfos(connectionKey, tableName, schemaCacheDuration);

            return columns;
        }
        /// <summary>
        /// Returns true when any entry that CamlHelpers.h yields from the
        /// ReplicateQueryIndividualRecords setting, split on ",", equals str ignoring case;
        /// "Orders" and "orders" match. An unset or empty setting gives false.
        /// </summary>
        public static bool ShouldReplicateIndividually(string str) {
            string queryReplicationColumns = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.ReplicateQueryIndividualRecords);
            bool useId = false;
            if (queryReplicationColumns != null && !queryReplicationColumns.Equals("")) {
                String[] list = CamlHelpers.h(queryReplicationColumns, true, ",");
                foreach (String elem in list) {
                    if (elem.ToLower().Equals(str.ToLower())) {
                        useId = true;
                    }
                }
            }
            return useId;
        }
        /// <summary>
        /// Created on first call with the connection set on it, then reused; CloseConnections calls
        /// q() on it only if it exists.
        /// </summary>
        public MetadataProvider GetMetadataStore() {
            if (metadataStore == null) {
                metadataStore = new MetadataProvider(null);
                metadataStore.SetConnection(connection);
            }
            return metadataStore;
        }
        /// <summary>
        /// Ages the per-connection caches and the global cache, both with a fixed limit of 7200
        /// seconds.
        /// </summary>
        public void ExpireOldEntries() {
            ExpireEntries(7200);
        }
        /// <summary>
        /// Uses the configured location when it names a folder. Otherwise it probes whether a
        /// writable file named after the assembly can be created. A probe file it created is
        /// deleted afterwards; an existing one is kept.
        /// </summary>
        public string GetCacheFilePath() {
            // Order of choice: the folder derived by CamlHelpers.kA plus cacheFileName, then a
            // writable probe file named after the assembly, then the same file name under an
            // EvdeFen folder in ApplicationData, and an empty string if even that fails.
            connection.CheckLocationExists();
            string path = "";
            String cacheLocation = connection.GetLocation();
            String dataFolder = CamlHelpers.kA(cacheLocation);
            String resolvedLocation = connection.ResolveFilePath(connection.GetLocation(), false);
            if (!CamlHelpers.kn(dataFolder)) {
                dataFolder = CamlHelpers.R(dataFolder, cacheFileName);
            } else {
                if (!CamlHelpers.kn(resolvedLocation)) {
                    CamlHelpers.R(resolvedLocation, cacheFileName);
                }
                string fileName = "cache.db";
                bool canWrite = false;
                bool existed = true;
                FileStream stream = null;
                // The probe runs under the shared lock so two threads cannot create and delete the
                // same probe file at once.
                lock (syncLock) {
                    try {
                        Assembly executingAssembly = Assembly.GetExecutingAssembly();
                        fileName = executingAssembly.GetName().Name + ".db";
                        // An assembly loaded from the global assembly cache skips the probe, which
                        // leaves canWrite false and goes to the ApplicationData fallback.
                        if (!executingAssembly.GlobalAssemblyCache) {
                            path = connection.ResolveFilePath(fileName, true);
                            existed = System.IO.File.Exists(path);
                            // OpenOrCreate with ReadWrite both tests write access and may create
                            // the file; existed records whether it was there before the probe.
                            stream = System.IO.File.Open(path, FileMode.OpenOrCreate, FileAccess.ReadWrite);
                            canWrite = true;
                        }
                    }
                    catch (Exception) {
                    }
                    if (stream != null) {
                        stream.Close();
                        try {
                            if (!existed) System.IO.File.Delete(path);
                        }
                        catch {
                        }
                    }
                }
                // Example: for an assembly named Foo, the fallback is
                // ApplicationData/EvdeFen/Foo.db, with the folder created if missing.
                if (!canWrite) {
                    try {
                        String subfolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EvdeFen");
                        path = Path.Combine(subfolder, fileName);

                        if (!Directory.Exists(subfolder)) {
                            Directory.CreateDirectory(subfolder);
                        }
                    }
                    catch (Exception) {
                        path = "";
                    }
                }
                // In this branch the result is a file path rather than a folder.
                dataFolder = path;
            }
            return dataFolder;
        }
        /// <summary>
        /// An empty or missing cacheprovider property falls back to the C# SQLite connection type
        /// name.
        /// </summary>
        public string GetCacheProvider() {
            string connectionProvider = null;
            
            connectionProvider = connection.GetConnectionProperty("cacheprovider");

            string defaultCacheConnectionString;
            if (connectionProvider == null || connectionProvider.Length <= 0) {
                defaultCacheConnectionString = "Community.CsharpSqlite.SQLiteClient.SqliteConnection";
            } else {
                defaultCacheConnectionString = connectionProvider;
            }
            return defaultCacheConnectionString;
        }
        /// <summary>
        /// An explicit cacheconnection is returned as it is. Only for the SQLite provider without
        /// one is a "data source=file:" string built from cachelocation, or from GetCacheFilePath
        /// when that is unset. In the second case the computed path is written back as
        /// cachelocation, so later calls reuse it.
        /// </summary>
        public string GetCacheConnection() {
            String cacheConnectionString = connection.GetConnectionProperty("cacheconnection");
            if (CamlHelpers.kn(cacheConnectionString) && this.GetCacheProvider().ToLower().Equals("Community.CsharpSqlite.SQLiteClient.SqliteConnection".ToLower())) {
                string cacheFolderString = GetCacheLocation();

                if (CamlHelpers.kn(cacheFolderString)) {
                    cacheFolderString = GetCacheFilePath();
                    connection.SetRawConnectionProperty("cachelocation", cacheFolderString);
                }
                // When the location is an existing folder, FileHandle.h() and cacheFileName are
                // appended; otherwise the location itself is used as the file.
                if (Directory.Exists(cacheFolderString)) {
                    cacheFolderString += FileHandle.h() + cacheFileName;
                }
                cacheConnectionString = "data source=file:" + cacheFolderString;
            }
            return cacheConnectionString;
        }
        /// <summary>
        /// Returns cachelocation after SharePointConnection2.ResolvePath; GetCacheConnection treats
        /// a result for which CamlHelpers.kn holds as unset.
        /// </summary>
        public string GetCacheLocation() {
            string cacheFolderString = connection.GetConnectionProperty("cachelocation");
            cacheFolderString = SharePointConnection2.ResolvePath(cacheFolderString);
            return cacheFolderString;
        }
        /// <summary>
        /// Parses cache options from the connection string. A ProviderException falls back to
        /// default CacheOptions, while other exceptions propagate.
        /// </summary>
        public CacheOptions GetCacheSettings() {
            CacheOptions configurationMap;

            try {
                configurationMap = CacheOptions.CreateFromOptions(connection.GetConnectionString(false), null);
            }
            catch (ProviderException) {
                configurationMap = new CacheOptions();
            }
            return configurationMap;
        }
        /// <summary>
        /// Ignores null info and empty names, and uses uppercased names as keys. ControlCache and
        /// ReverseCache use separate store methods. When iExpireTime is 0 the entry goes into
        /// globalTableCache as well as the per-connection cache. Other scopes store nothing.
        /// </summary>
        private void StoreTableInfo(string str, string strTableName, EvdeFen.Sql.TableInfo tableInfo, CacheScope cacheLevel, int iExpireTime) {
            if (tableInfo == null || strTableName.Length == 0) {
                return;
            }
            TableInfoCache cacheMgr = GetTableCache(str);
            if (cacheLevel == CacheScope.ControlCache) {
                cacheMgr.a(strTableName.ToUpper(), tableInfo);
                if (iExpireTime == 0) {
                    globalTableCache.a(strTableName.ToUpper(), tableInfo);
                }
            } else if (cacheLevel == CacheScope.ReverseCache) {
                cacheMgr.s(strTableName.ToUpper(), tableInfo);
                if (iExpireTime == 0) {
                    globalTableCache.s(strTableName.ToUpper(), tableInfo);
                }
            }
        }
        /// <summary>
        /// Empty or null arrays and names are not stored, so a table with no columns is looked up
        /// again on each call. Each store is logged at level 5.
        /// </summary>
        private void StoreColumnInfos(string str, string strTableName, ColumnInfo[] columnArray, int iExpireTime) {
            if (columnArray == null || columnArray.Length == 0 || strTableName == null || strTableName.Length == 0) {
                return;
            }
            TableInfoCache cacheMgr = GetTableCache(str);

            cacheMgr.I(strTableName.ToUpper(), columnArray);
            if (iExpireTime == 0) {
                globalTableCache.I(strTableName.ToUpper(), columnArray);
            }
            connection.WriteLog("Caching " + columnArray.Length + " columns of the table " + strTableName + ".", 5);
        }
        /// <summary>
        /// A zero duration reads from globalTableCache with 7200 seconds instead of the
        /// per-connection cache; scopes other than ControlCache and ReverseCache return null.
        /// </summary>
        private EvdeFen.Sql.TableInfo[] LoadTableInfos(string str, CacheScope cacheLevel, int iExpireTime) {
            EvdeFen.Sql.TableInfo[] tableInfoArray = null;

            if (cacheLevel == CacheScope.ControlCache) {
                if (iExpireTime != 0) {
                    tableInfoArray = GetTableCache(str).b(iExpireTime);                    
                } else {
                    tableInfoArray = globalTableCache.b(7200);
                }
            } else if (cacheLevel == CacheScope.ReverseCache) {
                if (iExpireTime != 0) {
                    tableInfoArray = GetTableCache(str).C(iExpireTime);
                } else {
                    tableInfoArray = globalTableCache.C(7200);
                }
            }
            return tableInfoArray;
        }
        /// <summary>
        /// Null or empty names return null without touching any cache.
        /// </summary>
        private EvdeFen.Sql.TableInfo LoadTableInfo(string str, string strTableName, CacheScope cacheLevel, int iExpireTime) {
            if (strTableName == null || strTableName.Length <= 0) {
                return null;
            }
            TableInfo tableInfo = null;
            if (cacheLevel == CacheScope.ControlCache) {
                if (iExpireTime != 0) {
                    tableInfo = GetTableCache(str).u(strTableName.ToUpper(), iExpireTime);                    
                }
                else {
                    tableInfo = globalTableCache.u(strTableName.ToUpper(), 7200);
                }
            } else if (cacheLevel == CacheScope.ReverseCache) {
                if (iExpireTime != 0) {
                    tableInfo = GetTableCache(str).R(strTableName, iExpireTime);
                }
                else {
                    tableInfo = globalTableCache.R(strTableName.ToUpper(), 7200);
                }
            }
            return tableInfo == null ? null : tableInfo.Clone();
        }
        /// <summary>
        /// A hit goes through ColumnBuilder.Z before it is returned, and is logged at level 5 with
        /// its column count; a miss returns null.
        /// </summary>
        private EvdeFen.Sql.ColumnInfo[] LoadColumnInfos(string str, string strTableName, int iExpireTime) {
            EvdeFen.Sql.ColumnInfo[] columnArray = null;

            if (iExpireTime != 0) {
                columnArray = GetTableCache(str).O(strTableName.ToUpper(), iExpireTime);
            } else {
                columnArray = globalTableCache.O(strTableName.ToUpper(), 7200);
            }

            if (columnArray != null) {
                columnArray = ColumnBuilder.Z(columnArray);
                connection.WriteLog("Retrieved " + columnArray.Length + " cached columns of the table " + strTableName + ".", 5);
            }
            return columnArray;            
        }
        /// <summary>
        /// Per-connection caches are aged only when secs is positive, while the global cache is
        /// always aged with 7200 seconds.
        /// </summary>
        private void ExpireEntries(int secs) {
            lock (syncLock) {
                if (secs > 0) {
                    foreach (String cache in tableCachesByConnection.GetKeys()) {
                        tableCachesByConnection.Get(cache).P(secs);
                    }
                }
                globalTableCache.P(7200);
            }
        }
        /// <summary>
        /// Maps cachedbtype to ProviderKind using SplitHelper.Compare2. An empty or missing value
        /// gives Generic, and any unknown value throws a ConnectionException.
        /// </summary>
        private ProviderKind GetCacheDbType() {
            string str = connection.GetConnectionProperty("cachedbtype");
            ProviderKind type = ProviderKind.Generic;

            if (str == null || str.Length <= 0) {
                return type;
            }
            else if (SplitHelper.Compare2(str, "MySQL")) {
                return ProviderKind.MySQL;
            }
            else if (SplitHelper.Compare2(str, "SQLServer")) {
                return ProviderKind.SQLServer;
            }
            else if (SplitHelper.Compare2(str, "Oracle")) {
                return ProviderKind.Oracle;
            }
            else if (SplitHelper.Compare2(str, "PostgreSQL")) {
                return ProviderKind.PostgreSQL;
            }
            else if (SplitHelper.Compare2(str, "Generic")) {
                return ProviderKind.Generic;
            }
            else {
                throw ExceptionFactory.S("ConnectionException", "The value for Cache DB Type was not recognized: [{0}]. Possible values are 'MySQL', 'SQLServer', 'Oracle', and 'Generic'.", new Object[] { str });
            }
        }
        /// <summary>
        /// Lowercases the key, so connection strings that differ only in case share one cache. A
        /// missing cache is created and registered under the lock.
        /// </summary>
        private static TableInfoCache GetTableCache(string str) {
            String cacheKey = str.ToLower();
            lock (syncLock) {
                TableInfoCache cacheMgr = tableCachesByConnection.Get(cacheKey);

                if (cacheMgr == null) {
                    cacheMgr = new TableInfoCache();
                    tableCachesByConnection.Put(cacheKey, cacheMgr);
                }
                return cacheMgr;
            }
        }
        /// <summary>
        /// Takes effect on the next ExecuteCachedQuery call.
        /// </summary>
        public void SetReadOnly(bool state) {
            readOnly = state;
        }
    }
}
