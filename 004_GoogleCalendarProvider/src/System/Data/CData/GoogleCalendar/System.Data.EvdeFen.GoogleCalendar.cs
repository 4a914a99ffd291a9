namespace System.Data.CData.GoogleCalendar {
  /// <summary>
  /// Type converter used by the connection-string builder's property grid, which passes strings
  /// through unchanged and supplies drop-down choices from a CandidateValueAttribute on the
  /// property being edited.
  /// </summary>
  public class GoogleCalendarConnectionStringBuilderConverter : System.ComponentModel.TypeConverter {
    /// <summary>
    /// Reports every destination type as supported, but ConvertTo below only ever yields a string
    /// or null, so any target other than string gets null back.
    /// </summary>
    public override bool CanConvertTo(System.ComponentModel.ITypeDescriptorContext context, Type destType)
    {
      return true;
    }
    public override bool CanConvertFrom(System.ComponentModel.ITypeDescriptorContext context, Type srcType)
    {
      return true;
    }
    /// <summary>
    /// Returns the value only when it is already a string: a string "abc" comes back as "abc",
    /// while a boxed int 5 comes back as null rather than "5"; culture and destType are ignored.
    /// </summary>
    public override object ConvertTo(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destType)
    {
      return value as string;
    }
    /// <summary>
    /// Same pass-through as ConvertTo: string input is returned as is and every non-string input,
    /// including null, becomes null.
    /// </summary>
    public override object ConvertFrom(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
    {
      return value as string;
    }
    /// <summary>
    /// Always true, so a property grid asks GetStandardValues for a list, and that list may turn
    /// out to be the base class's result when the property carries no CandidateValueAttribute.
    /// </summary>
    public override bool GetStandardValuesSupported(System.ComponentModel.ITypeDescriptorContext context)
    {
      return true;
    }
    public override System.ComponentModel.TypeConverter.StandardValuesCollection GetStandardValues(System.ComponentModel.ITypeDescriptorContext context)
    {
      // Reads the attribute from the descriptor of the property being edited, so context and
      // context.PropertyDescriptor must be non-null here or this line throws
      // NullReferenceException.
      CandidateValueAttribute _CandidateValueAttribute = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];
      if (_CandidateValueAttribute != null)      {
        string _values = _CandidateValueAttribute.Value;
        // Splits on commas without trimming: a Value of "a,b,c" gives three entries, and "a, b"
        // gives "a" and " b" with the leading space kept; the attribute's Value must be non-null
        // for Split to succeed.
        return new System.ComponentModel.TypeConverter.StandardValuesCollection(_values.Split(','));
      }
      // Properties without a CandidateValueAttribute fall back to the base TypeConverter's
      // standard values.
      return base.GetStandardValues(context);
    }
  }
  /// <summary>
  /// Expandable converter that lists a connection-string builder's properties in a fixed, grouped
  /// order unless the hosting PropertyGrid is switched to alphabetical sorting.
  /// </summary>
  public class GoogleCalendarConnectionStringBuilderPropertySorter : System.ComponentModel.ExpandableObjectConverter {
    public override bool GetPropertiesSupported(System.ComponentModel.ITypeDescriptorContext context)
    {
      return true;
    }
    public override System.ComponentModel.PropertyDescriptorCollection GetProperties(System.ComponentModel.ITypeDescriptorContext context, object value, Attribute[] attributes)
    {
      // Collects every property of the edited object that matches the attribute filter the grid
      // passes in; both return paths below hand back this same set.
      System.ComponentModel.PropertyDescriptorCollection _propertyDescriptorCollection = System.ComponentModel.TypeDescriptor.GetProperties(value, attributes);
      // The editor service is cast to a Control so its Parent can be inspected; when the service
      // is missing or is not a Control, _grid is null and the fixed order below is used.
      System.Windows.Forms.Control _grid = context.GetService(typeof(System.Windows.Forms.Design.IWindowsFormsEditorService)) as System.Windows.Forms.Control;
      if (_grid != null && _grid.Parent is System.Windows.Forms.PropertyGrid)      {
        // Respects the user's choice of the alphabetical button in the grid by returning the
        // collection without the custom order.
        if (((System.Windows.Forms.PropertyGrid)_grid.Parent).PropertySort == System.Windows.Forms.PropertySort.Alphabetical)        {
          return _propertyDescriptorCollection;
        }
      }
      // PropertyDescriptorCollection.Sort places the named properties first, in array order, and
      // then the rest by the collection's default sort; the array groups the OAuth settings first,
      // then caching, firewall, logging, general options, proxy settings and finally Location,
      // Tables and Views.
      return _propertyDescriptorCollection.Sort(new string[] { "InitiateOAuth", "OAuthAccessToken", "OAuthClientId", "OAuthClientSecret", "OAuthRefreshToken", "OAuthSettingsLocation", "OAuthVerifier", "OAuthJWTCert", "OAuthJWTCertType", "OAuthJWTCertPassword", "OAuthJWTCertSubject", "OAuthJWTIssuer", "OAuthJWTSubject", "AutoCache", "CacheConnection", "CacheLocation", "CacheMetadata", "CacheProvider", "CacheTolerance", "Offline", "FirewallType", "FirewallServer", "FirewallUser", "FirewallPassword", "FirewallPort", "Logfile", "MaxLogFileCount", "MaxLogFileSize", "Verbosity", "ConnectionLifeTime", "MaxRows", "Other", "PoolIdleTimeout", "PoolMaxSize", "PoolMinSize", "PoolWaitTime", "PseudoColumns", "Readonly", "RTK", "SSLServerCert", "SupportEnhancedSQL", "Timeout", "UseConnectionPooling", "ProxyAutoDetect", "ProxyServer", "ProxyAuthScheme", "ProxyUser", "ProxyPassword", "ProxyPort", "ProxySSLType", "ProxyExceptions", "Location", "Tables", "Views" });
    }
  }
  /// <summary>
  /// Modal UITypeEditor that lets a string property be filled in by picking a file path from a
  /// standard open-file dialog.
  /// </summary>
  public class FileSelector : System.Drawing.Design.UITypeEditor {
    public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context)
    {
      // Modal style makes the property grid show an ellipsis button that calls EditValue.
      return System.Drawing.Design.UITypeEditorEditStyle.Modal;
    }
    public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value)
    {
      System.Windows.Forms.OpenFileDialog _openFileDialog = new System.Windows.Forms.OpenFileDialog();
      // Turning off the existence check allows a path to a file that does not exist yet to be
      // entered and accepted.
      _openFileDialog.CheckFileExists = false;
      System.Windows.Forms.DialogResult _DialogResult = _openFileDialog.ShowDialog();
      // Only OK replaces the value; Cancel or closing the dialog returns the original value
      // unchanged, so the property is left as it was.
      return (_DialogResult == System.Windows.Forms.DialogResult.OK) ? (object)(_openFileDialog.FileName) : (object)(value);
    }
  }
  /// <summary>
  /// Modal UITypeEditor that fills a string property with a directory chosen in a folder-browser
  /// dialog.
  /// </summary>
  public class FolderSelector : System.Drawing.Design.UITypeEditor {
    public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context)
    {
      return System.Drawing.Design.UITypeEditorEditStyle.Modal;
    }
    public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value)
    {
      System.Windows.Forms.FolderBrowserDialog _folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();
      System.Windows.Forms.DialogResult _DialogResult = _folderBrowserDialog.ShowDialog();
      // As with FileSelector, anything other than OK keeps the previous value.
      return (_DialogResult == System.Windows.Forms.DialogResult.OK) ? (object)(_folderBrowserDialog.SelectedPath) : (object)(value);
    }
  }
  /// <summary>
  /// Holds a comma-separated list of allowed values for one property, which
  /// GoogleCalendarConnectionStringBuilderConverter splits into the grid's drop-down; at most one
  /// per property and not inherited by overriding properties.
  /// </summary>
  [AttributeUsage(AttributeTargets.Property, Inherited=false, AllowMultiple=false)]
  public sealed class CandidateValueAttribute : Attribute {
    private string _value;
    public string Value {
      get {
        return _value;
      }
    }
    public CandidateValueAttribute(string value)
    {
      _value = value;
    }
  }
  /// <summary>
  /// Marker attribute for a single property, not inherited, whose only data is an integer set
  /// through the NamedInt named argument.
  /// </summary>
  [AttributeUsage(AttributeTargets.Property, Inherited=false, AllowMultiple=false)]
  public sealed class MyBrowsableAttribute : Attribute {
    public MyBrowsableAttribute()    {
    }
    private int namedInt;
    public int NamedInt {
      get {
        return namedInt;
      }
      set {
        namedInt = value;
      }
    }
  }
  /// <summary>
  /// Transaction object whose Commit or Rollback may each succeed once in total; the real work is
  /// delegated to the owning connection's CommitTransaction and RollbackTransaction, and this class
  /// only tracks whether the transaction is still pending.
  /// </summary>
  public class GoogleCalendarTransaction : System.Data.Common.DbTransaction {
    private GoogleCalendarConnection connection;
    /// <summary>
    /// True from construction until the first successful Commit or Rollback; guards against a
    /// second completion and tells Dispose whether a rollback is still owed.
    /// </summary>
    private bool open;
    private System.Data.IsolationLevel isolationLevel;
    /// <summary>
    /// Callers that do not choose an isolation level get ReadCommitted; the level is only stored
    /// and reported, not passed to the connection by this class.
    /// </summary>
    public GoogleCalendarTransaction(GoogleCalendarConnection connection) : this(connection, System.Data.IsolationLevel.ReadCommitted)
    {
    }
    public GoogleCalendarTransaction(GoogleCalendarConnection connection, System.Data.IsolationLevel isolationLevel)
    {
      this.connection = connection;
      // A transaction is pending as soon as it is constructed, so no separate begin call is needed
      // on this object.
      this.open = true;
      this.isolationLevel = isolationLevel;
    }
    public override System.Data.IsolationLevel IsolationLevel {
      get {
        return isolationLevel;
      }
    }
    public override void Commit()
    {
      // A second Commit, or a Commit after Rollback, throws InvalidOperationException instead of
      // reaching the connection again.
      if (!open) {
        throw new InvalidOperationException(GoogleCalendarProvider.MessageFormatter.Format("Transaction has already been committed or is not pending", new object[0]));
      }
      // With a null connection the commit does nothing remotely but still marks the transaction
      // finished.
      if (connection != null) {
        connection.CommitTransaction();
      }
      // Cleared only after CommitTransaction returns, so if the connection throws, the transaction
      // stays pending and a later Dispose will attempt a rollback.
      this.open = false;
    }
    /// <summary>
    /// Mirrors Commit: throws if already completed, otherwise asks the connection to roll back and
    /// then marks the transaction finished.
    /// </summary>
    public override void Rollback()
    {
      if (!open) {
        throw new InvalidOperationException(GoogleCalendarProvider.MessageFormatter.Format("Transaction has already been committed or is not pending", new object[0]));
      }
      if (connection != null) {
        connection.RollbackTransaction();
      }
      // As in Commit, a throwing RollbackTransaction leaves open true, so the transaction can
      // still be rolled back again or by Dispose.
      this.open = false;
    }
    protected override System.Data.Common.DbConnection DbConnection {
      get {
        return connection;
      }
    }
    public GoogleCalendarConnection Connection {
      get {
        return connection;
      }
    }
    /// <summary>
    /// Disposing a transaction that was never committed or rolled back rolls it back; after a
    /// completed Commit or Rollback, open is false and disposal does nothing, so a using block
    /// around a committed transaction is harmless.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)      {
        // Checking open first keeps Rollback from throwing its "already committed" exception
        // during disposal.
        if (open && null != Connection)        {
          Rollback();
        }
      }
    }
  }
}
namespace GoogleCalendarProvider {
  using System;
  using System.IO;
  using System.Collections;
  using System.Net;
  using System.Reflection;
  using System.Reflection.Emit;
  using System.Resources;
  using System.ComponentModel;
  using System.Security;
  using System.Security.Permissions;
  using System.Globalization;
  using System.Runtime.Serialization;
  using System.Runtime.Serialization.Formatters.Binary;
  /// <summary>
  /// LicenseContext that finds a saved license key for a type by its assembly-qualified name; the
  /// first call loads a Hashtable of keys from a ".licenses" resource in an assembly or from the
  /// AppDomain's license file, and later calls only look up that table.
  /// </summary>
  internal sealed class LicenseKeyContext : System.ComponentModel.LicenseContext {
    /// <summary>
    /// Null until the first GetSavedLicenseKey call completes; after it, never null, being either
    /// the loaded table or an empty one, so loading is attempted only once per instance.
    /// </summary>
    internal Hashtable LicenseTable;
    public override string GetSavedLicenseKey(Type type, Assembly resourceAssembly)
    {
      // Everything inside this block runs only on the first call; an empty table from a failed
      // load still counts as loaded.
      if (LicenseTable == null)      {
        Uri uri = null;
        // With no assembly supplied, the AppDomain's configured license file is the first source
        // tried.
        if (resourceAssembly == null)        {
          string configFile = AppDomain.CurrentDomain.SetupInformation.LicenseFile;
          FileIOPermission fiop = new FileIOPermission(PermissionState.Unrestricted);
          // The file-IO assertion covers only the read of ApplicationBase and is reverted in the
          // finally block even if that read throws.
          fiop.Assert();
          string tmpAppBase = null;
          try          {
            tmpAppBase = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
          }          finally          {
            CodeAccessPermission.RevertAssert();
          }
          // The license file name is resolved relative to the application base URI; if either is
          // missing, uri stays null and the assembly search below is used instead.
          if (configFile != null && tmpAppBase != null)          {
            uri = new Uri(new Uri(tmpAppBase),configFile);
          }
        }
        // No license file URI and no assembly given: fall back to the entry assembly, or when
        // there is none, to a scan of every loaded assembly.
        if (uri == (Uri)null && resourceAssembly == null)        {
          resourceAssembly = Assembly.GetEntryAssembly();
          if (resourceAssembly == null)          {
            Assembly[] assems = AppDomain.CurrentDomain.GetAssemblies();
            for (int i = 0; i < assems.Length; ++i)            {
              // Dynamic assemblies built in memory have no file location from which to derive a
              // resource name, so they are skipped.
              if (assems[i] is AssemblyBuilder)              {
                continue;
              }
              // The resource name comes from the assembly's file name: an assembly loaded from
              // "App.exe" is searched for "App.exe.licenses", and "APP.EXE" is the key the
              // licenses file must contain.
              string resName = new Uri(assems[i].EscapedCodeBase, true).LocalPath;
              resName = new FileInfo(resName).Name;
              Stream stream = assems[i].GetManifestResourceStream(resName + ".licenses");
              if (stream == null)              {
                // If the exact-case name is not found, a case-insensitive match among the manifest
                // resource names is tried.
                stream = GetManifestStream(assems[i], resName + ".licenses");
              }
              if (stream != null)              {
                this.LoadLicenses(stream, resName.ToUpper(CultureInfo.InvariantCulture), this);
                // The scan stops at the first assembly that has a licenses stream, even if
                // LoadLicenses rejected it for a key mismatch, so later assemblies are never
                // tried.
                break;
              }
            }
          }
          else          {
            // Same name derivation as in the scan, applied to the supplied assembly or the entry
            // assembly.
            string resName = new Uri(resourceAssembly.EscapedCodeBase, true).LocalPath;
            resName = new FileInfo(resName).Name;
            string fileName = resName + ".licenses";
            Stream stream = resourceAssembly.GetManifestResourceStream(fileName);
            // Repeats GetManifestStream's case-insensitive lookup inline, but leaves stream null
            // when no resource name matches.
            if (stream == null)            {
              string existingResourceName = null;
              CompareInfo compareInfo = CultureInfo.InvariantCulture.CompareInfo;
              foreach (string resourceName in resourceAssembly.GetManifestResourceNames())              {
                if (compareInfo.Compare(resourceName,fileName, CompareOptions.IgnoreCase) == 0)                {
                  existingResourceName = resourceName;
                  break;
                }
              }
              if (existingResourceName != null)              {
                stream = resourceAssembly.GetManifestResourceStream(existingResourceName);
              }
            }
            if (stream != null)            {
              this.LoadLicenses(stream, resName.ToUpper(CultureInfo.InvariantCulture), this);
            }
          }
        }
        // Reached only with a license file URI, which is set only when no assembly was supplied,
        // so this source is used instead of the assembly search rather than after it.
        if (uri != (Uri)null && LicenseTable == null)        {
          Stream stream = GetResourceStream(uri);
          if (stream != null)          {
            string[] segments = uri.Segments;
            string configFile = segments[segments.Length-1];
            // The key is the last URI segment minus its final extension, for example
            // "App.exe.licenses" gives "App.exe" and then "APP.EXE"; a file name without any dot
            // makes LastIndexOf return -1 and Substring throw.
            string key = configFile.Substring(0,configFile.LastIndexOf("."));
            this.LoadLicenses(stream, key.ToUpper(CultureInfo.InvariantCulture), this);
          }
        }
        if (LicenseTable == null)        {
          // Guarantees a non-null table, so a failed load is not retried and the lookup below
          // returns null instead of throwing.
          LicenseTable = new Hashtable();
        }
      }
      // Keys are assembly-qualified type names; a type without an entry yields null.
      string keystr = (string)LicenseTable[type.AssemblyQualifiedName];
      return keystr;
    }
    /// <summary>
    /// Finds a manifest resource whose name matches fileName ignoring case; with no match the
    /// original name is passed on, and the returned stream is then null if that exact name does not
    /// exist either.
    /// </summary>
    private Stream GetManifestStream(Assembly assem, string fileName)
    {
      CompareInfo compareInfo = CultureInfo.InvariantCulture.CompareInfo;
      foreach (string resourceName in assem.GetManifestResourceNames())      {
        if (compareInfo.Compare(resourceName,fileName, CompareOptions.IgnoreCase) == 0)        {
          fileName = resourceName;
          break;
        }
      }
      return assem.GetManifestResourceStream(fileName);
    }
    /// <summary>
    /// Deserializes a licenses stream and installs its table into provider only when the stream
    /// holds an object array whose first element equals resName exactly and whose second element is
    /// a Hashtable; any other content leaves provider.LicenseTable unchanged.
    /// </summary>
    internal void LoadLicenses(Stream resourceStream, string resName, LicenseKeyContext provider)
    {
      IFormatter formatter = new BinaryFormatter();
      // PermitOnly narrows the stack to the serialization-formatter permission while Assert grants
      // it; both are undone in the finally block whether or not deserialization throws.
      new SecurityPermission(SecurityPermissionFlag.SerializationFormatter).PermitOnly();
      SecurityPermission sp = new SecurityPermission(SecurityPermissionFlag.SerializationFormatter);
      sp.Assert();
      object obj;
      try      {
        obj = formatter.Deserialize(resourceStream);
      }      finally      {
        CodeAccessPermission.RevertAssert();
        CodeAccessPermission.RevertPermitOnly();
      }
      if (obj is object[])      {
        object[] arr = (object[])obj;
        // The comparison is case-sensitive, which is why every caller upper-cases resName with the
        // invariant culture before passing it.
        if ((arr[0] is string) && ((string)arr[0] == resName))        {
          // Assumes the array has a second element that is a Hashtable; an array of length one or
          // a different type there throws instead of being ignored.
          provider.LicenseTable = (Hashtable)arr[1];
        }
      }
    }
    /// <summary>
    /// Opens the license file through WebClient, which handles file URIs as well as web URIs, under
    /// a temporary unrestricted assertion.
    /// </summary>
    private static Stream GetResourceStream(Uri uri)
    {
      Stream resStream = null;
      PermissionSet set = new PermissionSet(PermissionState.Unrestricted);
      set.Assert();
      try      {
        WebClient wc = new WebClient();
        // Any failure to open, such as a missing file, is swallowed and leaves resStream null, so
        // GetSavedLicenseKey then ends with an empty table rather than an exception.
        resStream = wc.OpenRead(uri.ToString());
      }      catch (Exception)      {
      }
      finally      {
        CodeAccessPermission.RevertAssert();
      }
      return resStream;
    }
  }
}
namespace System.Data.CData.GoogleCalendar {
  using System;
  using System.ComponentModel;
  using System.Collections;
  using System.Data.Common;
  /// <summary>
  /// Adds nothing to RowUpdatingEventArgs; it gives the adapter's CreateRowUpdatingEvent a
  /// provider-specific type to return.
  /// </summary>
  internal sealed class TemplateRowUpdatingEventArgs : System.Data.Common.RowUpdatingEventArgs {
    public TemplateRowUpdatingEventArgs(DataRow row, IDbCommand command, StatementType statementType, System.Data.Common.DataTableMapping tableMapping) : base(row, command, statementType, tableMapping)
    {
    }
  }
  /// <summary>
  /// Adds nothing to RowUpdatedEventArgs; it gives the adapter's CreateRowUpdatedEvent a
  /// provider-specific type to return.
  /// </summary>
  internal sealed class TemplateRowUpdatedEventArgs : System.Data.Common.RowUpdatedEventArgs {
    public TemplateRowUpdatedEventArgs(DataRow row, IDbCommand command, StatementType statementType, System.Data.Common.DataTableMapping tableMapping) : base(row, command, statementType, tableMapping)
    {
    }
  }
  /// <include file='Doc/GoogleCalendarDataAdapter.xml' path='/GoogleCalendarDataAdapter/GoogleCalendarDataAdapter/*' />
  [System.ComponentModel.ToolboxItem("System.Data.CData.GoogleCalendar.GoogleCalendarDataAdapterToolboxItem, System.Data.CData.GoogleCalendar.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  [System.ComponentModel.Designer("System.Data.CData.GoogleCalendar.GoogleCalendarDataAdapterDesigner, System.Data.CData.GoogleCalendar.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
  public class GoogleCalendarDataAdapter : GoogleCalendarProvider.DataAdapterBase, IDbDataAdapter, IDataAdapter {
    /// <summary>
    /// The four commands are independent and any may be null; GetConnection below picks its
    /// connection from the first one that has a connection set.
    /// </summary>
    private GoogleCalendarCommand selectCommand;
    private GoogleCalendarCommand insertCommand;
    private GoogleCalendarCommand updateCommand;
    private GoogleCalendarCommand deleteCommand;
    /// <summary>
    /// The About property is read-only in effect: the getter returns a fixed description string and
    /// the empty setter discards anything assigned, so designers can show it without it ever
    /// changing.
    /// </summary>
    [System.ComponentModel.ParenthesizePropertyName(true)]
    [System.ComponentModel.DefaultValue("CData ADO.NET Provider for Google Calendar 2019 - www.cdata.com")]
    [System.ComponentModel.Description("Information about the component. Click to visit the product web page.")]
    [System.ComponentModel.Editor(typeof(AboutGoogleCalendarConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    public string About {
      get {
        return "CData ADO.NET Provider for Google Calendar 2019 [Build 7285]";
      }
      set {}
    }
    /// <summary>
    /// Private key objects that identify this adapter's RowUpdated and RowUpdating handler lists
    /// inside the component's Events collection.
    /// </summary>
    private static readonly object EventRowUpdated = new object();
    private static readonly object EventRowUpdating = new object();
    public GoogleCalendarDataAdapter()    {
    }
    /// <include file='Doc/GoogleCalendarDataAdapter.xml' path='/GoogleCalendarDataAdapter/GoogleCalendarDataAdapter1/*' />
    public GoogleCalendarDataAdapter(GoogleCalendarCommand command)    {
      this.selectCommand = command;
    }
    public GoogleCalendarDataAdapter(string commandText, GoogleCalendarConnection connection)    {
      // The connection is handed straight to the new select command; the adapter keeps no
      // reference to it apart from that command.
      this.selectCommand = new GoogleCalendarCommand(commandText, connection);
    }
    public GoogleCalendarDataAdapter(string commandText, string connectionString)    {
      // Builds a new connection from the string for each adapter created this way, reached later
      // only through SelectCommand.Connection.
      this.selectCommand = new GoogleCalendarCommand(commandText, new GoogleCalendarConnection(connectionString));
    }
    public override int UpdateBatchSize {
      get {
        // Batch size is held by the base class through GetBatchSize and SetBatchSize rather than
        // in a field here.
        return GetBatchSize();
      }
      set {
        SetBatchSize(value);
      }
    }
    public GoogleCalendarCommand SelectCommand {
      get {
        return selectCommand;
      }
      set {
        selectCommand = value;
      }
    }
    IDbCommand IDbDataAdapter.SelectCommand {
      get {
        return selectCommand;
      }
      set {
        // The interface setter casts, so assigning any IDbCommand that is not a
        // GoogleCalendarCommand throws InvalidCastException, while null is accepted.
        selectCommand = (GoogleCalendarCommand)value;
      }
    }
    public GoogleCalendarCommand InsertCommand {
      get {
        return insertCommand;
      }
      set {
        insertCommand = value;
      }
    }
    IDbCommand IDbDataAdapter.InsertCommand {
      get {
        return insertCommand;
      }
      set {
        insertCommand = (GoogleCalendarCommand)value;
      }
    }
    public GoogleCalendarCommand UpdateCommand {
      get {
        return updateCommand;
      }
      set {
        updateCommand = value;
      }
    }
    IDbCommand IDbDataAdapter.UpdateCommand {
      get {
        return updateCommand;
      }
      set {
        updateCommand = (GoogleCalendarCommand)value;
      }
    }
    public GoogleCalendarCommand DeleteCommand {
      get {
        return deleteCommand;
      }
      set {
        deleteCommand = value;
      }
    }
    IDbCommand IDbDataAdapter.DeleteCommand {
      get {
        return deleteCommand;
      }
      set {
        deleteCommand = (GoogleCalendarCommand)value;
      }
    }
    /// <include file='Doc/GoogleCalendarDataAdapter.xml' path='/GoogleCalendarDataAdapter/CreateRowUpdatedEvent/*' />
    protected override RowUpdatedEventArgs CreateRowUpdatedEvent(DataRow dataRow, IDbCommand command, StatementType statementType, System.Data.Common.DataTableMapping tableMapping)
    {
      // Returning the provider's own subclass keeps event arguments consistent with the adapter
      // type.
      return new TemplateRowUpdatedEventArgs(dataRow, command, statementType, tableMapping);
    }
    /// <include file='Doc/GoogleCalendarDataAdapter.xml' path='/GoogleCalendarDataAdapter/CreateRowUpdatingEvent/*' />
    protected override RowUpdatingEventArgs CreateRowUpdatingEvent(DataRow dataRow, IDbCommand command, StatementType statementType, System.Data.Common.DataTableMapping tableMapping)
    {
      return new TemplateRowUpdatingEventArgs(dataRow, command, statementType, tableMapping);
    }
    /// <include file='Doc/GoogleCalendarDataAdapter.xml' path='/GoogleCalendarDataAdapter/OnRowUpdating/*' />
    protected override void OnRowUpdating(RowUpdatingEventArgs value)
    {
      // Handlers are looked up at raise time, so handlers added or removed through the RowUpdating
      // event take effect on the next row.
      RowUpdatingEventHandler handler = (RowUpdatingEventHandler)Events[EventRowUpdating];
      // Nothing is raised when no handler is registered or when the base passes null arguments.
      if (handler != null && value != null)      {
        handler(this, value);
      }
    }
    /// <include file='Doc/GoogleCalendarDataAdapter.xml' path='/GoogleCalendarDataAdapter/OnRowUpdated/*' />
    protected override void OnRowUpdated(RowUpdatedEventArgs value)
    {
      // Same lookup-and-raise pattern as OnRowUpdating, using the RowUpdated key.
      RowUpdatedEventHandler handler = (RowUpdatedEventHandler)Events[EventRowUpdated];
      if (handler != null && value != null)      {
        handler(this, value);
      }
    }
    /// <include file='Doc/GoogleCalendarDataAdapter.xml' path='/GoogleCalendarDataAdapter/GetConnection/*' />
    protected override GoogleCalendarProvider.ProviderConnection GetConnection()
    {
      // Checks select, insert, update and delete commands in that order and returns the first
      // non-null connection; with an insert-only adapter, the insert command's connection is used,
      // and with no connection anywhere the result is null.
      if (this.selectCommand != null && this.selectCommand.Connection != null)      {
        return this.selectCommand.Connection;
      }
      else if (this.insertCommand != null && this.insertCommand.Connection != null)      {
        return this.insertCommand.Connection;
      }
      else if (this.updateCommand != null && this.updateCommand.Connection != null)      {
        return this.updateCommand.Connection;
      }
      else if (this.deleteCommand != null && this.deleteCommand.Connection != null)      {
        return this.deleteCommand.Connection;
      }
      else      {
        return null;
      }
    }
    /// <summary>
    /// Handlers live in the component's EventHandlerList under EventRowUpdating, which is where
    /// OnRowUpdating reads them.
    /// </summary>
    public event RowUpdatingEventHandler RowUpdating {
      add {
        this.Events.AddHandler(EventRowUpdating, value);
      }
      remove {
        this.Events.RemoveHandler(EventRowUpdating, value);
      }
    }
    public event RowUpdatedEventHandler RowUpdated {
      add {
        this.Events.AddHandler(EventRowUpdated, value);
      }
      remove {
        this.Events.RemoveHandler(EventRowUpdated, value);
      }
    }
  }
}
namespace System.Data.CData.GoogleCalendar {
  using System;
  using System.Collections;
  using System.Data;
  using System.Data.Common;
  using System.Reflection;
  using System.Resources;
  using System.Security.Permissions;
  using global::EvdeFen.Sql;
  using System.Collections.Generic;
  /// <summary>
  /// Data reader whose ordinal-based members defer to DataReaderBase and whose name-based overloads
  /// resolve the column with GetOrdinal and then call the ordinal version; the unsigned getters
  /// reuse the signed ones with casts.
  /// </summary>
  public class GoogleCalendarDataReader : GoogleCalendarProvider.DataReaderBase {
    internal GoogleCalendarDataReader(IResultSet results, string schemaTableName, int behavior) : base(results, schemaTableName, behavior)
    {
    }
    ~GoogleCalendarDataReader()    {
      // The finalizer closes a reader the caller forgot to close; it runs on the finalizer thread
      // at an unpredictable time, so Close should be called explicitly.
      Close();
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/Closed/*' />
    public event EventHandler Closed {
      add {  
          // Subscriptions are stored in the base class's ClosedHandlers delegate.
          base.ClosedHandlers += value;
        }
      remove {  
          base.ClosedHandlers -= value;
        }
    }
	/// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/Indexer/*' />
    public override object this[int ordinal] {
      get {
        // Same value as GetValue(ordinal), including the base class's handling of out-of-range
        // ordinals and null values.
        object val = base.GetValue(ordinal);
        return val;
      }
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/Indexer1/*' />
    public override object this[string name] {
      get {
        // Column lookup goes through GetOrdinal, so an unknown name fails there before any value
        // is read.
        object val = this[GetOrdinal(name)];
        return val;
      }
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/Depth/*' />
    public override int Depth {
      get {
        return GetDepth();
      }
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/FieldCount/*' />
    public override int FieldCount {
      get{
        return GetFieldCount();
      }
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/HasRows/*' />
    public override bool HasRows {
      get {
        return GetHasRows();
      }
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/IsClosed/*' />
    public override bool IsClosed {
      get {
        return GetIsClosed();
      }
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/RecordsAffected/*' />
    public override int RecordsAffected {
      get {
        return GetRecordsAffected();
      }
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/VisibleFieldCount/*' />
    public override int VisibleFieldCount {
      get {
        // Reports the base reader's count without adjustment.
        int fieldCount = base.VisibleFieldCount;        return fieldCount;      }
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/Read/*' />
    public override bool Read()
    {
      return base.Read();
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/NextResult/*' />
    public override bool NextResult()
    {
      return base.NextResult();
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetSchemaTable/*' />
    public override DataTable GetSchemaTable()
    {
      return base.GetSchemaTable();
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/Close/*' />
    public override void Close()
    {
      base.Close();
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetName/*' />
    public override string GetName(int ordinal)
    {
      return base.GetName(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetValue/*' />
    public override object GetValue(int ordinal)
    {
      return base.GetValue(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetValue1/*' />
    public object GetValue(string name)
    {
      // The name-based overloads here and below all follow this pattern: GetOrdinal turns the
      // column name into an ordinal and the ordinal overload does the reading.
      return GetValue(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetValues/*' />
    public override int GetValues(object[] values)
    {
      return base.GetValues(values);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/IsDBNull/*' />
    public override bool IsDBNull(int ordinal)
    {
      return base.IsDBNull(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/IsDBNull1/*' />
    public bool IsDBNull(string name)
    {
      return IsDBNull(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetFieldType/*' />
    public override Type GetFieldType(int ordinal)
    {
      return base.GetFieldType(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetFieldType1/*' />
    public Type GetFieldType(string name)
    {
      return GetFieldType(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetDataTypeName/*' />
    public override string GetDataTypeName(int ordinal)
    {
      return base.GetDataTypeName(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetDataTypeName1/*' />
    public string GetDataTypeName(string name)
    {
      return GetDataTypeName(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetBoolean/*' />
    public override bool GetBoolean(int ordinal)
    {
      return base.GetBoolean(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetBoolean1/*' />
    public bool GetBoolean(string name)
    {
      return GetBoolean(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetByte/*' />
    public override byte GetByte(int ordinal)
    {
      return base.GetByte(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetByte1/*' />
    public byte GetByte(string name)
    {
      return GetByte(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetSByte/*' />
    public sbyte GetSByte(int ordinal)
    {
      // Reinterprets the byte read by the base: in the default unchecked context 200 becomes -56
      // and 127 stays 127.
      return (sbyte)base.GetByte(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetSByte1/*' />
    public sbyte GetSByte(string name)
    {
      // Goes through the ordinal GetByte overload and casts the same way as GetSByte(int).
      return (sbyte)GetByte(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetChar/*' />
    public override char GetChar(int ordinal)
    {
      return base.GetChar(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetChar1/*' />
    public char GetChar(string name)
    {
      return GetChar(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetDateTime/*' />
    public override DateTime GetDateTime(int ordinal)
    {
      return base.GetDateTime(ordinal);
    }
	/// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetDateTime1/*' />
    public DateTime GetDateTime(string name)
    {
      return GetDateTime(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetTimeSpan/*' />
    public TimeSpan GetTimeSpan(int ordinal)
    {
      // Time spans are read through the base class's ReadTimeSpan, since DbDataReader has no
      // TimeSpan getter to override.
      return ReadTimeSpan(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetTimeSpan1/*' />
    public TimeSpan GetTimeSpan(string name)
    {
      return GetTimeSpan(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetDecimal/*' />
    public override decimal GetDecimal(int ordinal)
    {
      return base.GetDecimal(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetDecimal1/*' />
    public decimal GetDecimal(string name)
    {
      return GetDecimal(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetDouble/*' />
    public override double GetDouble(int ordinal)
    {
      return base.GetDouble(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetDouble1/*' />
    public double GetDouble(string name)
    {
      return GetDouble(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetFloat/*' />
    public override float GetFloat(int ordinal)
    {
      return base.GetFloat(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetFloat1/*' />
    public float GetFloat(string name)
    {
      return GetFloat(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetGuid/*' />
    public override Guid GetGuid(int ordinal)
    {
      return base.GetGuid(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetGuid1/*' />
    public Guid GetGuid(string name)
    {
      return GetGuid(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetInt16/*' />
    public override short GetInt16(int ordinal)
    {
      return base.GetInt16(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetInt16/*' />
    public short GetInt16(string name)
    {
      return GetInt16(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetInt32/*' />
    public override int GetInt32(int ordinal)
    {
      return base.GetInt32(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetInt32/*' />
    public int GetInt32(string name)
    {
      return GetInt32(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetInt64/*' />
    public override long GetInt64(int ordinal)
    {
      return base.GetInt64(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetInt64/*' />
    public long GetInt64(string name)
    {
      return GetInt64(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetUInt16/*' />
    public ushort GetUInt16(int ordinal)
    {
      // Reinterprets the signed 16-bit value: -1 becomes 65535, and values from 0 to 32767 are
      // unchanged.
      return (ushort)base.GetInt16(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetUInt16/*' />
    public ushort GetUInt16(string name)
    {
      return (ushort)GetInt16(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetUInt32/*' />
    public uint GetUInt32(int ordinal)
    {
      // Reinterprets the signed 32-bit value: -1 becomes 4294967295.
      return (uint)base.GetInt32(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetUInt32/*' />
    public uint GetUInt32(string name)
    {
      return (uint)GetInt32(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetUInt64/*' />
    public ulong GetUInt64(int ordinal)
    {
      // Reinterprets the signed 64-bit value: -1 becomes 18446744073709551615.
      return (ulong)base.GetInt64(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetUInt64/*' />
    public ulong GetUInt64(string name)
    {
      return (ulong)GetInt64(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetString/*' />
    public override string GetString(int ordinal)
    {
      return base.GetString(ordinal);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetString/*' />
    public string GetString(string name)
    {
      return GetString(GetOrdinal(name));
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetOrdinal/*' />
    public override int GetOrdinal(string name)
    {
      return base.GetOrdinal(name);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetBytes/*' />
    public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length)
    {
      return base.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetBytes/*' />
    public long GetBytes(string name, long dataOffset, byte[] buffer, int bufferOffset, int length)
    {
      return GetBytes(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetChars/*' />
    public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length)
    {
      return base.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetChars/*' />
    public long GetChars(string name, long dataOffset, char[] buffer, int bufferOffset, int length)
    {
      return GetChars(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/GetBigDecimal/*' />
    public CDataBigDecimal GetBigDecimal(int ordinal)
    {
      // Wraps the base class's ReadBigDecimal result in the public CDataBigDecimal type, so
      // callers never see the internal BigDecimalValue.
      var bigDecimal = new CDataBigDecimal(ReadBigDecimal(ordinal));
      return bigDecimal;
    }
    public CDataBigDecimal GetBigDecimal(string name)
    {
      return GetBigDecimal(GetOrdinal(name));
    }
    public override List<SQLWarning> GetWarnings()
    {
      // Returns the warnings list held by the base reader; ClearWarnings below empties it.
      return base.GetWarnings();
    }
    /// <include file='Doc/GoogleCalendarDataReader.xml' path='/GoogleCalendarDataReader/ClearWarnings/*' />
    public override void ClearWarnings()
    {
      base.ClearWarnings();
    }
  }
}
namespace System.Data.CData.GoogleCalendar {
  /// <summary>
  /// Read-only public wrapper around an internal big-decimal value that exposes its scale,
  /// precision, sign and decimal text, and is created only by
  /// GoogleCalendarDataReader.GetBigDecimal.
  /// </summary>
  public class CDataBigDecimal {
    private GoogleCalendarProvider.BigDecimalValue _bigDecimal;
    internal CDataBigDecimal(GoogleCalendarProvider.BigDecimalValue bigDecimal)
    {
      // The wrapped value is fixed for the life of the object, so every method reads the same
      // number.
      _bigDecimal = bigDecimal;
    }
    public int GetScale()
    {
      return _bigDecimal.GetScale();
    }
    public int GetPrecision()
    {
      return _bigDecimal.GetPrecision();
    }
    public bool IsPositive()
    {
      return _bigDecimal.IsPositive();
    }
    public override string ToString()
    {
      // The text form comes from the wrapped value's ToDecimalString.
      return _bigDecimal.ToDecimalString();
    }
  }
}
