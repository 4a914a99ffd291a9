/*
 * Keeps the settings of a SharePoint data connection as typed properties and turns them into and
 * out of connection-string text. Each property setter writes its backing field and also stores a
 * string copy under its spaced display name in the DbConnectionStringBuilder dictionary, while
 * each getter reads only the field. Keys from callers are stripped of whitespace and lowercased,
 * then matched by TryGetValue and TrySetValue; names on a built-in lowercase list go to a separate
 * dictionary instead. The ConnectionString getter writes only keys the base dictionary holds plus
 * set extras, and Clear and Remove restore the defaults the DefaultValue attributes declare.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections;
using System.ComponentModel;
using System.Data.Common;
using System.Text.RegularExpressions;

namespace System.Data.CData.SharePoint {
  /// <summary>
  /// The class is split into typed fields, which are the values callers read, and the base
  /// dictionary, which records which keys were set explicitly. Every property setter updates both,
  /// and Clear resets both.
  /// </summary>
  [DefaultProperty("URL")]
  [TypeConverter(typeof(SharePointConnectionStringBuilderPropertySorter))]
  public class SharePointConnectionStringBuilder : DbConnectionStringBuilder {
    /// <summary>
    /// Typed backing fields, one per documented setting; the property getters, TryGetValue and the
    /// ConnectionString getter read these, not the base dictionary. Until Clear runs they hold C#
    /// defaults (null strings, false bools), so a builder that skipped Clear would report
    /// ContinueOnError as false and SSLClientCertSubject as null instead of true and "*".
    /// </summary>
    private string _AuthScheme;
    /// <summary>
    /// Bool settings are held as bool here but as "True" or "False" text in the base dictionary,
    /// because SetValue passes them through Convert.ToString.
    /// </summary>
    private bool _AutoCache;
    private string _CacheConnection;
    private string _CacheLocation;
    private bool _CacheMetadata;
    private string _CacheProvider;
    /// <summary>
    /// Numeric-looking settings such as this one are held as strings; nothing in this class parses
    /// them, so "600", "-5" or "abc" are all accepted and written back unchanged.
    /// </summary>
    private string _CacheTolerance;
    private string _CalculatedDataType;
    private string _CallbackURL;
    private string _ConnectionLifeTime;
    private bool _ContinueOnError;
    private bool _CreateIDColumns;
    private string _FirewallPassword;
    private string _FirewallPort;
    private string _FirewallServer;
    private string _FirewallType;
    private string _FirewallUser;
    private string _FolderOption;
    private string _InitiateOAuth;
    private string _KerberosKDC;
    private string _KerberosRealm;
    private string _KerberosSPN;
    private string _Location;
    private string _Logfile;
    private string _MaxLogFileCount;
    private string _MaxLogFileSize;
    private string _MaxRows;
    private string _OAuthAccessToken;
    private string _OAuthClientId;
    private string _OAuthClientSecret;
    private string _OAuthSettingsLocation;
    private string _OAuthVerifier;
    private bool _Offline;
    private string _Other;
    private string _PageSize;
    private string _Password;
    private string _PoolIdleTimeout;
    private string _PoolMaxSize;
    private string _PoolMinSize;
    private string _PoolWaitTime;
    private string _ProxyAuthScheme;
    private bool _ProxyAutoDetect;
    private string _ProxyExceptions;
    private string _ProxyPassword;
    private string _ProxyPort;
    private string _ProxyServer;
    private string _ProxySSLType;
    private string _ProxyUser;
    private string _PseudoColumns;
    private bool _Readonly;
    private string _RTK;
    private string _Schema;
    private string _SharePointEdition;
    private bool _ShowHiddenColumns;
    private bool _ShowPredefinedColumns;
    private bool _ShowVersionViews;
    private string _SSLClientCert;
    private string _SSLClientCertPassword;
    private string _SSLClientCertSubject;
    private string _SSLClientCertType;
    private string _SSLServerCert;
    private string _SSODomain;
    private string _STSURL;
    private bool _SupportEnhancedSQL;
    private string _Tables;
    private string _Timeout;
    private string _URL;
    private bool _UseConnectionPooling;
    private bool _UseDisplayNames;
    private string _User;
    private bool _UseSimpleNames;
    private bool _UseSSO;
    private string _Verbosity;
    private string _Views;
    /// <summary>
    /// Values for names on ProviderUndocumentedPropertyList, and the source for reads of _persist_
    /// keys, keyed by the normalized lowercase name. Created on first use by UndocumentedProperties
    /// and set back to null by Clear, so every Clear drops all such values at once.
    /// </summary>
    private Dictionary<string, string> _undocumentedProperties;
    /// <summary>
    /// Per-instance list of the lowercase names accepted outside the documented set; built lazily
    /// from GetDefaultUndocumentedPropertyList and left untouched by Clear.
    /// </summary>
    private List<string> _providerUndocumentedPropertyList;

    /// <summary>
    /// Delegates with an empty string, which runs Clear to load defaults and then takes the
    /// IsNullOrEmpty branch of the ConnectionString setter, so no tokenizing happens for a new
    /// empty builder.
    /// </summary>
    public SharePointConnectionStringBuilder() : this("") {
    }
    /// <summary>
    /// Cache for Keys; built on the first read and returned by every later call, since the list of
    /// supported names does not depend on any setting.
    /// </summary>
    private ReadOnlyCollection<string> _validKeyWords = null;
    /// <summary>
    /// Case-insensitive ordinal comparer used by Remove, ContainsKey and the name chains. As a
    /// field initializer it runs before any constructor body even though it appears after the first
    /// constructor, so it is ready when Clear and the ConnectionString setter run.
    /// </summary>
    private StringComparer _comparer = StringComparer.OrdinalIgnoreCase;

    /// <summary>
    /// Clear must come before the ConnectionString assignment: it puts every typed field at its
    /// default, so settings absent from connString read as their defaults rather than null or
    /// false. The assignment uses this class's own ConnectionString property, so the text goes
    /// through CSTokenizer first.
    /// </summary>
    public SharePointConnectionStringBuilder(string connString) : base() {
      Clear();
      ConnectionString = connString;
    }

    /// <summary>
    /// Builds the text from scratch on each read instead of returning a stored string. Documented
    /// settings come first, in the order of Keys, then set extras in the order of
    /// ProviderUndocumentedPropertyList; keys are written lowercase with their spaces kept, for
    /// example "page size" rather than "Page Size".
    /// </summary>
    public string ConnectionString {
      get {
        var builder = new System.Text.StringBuilder();
        // Keys lists all 74 documented display names whether set or not, so the ShouldSerialize
        // check below is what limits output to explicitly set ones. Example: on a new builder with
        // only PageSize set to "500", the loop visits "URL" too but skips it, and writes the
        // single pair "page size" with "500".
        foreach (string key in Keys) {
          // The lowercase form still matches both lookups: ShouldSerialize asks the base
          // dictionary, which compares keys case-insensitively, and TryGetValue lowercases and
          // strips whitespace on its own.
          string lkey = key.ToLowerInvariant();
          if (ShouldSerialize(lkey) && TryGetValue(lkey, out object value)) {
            // The value is read again through the indexer and converted with the invariant
            // culture, so bool settings come out as "True" or "False"; a null property value is
            // passed on as null rather than converted.
            Utils.AppendKeyValuePair(builder, lkey, this[lkey]==null?null:Convert.ToString(this[lkey], System.Globalization.CultureInfo.InvariantCulture));
          }
        }
        // Extra names are not in Keys, so they need this second pass; only names that TrySetValue
        // has stored in UndocumentedProperties are written, each with its stored string as is.
        foreach (string key in ProviderUndocumentedPropertyList) {
          string lkey = key.ToLowerInvariant();
          if (UndocumentedProperties.ContainsKey(lkey)) {
            Utils.AppendKeyValuePair(builder, lkey, UndocumentedProperties[lkey]);
          }
        }
        string s = builder.ToString();
        return s;
      }
      set {
        // Null or empty text goes straight to the base setter, skipping CSTokenizer, since there
        // are no pairs to rebuild.
        if (string.IsNullOrEmpty(value)) {
          base.ConnectionString = value;
          return;
        }
        // The caller's text is not handed on as is: each token is re-emitted through
        // Utils.AppendKeyValuePair, so the base parser receives text written in the same format
        // the getter produces.
        System.Text.StringBuilder builder = new System.Text.StringBuilder();
        var reader = new CSTokenizer(value);
        CSToken tok;
        // Next returns null once the text is used up; tokens are appended in input order, so a key
        // given twice appears twice in the rebuilt text.
        while ((tok = reader.Next()) != null) {
          Utils.AppendKeyValuePair(builder, tok.key, tok.value);
        }
        
        // Assigning base.ConnectionString lets DbConnectionStringBuilder parse the rebuilt pairs
        // and store each through the overridden indexer, which is where unknown keys are rejected.
        base.ConnectionString = builder.ToString();
      }
    }

    /// <summary>
    /// Display key "URL"; TryGetValue and TrySetValue reach it as "url". Clear and Remove reset it
    /// to "", and the value is stored as given, with no format check in this class.
    /// </summary>
    [Category("Authentication")]
    [MyBrowsable]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The base URL for the site.")]
    [DisplayName("URL")]
    public string URL {
      get { string value = _URL; return value; }
      set {
        _URL = value;
        SetValue("URL", value);
      }
    }
    /// <summary>
    /// Reached through the indexer as "user". The neighbouring names "usedisplaynames",
    /// "usesimplenames" and "usesso" are compared as whole keys, so the shared prefix never sends
    /// one to another.
    /// </summary>
    [Category("Authentication")]
    [RefreshProperties(RefreshProperties.All)]
    [MyBrowsable]
    [DefaultValue("")]
    [Description("The SharePoint user account used to authenticate.")]
    [DisplayName("User")]
    public string User {
      get { string value = _User; return value; }
      set {
        _User = value;
        SetValue("User", value);
      }
    }
    /// <summary>
    /// PasswordPropertyText only masks the value in a property grid; the field and the base
    /// dictionary hold the same plain string as any other setting, and the ConnectionString getter
    /// writes it like the rest once set.
    /// </summary>
    [Category("Authentication")]
    [MyBrowsable]
    [PasswordPropertyText(true)]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The password used to authenticate the user.")]
    [DisplayName("Password")]
    public string Password {
      get { string value = _Password; return value; }
      set {
        _Password = value;
        SetValue("Password", value);
      }
    }
    /// <summary>
    /// Display key "Share Point Edition" splits the product name, but the indexer strips
    /// whitespace, so "SharePoint Edition", "Share Point Edition" and "sharepointedition" all reach
    /// this property. ContainsKey accepts only "SharePointEdition" and "Share Point Edition", and
    /// Remove only the latter.
    /// </summary>
    [Category("Authentication")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [MyBrowsable]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("SharePoint OnPremise")]
    [CandidateValue("SharePoint Online,SharePoint OnPremise")]
    [Description("The edition of SharePoint being used. Set either SharePoint Online or SharePoint On-Premise.")]
    [DisplayName("Share Point Edition")]
    public string SharePointEdition {
      get { string value = _SharePointEdition; return value; }
      set {
        _SharePointEdition = value;
        SetValue("Share Point Edition", value);
      }
    }
    /// <summary>
    /// The candidate list is not enforced here: the setter stores any string, so a misspelled
    /// scheme is kept and written back by the ConnectionString getter. Clear and Remove restore
    /// "NTLM", matching DefaultValue.
    /// </summary>
    [Category("Authentication")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("NTLM")]
    [CandidateValue("NTLM,BASIC,DIGEST,FORMS,NONE,NEGOTIATE,KERBEROSDELEGATION")]
    [Description("The scheme used for authenticating to SharePoint On-Premise instances. Accepted entries are NTLM, BASIC, DIGEST, FORMS, NONE, NEGOTIATE, and KERBEROSDELEGATION. NTLM is the default.")]
    [DisplayName("Auth Scheme")]
    public string AuthScheme {
      get { string value = _AuthScheme; return value; }
      set {
        _AuthScheme = value;
        SetValue("Auth Scheme", value);
      }
    }
    /// <summary>
    /// Empty by default; like the other candidate-list settings, the text is kept as given and not
    /// compared against its candidates by this class.
    /// </summary>
    [Category("SSL")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [CandidateValue("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB")]
    [Description("The type of key store containing the TLS/SSL client certificate.")]
    [DisplayName("SSL Client Cert Type")]
    public string SSLClientCertType {
      get { string value = _SSLClientCertType; return value; }
      set {
        _SSLClientCertType = value;
        SetValue("SSL Client Cert Type", value);
      }
    }
    /// <summary>
    /// MultilineStringEditor lets a property grid edit the value over several lines; the value
    /// itself is a single string in the field and in the base dictionary.
    /// </summary>
    [Category("SSL")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
    [Description("The TLS/SSL client certificate store for SSL Client Authentication (2-way SSL).")]
    [DisplayName("SSL Client Cert")]
    public string SSLClientCert {
      get { string value = _SSLClientCert; return value; }
      set {
        _SSLClientCert = value;
        SetValue("SSL Client Cert", value);
      }
    }
    /// <summary>
    /// Default "*" appears in Clear, Remove and DefaultValue; these three places must change
    /// together or a reset builder would disagree with what a property grid shows as the default.
    /// </summary>
    [Category("SSL")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("*")]
    [Description("The subject of the TLS/SSL client certificate.")]
    [DisplayName("SSL Client Cert Subject")]
    public string SSLClientCertSubject {
      get { string value = _SSLClientCertSubject; return value; }
      set {
        _SSLClientCertSubject = value;
        SetValue("SSL Client Cert Subject", value);
      }
    }
    /// <summary>
    /// Masked in a property grid like Password; Clear and Remove reset it to "".
    /// </summary>
    [Category("SSL")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [PasswordPropertyText(true)]
    [Description("The password for the TLS/SSL client certificate.")]
    [DisplayName("SSL Client Cert Password")]
    public string SSLClientCertPassword {
      get { string value = _SSLClientCertPassword; return value; }
      set {
        _SSLClientCertPassword = value;
        SetValue("SSL Client Cert Password", value);
      }
    }
    /// <summary>
    /// A bool setting: TrySetValue converts incoming values with Convert.ToBoolean, so "true" or
    /// "False" text works, a null value gives false, and text such as "1" or "yes" throws
    /// FormatException.
    /// </summary>
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .")]
    [DisplayName("Auto Cache")]
    public bool AutoCache {
      get { bool value = _AutoCache; return value; }
      set {
        _AutoCache = value;
        SetValue("Auto Cache", value);
      }
    }
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.")]
    [DisplayName("Cache Connection")]
    public string CacheConnection {
      get { string value = _CacheConnection; return value; }
      set {
        _CacheConnection = value;
        SetValue("Cache Connection", value);
      }
    }
    /// <summary>
    /// The default path keeps a literal %APPDATA% token; this class stores and returns it without
    /// expanding environment variables.
    /// </summary>
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("%APPDATA%\\CData\\SharePoint Data Provider")]
    [Description("Specifies the path to the cache when caching to a file.")]
    [DisplayName("Cache Location")]
    public string CacheLocation {
      get { string value = _CacheLocation; return value; }
      set {
        _CacheLocation = value;
        SetValue("Cache Location", value);
      }
    }
    /// <summary>
    /// Bool with default false; when never set it is absent from ConnectionString even though
    /// TryGetValue still answers false for it.
    /// </summary>
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("This property determines whether or not to cache the table metadata to a file store.")]
    [DisplayName("Cache Metadata")]
    public bool CacheMetadata {
      get { bool value = _CacheMetadata; return value; }
      set {
        _CacheMetadata = value;
        SetValue("Cache Metadata", value);
      }
    }
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The name of the provider to be used to cache data.")]
    [DisplayName("Cache Provider")]
    public string CacheProvider {
      get { string value = _CacheProvider; return value; }
      set {
        _CacheProvider = value;
        SetValue("Cache Provider", value);
      }
    }
    /// <summary>
    /// Default is the text "600", not a number; Clear, Remove and DefaultValue all hold that same
    /// string.
    /// </summary>
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("600")]
    [Description("The tolerance for stale data in the cache specified in seconds when using AutoCache .")]
    [DisplayName("Cache Tolerance")]
    public string CacheTolerance {
      get { string value = _CacheTolerance; return value; }
      set {
        _CacheTolerance = value;
        SetValue("Cache Tolerance", value);
      }
    }
    /// <summary>
    /// Default "Calculated" is itself one of the candidates; the setter does not check that later
    /// values are.
    /// </summary>
    [Category("")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("Calculated")]
    [CandidateValue("Calculated,Boolean,Date,DateTime,Double,Integer,String")]
    [Description("The data type to be used for calculated fields.")]
    [DisplayName("Calculated Data Type")]
    public string CalculatedDataType {
      get { string value = _CalculatedDataType; return value; }
      set {
        _CalculatedDataType = value;
        SetValue("Calculated Data Type", value);
      }
    }
    [Category("OAuth")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The OAuth callback URL to return to when authenticating. This value must match the callback URL you specify in your Add-In settings.")]
    [DisplayName("Callback URL")]
    public string CallbackURL {
      get { string value = _CallbackURL; return value; }
      set {
        _CallbackURL = value;
        SetValue("Callback URL", value);
      }
    }
    /// <summary>
    /// Default "0" is text; any string is stored and written back without being read as a number
    /// here.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("0")]
    [Description("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.")]
    [DisplayName("Connection Life Time")]
    public string ConnectionLifeTime {
      get { string value = _ConnectionLifeTime; return value; }
      set {
        _ConnectionLifeTime = value;
        SetValue("Connection Life Time", value);
      }
    }
    /// <summary>
    /// One of several bool settings whose default is true; because Clear assigns the field
    /// directly, a reset builder reads true here without "continue on error" appearing in
    /// ConnectionString.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(true)]
    [Description("Indicates whether or not to continue updating items in a batch after an error.")]
    [DisplayName("Continue On Error")]
    public bool ContinueOnError {
      get { bool value = _ContinueOnError; return value; }
      set {
        _ContinueOnError = value;
        SetValue("Continue On Error", value);
      }
    }
    /// <summary>
    /// Bool defaulting to true in Clear, Remove and DefaultValue; the indexer reaches it as
    /// "createidcolumns".
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(true)]
    [Description("Indicates whether or not to create supplemental ID columns for SharePoint columns that use values from information stored in other Lists.")]
    [DisplayName("Create ID Columns")]
    public bool CreateIDColumns {
      get { bool value = _CreateIDColumns; return value; }
      set {
        _CreateIDColumns = value;
        SetValue("Create ID Columns", value);
      }
    }
    /// <summary>
    /// Masked in a property grid; stored and serialized as plain text like every other string
    /// setting.
    /// </summary>
    [Category("Firewall")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [PasswordPropertyText(true)]
    [Description("A password used to authenticate to a proxy-based firewall.")]
    [DisplayName("Firewall Password")]
    public string FirewallPassword {
      get { string value = _FirewallPassword; return value; }
      set {
        _FirewallPassword = value;
        SetValue("Firewall Password", value);
      }
    }
    [Category("Firewall")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The TCP port for a proxy-based firewall.")]
    [DisplayName("Firewall Port")]
    public string FirewallPort {
      get { string value = _FirewallPort; return value; }
      set {
        _FirewallPort = value;
        SetValue("Firewall Port", value);
      }
    }
    [Category("Firewall")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The name or IP address of a proxy-based firewall.")]
    [DisplayName("Firewall Server")]
    public string FirewallServer {
      get { string value = _FirewallServer; return value; }
      set {
        _FirewallServer = value;
        SetValue("Firewall Server", value);
      }
    }
    /// <summary>
    /// Default "NONE". The indexer reaches it as "firewalltype", while Remove needs the exact
    /// display name "Firewall Type", in any letter case.
    /// </summary>
    [Category("Firewall")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("NONE")]
    [CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
    [Description("The protocol used by a proxy-based firewall.")]
    [DisplayName("Firewall Type")]
    public string FirewallType {
      get { string value = _FirewallType; return value; }
      set {
        _FirewallType = value;
        SetValue("Firewall Type", value);
      }
    }
    [Category("Firewall")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The user name to use to authenticate with a proxy-based firewall.")]
    [DisplayName("Firewall User")]
    public string FirewallUser {
      get { string value = _FirewallUser; return value; }
      set {
        _FirewallUser = value;
        SetValue("Firewall User", value);
      }
    }
    /// <summary>
    /// Default "RecursiveAll" in all three default sites; the candidate list is descriptive only
    /// and not checked by the setter.
    /// </summary>
    [Category("")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("RecursiveAll")]
    [CandidateValue("FilesOnly,FilesAndFolders,RecursiveAll")]
    [Description("An option to determine how to display folders in results. Enter either FilesOnly, FilesAndFolders, Recursive, or RecursiveAll.")]
    [DisplayName("Folder Option")]
    public string FolderOption {
      get { string value = _FolderOption; return value; }
      set {
        _FolderOption = value;
        SetValue("Folder Option", value);
      }
    }
    /// <summary>
    /// Default "OFF"; stored as text, so lowercase "off" is kept as typed rather than mapped to a
    /// candidate.
    /// </summary>
    [Category("OAuth")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("OFF")]
    [CandidateValue("OFF,GETANDREFRESH,REFRESH")]
    [Description("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.")]
    [DisplayName("Initiate OAuth")]
    public string InitiateOAuth {
      get { string value = _InitiateOAuth; return value; }
      set {
        _InitiateOAuth = value;
        SetValue("Initiate OAuth", value);
      }
    }
    [Category("Kerberos")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The Kerberos Key Distribution Center (KDC) service used to authenticate the user.")]
    [DisplayName("Kerberos KDC")]
    public string KerberosKDC {
      get { string value = _KerberosKDC; return value; }
      set {
        _KerberosKDC = value;
        SetValue("Kerberos KDC", value);
      }
    }
    [Category("Kerberos")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The Kerberos Realm used to authenticate the user with.")]
    [DisplayName("Kerberos Realm")]
    public string KerberosRealm {
      get { string value = _KerberosRealm; return value; }
      set {
        _KerberosRealm = value;
        SetValue("Kerberos Realm", value);
      }
    }
    [Category("Kerberos")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The service principal name (SPN) for the Kerberos Domain Controller.")]
    [DisplayName("Kerberos SPN")]
    public string KerberosSPN {
      get { string value = _KerberosSPN; return value; }
      set {
        _KerberosSPN = value;
        SetValue("Kerberos SPN", value);
      }
    }
    /// <summary>
    /// Matched as the whole key "location", so "Cache Location" and "OAuth Settings Location" stay
    /// separate settings. Default path keeps %APPDATA% unexpanded.
    /// </summary>
    [Category("Schema")]
    [RefreshProperties(RefreshProperties.All)]
    [Editor(typeof(FolderSelector), typeof(System.Drawing.Design.UITypeEditor))]
    [DefaultValue("%APPDATA%\\CData\\SharePoint Data Provider\\Schema")]
    [Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
    [DisplayName("Location")]
    public string Location {
      get { string value = _Location; return value; }
      set {
        _Location = value;
        SetValue("Location", value);
      }
    }
    [Category("Logging")]
    [RefreshProperties(RefreshProperties.All)]
    [Editor(typeof(FileSelector), typeof(System.Drawing.Design.UITypeEditor))]
    [DefaultValue("")]
    [Description("A path to the log file.")]
    [DisplayName("Logfile")]
    public string Logfile {
      get { string value = _Logfile; return value; }
      set {
        _Logfile = value;
        SetValue("Logfile", value);
      }
    }
    /// <summary>
    /// Default is an empty string rather than a number; empty text is stored and returned as is.
    /// </summary>
    [Category("Logging")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.")]
    [DisplayName("Max Log File Count")]
    public string MaxLogFileCount {
      get { string value = _MaxLogFileCount; return value; }
      set {
        _MaxLogFileCount = value;
        SetValue("Max Log File Count", value);
      }
    }
    /// <summary>
    /// Default "100MB" carries a unit suffix, so size settings are kept as free text here rather
    /// than converted to a number.
    /// </summary>
    [Category("Logging")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("100MB")]
    [Description("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
    [DisplayName("Max Log File Size")]
    public string MaxLogFileSize {
      get { string value = _MaxLogFileSize; return value; }
      set {
        _MaxLogFileSize = value;
        SetValue("Max Log File Size", value);
      }
    }
    /// <summary>
    /// Default "-1" is text; the indexer returns the string, not an integer.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("-1")]
    [Description("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.")]
    [DisplayName("Max Rows")]
    public string MaxRows {
      get { string value = _MaxRows; return value; }
      set {
        _MaxRows = value;
        SetValue("Max Rows", value);
      }
    }
    /// <summary>
    /// Empty by default; stored and written back as plain text once set.
    /// </summary>
    [Category("OAuth")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The access token for connecting using OAuth.")]
    [DisplayName("OAuth Access Token")]
    public string OAuthAccessToken {
      get { string value = _OAuthAccessToken; return value; }
      set {
        _OAuthAccessToken = value;
        SetValue("OAuth Access Token", value);
      }
    }
    [Category("OAuth")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The client ID assigned when you register your application with an OAuth authorization server.")]
    [DisplayName("OAuth Client Id")]
    public string OAuthClientId {
      get { string value = _OAuthClientId; return value; }
      set {
        _OAuthClientId = value;
        SetValue("OAuth Client Id", value);
      }
    }
    [Category("OAuth")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The client secret assigned when you register your application with an OAuth authorization server.")]
    [DisplayName("OAuth Client Secret")]
    public string OAuthClientSecret {
      get { string value = _OAuthClientSecret; return value; }
      set {
        _OAuthClientSecret = value;
        SetValue("OAuth Client Secret", value);
      }
    }
    /// <summary>
    /// Default path keeps %APPDATA% unexpanded; Clear, Remove and DefaultValue must carry the same
    /// literal.
    /// </summary>
    [Category("OAuth")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("%APPDATA%\\CData\\SharePoint Data Provider\\OAuthSettings.txt")]
    [Description("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.")]
    [DisplayName("OAuth Settings Location")]
    public string OAuthSettingsLocation {
      get { string value = _OAuthSettingsLocation; return value; }
      set {
        _OAuthSettingsLocation = value;
        SetValue("OAuth Settings Location", value);
      }
    }
    [Category("OAuth")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The verifier code returned from the OAuth authorization URL.")]
    [DisplayName("OAuth Verifier")]
    public string OAuthVerifier {
      get { string value = _OAuthVerifier; return value; }
      set {
        _OAuthVerifier = value;
        SetValue("OAuth Verifier", value);
      }
    }
    /// <summary>
    /// Bool defaulting to false; incoming text is parsed by Convert.ToBoolean in TrySetValue.
    /// </summary>
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("Use offline mode to get the data from the cache instead of the live source.")]
    [DisplayName("Offline")]
    public bool Offline {
      get { bool value = _Offline; return value; }
      set {
        _Offline = value;
        SetValue("Offline", value);
      }
    }
    /// <summary>
    /// Free-form string; the indexer treats it like any other documented key, and nothing here
    /// splits it into further pairs.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("These hidden properties are used only in specific use cases.")]
    [DisplayName("Other")]
    public string Other {
      get { string value = _Other; return value; }
      set {
        _Other = value;
        SetValue("Other", value);
      }
    }
    /// <summary>
    /// Round trip example: setting this to "500" stores "500" in the field and under "Page Size" in
    /// the base dictionary, and the ConnectionString getter then writes it as "page size".
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("1000")]
    [Description("The number of results to return per page of data retrieved from SharePoint.")]
    [DisplayName("Page Size")]
    public string PageSize {
      get { string value = _PageSize; return value; }
      set {
        _PageSize = value;
        SetValue("Page Size", value);
      }
    }
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The allowed idle time for a connection before it is closed.")]
    [DisplayName("Pool Idle Timeout")]
    public string PoolIdleTimeout {
      get { string value = _PoolIdleTimeout; return value; }
      set {
        _PoolIdleTimeout = value;
        SetValue("Pool Idle Timeout", value);
      }
    }
    /// <summary>
    /// Default "100" as text; PoolMinSize and PoolMaxSize are stored independently of each other.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("100")]
    [Description("The maximum connections in the pool.")]
    [DisplayName("Pool Max Size")]
    public string PoolMaxSize {
      get { string value = _PoolMaxSize; return value; }
      set {
        _PoolMaxSize = value;
        SetValue("Pool Max Size", value);
      }
    }
    /// <summary>
    /// Default "1" as text; reached through the indexer as "poolminsize".
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("1")]
    [Description("The minimum number of connections in the pool.")]
    [DisplayName("Pool Min Size")]
    public string PoolMinSize {
      get { string value = _PoolMinSize; return value; }
      set {
        _PoolMinSize = value;
        SetValue("Pool Min Size", value);
      }
    }
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The max seconds to wait for an available connection.")]
    [DisplayName("Pool Wait Time")]
    public string PoolWaitTime {
      get { string value = _PoolWaitTime; return value; }
      set {
        _PoolWaitTime = value;
        SetValue("Pool Wait Time", value);
      }
    }
    /// <summary>
    /// Default "BASIC"; the setter stores any text without matching it against the candidates.
    /// </summary>
    [Category("Proxy")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("BASIC")]
    [CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]
    [Description("The authentication type to use to authenticate to the ProxyServer proxy.")]
    [DisplayName("Proxy Auth Scheme")]
    public string ProxyAuthScheme {
      get { string value = _ProxyAuthScheme; return value; }
      set {
        _ProxyAuthScheme = value;
        SetValue("Proxy Auth Scheme", value);
      }
    }
    /// <summary>
    /// Bool defaulting to true; a reset builder reads true here without the key appearing in
    /// ConnectionString.
    /// </summary>
    [Category("Proxy")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(true)]
    [Description("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.")]
    [DisplayName("Proxy Auto Detect")]
    public bool ProxyAutoDetect {
      get { bool value = _ProxyAutoDetect; return value; }
      set {
        _ProxyAutoDetect = value;
        SetValue("Proxy Auto Detect", value);
      }
    }
    [Category("Proxy")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .")]
    [DisplayName("Proxy Exceptions")]
    public string ProxyExceptions {
      get { string value = _ProxyExceptions; return value; }
      set {
        _ProxyExceptions = value;
        SetValue("Proxy Exceptions", value);
      }
    }
    [Category("Proxy")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [PasswordPropertyText(true)]
    [Description("A password to be used to authenticate to the ProxyServer proxy.")]
    [DisplayName("Proxy Password")]
    public string ProxyPassword {
      get { string value = _ProxyPassword; return value; }
      set {
        _ProxyPassword = value;
        SetValue("Proxy Password", value);
      }
    }
    /// <summary>
    /// Default "80" is text; the indexer returns the string, not a port number.
    /// </summary>
    [Category("Proxy")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("80")]
    [Description("The TCP port the ProxyServer proxy is running on.")]
    [DisplayName("Proxy Port")]
    public string ProxyPort {
      get { string value = _ProxyPort; return value; }
      set {
        _ProxyPort = value;
        SetValue("Proxy Port", value);
      }
    }
    [Category("Proxy")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The hostname or IP address of a proxy to route HTTP traffic through.")]
    [DisplayName("Proxy Server")]
    public string ProxyServer {
      get { string value = _ProxyServer; return value; }
      set {
        _ProxyServer = value;
        SetValue("Proxy Server", value);
      }
    }
    /// <summary>
    /// Default "AUTO"; reached through the indexer as "proxyssltype".
    /// </summary>
    [Category("Proxy")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("AUTO")]
    [CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
    [Description("The SSL type to use when connecting to the ProxyServer proxy.")]
    [DisplayName("Proxy SSL Type")]
    public string ProxySSLType {
      get { string value = _ProxySSLType; return value; }
      set {
        _ProxySSLType = value;
        SetValue("Proxy SSL Type", value);
      }
    }
    [Category("Proxy")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("A user name to be used to authenticate to the ProxyServer proxy.")]
    [DisplayName("Proxy User")]
    public string ProxyUser {
      get { string value = _ProxyUser; return value; }
      set {
        _ProxyUser = value;
        SetValue("Proxy User", value);
      }
    }
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("This property indicates whether or not to include pseudo columns as columns to the table.")]
    [DisplayName("Pseudo Columns")]
    public string PseudoColumns {
      get { string value = _PseudoColumns; return value; }
      set {
        _PseudoColumns = value;
        SetValue("Pseudo Columns", value);
      }
    }
    /// <summary>
    /// Bool defaulting to false; the indexer key "readonly" matches only this setting.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("You can use this property to enforce read-only access to SharePoint from the provider.")]
    [DisplayName("Readonly")]
    public bool Readonly {
      get { bool value = _Readonly; return value; }
      set {
        _Readonly = value;
        SetValue("Readonly", value);
      }
    }
    /// <summary>
    /// Display key "RTK"; Clear and Remove reset it to "", and the indexer matches "rtk" in any
    /// case.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The runtime key used for licensing.")]
    [DisplayName("RTK")]
    public string RTK {
      get { string value = _RTK; return value; }
      set {
        _RTK = value;
        SetValue("RTK", value);
      }
    }
    /// <summary>
    /// Default "SOAP"; reached through the indexer as "schema", and the setter keeps any text
    /// given.
    /// </summary>
    [Category("Schema")]
    [TypeConverter(typeof(SharePointConnectionStringBuilderConverter))]
    [MyBrowsable]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("SOAP")]
    [CandidateValue("REST,SOAP")]
    [Description("The type of schema to use.")]
    [DisplayName("Schema")]
    public string Schema {
      get { string value = _Schema; return value; }
      set {
        _Schema = value;
        SetValue("Schema", value);
      }
    }
    /// <summary>
    /// Bool defaulting to false; text values go through Convert.ToBoolean in TrySetValue.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("Boolean determining if hidden columns should be shown or not. If false, all hidden columns will be removed from the column listing.")]
    [DisplayName("Show Hidden Columns")]
    public bool ShowHiddenColumns {
      get { bool value = _ShowHiddenColumns; return value; }
      set {
        _ShowHiddenColumns = value;
        SetValue("Show Hidden Columns", value);
      }
    }
    /// <summary>
    /// Bool defaulting to true in Clear, Remove and DefaultValue.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(true)]
    [Description("Boolean determining if predefined columns should be shown or not. If false, all columns derived from a base type will be removed from the column listing.")]
    [DisplayName("Show Predefined Columns")]
    public bool ShowPredefinedColumns {
      get { bool value = _ShowPredefinedColumns; return value; }
      set {
        _ShowPredefinedColumns = value;
        SetValue("Show Predefined Columns", value);
      }
    }
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("Indicate whether to display the view of list versions. Such as ListA_Versions.")]
    [DisplayName("Show Version Views")]
    public bool ShowVersionViews {
      get { bool value = _ShowVersionViews; return value; }
      set {
        _ShowVersionViews = value;
        SetValue("Show Version Views", value);
      }
    }
    /// <summary>
    /// MultilineStringEditor applies in a property grid; the value is kept as one string.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
    [Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
    [DisplayName("SSL Server Cert")]
    public string SSLServerCert {
      get { string value = _SSLServerCert; return value; }
      set {
        _SSLServerCert = value;
        SetValue("SSL Server Cert", value);
      }
    }
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The domain of the user when using single sign-on (SSO).")]
    [DisplayName("SSO Domain")]
    public string SSODomain {
      get { string value = _SSODomain; return value; }
      set {
        _SSODomain = value;
        SetValue("SSO Domain", value);
      }
    }
    /// <summary>
    /// Display key "STSURL" has no spaces, so Remove matches only "STSURL" in any case, while the
    /// indexer also accepts "STS URL" after whitespace is stripped.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The URL of the security token service (STS) when using single sign-on (SSO).")]
    [DisplayName("STSURL")]
    public string STSURL {
      get { string value = _STSURL; return value; }
      set {
        _STSURL = value;
        SetValue("STSURL", value);
      }
    }
    /// <summary>
    /// Bool defaulting to true; a reset builder reads true here without the key being written to
    /// ConnectionString.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(true)]
    [Description("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.")]
    [DisplayName("Support Enhanced SQL")]
    public bool SupportEnhancedSQL {
      get { bool value = _SupportEnhancedSQL; return value; }
      set {
        _SupportEnhancedSQL = value;
        SetValue("Support Enhanced SQL", value);
      }
    }
    /// <summary>
    /// Kept as one string exactly as given; nothing in this class splits or trims the listed names.
    /// </summary>
    [Category("Schema")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.")]
    [DisplayName("Tables")]
    public string Tables {
      get { string value = _Tables; return value; }
      set {
        _Tables = value;
        SetValue("Tables", value);
      }
    }
    /// <summary>
    /// Default "60" as text; the indexer returns that string on a new builder.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("60")]
    [Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
    [DisplayName("Timeout")]
    public string Timeout {
      get { string value = _Timeout; return value; }
      set {
        _Timeout = value;
        SetValue("Timeout", value);
      }
    }
    /// <summary>
    /// Bool defaulting to false; "Use Connection Pooling" is the only form Remove accepts.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("This property enables connection pooling.")]
    [DisplayName("Use Connection Pooling")]
    public bool UseConnectionPooling {
      get { bool value = _UseConnectionPooling; return value; }
      set {
        _UseConnectionPooling = value;
        SetValue("Use Connection Pooling", value);
      }
    }
    /// <summary>
    /// Bool defaulting to true in all three default sites.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(true)]
    [Description("Boolean determining if the display names for the columns should be used instead of the API names.")]
    [DisplayName("Use Display Names")]
    public bool UseDisplayNames {
      get { bool value = _UseDisplayNames; return value; }
      set {
        _UseDisplayNames = value;
        SetValue("Use Display Names", value);
      }
    }
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("Boolean determining if simple names should be used for tables and columns.")]
    [DisplayName("Use Simple Names")]
    public bool UseSimpleNames {
      get { bool value = _UseSimpleNames; return value; }
      set {
        _UseSimpleNames = value;
        SetValue("Use Simple Names", value);
      }
    }
    /// <summary>
    /// Bool defaulting to false; indexer key "usesso".
    /// </summary>
    [Category("Authentication")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("Whether or not to use single sign-on (SSO) to authenticate to SharePoint Online.")]
    [DisplayName("Use SSO")]
    public bool UseSSO {
      get { bool value = _UseSSO; return value; }
      set {
        _UseSSO = value;
        SetValue("Use SSO", value);
      }
    }
    /// <summary>
    /// Default "1" as text; stored unchanged whatever is given.
    /// </summary>
    [Category("Logging")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("1")]
    [Description("The verbosity level that determines the amount of detail included in the log file.")]
    [DisplayName("Verbosity")]
    public string Verbosity {
      get { string value = _Verbosity; return value; }
      set {
        _Verbosity = value;
        SetValue("Verbosity", value);
      }
    }
    /// <summary>
    /// Like Tables, kept as one string exactly as given.
    /// </summary>
    [Category("Schema")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.")]
    [DisplayName("Views")]
    public string Views {
      get { string value = _Views; return value; }
      set {
        _Views = value;
        SetValue("Views", value);
      }
    }
    /// <summary>
    /// Both directions go through the whitespace-stripping, case-insensitive matching of
    /// TryGetValue and TrySetValue, so this["Page Size"], this["pagesize"] and this["PAGE SIZE"]
    /// name the same setting.
    /// </summary>
    public override object this[string key] {
      // Unknown keys throw instead of returning null; a documented key that was never set still
      // returns its typed default, for example this["timeout"] on a new builder returns "60".
      get {
        object value = null;
        if (TryGetValue(key, out value)) {
          return value;
        }
        throw InvalidKeyword(key);
      }
      set {
        // A false result means no branch matched; the exception message quotes the key as the
        // caller gave it, since TrySetValue normalized only its own copy.
        if (!TrySetValue(key, value)) {
          throw InvalidKeyword(key);
        }
      }
    }

    /// <summary>
    /// Resets without going through the property setters, so no default is recorded in the base
    /// dictionary and the ConnectionString getter returns empty text afterwards. Keys and the list
    /// of extra names are left alone because they do not depend on any value.
    /// </summary>
    public override void Clear() {
      // Emptying the base dictionary first means ShouldSerialize is false for every key once the
      // fields below are reset.
      base.Clear();
      _AuthScheme = "NTLM";
      _AutoCache = false;
      _CacheConnection = "";
      _CacheLocation = @"%APPDATA%\CData\SharePoint Data Provider";
      _CacheMetadata = false;
      _CacheProvider = "";
      _CacheTolerance = "600";
      _CalculatedDataType = "Calculated";
      _CallbackURL = "";
      _ConnectionLifeTime = "0";
      _ContinueOnError = true;
      _CreateIDColumns = true;
      _FirewallPassword = "";
      _FirewallPort = "";
      _FirewallServer = "";
      _FirewallType = "NONE";
      _FirewallUser = "";
      _FolderOption = "RecursiveAll";
      _InitiateOAuth = "OFF";
      _KerberosKDC = "";
      _KerberosRealm = "";
      _KerberosSPN = "";
      _Location = @"%APPDATA%\CData\SharePoint Data Provider\Schema";
      _Logfile = "";
      _MaxLogFileCount = "";
      _MaxLogFileSize = "100MB";
      _MaxRows = "-1";
      _OAuthAccessToken = "";
      _OAuthClientId = "";
      _OAuthClientSecret = "";
      _OAuthSettingsLocation = @"%APPDATA%\CData\SharePoint Data Provider\OAuthSettings.txt";
      _OAuthVerifier = "";
      _Offline = false;
      _Other = "";
      _PageSize = "1000";
      _Password = "";
      _PoolIdleTimeout = "";
      _PoolMaxSize = "100";
      _PoolMinSize = "1";
      _PoolWaitTime = "";
      _ProxyAuthScheme = "BASIC";
      _ProxyAutoDetect = true;
      _ProxyExceptions = "";
      _ProxyPassword = "";
      _ProxyPort = "80";
      _ProxyServer = "";
      _ProxySSLType = "AUTO";
      _ProxyUser = "";
      _PseudoColumns = "";
      _Readonly = false;
      _RTK = "";
      _Schema = "SOAP";
      _SharePointEdition = "SharePoint OnPremise";
      _ShowHiddenColumns = false;
      _ShowPredefinedColumns = true;
      _ShowVersionViews = false;
      _SSLClientCert = "";
      _SSLClientCertPassword = "";
      _SSLClientCertSubject = "*";
      _SSLClientCertType = "";
      _SSLServerCert = "";
      _SSODomain = "";
      _STSURL = "";
      _SupportEnhancedSQL = true;
      _Tables = "";
      _Timeout = "60";
      _URL = "";
      _UseConnectionPooling = false;
      _UseDisplayNames = true;
      _User = "";
      _UseSimpleNames = false;
      _UseSSO = false;
      _Verbosity = "1";
      _Views = "";
      // Dropping the dictionary clears every extra value; UndocumentedProperties creates a fresh
      // empty one on next access.
      _undocumentedProperties = null;
    }

    /// <summary>
    /// Unlike the base implementation, returns the fixed list of all documented display names
    /// rather than the keys currently holding values; it omits extra and _persist_ names. Its order
    /// sets the order of pairs in the ConnectionString getter.
    /// </summary>
    public override ICollection Keys {
      get {
        if (_validKeyWords == null) {
          List<string> keys = new List<string>();
          keys.Add("Auth Scheme");
          keys.Add("Auto Cache");
          keys.Add("Cache Connection");
          keys.Add("Cache Location");
          keys.Add("Cache Metadata");
          keys.Add("Cache Provider");
          keys.Add("Cache Tolerance");
          keys.Add("Calculated Data Type");
          keys.Add("Callback URL");
          keys.Add("Connection Life Time");
          keys.Add("Continue On Error");
          keys.Add("Create ID Columns");
          keys.Add("Firewall Password");
          keys.Add("Firewall Port");
          keys.Add("Firewall Server");
          keys.Add("Firewall Type");
          keys.Add("Firewall User");
          keys.Add("Folder Option");
          keys.Add("Initiate OAuth");
          keys.Add("Kerberos KDC");
          keys.Add("Kerberos Realm");
          keys.Add("Kerberos SPN");
          keys.Add("Location");
          keys.Add("Logfile");
          keys.Add("Max Log File Count");
          keys.Add("Max Log File Size");
          keys.Add("Max Rows");
          keys.Add("OAuth Access Token");
          keys.Add("OAuth Client Id");
          keys.Add("OAuth Client Secret");
          keys.Add("OAuth Settings Location");
          keys.Add("OAuth Verifier");
          keys.Add("Offline");
          keys.Add("Other");
          keys.Add("Page Size");
          keys.Add("Password");
          keys.Add("Pool Idle Timeout");
          keys.Add("Pool Max Size");
          keys.Add("Pool Min Size");
          keys.Add("Pool Wait Time");
          keys.Add("Proxy Auth Scheme");
          keys.Add("Proxy Auto Detect");
          keys.Add("Proxy Exceptions");
          keys.Add("Proxy Password");
          keys.Add("Proxy Port");
          keys.Add("Proxy Server");
          keys.Add("Proxy SSL Type");
          keys.Add("Proxy User");
          keys.Add("Pseudo Columns");
          keys.Add("Readonly");
          keys.Add("RTK");
          keys.Add("Schema");
          keys.Add("Share Point Edition");
          keys.Add("Show Hidden Columns");
          keys.Add("Show Predefined Columns");
          keys.Add("Show Version Views");
          keys.Add("SSL Client Cert");
          keys.Add("SSL Client Cert Password");
          keys.Add("SSL Client Cert Subject");
          keys.Add("SSL Client Cert Type");
          keys.Add("SSL Server Cert");
          keys.Add("SSO Domain");
          keys.Add("STSURL");
          keys.Add("Support Enhanced SQL");
          keys.Add("Tables");
          keys.Add("Timeout");
          keys.Add("URL");
          keys.Add("Use Connection Pooling");
          keys.Add("Use Display Names");
          keys.Add("User");
          keys.Add("Use Simple Names");
          keys.Add("Use SSO");
          keys.Add("Verbosity");
          keys.Add("Views");
          // Wrapped read-only so callers cannot change the cached list returned by later calls.
          _validKeyWords = new ReadOnlyCollection<string>(keys.ToArray());
        }
        return _validKeyWords;
      }
    }

    /// <summary>
    /// Matches only the spaced display names, case-insensitively, not the compact forms ContainsKey
    /// accepts: Remove("auth scheme") resets AuthScheme to "NTLM" and returns true, while
    /// Remove("AuthScheme") returns false and changes nothing. Each default reset here must equal
    /// the one in Clear.
    /// </summary>
    public override bool Remove(string key) {
      // base.Remove runs only after the name matches, and the field is reset only when the base
      // dictionary really held the key; a known but unset key falls through to the final false.
      if(_comparer.Compare(key, "Auth Scheme") == 0 && base.Remove(key)){
        _AuthScheme = "NTLM";
        return true;
      }
      if(_comparer.Compare(key, "Auto Cache") == 0 && base.Remove(key)){
        _AutoCache = false;
        return true;
      }
      if(_comparer.Compare(key, "Cache Connection") == 0 && base.Remove(key)){
        _CacheConnection = "";
        return true;
      }
      if(_comparer.Compare(key, "Cache Location") == 0 && base.Remove(key)){
        _CacheLocation = @"%APPDATA%\CData\SharePoint Data Provider";
        return true;
      }
      if(_comparer.Compare(key, "Cache Metadata") == 0 && base.Remove(key)){
        _CacheMetadata = false;
        return true;
      }
      if(_comparer.Compare(key, "Cache Provider") == 0 && base.Remove(key)){
        _CacheProvider = "";
        return true;
      }
      if(_comparer.Compare(key, "Cache Tolerance") == 0 && base.Remove(key)){
        _CacheTolerance = "600";
        return true;
      }
      if(_comparer.Compare(key, "Calculated Data Type") == 0 && base.Remove(key)){
        _CalculatedDataType = "Calculated";
        return true;
      }
      if(_comparer.Compare(key, "Callback URL") == 0 && base.Remove(key)){
        _CallbackURL = "";
        return true;
      }
      if(_comparer.Compare(key, "Connection Life Time") == 0 && base.Remove(key)){
        _ConnectionLifeTime = "0";
        return true;
      }
      if(_comparer.Compare(key, "Continue On Error") == 0 && base.Remove(key)){
        _ContinueOnError = true;
        return true;
      }
      if(_comparer.Compare(key, "Create ID Columns") == 0 && base.Remove(key)){
        _CreateIDColumns = true;
        return true;
      }
      if(_comparer.Compare(key, "Firewall Password") == 0 && base.Remove(key)){
        _FirewallPassword = "";
        return true;
      }
      if(_comparer.Compare(key, "Firewall Port") == 0 && base.Remove(key)){
        _FirewallPort = "";
        return true;
      }
      if(_comparer.Compare(key, "Firewall Server") == 0 && base.Remove(key)){
        _FirewallServer = "";
        return true;
      }
      if(_comparer.Compare(key, "Firewall Type") == 0 && base.Remove(key)){
        _FirewallType = "NONE";
        return true;
      }
      if(_comparer.Compare(key, "Firewall User") == 0 && base.Remove(key)){
        _FirewallUser = "";
        return true;
      }
      if(_comparer.Compare(key, "Folder Option") == 0 && base.Remove(key)){
        _FolderOption = "RecursiveAll";
        return true;
      }
      if(_comparer.Compare(key, "Initiate OAuth") == 0 && base.Remove(key)){
        _InitiateOAuth = "OFF";
        return true;
      }
      if(_comparer.Compare(key, "Kerberos KDC") == 0 && base.Remove(key)){
        _KerberosKDC = "";
        return true;
      }
      if(_comparer.Compare(key, "Kerberos Realm") == 0 && base.Remove(key)){
        _KerberosRealm = "";
        return true;
      }
      if(_comparer.Compare(key, "Kerberos SPN") == 0 && base.Remove(key)){
        _KerberosSPN = "";
        return true;
      }
      if(_comparer.Compare(key, "Location") == 0 && base.Remove(key)){
        _Location = @"%APPDATA%\CData\SharePoint Data Provider\Schema";
        return true;
      }
      if(_comparer.Compare(key, "Logfile") == 0 && base.Remove(key)){
        _Logfile = "";
        return true;
      }
      if(_comparer.Compare(key, "Max Log File Count") == 0 && base.Remove(key)){
        _MaxLogFileCount = "";
        return true;
      }
      if(_comparer.Compare(key, "Max Log File Size") == 0 && base.Remove(key)){
        _MaxLogFileSize = "100MB";
        return true;
      }
      if(_comparer.Compare(key, "Max Rows") == 0 && base.Remove(key)){
        _MaxRows = "-1";
        return true;
      }
      if(_comparer.Compare(key, "OAuth Access Token") == 0 && base.Remove(key)){
        _OAuthAccessToken = "";
        return true;
      }
      if(_comparer.Compare(key, "OAuth Client Id") == 0 && base.Remove(key)){
        _OAuthClientId = "";
        return true;
      }
      if(_comparer.Compare(key, "OAuth Client Secret") == 0 && base.Remove(key)){
        _OAuthClientSecret = "";
        return true;
      }
      if(_comparer.Compare(key, "OAuth Settings Location") == 0 && base.Remove(key)){
        _OAuthSettingsLocation = @"%APPDATA%\CData\SharePoint Data Provider\OAuthSettings.txt";
        return true;
      }
      if(_comparer.Compare(key, "OAuth Verifier") == 0 && base.Remove(key)){
        _OAuthVerifier = "";
        return true;
      }
      if(_comparer.Compare(key, "Offline") == 0 && base.Remove(key)){
        _Offline = false;
        return true;
      }
      if(_comparer.Compare(key, "Other") == 0 && base.Remove(key)){
        _Other = "";
        return true;
      }
      if(_comparer.Compare(key, "Page Size") == 0 && base.Remove(key)){
        _PageSize = "1000";
        return true;
      }
      if(_comparer.Compare(key, "Password") == 0 && base.Remove(key)){
        _Password = "";
        return true;
      }
      if(_comparer.Compare(key, "Pool Idle Timeout") == 0 && base.Remove(key)){
        _PoolIdleTimeout = "";
        return true;
      }
      if(_comparer.Compare(key, "Pool Max Size") == 0 && base.Remove(key)){
        _PoolMaxSize = "100";
        return true;
      }
      if(_comparer.Compare(key, "Pool Min Size") == 0 && base.Remove(key)){
        _PoolMinSize = "1";
        return true;
      }
      if(_comparer.Compare(key, "Pool Wait Time") == 0 && base.Remove(key)){
        _PoolWaitTime = "";
        return true;
      }
      if(_comparer.Compare(key, "Proxy Auth Scheme") == 0 && base.Remove(key)){
        _ProxyAuthScheme = "BASIC";
        return true;
      }
      if(_comparer.Compare(key, "Proxy Auto Detect") == 0 && base.Remove(key)){
        _ProxyAutoDetect = true;
        return true;
      }
      if(_comparer.Compare(key, "Proxy Exceptions") == 0 && base.Remove(key)){
        _ProxyExceptions = "";
        return true;
      }
      if(_comparer.Compare(key, "Proxy Password") == 0 && base.Remove(key)){
        _ProxyPassword = "";
        return true;
      }
      if(_comparer.Compare(key, "Proxy Port") == 0 && base.Remove(key)){
        _ProxyPort = "80";
        return true;
      }
      if(_comparer.Compare(key, "Proxy Server") == 0 && base.Remove(key)){
        _ProxyServer = "";
        return true;
      }
      if(_comparer.Compare(key, "Proxy SSL Type") == 0 && base.Remove(key)){
        _ProxySSLType = "AUTO";
        return true;
      }
      if(_comparer.Compare(key, "Proxy User") == 0 && base.Remove(key)){
        _ProxyUser = "";
        return true;
      }
      if(_comparer.Compare(key, "Pseudo Columns") == 0 && base.Remove(key)){
        _PseudoColumns = "";
        return true;
      }
      if(_comparer.Compare(key, "Readonly") == 0 && base.Remove(key)){
        _Readonly = false;
        return true;
      }
      if(_comparer.Compare(key, "RTK") == 0 && base.Remove(key)){
        _RTK = "";
        return true;
      }
      if(_comparer.Compare(key, "Schema") == 0 && base.Remove(key)){
        _Schema = "SOAP";
        return true;
      }
      if(_comparer.Compare(key, "Share Point Edition") == 0 && base.Remove(key)){
        _SharePointEdition = "SharePoint OnPremise";
        return true;
      }
      if(_comparer.Compare(key, "Show Hidden Columns") == 0 && base.Remove(key)){
        _ShowHiddenColumns = false;
        return true;
      }
      if(_comparer.Compare(key, "Show Predefined Columns") == 0 && base.Remove(key)){
        _ShowPredefinedColumns = true;
        return true;
      }
      if(_comparer.Compare(key, "Show Version Views") == 0 && base.Remove(key)){
        _ShowVersionViews = false;
        return true;
      }
      if(_comparer.Compare(key, "SSL Client Cert") == 0 && base.Remove(key)){
        _SSLClientCert = "";
        return true;
      }
      if(_comparer.Compare(key, "SSL Client Cert Password") == 0 && base.Remove(key)){
        _SSLClientCertPassword = "";
        return true;
      }
      if(_comparer.Compare(key, "SSL Client Cert Subject") == 0 && base.Remove(key)){
        _SSLClientCertSubject = "*";
        return true;
      }
      if(_comparer.Compare(key, "SSL Client Cert Type") == 0 && base.Remove(key)){
        _SSLClientCertType = "";
        return true;
      }
      if(_comparer.Compare(key, "SSL Server Cert") == 0 && base.Remove(key)){
        _SSLServerCert = "";
        return true;
      }
      if(_comparer.Compare(key, "SSO Domain") == 0 && base.Remove(key)){
        _SSODomain = "";
        return true;
      }
      if(_comparer.Compare(key, "STSURL") == 0 && base.Remove(key)){
        _STSURL = "";
        return true;
      }
      if(_comparer.Compare(key, "Support Enhanced SQL") == 0 && base.Remove(key)){
        _SupportEnhancedSQL = true;
        return true;
      }
      if(_comparer.Compare(key, "Tables") == 0 && base.Remove(key)){
        _Tables = "";
        return true;
      }
      if(_comparer.Compare(key, "Timeout") == 0 && base.Remove(key)){
        _Timeout = "60";
        return true;
      }
      if(_comparer.Compare(key, "URL") == 0 && base.Remove(key)){
        _URL = "";
        return true;
      }
      if(_comparer.Compare(key, "Use Connection Pooling") == 0 && base.Remove(key)){
        _UseConnectionPooling = false;
        return true;
      }
      if(_comparer.Compare(key, "Use Display Names") == 0 && base.Remove(key)){
        _UseDisplayNames = true;
        return true;
      }
      if(_comparer.Compare(key, "User") == 0 && base.Remove(key)){
        _User = "";
        return true;
      }
      if(_comparer.Compare(key, "Use Simple Names") == 0 && base.Remove(key)){
        _UseSimpleNames = false;
        return true;
      }
      if(_comparer.Compare(key, "Use SSO") == 0 && base.Remove(key)){
        _UseSSO = false;
        return true;
      }
      if(_comparer.Compare(key, "Verbosity") == 0 && base.Remove(key)){
        _Verbosity = "1";
        return true;
      }
      if(_comparer.Compare(key, "Views") == 0 && base.Remove(key)){
        _Views = "";
        return true;
      }
      // Reached for any unmatched name, including extra names, which this method does not take out
      // of UndocumentedProperties.
      return false;
    }

    /// <summary>
    /// Reports whether a keyword is supported, not whether it holds a value: every documented name,
    /// compact or spaced, returns true even on a new builder. Unlike TryGetValue it does not strip
    /// whitespace, so "Page  Size" with two spaces returns false here yet works with the indexer.
    /// </summary>
    public override bool ContainsKey(string keyword) {
      if (_comparer.Compare(keyword, "AuthScheme") == 0 || _comparer.Compare(keyword, "Auth Scheme") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "AutoCache") == 0 || _comparer.Compare(keyword, "Auto Cache") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "CacheConnection") == 0 || _comparer.Compare(keyword, "Cache Connection") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "CacheLocation") == 0 || _comparer.Compare(keyword, "Cache Location") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "CacheMetadata") == 0 || _comparer.Compare(keyword, "Cache Metadata") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "CacheProvider") == 0 || _comparer.Compare(keyword, "Cache Provider") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "CacheTolerance") == 0 || _comparer.Compare(keyword, "Cache Tolerance") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "CalculatedDataType") == 0 || _comparer.Compare(keyword, "Calculated Data Type") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "CallbackURL") == 0 || _comparer.Compare(keyword, "Callback URL") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ConnectionLifeTime") == 0 || _comparer.Compare(keyword, "Connection Life Time") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ContinueOnError") == 0 || _comparer.Compare(keyword, "Continue On Error") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "CreateIDColumns") == 0 || _comparer.Compare(keyword, "Create ID Columns") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "FirewallPassword") == 0 || _comparer.Compare(keyword, "Firewall Password") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "FirewallPort") == 0 || _comparer.Compare(keyword, "Firewall Port") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "FirewallServer") == 0 || _comparer.Compare(keyword, "Firewall Server") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "FirewallType") == 0 || _comparer.Compare(keyword, "Firewall Type") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "FirewallUser") == 0 || _comparer.Compare(keyword, "Firewall User") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "FolderOption") == 0 || _comparer.Compare(keyword, "Folder Option") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "InitiateOAuth") == 0 || _comparer.Compare(keyword, "Initiate OAuth") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "KerberosKDC") == 0 || _comparer.Compare(keyword, "Kerberos KDC") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "KerberosRealm") == 0 || _comparer.Compare(keyword, "Kerberos Realm") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "KerberosSPN") == 0 || _comparer.Compare(keyword, "Kerberos SPN") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Location") == 0 || _comparer.Compare(keyword, "Location") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Logfile") == 0 || _comparer.Compare(keyword, "Logfile") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "MaxLogFileCount") == 0 || _comparer.Compare(keyword, "Max Log File Count") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "MaxLogFileSize") == 0 || _comparer.Compare(keyword, "Max Log File Size") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "MaxRows") == 0 || _comparer.Compare(keyword, "Max Rows") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "OAuthAccessToken") == 0 || _comparer.Compare(keyword, "OAuth Access Token") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "OAuthClientId") == 0 || _comparer.Compare(keyword, "OAuth Client Id") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "OAuthClientSecret") == 0 || _comparer.Compare(keyword, "OAuth Client Secret") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "OAuthSettingsLocation") == 0 || _comparer.Compare(keyword, "OAuth Settings Location") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "OAuthVerifier") == 0 || _comparer.Compare(keyword, "OAuth Verifier") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Offline") == 0 || _comparer.Compare(keyword, "Offline") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Other") == 0 || _comparer.Compare(keyword, "Other") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "PageSize") == 0 || _comparer.Compare(keyword, "Page Size") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Password") == 0 || _comparer.Compare(keyword, "Password") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "PoolIdleTimeout") == 0 || _comparer.Compare(keyword, "Pool Idle Timeout") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "PoolMaxSize") == 0 || _comparer.Compare(keyword, "Pool Max Size") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "PoolMinSize") == 0 || _comparer.Compare(keyword, "Pool Min Size") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "PoolWaitTime") == 0 || _comparer.Compare(keyword, "Pool Wait Time") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ProxyAuthScheme") == 0 || _comparer.Compare(keyword, "Proxy Auth Scheme") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ProxyAutoDetect") == 0 || _comparer.Compare(keyword, "Proxy Auto Detect") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ProxyExceptions") == 0 || _comparer.Compare(keyword, "Proxy Exceptions") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ProxyPassword") == 0 || _comparer.Compare(keyword, "Proxy Password") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ProxyPort") == 0 || _comparer.Compare(keyword, "Proxy Port") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ProxyServer") == 0 || _comparer.Compare(keyword, "Proxy Server") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ProxySSLType") == 0 || _comparer.Compare(keyword, "Proxy SSL Type") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ProxyUser") == 0 || _comparer.Compare(keyword, "Proxy User") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "PseudoColumns") == 0 || _comparer.Compare(keyword, "Pseudo Columns") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Readonly") == 0 || _comparer.Compare(keyword, "Readonly") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "RTK") == 0 || _comparer.Compare(keyword, "RTK") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Schema") == 0 || _comparer.Compare(keyword, "Schema") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "SharePointEdition") == 0 || _comparer.Compare(keyword, "Share Point Edition") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ShowHiddenColumns") == 0 || _comparer.Compare(keyword, "Show Hidden Columns") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ShowPredefinedColumns") == 0 || _comparer.Compare(keyword, "Show Predefined Columns") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "ShowVersionViews") == 0 || _comparer.Compare(keyword, "Show Version Views") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "SSLClientCert") == 0 || _comparer.Compare(keyword, "SSL Client Cert") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "SSLClientCertPassword") == 0 || _comparer.Compare(keyword, "SSL Client Cert Password") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "SSLClientCertSubject") == 0 || _comparer.Compare(keyword, "SSL Client Cert Subject") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "SSLClientCertType") == 0 || _comparer.Compare(keyword, "SSL Client Cert Type") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "SSLServerCert") == 0 || _comparer.Compare(keyword, "SSL Server Cert") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "SSODomain") == 0 || _comparer.Compare(keyword, "SSO Domain") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "STSURL") == 0 || _comparer.Compare(keyword, "STSURL") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "SupportEnhancedSQL") == 0 || _comparer.Compare(keyword, "Support Enhanced SQL") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Tables") == 0 || _comparer.Compare(keyword, "Tables") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Timeout") == 0 || _comparer.Compare(keyword, "Timeout") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "URL") == 0 || _comparer.Compare(keyword, "URL") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "UseConnectionPooling") == 0 || _comparer.Compare(keyword, "Use Connection Pooling") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "UseDisplayNames") == 0 || _comparer.Compare(keyword, "Use Display Names") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "User") == 0 || _comparer.Compare(keyword, "User") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "UseSimpleNames") == 0 || _comparer.Compare(keyword, "Use Simple Names") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "UseSSO") == 0 || _comparer.Compare(keyword, "Use SSO") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Verbosity") == 0 || _comparer.Compare(keyword, "Verbosity") == 0) {
        return true;
      }
      else if (_comparer.Compare(keyword, "Views") == 0 || _comparer.Compare(keyword, "Views") == 0) {
        return true;
      }
      // Any other name is looked up in the base dictionary, which holds the display names written
      // by SetValue.
      return base.ContainsKey(keyword);
    }

    /// <summary>
    /// Builds the exception without throwing it; the indexer getter and setter throw the result.
    /// </summary>
    private Exception InvalidKeyword(string keyword) {
      return new ArgumentException(String.Format("Keyword not supported: '{0}'", keyword));
    }

    /// <summary>
    /// Shared across instances; matches any run of whitespace, tabs included, so "Auth\tScheme" and
    /// "Auth Scheme" normalize alike.
    /// </summary>
    static Regex regex = new Regex(@"\s+");
    /// <summary>
    /// Records the explicit setting in the base dictionary under its display name, such as "Page
    /// Size", storing text; a bool true becomes "True". A null value is handed to the base indexer
    /// as null rather than converted.
    /// </summary>
    private void SetValue(string key, object value) {
      base[key] = value == null ? null : Convert.ToString(value);
    }

    /// <summary>
    /// Returns the typed value from the property getters (bool settings boxed as bool), not the
    /// string in the base dictionary, so it also answers for settings never set. Example: "Auth
    /// Scheme" becomes "authscheme" and matches the first branch, yielding "NTLM" on a new builder.
    /// </summary>
    public override bool TryGetValue(string key, out object value) {
      // Normalization happens before any comparison, so every literal below is lowercase with no
      // spaces; a new branch must use that form or it can never match.
      key = regex.Replace(key, String.Empty).ToLowerInvariant();
      value = null;
      if (_comparer.Compare(key, "authscheme")==0) {
        value = AuthScheme; return true;
      }
      else if (_comparer.Compare(key, "autocache")==0) {
        value = AutoCache; return true;
      }
      else if (_comparer.Compare(key, "cacheconnection")==0) {
        value = CacheConnection; return true;
      }
      else if (_comparer.Compare(key, "cachelocation")==0) {
        value = CacheLocation; return true;
      }
      else if (_comparer.Compare(key, "cachemetadata")==0) {
        value = CacheMetadata; return true;
      }
      else if (_comparer.Compare(key, "cacheprovider")==0) {
        value = CacheProvider; return true;
      }
      else if (_comparer.Compare(key, "cachetolerance")==0) {
        value = CacheTolerance; return true;
      }
      else if (_comparer.Compare(key, "calculateddatatype")==0) {
        value = CalculatedDataType; return true;
      }
      else if (_comparer.Compare(key, "callbackurl")==0) {
        value = CallbackURL; return true;
      }
      else if (_comparer.Compare(key, "connectionlifetime")==0) {
        value = ConnectionLifeTime; return true;
      }
      else if (_comparer.Compare(key, "continueonerror")==0) {
        value = ContinueOnError; return true;
      }
      else if (_comparer.Compare(key, "createidcolumns")==0) {
        value = CreateIDColumns; return true;
      }
      else if (_comparer.Compare(key, "firewallpassword")==0) {
        value = FirewallPassword; return true;
      }
      else if (_comparer.Compare(key, "firewallport")==0) {
        value = FirewallPort; return true;
      }
      else if (_comparer.Compare(key, "firewallserver")==0) {
        value = FirewallServer; return true;
      }
      else if (_comparer.Compare(key, "firewalltype")==0) {
        value = FirewallType; return true;
      }
      else if (_comparer.Compare(key, "firewalluser")==0) {
        value = FirewallUser; return true;
      }
      else if (_comparer.Compare(key, "folderoption")==0) {
        value = FolderOption; return true;
      }
      else if (_comparer.Compare(key, "initiateoauth")==0) {
        value = InitiateOAuth; return true;
      }
      else if (_comparer.Compare(key, "kerberoskdc")==0) {
        value = KerberosKDC; return true;
      }
      else if (_comparer.Compare(key, "kerberosrealm")==0) {
        value = KerberosRealm; return true;
      }
      else if (_comparer.Compare(key, "kerberosspn")==0) {
        value = KerberosSPN; return true;
      }
      else if (_comparer.Compare(key, "location")==0) {
        value = Location; return true;
      }
      else if (_comparer.Compare(key, "logfile")==0) {
        value = Logfile; return true;
      }
      else if (_comparer.Compare(key, "maxlogfilecount")==0) {
        value = MaxLogFileCount; return true;
      }
      else if (_comparer.Compare(key, "maxlogfilesize")==0) {
        value = MaxLogFileSize; return true;
      }
      else if (_comparer.Compare(key, "maxrows")==0) {
        value = MaxRows; return true;
      }
      else if (_comparer.Compare(key, "oauthaccesstoken")==0) {
        value = OAuthAccessToken; return true;
      }
      else if (_comparer.Compare(key, "oauthclientid")==0) {
        value = OAuthClientId; return true;
      }
      else if (_comparer.Compare(key, "oauthclientsecret")==0) {
        value = OAuthClientSecret; return true;
      }
      else if (_comparer.Compare(key, "oauthsettingslocation")==0) {
        value = OAuthSettingsLocation; return true;
      }
      else if (_comparer.Compare(key, "oauthverifier")==0) {
        value = OAuthVerifier; return true;
      }
      else if (_comparer.Compare(key, "offline")==0) {
        value = Offline; return true;
      }
      else if (_comparer.Compare(key, "other")==0) {
        value = Other; return true;
      }
      else if (_comparer.Compare(key, "pagesize")==0) {
        value = PageSize; return true;
      }
      else if (_comparer.Compare(key, "password")==0) {
        value = Password; return true;
      }
      else if (_comparer.Compare(key, "poolidletimeout")==0) {
        value = PoolIdleTimeout; return true;
      }
      else if (_comparer.Compare(key, "poolmaxsize")==0) {
        value = PoolMaxSize; return true;
      }
      else if (_comparer.Compare(key, "poolminsize")==0) {
        value = PoolMinSize; return true;
      }
      else if (_comparer.Compare(key, "poolwaittime")==0) {
        value = PoolWaitTime; return true;
      }
      else if (_comparer.Compare(key, "proxyauthscheme")==0) {
        value = ProxyAuthScheme; return true;
      }
      else if (_comparer.Compare(key, "proxyautodetect")==0) {
        value = ProxyAutoDetect; return true;
      }
      else if (_comparer.Compare(key, "proxyexceptions")==0) {
        value = ProxyExceptions; return true;
      }
      else if (_comparer.Compare(key, "proxypassword")==0) {
        value = ProxyPassword; return true;
      }
      else if (_comparer.Compare(key, "proxyport")==0) {
        value = ProxyPort; return true;
      }
      else if (_comparer.Compare(key, "proxyserver")==0) {
        value = ProxyServer; return true;
      }
      else if (_comparer.Compare(key, "proxyssltype")==0) {
        value = ProxySSLType; return true;
      }
      else if (_comparer.Compare(key, "proxyuser")==0) {
        value = ProxyUser; return true;
      }
      else if (_comparer.Compare(key, "pseudocolumns")==0) {
        value = PseudoColumns; return true;
      }
      else if (_comparer.Compare(key, "readonly")==0) {
        value = Readonly; return true;
      }
      else if (_comparer.Compare(key, "rtk")==0) {
        value = RTK; return true;
      }
      else if (_comparer.Compare(key, "schema")==0) {
        value = Schema; return true;
      }
      else if (_comparer.Compare(key, "sharepointedition")==0) {
        value = SharePointEdition; return true;
      }
      else if (_comparer.Compare(key, "showhiddencolumns")==0) {
        value = ShowHiddenColumns; return true;
      }
      else if (_comparer.Compare(key, "showpredefinedcolumns")==0) {
        value = ShowPredefinedColumns; return true;
      }
      else if (_comparer.Compare(key, "showversionviews")==0) {
        value = ShowVersionViews; return true;
      }
      else if (_comparer.Compare(key, "sslclientcert")==0) {
        value = SSLClientCert; return true;
      }
      else if (_comparer.Compare(key, "sslclientcertpassword")==0) {
        value = SSLClientCertPassword; return true;
      }
      else if (_comparer.Compare(key, "sslclientcertsubject")==0) {
        value = SSLClientCertSubject; return true;
      }
      else if (_comparer.Compare(key, "sslclientcerttype")==0) {
        value = SSLClientCertType; return true;
      }
      else if (_comparer.Compare(key, "sslservercert")==0) {
        value = SSLServerCert; return true;
      }
      else if (_comparer.Compare(key, "ssodomain")==0) {
        value = SSODomain; return true;
      }
      else if (_comparer.Compare(key, "stsurl")==0) {
        value = STSURL; return true;
      }
      else if (_comparer.Compare(key, "supportenhancedsql")==0) {
        value = SupportEnhancedSQL; return true;
      }
      else if (_comparer.Compare(key, "tables")==0) {
        value = Tables; return true;
      }
      else if (_comparer.Compare(key, "timeout")==0) {
        value = Timeout; return true;
      }
      else if (_comparer.Compare(key, "url")==0) {
        value = URL; return true;
      }
      else if (_comparer.Compare(key, "useconnectionpooling")==0) {
        value = UseConnectionPooling; return true;
      }
      else if (_comparer.Compare(key, "usedisplaynames")==0) {
        value = UseDisplayNames; return true;
      }
      else if (_comparer.Compare(key, "user")==0) {
        value = User; return true;
      }
      else if (_comparer.Compare(key, "usesimplenames")==0) {
        value = UseSimpleNames; return true;
      }
      else if (_comparer.Compare(key, "usesso")==0) {
        value = UseSSO; return true;
      }
      else if (_comparer.Compare(key, "verbosity")==0) {
        value = Verbosity; return true;
      }
      else if (_comparer.Compare(key, "views")==0) {
        value = Views; return true;
      }
      else if (ProviderUndocumentedPropertyList.Contains(key)) {
        // A listed name that was never set still counts as found, with a null value, so the
        // indexer getter returns null for it instead of throwing.
        if (UndocumentedProperties.ContainsKey(key)) {
          value = UndocumentedProperties[key];
        }
        else {
          value = null;
        }
        return true;
      }
      else if (key.StartsWith("_persist_")) {
        value = UndocumentedProperties.ContainsKey(key) ? UndocumentedProperties[key] : null;
        return true;
      }
      // False lets the indexer getter throw the "Keyword not supported" ArgumentException.
      return false;
    }

    /// <summary>
    /// Uses the same normalization and branch order as TryGetValue, but assigns through the public
    /// setters so each change also reaches the base dictionary via SetValue. Returns false only
    /// when the name is neither documented nor on the extra list.
    /// </summary>
    private bool TrySetValue(string key, object value) {
      key = regex.Replace(key, String.Empty).ToLowerInvariant();
      if (_comparer.Compare(key, "authscheme")==0) {
        // Convert.ToString turns a null value into an empty string, so this["auth scheme"] = null
        // stores "" rather than null.
        AuthScheme = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "autocache")==0) {
        // Convert.ToBoolean accepts a bool, a number (nonzero is true) or the text "true"/"false"
        // in any case; null gives false, and other text such as "yes" throws FormatException,
        // which escapes the indexer.
        AutoCache = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "cacheconnection")==0) {
        CacheConnection = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "cachelocation")==0) {
        CacheLocation = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "cachemetadata")==0) {
        CacheMetadata = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "cacheprovider")==0) {
        CacheProvider = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "cachetolerance")==0) {
        CacheTolerance = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "calculateddatatype")==0) {
        CalculatedDataType = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "callbackurl")==0) {
        CallbackURL = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "connectionlifetime")==0) {
        ConnectionLifeTime = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "continueonerror")==0) {
        ContinueOnError = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "createidcolumns")==0) {
        CreateIDColumns = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "firewallpassword")==0) {
        FirewallPassword = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "firewallport")==0) {
        FirewallPort = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "firewallserver")==0) {
        FirewallServer = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "firewalltype")==0) {
        FirewallType = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "firewalluser")==0) {
        FirewallUser = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "folderoption")==0) {
        FolderOption = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "initiateoauth")==0) {
        InitiateOAuth = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "kerberoskdc")==0) {
        KerberosKDC = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "kerberosrealm")==0) {
        KerberosRealm = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "kerberosspn")==0) {
        KerberosSPN = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "location")==0) {
        Location = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "logfile")==0) {
        Logfile = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "maxlogfilecount")==0) {
        MaxLogFileCount = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "maxlogfilesize")==0) {
        MaxLogFileSize = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "maxrows")==0) {
        MaxRows = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "oauthaccesstoken")==0) {
        OAuthAccessToken = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "oauthclientid")==0) {
        OAuthClientId = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "oauthclientsecret")==0) {
        OAuthClientSecret = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "oauthsettingslocation")==0) {
        OAuthSettingsLocation = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "oauthverifier")==0) {
        OAuthVerifier = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "offline")==0) {
        Offline = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "other")==0) {
        Other = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "pagesize")==0) {
        PageSize = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "password")==0) {
        Password = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "poolidletimeout")==0) {
        PoolIdleTimeout = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "poolmaxsize")==0) {
        PoolMaxSize = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "poolminsize")==0) {
        PoolMinSize = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "poolwaittime")==0) {
        PoolWaitTime = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "proxyauthscheme")==0) {
        ProxyAuthScheme = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "proxyautodetect")==0) {
        ProxyAutoDetect = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "proxyexceptions")==0) {
        ProxyExceptions = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "proxypassword")==0) {
        ProxyPassword = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "proxyport")==0) {
        ProxyPort = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "proxyserver")==0) {
        ProxyServer = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "proxyssltype")==0) {
        ProxySSLType = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "proxyuser")==0) {
        ProxyUser = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "pseudocolumns")==0) {
        PseudoColumns = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "readonly")==0) {
        Readonly = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "rtk")==0) {
        RTK = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "schema")==0) {
        Schema = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "sharepointedition")==0) {
        SharePointEdition = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "showhiddencolumns")==0) {
        ShowHiddenColumns = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "showpredefinedcolumns")==0) {
        ShowPredefinedColumns = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "showversionviews")==0) {
        ShowVersionViews = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "sslclientcert")==0) {
        SSLClientCert = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "sslclientcertpassword")==0) {
        SSLClientCertPassword = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "sslclientcertsubject")==0) {
        SSLClientCertSubject = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "sslclientcerttype")==0) {
        SSLClientCertType = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "sslservercert")==0) {
        SSLServerCert = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "ssodomain")==0) {
        SSODomain = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "stsurl")==0) {
        STSURL = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "supportenhancedsql")==0) {
        SupportEnhancedSQL = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "tables")==0) {
        Tables = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "timeout")==0) {
        Timeout = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "url")==0) {
        URL = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "useconnectionpooling")==0) {
        UseConnectionPooling = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "usedisplaynames")==0) {
        UseDisplayNames = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "user")==0) {
        User = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "usesimplenames")==0) {
        UseSimpleNames = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "usesso")==0) {
        UseSSO = Convert.ToBoolean(value); return true;
      }
      else if (_comparer.Compare(key, "verbosity")==0) {
        Verbosity = Convert.ToString(value); return true;
      }
      else if (_comparer.Compare(key, "views")==0) {
        Views = Convert.ToString(value); return true;
      }
      else if (ProviderUndocumentedPropertyList.Contains(key)) {
        // Add would throw on a repeated key, so an existing entry is overwritten instead; setting
        // the same extra name twice keeps the last value.
        if (UndocumentedProperties.ContainsKey(key)) {
          UndocumentedProperties[key] = Convert.ToString(value);
        }
        else {
          UndocumentedProperties.Add(key, Convert.ToString(value));
        }
        return true;
      }
      return false;
    }

    /// <summary>
    /// Visible within the assembly; created lazily and keyed by normalized lowercase names such as
    /// "batchsize", the form TrySetValue stores and the getter loop looks up.
    /// </summary>
    internal Dictionary<string, string> UndocumentedProperties {
      get {
        if (_undocumentedProperties == null){
          _undocumentedProperties = new Dictionary<string, string>();
        }
        return _undocumentedProperties;
      }
    }

    /// <summary>
    /// Built on first use for each instance; Clear does not reset it, so the set of accepted extra
    /// names stays fixed for the builder's life.
    /// </summary>
    private List<string> ProviderUndocumentedPropertyList {
      get {
        if (_providerUndocumentedPropertyList == null) {
          _providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
        }
        return _providerUndocumentedPropertyList;
      }
    }

    /// <summary>
    /// Returns a new list on each call, so instances never share one list. Every entry is lowercase
    /// without spaces, the form TrySetValue and TryGetValue compare against.
    /// </summary>
    private static List<string> GetDefaultUndocumentedPropertyList() {
      // The order here is the order in which set extras are written by the ConnectionString
      // getter.
      return new List<string>(new string[] {"allowloadlocalinfile", "allowlocalinfile", "allowreadonlycolumnsinupdate", "appendinternalname", "authcookie", "batchsize", "booleanasbit", "booleancolumnsize", "cachecommandtimeout", "cachedriver", "cacheoptions", "cacheschema", "cachestatusconnection", "cachestatusprovider", "cachetransactionsize", "charset", "checkpromptmode", "class", "clientculture", "connectonopen", "connecttimeout", "contentbidiformatstr", "convertdatetimetogmt", "culture", "database", "datestringformat", "datetimestringformat", "defaultcolumnsize", "defaultdecimalprecision", "defaultdecimalscale", "defaultdomain", "defaulttimestampscale", "directquerylimit", "disabletelemetry", "driver", "emptydatevalue", "enableforeignkeydetection", "enableloosecriteriaevaluation", "enablemultipesyncs", "enablepowerbicriteriamodifier", "encalgo", "enciv", "enckey", "enckeylen", "excludeembeddedschemas", "executestoredprocforschema", "hideconnectionstringinlog", "ignoretypeerrors", "ignoretypes", "includedualtable", "includesynonyms", "jar", "jdbcdriverclassname", "jdbcurl", "limitkeysize", "logprefix", "maptoint", "maptolongvarchar", "maptowvarchar", "maximumcolumnsize", "maxkeycolumnsize", "maxprecision", "maxthreads", "metadatabidiformatstr", "minimumdatetime", "oauthencryptkey", "oauthtokenleasetime", "odadriverclass", "odajndiname", "odapassword", "odapropertyconfigid", "odaurl", "odauser", "oemkey", "preferreddateformats", "preloaddatalocation", "prompt", "pwd", "querycache", "remarksreporting", "replaceinvaliddateswithnull", "replaceinvalidtypeswithnull", "replicateignoredeletederrors", "replicateinterval", "replicatestartdate", "returncatalog", "returnschema", "returnviewsastables", "schemacacheduration", "selectmethod", "setbigstringtryclob", "sslcert", "supportaccesslinkedmode", "supportscatalogsintabledefinitions", "supportsschemasintabledefinitions", "throwskeynotfound", "timestringformat", "transactionasbatch", "uid", "uppercaseidentifiers", "usecacheinaccesslinkedmode", "username", "validatestoredprocedureparameters" });
    }
  }
}
