/*
 * Exposes a SharePoint data source through the standard ADO.NET base classes. It has a command
 * builder that quotes identifiers and names parameters for generated commands, a connection that
 * copies its connection-string settings into an underlying property store when it opens, and a
 * license provider that finds a runtime license key. Each connection settles licensing through the
 * rtk and rtk_pass fields, either in its constructor or later in CheckLicense. Clone passes the
 * held key to the copy's constructor. BeginTransaction, CommitTransaction and RollbackTransaction
 * reach the underlying store only when the SupportTransaction configuration option is true.
 */
using CData.SharePoint;
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Transactions;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Data.CData.SharePoint;
using CData.SharePoint.SharePoint;
namespace System.Data.CData.SharePoint
{
  /// <summary>
  /// Generates INSERT, UPDATE and DELETE commands through the DbCommandBuilder base class. Each
  /// public getter casts the base result to SharePointCommand, so an InvalidCastException is thrown
  /// if the base class produces any other command type.
  /// </summary>
  public class SharePointCommandBuilder : System.Data.Common.DbCommandBuilder
  {
    public SharePointCommandBuilder()
    {
      // The quote characters come from application configuration and default to "[" and "]".
      // UnquoteIdentifier only strips quotes when the first character is '[', whatever prefix is
      // configured.
      QuotePrefix = SharePointProvider.AppConfig.ConfigReader.GetConfigAsString(global::EvdeFen.Sql.DbOptions.IdentifierOpenQuote, "[");
      QuoteSuffix = SharePointProvider.AppConfig.ConfigReader.GetConfigAsString(global::EvdeFen.Sql.DbOptions.IdentifierCloseQuote, "]");
    }
    public SharePointCommandBuilder(SharePointDataAdapter dataAdapter)
      : this()
    {
      DataAdapter = dataAdapter;
    }
    /// <summary>
    /// A null command is reported as a wrapped ArgumentNullException, so callers get the provider's
    /// exception type. The command fills in its own parameters.
    /// </summary>
    public static void DeriveParameters(SharePointCommand command)
    {
      if (command == null)
      {
        throw SharePointProvider.SharePointErrors.WrapException(new ArgumentNullException("command"));
      }
      command.FillDeriveParameters();
    }
    /// <summary>
    /// Left empty, so generated parameters keep the settings the base class gives them. No type or
    /// size is copied from the schema row.
    /// </summary>
    protected override void ApplyParameterInfo(System.Data.Common.DbParameter parameter, DataRow dataRow, StatementType statementType, bool whereClause)
    {
    }
    public override string QuoteIdentifier(string unquoted)
    {
      // Backslashes are escaped first, so the backslashes added in front of brackets are not
      // doubled again. For example, a]b\c becomes a\]b\\c, which is returned as [a\]b\\c] with the
      // default quotes.
      unquoted = unquoted.Replace("\\", "\\\\").Replace("[", "\\[").Replace("]", "\\]");
      return QuotePrefix + unquoted + QuoteSuffix;
    }
    public override string UnquoteIdentifier(string quoted)
    {
      if (!string.IsNullOrEmpty(quoted)) {
        // The first and last characters are dropped, then the escapes are undone. For example,
        // [a\]b\\c] gives a\]b\\c, then a]b\c. A one-character input of "[" makes Substring throw
        // ArgumentOutOfRangeException. Null, empty and unbracketed input is returned unchanged.
        if (quoted[0] == '[') {
          quoted = quoted.Substring(1, quoted.Length - 2);
          quoted = quoted.Replace("\\[", "[").Replace("\\]", "]").Replace("\\\\", "\\");
        }
      }
      return quoted;
    }
    /// <summary>
    /// Hides the base property with a typed one. Assigning through the base setter makes
    /// DbCommandBuilder call SetRowUpdatingHandler for the old adapter and then for the new one.
    /// </summary>
    public new SharePointDataAdapter DataAdapter
    {
      get
      {
        return (SharePointDataAdapter)base.DataAdapter;
      }
      set
      {
        base.DataAdapter = (System.Data.Common.DbDataAdapter)value;
      }
    }
    public new SharePointCommand GetDeleteCommand()
    {
      return (SharePointCommand)base.GetDeleteCommand();
    }
    public new SharePointCommand GetDeleteCommand(bool useColumnsForParameterNames)
    {
      return (SharePointCommand)base.GetDeleteCommand(useColumnsForParameterNames);
    }
    public new SharePointCommand GetInsertCommand()
    {
      return (SharePointCommand)base.GetInsertCommand();
    }
    public new SharePointCommand GetInsertCommand(bool useColumnsForParameterNames)
    {
      return (SharePointCommand)base.GetInsertCommand(useColumnsForParameterNames);
    }
    protected override string GetParameterName(int ordinal)
    {
      return "@p" + ordinal;
    }
    protected override string GetParameterName(string name)
    {
      return "@" + name;
    }
    /// <summary>
    /// The placeholder matches the parameter name, so generated SQL refers to parameters by name
    /// rather than by position.
    /// </summary>
    protected override string GetParameterPlaceholder(int ordinal)
    {
      return GetParameterName(ordinal);
    }
    protected override DataTable GetSchemaTable(System.Data.Common.DbCommand srcCommand)
    {
      // SchemaOnly asks the command for column metadata without rows. The reader is closed in the
      // finally block even when GetSchemaTable throws.
      IDataReader reader = srcCommand.ExecuteReader(CommandBehavior.SchemaOnly);
      try
      {
        return reader.GetSchemaTable();
      }
      finally
      {
        reader.Close();
      }
    }
    public new SharePointCommand GetUpdateCommand()
    {
      return (SharePointCommand)base.GetUpdateCommand();
    }
    public new SharePointCommand GetUpdateCommand(bool useColumnsForParameterNames)
    {
      return (SharePointCommand)base.GetUpdateCommand(useColumnsForParameterNames);
    }
    protected override void SetRowUpdatingHandler(System.Data.Common.DbDataAdapter adapter)
    {
      // When the adapter is replaced, the base class calls this while the old adapter is still
      // current, and the handler is detached from it. Any other adapter is the incoming one, and
      // the handler is attached to it.
      if (adapter == base.DataAdapter)
      {
        ((SharePointDataAdapter)adapter).RowUpdating -= new RowUpdatingEventHandler(OnRowUpdatingHandler);
        return;
      }
      ((SharePointDataAdapter)adapter).RowUpdating += new RowUpdatingEventHandler(OnRowUpdatingHandler);
    }
    /// <summary>
    /// Forwards each RowUpdating event to the base handler, which supplies the generated command
    /// for the row being updated.
    /// </summary>
    private void OnRowUpdatingHandler(Object sender, System.Data.Common.RowUpdatingEventArgs e)
    {
      RowUpdatingHandler(e);
    }
    /// <summary>
    /// Only the getter is overridden, so this always reports OverwriteChanges. Under that option,
    /// the WHERE clauses of generated UPDATE and DELETE commands use only the key columns.
    /// </summary>
    public override ConflictOption ConflictOption
    {
      get
      {
        return ConflictOption.OverwriteChanges;
      }
    }

  }
  /// <summary>
  /// The design-time attributes name types in a separate designer assembly. LicenseProvider routes
  /// the LicenseManager.Validate calls made in the constructor to SharePointConnectionExtraValues.
  /// </summary>
  [ToolboxItem("System.Data.CData.SharePoint.SharePointConnectionToolboxItem, System.Data.CData.SharePoint.Designer, " + "Version=16.0.0.0, Culture=neutral, " + "PublicKeyToken=cdc168f89cffe9cf")]
  [Designer("System.Data.CData.SharePoint.SharePointConnectionDesigner, System.Data.CData.SharePoint.Designer, " + "Version=16.0.0.0, Culture=neutral, " + "PublicKeyToken=cdc168f89cffe9cf")]
  [LicenseProvider(typeof(SharePointConnectionExtraValues))]
  public class SharePointConnection : SharePointProvider.ConnectionBase, IDbConnection, IDisposable, ICloneable
  {
    /// <summary>
    /// Runtime license key held by this instance. It is set from the constructor argument, from
    /// RuntimeLicense, or from connString.RTK in CheckLicense.
    /// </summary>
    private string rtk;
    /// <summary>
    /// Stores the License object that design-time validation in the constructor returns.
    /// </summary>
    private License license;
    /// <summary>
    /// Passed to LicenseManager.LockContext and UnlockContext while the constructor temporarily
    /// swaps the license context.
    /// </summary>
    private static readonly object licenseManagerLock = new object();
    /// <summary>
    /// Parsed connection settings. Open reads its properties, and CheckLicense reads its RTK value.
    /// </summary>
    internal SharePointConnectionStringBuilder connString = new SharePointConnectionStringBuilder();
    /// <summary>
    /// Set to true once licensing is settled, so CheckLicense validates at most once per instance.
    /// </summary>
    private bool rtk_pass = false;
    /// <summary>
    /// Starts at -1 and is passed by reference to the license validator.
    /// </summary>
    private int daysLeft = -1;


    /// <summary>
    /// The setter ignores every value, so the fixed text cannot be changed from a property grid.
    /// </summary>
    [
      ParenthesizePropertyName(true),
      Description("Information about the component. Click to visit the product web page."),
      Editor(typeof(System.Data.CData.SharePoint.AboutSharePointConnectionTypeEditor), typeof(UITypeEditor)),
      DefaultValue("CData ADO.NET Provider for SharePoint 2016 - www.vendor.example"),
    ]
    public string About
    {
      get
      {
        return "CData ADO.NET Provider for SharePoint 2016 [Build 6254]";
      }
      set
      {
      }
    }

    internal override string GetDataSourceProductName()
    {
      return "CData ADO.NET Provider for SharePoint 2016";
    }

    internal override string GetDataSourceProductVersion()
    {
      return "16.0.6254.0";
    }
    
	/// <summary>
	/// A static constructor runs once, before the first instance is created or any static member is
	/// used. This one passes "en" to the localizer.
	/// </summary>
	static SharePointConnection()
    {
      SharePointProvider.Localizer.b("en");
    }
    
	public SharePointConnection() : this("")
    {
    }

    ~SharePointConnection()
    {
    }

    public SharePointConnection(string connectionString)
      : this(connectionString, null)
    {
    }
   
	/// <summary>
	/// ConnectionString is set first, so connString.RTK can be read later by CheckLicense. The
	/// licensing branches are tried in order: Mono, then an explicit key, then the runtime usage
	/// mode, then design time.
	/// </summary>
	public SharePointConnection(string connectionString, string rtk)
    {
      this.ConnectionString = connectionString;

      // On Mono, the instance is marked as licensed without any validation call.
      if (Type.GetType("Mono.Runtime") != null)
      {
        rtk_pass = true;
      }
      else if (rtk != null)
      {
        this.rtk = rtk;
        SharePointProvider.LicenseValidator.X(13, typeof(SharePointConnection), rtk, ref daysLeft);
        rtk_pass = true;
      }
      else if (LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime)
      {
        // Locking on the LicenseManager type serializes this context swap with any other code that
        // locks the same object. LockContext stops others from changing CurrentContext until it is
        // unlocked.
        lock (typeof(LicenseManager))
        {
          LicenseContext context = LicenseManager.CurrentContext;
          try
          {
            LicenseManager.CurrentContext = new SharePointProvider.RuntimeLicenseContext();
            LicenseManager.LockContext(licenseManagerLock);
            LicenseManager.Validate(typeof(SharePointConnection), this);
          }
          catch (Exception)
          {
          }
          finally
          {
            LicenseManager.UnlockContext(licenseManagerLock);
            LicenseManager.CurrentContext = context;
          }

        }
      }
      else
      {
        // At design time, the result is kept. Validate throws LicenseException when the provider
        // returns no license.
        this.license = LicenseManager.Validate(typeof(SharePointConnection), this);
      }
    }

    /// <summary>
    /// Subscribing stores the handler and then calls p.e with this connection. Unsubscribing calls
    /// p.e with null before the handler is removed.
    /// </summary>
    public new event SharePointProvider.ConnectionBase.LogEventHandler Log
    {
      add
      {
        aer += value;
        p.e(this);
      }
      remove
      {
        p.e(null);
        aer -= value;
      }
    }
    [
      DefaultValue(""),
      Description("Runtime license key (derived automatically from the development license)."),
      Browsable(false),
      DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		  Category("SharePoint")
    ]
    public string RuntimeLicense
    {
      // Returns the cached key when one is held. Otherwise it asks the validator for a key,
      // ignores any failure, and returns "" instead of null.
      get
      {
        if (rtk != null && rtk.Length > 0)
        {
          return rtk;
        }
        int t;
        try
        {
          t = 0;
          rtk = SharePointProvider.LicenseValidator.h(13, typeof(SharePointConnection), ref t);
        }
        catch (Exception)
        {
        }
        return rtk == null ? "" : rtk;
      }
      set
      {
        // Null and empty values are ignored. The value "-" is first stored by the check above and
        // then cleared, so the next read looks the key up again.
        if (value != null && value.Length > 0)
        {
          rtk = value;
        }
        if (value == "-")
        {
          rtk = null;
        }
      }
    }

    public override string ConnectionString
    {
      get
      {
        return connString.ConnectionString;
      }
      set
      {
        // P() runs before the new string is given to the builder. The getter returns the builder's
        // form of the string, which may differ from the text assigned.
        P();
        connString.ConnectionString = value;
      }
    }

    public override int ConnectionTimeout
    {
      get
      {
        return p.UX();
      }
    }

    public override string Database
    {
      // A fixed empty name is returned, and ChangeDatabase does nothing, so there is no database
      // to switch.
      get
      {
        return "";
      }
    }

    public override string DataSource
    {
      get
      {
        return "CData ADO.NET Provider for SharePoint 2016";
      }
    }

    protected override System.Data.Common.DbProviderFactory DbProviderFactory
    {
      get
      {
        return ProviderFactory;
      }
    }

    public SharePointProviderFactory ProviderFactory
    {
      get
      {
        return SharePointProviderFactory.Instance;
      }
    }

    public override string ServerVersion
    {
      get
      {
        return "16.0.6254.0";
      }
    }

    /// <summary>
    /// Only Open or Closed is ever reported, depending on p.C().
    /// </summary>
    public override ConnectionState State
    {
      get
      {
        return p.C() ? ConnectionState.Open : ConnectionState.Closed;
      }
    }

    /// <summary>
    /// Routes the base-class BeginTransaction through the typed overload, so both paths obey the
    /// SupportTransaction option.
    /// </summary>
    protected override System.Data.Common.DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
    {
      return BeginTransaction(isolationLevel);
    }

    /// <summary>
    /// This is a static method and involves no connection. The function is registered through the
    /// resolver's global registration.
    /// </summary>
    public static void RegisterFunction(global::EvdeFen.Sql.IFunction function)
    {
      SharePointProvider.SqlFunctionResolver.RegisterGlobal(function);
    }

    /// <summary>
    /// With SupportTransaction off, the result is a SharePointTransaction without an isolation
    /// level, and the connection state is left as it is. With it on, the connection is opened if
    /// needed, and the isolation level is passed as its integer value, for example 4096 for
    /// ReadCommitted. Any failure is wrapped.
    /// </summary>
    public SharePointTransaction BeginTransaction(IsolationLevel isolationLevel)
    {
      if (SharePointProvider.AppConfig.ConfigReader.GetConfigAsBoolean(global::EvdeFen.Sql.DbOptions.SupportTransaction, false)) 
      {
        try
        {
          if (State != ConnectionState.Open)
            Open();
          p.y((int)isolationLevel);
          p.M();
        }
        catch (Exception e)
        {
          throw SharePointProvider.SharePointErrors.WrapException(e);
        }
        return new SharePointTransaction(this, isolationLevel);
      }
      return new SharePointTransaction(this);
    }

    /// <summary>
    /// Empty, so a System.Transactions transaction is never joined by this connection.
    /// </summary>
    public override void EnlistTransaction(System.Transactions.Transaction transaction)
    {
    }

    public override void ChangeDatabase(string databaseName)
    {
    }

    /// <summary>
    /// The state before the call is kept, so StateChange is raised only when closing actually
    /// changes it. Closing an already closed connection raises no event.
    /// </summary>
    public override void Close()
    {
      try
      {
        ConnectionState state = this.State;
        p.n();
        if (state != State) {
          OnStateChange(new StateChangeEventArgs(state, State));
        }
      }
      catch (Exception e)
      {
        throw SharePointProvider.SharePointErrors.WrapException(e);
      }
    }

    /// <summary>
    /// Both factory methods return a command with empty text that is bound to this connection.
    /// </summary>
    protected override System.Data.Common.DbCommand CreateDbCommand()
    {
      return new SharePointCommand("", this);
    }

    public new SharePointCommand CreateCommand()
    {
      return new SharePointCommand("", this);
    }

    /// <summary>
    /// Opening an already open connection throws provider error 200 before any setting is touched.
    /// </summary>
    public override void Open()
    {
      if (p.C())
      {
        throw SharePointProvider.SharePointErrors.CreateExceptionForCode(200);
      }

      try
      {
        // Each known setting is copied from the connection string only when p.I returns null for
        // that name. Values set earlier through SetConnectionProperty therefore take precedence
        // over the connection string.
        if (p.I("AuthCookie") == null) {
          p.SetConnectionProperty("AuthCookie", connString.AuthCookie.ToString());
        }

        if (p.I("AuthScheme") == null) {
          p.SetConnectionProperty("AuthScheme", connString.AuthScheme.ToString());
        }

        if (p.I("AutoCache") == null) {
          p.SetConnectionProperty("AutoCache", connString.AutoCache.ToString());
        }

        if (p.I("CacheConnection") == null) {
          p.SetConnectionProperty("CacheConnection", connString.CacheConnection.ToString());
        }

        if (p.I("CacheLocation") == null) {
          p.SetConnectionProperty("CacheLocation", connString.CacheLocation.ToString());
        }

        if (p.I("CacheMetadata") == null) {
          p.SetConnectionProperty("CacheMetadata", connString.CacheMetadata.ToString());
        }

        if (p.I("CacheProvider") == null) {
          p.SetConnectionProperty("CacheProvider", connString.CacheProvider.ToString());
        }

        if (p.I("CalculatedDataType") == null) {
          p.SetConnectionProperty("CalculatedDataType", connString.CalculatedDataType.ToString());
        }

        if (p.I("ContinueOnError") == null) {
          p.SetConnectionProperty("ContinueOnError", connString.ContinueOnError.ToString());
        }

        if (p.I("CreateIDColumns") == null) {
          p.SetConnectionProperty("CreateIDColumns", connString.CreateIDColumns.ToString());
        }

        if (p.I("FirewallPassword") == null) {
          p.SetConnectionProperty("FirewallPassword", connString.FirewallPassword.ToString());
        }

        if (p.I("FirewallPort") == null) {
          p.SetConnectionProperty("FirewallPort", connString.FirewallPort.ToString());
        }

        if (p.I("FirewallServer") == null) {
          p.SetConnectionProperty("FirewallServer", connString.FirewallServer.ToString());
        }

        if (p.I("FirewallType") == null) {
          p.SetConnectionProperty("FirewallType", connString.FirewallType.ToString());
        }

        if (p.I("FirewallUser") == null) {
          p.SetConnectionProperty("FirewallUser", connString.FirewallUser.ToString());
        }

        if (p.I("FolderOption") == null) {
          p.SetConnectionProperty("FolderOption", connString.FolderOption.ToString());
        }

        if (p.I("KerberosSPN") == null) {
          p.SetConnectionProperty("KerberosSPN", connString.KerberosSPN.ToString());
        }

        if (p.I("Location") == null) {
          p.SetConnectionProperty("Location", connString.Location.ToString());
        }

        if (p.I("Logfile") == null) {
          p.SetConnectionProperty("Logfile", connString.Logfile.ToString());
        }

        if (p.I("MaxLogFileSize") == null) {
          p.SetConnectionProperty("MaxLogFileSize", connString.MaxLogFileSize.ToString());
        }

        if (p.I("Offline") == null) {
          p.SetConnectionProperty("Offline", connString.Offline.ToString());
        }

        if (p.I("Other") == null) {
          p.SetConnectionProperty("Other", connString.Other.ToString());
        }

        if (p.I("PageSize") == null) {
          p.SetConnectionProperty("PageSize", connString.PageSize.ToString());
        }

        if (p.I("Password") == null) {
          p.SetConnectionProperty("Password", connString.Password.ToString());
        }

        if (p.I("ProxyAuthScheme") == null) {
          p.SetConnectionProperty("ProxyAuthScheme", connString.ProxyAuthScheme.ToString());
        }

        if (p.I("ProxyAutoDetect") == null) {
          p.SetConnectionProperty("ProxyAutoDetect", connString.ProxyAutoDetect.ToString());
        }

        if (p.I("ProxyPassword") == null) {
          p.SetConnectionProperty("ProxyPassword", connString.ProxyPassword.ToString());
        }

        if (p.I("ProxyPort") == null) {
          p.SetConnectionProperty("ProxyPort", connString.ProxyPort.ToString());
        }

        if (p.I("ProxyServer") == null) {
          p.SetConnectionProperty("ProxyServer", connString.ProxyServer.ToString());
        }

        if (p.I("ProxySSLType") == null) {
          p.SetConnectionProperty("ProxySSLType", connString.ProxySSLType.ToString());
        }

        if (p.I("ProxyUser") == null) {
          p.SetConnectionProperty("ProxyUser", connString.ProxyUser.ToString());
        }

        if (p.I("PseudoColumns") == null) {
          p.SetConnectionProperty("PseudoColumns", connString.PseudoColumns.ToString());
        }

        if (p.I("QueryCache") == null) {
          p.SetConnectionProperty("QueryCache", connString.QueryCache.ToString());
        }

        if (p.I("Readonly") == null) {
          p.SetConnectionProperty("Readonly", connString.Readonly.ToString());
        }

        if (p.I("RTK") == null) {
          p.SetConnectionProperty("RTK", connString.RTK.ToString());
        }

        if (p.I("SharePointEdition") == null) {
          p.SetConnectionProperty("SharePointEdition", connString.SharePointEdition.ToString());
        }

        if (p.I("ShowHiddenColumns") == null) {
          p.SetConnectionProperty("ShowHiddenColumns", connString.ShowHiddenColumns.ToString());
        }

        if (p.I("ShowPredefinedColumns") == null) {
          p.SetConnectionProperty("ShowPredefinedColumns", connString.ShowPredefinedColumns.ToString());
        }

        if (p.I("SSLServerCert") == null) {
          p.SetConnectionProperty("SSLServerCert", connString.SSLServerCert.ToString());
        }

        if (p.I("SSODomain") == null) {
          p.SetConnectionProperty("SSODomain", connString.SSODomain.ToString());
        }

        if (p.I("STSURL") == null) {
          p.SetConnectionProperty("STSURL", connString.STSURL.ToString());
        }

        if (p.I("SupportEnhancedSQL") == null) {
          p.SetConnectionProperty("SupportEnhancedSQL", connString.SupportEnhancedSQL.ToString());
        }

        if (p.I("Tables") == null) {
          p.SetConnectionProperty("Tables", connString.Tables.ToString());
        }

        if (p.I("Timeout") == null) {
          p.SetConnectionProperty("Timeout", connString.Timeout.ToString());
        }

        if (p.I("URL") == null) {
          p.SetConnectionProperty("URL", connString.URL.ToString());
        }

        if (p.I("UseDisplayNames") == null) {
          p.SetConnectionProperty("UseDisplayNames", connString.UseDisplayNames.ToString());
        }

        if (p.I("User") == null) {
          p.SetConnectionProperty("User", connString.User.ToString());
        }

        if (p.I("UseSimpleNames") == null) {
          p.SetConnectionProperty("UseSimpleNames", connString.UseSimpleNames.ToString());
        }

        if (p.I("UseSSO") == null) {
          p.SetConnectionProperty("UseSSO", connString.UseSSO.ToString());
        }

        if (p.I("Verbosity") == null) {
          p.SetConnectionProperty("Verbosity", connString.Verbosity.ToString());
        }

        // Undocumented properties are written without the null check. They override both the
        // values copied above and any earlier SetConnectionProperty calls.
        foreach (KeyValuePair<string, string> un in connString.UndocumentedProperties)
        {
          p.SetConnectionProperty(un.Key, un.Value);
        }
        // StateChange is raised only when p.O() actually changes the reported state. The base Open
        // is called last.
        ConnectionState state = this.State;
        p.O();
        if (state != State) {
          OnStateChange(new StateChangeEventArgs(state, State));
        }
        base.Open();
      }
      catch (ArgumentException)
      {
        throw;
      }
      catch (DbException)
      {
        throw;
      }
      catch (Exception e)
      {
        throw SharePointProvider.SharePointErrors.WrapException(e);
      }
    }

    /// <summary>
    /// Validates at most once per instance. The connection string's RTK is used only when no key is
    /// already held, so a key passed to the constructor or set through RuntimeLicense wins.
    /// </summary>
    internal void CheckLicense()
    {
      if (!rtk_pass) {
        if (!string.IsNullOrEmpty(connString.RTK) && string.IsNullOrEmpty(rtk)) {
          rtk = connString.RTK;
        }
        SharePointProvider.LicenseValidator.X(13, typeof(SharePointConnection), rtk, ref daysLeft);
        rtk_pass = true;
      }
    }


    public Hashtable GetLastResult()
    {
      return a();
    }

    public void TestConnection()
    {
      I();
    }

    /// <summary>
    /// Writes straight to the underlying property store. A value set before Open is kept, because
    /// Open skips names that already have a value.
    /// </summary>
    public void SetConnectionProperty(string name, Object value)
    {
      p.I(name, value);
    }

    /// <summary>
    /// The parameterless and one-argument overloads both end in the three-argument overload, with
    /// null restrictions.
    /// </summary>
    public override DataTable GetSchema()
    {
      return GetSchema(SharePointProvider.SchemaNames.x);
    }


    public override DataTable GetSchema(string collection)
    {
      return GetSchema(collection, null);
    }

    public override DataTable GetSchema(string collection, string[] restrictions)
    {
      try
      {
        return G(collection, restrictions);
      }
      catch (DbException)
      {
        throw;
      }
      catch (Exception e)
      {
        throw SharePointProvider.SharePointErrors.WrapException(e);
      }
    }


    /// <summary>
    /// Does nothing when SupportTransaction is off. When it is on, a closed connection raises
    /// provider error 201, and that exception is caught and wrapped by the same catch block.
    /// </summary>
    public virtual void CommitTransaction()
    {
      if (SharePointProvider.AppConfig.ConfigReader.GetConfigAsBoolean(global::EvdeFen.Sql.DbOptions.SupportTransaction, false)) 
      {
        try
        {
          if (State != ConnectionState.Open)
            throw SharePointProvider.SharePointErrors.CreateExceptionForCode(201);
          p.UH();
        }
        catch (Exception e)
        {
          throw SharePointProvider.SharePointErrors.WrapException(e);
        }
      }
    }

    /// <summary>
    /// Follows the same rules as CommitTransaction: it does nothing with the option off, and raises
    /// a wrapped error 201 when the connection is closed.
    /// </summary>
    public virtual void RollbackTransaction()
    {
      if (SharePointProvider.AppConfig.ConfigReader.GetConfigAsBoolean(global::EvdeFen.Sql.DbOptions.SupportTransaction, false)) 
      {
        try
        {
          if (State != ConnectionState.Open)
            throw SharePointProvider.SharePointErrors.CreateExceptionForCode(201);
          p.UU();
        }
        catch (Exception e)
        {
          throw SharePointProvider.SharePointErrors.WrapException(e);
        }
      }
    }

    public string Config(string config)
    {
      // Parses the given configuration text and hands the parsed result to G, which produces the
      // returned string.
      SharePointProvider.ConfigurationParser c = new SharePointProvider.ConfigurationParser(config);
      return G(c);
    }

    public object Clone()
    {
      // Only the connection string and the held runtime key carry over. The copy runs the
      // constructor's licensing again, and its own state is reported by p.C(), not copied from
      // this connection.
      object clone = new SharePointConnection(this.ConnectionString, rtk);
      return clone;
    }
  }

  /// <summary>
  /// LicenseManager calls this for every Validate made on SharePointConnection.
  /// </summary>
  sealed class SharePointConnectionExtraValues : LicenseProvider
  {
    public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions)
    {
	  int t = 0;
      SharePointProvider.LicenseData textLicense = null;
      // A null context yields no license, so LicenseManager.Validate throws for that call.
      if (null == context)
      {
        return null;
      }
      else if (context.UsageMode == LicenseUsageMode.Runtime)
      {
        // At runtime, a key saved in the license context is used. Its bytes, in the system default
        // encoding and with a trailing NUL, form the license, and the key is also pushed into the
        // connection's RuntimeLicense.
        string key = context.GetSavedLicenseKey(type, null);

        if (key != null)
        {
          textLicense = new SharePointProvider.LicenseData(System.Text.Encoding.Default.GetBytes(key + "\0"));
          // Validate is called with the connection itself as the instance, so this cast matches
          // the constructor's calls.
          SharePointConnection conn = (SharePointConnection)instance;
          conn.RuntimeLicense = key;
        }
        if (textLicense != null)
        {
          return textLicense;
        }
      }

      // This is reached at design time, or at runtime when no key was saved. The key is looked up,
      // failures are ignored, and a key that is found is saved into the context.
      if (textLicense == null)
      {
        string s = null;
        try
        {
          s = SharePointProvider.LicenseValidator.h(13, type, ref t);
        }
        catch(Exception)
        {
        }
      
        if (s != null)
        {
          context.SetSavedLicenseKey(type, s);
        }
      }
      
      // A license object is returned even when no key was found, so Validate does not throw on
      // this path.
      return new SharePointProvider.LicenseData(null);
    }
  }

  [System.Runtime.InteropServices.ComVisible(false)]
  public class AboutSharePointConnectionTypeEditor : SharePointProvider.AboutLinkEditor
  {
    /// <summary>
    /// Opens the about page with id 0 from the base editor, and returns whatever that call returns.
    /// </summary>
    public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
    {
      return OpenAboutPage(0, context, provider, value);
    }
  }

}
