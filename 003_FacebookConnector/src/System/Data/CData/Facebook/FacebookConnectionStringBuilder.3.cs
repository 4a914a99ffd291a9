/*
 * Builds and reads connection strings for a Facebook data provider. It keeps 41 typed settings in
 * backing fields and mirrors each one as text in the base DbConnectionStringBuilder, under a
 * spaced display name such as "Cache Location". Values arrive through ConnectionString, the
 * indexer or the typed properties. The indexer sends them to TrySetValue, which strips whitespace
 * from the key, matches it case-insensitively and calls the property setter, which updates the
 * field and then calls SetValue. Keys that match no property are kept in a separate dictionary
 * when they are listed as undocumented or validation is off; otherwise the indexer throws. Clear,
 * Remove and the DefaultValue attributes each carry the same defaults and must change together.
 */
namespace System.Data.CData.Facebook {
  using System;
  using System.Collections;
  using System.Collections.Generic;
  using System.Collections.ObjectModel;
  using System.ComponentModel;
  using System.Data.Common;
  using System.Drawing.Design;
  
  using System.Runtime.ExceptionServices;
  using System.Security;
  using System.Security.Principal;
  using System.Text.RegularExpressions;

  using CData.Facebook;
  using FacebookConnector;

  /// <summary>
  /// A DbConnectionStringBuilder with one typed property per setting. Each property has a backing
  /// field, and the base dictionary holds a string copy of every value that has been set, keyed by
  /// display name. Property-grid attributes supply the category, description, default and editor
  /// for each setting. The default property shown first is Version.
  /// </summary>
  [System.ComponentModel.TypeConverterAttribute(typeof(FacebookConnectionStringBuilderPropertySorter))]
  [System.ComponentModel.DefaultProperty("Version")]
  public class FacebookConnectionStringBuilder : System.Data.Common.DbConnectionStringBuilder {
    /// <summary>
    /// The typed backing fields are the values that readers see. Clear and Remove reset them to
    /// their defaults. A field can hold its default while the base dictionary has no entry for it,
    /// so ConnectionString lists only the keys that were explicitly set.
    /// </summary>
    private string _AggregateFormat;
    private string _AuthenticateAsPage;
    private bool _AutoCache;
    private string _CacheConnection;
    private string _CacheLocation;
    private bool _CacheMetadata;
    private string _CacheProvider;
    private string _CallbackURL;
    private string _FirewallPassword;
    private string _FirewallPort;
    private string _FirewallServer;
    private string _FirewallType;
    private string _FirewallUser;
    private string _InitiateOAuth;
    private string _Location;
    private string _Logfile;
    private string _MaxLogFileSize;
    private string _OAuthAccessToken;
    private string _OAuthClientId;
    private string _OAuthClientSecret;
    private string _OAuthSettingsLocation;
    private bool _Offline;
    private string _Other;
    private string _ProxyAuthScheme;
    private bool _ProxyAutoDetect;
    private string _ProxyPassword;
    private string _ProxyPort;
    private string _ProxyServer;
    private string _ProxySSLType;
    private string _ProxyUser;
    private string _PseudoColumns;
    private string _QueryCache;
    private bool _Readonly;
    private string _RTK;
    private string _SearchTerms;
    private string _SSLServerCert;
    private string _Tables;
    private string _Target;
    private string _Timeout;
    private string _Verbosity;
    private string _Version;

    /// <summary>
    /// Holds keys that match no typed property but were accepted by TrySetValue, mapped to their
    /// string values. It is created lazily by UndocumentedProperties, and Clear sets it back to
    /// null, which drops every entry.
    /// </summary>
    private Dictionary<string, string> _undocumentedProperties;
    /// <summary>
    /// Holds lowercase, whitespace-free names that TrySetValue accepts beyond the typed properties.
    /// It is built once per instance by ProviderUndocumentedPropertyList, and Clear does not reset
    /// it.
    /// </summary>
    private List<string> _providerUndocumentedPropertyList;

    /// <summary>
    /// Passing an empty string takes the empty branch of the ConnectionString setter, so a new
    /// builder starts with the string from GetDefaultConnectionString.
    /// </summary>
    public FacebookConnectionStringBuilder() : this("") {
    }
    /// <summary>
    /// When this is false, TrySetValue stores any unmatched key in UndocumentedProperties instead
    /// of rejecting it. Field initializers run before either constructor body, so the flag is true
    /// until the constructor clears it.
    /// </summary>
    private bool validateConnectionProperties = true;
    /// <summary>
    /// Cached result of Keys. It is built on first access and reused afterwards, since the keyword
    /// set is fixed.
    /// </summary>
    private ReadOnlyCollection<string> _validKeyWords = null;
    /// <summary>
    /// The ordinal, case-insensitive comparer that every key match in Remove, TryGetValue and
    /// TrySetValue goes through. For example, "TIMEOUT" matches "timeout".
    /// </summary>
    private StringComparer _comparer = StringComparer.OrdinalIgnoreCase;

    /// <summary>
    /// Resets every field to its default, fixes the validation mode and then parses connString.
    /// This order matters because the ConnectionString assignment routes each pair through
    /// TrySetValue, which reads validateConnectionProperties.
    /// </summary>
    public FacebookConnectionStringBuilder(string connString) {
      // Sets the backing fields to their defaults before any parsing, so that settings the string
      // leaves out keep their defaults.
      this.Clear();
      // This must come before the ConnectionString assignment below. Otherwise, unknown keys in
      // connString would be checked against the undocumented list and make the indexer throw.
      if (OperationRegistry.ProviderSettings.IsSet("HasDynamicProperty")) {
        this.validateConnectionProperties = false;
      }

      // An empty or null connString gives the default string, "Offline=False". Any other string is
      // re-quoted and parsed pair by pair.
      this.ConnectionString = connString;
    }

    /// <summary>
    /// Hides the base ConnectionString. The getter returns the base rendering of the stored pairs.
    /// The setter normalizes the input before the base setter parses it.
    /// </summary>
    [System.ComponentModel.TypeConverterAttribute(typeof(PasswordConverter))]
    [System.ComponentModel.Editor(typeof(PasswordEditor), typeof(UITypeEditor))]
    public new string ConnectionString {
      get {
        string value = base.ConnectionString;
        return value;
      }
      set {
        // Null and empty input both take the else branch, so assigning "" does not produce an
        // empty builder. It produces the single default pair.
        if(!string.IsNullOrEmpty(value)) {
          ConnectionStringParser param = new ConnectionStringParser(value);
          string newConnStr = "";
          FieldMapping param2;
          // Next returns null once the input is used up. Each FieldMapping carries one key and its
          // value, and the loop rebuilds the whole string from those pairs.
          while((param2 = param.Next()) != null) {
            // Each value is wrapped in single quotes, and a missing value becomes ''. For example,
            // input pairs Offline=true and Version with no value are rebuilt as
            // "Offline='true';Version='';".
            newConnStr += param2.key + "=" + (param2.Val == null ? "''" : "'" + param2.Val + "'") + ";";
          }
          // The base setter clears the builder through the overridden Clear and then assigns each
          // pair through the overridden indexer. Fields left out of the new string therefore go
          // back to their defaults, and each listed key reaches TrySetValue.
          base.ConnectionString = newConnStr;
        }
        else {
          // Used when the assigned string is empty. It routes "Offline=False" through the same
          // indexer path, so base ends up holding one entry, Offline = "False".
          base.ConnectionString = GetDefaultConnectionString();
        }
      }
    }

    /// <summary>
    /// Formats the current Offline field. Right after Clear it is false, which gives
    /// "Offline=False", because formatting a bool yields "False" or "True".
    /// </summary>
    public string GetDefaultConnectionString()
    {
      return String.Format("Offline={0}", Offline);
    }

    /// <summary>
    /// The setter stores the value in the field and then mirrors it into the base dictionary under
    /// "Aggregate Format". The candidate list offers JSON and XML. JSON is the default, and Clear
    /// and Remove restore the same value.
    /// </summary>
    [System.ComponentModel.DisplayName("Aggregate Format")]
    [System.ComponentModel.Category("Misc")]
    [System.ComponentModel.Description("The format aggregate or collection columns should return in.")]
    [System.ComponentModel.TypeConverterAttribute(typeof(FacebookConnectionStringBuilderConverter))]
    [System.ComponentModel.DefaultValue("JSON")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [CData.Facebook.CandidateValue("JSON,XML")]
    public string AggregateFormat {
      get {
        string value = this._AggregateFormat;
        return value;
      }
      set {
        this._AggregateFormat = value;
        // The base key is the spaced display name, not the whitespace-free form that TrySetValue
        // matches. A string containing "AggregateFormat=XML" therefore ends up in base as
        // "Aggregate Format".
        SetValue("Aggregate Format", value);
      }
    }

    /// <summary>
    /// A plain string setting that defaults to empty, mirrored into base under "Authenticate As
    /// Page".
    /// </summary>
    [System.ComponentModel.Description("The name or Id of a page to authenticate as when making requests to Facebook.")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.DisplayName("Authenticate As Page")]
    [System.ComponentModel.Category("Authentication")]
    public string AuthenticateAsPage {
      get {
        string value = this._AuthenticateAsPage;
        return value;
      }
      set {
        this._AuthenticateAsPage = value;
        SetValue("Authenticate As Page", value);
      }
    }

    /// <summary>
    /// A bool setting. SetValue turns the value into "True" or "False" before storing it in base,
    /// while the getter returns the typed field.
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Auto Cache")]
    [System.ComponentModel.Description("The AutoCache property controls automatic caching of data.")]
    [System.ComponentModel.Category("Caching")]
    [System.ComponentModel.DefaultValue(false)]
    public bool AutoCache {
      get {
        bool value = this._AutoCache;
        return value;
      }
      set {
        this._AutoCache = value;
        SetValue("Auto Cache", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Cache Connection". Its value is
    /// copied as given.
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("Caching")]
    [System.ComponentModel.DisplayName("Cache Connection")]
    [System.ComponentModel.Description("The connection string for the cache database.")]
    [System.ComponentModel.DefaultValue("")]
    public string CacheConnection {
      get {
        string value = this._CacheConnection;
        return value;
      }
      set {
        this._CacheConnection = value;
        SetValue("Cache Connection", value);
      }
    }

    /// <summary>
    /// A string setting for a cache path. It defaults to empty and is mirrored under "Cache
    /// Location".
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.DisplayName("Cache Location")]
    [System.ComponentModel.Description("Specifies the path to the cache when caching to a file.")]
    [System.ComponentModel.Category("Caching")]
    public string CacheLocation {
      get {
        string value = this._CacheLocation;
        return value;
      }
      set {
        this._CacheLocation = value;
        SetValue("Cache Location", value);
      }
    }

    /// <summary>
    /// A bool setting that defaults to false. In base it is stored as "True" or "False" under
    /// "Cache Metadata".
    /// </summary>
    [System.ComponentModel.DefaultValue(false)]
    [System.ComponentModel.Category("Caching")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Cache Metadata")]
    [System.ComponentModel.Description("Whether or not to cache the table metadata. The cache will be stored in memory unless CacheConnection or CacheLocation are set.")]
    public bool CacheMetadata {
      get {
        bool value = this._CacheMetadata;
        return value;
      }
      set {
        this._CacheMetadata = value;
        SetValue("Cache Metadata", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Cache Provider".
    /// </summary>
    [System.ComponentModel.DisplayName("Cache Provider")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("Caching")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Description("The name of the provider to be used to cache data.")]
    public string CacheProvider {
      get {
        string value = this._CacheProvider;
        return value;
      }
      set {
        this._CacheProvider = value;
        SetValue("Cache Provider", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Callback URL". TrySetValue matches
    /// it as "callbackurl".
    /// </summary>
    [System.ComponentModel.Category("OAuth")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Callback URL")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Description("The OAuth callback URL to return to when authenticating. This value must match the callback URL you specify in your app settings.")]
    public string CallbackURL {
      get {
        string value = this._CallbackURL;
        return value;
      }
      set {
        this._CallbackURL = value;
        SetValue("Callback URL", value);
      }
    }

    /// <summary>
    /// Marked as password text, so property grids mask it. The base dictionary still holds it as
    /// plain text under "Firewall Password".
    /// </summary>
    [System.ComponentModel.DisplayName("Firewall Password")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("Firewall")]
    [System.ComponentModel.Description("A password, if authentication is required to connect through a firewall.")]
    [System.ComponentModel.PasswordPropertyText(true)]
    [System.ComponentModel.DefaultValue("")]
    public string FirewallPassword {
      get {
        string value = this._FirewallPassword;
        return value;
      }
      set {
        this._FirewallPassword = value;
        SetValue("Firewall Password", value);
      }
    }

    /// <summary>
    /// The port is kept as a string, so no numeric range is checked here. "abc" is stored as given.
    /// </summary>
    [System.ComponentModel.Description("The TCP port for the firewall FirewallServer -- see the description of the FirewallServer option for details.")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Firewall Port")]
    [System.ComponentModel.Category("Firewall")]
    [System.ComponentModel.DefaultValue("")]
    public string FirewallPort {
      get {
        string value = this._FirewallPort;
        return value;
      }
      set {
        this._FirewallPort = value;
        SetValue("Firewall Port", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Firewall Server".
    /// </summary>
    [System.ComponentModel.Description("Specify a firewall name or IP address to authenticate requested connections, if necessary.")]
    [System.ComponentModel.Category("Firewall")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Firewall Server")]
    public string FirewallServer {
      get {
        string value = this._FirewallServer;
        return value;
      }
      set {
        this._FirewallServer = value;
        SetValue("Firewall Server", value);
      }
    }

    /// <summary>
    /// The candidate values list NONE, TUNNEL, SOCKS4 and SOCKS5 for the property grid. The setter
    /// still accepts any string, and NONE is the default in Clear and Remove.
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("Firewall")]
    [System.ComponentModel.TypeConverterAttribute(typeof(FacebookConnectionStringBuilderConverter))]
    [CData.Facebook.CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
    [System.ComponentModel.Description("The type of firewall to connect through.")]
    [System.ComponentModel.DisplayName("Firewall Type")]
    [System.ComponentModel.DefaultValue("NONE")]
    public string FirewallType {
      get {
        string value = this._FirewallType;
        return value;
      }
      set {
        this._FirewallType = value;
        SetValue("Firewall Type", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Firewall User".
    /// </summary>
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Category("Firewall")]
    [System.ComponentModel.Description("The user name to authenticate with the firewall.")]
    [System.ComponentModel.DisplayName("Firewall User")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    public string FirewallUser {
      get {
        string value = this._FirewallUser;
        return value;
      }
      set {
        this._FirewallUser = value;
        SetValue("Firewall User", value);
      }
    }

    /// <summary>
    /// The candidate values are OFF, GETANDREFRESH and REFRESH, and OFF is the default. Its
    /// lowercase name also appears in the default undocumented list, but the branch in TrySetValue
    /// matches first.
    /// </summary>
    [System.ComponentModel.Description("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.")]
    [System.ComponentModel.DefaultValue("OFF")]
    [CData.Facebook.CandidateValue("OFF,GETANDREFRESH,REFRESH")]
    [System.ComponentModel.DisplayName("Initiate OAuth")]
    [System.ComponentModel.Category("OAuth")]
    [System.ComponentModel.TypeConverterAttribute(typeof(FacebookConnectionStringBuilderConverter))]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    public string InitiateOAuth {
      get {
        string value = this._InitiateOAuth;
        return value;
      }
      set {
        this._InitiateOAuth = value;
        SetValue("Initiate OAuth", value);
      }
    }

    /// <summary>
    /// A folder path kept as a string. It defaults to empty and is mirrored under "Location".
    /// </summary>
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.DisplayName("Location")]
    [System.ComponentModel.Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("Schema")]
    [System.ComponentModel.Editor(typeof(FolderSelector), typeof(UITypeEditor))]
    public string Location {
      get {
        string value = this._Location;
        return value;
      }
      set {
        this._Location = value;
        SetValue("Location", value);
      }
    }

    /// <summary>
    /// A file path kept as a string. It defaults to empty. "logfile" also appears in the
    /// undocumented list, but the typed branch catches it first.
    /// </summary>
    [System.ComponentModel.Category("Logging")]
    [System.ComponentModel.Editor(typeof(FileSelector), typeof(UITypeEditor))]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Description("A path to the log file.")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Logfile")]
    public string Logfile {
      get {
        string value = this._Logfile;
        return value;
      }
      set {
        this._Logfile = value;
        SetValue("Logfile", value);
      }
    }

    /// <summary>
    /// The size is kept as text, for example "10MB", and is not parsed here. It defaults to empty.
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("Logging")]
    [System.ComponentModel.DisplayName("Max Log File Size")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Description("A string specifying the maximum size in bytes for a log file (ex: 10MB).  When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
    public string MaxLogFileSize {
      get {
        string value = this._MaxLogFileSize;
        return value;
      }
      set {
        this._MaxLogFileSize = value;
        SetValue("Max Log File Size", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "OAuth Access Token".
    /// </summary>
    [System.ComponentModel.Category("OAuth")]
    [System.ComponentModel.DisplayName("OAuth Access Token")]
    [System.ComponentModel.Description("The access token for connecting using OAuth.")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [MyBrowsable]
    [System.ComponentModel.DefaultValue("")]
    public string OAuthAccessToken {
      get {
        string value = this._OAuthAccessToken;
        return value;
      }
      set {
        this._OAuthAccessToken = value;
        SetValue("OAuth Access Token", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "OAuth Client Id". TrySetValue
    /// matches it as "oauthclientid".
    /// </summary>
    [System.ComponentModel.Description("The client Id assigned when you register your application with an OAuth authorization server.")]
    [System.ComponentModel.DisplayName("OAuth Client Id")]
    [System.ComponentModel.Category("OAuth")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DefaultValue("")]
    public string OAuthClientId {
      get {
        string value = this._OAuthClientId;
        return value;
      }
      set {
        this._OAuthClientId = value;
        SetValue("OAuth Client Id", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "OAuth Client Secret".
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("OAuth")]
    [System.ComponentModel.Description("The client secret assigned when you register your application with an OAuth authorization server.")]
    [System.ComponentModel.DisplayName("OAuth Client Secret")]
    [System.ComponentModel.DefaultValue("")]
    public string OAuthClientSecret {
      get {
        string value = this._OAuthClientSecret;
        return value;
      }
      set {
        this._OAuthClientSecret = value;
        SetValue("OAuth Client Secret", value);
      }
    }

    /// <summary>
    /// Unlike most settings, this defaults to a non-empty path, and the same string appears in the
    /// attribute, in Clear and in Remove. Any change must update all three.
    /// </summary>
    [System.ComponentModel.Category("OAuth")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("OAuth Settings Location")]
    [System.ComponentModel.DefaultValue("%APPDATA%\\CData\\Facebook Data Provider\\OAuthSettings.txt")]
    [System.ComponentModel.Description("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH.")]
    public string OAuthSettingsLocation {
      get {
        string value = this._OAuthSettingsLocation;
        return value;
      }
      set {
        this._OAuthSettingsLocation = value;
        SetValue("OAuth Settings Location", value);
      }
    }

    /// <summary>
    /// A bool setting that defaults to false. GetDefaultConnectionString reads this field, so it is
    /// the one pair present in a builder created from an empty string.
    /// </summary>
    [System.ComponentModel.DefaultValue(false)]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Description("Use offline mode to get the data from the cache instead of the live source.")]
    [System.ComponentModel.DisplayName("Offline")]
    [System.ComponentModel.Category("Caching")]
    public bool Offline {
      get {
        bool value = this._Offline;
        return value;
      }
      set {
        this._Offline = value;
        SetValue("Offline", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Other". Its category is an empty
    /// string.
    /// </summary>
    [System.ComponentModel.Description("The other parameters necessary to connect to a data source, such as username and password, when applicable.")]
    [System.ComponentModel.DisplayName("Other")]
    [System.ComponentModel.Category("")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    public string Other {
      get {
        string value = this._Other;
        return value;
      }
      set {
        this._Other = value;
        SetValue("Other", value);
      }
    }

    /// <summary>
    /// This carries no DefaultValue attribute, while Clear and Remove set it to empty. The
    /// candidate list drives the property-grid converter only.
    /// </summary>
    [System.ComponentModel.Category("Proxy")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.TypeConverterAttribute(typeof(FacebookConnectionStringBuilderConverter))]
    [CData.Facebook.CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]
    [System.ComponentModel.Description("The proxy server authorization scheme (default: BASIC).")]
    [System.ComponentModel.DisplayName("Proxy Auth Scheme")]
    public string ProxyAuthScheme {
      get {
        string value = this._ProxyAuthScheme;
        return value;
      }
      set {
        this._ProxyAuthScheme = value;
        SetValue("Proxy Auth Scheme", value);
      }
    }

    /// <summary>
    /// The only bool setting whose default is true. Clear, Remove and the attribute all restore
    /// true.
    /// </summary>
    [System.ComponentModel.DefaultValue(true)]
    [System.ComponentModel.Description("This indicates whether to use the default system proxy settings or not. Set ProxyAutoDetect to FALSE to use custom proxy settings. This  takes precedence over other proxy settings.")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("Proxy")]
    [System.ComponentModel.DisplayName("Proxy Auto Detect")]
    public bool ProxyAutoDetect {
      get {
        bool value = this._ProxyAutoDetect;
        return value;
      }
      set {
        this._ProxyAutoDetect = value;
        SetValue("Proxy Auto Detect", value);
      }
    }

    /// <summary>
    /// Masked in the property grid as password text. In base it is stored as plain text under
    /// "Proxy Password".
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Proxy Password")]
    [System.ComponentModel.Category("Proxy")]
    [System.ComponentModel.Description("A password, if authenticating with a proxy server.")]
    [System.ComponentModel.PasswordPropertyText(true)]
    [System.ComponentModel.DefaultValue("")]
    public string ProxyPassword {
      get {
        string value = this._ProxyPassword;
        return value;
      }
      set {
        this._ProxyPassword = value;
        SetValue("Proxy Password", value);
      }
    }

    /// <summary>
    /// The port is kept as a string that defaults to empty, and no range is enforced here.
    /// </summary>
    [System.ComponentModel.Category("Proxy")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Proxy Port")]
    [System.ComponentModel.Description("The TCP port for the proxy ProxyServer (default: 80).")]
    public string ProxyPort {
      get {
        string value = this._ProxyPort;
        return value;
      }
      set {
        this._ProxyPort = value;
        SetValue("Proxy Port", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Proxy Server".
    /// </summary>
    [System.ComponentModel.Category("Proxy")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Description("If a proxy server is given, then the HTTP request is sent to the proxy instead of the specified server.")]
    [System.ComponentModel.DisplayName("Proxy Server")]
    public string ProxyServer {
      get {
        string value = this._ProxyServer;
        return value;
      }
      set {
        this._ProxyServer = value;
        SetValue("Proxy Server", value);
      }
    }

    /// <summary>
    /// The candidate values are AUTO, ALWAYS, NEVER and TUNNEL. The field defaults to empty in
    /// Clear and Remove.
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DefaultValue("")]
    [CData.Facebook.CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
    [System.ComponentModel.TypeConverterAttribute(typeof(FacebookConnectionStringBuilderConverter))]
    [System.ComponentModel.DisplayName("Proxy SSL Type")]
    [System.ComponentModel.Description("The SSL type to use when connecting to the proxy server (default: AUTO).")]
    [System.ComponentModel.Category("Proxy")]
    public string ProxySSLType {
      get {
        string value = this._ProxySSLType;
        return value;
      }
      set {
        this._ProxySSLType = value;
        SetValue("Proxy SSL Type", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Proxy User".
    /// </summary>
    [System.ComponentModel.DisplayName("Proxy User")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("Proxy")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Description("A user name, if authentication is to be used for the proxy.")]
    public string ProxyUser {
      get {
        string value = this._ProxyUser;
        return value;
      }
      set {
        this._ProxyUser = value;
        SetValue("Proxy User", value);
      }
    }

    /// <summary>
    /// Kept as a string that defaults to empty, even though it holds a yes-or-no style option. It
    /// is mirrored under "Pseudo Columns".
    /// </summary>
    [System.ComponentModel.Category("")]
    [System.ComponentModel.DisplayName("Pseudo Columns")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Description("Indicates whether or not to include pseudo columns as columns to the table.")]
    public string PseudoColumns {
      get {
        string value = this._PseudoColumns;
        return value;
      }
      set {
        this._PseudoColumns = value;
        SetValue("Pseudo Columns", value);
      }
    }

    /// <summary>
    /// The duration in seconds is held as text, so "30" is stored and not parsed. It defaults to
    /// empty.
    /// </summary>
    [System.ComponentModel.DisplayName("Query Cache")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Category("Caching")]
    [System.ComponentModel.Description("The time duration, in seconds, for which the in-memory cached data is reused.")]
    [System.ComponentModel.DefaultValue("")]
    public string QueryCache {
      get {
        string value = this._QueryCache;
        return value;
      }
      set {
        this._QueryCache = value;
        SetValue("Query Cache", value);
      }
    }

    /// <summary>
    /// A bool setting that defaults to false, stored in base as "True" or "False" under "Readonly".
    /// </summary>
    [System.ComponentModel.DisplayName("Readonly")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Description("You can use this property to enforce read-only access to Facebook from the provider.")]
    [System.ComponentModel.DefaultValue(false)]
    [System.ComponentModel.Category("")]
    public bool Readonly {
      get {
        bool value = this._Readonly;
        return value;
      }
      set {
        this._Readonly = value;
        SetValue("Readonly", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty. Its key is "RTK" both in base and, after matching,
    /// in TrySetValue.
    /// </summary>
    [System.ComponentModel.Category("")]
    [System.ComponentModel.DisplayName("RTK")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Description("The runtime key used for licensing.")]
    public string RTK {
      get {
        string value = this._RTK;
        return value;
      }
      set {
        this._RTK = value;
        SetValue("RTK", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Search Terms".
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Search Terms")]
    [System.ComponentModel.Description("Default SearchTerms if none are specified. Used for some tables, such as Users, where SearchTerms may be specified.")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Category("Misc")]
    public string SearchTerms {
      get {
        string value = this._SearchTerms;
        return value;
      }
      set {
        this._SearchTerms = value;
        SetValue("Search Terms", value);
      }
    }

    /// <summary>
    /// Uses a multiline string editor in the property grid. The value is stored unchanged under
    /// "SSL Server Cert".
    /// </summary>
    [System.ComponentModel.DisplayName("SSL Server Cert")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
    [System.ComponentModel.Category("")]
    [System.ComponentModel.Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(UITypeEditor))]
    public string SSLServerCert {
      get {
        string value = this._SSLServerCert;
        return value;
      }
      set {
        this._SSLServerCert = value;
        SetValue("SSL Server Cert", value);
      }
    }

    /// <summary>
    /// A comma-separated list kept as one string. It is not split here.
    /// </summary>
    [System.ComponentModel.Category("Schema")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Description("Comma-separated list of tables to be listed. For example: Tables=TableA,TableB,TableC.")]
    [System.ComponentModel.DisplayName("Tables")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    public string Tables {
      get {
        string value = this._Tables;
        return value;
      }
      set {
        this._Tables = value;
        SetValue("Tables", value);
      }
    }

    /// <summary>
    /// A string setting that defaults to empty, mirrored under "Target".
    /// </summary>
    [System.ComponentModel.Category("Misc")]
    [System.ComponentModel.Description("A default target if none is specified. Used for some tables, such as Comments, where a target may be specified.")]
    [System.ComponentModel.DisplayName("Target")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    public string Target {
      get {
        string value = this._Target;
        return value;
      }
      set {
        this._Target = value;
        SetValue("Target", value);
      }
    }

    /// <summary>
    /// Seconds kept as text, with default "60" in the attribute, Clear and Remove. "timeout" also
    /// appears in the undocumented list, but the typed branch matches first.
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Timeout")]
    [System.ComponentModel.DefaultValue("60")]
    [System.ComponentModel.Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
    [System.ComponentModel.Category("")]
    public string Timeout {
      get {
        string value = this._Timeout;
        return value;
      }
      set {
        this._Timeout = value;
        SetValue("Timeout", value);
      }
    }

    /// <summary>
    /// Kept as text with default "1". The typed branch in TrySetValue catches it before the
    /// undocumented list is consulted.
    /// </summary>
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.DisplayName("Verbosity")]
    [System.ComponentModel.Category("Logging")]
    [System.ComponentModel.DefaultValue("1")]
    [System.ComponentModel.Description("The verbosity level that determines the amount of detail included in the log file.")]
    public string Verbosity {
      get {
        string value = this._Verbosity;
        return value;
      }
      set {
        this._Verbosity = value;
        SetValue("Verbosity", value);
      }
    }

    /// <summary>
    /// The class's DefaultProperty. It defaults to "2.6", and the attribute, Clear and Remove all
    /// carry that value.
    /// </summary>
    [System.ComponentModel.Category("Authentication")]
    [System.ComponentModel.DefaultValue("2.6")]
    [System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)]
    [System.ComponentModel.Description("The Facebook Graph API version to use.")]
    [System.ComponentModel.DisplayName("Version")]
    public string Version {
      get {
        string value = this._Version;
        return value;
      }
      set {
        this._Version = value;
        SetValue("Version", value);
      }
    }

    /// <summary>
    /// Routes every keyed read and write through TryGetValue and TrySetValue. The base
    /// ConnectionString setter also writes through this indexer.
    /// </summary>
    public override object this[string key] {
      get {
        object value = null;
        // Only the 41 typed keys are found here. A key held only in UndocumentedProperties is not
        // looked up, so reading it falls through to the exception.
        if(TryGetValue(key, out value)) {
          return value;
        }
        else {
          // Throws the ArgumentException built by InvalidKeyword, which names the rejected key.
          throw InvalidKeyword(key);
        }
      }
      set {
        // A false result means the key matched no property, was not in the undocumented list, and
        // validation is on.
        if(!TrySetValue(key, value)) {
          throw InvalidKeyword(key);
        }
      }
    }

    /// <summary>
    /// Empties the base dictionary and resets every typed field to its default. The base
    /// ConnectionString setter calls this before applying new pairs.
    /// </summary>
    public override void Clear() {
      // Clears the base store first, so afterwards the fields hold defaults but no key is listed
      // in the rendered string.
      base.Clear();
      this._AggregateFormat = "JSON";
      this._AuthenticateAsPage = "";
      this._AutoCache = false;
      this._CacheConnection = "";
      this._CacheLocation = "";
      this._CacheMetadata = false;
      this._CacheProvider = "";
      this._CallbackURL = "";
      this._FirewallPassword = "";
      this._FirewallPort = "";
      this._FirewallServer = "";
      this._FirewallType = "NONE";
      this._FirewallUser = "";
      this._InitiateOAuth = "OFF";
      this._Location = "";
      this._Logfile = "";
      this._MaxLogFileSize = "";
      this._OAuthAccessToken = "";
      this._OAuthClientId = "";
      this._OAuthClientSecret = "";
      this._OAuthSettingsLocation = "%APPDATA%\\CData\\Facebook Data Provider\\OAuthSettings.txt";
      this._Offline = false;
      this._Other = "";
      this._ProxyAuthScheme = "";
      this._ProxyAutoDetect = true;
      this._ProxyPassword = "";
      this._ProxyPort = "";
      this._ProxyServer = "";
      this._ProxySSLType = "";
      this._ProxyUser = "";
      this._PseudoColumns = "";
      this._QueryCache = "";
      this._Readonly = false;
      this._RTK = "";
      this._SearchTerms = "";
      this._SSLServerCert = "";
      this._Tables = "";
      this._Target = "";
      this._Timeout = "60";
      this._Verbosity = "1";
      this._Version = "2.6";
      // Dropping the dictionary discards all accepted unknown keys. The next access through
      // UndocumentedProperties creates a new, empty one.
      this._undocumentedProperties = null;
    }

    /// <summary>
    /// Returns the 41 spaced display names, in the same order as the fields. The same read-only
    /// collection is returned on every call.
    /// </summary>
    public override ICollection Keys {
      get {
        //enumerates known keywords but not undocumented properties
        if (this._validKeyWords == null) {
			
		  // These names must match the keys that SetValue writes into base, one entry per typed
		  // property.
		  List<string> list = new List<string>();
          list.Add("Aggregate Format");
          list.Add("Authenticate As Page");
          list.Add("Auto Cache");
          list.Add("Cache Connection");
          list.Add("Cache Location");
          list.Add("Cache Metadata");
          list.Add("Cache Provider");
          list.Add("Callback URL");
          list.Add("Firewall Password");
          list.Add("Firewall Port");
          list.Add("Firewall Server");
          list.Add("Firewall Type");
          list.Add("Firewall User");
          list.Add("Initiate OAuth");
          list.Add("Location");
          list.Add("Logfile");
          list.Add("Max Log File Size");
          list.Add("OAuth Access Token");
          list.Add("OAuth Client Id");
          list.Add("OAuth Client Secret");
          list.Add("OAuth Settings Location");
          list.Add("Offline");
          list.Add("Other");
          list.Add("Proxy Auth Scheme");
          list.Add("Proxy Auto Detect");
          list.Add("Proxy Password");
          list.Add("Proxy Port");
          list.Add("Proxy Server");
          list.Add("Proxy SSL Type");
          list.Add("Proxy User");
          list.Add("Pseudo Columns");
          list.Add("Query Cache");
          list.Add("Readonly");
          list.Add("RTK");
          list.Add("Search Terms");
          list.Add("SSL Server Cert");
          list.Add("Tables");
          list.Add("Target");
          list.Add("Timeout");
          list.Add("Verbosity");
          list.Add("Version");
          // Wrapping the list in a ReadOnlyCollection keeps callers from adding or removing
          // keywords from the cached set.
          this._validKeyWords = new ReadOnlyCollection<string>(list.ToArray());
        }
        return this._validKeyWords;
      }
    }

    /// <summary>
    /// Removes a typed setting from base and resets its field to the default. Matching is
    /// case-insensitive against the spaced display names, so "firewall port" matches "Firewall
    /// Port".
    /// </summary>
    public override bool Remove(string key) {
      // The && short-circuits. When the name matches but base holds no such key, base.Remove
      // returns false and the field is left alone, and later checks run.
      if ((this._comparer.Compare(key, "Aggregate Format") == 0) && base.Remove(key)) {
        this._AggregateFormat = "JSON";
        return true;
      }
      if ((this._comparer.Compare(key, "Authenticate As Page") == 0) && base.Remove(key)) {
        this._AuthenticateAsPage = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Auto Cache") == 0) && base.Remove(key)) {
        this._AutoCache = false;
        return true;
      }
      if ((this._comparer.Compare(key, "Cache Connection") == 0) && base.Remove(key)) {
        this._CacheConnection = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Cache Location") == 0) && base.Remove(key)) {
        this._CacheLocation = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Cache Metadata") == 0) && base.Remove(key)) {
        this._CacheMetadata = false;
        return true;
      }
      if ((this._comparer.Compare(key, "Cache Provider") == 0) && base.Remove(key)) {
        this._CacheProvider = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Callback URL") == 0) && base.Remove(key)) {
        this._CallbackURL = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Firewall Password") == 0) && base.Remove(key)) {
        this._FirewallPassword = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Firewall Port") == 0) && base.Remove(key)) {
        this._FirewallPort = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Firewall Server") == 0) && base.Remove(key)) {
        this._FirewallServer = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Firewall Type") == 0) && base.Remove(key)) {
        this._FirewallType = "NONE";
        return true;
      }
      if ((this._comparer.Compare(key, "Firewall User") == 0) && base.Remove(key)) {
        this._FirewallUser = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Initiate OAuth") == 0) && base.Remove(key)) {
        this._InitiateOAuth = "OFF";
        return true;
      }
      if ((this._comparer.Compare(key, "Location") == 0) && base.Remove(key)) {
        this._Location = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Logfile") == 0) && base.Remove(key)) {
        this._Logfile = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Max Log File Size") == 0) && base.Remove(key)) {
        this._MaxLogFileSize = "";
        return true;
      }
      if ((this._comparer.Compare(key, "OAuth Access Token") == 0) && base.Remove(key)) {
        this._OAuthAccessToken = "";
        return true;
      }
      if ((this._comparer.Compare(key, "OAuth Client Id") == 0) && base.Remove(key)) {
        this._OAuthClientId = "";
        return true;
      }
      if ((this._comparer.Compare(key, "OAuth Client Secret") == 0) && base.Remove(key)) {
        this._OAuthClientSecret = "";
        return true;
      }
      if ((this._comparer.Compare(key, "OAuth Settings Location") == 0) && base.Remove(key)) {
        this._OAuthSettingsLocation = "%APPDATA%\\CData\\Facebook Data Provider\\OAuthSettings.txt";
        return true;
      }
      if ((this._comparer.Compare(key, "Offline") == 0) && base.Remove(key)) {
        this._Offline = false;
        return true;
      }
      if ((this._comparer.Compare(key, "Other") == 0) && base.Remove(key)) {
        this._Other = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Proxy Auth Scheme") == 0) && base.Remove(key)) {
        this._ProxyAuthScheme = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Proxy Auto Detect") == 0) && base.Remove(key)) {
        this._ProxyAutoDetect = true;
        return true;
      }
      if ((this._comparer.Compare(key, "Proxy Password") == 0) && base.Remove(key)) {
        this._ProxyPassword = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Proxy Port") == 0) && base.Remove(key)) {
        this._ProxyPort = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Proxy Server") == 0) && base.Remove(key)) {
        this._ProxyServer = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Proxy SSL Type") == 0) && base.Remove(key)) {
        this._ProxySSLType = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Proxy User") == 0) && base.Remove(key)) {
        this._ProxyUser = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Pseudo Columns") == 0) && base.Remove(key)) {
        this._PseudoColumns = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Query Cache") == 0) && base.Remove(key)) {
        this._QueryCache = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Readonly") == 0) && base.Remove(key)) {
        this._Readonly = false;
        return true;
      }
      if ((this._comparer.Compare(key, "RTK") == 0) && base.Remove(key)) {
        this._RTK = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Search Terms") == 0) && base.Remove(key)) {
        this._SearchTerms = "";
        return true;
      }
      if ((this._comparer.Compare(key, "SSL Server Cert") == 0) && base.Remove(key)) {
        this._SSLServerCert = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Tables") == 0) && base.Remove(key)) {
        this._Tables = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Target") == 0) && base.Remove(key)) {
        this._Target = "";
        return true;
      }
      if ((this._comparer.Compare(key, "Timeout") == 0) && base.Remove(key)) {
        this._Timeout = "60";
        return true;
      }
      if ((this._comparer.Compare(key, "Verbosity") == 0) && base.Remove(key)) {
        this._Verbosity = "1";
        return true;
      }
      if ((this._comparer.Compare(key, "Version") == 0) && base.Remove(key)) {
        this._Version = "2.6";
        return true;
      }
      // Reached when no display name matched or nothing was stored under the matched key. Fields
      // and UndocumentedProperties are unchanged.
      return false;
    }

    /// <summary>
    /// Returns the exception rather than throwing it, so callers write "throw InvalidKeyword(key)".
    /// </summary>
    private Exception InvalidKeyword(string keyword) {
      return new ArgumentException(ErrorFactory.Format(@"Keyword not supported: '{0}'", new object[] { keyword }));
    }

    /// <summary>
    /// Every value is stored in base as a string, so a bool becomes "True" or "False" and a null
    /// becomes the empty string.
    /// </summary>
    private void SetValue(string key, object value) {
      base[key] = Convert.ToString(value);
    }

    /// <summary>
    /// Maps a key to its typed field value. It returns true with the value for the 41 known
    /// settings and false with null otherwise.
    /// </summary>
    public override bool TryGetValue(string key, out object value) {
      // Removing all whitespace lets "Cache Metadata", "CacheMetadata" and "cache metadata" all
      // match "cachemetadata".
      key = Regex.Replace(key, @"\s+", string.Empty);
      value = null;
      if (this._comparer.Compare(key, "aggregateformat") == 0) {
        value = AggregateFormat;
        return true;
      }
      if (this._comparer.Compare(key, "authenticateaspage") == 0) {
        value = AuthenticateAsPage;
        return true;
      }
      if (this._comparer.Compare(key, "autocache") == 0) {
        // Bool settings come back boxed as bool, not as the "True" or "False" text stored in base.
        value = AutoCache;
        return true;
      }
      if (this._comparer.Compare(key, "cacheconnection") == 0) {
        value = CacheConnection;
        return true;
      }
      if (this._comparer.Compare(key, "cachelocation") == 0) {
        value = CacheLocation;
        return true;
      }
      if (this._comparer.Compare(key, "cachemetadata") == 0) {
        value = CacheMetadata;
        return true;
      }
      if (this._comparer.Compare(key, "cacheprovider") == 0) {
        value = CacheProvider;
        return true;
      }
      if (this._comparer.Compare(key, "callbackurl") == 0) {
        value = CallbackURL;
        return true;
      }
      if (this._comparer.Compare(key, "firewallpassword") == 0) {
        value = FirewallPassword;
        return true;
      }
      if (this._comparer.Compare(key, "firewallport") == 0) {
        value = FirewallPort;
        return true;
      }
      if (this._comparer.Compare(key, "firewallserver") == 0) {
        value = FirewallServer;
        return true;
      }
      if (this._comparer.Compare(key, "firewalltype") == 0) {
        value = FirewallType;
        return true;
      }
      if (this._comparer.Compare(key, "firewalluser") == 0) {
        value = FirewallUser;
        return true;
      }
      if (this._comparer.Compare(key, "initiateoauth") == 0) {
        value = InitiateOAuth;
        return true;
      }
      if (this._comparer.Compare(key, "location") == 0) {
        value = Location;
        return true;
      }
      if (this._comparer.Compare(key, "logfile") == 0) {
        value = Logfile;
        return true;
      }
      if (this._comparer.Compare(key, "maxlogfilesize") == 0) {
        value = MaxLogFileSize;
        return true;
      }
      if (this._comparer.Compare(key, "oauthaccesstoken") == 0) {
        value = OAuthAccessToken;
        return true;
      }
      if (this._comparer.Compare(key, "oauthclientid") == 0) {
        value = OAuthClientId;
        return true;
      }
      if (this._comparer.Compare(key, "oauthclientsecret") == 0) {
        value = OAuthClientSecret;
        return true;
      }
      if (this._comparer.Compare(key, "oauthsettingslocation") == 0) {
        value = OAuthSettingsLocation;
        return true;
      }
      if (this._comparer.Compare(key, "offline") == 0) {
        value = Offline;
        return true;
      }
      if (this._comparer.Compare(key, "other") == 0) {
        value = Other;
        return true;
      }
      if (this._comparer.Compare(key, "proxyauthscheme") == 0) {
        value = ProxyAuthScheme;
        return true;
      }
      if (this._comparer.Compare(key, "proxyautodetect") == 0) {
        value = ProxyAutoDetect;
        return true;
      }
      if (this._comparer.Compare(key, "proxypassword") == 0) {
        value = ProxyPassword;
        return true;
      }
      if (this._comparer.Compare(key, "proxyport") == 0) {
        value = ProxyPort;
        return true;
      }
      if (this._comparer.Compare(key, "proxyserver") == 0) {
        value = ProxyServer;
        return true;
      }
      if (this._comparer.Compare(key, "proxyssltype") == 0) {
        value = ProxySSLType;
        return true;
      }
      if (this._comparer.Compare(key, "proxyuser") == 0) {
        value = ProxyUser;
        return true;
      }
      if (this._comparer.Compare(key, "pseudocolumns") == 0) {
        value = PseudoColumns;
        return true;
      }
      if (this._comparer.Compare(key, "querycache") == 0) {
        value = QueryCache;
        return true;
      }
      if (this._comparer.Compare(key, "readonly") == 0) {
        value = Readonly;
        return true;
      }
      if (this._comparer.Compare(key, "rtk") == 0) {
        value = RTK;
        return true;
      }
      if (this._comparer.Compare(key, "searchterms") == 0) {
        value = SearchTerms;
        return true;
      }
      if (this._comparer.Compare(key, "sslservercert") == 0) {
        value = SSLServerCert;
        return true;
      }
      if (this._comparer.Compare(key, "tables") == 0) {
        value = Tables;
        return true;
      }
      if (this._comparer.Compare(key, "target") == 0) {
        value = Target;
        return true;
      }
      if (this._comparer.Compare(key, "timeout") == 0) {
        value = Timeout;
        return true;
      }
      if (this._comparer.Compare(key, "verbosity") == 0) {
        value = Verbosity;
        return true;
      }
      if (this._comparer.Compare(key, "version") == 0) {
        value = this.Version;
        return true;
      }
      // The value stays null here. The indexer getter turns this result into an exception.
      return false;
    }

    /// <summary>
    /// Lazily creates the map of accepted unknown keys. Keys are stored after whitespace stripping
    /// but with their original case.
    /// </summary>
    internal Dictionary<string, string> UndocumentedProperties {
      get {
        // The map is null after Clear, so this check is what makes the property usable again after
        // a reset.
        if (this._undocumentedProperties == null) {
          this._undocumentedProperties = new Dictionary<string, string>();
        }
        return this._undocumentedProperties;
      }
    }
    
    /// <summary>
    /// Builds the accepted-unknown-key list on first use. It starts from the built-in defaults and
    /// appends names from the provider setting "UndocumentedProperties".
    /// </summary>
    private List<string> ProviderUndocumentedPropertyList {
      get {
        if (this._providerUndocumentedPropertyList == null) {
          // Takes a fresh copy of the defaults, so appending provider names does not affect other
          // instances.
          this._providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
          // If the setting is null or empty, the list keeps only the defaults.
          string value = OperationRegistry.ProviderSettings.Get("UndocumentedProperties");
          if(!string.IsNullOrEmpty(value)) {
            string[] properties = StringHelper.Split(value, true, ",");
            for (int i = 0; i < properties.Length; i++) {
              string property = properties[i];

              // Each name is lowercased and stripped of whitespace to match how TrySetValue
              // normalizes keys. For example, "Max Rows" becomes "maxrows". Duplicates are
              // appended as they come.
              string propertyKey = Regex.Replace(property.ToLower(), @"\s+", string.Empty);
              this._providerUndocumentedPropertyList.Add(propertyKey);
            }
          }
        }
        return this._providerUndocumentedPropertyList;
      }
    }

    /// <summary>
    /// Builds a new list of 25 names, all lowercase with no spaces, in the same form the lookup in
    /// TrySetValue uses. A few of them, such as "timeout", also have typed properties, which
    /// TrySetValue matches before it reaches this list.
    /// </summary>
    private static List<string> GetDefaultUndocumentedPropertyList() {
      return new List<string>(new[] {
        "allowreadonlycolumnsinupdate",
        "cachecommandtimeout",
        "cachetransactionsize",
        "clientculture",
        "culture",
        "defaultcolumnsize",
        "enablemultiplesyncs",
        "executestoredprocforschema",
        "ignoretypes",
        "initiateoauth",
        "logfile",
        "maxlogsize",
        "maxprecision",
        "oauthrefreshtoken",
        "oauthsettingslocation",
        "preloaddatalocation",
        "replaceinvaliddateswithnull",
        "replicateignoredeletederrors",
        "replicateinterval",
        "replicatestartdate",
        "schemacacheduration",
        "sslcert",
        "supportaccesslinkedmode",
        "timeout",
        "verbosity",
      });
    }

    /// <summary>
    /// Assigns a value to the property that matches the normalized key. If no property matches, it
    /// stores the value as an undocumented property when the key is allowed. Each typed branch goes
    /// through the property setter, so both the field and the base string copy are updated.
    /// </summary>
    private bool TrySetValue(string key, object value) {
      // Strips all whitespace from the key. "Proxy Auth Scheme" and "ProxyAuthScheme" therefore
      // reach the same branch, and the stripped form is also what gets stored in
      // UndocumentedProperties.
      key = Regex.Replace(key, @"\s+", string.Empty);
      if (this._comparer.Compare(key, "aggregateformat") == 0) {
        // Convert.ToString turns a null object into the empty string, so assigning null leaves the
        // setting empty rather than null.
        this.AggregateFormat = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "authenticateaspage") == 0) {
        this.AuthenticateAsPage = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "autocache") == 0) {
        // Convert.ToBoolean parses strings such as "true" or "False" regardless of case and maps
        // null to false. Text like "yes" or "1" throws FormatException.
        this.AutoCache = Convert.ToBoolean(value);
        return true;
      }
      if (this._comparer.Compare(key, "cacheconnection") == 0) {
        this.CacheConnection = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "cachelocation") == 0) {
        this.CacheLocation = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "cachemetadata") == 0) {
        this.CacheMetadata = Convert.ToBoolean(value);
        return true;
      }
      if (this._comparer.Compare(key, "cacheprovider") == 0) {
        this.CacheProvider = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "callbackurl") == 0) {
        this.CallbackURL = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "firewallpassword") == 0) {
        this.FirewallPassword = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "firewallport") == 0) {
        this.FirewallPort = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "firewallserver") == 0) {
        this.FirewallServer = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "firewalltype") == 0) {
        this.FirewallType = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "firewalluser") == 0) {
        this.FirewallUser = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "initiateoauth") == 0) {
        this.InitiateOAuth = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "location") == 0) {
        this.Location = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "logfile") == 0) {
        this.Logfile = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "maxlogfilesize") == 0) {
        this.MaxLogFileSize = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "oauthaccesstoken") == 0) {
        this.OAuthAccessToken = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "oauthclientid") == 0) {
        this.OAuthClientId = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "oauthclientsecret") == 0) {
        this.OAuthClientSecret = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "oauthsettingslocation") == 0) {
        this.OAuthSettingsLocation = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "offline") == 0) {
        this.Offline = Convert.ToBoolean(value);
        return true;
      }
      if (this._comparer.Compare(key, "other") == 0) {
        this.Other = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "proxyauthscheme") == 0) {
        this.ProxyAuthScheme = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "proxyautodetect") == 0) {
        this.ProxyAutoDetect = Convert.ToBoolean(value);
        return true;
      }
      if (this._comparer.Compare(key, "proxypassword") == 0) {
        this.ProxyPassword = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "proxyport") == 0) {
        this.ProxyPort = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "proxyserver") == 0) {
        this.ProxyServer = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "proxyssltype") == 0) {
        this.ProxySSLType = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "proxyuser") == 0) {
        this.ProxyUser = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "pseudocolumns") == 0) {
        this.PseudoColumns = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "querycache") == 0) {
        this.QueryCache = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "readonly") == 0) {
        this.Readonly = Convert.ToBoolean(value);
        return true;
      }
      if (this._comparer.Compare(key, "rtk") == 0) {
        this.RTK = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "searchterms") == 0) {
        this.SearchTerms = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "sslservercert") == 0) {
        this.SSLServerCert = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "tables") == 0) {
        this.Tables = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "target") == 0) {
        this.Target = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "timeout") == 0) {
        this.Timeout = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "verbosity") == 0) {
        this.Verbosity = Convert.ToString(value);
        return true;
      }
      if (this._comparer.Compare(key, "version") == 0) {
        this.Version = Convert.ToString(value);
        return true;
      }
    
      // List.Contains compares case-sensitively, and the list holds lowercase names, so the key
      // is lowercased before the check. When validation is off,
      // any remaining key is accepted.
      if (this.ProviderUndocumentedPropertyList.Contains(key.ToLower()) || !this.validateConnectionProperties) {
        // The key is stored in its stripped but not lowercased form. With the default comparer,
        // "MaxRows" and "maxrows" become separate entries.
        this.UndocumentedProperties[key] = Convert.ToString(value);
        return true;
      }
      
      // Rejected. The indexer turns this into the ArgumentException from InvalidKeyword.
      return false;
    }
  }
}
