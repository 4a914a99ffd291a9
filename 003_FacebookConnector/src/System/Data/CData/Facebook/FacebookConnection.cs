/*
 * Provides an ADO.NET connection whose constructor first settles how the instance is licensed,
 * then builds a provider session only when it is first needed. ConnString parses the connection
 * string once and caches it, reusing builder settings already held by a ConnectionPools entry for
 * the same string. InitializeProperties copies the builder values into connectionProperties, and
 * Initialize creates the session and configures it with them. DataConnection, Open,
 * BeginTransaction and SetSchemaDefinition all work through the shared session field.
 * FacebookConnectionExtraValues is the LicenseProvider named on the class, and its GetLicense can
 * write a saved key back into the connection's RuntimeLicense.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using System.Threading;

using FacebookConnector;

using EvdeFen.Sql;

namespace System.Data.CData.Facebook {
  /// <summary>
  /// The FacebookConnection enables you to open a connection to Facebook data.
  /// </summary>
  [LicenseProvider(typeof(FacebookConnectionExtraValues))]
  [ToolboxItem("System.Data.CData.Facebook.FacebookConnectionToolboxItem, System.Data.CData.Facebook.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  [Designer("System.Data.CData.Facebook.FacebookConnectionDesigner, System.Data.CData.Facebook.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  public class FacebookConnection : ConnectionBase, IDbConnection, IDisposable, ICloneable {
    /// <summary>
    /// Runtime license key. The constructor, the RuntimeLicense property or ValidateLicense can set
    /// it; ValidateLicense copies the RTK setting only when this is still empty. Clone passes it to
    /// the copy.
    /// </summary>
    private string rtk;
    /// <summary>
    /// Latest transaction from BeginTransaction. Each call replaces it, and Close disposes it and
    /// clears the field.
    /// </summary>
    private FacebookTransaction _transaction;
    [ParenthesizePropertyName(true)]
    [DefaultValue("CData ADO.NET Provider for Facebook 2019 - www.provider-vendor.example")]
    [Editor(typeof(AboutFacebookConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    [Description("Information about the component. Click to visit the product web page.")]
    public string About {
      get {
        string value0 = "CData ADO.NET Provider for Facebook 2019 [Build 7285]";
        return value0;
      }
      // The empty setter discards any assigned value, so About always reads the fixed text.
      set {}
    }
    /// <summary>
    /// Holds the License returned by LicenseManager.Validate when the constructor runs outside
    /// runtime usage mode.
    /// </summary>
    private System.ComponentModel.License lob;
    /// <summary>
    /// Key for LicenseManager.LockContext and UnlockContext, which must receive the same object, so
    /// one static instance is shared by every connection.
    /// </summary>
    private static readonly Object licenseManagerLock;
    /// <summary>
    /// Runs once before the type is first used, creating the lock key and setting localization to
    /// English.
    /// </summary>
    static FacebookConnection() {
      licenseManagerLock = new Object();
      Localization.SetLanguage("en");

    }

    ///<summary>
    /// Initializes a new instance of the <see cref="FacebookConnection"/> class.
    /// </summary>
    public FacebookConnection() : this("") {
    }

    ~FacebookConnection() {
    }

    ///<summary>
    /// Initializes a new instance of the <see cref="FacebookConnection"/> class.
    /// </summary>
    public FacebookConnection(FacebookConnectionStringBuilder settings) : this(settings.ConnectionString, null) {
    }

    ///<summary>
    /// Initializes a new instance of the <see cref="FacebookConnection"/> class.
    /// </summary>
    public FacebookConnection(FacebookConnectionStringBuilder settings, string rtk) : this(settings.ConnectionString, rtk) {
    }

    ///<summary>
    /// Initializes a new instance of the <see cref="FacebookConnection"/> class.
    /// </summary>
    public FacebookConnection(string connectionString) : this(connectionString, null) {
    }

    /// <summary>
    /// Cached parse of the connection string. Null means ConnString must parse again, and the
    /// ConnectionString setter forces that.
    /// </summary>
    internal FacebookConnectionStringBuilder connString = null;
    /// <summary>
    /// Becomes true once licensing has passed: through an OEM key in the string, an explicit rtk
    /// argument, or ValidateLicense. ValidateLicense does nothing while it is true.
    /// </summary>
    private bool rtk_pass = false;
    /// <summary>
    /// Written by reference by the key validators and -1 until one of them does. ValidateLicense
    /// checks it against the range 1 to 30.
    /// </summary>
    private int daysLeft = -1;
    ///<summary>
    /// Initializes a new instance of the <see cref="FacebookConnection"/> class.
    /// </summary>
    public FacebookConnection(string connectionString, string rtk) {
      // Stored before any licensing work, so ConnString and Open can look up pooled settings by
      // this exact string.
      connectionStringValue = connectionString;
      try {
        // The case-insensitive substring test avoids parsing strings that hold no OEMKey text. The
        // loop stops at the first OEMKey pair. Only a value that IsOemKey accepts sets rtk_pass
        // and returns early, which skips every check below; any other value breaks out and
        // continues.
        if (!Strings.IsNullOrEmpty(connectionString) && (connectionString.IndexOf("OEMKey", StringComparison.CurrentCultureIgnoreCase) > -1)) {
          ConnectionStringParser connectionStringSettings = new ConnectionStringParser(connectionString);
          ConnectionStringPair connectionStringSetting;
          while ((connectionStringSetting = connectionStringSettings.Next()) != null) {
            if (Strings.EqualsIgnoreCase("OEMKey", connectionStringSetting.Name)) {
              string key = connectionStringSetting.Value;
              if ((key != null) && LicenseKeyStore.IsOemKey(key)) {
                rtk_pass = true;
                return;
              }
              break;
            }
          }
        }
      }
      catch (Exception) {
      }

      // An explicit key is stored and validated with LicenseKeyStore, and rtk_pass is set only
      // after ValidateKey returns.
      if (rtk != null) {
        this.rtk = rtk;
        LicenseKeyStore.ValidateKey(13, typeof(FacebookConnection), rtk, ref daysLeft);
        rtk_pass = true;
      }
      else if (LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {
        lock (typeof(LicenseManager)) {
          LicenseContext licenseContext = LicenseManager.CurrentContext;
          try {
            LicenseManager.CurrentContext = new EmbeddedLicenseContext();
            LicenseManager.LockContext(licenseManagerLock);
            LicenseManager.Validate(typeof(FacebookConnection), this);
          }
          catch (Exception) {
          }
          finally {
            LicenseManager.UnlockContext(licenseManagerLock);
            LicenseManager.CurrentContext = licenseContext;
          }
        }
      }
      else {
        // Outside runtime mode, for example in a designer, any exception from Validate is not
        // caught and reaches the caller.
        lob = LicenseManager.Validate(typeof(FacebookConnection), this);
      }
    }

    ///<summary>
    /// Logging event.
    /// </summary>
    public event ConnectionBase.LogEventHandler Log {
      add {
        logHandler += value;
      }
      remove {
        logHandler -= value;
        // When the last handler is removed, the session's listener is cleared so it stops
        // reporting to this connection.
        if ((logHandler == null) && (session != null)) {
          ((ConnectionSession)session).SetListener(null);
        }
      }
    }

    ///<summary>
    /// Event data sync
    /// </summary>
    public event SyncTransformEventHandler SyncTransformSchema {
      add {
        // Delegate.Combine and Delegate.Remove maintain the multicast list. Removing a handler
        // that was never added leaves the list unchanged.
        syncTransformSchemaHandler = (SyncTransformEventHandler)Delegate.Combine(syncTransformSchemaHandler, value);
      }
      remove {
        syncTransformSchemaHandler = (SyncTransformEventHandler)Delegate.Remove(syncTransformSchemaHandler, value);
      }
    }

    ///<summary>
    /// Event data sync
    /// </summary>
    public event SyncTransformEventHandler SyncTransformRow {
      add {
        syncTransformRowHandler = (SyncTransformEventHandler)Delegate.Combine(syncTransformRowHandler, value);
      }
      remove {
        syncTransformRowHandler = (SyncTransformEventHandler)Delegate.Remove(syncTransformRowHandler, value);
      }
    }

    /// <summary>
    /// The runtime license key.
    /// </summary>
    [Browsable(false)]
    [DefaultValue("")]
    [Description("Runtime license key (derived automatically from the development license).")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Category("Facebook")]
    public string RuntimeLicense {
      get {

        // A non-empty stored key is returned as is. Otherwise a key is requested from
        // LicenseKeyStore and cached in rtk; errors are ignored, and an empty string is returned
        // when no key is obtained.
        if ((rtk != null) && (rtk.Length > 0)) {
          return rtk;
        }
        int licenseOutcome = 0;
        try {
          rtk = LicenseKeyStore.GetRuntimeKey(13, typeof(FacebookConnection), ref licenseOutcome);
        }
        catch (Exception) {
        }

        return rtk == null ? "" : rtk;
      }
      set {
        // Null or empty values leave the key unchanged.
        if ((value != null) && (value.Length > 0)) {
          rtk = value;
        }
        // The value "-" clears the key. Because "-" is non-empty, the first check stores it and
        // this one then replaces it with null.
        if (value == "-") {
          rtk = null;
        }
      }
    }

    public bool CheckRuntimeLicense {
      get {
        // True only when CheckKey returns 0 for the current rtk; any other return code gives
        // false.
        int returnValue = LicenseKeyStore.CheckKey(13, rtk);
        if (returnValue == 0) {
          return true;
        } else {
          return false;
        }
      }
    }

    internal override DbConnectionStringBuilder ConnString {
      get {
        // Settings in a pool entry for the same string are reused instead of parsed again, and the
        // cast requires them to be a FacebookConnectionStringBuilder. With no usable entry, the
        // raw string is parsed.
        if (connString == null) {
          ConnectionInfo connectionStringSettings = ConnectionPools.GetInstance().Find(connectionStringValue);
          if ((connectionStringSettings != null) && (connectionStringSettings.Settings != null)) {
            connString = (FacebookConnectionStringBuilder)connectionStringSettings.Settings;
            return connString;
          }
          connString = new FacebookConnectionStringBuilder(connectionStringValue);
          return connString;
        }
        return connString;
      }
    }

    public override string ConnectionString {
      get {
        // Returns the string as the builder produces it, which may differ in form from the string
        // that was passed in.
        FacebookConnectionStringBuilder builder = (FacebookConnectionStringBuilder)ConnString;
        return builder.ConnectionString;
      }
      set {
        // The session is dropped before the new string is stored, and the cached connString is
        // cleared so ConnString parses the new string.
        ResetSession();
        connectionStringValue = value;
        connString = null;
      }
    }

    internal override ConnectionSession DataConnection {
      get {
        // Creating the session on first access lets ConnectionTimeout, Database and
        // SetSchemaDefinition work before Open.
        if (session == null) {
          Initialize();
        }
        return session;
      }
    }

    public override int ConnectionTimeout {
      get {
        int value0 = DataConnection.GetConnectionTimeout();
        return value0;
      }
    }

    public override string Database {
      get {
        string value0 = DataConnection.GetCatalogName();
        // An empty catalog name is reported as null.
        if (Strings.IsNullOrEmpty(value0)) {
          return null;
        }
        return value0;
      }
    }

    public override string DataSource {
      get {
        // Reports the fixed product title rather than a server address.
        string value0 = ProviderSettings.ProductTitle;
        return value0;
      }
    }

    protected override DbProviderFactory DbProviderFactory {
      get {
        // The provider factory is the shared FacebookProviderFactory.Instance, so every connection
        // reports the same factory.
        DbProviderFactory value0 = ProviderFactory;
        return value0;
      }
    }

    public FacebookProviderFactory ProviderFactory {
      get {
        FacebookProviderFactory value0 = FacebookProviderFactory.Instance;
        return value0;
      }
    }

    public override string ServerVersion {
      get {
        string value0 = "19.0.7285.0";
        return value0;
      }
    }

    public override ConnectionState State {
      get {
        // Open only when a session exists and reports itself open; without a session the state is
        // Closed.
        ConnectionState value0 = ((session != null) && ((ConnectionSession)session).IsOpen()) ? ConnectionState.Open : ConnectionState.Closed;
        return value0;
      }
    }

    protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) {
      // DbConnection.BeginTransaction routes here, so the base API and the typed one share the
      // SupportTransaction check.
      DbTransaction value0 = (DbTransaction)BeginTransaction(isolationLevel);
      return value0;
    }

    /// <summary>
    /// Register a custom SQL function.
    /// </summary>
    public static void RegisterFunction(global::EvdeFen.Sql.IFunction function) {
      // Registration goes to the static FunctionRegistry and is not tied to any connection
      // instance.
      FunctionRegistry.Register(function);
    }

    public FacebookTransaction BeginTransaction(IsolationLevel isolationLevel) {
      // With the SupportTransaction option off, which is its default, a FacebookTransaction is
      // created without opening or touching the session. With it on, the connection opens if
      // needed, the isolation level is passed to the session as its integer enum value before
      // StartTransaction, and failures are unwrapped by ErrorMessages. Either way the new
      // transaction replaces _transaction.
      if (ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(DbOptions.SupportTransaction, false)) {
        try {
          if (State != ConnectionState.Open) {
            Open();
          }
          ((ConnectionSession)session).SetIsolationLevel((int)isolationLevel);
          session.StartTransaction();
        }
        catch (Exception ex) {
          throw ErrorMessages.UnwrapException(ex);
        }
        _transaction = new FacebookTransaction(this, isolationLevel);
      }
      else {
        _transaction = new FacebookTransaction(this);
      }
      return _transaction;
    }

    public override void EnlistTransaction(System.Transactions.Transaction transaction) {
    }

    public override void ChangeDatabase(string databaseName) {

    }

    public override void Close() {
      try {
        // A pending transaction is disposed before the session closes.
        if (_transaction != null) {
          _transaction.Dispose();
          _transaction = null;
        }
        ConnectionState oldState = State;
        base.Close();
        // StateChange is raised only when the state really changed, so closing an already closed
        // connection raises nothing.
        if (oldState != State) OnStateChange(new StateChangeEventArgs(oldState, State));
      }
      catch (Exception ex) {
        throw ErrorMessages.UnwrapException(ex);
      }
    }

    protected override DbCommand CreateDbCommand() {
      // Commands start with empty text and are bound to this connection.
      DbCommand value0 = (DbCommand)new FacebookCommand("", this);
      return value0;
    }

    /// <summary>
    /// new hides the base CreateCommand with a typed result; it builds the same command as
    /// CreateDbCommand.
    /// </summary>
    public new FacebookCommand CreateCommand() {
      FacebookCommand value0 = new FacebookCommand("", this);
      return value0;
    }


    public override void Open() {
      // Returns at once when already open, without raising StateChange.
      if (State == ConnectionState.Open) {
        return;
      }
      try {
        ConnectionInfo connectionStringSettings = ConnectionPools.GetInstance().Find(connectionStringValue);
        // Properties are gathered before base.Open only when no pool entry exists for the exact
        // connection string.
        if (connectionStringSettings == null) {
          InitializeProperties();
        }
        ConnectionState oldState = State;
        base.Open();
        if (oldState != State) {
          OnStateChange(new StateChangeEventArgs(oldState, State));
        }
      }
      catch (ArgumentException) {
        throw;
      }
      catch (DbException) {
        throw;
      }
      catch (Exception ex) {
        throw ErrorMessages.UnwrapException(ex);
      }
    }

    internal override void Initialize() {
      // Properties must be filled before Configure, which receives the whole set. Calling
      // Initialize again replaces the session with a new one.
      InitializeProperties();
      session = new DefaultProviderConnection(ProviderSettings.FrameworkDescription);
      session.Configure(connectionProperties);
    }

    internal void ValidateLicense() {
      // Work happens only while rtk_pass is false, and it needs connString and session to exist.
      // The RTK setting from the connection string is used only when no rtk is set yet.
      if (!rtk_pass) {
        if (!String.IsNullOrEmpty(connString.RTK) && String.IsNullOrEmpty(rtk)) {
          rtk = connString.RTK;
        }

        if (LicenseValidator.IsTrustedCaller()) {
          LicenseValidator.ValidateLicenseKey(13, typeof(FacebookConnection), rtk, ref daysLeft);
          // When daysLeft is between 1 and 30, for example 12, RowLimit becomes 50. A value of 0,
          // a negative value or one above 30 reads TrialVersionRowsLimit, with the current
          // RowLimit as the fallback.
          if ((daysLeft > 0) && (daysLeft <= 30)) {
              session.RowLimit = 50;
          } else {
              session.RowLimit = session.GetIntProperty("TrialVersionRowsLimit", session.RowLimit);
          }
        }
        else {
          // Other callers skip validation only when the OEMKey property holds a key that IsOemKey
          // accepts. An empty OEMKey and an unrecognized one both lead to ValidateKey.
          var properties = session.GetConnectionProperty("OEMKey");
          if (!Strings.IsNullOrEmpty(properties)) {
            if (!LicenseKeyStore.IsOemKey(properties)) {
              LicenseKeyStore.ValidateKey(13, typeof(FacebookConnection), rtk, ref daysLeft);
            }
          } else {
            LicenseKeyStore.ValidateKey(13, typeof(FacebookConnection), rtk, ref daysLeft);
          }
        }
        // Set only when the checks above return without throwing, so later calls return at once.
        rtk_pass = true;
      }
    }

    ///<summary>
    /// Returns the results of the last executed command.
    /// </summary>
    /// <returns>
    /// A Hashtable object containing the Command execution results.
    /// </returns>
    public Hashtable GetLastResult() {
      Hashtable value0 = BuildLastResult();
      return value0;
    }

    ///<summary>
    /// Test the connection using the current settings.
    /// </summary>
    public void TestConnection() {
      VerifyConnection();
    }

    ///<summary>
    /// Sets a connection property.
    /// </summary>
    /// <remarks>
    /// Calling SetConnectionProperty overrides the value set in the connection string.
    /// </remarks>
    /// <param name="name">Connection property name.</param>
    /// <param name="value">Connection property value.</param>
    public void SetConnectionProperty(string name, object value) {

      // Names are normalized to match the keys InitializeProperties checks. A value set before the
      // session is built overrides the connection string, because InitializeProperties skips keys
      // already present.
      connectionProperties.Set(Strings.NormalizeName(name), value);

      // Only names starting with "_modify_" are pushed to an existing session, and they are sent
      // as strings; string.Concat turns a null value into an empty string.
      if (session != null && name.StartsWith("_modify_")) {
        session.SetConnectionProperty(Strings.NormalizeName(name), string.Concat(value));
      }
    }

    ///<summary>
    /// Returns the schema table for the current connection.
    /// </summary>
    /// <returns>
    /// A DataTable that contains the schema for the given connection.
    /// </returns>
    public override DataTable GetSchema() {
      // Uses the MetaDataCollections collection, which the next overload then passes on with null
      // restrictions.
      DataTable value0 = GetSchema(SchemaCollectionNames.MetaDataCollections);
      return value0;
    }

    ///<summary>
    /// Returns the schema table for the current connection and requested collection.
    /// </summary>
    /// <returns>
    /// A DataTable that contains the schema for the given connection.
    /// </returns>
    public override DataTable GetSchema(string collection) {
      DataTable value0 = GetSchema(collection, null);
      return value0;
    }

    ///<summary>
    /// Returns the schema table for the current connection and requested collection.
    /// </summary>
    /// <returns>
    /// A DataTable that contains the schema for the given connection.
    /// </returns>
    public override DataTable GetSchema(string collection, string[] restrictions) {
      try {
        // DbException passes through unchanged; other exceptions are unwrapped by ErrorMessages.
        return LoadSchema(collection, restrictions);
      }
      catch (DbException) {
        throw;
      }
      catch (Exception ex) {
        throw ErrorMessages.UnwrapException(ex);
      }
    }

    ///<summary>
    /// Applies the specified configuration.
    /// </summary>
    public string Config(string config) {
      // Parses the text with ConfigReader and returns whatever ApplyConfig reports.
      ConfigReader configReader = new ConfigReader(config); return ApplyConfig(configReader);
    }

    ///<summary>
    /// Clears connection pool.
    /// </summary>
    /// <remarks>
    /// <para>Calling <b>ClearPool</b> clears connection pool.</para>
    /// </remarks>
    public static void ClearPool(FacebookConnection connection) {
      // Pools are keyed by the raw connection string, so only the pool for this connection's exact
      // string is cleared. A null connection is ignored.
      if (connection != null) {
        ConnectionPools.GetInstance().ClearPool(connection.connectionStringValue);
      }
    }

    ///<summary>
    /// Clear all connection pools.
    /// </summary>
    /// <remarks>
    /// <para>Calling <b>ClearAllPools</b> clears all connection pools.</para>
    /// </remarks>
    public static void ClearAllPools() {
      // Clears every pool held by the shared ConnectionPools instance.
      ConnectionPools.GetInstance().ClearAll();
    }

    public object Clone() {
      // The copy gets only the connection string and runtime key. It is unopened and has no
      // session, event handlers or properties set through SetConnectionProperty. A null rtk sends
      // the copy through the LicenseManager path in the constructor again.
      object value0 = new FacebookConnection(ConnectionString, rtk);
      return value0;
    }

#pragma warning disable 1591
    ///<summary>
    /// Sets schema definition (ISchemaDefinition interface)
    /// </summary>
    /// <remarks>
    /// <para>Calling <b>SetSchemaDefinition</b> sets schema definition (ISchemaDefinition interface).</para>
    /// </remarks>
    public void SetSchemaDefinition(ISchemaDefinition schemaDefinition) {
      // A null definition clears the schema source. DataConnection creates the session when
      // there is none yet.
      if (schemaDefinition == null) {
        DataConnection.SetSchemaSource(null);
        return;
      }
      DataConnection.SetSchemaSource(new SchemaDefinitionAdapter(schemaDefinition));
    }
#pragma warning restore 1591

    public System.Collections.Generic.List<SQLWarning> GetWarnings() {
      return null;
    }

    public void ClearWarnings() {
    }

    private void InitializeProperties() {
      // Copies each documented builder setting into connectionProperties as text. Keys already
      // present are skipped, so values from SetConnectionProperty or an earlier call are kept.
      var connStringBuilder = (FacebookConnectionStringBuilder)ConnString;
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("AggregateFormat")))) {connectionProperties.Set(Strings.NormalizeName("AggregateFormat"), connStringBuilder.AggregateFormat.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("AuthenticateAsPage")))) {connectionProperties.Set(Strings.NormalizeName("AuthenticateAsPage"), connStringBuilder.AuthenticateAsPage.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("AutoCache")))) {connectionProperties.Set(Strings.NormalizeName("AutoCache"), connStringBuilder.AutoCache.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("CacheConnection")))) {connectionProperties.Set(Strings.NormalizeName("CacheConnection"), connStringBuilder.CacheConnection.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("CacheLocation")))) {connectionProperties.Set(Strings.NormalizeName("CacheLocation"), connStringBuilder.CacheLocation.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("CacheMetadata")))) {connectionProperties.Set(Strings.NormalizeName("CacheMetadata"), connStringBuilder.CacheMetadata.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("CacheProvider")))) {connectionProperties.Set(Strings.NormalizeName("CacheProvider"), connStringBuilder.CacheProvider.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("CacheTolerance")))) {connectionProperties.Set(Strings.NormalizeName("CacheTolerance"), connStringBuilder.CacheTolerance.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("CallbackURL")))) {connectionProperties.Set(Strings.NormalizeName("CallbackURL"), connStringBuilder.CallbackURL.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("ConnectionLifeTime")))) {connectionProperties.Set(Strings.NormalizeName("ConnectionLifeTime"), connStringBuilder.ConnectionLifeTime.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("FirewallPassword")))) {connectionProperties.Set(Strings.NormalizeName("FirewallPassword"), connStringBuilder.FirewallPassword.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("FirewallPort")))) {connectionProperties.Set(Strings.NormalizeName("FirewallPort"), connStringBuilder.FirewallPort.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("FirewallServer")))) {connectionProperties.Set(Strings.NormalizeName("FirewallServer"), connStringBuilder.FirewallServer.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("FirewallType")))) {connectionProperties.Set(Strings.NormalizeName("FirewallType"), connStringBuilder.FirewallType.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("FirewallUser")))) {connectionProperties.Set(Strings.NormalizeName("FirewallUser"), connStringBuilder.FirewallUser.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("InitiateOAuth")))) {connectionProperties.Set(Strings.NormalizeName("InitiateOAuth"), connStringBuilder.InitiateOAuth.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Location")))) {connectionProperties.Set(Strings.NormalizeName("Location"), connStringBuilder.Location.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Logfile")))) {connectionProperties.Set(Strings.NormalizeName("Logfile"), connStringBuilder.Logfile.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("MaxLogFileCount")))) {connectionProperties.Set(Strings.NormalizeName("MaxLogFileCount"), connStringBuilder.MaxLogFileCount.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("MaxLogFileSize")))) {connectionProperties.Set(Strings.NormalizeName("MaxLogFileSize"), connStringBuilder.MaxLogFileSize.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("MaxRows")))) {connectionProperties.Set(Strings.NormalizeName("MaxRows"), connStringBuilder.MaxRows.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("OAuthAccessToken")))) {connectionProperties.Set(Strings.NormalizeName("OAuthAccessToken"), connStringBuilder.OAuthAccessToken.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("OAuthClientId")))) {connectionProperties.Set(Strings.NormalizeName("OAuthClientId"), connStringBuilder.OAuthClientId.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("OAuthClientSecret")))) {connectionProperties.Set(Strings.NormalizeName("OAuthClientSecret"), connStringBuilder.OAuthClientSecret.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("OAuthSettingsLocation")))) {connectionProperties.Set(Strings.NormalizeName("OAuthSettingsLocation"), connStringBuilder.OAuthSettingsLocation.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("OAuthVerifier")))) {connectionProperties.Set(Strings.NormalizeName("OAuthVerifier"), connStringBuilder.OAuthVerifier.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Offline")))) {connectionProperties.Set(Strings.NormalizeName("Offline"), connStringBuilder.Offline.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Other")))) {connectionProperties.Set(Strings.NormalizeName("Other"), connStringBuilder.Other.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Pagesize")))) {connectionProperties.Set(Strings.NormalizeName("Pagesize"), connStringBuilder.Pagesize.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("PoolIdleTimeout")))) {connectionProperties.Set(Strings.NormalizeName("PoolIdleTimeout"), connStringBuilder.PoolIdleTimeout.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("PoolMaxSize")))) {connectionProperties.Set(Strings.NormalizeName("PoolMaxSize"), connStringBuilder.PoolMaxSize.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("PoolMinSize")))) {connectionProperties.Set(Strings.NormalizeName("PoolMinSize"), connStringBuilder.PoolMinSize.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("PoolWaitTime")))) {connectionProperties.Set(Strings.NormalizeName("PoolWaitTime"), connStringBuilder.PoolWaitTime.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("ProxyAuthScheme")))) {connectionProperties.Set(Strings.NormalizeName("ProxyAuthScheme"), connStringBuilder.ProxyAuthScheme.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("ProxyAutoDetect")))) {connectionProperties.Set(Strings.NormalizeName("ProxyAutoDetect"), connStringBuilder.ProxyAutoDetect.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("ProxyExceptions")))) {connectionProperties.Set(Strings.NormalizeName("ProxyExceptions"), connStringBuilder.ProxyExceptions.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("ProxyPassword")))) {connectionProperties.Set(Strings.NormalizeName("ProxyPassword"), connStringBuilder.ProxyPassword.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("ProxyPort")))) {connectionProperties.Set(Strings.NormalizeName("ProxyPort"), connStringBuilder.ProxyPort.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("ProxyServer")))) {connectionProperties.Set(Strings.NormalizeName("ProxyServer"), connStringBuilder.ProxyServer.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("ProxySSLType")))) {connectionProperties.Set(Strings.NormalizeName("ProxySSLType"), connStringBuilder.ProxySSLType.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("ProxyUser")))) {connectionProperties.Set(Strings.NormalizeName("ProxyUser"), connStringBuilder.ProxyUser.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("PseudoColumns")))) {connectionProperties.Set(Strings.NormalizeName("PseudoColumns"), connStringBuilder.PseudoColumns.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Readonly")))) {connectionProperties.Set(Strings.NormalizeName("Readonly"), connStringBuilder.Readonly.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("RTK")))) {connectionProperties.Set(Strings.NormalizeName("RTK"), connStringBuilder.RTK.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("SSLServerCert")))) {connectionProperties.Set(Strings.NormalizeName("SSLServerCert"), connStringBuilder.SSLServerCert.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("SupportEnhancedSQL")))) {connectionProperties.Set(Strings.NormalizeName("SupportEnhancedSQL"), connStringBuilder.SupportEnhancedSQL.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Tables")))) {connectionProperties.Set(Strings.NormalizeName("Tables"), connStringBuilder.Tables.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Target")))) {connectionProperties.Set(Strings.NormalizeName("Target"), connStringBuilder.Target.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Timeout")))) {connectionProperties.Set(Strings.NormalizeName("Timeout"), connStringBuilder.Timeout.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("UploadLinkedMedia")))) {connectionProperties.Set(Strings.NormalizeName("UploadLinkedMedia"), connStringBuilder.UploadLinkedMedia.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("UseConnectionPooling")))) {connectionProperties.Set(Strings.NormalizeName("UseConnectionPooling"), connStringBuilder.UseConnectionPooling.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Verbosity")))) {connectionProperties.Set(Strings.NormalizeName("Verbosity"), connStringBuilder.Verbosity.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Version")))) {connectionProperties.Set(Strings.NormalizeName("Version"), connStringBuilder.Version.ToString()); }
      if (!(connectionProperties.ContainsKey(Strings.NormalizeName("Views")))) {connectionProperties.Set(Strings.NormalizeName("Views"), connStringBuilder.Views.ToString()); }
      // Undocumented properties are set without the presence check, so they overwrite any earlier
      // value with the same normalized name.
      foreach (var knvp in connStringBuilder.UndocumentedProperties) {
        connectionProperties.Set(Strings.NormalizeName(knvp.Key), knvp.Value);
      }
    }
  }

  /// <summary>
  /// LicenseProvider that LicenseManager.Validate consults for FacebookConnection. In runtime mode,
  /// a saved key both produces the returned license and becomes the instance's RuntimeLicense. In
  /// other modes, a product key is fetched and saved into the context, and an empty holder is
  /// returned.
  /// </summary>
  internal sealed class FacebookConnectionExtraValues : LicenseProvider {
    public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions) {
      int licenseOutcome = 0;
      LicenseKeyHolder keyHolder = null;

      if (null == context) {
        // Without a context no license is returned, which makes LicenseManager.Validate fail.
        return null;
      }

      if (context.UsageMode == LicenseUsageMode.Runtime) {
        string key;
        key = context.GetSavedLicenseKey(type, null);
        if (key != null) {
          // The key is terminated with NUL and encoded with the platform default encoding. The
          // cast requires instance to be a FacebookConnection.
          keyHolder = new LicenseKeyHolder(Encoding.Default.GetBytes(key + "\0"));
          FacebookConnection connection = (FacebookConnection)instance;
          connection.RuntimeLicense = key;
        }

        if (keyHolder != null) {
          return keyHolder;
        }
      }

      if (keyHolder == null) {
        string productKey = null;
        // Errors while fetching the key are ignored, leaving productKey null.
        try {
          if (LicenseValidator.IsTrustedCaller()) {
            productKey = LicenseValidator.GetLicenseMessage(1, type, ref licenseOutcome);
          } else {
            productKey = LicenseKeyStore.GetRuntimeKey(1, type, ref licenseOutcome);
          }
        }
        catch (Exception) {
        }

        // Only a non-null key is saved; the holder returned below carries no bytes either way.
        if (productKey != null) {
          context.SetSavedLicenseKey(type, productKey);
        }
      }

      return new LicenseKeyHolder(null);
    }
  }

  [System.Runtime.InteropServices.ComVisible(false)]
  public class AboutFacebookConnectionTypeEditor : AboutLinkEditor {
    /// <summary>
    /// Passes 0 and the editing context to ShowAboutPage and returns its result unchanged.
    /// </summary>
    public override Object EditValue(ITypeDescriptorContext context, IServiceProvider provider, Object value) {
      Object value0 = ShowAboutPage(0, context, provider, value);
      return value0;
    }
  }
}
