/*
 * Holds the settings of one connection to the data source, runs its schema scripts and queries,
 * and caches the metadata they return. Properties come from the connection string, from nested
 * Other, ApplicationSettings and ProfileSettings strings, from a runtime settings file and from
 * connect-script inputs, and OpenConnection loads them in that order before it builds the cache
 * connection, logging and session context. Every query goes through ExecuteQuery or
 * ExecuteCompiledQuery into ExecuteRequest, which sets up the scripting session, runs a script
 * file, an embedded script or a compiled operation, and collects the rows. Table, column and
 * procedure metadata come from schema files, embedded scripts and sys_* scripts, and are kept in
 * static per-key stores guarded by syncRoot, and optionally in a cache database. A replication log
 * writes INSERT OR REPLACE and DELETE statements to a temporary file, which is renamed on commit
 * and deleted on rollback.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;

namespace FacebookConnector {

  /// <summary>Connection to the Facebook data source: settings, metadata, query execution and caching.</summary>
  internal class ProviderConnection : IMessageLogger, ChangeListener {
    /// <summary>
    /// Cache database connection. OpenConnection creates it when a cache connection string
    /// resolves, and ReleaseCacheResources releases it. FilterInTempDatabase also passes its
    /// underlying connection to the temp-database filter.
    /// </summary>
    internal CacheManager CacheConnection;
    /// <summary>
    /// Closed by ReleaseCacheResources when set. No code in this class assigns it.
    /// </summary>
    internal CacheManager MetadataConnection;
    /// <summary>
    /// SQLite metadata store used at design time. EnsureDesignTimeCache creates it and discards it
    /// once the file is more than 30 minutes old, and RefreshDesignTimeCache fills it.
    /// </summary>
    internal CacheManager DesignTimeCache;
    /// <summary>
    /// Temp database that CreateTempDatabase opens in memory unless tempdblocation is set. If
    /// closing it fails, ReleaseCacheResources logs the failure and throws.
    /// </summary>
    internal CacheManager TempConnection;
    /// <summary>
    /// Created in OpenConnection with this connection, and released through k() in
    /// ReleaseCacheResources.
    /// </summary>
    internal JO ResultStreamer;
    /// <summary>
    /// Writer for the replication log. It is non-null only between BeginReplicationLog and
    /// EndReplicationLog, and every writer method returns early or skips its write while it is
    /// null.
    /// </summary>
    private TextWriter replicationLog;
    internal TableCache queryCache;
    /// <summary>
    /// Name of the SQLite cache file joined to a cache location folder. It is set to "cache.db" in
    /// the constructor.
    /// </summary>
    private string cacheFileName;
    /// <summary>
    /// Paging state for the next request: the rows@next token, its parameters, the query path and
    /// the handler. SetNextPage replaces it, ClearPagingState drops it, and FetchPage and
    /// LogPageResults read it.
    /// </summary>
    internal Jx pendingPage;
    private CapabilityChecker capabilityChecker;
    /// <summary>
    /// Scripting session. InitializePlatform creates it, and ExecuteRequest opens the whole
    /// connection first when it is still null.
    /// </summary>
    internal tPm Session;
    private bool isOpen;
    private int pendingStatements;
    private bool flatProcedureResults;
    private bool usingDefaultCacheLocation;
    private ColumnInfo lastSourceRow;
    /// <summary>
    /// Connection string built only from the cache-key properties, with values in sorted key order.
    /// It keys the static metadata stores, the table caches and the query cache, so two connections
    /// with the same key share cached schema.
    /// </summary>
    private string connectionKey;
    private CommandResult currentRequest;
    private ConnectionDictionary<string, string> properties;
    /// <summary>
    /// Rows stored by SetLastResults under lastResultsKey, and returned by GetLastResults and
    /// GetLastResultSet.
    /// </summary>
    private ColumnList<ColumnInfo> lastResults;
    /// <summary>
    /// Metadata store owned by this instance. Lookups use it when schemaCacheDuration is 0, with a
    /// fixed 7200-second lifetime, instead of the shared store of the connection key.
    /// </summary>
    internal ti globalCache;
    public string lastResultsKey;
    public QuerySettings QueryHandler;
    public UpdateSettings SecondaryHandler;
    public WhereSettings TertiaryHandler;
    /// <summary>
    /// Row limit for Query requests. -1 means no limit, and ExecuteRequest compares it with the row
    /// count to set HasMoreRows.
    /// </summary>
    public int RowLimit;
    public bool HasMoreRows;
    public long lastExecutionStart;
    /// <summary>
    /// Timestamp taken at the start of each ExecuteRequest. LogPageResults uses it to time a page.
    /// </summary>
    public long schemaStart;
    /// <summary>
    /// Running total of rows across the pages of a query, added to by LogPageResults.
    /// </summary>
    public long rowsReturned;
    public int DefaultIsolation;
    private string replicationLogName;
    private string lastError;
    private ColumnList<string> ignoredTypes;
    /// <summary>
    /// Max Precision cache. -1 means the property has not been read yet, 0 means it is absent, and
    /// a positive value replaces the size of decimal, double and float columns.
    /// </summary>
    private int maxPrecision;
    private string defaultCatalog;
    private string userConnectionId;
    private string edition;
    /// <summary>
    /// Computed select columns, keyed by upper-case name, that RegisterQueryColumns rebuilds for
    /// each statement and FindTableDefinition reads.
    /// </summary>
    private ConnectionDictionary<string, ColumnSource> computedColumns;
    /// <summary>
    /// Literal select values, keyed by upper-case name, that RegisterQueryColumns rebuilds and
    /// FindProcedureDefinition reads.
    /// </summary>
    private ConnectionDictionary<string, ColumnValue> staticValues;
    /// <summary>
    /// Memoized result of GetPlatformInfo. ReleaseResources clears it so the next lookup rebuilds
    /// it.
    /// </summary>
    private FacebookTables tables;
    internal PL sessionContext;
    internal EmptyValueMode emptyValueMode;
    internal EmptyValueMode nullValueMode;
    /// <summary>
    /// Token that registers this instance in ConnectionRegistry on open and removes it on release.
    /// InitializeLogging also uses it to name the sink log target.
    /// </summary>
    internal string instanceId;
    internal JV oauthManager;
    /// <summary>
    /// Key of the LogManager this connection writes to. It stays null until InitializeLogging
    /// succeeds with a log file or sink, and CloseConnection sets it back to null.
    /// </summary>
    private string logFileKey;
    private bool hasQueryMetadata;
    /// <summary>
    /// -1 until OpenConnection reads querycache. A value above 0 makes the connection use the
    /// TableCache registered under connectionKey.
    /// </summary>
    internal int queryCacheSize;
    /// <summary>
    /// Lifetime in seconds passed to the shared metadata stores. The default is 3600, and 0
    /// switches reads and writes to globalCache.
    /// </summary>
    internal int schemaCacheDuration;
    internal bool isEmbedded;
    private Pw debugListener;
    private f logSink;

    /// <summary>
    /// The connection timeout in seconds.
    /// </summary>
    public int GetTimeoutSeconds() {
      // Any exception while the timeout property is read and parsed leaves the default of 15
      // seconds, so a missing or malformed value never fails the caller.
      int timeout = 15;
      try {
        timeout = BoolParser.h(this.GetProperty("timeout"));
      } catch (Exception) {
      }
      return timeout;
    }

    /// <summary>
    /// The constructor seeds _userconnection, so this normally returns the connection's numeric id.
    /// The value is memoized on first use and prefixes every log line.
    /// </summary>
    private string GetUserConnectionId() {
      if (userConnectionId == null) {
        userConnectionId = this.GetProperty("_userconnection");
      }
      return userConnectionId;
    }

    public bool IsUpperCaseIdentifiers() {
      bool v = GetBoolSetting("UpperCaseIdentifiers", false);
      return v;
    }

    /// <summary>
    /// Determines whether the property takes part in the cache key.
    /// </summary>
    private bool IsCacheKeyProperty(string propertyName) {
      // Decides whether BuildConnectionString keeps a property in the cache key. When the
      // provider's CacheKeyProperties list is used, the lowercased property name must occur in
      // that text, which is a substring search. Otherwise every property counts except
      // schemacacheduration and other, so changing those two never produces a different cache key.
      bool addIt = false;
      string keyProperties = OperationRegistry.DefaultConnection.a("CacheKeyProperties");
      if (!StringHelper.Df(keyProperties)) {
        if (keyProperties.IndexOf(propertyName.ToLower()) != -1) {
          addIt = true;
        }
      } else {
        if (!(propertyName.ToLower().Equals("schemacacheduration") || propertyName.ToLower().Equals("other"))) {
          addIt = true;
        }
      }
      return addIt;
    }

    /// <summary>
    /// Makes the scale of a numeric column smaller than its size (precision).
    /// </summary>
    /// <returns>The value for the scale.</returns>
    private string NormalizeScale(string size, string scale, string datatype) {
      // Returns null unless both size and scale are given and the type is decimal, double or
      // float. A scale larger than the size is reduced to size minus one: size "10" with scale
      // "12" gives "9", while scale "4" stays "4". Non-numeric numbers raise
      // InvalidConnectionProperty.
      if (!(scale != null && !scale.Equals("") && size != null && !size.Equals(""))) {
        return null;
      }
      datatype = datatype.ToLower();
      if (!datatype.Equals("decimal") && !datatype.Equals("double") && !datatype.Equals("float")) {
        return null;
      }
      try {
        int scaleValue = BoolParser.h(scale);
        int sizeValue = BoolParser.h(size);
        if (scaleValue > sizeValue) {
          return (sizeValue - 1).ToString();
        }
        return scale ?? "";
      } catch (Exception) {
        throw ErrorFactory.s("InvalidConnectionProperty", "Invalid schema configuration: The scale and size (precision) must be numeric.", new object[0]);
      }
    }

    /// <summary>
    /// Determines the column size, applying the default column size and Max Precision.
    /// </summary>
    private string NormalizeColumnSize(string size, string datatype) {
      // Two independent adjustments. A string column with no size or a non-positive size gets
      // GetDefaultColumnSize (2000 unless defaultcolumnsize is set), and a non-numeric size is
      // left as given because the parse error is swallowed. When Max Precision is positive, every
      // decimal, double or float size becomes that value, so size 38 with Max Precision 18 gives
      // "18".
      string v = size;
      try {
        int maxlength = 0;
        if (size != null && size.Length > 0) {
          maxlength = int.Parse(v);
        }
        if (maxlength <= 0 && StringOps.EqualsIgnoreCase(datatype, "string")) {
          v = GetDefaultColumnSize().ToString();
        }
      } catch (Exception) {
      }

      // maxprecision is read only on the first call. Setting maxPrecision to 0 before parsing
      // means a missing property disables the cap for the rest of the connection.
      if (maxPrecision == -1) {
        string maxprecision = this.GetProperty("maxprecision");
        maxPrecision = 0;
        if (maxprecision != null && !maxprecision.Equals("")) {
          try {
            maxPrecision = BoolParser.h(maxprecision);
          } catch (Exception) {
            throw ErrorFactory.s("InvalidConnectionProperty", "Incorrect value for the connection property Max Precision. It requires an integer. The following value was provided: {0}.", new object[] { maxprecision });
          }
        }
      }
      if (maxPrecision > 0) {
        datatype = datatype.ToLower();
        if (datatype.Equals("decimal") || datatype.Equals("double") || datatype.Equals("float")) {
          v = maxPrecision.ToString();
        }
      }
      return v;
    }

    /// <summary>
    /// If the datatype is in the Ignore Types list, return string instead.
    /// </summary>
    private string MapIgnoredType(string datatype) {
      // Type names are compared in lower case. With ignoretypes "date,time", a column typed "Date"
      // comes back as "string", and other types pass through unchanged.
      string v = datatype;
      // The ignore list is parsed once per instance, so changes to ignoretypes after the first
      // call have no effect. A malformed list raises InvalidConnectionProperty.
      if (ignoredTypes == null) {
        ignoredTypes = new ColumnList<string>();
        string ignoreTypes = this.GetProperty("ignoretypes");
        if (ignoreTypes != null && !ignoreTypes.Equals("")) {
          ignoreTypes = ignoreTypes.ToLower();
          try {
            string[] ignoreTypesArray = StringHelper.DL(ignoreTypes, ',');
            for (int i = 0; i < ignoreTypesArray.Length; i++) {
              ignoredTypes.Add(ignoreTypesArray[i]);
            }
          } catch (Exception) {
            throw ErrorFactory.s("InvalidConnectionProperty", "Incorrect value for the connection property Ignore Types. It must be a comma-separated string of types. The following value was provided: [{0}].", new object[] { ignoreTypes });
          }
        }
      }
      if (ignoredTypes.i() > 0) {
        if (ignoredTypes.Contains(datatype.ToLower())) {
          v = "string";
        }
      }
      return v;
    }

    /// <summary>
    /// Get the metadata cache store for this connection key.
    /// </summary>
    private static ti GetCacheStore(string connectionClass) {
      // Looks up or creates the shared metadata store for a connection key, which is lowercased,
      // under syncRoot. Every instance with the same key therefore reads and writes the same
      // store.
      string key = connectionClass.ToLower();
      lock (syncRoot) {
        ti store = CacheStores.t(key);
        if (store == null) {
          store = new ti();
          CacheStores.o(key, store);
        }
        return store;
      }
    }

    /// <summary>
    /// Set the cache expiration, in seconds.
    /// </summary>
    private void SetCacheDuration(int cacheduration) {
      // Only a positive duration is pushed to the shared stores, and it is applied to all of them,
      // not only to this connection's store. The instance store is always reset to 7200 seconds.
      lock (syncRoot) {
        if (cacheduration > 0) {
          foreach (string key in CacheStores.q()) {
            CacheStores.t(key).f(cacheduration);
          }
        }
        globalCache.f(7200);
      }
    }

    /// <summary>
    /// Get the cached columns of a table, if any.
    /// </summary>
    /// <returns>Null if no values in cache</returns>
    private ColumnList<ColumnInfo> GetCachedColumns(string connectionClass, string tablename, int cacheduration) {
      // Table names are upper-cased, so lookups are case-insensitive. A duration of 0 reads the
      // instance store with its fixed 7200-second lifetime. A hit is passed through
      // ColumnMapper.kL before it is returned and logged at verbosity 5.
      ColumnList<ColumnInfo> cachedColumns;
      if (cacheduration != 0) {
        cachedColumns = GetCacheStore(connectionClass).m(tablename.ToUpper(), cacheduration);
      } else {
        cachedColumns = globalCache.m(tablename.ToUpper(), 7200);
      }
      if (cachedColumns != null) {
        cachedColumns = ColumnMapper.kL(cachedColumns);
        LogMessage("Retrieved " + cachedColumns.i() + " cached columns of the table " + tablename + ".", 5);
      }
      return cachedColumns;
    }

    /// <summary>
    /// Get a cloned cache entry of a table or view, if any.
    /// </summary>
    /// <returns>Null if no usable value in cache</returns>
    private ColumnInfo GetCachedTableEntry(string connectionClass, string tablepattern, ObjectKind objecttype, int cacheduration) {
      // An empty or missing pattern means no cache lookup. Tables and views are kept in separate
      // maps of a store, and ObjectKind.All returns null. A hit is rewrapped in a new
      // RecordWrapper built from ResultRow.o, so the caller does not get the stored record object
      // itself.
      if (!(tablepattern != null && tablepattern.Length > 0)) {
        return null;
      }
      ColumnInfo entry = null;
      if (objecttype == ObjectKind.Table) {
        if (cacheduration != 0) {
          entry = GetCacheStore(connectionClass).w(tablepattern.ToUpper(), cacheduration);
        } else {
          entry = globalCache.w(tablepattern.ToUpper(), 7200);
        }
      } else if (objecttype == ObjectKind.View) {
        if (cacheduration != 0) {
          entry = GetCacheStore(connectionClass).P(tablepattern, cacheduration);
        } else {
          entry = globalCache.P(tablepattern.ToUpper(), 7200);
        }
      }
      if (entry != null) {
        entry = new RecordWrapper(ResultRow.o(((RecordWrapper)entry).t(), false));
      }
      return entry;
    }

    /// <summary>
    /// Cache the columns of this table, if not empty or null.
    /// </summary>
    private void CacheColumns(string connectionClass, string tablename, ColumnList<ColumnInfo> columns, int cacheduration) {
      // Null or empty column lists and names are not cached, so a failed lookup is retried on the
      // next call. The shared store is always written, and the instance store is also written when
      // the duration is 0, which matches where GetCachedColumns reads.
      if (columns == null || columns.i() == 0 || tablename == null || tablename.Length == 0) {
        return;
      }
      ti cache = GetCacheStore(connectionClass);
      cache.S(tablename.ToUpper(), columns);
      if (cacheduration == 0) {
        globalCache.S(tablename.ToUpper(), columns);
      }
      LogMessage("Caching " + columns.i() + " columns of the table " + tablename + ".", 5);
    }

    /// <summary>
    /// Cache a single table or view entry.
    /// </summary>
    private void CacheTableEntry(string connectionClass, string tablename, ColumnInfo column, ObjectKind objecttype, int cacheduration) {
      // Stores a table row or a view row under its upper-cased name in the matching map.
      // ObjectKind.All stores nothing, so All listings never fill these maps.
      if (column == null || tablename.Length == 0) {
        return;
      }
      ti cache = GetCacheStore(connectionClass);
      if (objecttype == ObjectKind.Table) {
        cache.F(tablename.ToUpper(), column);
        if (cacheduration == 0) {
          globalCache.F(tablename.ToUpper(), column);
        }
      } else if (objecttype == ObjectKind.View) {
        cache.e(tablename.ToUpper(), column);
        if (cacheduration == 0) {
          globalCache.e(tablename.ToUpper(), column);
        }
      }
    }

    public SqlDialect GetIdentifierQuoteStyle() {
      // The dialect follows the provider's identifier quote settings. SqlDialect.K is returned
      // only when both the open and the close quote pass the StringHelper.Dj comparison with a
      // backtick, and any other setting gives SqlDialect.s.
      string quoteOpen = OperationRegistry.DefaultConnection.a("IdentifierOpenQuote");
      string quoteClose = OperationRegistry.DefaultConnection.a("IdentifierCloseQuote");
      if (!StringHelper.Dj("`", quoteOpen) || !StringHelper.Dj("`", quoteClose)) {
        return SqlDialect.s;
      }
      return SqlDialect.K;
    }

    /// <summary>
    /// The timeout of the connection in seconds.
    /// </summary>
    public void SetTimeout(int value) {
      // Stored as text under "timeout", where GetTimeoutSeconds reads it back.
      this.StoreProperty("timeout", value.ToString());
    }

    /// <summary>
    /// Location of the schema files.
    /// </summary>
    public string GetLocation() {
      // A location starting with '~' is mapped through the ASP.NET server when possible. A missing
      // property becomes "" so callers can concatenate the result.
      string tmpLocation = this.GetProperty("location");
      tmpLocation = this.ResolveWebPath(tmpLocation);
      string v = (tmpLocation == null) ? "" : tmpLocation;
      return v;
    }

    /// <summary>
    /// Get the directory of the schema files for the current schema.
    /// </summary>
    public string GetRootLocation() {
      // When the schema name equals the default schema name that GetPlatformInfo and EnsureSchema
      // fall back to, the schema files are in the location folder itself. Any other schema name is
      // passed with the location to StringHelper.L.
      string schemaName = GetSchemaName();
      if (StringOps.EqualsIgnoreCase(schemaName, "Facebook")) {
        return GetLocation();
      }
      return StringHelper.L(GetLocation(), schemaName);
    }

    /// <summary>Path to the file that will be used for logging, if logging is turned on.</summary>
    public string GetLogFile() {
      // Same '~' handling as GetLocation, and a missing logfile gives "", which GetLogFilePath and
      // InitializeLogging treat as no file log.
      string v = this.GetProperty("logfile");
      v = this.ResolveWebPath(v);
      return (v == null) ? "" : v;
    }

    /// <summary>
    /// Determines if schema normalization is applied.
    /// </summary>
    public bool IsNormalizeSchema() {
      // Off unless normalizeschema is present and parses as true. When it is on, BuildTableList
      // and BuildColumnInfo hide columns whose normalized flag parses as false.
      bool normalizeSchema = false;
      if (!StringHelper.Df(this.GetProperty("normalizeschema"))) {
        normalizeSchema = StringHelper.Dh(this.GetProperty("normalizeschema"), false);
      }
      return normalizeSchema;
    }

    public string GetPseudoColumns() {
      return this.GetProperty("PseudoColumns");
    }

    /// <summary>Maps a path through the ASP.NET server, if running in ASP.NET.</summary>
    private string MapWebPath(string path) {
      // Finds a loaded assembly whose name starts with System.Web (the last match wins), rebuilds
      // the assembly-qualified name of HttpContext from that assembly's public key token and the
      // runtime's major and minor version, and calls HttpContext.Current.Server.MapPath through
      // reflection. When no web assembly or no current request is found it returns null, and
      // callers treat null as "not mapped". Any exception also gives null.
      try {
        Assembly webAssembly = null;
        Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies();
        for (int i = 0; i < assemblies.Length; i++) {
          if (assemblies[i].FullName.StartsWith("System.Web")) {
            webAssembly = assemblies[i];
          }
        }
        if (webAssembly == null) {
          return null;
        }

        // Each token byte becomes two lowercase hex digits, because the token is written in hex in
        // an assembly-qualified name.
        byte[] bytes = webAssembly.GetName().GetPublicKeyToken();
        StringBuilder builder = new StringBuilder();
        for (int index = 0; index < bytes.Length; index++) {
          builder.Append(bytes[index].ToString("x2"));
        }

        string typeName = "System.Web.HttpContext, System.Web, Version=" + Environment.Version.Major + "." + Environment.Version.Minor + ".0.0, Culture=neutral, PublicKeyToken=" + builder.ToString();
        Type contextType = Type.GetType(typeName);
        if (contextType == null) {
          // When the HttpContext type cannot be loaded, the path comes back unchanged instead of
          // null, so ResolveFilePath returns the input as is.
          return path;
        }

        PropertyInfo currentProperty = contextType.GetProperty("Current");
        object httpContext = currentProperty.GetValue(null, null);
        if (httpContext == null)
          return null;

        Type httpContextType = httpContext.GetType();
        if (httpContextType == null)
          return null;

        PropertyInfo serverProperty = httpContextType.GetProperty("Server");
        if (serverProperty == null)
          return null;

        object server = serverProperty.GetValue(httpContext, null);
        if (server == null)
          return null;

        MethodInfo mapPathMethod = server.GetType().GetMethod("MapPath");

        // If we have any path delimiter characters then don't assume a filename only.
        if (!path.Contains("/") && !path.Contains("\\")) {
          // A bare file name is treated as relative to the application's app_data folder:
          // "report.log" becomes "~/app_data/report.log" before it is mapped.
          path = "~/app_data/" + path;
        }

        object result = mapPathMethod.Invoke(server, new object[] { path });
        return result as string;
      } catch (Exception) {
        return null;
      }
    }

    /// <summary>Replaces a relative path placeholder with the correct application path, if running in ASP.NET.</summary>
    private string ResolveWebPath(string rawPath) {
      // Only paths starting with '~' are mapped. If mapping fails, the original text is kept, so
      // outside ASP.NET the placeholder stays in the path.
      if (rawPath != null && rawPath.Length > 0) {
        if (rawPath[0] == '~') {
          string mappedPath = MapWebPath(rawPath);
          if (mappedPath != null) {
            rawPath = mappedPath;
          }
        }
      }
      return rawPath;
    }

    /// <summary>
    /// Directory where the connector was initialized.
    /// </summary>
    internal string GetWorkingDirectory() {
      string basedir = GetLocation();
      // Falls back to the process's current directory when the location is null. GetLogFilePath
      // uses the result as the base for relative log paths.
      return (basedir == null) ? Directory.GetCurrentDirectory() : basedir;
    }

    /// <summary>
    /// Resolves a file path against the web application, the current directory or the assembly directory.
    /// </summary>
    internal string ResolveFilePath(string somePath, bool mustExist) {
      // Tries several bases in order, each returning as soon as it applies: two early StringHelper
      // checks that return the input unchanged, ASP.NET mapping, the current directory when
      // mustExist is set or the combined path passes StringHelper.Dj, and finally the folder of
      // the executing assembly. Any exception gives null.
      try {
        if (StringHelper.Df(somePath)) {
          return somePath;
        }
        if (StringHelper.DQ(somePath)) {
          return somePath;
        }
        string mappedPath = MapWebPath(somePath);
        if (mappedPath != null) {
          return mappedPath;
        }
        string combinedPath = StringHelper.L(Directory.GetCurrentDirectory(), somePath);
        if (mustExist && StringHelper.i(combinedPath)) {
          return combinedPath;
        }
        if (StringHelper.Dj(combinedPath)) {
          return combinedPath;
        }
        return Path.Combine(Directory.GetParent(Assembly.GetExecutingAssembly().Location).ToString(), somePath);
      } catch (Exception) {
        return null;
      }
    }

    /// <summary>
    /// Reads the number from an option such as "BatchSize=500". A DateException while parsing gives
    /// -1, and a parsed 0 is also turned into -1, so "BatchSize=0" behaves like an invalid value.
    /// </summary>
    private int ParseOptionValue(string formattedIntKeyValue) {
      string[] keyvals = StringOps.Split(formattedIntKeyValue, "=");
      int retint = -1;
      try {
        retint = StringHelper.DX(keyvals[1]);
      } catch (DateException) {
        retint = -1;
      }
      if (retint == 0) {
        retint = -1;
      }
      return retint;
    }

    /// <summary>
    /// Collects the cache options of the connection string.
    /// </summary>
    private SyncOptions GetSyncOptions() {
      // Builds the cache database options in two layers. Dedicated properties such as
      // storesuppercaseidentifiers and cachetransactionsize are applied first, and
      // EnforcePrimaryKeys falls back to the provider default when the property is empty. The
      // cacheoptions list is applied after them and can only switch flags on or set sizes.
      SyncOptions options = new SyncOptions();

      string value = GetUppercaseIdentifierSetting();
      if (value != null && value.Length > 0) {
        options.SetDirty(ParseBool(value));
      }
      value = GetLowercaseIdentifierSetting();
      if (value != null && value.Length > 0) {
        options.SetCommitted(ParseBool(value));
      }
      value = this.GetCacheTransactionSize();
      if (value != null && value.Length > 0) {
        // ParseInt falls back to 0, so a non-numeric cachetransactionsize or cachecommandtimeout
        // sets 0 rather than failing.
        options.SetTimeout(ParseInt(value, 0));
      }
      value = GetCacheCommandTimeout();
      if (value != null && value.Length > 0) {
        options.SetMaxRows(ParseInt(value, 0));
      }
      value = this.GetEnforcePrimaryKeysSetting();
      if (value != null && value.Length > 0) {
        options.SetAutoCommit(ParseBool(value));
      } else {
        value = OperationRegistry.DefaultConnection.a("EnforcePrimaryKeys");
        if (value != null && value.Length > 0) {
          options.SetAutoCommit(ParseBool(value));
        }
      }

      // Whitespace is removed before splitting, so "AutoCommit, BatchSize=500" becomes
      // "AutoCommit,BatchSize=500", which calls SetReady(true) and SetBatchSize(500). Option names
      // map to SyncOptions setters with different names, and this chain is the only place that
      // mapping is defined.
      string cacheOptions = properties.t("cacheoptions");
      if (cacheOptions != null && cacheOptions.Length > 0) {
        cacheOptions = StringHelper.f(cacheOptions, "\\s+", "");
        string[] optionList = StringOps.Split(cacheOptions, ",");
        foreach (string option in optionList) {
          if (StringOps.EqualsIgnoreCase(option, "AutoCommit")) {
            options.SetReady(true);
          } else if (StringOps.EqualsIgnoreCase(option, "AutoTruncateStrings")) {
            options.SetEnabled(true);
          } else if (StringOps.EqualsIgnoreCase(option, "AlterSchema")) {
            options.SetPaused(true);
          } else if (StringOps.EqualsIgnoreCase(option, "WithTruncate")) {
            options.SetClosed(true);
          } else if (StringOps.EqualsIgnoreCase(option, "DropExisting")) {
            options.SetFlagged(true);
          } else if (StringOps.EqualsIgnoreCase(option, "ColumnNameIncludeVowels")) {
            options.SetVisible(true);
          } else if (option.StartsWith("ColumnNameMaxSize")) {
            options.SetRetryCount(ParseOptionValue(option));
          } else if (option.StartsWith("BatchSize")) {
            options.SetBatchSize(ParseOptionValue(option));
          } else if (option.StartsWith("TransactionSize")) {
            options.SetCommitInterval(ParseOptionValue(option));
          } else if (StringOps.EqualsIgnoreCase(option, "EnforcePrimaryKeys")) {
            options.SetAutoCommit(true);
          } else if (StringOps.EqualsIgnoreCase(option, "ReplaceInvalidDatesWithNull")) {
            options.SetLocked(true);
          } else if (StringOps.EqualsIgnoreCase(option, "StoresUppercaseIdentifiers")) {
            options.SetDirty(true);
          } else if (StringOps.EqualsIgnoreCase(option, "StoresLowercaseIdentifiers")) {
            options.SetCommitted(true);
          } else if (StringOps.EqualsIgnoreCase(option, "ContinueOnError")) {
            options.SetMode(true);
          } else if (StringOps.EqualsIgnoreCase(option, "TEMP") || StringOps.EqualsIgnoreCase(option, "TEMPORARY") || option.Equals("UseTempTable")) {
            options.SetEmpty(true);
          }
        }
      }
      return options;
    }

    public void SetProperty(string key, string value) {
      // Same as StoreProperty, including its key normalization and alias handling.
      this.StoreProperty(key, value);
    }

    /// <summary>
    /// Stores a connection property. Property names are case-insensitive.
    /// </summary>
    public void StoreProperty(string key, string value) {
      // The key goes through the same StringHelper.DL call that GetProperty uses, and whitespace
      // is then removed. GetProperty does not remove whitespace, so lookups must use the
      // space-free form of a key.
      string normalizedKey = StringHelper.DL(key);
      normalizedKey = StringHelper.f(normalizedKey, "\\s+", "");
      if (properties == null) {
        properties = new ConnectionDictionary<string, string>();
      }
      // A null value stores nothing and also leaves an earlier value in place. A key that matches
      // the provider's CatalogProperty or SchemaProperty is also stored as "catalog" or "schema",
      // so GetCatalogName and GetSchemaName find it under either name.
      if (value != null) {
        string catalogProperty = OperationRegistry.DefaultConnection.a("CatalogProperty");
        string schemaProperty = OperationRegistry.DefaultConnection.a("SchemaProperty");
        if (!StringHelper.Df(catalogProperty) && StringHelper.Dj(normalizedKey, catalogProperty)) {
          properties.o("catalog", value);
        } else if (!StringHelper.Df(schemaProperty) && StringHelper.Dj(normalizedKey, schemaProperty)) {
          properties.o("schema", value);
        }
        properties.o(normalizedKey, value);
        // The uid and pwd checks compare the original key exactly, so only these lowercase
        // spellings are copied to user and password.
        if (key.Equals("uid")) {
          properties.o("user", value);
        }
        if (key.Equals("pwd")) {
          properties.o("password", value);
        }
      }

      // When connectionKey passes the StringHelper.Df check, it is rebuilt so the cache key
      // follows property changes made after open.
      if (!StringHelper.Df(connectionKey)) {
        connectionKey = GetConnectionString(true);
      }
    }

    /// <summary>
    /// Retrieves the value for the key. A case-insensitive comparison is performed against the connection properties.
    /// </summary>
    /// <returns>The value for the given key, or null if the key doesn't exist.</returns>
    public string GetProperty(string key) {
      // Returns null when the key was never stored.
      string v = properties.t(StringHelper.DL(key));
      return v;
    }

    /// <summary>
    /// Applies the nested settings of the Other, ApplicationSettings and ProfileSettings properties.
    /// </summary>
    public void LoadDefaultSettings() {
      // Applied in the order other, applicationsettings, profilesettings. Each value goes through
      // StoreProperty, so a key set in a later string overwrites the same key from an earlier one
      // and from the connection string.
      if (properties.ContainsKey("other")) {
        this.LoadSettingsString(properties.t("other"));
      }
      if (properties.ContainsKey("applicationsettings")) {
        this.LoadSettingsString(properties.t("applicationsettings"));
      }
      if (properties.ContainsKey("profilesettings")) {
        this.LoadSettingsString(properties.t("profilesettings"));
      }
    }

    /// <summary>
    /// Use a nested connection string for configuring additional properties.
    /// </summary>
    /// <param name="nestedconnection">Semicolon-separated list of properties.</param>
    public void LoadSettingsString(string nestedconnection) {
      // Parses a semicolon-separated property string with TypeMapper.c and stores each entry
      // through StoreProperty, so nested keys get the same whitespace removal and alias handling
      // as top-level keys.
      CaseInsensitiveMap parse = TypeMapper.c(nestedconnection);
      KeyEnumerator config = parse.C();
      while (config.Fu()) {
        string nestedkey = (string)config.Fm();
        this.StoreProperty(nestedkey, (string)parse.t(nestedkey));
      }
    }

    /// <summary>
    /// Loads connection properties from the runtime settings file, if any.
    /// </summary>
    public void LoadRuntimeSettings() {
      // Does nothing without runtimesettings. A path that fails the PathHelper check raises
      // ConnectionException. The file holds one property per line.
      string runtimesettingspath = properties.t("runtimesettings");
      if (runtimesettingspath == null || runtimesettingspath.Length <= 0) {
        return;
      }
      PathHelper settings = new PathHelper(runtimesettingspath);
      if (!settings.y()) {
        throw ErrorFactory.s("ConnectionException", "Loading runtime settings failed. The file specified does not exist. File: {0}.", new object[] { runtimesettingspath });
      }
      string content = StringHelper.E(runtimesettingspath);
      // Leading and trailing whitespace is trimmed by hand before line breaks are turned into
      // separators.
      int startIndex = 0;
      while (startIndex < content.Length) {
        if (!char.IsWhiteSpace(content[startIndex])) {
          break;
        }
        startIndex++;
      }
      int endIndex = content.Length - 1;
      while (endIndex > startIndex) {
        if (!char.IsWhiteSpace(content[endIndex])) {
          break;
        }
        endIndex--;
      }
      // Line breaks become ';' so the file parses as one connection string:
      // "User=a\r\nTimeout=30\n" becomes "User=a;Timeout=30" after trimming.
      content = StringOps.Substring(content, startIndex, endIndex + 1).Replace("\r\n", "\n").Replace("\n", ";");
      CaseInsensitiveMap parse = TypeMapper.c(content);
      KeyEnumerator config = parse.C();
      while (config.Fu()) {
        string connectionProperty = (string)config.Fm();
        this.SetProperty(connectionProperty, (string)parse.t(connectionProperty));
      }
    }

    /// <summary>
    /// Initializes properties based on the inputs of the connect script, if any.
    /// </summary>
    public void LoadDynamicProperties() {
      // Only for providers whose HasDynamicProperty flag is set. Input names from sys_connect are
      // lowercased and stripped of whitespace. An "option:" input pushes "name=default" into the
      // provider registry. A default is stored only when the property is absent, so an explicit
      // value wins: input "Option:PageSize" with default "100" gives "pagesize=100" in the
      // registry and "option:pagesize" = "100" when unset.
      if (!OperationRegistry.DefaultConnection.j("HasDynamicProperty")) {
        return;
      }
      ColumnList<ColumnInfo> inputs = GetConnectInputs();
      using (Cursor<ColumnInfo> cursor = inputs.k()) {
        while (cursor.MoveNext()) {
          ColumnInfo input = cursor.Current;
          string name = input.FP("info:name");
          if (name != null) {
            name = StringHelper.f(name.ToLower(), "\\s+", "");
            string defaultValue = input.FP("info:default");
            if (defaultValue == null) {
              defaultValue = "";
            }
            if (name.StartsWith("option:")) {
              OperationRegistry.DefaultConnection.g(StringOps.Substring(name, "option:".Length) + "=" + defaultValue);
            }
            if (!properties.ContainsKey(name)) {
              properties.o(name, defaultValue);
            }
          }
        }
      }
    }

    /// <summary>
    /// Get the input parameters of the connect script.
    /// </summary>
    public ColumnList<ColumnInfo> GetConnectInputs() {
      // Runs sys_connect.rsd in info mode when the script exists on disk or is embedded, and keeps
      // the rows whose info:type is "input" in any case. Without the script the list is empty.
      ColumnList<ColumnInfo> inputs = new ColumnList<ColumnInfo>();
      string script = "sys_connect.rsd";
      if (StringHelper.i(StringHelper.L(GetRootLocation(), script)) || GetPlatformInfo().D(script)) {
        ColumnList<ColumnInfo> rows = GetSchemaQueryResult("sys_connect", true);
        using (Cursor<ColumnInfo> cursor = rows.k()) {
          while (cursor.MoveNext()) {
            ColumnInfo infoItem = cursor.Current;
            string type = infoItem.FP("info:type");
            if (type != null && StringOps.EqualsIgnoreCase(type, "input")) {
              inputs.Add(infoItem);
            }
          }
        }
      }
      return inputs;
    }

    /// <summary>
    /// The provider used for the cache database.
    /// </summary>
    public string GetCacheProvider() {
      // Without cacheprovider, the SQLite client type named here is used, and
      // GetCacheConnectionString builds a file connection string for it.
      string cacheprovider = this.GetProperty("cacheprovider");
      if (cacheprovider == null || cacheprovider.Length <= 0) {
        cacheprovider = "Community.CsharpSqlite.SQLiteClient.SqliteConnection";
      }
      return cacheprovider;
    }

    /// <summary>
    /// Get the connection string of the cache database.
    /// </summary>
    public string GetCacheConnectionString() {
      // An explicit cacheconnection is returned as given. For the default SQLite provider without
      // one, cachelocation is used, or a computed default path is stored back as cachelocation. An
      // existing folder gets the cache file name appended, and the result is prefixed with "data
      // source=file:", so folder "C:\data" becomes "data source=file:C:\data\cache.db".
      string cacheconnection = this.GetProperty("cacheconnection");
      if (StringHelper.Df(cacheconnection) && GetCacheProvider().ToLower().Equals("Community.CsharpSqlite.SQLiteClient.SqliteConnection".ToLower())) {
        cacheconnection = GetCacheLocation();
        if (StringHelper.Df(cacheconnection)) {
          usingDefaultCacheLocation = true;
          cacheconnection = this.ResolveCacheFilePath();
          this.StoreProperty("cachelocation", cacheconnection);
        }
        if (Directory.Exists(cacheconnection)) {
          cacheconnection = cacheconnection + "\\" + cacheFileName;
        }
        cacheconnection = "data source=file:" + cacheconnection;
      }
      return cacheconnection;
    }

    /// <summary>
    /// Raises ConnectionException when a location is configured and the folder derived from it by
    /// StringHelper.Dg fails the StringHelper.i check. The message reports it as a missing file or
    /// folder.
    /// </summary>
    private void ValidateLocation() {
      string location = GetLocation();
      if (!StringHelper.Df(location)) {
        string directory = StringHelper.Dg(location);
        if (!StringHelper.i(directory)) {
          throw ErrorFactory.s("ConnectionException", "The file or the folder provided in the connection string does not exist. Location: {0}", new object[] { location });
        }
      }
    }

    /// <summary>
    /// Calculates the full path of the cache database: the location folder, a writable
    /// file beside the assembly, or the application data folder.
    /// </summary>
    internal string ResolveCacheFilePath() {
      // The order is: the configured location folder joined with the cache file name; "<assembly
      // name>.db" resolved beside the assembly when the assembly is not in the GAC and the file
      // can be opened for read and write; otherwise a fixed folder under the user's
      // ApplicationData, created on demand. "" is returned only when that last step throws.
      ValidateLocation();
      string fullCachePath = "";
      string location = GetLocation();
      string directory = StringHelper.Dg(location);
      if (!StringHelper.Df(directory)) {
        return StringHelper.L(directory, cacheFileName);
      }

      string cacheDb = "cache.db";
      bool success = false;
      bool existed = true;
      FileStream fs = null;
      try {
        try {
          Assembly assembly = Assembly.GetExecutingAssembly();
          cacheDb = assembly.GetName().Name + ".db";
          if (!assembly.GlobalAssemblyCache) {
            fullCachePath = this.ResolveFilePath(cacheDb, true);
            existed = File.Exists(fullCachePath);
            // Opening with OpenOrCreate is the write-access test. A file that did not exist before
            // is deleted again in the finally block, so the test leaves nothing behind.
            fs = File.Open(fullCachePath, FileMode.OpenOrCreate, FileAccess.ReadWrite);
            success = true;
          }
        } catch (Exception) {
        }
      } finally {
        if (fs != null) {
          fs.Close();
          try {
            if (!existed) File.Delete(fullCachePath);
          } catch {
          }
        }
      }

      if (!success) {
        try {
          string cacheDatabasePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EvdeFen");
          fullCachePath = Path.Combine(cacheDatabasePath, cacheDb);
          if (!Directory.Exists(cacheDatabasePath)) {
            Directory.CreateDirectory(cacheDatabasePath);
          }
        } catch (Exception) {
          fullCachePath = "";
        }
      }
      return fullCachePath;
    }

    /// <summary>
    /// Gets the cache location from the connection string.
    /// </summary>
    public string GetCacheLocation() {
      // Same '~' handling as the location, but a missing value stays null, which
      // GetCacheConnectionString needs to detect that no location is set.
      string cachelocation = this.GetProperty("cachelocation");
      cachelocation = this.ResolveWebPath(cachelocation);
      return cachelocation;
    }

    /// <summary>
    /// Any parse failure, including null, gives false.
    /// </summary>
    private bool ParseBool(string svalue) {
      bool lv = false;
      try {
        lv = BoolParser.s(svalue);
      } catch (Exception) {
      }
      return lv;
    }

    /// <summary>
    /// Any parse failure gives the default, so callers get no exception.
    /// </summary>
    private int ParseInt(string ivalue, int defvalue) {
      int tmp = defvalue;
      try {
        tmp = int.Parse(ivalue);
      } catch (Exception) {
      }
      return tmp;
    }

    /// <summary>
    /// Gets whether metadata is cached in the cache database.
    /// </summary>
    public bool IsMetadataCacheEnabled() {
      // Controls whether table lists, table columns and procedure metadata are read from and
      // written to the cache database. It is off unless cachemetadata parses as true.
      bool v = GetBoolSetting("cachemetadata", false);
      return v;
    }

    public bool ShouldReplaceInvalidDates() {
      return false;
    }

    /// <summary>
    /// Get if Date Times should be converted to GMT in the cache database.
    /// </summary>
    public bool ConvertDateTimeToGmt() {
      bool v = GetBoolSetting("convertdatetimetogmt", false);
      return v;
    }

    public bool ShouldConvertToGmt() {
      bool convertToGmt = this.ConvertDateTimeToGmt();
      return convertToGmt;
    }

    /// <summary>
    /// Get whether multiple syncs are enabled.
    /// </summary>
    public bool AllowMultipleSyncs() {
      // Multiple syncs are allowed unless enablemultiplesyncs is set and does not parse as true.
      string v = this.GetProperty("enablemultiplesyncs");
      bool b = true;
      if (v != null && v.Length > 0) {
        b = ParseBool(v);
      }
      return b;
    }

    public string GetUppercaseIdentifierSetting() {
      string v = properties.t("storesuppercaseidentifiers");
      return v;
    }

    public string GetLowercaseIdentifierSetting() {
      string v = properties.t("storeslowercaseidentifiers");
      return v;
    }

    public string GetEnforcePrimaryKeysSetting() {
      string v = properties.t("enforceprimarykeys");
      return v;
    }

    public string GetCacheTransactionSize() {
      string v = properties.t("cachetransactionsize");
      return v;
    }

    public string GetCacheCommandTimeout() {
      string v = properties.t("cachecommandtimeout");
      return v;
    }

    public int GetDefaultColumnSize() {
      // Without defaultcolumnsize the default is 2000. NormalizeColumnSize uses it for string
      // columns with no size.
      string strValue = properties.t("defaultcolumnsize");
      if (strValue == null || strValue.Length <= 0) {
        strValue = "2000";
      }
      int defaultcolumnsize = TypeMapper.X(strValue);
      return defaultcolumnsize;
    }

    public bool IsOffline() {
      // A missing or invalid offline value counts as online. LoadTableColumns skips the live
      // column query when offline.
      bool offline = ParseBool(this.GetProperty("offline"));
      return offline;
    }

    internal ColumnList<ColumnInfo> GetCachedTable(string tableName) {
      // Goes through the normalized column schema path, so the result comes from the shared
      // metadata cache when possible and hidden columns are left out.
      ColumnList<ColumnInfo> columns = this.GetColumnsByName(tableName);
      return columns;
    }

    /// <summary>
    /// Retrieves the value for the Catalog property.
    /// </summary>
    public string GetCatalogName() {
      // The provider's CatalogProperty, when set, names the property that holds the catalog.
      // Otherwise "catalog" is read. A missing value becomes "", and it is upper-cased when
      // UpperCaseIdentifiers is on.
      string s;
      string catalogProperty = OperationRegistry.DefaultConnection.a("CatalogProperty");
      if (StringHelper.Df(catalogProperty)) {
        s = this.GetProperty("catalog");
      } else {
        s = this.GetProperty(catalogProperty);
      }
      if (StringHelper.Df(s)) {
        s = "";
      }
      if (IsUpperCaseIdentifiers()) {
        s = s.ToUpper();
      }
      return s;
    }

    /// <summary>
    /// Retrieves the value for the Schema property.
    /// </summary>
    public string GetSchemaName() {
      // A profile or schema from GetProfileSchema takes priority. Otherwise the provider's
      // SchemaProperty, or "schema", is read. The result is "" when nothing is set and upper-cased
      // like the catalog.
      string s = this.GetProfileSchema();
      if (s == null || s.Length <= 0) {
        string schemaProperty = OperationRegistry.DefaultConnection.a("SchemaProperty");
        if (StringHelper.Df(schemaProperty)) {
          s = this.GetProperty("schema");
        } else {
          s = this.GetProperty(schemaProperty);
        }
      }
      if (StringHelper.Df(s)) {
        s = "";
      }
      if (IsUpperCaseIdentifiers()) {
        s = s.ToUpper();
      }
      return s;
    }

    /// <summary>
    /// Retrieves the schema or profile, when multiple schemas are allowed.
    /// </summary>
    private string GetProfileSchema() {
      // Returns "" unless the provider allows multiple schemas, so GetSchemaName then falls
      // through to the usual schema property. When allowed, schema is preferred and profile is the
      // fallback.
      if (!OperationRegistry.DefaultConnection.j("AllowMultipleSchemas")) {
        return "";
      }
      string s = this.GetProperty("schema");
      if (s == null || s.Length <= 0) {
        s = this.GetProperty("profile");
      }
      return s;
    }

    public FacebookTables GetPlatformInfo() {
      // Built once for the schema name, or for the default schema name when that is empty, and
      // kept until ReleaseResources clears it.
      if (tables == null) {
        string schema = GetSchemaName();
        if (StringHelper.Df(schema)) {
          schema = "Facebook";
        }
        tables = FacebookTables.s(schema);
      }
      return tables;
    }

    /// <summary>
    /// Retrieves the logging verbosity.
    /// </summary>
    public int GetVerbosity() {
      // The default is 1 when verbosity is missing, and a DateException from the StringHelper.i
      // conversion also gives 1. LogMessage compares against this level before calling the debug
      // listener.
      int v = 1;
      try {
        string verbstr = this.GetProperty("verbosity");
        if (verbstr != null && !verbstr.Equals("")) {
          v = StringHelper.i(this.GetProperty("verbosity"), 1);
        }
      } catch (DateException) {
        v = 1;
      }
      return v;
    }

    public string GetMaxLogFileSize() {
      string s = this.GetProperty("maxlogfilesize");
      return s;
    }

    public ProviderConnection() : this((string)null) {
    }

    /// <summary>
    /// Sets every field to its default. The instance gets a fresh numeric _userconnection id from
    /// the static counter, so every connection has its own log prefix. edition is assigned last.
    /// </summary>
    public ProviderConnection(string edition) {
      CacheConnection = null;
      MetadataConnection = null;
      DesignTimeCache = null;
      TempConnection = null;
      ResultStreamer = null;
      replicationLog = null;
      xv = null;
      queryCache = null;
      cacheFileName = "cache.db";
      pendingPage = null;
      capabilityChecker = null;
      isOpen = false;
      pendingStatements = 0;
      flatProcedureResults = false;
      usingDefaultCacheLocation = false;
      lastSourceRow = null;
      connectionKey = "";
      currentRequest = null;
      properties = new ConnectionDictionary<string, string>();
      lastResults = null;
      globalCache = new ti();
      lastResultsKey = null;
      RowLimit = -1;
      HasMoreRows = false;
      rowsReturned = 0L;
      DefaultIsolation = 2;
      replicationLogName = "";
      lastError = null;
      ignoredTypes = null;
      maxPrecision = -1;
      defaultCatalog = null;
      userConnectionId = null;
      this.edition = null;
      computedColumns = new ConnectionDictionary<string, ColumnSource>();
      staticValues = new ConnectionDictionary<string, ColumnValue>();
      sessionContext = null;
      emptyValueMode = EmptyValueMode.DefaultEmpty;
      nullValueMode = EmptyValueMode.DefaultNull;
      instanceId = TokenFactory.CreateToken();
      oauthManager = null;
      logFileKey = null;
      hasQueryMetadata = false;
      queryCacheSize = -1;
      schemaCacheDuration = 3600;
      isEmbedded = false;
      debugListener = null;
      logSink = null;
      // Setting this through SetProperty means the id is stored like any other property, but
      // BuildConnectionString drops it from cache keys because of its leading underscore.
      this.SetProperty("_userconnection", NextConnectionId());
      this.edition = edition;
    }

    private string NextConnectionId() {
      // The counter is read and increased under syncRoot so concurrent constructors never share an
      // id. The first connection gets "1".
      lock (syncRoot) {
        long id = nextConnectionId;
        nextConnectionId = id + 1L;
        return id.ToString();
      }
    }

    private object GetTableLock(string tableName) {
      // Returns one lock object per upper-cased table name, created on first use and kept in the
      // static map, so "Users" and "USERS" share a lock across all instances.
      lock (syncRoot) {
        string key = tableName.ToUpper();
        object tableLock;
        if (tableLocks.ContainsKey(key)) {
          tableLock = tableLocks.t(key);
        } else {
          tableLock = new object();
          tableLocks.o(key, tableLock);
        }
        return tableLock;
      }
    }

    public ColumnList<ColumnInfo> GetTableColumns(string tableName) {
      // Uses the PseudoColumns connection property to decide which wildcard inputs become columns.
      ColumnList<ColumnInfo> columns = GetTableDescriptions(tableName, this.GetPseudoColumns());
      return columns;
    }

    public ColumnList<ColumnInfo> GetTableDescriptions(string tableName, string pseudoColumns) {
      // Runs the table's .rsd script in info mode and turns its info rows into column metadata.
      ColumnList<ColumnInfo> info = GetSchemaQueryResult(tableName, true);
      ColumnList<ColumnInfo> columns = BuildTableList(tableName, info, pseudoColumns);
      return columns;
    }

    /// <summary>
    /// Builds the column metadata of a table from the info items of its script.
    /// </summary>
    public ColumnList<ColumnInfo> BuildTableList(string tableName, ColumnList<ColumnInfo> info, string pseudoColumns) {
      // Keeps OUTPUT and DATA items, plus INPUT items that ColumnMapper.N accepts for the
      // pseudo-column inputs. Names with '*' are skipped unless pseudoColumns is exactly "*=*".
      // Type, size and scale are normalized in that order, so the scale is clamped against the
      // capped size. Hidden and non-normalized columns are dropped before an ordinal is assigned,
      // which keeps ordinals contiguous.
      ColumnList<JU> inputs = ColumnMapper.r(pseudoColumns, tableName);
      ColumnList<ColumnInfo> columns = new ColumnList<ColumnInfo>();
      ColumnList<ColumnInfo> keys = new ColumnList<ColumnInfo>();
      int ordinal = 0;
      bool normalizeSchema = this.IsNormalizeSchema();

      for (int index = 0; index < info.i(); index++) {
        string isList = "false";
        ColumnInfo item = info.i(index);
        string type = item.FP("info:type").ToUpper();
        if (!(type.Equals("OUTPUT") || type.Equals("DATA"))) {
          if (!(type.Equals("INPUT") && ColumnMapper.N(inputs, item))) {
            continue;
          }
        }
        string name = item.FP("info:name");
        if (name.Contains("*") && !"*=*".Equals(pseudoColumns)) {
          continue;
        }
        // A trailing '#' marks a list column: "tags#" becomes column "tags" with islist "true".
        if (name.EndsWith("#")) {
          name = StringOps.Substring(name, 0, name.Length - 1);
          isList = "true";
        }
        string datatype = item.FP("info:datatype");
        if (datatype == null || datatype.Equals("")) {
          datatype = "string";
        }
        datatype = MapIgnoredType(datatype);
        bool isKey = StringHelper.Dh(item.FP("info:iskey"), false);
        bool isReadOnly = StringHelper.Dh(item.FP("info:isreadonly"), false);
        string isNullable = item.FP("info:isnullable");
        string description = item.FP("info:description");
        if (description == null || description.Length <= 0) {
          description = name;
        }
        string columnProperties = item.FP("info:properties");
        string columnSize = item.FP("info:columnsize");
        columnSize = NormalizeColumnSize(columnSize, datatype);
        string scale = item.FP("info:scale");
        // NormalizeScale runs after NormalizeColumnSize: decimal size "38", scale "20" and Max
        // Precision 18 give size "18" and scale "17".
        scale = NormalizeScale(columnSize, scale, datatype);
        string ownedByDB = item.FP("IsOwnedByDB");
        bool isHidden = StringHelper.Dh(item.FP("IsHidden"), false);
        // With schema normalization on, an info:normalized value that is present and not true
        // hides the column.
        if (!isHidden && normalizeSchema) {
          string normalized = item.FP("info:normalized");
          if (!(StringHelper.Df(normalized) || StringHelper.Dh(normalized, true))) {
            isHidden = true;
          }
        }
        if (isHidden) {
          continue;
        }

        if (IsUpperCaseIdentifiers()) {
          tableName = tableName.ToUpper();
          name = name.ToUpper();
        }
        ColumnInfo column = ColumnMapper.S(this.GetCatalogName(), GetSchemaName(), tableName, name, columnSize, ordinal++, datatype, isKey, isReadOnly, isNullable, description, columnProperties, scale, false, ownedByDB, isHidden);
        column.Fc("islist", isList);
        column.Fc("info:type", type);
        if (isKey) {
          keys.Add(column);
        }
        string other = item.FP("info:other");
        if (other != null) {
          column.Fc("other", other);
        }
        string alias = item.FP("info:alias");
        if (alias != null) {
          column.Fc("alias", alias);
        }
        string required = item.FP("info:required");
        if (required != null) {
          column.Fc("required", required);
        }
        string references = item.FP("info:references");
        if (references != null) {
          column.Fc("references", references);
        }
        // Every "other:*" attribute of the item is copied onto the column under its full name.
        string[] otherNames = item.FH("other:*");
        for (int i = 0; i < otherNames.Length; i++) {
          column.Fc(otherNames[i], item.FP(otherNames[i]));
        }
        columns.Add(column);
      }

      // With more than one key column the key is composite, so no single key column is marked
      // unique.
      if (keys.i() > 1) {
        using (Cursor<ColumnInfo> cursor = keys.k()) {
          while (cursor.MoveNext()) {
            cursor.Current.Fc("IsUnique", "false");
          }
        }
      }
      return columns;
    }

    public ColumnList<ColumnInfo> GetAllTables() {
      ColumnList<ColumnInfo> v = GetAllTableSchemas(ObjectKind.All);
      return v;
    }

    public ColumnList<ColumnInfo> GetSchemaQueryResult(string tableName, bool isScript) {
      CaseInsensitiveMap parameters = new CaseInsensitiveMap();
      // "@info" marks the request as an info request for ExecuteRequest. Passing 1 as queryResult
      // sends the POST method value.
      parameters.y("@info", "1");
      string schemaPath = BuildSchemaPath(tableName, isScript);
      ColumnList<ColumnInfo> results = this.ExecuteQuery(schemaPath, parameters, 1, ExecuteOption.Info);
      return results;
    }

    public ColumnList<ColumnInfo> RunSchemaQuery(string schemaPath) {
      CaseInsensitiveMap parameters = new CaseInsensitiveMap();
      parameters.y("@info", "1");
      ColumnList<ColumnInfo> results = this.ExecuteQuery(schemaPath, parameters, 1, ExecuteOption.Info);
      return results;
    }

    /// <summary>
    /// isGeneric must have at least one element; its first element reports whether the generic
    /// sys_data.rsd script was chosen. The generic script is used only when the table's own .rsd is
    /// neither on disk nor embedded, generic scripts are allowed and ColumnMapper.k accepts the
    /// root location.
    /// </summary>
    public string ResolveSchemaFile(string sTableName, bool useGenericScript, bool[] isGeneric) {
      string schemaFile = sTableName + ".rsd";
      string schemaFilePath = StringHelper.L(GetRootLocation(), schemaFile);
      bool exists = StringHelper.i(schemaFilePath) || GetPlatformInfo().D(schemaFile);
      if (!exists && useGenericScript && ColumnMapper.k(GetRootLocation(), GetPlatformInfo())) {
        isGeneric[0] = true;
        return StringHelper.L(GetRootLocation(), "sys_data.rsd");
      }
      isGeneric[0] = false;
      return BuildSchemaPath(sTableName, useGenericScript);
    }

    /// <summary>
    /// When query.D is null and the query text passes StringHelper.Z, the query is rebuilt from its
    /// text. If the select part has d set, it is rebuilt again from mX(). A rebuild that still has
    /// no D throws the stored X() error or a generic SQLParser DateException.
    /// </summary>
    public CacheQuery ValidateQuery(CacheQuery query) {
      if (query.D == null && StringHelper.Z(query.S())) {
        query = CacheQuery.k(query.S());
      }
      bool hasSelect = query.q() != null;
      if (hasSelect && query.q().d != null) {
        query = CacheQuery.k(query.mX());
        if (query.D == null) {
          if (query.X() != null) {
            throw query.X();
          }
          throw new DateException("SQLParser", "The query could not be processed.");
        }
      }
      return query;
    }

    /// <summary>
    /// Clears both maps first, so lookups never see columns from an earlier statement. Columns come
    /// from the select part, or from the afr part of Z() when there is no select. Compound columns
    /// become ColumnSource entries, and the raw column schema of the FROM table is fetched once,
    /// only when the first compound column needs it. Literal columns store their value. The
    /// select's afg part is then given the session context.
    /// </summary>
    public void RegisterQueryColumns(CacheQuery selectStmt) {
      computedColumns.Clear();
      staticValues.Clear();
      ColumnList<global::ColumnInfo> fcols = null;
      string fromTable = "";
      if (selectStmt.q() != null) {
        fcols = selectStmt.q().K;
        fromTable = selectStmt.q().aff;
      } else if (selectStmt.Z() != null && selectStmt.Z().afr != null) {
        fcols = selectStmt.Z().afr.K;
        fromTable = selectStmt.Z().afr.aff;
      }

      if (fcols != null) {
        ColumnList<ColumnInfo> schemaInfo = null;
        using (Cursor<global::ColumnInfo> cursor = fcols.k()) {
          while (cursor.MoveNext()) {
            global::ColumnInfo c = cursor.Current;
            if (c is CompoundNode) {
              if (schemaInfo == null && !StringHelper.Df(fromTable)) {
                schemaInfo = GetColumnSchema(fromTable, CapabilityChecker.DT.Raw);
              }
              computedColumns.o(c.g.ToUpper(), ColumnSource.X((CompoundNode)c, sessionContext, fromTable, schemaInfo));
            } else if (c.v == KeyKind.Literal) {
              staticValues.o(c.g.ToUpper(), c.p);
            }
          }
        }
      }

      if (selectStmt.q() != null && selectStmt.q().afg != null) {
        selectStmt.q().afg.O(sessionContext);
      }
    }

    public ColumnSource FindTableDefinition(string name) {
      // Returns the computed column registered under this name in any case, or null when the
      // current statement has none.
      string key = name.ToUpper();
      ColumnSource source;
      if (computedColumns.ContainsKey(key)) {
        source = computedColumns.t(key);
      } else {
        source = null;
      }
      return source;
    }

    public ColumnValue FindProcedureDefinition(string name) {
      // Returns the literal value registered for this select column in any case, or null when
      // there is none.
      string key = name.ToUpper();
      ColumnValue v;
      if (staticValues.ContainsKey(key)) {
        v = staticValues.t(key);
      } else {
        v = null;
      }
      return v;
    }

    /// <summary>
    /// A name with a dot is taken to carry its own extension and used as given. Otherwise ".rsd" or
    /// ".mirorel" is appended, so "Posts" with isScript gives "&lt;root&gt;/Posts.rsd".
    /// </summary>
    public string BuildSchemaPath(string tableName, bool isScript) {
      string infoFile;
      if (tableName.IndexOf('.') >= 0) {
        infoFile = CombineSchemaPath(GetRootLocation(), tableName);
      } else {
        infoFile = CombineSchemaPath(GetRootLocation(), tableName) + (isScript ? ".rsd" : ".mirorel");
      }
      return infoFile;
    }

    /// <summary>
    /// One trailing '/' is removed, then a trailing "db.rsc". A name starting with '/' is appended
    /// directly, an empty catalog returns the name alone, and otherwise a '/' joins the two:
    /// catalog "C:/schemas/" with "Posts.rsd" gives "C:/schemas/Posts.rsd".
    /// </summary>
    public static string CombineSchemaPath(string catalog, string name) {
      string v;
      if (catalog.EndsWith("/")) {
        catalog = StringOps.Substring(catalog, 0, catalog.Length - 1);
      }
      if (catalog.EndsWith("db.rsc")) {
        catalog = StringOps.Substring(catalog, 0, catalog.Length - "db.rsc".Length);
      }
      if (name.StartsWith("/")) {
        v = catalog + name;
      } else if (!StringHelper.Df(catalog)) {
        v = catalog + "/" + name;
      } else {
        v = name;
      }
      return v;
    }

    internal void InitializePlatform() {
      // Looks for DLLs in the location folder, then in its bin subfolder, and passes the first
      // folder that has any to the session. Errors are ignored and leave null. Each call replaces
      // Session with a new one.
      string binFolder = null;
      try {
        string directory = StringHelper.Dg(GetLocation());
        if (!StringHelper.Df(directory)) {
          string bin = StringHelper.L(directory, "bin");
          if (StringHelper.p(directory, "*.dll").Length != 0) {
            binFolder = directory;
          } else if (StringHelper.Dj(bin) && StringHelper.p(bin, "*.dll").Length != 0) {
            binFolder = bin;
          }
        }
      } catch (Exception) {
      }
      Session = new tPm((string)null, binFolder, CreateEngineFactory());
    }

    /// <summary>
    /// Reads or writes one connection value by name. When request.E() is true the current value is
    /// returned as text; otherwise the value is applied and "" is returned. OAuthRefreshToken can
    /// only be read, and unrecognized names return "".
    /// </summary>
    internal string ResolveConnectionValue(ConfigRequest request) {
      if (request.k("Timeout")) {
        if (request.E()) {
          return StringHelper.Du(this.GetTimeoutSeconds());
        }
        this.SetTimeout(request.R());
      } else if (request.k("FlatProcedureResults")) {
        if (request.E()) {
          return IsFlatProcedureResults() ? "True" : "False";
        }
        SetFlatProcedureResults(request.D());
      } else if (request.k("OAuthRefreshToken")) {
        if (request.E()) {
          return this.GetProperty("OAuthRefreshToken");
        }
      } else if (request.k("OAuthAccessToken")) {
        if (request.E()) {
          return this.GetProperty("OAuthAccessToken");
        }
        this.SetProperty("OAuthAccessToken", request.X());
      }
      return "";
    }

    public void BeginReplicationLog(string tableName, TableSchema schema, bool truncate) {
      // Does nothing unless a replicationlogfolder is configured. Each change set gets a file
      // named by the current local time down to milliseconds, written as ".log.tmp" in append mode
      // until EndReplicationLog decides its fate. Open errors are rethrown as DateException.
      if (!IsReplicationLogEnabled()) {
        return;
      }
      replicationLogName = DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss_fff");
      string folder = this.GetSettingOrDefault("replicationlogfolder", "");
      new PathHelper(folder).i();
      string path = StringHelper.L(folder, replicationLogName + ".log.tmp");
      try {
        replicationLog = new StreamWriter(path, true);
      } catch (Exception ex) {
        throw new DateException("fireBeginChangeSet", StringHelper.Tm(ex));
      }
    }

    public void EndReplicationLog(string tableName, bool commit) {
      // Closes the temporary file, then renames it to ".log" on commit or passes it to
      // StringHelper.Ds on rollback. Failures are logged at level 0 rather than thrown. The writer
      // is cleared in every case, so later writes are skipped until the next BeginReplicationLog.
      if (!IsReplicationLogEnabled()) {
        return;
      }
      if (replicationLog == null) {
        return;
      }
      try {
        try {
          replicationLog.Close();
          string tempPath = StringHelper.L(this.GetSettingOrDefault("replicationlogfolder", ""), replicationLogName + ".log.tmp");
          string finalPath = StringHelper.L(this.GetSettingOrDefault("replicationlogfolder", ""), replicationLogName + ".log");
          if (commit) {
            File.Move(tempPath, finalPath);
          } else {
            StringHelper.Ds(tempPath);
          }
        } catch (Exception ex) {
          LogMessage("FireEndChangeSet: " + StringHelper.Tm(ex), 0);
        }
      } finally {
        replicationLog = null;
      }
    }

    public void ReplicateInsert(string tableName, CacheCommand command) {
      // Inserts and updates produce the same statement: INSERT OR REPLACE handles both.
      WriteReplicationUpsert(tableName, command);
    }

    public void ReplicateUpdate(string tableName, CacheCommand command) {
      WriteReplicationUpsert(tableName, command);
    }

    /// <summary>
    /// Column names come from the ColumnName field of the command's schema table, and each value is
    /// formatted by that row's SystemDataType. With columns Id (integer) and Name (string) holding
    /// 5 and "O'N", the line is INSERT OR REPLACE INTO [T] (Id,Name) VALUES (5,'O' || x'27' ||
    /// 'N');
    /// </summary>
    private void WriteReplicationUpsert(string tableName, CacheCommand command) {
      if (!IsReplicationLogEnabled() || replicationLog == null) {
        return;
      }
      StringAppender columns = new StringAppender();
      StringAppender values = new StringAppender();
      System.Data.DataTable schema = command.F();
      for (int index = 0; index < schema.Rows.Count; index++) {
        if (index > 0) {
          values.Fg(",");
          columns.Fg(",");
        }
        System.Data.DataRow row = schema.Rows[index];
        columns.Fg(row["ColumnName"] as string);
        values.Fg(FormatSqlValue(command.K(index), TypeMapper.l(row["SystemDataType"] as Type)));
      }
      try {
        replicationLog.Write("INSERT OR REPLACE INTO [" + tableName + "] (" + columns.ToString() + ") VALUES (" + values.ToString() + ");" + StringHelper.v);
      } catch (Exception ex) {
        throw new DateException("fireInsertOrUpdate", StringHelper.Tm(ex));
      }
    }

    public void ReplicateDelete(string tableName, CacheCommand command) {
      // Only the first column of the command's schema table is used as the match: DELETE FROM [T]
      // WHERE Id=5; for a first column Id holding 5.
      if (!IsReplicationLogEnabled() || replicationLog == null) {
        return;
      }
      System.Data.DataRow row = command.F().Rows[0];
      string columnName = row["ColumnName"] as string;
      string value = FormatSqlValue(command.K(0), TypeMapper.l(row["SystemDataType"] as Type));
      try {
        replicationLog.Write("DELETE FROM [" + tableName + "] WHERE " + columnName + "=" + value + ";" + StringHelper.v);
      } catch (Exception ex) {
        throw new DateException("fireDelete", StringHelper.Tm(ex));
      }
    }

    public void WriteInfoLine(int level, string message) {
      // Level-3 messages are written into the open replication log as statements of their own,
      // each ended with ';' and a line break.
      if (level == 3 && replicationLog != null && IsReplicationLogEnabled()) {
        try {
          replicationLog.Write(message + ";" + StringHelper.v);
        } catch (Exception ex) {
          throw new DateException("fireInfo", StringHelper.Tm(ex));
        }
      }
    }

    /// <summary>
    /// Formats a value as an SQL literal for the replication log.
    /// </summary>
    private string FormatSqlValue(object value, string datatype) {
      // A null value becomes NULL. Text that meets the first StringHelper.Df test or equals "NULL"
      // in any case is written unchanged. Booleans become 1 or 0, datetimes are parsed (as UTC
      // when the text ends in 'Z') and quoted, strings and values with no type are quoted, and any
      // other type is written as its plain text.
      string text = value == null ? "NULL" : value.ToString();
      if (!(StringHelper.Df(text) || StringOps.EqualsIgnoreCase(text, "NULL"))) {
        if (StringHelper.Df(datatype)) {
          datatype = "string";
        } else {
          datatype = datatype.ToLower();
        }
        if (datatype.Equals("boolean")) {
          if (text.ToLower().Equals("true")) {
            text = "1";
          } else if (text.ToLower().Equals("false")) {
            text = "0";
          }
        } else if (datatype.Equals("datetime")) {
          try {
            bool isUtc = text.EndsWith("Z");
            text = this.QuoteSqlString(FacebookDate.t(text, isUtc, true).SB(""));
          } catch (Exception ex) {
            throw new DateException("normalizeValue", StringHelper.Tm(ex));
          }
        } else if (datatype.Equals("string")) {
          text = this.QuoteSqlString(text);
        }
      }
      return text;
    }

    /// <summary>
    /// Quotes a string, writing control characters, quotes and semicolons as hex literals.
    /// </summary>
    private string QuoteSqlString(string text) {
      // Writes ordinary characters inside single quotes and each tab, line break, carriage return,
      // quote or semicolon as a hex literal, joined with "||". For "O'N": "'O" is opened, the
      // quote closes it ("'O' "), then "|| x'27' " is added, then "|| 'N" reopens and the end adds
      // "'", giving 'O' || x'27' || 'N'. An empty input gives "".
      string concat = "||";
      string result = "";
      bool inQuote = false;
      for (int index = 0; index < text.Length; index++) {
        char c = text[index];
        switch (c) {
          case '\t':
          case '\n':
          case '\r':
          case '\'':
          case ';':
            if (inQuote) {
              result += "' ";
              inQuote = false;
            }
            if (result.Length > 0) {
              result = result + concat + " ";
            }
            result = result + ToHexLiteral(c) + " ";
            break;
          default:
            if (!inQuote) {
              if (result.Length > 0) {
                result = result + concat + " ";
              }
              result += "'";
              inQuote = true;
            }
            result = result + c;
            break;
        }
      }
      if (inQuote) {
        result += "'";
      }
      return result;
    }

    private string ToHexLiteral(char c) {
      // The character is cut to one byte and written as two uppercase hex digits, high nibble
      // first, so '\n' gives x'0A' and ';' gives x'3B'.
      byte b = (byte)c;
      return "x'" + HexDigits[b >> 4 & 15] + HexDigits[b & 15] + "'";
    }

    public void DisposeConnection() {
      // Runs the disconnect script and releases resources, as CloseConnection does.
      CloseConnection();
    }

    protected internal bool IsRsdFile(string fileName) {
      // The extension is compared in lower case, so "Posts.RSD" counts. A name with no dot has
      // extension "" and does not.
      bool v = GetExtensionLower(fileName).Equals(".rsd");
      return v;
    }

    public ColumnList<ColumnInfo> GetViews(string pattern) {
      ColumnList<ColumnInfo> v = GetTableSchemaOnly(ObjectKind.View, pattern, false, false);
      return v;
    }

    public ColumnList<ColumnInfo> GetTables(string pattern) {
      ColumnList<ColumnInfo> v = GetTableSchemaOnly(ObjectKind.Table, pattern, false, false);
      return v;
    }

    /// <summary>
    /// Runs the connect script to test the connection.
    /// </summary>
    public void TestConnection() {
      // Returns immediately when a query processor (xv) was set up in OpenConnection. Otherwise
      // runs sys_connect.rsd, or its registered override type, as a Connect request. Without the
      // script it raises error 600.
      if (xv != null) {
        return;
      }
      string script = "sys_connect.rsd";
      if (StringHelper.i(StringHelper.L(GetRootLocation(), script)) || GetPlatformInfo().D(script)) {
        string path = StringHelper.L(GetRootLocation(), script);
        IOperation operation = null;
        if (OperationRegistry.OperationTypeOverrides != null && OperationRegistry.OperationTypeOverrides.ContainsKey(path)) {
          operation = (IOperation)Converter.D(OperationRegistry.OperationTypeOverrides.t(path));
        }
        if (operation == null) {
          this.ExecuteQuery(path, null, 0, ExecuteOption.Connect);
        } else {
          this.ExecuteCompiledQuery(operation, null, 0, ExecuteOption.Connect);
        }
      } else {
        throw ErrorFactory.s("600", "This provider does not support testing connections.", new object[0]);
      }
    }

    private string GetExtensionLower(string fileName) {
      string extension = this.GetExtension(fileName);
      return extension != null ? extension.ToLower() : extension;
    }

    /// <summary>
    /// Returns the text from the last dot, including the dot, "" when there is no dot, and null for
    /// a null name.
    /// </summary>
    private string GetExtension(string fileName) {
      if (fileName == null) {
        return null;
      }
      int index = fileName.LastIndexOf('.');
      if (index == -1) {
        return "";
      }
      return StringOps.Substring(fileName, index, fileName.Length);
    }

    private bool IsReplicationLogEnabled() {
      bool enabled = false;
      try {
        // Replication logging is on when the replicationlogfolder setting passes the
        // StringHelper.Df check. Any exception counts as off.
        enabled = !StringHelper.Df(this.GetSettingOrDefault("replicationlogfolder", ""));
      } catch (Exception) {
      }
      return enabled;
    }

    /// <summary>
    /// Get a boolean connection property. The key is not case-sensitive.
    /// </summary>
    /// <return>The value or the default value without exceptions.</return>
    public bool GetBoolSetting(string key, bool defaultValue) {
      // The key is lowercased before lookup. A missing, empty or unparseable value gives the
      // default, so this never throws.
      try {
        string property = properties.t(key.ToLower());
        return property == null || property.Length <= 0 ? defaultValue : BoolParser.s(property);
      } catch (Exception) {
        return defaultValue;
      }
    }

    /// <summary>
    /// Get a string connection property. The key isn't case-sensitive.
    /// </summary>
    public string GetSettingOrDefault(string key, string defaultValue) {
      // Only a missing key gives the default. A stored empty string is returned as "".
      string property = properties.t(key.ToLower());
      string value = (property == null) ? defaultValue : property;
      return value;
    }

    /// <summary>
    /// Used for product-specific settings.
    /// </summary>
    public string GetProviderSetting(string key) {
      string value = OperationRegistry.DefaultConnection.a(key);
      return value;
    }

    /// <summary>
    /// The names of the known connection properties.
    /// </summary>
    public ColumnList<string> GetSettingNames() {
      ColumnList<string> v = new ColumnList<string>();
      // Returns the stored keys in their normalized form, not the spelling that was passed in.
      KeyEnumerator config = properties.i();
      while (config.Fu()) {
        string key = (string)config.Fm();
        v.Add(key);
      }
      return v;
    }

    /// <summary>
    /// Execute the script with the given parameters.
    /// </summary>
    public ColumnList<ColumnInfo> ExecuteQuery(string queryString, CaseInsensitiveMap parameterMap, int queryResult, ExecuteOption option) {
      // Refreshes OAuth first, then hands the parameters to the query handler, then runs the
      // request, so the handler sees the same map the script gets.
      RefreshOAuthToken(option);
      if (QueryHandler != null) {
        QueryHandler.SetParameters(parameterMap);
      }
      ColumnList<ColumnInfo> results = ExecuteRequest(queryString, parameterMap, queryResult, option);
      return results;
    }

    /// <summary>
    /// Execute the compiled operation with the given parameters.
    /// </summary>
    public ColumnList<ColumnInfo> ExecuteCompiledQuery(IOperation operation, CaseInsensitiveMap parameterMap, int queryResult, ExecuteOption option) {
      RefreshOAuthToken(option);
      if (QueryHandler != null) {
        QueryHandler.SetParameters(parameterMap);
      }
      ColumnList<ColumnInfo> results = ExecuteRequest(operation, parameterMap, queryResult, option);
      return results;
    }

    /// <summary>
    /// Skips the token refresh for info and disconnect requests, and for metadata requests unless
    /// the provider sets UseOAuthForSchemaQuery. Otherwise, when oauthManager.s() is true,
    /// oauthManager.f() runs and the token fields are logged at verbosity 5 with the secrets
    /// masked.
    /// </summary>
    private void RefreshOAuthToken(ExecuteOption option) {
      bool useOAuthForSchemaQuery = OperationRegistry.DefaultConnection.j("UseOAuthForSchemaQuery");
      bool isMetadata = option == ExecuteOption.Metadata;
      bool isInfo = option == ExecuteOption.Info;
      bool isDisconnect = option == ExecuteOption.Disconnect;
      bool skip = (isInfo || (isMetadata && !useOAuthForSchemaQuery)) ? true : isDisconnect;
      if (!skip && oauthManager != null && oauthManager.s()) {
        oauthManager.f();
        LogMessage("_persist_oauthaccesstoken: [*****], _persist_oauthaccesstokensecret: [*****], _persist_token_timestamp: [" + this.GetProperty("_persist_token_timestamp") +
          "], _persist_oauthexpiresin: [" + this.GetProperty("_persist_oauthexpiresin") +
          "], _persist_oauthrefreshtoken: [*****]", 5);
      }
    }

    /// <summary>
    /// Runs one request through the session. It makes sure a session exists, attaches a fresh
    /// RowCacheWriter, installs the setting sources, adds the method, parameter and pseudo-column
    /// values, runs the script or operation, optionally filters the rows on the client, and
    /// releases the writer. Session.G() is called before and after each request.
    /// </summary>
    internal ColumnList<ColumnInfo> ExecuteRequest(object query, CaseInsensitiveMap parameterMap, int queryResult, ExecuteOption option) {
      if (parameterMap == null) {
        parameterMap = new CaseInsensitiveMap();
      }
      if (Session == null) {
        this.OpenConnection();
      }
      Session.G();
      ((IDataSource)Session.C()).k().aqf.L = true;
      ((IDataSource)Session.C()).k().aqf.h = true;

      bool infoRequest = false;
      schemaStart = TimeProvider.W();
      // A request counts as an info request when "@info" is present, whatever its value, and the
      // writer is told so.
      if (parameterMap.Contains("@info")) {
        infoRequest = true;
      }

      RowCacheWriter writer = new RowCacheWriter(Session.C(), infoRequest);
      Session.b(writer);

      if (properties != null) {
        // For Connect requests every connection property is copied into the parameter map, so
        // sys_connect sees the whole connection string.
        if (option == ExecuteOption.Connect) {
          ColumnInfo source = Session.W();
          source.Fe(Session.q());
          KeyEnumerator config = properties.i();
          while (config.Fu()) {
            string key = (string)config.Fm();
            parameterMap.y(key, properties.t(key));
          }
        }
        // The array is sized in a first pass and filled in a second, so both passes must test the
        // same handlers. ConfigurationSettings always comes first, followed by Query, Secondary
        // and Tertiary in that order.
        int actionCount = 1;
        if (QueryHandler != null) {
          CacheQuery command = QueryHandler.GetCommand();
          if (command.mP() != null) {
            hasQueryMetadata = true;
          }
          actionCount++;
        }
        if (SecondaryHandler != null) {
          actionCount++;
        }
        if (TertiaryHandler != null) {
          actionCount++;
        }
        ISettingSource[] actions = new ISettingSource[actionCount];
        actionCount = 0;
        actions[actionCount++] = new ConfigurationSettings(this);
        if (QueryHandler != null) {
          actions[actionCount++] = QueryHandler;
        }
        if (SecondaryHandler != null) {
          actions[actionCount++] = SecondaryHandler;
        }
        if (TertiaryHandler != null) {
          actions[actionCount++] = TertiaryHandler;
        }
        Session.A(actions);
      }

      // queryResult selects the method value: 0 GET, 1 POST, 2 MERGE, 3 DELETE, 4 GETDELETED. Any
      // other number leaves @x-http-method unset.
      switch (queryResult) {
        case 0:
          parameterMap.y("@x-http-method", "GET");
          break;
        case 1:
          parameterMap.y("@x-http-method", "POST");
          break;
        case 2:
          parameterMap.y("@x-http-method", "MERGE");
          break;
        case 3:
          parameterMap.y("@x-http-method", "DELETE");
          break;
        case 4:
          parameterMap.y("@x-http-method", "GETDELETED");
          break;
      }

      Session.V(parameterMap);

      // Process pseudo columns of the connection string
      KeyEnumerator propertyKeys = properties.i();
      ((RecordWrapper)Session.q()).J(true);
      // Every property named "pseudo:X" becomes column X on the session row, so
      // "pseudo:PageSize=50" sets PageSize to "50".
      while (propertyKeys.Fu()) {
        string propertyKey = (string)propertyKeys.Fm();
        if (propertyKey.ToLower().StartsWith("pseudo:")) {
          string pseudoColumnName = StringOps.Substring(propertyKey, "pseudo:".Length);
          Session.q().Fc(pseudoColumnName, properties.t(propertyKey));
        }
      }

      // For queries, an include value of false sets offset 2 and returns no rows unless the
      // provider has a ResultsIncludeSchema setting. An include value of true removes the afg
      // clause before the script runs.
      if (option == ExecuteOption.Query && QueryHandler != null) {
        CacheQuery command = QueryHandler.GetCommand();
        if (command.q() != null && command.q().afg != null) {
          object include = command.q().afg.j(sessionContext);
          if (include != null) {
            if (include.Equals(false)) {
              QueryHandler.SetOffset(2);
              if (OperationRegistry.DefaultConnection.k("ResultsIncludeSchema", null) == null) {
                return new ColumnList<ColumnInfo>();
              }
            } else if (include.Equals(true)) {
              command.q().afg = null;
            }
          }
        }
        // Column definitions of the command are passed to the script as row values whose names end
        // in '#', one set per column.
        if (command.I() != null) {
          ColumnInfo entry = Session.q();
          ((RecordWrapper)entry).J(true);
          using (Cursor<AZ> cursor = command.I().F.k()) {
            while (cursor.MoveNext()) {
              AZ column = cursor.Current;
              entry.Fc("columnname#", column.o);
              entry.Fc("datatype#", column.aft);
              entry.Fc("rsbdatatype#", column.V());
              entry.Fc("iskey#", "" + column.t);
              entry.Fc("columnsize#", column.X ?? "");
              entry.Fc("isnullable#", "" + column.afu);
              entry.Fc("columndefault#", column.e ?? "");
              entry.Fc("autoincrement#", column.N ?? "");
            }
          }
        }
      }

      // Compiled operations run directly. A path runs as a file when the option is Default or the
      // path passes StringHelper.i. Otherwise it is resolved against the root location and read
      // from disk, or from the embedded scripts. When neither exists the error names the object,
      // prefixed with the profile schema when there is one.
      if (query is IOperation) {
        Session.C((IOperation)query);
      } else {
        string table = (string)query;
        if (option == ExecuteOption.Default || StringHelper.i(table)) {
          this.RunScriptFile(table);
        } else {
          string rootPath = this.ResolveFilePath(GetRootLocation(), false);
          string relativePath = StringHelper.D(Session.C(), table);
          string objectName = StringHelper.f(Session.C(), table);
          string filePath = StringHelper.L(rootPath, relativePath);
          if (StringHelper.i(filePath)) {
            this.RunScriptFile(filePath);
          } else {
            string embeddedScript = GetPlatformInfo().h(relativePath);
            if (StringHelper.Df(embeddedScript)) {
              string name = objectName;
              string schema = this.GetProfileSchema();
              if (schema != null && schema.Length > 0) {
                name = schema + "." + name;
              }
              throw ErrorFactory.s("ConnectionException", "Invalid object name '{0}'.", new object[] { name });
            }
            this.RunIncludedScript(embeddedScript, relativePath, rootPath);
          }
        }
      }

      lastSourceRow = writer.GetSource();
      ColumnList<ColumnInfo> results = writer.GetRecords();

      // The client-side filter runs only for GET requests with rows, when the last row carries
      // filter@client, the handler has a Table value and the query is a path. Any failure keeps
      // the unfiltered rows.
      if (queryResult == 0 && results.i() > 0
          && !StringHelper.Df(results.i(results.i() - 1).FP("filter@client"))
          && !StringHelper.Df(QueryHandler.GetQueryValue("Table")) && (query is string)) {
        try {
          results = ApplyClientFilter(results, parameterMap, (string)query);
        } catch (Exception) {
        }
      }

      // The writer is released and the session reset before HasMoreRows is computed, so no state
      // from this request stays attached.
      writer.Release();
      Session.G();

      HasMoreRows = false;
      // HasMoreRows is set only for Query requests: with RowLimit 100, 101 rows set it, and 100
      // rows do not.
      if (RowLimit != -1 && results.i() > RowLimit && option == ExecuteOption.Query) {
        HasMoreRows = true;
      }
      return results;
    }

    /// <summary>
    /// Applies the filter@client condition in a temporary database opened on a separate connection.
    /// When the page filters down to nothing and a rows@next token exists, the next page is fetched
    /// through FetchPage instead, which may filter again. The helper connection is released in
    /// every case.
    /// </summary>
    private ColumnList<ColumnInfo> ApplyClientFilter(ColumnList<ColumnInfo> results, CaseInsensitiveMap argMap, string tablename) {
      ProviderConnection filterConnection = new ProviderConnection();
      try {
        filterConnection.OpenConnection();
        if (argMap == null) {
          argMap = new CaseInsensitiveMap();
        }
        tPm session = new tPm((string)null, (string)null, CreateEngineFactory());
        ConfigurationSettings[] handlers = new ConfigurationSettings[1];
        handlers[0] = new ConfigurationSettings(filterConnection);
        session.A(handlers);
        TempDatabase database = new TempDatabase(session.C());
        Jx page = new Jx();
        page.t = results.i(results.i() - 1).FP("rows@next");
        if (page.t == null) {
          page.t = "";
        }
        argMap.y("rows@next", page.t);
        page.d = argMap;
        page.y = tablename;
        page.aea = QueryHandler;
        ColumnList<ColumnInfo> filtered = FilterInTempDatabase(results, database, QueryHandler.GetQueryValue("Table"));
        if ((filtered == null || filtered.i() == 0) && !StringHelper.Df(page.t)) {
          filtered = this.FetchPage(page);
        }
        return filtered;
      } finally {
        filterConnection.ReleaseResources();
      }
    }

    private ColumnList<ColumnInfo> FilterInTempDatabase(ColumnList<ColumnInfo> results, TempDatabase database, string tableName) {
      // Loads the rows into the temp database with the table's normalized columns and the
      // filter@client condition of the last row, then passes the table name to database.D before
      // returning the filtered rows.
      results = database.u(results, this.GetColumnsByName(tableName), tableName, results.i(results.i() - 1).FP("filter@client"), CacheConnection.GetConnection());
      database.D(tableName);
      return results;
    }

    /// <summary>
    /// Runs an embedded script as if it were the file at relativePath under rootPath. The execution
    /// context gets the connection's location as its base before the script is loaded and run.
    /// </summary>
    private void RunIncludedScript(string script, string relativePath, string rootPath) {
      ActionContext context = Session.C();
      ExecutionContext execution = ((IDataSource)context).k();
      IncludedScript included = new IncludedScript((string)null);
      execution.hT().ake = true;
      execution.hT().akf = GetLocation();
      included.o(rootPath, relativePath, script, null, null);
      included.h(execution);
    }

    private void RunScriptFile(string path) {
      // Runs a script file through the session's data source.
      ActionContext context = Session.C();
      ((IDataSource)context).y(path);
    }

    public void ClearPagingState() {
      pendingPage = null;
    }

    /// <summary>
    /// With forCacheKey, the result leaves out internal and non-key properties, so it can serve as
    /// the metadata cache key.
    /// </summary>
    internal string GetConnectionString(bool forCacheKey) {
      string v = BuildConnectionString(forCacheKey, false);
      return v;
    }

    /// <summary>
    /// Builds a sorted connection string from the connection properties.
    /// </summary>
    internal string BuildConnectionString(bool forCacheKey, bool masked) {
      // Keys are sorted, so the same properties give the same string regardless of the order they
      // were set; the cache key depends on this. Empty values and the connectionobject key are
      // skipped. A value is wrapped in double quotes with inner quotes doubled: user a"b gives
      // user="a""b".
      StringAppender builder = new StringAppender();
      ElementList keys = new ElementList();
      KeyEnumerator enumerator = properties.i();
      while (enumerator.Fu()) {
        string key = (string)enumerator.Fm();
        keys.Add(key);
      }
      keys.Sort();
      for (int index = 0; index < keys.y(); index++) {
        string key = (string)keys.V(index);
        string value = properties.t(key);
        if (value.Equals("") || key.Equals(ConnectionObjectKey)) {
          continue;
        }
        // Underscore keys such as _userconnection and the _persist_ token fields are per-instance,
        // so they are never part of the cache key.
        if (forCacheKey && key.StartsWith("_")) {
          continue;
        }
        if (forCacheKey && !this.IsCacheKeyProperty(key)) {
          continue;
        }
        // Masked output passes each value through StringHelper.DZ, and cacheconnection also
        // through StringHelper.Dw, before the string is written to the log.
        if (masked) {
          value = StringHelper.DZ(key, value);
          if (key.ToLower().Equals("cacheconnection")) {
            value = StringHelper.Dw(value, false);
          }
        }
        value = "\"" + value.Replace("\"", "\"\"") + "\"";
        if (builder.D() > 0) {
          builder.Fg(";");
        }
        builder.Fg(StringHelper.Dr("{0}={1}", new string[] { key, value }));
      }
      return builder.ToString();
    }

    public void SetNextPage(ColumnInfo lastRow, CaseInsensitiveMap parameters, string query, QuerySettings handler) {
      // A new page is recorded only for a non-empty rows@next that differs from the pending token.
      // Receiving the same token twice clears paging, which stops an endless page loop. The
      // parameter map is changed in place and shared with the page.
      string next = lastRow.FP("rows@next");
      if (!(next == null || next.Equals("") || pendingPage != null && next.Equals(pendingPage.t))) {
        parameters.y("rows@next", next);
        Jx page = new Jx();
        page.t = next;
        page.d = parameters;
        page.aea = handler;
        page.y = query;
        pendingPage = page;
      } else {
        pendingPage = null;
      }
    }

    public ColumnList<ColumnInfo> GetTableSchema(ObjectKind kind, string pattern) {
      // Lists without standard rows and without hidden entries, reading both schema files and
      // system scripts.
      ColumnList<ColumnInfo> v = GetTableSchemaOnly(kind, pattern, false, false);
      return v;
    }

    public ColumnList<ColumnInfo> GetTableSchemaOnly(ObjectKind kind, string pattern, bool standardRows, bool showHidden) {
      ColumnList<ColumnInfo> v = this.GetTableInfo(kind, pattern, standardRows, true, showHidden);
      return v;
    }

    public ColumnList<ColumnInfo> GetTableInfo(ObjectKind kind, string pattern, bool standardRows, bool logResult, bool showHidden) {
      // Source mask 3 combines schema files (1) and system scripts (2).
      ColumnList<ColumnInfo> v = this.LoadTableSchema(kind, pattern, standardRows, logResult, showHidden, 3);
      return v;
    }

    /// <summary>
    /// Lists tables or views from the schema files (sources bit 1) and the system scripts (sources bit 2).
    /// </summary>
    public ColumnList<ColumnInfo> LoadTableSchema(ObjectKind kind, string pattern, bool standardRows, bool logResult, bool showHidden, int sources) {
      // Runs under the global syncRoot, so only one listing runs at a time in the process. A
      // cached entry for the pattern skips all other sources. Schema files are read next, and a
      // pattern found there skips the system script. Script rows are added only when their
      // upper-cased name is new. Output follows the sorted names, and with a pattern the first
      // match ends the loop.
      lock (syncRoot) {
        StringAppender log = new StringAppender();
        log.Fg(MessageFormat.N("Executed table schema query: Table Pattern: [{0}], ", new object[] { pattern }));
        long timeStart = TimeProvider.W();
        bool hasPattern = !StringHelper.Df(pattern);
        ColumnList<ColumnInfo> v = new ColumnList<ColumnInfo>();
        try {
          CaseInsensitiveMap parameters = new CaseInsensitiveMap();
          ColumnList<ColumnInfo> tablenames = new ColumnList<ColumnInfo>();
          List<string> allnames = new List<string>();
          ColumnInfo cached = GetCachedTableEntry(connectionKey, pattern, kind, schemaCacheDuration);
          if (cached != null) {
            // A hidden cached entry counts as a miss unless hidden entries are wanted, so the
            // sources below are queried again.
            bool hidden = BoolParser.s(cached.FP("IsHidden"));
            if (!hidden || showHidden) {
              tablenames.Add(cached);
              allnames.Add(pattern.ToUpper());
            }
          }

          if (tablenames.i() <= 0) {
            string metadataSource = "";
            string cacheTableName = "";
            switch (kind) {
              case ObjectKind.View:
                metadataSource = "sys_views.rsd";
                cacheTableName = "sys_views";
                break;
              case ObjectKind.Table:
              default:
                metadataSource = "sys_tables.rsd";
                cacheTableName = "sys_tables";
                break;
            }

            bool found = false;
            if ((sources & 1) > 0) {
              ColumnList<ColumnInfo> listed = this.GetTableList(kind, pattern);
              using (Cursor<ColumnInfo> cursor = listed.k()) {
                while (cursor.MoveNext()) {
                  ColumnInfo schema = cursor.Current;
                  string datatable = schema.FP("TableName");
                  // Each listed row is cached even when it is hidden, so later pattern lookups can
                  // find it. Only visible rows, or all rows with showHidden, are returned.
                  bool hidden = BoolParser.s(schema.FP("IsHidden"));
                  CacheTableEntry(connectionKey, datatable, schema, kind, schemaCacheDuration);
                  if (!hidden || showHidden) {
                    if (datatable != null && datatable.Length > 0) {
                      tablenames.Add(schema);
                      allnames.Add(datatable.ToUpper());
                    }
                  }
                }
              }
              // found is set only for a pattern lookup, so a full listing always merges in the
              // system script.
              if (hasPattern) {
                found = allnames.Count > 0;
              }
            }

            if ((sources & 2) > 0) {
              if (!found && (StringHelper.i(StringHelper.L(GetRootLocation(), metadataSource)) || GetPlatformInfo().D(metadataSource))) {
                string info = StringHelper.L(GetRootLocation(), metadataSource);
                if (hasPattern) {
                  parameters.y("TableName", pattern);
                }

                ColumnList<ColumnInfo> metadata = null;
                ConnectionWrapper cacheSession = null;
                try {
                  // A failed read from the cache database is treated as a miss. The script then
                  // runs as a metadata request and its rows are written back. Write failures are
                  // ignored so caching never breaks a listing.
                  if (IsMetadataCacheEnabled()) {
                    cacheSession = OpenCacheWrapper(GetCacheProvider(), this.GetCacheConnectionString());
                    try {
                      metadata = this.ReadTableCache(cacheSession, cacheTableName, pattern);
                    } catch (Exception) { // Cache exception is not fatal
                      metadata = null;
                    }
                  }

                  if (metadata == null || metadata.i() < 1) {
                    IOperation operation = null;
                    if (OperationRegistry.OperationTypeOverrides != null && OperationRegistry.OperationTypeOverrides.ContainsKey(info)) {
                      operation = (IOperation)Converter.D(OperationRegistry.OperationTypeOverrides.t(info));
                    }
                    if (operation == null) {
                      metadata = this.ExecuteQuery(info, parameters, 0, ExecuteOption.Metadata);
                    } else {
                      metadata = this.ExecuteCompiledQuery(operation, parameters, 0, ExecuteOption.Metadata);
                    }
                    if (IsMetadataCacheEnabled()) {
                      try {
                        WriteTableCache(cacheSession, cacheTableName, metadata);
                      } catch (Exception) { // Cache exception is not fatal
                      }
                    }
                  }
                } finally {
                  ReleaseWrapper(cacheSession);
                }

                using (Cursor<ColumnInfo> cursor = metadata.k()) {
                  while (cursor.MoveNext()) {
                    ColumnInfo item = cursor.Current;
                    string datatable = item.FP("TableName");
                    if (datatable != null && datatable.Length > 0 && !allnames.Contains(datatable.ToUpper())) {
                      string checkname = item.FP("TableName");
                      bool hidden = BoolParser.s(item.FP("IsHidden"));
                      CacheTableEntry(connectionKey, datatable, item, kind, schemaCacheDuration);
                      if (hidden && !showHidden) {
                        continue;
                      }
                      allnames.Add(checkname);
                      tablenames.Add(item);
                    }
                  }
                }
              }
            }
          }

          // Sorting is on unless the provider turns SortTables off.
          if (OperationRegistry.DefaultConnection.d("SortTables", true)) {
            if (allnames.Count > 1) {
              allnames.Sort();
            }
          }

          string atablename = "TableName";
          // For each sorted name, the first row whose TableName matches it is emitted once.
          // standardRows replaces the row with a standard metadata row built from the catalog,
          // schema and name, with upper-casing applied.
          foreach (string sortedTablename in allnames) {
            using (Cursor<ColumnInfo> cursor = tablenames.k()) {
              while (cursor.MoveNext()) {
                ColumnInfo tableresult = cursor.Current;
                string value = tableresult.FP(atablename);
                if (StringHelper.Dj(value, sortedTablename)) {
                  if (hasPattern && !StringHelper.Dj(value, pattern)) {
                    continue;
                  }
                  if (!standardRows) {
                    v.Add(tableresult);
                  } else {
                    string lschema = GetSchemaName();
                    if (IsUpperCaseIdentifiers()) {
                      if (value != null) {
                        value = value.ToUpper();
                      }
                      if (lschema != null) {
                        lschema = lschema.ToUpper();
                      }
                    }
                    ColumnInfo standardMetadataRow = ColumnMapper.N(this.GetCatalogName(), lschema, value, kind, tableresult.FP("Properties"));
                    v.Add(standardMetadataRow);
                  }
                  break;
                }
              }
            }
            if (hasPattern && v.i() > 0) {
              break;
            }
          }
        } catch (Exception ex) {
          log.Fg(MessageFormat.N("Error: {0}", new object[] { StringHelper.Tm(ex) }));
          if (logResult) {
            LogMessage(log.ToString(), 0);
          }
          throw;
        }

        long timeEnd = TimeProvider.W();
        log.Fg(MessageFormat.N("Success: {0} results ({1} ms)", new object[] { v.i(), timeEnd - timeStart }));
        if (logResult) {
          LogMessage(log.ToString(), 1);
        }
        return v;
      }
    }

    public ColumnList<ColumnInfo> GetAllTableSchemas(ObjectKind kind) {
      // Goes straight to the schema files and embedded scripts, bypassing the metadata caches and
      // the system scripts.
      ColumnList<ColumnInfo> v = this.GetTableList(kind, (string)null);
      return v;
    }

    /// <summary>
    /// Lists the tables described by the schema files and the embedded scripts.
    /// </summary>
    public ColumnList<ColumnInfo> GetTableList(ObjectKind kind, string pattern) {
      // With ObjectKind.All only .mirorel files are listed, and with Table or View only .rsd
      // scripts whose methods give that kind. With a pattern, the first file whose name matches
      // ends the file scan and skips embedded schemas, whether or not its kind matched. Embedded
      // schemas fill in names not found on disk, except SYS_ ones and when ExcludeEmbeddedSchemas
      // is set.
      bool filterByKind = kind != ObjectKind.All;
      ColumnList<string> names = new ColumnList<string>();
      ColumnList<ColumnInfo> results = new ColumnList<ColumnInfo>();
      ColumnList<ColumnInfo> files = new ColumnList<ColumnInfo>();
      if (GetLocation() != null && GetLocation() != "") {
        files = ListSchemaFiles();
      }
      bool matched = false;
      bool hasPattern = !StringHelper.Df(pattern);

      for (int index = 0; index < files.i(); index++) {
        ColumnInfo file = files.i(index);
        string name = GetBaseName(file.FP("mirorel:filename"));
        if (hasPattern && !name.ToLower().Equals(pattern.ToLower())) {
          continue;
        }
        if (name != null && IsUpperCaseIdentifiers()) {
          name = name.ToUpper();
        }
        bool isScript = IsRsdFile(file.FP("mirorel:filename"));
        if (filterByKind && isScript) {
          ObjectKind fileKind = this.ParseObjectKind(file.FP("mirorel:methods"));
          ColumnInfo row = RowFactory.W();
          if (kind == fileKind) {
            names.Add(name.ToUpper());
            row.Fc("TableName", name);
            row.Fc("Properties", file.FP("mirorel:properties"));
            results.Add(row);
          }
        } else if (!filterByKind && !isScript) {
          ColumnInfo row = RowFactory.W();
          names.Add(name.ToUpper());
          row.Fc("TableName", name);
          row.Fc("Properties", file.FP("mirorel:properties"));
          results.Add(row);
        }
        if (hasPattern) {
          matched = true;
          break;
        }
      }

      if (!(matched || GetBoolSetting("ExcludeEmbeddedSchemas", false))) {
        ColumnList<ColumnInfo> embedded = GetEmbeddedSchemas(pattern);
        for (int index = 0; index < embedded.i(); index++) {
          string embeddedName = embedded.i(index).FP("embeddedname");
          string name = GetBaseName(embeddedName);
          if (name != null && IsUpperCaseIdentifiers()) {
            name = name.ToUpper();
          }
          // Embedded names are compared in upper case against the names already taken from disk,
          // so a file on disk wins over an embedded script with the same name.
          if (names.Contains(GetBaseName(embeddedName.ToUpper()))) {
            continue;
          }
          if (embeddedName.ToUpper().StartsWith("SYS_")) {
            continue;
          }
          // The suffix check is case-sensitive and relies on GetEmbeddedSchemas appending ".RSD"
          // or ".MIROREL" in upper case.
          if (filterByKind && embeddedName.EndsWith(".RSD")) {
            ColumnInfo row = RowFactory.W();
            ObjectKind scriptKind = this.ParseObjectKind(embedded.i(index).FP("info:methods"));
            if (kind == scriptKind) {
              names.Add(GetBaseName(embeddedName).ToUpper());
              row.Fc("TableName", name);
              row.Fc("Properties", embedded.i(index).FP("info:properties"));
              results.Add(row);
            }
          } else if (!filterByKind && !embeddedName.EndsWith(".RSD")) {
            ColumnInfo row = RowFactory.W();
            names.Add(GetBaseName(embeddedName).ToUpper());
            row.Fc("TableName", name);
            row.Fc("Properties", embedded.i(index).FP("info:properties"));
            results.Add(row);
          }
        }
      }
      return results;
    }

    /// <summary>
    /// Runs every embedded script in info mode and labels its first info row with embeddedname:
    /// info:name without spaces plus ".RSD" or ".MIROREL" by the script's suffix, so "Page Posts"
    /// from a .RSD script becomes "PagePosts.RSD". A script returning no rows raises
    /// ConnectionException. With a pattern, only the matching script runs.
    /// </summary>
    private ColumnList<ColumnInfo> GetEmbeddedSchemas(string pattern) {
      CaseInsensitiveMap parameters = new CaseInsensitiveMap();
      FacebookTables platform = GetPlatformInfo();
      ColumnList<ColumnInfo> results = new ColumnList<ColumnInfo>();
      string[] scripts = platform.t();
      parameters.y("@info", "1");
      bool hasPattern = !StringHelper.Df(pattern);
      foreach (string script in scripts) {
        string name = GetBaseName(script);
        if (hasPattern && !name.ToLower().Equals(pattern.ToLower())) {
          continue;
        }
        ColumnList<ColumnInfo> rows = this.ExecuteQuery(script, parameters, 1, ExecuteOption.Info);
        if (rows.i() <= 0) {
          throw ErrorFactory.s("ConnectionException", "Unable to get the info item.", new object[0]);
        }
        ColumnInfo info = rows.i(0);
        string infoName = info.FP("info:name");
        infoName = infoName.Replace(" ", "");
        if (script.EndsWith(".RSD")) {
          infoName += ".RSD";
        } else {
          infoName += ".MIROREL";
        }
        info.Fc("embeddedname", infoName);
        results.Add(info);
        if (hasPattern) {
          break;
        }
      }
      return results;
    }

    private string GetBaseName(string path) {
      // File name without folder and extension, so "C:/s/Posts.rsd" gives "Posts".
      string fileName = Path.GetFileNameWithoutExtension(path);
      return fileName;
    }

    /// <summary>
    /// Determines from the script methods whether it is a read-only view or a table.
    /// </summary>
    private ObjectKind ParseObjectKind(string methods) {
      // No methods means a read-only View. A single method must be GET, which gives View. A list
      // is split by StringHelper.p and gives Table when it has GET plus at least one other method,
      // so "GET,POST,DELETE" gives Table. A list without GET, or a single other method such as
      // "POST", raises ConnectionException.
      ElementList methodList = new ElementList();
      if (!(methods != null && methods != "")) {
        return ObjectKind.View;
      }
      if (!methods.Contains(",")) {
        if (StringOps.EqualsIgnoreCase(methods, "GET")) {
          return ObjectKind.View;
        }
        throw ErrorFactory.s("ConnectionException", "Invalid method {0} found in the script.", new object[] { methods });
      }
      string[] singleTypes = StringHelper.p(methods, true, ", ");
      for (int i = 0; i < singleTypes.Length; i++) {
        methodList.Add(singleTypes[i].ToUpper());
      }
      if (methodList.Contains("GET")) {
        if (methodList.y() > 1) {
          return ObjectKind.Table;
        }
        return ObjectKind.View;
      }
      throw ErrorFactory.s("ConnectionException", "Invalid method {0} found in the script.", new object[] { methods });
    }

    /// <summary>
    /// Scans the schema folder (the root location when a profile schema is set, otherwise the
    /// location) for .mirorel and .rsd files whose lowercased names do not start with "sys_". Each
    /// file is loaded to read its methods and properties for GetTableList.
    /// </summary>
    private ColumnList<ColumnInfo> ListSchemaFiles() {
      string profileSchema = this.GetProfileSchema();
      string connectiondir;
      if (!StringHelper.Df(profileSchema)) {
        connectiondir = StringHelper.Dg(GetRootLocation());
      } else {
        connectiondir = StringHelper.Dg(GetLocation());
      }

      ColumnList<ColumnInfo> results = new ColumnList<ColumnInfo>();
      if (connectiondir != null && !connectiondir.Equals("")) {
        DirectoryInfo source = new DirectoryInfo(connectiondir);
        FileInfo[] files = source.GetFiles("*.*");
        for (int i = 0; i < files.Length; i++) {
          FileInfo fileInfo = files[i];
          string lower = fileInfo.Name.ToLower();
          if ((lower.EndsWith(".mirorel") || lower.EndsWith(".rsd")) && !lower.StartsWith("sys_")) {
            ColumnInfo element = RowFactory.W();
            element.Fc("mirorel:fullpath", fileInfo.FullName);
            element.Fc("mirorel:filename", fileInfo.Name);
            results.Add(element);
          }
        }
        using (Cursor<ColumnInfo> cursor = results.k()) {
          while (cursor.MoveNext()) {
            ColumnInfo element = cursor.Current;
            string fullPath = element.FP("mirorel:fullpath");
            IncludedScript rsd = new IncludedScript(fullPath);
            rsd.N();
            EntityMetadata info = rsd.aor.D();
            if (info != null) {
              element.Fc("mirorel:methods", info.apx);
              element.Fc("mirorel:properties", info.apy);
            }
          }
        }
      }
      return results;
    }

    public ColumnList<ColumnInfo> GetColumnsByName(string tableName) {
      // Hidden columns are left out, and table columns go through BuildColumnInfo.
      ColumnList<ColumnInfo> results = GetColumnSchema(tableName, CapabilityChecker.DT.Normalized);
      return results;
    }

    /// <summary>
    /// A stored procedure gives its INPUT columns, with every pseudo column allowed through "*=*".
    /// A table gives one string column per name in the provider's PseudoColumns list. Any other
    /// type gives an empty list.
    /// </summary>
    public ColumnList<ColumnInfo> GetProcedureParameters(string name) {
      ResultType type = ColumnMapper.B(GetRootLocation(), GetPlatformInfo(), name);
      ColumnList<ColumnInfo> results = new ColumnList<ColumnInfo>();

      if (type == ResultType.StoredProcedure) {
        ColumnList<ColumnInfo> spResults = GetTableDescriptions(name, "*=*");
        using (Cursor<ColumnInfo> cursor = spResults.k()) {
          while (cursor.MoveNext()) {
            ColumnInfo spColumn = cursor.Current;
            string paramType = spColumn.FP("info:type");
            if ("INPUT".Equals(paramType.ToUpper())) {
              results.Add(spColumn);
            }
          }
        }
      } else if (type == ResultType.Table) {
        if (name != null && IsUpperCaseIdentifiers()) {
          name = name.ToUpper();
        }
        string value = OperationRegistry.DefaultConnection.a("PseudoColumns");
        string[] pseudoColumns = StringHelper.r(value, true, ',');
        for (int i = 0; i < pseudoColumns.Length; i++) {
          string column = pseudoColumns[i];
          if (column != null && IsUpperCaseIdentifiers()) {
            column = column.ToUpper();
          }
          results.Add(ColumnMapper.y(this.GetCatalogName(), GetSchemaName(), name, column, 0, "string", false, false));
        }
      }
      return results;
    }

    public ColumnList<ColumnInfo> GetColumnsByMode(string tableName, int mode) {
      CapabilityChecker.DT schemaMode = CapabilityChecker.DT.Normalized;
      // 0 selects normalized and 1 raw metadata, and any other number falls back to normalized.
      if (mode == 0) {
        schemaMode = CapabilityChecker.DT.Normalized;
      } else if (mode == 1) {
        schemaMode = CapabilityChecker.DT.Raw;
      }
      ColumnList<ColumnInfo> columns = GetColumnSchema(tableName, schemaMode);
      return columns;
    }

    public ColumnList<ColumnInfo> GetColumnSchema(string tableName, CapabilityChecker.DT mode) {
      ColumnList<ColumnInfo> columns = LoadColumnSchema(tableName, mode, false, true);
      return columns;
    }

    /// <summary>
    /// Loads the columns of a table or stored procedure, from the cache when possible.
    /// </summary>
    public ColumnList<ColumnInfo> LoadColumnSchema(string tableName, CapabilityChecker.DT mode, bool includeHidden, bool logResult) {
      // Locks per table rather than globally, so different tables load in parallel while repeated
      // loads of one table wait for each other. Each call resets the cache lifetimes to 7200
      // seconds. On a miss, tables load through sys_tablecolumns and procedures through their own
      // script, and the raw columns are cached before any normalization.
      object tableLock = GetTableLock(tableName);
      int loglevel = 1;
      lock (tableLock) {
        StringAppender log = new StringAppender();
        log.Fg(MessageFormat.N("Executed column schema query: [{0}].", new object[] { tableName }));
        long timeStart = TimeProvider.W();
        ColumnList<ColumnInfo> results = null;
        ColumnList<ColumnInfo> merged = new ColumnList<ColumnInfo>();
        ColumnList<ColumnInfo> columns = new ColumnList<ColumnInfo>();
        try {
          ResultType type = ColumnMapper.B(GetRootLocation(), GetPlatformInfo(), tableName);
          this.SetCacheDuration(7200);
          columns = GetCachedColumns(connectionKey, tableName, schemaCacheDuration);
          if (columns != null) {
            merged = columns;
            // A cache hit is logged at verbosity 4 instead of 1 to keep repeated lookups out of
            // normal logs.
            loglevel = 4;
          } else {
            if (type == ResultType.Table) {
              columns = LoadTableColumns(tableName);
            } else if (type == ResultType.StoredProcedure) {
              columns = GetTableColumns(tableName);
            }
            this.CacheColumns(connectionKey, tableName, columns, schemaCacheDuration);
          }

          // Raw mode returns the script's columns as loaded. Normalized mode rebuilds table
          // columns through BuildColumnInfo without hidden columns unless asked, and returns
          // procedure columns unchanged.
          if (mode == CapabilityChecker.DT.Raw) {
            results = columns;
          } else {
            if (type == ResultType.Table) {
              merged = BuildColumnInfo(tableName, columns, includeHidden);
            } else if (type == ResultType.StoredProcedure) {
              merged = columns;
            }
            results = merged;
          }

          if (QueryHandler != null) {
            // The raw columns are also shared with the query handler under the lowercased table
            // name.
            QueryHandler.results.o(tableName.ToLower(), columns);
          }

          // An empty result raises ConnectionException and the error is logged, so callers never
          // get an empty column list.
          if (results.i() <= 0) {
            throw ErrorFactory.s("ConnectionException", "Unable to retrieve columns for table [{0}].", new object[] { tableName });
          }
        } catch (Exception ex) {
          log.Fg(MessageFormat.N("Error: {0}", new object[] { StringHelper.Tm(ex) }));
          if (logResult) {
            LogMessage(log.ToString(), 0);
          }
          throw;
        }
        long timeEnd = TimeProvider.W();
        log.Fg(MessageFormat.N("Success: {0} results ({1} ms)", new object[] { results.i(), timeEnd - timeStart }));
        if (logResult) {
          LogMessage(log.ToString(), loglevel);
        }
        return results;
      }
    }

    /// <summary>
    /// Emits a row for each key column and each column with a References value. References must
    /// have the form "Table.Column": "Users.Id" gives ReferencedTableName "Users" and
    /// ReferencedColumnName "Id". A reference without a dot raises ConnectionException.
    /// </summary>
    public ColumnList<ColumnInfo> GetForeignKeys(string tableName, CapabilityChecker.DT mode) {
      ColumnList<ColumnInfo> metadataForColumn = GetColumnSchema(tableName, mode);
      ColumnList<ColumnInfo> tmp = new ColumnList<ColumnInfo>();
      for (int i = 0; i < metadataForColumn.i(); i++) {
        ColumnInfo item = metadataForColumn.i(i);
        bool iskey = StringHelper.Dh(item.FP("IsKey"), false);
        string xrefs = item.FP("References");
        bool hasrefs = !StringHelper.Df(xrefs);
        if (hasrefs && xrefs.IndexOf('.') == -1) {
          throw ErrorFactory.s("ConnectionException", "Reference [{0}] does not contain table name and column name.", new object[] { xrefs });
        }

        if (iskey || hasrefs) {
          ColumnInfo element = RowFactory.W();
          element.Fc("BaseCatalogName", item.FP("BaseCatalogName"));
          element.Fc("BaseSchemaName", item.FP("BaseSchemaName"));
          element.Fc("TableName", item.FP("TableName"));
          element.Fc("ColumnName", item.FP("ColumnName"));
          element.Fc("IsKey", item.FP("IsKey"));
          if (hasrefs) {
            element.Fc("IsForeignKey", "True");
            element.Fc("References", xrefs);
            element.Fc("ReferencedTableName", StringHelper.DL(xrefs, '.')[0]);
            element.Fc("ReferencedColumnName", StringHelper.DL(xrefs, '.')[1]);
          }
          tmp.Add(element);
        }
      }
      return tmp;
    }

    /// <summary>
    /// Turns raw metadata rows into standard column rows. The type goes through Ignore Types. The
    /// scale comes from DECIMAL_DIGITS, NumericScale or scale, in that order, and nullability from
    /// IsNullable or IS_NULLABLE. Size and scale are normalized as in BuildTableList. Hidden
    /// columns are skipped unless includeHidden, and only kept columns advance the ordinal.
    /// </summary>
    public ColumnList<ColumnInfo> BuildColumnInfo(string tableName, ColumnList<ColumnInfo> metadata, bool includeHidden) {
      ColumnList<ColumnInfo> results = new ColumnList<ColumnInfo>();
      int j = 0;
      bool schemaencoded = OperationRegistry.DefaultConnection.j("SupportsMultipleSchemas");
      bool normalizeSchema = this.IsNormalizeSchema();

      for (int k = 0; k < metadata.i(); k++) {
        ColumnInfo columndata = metadata.i(k);
        string type1 = columndata.FP("SystemDataType");
        type1 = MapIgnoredType(type1);

        string scale = columndata.FP("DECIMAL_DIGITS");
        if (scale == null) {
          scale = columndata.FP("NumericScale");
        }
        if (scale == null) {
          scale = columndata.FP("scale");
        }
        string columnsize = columndata.FP("ColumnSize");
        columnsize = NormalizeColumnSize(columnsize, type1);
        scale = NormalizeScale(columnsize, scale, type1);
        string isnullable = columndata.FP("IsNullable");
        if (isnullable == null) {
          isnullable = columndata.FP("IS_NULLABLE");
        }

        string schemaname;
        // With SupportsMultipleSchemas, each row's own TableName is used and the base table and
        // column names are copied, since rows may come from several tables. Otherwise every column
        // is credited to the requested table.
        if (schemaencoded) {
          schemaname = columndata.FP("TableName");
          if (StringHelper.Df(schemaname)) {
            schemaname = tableName;
          }
        } else {
          schemaname = tableName;
        }

        string ownedByDB = columndata.FP("IsOwnedByDB");
        bool isHidden = StringHelper.Dh(columndata.FP("IsHidden"), false);
        if (!isHidden && normalizeSchema) {
          string normalized = columndata.FP("Normalized");
          if (!(StringHelper.Df(normalized) || StringHelper.Dh(normalized, true))) {
            isHidden = true;
          }
        }
        if (!includeHidden && isHidden) {
          continue;
        }

        string columnname = columndata.FP("ColumnName");
        if (IsUpperCaseIdentifiers()) {
          if (columnname != null) {
            columnname = columnname.ToUpper();
          }
          if (schemaname != null) {
            schemaname = schemaname.ToUpper();
          }
        }
        ColumnInfo element = ColumnMapper.S(this.GetCatalogName(), GetSchemaName(), schemaname, columnname, columnsize, j++, type1, StringHelper.Dh(columndata.FP("IsKey"), false), StringHelper.Dh(columndata.FP("IsReadOnly"), false), isnullable, columndata.FP("Description"), columndata.FP("Properties"), scale, StringHelper.Dh(columndata.FP("IsDBGenerated"), false), ownedByDB, isHidden);
        if (schemaencoded) {
          CopyValue(columndata, element, "TableName");
          CopyValue(columndata, element, "BaseColumnName");
          CopyValue(columndata, element, "BaseCatalogName");
          CopyValue(columndata, element, "BaseSchemaName");
          CopyValue(columndata, element, "BaseTableName");
        }
        element.Fc("References", columndata.FP("References"));
        results.Add(element);
      }
      return results;
    }

    private static void CopyValue(ColumnInfo column, ColumnInfo element, string key) {
      // Only non-null values are copied, so a missing source field leaves what ColumnMapper.S set.
      string val = column.FP(key);
      if (val != null) {
        element.Fc(key, val);
      }
    }

    /// <summary>
    /// Loads the columns of a table through the sys_tablecolumns script or the metadata cache.
    /// </summary>
    public ColumnList<ColumnInfo> LoadTableColumns(string tableName) {
      // Tries the cache database first when metadata caching is on. The live query runs only when
      // nothing was cached and the connection is online. Fetched rows are tagged with their table
      // name so that SaveTableCache can later delete and replace exactly this table's rows. Cache
      // failures are ignored.
      ColumnList<ColumnInfo> columns = new ColumnList<ColumnInfo>();
      string script = "sys_tablecolumns.rsd";
      string path = StringHelper.L(GetRootLocation(), script);
      CaseInsensitiveMap parameters = new CaseInsensitiveMap();
      parameters.y("TableName", tableName);
      ConnectionWrapper cacheSession = null;
      try {
        if (IsMetadataCacheEnabled()) {
          cacheSession = OpenCacheWrapper(GetCacheProvider(), this.GetCacheConnectionString());
          try {
            columns = this.ReadTableCache(cacheSession, "sys_tablecolumns", tableName);
          } catch (Exception) {
          }
          if (columns == null) {
            columns = new ColumnList<ColumnInfo>();
          }
        }
        if (columns.i() == 0 && !IsOffline()) {
          IOperation operation = null;
          if (OperationRegistry.OperationTypeOverrides != null && OperationRegistry.OperationTypeOverrides.ContainsKey(path)) {
            operation = (IOperation)Converter.D(OperationRegistry.OperationTypeOverrides.t(path));
          }
          if (operation == null) {
            columns = this.ExecuteQuery(path, parameters, 0, ExecuteOption.Metadata);
          } else {
            columns = this.ExecuteCompiledQuery(operation, parameters, 0, ExecuteOption.Metadata);
          }
          if (IsMetadataCacheEnabled()) {
            using (Cursor<ColumnInfo> cursor = columns.k()) {
              while (cursor.MoveNext()) {
                cursor.Current.Fc("tablename", tableName);
              }
            }
            try {
              this.SaveTableCache(cacheSession, "sys_tablecolumns", columns, tableName);
            } catch (Exception) {
            }
          }
        }
      } finally {
        ReleaseWrapper(cacheSession);
      }
      return columns;
    }

    /// <summary>
    /// Runs sys_disconnect.rsd, or its override type, when present. A failure is logged at level 0
    /// and swallowed so closing continues. Success is logged at verbosity 4.
    /// </summary>
    private void RunDisconnectScript() {
      StringAppender log = new StringAppender();
      log.Fg("Executed sys_disconnect: ");
      long timeStart = TimeProvider.W();
      string script = "sys_disconnect.rsd";
      FacebookTables platform = GetPlatformInfo();
      if (StringHelper.i(StringHelper.L(GetRootLocation(), script)) || platform.D(script)) {
        string path = StringHelper.L(GetRootLocation(), script);
        CaseInsensitiveMap parameters = new CaseInsensitiveMap();
        IOperation operation = null;
        if (OperationRegistry.OperationTypeOverrides != null && OperationRegistry.OperationTypeOverrides.ContainsKey(path)) {
          operation = (IOperation)Converter.D(OperationRegistry.OperationTypeOverrides.t(path));
        }
        try {
          if (operation == null) {
            this.ExecuteQuery(path, parameters, 0, ExecuteOption.Disconnect);
          } else {
            this.ExecuteCompiledQuery(operation, parameters, 0, ExecuteOption.Disconnect);
          }
        } catch (Exception ex) {
          log.Fg(" Error: " + StringHelper.Tm(ex));
          LogMessage(log.ToString(), 0);
          return;
        }
      }
      long timeEnd = TimeProvider.W();
      log.Fg("Success: (" + (timeEnd - timeStart) + " ms)");
      LogMessage(log.ToString(), 4);
    }

    private void ReleaseWrapper(ConnectionWrapper cacheSession) {
      if (cacheSession != null) {
        cacheSession.N();
      }
    }

    /// <summary>
    /// Replaces the cached metadata rows of a table.
    /// </summary>
    protected internal bool SaveTableCache(ConnectionWrapper cacheSession, string cacheTable, ColumnList<ColumnInfo> rows, string tableName) {
      // Returns false without writing for an empty input or a missing session or table. The table
      // name is upper-cased or lowercased to match how the cache stores identifiers. Existing rows
      // for the table are deleted first, with quotes doubled ("O'Brien" becomes 'O''Brien'), and
      // then the new rows are written. Any exception gives false.
      bool saved = false;
      if (!(cacheSession != null && rows != null && rows.i() != 0 && cacheTable != null && !cacheTable.Equals(""))) {
        return saved;
      }
      if (GetBoolSetting("storesuppercaseidentifiers", false)) {
        tableName = tableName.ToUpper();
      }
      if (GetBoolSetting("storeslowercaseidentifiers", false)) {
        tableName = tableName.ToLower();
      }
      try {
        if (wx.G(cacheSession, cacheTable)) {
          string filter = tableName;
          if (tableName != null && tableName.Length > 0) {
            filter = "tablename = '" + tableName.Replace("'", "''") + "'";
          }
          string sql = StringHelper.Dr("DELETE FROM {0} WHERE ({1})", new string[] { cacheSession.L(cacheTable), filter });
          wx.x(cacheSession, sql);
        }
        saved = WriteTableCache(cacheSession, cacheTable, rows);
      } catch (Exception) {
        saved = false;
      }
      return saved;
    }

    /// <summary>
    /// The cache table's columns are the field names of the first row, each declared as a string of
    /// size 2000, with positional parameters p1, p2 and so on. The table is created when missing.
    /// Each row is inserted with its values in the first row's field order. A failure is logged to
    /// the file log when there is one, wx.f is called on the cache table, and false is returned.
    /// </summary>
    private bool WriteTableCache(ConnectionWrapper cacheSession, string cacheTable, ColumnList<ColumnInfo> rows) {
      if (GetBoolSetting("storesuppercaseidentifiers", false)) {
        cacheTable = cacheTable.ToUpper();
      } else if (GetBoolSetting("storeslowercaseidentifiers", false)) {
        cacheTable = cacheTable.ToLower();
      }
      bool written = false;
      string parameterPrefix = cacheSession.km();
      int parameterIndex = 1;
      if (!(cacheSession != null && rows != null && rows.i() != 0 && cacheTable != null && !cacheTable.Equals(""))) {
        return written;
      }
      try {
        string definitions = "";
        string columnNames = "";
        string parameterNames = "";
        ElementList names = new ElementList();
        string[] fields = rows.i(0).FQ();
        for (int i = 0; i < fields.Length; i++) {
          string field = fields[i];
          if (!columnNames.Equals("")) {
            definitions += ",";
            columnNames += ",";
            parameterNames += ",";
          }
          names.Add(field);
          definitions = definitions + cacheSession.L(field) + " " + cacheSession.V("string", 2000);
          columnNames += cacheSession.L(field);
          parameterNames = parameterNames + parameterPrefix + "p" + parameterIndex++;
        }
        string insertSql = "INSERT INTO " + cacheSession.L(cacheTable) + " (" + columnNames + ") VALUES (" + parameterNames + ")";
        string createSql = "CREATE TABLE " + cacheSession.L(cacheTable) + " (" + definitions + ")";
        if (!wx.G(cacheSession, cacheTable)) {
          wx.x(cacheSession, createSql);
        }
        using (Cursor<ColumnInfo> cursor = rows.k()) {
          while (cursor.MoveNext()) {
            ColumnInfo row = cursor.Current;
            ElementList values = new ElementList();
            for (int i = 0; i < names.y(); i++) {
              string name = (string)names.X(i);
              values.Add(row.FP(name));
            }
            wx.Y(cacheSession, insertSql, values);
          }
        }
        written = true;
      } catch (Exception ex) {
        if (logFileKey != null) {
          LogManager log = LogManager.D(logFileKey);
          log.D(1, MessageFormat.N(" [Connection: {0}]\t{1}: {2}", new object[0]), new string[] { this.GetUserConnectionId(), MessageFormat.N("Failed to cache metadata", new object[0]), ex.Message });
        }
        if (cacheSession != null) {
          wx.f(cacheSession, cacheTable);
        }
      }
      return written;
    }

    /// <summary>
    /// Returns null when no cache table or session is given, which callers treat as a miss. A table
    /// name filters on the tablename column, and an empty one selects all rows. Database nulls
    /// become "". On any error the partial rows are discarded, wx.f is called on the cache table,
    /// and an empty list is returned.
    /// </summary>
    private ColumnList<ColumnInfo> ReadTableCache(ConnectionWrapper cacheSession, string cacheTable, string tableName) {
      ColumnList<ColumnInfo> rows = new ColumnList<ColumnInfo>();
      if (!(cacheTable != null && cacheTable.Length != 0 && cacheSession != null)) {
        return null;
      }
      if (tableName == null) {
        tableName = "";
      }
      if (GetBoolSetting("storesuppercaseidentifiers", false)) {
        cacheTable = cacheTable.ToUpper();
        tableName = tableName.ToUpper();
      } else if (GetBoolSetting("storeslowercaseidentifiers", false)) {
        cacheTable = cacheTable.ToLower();
        tableName = tableName.ToLower();
      }
      try {
        if (wx.G(cacheSession, cacheTable)) {
          string filter = tableName;
          if (tableName != null && tableName.Length > 0) {
            filter = cacheSession.L("tablename") + "= '" + tableName.Replace("'", "''") + "'";
          }
          string sql = wx.H(cacheSession, cacheTable, filter);
          cacheSession.I(sql, false);
          cacheSession.V();
          while (cacheSession.kk()) {
            ResultRow source = new ResultRow();
            RecordWrapper record = new RecordWrapper(source);
            record.J(true);
            ColumnInfo row = record;
            int fieldCount = cacheSession.U();
            for (int index = 0; index < fieldCount; index++) {
              object value = cacheSession.U(index);
              if (value == null || value == DBNull.Value) {
                value = "";
              }
              row.Fc(cacheSession.M(index), value.ToString());
            }
            rows.Add(row);
          }
        }
      } catch (Exception ex) {
        if (logFileKey != null) {
          LogManager log = LogManager.D(logFileKey);
          log.D(1, MessageFormat.N(" [Connection: {0}]\t{1}: {2}", new object[0]), new string[] { this.GetUserConnectionId(), MessageFormat.N("Failed to open metadata cache", new object[0]), ex.Message });
        }
        rows.Clear();
        try {
          wx.f(cacheSession, cacheTable);
        } catch (Exception) {
        }
      }
      return rows;
    }

    /// <summary>
    /// A wrapper that fails to open gives null. The cache readers and writers return early on a
    /// null session, so a missing cache database only disables caching.
    /// </summary>
    private ConnectionWrapper OpenCacheWrapper(string provider, string connectionString) {
      ConnectionWrapper wrapper = null;
      try {
        wrapper = wx.S(provider, connectionString, this.GetSyncOptions());
      } catch (Exception) {
        wrapper = null;
      }
      return wrapper;
    }

    /// <summary>
    /// Opens the connection and logs the result.
    /// </summary>
    public void LogConnectionOpened() {
      // Opens the connection and logs the version, edition and masked connection string at level
      // 1, or at level 0 before the exception is rethrown when opening fails.
      StringAppender log = new StringAppender();
      try {
        this.OpenConnection();
      } catch (Exception) {
        log.Fg("Failed to open Facebook connection. Version: [15.0.6017.0].");
        if (!StringHelper.Df(edition)) {
          log.Fg(" Edition: [" + edition + "].");
        }
        LogMessage(log.ToString(), 0);
        LogMessage("Connection String: " + BuildConnectionString(false, true), 0);
        throw;
      }
      log.Fg(MessageFormat.N("Opened {0} connection. Version: [{1}].", new object[] { "Facebook", "15.0.6017.0" }));
      if (!StringHelper.Df(edition)) {
        log.Fg(MessageFormat.N(" Edition: [ {0} ].", new object[] { edition }));
      }
      LogMessage(log.ToString(), 1);
      LogMessage(MessageFormat.N("Connection String: {0}.", new object[] { BuildConnectionString(false, true) }), 1);
    }

    /// <summary>
    /// Loads the settings, sets up the caches and logging, and registers the connection.
    /// </summary>
    public void OpenConnection() {
      // The order matters: settings are loaded before the platform starts because the schema and
      // location decide what it loads; connect-script inputs are read after that because they need
      // the session; the cache key is computed after all properties are loaded. A provider other
      // than the default SQLite one with no cache connection raises ConnectionException.
      ValidateLocation();
      capabilityChecker = new CapabilityChecker(this);
      oauthManager = new JV(this);
      LoadDefaultSettings();
      LoadRuntimeSettings();
      this.InitializePlatform();
      this.LoadDynamicProperties();
      string cacheProvider = GetCacheProvider();
      string cacheConnection = this.GetCacheConnectionString();
      if (!(StringOps.EqualsIgnoreCase(cacheProvider, "Community.CsharpSqlite.SQLiteClient.SqliteConnection") || !StringHelper.Df(cacheConnection))) {
        throw ErrorFactory.s("ConnectionException", "The Cache Connection property was not set.", new object[0]);
      }
      if (!StringHelper.Df(cacheConnection)) {
        CacheConnection = CreateCacheConnection();
      }
      connectionKey = GetConnectionString(true);
      ResultStreamer = new JO(this);

      string queryProcessor = OperationRegistry.DefaultConnection.a("QueryProcessor");
      if (!queryProcessor.Equals("")) {
        xv = wZ.G().S(properties);
        xv.G(this);
        xv.I = this;
        xv.Br();
      }

      // With connection pooling the connect script runs now. OpenConnectionInQuiet turns its
      // failure into a silent open.
      if (OperationRegistry.DefaultConnection.j("UseConnectionPooling")) {
        try {
          RunConnectScript();
        } catch (Exception) {
          if (!GetBoolSetting("OpenConnectionInQuiet", false)) {
            throw;
          }
        }
      }

      // Catalog and schema defaults are filled in before logging starts, so they appear in the
      // logged connection string.
      EnsureCatalog();
      EnsureSchema();
      this.InitializeLogging();

      // querycache must be numeric. A value above 0 attaches the TableCache registered for this
      // cache key, creating it when absent, and 0 leaves query caching off.
      string value = this.GetProperty("querycache");
      if (value != null && value.Length > 0) {
        queryCacheSize = 0;
        try {
          queryCacheSize = int.Parse(value);
        } catch (Exception) {
          throw ErrorFactory.s("ConnectionException", "The QueryCache property requires a numeric value.", new object[0]);
        }
        if (queryCacheSize > 0) {
          queryCache = TableCache.GetInstance(connectionKey);
          if (queryCache == null) {
            queryCache = TableCache.GetOrCreate(connectionKey);
          }
        }
      }

      // An explicit schemacacheduration replaces the default of 3600 seconds. 0 switches metadata
      // lookups to the instance store, and a non-integer value raises ConnectionException.
      value = this.GetProperty("schemacacheduration");
      if (value != null && value.Length > 0) {
        schemaCacheDuration = 0;
        try {
          schemaCacheDuration = int.Parse(value);
        } catch (Exception) {
          throw ErrorFactory.s("ConnectionException", "The SchemaCacheDuration property requires an integer value.", new object[0]);
        }
      }

      if (properties.ContainsKey("emptyvaluemode")) {
        emptyValueMode = EmptyValueMode.ParseEmpty(properties.t("emptyvaluemode"));
      }
      if (properties.ContainsKey("nullvaluemode")) {
        nullValueMode = EmptyValueMode.ParseNull(properties.t("nullvaluemode"));
      }

      string maxConnections = properties.t("maxconnections");
      if (maxConnections != null && maxConnections.Length > 0) {
        try {
          int count = int.Parse(maxConnections);
          ConnectionRegistry.SetMaxConnections(count);
        } catch (Exception) {
          throw ErrorFactory.s("ConnectionException", "The MaxConnections property requires an integer value.", new object[0]);
        }
      }

      this.InitializeSessionContext();

      bool useOAuthForSchemaQuery = OperationRegistry.DefaultConnection.j("UseOAuthForSchemaQuery");
      if (oauthManager.s() && useOAuthForSchemaQuery) {
        oauthManager.f();
        LogMessage("_persist_oauthaccesstoken: [*****], _persist_oauthaccesstokensecret: [*****], _persist_token_timestamp: [" + this.GetProperty("_persist_token_timestamp") +
          "], _persist_oauthexpiresin: [" + this.GetProperty("_persist_oauthexpiresin") +
          "], _persist_oauthrefreshtoken: [*****]", 5);
      }

      // The connection is registered and marked open only after every step above succeeds, so a
      // failed open leaves nothing registered.
      ConnectionRegistry.GetInstance().AddConnection(instanceId, this);
      isOpen = true;
      if (this.GetProperty("_userconnection") == null) {
        this.SetProperty("_userconnection", NextConnectionId());
      }
    }

    /// <summary>
    /// Runs only when no catalog is set. It uses the name of the first row from sys_catalogs.rsd;
    /// when the script is missing, fails or returns nothing, a fixed fallback name is used. The
    /// value is stored under the provider's CatalogProperty or "catalog", lowercased.
    /// </summary>
    private void EnsureCatalog() {
      string catalog = null;
      if (StringHelper.Df(this.GetCatalogName())) {
        ColumnList<ColumnInfo> rows = null;
        try {
          rows = RunSystemScript("sys_catalogs.rsd", null);
        } catch (Exception) {
        }
        if (rows != null && rows.i() > 0) {
          catalog = rows.i(0).FP("name");
        } else {
          catalog = "EvdeFen";
        }
      }
      if (catalog != null) {
        string key = "catalog";
        string catalogProperty = OperationRegistry.DefaultConnection.a("CatalogProperty");
        if (!StringHelper.Df(catalogProperty)) {
          key = catalogProperty;
        }
        this.SetProperty(key.ToLower(), catalog);
      }
    }

    /// <summary>
    /// Same as EnsureCatalog for the schema, using sys_schemas.rsd with the default schema name as
    /// the fallback, stored under SchemaProperty or "schema".
    /// </summary>
    private void EnsureSchema() {
      string schema = null;
      if (StringHelper.Df(GetSchemaName())) {
        ColumnList<ColumnInfo> rows = null;
        try {
          rows = RunSystemScript("sys_schemas.rsd", null);
        } catch (Exception) {
        }
        if (rows != null && rows.i() > 0) {
          schema = rows.i(0).FP("name");
        } else {
          schema = "Facebook";
        }
      }
      if (schema != null) {
        string key = "schema";
        string schemaProperty = OperationRegistry.DefaultConnection.a("SchemaProperty");
        if (!StringHelper.Df(schemaProperty)) {
          key = schemaProperty;
        }
        this.SetProperty(key.ToLower(), schema);
      }
    }

    /// <summary>
    /// cachedbtype is matched in any case. Unset means Generic, and an unknown value raises
    /// ConnectionException listing the accepted names.
    /// </summary>
    private CacheMode GetCacheMode() {
      string value = properties.t("cachedbtype");
      CacheMode mode = CacheMode.Generic;
      if (!(value != null && value.Length > 0)) {
        return mode;
      }
      if (StringOps.EqualsIgnoreCase(value, "MySQL")) {
        return CacheMode.MySQL;
      }
      if (StringOps.EqualsIgnoreCase(value, "SQLServer")) {
        return CacheMode.SQLServer;
      }
      if (StringOps.EqualsIgnoreCase(value, "Oracle")) {
        return CacheMode.Oracle;
      }
      if (StringOps.EqualsIgnoreCase(value, "PostgreSQL")) {
        return CacheMode.PostgreSQL;
      }
      if (StringOps.EqualsIgnoreCase(value, "Generic")) {
        return CacheMode.Generic;
      }
      throw ErrorFactory.s("ConnectionException", "The value for Cache DB Type was not recognized: [{0}]. Possible values are 'MySQL', 'SQLServer', 'Oracle' and 'Generic'.", new object[] { value });
    }

    /// <summary>
    /// Opens a SQLite temp database at tempdblocation, or in memory when unset, with auto-commit
    /// off. Failures are logged at level 3 and raised as ConnectionException. The new manager
    /// replaces TempConnection.
    /// </summary>
    internal CacheManager CreateTempDatabase() {
      string location = this.GetProperty("tempdblocation");
      try {
        if (!(location != null && location.Length > 0)) {
          location = ":memory:";
        }
        TempConnection = new CacheManager("Community.CsharpSqlite.SQLiteClient.SqliteConnection", "data source=file:" + location);
        SyncOptions options = new SyncOptions();
        options.SetAutoCommit(false);
        TempConnection.ApplyOptions(options);
        TempConnection.OpenConnection();
      } catch (Exception ex) {
        string message = "Temp database creation failed. Error: " + StringHelper.Tm(ex);
        LogMessage(message, 3);
        throw ErrorFactory.s("ConnectionException", "Temp database creation failed. Error: {0}", new object[] { StringHelper.Tm(ex) });
      }
      LogMessage("Temp database created successfully.", 3);
      return TempConnection;
    }

    /// <summary>
    /// Creates the SQL session context, registers SCOPE_IDENTITY with it, and calls s() on it when
    /// supportenhancedsql is on.
    /// </summary>
    private void InitializeSessionContext() {
      sessionContext = new PL(this);
      sessionContext.X("SCOPE_IDENTITY", new PD(this));
      if (IsEnhancedSqlSupported()) {
        sessionContext.s();
      }
    }

    /// <summary>
    /// The registry entry is removed in finally, so a failing ResetState still unregisters the
    /// instance.
    /// </summary>
    public void ReleaseResources() {
      try {
        tables = null;
        ResetState();
        isOpen = false;
      } finally {
        ConnectionRegistry.GetInstance().RemoveConnection(instanceId);
      }
    }

    /// <summary>
    /// Only an open connection runs the disconnect script and releases resources. A failure is
    /// logged and rethrown. The log is always released at the end and its key cleared, so later
    /// messages go only to a debug listener.
    /// </summary>
    public void CloseConnection() {
      try {
        if (isOpen) {
          this.RunDisconnectScript();
          ReleaseResources();
        }
      } catch (Exception ex) {
        LogMessage("Failed to close Facebook connection. " + StringHelper.Tm(ex), 0);
        throw;
      }
      LogMessage(MessageFormat.N("Closed {0} connection.", new object[] { "Facebook" }), 1);
      LogManager.s(logFileKey);
      logFileKey = null;
    }

    /// <summary>
    /// Releases the caches, calls xv.Bx() when a query processor is set, and replaces the property
    /// dictionary, so a reopen starts without any of the earlier settings.
    /// </summary>
    protected internal virtual void ResetState() {
      this.ReleaseCacheResources();
      if (xv != null) {
        xv.Bx();
      }
      properties = new ConnectionDictionary<string, string>();
    }

    /// <summary>
    /// Releases the current request, metadata connection, cache connection, streamer and temp
    /// database in that order. A temp database that fails to close is logged and rethrown as an
    /// Exception.
    /// </summary>
    protected internal void ReleaseCacheResources() {
      if (currentRequest != null) {
        currentRequest.H();
        currentRequest = null;
      }
      if (MetadataConnection != null) {
        MetadataConnection.CloseConnection();
      }
      if (CacheConnection != null) {
        CacheConnection.ReleaseConnection();
      }
      if (ResultStreamer != null) {
        ResultStreamer.k();
      }
      if (TempConnection != null) {
        try {
          TempConnection.CloseConnection();
        } catch (Exception ex) {
          string message = "Temp database failed to close. Error: " + StringHelper.Tm(ex);
          LogMessage(message, 3);
          throw new Exception(ErrorFactory.r("Temp database creation failed. Error: {0}", new object[] { StringHelper.Tm(ex) }));
        }
        LogMessage("Temp database closed successfully.", 3);
      }
    }

    public void SetCurrentRequest(CommandResult request) {
      currentRequest = request;
    }

    /// <summary>
    /// Returns an empty list when no key or no rows were stored. The key argument only decides
    /// whether the last row is logged, at verbosity 5 with a log file; the stored rows are returned
    /// whether or not the key matches.
    /// </summary>
    public ColumnList<ColumnInfo> GetLastResults(string key) {
      if (StringHelper.Df(lastResultsKey) || lastResults == null || lastResults.i() <= 0) {
        return new ColumnList<ColumnInfo>();
      }
      if (!(key != null && !key.Equals("") && !StringOps.EqualsIgnoreCase(key, lastResultsKey))) {
        if (!(GetVerbosity() < 5 || StringHelper.Df(GetLogFile()))) {
          try {
            string text = "";
            ColumnInfo last = lastResults.i(lastResults.i() - 1);
            string[] names = last.FQ();
            for (int i = 0; i < names.Length; i++) {
              if (text.Length > 0) {
                text += " ; ";
              }
              text = text + names[i] + " : " + last.FH(names[i], 0);
            }
            LogMessage("[LastResults] " + text + "\r\n", 5);
          } catch (DateException) {
          }
        }
      }
      return lastResults;
    }

    public ColumnList<ColumnInfo> GetLastResultSet() {
      return lastResults;
    }

    public void SetLastResults(string key, ColumnList<ColumnInfo> results) {
      lastResultsKey = key;
      lastResults = results;
    }

    /// <summary>
    /// Fetches the page held by the request, then moves the request on to the next pending page,
    /// which is null when the service returned no further token.
    /// </summary>
    public ColumnList<ColumnInfo> ExecutePagedRequest(CommandResult request) {
      ColumnList<ColumnInfo> results = new ColumnList<ColumnInfo>();
      if (request.h == null) {
        return results;
      }
      results = this.FetchPage(request.h);
      request.h = pendingPage;
      return results;
    }

    /// <summary>
    /// Makes the page current and installs its handler as QueryHandler, which stays in place after
    /// the call. A handler whose command has mm() set requests GETDELETED (4). The last row of the
    /// result decides the next page, and an empty result clears paging. Errors are logged at level
    /// 0 and rethrown.
    /// </summary>
    public ColumnList<ColumnInfo> FetchPage(Jx page) {
      ColumnList<ColumnInfo> empty = new ColumnList<ColumnInfo>();
      if (page == null) {
        return empty;
      }
      pendingPage = page;
      QueryHandler = pendingPage.aea;
      StringAppender log = new StringAppender();
      ColumnList<ColumnInfo> rows = null;
      try {
        int queryResult = 0;
        if (!(pendingPage.aea == null || pendingPage.aea.GetCommand() == null || pendingPage.aea.GetCommand().mm() == null)) {
          queryResult = 4;
        }
        rows = this.ExecuteQuery(pendingPage.y, pendingPage.d, queryResult, ExecuteOption.Query);
        if (rows.i() > 0) {
          ColumnInfo last = rows.i(rows.i() - 1);
          SetNextPage(last, pendingPage.d, pendingPage.y, pendingPage.aea);
        } else {
          ClearPagingState();
        }
      } catch (Exception ex) {
        log.Fg("Error: " + StringHelper.Tm(ex));
        LogMessage(log.ToString(), 0);
        throw;
      }
      this.LogPageResults(0, rows.i());
      return rows;
    }

    /// <summary>
    /// Checks for the script on disk under the root location, then among the embedded scripts. The
    /// session must already exist to resolve the relative path.
    /// </summary>
    internal bool HasCachedFile(string name) {
      string rootPath = this.ResolveFilePath(GetRootLocation(), false);
      string relativePath = StringHelper.D(Session.C(), name);
      string filePath = StringHelper.L(rootPath, relativePath);
      if (StringHelper.i(filePath)) {
        return true;
      }
      return GetPlatformInfo().D(relativePath);
    }

    internal CommandResult BuildRequestContext(CacheQuery query, ColumnList<ParamSpec> parameters) {
      CommandResult result = capabilityChecker.m(query, parameters);
      return result;
    }

    /// <summary>
    /// Sets up the metadata cache used at design time; the cache file is recreated after 30 minutes.
    /// </summary>
    internal void EnsureDesignTimeCache() {
      // Keeps a design-time SQLite metadata file in the folder from TypeMapper.u, creating the
      // folder when needed. A file not accessed for more than 30 minutes is closed and deleted, so
      // the next refresh rebuilds it. The access time is then set to now, so a file used at least
      // every half hour is kept. Failures raise CacheException.
      string schemaFolder = TypeMapper.u();
      DirectoryInfo folderinfo = new DirectoryInfo(schemaFolder);
      if (!folderinfo.Exists) {
        try {
          folderinfo.Create();
        } catch (Exception e) {
          throw ErrorFactory.s("CacheException", "The metadata used for additional design-time integration could not be loaded.", new object[] { e.Message });
        }
      }

      string schemaFile = Path.Combine(schemaFolder, "cache.db");
      FileInfo fileinfo = new FileInfo(schemaFile);
      if (fileinfo.Exists && (DateTime.Now.Subtract(fileinfo.LastAccessTime).TotalMinutes > 30d)) {
        if (DesignTimeCache != null) {
          DesignTimeCache.CloseConnection();
          DesignTimeCache = null;
        }
        try {
          fileinfo.Delete();
        } catch (Exception e) {
          throw ErrorFactory.s("CacheException", "The metadata used for additional design-time integration could not be loaded.", new object[] { e.Message });
        }
      }
      if (DesignTimeCache == null) {
        DesignTimeCache = new CacheManager(DatabaseProvider.SqliteConnector.ResolveProviderName(), "data source=file:" + schemaFile);
      }
      fileinfo = new FileInfo(schemaFile);
      if (fileinfo.Exists) {
        fileinfo.LastAccessTime = DateTime.Now;
      }
    }

    internal void RefreshDesignTimeCache() {
      // Skipped when there is no design-time cache or it has legacy tables. Otherwise it registers
      // every table (false) and view (true) with its normalized columns, then every entry from
      // GetAllTables as a procedure with its parameters.
      if (DesignTimeCache == null || DesignTimeCache.HasLegacyTables()) {
        return;
      }
      DesignTimeCache.EnsureSystemTables();

      ColumnList<string> tablesList = new ColumnList<string>();
      ColumnList<ColumnInfo> tableRows = this.GetTables((string)null);
      using (Cursor<ColumnInfo> cursor = tableRows.k()) {
        while (cursor.MoveNext()) {
          tablesList.Add(ColumnMapper.y(cursor.Current));
        }
      }
      using (Cursor<string> cursor = tablesList.k()) {
        while (cursor.MoveNext()) {
          string designTable = cursor.Current;
          ColumnList<ColumnInfo> tableSchema = this.GetCachedTable(designTable);
          DesignTimeCache.RegisterTable(designTable, false, tableSchema);
        }
      }

      ColumnList<string> viewsList = new ColumnList<string>();
      ColumnList<ColumnInfo> viewRows = GetViews((string)null);
      using (Cursor<ColumnInfo> cursor = viewRows.k()) {
        while (cursor.MoveNext()) {
          viewsList.Add(ColumnMapper.y(cursor.Current));
        }
      }
      using (Cursor<string> cursor = viewsList.k()) {
        while (cursor.MoveNext()) {
          string designTable = cursor.Current;
          ColumnList<ColumnInfo> tableSchema = this.GetCachedTable(designTable);
          DesignTimeCache.RegisterTable(designTable, true, tableSchema);
        }
      }

      ColumnList<ColumnInfo> procedures = GetAllTables();
      using (Cursor<ColumnInfo> cursor = procedures.k()) {
        while (cursor.MoveNext()) {
          string procedureName = cursor.Current.FP("TableName");
          ColumnList<ColumnInfo> parameters = this.GetProcedureParameterList(procedureName);
          DesignTimeCache.RegisterProcedure(procedureName, parameters);
        }
      }
    }

    public void SetFlatProcedureResults(bool value) {
      flatProcedureResults = value;
    }

    public bool IsFlatProcedureResults() {
      return flatProcedureResults;
    }

    /// <summary>
    /// Starts from the schema entries of GetAllTableSchemas and appends the rows of sys_sps.rsd,
    /// read from or written to the cache database when metadata caching is on. A row's name comes
    /// from TableName or ProcedureName and is upper-cased when required. An empty procname returns
    /// every procedure, and otherwise only case-insensitive matches are returned.
    /// </summary>
    public ColumnList<ColumnInfo> GetStoredProcedures(string procname) {
      ColumnList<ColumnInfo> results = new ColumnList<ColumnInfo>();
      ColumnList<ColumnInfo> procedures = GetAllTableSchemas(ObjectKind.All);
      CaseInsensitiveMap parameters = new CaseInsensitiveMap();
      string script = "sys_sps.rsd";
      string cacheTable = "sys_sps";
      if (StringHelper.i(StringHelper.L(GetRootLocation(), script)) || GetPlatformInfo().D(script)) {
        string path = StringHelper.L(GetRootLocation(), script);
        ColumnList<ColumnInfo> infoMetaCache = null;
        ConnectionWrapper cacheSession = null;
        try {
          if (IsMetadataCacheEnabled()) {
            cacheSession = OpenCacheWrapper(GetCacheProvider(), this.GetCacheConnectionString());
            try {
              infoMetaCache = this.ReadTableCache(cacheSession, cacheTable, procname);
            } catch (Exception) { // Cache exception is not fatal
              infoMetaCache = null;
            }
          }
          if (infoMetaCache == null || infoMetaCache.i() < 1) {
            IOperation operation = null;
            if (OperationRegistry.OperationTypeOverrides != null && OperationRegistry.OperationTypeOverrides.ContainsKey(path)) {
              operation = (IOperation)Converter.D(OperationRegistry.OperationTypeOverrides.t(path));
            }
            if (operation == null) {
              infoMetaCache = this.ExecuteQuery(path, parameters, 0, ExecuteOption.Metadata);
            } else {
              infoMetaCache = this.ExecuteCompiledQuery(operation, parameters, 0, ExecuteOption.Metadata);
            }
            if (IsMetadataCacheEnabled()) {
              try {
                WriteTableCache(cacheSession, cacheTable, infoMetaCache);
              } catch (Exception) { // Cache exception is not fatal
              }
            }
          }
          if (infoMetaCache != null) {
            procedures.h((ICollection<ColumnInfo>)infoMetaCache);
          }
        } finally {
          ReleaseWrapper(cacheSession);
        }
      }

      for (int index = 0; index < procedures.i(); index++) {
        ColumnInfo row = procedures.i(index);
        string procedureName = row.FP("TableName");
        if (procedureName == null) {
          procedureName = row.FP("ProcedureName");
        }
        if (IsUpperCaseIdentifiers()) {
          if (procedureName != null) {
            procedureName = procedureName.ToUpper();
          }
        }
        if (StringHelper.Df(procname) || StringOps.EqualsIgnoreCase(procname, procedureName)) {
          ColumnInfo procedure = ColumnMapper.S(this.GetCatalogName(), GetSchemaName(), procedureName);
          results.Add(procedure);
        }
      }
      return results;
    }

    public ColumnList<ColumnInfo> GetProcedureParameterList(string procname) {
      ColumnList<ColumnInfo> results = new ColumnList<ColumnInfo>();
      ColumnList<ColumnInfo> definitions = this.GetProcedureParamDefs(procname);
      int ordinal = 0;
      for (int index = 0; index < definitions.i(); index++) {
        ColumnInfo definition = definitions.i(index);
        string direction = definition.FP("info:type");
        if (direction == null) {
          continue;
        }
        if (!StringOps.EqualsIgnoreCase(direction, "INPUT")) {
          continue;
        }
        string parameterName = definition.FP("info:name");
        if (parameterName != null && parameterName.Contains("*")) {
          continue;
        }
        if (parameterName == null) {
          parameterName = definition.FP("ParameterName");
        }
        string type = definition.FP("xs:type");
        if (parameterName != null) {
          if (IsUpperCaseIdentifiers()) {
            parameterName = parameterName.ToUpper();
            if (procname != null) {
              procname = procname.ToUpper();
            }
          }
          ColumnInfo row = RowFactory.W();
          row.Fc("Id", "[" + procname + "][@" + parameterName + "]");
          row.Fc("ProcedureName", procname);
          row.Fc("ParameterName", "@" + parameterName);
          row.Fc("DataType", type == null || type.Equals("") ? "string" : type);
          row.Fc("SystemDataType", type == null || type.Equals("") ? "string" : type);
          row.Fc("Description", definition.FP("info:description"));
          row.Fc("Direction", "IN");
          row.Fc("Ordinal", (ordinal++).ToString());
          row.Fc("Scale", "" + ColumnMapper.kd(row));
          results.Add(row);
        }
      }
      return results;
    }

    /// <summary>
    /// With sys_sps.rsd, parameters are read from the sys_spparams cache table or fetched live with
    /// "sp" set to the procedure name. Live rows are relabeled into the info:name, info:type and
    /// xs:type fields that GetProcedureParameterList reads, and tagged with the procedure name for
    /// caching. A description row is then inserted at position 0.
    /// </summary>
    public ColumnList<ColumnInfo> GetProcedureParamDefs(string procname) {
      ColumnList<ColumnInfo> infoMetaCache = null;
      string script = "sys_sps.rsd";
      string cacheTable = "sys_spparams";
      if (StringHelper.i(StringHelper.L(GetRootLocation(), script)) || GetPlatformInfo().D(script)) {
        ConnectionWrapper cacheSession = null;
        try {
          if (IsMetadataCacheEnabled()) {
            cacheSession = OpenCacheWrapper(GetCacheProvider(), this.GetCacheConnectionString());
            try {
              infoMetaCache = this.ReadTableCache(cacheSession, cacheTable, procname);
            } catch (Exception) { // Cache exception is not fatal
              infoMetaCache = null;
            }
          }
          CaseInsensitiveMap spCall = new CaseInsensitiveMap();
          ColumnInfo description = Session.W();
          description.Fc("description", "Stored procedure listing from sys script.");
          if (!(infoMetaCache != null && infoMetaCache.i() != 0)) {
            string path = StringHelper.L(GetRootLocation(), script);
            spCall.y("sp", procname);
            IOperation operation = null;
            if (OperationRegistry.OperationTypeOverrides != null && OperationRegistry.OperationTypeOverrides.ContainsKey(path)) {
              operation = (IOperation)Converter.D(OperationRegistry.OperationTypeOverrides.t(path));
            }
            if (operation == null) {
              infoMetaCache = this.ExecuteQuery(path, spCall, 0, ExecuteOption.Query);
            } else {
              infoMetaCache = this.ExecuteCompiledQuery(operation, spCall, 0, ExecuteOption.Query);
            }
            using (Cursor<ColumnInfo> cursor = infoMetaCache.k()) {
              while (cursor.MoveNext()) {
                ColumnInfo key = cursor.Current;
                key.Fc("info:name", key.FP("ParameterName"));
                key.Fc("info:type", key.FP("Direction"));
                key.Fc("xs:type", key.FP("SystemDataType"));
                key.Fc("tablename", procname);
              }
            }
            if (IsMetadataCacheEnabled()) {
              try {
                WriteTableCache(cacheSession, cacheTable, infoMetaCache);
              } catch (Exception) { // Cache exception is not fatal
              }
            }
          }
          infoMetaCache.Fa(0, description);
          return infoMetaCache;
        } finally {
          ReleaseWrapper(cacheSession);
        }
      }

      // Without sys_sps, a name found among the schema entries is read from its .mirorel info
      // file, and any other name is run as a schema script path.
      ColumnList<ColumnInfo> procedures = GetAllTableSchemas(ObjectKind.All);
      ColumnList<string> names = new ColumnList<string>();
      for (int i = 0; i < procedures.i(); i++) {
        ColumnInfo row = procedures.i(i);
        string value = row.FP("ParameterName");
        if (value == null) {
          value = row.FP("TableName");
        }
        names.Add(value.ToUpper());
      }
      if (names.Contains(procname.ToUpper())) {
        infoMetaCache = GetSchemaQueryResult(procname, false);
      } else {
        infoMetaCache = this.RunSchemaQuery(procname);
      }
      return infoMetaCache;
    }

    public bool IsQueryPassthrough() {
      // Passthrough is on when QueryPassthrough parses as true or the provider turns ParseSql off.
      bool v = ParseBool(this.GetProperty("QueryPassthrough"));
      if (!v) {
        v = !OperationRegistry.DefaultConnection.d("ParseSql", true);
      }
      return v;
    }

    public bool IsNormalizeQuery() {
      // Off when NormalizeQuery is missing, empty or unparseable.
      string normalizeSQL = this.GetProperty("NormalizeQuery");
      bool v;
      if (normalizeSQL == null || normalizeSQL.Length <= 0) {
        v = false;
      } else {
        v = ParseBool(normalizeSQL);
      }
      return v;
    }

    public System.Globalization.CultureInfo GetCultureInfo() {
      // An empty culture or "invariant" in any case gives the invariant culture. Any other name
      // goes to CultureInfo.GetCultureInfo, which throws for an unknown culture.
      string culture = this.GetProperty("culture");
      System.Globalization.CultureInfo v = System.Globalization.CultureInfo.InvariantCulture;
      if (!(string.IsNullOrEmpty(culture) || culture.ToLowerInvariant().Equals("invariant"))) {
        v = System.Globalization.CultureInfo.GetCultureInfo(culture);
      }
      return v;
    }

    public bool IsAutoCache() {
      bool v = ParseBool(this.GetProperty("AutoCache"));
      return v;
    }

    public bool IsEnhancedSqlSupported() {
      bool v;
      try {
        // Any failure reading supportenhancedsql counts as unsupported, so
        // InitializeSessionContext skips the enhanced setup.
        v = GetBoolSetting("supportenhancedsql", false);
      } catch (Exception) {
        v = false;
      }
      return v;
    }

    public string GetPreloadLocation() {
      string v = this.GetProperty("preloaddatalocation");
      return v;
    }

    /// <summary>Indicates whether the connection is opened (true) or closed (false).</summary>
    public bool IsOpen() {
      bool v = isOpen;
      return v;
    }

    /// <summary>
    /// Log Message.
    /// </summary>
    /// <param name="message">The message to log.</param>
    /// <param name="verbosity">Lower verbosity is more likely to show up.</param>
    public void LogMessage(string message, int verbosity) {
      // Writes to the file log whenever a log key exists, prefixed with the connection id. The
      // debug listener gets the message only when its verbosity is -1 or at most the configured
      // level. Every exception is swallowed, so logging never fails the caller.
      try {
        if (logFileKey != null) {
          LogManager log = LogManager.D(logFileKey);
          log.D(verbosity, MessageFormat.N("[Connection: {0}]\t{1}", new object[0]), new string[] { this.GetUserConnectionId(), message });
        }
        if (debugListener != null) {
          if (verbosity != -1 && verbosity > GetVerbosity()) {
            return;
          }
          debugListener.N(message, verbosity);
        }
      } catch (Exception) {
      }
    }

    private void InitializeLogging() {
      try {
        string logFile = GetLogFilePath();
        int verbosity = GetVerbosity();
        if (StringHelper.Df(logFile) && logSink != null) {
          logFile = "sinkevent://" + instanceId;
        }
        if (logFile != null && logFile.Length > 0) {
          if (logSink != null) {
            this.SetProperty("logfile", logFile);
            int level = StringHelper.i(this.GetProperty("Verbosity"), 3);
            if (level < 3) {
              level = 3;
            }
            this.SetProperty("verbosity", StringHelper.Du(level));
          }
          LogManager log = LogManager.h(logFile, verbosity, this.GetMaxLogFileSize());
          if (logSink != null) {
            log.h(logSink);
          }
          logFileKey = log.h();
        }
      } catch (Exception) {
      }
    }

    // Obtains the log file path, relative paths resolved against the working directory
    private string GetLogFilePath() {
      // A relative log path is resolved against the working directory, which is the connection's
      // location: "logs\app.txt" with location "C:\schemas" is passed to StringHelper.L with those
      // two parts.
      string path = GetLogFile();
      if (path != null && path.Length > 0) {
        string curdir = this.GetWorkingDirectory();
        if (!Path.IsPathRooted(path)) {
          path = StringHelper.L(curdir, path);
        }
      }
      return path;
    }

    internal CacheManager CreateCacheConnection() {
      // The cache manager logs through this connection, so its messages carry the connection id
      // and follow the verbosity rules of LogMessage.
      CacheManager cache = new CacheManager(GetCacheProvider(), this.GetCacheConnectionString(), GetCacheMode(), this.GetSyncOptions());
      cache.Log = this;
      return cache;
    }

    /// <summary>
    /// Runs sys_connect.rsd, or its override type, as a Connect request. When the script does not
    /// exist it does nothing, unlike TestConnection, which raises an error.
    /// </summary>
    internal void RunConnectScript() {
      string script = "sys_connect.rsd";
      if (StringHelper.i(StringHelper.L(GetRootLocation(), script)) || GetPlatformInfo().D(script)) {
        string path = StringHelper.L(GetRootLocation(), script);
        IOperation operation = null;
        if (OperationRegistry.OperationTypeOverrides != null && OperationRegistry.OperationTypeOverrides.ContainsKey(path)) {
          operation = (IOperation)Converter.D(OperationRegistry.OperationTypeOverrides.t(path));
        }
        if (operation == null) {
          this.ExecuteQuery(path, null, 0, ExecuteOption.Connect);
        } else {
          this.ExecuteCompiledQuery(operation, null, 0, ExecuteOption.Connect);
        }
      }
    }

    private static Jm CreateEngineFactory() {
      Jm factory = Jg.p();
      return factory;
    }

    /// <summary>
    /// Maps a System.Data.IsolationLevel value to the text given to sys_transaction.rsd.
    /// Unspecified is treated as REPEATABLE READ, and any other value, such as Snapshot or Chaos,
    /// raises a not-supported error before the script runs.
    /// </summary>
    public void SetIsolationLevel(int level) {
      CaseInsensitiveMap pMap = new CaseInsensitiveMap();
      pMap.y("Verb", "SETISOLATIONLEVEL");
      switch (level) {
        case (int)System.Data.IsolationLevel.ReadUncommitted:
          pMap.y("IsolationLevel", "READ UNCOMMITTED");
          break;
        case (int)System.Data.IsolationLevel.ReadCommitted:
          pMap.y("IsolationLevel", "READ COMMITTED");
          break;
        case (int)System.Data.IsolationLevel.Unspecified:
        case (int)System.Data.IsolationLevel.RepeatableRead:
          pMap.y("IsolationLevel", "REPEATABLE READ");
          break;
        case (int)System.Data.IsolationLevel.Serializable:
          pMap.y("IsolationLevel", "SERIALIZABLE");
          break;
        default:
          throw new Exception(ErrorFactory.r("Feature is not supported.", new object[] { "" }));
      }
      RunTransactionScript(pMap);
    }

    public void BeginTransaction() {
      // BEGIN, COMMIT and ROLLBACK go to the same transaction script. When that script does not
      // exist, RunSystemScript returns null and the call does nothing.
      CaseInsensitiveMap pMap = new CaseInsensitiveMap();
      pMap.y("Verb", "BEGIN");
      RunTransactionScript(pMap);
    }

    public void CommitTransaction() {
      CaseInsensitiveMap pMap = new CaseInsensitiveMap();
      pMap.y("Verb", "COMMIT");
      RunTransactionScript(pMap);
    }

    public void RollbackTransaction() {
      CaseInsensitiveMap pMap = new CaseInsensitiveMap();
      pMap.y("Verb", "ROLLBACK");
      RunTransactionScript(pMap);
    }

    private ColumnList<ColumnInfo> RunTransactionScript(CaseInsensitiveMap pMap) {
      string script = "sys_transaction.rsd";
      ColumnList<ColumnInfo> results = RunSystemScript(script, pMap);
      return results;
    }

    /// <summary>
    /// Returns null when the script is neither on disk nor embedded. Otherwise it runs the script,
    /// or its registered override type, as a metadata request, so OAuth is refreshed only when the
    /// provider sets UseOAuthForSchemaQuery.
    /// </summary>
    private ColumnList<ColumnInfo> RunSystemScript(string script, CaseInsensitiveMap parameterMap) {
      if (!(StringHelper.i(StringHelper.L(GetRootLocation(), script)) || GetPlatformInfo().D(script))) {
        return null;
      }
      string path = StringHelper.L(GetRootLocation(), script);
      IOperation operation = null;
      if (OperationRegistry.OperationTypeOverrides != null && OperationRegistry.OperationTypeOverrides.ContainsKey(path)) {
        operation = (IOperation)Converter.D(OperationRegistry.OperationTypeOverrides.t(path));
      }
      ColumnList<ColumnInfo> results;
      if (operation == null) {
        results = this.ExecuteQuery(path, parameterMap, 0, ExecuteOption.Metadata);
      } else {
        results = this.ExecuteCompiledQuery(operation, parameterMap, 0, ExecuteOption.Metadata);
      }
      return results;
    }

    /// <summary>
    /// rowsReturned adds up across pages. A page line is logged while more pages follow or when
    /// this page is not the first, and the summary is logged once no page is pending. Pages of 100
    /// and then 40 rows log two page lines and then "140 results". mode 2 marks a schema-only run.
    /// QueryHandler must be set.
    /// </summary>
    public void LogPageResults(int mode, int count) {
      StringAppender log = new StringAppender();
      CacheQuery command = QueryHandler.GetCommand();
      rowsReturned += count;
      if (pendingPage != null || count < rowsReturned) {
        log.Fg(MessageFormat.N("Page successful: {0} results ({1} ms) ", new object[] { count, TimeProvider.W() - schemaStart }));
        if (pendingPage != null) {
          log.Fg(MessageFormat.N("NextPage: [ {0} ]. ", new object[] { pendingPage.t }));
        }
        LogMessage(log.ToString(), 2);
        log.X(0);
      }
      if (pendingPage == null) {
        log.Fg(MessageFormat.N("Executed query: [ {0} ].", new object[] { command.S() }));
        if (mode == 2) {
          log.Fg(MessageFormat.N(" Mode: [Schema Only].", new object[0]));
        }
        log.Fg(MessageFormat.N(" Success: ", new object[0]));
        if (command.q() != null) {
          log.Fg(MessageFormat.N("{0} results ", new object[] { rowsReturned }));
        }
        log.Fg(MessageFormat.N("( {0} ) ms", new object[] { TimeProvider.W() - lastExecutionStart }));
        LogMessage(log.ToString(), 1);
      }
    }

    /// <summary>
    /// Guards the static stores, the table-lock map, the id counter, cache lifetime changes and
    /// whole table listings.
    /// </summary>
    private static object syncRoot = new object();
    /// <summary>
    /// One lock object per upper-cased table name, shared by all instances. Entries are added on
    /// demand by GetTableLock.
    /// </summary>
    private static ConnectionDictionary<string, object> tableLocks = new ConnectionDictionary<string, object>();
    private static long nextConnectionId = 1L;
    /// <summary>
    /// Shared metadata stores keyed by the lowercased connection key. Connections with identical
    /// cache-key properties reuse the same schema cache.
    /// </summary>
    internal static ConnectionDictionary<string, ti> CacheStores = new ConnectionDictionary<string, ti>();
    /// <summary>
    /// Property name BuildConnectionString always leaves out of connection strings.
    /// </summary>
    public static string ConnectionObjectKey = "connectionobject";
    public static string ConnectionUidKey = "connectionuid";
    private static ConnectionDictionary<string, Type> typeCache = null;
    /// <summary>
    /// Hex digit characters indexed by nibble value, used by ToHexLiteral.
    /// </summary>
    private static char[] HexDigits = new char[] { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'A', 'B', 'C', 'D', 'E', 'F' };
  }
}
