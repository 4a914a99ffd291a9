using System;
using System.Text;
using System.IO;
using System.Reflection;

using EvdeFen.Sql;

using SharePointProvider;

namespace SharePointProvider {
  /// <summary>
  /// Abstract because subclasses must supply GetSqlDialect; everything else about connection state,
  /// metadata lookup and logging is handled here.
  /// </summary>
  internal abstract class SharePointConnection2 : EvdeFen.Sql.IDataConnection, IConnectionHost {
    /* Private Members */
    private EvdeFen.Sql.IDataAccess dataAccess;
    /// <summary>
    /// Created in the constructor with this connection; GetColumns, QueryTables and QueryViews read
    /// from and write to it, and OpenInternal and ResetState manage its connection.
    /// </summary>
    private CacheManager2 metadataCache;
    private IResultSink resultSink;
    /// <summary>
    /// Assigned only through SetTransactionContext; ResetState calls into it when it is not null,
    /// before closing the metadata cache.
    /// </summary>
    private TableCache transactionContext;
    /// <summary>
    /// While this is null, GetConnectionContext hands out a new ResultCache on every call rather
    /// than a shared one.
    /// </summary>
    private ResultCache connectionContext;
    /// <summary>
    /// Filled by BuildDbOption during OpenInternal and cleared by ResetState;
    /// ApplyDynamicPropertyDefaults reads it, so it must be set before that step runs.
    /// </summary>
    private EvdeFen.Sql.DbOption dbOption;
    /// <summary>
    /// Built on first use by GetValueFormatter from properties read at that moment; ResetState
    /// clears it so the next open reads the properties again.
    /// </summary>
    private ValueFormatter valueFormatter;
    public abstract SqlDialect GetSqlDialect();

    /* Constructor */

    public SharePointConnection2()
      : this((String)null) {
    }

    public int PoolIndex = -1;
    /// <summary>
    /// Keys are whatever SetRawConnectionProperty produces from the given name; values are stored
    /// as Object, so GetConnectionProperty returns null for any value that is not a String.
    /// </summary>
    private TypedHashtable<String, Object> properties = new TypedHashtable<String, Object>();
    /// <summary>
    /// Receives the raw connection string in the constructor; OpenInternal later hands it the
    /// culture from the culture property, and it supplies the culture used by the value formatter
    /// and table filters.
    /// </summary>
    private ConnectionStringBuilder connectionStringBuilder = new ConnectionStringBuilder();
    /// <summary>
    /// Fixed per instance; used as the key when registering with and removing from ConnectionPool,
    /// and to name the sink log target in InitializeLogging.
    /// </summary>
    private String instanceId = UniqueIdFactory.I();
    /// <summary>
    /// Set by InitializeLogging and cleared at the end of Close; WriteLog writes to the log file
    /// only while it is non-null.
    /// </summary>
    private String logId = null;
    /// <summary>
    /// A sequence number from CreateConnectionName; it tags every log-file line and is what the
    /// synthetic _userconnection property returns.
    /// </summary>
    private String connectionName = null;
    /// <summary>
    /// Set true only as the last step of OpenInternal, so an exception anywhere earlier in opening
    /// leaves the connection reported as closed.
    /// </summary>
    private bool isOpen = false;
    /// <summary>
    /// If a sink is set before Open and no log file is configured, InitializeLogging logs to a
    /// target named after the instance id and raises the stored verbosity to at least 3.
    /// </summary>
    private IOrdinalWriter logSink = null;
    /// <summary>
    /// WriteLog forwards a message here only at level -1 or at a level no greater than the current
    /// verbosity.
    /// </summary>
    private LogWriter logWriter = null;
    /// <summary>
    /// These defaults stay in effect unless LoadValueModes finds emptyvaluemode or nullvaluemode
    /// among the properties during open.
    /// </summary>
    internal ValueMode EmptyValueMode = ValueMode.o;
    internal ValueMode NullValueMode = ValueMode.p;
    /// <summary>
    /// Functions registered through RegisterFunction are added here locally;
    /// ConfigureFunctionResolver sets its pending lookup from allowcustomfunctions during open.
    /// </summary>
    private SqlFunctionResolver functionResolver = new SqlFunctionResolver();
    private bool readOnly = false;
    /// <summary>
    /// Released by CloseNativeConnection, which ignores any error from closing it and nulls the
    /// field either way.
    /// </summary>
    private QueryResult nativeConnection = null;

    /// <summary>
    /// One lock shared by every instance: it guards the name counter and serializes table, view,
    /// procedure and parameter metadata queries across all connections in the process.
    /// </summary>
    public static Object SyncRoot = new Object();
    /// <summary>
    /// Starts at 1, so the first connection created is named "1", the next "2", and so on.
    /// </summary>
    private static long connectionCounter = 1L;

    /// <summary>
    /// The name and the metadata cache are set up before the connection string is handed to the
    /// builder; nothing here opens or contacts the data source.
    /// </summary>
    public SharePointConnection2(String connectionString) {
      this.connectionName = CreateConnectionName();
      this.metadataCache = new CacheManager2(this);
      this.resultSink = null;
      this.connectionStringBuilder.y(connectionString);
    }

    /// <summary>
    /// Catalog lookup order: the property named by the configured CatalogProperty option, else
    /// "catalog". While closed, a missing value falls back to "EvdeFen". An empty result becomes
    /// "", and it is upper-cased when UpperCaseIdentifiers is on.
    /// </summary>
    public String GetCatalogName() {
      String catalog;
      String catalogProperty = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.CatalogProperty);

      if (!CamlHelpers.kn(catalogProperty))
        catalog = this.GetConnectionProperty(catalogProperty);
      else
        catalog = this.GetConnectionProperty("catalog");

      // The fallback applies only while closed, because once open InitializeCatalogAndSchema has
      // normally stored a catalog. Example: closed, no catalog property and UpperCaseIdentifiers
      // on gives "EvdeFen" then "EVDEFEN".
      if (this.isOpen == false && catalog == null)
        catalog = "EvdeFen";

      if (CamlHelpers.kn(catalog))
        catalog = "";

      if (this.IsUpperCaseIdentifiers())
        catalog = catalog.ToUpper();

      return catalog;
    }

    /// <summary>
    /// A non-empty schema setting wins. Otherwise the property named by SchemaProperty, or
    /// "schema", is used. While closed, null falls back to "SharePoint". Once open, a null schema
    /// with UpperCaseIdentifiers on becomes "".
    /// </summary>
    public String GetSchemaName() {
      // GetSchemaSetting returns "" when AllowMultipleSchemas is off, so in that case the property
      // lookup below is what decides the schema.
      String schema = this.GetSchemaSetting();

      if (schema == null || schema.Length == 0) {
        String schemaProperty = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.SchemaProperty);

        if (!CamlHelpers.kn(schemaProperty))
          schema = this.GetConnectionProperty(schemaProperty);
        else
          schema = this.GetConnectionProperty("schema");
      }

      if (this.isOpen == false && schema == null)
        schema = "SharePoint";

      // The null-to-empty conversion happens only when upper-casing; with UpperCaseIdentifiers off
      // an open connection can still return a null schema.
      if (this.IsUpperCaseIdentifiers())
        schema = (schema == null ? "" : schema.ToUpper());

      return schema;
    }

    public bool IsOpen() {
      bool result = this.isOpen;
      return result;
    }

    /// <summary>
    /// Errors from closing are swallowed so that Close always goes on to disconnect and reset.
    /// </summary>
    protected internal void CloseNativeConnection() {
      if (this.nativeConnection != null) {
        try {
          this.nativeConnection.Close();
        } catch (Exception) {
        }
        this.nativeConnection = null;
      }
    }

    public virtual void Open() {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();
      // The edition is read before OpenInternal runs so it is available for the failure message as
      // well as the success message.
      string edition = connectionStringBuilder.G();
      // Any exception from OpenInternal is logged at level 0 together with the masked connection
      // string and rethrown as a ProviderException with category ConnectionException.
      try {
        OpenInternal();
      } catch (Exception exception) {
        logMessage.fV("Failed to open SharePoint connection. Version: [16.0.6254.0].");

        if (!CamlHelpers.kn(edition))
          logMessage.fV(" Edition: [" + edition + "].");

        this.WriteLog(logMessage.ToString(), 0);
        // The second argument masks secret values, so the logged connection string does not carry
        // them in clear text.
        this.WriteLog("Connection String: " + this.BuildConnectionString(false, true), 0);

        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exception));
      }

      logMessage.fV(MessageFormatter.L("Opened {0} connection. Version: {1}.",
        new object[] { "SharePoint", "16.0.6254.0" }));

      if (!CamlHelpers.kn(edition))
        logMessage.fV(" ").fV(MessageFormatter.L("Edition: [{0}].", new object[] { edition }));

      this.WriteLog(logMessage.ToString(), 1);
      // Both success lines are written at level 1, so they appear at the default verbosity.
      this.WriteLog(MessageFormatter.L("Connection String: {0}", new object[] { this.BuildConnectionString(false, true) }), 1);

      // Runs after OpenInternal has set isOpen, so if the test fails the exception propagates but
      // the connection remains marked open.
      if (GetBooleanProperty("ConnectOnOpen", false))
        TestConnection();
    }

    /// <summary>
    /// The native connection is closed first and unconditionally; disconnecting and resetting
    /// happen only when the connection is open, yet the "Closed" line is logged in both cases.
    /// </summary>
    public virtual void Close() {
      this.CloseNativeConnection();

      try {
        if (this.isOpen) {
          // Disconnect logs its own errors and returns instead of throwing, so this catch mainly
          // reports failures from ResetState.
          this.Disconnect();
          this.ResetState();
        }
      } catch (Exception exc) {
        this.WriteLog("Failed to close SharePoint connection. " + CamlHelpers.Yk(exc), 1);
        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
      }

      this.WriteLog(MessageFormatter.L("Closed {0} connection.", new object[] { "SharePoint" }), 1);

      // Released only after the final close message, because WriteLog writes to the file only
      // while logId is still set.
      LogFile.M(this.logId);
      this.logId = null;
    }

    public void TestConnection() {
      // The data access object is obtained outside the try, so a failure while creating it is not
      // wrapped in a ProviderException.
      EvdeFen.Sql.IDataAccess access = this.GetDataAccess();

      try {
        access.TestConnection();
      } catch (Exception exc) {
        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
      }
    }

    public String[] GetCatalogNames() {
      String[] catalogs = null;

      // With multiple catalogs any data access error is swallowed and null is returned;
      // InitializeCatalogAndSchema checks for null before using the list.
      if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false)) {
        try {
          catalogs = this.GetDataAccess().GetCatalogs();
        } catch (Exception) { }
      } else {
        catalogs = new String[] { "EvdeFen" };
      }

      return catalogs;
    }

    public EvdeFen.Sql.SchemaInfo[] GetSchemaInfos(String catalog) {
      EvdeFen.Sql.SchemaInfo[] schemas = null;

      // As in GetCatalogNames, an error from the data access leaves the result null rather than
      // throwing.
      if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false)) {
        try {
          schemas = this.GetDataAccess().GetSchemas(catalog);
        } catch (Exception) { }
      } else {
        String schema;
        // In the single-schema branch the catalog argument is ignored and exactly one SchemaInfo
        // is returned under catalog "EvdeFen".
        if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.AllowMultipleSchemas, false))
          schema = this.GetSchemaName();
        else
          schema = "SharePoint";

        schemas = new EvdeFen.Sql.SchemaInfo[] { new EvdeFen.Sql.SchemaInfo("EvdeFen", schema, null) };
      }

      return schemas;
    }

    public virtual EvdeFen.Sql.TableInfo[] GetTables(String catalog, String schema) {
      // A null table name asks QueryTables for every table instead of one.
      return this.QueryTables(catalog, schema, (String)null);
    }

    public virtual EvdeFen.Sql.TableInfo[] GetViews(String catalog, String schema) {
      return this.QueryViews(catalog, schema, (String)null);
    }

    public virtual EvdeFen.Sql.ColumnInfo[] GetColumns(String catalog, String schema, String table) {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();
      logMessage.fV(MessageFormatter.L("Executed column schema query: [{0}],", new object[] { table }));
      long startTime = Stopwatch.e();
      // Level 1 for a fresh query and 4 for a cache hit, so cached lookups appear only at higher
      // verbosity.
      int logLevel = 1;
      try {
        EvdeFen.Sql.ColumnInfo[] result;

        // The lock is taken per table name from CacheManager2, so two requests for the same table
        // cannot both query the source, while requests for other tables proceed in parallel.
        lock (CacheManager2.GetLock(table)) {
          EvdeFen.Sql.ColumnInfo[] tableColumns = null;
          // Expired entries are removed before the lookup so a stale column list leads to a new
          // query rather than being returned.
          this.metadataCache.ExpireOldEntries();
          EvdeFen.Sql.ColumnInfo[] columns = this.metadataCache.GetColumnInfos(table);

          if (columns == null) {
            this.WriteLog(MessageFormatter.L("Executing column schema query: [{0}].", new object[] { table }), 2);

            EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
            // With cachemetadata set, the access object is wrapped for this call only; the stored
            // dataAccess stays unwrapped.
            if (this.GetBooleanProperty("cachemetadata", false))
              access = new CachingDataAccess(this, access);

            // The returned columns can belong to more than one table, which is why they are
            // grouped and cached per table below.
            columns = access.GetColumns(catalog, schema, table);

            ItemList<EvdeFen.Sql.ColumnInfo[]> columnGroups = new ItemList<EvdeFen.Sql.ColumnInfo[]>();

            // With AllowListExtraColumns on, columns are grouped by lower-cased table name and
            // each is copied with a new ordinal; the counter restarts at zero when a new group key
            // appears, so columns from A, A, B get ordinals 0, 1 and 0.
            if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.AllowListExtraColumns)) {
              TypedHashtable<String, ItemList<EvdeFen.Sql.ColumnInfo>> groups = new TypedHashtable<String, ItemList<EvdeFen.Sql.ColumnInfo>>();
              int num = 0;

              foreach (EvdeFen.Sql.ColumnInfo column in columns) {
                String tableName = column.GetTableName();
                if (CamlHelpers.kn(table))
                  tableName = table;

                String key = tableName.ToLower();
                ItemList<EvdeFen.Sql.ColumnInfo> tableGroup;
                if (groups.ContainsKey(key))
                  tableGroup = groups.Get(key);
                else {
                  tableGroup = new ItemList<EvdeFen.Sql.ColumnInfo>();
                  groups.Put(key, tableGroup);
                  num = 0;
                }

                tableGroup.Add(new EvdeFen.Sql.ColumnInfo(num++, column));
              }

              KeyEnumerator keys = groups.GetKeyList();
              while (keys.fo()) {
                ItemList<EvdeFen.Sql.ColumnInfo> groupColumns = groups.Get((String)keys.fQ());
                columnGroups.Add(groupColumns.b());
              }
            } else {
              columnGroups.Add(columns);
            }

            // Each group is upper-cased if required and then cached under its own table name, so
            // one query can fill the cache for several tables at once.
            using (ItemEnumerator<EvdeFen.Sql.ColumnInfo[]> enumerator = columnGroups.a()) {
              while (enumerator.MoveNext()) {
                EvdeFen.Sql.ColumnInfo[] groupInfos = (EvdeFen.Sql.ColumnInfo[])enumerator.Current;

                if (this.IsUpperCaseIdentifiers()) {
                  ItemList<EvdeFen.Sql.ColumnInfo> upperColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
                  foreach (EvdeFen.Sql.ColumnInfo info in groupInfos) {
                    upperColumns.Add(new EvdeFen.Sql.ColumnInfo(info.GetOrdinal(), info.GetId(),
                      this.ApplyIdentifierCase(info.GetCatalogName()),
                      this.ApplyIdentifierCase(info.GetSchemaName()),
                      this.ApplyIdentifierCase(info.GetTableName()),
                      this.ApplyIdentifierCase(info.GetColumnName()),
                      info.GetDataType(),
                      info.GetColumnSize(),
                      info.GetPrecision(),
                      info.GetScale(),
                      info.GetDataTypeName(),
                      info.GetIsDbGenerated(),
                      info.GetIsOwnedByDB(),
                      info.GetIsHidden(),
                      info.GetIsNullable(),
                      info.GetIsReadonly(),
                      info.GetIsKey(),
                      info.GetIsAutoIncrement(),
                      info.GetDescription(),
                      info.GetReference(),
                      info.GetExtraInfo()));
                  }

                  groupInfos = upperColumns.n(typeof(EvdeFen.Sql.ColumnInfo));
                }

                String groupTableName = null;
                String internalTableName = null;
                if (groupInfos.Length > 0) {
                  // The first column stands for the whole group: its table name and its
                  // InternalTableName extra info identify which table the group belongs to.
                  groupTableName = groupInfos[0].GetTableName();
                  internalTableName = groupInfos[0].GetExtraInfo("InternalTableName");
                }

                if (CamlHelpers.kn(groupTableName))
                  groupTableName = table;

                // Only the first group that passes the helper comparison against the requested
                // table is returned; the internal name is checked before the group's own table
                // name.
                if (tableColumns == null && table != null) {
                  if (CamlHelpers.mm(internalTableName, table)) {
                    groupTableName = groupInfos[0].GetTableName();
                    tableColumns = groupInfos;
                  } else if (CamlHelpers.mm(groupTableName, table)) {
                    tableColumns = groupInfos;
                  }
                }

                // An existing cache entry for a table is never overwritten here, only a missing
                // one is filled.
                if (this.metadataCache.GetColumnInfos(groupTableName) == null)
                  this.metadataCache.SetColumnInfos(groupTableName, groupInfos);
              }
            }
          } else {
            // Cache hit: the cached array is returned as is, and the message below is logged at
            // level 4.
            tableColumns = columns;
            logLevel = 4;
            this.WriteLog(MessageFormatter.L("Executing column schema query: [{0}].", new object[] { table }), logLevel);
          }

          // Having no matching group, or a matching group with no columns, is treated as failure
          // and thrown as a ConnectionException.
          if (tableColumns == null || tableColumns.Length <= 0)
            throw ExceptionFactory.S("ConnectionException", "Unable to retrieve columns for table [{0}].", table);

          long endTime = Stopwatch.e();
          // The count logged is the length of the full fetched or cached array, which can differ
          // from the length of the returned group.
          logMessage.fV(" ").fV(MessageFormatter.L("Success: {0} results ({1} ms).", new object[] { columns.Length, endTime - startTime }));
          this.WriteLog(logMessage.ToString(), logLevel);

          result = tableColumns;
        }

        return result;
      } catch (Exception exception) {
        // On any failure the message is logged at level 1 with the error text and the same
        // exception object is thrown again.
        logMessage.fV(" ").fV(MessageFormatter.L("Error: {0}", new object[] { CamlHelpers.Yk(exception) }));
        this.WriteLog(logMessage.ToString(), 1);
        throw exception;
      }
    }

    public virtual EvdeFen.Sql.SpInfo[] GetProcedures(String catalog, String schema) {
      return this.QueryProcedures(catalog, schema, (String)null);
    }

    public virtual EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(String catalog, String schema, String procedure) {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();
      logMessage.fV(MessageFormatter.L("Executed procedure parameters schema query: [{0}].", new object[] { procedure }));
      long startTime = Stopwatch.e();

      try {
        // Parameter queries take the process-wide SyncRoot lock and are not stored in the metadata
        // cache, so each call goes to the data access object.
        lock (SharePointConnection2.SyncRoot) {
          EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
          if (this.GetBooleanProperty("cachemetadata", false))
            access = new CachingDataAccess(this, access);

          ItemList<EvdeFen.Sql.SpParameterInfo> list = new ItemList<EvdeFen.Sql.SpParameterInfo>();
          EvdeFen.Sql.SpParameterInfo[] parameters = access.GetProcedureParameters(catalog, schema, procedure);

          // With UpperCaseIdentifiers on, every parameter is copied with its catalog, schema,
          // procedure and parameter names upper-cased; all other fields are passed through
          // unchanged.
          if (this.IsUpperCaseIdentifiers()) {
            foreach (EvdeFen.Sql.SpParameterInfo info in parameters) {
              list.Add(new EvdeFen.Sql.SpParameterInfo(info.GetOrdinal(), info.GetId(),
                this.ApplyIdentifierCase(info.GetCatalogName()),
                this.ApplyIdentifierCase(info.GetSchemaName()),
                this.ApplyIdentifierCase(info.GetProcedureName()),
                this.ApplyIdentifierCase(info.GetParameterName()),
                info.GetParamType(),
                info.GetDataType(),
                info.GetColumnSize(),
                info.GetPrecision(),
                info.GetScale(),
                info.GetIsNullable(),
                info.GetDataTypeName(),
                info.GetDescription(),
                info.GetExtraInfo()));
            }

            parameters = list.n(typeof(EvdeFen.Sql.SpParameterInfo));
          }

          long endTime = Stopwatch.e();
          logMessage.fV(" ").fV(MessageFormatter.L("Success: {0} results ({1} ms).", new object[] { parameters.Length, endTime - startTime }));
          this.WriteLog(logMessage.ToString(), 1);

          return parameters;
        }
      } catch (Exception exception) {
        logMessage.fV(" ").fV(MessageFormatter.L("Error: {0}", new object[] { CamlHelpers.Yk(exception) }));
        this.WriteLog(logMessage.ToString(), 1);
        throw exception;
      }
    }

    public ListMetadata FindTables(String catalog, String schema, String table) {
      // Tables are searched with hidden tables excluded; FindViews differs only in the scope
      // value, which ReadTables routes to QueryViews.
      return this.FindTablesByPattern(catalog, schema, table, CacheScope.e, false, true);
    }

    public ListMetadata FindViews(String catalog, String schema, String table) {
      return this.FindTablesByPattern(catalog, schema, table, CacheScope.G, false, true);
    }

    public ProcedureInfoList GetProcedureList(String catalog, String schema, String procedure) {
      return this.FilterProcedures(catalog, schema, procedure, true);
    }

    public ColumnReader GetProcedureParameterList(String catalog, String schema, String procedure) {
      // In the first branch failures are wrapped as ConnectionException; in the other the method
      // lists all procedures and calls itself once per procedure to gather their parameters into
      // one reader.
      if (!CamlHelpers.kn(procedure)) {
        try {
          return this.GetProcedureParameterInfos(catalog, schema, procedure, true);
        } catch (Exception exc) {
          throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
        }
      }
      ProcedureInfoList procedures = this.GetProcedureList(catalog, schema, (String)null);
      ColumnReader allParameters = new ColumnReader();

      for (int index = 0; index < procedures.k(); index++) {
        String procedureCatalog = procedures.k(index);
        String procedureSchema = procedures.M(index);
        String procedureName = procedures.T(index);
        ColumnReader parameters = this.GetProcedureParameterList(procedureCatalog, procedureSchema, procedureName);
        allParameters.q(parameters);
      }

      return allParameters;
    }

    public ColumnFilter GetColumnsWithPseudo(String catalog, String schema, String table) {
      // The PseudoColumns property names which pseudo columns may appear in the result;
      // GetColumnInfos drops the others.
      String text = GetConnectionProperty("PseudoColumns");
      return GetColumnInfosWithWildcard(catalog, schema, table, text);
    }

    public ColumnFilter GetColumnInfosWithWildcard(String catalog, String schema, String table, String pseudoColumns) {
      // A null table is treated as "" before ColumnBuilder.I processes it, so the helper check
      // below always receives a string.
      String value = (table != null ? table : "");
      String tableName = ColumnBuilder.I(value);
      ColumnFilter result;

      if (!CamlHelpers.kn(tableName)) {
        try {
          result = this.GetColumnInfos(catalog, schema, tableName, false, pseudoColumns);
        } catch (Exception exc) {
          throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
        }
      } else {
        // When no single table name is usable, every table and view is listed and this method
        // recurses once per name, merging all their columns into one filter.
        ListMetadata tables = new ListMetadata();
        tables.q(this.FindTables(catalog, schema, (String)null));
        tables.q(this.FindViews(catalog, schema, (String)null));

        ColumnFilter allColumns = new ColumnFilter();
        for (int num = 0; num < tables.k(); num++) {
          String tableCatalog = tables.k(num);
          String tableSchema = tables.W(num);
          String name = tables.n(num);
          ColumnFilter tableColumns = GetColumnInfosWithWildcard(tableCatalog, tableSchema, name, pseudoColumns);
          allColumns.q(tableColumns);
        }

        result = allColumns;
      }

      return result;
    }

    public KeyColumnList GetKeyColumns(String catalog, String schema, String table) {
      ColumnFilter columns = this.GetColumnsWithPseudo(catalog, schema, table);
      ItemList<EvdeFen.Sql.ColumnInfo> keyColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();

      // A column counts as a key column when it is flagged as a key or carries a reference.
      // Example: a reference "Lists.Id" is accepted, while "Id" alone throws because it has no
      // dot.
      for (int num = 0; num < columns.k(); num++) {
        EvdeFen.Sql.ColumnInfo column = columns.b(num);
        bool isKey = column.GetIsKey();
        String reference = column.GetReference();

        if (!CamlHelpers.kn(reference)) {
          if (reference.IndexOf('.') == -1)
            throw ExceptionFactory.S("ConnectionException", "Reference [{0}] does not contain table name and column name.", reference);
        }

        if (isKey || !CamlHelpers.kn(reference))
          keyColumns.Add(column);
      }

      return new KeyColumnList(keyColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
    }

    public ResultCache GetConnectionContext() {
      // A new ResultCache bound to this connection is created on each call while no context field
      // is set.
      return this.connectionContext == null ? new ResultCache(this) : this.connectionContext;
    }

    public TypedHashtable<String, ColumnFilter> GetColumnMap(EvdeFen.Sql.SqlStatement statement) {
      // Joins are taken only from query statements and the extra table list only from select
      // statements; a null statement yields an empty map.
      if (statement != null) {
        EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlJoin> joins = null;
        EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables = null;

        if (statement is EvdeFen.Sql.SqlQueryStatement) {
          joins = ((EvdeFen.Sql.SqlQueryStatement)statement).GetJoins();

          if (statement is EvdeFen.Sql.SqlSelectStatement)
            tables = ((EvdeFen.Sql.SqlSelectStatement)statement).GetTables();
        }

        return this.BuildColumnMap(statement.GetTable(), tables, joins);
      }
      return new TypedHashtable<String, ColumnFilter>();
    }

    public TypedHashtable<String, ColumnFilter> BuildColumnMap(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlJoin> joins) {
      TypedHashtable<String, ColumnFilter> columnMap = new TypedHashtable<String, ColumnFilter>();
      // The statement counts as multi-table with more than one FROM table or at least one join.
      // Example: one table plus one join gives true, and every mapped column is then copied as
      // nullable.
      bool isMultiTable = (tables != null && tables.Size() > 1) || (joins != null && joins.Size() > 0);
      this.CollectTableColumns(columnMap, table, tables, joins, isMultiTable);
      return columnMap;
    }

    public TableCache GetTransactionContext() {
      TableCache result = this.transactionContext;
      return result;
    }

    public ItemList<String> ListConnectionPropertyNames() {
      ItemList<String> names = new ItemList<String>();
      KeyEnumerator keys = properties.GetKeyList();
      while (keys.fo())
        names.Add((String)keys.fQ());
      return names;
    }

    public void SetConnectionProperty(String name, String value) {
      // While open, changes are silently ignored unless the name starts with an underscore;
      // SetRawConnectionProperty bypasses this check.
      if (this.IsOpen() && name != null && !name.StartsWith("_"))
        return;

      this.SetRawConnectionProperty(name, (Object)value);
    }

    public String GetConnectionProperty(String name) {
      // Values that are not strings, such as objects stored through SetRawConnectionProperty, read
      // back as null.
      Object obj = this.GetRawConnectionProperty(name);

      if (obj is String)
        return (String)obj;
      else
        return null;
    }

    public Object GetRawConnectionProperty(String name) {
      // A stored value always wins, so a real property named _userconnection or _defaultlocation
      // hides the synthetic value computed below.
      String valueToLower = CamlHelpers.kJ(name);

      if (this.properties.ContainsKey(valueToLower))
        return this.properties.Get(valueToLower);

      if (CamlHelpers.md("_userconnection", name))
        return this.connectionName;
      else if (CamlHelpers.md("_defaultlocation", name)) {
        // _defaultlocation uses the Location property and otherwise derives a path from the
        // metadata cache file; any error there is ignored and the value may come back null.
        String location = GetConnectionProperty("Location");

        if (location == null || location.Length == 0) {
          try {
            location = new FileHandle(this.GetMetadataPath()).X();
          } catch (Exception) { }
        }

        return location;
      }

      return null;
    }

    public bool GetBooleanProperty(String name, bool defaultValue) {
      try {
        // Only ProviderException from the conversion falls back to the default; any other
        // exception reaches the caller.
        return CamlHelpers.W(this.GetConnectionProperty(name), defaultValue);
      } catch (ProviderException) {
        return defaultValue;
      }
    }

    public int GetIntProperty(String name, int defaultValue) {
      try {
        return CamlHelpers.b(this.GetConnectionProperty(name), defaultValue);
      } catch (ProviderException) {
        return defaultValue;
      }
    }

    public void SetReadOnly(bool value) {
      readOnly = value;
    }

    public bool IsReadOnly() {
      bool result = readOnly;
      return result;
    }

    public void SetLogSink(IOrdinalWriter sink) {
      logSink = sink;
    }

    public void WriteLog(String message, int level) {
      // Any logging failure is swallowed so that writing a log line never breaks the operation
      // being logged.
      try {
        if (this.logId != null)
          LogFile.I(this.logId).k(level, "[Connection: {0}]\t{1}", this.connectionName, message);

        // Level -1 always reaches the log writer; other levels pass when they do not exceed
        // GetVerbosity. Example: at verbosity 1, level 2 schema-query messages are not forwarded.
        if (logWriter != null
            && (level == -1 || !(level > GetVerbosity())))
          logWriter.X(message);
      } catch (Exception) {
      }
    }

    public void BeginTransaction() {
      // Transaction calls are forwarded to the data access object, and its errors are rethrown as
      // ConnectionException; errors while creating the access object are not wrapped.
      EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
      try {
        access.BeginTransaction();
      } catch (Exception exc) {
        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
      }
    }

    public void CommitTransaction() {
      EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
      try {
        access.CommitTransaction();
      } catch (Exception exc) {
        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
      }
    }

    public void RollbackTransaction() {
      EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
      try {
        access.RollbackTransaction();
      } catch (Exception exc) {
        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
      }
    }

    public void SetIsolationLevel(int level) {
      EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
      try {
        access.SetIsolationLevel(level);
      } catch (Exception exc) {
        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
      }
    }

    public bool ShouldSkipParsing() {
      bool queryPassthrough = this.GetBooleanProperty("QueryPassthrough", false);
      // Parsing is skipped when QueryPassthrough is set or when the ParseSql option, which
      // defaults to true, is configured false.
      return queryPassthrough || !AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.ParseSql, true);
    }

    public ConnectionStringBuilder GetConnectionStringBuilder() {
      ConnectionStringBuilder result = this.connectionStringBuilder;
      return result;
    }

    public virtual EvdeFen.Sql.IDataAccess GetDataAccess() {
      if (this.dataAccess == null) {
        // The access kind is chosen once per open from supportenhancedsql; changing that property
        // later has no effect until ResetState clears this field.
        this.dataAccess = AppConfig.P(this.GetBooleanProperty("supportenhancedsql", false) ? ConnectionKind.G : ConnectionKind.u);
        // The access object gets a reference back to this connection, which it can use to read
        // properties and write logs.
        this.dataAccess.SetConnection(this);
      }

      return this.dataAccess;
    }

    public String GetConnectionName() {
      String result = this.connectionName;
      return result;
    }

    public EvdeFen.Sql.IFunctionResolver GetFunctionResolver() {
      EvdeFen.Sql.IFunctionResolver result = this.functionResolver;
      return result;
    }

    public ValueFormatter GetValueFormatter() {
      // The culture and the two date options are read at first use; changes to those properties
      // afterwards apply only after ResetState clears the formatter.
      if (this.valueFormatter == null) {
        this.valueFormatter = ValueFormatter.aht.P();
        this.valueFormatter.a(this.connectionStringBuilder.s());
        this.valueFormatter.M(this.GetBooleanProperty("replaceinvaliddateswithnull", false));
        this.valueFormatter.I(this.GetBooleanProperty("convertdatetimetogmt", false));
      }

      return this.valueFormatter;
    }

    public void RegisterFunction(EvdeFen.Sql.IFunction function) {
      this.functionResolver.RegisterLocal(function);
    }

    public EvdeFen.Sql.IFunction ResolveFunction(String name) {
      EvdeFen.Sql.IFunction result = this.functionResolver.ResolveFunction(name);
      return result;
    }

    #pragma warning disable 0219
    public EvdeFen.Sql.IQueryEvaluation GetQueryEvaluation() {
      EvdeFen.Sql.IQueryEvaluation evaluation =
        (EvdeFen.Sql.IQueryEvaluation)AppConfig.ConfigReader.GetConfigAsObject(
          EvdeFen.Sql.DbOptions.QueryEvaluation);
      // A configured evaluator is used when present, otherwise a new SqlExpressionVisitor; either
      // way it is bound to this connection on every call.
      if (evaluation == null)
        evaluation = new SqlExpressionVisitor();

      evaluation.SetConnection(this);
      return evaluation;
    }
    #pragma warning restore 0219

    internal CacheManager2 GetMetadataCache() {
      CacheManager2 result = this.metadataCache;
      return result;
    }

    internal EvdeFen.Sql.RebuildOptions GetRebuildOptions() {
      // SQLite options are the default; custom identifier quoting is used only when both quote
      // characters are configured. Example: "[" and "]" give the pattern "[{0}]" with "@" as the
      // parameter prefix.
      EvdeFen.Sql.RebuildOptions options = EvdeFen.Sql.RebuildOptions.SQLite;

      String IdentifierOpenQuote =
        AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.IdentifierOpenQuote, (String)null);

      String IdentifierCloseQuote =
        AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.IdentifierCloseQuote, (String)null);

      if (IdentifierOpenQuote != null && IdentifierCloseQuote != null)
        options = new EvdeFen.Sql.RebuildOptions(
          IdentifierOpenQuote + "{0}" + IdentifierCloseQuote,
          "@",
          true,
          false,
          true,
          false,
          false);

      return options;
    }

    internal int GetTimeout() {
      // Stays 15 when the Timeout property cannot be converted, because any exception from the
      // conversion is ignored.
      int timeout = 15;

      try {
        timeout = BoolParser.k(this.GetConnectionProperty("Timeout"));
      } catch (Exception) { }

      return timeout;
    }

    public String ResolveFilePath(String path, bool checkExists) {
      // Tries the candidates in a fixed order and returns the first that qualifies; any exception
      // from the attempts yields null.
      try {
        if (CamlHelpers.kn(path))
          return path;

        if (CamlHelpers.kd(path))
          return path;

        // MapWebPath returns the path unchanged when the HttpContext type cannot be loaded, which
        // also ends the search here; a null result falls through to the remaining candidates.
        String mappedPath = MapWebPath(path);
        if (mappedPath != null)
          return mappedPath;

        // Relative paths are tried against the current directory before the final fallback to the
        // folder holding the executing assembly.
        String fullPath = CamlHelpers.R(System.IO.Directory.GetCurrentDirectory(), path);
        if (checkExists && CamlHelpers.kk(fullPath))
          return fullPath;

        if (CamlHelpers.kS(fullPath))
          return fullPath;

        return System.IO.Path.Combine(
          Directory.GetParent(System.Reflection.Assembly.GetExecutingAssembly().Location).ToString(), path);
      } catch (Exception) {
        return null;
      }
    }

    public String GetLocation() {
      String location = this.GetConnectionProperty("Location");
      // ResolvePath maps "~" paths through the web host when one is present; a missing Location
      // gives "" rather than null.
      location = SharePointConnection2.ResolvePath(location);

      return (location == null ? "" : location);
    }

    internal String GetSchemaLocation() {
      // With multiple schemas supported the location is returned as is; otherwise a schema other
      // than the default "SharePoint" names a subfolder of the location.
      if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas)) {
        return this.GetLocation();
      } else {
        String schema = this.GetSchemaName();
        if (schema == null || SplitHelper.D(schema, "SharePoint"))
          return this.GetLocation();
        else
          return CamlHelpers.R(this.GetLocation(), schema);
      }
    }

    internal String GetSchemaSetting() {
      // Returns "" when multiple schemas are off, so GetSchemaName falls through to the schema
      // property; otherwise the profile property stands in for an unset schema and may be null.
      if (!AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.AllowMultipleSchemas))
        return "";

      String schema = this.GetConnectionProperty("schema");
      if (schema != null && schema.Length > 0)
        return schema;

      return GetConnectionProperty("profile");
    }

    internal String GetLogFileName() {
      // Resolved like Location, and "" when unset; GetResolvedLogFilePath then roots relative
      // names.
      String logFile = this.GetConnectionProperty("Logfile");
      logFile = SharePointConnection2.ResolvePath(logFile);

      return (logFile == null ? "" : logFile);
    }

    internal int GetVerbosity() {
      // Defaults to 1; an empty Verbosity value keeps the default, as does a value that fails
      // conversion with a ProviderException.
      int verbosity = 1;
      try {
        String text = this.GetConnectionProperty("Verbosity");
        if (text != null && !text.Equals(""))
          verbosity = CamlHelpers.b(this.GetConnectionProperty("Verbosity"), 1);
      } catch (ProviderException) {
        verbosity = 1;
      }
      return verbosity;
    }

    internal bool IsUpperCaseIdentifiers() {
      bool result = this.GetBooleanProperty("UpperCaseIdentifiers", false);
      return result;
    }

    internal int GetDefaultColumnSize() {
      // An unset or empty defaultcolumnsize falls back to "2000" before conversion.
      String size = this.GetConnectionProperty("defaultcolumnsize");

      if (size == null || size.Length <= 0)
        size = "2000";

      return TypeMapper.q(size);
    }

    internal void ApplyOtherSettings() {
      // The three setting strings are applied in this order, so when two of them set the same key,
      // the value stored last comes from the later one.
      if (this.properties.ContainsKey("other"))
        this.ApplySettingString((String)this.properties.Get("other"));

      if (this.properties.ContainsKey("applicationsettings"))
        this.ApplySettingString((String)this.properties.Get("applicationsettings"));

      if (this.properties.ContainsKey("profilesettings"))
        this.ApplySettingString((String)this.properties.Get("profilesettings"));
    }

    internal void ApplySettingString(string settingString) {
      // Each parsed pair goes through SetRawConnectionProperty, so catalog and schema aliasing and
      // the uid and pwd copies apply to these settings as well.
      RequestParameters settings = TypeMapper.h(settingString);

      KeyEnumerator keys = settings.q();
      while (keys.fo()) {
        String text = (String)keys.fQ();
        SetRawConnectionProperty(text, (Object)(String)settings.q((object)text));
      }
    }

    internal string GetInstanceId() {
      String result = this.instanceId;
      return result;
    }

    public string GetConnectionString(bool forCacheKey) {
      return this.BuildConnectionString(forCacheKey, false);
    }

    public string BuildConnectionString(bool forCacheKey, bool maskSecrets) {
      // Keys are sorted before output so the same properties always produce the same string, which
      // matters when the result is used as a cache key.
      SqlTextBuilder2 builder = new SqlTextBuilder2();
      ValueList names = new ValueList();

      KeyEnumerator keys = this.properties.GetKeyList();
      while (keys.fo())
        names.Add((object)(String)keys.fQ());

      names.Sort();
      for (int num = 0; num < names.e(); num++) {
        String text = (String)names.a(num);
        object obj = this.properties.Get(text);

        // Only string values are written; connectionobject is always left out.
        if (!(obj is String))
          continue;

        String text2 = (String)obj;

        if (text.Equals("connectionobject"))
          continue;

        // For cache keys, underscore-prefixed names and names IsCacheKeyProperty rejects are left
        // out, so settings that do not change the data do not change the key.
        if (forCacheKey && text.StartsWith("_"))
          continue;

        if (forCacheKey && !IsCacheKeyProperty(text))
          continue;

        // When masking, cacheconnection values are masked as a whole string and other values by
        // name through CamlHelpers.
        if (maskSecrets) {
          if (text.ToLower().Equals("cacheconnection"))
            text2 = CamlHelpers.mW(text2, false);
          else
            text2 = CamlHelpers.mO(text, text2);
        }

        // Values are quoted and inner quotes doubled. Example: user with value a"b is written as
        // user="a""b", and pairs are joined with ";".
        text2 = "\"" + text2.Replace("\"", "\"\"") + "\"";

        if (builder.b() > 0)
          builder.fV(";");

        builder.fV(CamlHelpers.mf("{0}={1}", text, text2));
      }
      return builder.ToString();
    }

    public String GetMetadataPath() {
      return this.metadataCache.GetCacheFilePath();
    }

    internal ListMetadata ReadTables(String catalog, String schema, String tableName,
      CacheScope tableType, bool includeHidden, bool includeTableRemarks) {
      EvdeFen.Sql.TableInfo[] tables = null;
      if (!CamlHelpers.kn(tableName)) {
        EvdeFen.Sql.TableInfo tableInfo = this.metadataCache.GetTableInfo(tableName, tableType);
        if (tableInfo != null) {
          tables = new EvdeFen.Sql.TableInfo[] { tableInfo };
        }
      }

      if (tables == null) {
        try {
          if (tableType == CacheScope.G)
            tables = this.QueryViews(catalog, schema, tableName);
          else
            tables = this.QueryTables(catalog, schema, tableName);
        } catch (Exception exception) {
          throw new ProviderException("ConnectionException", ExceptionDescriber.W(exception));
        }
      }

      // Filtering is skipped only when hidden tables are wanted and no name was given, since it
      // would then keep every row anyway.
      if (!(includeHidden && tableName == null)) {
        ItemList<EvdeFen.Sql.TableInfo> list = new ItemList<EvdeFen.Sql.TableInfo>();
        foreach (EvdeFen.Sql.TableInfo tableInfo2 in tables) {
          if (!includeHidden && tableInfo2.GetIsHidden()) {
            continue;
          }

          // When a name is given, rows whose table name fails the SplitHelper.D check against it
          // are dropped, which can matter when the query returned more than the named table.
          if (tableName != null && !SplitHelper.D(tableName, tableInfo2.GetTableName())) {
            continue;
          }

          list.Add(tableInfo2);
        }

        tables = list.n(typeof(EvdeFen.Sql.TableInfo));
      }

      var result = new ListMetadata(tables);

      // Sorting is on unless SortTables is configured false.
      if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true))
        result.I();

      return result;
    }

    internal ColumnFilter GetColumnInfos(String catalog, String schema, String table, bool includeHidden, String pseudoColumns) {

      EvdeFen.Sql.ColumnInfo[] columns;
      try {
        columns = this.GetColumns(catalog, schema, table);

        // Pseudo columns are kept only when the PseudoColumns list, read for this table, names
        // them; with no list at all every pseudo column is dropped.
        ItemList<AliasEntry> pseudoMap = pseudoColumns == null ? null : ColumnBuilder.C(pseudoColumns, table);

        ItemList<EvdeFen.Sql.ColumnInfo> list = new ItemList<EvdeFen.Sql.ColumnInfo>();
        foreach (var column in columns) {
          if (CamlHelpers.W(column.GetExtraInfo("IsPseudoColumn"), false)
              && (pseudoMap == null || !ColumnBuilder.n(pseudoMap, column.GetColumnName())))
            continue;

          // Hidden columns are dropped unless includeHidden is set; pseudo columns that survived
          // the check above are subject to this rule too.
          if (includeHidden || !column.GetIsHidden())
            list.Add(column);
        }
        columns = list.n(typeof(EvdeFen.Sql.ColumnInfo));

      } catch (Exception exc) {
        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
      }

      return new ColumnFilter(columns);
    }

    internal ProcedureInfoList FilterProcedures(String catalog, String schema, String procedure, bool log) {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();

      if (log)
        this.WriteLog(logMessage.ToString(), 3);

      EvdeFen.Sql.SpInfo[] procedures;
      try {
        // QueryProcedures fetches all procedures regardless of the name; the name filter is
        // applied below.
        procedures = this.QueryProcedures(catalog, schema, procedure);
      } catch (Exception exc) {
        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
      }

      if (procedures != null && procedure != null) {
        ItemList<EvdeFen.Sql.SpInfo> list = new ItemList<EvdeFen.Sql.SpInfo>();
        foreach (EvdeFen.Sql.SpInfo spInfo in procedures) {
          // Procedures whose names fail the SplitHelper.D check against the requested name are
          // dropped.
          if (procedure != null && !SplitHelper.D(procedure, spInfo.GetProcedureName())) {
            continue;
          }

          list.Add(spInfo);
        }

        procedures = list.n(typeof(EvdeFen.Sql.SpInfo));
      }

      var result = new ProcedureInfoList(procedures);

      if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortProcedures, true))
        result.I();

      return result;
    }

    internal ColumnReader GetProcedureParameterInfos(String catalog, String schema, String procedure, bool log) {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();
      logMessage.fV(MessageFormatter.L("Executed procedure parameters schema query: [{0}].", new object[] { procedure }));
      EvdeFen.Sql.SpParameterInfo[] parameters;

      try {
        // GetProcedureParameters does its own logging; any failure here is rethrown as a
        // ConnectionException.
        parameters = this.GetProcedureParameters(catalog, schema, procedure);
      } catch (Exception exc) {
        throw new ProviderException("ConnectionException", ExceptionDescriber.W(exc));
      }

      return new ColumnReader(parameters);
    }

    #pragma warning disable 0219
    protected internal virtual EvdeFen.Sql.DbOption BuildDbOption() {
      // The options are built once and reused until ResetState clears them.
      if (dbOption == null) {
        dbOption = AppConfig.ConfigReader.Build();
      }

      return dbOption;
    }
    #pragma warning restore 0219

    internal void ResetState() {
      try {
        var cache = this.GetTransactionContext();
        // The transaction context, when set, is handled first, then the cache's connections are
        // closed before the state is cleared.
        if (cache != null)
          cache.a();

        this.metadataCache.CloseConnections();

        // The property table is replaced, so after Close the connection no longer reports the
        // properties it was opened with and they must be set again before reopening.
        this.properties = new TypedHashtable<String, Object>();
        this.isOpen = false;
        this.dataAccess = null;
        this.valueFormatter = null;
        this.dbOption = null;
      } finally {
        // Removal from the connection pool is in a finally block so it happens even if an earlier
        // step throws.
        ConnectionPool.G().h(this.instanceId);
      }
    }

    internal void SetTransactionContext(TableCache value) {
      this.transactionContext = value;
    }

    internal void CheckLocationExists() {
      // Only the parent folder of Location must exist, so a file that will be created later is
      // accepted while a missing folder is rejected.
      String path = this.GetLocation();

      if (!CamlHelpers.kn(path)) {
        String parentPath = CamlHelpers.kA(path);

        if (!CamlHelpers.kk(parentPath))
          throw ExceptionFactory.S("ConnectionException", "The file or the folder provided in the connection string does not exist. Location: {0}", path);

      }
    }

    private void OpenInternal() {
      // Merged settings come first so every later step reads the final property values.
      this.ApplyOtherSettings();

      this.connectionStringBuilder.j(this.GetCulture());

      this.CheckLocationExists();

      // The options must be built before ApplyDynamicPropertyDefaults, which reads them without a
      // null check.
      this.dbOption = this.BuildDbOption();

      // Runtime settings are loaded before defaults are applied, so defaults only fill names those
      // settings left unset.
      this.LoadRuntimeSettings();
      // This step queries sys_connect columns through the data access object, which happens before
      // Connect.
      this.ApplyDynamicPropertyDefaults();

      this.metadataCache.EnsureConnection();
      this.metadataCache.UpdateCacheLocation(true);

      this.LoadValueModes();
      // Logging is set up before Connect so the connect attempt and its timing are written to the
      // log.
      this.InitializeLogging();
      this.Connect();
      // Catalog and schema defaults are chosen after Connect because with multiple catalogs or
      // schemas they come from the live data access object.
      this.InitializeCatalogAndSchema();

      this.metadataCache.LoadSettings();

      // maxconnections must parse as an int; any failure is reported as a ConnectionException,
      // which Open wraps again.
      String text = (String)this.properties.Get("maxconnections");
      if (text != null && text.Length > 0) {
        try {
          int maxConnections = int.Parse(text);
          ConnectionPool.O(maxConnections);
        } catch (Exception) {
          throw ExceptionFactory.S("ConnectionException", "The MaxConnections property requires an integer value.");
        }
      }

      this.ConfigureFunctionResolver();

      // Registration in the pool and setting isOpen are the final steps, so a failure earlier
      // leaves nothing registered.
      ConnectionPool.G().W(this.instanceId, this);

      this.isOpen = true;
    }

    public void SetRawConnectionProperty(String name, Object value) {
      // The key is built from the name by two helper calls; the uid and pwd checks below compare
      // the original name, not this key.
      String key = CamlHelpers.kJ(name);
      key = CamlHelpers.M(key, "\\s+", "");

      if (this.properties == null)
        this.properties = new TypedHashtable<String, Object>();

      if (value != null) {
        String CatalogPropertyName = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.CatalogProperty);
        String SchemaPropertyName = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.SchemaProperty);

        // A name matching the configured catalog or schema alias is also stored under "catalog" or
        // "schema". Example: with CatalogProperty "site", setting site stores the value under both
        // the alias key and "catalog".
        if (!CamlHelpers.kn(CatalogPropertyName) && CamlHelpers.mm(key, CatalogPropertyName))
          properties.Put("catalog", value);
        else if (!CamlHelpers.kn(SchemaPropertyName) && CamlHelpers.mm(key, SchemaPropertyName))
          properties.Put("schema", value);

        properties.Put(key, value);

        // Exact, case-sensitive comparison with the name as passed, so only the lower-case names
        // "uid" and "pwd" are copied to user and password.
        if (name.Equals("uid"))
          properties.Put("user", value);

        if (name.Equals("pwd"))
          properties.Put("password", value);
      }

      // Runs on every call, including null values that store nothing, so the cache location
      // follows the latest properties.
      metadataCache.UpdateCacheLocation(false);
    }

    private ListMetadata FindTablesByPattern(String catalog, String schema, String tablePattern,
      CacheScope tableType, bool includeHidden, bool includeTableRemarks) {

      int matchType = 0;
      String tableName = null;

      // Pattern kinds: 0 for null or "%", 4 for "%x%", 2 for "x%", 3 for "%x" and 1 for a plain
      // name. A lone "%" is caught first because it also starts and ends with "%".
      if (tablePattern == null) {
        matchType = 0;
      } else if (tablePattern.Equals("%")) {
        matchType = 0;
      } else if (tablePattern.StartsWith("%") && tablePattern.EndsWith("%")) {
        matchType = 4;
        tablePattern = SplitHelper.k(tablePattern, 1, tablePattern.Length - 1);
      } else if (tablePattern.EndsWith("%")) {
        matchType = 2;
        tablePattern = SplitHelper.k(tablePattern, 0, tablePattern.Length - 1);
      } else if (tablePattern.StartsWith("%")) {
        matchType = 3;
        tablePattern = SplitHelper.O(tablePattern, 1);
      } else {
        matchType = 1;
        // Only an exact name is passed to ReadTables; every wildcard kind reads all tables and is
        // narrowed afterwards.
        tableName = tablePattern;
      }

      if (tablePattern != null)
        tablePattern = CamlHelpers.kL(tablePattern);

      var result = this.ReadTables(catalog, schema, tableName, tableType, includeHidden, includeTableRemarks);

      // For any nonzero match type, the result receives the type and the adjusted pattern; with
      // type 0 every table is kept.
      if (matchType != 0)
        result.k(matchType, tablePattern);

      return result;
    }

    private void InitializeCatalogAndSchema() {
      // Uses SetRawConnectionProperty because this runs during open; the first catalog returned
      // becomes the default, and the schema lookup then uses that catalog.
      if (this.GetConnectionProperty("catalog") == null) {
        String[] catalogs = this.GetCatalogNames();
        if (catalogs != null && catalogs.Length > 0)
          this.SetRawConnectionProperty("catalog", (Object)catalogs[0]);
      }

      if (this.GetConnectionProperty("schema") == null) {
        EvdeFen.Sql.SchemaInfo[] array = this.GetSchemaInfos(this.GetCatalogName());
        if (array != null && array.Length > 0)
          this.SetRawConnectionProperty("schema", (Object)array[0].GetSchemaName());
      }
    }

    private void InitializeLogging() {
      try {
        String fileName = this.GetResolvedLogFilePath();
        int verbosity = this.GetVerbosity();
        // With a sink but no log file, logging targets a name built from the instance id, so sink
        // output still gets a LogFile.
        if (CamlHelpers.kn(fileName) && this.logSink != null)
          fileName = "sinkevent://" + this.GetInstanceId();

        if (fileName != null && fileName.Length > 0) {
          if (this.logSink != null) {
            this.SetRawConnectionProperty("logfile", (Object)fileName);
            // With a sink, the stored verbosity is raised to at least 3; the verbosity handed to
            // LogFile.F is the value read before this change.
            int sinkVerbosity = CamlHelpers.b(this.GetConnectionProperty("Verbosity"), 3);
            if (sinkVerbosity < 3)
              sinkVerbosity = 3;
            this.SetRawConnectionProperty("verbosity", (Object)CamlHelpers.kx(sinkVerbosity));
          }

          LogFile logFile = LogFile.F(fileName, verbosity, this.GetMaxLogFileSize());

          if (this.logSink != null)
            logFile.P(this.logSink);

          this.logId = logFile.C();
        }
      } catch (Exception) {
      }
    }

    private String GetResolvedLogFilePath() {
      String text = this.GetLogFileName();
      if (text != null && text.Length > 0) {
        String baseDirectory = this.GetBaseDirectory();
        // Relative log paths are joined with the base directory; rooted paths are used as given.
        if (!System.IO.Path.IsPathRooted(text))
          text = CamlHelpers.R(baseDirectory, text);
      }
      return text;
    }

    private String GetBaseDirectory() {
      // GetLocation returns "" rather than null, so in practice Location, possibly empty, is the
      // base.
      String value = this.GetLocation();
      if (value != null)
        return value;

      return System.IO.Directory.GetCurrentDirectory();
    }

    private System.Globalization.CultureInfo GetCulture() {
      // Without a culture property null is returned and handed on to the connection string
      // builder.
      String culture = this.GetConnectionProperty("culture");

      if (!CamlHelpers.kn(culture))
        return ValueFormatter.C(culture);
      else
        return null;
    }

    private String GetMaxLogFileSize() {
      String result = this.GetConnectionProperty("maxlogfilesize");
      return result;
    }

    private void LoadRuntimeSettings() {
      // The runtimesettings property names a file; an unset or empty value skips this step, and a
      // missing file stops the open with a ConnectionException.
      String value = (String)this.properties.Get("runtimesettings");

      if (value == null || value.Length == 0)
        return;

      FileHandle file = new FileHandle(value);
      if (!file.G())
        throw ExceptionFactory.S("ConnectionException", "Loading runtime settings failed. The file specified does not exist. File: {0}.", value);

      String value2 = CamlHelpers.kP(value);
      int i;
      // i ends at the first non-whitespace character and j at the last, so leading and trailing
      // whitespace is excluded from the text that is kept.
      for (i = 0; i < value2.Length; ++i) {
        char c = value2[i];

        if (!char.IsWhiteSpace(c))
          break;
      }

      int j;
      for (j = value2.Length - 1; j > i; j--) {
        char c = value2[j];

        if (!char.IsWhiteSpace(c))
          break;
      }

      // Each line becomes one setting. Example: "a=1\r\nb=2" turns into "a=1;b=2" before
      // TypeMapper.h parses it.
      value2 = SplitHelper.k(value2, i, j + 1).Replace("\r\n", "\n").Replace("\n", ";");

      RequestParameters settings = TypeMapper.h(value2);

      KeyEnumerator keys = settings.q();
      while (keys.fo()) {
        string text = (string)keys.fQ();
        this.SetRawConnectionProperty(text, (object)(string)settings.q((object)text));
      }
    }

    private void ApplyDynamicPropertyDefaults() {
      // Nothing happens unless the options report a dynamic property.
      if (!this.dbOption.GetHasDynamicProperty())
        return;

      ItemList<EvdeFen.Sql.ColumnInfo> columns = this.GetPseudoColumns();

      using (ItemEnumerator<EvdeFen.Sql.ColumnInfo> enumerator = columns.a()) {
        while (enumerator.MoveNext()) {
          EvdeFen.Sql.ColumnInfo column = enumerator.Current;
          String name = column.GetColumnName();

          if (name != null) {
            // Names are lower-cased and passed through the same helper used for property keys, so
            // they match keys stored by SetRawConnectionProperty.
            name = CamlHelpers.M(name.ToLower(), "\\s+", "");

            if (!this.properties.ContainsKey(name)) {
              string defaultValue = column.GetExtraInfo("info:default");
              // Properties are written directly, skipping alias handling and cache-location
              // updates; an existing value is kept and a missing default becomes "".
              this.properties.Put(name, defaultValue == null ? "" : (Object)defaultValue);
            }
          }
        }
      }
    }

    internal ItemList<EvdeFen.Sql.ColumnInfo> GetPseudoColumns() {
      ItemList<EvdeFen.Sql.ColumnInfo> list = new ItemList<EvdeFen.Sql.ColumnInfo>();
      ColumnFilter columns;
      try {
        String pseudoMap = this.GetConnectionProperty("PseudoColumns");
        // Pseudo columns come from the sys_connect table; since GetColumnInfos wraps every failure
        // in ProviderException, any failure gives an empty list.
        columns = this.GetColumnInfos((String)null, (String)null, "sys_connect", false, pseudoMap);
      } catch (ProviderException) {
        columns = null;
      }

      if (columns != null) {
        for (int i = 0; i < columns.k(); i++)
          list.Add(columns.b(i));

      }

      return list;
    }

    private void Connect() {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();
      logMessage.fV("Executed connect: ");
      long startTime = Stopwatch.e();

      try {
        var access = this.GetDataAccess();
        access.Connect();
      } catch (Exception exc) {
        logMessage.fV(" Error: " + CamlHelpers.Yk(exc));
        this.WriteLog(logMessage.ToString(), 0);
        // Failures are logged at level 0 and rethrown with an empty category, which Open then
        // wraps as a ConnectionException.
        throw new ProviderException("", ExceptionDescriber.W(exc));
      }

      long endTime = Stopwatch.e();
      logMessage.fV("Success: (" + (endTime - startTime) + " ms)");
      this.WriteLog(logMessage.ToString(), 4);
    }

    private void Disconnect() {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();
      logMessage.fV("Executed sys_disconnect: ");
      long startTime = Stopwatch.e();

      try {
        var access = this.GetDataAccess();
        // Errors are logged and not rethrown, so Close still goes on to ResetState after a failed
        // disconnect.
        access.Disconnect();
      } catch (Exception exc) {
        logMessage.fV(" Error: " + CamlHelpers.Yk(exc));
        this.WriteLog(logMessage.ToString(), 0);
        return;
      }

      long endTime = Stopwatch.e();
      logMessage.fV("Success: (" + (endTime - startTime) + " ms)");
      this.WriteLog(logMessage.ToString(), 4);
    }

    private String ApplyIdentifierCase(String name) {
      // Names the helper check rejects are returned unchanged, even when upper-casing is on.
      if (this.IsUpperCaseIdentifiers() && !CamlHelpers.kn(name))
        name = name.ToUpper();

      return name;
    }

    private void ConfigureFunctionResolver() {
      this.functionResolver.SetPendingLookup(this.GetBooleanProperty("allowcustomfunctions", false));
    }

    private void LoadValueModes() {
      if (this.properties.ContainsKey("emptyvaluemode"))
        this.EmptyValueMode = ValueMode.s((string)this.properties.Get("emptyvaluemode"));

      if (this.properties.ContainsKey("nullvaluemode"))
        this.NullValueMode = ValueMode.G((string)this.properties.Get("nullvaluemode"));
    }

    private bool IsCacheKeyProperty(string name) {
      bool hasKeyInfo = false;
      String KeyInterpretationThreshold =
        AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.CacheKeyProperties);

      // With CacheKeyProperties configured, a name counts when its lower-case form occurs anywhere
      // in that string. Example: "user" is found in "user;password". Otherwise every name except
      // schemacacheduration and other counts.
      if (!CamlHelpers.kn(KeyInterpretationThreshold)) {
        if (KeyInterpretationThreshold.IndexOf(name.ToLower()) != -1)
          hasKeyInfo = true;
      } else if (!name.ToLower().Equals("schemacacheduration") && !name.ToLower().Equals("other"))
        hasKeyInfo = true;

      return hasKeyInfo;
    }

    private void AddColumnsForSqlColumn(EvdeFen.Sql.SqlColumn column, SqlCollection<SqlJoin> joins, TypedHashtable<String, ColumnFilter> columnMap, ColumnFilter result) {
      SqlTable table = column.GetTable();

      // An unqualified column is resolved against the columns of every mapped table and then each
      // join's table, with a duplicate name and alias check before each add.
      if (table == null) {
        ColumnFilter allColumns = new ColumnFilter();
        KeyEnumerator keys = columnMap.GetKeyList();

        while (keys.fo()) {
          ColumnFilter tableColumns = columnMap.Get((String)keys.fQ());

          for (int num = 0; num < tableColumns.k(); num++) {
            EvdeFen.Sql.ColumnInfo c2 = ((ColumnGroup<EvdeFen.Sql.ColumnInfo>)tableColumns).F(num);

            if (allColumns.P(c2.GetColumnName(), c2.GetColumnAlias())) {
              throw new ExceptionDescriber("Duplicate column name '" + c2.GetColumnName() + "'");
            }
            allColumns.v(c2);
          }
        }

        for (int num = 0; num < joins.Size(); num++) {
          SqlTable joinTable = joins.Get(num).GetTable();
          String text = joinTable.GetValidName().ToLower();

          if (columnMap.ContainsKey(text)) {
            ColumnFilter joinColumns = columnMap.Get(text);

            for (int num2 = 0; num2 < joinColumns.k(); num2++) {
              EvdeFen.Sql.ColumnInfo c3 = ((ColumnGroup<EvdeFen.Sql.ColumnInfo>)joinColumns).F(num2);

              if (allColumns.P(c3.GetColumnName(), c3.GetColumnAlias())) {
                throw new ExceptionDescriber("Duplicate column name '" + c3.GetColumnName() + "'");
              }
              allColumns.v(c3);
            }
          }
        }

        // A wildcard adds every collected column; a named column adds only the entry looked up by
        // its name and alias, and nothing when that lookup fails.
        if (column is SqlWildcardColumn) {
          for (int num = 0; num < allColumns.k(); num++) {
            result.v(((ColumnGroup<EvdeFen.Sql.ColumnInfo>)allColumns).F(num));
          }
        } else {
          if (allColumns.P(column.GetColumnName(), column.GetAlias())) {
            result.v(allColumns.G(column.GetColumnName(), column.GetAlias()));
          }
        }
      } else {
        // A qualified column is looked up under its table's lower-cased valid name; if that table
        // is not in the map, it contributes nothing.
        String text = table.GetValidName().ToLower();

        if (columnMap.ContainsKey(text)) {
          ColumnFilter tableColumns = columnMap.Get(text);

          if (column is SqlWildcardColumn) {
            for (int num = 0; num < tableColumns.k(); num++) {
              result.v(((ColumnGroup<EvdeFen.Sql.ColumnInfo>)tableColumns).F(num));
            }
          } else {
            if (tableColumns.P(column.GetColumnName(), column.GetAlias())) {
              result.v(tableColumns.G(column.GetColumnName(), column.GetAlias()));
            }
          }
        }
      }
    }

    private ColumnFilter ResolveJoinedColumns(SqlCollection<SqlColumn> columns, SqlCollection<SqlJoin> joins, TypedHashtable<String, ColumnFilter> columnMap) {
      ColumnFilter result = new ColumnFilter();

      for (int num = 0; num < columns.Size(); num++) {
        SqlColumn column = columns.Get(num);
        // Columns are resolved in select-list order, so the result keeps the order of the query's
        // columns.
        this.AddColumnsForSqlColumn(column, joins, columnMap, result);
      }
      return result;
    }

    private ColumnFilter ResolveColumns(SqlCollection<SqlColumn> columns, ColumnFilter tableColumns) {
      ColumnFilter result = new ColumnFilter();

      for (int num = 0; num < columns.Size(); num++) {
        SqlColumn column = columns.Get(num);

        // Used when there are no joins: a wildcard expands to all columns of the single table, and
        // other columns are picked by name and alias.
        if (column is SqlWildcardColumn) {
          for (int num2 = 0; num2 < tableColumns.k(); num2++) {
            result.v(((ColumnGroup<EvdeFen.Sql.ColumnInfo>)tableColumns).F(num2));
          }
        } else {
          if (tableColumns.P(column.GetColumnName(), column.GetAlias())) {
            result.v(tableColumns.G(column.GetColumnName(), column.GetAlias()));
          }
        }
      }
      return result;
    }

    private void CollectTableColumns(TypedHashtable<String, ColumnFilter> columnMap, SqlTable table, SqlCollection<SqlTable> tables, SqlCollection<SqlJoin> joins, bool isMultiTable) {
      if (table != null) {
        // A derived table is resolved by walking its nested queries; the inner map is copied into
        // the outer map, and the derived table's own name is mapped to the columns its query
        // selects.
        if (table.GetQuery() != null) {
          SqlQueryStatement query = table.GetQuery();
          EvdeFen.Sql.SqlTable queryTable = query.GetTable();

          TypedHashtable<String, ColumnFilter> innerMap = new TypedHashtable<String, ColumnFilter>();
          EvdeFen.Sql.SqlTable current = queryTable;
          while (current != null) {
            SqlCollection<SqlJoin> queryJoins = query.GetJoins();

            this.CollectTableColumns(innerMap, current, tables, queryJoins, isMultiTable);

            KeyEnumerator keys = innerMap.GetKeyList();
            while (keys.fo()) {
              String text = (String)keys.fQ();
              columnMap.Put(text, innerMap.Get(text));
            }

            // With joins, the select list is resolved against every mapped table; without them,
            // only against the subquery's own table.
            if (queryJoins.Size() > 0) {
              ColumnFilter resolved = ResolveJoinedColumns(query.GetColumns(), queryJoins, columnMap);

              columnMap.Put(table.GetValidName().ToLower(), resolved);
            }
            else {
              ColumnFilter value = columnMap.Get(queryTable.GetValidName().ToLower());
              ColumnFilter resolved = this.ResolveColumns(query.GetColumns(), value);

              columnMap.Put(table.GetValidName().ToLower(), resolved);
            }

            if (current.GetQuery() != null)
              current = current.GetQuery().GetTable();
            else
              current = null;
          }
        }
        else if (table.IsNestedJoinTable()) {
          // A nested join is resolved as a separate tree without the outer table and join lists.
          this.CollectTableColumns(columnMap, table.GetNestedJoin(), (SqlCollection<SqlTable>)null, (SqlCollection<SqlJoin>)null, isMultiTable);
        }
        else if (table.GetTableValueFunction() == null) {
          if (!CamlHelpers.kn(table.GetName())) {
            String value = table.GetName().ToLower();
            // Each table name is fetched only once per map; tables from table-valued functions and
            // unnamed tables are skipped.
            if (!columnMap.ContainsKey(value)) {
              ColumnFilter value2 = this.GetColumnsWithPseudo(table.GetCatalog(), table.GetSchema(), table.GetName());

              // In multi-table statements each column is copied as nullable, since a joined row
              // need not have a match.
              if (isMultiTable)
                value2 = MakeNullableColumns(value2);

              columnMap.Put(value, value2);
            }
          }
        }
      }

      // The extra FROM tables and the join tables are resolved after the main table, each on its
      // own without further table or join lists.
      if (tables != null && tables.Size() > 0) {
        SqlCollectionEnum<SqlTable> enumerator = tables.GetEnumerator();

        try
        {
          while (enumerator.MoveNext())
            this.CollectTableColumns(columnMap, enumerator.Current, (SqlCollection<SqlTable>)null, (SqlCollection<SqlJoin>)null, isMultiTable);
        }
        finally
        {
          if (enumerator != null)
            enumerator.Dispose();
        }
      }

      if (joins != null && joins.Size() > 0) {
        SqlCollectionEnum<SqlJoin> enumerator = joins.GetEnumerator();

        try {
          while (enumerator.MoveNext())
            this.CollectTableColumns(columnMap, enumerator.Current.GetTable(), (SqlCollection<SqlTable>)null, (SqlCollection<SqlJoin>)null, isMultiTable);
        }
        finally {
          if (enumerator != null)
            enumerator.Dispose();
        }
      }
    }

    private EvdeFen.Sql.TableInfo[] QueryTables(String catalog, String schema, String table) {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();
      logMessage.fV(MessageFormatter.L("Executed table schema query: Table: [{0}],", new object[] { table }));
      long startTime = Stopwatch.e();

      try {
        // The process-wide lock serializes table queries across all connections.
        lock (SharePointConnection2.SyncRoot) {
          this.WriteLog(MessageFormatter.L("Executing table schema query: [{0}].", new object[] { table }), 2);

          EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
          if (this.GetBooleanProperty("cachemetadata", false))
            access = new CachingDataAccess(this, access);

          ItemList<EvdeFen.Sql.TableInfo> list = new ItemList<EvdeFen.Sql.TableInfo>();
          EvdeFen.Sql.TableInfo[] tables = null;

          // The cache is consulted only when CacheMetadataTables is on, which is the default.
          if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.CacheMetadataTables, true)) {
            this.metadataCache.ExpireOldEntries();
            tables = this.metadataCache.GetTableInfos(CacheScope.e);
          }
          // Cached tables are narrowed to the requested catalog and schema; when nothing matches,
          // the filter gives null and the source is queried again.
          if (tables != null)
            tables = this.FilterTablesByCatalogAndSchema(tables, catalog, schema, this.connectionStringBuilder.s());

          if (tables == null) {
            tables = access.GetTables(catalog, schema);

            if (this.IsUpperCaseIdentifiers()) {
              foreach (EvdeFen.Sql.TableInfo info in tables) {
                list.Add(new EvdeFen.Sql.TableInfo(ApplyIdentifierCase(info.GetCatalogName()),
                  ApplyIdentifierCase(info.GetSchemaName()),
                  ApplyIdentifierCase(info.GetTableName()),
                  info.GetTableType(),
                  info.GetProperties(),
                  info.GetRemark(),
                  info.GetIsHidden(),
                  info.GetExtraInfo()));
              }

              tables = list.n(typeof(EvdeFen.Sql.TableInfo));
            }

            // Each fetched table is cached individually under its table name, so later single-name
            // lookups in ReadTables can hit.
            if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.CacheMetadataTables, true)) {
              foreach (EvdeFen.Sql.TableInfo info in tables) {
                this.metadataCache.SetTableInfo(info.GetTableName(), info, CacheScope.e);
              }
            }
          }

          long endTime = Stopwatch.e();
          logMessage.fV(" ").fV(MessageFormatter.L("Success: {0} results ({1} ms).", new object[] { tables.Length, endTime - startTime }));
          this.WriteLog(logMessage.ToString(), 1);

          return tables;
        }
      } catch (Exception exception) {
        logMessage.fV(" ").fV(MessageFormatter.L("Error: {0}", new object[] { CamlHelpers.Yk(exception) }));
        this.WriteLog(logMessage.ToString(), 1);
        throw exception;
      }
    }

    private EvdeFen.Sql.TableInfo[] QueryViews(String catalog, String schema, String table) {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();
      logMessage.fV(MessageFormatter.L("Executed table schema query: Table: [{0}],", new object[] { table }));
      long startTime = Stopwatch.e();

      try {
        lock (SharePointConnection2.SyncRoot) {
          EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
          if (this.GetBooleanProperty("cachemetadata", false))
            access = new CachingDataAccess(this, access);

          ItemList<EvdeFen.Sql.TableInfo> list = new ItemList<EvdeFen.Sql.TableInfo>();
          EvdeFen.Sql.TableInfo[] views;
          // Unlike QueryTables, views are always read from and written to the cache, whatever
          // CacheMetadataTables says.
          this.metadataCache.ExpireOldEntries();
          views = this.metadataCache.GetTableInfos(CacheScope.G);

          if (views != null)
            views = this.FilterTablesByCatalogAndSchema(views, catalog, schema, this.connectionStringBuilder.s());

          if (views == null) {
            views = access.GetViews(catalog, schema);

            if (this.IsUpperCaseIdentifiers()) {
              foreach (EvdeFen.Sql.TableInfo info in views) {
                list.Add(new EvdeFen.Sql.TableInfo(
                  ApplyIdentifierCase(info.GetCatalogName()),
                  ApplyIdentifierCase(info.GetSchemaName()),
                  ApplyIdentifierCase(info.GetTableName()),
                  info.GetTableType(),
                  info.GetProperties(),
                  info.GetRemark(),
                  info.GetIsHidden(),
                  info.GetExtraInfo()));
              }

              views = list.n(typeof(EvdeFen.Sql.TableInfo));
            }

            foreach (var info in views) {
              this.metadataCache.SetTableInfo(info.GetTableName(), info, CacheScope.G);
            }
          }

          long endTime = Stopwatch.e();
          logMessage.fV(" ").fV(MessageFormatter.L("Success: {0} results ({1} ms).", new object[] { views.Length, endTime - startTime }));
          this.WriteLog(logMessage.ToString(), 1);

          return views;
        }
      } catch (Exception exception) {
        logMessage.fV(" ").fV(MessageFormatter.L("Error: {0}", new object[] { CamlHelpers.Yk(exception) }));
        this.WriteLog(logMessage.ToString(), 1);
        throw exception;
      }
    }

    private EvdeFen.Sql.SpInfo[] QueryProcedures(String catalog, String schema, String procedure) {
      SqlTextBuilder2 logMessage = new SqlTextBuilder2();
      // The procedure name is used only in the log message; all procedures in the catalog and
      // schema are fetched on every call.
      logMessage.fV(MessageFormatter.L("Executed table schema query: Table: [{0}],", new object[] { procedure }));
      long startTime = Stopwatch.e();

      try {
        lock (SharePointConnection2.SyncRoot) {
          EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
          if (this.GetBooleanProperty("cachemetadata", false))
            access = new CachingDataAccess(this, access);

          ItemList<EvdeFen.Sql.SpInfo> list = new ItemList<EvdeFen.Sql.SpInfo>();
          EvdeFen.Sql.SpInfo[] procedures = access.GetProcedures(catalog, schema);

          if (this.IsUpperCaseIdentifiers()) {
            foreach (var info in procedures) {
              list.Add(new EvdeFen.Sql.SpInfo(
                this.ApplyIdentifierCase(info.GetCatalogName()),
                this.ApplyIdentifierCase(info.GetSchemaName()),
                this.ApplyIdentifierCase(info.GetProcedureName()),
                info.GetProcedureType(),
                info.GetDescription(),
                info.GetExtraInfo()));
            }
            procedures = list.n(typeof(EvdeFen.Sql.SpInfo));
          }

          long endTime = Stopwatch.e();
          logMessage.fV(" ").fV(MessageFormatter.L("Success: {0} results ({1} ms).", new object[] { procedures.Length, endTime - startTime }));
          this.WriteLog(logMessage.ToString(), 1);

          return procedures;
        }
      } catch (Exception exception) {
        logMessage.fV(" ").fV(MessageFormatter.L("Error: {0}", new object[] { CamlHelpers.Yk(exception) }));
        this.WriteLog(logMessage.ToString(), 1);
        throw exception;
      }
    }

    private EvdeFen.Sql.TableInfo[] FilterTablesByCatalogAndSchema(EvdeFen.Sql.TableInfo[] tables, String catalogNamePattern, String schemaNamePattern, System.Globalization.CultureInfo culture) {
      bool supportsMultipleCatalogs
        = AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs);

      bool supportsMultipleSchemas
        = AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas);

      // With neither multiple catalogs nor multiple schemas supported, no filtering is done.
      if (!supportsMultipleCatalogs && !supportsMultipleSchemas)
        return tables;

      // Null patterns default to the connection's current catalog and schema.
      if (catalogNamePattern == null)
        catalogNamePattern = this.GetCatalogName();

      if (schemaNamePattern == null)
        schemaNamePattern = this.GetSchemaName();

      ItemList<EvdeFen.Sql.TableInfo> list = new ItemList<EvdeFen.Sql.TableInfo>();
      foreach (EvdeFen.Sql.TableInfo tableInfo in tables) {
        if (supportsMultipleCatalogs) {
          String catalogName = tableInfo.GetCatalogName();
          // Entries with a null catalog or schema name are never excluded by that part of the
          // filter.
          if (catalogName != null) {
            if (!CamlHelpers.I(catalogName, catalogNamePattern, culture)) {
              continue;
            }
          }
        }

        if (supportsMultipleSchemas) {
          String schemaName = tableInfo.GetSchemaName();
          if (schemaName != null) {
            if (!CamlHelpers.I(schemaName, schemaNamePattern, culture)) {
              continue;
            }
          }
        }

        list.Add(tableInfo);
      }
      // An empty result becomes null so callers treat it as a cache miss and query the source.
      if (list.e() == 0)
        return null;

      return list.b();
    }

    private static ColumnFilter MakeNullableColumns(ColumnFilter columns) {
      ItemList<EvdeFen.Sql.ColumnInfo> list = new ItemList<EvdeFen.Sql.ColumnInfo>();

      if (columns != null) {
        for (int j = 0; j < columns.k(); j++) {
          EvdeFen.Sql.ColumnInfo source = ((ColumnGroup<EvdeFen.Sql.ColumnInfo>)columns).F(j);
          // Each column is copied with a fresh ordinal equal to its position, keeping names,
          // aliases, type data, description and extra info, but with fixed flag values (one true,
          // the rest false) and a null reference.
          EvdeFen.Sql.ColumnInfo copy = new EvdeFen.Sql.ColumnInfo(j,
            source.GetId(),
            source.GetCatalogName(),
            source.GetSchemaName(),
            source.GetTableName(),
            source.GetTableAlias(),
            source.GetColumnName(),
            source.GetColumnAlias(),
            source.GetDataType(),
            source.GetColumnSize(),
            source.GetPrecision(),
            source.GetScale(),
            source.GetDataTypeName(),
            false,
            false,
            false,
            true,
            false,
            false,
            false,
            source.GetDescription(),
            null,
            source.GetExtraInfo());
          list.Add(copy);
        }
      }

      // A null input yields an empty filter rather than null.
      return new ColumnFilter(list.b());
    }

    internal static string CreateConnectionName() {
      string empty = string.Empty;
      lock (SharePointConnection2.SyncRoot) {
        // The counter is read and incremented under the shared lock so two threads never receive
        // the same name; the value before incrementing is returned.
        long num = SharePointConnection2.connectionCounter;
        SharePointConnection2.connectionCounter = num + 1L;
        empty = num.ToString();
      }
      return empty;
    }

    internal static String ResolvePath(String path) {
      if (path == null || path.Length <= 0)
        return path;

      // Only paths starting with "~" are mapped through the web host; when mapping gives null the
      // path is kept as it is.
      path = PathHelper.D(path);
      char c2 = path[0];
      if (c2 == '~') {
        String text = SharePointConnection2.MapWebPath(path);
        if (text != null)
          path = text;
      }

      return path;
    }

    private static String MapWebPath(String path) {
      try {
        System.Reflection.Assembly assembly = null;
        Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies();
        // The last loaded assembly named System.Web is used; without one, null is returned and
        // callers fall back to their other strategies.
        for (int num = 0; num < assemblies.Length; num++) {
          if (assemblies[num].GetName().Name == "System.Web")
            assembly = assemblies[num];
        }

        if (assembly == null)
          return null;

        byte[] publicKeyToken = assembly.GetName().GetPublicKeyToken();
        StringBuilder stringBuilder = new StringBuilder();
        // The public key token is written as lower-case hex, two digits per byte, to build the
        // assembly-qualified HttpContext type name.
        for (int num2 = 0; num2 < publicKeyToken.Length; num2++) {
          stringBuilder.Append(publicKeyToken[num2].ToString("x2"));
        }

        string typeName = "System.Web.HttpContext, System.Web, Version=" + Environment.Version.Major + "." +
          Environment.Version.Minor + ".0.0, Culture=neutral, PublicKeyToken=" + stringBuilder.ToString();
        Type type = Type.GetType(typeName);

        if (type == null)
          return path;

        PropertyInfo property = type.GetProperty("Current");
        object value = property.GetValue(null, null);

        // Without a current request context or a Server object null is returned, so callers keep
        // or resolve the path themselves.
        if (value == null)
          return null;

        Type type2 = value.GetType();

        if (type2 == null)
          return null;

        PropertyInfo property2 = type2.GetProperty("Server");

        if (property2 == null)
          return null;

        object value2 = property2.GetValue(value, null);

        if (value2 == null)
          return null;

        type2 = value2.GetType();

        MethodInfo method = type2.GetMethod("MapPath");

        // A bare file name is placed under the application's app_data folder. Example: "data.db"
        // becomes "~/app_data/data.db" before MapPath is called.
        if (!path.Contains("/") && !path.Contains("\\"))
          path = "~/app_data/" + path;

        try {
          object obj2 = method.Invoke(value2, new object[1] { path });

          return obj2 as string;
        } catch (Exception ex2) {
          Exception ex = ex2;
          // A reflection call wraps the target's exception, so the inner one is rethrown; the
          // outer catch still turns any failure into null.
          if (ex.InnerException != null)
            throw ex.InnerException;

          throw ex;
        }
      } catch (Exception) {
        return null;
      }
    }
  }
}
