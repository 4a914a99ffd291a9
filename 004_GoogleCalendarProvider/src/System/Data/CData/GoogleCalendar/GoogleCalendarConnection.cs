/*
 * An ADO.NET connection that holds the raw connection string and a native connection object, and
 * creates that native connection only on first need. ConnString turns the raw string into a typed
 * builder, taken from ConnectionManager's cached info or parsed fresh. InitializeProperties copies
 * builder settings into connectionProperties before Initialize or Open hands them to the native
 * layer. The constructor checks the license, either from an OEMKey in the string, an explicit
 * runtime key, or LicenseManager with GoogleCalendarConnectionExtraValues as provider.
 * SchemaDefinitionAdapter passes a caller's ISchemaDefinition to the native schema handler.
 */
using System;
using System.Collections;
using System.Drawing.Design;
using System.Text;
using System.Data;
using System.Data.Common;
using System.Threading;
using System.Transactions;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections.Generic;
using GoogleCalendarProvider;
namespace System.Data.CData.GoogleCalendar{
  [ToolboxItem("System.Data.CData.GoogleCalendar.GoogleCalendarConnectionToolboxItem, System.Data.CData.GoogleCalendar.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  [Designer("System.Data.CData.GoogleCalendar.GoogleCalendarConnectionDesigner, System.Data.CData.GoogleCalendar.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  [LicenseProvider(typeof(GoogleCalendarConnectionExtraValues))]
public class GoogleCalendarConnection:ProviderConnection,IDbConnection,IDisposable,ICloneable{
  /// <summary>
  /// Runtime key supplied to the constructor or through RuntimeLicense. CheckRuntimeLicense,
  /// ApplyLicenseState and Clone read it, so clearing it changes what they see.
  /// </summary>
  private String rtk;
  /// <summary>
  /// Holds the transaction returned by the latest BeginTransaction call. Close disposes it and sets
  /// it to null before closing the native connection.
  /// </summary>
  private GoogleCalendarTransaction _transaction;
  /// <summary>
  /// Receives the License returned by LicenseManager.Validate when the constructor runs in
  /// design-time mode.
  /// </summary>
  private License lob;
  /// <summary>
  /// Both LockContext and UnlockContext are given this same object, so the unlock in the
  /// constructor's finally releases the lock it took. The static constructor creates it once for
  /// all instances.
  /// </summary>
  private static readonly object licenseManagerLock;
  [ParenthesizePropertyName(true)]
  [Editor(typeof(AboutGoogleCalendarConnectionTypeEditor),typeof(UITypeEditor))]
  [DefaultValue("CData ADO.NET Provider for Google Calendar 2019 - www.vendor.example")]
  [Description("Information about the component. Click to visit the product web page.")]
  public string About{
    // Always returns the fixed build text, whatever was assigned, because the setter below
    // discards its value.
    get{
      string about=("CData ADO.NET Provider for Google Calendar 2019 [Build 7285]");
      return about;
    }
    set{}
  }
  /// <summary>
  /// Runs once before any instance exists, so the lock object is ready and the locale is set to
  /// "en" before the first license check.
  /// </summary>
  static GoogleCalendarConnection(){
    licenseManagerLock=new object();
    Localization.SetLocale("en");
  }
  /// <summary>
  /// Goes through the one-string constructor with an empty string, so rtk is null and the
  /// LicenseManager path decides the license.
  /// </summary>
  public GoogleCalendarConnection():this(""){}
  ~GoogleCalendarConnection(){
  }
  /// <summary>
  /// Reads settings.ConnectionString directly, so a null builder throws NullReferenceException
  /// before any license check runs.
  /// </summary>
  public GoogleCalendarConnection(GoogleCalendarConnectionStringBuilder settings):this(settings.ConnectionString,null){}
  public GoogleCalendarConnection(GoogleCalendarConnectionStringBuilder settings,string rtk):this(settings.ConnectionString,rtk){}
  public GoogleCalendarConnection(string connectionString):this(connectionString,null){}
  internal GoogleCalendarConnectionStringBuilder connString=null;
  private bool rtk_pass=false;
  private int daysLeft=-1;
  /// <summary>
  /// License checks run in a fixed order. A valid OEMKey in the string returns at once and skips
  /// everything else. Otherwise an explicit rtk is validated. Otherwise LicenseManager.Validate
  /// runs, with the validation context swapped out at runtime.
  /// </summary>
  public GoogleCalendarConnection(string connectionString,string rtk){rawConnectionString=connectionString;
    bool condition;
    try{
        #region Designer
        // Matches "OEMKey" anywhere in the text, even inside a value. Because & evaluates both
        // sides, a null string makes IndexOf throw, and the empty catch below absorbs that so the
        // key checks still run.
        condition=!ConnectionStringUtil.IsEmpty(connectionString)
&connectionString.IndexOf("OEMKey",StringComparison.CurrentCultureIgnoreCase)>-1;
  if(condition){
          ConnectionStringParser parser=new ConnectionStringParser(connectionString);
          NameValueHint pair;
          while((pair=parser.Next())!=null){
      // Only the first pair named OEMKey counts. If its value is valid, rtk_pass becomes true and
      // the constructor ends. A null or invalid value breaks out of the loop and later pairs are
      // not examined.
      if(ConnectionStringUtil.EqualsIgnoreCase("OEMKey",pair.Name)){String oemkey=pair.Hint;if(oemkey!=null){if(LicenseKeyStore.IsValidOemKey(oemkey)){rtk_pass=true;return;}}break;}
    }
  }
        #endregion
        }catch(Exception){}
        if(rtk!=null){
          this.rtk=rtk;
          // This call sits outside any try, so a rejected runtime key throws out of the
          // constructor and rtk_pass stays false. It updates the daysLeft field through ref.
          LicenseKeyStore.ValidateRuntimeKey(13,typeof(GoogleCalendarConnection),rtk, ref daysLeft);
          rtk_pass=true;
        }else{
    // Taken whenever the usage mode is not design time, which includes normal runtime use.
    condition=!LicenseManager.CurrentContext.UsageMode.Equals(LicenseUsageMode.Designtime);
    if(condition){
      // Saves the current context, installs a LicenseKeyContext and locks it, then validates. Any
      // exception from Validate is discarded, so runtime construction continues whatever the
      // outcome.
      lock(typeof(LicenseManager)){LicenseContext context=LicenseManager.CurrentContext;
      try{
        #region Designer
        LicenseManager.CurrentContext=new LicenseKeyContext();
        LicenseManager.LockContext(licenseManagerLock);
        #endregion
        LicenseManager.Validate(typeof(GoogleCalendarConnection),this);
      }catch(Exception){
      }finally{LicenseManager.UnlockContext(licenseManagerLock);
        LicenseManager.CurrentContext=context;
      }}
    }else{
      // In design mode Validate is not wrapped in try, so a failure propagates to the designer
      // that is creating the connection.
      lob=LicenseManager.Validate(typeof(GoogleCalendarConnection),this);
    }}
  }
  /// <summary>
  /// When the last handler is removed, the native log subscription is cleared too, but only if a
  /// native connection already exists. The field is read once into a local so the null check and
  /// the call use the same object.
  /// </summary>
  public event ProviderConnection.LogEventHandler Log {add{logHandler+=value;}remove{logHandler-=value;NativeConnection2 conn=nativeConnection;if(logHandler==null&&conn!=null)conn.SetLogSubscription((LogSubscription)null);}}
  public event SyncTransformEventHandler SyncTransformSchema{
    add{_transformSchemaHandler=Delegate.Combine(_transformSchemaHandler,value);}
    remove{_transformSchemaHandler=Delegate.Remove(_transformSchemaHandler,value);}
  }
  public event SyncTransformEventHandler SyncTransformRow{
    add{_transformRowHandler=Delegate.Combine(_transformRowHandler,value);}
    remove{_transformRowHandler=Delegate.Remove(_transformRowHandler,value);}
  }
  [DefaultValue("")]
  [Browsable(false)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
  [Category("GoogleCalendar")] 
  [Description("Runtime license key (derived automatically from the development license).")]
  public string RuntimeLicense{
    // The local daysLeft hides the field, so this getter never changes the license countdown
    // stored on the instance.
    get{
      int daysLeft;
      // A non-empty stored key is returned as is, and no machine lookup happens.
      if(rtk!=null&&rtk.Length>0){
        return rtk;
      }
      try{
        #region Designer
  // Caches the machine key in rtk, so later reads return it without another lookup. Lookup
  // failures are swallowed and leave rtk unchanged.
  daysLeft=0;rtk=LicenseKeyStore.GetMachineKey(13,typeof(GoogleCalendarConnection), ref daysLeft);
        #endregion
      }catch(Exception){}
      return rtk==null?"":rtk;
    }
    // Null or empty values are ignored and the previous key is kept. "-" clears the key: it is
    // first stored as "-", then the check below sets rtk to null.
    set{
      if(value!=null&&value.Length>0){
        this.rtk=value;
      }
      if(value=="-"){
        this.rtk=null;
      }
    }
  }
  public bool CheckRuntimeLicense {
    get {      
      #region Designer
  // Only a result of 0 counts as valid. Any other code, negative or positive, gives false.
  int fin = LicenseKeyStore.CheckRuntimeKey(13, rtk);
      if(fin==0){
        return true;
      }else{return false;}
      #endregion
    }
  }
	/// <summary>
	/// Builds the builder lazily and caches it in connString. A builder already registered with
	/// ConnectionManager for the same raw string is reused instead of parsing again. The cast
	/// assumes that registered builder is a GoogleCalendarConnectionStringBuilder.
	/// </summary>
	internal override DbConnectionStringBuilder ConnString{
    get{
      
      if(connString==null){
        ConnectionInfo salt=ConnectionManager.GetInstance().GetConnectionInfo(rawConnectionString);
        if(salt!=null&&salt.Builder!=null){
          connString=(GoogleCalendarConnectionStringBuilder)salt.Builder;
          return connString;
        }else{
          connString=new GoogleCalendarConnectionStringBuilder(rawConnectionString);
          return connString;
        }
      }
      return connString;
    }
  }
	public override string ConnectionString{
		#region Designer
		get{
			// Returns the builder's rendering of the settings, which may differ in form from the
			// raw string that was assigned.
			GoogleCalendarConnectionStringBuilder connString=(GoogleCalendarConnectionStringBuilder)ConnString;String retValue=connString.ConnectionString;return retValue;
		}
		#endregion 
		// Resets the live connection before storing the new text. Clearing connString makes the
		// next ConnString read rebuild from the new string instead of returning the old builder.
		set{
			ResetConnection();
			rawConnectionString=value;
			connString=null;
		}
	}
  internal override NativeConnection2 DataConnection{
    get{
      // Reading any property that goes through DataConnection, such as ConnectionTimeout or
      // Database, creates the native connection even if Open was never called.
      if(nativeConnection==null)Initialize();
      return nativeConnection;
    }
  }
	public override int ConnectionTimeout {
	  #region Designer
	  get{
      int timeout=DataConnection.GetConnectionTimeout();return timeout;
     }
     #endregion
	}
	public override string Database {
	  #region Designer
	  get{
      string dataBase=DataConnection.GetCatalogName();
      // An empty catalog name is reported as null, not as an empty string.
      if(ConnectionStringUtil.IsEmpty(dataBase)){
        return null;
      }else{
        return dataBase;
      }
     }
     #endregion
	}
	public override string DataSource {
	  #region Designer
	  get{
      // Reports the product name from ProviderSettings, not a server address taken from the
      // connection string.
      string dataSource=ProviderSettings.ProductName;return dataSource;
     }
     #endregion
	}
	protected override System.Data.Common.DbProviderFactory DbProviderFactory {
	  #region Designer
	  get{
      System.Data.Common.DbProviderFactory dbProviderFactory=ProviderFactory;return dbProviderFactory;
     }
     #endregion
	}
	public GoogleCalendarProviderFactory ProviderFactory {
	  #region Designer
	  get{
      GoogleCalendarProviderFactory googleCalendarProviderFactory=GoogleCalendarProviderFactory.Instance;return googleCalendarProviderFactory;
     }
     #endregion
	}
	public override string ServerVersion {
	  #region Designer
	  get{
      string serverVersion="19.0.7285.0";return serverVersion;
     }
     #endregion
	}
	public override ConnectionState State {
	  #region Designer
	  get{
      // Only Open or Closed is ever reported. A native connection that has not been created yet
      // counts as Closed.
      ConnectionState state=(nativeConnection!=null&&nativeConnection.IsOpen())?ConnectionState.Open:ConnectionState.Closed;return state;
     }
     #endregion
	}
  /// <summary>
  /// The DbConnection entry point goes to the typed BeginTransaction, so both paths behave the
  /// same.
  /// </summary>
  protected override System.Data.Common.DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) {
    DbTransaction transaction=BeginTransaction(isolationLevel);
    return transaction;
  }
	public static void RegisterFunction(global::EvdeFen.Sql.IFunction function){
	  #region Designer
	  FunctionRegistry.Register(function);
	   #endregion
}
	public GoogleCalendarTransaction BeginTransaction(IsolationLevel isolationLevel) {
	  #region Designer
    // Transaction support is off unless the SupportTransaction option is set (default false). When
    // it is off, a transaction object is returned without opening the connection or touching the
    // native layer.
    if(ProviderConfig.OptionsBuilder.GetConfigAsBoolean(global::EvdeFen.Sql.DbOptions.SupportTransaction,false)){
      try{
        if(State!=ConnectionState.Open){
          Open();
        }
        // The isolation level must be set before StartTransaction so the new transaction uses it.
        // The enum's numeric value is passed through unchanged.
        nativeConnection.SetIsolationLevel((int)isolationLevel); nativeConnection.StartTransaction();
      }catch(Exception e){throw ExceptionMapper.Map(e);}
      _transaction=new GoogleCalendarTransaction(this,isolationLevel);
    }else{_transaction=new GoogleCalendarTransaction(this);}
    return _transaction;
    #endregion		
	}
	public override void EnlistTransaction(System.Transactions.Transaction transaction) {
    #region Designer
    #endregion
	}
#pragma warning disable 1591
	public override void ChangeDatabase(string databaseName) {
    #region Designer
    #endregion
	}
#pragma warning restore 1591
	public override void Close() {
    #region Designer
    // Starts as Closed so the variable has a value even if disposing the transaction throws first.
    ConnectionState originalState=ConnectionState.Closed;
    try{
      // Disposes the pending transaction before base.Close, while the native connection is still
      // available to it.
      if(_transaction!=null){
        _transaction.Dispose();
        _transaction=null;
      }
      originalState=State;
      base.Close();
      // StateChange is raised only on an actual change. Closing a connection that is already
      // closed raises nothing.
      if(originalState!=State)
        OnStateChange(new StateChangeEventArgs(originalState, State));
    }catch(Exception e){throw ExceptionMapper.Map(e);}
    #endregion		
	}
  protected override System.Data.Common.DbCommand CreateDbCommand() {
    // Creates a command with empty text that is bound to this connection. CreateCommand below does
    // the same but returns the typed command.
    DbCommand dbCommand=new GoogleCalendarCommand("",this);;
    return dbCommand;
  }
	public GoogleCalendarCommand CreateCommand() {
	  #region Designer
    GoogleCalendarCommand googleCalendarCommand=new GoogleCalendarCommand("",this);
    return googleCalendarCommand;
	  #endregion 
  }
	public override void Open() {
	  #region Designer
	  // Returns early when already open, so calling Open again neither reconnects nor raises
	  // StateChange.
	  if(State==ConnectionState.Open)
	    return;
	  try{
      ConnectionInfo sd=ConnectionManager.GetInstance().GetConnectionInfo(rawConnectionString);
      // Fills connectionProperties from the builder only when ConnectionManager holds no info for
      // this raw string.
      if(sd==null)
        InitializeProperties();
      ConnectionState originalState=State;
      base.Open();
      if(originalState!=State)
        OnStateChange(new StateChangeEventArgs(originalState, State));
    }catch(ArgumentException){
      throw;
    }catch(DbException){
      throw;
    }catch(Exception e){
      throw ExceptionMapper.Map(e);
    }
	  #endregion		
	}
	/// <summary>
	/// Order matters here: properties must be filled before the native connection is created and
	/// given them, or it would start without the connection-string settings.
	/// </summary>
	internal override void Initialize() {
    InitializeProperties();
    nativeConnection=new NativeConnectionImpl(ProviderSettings.ProviderFrameworkName);
    nativeConnection.SetProperties(connectionProperties);
  }
	 internal void ApplyLicenseState(){
		string skey;
		// rtk_pass makes this run at most once per instance, and also skips it entirely after a
		// constructor check has passed.
		if(!rtk_pass){
			if(!string.IsNullOrEmpty(connString.RTK)&&string.IsNullOrEmpty(rtk))
				rtk=connString.RTK;
			if(LicenseChecker.IsCallerTrusted()){
				  LicenseChecker.ValidateKey(13, typeof(GoogleCalendarConnection), rtk, ref daysLeft);
          // With 1 to 30 days left the row limit is 50; for example daysLeft=12 gives 50.
          // Otherwise, for instance 0, -1 or 45, the limit comes from the TrialVersionRowsLimit
          // property, with the current RowLimit as its default.
          if(daysLeft>0&daysLeft<=30){
	  				nativeConnection.RowLimit=50;
	  			}else{
	  				nativeConnection.RowLimit=nativeConnection.GetIntProperty("TrialVersionRowsLimit",nativeConnection.RowLimit);	
	  			}
			}else{
			  // Reads OEMKey from the native connection's properties rather than the raw string. A
			  // valid key skips validation. An invalid or empty key falls back to validating rtk.
			  skey = nativeConnection.GetConnectionProperty("OEMKey");
				if (!ConnectionStringUtil.IsEmpty(skey)) {
				  if(LicenseKeyStore.IsValidOemKey(skey)){
				  }else{
						LicenseKeyStore.ValidateRuntimeKey(13, typeof(GoogleCalendarConnection), rtk, ref daysLeft);
					}
				} else {
					LicenseKeyStore.ValidateRuntimeKey(13, typeof(GoogleCalendarConnection), rtk, ref daysLeft);
				}
			}
			rtk_pass=true;
		}
	}
	public Hashtable GetLastResult() {
	  #region Designer
    return FetchLastResult();
	  #endregion 
	}
  public void TestConnection() {
	  #region Designer
    RunConnectionTest();
    #endregion
  }
	/// <summary>
	/// The value is always stored under the normalized key. It reaches a live native connection
	/// only when one exists and the name, as passed, starts with "_modify_". value + "" turns null
	/// into an empty string. InitializeProperties skips keys that are already present, so values
	/// set here before opening take precedence over the connection string.
	/// </summary>
	public void SetConnectionProperty(string name, object value) {
	  #region Designer
    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey(name), value);
    if (nativeConnection!=null&&name.StartsWith("_modify_")) {
      nativeConnection.SetConnectionProperty(ConnectionStringUtil.NormalizeKey(name), value + "");
    }
	  #endregion 
	}
	public override DataTable GetSchema() {
	  #region Designer
    // Each overload passes defaults to the next: no argument means MetaDataCollections, and no
    // restrictions means null. All of them end in GetSchemaTable.
    DataTable dataTable=GetSchema(SchemaCollectionNames.MetaDataCollections);return dataTable;
	  #endregion 
	}
	public override DataTable GetSchema(string collection) {
    #region Designer
    DataTable dataTable=GetSchema(collection,null);return dataTable;
    #endregion
	}
#pragma warning disable 1591
	public override DataTable GetSchema(string collection, string[] restrictions) {
	  #region Designer
    // DbException passes through unchanged. Any other exception is converted by ExceptionMapper.
    try{
      return GetSchemaTable(collection,restrictions);
    }catch(DbException){
      throw;
    }catch(Exception e){
      throw ExceptionMapper.Map(e);
    }
	  #endregion 
	}
  public string Config(string config){
    #region Designer
    // Parses the text into a ConfigBuilder and returns whatever ApplyConfig reports for it.
    ConfigBuilder commandProps=new ConfigBuilder(config);
    return ApplyConfig(commandProps);
    #endregion
  }
#pragma warning restore 1591
	public static void ClearPool(GoogleCalendarConnection connection) {
	  #region Designer
    // A null connection is ignored. Pools are keyed by the raw connection string, not by the
    // builder's rendering.
    if(connection!=null){
      ConnectionManager.GetInstance().ClearPool(connection.rawConnectionString);
    }
	  #endregion 
	}
	public static void ClearAllPools() {
	  #region Designer
    ConnectionManager.GetInstance().ClearAll();
	  #endregion 
	}
#pragma warning disable 1591
	public object Clone() {
	  #region Designer
    // Uses the builder's ConnectionString and the current rtk, so the clone goes through the
    // constructor's license checks again. connectionProperties, event handlers and open state are
    // not carried over.
    object newConn=new GoogleCalendarConnection(ConnectionString, rtk);return newConn;
	  #endregion 
	}
  public void SetSchemaDefinition(ISchemaDefinition schemaDefinition) {
    #region Designer
    // A null definition removes the handler. Both branches create the native connection if needed.
    if (schemaDefinition==null) {
      DataConnection.SetSchemaDefinitionHandler((SchemaDefinitionHandler)null);
    }
    else{
      DataConnection.SetSchemaDefinitionHandler(new SchemaDefinitionAdapter(schemaDefinition));
    }
    #endregion
  }
  public List<global::EvdeFen.Sql.SQLWarning> GetWarnings() {
    #region Designer
    // Returns null, not an empty list, so callers must check for null before iterating.
    List<global::EvdeFen.Sql.SQLWarning> wl=null;
    return wl;
    #endregion
  }
  public void ClearWarnings(){
  }
	#region helpers
	void InitializeProperties() {
    // For each named setting, the builder value is converted with ToString and stored only if that
    // key is absent. Calling this a second time therefore changes nothing, and values set earlier
    // through SetConnectionProperty are kept.
    GoogleCalendarConnectionStringBuilder connString=(GoogleCalendarConnectionStringBuilder)ConnString;	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("AutoCache"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("AutoCache"),connString.AutoCache.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("CacheConnection"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("CacheConnection"),connString.CacheConnection.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("CacheLocation"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("CacheLocation"),connString.CacheLocation.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("CacheMetadata"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("CacheMetadata"),connString.CacheMetadata.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("CacheProvider"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("CacheProvider"),connString.CacheProvider.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("CacheTolerance"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("CacheTolerance"),connString.CacheTolerance.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("ConnectionLifeTime"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("ConnectionLifeTime"),connString.ConnectionLifeTime.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("FirewallPassword"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("FirewallPassword"),connString.FirewallPassword.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("FirewallPort"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("FirewallPort"),connString.FirewallPort.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("FirewallServer"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("FirewallServer"),connString.FirewallServer.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("FirewallType"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("FirewallType"),connString.FirewallType.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("FirewallUser"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("FirewallUser"),connString.FirewallUser.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("InitiateOAuth"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("InitiateOAuth"),connString.InitiateOAuth.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("Location"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("Location"),connString.Location.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("Logfile"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("Logfile"),connString.Logfile.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("MaxLogFileCount"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("MaxLogFileCount"),connString.MaxLogFileCount.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("MaxLogFileSize"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("MaxLogFileSize"),connString.MaxLogFileSize.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("MaxRows"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("MaxRows"),connString.MaxRows.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthAccessToken"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthAccessToken"),connString.OAuthAccessToken.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthClientId"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthClientId"),connString.OAuthClientId.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthClientSecret"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthClientSecret"),connString.OAuthClientSecret.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthJWTCert"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthJWTCert"),connString.OAuthJWTCert.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthJWTCertPassword"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthJWTCertPassword"),connString.OAuthJWTCertPassword.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthJWTCertSubject"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthJWTCertSubject"),connString.OAuthJWTCertSubject.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthJWTCertType"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthJWTCertType"),connString.OAuthJWTCertType.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthJWTIssuer"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthJWTIssuer"),connString.OAuthJWTIssuer.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthJWTSubject"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthJWTSubject"),connString.OAuthJWTSubject.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthRefreshToken"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthRefreshToken"),connString.OAuthRefreshToken.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthSettingsLocation"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthSettingsLocation"),connString.OAuthSettingsLocation.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("OAuthVerifier"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("OAuthVerifier"),connString.OAuthVerifier.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("Offline"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("Offline"),connString.Offline.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("Other"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("Other"),connString.Other.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("PoolIdleTimeout"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("PoolIdleTimeout"),connString.PoolIdleTimeout.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("PoolMaxSize"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("PoolMaxSize"),connString.PoolMaxSize.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("PoolMinSize"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("PoolMinSize"),connString.PoolMinSize.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("PoolWaitTime"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("PoolWaitTime"),connString.PoolWaitTime.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("ProxyAuthScheme"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("ProxyAuthScheme"),connString.ProxyAuthScheme.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("ProxyAutoDetect"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("ProxyAutoDetect"),connString.ProxyAutoDetect.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("ProxyExceptions"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("ProxyExceptions"),connString.ProxyExceptions.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("ProxyPassword"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("ProxyPassword"),connString.ProxyPassword.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("ProxyPort"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("ProxyPort"),connString.ProxyPort.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("ProxyServer"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("ProxyServer"),connString.ProxyServer.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("ProxySSLType"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("ProxySSLType"),connString.ProxySSLType.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("ProxyUser"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("ProxyUser"),connString.ProxyUser.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("PseudoColumns"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("PseudoColumns"),connString.PseudoColumns.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("Readonly"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("Readonly"),connString.Readonly.ToString());
	  }
	  // The RTK value copied here is what ApplyLicenseState can later read back through
	  // connString.RTK.
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("RTK"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("RTK"),connString.RTK.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("SSLServerCert"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("SSLServerCert"),connString.SSLServerCert.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("SupportEnhancedSQL"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("SupportEnhancedSQL"),connString.SupportEnhancedSQL.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("Tables"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("Tables"),connString.Tables.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("Timeout"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("Timeout"),connString.Timeout.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("UseConnectionPooling"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("UseConnectionPooling"),connString.UseConnectionPooling.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("Verbosity"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("Verbosity"),connString.Verbosity.ToString());
	  }
	  if(!connectionProperties.ContainsKey(ConnectionStringUtil.NormalizeKey("Views"))){
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey("Views"),connString.Views.ToString());
	  }
	  // Unlike the named settings above, undocumented properties are written without a presence
	  // check and overwrite any earlier value under the same normalized key.
	  foreach (KeyValuePair<string, string> kvp in connString.UndocumentedProperties) {
	    connectionProperties.SetValue(ConnectionStringUtil.NormalizeKey(kvp.Key),kvp.Value);
	  }
	}
  #endregion
  #pragma warning restore 1591
}
 /// <summary>
 /// LicenseManager.Validate reaches this provider through the LicenseProvider attribute on the
 /// connection class. At runtime it uses a saved key if one exists; otherwise it looks up a key and
 /// saves it into the context.
 /// </summary>
 sealed class GoogleCalendarConnectionExtraValues:LicenseProvider{
   public override License GetLicense(LicenseContext context,Type type,object instance,bool allowExceptions){
     int daysLeft=0;
     License license = null;
     #region Designer
     // A null context yields a null license instead of an exception.
     if(null==context){return null;}
     if (context.UsageMode== LicenseUsageMode.Runtime){
       String key=context.GetSavedLicenseKey(type,null);
       if(key!=null&&license==null){
         // The key is encoded with Encoding.Default and a trailing '\0' before being wrapped.
         license=new LicenseKeyHolder(Encoding.Default.GetBytes(key+"\0"));
         // Assumes the validated instance is a GoogleCalendarConnection; any other type raises
         // InvalidCastException here. Assigning RuntimeLicense copies the saved key onto the
         // connection through that property's setter rules.
         GoogleCalendarConnection concrete=(GoogleCalendarConnection)instance;
         concrete.RuntimeLicense=key;
       }
       if(license!=null){
         return license;
       }
     }
    
     if(null==license){
       String key=null;
       try{
         #region Designer
    // Trusted callers get the license text and untrusted ones the machine key. Both update the
    // local daysLeft, and any failure leaves key null.
    if(LicenseChecker.IsCallerTrusted()){
      key=LicenseChecker.GetLicenseText(1, type, ref daysLeft);
    }else{
      key=LicenseKeyStore.GetMachineKey(1,type, ref daysLeft);
    }
         #endregion
       }catch(Exception){}
      
       if(key!=null){
         // Only a found key is saved, so a later runtime GetLicense call in the same context can
         // take the saved-key path above.
         context.SetSavedLicenseKey(type, key);
       }
     }
     #endregion
     // Whether or not a key was found, this path returns a holder with no key bytes; the key found
     // here is kept only in the context.
     return new LicenseKeyHolder(null);
   }
 }
#pragma warning disable 1591
[System.Runtime.InteropServices.ComVisible(false)]
   public class AboutGoogleCalendarConnectionTypeEditor:TypeEditorBase{
  public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value){
  #region Designer
    // Opens the about display through ShowAbout with argument 0 and returns what it returns as the
    // edited value.
    object about=ShowAbout(0,context,provider,value);
    return about;
    #endregion
  }
   }
#pragma warning restore 1591
}
namespace GoogleCalendarProvider{
  using System.Data.CData.GoogleCalendar;
 /// <summary>
 /// Lets the native layer read schemas from a caller's ISchemaDefinition. With no definition, it
 /// reports no schemas and a null schema text.
 /// </summary>
 internal class SchemaDefinitionAdapter:SchemaDefinitionHandler{
   private ISchemaDefinition cs;
   public SchemaDefinitionAdapter(ISchemaDefinition osd){
     cs=osd;
   }
   public SimpleList<string> ListSchemaNames(){
      SimpleList<string> tables;
      if (cs==null){tables=new SimpleList<string>();}
      else{
        // Casts the result of ListSchemas, so a definition that returns another list type raises
        // InvalidCastException here.
        tables=(SimpleList<string>)cs.ListSchemas();
      }
      return tables;
   }
    
   public string LoadSchema(string name) {
      string schema;
      if(cs==null){schema=null;}
      else{
        // Passes the name through unchanged. Whatever the definition returns, including null,
        // becomes the schema text.
        schema=cs.GetSchema(name);
      }
      return schema;
    }
  }
}
