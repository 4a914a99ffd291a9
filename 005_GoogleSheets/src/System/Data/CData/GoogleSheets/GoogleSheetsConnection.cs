namespace System.Data.CData.GoogleSheets {
  #region Using Directives
  using System;
  using System.Collections;
  using System.Collections.Generic;
  using System.ComponentModel;
  using System.ComponentModel.Design;
  using System.Data;
  using System.Data.Common;
  using System.Drawing.Design;
  using System.Transactions;
  using global::GoogleSheets;
  #endregion


  /// <summary>
  /// A strongly typed <see cref="DbConnection"/> object for the GoogleSheets provider.
  /// </summary>
  [LicenseProvider(typeof(GoogleSheetsConnectionExtraValues))]
  [Designer("System.Data.CData.GoogleSheets.GoogleSheetsConnectionDesigner, System.Data.CData.GoogleSheets.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  [ToolboxItem("System.Data.CData.GoogleSheets.GoogleSheetsConnectionToolboxItem, System.Data.CData.GoogleSheets.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  public class GoogleSheetsConnection : ConnectionBase, IDbConnection, IDisposable, ICloneable {
    private GoogleSheetsTransaction _transaction;
    private License license;
    private static readonly object licenseManagerLock;

    /// <summary>
    /// Information about the component.
    /// </summary>
    [DefaultValue("CData ADO.NET Provider for Google Sheets 2019 - www.cdata.example")]
    [Editor(typeof(AboutGoogleSheetsConnectionTypeEditor), typeof(UITypeEditor))]
    [Description("Information about the component. Click to visit the product web page.")]
    [ParenthesizePropertyName(true)]
    public string About {
      get { return "CData ADO.NET Provider for Google Sheets 2019 [Build 7285]"; }
      set { }
    }

    #region Static Constructors
    /// <summary>
    /// Static constructor.
    /// </summary>
    static GoogleSheetsConnection() {
      licenseManagerLock = new object();
      MessageResources.SetLanguage("en");

    }
    #endregion

    #region Constructors
    /// <summary>
    /// Public constructor.
    /// </summary>
    public GoogleSheetsConnection() : this("") { }

    /// <summary>
    /// Destructor.
    /// </summary>
    ~GoogleSheetsConnection() { }
    /// <summary>
    /// Public constructor.
    /// </summary>
    /// <param name="settings">A strongly typed connection options object.</param>
    public GoogleSheetsConnection(GoogleSheetsConnectionStringBuilder settings) : this(settings.ConnectionString, null) { }

    public GoogleSheetsConnection(GoogleSheetsConnectionStringBuilder settings, string rtk) : this(settings.ConnectionString, rtk) { }

    /// <summary>
    /// Public constructor.
    /// </summary>
    /// <param name="connectionString">The connection string to open the connection with.</param>
    public GoogleSheetsConnection(string connectionString) : this(connectionString, null) { }

    internal GoogleSheetsConnectionStringBuilder connString = null;
    private bool rtk_pass = false;
    private int daysLeft = -1;
    public GoogleSheetsConnection(string connectionString, string rtk) {
      this.rawConnectionString = connectionString;

      // OEM key checking
      try {
        // The key name is first found with a cheap case-insensitive substring test, so connection
        // strings that never mention it skip the parse. Any exception from parsing is swallowed,
        // and the constructor then goes on to the runtime-key and licence-manager checks below.
        if (!ErrorContext.IsNullOrEmpty(connectionString) && connectionString.IndexOf("OEMKey", StringComparison.CurrentCultureIgnoreCase) > -1) {
          ConnectionInfoParser parser = new ConnectionInfoParser(connectionString);
          LicenseRecord entry;
          // Entries are read in order and only the first entry whose key matches OEMKey is looked
          // at. Later duplicates of that key are never read.
          while ((entry = parser.Next()) != null) {
            if (ErrorContext.Eq("OEMKey", entry.Key)) {
              string oemKey = entry.Value;
              if (oemKey != null) {
                // An accepted key marks the runtime check as passed and returns at once.
                // Everything below is skipped, including storing a supplied rtk and the
                // LicenseManager validation.
                if (RuntimeLicenseChecker.IsCDataKey(oemKey)) {
                  rtk_pass = true;
                  return;
                }
              }
              // A matching entry with a null value or a rejected key ends the scan. The
              // constructor then falls through to the other checks.
              break;
            }
          }
        }
      } catch (Exception) { }

      // look for RTK
      if (rtk != null) {
        this.rtk = rtk;
        // The key is stored before it is validated, so it stays on the instance even if Validate
        // throws out of the constructor. rtk_pass is set only when Validate returns normally.
        RuntimeLicenseChecker.Validate(14, typeof(GoogleSheetsConnection), rtk, ref daysLeft);
        rtk_pass = true;
      } else
      if (LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {
        // The lock on the LicenseManager type serializes the swap of the process-wide
        // CurrentContext below. Without it, two threads constructing connections could each
        // restore the other's context.
        lock (typeof(LicenseManager)) {
          LicenseContext licenseContext = LicenseManager.CurrentContext;
          try {
            // At runtime the licence is checked against an embedded licence context instead of the
            // ambient one. LockContext stops other code from replacing CurrentContext while the
            // check runs.
            LicenseManager.CurrentContext = new EmbeddedLicenseContext();
            LicenseManager.LockContext(licenseManagerLock);
            LicenseManager.Validate(typeof(GoogleSheetsConnection), this);
          } catch (Exception) {
          } finally {
            // Unlock and restore always run, and in this order. Restoring CurrentContext while it
            // is still locked with this key would be refused by LicenseManager.
            LicenseManager.UnlockContext(licenseManagerLock);
            LicenseManager.CurrentContext = licenseContext;
          }

        }
      } else {
        // At design time no exception is caught, so an invalid licence makes the constructor
        // throw. The returned License is kept in the license field.
        this.license = LicenseManager.Validate(typeof(GoogleSheetsConnection), this);
      }
    }
    private string rtk = null;
    #endregion

    #region Events
    /// <summary>
    /// Occurs when the <see cref="GoogleSheetsConnection"/> receives log info from GoogleSheets.
    /// </summary>
    public event LogEventHandler Log {
      // Handlers are only collected here. Removing the last one also detaches logging from a live
      // handle by passing null.
      add { logHandlers += value; }
      remove {
        logHandlers -= value;

        if (logHandlers == null && connectionHandle != null) {
          connectionHandle.Log(null);
        }
      }
    }

    /// <summary>
    /// Occurs when the <see cref="GoogleSheetsConnection"/> receives the table's schema.
    /// </summary>
    public event SyncTransformEventHandler SyncTransformSchema {
      // Delegate.Combine and Delegate.Remove return null once the last handler is gone, so a null
      // field means there are no subscribers.
      add { syncTransformSchemaHandlers = Delegate.Combine(syncTransformSchemaHandlers, value); }
      remove { syncTransformSchemaHandlers = Delegate.Remove(syncTransformSchemaHandlers, value); }
    }

    /// <summary>
    /// Occurs when the <see cref="GoogleSheetsConnection"/> receives the table's row.
    /// </summary>
    public event SyncTransformEventHandler SyncTransformRow {
      add { syncTransformRowHandlers = Delegate.Combine(syncTransformRowHandlers, value); }
      remove { syncTransformRowHandlers = Delegate.Remove(syncTransformRowHandlers, value); }
    }

    #endregion

    /// <summary>
    /// A runtime license key used to create a connection.
    /// </summary>
    [Browsable(false), DefaultValue(""), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("GoogleSheets"), Description(@"Runtime license key (derived automatically from the development license).")]
    public string RuntimeLicense {
      get {
        // A non-empty key that is already set wins. Otherwise the key is read once through
        // RuntimeLicenseChecker.Read and cached in rtk. A failed read is ignored and returns "".
        if (rtk != null && rtk.Length > 0) return rtk;
        try {
          int num = 0;
          rtk = RuntimeLicenseChecker.Read(14, typeof(GoogleSheetsConnection), ref num);
        } catch (Exception) { }
        return rtk == null ? "" : rtk;
      }
      set {
        // Null and empty values are ignored, so they never clear a key. The value "-" is the only
        // way to reset rtk to null, which makes the next get read the key again.
        if (value != null && value.Length > 0) rtk = value;
        if (value == "-") {
          rtk = null;
        }
      }
    }

    /// <summary>
    /// Checks the product key.
    /// </summary>
    public bool CheckRuntimeLicense {
      get {
        // Only a result of 0 counts as valid. Every other code returns false.
        int valid = RuntimeLicenseChecker.Validate(14, rtk);

        if (valid == 0) {
          return true;
        } else {
          return false;
        }
      }
    }
    #region Public Properties


    /// <summary>
    /// A strongly typed view of the ConnectionString property of the <see cref="DbConnection"/>.
    /// </summary>
    internal override DbConnectionStringBuilder ConnString {
      get {
        // The builder is resolved once and cached. The pool's builder for the same raw string is
        // reused when there is one; otherwise a new builder is parsed. Setting ConnectionString
        // clears this cache through ReleaseConnection.
        if (connString == null) {
          ConnectionStringResult ccsb = ConnectionPoolManager.GetInstance().Lookup(rawConnectionString);
          if (ccsb != null && ccsb.Builder != null) {
            connString = (GoogleSheetsConnectionStringBuilder)ccsb.Builder;
            return connString;
          } else {
            connString = new GoogleSheetsConnectionStringBuilder(rawConnectionString);
            return connString;
          }
        } else {
          return connString;
        }
      }
    }

    /// <summary>
    /// Gets and sets the string used to open the connection.
    /// </summary>
    public override string ConnectionString {
      get {
        // get the strongly typed ConnectionString object
        GoogleSheetsConnectionStringBuilder connectionString = (GoogleSheetsConnectionStringBuilder)ConnString;
        // use it to return the connection string value
        return connectionString.ConnectionString;
      }
      set {
        // The current handle is released before the raw string is replaced, so a later access to
        // DataConnection or ConnString builds from the new string.
        ReleaseConnection();
        rawConnectionString = value;
      }
    }

    /// <summary>
    /// Gets the instance of the <see cref="ConnectionHandle"/> object.
    /// </summary>
    /// <value>The <see cref="ConnectionHandle"/> object of this connection.</value>
    internal override ConnectionHandle DataConnection {
      get {
        // The first access to any member that goes through DataConnection (timeout, catalog)
        // builds the handle, even before Open.
        if (connectionHandle == null)
          Initialize();
        return connectionHandle;
      }
    }

    /// <summary>
    /// Gets the time to wait while trying to establish a connection
    /// before terminating the attempt and generating an error.
    /// </summary>
    public override int ConnectionTimeout {
      get { return DataConnection.GetTimeout(); }
    }

    /// <summary>
    /// Gets the name of the current database or the database to be used after a connection is opened.
    /// </summary>
    /// <value>The name of the current database, or null when there is none.</value>
    public override string Database {
      get {
        String catalog = DataConnection.GetCatalogName();
        // An empty catalog name is reported as null, not as an empty string.
        if (ErrorContext.IsNullOrEmpty(catalog))
          return null;
        return catalog;
      }
    }

    /// <summary>
    /// Gets the name of the data source to which to connect.
    /// </summary>
    /// <value>The product name of the provider.</value>
    public override string DataSource {
      get { return ProviderSettings.ProductName; }
    }

    /// <summary>
    /// Gets a <see cref="DbProviderFactory"/>
    /// object for the provider.
    /// </summary>
    protected override System.Data.Common.DbProviderFactory DbProviderFactory {
      get { return ProviderFactory; }
    }

    /// <summary>
    /// Gets a <see cref="GoogleSheetsProviderFactory" /> object for the provider.
    /// </summary>
    public GoogleSheetsProviderFactory ProviderFactory {
      get { return GoogleSheetsProviderFactory.Instance; }
    }

    /// <summary>
    /// Gets a string containing the version of the provider.
    /// </summary>
    /// <value>The version of the provider.</value>
    public override string ServerVersion {
      get { return "19.0.7285.0"; }
    }

    /// <summary>
    /// Gets the current state of the <see cref="GoogleSheetsConnection"/>.
    /// </summary>
    public override ConnectionState State {
      get {
        // A handle that exists but is not open still reports Closed, so State is Open only after a
        // successful open.
        return (connectionHandle == null || !connectionHandle.IsOpen()) ? ConnectionState.Closed : ConnectionState.Open;
      }
    }
    #endregion

    #region Public Methods

    /// <summary>
    /// Starts a database transaction.
    /// </summary>
    /// <param name="isolationLevel">Specifies the <see cref="IsolationLevel"/> for this transaction.</param>
    /// <returns>An object representing the new transaction.</returns>
    protected override DbTransaction BeginDbTransaction(System.Data.IsolationLevel isolationLevel) {
      return BeginTransaction(isolationLevel);
    }

    public static void RegisterFunction(global::EvdeFen.Sql.IFunction function) {
      FunctionRegistry.Register(function);
    }

    /// <summary>
    /// Begins a database transaction.
    /// </summary>
    /// <param name="isolationLevel">Specifies the isolation level for the transaction. Defaults to <b>IsolationLevel.ReadCommitted</b> if not specified.  This can be any one of the following: <b>IsolationLevel.ReadUncommitted</b>, <b>IsolationLevel.ReadCommitted</b>, <b>IsolationLevel.RepeatableRead</b>, or <b>IsolationLevel.Serializable</b>.</param>
    /// <returns>A <see cref="GoogleSheetsTransaction"/> object representing the new transaction.</returns>
    public new GoogleSheetsTransaction BeginTransaction(System.Data.IsolationLevel isolationLevel) {
      // When the configuration does not enable transactions, a transaction object is still
      // returned, without opening the connection or sending anything to the handle.
      if (ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(global::EvdeFen.Sql.DbOptions.SupportTransaction, false)) {
        try {
          // need to make sure connection is open
          if (State != ConnectionState.Open)
            this.Open();
          // open the transaction
          connectionHandle.Execute((int)isolationLevel);
          // The isolation level is passed to the handle as its integer value, and the transaction
          // stays open until the returned transaction commits or rolls back. Failures are
          // translated, and the _transaction field is not replaced when this throws.
        } catch (Exception ex) {
          throw ExceptionTranslator.Translate(ex);
        }
        // Only the most recent transaction is tracked. Close disposes this one.
        this._transaction = new GoogleSheetsTransaction(this, isolationLevel);

      } else {
        this._transaction = new GoogleSheetsTransaction(this);
      }

      // The previous _transaction is overwritten without being disposed.
      return this._transaction;
    }

    /// <summary>
    /// Enlists in the specified transaction as a distributed transaction.
    /// </summary>
    /// <param name="transaction"></param>
    public override void EnlistTransaction(Transaction transaction) {
    }

    /// <summary>
    /// The ChangeDatabase method is not supported. Calling it has no effect.
    /// </summary>
    /// <param name="databaseName">The name of the database to use instead of the current database.</param>
    public override void ChangeDatabase(string databaseName) {
    }

    /// <summary>
    /// Closes the connection to the database. This is the preferred method of closing any open connection.
    /// </summary>
    public override void Close() {
      try {
        // The tracked transaction is disposed before the base close, so it is gone before the
        // handle goes away.
        if (this._transaction != null) {
          this._transaction.Dispose();
          this._transaction = null;
        }
        // State is sampled before and after the base close. StateChange fires only when the state
        // really changed, so closing a closed connection raises no event.
        ConnectionState originalState = State;
        base.Close();
        if (originalState != State)
          OnStateChange(new StateChangeEventArgs(originalState, State));
      } catch (Exception ex) {
        throw ExceptionTranslator.Translate(ex);
      }
    }

    /// <summary>
    /// Creates and returns a <see cref="DbCommand"/> object associated with the <see cref="GoogleSheetsConnection"/>.
    /// </summary>
    /// <returns>A <see cref="GoogleSheetsCommand"/> object.</returns>
    protected override System.Data.Common.DbCommand CreateDbCommand() {
      return new GoogleSheetsCommand("", this);
    }

    /// <summary>
    /// Creates and returns a <see cref="GoogleSheetsCommand"/> object associated with the <see cref="GoogleSheetsConnection"/>.
    /// </summary>
    /// <returns>A <see cref="GoogleSheetsCommand"/> object.</returns>
    public new GoogleSheetsCommand CreateCommand() {
      return new GoogleSheetsCommand("", this);
    }

    /// <summary>
    /// Opens a database connection with the settings specified by the ConnectionString.
    /// </summary>
    public override void Open() {
      // Opening an open connection does nothing and raises no StateChange.
      if (this.State == ConnectionState.Open)
        return; //don't try to reopen, this is a no-op


      try {
        // Properties are built from the connection string only when the pool has no entry for this
        // raw string. A pooled entry supplies its own settings.
        ConnectionStringResult csb = ConnectionPoolManager.GetInstance().Lookup(rawConnectionString);
        if (csb == null) {
          InitializeProperties();
        }
        ConnectionState originalState = State;
        base.Open();
        if (originalState != State)
          OnStateChange(new StateChangeEventArgs(originalState, State));
      } catch (System.ArgumentException) {
        // ArgumentException and DbException pass through unchanged. Every other exception is
        // translated into the provider's exception type.
        throw;
      } catch (System.Data.Common.DbException) {
        throw;
      } catch (Exception ex) {
        throw ExceptionTranslator.Translate(ex);
      }
    }
    #endregion

    #region Connection-Specific Methods

    /// <summary>
    /// Initializes the <see cref="ConnectionHandle"/> object by constructing the native data
    /// connection.
    /// </summary>
    internal override void Initialize() {
      // The property table has to be filled before the handle is created, because the handle is
      // given that table as its property provider.
      InitializeProperties();

      // create the data connection instance
      connectionHandle = new DataConnectionCore(ProviderSettings.FrameworkDescription);
      // The handle gets the same connectionProperties instance. Later entries added through
      // SetConnectionProperty therefore reach a handle created before them.
      connectionHandle.SetConnectionPropertyProvider(connectionProperties);
    }

    internal void ValidateRuntimeLicense() {
      // This runs only while no earlier check has passed. After any path completes, rtk_pass stays
      // true and later calls do nothing.
      if (!rtk_pass) {
        // A key from the connection string is used only when no key was set on the instance, so an
        // rtk from the constructor or the RuntimeLicense setter wins. This needs connString to be
        // resolved already.
        if (!string.IsNullOrEmpty(connString.RTK) && string.IsNullOrEmpty(rtk)) {
          rtk = connString.RTK;
        }
        if (TrialLicenseChecker.Available()) {
          TrialLicenseChecker.Validate(14, typeof(GoogleSheetsConnection), rtk, ref daysLeft);
          // limit the rows to 50 during the last 30 trial days
          if (daysLeft > 0 && daysLeft <= 30) {
            connectionHandle.TrialVersionRowsLimit = 50;
          } else {
            connectionHandle.TrialVersionRowsLimit = connectionHandle.GetConnectionPropertyAsInt("TrialVersionRowsLimit", connectionHandle.TrialVersionRowsLimit);
          }
        } else {
          // Without the trial checker, an OEMKey property that passes IsCDataKey skips validation.
          // A missing key or a rejected one both run the runtime-key check.
          String key = connectionHandle.GetConnectionProperty("OEMKey");
          if (!ErrorContext.IsNullOrEmpty(key)) {
            if (!RuntimeLicenseChecker.IsCDataKey(key)) {
              RuntimeLicenseChecker.Validate(14, typeof(GoogleSheetsConnection), rtk, ref daysLeft);
            }
          } else {
            RuntimeLicenseChecker.Validate(14, typeof(GoogleSheetsConnection), rtk, ref daysLeft);
          }
        }

        // This line is reached only when no check threw. An exception leaves rtk_pass false, so
        // the whole check runs again on the next call.
        rtk_pass = true;
      }

    }

    /// <summary>
    /// Gets the result of the last operation.
    /// </summary>
    /// <returns></returns>
    public Hashtable GetLastResult() {
      return LastResultTable();
    }

    /// <summary>
    /// TestConnection
    /// </summary>
    public void TestConnection() {
      TestConnectionImpl();
    }

    /// <summary>
    /// Sets the value of the connection property.
    /// </summary>
    /// <param name="name">Name of the connection property</param>
    /// <param name="value">Value of the connection property</param>
    public void SetConnectionProperty(string name, object value) {
      // Names are normalized the same way as in InitializeProperties, so lookups match. Add on a
      // Hashtable throws when the name already exists, so each property can be set only once, and
      // a default already loaded by InitializeProperties cannot be replaced this way.
      connectionProperties.Add(ErrorContext.SpacelessNormalize(name), value);
      // Only names beginning with "_modify_" reach a handle that already exists, as strings. The
      // prefix test uses the raw name, not the normalized one.
      if (connectionHandle != null && name.StartsWith("_modify_"))
        connectionHandle.SetConnectionProperty(ErrorContext.SpacelessNormalize(name), String.Concat(value));
    }

    /// <summary>
    /// Gets the schema for this IDbConnection object.
    /// </summary>
    public override DataTable GetSchema() {
      // With no argument, the MetaDataCollections collection is returned, which lists the
      // collections that can be asked for.
      return GetSchema(SchemaCollections.MetaDataCollections);
    }

    /// <summary>
    /// Gets the schema (sometimes referred to as "collection") for this IDbConnection object.
    /// </summary>
    public override DataTable GetSchema(string collection) {
      return GetSchema(collection, null);
    }

    /// <summary>
    /// Gets the schema (sometimes referred to as "collection") for this IDbConnection object, based on the restrictions supplied.
    /// </summary>
    public override DataTable GetSchema(string collection, string[] restrictions) {
      try {
        // DbException passes through unchanged. Any other exception is translated.
        return GetSchemaImpl(collection, restrictions);
      } catch (DbException) {
        throw;
      } catch (System.Exception ex) {
        throw ExceptionTranslator.Translate(ex);
      }
    }

    /// <summary>
    /// Sets a configuration option
    /// </summary>
    public string Config(string config) {
      ConfigRequest request = new ConfigRequest(config);
      string result = ConfigImplementation(request);
      return result;
    }

    /**
    * Clears the connection pool blocking all connections on it.
    */
    public static void ClearPool(GoogleSheetsConnection connection) {
      if (connection != null) {
        // The pool is keyed by the raw connection string, so only connections opened with exactly
        // the same string are cleared. A null connection does nothing.
        ConnectionPoolManager.GetInstance().ClearPool(connection.rawConnectionString);
      }
    }

    /**
    * Clean all connection pool.
    */
    public static void ClearAllPools() {
      ConnectionPoolManager.GetInstance().ClearAll();
    }

    /// <summary>
    /// Clones this connection
    /// </summary>
    public object Clone() {
      // The clone takes the normalized string from the builder, not the raw one, plus the current
      // rtk field. It can therefore land in a different pool entry from the source.
      return new GoogleSheetsConnection(ConnectionString, rtk);
    }

    /// <summary>
    /// Sets schema definition.
    /// </summary>
    /// <param name="schemaDefinition"></param>
    public void SetSchemaDefinition(ISchemaDefinition schemaDefinition) {
      // DataConnection builds the handle when there is none yet. Passing null clears the definition on the handle.
      if (schemaDefinition != null) {
        DataConnection.SchemaDefinitionImpl(new SchemaDefinitionAdapter(schemaDefinition));
      } else {
        DataConnection.SchemaDefinitionImpl(null);
      }
    }

    public List<global::EvdeFen.Sql.SQLWarning> GetWarnings() {
      List<global::EvdeFen.Sql.SQLWarning> warnings = null;
      return warnings;
    }

    public void ClearWarnings() {
      //do nothing
    }
    #endregion

    #region Internal Properties

    /// <summary>
    /// Each setting is added only when its normalized name is missing, so values set earlier
    /// through SetConnectionProperty win over the builder's values. Calling this again after Open
    /// or Initialize adds nothing for these names.
    /// </summary>
    private void InitializeProperties() {
      // Get the strongly typed ConnectionString object
      GoogleSheetsConnectionStringBuilder options = (GoogleSheetsConnectionStringBuilder)ConnString;

      // If we already have an initialized property set, don't
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("APIKey")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("APIKey"), options.APIKey.ToString());
      // Every builder value is stored as its ToString() result, so the handle reads all of them as
      // strings and converts them itself.
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("AutoAdjustRange")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("AutoAdjustRange"), options.AutoAdjustRange.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("AutoCache")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("AutoCache"), options.AutoCache.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("CacheConnection")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("CacheConnection"), options.CacheConnection.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("CacheLocation")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("CacheLocation"), options.CacheLocation.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("CacheMetadata")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("CacheMetadata"), options.CacheMetadata.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("CacheProvider")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("CacheProvider"), options.CacheProvider.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("CacheTolerance")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("CacheTolerance"), options.CacheTolerance.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ConnectionLifeTime")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ConnectionLifeTime"), options.ConnectionLifeTime.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("DateTimeRenderOption")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("DateTimeRenderOption"), options.DateTimeRenderOption.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("DefineTables")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("DefineTables"), options.DefineTables.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("DeleteRowOrColumn")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("DeleteRowOrColumn"), options.DeleteRowOrColumn.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("FirewallPassword")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("FirewallPassword"), options.FirewallPassword.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("FirewallPort")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("FirewallPort"), options.FirewallPort.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("FirewallServer")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("FirewallServer"), options.FirewallServer.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("FirewallType")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("FirewallType"), options.FirewallType.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("FirewallUser")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("FirewallUser"), options.FirewallUser.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("FolderId")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("FolderId"), options.FolderId.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("FolderName")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("FolderName"), options.FolderName.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Header")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Header"), options.Header.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("InitiateOAuth")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("InitiateOAuth"), options.InitiateOAuth.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("InsertDataOption")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("InsertDataOption"), options.InsertDataOption.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Location")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Location"), options.Location.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Logfile")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Logfile"), options.Logfile.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("MaxLogFileCount")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("MaxLogFileCount"), options.MaxLogFileCount.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("MaxLogFileSize")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("MaxLogFileSize"), options.MaxLogFileSize.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("MaxRows")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("MaxRows"), options.MaxRows.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("NullValueMode")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("NullValueMode"), options.NullValueMode.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthAccessToken")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthAccessToken"), options.OAuthAccessToken.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthClientId")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthClientId"), options.OAuthClientId.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthClientSecret")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthClientSecret"), options.OAuthClientSecret.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthJWTCert")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthJWTCert"), options.OAuthJWTCert.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthJWTCertPassword")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthJWTCertPassword"), options.OAuthJWTCertPassword.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthJWTCertSubject")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthJWTCertSubject"), options.OAuthJWTCertSubject.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthJWTCertType")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthJWTCertType"), options.OAuthJWTCertType.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthJWTIssuer")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthJWTIssuer"), options.OAuthJWTIssuer.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthJWTSubject")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthJWTSubject"), options.OAuthJWTSubject.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthRefreshToken")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthRefreshToken"), options.OAuthRefreshToken.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthSettingsLocation")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthSettingsLocation"), options.OAuthSettingsLocation.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("OAuthVerifier")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("OAuthVerifier"), options.OAuthVerifier.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Offline")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Offline"), options.Offline.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Orientation")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Orientation"), options.Orientation.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Other")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Other"), options.Other.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("PageSize")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("PageSize"), options.PageSize.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("PercentageToDecimal")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("PercentageToDecimal"), options.PercentageToDecimal.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("PoolIdleTimeout")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("PoolIdleTimeout"), options.PoolIdleTimeout.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("PoolMaxSize")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("PoolMaxSize"), options.PoolMaxSize.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("PoolMinSize")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("PoolMinSize"), options.PoolMinSize.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("PoolWaitTime")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("PoolWaitTime"), options.PoolWaitTime.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("PrimaryKeyIdentifier")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("PrimaryKeyIdentifier"), options.PrimaryKeyIdentifier.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ProxyAuthScheme")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ProxyAuthScheme"), options.ProxyAuthScheme.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ProxyAutoDetect")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ProxyAutoDetect"), options.ProxyAutoDetect.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ProxyExceptions")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ProxyExceptions"), options.ProxyExceptions.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ProxyPassword")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ProxyPassword"), options.ProxyPassword.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ProxyPort")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ProxyPort"), options.ProxyPort.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ProxyServer")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ProxyServer"), options.ProxyServer.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ProxySSLType")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ProxySSLType"), options.ProxySSLType.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ProxyUser")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ProxyUser"), options.ProxyUser.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("PseudoColumns")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("PseudoColumns"), options.PseudoColumns.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Readonly")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Readonly"), options.Readonly.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("RowScanDepth")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("RowScanDepth"), options.RowScanDepth.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("RTK")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("RTK"), options.RTK.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ShowEmptyRows")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ShowEmptyRows"), options.ShowEmptyRows.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ShowTrashedFiles")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ShowTrashedFiles"), options.ShowTrashedFiles.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Spreadsheet")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Spreadsheet"), options.Spreadsheet.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("SSLServerCert")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("SSLServerCert"), options.SSLServerCert.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("SupportEnhancedSQL")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("SupportEnhancedSQL"), options.SupportEnhancedSQL.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Tables")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Tables"), options.Tables.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("TeamDriveSupport")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("TeamDriveSupport"), options.TeamDriveSupport.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Timeout")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Timeout"), options.Timeout.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("TypeDetectionScheme")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("TypeDetectionScheme"), options.TypeDetectionScheme.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("UseConnectionPooling")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("UseConnectionPooling"), options.UseConnectionPooling.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("UseSimpleNames")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("UseSimpleNames"), options.UseSimpleNames.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ValueInputOption")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ValueInputOption"), options.ValueInputOption.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("ValueRenderOption")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("ValueRenderOption"), options.ValueRenderOption.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Verbosity")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Verbosity"), options.Verbosity.ToString());
      if (!connectionProperties.ContainsKey(ErrorContext.SpacelessNormalize("Views")))
        connectionProperties.Add(ErrorContext.SpacelessNormalize("Views"), options.Views.ToString());
      // add any undocumented properties to the ConnectionStringSettings
      foreach (KeyValuePair<string, string> item in options.UndocumentedProperties) {

        // Undocumented properties are added without the ContainsKey guard that the named settings
        // use, so a name that is already present makes Hashtable.Add throw. This also happens when
        // Initialize runs after Open has already filled the table.
        connectionProperties.Add(ErrorContext.SpacelessNormalize(item.Key), item.Value);
      }
    }

    #endregion

  }
}
