/*
 * Implements an ADO.NET connection for SharePoint on top of ConnectionBase3, with a license
 * provider and an About editor used by the designer attributes. The constructor stores the raw
 * connection text in avl and runs one of three license paths: an OEMKey found in that text, an
 * explicit runtime key, or LicenseManager validation, which calls SharePointConnectionExtraValues.
 * ConnString parses avl lazily, or reuses the builder held by a ConnectionEntry for the same text,
 * and caches it until ConnectionString is assigned. Open and Initialize copy each builder setting
 * into o through InitializeProperties before the data connection g is created and given o.
 * ValidateRuntimeKey runs its checks until one pass completes, which rtk_pass records.
 */
using System;
using EvdeFen.Sql;
using ODataProvider;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Drawing.Design;
using System.Threading;

namespace System.Data.CData.SharePoint {
  /// <summary>
  /// The SharePoint Connection class has all the methods you need to connect to and work with live SharePoint data
  /// </summary>
  /// <example>
  /// using System;
  /// using System.Data;
  /// using System.Data.CData.SharePoint;
  /// 
  /// class Program
  /// {
  ///     static void Main(string[] args)
  ///     {
  ///         using (SharePointConnection connection = new SharePointConnection()) {
  ///             connection.ConnectionString = @"User=user;Password=password;URL=https://mycompany.sharepoint.com/sites/mysite;";
  ///             connection.Open();
  ///             SharePointCommand commmand = new SharePointCommand("Select Title, Url, WebUrl from WebInfo", connection);
  ///             SharePointDataReader reader = command.ExecuteReader();
  ///             while(reader.Read()) {
  ///                 Console.WriteLine(reader["Title"] + "\t" + reader["Url"] + "\t" + reader["WebUrl"]);
  ///             }
  ///             reader.Close();
  ///         }
  ///     }
  /// }
  /// </example>
  [LicenseProvider(typeof(SharePointConnectionExtraValues))]
  [ToolboxItem("System.Data.CData.SharePoint.SharePointConnectionToolboxItem, System.Data.CData.SharePoint.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  [Designer("System.Data.CData.SharePoint.SharePointConnectionDesigner, System.Data.CData.SharePoint.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  public class SharePointConnection: ConnectionBase3, IDbConnection, IDisposable, ICloneable {
    /// <summary>
    /// Creates a new SharePointConnection
    /// </summary>
    public SharePointConnection() : this("") { }

    /// <summary>
    /// Runs once, before the type is first used, so the Localizer.G("en") call happens ahead of any
    /// constructor.
    /// </summary>
    static SharePointConnection() {Localizer.G("en");}
    /// <summary>
    /// Runtime key; null or empty means none is held yet, which makes RuntimeLicense fetch one on
    /// its next read.
    /// </summary>
    private string rtk;

/// <summary>
/// Most recent transaction from BeginTransaction; Close disposes it and clears it, and each new
/// BeginTransaction call replaces it.
/// </summary>
private SharePointTransaction _transaction;

    /// <summary>
    /// Destroys a SharePointConnection
    /// </summary>
    ~SharePointConnection() { }

	/// <summary>
	/// Holds the License returned by LicenseManager.Validate, and is set only when the constructor
	/// runs outside runtime usage mode.
	/// </summary>
	private License lob;
	/// <summary>
	/// LockContext and UnlockContext must receive this same object, otherwise the unlock call does
	/// not release the lock taken by the constructor.
	/// </summary>
	private static readonly object licenseManagerLock = new object();

    /// <summary>
    /// Designer-facing property whose editor is AboutSharePointConnectionTypeEditor; the getter
    /// returns fixed text and the setter discards whatever is assigned.
    /// </summary>
    [DefaultValue("CData ADO.NET Provider for SharePoint 2019 - www.vendor.example"), Editor(typeof(AboutSharePointConnectionTypeEditor), typeof(UITypeEditor)), Description("Information about the component. Click to visit the product web page."), ParenthesizePropertyName(true)]
    public string About
    {
      get
      {
string k = "CData ADO.NET Provider for SharePoint 2019 [Build 7285]";

        return k;
      }
set
      {
      

      }
    }


    /// <summary>
    /// Creates a new SharePointConnection
    /// </summary>
    /// <param name="settings">The SharePointConnectionStringBuilder to use</param>
    public SharePointConnection(SharePointConnectionStringBuilder settings) : this(settings.ConnectionString, null) { }

    /// <summary>
    /// Creates a new SharePointConnection
    /// </summary>
    /// <param name="settings">The SharePointConnectionStringBuilder to use</param>
    /// <param name="rtk">The RunTime Key to use</param>
    public SharePointConnection(SharePointConnectionStringBuilder settings, String rtk) : this(settings.ConnectionString, rtk) { }

    /// <summary>
    /// Creates a new SharePointConnection
    /// </summary>
    /// <param name="connectionString">The ConnectionString to use</param>
    public SharePointConnection(string connectionString) : this(connectionString, null) { }

    /// <summary>
    /// Cached parsed builder; ConnString fills it on demand and the ConnectionString setter resets
    /// it to null so the next read parses the new text.
    /// </summary>
    internal SharePointConnectionStringBuilder connString = null;
    /// <summary>
    /// Becomes true once a license path completes (OEM key, explicit key or ValidateRuntimeKey),
    /// after which ValidateRuntimeKey does nothing.
    /// </summary>
    bool rtk_pass = false;
    /// <summary>
    /// Stays -1 until a validator call writes it through its ref parameter; ValidateRuntimeKey
    /// later tests it against the range 1 to 30.
    /// </summary>
    int daysLeft = -1;

    /// <summary>
    /// Creates a new SharePointConnection
    /// </summary>
    /// <param name="connectionString">The ConnectionString to use</param>
    /// <param name="rtk">The RunTime Key to use</param>
    public SharePointConnection(string connectionString, String rtk) {
      // The raw text is stored before any license check, so it is kept even when the OEMKey path
      // returns early.
      avl = connectionString;

    try {
          // The text is parsed only when "OEMKey" appears somewhere in it, ignoring case; the scan
          // stops at the first pair whose key matches, whether or not its value passes
          // LicenseValidator.h.
          if (!StringHelper.GD(connectionString) & connectionString.IndexOf("OEMKey", StringComparison.CurrentCultureIgnoreCase) > -1) {
            ConnectionStringParser reader = new ConnectionStringParser(connectionString);
            ParsedSettings keyValue;
            while ((keyValue = reader.G()) != null) {
              if (StringHelper.sN("OEMKey", keyValue.E)) {
                String oemKey = keyValue.M;
                if (oemKey != null) {
                  if (LicenseValidator.h(oemKey)) {
                    rtk_pass = true;
                    // Returning here skips the runtime-key and LicenseManager paths, so rtk stays
                    // null for this instance.
                    return;
                  }
                }
                break;
              }
            }
          }
        }catch (Exception ex) { }

        // With an explicit key the key is kept and checked by LicenseValidator.q, which may update
        // daysLeft; if q throws, the exception leaves the constructor.
        if (rtk != null) {
          this.rtk = rtk;
          LicenseValidator.q(13, typeof (SharePointConnection), rtk, ref daysLeft);
          rtk_pass = true;
        } else {
          // At runtime the process-wide license context is swapped temporarily; validation
          // failures in this branch are caught and construction continues.
          if (System.ComponentModel.LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {
            // LicenseManager.CurrentContext is shared by the whole process, so this lock keeps two
            // constructors from swapping and restoring it at the same time.
            lock (typeof(LicenseManager)) {
              LicenseContext savedContext = LicenseManager.CurrentContext;
              try {
                // The context has to be set before LockContext, because LicenseManager refuses to
                // change CurrentContext while the context is locked.
                LicenseManager.CurrentContext = new EmbeddedLicenseContext();
                LicenseManager.LockContext(licenseManagerLock);
                // LicenseManager.Validate finds the LicenseProvider attribute on the class and
                // calls SharePointConnectionExtraValues.GetLicense with this instance.
                LicenseManager.Validate(typeof (SharePointConnection), this);
              } catch (Exception ex) {
              } finally {
                // Unlocking must come before the saved context is put back, since assigning
                // CurrentContext while it is still locked would throw; the finally block runs both
                // steps even when Validate fails.
                LicenseManager.UnlockContext(licenseManagerLock);
                LicenseManager.CurrentContext = savedContext;
              }
            }
          } else {
            // Outside runtime usage mode an exception from Validate is not caught and leaves the
            // constructor.
            this.lob = LicenseManager.Validate(typeof(SharePointConnection), this);
          }
        }
    }

    /// <summary>
    /// The OnLog event
    /// </summary>
    public event ConnectionBase3.qS Log {
      // Handlers are combined into avj; removing the last one also detaches the log sink from g,
      // but only if g has already been created.
      add {
        avj += value;
      }
      remove {
        avj -= value;
        if (avj == null & g != null) g.SetLogSink(null);
      }
    }

    /// <summary>
    /// The SyncTransformSchema event
    /// </summary>
    public event SyncTransformEventHandler SyncTransformSchema {
      // Delegate.Combine and Delegate.Remove return new delegates, and Remove yields null once the
      // last handler is gone.
      add { avk = Delegate.Combine(avk, value); }
      remove { avk = Delegate.Remove(avk, value); }
    }

    /// <summary>
    /// The SyncTransformRow event
    /// </summary>
    public event SyncTransformEventHandler SyncTransformRow {
      // Same pattern as SyncTransformSchema, stored in M.
      add { M = Delegate.Combine(M, value); }
      remove { M = Delegate.Remove(M, value); }
    }

    /// <summary>
    /// Hidden from the property grid but serialized by the designer; the getter may fetch and cache
    /// a key as a side effect.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Description("Runtime license key (derived automatically from the development license)."),Browsable(false),DefaultValue("")]
    [Category("SharePoint")]
    public string RuntimeLicense {
      get {
        // A stored non-empty key is returned as is; otherwise LicenseValidator.V is asked for one
        // with product number 13, and the result is cached in rtk.
        if (rtk != null && rtk.Length > 0) {
          return rtk;
        } else {
            int k = 0;
            try {
              // Failures are ignored and leave rtk unchanged, so the getter returns "" rather than
              // throwing.
              rtk = LicenseValidator.V(13, typeof (SharePointConnection), ref k);
            } catch (Exception ex) { }
          return rtk == null ? "" : rtk;
        }
      }
      // A null or empty value leaves rtk unchanged; the value "-" is stored first and then
      // cleared, so assigning "-" resets rtk to null.
      set {
        if (value != null && value.Length > 0) {
          rtk = value;
        }
        if (value == "-") {
          rtk = null;
        }
      }
    }

    /// <summary>
    /// Asks LicenseValidator.e about the current rtk and treats only status code 0 as success; this
    /// getter does not fetch a key when rtk is null.
    /// </summary>
    public Boolean CheckRuntimeLicense {
      get {
        int statusCode = LicenseValidator.e(13, rtk);
        if (statusCode == 0) {
          return true;
        } else {
          return false;
        }
      }
    }

    /// <summary>
    /// Returns the cached builder when there is one; otherwise it takes the builder from the
    /// ConnectionEntry found for avl, if that entry carries one, or parses avl itself, and caches
    /// whichever it used.
    /// </summary>
    internal override DbConnectionStringBuilder ConnString {
      get {
        if (connString == null) {
          ConnectionEntry pi = ConnectionPoolManager.m().O(this.avl);
          if (pi != null && pi.bar != null) {
            connString = (SharePointConnectionStringBuilder) pi.bar;
            return connString;
          } else {
            connString = new SharePointConnectionStringBuilder(this.avl);
            return connString;
          }
        } else {
          return connString;
        }
      }
    }

    /// <summary>
    /// The connection string used to connect to the data source
    /// </summary>
    public override string ConnectionString {
      get {
        // The returned text is built by the builder rather than read from avl, so it may not match
        // what was assigned character for character.
        SharePointConnectionStringBuilder s = (SharePointConnectionStringBuilder) ConnString;
        String retConnectionString = s.ConnectionString;
        return retConnectionString;
      }
      set {
        // The setter stores the raw text and drops the cached builder, so ConnString parses the
        // new text.
        e(); this.avl = value;
        connString = null;
      }
    }

    /// <summary>
    /// Creates the data connection on first access, so any member that reads DataConnection may run
    /// InitializeProperties and build g.
    /// </summary>
    internal override SharePointConnection2 DataConnection {
      get {
        if (g == null) Initialize();
        return g;
      }
    }

    /// <summary>
    /// The timeout of the connection
    /// </summary>
    public override int ConnectionTimeout {
      get {
        // Reading this on a connection that has never been opened creates the data connection.
        return DataConnection.GetTimeout();
      }
    }

    /// <summary>
    /// The name of the database as defined by the connection string
    /// </summary>
    public override string Database {
      get {
        string catalog = DataConnection.GetCatalogName();
        // An empty catalog name is reported as null, never as "".
        return StringHelper.IsNullOrEmpty(catalog) ? null : catalog;
      }
    }

    /// <summary>
    /// The name of the server as defined by the connection string
    /// </summary>
    public override string DataSource {
      get {
        // Returns the product title from ConnectionProperties, not the URL from the connection
        // string.
        string dataSource = ConnectionProperties.ProductTitle;

        return dataSource;
      }
    }

    /// <summary>
    /// The provider factory of this connection.
    /// </summary>
    protected override DbProviderFactory DbProviderFactory {
      get {
        DbProviderFactory providerFactory = this.ProviderFactory;
        return providerFactory;
      }
    }

    /// <summary>
    /// Every connection returns the same SharePointProviderFactory.Instance.
    /// </summary>
    public SharePointProviderFactory ProviderFactory {
      get {
        SharePointProviderFactory providerFactory = SharePointProviderFactory.Instance;
        return providerFactory;
      }
    }

    /// <summary>
    /// The version of the SharePoint server
    /// </summary>
    public override string ServerVersion {
      get {
        // Fixed text, independent of the server the connection talks to.
        string serverVersion = "19.0.7285.0";
        return serverVersion;
      }
    }

    /// <summary>
    /// The current state of the connection
    /// </summary>
    public override ConnectionState State {
      get {
        // Closed covers both a data connection that was never created and one whose IsOpen returns
        // false.
        ConnectionState connectionState = (g == null || !((SharePointConnection2)g).IsOpen()) ? ConnectionState.Closed : ConnectionState.Open;
        return connectionState;
      }
    }

    /// <summary>
    /// The base DbConnection.BeginTransaction path ends up here and returns the typed
    /// SharePointTransaction.
    /// </summary>
    protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) {
	  DbTransaction transaction = BeginTransaction(isolationLevel);
      return transaction;
    }

    /// <summary>
    /// Registers a function for use in queries.
    /// </summary>
    public static void RegisterFunction(global::EvdeFen.Sql.IFunction function) {
      // Static, so the registration is made through FunctionRegistry.K and is not tied to any
      // single connection instance.
      FunctionRegistry.K(function);
    }

    /// <summary>
    /// Begins a database transaction with the specified System.Data.IsolationLevel value.
    /// </summary>
    /// <param name="isolationLevel">Specifies the transaction locking behavior for the connection.</param>
    public SharePointTransaction BeginTransaction(IsolationLevel isolationLevel) {
        // Only when the SupportTransaction option is true (default false) does the call open the
        // connection, set the isolation level on g and begin a transaction there; otherwise it
        // returns a SharePointTransaction created without an isolation level and without touching
        // g.
        if (ConfigAccess.v.GetConfigAsBoolean(global::EvdeFen.Sql.DbOptions.SupportTransaction, false)) {
          try {
            // Open the connection if not already open
            if (this.State != ConnectionState.Open) {
              // Opening first ensures g exists before SetIsolationLevel is called on it.
              this.Open();
            }
            // The isolation level is passed as its integer enum value, for example
            // IsolationLevel.Serializable becomes 1048576.
            g.SetIsolationLevel((int)isolationLevel);
            g.BeginTransaction();
          } catch (Exception ex) {
            // Errors are wrapped by ExceptionFactory, and _transaction is left unchanged because
            // the assignment below never runs.
            throw ExceptionFactory.WrapException(ex);
          }
          _transaction = new SharePointTransaction(this, isolationLevel);
        } else {
          _transaction = new SharePointTransaction(this);
        }
      return _transaction;
    }

    /// <summary>
    /// Enlist transaction is not supported
    /// </summary>
    public override void EnlistTransaction(System.Transactions.Transaction transaction) {

    }

    /// <summary>
    /// Changes the current database for an open SharePoint object
    /// </summary>
    public override void ChangeDatabase(string databaseName) {
      // not supported
    }

    /// <summary>
    /// Closes the connection to the database.  Use this method to close any open connection
    /// </summary>
    public override void Close() {
      try {
          // The current transaction is disposed and cleared before base.Close runs.
          if (_transaction != null) { _transaction.Dispose(); _transaction = null; }
        ConnectionState state = this.State;
        base.Close();
        // The state is read before and after closing, and StateChange is raised only when it
        // changed, so closing an already closed connection raises no event.
        if (state != this.State) OnStateChange(new StateChangeEventArgs(state, this.State));
      } catch (Exception ex) {
         throw ExceptionFactory.WrapException(ex);
      }

    }

    /// <summary>
    /// Both command factories return a command with empty text that is bound to this connection.
    /// </summary>
    protected override DbCommand CreateDbCommand() {
      DbCommand command = new SharePointCommand("", this);
      return command;
    }

    /// <summary>
    /// Creates a SharePointCommand associated with this connection.
    /// </summary>
    public new SharePointCommand CreateCommand() {
      SharePointCommand command = new SharePointCommand("", this);
      return command;
    }

    /// <summary>
    /// Opens a connection using the properties from ConnectionString
    /// </summary>
    public override void Open() {

      // if already open do nothing

      if (this.State == ConnectionState.Open) return;

      // otherwise

      try {
          // InitializeProperties runs here only when no ConnectionEntry exists for the raw text
          // avl.
          ConnectionEntry pi = ConnectionPoolManager.m().O(this.avl);
          if (pi == null ) InitializeProperties();
        ConnectionState state = this.State;
        base.Open();
        // As in Close, StateChange fires only on a real transition, for example Closed to Open.
        if (state != this.State) OnStateChange(new StateChangeEventArgs(state, this.State));
      } catch (ArgumentException ex) {
         // ArgumentException and DbException pass through unchanged; any other exception is
         // wrapped by ExceptionFactory.
         throw;
      } catch (DbException ex) {
            throw;
      } catch (Exception ex) {
            throw ExceptionFactory.WrapException(ex);
      }
    }

    /// <summary>
    /// Settings are copied into o before g is created and passed o through g.a, so g receives the
    /// filled-in values.
    /// </summary>
    internal override void Initialize() {
    InitializeProperties();
      g = new DataConnectionImpl(ConnectionProperties.ProviderFramework);
      g.a(this.o);
    }

      /// <summary>
      /// The checks run only until one pass completes; if any validator call throws, rtk_pass stays
      /// false and the checks run again on the next call.
      /// </summary>
      internal override void ValidateRuntimeKey() {
     if(!rtk_pass) {
          // The RTK from the connection string is used only when no key is already held, so a key
          // given to the constructor or set through RuntimeLicense wins.
          if (!String.IsNullOrEmpty(connString.RTK) && String.IsNullOrEmpty(rtk)) {
            this.rtk = connString.RTK;
          }
          if (LicenseValidator2.IsLicenseVerified()) {
            LicenseValidator2.VerifyLicenseString(13, typeof (SharePointConnection), this.rtk, ref daysLeft);
            // Example: daysLeft 12 sets commandTimeout to 50; daysLeft -1 or 45 takes the else
            // branch, which reads TrialVersionRowsLimit and keeps the current commandTimeout as
            // its default.
            if (daysLeft > 0 & daysLeft <= 30) {
              g.commandTimeout = 50;
            } else {
              g.commandTimeout = g.GetIntProperty("TrialVersionRowsLimit", g.commandTimeout);
            }
          } else {
            // The OEMKey is read from g; an empty key, or one that fails LicenseValidator.h, falls
            // back to LicenseValidator.q with the current rtk.
            String key = g.GetConnectionProperty("OEMKey");
            if (!StringHelper.GD(key)) {
              if (LicenseValidator.h(key)) {

              } else {
                LicenseValidator.q(13, typeof(SharePointConnection), rtk, ref daysLeft);
              }
            } else {
              LicenseValidator.q(13, typeof(SharePointConnection), rtk, ref daysLeft);
            }
          }
        // Set after every branch that finishes without throwing, including the one where the OEM
        // key passes.
        rtk_pass = true;
     }
    }

    /// <summary>
    /// returns extended information from the last result executed on the SharePointConnection
    /// </summary>
    public Hashtable GetLastResult() {
      return G();
    }

    /// <summary>
    /// Attempts to connect to the SharePoint server using the current settings.
    /// </summary>
    public void TestConnection() {
      X();
    }

    /// <summary>
    /// The value is always stored in o under the lowercased name; it is forwarded to g as a string
    /// only when g exists and the original name starts with "_modify_", a check that is
    /// case-sensitive.
    /// </summary>
    public void SetConnectionProperty(String name, Object value) {
      o.s(StringHelper.ToLowerCase(name), value);
      // Example: "_modify_Foo" is forwarded to g, "_Modify_Foo" is not; the value is turned into
      // text by appending "", so null becomes "".
      if ( g != null & name.StartsWith("_modify_") )
    	g.SetConnectionProperty(StringHelper.ToLowerCase(name), value + "");
    }

    /// <summary>
    /// Returns schema for the specified Connection.
    /// </summary>
    /// <returns>A System.Data.DataTable that contains schema information.</returns>
    public override System.Data.DataTable GetSchema() {
      // With no argument, the collection named by SchemaCollections.X is returned with no
      // restrictions.
      System.Data.DataTable result = GetSchema(SchemaCollections.X);
      return result;
    }

    /// <summary>
    /// Returns schema information for the data source of the specified System.Data.SharePoint.SharePointConnection.
    /// </summary>
    /// <param name="collection">The name of the schema.</param>
    /// <returns>A System.Data.DataTable that contains schema information.</returns>
    public override System.Data.DataTable GetSchema(string collection) {
      DataTable result = GetSchema(collection, null);
      return result;
    }

    /// <summary>
    /// Returns schema information for the data source of the specified System.Data.SharePoint.SharePointConnection using the specified string for the schema name and the specified string array for the restriction values.
    /// </summary>
    /// <param name="collection">The name of the schema.</param>
    /// <param name="restrictions">The values to be used as restrictions.</param>
    /// <returns>A System.Data.DataTable that contains schema information.</returns>
    public override System.Data.DataTable GetSchema(string collection, string[] restrictions) {
      // DbException passes through unchanged and any other exception is wrapped by
      // ExceptionFactory, the same split Open uses.
      try {
        return G(collection, restrictions);
      } catch (DbException ex) {
        throw;
      } catch (Exception ex) {
        throw ExceptionFactory.WrapException(ex);
      }
    }

    /// <summary>
    /// The text is wrapped in a ConfigQuery and passed to the G overload, and the string it returns
    /// is passed back to the caller.
    /// </summary>
    public String Config(String config) {
      ConfigQuery cn = new ConfigQuery(config);
      String retval = G(cn);
      return retval;
    }

    /// <summary>
    /// Empty a connection pool
    /// </summary>
    /// <param name="connection">The SharePointConnection whose underlying connection pool is to be cleared</param>
    public static void ClearPool(SharePointConnection connection) {
      // A null connection is ignored; pools are keyed by the raw text avl, the same key Open and
      // ConnString use for lookup.
      if (connection != null) {
        ConnectionPoolManager.m().ClearPool(connection.avl);
      }
    }

    /// <summary>
    /// Empty all connection pools
    /// </summary>
    public static void ClearAllPools() {
      ConnectionPoolManager.m().ClearAll();
    }

    /// <summary>
    /// Clones this connection's connection string
    /// </summary>
    public object Clone() {
      // The copy is built through the (string, rtk) constructor, so it runs the license checks
      // again; when rtk is null it goes through LicenseManager.
      object connection = new SharePointConnection(this.ConnectionString, this.rtk);
      return connection;
    }

    public void SetSchemaDefinition(ISchemaDefinition schemaDefinition) {
      // Passing null removes any row filter. DataConnection creates the data connection if it
      // does not exist yet.
      if (schemaDefinition == null) {
        DataConnection.SetRowFilter(null);
      } else {
        DataConnection.SetRowFilter(new SharePointSchemaProvider(schemaDefinition));
      }
   }

/// <summary>
/// Callers receive null, not an empty list.
/// </summary>
public List<SQLWarning> GetWarnings() {
      List<SQLWarning> warnings = null;
      return warnings;
}

public void ClearWarnings() {
}

    /// <summary>
    /// For each named setting the builder value is written into o as text, but only if o does not
    /// already hold that lowercased key, so a value passed earlier to SetConnectionProperty is
    /// kept; repeated calls add only the keys that are still missing.
    /// </summary>
    private void InitializeProperties() {
      SharePointConnectionStringBuilder connString = (SharePointConnectionStringBuilder) ConnString;
      
      // Example: after SetConnectionProperty("Timeout", 5), the key "timeout" already exists and
      // the builder's Timeout is not copied; Boolean settings are stored as "True" or "False".
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("AuthScheme"))) {
        this.o.s(StringHelper.ToLowerCase("AuthScheme"), connString.AuthScheme.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("AutoCache"))) {
        this.o.s(StringHelper.ToLowerCase("AutoCache"), ((System.Boolean) connString.AutoCache).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("CacheConnection"))) {
        // String-typed settings are cast and have ToString called on them, so the builder must
        // return a non-null value for each of them.
        this.o.s(StringHelper.ToLowerCase("CacheConnection"), ((System.String) connString.CacheConnection).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("CacheLocation"))) {
        this.o.s(StringHelper.ToLowerCase("CacheLocation"), ((System.String) connString.CacheLocation).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("CacheMetadata"))) {
        this.o.s(StringHelper.ToLowerCase("CacheMetadata"), ((System.Boolean) connString.CacheMetadata).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("CacheProvider"))) {
        this.o.s(StringHelper.ToLowerCase("CacheProvider"), ((System.String) connString.CacheProvider).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("CacheTolerance"))) {
        this.o.s(StringHelper.ToLowerCase("CacheTolerance"), connString.CacheTolerance.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("CalculatedDataType"))) {
        this.o.s(StringHelper.ToLowerCase("CalculatedDataType"), connString.CalculatedDataType.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("CallbackURL"))) {
        this.o.s(StringHelper.ToLowerCase("CallbackURL"), ((System.String) connString.CallbackURL).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ConnectionLifeTime"))) {
        this.o.s(StringHelper.ToLowerCase("ConnectionLifeTime"), connString.ConnectionLifeTime.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ContinueOnError"))) {
        this.o.s(StringHelper.ToLowerCase("ContinueOnError"), connString.ContinueOnError.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("CreateIDColumns"))) {
        this.o.s(StringHelper.ToLowerCase("CreateIDColumns"), ((System.Boolean) connString.CreateIDColumns).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("FirewallPassword"))) {
        this.o.s(StringHelper.ToLowerCase("FirewallPassword"), ((System.String) connString.FirewallPassword).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("FirewallPort"))) {
        this.o.s(StringHelper.ToLowerCase("FirewallPort"), connString.FirewallPort.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("FirewallServer"))) {
        this.o.s(StringHelper.ToLowerCase("FirewallServer"), ((System.String) connString.FirewallServer).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("FirewallType"))) {
        this.o.s(StringHelper.ToLowerCase("FirewallType"), connString.FirewallType.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("FirewallUser"))) {
        this.o.s(StringHelper.ToLowerCase("FirewallUser"), ((System.String) connString.FirewallUser).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("FolderOption"))) {
        this.o.s(StringHelper.ToLowerCase("FolderOption"), connString.FolderOption.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("InitiateOAuth"))) {
        this.o.s(StringHelper.ToLowerCase("InitiateOAuth"), connString.InitiateOAuth.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("KerberosKDC"))) {
        this.o.s(StringHelper.ToLowerCase("KerberosKDC"), ((System.String) connString.KerberosKDC).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("KerberosRealm"))) {
        this.o.s(StringHelper.ToLowerCase("KerberosRealm"), ((System.String) connString.KerberosRealm).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("KerberosSPN"))) {
        this.o.s(StringHelper.ToLowerCase("KerberosSPN"), ((System.String) connString.KerberosSPN).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Location"))) {
        this.o.s(StringHelper.ToLowerCase("Location"), ((System.String) connString.Location).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Logfile"))) {
        this.o.s(StringHelper.ToLowerCase("Logfile"), ((System.String) connString.Logfile).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("MaxLogFileCount"))) {
        this.o.s(StringHelper.ToLowerCase("MaxLogFileCount"), connString.MaxLogFileCount.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("MaxLogFileSize"))) {
        this.o.s(StringHelper.ToLowerCase("MaxLogFileSize"), ((System.String) connString.MaxLogFileSize).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("MaxRows"))) {
        this.o.s(StringHelper.ToLowerCase("MaxRows"), connString.MaxRows.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("OAuthAccessToken"))) {
        this.o.s(StringHelper.ToLowerCase("OAuthAccessToken"), ((System.String) connString.OAuthAccessToken).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("OAuthClientId"))) {
        this.o.s(StringHelper.ToLowerCase("OAuthClientId"), ((System.String) connString.OAuthClientId).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("OAuthClientSecret"))) {
        this.o.s(StringHelper.ToLowerCase("OAuthClientSecret"), ((System.String) connString.OAuthClientSecret).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("OAuthSettingsLocation"))) {
        this.o.s(StringHelper.ToLowerCase("OAuthSettingsLocation"), ((System.String) connString.OAuthSettingsLocation).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("OAuthVerifier"))) {
        this.o.s(StringHelper.ToLowerCase("OAuthVerifier"), ((System.String) connString.OAuthVerifier).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Offline"))) {
        this.o.s(StringHelper.ToLowerCase("Offline"), ((System.Boolean) connString.Offline).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Other"))) {
        this.o.s(StringHelper.ToLowerCase("Other"), ((System.String) connString.Other).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("PageSize"))) {
        this.o.s(StringHelper.ToLowerCase("PageSize"), connString.PageSize.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Password"))) {
        this.o.s(StringHelper.ToLowerCase("Password"), ((System.String) connString.Password).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("PoolIdleTimeout"))) {
        this.o.s(StringHelper.ToLowerCase("PoolIdleTimeout"), connString.PoolIdleTimeout.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("PoolMaxSize"))) {
        this.o.s(StringHelper.ToLowerCase("PoolMaxSize"), connString.PoolMaxSize.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("PoolMinSize"))) {
        this.o.s(StringHelper.ToLowerCase("PoolMinSize"), connString.PoolMinSize.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("PoolWaitTime"))) {
        this.o.s(StringHelper.ToLowerCase("PoolWaitTime"), connString.PoolWaitTime.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ProxyAuthScheme"))) {
        this.o.s(StringHelper.ToLowerCase("ProxyAuthScheme"), connString.ProxyAuthScheme.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ProxyAutoDetect"))) {
        this.o.s(StringHelper.ToLowerCase("ProxyAutoDetect"), ((System.Boolean) connString.ProxyAutoDetect).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ProxyExceptions"))) {
        this.o.s(StringHelper.ToLowerCase("ProxyExceptions"), ((System.String) connString.ProxyExceptions).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ProxyPassword"))) {
        this.o.s(StringHelper.ToLowerCase("ProxyPassword"), ((System.String) connString.ProxyPassword).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ProxyPort"))) {
        this.o.s(StringHelper.ToLowerCase("ProxyPort"), connString.ProxyPort.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ProxyServer"))) {
        this.o.s(StringHelper.ToLowerCase("ProxyServer"), ((System.String) connString.ProxyServer).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ProxySSLType"))) {
        this.o.s(StringHelper.ToLowerCase("ProxySSLType"), connString.ProxySSLType.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ProxyUser"))) {
        this.o.s(StringHelper.ToLowerCase("ProxyUser"), ((System.String) connString.ProxyUser).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("PseudoColumns"))) {
        this.o.s(StringHelper.ToLowerCase("PseudoColumns"), ((System.String) connString.PseudoColumns).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Readonly"))) {
        this.o.s(StringHelper.ToLowerCase("Readonly"), ((System.Boolean) connString.Readonly).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("RTK"))) {
        this.o.s(StringHelper.ToLowerCase("RTK"), ((System.String) connString.RTK).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Schema"))) {
        this.o.s(StringHelper.ToLowerCase("Schema"), ((System.String) connString.Schema).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("SharePointEdition"))) {
        this.o.s(StringHelper.ToLowerCase("SharePointEdition"), connString.SharePointEdition.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ShowHiddenColumns"))) {
        this.o.s(StringHelper.ToLowerCase("ShowHiddenColumns"), ((System.Boolean) connString.ShowHiddenColumns).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ShowPredefinedColumns"))) {
        this.o.s(StringHelper.ToLowerCase("ShowPredefinedColumns"), ((System.Boolean) connString.ShowPredefinedColumns).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("ShowVersionViews"))) {
        this.o.s(StringHelper.ToLowerCase("ShowVersionViews"), ((System.Boolean) connString.ShowVersionViews).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("SSLClientCert"))) {
        this.o.s(StringHelper.ToLowerCase("SSLClientCert"), ((System.String) connString.SSLClientCert).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("SSLClientCertPassword"))) {
        this.o.s(StringHelper.ToLowerCase("SSLClientCertPassword"), ((System.String) connString.SSLClientCertPassword).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("SSLClientCertSubject"))) {
        this.o.s(StringHelper.ToLowerCase("SSLClientCertSubject"), ((System.String) connString.SSLClientCertSubject).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("SSLClientCertType"))) {
        this.o.s(StringHelper.ToLowerCase("SSLClientCertType"), ((System.String) connString.SSLClientCertType).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("SSLServerCert"))) {
        this.o.s(StringHelper.ToLowerCase("SSLServerCert"), ((System.String) connString.SSLServerCert).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("SSODomain"))) {
        this.o.s(StringHelper.ToLowerCase("SSODomain"), ((System.String) connString.SSODomain).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("STSURL"))) {
        this.o.s(StringHelper.ToLowerCase("STSURL"), ((System.String) connString.STSURL).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("SupportEnhancedSQL"))) {
        this.o.s(StringHelper.ToLowerCase("SupportEnhancedSQL"), ((System.Boolean) connString.SupportEnhancedSQL).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Tables"))) {
        this.o.s(StringHelper.ToLowerCase("Tables"), ((System.String) connString.Tables).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Timeout"))) {
        this.o.s(StringHelper.ToLowerCase("Timeout"), connString.Timeout.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("URL"))) {
        this.o.s(StringHelper.ToLowerCase("URL"), ((System.String) connString.URL).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("UseConnectionPooling"))) {
        this.o.s(StringHelper.ToLowerCase("UseConnectionPooling"), ((System.Boolean) connString.UseConnectionPooling).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("UseDisplayNames"))) {
        this.o.s(StringHelper.ToLowerCase("UseDisplayNames"), ((System.Boolean) connString.UseDisplayNames).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("User"))) {
        this.o.s(StringHelper.ToLowerCase("User"), ((System.String) connString.User).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("UseSimpleNames"))) {
        this.o.s(StringHelper.ToLowerCase("UseSimpleNames"), ((System.Boolean) connString.UseSimpleNames).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("UseSSO"))) {
        this.o.s(StringHelper.ToLowerCase("UseSSO"), ((System.Boolean) connString.UseSSO).ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Verbosity"))) {
        this.o.s(StringHelper.ToLowerCase("Verbosity"), connString.Verbosity.ToString());
      }
      if(!this.o.ContainsKey(StringHelper.ToLowerCase("Views"))) {
        this.o.s(StringHelper.ToLowerCase("Views"), ((System.String) connString.Views).ToString());
      }
      // Undocumented properties skip the ContainsKey check, so on every call they overwrite any
      // earlier value stored under the same lowercased key.
      foreach(KeyValuePair<String, String> kvp in connString.UndocumentedProperties) {this.o.s(StringHelper.ToLowerCase(kvp.Key), kvp.Value);}
    }
  }
  /// <summary>
  /// Used through the LicenseProvider attribute on SharePointConnection, whose constructor reaches
  /// it by way of LicenseManager.Validate.
  /// </summary>
  internal sealed class SharePointConnectionExtraValues : LicenseProvider {
    public override License GetLicense(LicenseContext context, Type type, Object instance, bool allowExceptions) {
      int statusCode = 0;
      ByteLicense license = null;
      // Without a context no license can be read or saved, so null is returned at once.
      if (null == context)
      {
      return null;
    }
      // At runtime a key saved in the context is turned into bytes with the platform default
      // encoding plus a trailing NUL, and wrapped in a ByteLicense.
      if (context.UsageMode == LicenseUsageMode.Runtime) {
        String savedLicenseKey = context.GetSavedLicenseKey(type, null);
        if (savedLicenseKey != null) {
          license = new ByteLicense(System.Text.Encoding.Default.GetBytes(savedLicenseKey + "\0"));
          SharePointConnection conn = (SharePointConnection)instance;
          // The instance must be a SharePointConnection; the saved key goes through the
          // RuntimeLicense setter, so a saved "-" clears rtk and an empty one leaves it unchanged.
          conn.RuntimeLicense = savedLicenseKey;
        }
        if (license != null) {
          return license;
        }
      }

      // Reached at design time, or at runtime when nothing was saved; a key is fetched with
      // product number 1 from whichever validator IsLicenseVerified selects.
      if (license == null) {
        String key = null;
        try {
          if (LicenseValidator2.IsLicenseVerified()) {
            key = LicenseValidator2.GetLicenseMessage(1, type, ref statusCode);
          } else {
            key = LicenseValidator.V(1, type, ref statusCode);
          }
        } catch (Exception ex) { }
        // A key that was obtained is saved in the context so later runtime lookups can find it;
        // errors while fetching are ignored.
        if (key != null) context.SetSavedLicenseKey(type, key);
      }
      // Every path after the null-context check returns a non-null ByteLicense, and this final one
      // carries no bytes.
      return new ByteLicense(null);
    }
  }

  [System.Runtime.InteropServices.ComVisible(false)]
  public class AboutSharePointConnectionTypeEditor: ProductInfoEditor {
  /// <summary>
  /// Calls the base EditValue overload with a leading 0 and returns its result unchanged.
  /// </summary>
  public override Object EditValue(ITypeDescriptorContext context, IServiceProvider provider, Object value) {
  	Object result = EditValue(0, context, provider, value);
  	return result;
  }
  } // class

} // System.Data.CData.SharePoint
