/*
 * Keeps SharePoint connection settings as typed backing fields and mirrors each one, as text, into
 * the DbConnectionStringBuilder key store. Each property setter writes its field and then calls
 * SetValue with a spaced display key such as "Auth Scheme". The indexer, TryGetValue and
 * TrySetValue strip whitespace from a key and compare it without case, so "Auth Scheme",
 * "authscheme" and "AUTH SCHEME" reach the same property, while Remove expects the spaced display
 * name. Clear restores the attribute defaults, and the constructor runs it before parsing, so
 * fields hold defaults even for keys the store lacks. The ConnectionString getter emits only
 * stored keys, in Keys order.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Collections.ObjectModel;
using System.Data.Common;
using System.ComponentModel;
using System.Drawing.Design;
using System.ComponentModel.Design;
using CData.SharePoint;
using System.Linq;
using System.Text.RegularExpressions;
using CData;
using EvdeFen.Sql;
using SharePointProvider;
namespace System.Data.CData.SharePoint {
  /// <summary>
  /// The property grid asks SharePointConnectionStringBuilderPropertySorter for this type's
  /// property list, so the order shown there comes from that converter and not from declaration
  /// order. DefaultProperty makes URL the property selected first when the grid opens.
  /// </summary>
  [TypeConverter(typeof(SharePointConnectionStringBuilderPropertySorter))]
  [DefaultProperty("URL")]
  public class SharePointConnectionStringBuilder : DbConnectionStringBuilder {
    #region Properties
    #region AuthCookie
    /// <summary>
    /// Backing field read by the AuthCookie getter and by TryGetValue. The base store holds only a
    /// string copy of it, written under "Auth Cookie" each time the setter runs.
    /// </summary>
    string _AuthCookie;
    /// <summary>
    /// RefreshProperties.All appears on every property in this class. It makes the property grid
    /// re-read all values after any one of them is edited, so dependent rows update together.
    /// </summary>
    [DefaultValue("")]
    [Category("Authentication")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("The cookie to use for authenticating to the online SharePoint server.")]
    [DisplayName("Auth Cookie")]
    public string AuthCookie {
      get { return _AuthCookie; }
      set {
        // A null assignment is kept as null in the field. SetValue then passes null to the base
        // indexer rather than converting it to text.
        _AuthCookie = value;
        // This key string must be spelled as in Keys and Remove. If only this copy changed, Remove
        // would no longer find the stored entry, and the ConnectionString getter, which checks
        // Keys entries against the store, would skip it.
        SetValue("Auth Cookie", value);
      }
    }
    #endregion

    #region AuthScheme
    /// <summary>
    /// Holds whatever text is assigned. Nothing in this class checks it against the CandidateValue
    /// list, so an unlisted scheme is stored as given. Clear and Remove both restore "NTLM".
    /// </summary>
    string _AuthScheme;
    /// <summary>
    /// CandidateValue and the SharePointConnectionStringBuilderConverter TypeConverter appear
    /// together on each property here that carries a candidate list. The list is one
    /// comma-separated string.
    /// </summary>
    [Category("Authentication")]
    [DisplayName("Auth Scheme")]
    [CandidateValue("NTLM,BASIC,DIGEST,FORMS,NONE,NEGOTIATE,KERBEROSDELEGATION")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [Description("The scheme used for authentication. Accepted entries are NTLM, BASIC, DIGEST, FORMS, NONE, NEGOTIATE, and KERBEROSDELEGATION. NTLM is the default.")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("NTLM")]
    public string AuthScheme {
      get { return _AuthScheme; }
      set {
        // The field is assigned before SetValue. The typed value therefore lives in the field, and
        // the store only ever sees its text form.
        _AuthScheme = value;
        SetValue("Auth Scheme", value);
      }
    }
    #endregion

    #region AutoCache
    /// <summary>
    /// Bool backing field, false after Clear or Remove. Through the indexer it accepts what
    /// Convert.ToBoolean accepts: a bool, or "true" and "false" in any case.
    /// </summary>
    bool _AutoCache;
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("The AutoCache property controls the automatic caching of data.")]
    [DisplayName("Auto Cache")]
    public bool AutoCache {
      get { return _AutoCache; }
      set {
        _AutoCache = value;
        // SetValue stores the bool as "True" or "False" via Convert.ToString. So the base store
        // holds text while TryGetValue returns the boxed bool.
        SetValue("Auto Cache", value);
      }
    }
    #endregion

    #region CacheConnection
    /// <summary>
    /// May itself be a full connection string. The ConnectionString getter passes this text
    /// unchanged to ConnectionStringWriter.AppendKeyValuePair, so it reaches that writer as one
    /// value.
    /// </summary>
    string _CacheConnection;
    [Description("The connection string for the cache database.")]
    [DefaultValue("")]
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Cache Connection")]
    public string CacheConnection {
      get { return _CacheConnection; }
      set {
        _CacheConnection = value;
        SetValue("Cache Connection", value);
      }
    }
    #endregion

    #region CacheLocation
    /// <summary>
    /// Plain path text. Nothing here checks that the path exists or is well formed, and Clear and
    /// Remove reset it to the empty string.
    /// </summary>
    string _CacheLocation;
    [DisplayName("Cache Location")]
    [Category("Caching")]
    [DefaultValue("")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("Specifies the path to the cache when caching to a file.")]
    public string CacheLocation {
      get { return _CacheLocation; }
      set {
        _CacheLocation = value;
        SetValue("Cache Location", value);
      }
    }
    #endregion

    #region CacheMetadata
    /// <summary>
    /// False by default in the attribute, Clear and Remove. A fresh builder reports false through
    /// TryGetValue even though no "Cache Metadata" entry is in the base store yet.
    /// </summary>
    bool _CacheMetadata;
    [Category("Caching")]
    [DisplayName("Cache Metadata")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("Whether or not to cache the table metadata. The cache will be stored in memory unless CacheConnection or CacheLocation are set.")]
    public bool CacheMetadata {
      get { return _CacheMetadata; }
      set {
        _CacheMetadata = value;
        SetValue("Cache Metadata", value);
      }
    }
    #endregion

    #region CacheProvider
    /// <summary>
    /// Provider name kept as text. The indexer reaches it as "cacheprovider" after whitespace is
    /// removed, so "Cache Provider" and "CacheProvider" are equivalent there.
    /// </summary>
    string _CacheProvider;
    [RefreshProperties(RefreshProperties.All)]
    [Category("Caching")]
    [DisplayName("Cache Provider")]
    [DefaultValue("")]
    [Description("The name of the provider to be used to cache data.")]
    public string CacheProvider {
      get { return _CacheProvider; }
      set {
        _CacheProvider = value;
        SetValue("Cache Provider", value);
      }
    }
    #endregion

    #region CalculatedDataType
    /// <summary>
    /// Defaults to "", which the candidate list of six type names does not include, so an unset
    /// builder carries no type choice. Clear and Remove restore that empty string.
    /// </summary>
    string _CalculatedDataType;
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [Description("The data type to be used for calculated fields.")]
    [DisplayName("Calculated Data Type")]
    [DefaultValue("")]
    [Category("")]
    [CandidateValue("Boolean,Date,DateTime,Double,Integer,String")]
    [RefreshProperties(RefreshProperties.All)]
    public string CalculatedDataType {
      get { return _CalculatedDataType; }
      set {
        _CalculatedDataType = value;
        SetValue("Calculated Data Type", value);
      }
    }
    #endregion

    #region ContinueOnError
    /// <summary>
    /// Defaults to true, so Clear and Remove write true rather than the bool default of false. On a
    /// fresh instance this reads true through TryGetValue, while the base store still has no
    /// "Continue On Error" entry.
    /// </summary>
    bool _ContinueOnError;
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Continue On Error")]
    [Description("Indicates whether or not to continue updating items in a batch after an error.")]
    [Category("")]
    [DefaultValue(true)]
    public bool ContinueOnError {
      get { return _ContinueOnError; }
      set {
        _ContinueOnError = value;
        SetValue("Continue On Error", value);
      }
    }
    #endregion

    #region CreateIDColumns
    /// <summary>
    /// Also defaults to true. Reading "createidcolumns" on a fresh builder yields true from this
    /// field, but the ConnectionString getter omits the key until the property is assigned.
    /// </summary>
    bool _CreateIDColumns;
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Create ID Columns")]
    [Description("Indicates whether or not to create supplemental ID columns for SharePoint columns that use values from information stored in other Lists.")]
    [DefaultValue(true)]
    [Category("")]
    public bool CreateIDColumns {
      get { return _CreateIDColumns; }
      set {
        _CreateIDColumns = value;
        SetValue("Create ID Columns", value);
      }
    }
    #endregion

    #region FirewallPassword
    /// <summary>
    /// PasswordPropertyText masks the value only in the property grid. The field and the base store
    /// keep plain text, and the ConnectionString getter writes it out once it has been assigned.
    /// </summary>
    string _FirewallPassword;
    [DefaultValue("")]
    [Description("A password, if authentication is required to connect through a firewall.")]
    [PasswordPropertyText(true)]
    [DisplayName("Firewall Password")]
    [Category("Firewall")]
    [RefreshProperties(RefreshProperties.All)]
    public string FirewallPassword {
      get { return _FirewallPassword; }
      set {
        _FirewallPassword = value;
        SetValue("Firewall Password", value);
      }
    }
    #endregion

    #region FirewallPort
    /// <summary>
    /// Kept as a string, so non-numeric text such as "abc" is accepted without a check. The default
    /// is "".
    /// </summary>
    string _FirewallPort;
    [Category("Firewall")]
    [DisplayName("Firewall Port")]
    [Description("The TCP port for the firewall FirewallServer -- see the description of the FirewallServer option for details.")]
    [DefaultValue("")]
    [RefreshProperties(RefreshProperties.All)]
    public string FirewallPort {
      get { return _FirewallPort; }
      set {
        _FirewallPort = value;
        SetValue("Firewall Port", value);
      }
    }
    #endregion

    #region FirewallServer
    /// <summary>
    /// Host name or address text, empty by default. It is stored without any parsing.
    /// </summary>
    string _FirewallServer;
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("Specify a firewall name or IP address to authenticate requested connections, if necessary.")]
    [Category("Firewall")]
    [DisplayName("Firewall Server")]
    public string FirewallServer {
      get { return _FirewallServer; }
      set {
        _FirewallServer = value;
        SetValue("Firewall Server", value);
      }
    }
    #endregion

    #region FirewallType
    /// <summary>
    /// Defaults to "NONE" in the attribute, Clear and Remove. This is the first of the four
    /// candidate values.
    /// </summary>
    string _FirewallType;
    [RefreshProperties(RefreshProperties.All)]
    [CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
    [DefaultValue("NONE")]
    [Category("Firewall")]
    [DisplayName("Firewall Type")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [Description("The type of firewall to connect through.")]
    public string FirewallType {
      get { return _FirewallType; }
      set {
        _FirewallType = value;
        SetValue("Firewall Type", value);
      }
    }
    #endregion

    #region FirewallUser
    /// <summary>
    /// User name text for the firewall. Clear and Remove reset it to "".
    /// </summary>
    string _FirewallUser;
    [Category("Firewall")]
    [DisplayName("Firewall User")]
    [DefaultValue("")]
    [Description("The user name to authenticate with the firewall.")]
    [RefreshProperties(RefreshProperties.All)]
    public string FirewallUser {
      get { return _FirewallUser; }
      set {
        _FirewallUser = value;
        SetValue("Firewall User", value);
      }
    }
    #endregion

    #region FolderOption
    /// <summary>
    /// Defaults to "RecursiveAll" in all three places. TrySetValue stores any text without checking
    /// it against the three candidate values.
    /// </summary>
    string _FolderOption;
    [DisplayName("Folder Option")]
    [RefreshProperties(RefreshProperties.All)]
    [CandidateValue("FilesOnly,FilesAndFolders,RecursiveAll")]
    [Category("")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [DefaultValue("RecursiveAll")]
    [Description("An option to determine how to display folders in results. Enter either FilesOnly, FilesAndFolders, Recursive, or RecursiveAll.")]
    public string FolderOption {
      get { return _FolderOption; }
      set {
        _FolderOption = value;
        SetValue("Folder Option", value);
      }
    }
    #endregion

    #region KerberosSPN
    /// <summary>
    /// Reached by the lookup name "kerberosspn". Matching ignores case, so "Kerberos SPN",
    /// "KerberosSpn" and "kerberos spn" all set this field through the indexer.
    /// </summary>
    string _KerberosSPN;
    [DisplayName("Kerberos SPN")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("Kerberos")]
    [Description("The Service Principal Name for the Kerberos Domain Controller.")]
    [DefaultValue("")]
    public string KerberosSPN {
      get { return _KerberosSPN; }
      set {
        _KerberosSPN = value;
        SetValue("Kerberos SPN", value);
      }
    }
    #endregion

    #region Location
    /// <summary>
    /// Directory path. In the grid, FolderSelector is the editor for it, and nothing here checks
    /// that the folder exists.
    /// </summary>
    string _Location;
    [Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
    [Category("Schema")]
    [DisplayName("Location")]
    [Editor(typeof(FolderSelector), typeof(UITypeEditor))]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    public string Location {
      get { return _Location; }
      set {
        _Location = value;
        SetValue("Location", value);
      }
    }
    #endregion

    #region Logfile
    /// <summary>
    /// Log file path. FileSelector is its grid editor, and the text is stored even if no such file
    /// exists.
    /// </summary>
    string _Logfile;
    [DisplayName("Logfile")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("A path to the log file.")]
    [Editor(typeof(FileSelector), typeof(UITypeEditor))]
    [Category("Logging")]
    public string Logfile {
      get { return _Logfile; }
      set {
        _Logfile = value;
        SetValue("Logfile", value);
      }
    }
    #endregion

    #region MaxLogFileSize
    /// <summary>
    /// Size text such as "10MB", kept exactly as given. No unit parsing or range check happens in
    /// this class.
    /// </summary>
    string _MaxLogFileSize;
    [DisplayName("Max Log File Size")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("Logging")]
    [Description("A string specifying the maximum size in bytes for a log file (ex: 10MB).  When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
    [DefaultValue("")]
    public string MaxLogFileSize {
      get { return _MaxLogFileSize; }
      set {
        _MaxLogFileSize = value;
        SetValue("Max Log File Size", value);
      }
    }
    #endregion

    #region Offline
    /// <summary>
    /// False by default. Setting it through the indexer with a null value also gives false, because
    /// Convert.ToBoolean returns false for null.
    /// </summary>
    bool _Offline;
    [DefaultValue(false)]
    [Description("Use offline mode to get the data from the cache instead of the live source.")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("Caching")]
    [DisplayName("Offline")]
    public bool Offline {
      get { return _Offline; }
      set {
        _Offline = value;
        SetValue("Offline", value);
      }
    }
    #endregion

    #region Other
    /// <summary>
    /// Free-form text stored and returned as one string. This class does not split it into further
    /// keys.
    /// </summary>
    string _Other;
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [DisplayName("Other")]
    [Description("The other parameters necessary to connect to a data source, such as username and password, when applicable.")]
    [Category("")]
    public string Other {
      get { return _Other; }
      set {
        _Other = value;
        SetValue("Other", value);
      }
    }
    #endregion

    #region PageSize
    /// <summary>
    /// Numeric setting held as a string, default "1000" in the attribute, Clear and Remove.
    /// Assigning the int 500 through the indexer stores "500" via Convert.ToString.
    /// </summary>
    string _PageSize;
    [DefaultValue("1000")]
    [Category("")]
    [DisplayName("Page Size")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("The number of results to return per page of data retrieved from SharePoint.")]
    public string PageSize {
      get { return _PageSize; }
      set {
        _PageSize = value;
        SetValue("Page Size", value);
      }
    }
    #endregion

    #region Password
    /// <summary>
    /// Masked in the grid by PasswordPropertyText. Like every string here, it is kept as plain text
    /// in the field and in the base store.
    /// </summary>
    string _Password;
    [MyBrowsable]
    [PasswordPropertyText(true)]
    [DefaultValue("")]
    [Description("The password used to authenticate the user.")]
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Password")]
    [Category("Authentication")]
    public string Password {
      get { return _Password; }
      set {
        _Password = value;
        SetValue("Password", value);
      }
    }
    #endregion

    #region ProxyAuthScheme
    /// <summary>
    /// Defaults to "BASIC", one of six candidate values. Clear and Remove restore the same literal.
    /// </summary>
    string _ProxyAuthScheme;
    [Description("The proxy server authorization scheme (default: BASIC).")]
    [DefaultValue("BASIC")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [Category("Proxy")]
    [CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Proxy Auth Scheme")]
    public string ProxyAuthScheme {
      get { return _ProxyAuthScheme; }
      set {
        _ProxyAuthScheme = value;
        SetValue("Proxy Auth Scheme", value);
      }
    }
    #endregion

    #region ProxyAutoDetect
    /// <summary>
    /// True by default in the attribute, Clear and Remove. A fresh builder reports true through
    /// TryGetValue before any assignment.
    /// </summary>
    bool _ProxyAutoDetect;
    [DefaultValue(true)]
    [DisplayName("Proxy Auto Detect")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("This indicates whether to use the default system proxy settings or not. Set ProxyAutoDetect to FALSE to use custom proxy settings. This  takes precedence over other proxy settings.")]
    [Category("Proxy")]
    public bool ProxyAutoDetect {
      get { return _ProxyAutoDetect; }
      set {
        _ProxyAutoDetect = value;
        SetValue("Proxy Auto Detect", value);
      }
    }
    #endregion

    #region ProxyPassword
    /// <summary>
    /// Handled like Password: masking is a grid feature only, and the value itself is stored
    /// unchanged.
    /// </summary>
    string _ProxyPassword;
    [DefaultValue("")]
    [Category("Proxy")]
    [DisplayName("Proxy Password")]
    [Description("A password, if authenticating with a proxy server.")]
    [RefreshProperties(RefreshProperties.All)]
    [PasswordPropertyText(true)]
    public string ProxyPassword {
      get { return _ProxyPassword; }
      set {
        _ProxyPassword = value;
        SetValue("Proxy Password", value);
      }
    }
    #endregion

    #region ProxyPort
    /// <summary>
    /// String with default "80". Through the indexer a boxed int such as 8080 is stored as "8080".
    /// </summary>
    string _ProxyPort;
    [DisplayName("Proxy Port")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("80")]
    [Category("Proxy")]
    [Description("The TCP port for the proxy ProxyServer (default: 80).")]
    public string ProxyPort {
      get { return _ProxyPort; }
      set {
        _ProxyPort = value;
        SetValue("Proxy Port", value);
      }
    }
    #endregion

    #region ProxyServer
    /// <summary>
    /// Empty by default. The host text is stored without validation.
    /// </summary>
    string _ProxyServer;
    [Description("If a proxy server is given, then the HTTP request is sent to the proxy instead of the specified server.")]
    [DisplayName("Proxy Server")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Category("Proxy")]
    public string ProxyServer {
      get { return _ProxyServer; }
      set {
        _ProxyServer = value;
        SetValue("Proxy Server", value);
      }
    }
    #endregion

    #region ProxySSLType
    /// <summary>
    /// Defaults to "AUTO", the first of the four candidate values.
    /// </summary>
    string _ProxySSLType;
    [DisplayName("Proxy SSL Type")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("The SSL type to use when connecting to the proxy server (default: AUTO).")]
    [Category("Proxy")]
    [DefaultValue("AUTO")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
    public string ProxySSLType {
      get { return _ProxySSLType; }
      set {
        _ProxySSLType = value;
        SetValue("Proxy SSL Type", value);
      }
    }
    #endregion

    #region ProxyUser
    /// <summary>
    /// Reached by the lookup name "proxyuser" once whitespace is stripped from the key.
    /// </summary>
    string _ProxyUser;
    [DisplayName("Proxy User")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("Proxy")]
    [DefaultValue("")]
    [Description("A user name, if authentication is to be used for the proxy.")]
    public string ProxyUser {
      get { return _ProxyUser; }
      set {
        _ProxyUser = value;
        SetValue("Proxy User", value);
      }
    }
    #endregion

    #region PseudoColumns
    /// <summary>
    /// Typed as string, so TrySetValue uses Convert.ToString for it, and a bool true passed to the
    /// indexer is stored as "True".
    /// </summary>
    string _PseudoColumns;
    [DisplayName("Pseudo Columns")]
    [DefaultValue("")]
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("Indicates whether or not to include pseudo columns as columns to the table.")]
    public string PseudoColumns {
      get { return _PseudoColumns; }
      set {
        _PseudoColumns = value;
        SetValue("Pseudo Columns", value);
      }
    }
    #endregion

    #region QueryCache
    /// <summary>
    /// Duration text, empty by default. It is not converted to a number in this class.
    /// </summary>
    string _QueryCache;
    [DisplayName("Query Cache")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("Caching")]
    [DefaultValue("")]
    [Description("The time duration, in seconds, for which the in-memory cached data is reused.")]
    public string QueryCache {
      get { return _QueryCache; }
      set {
        _QueryCache = value;
        SetValue("Query Cache", value);
      }
    }
    #endregion

    #region Readonly
    /// <summary>
    /// Matched by the lookup name "readonly" and set through Convert.ToBoolean. Its default is
    /// false.
    /// </summary>
    bool _Readonly;
    [DisplayName("Readonly")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Category("")]
    [Description("You can use this property to enforce read-only access to SharePoint from the provider.")]
    public bool Readonly {
      get { return _Readonly; }
      set {
        _Readonly = value;
        SetValue("Readonly", value);
      }
    }
    #endregion

    #region RTK
    /// <summary>
    /// Text stored and returned unchanged, empty by default.
    /// </summary>
    string _RTK;
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("RTK")]
    [Category("")]
    [Description("The runtime key used for licensing.")]
    [DefaultValue("")]
    public string RTK {
      get { return _RTK; }
      set {
        _RTK = value;
        SetValue("RTK", value);
      }
    }
    #endregion

    #region SharePointEdition
    /// <summary>
    /// The default "SharePoint OnPremise" is spelled exactly like the second candidate value. The
    /// display key is "Share Point Edition", while the lookup name is "sharepointedition", so both
    /// "Share Point Edition" and "SharePoint Edition" reach this property through the indexer.
    /// </summary>
    string _SharePointEdition;
    [RefreshProperties(RefreshProperties.All)]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [MyBrowsable]
    [CandidateValue("SharePoint Online,SharePoint OnPremise")]
    [DisplayName("Share Point Edition")]
    [DefaultValue("SharePoint OnPremise")]
    [Description("The edition of SharePoint being used. Set either SharePoint Online or SharePoint On-Premise.")]
    [Category("Authentication")]
    public string SharePointEdition {
      get { return _SharePointEdition; }
      set {
        _SharePointEdition = value;
        SetValue("Share Point Edition", value);
      }
    }
    #endregion

    #region ShowHiddenColumns
    /// <summary>
    /// False by default in the attribute, Clear and Remove.
    /// </summary>
    bool _ShowHiddenColumns;
    [Category("")]
    [DisplayName("Show Hidden Columns")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("Boolean determining if hidden columns should be shown or not. If false, all hidden columns will be removed from the column listing.")]
    [DefaultValue(false)]
    public bool ShowHiddenColumns {
      get { return _ShowHiddenColumns; }
      set {
        _ShowHiddenColumns = value;
        SetValue("Show Hidden Columns", value);
      }
    }
    #endregion

    #region ShowPredefinedColumns
    /// <summary>
    /// True by default in all three places. A fresh builder reports true through TryGetValue.
    /// </summary>
    bool _ShowPredefinedColumns;
    [DisplayName("Show Predefined Columns")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    [DefaultValue(true)]
    [Description("Boolean determining if predefined columns should be shown or not. If false, all columns derived from a base type will be removed from the column listing.")]
    public bool ShowPredefinedColumns {
      get { return _ShowPredefinedColumns; }
      set {
        _ShowPredefinedColumns = value;
        SetValue("Show Predefined Columns", value);
      }
    }
    #endregion

    #region SSLServerCert
    /// <summary>
    /// MultilineStringEditor lets the grid edit this as several lines, so the value may contain
    /// line breaks. It is stored unchanged.
    /// </summary>
    string _SSLServerCert;
    [Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
    [Editor(typeof(MultilineStringEditor), typeof(UITypeEditor))]
    [DisplayName("SSL Server Cert")]
    [DefaultValue("")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    public string SSLServerCert {
      get { return _SSLServerCert; }
      set {
        _SSLServerCert = value;
        SetValue("SSL Server Cert", value);
      }
    }
    #endregion

    #region SSODomain
    /// <summary>
    /// Display key "SSO Domain", lookup name "ssodomain". Clear and Remove reset it to "".
    /// </summary>
    string _SSODomain;
    [DisplayName("SSO Domain")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    [Description("The domain to use for OneLogin.")]
    [DefaultValue("")]
    public string SSODomain {
      get { return _SSODomain; }
      set {
        _SSODomain = value;
        SetValue("SSO Domain", value);
      }
    }
    #endregion

    #region STSURL
    /// <summary>
    /// Display key and lookup name differ only by case, "STSURL" against "stsurl", because the name
    /// has no spaces.
    /// </summary>
    string _STSURL;
    [DisplayName("STSURL")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    [Description("The URL of the security token service (STS). This value only needs to be set for SharePoint Online instances with local ADFS.")]
    [DefaultValue("")]
    public string STSURL {
      get { return _STSURL; }
      set {
        _STSURL = value;
        SetValue("STSURL", value);
      }
    }
    #endregion

    #region SupportEnhancedSQL
    /// <summary>
    /// True by default in the attribute, Clear and Remove.
    /// </summary>
    bool _SupportEnhancedSQL;
    [Description("If set to true, the provider will cache the entire table in memory and issue the current query against the memory cache. Allows queries with aggregate functions that are otherwise unsupported. The entire memory cache is discarded after the query is executed, unlike QueryCache.")]
    [DisplayName("Support Enhanced SQL")]
    [DefaultValue(true)]
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    public bool SupportEnhancedSQL {
      get { return _SupportEnhancedSQL; }
      set {
        _SupportEnhancedSQL = value;
        SetValue("Support Enhanced SQL", value);
      }
    }
    #endregion

    #region Tables
    /// <summary>
    /// Comma-separated names kept as one string. This class neither splits nor trims the list.
    /// </summary>
    string _Tables;
    [Category("Schema")]
    [Description("Comma-separated list of tables to be listed. For example: Tables=TableA,TableB,TableC.")]
    [DefaultValue("")]
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Tables")]
    public string Tables {
      get { return _Tables; }
      set {
        _Tables = value;
        SetValue("Tables", value);
      }
    }
    #endregion

    #region Timeout
    /// <summary>
    /// String defaulting to "60". It is not parsed here, so any text is stored as given.
    /// </summary>
    string _Timeout;
    [DisplayName("Timeout")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    [DefaultValue("60")]
    [Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
    public string Timeout {
      get { return _Timeout; }
      set {
        _Timeout = value;
        SetValue("Timeout", value);
      }
    }
    #endregion

    #region URL
    /// <summary>
    /// Selected first in the grid because of DefaultProperty on the class. It is empty by default.
    /// </summary>
    string _URL;
    [Category("Authentication")]
    [DisplayName("URL")]
    [MyBrowsable]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The base URL for the site.")]
    public string URL {
      get { return _URL; }
      set {
        _URL = value;
        SetValue("URL", value);
      }
    }
    #endregion

    #region UseDisplayNames
    /// <summary>
    /// True by default in the attribute, Clear and Remove.
    /// </summary>
    bool _UseDisplayNames;
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("Boolean determining if the display names for the columns should be used instead of the API names.")]
    [DisplayName("Use Display Names")]
    [DefaultValue(true)]
    public bool UseDisplayNames {
      get { return _UseDisplayNames; }
      set {
        _UseDisplayNames = value;
        SetValue("Use Display Names", value);
      }
    }
    #endregion

    #region User
    /// <summary>
    /// The lookup name "user" must equal the whole stripped key. So it does not catch "usesso" or
    /// "usesimplenames", which share its prefix.
    /// </summary>
    string _User;
    [DefaultValue("")]
    [Category("Authentication")]
    [MyBrowsable]
    [Description("The SharePoint user account used to authenticate.")]
    [DisplayName("User")]
    [RefreshProperties(RefreshProperties.All)]
    public string User {
      get { return _User; }
      set {
        _User = value;
        SetValue("User", value);
      }
    }
    #endregion

    #region UseSimpleNames
    /// <summary>
    /// False by default in the attribute, Clear and Remove.
    /// </summary>
    bool _UseSimpleNames;
    [DefaultValue(false)]
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("Boolean determining if simple names should be used for tables and columns.")]
    [DisplayName("Use Simple Names")]
    public bool UseSimpleNames {
      get { return _UseSimpleNames; }
      set {
        _UseSimpleNames = value;
        SetValue("Use Simple Names", value);
      }
    }
    #endregion

    #region UseSSO
    /// <summary>
    /// False by default. The display key is "Use Simple Names"' neighbour "Use SSO", and the lookup
    /// name is "usesso".
    /// </summary>
    bool _UseSSO;
    [Description("Whether or not to use Single Sign On with Active Directory Federation Services (ADFS) to authenticate to SharePoint.")]
    [DisplayName("Use SSO")]
    [DefaultValue(false)]
    [Category("Authentication")]
    [RefreshProperties(RefreshProperties.All)]
    public bool UseSSO {
      get { return _UseSSO; }
      set {
        _UseSSO = value;
        SetValue("Use SSO", value);
      }
    }
    #endregion

    #region Verbosity
    /// <summary>
    /// String defaulting to "1". It is kept as text, so the level is not range-checked here.
    /// </summary>
    string _Verbosity;
    [DisplayName("Verbosity")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("Logging")]
    [Description("The verbosity level that determines the amount of detail included in the log file.")]
    [DefaultValue("1")]
    public string Verbosity {
      get { return _Verbosity; }
      set {
        _Verbosity = value;
        SetValue("Verbosity", value);
      }
    }
    #endregion

    #endregion
    /// <summary>
    /// Reads go through TryGetValue, so the result is the typed field value, with a boxed bool for
    /// bool properties. A known key never reads as missing, even if never assigned. For example, on
    /// a fresh builder this["Page Size"] returns "1000" and this["Use SSO"] returns false.
    /// </summary>
    public override object this[string key] {
      get {
        object value = null;
        if (TryGetValue(key, out value))
        return value;
        // An unknown key throws the ArgumentException built by InvalidKeyword. The message shows
        // the key as the caller wrote it, because TryGetValue strips whitespace only in its own
        // copy of the parameter.
        throw this.InvalidKeyword(key);
      }
      set {
        // TrySetValue also accepts names from the undocumented list. It stores them in
        // UndocumentedProperties rather than in a property field, so setting such a key does not
        // throw.
        if(!TrySetValue(key,value)) {
          throw this.InvalidKeyword(key);
        }
      }
    }
    /// <summary>
    /// Resets every field to the same value as its DefaultValue attribute. These literals must stay
    /// in step with the attributes and with the values in Remove. Otherwise the property grid shows
    /// non-default values as default, or the reverse. The base dictionary is emptied here as well,
    /// so no entry written earlier by SetValue remains.
    /// </summary>
    public override void Clear() {
      // Fields are assigned directly rather than through the property setters. No SetValue call
      // runs, so these defaults create no entries in the base store.
      _AuthCookie = "";
      _AuthScheme = "NTLM";
      _AutoCache = false;
      _CacheConnection = "";
      _CacheLocation = "";
      _CacheMetadata = false;
      _CacheProvider = "";
      _CalculatedDataType = "";
      _ContinueOnError = true;
      _CreateIDColumns = true;
      _FirewallPassword = "";
      _FirewallPort = "";
      _FirewallServer = "";
      _FirewallType = "NONE";
      _FirewallUser = "";
      _FolderOption = "RecursiveAll";
      _KerberosSPN = "";
      _Location = "";
      _Logfile = "";
      _MaxLogFileSize = "";
      _Offline = false;
      _Other = "";
      _PageSize = "1000";
      _Password = "";
      _ProxyAuthScheme = "BASIC";
      _ProxyAutoDetect = true;
      _ProxyPassword = "";
      _ProxyPort = "80";
      _ProxyServer = "";
      _ProxySSLType = "AUTO";
      _ProxyUser = "";
      _PseudoColumns = "";
      _QueryCache = "";
      _Readonly = false;
      _RTK = "";
      _SharePointEdition = "SharePoint OnPremise";
      _ShowHiddenColumns = false;
      _ShowPredefinedColumns = true;
      _SSLServerCert = "";
      _SSODomain = "";
      _STSURL = "";
      _SupportEnhancedSQL = true;
      _Tables = "";
      _Timeout = "60";
      _URL = "";
      _UseDisplayNames = true;
      _User = "";
      _UseSimpleNames = false;
      _UseSSO = false;
      _Verbosity = "1";
      // Emptying the base store after the fields means ShouldSerialize finds no key. A
      // ConnectionString read right after Clear therefore appends no pairs to the writer.
      base.Clear();

      // Dropping the dictionary also discards undocumented values, and the UndocumentedProperties
      // getter creates a new empty one on next use. The cached list of accepted undocumented names
      // is kept.
      _undocumentedProperties = null;
    }
    /// <summary>
    /// Lists the spaced display names of the documented properties, built on first call and cached
    /// for the life of the instance. The ConnectionString getter writes pairs in this order, and
    /// each entry must match the key its setter passes to SetValue. Undocumented names are not
    /// included.
    /// </summary>
    public override ICollection Keys {
      get {
        if (_validKeyWords == null) {
          List<String> wordList = new List<String>();
          wordList.Add("Auth Cookie");
          wordList.Add("Auth Scheme");
          wordList.Add("Auto Cache");
          wordList.Add("Cache Connection");
          wordList.Add("Cache Location");
          wordList.Add("Cache Metadata");
          wordList.Add("Cache Provider");
          wordList.Add("Calculated Data Type");
          wordList.Add("Continue On Error");
          wordList.Add("Create ID Columns");
          wordList.Add("Firewall Password");
          wordList.Add("Firewall Port");
          wordList.Add("Firewall Server");
          wordList.Add("Firewall Type");
          wordList.Add("Firewall User");
          wordList.Add("Folder Option");
          wordList.Add("Kerberos SPN");
          wordList.Add("Location");
          wordList.Add("Logfile");
          wordList.Add("Max Log File Size");
          wordList.Add("Offline");
          wordList.Add("Other");
          wordList.Add("Page Size");
          wordList.Add("Password");
          wordList.Add("Proxy Auth Scheme");
          wordList.Add("Proxy Auto Detect");
          wordList.Add("Proxy Password");
          wordList.Add("Proxy Port");
          wordList.Add("Proxy Server");
          wordList.Add("Proxy SSL Type");
          wordList.Add("Proxy User");
          wordList.Add("Pseudo Columns");
          wordList.Add("Query Cache");
          wordList.Add("Readonly");
          wordList.Add("RTK");
          wordList.Add("Share Point Edition");
          wordList.Add("Show Hidden Columns");
          wordList.Add("Show Predefined Columns");
          wordList.Add("SSL Server Cert");
          wordList.Add("SSO Domain");
          wordList.Add("STSURL");
          wordList.Add("Support Enhanced SQL");
          wordList.Add("Tables");
          wordList.Add("Timeout");
          wordList.Add("URL");
          wordList.Add("Use Display Names");
          wordList.Add("User");
          wordList.Add("Use Simple Names");
          wordList.Add("Use SSO");
          wordList.Add("Verbosity");
          // The ReadOnlyCollection wrapper keeps callers from changing the cached list that every
          // later call returns.
          _validKeyWords = new ReadOnlyCollection<string>(wordList.ToArray());
        }
        return (ICollection)_validKeyWords;
      }
    }
    /// <summary>
    /// Only the spaced display name matches, case ignored, because no whitespace is stripped here.
    /// Remove("proxy port") removes the stored entry and resets _ProxyPort to "80", but
    /// Remove("ProxyPort") returns false. A field is reset only when base.Remove found an entry.
    /// Otherwise the chain goes on, no other name can match, and false is returned with the field
    /// unchanged.
    /// </summary>
    public override bool Remove(string key) {
      if (_comparer.Compare(key, "Auth Cookie") == 0 && base.Remove(key)) {
        _AuthCookie = "";
        return true;
      } else if (_comparer.Compare(key, "Auth Scheme") == 0 && base.Remove(key)) {
        _AuthScheme = "NTLM";
        return true;
      } else if (_comparer.Compare(key, "Auto Cache") == 0 && base.Remove(key)) {
        _AutoCache = false;
        return true;
      } else if (_comparer.Compare(key, "Cache Connection") == 0 && base.Remove(key)) {
        _CacheConnection = "";
        return true;
      } else if (_comparer.Compare(key, "Cache Location") == 0 && base.Remove(key)) {
        _CacheLocation = "";
        return true;
      } else if (_comparer.Compare(key, "Cache Metadata") == 0 && base.Remove(key)) {
        _CacheMetadata = false;
        return true;
      } else if (_comparer.Compare(key, "Cache Provider") == 0 && base.Remove(key)) {
        _CacheProvider = "";
        return true;
      } else if (_comparer.Compare(key, "Calculated Data Type") == 0 && base.Remove(key)) {
        _CalculatedDataType = "";
        return true;
      } else if (_comparer.Compare(key, "Continue On Error") == 0 && base.Remove(key)) {
        _ContinueOnError = true;
        return true;
      } else if (_comparer.Compare(key, "Create ID Columns") == 0 && base.Remove(key)) {
        _CreateIDColumns = true;
        return true;
      } else if (_comparer.Compare(key, "Firewall Password") == 0 && base.Remove(key)) {
        _FirewallPassword = "";
        return true;
      } else if (_comparer.Compare(key, "Firewall Port") == 0 && base.Remove(key)) {
        _FirewallPort = "";
        return true;
      } else if (_comparer.Compare(key, "Firewall Server") == 0 && base.Remove(key)) {
        _FirewallServer = "";
        return true;
      } else if (_comparer.Compare(key, "Firewall Type") == 0 && base.Remove(key)) {
        _FirewallType = "NONE";
        return true;
      } else if (_comparer.Compare(key, "Firewall User") == 0 && base.Remove(key)) {
        _FirewallUser = "";
        return true;
      } else if (_comparer.Compare(key, "Folder Option") == 0 && base.Remove(key)) {
        _FolderOption = "RecursiveAll";
        return true;
      } else if (_comparer.Compare(key, "Kerberos SPN") == 0 && base.Remove(key)) {
        _KerberosSPN = "";
        return true;
      } else if (_comparer.Compare(key, "Location") == 0 && base.Remove(key)) {
        _Location = "";
        return true;
      } else if (_comparer.Compare(key, "Logfile") == 0 && base.Remove(key)) {
        _Logfile = "";
        return true;
      } else if (_comparer.Compare(key, "Max Log File Size") == 0 && base.Remove(key)) {
        _MaxLogFileSize = "";
        return true;
      } else if (_comparer.Compare(key, "Offline") == 0 && base.Remove(key)) {
        _Offline = false;
        return true;
      } else if (_comparer.Compare(key, "Other") == 0 && base.Remove(key)) {
        _Other = "";
        return true;
      } else if (_comparer.Compare(key, "Page Size") == 0 && base.Remove(key)) {
        _PageSize = "1000";
        return true;
      } else if (_comparer.Compare(key, "Password") == 0 && base.Remove(key)) {
        _Password = "";
        return true;
      } else if (_comparer.Compare(key, "Proxy Auth Scheme") == 0 && base.Remove(key)) {
        _ProxyAuthScheme = "BASIC";
        return true;
      } else if (_comparer.Compare(key, "Proxy Auto Detect") == 0 && base.Remove(key)) {
        _ProxyAutoDetect = true;
        return true;
      } else if (_comparer.Compare(key, "Proxy Password") == 0 && base.Remove(key)) {
        _ProxyPassword = "";
        return true;
      } else if (_comparer.Compare(key, "Proxy Port") == 0 && base.Remove(key)) {
        _ProxyPort = "80";
        return true;
      } else if (_comparer.Compare(key, "Proxy Server") == 0 && base.Remove(key)) {
        _ProxyServer = "";
        return true;
      } else if (_comparer.Compare(key, "Proxy SSL Type") == 0 && base.Remove(key)) {
        _ProxySSLType = "AUTO";
        return true;
      } else if (_comparer.Compare(key, "Proxy User") == 0 && base.Remove(key)) {
        _ProxyUser = "";
        return true;
      } else if (_comparer.Compare(key, "Pseudo Columns") == 0 && base.Remove(key)) {
        _PseudoColumns = "";
        return true;
      } else if (_comparer.Compare(key, "Query Cache") == 0 && base.Remove(key)) {
        _QueryCache = "";
        return true;
      } else if (_comparer.Compare(key, "Readonly") == 0 && base.Remove(key)) {
        _Readonly = false;
        return true;
      } else if (_comparer.Compare(key, "RTK") == 0 && base.Remove(key)) {
        _RTK = "";
        return true;
      } else if (_comparer.Compare(key, "Share Point Edition") == 0 && base.Remove(key)) {
        _SharePointEdition = "SharePoint OnPremise";
        return true;
      } else if (_comparer.Compare(key, "Show Hidden Columns") == 0 && base.Remove(key)) {
        _ShowHiddenColumns = false;
        return true;
      } else if (_comparer.Compare(key, "Show Predefined Columns") == 0 && base.Remove(key)) {
        _ShowPredefinedColumns = true;
        return true;
      } else if (_comparer.Compare(key, "SSL Server Cert") == 0 && base.Remove(key)) {
        _SSLServerCert = "";
        return true;
      } else if (_comparer.Compare(key, "SSO Domain") == 0 && base.Remove(key)) {
        _SSODomain = "";
        return true;
      } else if (_comparer.Compare(key, "STSURL") == 0 && base.Remove(key)) {
        _STSURL = "";
        return true;
      } else if (_comparer.Compare(key, "Support Enhanced SQL") == 0 && base.Remove(key)) {
        _SupportEnhancedSQL = true;
        return true;
      } else if (_comparer.Compare(key, "Tables") == 0 && base.Remove(key)) {
        _Tables = "";
        return true;
      } else if (_comparer.Compare(key, "Timeout") == 0 && base.Remove(key)) {
        _Timeout = "60";
        return true;
      } else if (_comparer.Compare(key, "URL") == 0 && base.Remove(key)) {
        _URL = "";
        return true;
      } else if (_comparer.Compare(key, "Use Display Names") == 0 && base.Remove(key)) {
        _UseDisplayNames = true;
        return true;
      } else if (_comparer.Compare(key, "User") == 0 && base.Remove(key)) {
        _User = "";
        return true;
      } else if (_comparer.Compare(key, "Use Simple Names") == 0 && base.Remove(key)) {
        _UseSimpleNames = false;
        return true;
      } else if (_comparer.Compare(key, "Use SSO") == 0 && base.Remove(key)) {
        _UseSSO = false;
        return true;
      } else if (_comparer.Compare(key, "Verbosity") == 0 && base.Remove(key)) {
        _Verbosity = "1";
        return true;
      }
      // Reached for unknown keys, for undocumented names and for display names with no stored
      // entry.
      return false;
    }
    /// <summary>
    /// Returns the exception instead of throwing it, so each caller's throw statement is where the
    /// stack trace starts.
    /// </summary>
    Exception InvalidKeyword(string keyword) {
      return new ArgumentException(string.Format("Keyword not supported: '{0}'"
                            , keyword));
    }
    void SetValue(string key, object value) {
      // base[key] selects the DbConnectionStringBuilder indexer, not the override above, so this
      // write does not go back through TrySetValue. Non-null values are stored as text, and a bool
      // true becomes "True".
      base[key] = (value == null) ? null : Convert.ToString(value);
    }
    /// <summary>
    /// Unlike the base lookup, this answers from the backing fields. Every documented key returns
    /// true with its current or default value, whether or not the store holds it. Whitespace is
    /// removed first: "Proxy SSL Type" becomes "ProxySSLType", which matches "proxyssltype" under
    /// the ignore-case comparer. A null key makes Regex.Replace throw ArgumentNullException.
    /// </summary>
    public override bool TryGetValue(string key, out object value) {
      key = Regex.Replace(key, @"\s+", string.Empty);
      // Stays null when no branch matches, so a false result always comes with a null value.
      value = null;
      if (_comparer.Compare(key, "authcookie") == 0) {
        value = AuthCookie;
        return true;
      }
      if (_comparer.Compare(key, "authscheme") == 0) {
        value = AuthScheme;
        return true;
      }
      if (_comparer.Compare(key, "autocache") == 0) {
        value = AutoCache;
        return true;
      }
      if (_comparer.Compare(key, "cacheconnection") == 0) {
        value = CacheConnection;
        return true;
      }
      if (_comparer.Compare(key, "cachelocation") == 0) {
        value = CacheLocation;
        return true;
      }
      if (_comparer.Compare(key, "cachemetadata") == 0) {
        value = CacheMetadata;
        return true;
      }
      if (_comparer.Compare(key, "cacheprovider") == 0) {
        value = CacheProvider;
        return true;
      }
      if (_comparer.Compare(key, "calculateddatatype") == 0) {
        value = CalculatedDataType;
        return true;
      }
      if (_comparer.Compare(key, "continueonerror") == 0) {
        value = ContinueOnError;
        return true;
      }
      if (_comparer.Compare(key, "createidcolumns") == 0) {
        value = CreateIDColumns;
        return true;
      }
      if (_comparer.Compare(key, "firewallpassword") == 0) {
        value = FirewallPassword;
        return true;
      }
      if (_comparer.Compare(key, "firewallport") == 0) {
        value = FirewallPort;
        return true;
      }
      if (_comparer.Compare(key, "firewallserver") == 0) {
        value = FirewallServer;
        return true;
      }
      if (_comparer.Compare(key, "firewalltype") == 0) {
        value = FirewallType;
        return true;
      }
      if (_comparer.Compare(key, "firewalluser") == 0) {
        value = FirewallUser;
        return true;
      }
      if (_comparer.Compare(key, "folderoption") == 0) {
        value = FolderOption;
        return true;
      }
      if (_comparer.Compare(key, "kerberosspn") == 0) {
        value = KerberosSPN;
        return true;
      }
      if (_comparer.Compare(key, "location") == 0) {
        value = Location;
        return true;
      }
      if (_comparer.Compare(key, "logfile") == 0) {
        value = Logfile;
        return true;
      }
      if (_comparer.Compare(key, "maxlogfilesize") == 0) {
        value = MaxLogFileSize;
        return true;
      }
      if (_comparer.Compare(key, "offline") == 0) {
        value = Offline;
        return true;
      }
      if (_comparer.Compare(key, "other") == 0) {
        value = Other;
        return true;
      }
      if (_comparer.Compare(key, "pagesize") == 0) {
        value = PageSize;
        return true;
      }
      if (_comparer.Compare(key, "password") == 0) {
        value = Password;
        return true;
      }
      if (_comparer.Compare(key, "proxyauthscheme") == 0) {
        value = ProxyAuthScheme;
        return true;
      }
      if (_comparer.Compare(key, "proxyautodetect") == 0) {
        value = ProxyAutoDetect;
        return true;
      }
      if (_comparer.Compare(key, "proxypassword") == 0) {
        value = ProxyPassword;
        return true;
      }
      if (_comparer.Compare(key, "proxyport") == 0) {
        value = ProxyPort;
        return true;
      }
      if (_comparer.Compare(key, "proxyserver") == 0) {
        value = ProxyServer;
        return true;
      }
      if (_comparer.Compare(key, "proxyssltype") == 0) {
        value = ProxySSLType;
        return true;
      }
      if (_comparer.Compare(key, "proxyuser") == 0) {
        value = ProxyUser;
        return true;
      }
      if (_comparer.Compare(key, "pseudocolumns") == 0) {
        value = PseudoColumns;
        return true;
      }
      if (_comparer.Compare(key, "querycache") == 0) {
        value = QueryCache;
        return true;
      }
      if (_comparer.Compare(key, "readonly") == 0) {
        value = Readonly;
        return true;
      }
      if (_comparer.Compare(key, "rtk") == 0) {
        value = RTK;
        return true;
      }
      if (_comparer.Compare(key, "sharepointedition") == 0) {
        value = SharePointEdition;
        return true;
      }
      if (_comparer.Compare(key, "showhiddencolumns") == 0) {
        value = ShowHiddenColumns;
        return true;
      }
      if (_comparer.Compare(key, "showpredefinedcolumns") == 0) {
        value = ShowPredefinedColumns;
        return true;
      }
      if (_comparer.Compare(key, "sslservercert") == 0) {
        value = SSLServerCert;
        return true;
      }
      if (_comparer.Compare(key, "ssodomain") == 0) {
        value = SSODomain;
        return true;
      }
      if (_comparer.Compare(key, "stsurl") == 0) {
        value = STSURL;
        return true;
      }
      if (_comparer.Compare(key, "supportenhancedsql") == 0) {
        value = SupportEnhancedSQL;
        return true;
      }
      if (_comparer.Compare(key, "tables") == 0) {
        value = Tables;
        return true;
      }
      if (_comparer.Compare(key, "timeout") == 0) {
        value = Timeout;
        return true;
      }
      if (_comparer.Compare(key, "url") == 0) {
        value = URL;
        return true;
      }
      if (_comparer.Compare(key, "usedisplaynames") == 0) {
        value = UseDisplayNames;
        return true;
      }
      if (_comparer.Compare(key, "user") == 0) {
        value = User;
        return true;
      }
      if (_comparer.Compare(key, "usesimplenames") == 0) {
        value = UseSimpleNames;
        return true;
      }
      if (_comparer.Compare(key, "usesso") == 0) {
        value = UseSSO;
        return true;
      }
      if (_comparer.Compare(key, "verbosity") == 0) {
        value = Verbosity;
        return true;
      }
      // Names held in UndocumentedProperties are not checked here, so they return false as well.
      return false;
    }

    /// <summary>
    /// Side store for values set under undocumented names, keyed by the whitespace-stripped key
    /// TrySetValue received. Clear sets it to null.
    /// </summary>
    Dictionary<string, string> _undocumentedProperties;
    /// <summary>
    /// Cache of accepted undocumented names, all lowercase without spaces. It is built once per
    /// instance and not reset by Clear, so configuration changes after first use do not reach this
    /// instance.
    /// </summary>
    List<string> _providerUndocumentedPropertyList;
    /// <summary>
    /// Internal view of the undocumented values. It is created empty on first access, including the
    /// first access after a Clear.
    /// </summary>
    internal Dictionary<string, string> UndocumentedProperties {
      get {
        if (_undocumentedProperties == null) {
          _undocumentedProperties = new Dictionary<string, string>();
        }
        return _undocumentedProperties;
      }
    }
    List<string> ProviderUndocumentedPropertyList {
      get {
        if (_providerUndocumentedPropertyList == null) {
          // Starts from a fresh copy of the built-in names, so appending configured names changes
          // only this instance's list.
          _providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();      
          // Configured names are read from AppConfig. A null or empty setting leaves only the
          // built-in names.
          string undocumentedProperties = AppConfig.ConfigReader.GetConfigAsString(DbOptions.UndocumentedProperties);
          if (!string.IsNullOrEmpty(undocumentedProperties)) {
            // The configured text is passed to CamlHelpers.Distinct with true and a comma
            // separator, and each entry it returns is normalised below before being appended.
            string[] undocumentedPropertyList = CamlHelpers.Distinct(undocumentedProperties, true, ",");
            foreach (string property in undocumentedPropertyList) {
              // Lowercasing and stripping whitespace gives configured names the same shape as the
              // built-in ones. For example, "Cache Options" becomes "cacheoptions".
              string p = Regex.Replace(property.ToLower(),@"\s+",string.Empty);
              _providerUndocumentedPropertyList.Add(p);
            }
          }
        }
        return _providerUndocumentedPropertyList;
      }
    }
    /// <summary>
    /// Every entry is lowercase without spaces, because the lookup in TrySetValue uses
    /// List.Contains, which compares with case.
    /// </summary>
    private static List<string> GetDefaultUndocumentedPropertyList() {
      return new List<string>(new string[] {"allowreadonlycolumnsinupdate","cachecommandtimeout","cachetransactionsize","cacheoptions","checkpromptmode","clientculture","culture","defaultcolumnsize","enablemultiplesyncs","executestoredprocforschema","ignoretypes","initiateoauth","logfile","maxlogsize","maxprecision","oauthsettingslocation","preloaddatalocation","replaceinvaliddateswithnull","replicateignoredeletederrors","replicateinterval","replicatestartdate","schemacacheduration","supportaccesslinkedmode","timeout","verbosity"});
    }
    /// <summary>
    /// Routes each value through the matching property setter, so the field and the base store
    /// change together. The key is stripped of whitespace and compared without case, as in
    /// TryGetValue. Names not documented fall back to the undocumented list, and anything else
    /// returns false so the indexer throws.
    /// </summary>
    bool TrySetValue(string key, object value) {
      key = Regex.Replace(key, @"\s+", string.Empty);
      if (_comparer.Compare(key, "authcookie") == 0) {
        // String targets use Convert.ToString, so a null value becomes "" and a number becomes its
        // text, such as 30 giving "30".
        AuthCookie = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "authscheme") == 0) {
        AuthScheme = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "autocache") == 0) {
        // Bool targets use Convert.ToBoolean. "true" or "FALSE" parse and null gives false. Text
        // such as "yes" or "1" throws FormatException, which propagates out of the indexer.
        AutoCache = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "cacheconnection") == 0) {
        CacheConnection = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "cachelocation") == 0) {
        CacheLocation = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "cachemetadata") == 0) {
        CacheMetadata = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "cacheprovider") == 0) {
        CacheProvider = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "calculateddatatype") == 0) {
        CalculatedDataType = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "continueonerror") == 0) {
        ContinueOnError = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "createidcolumns") == 0) {
        CreateIDColumns = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "firewallpassword") == 0) {
        FirewallPassword = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "firewallport") == 0) {
        FirewallPort = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "firewallserver") == 0) {
        FirewallServer = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "firewalltype") == 0) {
        FirewallType = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "firewalluser") == 0) {
        FirewallUser = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "folderoption") == 0) {
        FolderOption = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "kerberosspn") == 0) {
        KerberosSPN = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "location") == 0) {
        Location = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "logfile") == 0) {
        Logfile = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "maxlogfilesize") == 0) {
        MaxLogFileSize = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "offline") == 0) {
        Offline = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "other") == 0) {
        Other = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "pagesize") == 0) {
        PageSize = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "password") == 0) {
        Password = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "proxyauthscheme") == 0) {
        ProxyAuthScheme = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "proxyautodetect") == 0) {
        ProxyAutoDetect = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "proxypassword") == 0) {
        ProxyPassword = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "proxyport") == 0) {
        ProxyPort = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "proxyserver") == 0) {
        ProxyServer = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "proxyssltype") == 0) {
        ProxySSLType = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "proxyuser") == 0) {
        ProxyUser = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "pseudocolumns") == 0) {
        PseudoColumns = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "querycache") == 0) {
        QueryCache = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "readonly") == 0) {
        Readonly = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "rtk") == 0) {
        RTK = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "sharepointedition") == 0) {
        SharePointEdition = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "showhiddencolumns") == 0) {
        ShowHiddenColumns = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "showpredefinedcolumns") == 0) {
        ShowPredefinedColumns = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "sslservercert") == 0) {
        SSLServerCert = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "ssodomain") == 0) {
        SSODomain = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "stsurl") == 0) {
        STSURL = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "supportenhancedsql") == 0) {
        SupportEnhancedSQL = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "tables") == 0) {
        Tables = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "timeout") == 0) {
        Timeout = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "url") == 0) {
        URL = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "usedisplaynames") == 0) {
        UseDisplayNames = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "user") == 0) {
        User = Convert.ToString(value);
        return true;
      }
      if (_comparer.Compare(key, "usesimplenames") == 0) {
        UseSimpleNames = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "usesso") == 0) {
        UseSSO = Convert.ToBoolean(value);
        return true;
      }
      if (_comparer.Compare(key, "verbosity") == 0) {
        Verbosity = Convert.ToString(value);
        return true;
      }
      // Contains compares with case, and the key has lost its whitespace but not its case. So
      // "cacheoptions" and "cache options" match, while "CacheOptions" does not. Accepted values
      // go only to UndocumentedProperties, so Keys never lists them and the ConnectionString
      // getter never writes them.
      if (ProviderUndocumentedPropertyList.Contains(key)) {
        UndocumentedProperties[key] = Convert.ToString(value);
        return true;
      }
      // False makes the indexer setter throw the keyword exception.
      return false;
    }
    /// <summary>
    /// Chains to the string constructor with "". That runs Clear and then takes the empty-string
    /// path of the ConnectionString setter.
    /// </summary>
    public SharePointConnectionStringBuilder() : this("") {
    }
    /// <summary>
    /// Cache for Keys. Its content is fixed, so it is built once and never reset, not even by
    /// Clear.
    /// </summary>
    private ReadOnlyCollection<string> _validKeyWords = null;
    /// <summary>
    /// Ordinal ignore-case comparer used by every key check. Field initializers run before any
    /// constructor body, so it is ready for comparisons made while the constructor assigns
    /// ConnectionString.
    /// </summary>
    private StringComparer _comparer = StringComparer.OrdinalIgnoreCase;
    /// <summary>
    /// A null or empty connString goes straight to the base setter, leaving the defaults that Clear
    /// set.
    /// </summary>
    public SharePointConnectionStringBuilder(string connString) {
      // use Clear() instead of base so the string builder
      // starts with all of the state variables initialized
      Clear();
      // initialize from input connection string
      ConnectionString = connString;
    }
    /// <summary>
    /// Declared without override, so it hides DbConnectionStringBuilder.ConnectionString. Code
    /// holding the object as DbConnectionStringBuilder reaches the base property and bypasses the
    /// Keys-ordered writer and the reader pass below.
    /// </summary>
    public string ConnectionString {
      get {
        // A new writer each call, so the text always reflects the current store and nothing is
        // cached between reads.
        ConnectionStringWriter builder = new ConnectionStringWriter();
        foreach (var rawKey in Keys) {
          // Lowercases the display name, so "Proxy Port" is written as "proxy port". The spaces
          // are kept in the emitted key.
          string key = ((string)rawKey).ToLowerInvariant();
          object value;
          // ShouldSerialize asks the base store whether it holds an entry for the key, so only
          // properties assigned since the last Clear are written. It is given the lowercase form,
          // so it relies on the store comparing keys without case. TryGetValue then succeeds for
          // every Keys entry, since each has a branch.
          if (ShouldSerialize(key) &&
              TryGetValue(key, out value)) {
            // The value comes from the typed field through the indexer and is converted with the
            // invariant culture. For example, after PageSize = "500" and UseSSO = true, the writer
            // receives ("page size", "500") and then ("use sso", "True"), in Keys order.
            builder.AppendKeyValuePair(key, this[key] == null ? null : Convert.ToString(this[key], System.Globalization.CultureInfo.InvariantCulture));
          }
        }
        return builder.Build();
      }
      set {
        // Null or empty text goes straight to the base setter without tokenising.
        if (string.IsNullOrEmpty(value)) {
          base.ConnectionString = value;
        }
        else {
          // The reader yields parsed pairs until Next returns null. The writer re-emits each one
          // in the order read, with key and value passed as parsed.
          var tokens = new ConnectionStringReader(value);
          var builder = new ConnectionStringWriter();
          ConnectionStringPair pair;
          while ((pair = tokens.Next()) != null) {
            builder.AppendKeyValuePair(pair.Key, pair.Value);
          }
          // Only the rebuilt text reaches the base setter. No key is checked against Keys in this
          // method.
          base.ConnectionString = builder.Build();          
        }
      }
    }
  }
}
