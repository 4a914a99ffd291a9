/*
 * Implements the ADO.NET connection for MySQL on DataConnectionBase, adding license checks, lazy
 * connection-string parsing and property seeding. The constructor settles license state once, from
 * a valid OEMKey in the string, an explicit runtime key, or LicenseManager validation. ConnString
 * parses the raw string on demand and prefers the builder held by a pool entry. Initialize seeds
 * connectionProperties from that builder and then creates the ProviderDataConnection that
 * DataConnection hands out. Setting ConnectionString discards the builder, the properties and the
 * data connection, so the next access rebuilds all three. CheckLicenseKey reads both connString
 * and _dataConnection, so both must exist before it runs.
 */
#pragma warning disable 1591

using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using System.ComponentModel;
using SshTransport;

namespace System.Data.CData.MySQL {
/// <summary>
///   Represents a connection to a MySQL server.
/// </summary>
[System.ComponentModel.LicenseProviderAttribute(typeof(System.Data.CData.MySQL.MySQLConnectionExtraValues))]
[System.ComponentModel.Designer("System.Data.CData.MySQL.MySQLConnectionDesigner, System.Data.CData.MySQL.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
[System.ComponentModel.ToolboxItem("System.Data.CData.MySQL.MySQLConnectionToolboxItem, System.Data.CData.MySQL.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
public class MySQLConnection : DataConnectionBase, System.Data.IDbConnection, IDisposable, ICloneable {

	/// <summary>
	/// Runtime license key, or null when none is known. It can come from the constructor argument,
	/// the RuntimeLicense setter, a lazy status lookup in the RuntimeLicense getter, or the
	/// connection string's RTK value inside CheckLicenseKey.
	/// </summary>
	private string rtk = null;
	/// <summary>
	/// Holds the transaction most recently returned by BeginTransaction. Close disposes it and sets
	/// this field to null. A second BeginTransaction call overwrites the reference.
	/// </summary>
	private System.Data.CData.MySQL.MySQLTransaction _transaction = null;

#region Private Members

	/// <summary>
	/// License object returned by LicenseManager.Validate. It is only set when the constructor runs
	/// outside runtime usage mode, and stays null otherwise.
	/// </summary>
	private System.ComponentModel.License lob = null;
	/// <summary>
	/// Key object passed to LockContext and UnlockContext. While the context is locked with it, the
	/// current LicenseContext cannot be replaced until UnlockContext is called with this same
	/// object.
	/// </summary>
	private static readonly Object licenseManagerLock = new object();

	#endregion

#region Public Properties

	[System.ComponentModel.ParenthesizePropertyName(true), 
	System.ComponentModel.Editor(typeof(AboutMySQLConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor)), 
	System.ComponentModel.DefaultValue("CData ADO.NET Provider for MySQL 2019 - www.provider.example"), 
	System.ComponentModel.Description("Information about the component. Click to visit the product web page.")]
	public string About {
		// Returns fixed text whatever was assigned. The empty setter discards designer edits.
		get {
			string aboutStr = "CData ADO.NET Provider for MySQL 2019 [Build 7285]";
			return aboutStr;
		}
		set { }
	}
	#endregion

	/// <summary>
	/// Runs once per application domain, before the first instance is built, so the SQL parser's
	/// "en" resources are loaded before any connection is used.
	/// </summary>
	static MySQLConnection() {
		LocalizationSetup.LoadSqlParser("en");
	}

	/// <summary>
	/// Constructs a new database connection.
	/// </summary>
	public MySQLConnection() : this("") {
	}

	~MySQLConnection() {
	}

	/// <summary>
	/// Constructs a new database connection from a <see cref="MySQLConnectionStringBuilder">MySQLConnectionStringBuilder</see>.
	/// </summary>
	/// <param name="settings">The <see cref="MySQLConnectionStringBuilder">MySQLConnectionStringBuilder</see> used to initialize this connection.</param>
	public MySQLConnection(MySQLConnectionStringBuilder settings) : this(settings.ConnectionString, null) {

	}
	/// <summary>
	/// Constructs a new database connection from a <see cref="MySQLConnectionStringBuilder">MySQLConnectionStringBuilder</see>.
	/// </summary>
	/// <param name="settings">The <see cref="MySQLConnectionStringBuilder">MySQLConnectionStringBuilder</see> used to initialize this connection.</param>
	/// <param name="rtk">The runtime license for this connection.</param>
	public MySQLConnection(MySQLConnectionStringBuilder settings, string rtk) : this(settings.ConnectionString, rtk) {
	}

	/// <summary>
	/// Constructs a new database connection from a connection string.
	/// </summary>
	/// <param name="connectionString">The string used to initialize this connection.</param>
	public MySQLConnection(string connectionString) : this(connectionString, null){ }

	/// <summary>
	/// Cached builder. ConnString fills it lazily, and the ConnectionString setter resets it to
	/// null.
	/// </summary>
	internal System.Data.CData.MySQL.MySQLConnectionStringBuilder connString = null;

	/// <summary>
	/// Becomes true once the license has been accepted. The constructor sets it for a valid OEMKey
	/// or an explicit rtk. CheckLicenseKey sets it after its own checks, so those checks run at
	/// most once per instance unless one of them throws.
	/// </summary>
	private bool rtk_pass = false;
	/// <summary>
	/// Starts at -1 and is filled by reference from the license status calls. CheckLicenseKey uses
	/// it to pick the trial row limit.
	/// </summary>
	private int daysLeft = -1;
	/// <summary>
	/// Constructs a new database connection from a connection string.
	/// </summary>
	/// <param name="connectionString">The string used to initialize this connection.</param>
	/// <param name="rtk">The runtime key used to activate this connection.</param>
	public MySQLConnection(string connectionString, string rtk) {

		// The raw string is stored before any license work, so ConnString can parse it later even
		// if no license path succeeds.
		this.connectionString = connectionString;

		//
		// Test for Runtime Activated License as early as possible on the Constructor.
		//
		try {
			// A cheap case-insensitive substring test gates the full parse. A hit anywhere, even
			// inside a value, only starts the parse; entry keys are then matched with
			// SecurityHelpers.AreEqual.
			if (!SecurityHelpers.IsNullOrEmpty(connectionString) && connectionString.IndexOf("OEMKey", StringComparison.CurrentCultureIgnoreCase) > -1) {
			  ConnectionStringParser connstr = new ConnectionStringParser(connectionString);
				ParsedConnectionInfo entry;
				// A valid key sets rtk_pass and returns at once. This skips the rtk and
				// LicenseManager paths, so this.rtk stays null. Parse or verify exceptions are
				// swallowed by the catch below, and control falls through to those paths.
				while ((entry = connstr.NextEntry()) != null) {
					if (SecurityHelpers.AreEqual("OEMKey", entry.Key)) {
						string OEM = entry.Value;
						if (OEM != null) {
							if (LicenseKeyValidator.VerifyOemKey(OEM)) {
								rtk_pass = true;
								return;
							}
						}
						// Stops at the first OEMKey entry, whether its value was null or failed
						// verification, so later duplicate entries are never examined.
						break;
					}
				}
		  }
		} catch (Exception) {
		}
		// An explicit key is stored and its status is fetched into daysLeft. rtk_pass is set to
		// true whatever the status is. There is no try block here, so an exception from
		// GetLicenseStatus propagates out of the constructor.
		if (rtk != null) {
			this.rtk = rtk;
			LicenseKeyValidator.GetLicenseStatus(15, typeof(System.Data.CData.MySQL.MySQLConnection), rtk, ref daysLeft);
			rtk_pass = true;
		} else if (System.ComponentModel.LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {

			// LicenseManager refuses to change CurrentContext while it is locked. So the provider
			// context is set first and then locked, and in finally it is unlocked before the old
			// context is restored. Failed validation is swallowed here, and the old context is
			// still put back.
			lock (typeof(LicenseManager)) {
				LicenseContext oldContext = System.ComponentModel.LicenseManager.CurrentContext;
				try {
					System.ComponentModel.LicenseManager.CurrentContext = new LicenseContextProvider();
					System.ComponentModel.LicenseManager.LockContext(licenseManagerLock);
					System.ComponentModel.LicenseManager.Validate(typeof(System.Data.CData.MySQL.MySQLConnection), this);
				} catch (Exception) {
				} finally {
					System.ComponentModel.LicenseManager.UnlockContext(licenseManagerLock);
					System.ComponentModel.LicenseManager.CurrentContext = oldContext;
				}
			}
		} else {
			// Outside runtime mode, Validate throws LicenseException when no valid license is
			// granted. That exception leaves the constructor uncaught.
			lob = System.ComponentModel.LicenseManager.Validate(typeof(System.Data.CData.MySQL.MySQLConnection), this);
		}
	}

	/// <summary>
	/// Fires when a driver event occurs.
	/// </summary>
	public event DataConnectionBase.LogEventHandler Log {
	  // Adding a handler only records it in dlg_Log.
	  add {
		  dlg_Log += value;
	  }
	  // When the last handler is removed and a data connection already exists, that connection's
	  // logger is cleared.
	  remove {
		  dlg_Log -= value;
		  if (dlg_Log == null && _dataConnection != null) {
			  _dataConnection.SetLogger((LogSink)null);
		  }
	  }
	}

	/// <summary>
	/// Fires when a schema transformation table occurs.
	/// </summary>
	public event System.Data.CData.MySQL.SyncTransformEventHandler SyncTransformSchema {
		// Delegate.Combine and Delegate.Remove accept null operands. Removing a handler that was
		// never added leaves the list unchanged.
		add {
			dlg_SyncTransformSchema = (System.Data.CData.MySQL.SyncTransformEventHandler)System.Delegate.Combine(dlg_SyncTransformSchema, value);
		}
		remove {
			dlg_SyncTransformSchema = (System.Data.CData.MySQL.SyncTransformEventHandler)System.Delegate.Remove(dlg_SyncTransformSchema, value);
		}
	}

	/// <summary>
	/// Fires when a schema row transformation table occurs.
	/// </summary>
	public event System.Data.CData.MySQL.SyncTransformEventHandler SyncTransformRow {
		add {
			dlg_SyncTransform = (System.Data.CData.MySQL.SyncTransformEventHandler)System.Delegate.Combine(dlg_SyncTransform, value);
		}
		remove {
			dlg_SyncTransform = (System.Data.CData.MySQL.SyncTransformEventHandler)System.Delegate.Remove(dlg_SyncTransform, value);
		}
	}


	[System.ComponentModel.DefaultValue(""), 
	System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), 
	System.ComponentModel.Description("Runtime license key (derived automatically from the development license)."), 
	System.ComponentModel.Browsable(false), 
	System.ComponentModel.Category("MySQL")]
	public string RuntimeLicense {
		// Returns the cached key if it is non-empty. Otherwise it asks for the license status
		// once, caches the result in rtk and swallows any failure. It never returns null: "" is
		// returned instead.
		get {
			if (this.rtk != null && this.rtk.Length > 0) {
				return this.rtk;
			}
			try
			{
				int daysl = 0;
				this.rtk = LicenseKeyValidator.GetLicenseStatus(15, typeof(System.Data.CData.MySQL.MySQLConnection), ref daysl);
			} catch (Exception) { }
			return this.rtk == null ? "" : this.rtk;
		}
		// Null or empty values are ignored, so assigning "" does not clear the key. Assigning "-"
		// first stores "-" through the check above, and the second check then resets rtk to null.
		set {
			if (value != null && value.Length > 0) {
				this.rtk = value;
			}
			if (value == "-") {
				this.rtk = null;
			}
		}
	}

	public bool CheckRuntimeLicense {
		get {
			// Checks this.rtk directly, so no lazy status lookup happens. A status of 0 gives
			// true, and any other value gives false.
			int ret = LicenseKeyValidator.GetRuntimeKeyStatus(15, this.rtk);
			return (ret == 0) ? true : false;
		}
	}

	internal override System.Data.Common.DbConnectionStringBuilder ConnString
    {
        get
        {
            // Builds the builder only once per connection string. When a pool entry exists for the
            // raw string, its Properties object is used and cast to MySQLConnectionStringBuilder,
            // which throws if it holds another type. Otherwise the raw string is parsed.
            if (connString == null)
            {
				ConnectionInfo provider = ConnectionManager.GetInstance().GetProvider(this.connectionString);
				if(provider != null && provider.Properties != null) {
					connString = (MySQLConnectionStringBuilder)provider.Properties;
					return connString;
				}
				connString = new MySQLConnectionStringBuilder(this.connectionString);
                return connString;
            }
            else
            {
                return connString;
            }
        }
    }

	/// <summary>
	/// Gets or sets the string used to open the connection to the MySQL database.
	/// </summary>
	///
	/// <seealso cref="MySQLConnection">MySQLConnection Class</seealso>
	/// 
    public override string ConnectionString {
        get {
			// Returns the builder's rebuilt string, which may not match the exact text that was
			// assigned. Clone relies on this value.
			var connectionString = (MySQLConnectionStringBuilder)ConnString;
			string cnn = connectionString.ConnectionString;
			return cnn;
        }
		set { 
            // CheckConnectionOpen runs before anything is discarded. After that, the cached
            // builder, any properties set through SetConnectionProperty and the data connection
            // are all dropped, so the next DataConnection access rebuilds them from the new
            // string.
            CheckConnectionOpen();
			this.connectionString = value;
			connString = null;
			connectionProperties = new ConnectionProperties();
			_dataConnection = null;
        }
    }

	internal override DataConnectionHandle DataConnection {
		get {
			// Creating the data connection lazily lets ConnectionTimeout and Database work before
			// Open. Reading either of them therefore triggers Initialize.
			if(_dataConnection == null)
				Initialize();
			return this._dataConnection;
		}
	}

	/// <summary>
	/// Gets the connection timeout.
	/// </summary>
	/// <value>The connection timeout.</value>
    public override int ConnectionTimeout {
        get {
			int timeout = DataConnection.GetTimeout();
			return timeout;
		}
    }

	/// <summary>
	/// Gets the name of the current database after a connection is opened, or the database name specified in the connection string before the connection is opened.
	/// </summary>
	/// <value>The current database.</value>
    public override string Database {
        get { 
			string catalog = DataConnection.GetCatalogName();
			// An empty catalog name is reported as null rather than "".
			return SecurityHelpers.IsNullOrEmpty(catalog) ? null : catalog;
		}
    }

	/// <summary>
	/// Gets the product name of the provider.
	/// </summary>
	/// <value>The product name.</value>
    public override string DataSource {
        get { 
			// Reports the provider's display name, not a server host.
			string server = ProviderConfig.ProductDisplayName;
			return server;
		}
    }

	protected override System.Data.Common.DbProviderFactory DbProviderFactory {
		get { return ProviderFactory; }
	}

	/// <summary>
	/// Returns the <see cref="MySQLProviderFactory"/> singleton object.
	/// </summary>
	public MySQLProviderFactory ProviderFactory {
		get { return MySQLProviderFactory.Instance; }
	}

	
	/// <summary>
	/// Gets a string that contains the version of the provider.
	/// </summary>
	/// <value>The provider version.</value>
	public override string ServerVersion {
		get { 
			// Returns a fixed provider version string, not a version queried from the server.
			string version = "19.0.7285.0";
			return version;
		}
	}

	/// <summary>
	/// Gets a string that describes the state of the connection.
	/// </summary>
	/// <value>The state.</value>
    public override System.Data.ConnectionState State {
        // Reads _dataConnection directly rather than the DataConnection property, so checking
        // State never creates a data connection.
        get { return (_dataConnection == null || !_dataConnection.IsOpen()) ? System.Data.ConnectionState.Closed : System.Data.ConnectionState.Open; }
    }
	
	protected override System.Data.Common.DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) {
		// The cast works because BeginTransaction returns a MySQLTransaction, which the cast
		// assumes is a DbTransaction.
		return (DbTransaction)BeginTransaction(isolationLevel);
	}
	/// <summary>
	/// Registers function with Connection.
	/// </summary>
	/// <params name="function"></params>
	public static void RegisterFunction(global::EvdeFen.Sql.IFunction function) {
		FunctionRegistry.Register(function);
	}

	public new MySQLTransaction BeginTransaction(IsolationLevel isolationLevel) {
		// The SupportTransaction option defaults to false. When it is false, nothing is started on
		// the server and the transaction is built from the connection alone.
		if (MySqlProviderConfig.OptionBuilder.GetConfigAsBoolean(global::EvdeFen.Sql.DbOptions.SupportTransaction, false)) {
			try {
				// Opens the connection if needed, then applies the isolation level as the integer
				// value of the IsolationLevel enum before beginning. Any failure is translated,
				// and no transaction object is created in that case.
				if (this.State != ConnectionState.Open)
					this.Open();
				_dataConnection.SetTransactionLevel((int)isolationLevel);
				_dataConnection.BeginTransaction();
			} catch (Exception ex) {
				throw ExceptionTranslator.Translate(ex);
			}
			_transaction = new System.Data.CData.MySQL.MySQLTransaction(this, isolationLevel);
		} else {
			_transaction = new System.Data.CData.MySQL.MySQLTransaction(this);
		}
		return _transaction;
	}

	
	/// <summary>
	/// Enlist in the specified transaction as a distributed transaction.
	/// </summary>
	/// <param name="transaction"></param>
	/// <remarks>Currently not implemented.</remarks>
	public override void EnlistTransaction(System.Transactions.Transaction transaction) {
	}

	/// <summary>
	/// Initiates a change in the database after opening the connection.
	/// </summary>
	/// <param name="databaseName">The name of the database.</param>
	/// <remarks>Currently not implemented.</remarks>
	public override void ChangeDatabase(string databaseName) { }

	/// <summary>
	/// Overridden. Closes the connection to the MySQL database.
	/// </summary>
	public override void Close() {
		// The tracked transaction is disposed before the base close. The state is captured first,
		// so StateChange fires only on a real change: Open to Closed raises it, while closing an
		// already closed connection does not.
		try {
			if(_transaction != null) {
				_transaction.Dispose();
				_transaction = null;
			}
			System.Data.ConnectionState oldState = State;
			base.Close();
			if (oldState != State)
				OnStateChange(new System.Data.StateChangeEventArgs(oldState, State));
		} catch (Exception ex) {
			throw ExceptionTranslator.Translate(ex);
		}
    }

	/// <summary>
	///   Returns a new <see cref="MySQLCommand">MySQLCommand</see> 
	///   object associated with this connection.
	/// </summary>
	protected override System.Data.Common.DbCommand CreateDbCommand() {
		// The new command starts with empty text and is bound to this connection.
		return new System.Data.CData.MySQL.MySQLCommand("", this);
	}

	/// <summary>
	/// Creates a MySQLCommand object associated with the MySQLConnection.
	/// </summary>
    public new MySQLCommand CreateCommand() {
        return new System.Data.CData.MySQL.MySQLCommand("", this);
    }
	
	/// <summary>
	/// Opens the connection to the MySQL database using the property settings specified in the <see cref="ConnectionString">ConnectionString property</see>. 
	/// </summary>
    public override void Open() {
		// Calling Open on an open connection does nothing. When a pool entry exists for the raw
		// string, InitializeProperties is skipped. As in Close, StateChange fires only if the
		// state actually changed.
		if(State == ConnectionState.Open)
			return;
		try {
			ConnectionInfo provider = ConnectionManager.GetInstance().GetProvider(this.connectionString);
			if(provider == null)
				InitializeProperties();
			System.Data.ConnectionState oldState = State;
			base.Open();
			if (oldState != State)
				OnStateChange(new System.Data.StateChangeEventArgs(oldState, State));
		} catch (System.ArgumentException) {
            throw;
        } catch (System.Data.Common.DbException) {
            throw;
        } catch (Exception ex) {
           throw ExceptionTranslator.Translate(ex);
        }
	}

    internal override void Initialize() {
    	// Properties are seeded before the ProviderDataConnection is built, so SetParameters gets
    	// the full set. Calling Initialize again replaces any existing data connection.
    	InitializeProperties();
		_dataConnection = new ProviderDataConnection(ProviderConfig.ProviderDescription);
		_dataConnection.SetParameters(connectionProperties);
	}

	/// <summary>
	/// Both connString and _dataConnection are dereferenced here. An RTK value from the connection
	/// string is only used when no key is known yet.
	/// </summary>
	internal void CheckLicenseKey() {
		if (!rtk_pass) {
			if(!string.IsNullOrEmpty(connString.RTK) && string.IsNullOrEmpty(this.rtk)) {
				this.rtk = connString.RTK;
			}
			
			if(TrialLicenseValidator.IsTrialLicense()) {
				TrialLicenseValidator.GetLicenseStatus(15, typeof(System.Data.CData.MySQL.MySQLConnection), rtk, ref daysLeft);
				// Only trial licenses with 1 to 30 days left get a fixed limit of 50 rows. For
				// example, daysLeft 12 gives 50. A value of 0, -1 or 45 instead reads
				// TrialVersionRowsLimit and falls back to the current defaultRowLimit.
				if (daysLeft > 0 && daysLeft <= 30) {
					_dataConnection.defaultRowLimit = 50;
				} else {
					_dataConnection.defaultRowLimit = _dataConnection.GetConnectionPropertyAsInt("TrialVersionRowsLimit", _dataConnection.defaultRowLimit);
				}
			} else {
			  // Outside trial mode, a valid OEMKey property skips the status call. An invalid or
			  // missing OEMKey leads to the same status check that is used for a runtime key.
			  string OEM = _dataConnection.GetConnectionProperty("OEMKey");
			  if(!SecurityHelpers.IsNullOrEmpty(OEM)) {				
				if (!LicenseKeyValidator.VerifyOemKey(OEM)) {
					LicenseKeyValidator.GetLicenseStatus(15, typeof(System.Data.CData.MySQL.MySQLConnection), rtk, ref daysLeft);
				}
			  } else {
				LicenseKeyValidator.GetLicenseStatus(15, typeof(System.Data.CData.MySQL.MySQLConnection), rtk, ref daysLeft);
			  }
			}
			// Reached whatever status was returned, so the checks above are not repeated. If a
			// call above throws, this line is skipped.
			rtk_pass = true;
		}
	}

	/// <summary>
	/// Returns a collection of last statement execution result.
	/// </summary>
	/// <returns>A dictionary object containing execution results.</returns>
	/// <remarks>
	/// This method can be used to check the last statement execution result.
	/// </remarks>
	public System.Collections.Hashtable GetLastResult() {
		return LastResult();
	}
	
	/// <summary>
	/// Forces the driver to test the connection.
	/// </summary>
    public void TestConnection () {
		// Uses the base class's OpenAndLoadConfig to exercise the connection.
		base.OpenAndLoadConfig();
	}

	/// <summary>
	/// Sets a connection property.
	/// </summary>
	public void SetConnectionProperty(string name, object value) {
		// The name is normalized before it is stored. Only names starting with "_modify_" (checked
		// on the raw name, case-sensitive) are pushed to an existing data connection, as strings;
		// string.Concat turns null into "". Other names take effect when the data connection is
		// next built, unless ConnectionString is set first, which discards them.
		connectionProperties.Set(SecurityHelpers.Normalize(name), value);

		if(_dataConnection != null && name.StartsWith("_modify_")) {
			_dataConnection.SetConnectionProperty(SecurityHelpers.Normalize(name), string.Concat(value));
		}
	}


	/// <summary>
	/// Returns schema information for the data source of this
	/// <see cref="MySQLConnection"/>.
	/// </summary>
	/// <returns>A <see cref="DataTable"/> listing the metadata collections of this <see cref="MySQLConnection"/>.</returns>
    public override DataTable GetSchema()
    {
        // With no argument, the MetaDataCollections collection is returned with no restrictions.
        return GetSchema(SchemaCollections.MetaDataCollections);
    }

	
	public override System.Data.DataTable GetSchema(string collection) {
		// Passing null restrictions means the collection is returned unfiltered.
		return GetSchema(collection, null);
	}

	public override System.Data.DataTable GetSchema(string collection, string[] restrictions) {
		try {
            // DbException is rethrown unchanged, and every other exception is translated.
            return GetSchemaInternal(collection, restrictions);
        } catch (System.Data.Common.DbException) {
            throw;
        } catch (Exception ex) {
           throw ExceptionTranslator.Translate(ex);
        }
	}

	/// <summary>
	/// Executes a configuration expression.
	/// </summary>
	public string Config(string config) {
		// The expression is parsed first, and the parsed form is then executed against the base
		// configuration.
		ConfigParser exp = new ConfigParser(config);
		string value = ExecuteConfig(exp);
		return value;
	}

	/// <summary>
	/// Clears the connection pool for the provided connection
	/// </summary>
	public static void ClearPool(MySQLConnection connection) {
		// A null connection is ignored. The pool is keyed by the raw string stored on the
		// instance, not by the rebuilt ConnectionString.
		if(connection != null)
			ConnectionManager.GetInstance().ClearPool(connection.connectionString);
	}

	/// <summary>
	/// Clears all connection pools
	/// </summary>
	public static void ClearAllPools() {
		ConnectionManager.GetInstance().ClearAll();
	}
    
	public object Clone() {
		// The clone gets the rebuilt connection string and the current key, and runs the full
		// constructor license logic again. Properties set through SetConnectionProperty are not
		// carried over.
		return new System.Data.CData.MySQL.MySQLConnection(this.ConnectionString, this.rtk);
	}


	public void SetSchemaDefinition(ISchemaDefinition schemaDefinition) {
			// Passing null clears the definition, and any other value is wrapped in
			// SchemaDefinitionAdapter. Either branch goes through DataConnection, so a data
			// connection may be created here.
			if (schemaDefinition == null) {
				DataConnection.SetSchemaDefinition((SchemaDefinitionBase)null);
			} else {
				DataConnection.SetSchemaDefinition(new SchemaDefinitionAdapter(schemaDefinition));
			}
	}

	public System.Collections.Generic.List<global::EvdeFen.Sql.SQLWarning> GetWarnings() {
		System.Collections.Generic.List<global::EvdeFen.Sql.SQLWarning> warnings = null;
		return warnings;
	}

	public void ClearWarnings() {
	}

	/// <summary>
	/// Each documented setting is copied only when its normalized key is absent. As a result,
	/// values from SetConnectionProperty or an earlier call are kept, and calling this twice adds
	/// nothing.
	/// </summary>
	private void InitializeProperties() {
		MySQLConnectionStringBuilder connProperties = (MySQLConnectionStringBuilder)ConnString;
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Characterset")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Characterset")), connProperties.Characterset.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("ConnectionLifeTime")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("ConnectionLifeTime")), connProperties.ConnectionLifeTime.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Database")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Database")), connProperties.Database.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("FirewallPassword")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("FirewallPassword")), connProperties.FirewallPassword.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("FirewallPort")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("FirewallPort")), connProperties.FirewallPort.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("FirewallServer")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("FirewallServer")), connProperties.FirewallServer.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("FirewallType")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("FirewallType")), connProperties.FirewallType.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("FirewallUser")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("FirewallUser")), connProperties.FirewallUser.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("IntegratedSecurity")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("IntegratedSecurity")), connProperties.IntegratedSecurity.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Location")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Location")), connProperties.Location.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Logfile")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Logfile")), connProperties.Logfile.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("MaxLogFileCount")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("MaxLogFileCount")), connProperties.MaxLogFileCount.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("MaxLogFileSize")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("MaxLogFileSize")), connProperties.MaxLogFileSize.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("MaxRows")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("MaxRows")), connProperties.MaxRows.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Other")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Other")), connProperties.Other.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Password")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Password")), connProperties.Password.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("PoolIdleTimeout")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("PoolIdleTimeout")), connProperties.PoolIdleTimeout.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("PoolMaxSize")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("PoolMaxSize")), connProperties.PoolMaxSize.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("PoolMinSize")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("PoolMinSize")), connProperties.PoolMinSize.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("PoolWaitTime")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("PoolWaitTime")), connProperties.PoolWaitTime.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Port")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Port")), connProperties.Port.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("QueryPassthrough")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("QueryPassthrough")), connProperties.QueryPassthrough.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Readonly")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Readonly")), connProperties.Readonly.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("ReturnCatalog")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("ReturnCatalog")), connProperties.ReturnCatalog.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("RTK")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("RTK")), connProperties.RTK.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Server")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Server")), connProperties.Server.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSHClientCert")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSHClientCert")), connProperties.SSHClientCert.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSHClientCertPassword")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSHClientCertPassword")), connProperties.SSHClientCertPassword.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSHClientCertSubject")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSHClientCertSubject")), connProperties.SSHClientCertSubject.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSHClientCertType")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSHClientCertType")), connProperties.SSHClientCertType.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSHPassword")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSHPassword")), connProperties.SSHPassword.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSHPort")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSHPort")), connProperties.SSHPort.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSHServer")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSHServer")), connProperties.SSHServer.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSHServerFingerPrint")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSHServerFingerPrint")), connProperties.SSHServerFingerPrint.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSHUser")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSHUser")), connProperties.SSHUser.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSLClientCert")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSLClientCert")), connProperties.SSLClientCert.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSLClientCertPassword")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSLClientCertPassword")), connProperties.SSLClientCertPassword.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSLClientCertSubject")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSLClientCertSubject")), connProperties.SSLClientCertSubject.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSLClientCertType")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSLClientCertType")), connProperties.SSLClientCertType.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("SSLServerCert")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("SSLServerCert")), connProperties.SSLServerCert.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Tables")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Tables")), connProperties.Tables.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Timeout")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Timeout")), connProperties.Timeout.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("UseConnectionPooling")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("UseConnectionPooling")), connProperties.UseConnectionPooling.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("User")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("User")), connProperties.User.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("UseSSH")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("UseSSH")), connProperties.UseSSH.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("UseSSL")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("UseSSL")), connProperties.UseSSL.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Verbosity")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Verbosity")), connProperties.Verbosity.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("Views")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("Views")), connProperties.Views.ToString());
		}
		if(!connectionProperties.ContainsKey(SecurityHelpers.Normalize(("ZeroDatesToNull")))) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(("ZeroDatesToNull")), connProperties.ZeroDatesToNull.ToString());
		}
		// Undocumented properties are copied last and without a presence check. They overwrite any
		// earlier value with the same normalized key, including one set through
		// SetConnectionProperty.
		foreach (System.Collections.Generic.KeyValuePair<string, string> pair in connProperties.UndocumentedProperties) {
			this.connectionProperties.Set(SecurityHelpers.Normalize(pair.Key), pair.Value);
		}
	}
}
}

#pragma warning restore 1591
