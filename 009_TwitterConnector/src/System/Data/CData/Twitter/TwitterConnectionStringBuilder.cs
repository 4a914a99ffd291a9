/*
 * Builds and parses connection strings for a data provider by keeping 55 named settings, each in a
 * typed backing field that is mirrored as a string into the base DbConnectionStringBuilder store,
 * plus a dictionary of extra lowercase keys drawn from a fixed list. Keys are normalized by
 * deleting every run of whitespace and lowercasing, so "Proxy Port", "ProxyPort" and "proxy port"
 * all reach the same property through TryGetValue and TrySetValue. Reading ConnectionString walks
 * Keys and then the extra list, writing each value through ConnectionStringWriter. Writing it
 * re-emits the parsed pairs and hands them to the base class. Clear, Remove, the DefaultValue
 * attributes, Keys, ContainsKey, TryGetValue and TrySetValue each list the same names and
 * defaults, so a new setting must be added to all of them.
 */
using System;
using System.ComponentModel;
using System.Data.Common;
using System.Runtime.CompilerServices;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing.Design;
using System.Globalization;
using System.Text.RegularExpressions;
using Twitter.Connector;

namespace System.Data.CData.Twitter {
    /// <summary>
    /// Builds and parses connection strings for the Twitter data provider.
    /// </summary>
    [TypeConverter(typeof(TwitterConnectionStringBuilderPropertySorter))]
    [DefaultProperty("CallbackURL")]
    public class TwitterConnectionStringBuilder : DbConnectionStringBuilder {

        /// <summary>
        /// Backing fields hold the typed value of each named setting and are what the property
        /// getters return. Each public setter writes its field and then mirrors the same value as a
        /// string into the base store under the spaced display name. Clear and Remove write the
        /// defaults back directly, without going through the setters.
        /// </summary>
        private string _AccountId;
        private bool _AutoCache;
        private string _CacheConnection;
        private string _CacheLocation;
        private bool _CacheMetadata;
        private string _CacheProvider;
        private string _CacheTolerance;
        private string _CallbackURL;
        private string _ConnectionLifeTime;
        private string _FirewallPassword;
        private string _FirewallPort;
        private string _FirewallServer;
        private string _FirewallType;
        private string _FirewallUser;
        private string _InitiateOAuth;
        private bool _IsPremiumTwitter;
        private string _Location;
        private string _Logfile;
        private string _MaxLogFileCount;
        private string _MaxLogFileSize;
        private string _MaxRateLimitDelay;
        private string _MaxRows;
        private string _OAuthAccessToken;
        private string _OAuthAccessTokenSecret;
        private string _OAuthClientId;
        private string _OAuthClientSecret;
        private string _OAuthSettingsLocation;
        private bool _Offline;
        private string _Other;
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
        private string _SearchTerms;
        private string _SSLServerCert;
        private string _StreamPageSize;
        private string _StreamTimeout;
        private bool _SupportEnhancedSQL;
        private string _Tables;
        private string _Timeout;
        private bool _UseAppOnlyAuthentication;
        private bool _UseConnectionPooling;
        private string _Verbosity;
        private string _Views;
        /// <summary>
        /// Values for the extra keys from the provider list, stored under normalized lowercase
        /// names with no whitespace. It stays null until first read through UndocumentedProperties,
        /// and Clear sets it back to null, which drops every extra value at once.
        /// </summary>
        private Dictionary<string, string> _undocumentedProperties;
        /// <summary>
        /// Lazily filled copy of the fixed list of extra key names. Clear does not touch it, so
        /// once built it lasts for the life of the instance.
        /// </summary>
        private List<string> _providerUndocumentedPropertyList;

        /// <summary>
        /// Initializes a new instance of the TwitterConnectionStringBuilder class.
        /// </summary>
        public TwitterConnectionStringBuilder() : this("") {
        }
        /// <summary>
        /// Cached result of Keys. It is built on the first read and never rebuilt, so the 55
        /// display names are fixed once any caller has asked for them.
        /// </summary>
        private ReadOnlyCollection<string> _validKeyWords = null;
        /// <summary>
        /// Ordinal, case-insensitive comparison used by Remove, ContainsKey, TryGetValue and
        /// TrySetValue, so the current culture has no effect on key matching.
        /// </summary>
        private StringComparer _comparer = StringComparer.OrdinalIgnoreCase;
        /// <summary>
        /// Initializes a new instance of the TwitterConnectionStringBuilder class from the specified connection string.
        /// </summary>
        /// <param name="connString"></param>
        public TwitterConnectionStringBuilder(string connString) {
            // Field initializers have already run by this point, so _comparer is ready. Clear puts
            // every field at its default and empties the base store before parsing, so any key
            // missing from connString keeps its default value.
            this.Clear();
            // From the parameterless constructor connString is "", which takes the empty branch of
            // the setter and only passes the empty string to the base class.
            this.ConnectionString = connString;
        }

        /// <summary>
        /// Get or set the connection string for Twitter connection
        /// </summary>
        public string ConnectionString {
            // This property is declared without override, so it hides the base ConnectionString.
            // Code that holds the object through a DbConnectionStringBuilder reference reaches the
            // base property instead of this getter and setter.
            get {
                // Collects the output pairs in order: first the named settings in Keys order, then
                // any extra keys in the order of the provider list.
                ConnectionStringWriter connectionString = new ConnectionStringWriter();
                string key;
                // Keys yields the spaced display names, such as "Account Id", and never yields the
                // extra keys, which the second loop handles.
                foreach (string prop in Keys) {
                    // The written key is the lowercased display name with its spaces, e.g. "cache
                    // tolerance". When that text is parsed again, TrySetValue strips the space to
                    // "cachetolerance", so the pair round-trips to the same property.
                    key = prop.ToLowerInvariant();
                    // A key whose ShouldSerialize answer is false is left out of the output
                    // entirely, whatever its current value.
                    if (ShouldSerialize(key)) {
                        object value = null;
                        // TryGetValue deletes the spaces itself, so "account id" matches
                        // "accountid". For every name in Keys this lookup succeeds.
                        if (TryGetValue(key, out value))
                        {
                            // Reads the value again through the indexer. A null stays null, and
                            // anything else is converted with the invariant culture, so a bool is
                            // written as "True" or "False", which Convert.ToBoolean later parses
                            // back.
                            connectionString.AppendKeyValuePair(key, (this[key] == null) ? null : Convert.ToString(this[key], System.Globalization.CultureInfo.InvariantCulture));
                        }
                    }
                }

// Extra keys are written after all named settings, in the fixed order of the provider list and not
// in the order they were set.
foreach(string prop in ProviderUndocumentedPropertyList)
                {
                    key = prop.ToLowerInvariant();
                    // Only extra keys that actually hold a value are written. A listed name that
                    // was never set produces no pair, although TryGetValue still reports it as
                    // found with a null value.
                    if(UndocumentedProperties.ContainsKey(key))
                    {
                        // The dictionary already holds the value as a string, so it is passed to
                        // the writer without further conversion.
                        connectionString.AppendKeyValuePair(key, UndocumentedProperties[key]);
                    }
                }
                
                // The text is rebuilt from the fields on every read and is not cached. Changes
                // made through the properties, the indexer or the dictionary therefore show up at
                // once.
                string ret = connectionString.Build();
                
                return ret;
                
            }
            set {
                // Null and "" skip the reader and writer entirely and go straight to the base
                // setter.
                if(String.IsNullOrEmpty(value))
                {
                    // The base class is given the empty value as is.
                    base.ConnectionString = value;
                }
                else
                {
                  // The reader splits the incoming text into key/value pairs. The writer re-emits
                  // them in the writer's own format before the base class sees them.
                  ConnectionStringReader reader = new ConnectionStringReader(value);
                  ConnectionStringWriter normalizedConnectionString = new ConnectionStringWriter();			    
                  
                  ConnectionStringPair kvp;
                  // ReadNextPair returning null marks the end of the input. Pairs are copied one
                  // by one, in their original order, with keys and values unchanged.
                  while ((kvp = reader.ReadNextPair()) != null)
                  {
                    // Duplicate keys are passed along as they come. How a repeated key is resolved
                    // is left to the writer and the base parser.
                    normalizedConnectionString.AppendKeyValuePair(kvp.Key, kvp.Value);
                  }
                  // Only the rewritten text reaches the base class, which parses it into its own
                  // store.
                  base.ConnectionString = normalizedConnectionString.Build();
                }
            }
        }

        /// <summary>
        /// Identifier of the advertising account. This Id is used to get analytic stats for the account that is identified by this Id. The AddAccounts view can be used to list available accounts with their specific Ids.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Authentication")]
[DefaultValue("")]
[Description("Identifier of the advertising account. This Id is used to get analytic stats for the account that is identified by this Id. The AddAccounts view can be used to list available accounts with their specific Ids.")]
[DisplayName("Account Id")]

        public string AccountId {
          // Returns the typed field, not the string held in the base store. Both are written
          // together by the setter, so they normally agree.
          get { return _AccountId; }
          // Mirrored into the base store as "Account Id", the exact name Remove looks for. The
          // indexer reaches this setter through the normalized key "accountid", so "AccountId",
          // "Account Id" and "ACCOUNT ID" all land here. A null that arrives through the indexer
          // becomes "", because Convert.ToString turns a null object into an empty string.
          set {
            _AccountId = value;
            SetValue("Account Id", value);
          }
        }
        /// <summary>
        /// Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Caching")]
[DefaultValue(false)]
[Description("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .")]
[DisplayName("Auto Cache")]

        public bool AutoCache {
          get { return _AutoCache; }
          // Through the indexer, the value goes through Convert.ToBoolean. "TRUE" or " false " is
          // accepted, while "1" or "yes" throws FormatException and leaves the field unchanged.
          // The base store receives "True" or "False".
          set {
            _AutoCache = value;
            SetValue("Auto Cache", value);
          }
        }
        /// <summary>
        /// The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Caching")]
[DefaultValue("")]
[Description("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.")]
[DisplayName("Cache Connection")]

        public string CacheConnection {
          get { return _CacheConnection; }
          // Held as an independent string. This class does not check that it is set together with
          // CacheProvider, and it does not clear CacheLocation when both are given.
          set {
            _CacheConnection = value;
            SetValue("Cache Connection", value);
          }
        }
        /// <summary>
        /// Specifies the path to the cache when caching to a file.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Caching")]
[DefaultValue("%APPDATA%\\CData\\Twitter Data Provider")]
[Description("Specifies the path to the cache when caching to a file.")]
[DisplayName("Cache Location")]

        public string CacheLocation {
          get { return _CacheLocation; }
          // The default keeps the literal "%APPDATA%" text. Nothing in this class expands
          // environment variables, so the value is stored and returned exactly as given.
          set {
            _CacheLocation = value;
            SetValue("Cache Location", value);
          }
        }
        /// <summary>
        /// This property determines whether or not to cache the table metadata to a file store.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Caching")]
[DefaultValue(false)]
[Description("This property determines whether or not to cache the table metadata to a file store.")]
[DisplayName("Cache Metadata")]

        public bool CacheMetadata {
          get { return _CacheMetadata; }
          // Boolean defaulting to false. Remove("Cache Metadata") sets it back to false only when
          // the key is present in the base store.
          set {
            _CacheMetadata = value;
            SetValue("Cache Metadata", value);
          }
        }
        /// <summary>
        /// The name of the provider to be used to cache data.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Caching")]
[DefaultValue("")]
[Description("The name of the provider to be used to cache data.")]
[DisplayName("Cache Provider")]

        public string CacheProvider {
          get { return _CacheProvider; }
          // Plain string with no list of allowed names. Any text, including "", is stored and
          // mirrored.
          set {
            _CacheProvider = value;
            SetValue("Cache Provider", value);
          }
        }
        /// <summary>
        /// The tolerance for stale data in the cache specified in seconds when using AutoCache .
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Caching")]
[DefaultValue("600")]
[Description("The tolerance for stale data in the cache specified in seconds when using AutoCache .")]
[DisplayName("Cache Tolerance")]

        public string CacheTolerance {
          get { return _CacheTolerance; }
          // Stored as text, never parsed here. "600" and "ten" are both accepted, and any numeric
          // check happens wherever the value is consumed.
          set {
            _CacheTolerance = value;
            SetValue("Cache Tolerance", value);
          }
        }
        /// <summary>
        /// The OAuth callback URL to return to when authenticating. This value must match the callback URL you specify in your app settings.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("OAuth")]
[DefaultValue("")]
[Description("The OAuth callback URL to return to when authenticating. This value must match the callback URL you specify in your app settings.")]
[DisplayName("Callback URL")]

        public string CallbackURL {
          get { return _CallbackURL; }
          // The indexer key is "callbackurl" and the Remove key is "Callback URL". Because
          // comparison ignores case, Remove("callback url") also matches.
          set {
            _CallbackURL = value;
            SetValue("Callback URL", value);
          }
        }
        /// <summary>
        /// The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("0")]
[Description("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.")]
[DisplayName("Connection Life Time")]

        public string ConnectionLifeTime {
          get { return _ConnectionLifeTime; }
          // Its Category attribute is an empty string, like several other settings, so it has no
          // named group. The default "0" is restored by Clear and Remove.
          set {
            _ConnectionLifeTime = value;
            SetValue("Connection Life Time", value);
          }
        }
        /// <summary>
        /// A password used to authenticate to a proxy-based firewall.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Firewall")]
[DefaultValue("")]
[Description("A password used to authenticate to a proxy-based firewall.")]
[PasswordPropertyTextAttribute(true)]
[DisplayName("Firewall Password")]

        public string FirewallPassword {
          get { return _FirewallPassword; }
          // PasswordPropertyText only affects how a property grid shows the value. The
          // ConnectionString getter and the indexer treat it like any other string and return it
          // in plain text.
          set {
            _FirewallPassword = value;
            SetValue("Firewall Password", value);
          }
        }
        /// <summary>
        /// The TCP port for a proxy-based firewall.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Firewall")]
[DefaultValue("")]
[Description("The TCP port for a proxy-based firewall.")]
[DisplayName("Firewall Port")]

        public string FirewallPort {
          get { return _FirewallPort; }
          // Kept as text with no range or format check. "70000" or "" is stored as given.
          set {
            _FirewallPort = value;
            SetValue("Firewall Port", value);
          }
        }
        /// <summary>
        /// The name or IP address of a proxy-based firewall.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Firewall")]
[DefaultValue("")]
[Description("The name or IP address of a proxy-based firewall.")]
[DisplayName("Firewall Server")]

        public string FirewallServer {
          get { return _FirewallServer; }
          // Accepts a host name or an address string without validating it.
          set {
            _FirewallServer = value;
            SetValue("Firewall Server", value);
          }
        }
        /// <summary>
        /// The protocol used by a proxy-based firewall.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Firewall")]
[DefaultValue("NONE")]
[Description("The protocol used by a proxy-based firewall.")]
[DisplayName("Firewall Type")]
[TypeConverter(typeof(TwitterConnectionStringBuilderConverter))]
[CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]

        public string FirewallType {
          get { return _FirewallType; }
          // The CandidateValue list and the type converter are attributes only. The setter stores
          // any string unchanged, so "socks5" keeps its lowercase spelling, and Clear or Remove
          // restore "NONE".
          set {
            _FirewallType = value;
            SetValue("Firewall Type", value);
          }
        }
        /// <summary>
        /// The user name to use to authenticate with a proxy-based firewall.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Firewall")]
[DefaultValue("")]
[Description("The user name to use to authenticate with a proxy-based firewall.")]
[DisplayName("Firewall User")]

        public string FirewallUser {
          get { return _FirewallUser; }
          // Plain string, mirrored under "Firewall User" and reached through the indexer as
          // "firewalluser".
          set {
            _FirewallUser = value;
            SetValue("Firewall User", value);
          }
        }
        /// <summary>
        /// Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("OAuth")]
[DefaultValue("OFF")]
[Description("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.")]
[DisplayName("Initiate OAuth")]
[TypeConverter(typeof(TwitterConnectionStringBuilderConverter))]
[CandidateValue("OFF,GETANDREFRESH,REFRESH")]

        public string InitiateOAuth {
          get { return _InitiateOAuth; }
          // As with the other settings that carry candidate lists, the value is not checked
          // against OFF, GETANDREFRESH or REFRESH here. The default "OFF" comes back on Clear or
          // Remove.
          set {
            _InitiateOAuth = value;
            SetValue("Initiate OAuth", value);
          }
        }
        /// <summary>
        /// Specifies if is Twitter Premium account. This is false by default.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue(false)]
[Description("Specifies if is Twitter Premium account. This is false by default.")]
[DisplayName("Is Premium Twitter")]

        public bool IsPremiumTwitter {
          get { return _IsPremiumTwitter; }
          // Boolean defaulting to false. Its display name has three words, so ContainsKey accepts
          // "IsPremiumTwitter" and "Is Premium Twitter", while Remove accepts only the spaced
          // form.
          set {
            _IsPremiumTwitter = value;
            SetValue("Is Premium Twitter", value);
          }
        }
        /// <summary>
        /// A path to the directory that contains the schema files defining tables, views, and stored procedures.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Schema")]
[DefaultValue("%APPDATA%\\CData\\Twitter Data Provider\\Schema")]
[Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
[DisplayName("Location")]
[EditorAttribute(typeof(System.Data.CData.Twitter.FolderSelector), typeof(System.Drawing.Design.UITypeEditor))]

        public string Location {
          get { return _Location; }
          // The folder-selector editor matters only at design time. At run time the path is stored
          // as given, and the default "...\\Schema" path is not expanded.
          set {
            _Location = value;
            SetValue("Location", value);
          }
        }
        /// <summary>
        /// A path to the log file.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Logging")]
[DefaultValue("")]
[Description("A path to the log file.")]
[DisplayName("Logfile")]
[EditorAttribute(typeof(System.Data.CData.Twitter.FileSelector), typeof(System.Drawing.Design.UITypeEditor))]

        public string Logfile {
          get { return _Logfile; }
          // Empty by default. The file-selector editor is a design-time aid and does not affect
          // what the setter stores.
          set {
            _Logfile = value;
            SetValue("Logfile", value);
          }
        }
        /// <summary>
        /// A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Logging")]
[DefaultValue("")]
[Description("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.")]
[DisplayName("Max Log File Count")]

        public string MaxLogFileCount {
          get { return _MaxLogFileCount; }
          // Empty by default rather than a number. Remove resets it to "".
          set {
            _MaxLogFileCount = value;
            SetValue("Max Log File Count", value);
          }
        }
        /// <summary>
        /// A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Logging")]
[DefaultValue("100MB")]
[Description("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
[DisplayName("Max Log File Size")]

        public string MaxLogFileSize {
          get { return _MaxLogFileSize; }
          // Kept as text, so a value with a unit suffix, such as the default "100MB", passes
          // through unchanged. Nothing here converts it to a byte count.
          set {
            _MaxLogFileSize = value;
            SetValue("Max Log File Size", value);
          }
        }
        /// <summary>
        /// The maximum amount of time to delay (in seconds) before submitting a request if it would be rate limited.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("60")]
[Description("The maximum amount of time to delay (in seconds) before submitting a request if it would be rate limited.")]
[DisplayName("Max Rate Limit Delay")]

        public string MaxRateLimitDelay {
          get { return _MaxRateLimitDelay; }
          // Text defaulting to "60". A value read back through the indexer is this same string,
          // not a number.
          set {
            _MaxRateLimitDelay = value;
            SetValue("Max Rate Limit Delay", value);
          }
        }
        /// <summary>
        /// Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("-1")]
[Description("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.")]
[DisplayName("Max Rows")]

        public string MaxRows {
          get { return _MaxRows; }
          // The default "-1" is stored as a string with its sign. This class gives negative values
          // no special meaning.
          set {
            _MaxRows = value;
            SetValue("Max Rows", value);
          }
        }
        /// <summary>
        /// The access token for connecting using OAuth.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("OAuth")]
[DefaultValue("")]
[Description("The access token for connecting using OAuth.")]
[DisplayName("OAuth Access Token")]
[MyBrowsable()]

        public string OAuthAccessToken {
          get { return _OAuthAccessToken; }
          // Plain string. The MyBrowsable attribute is metadata only and does not change what the
          // setter stores.
          set {
            _OAuthAccessToken = value;
            SetValue("OAuth Access Token", value);
          }
        }
        /// <summary>
        /// The OAuth access token secret for connecting using OAuth.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("OAuth")]
[DefaultValue("")]
[Description("The OAuth access token secret for connecting using OAuth.")]
[DisplayName("OAuth Access Token Secret")]
[MyBrowsable()]

        public string OAuthAccessTokenSecret {
          get { return _OAuthAccessTokenSecret; }
          // Mirrored under "OAuth Access Token Secret". Its normalized indexer key,
          // "oauthaccesstokensecret", begins with "oauthaccesstoken", but each comparison checks
          // the whole string, so the two keys never collide.
          set {
            _OAuthAccessTokenSecret = value;
            SetValue("OAuth Access Token Secret", value);
          }
        }
        /// <summary>
        /// The client ID assigned when you register your application with an OAuth authorization server.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("OAuth")]
[DefaultValue("")]
[Description("The client ID assigned when you register your application with an OAuth authorization server.")]
[DisplayName("OAuth Client Id")]
[MyBrowsable()]

        public string OAuthClientId {
          get { return _OAuthClientId; }
          // Plain string reached through "oauthclientid". Clear and Remove reset it to "".
          set {
            _OAuthClientId = value;
            SetValue("OAuth Client Id", value);
          }
        }
        /// <summary>
        /// The client secret assigned when you register your application with an OAuth authorization server.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("OAuth")]
[DefaultValue("")]
[Description("The client secret assigned when you register your application with an OAuth authorization server.")]
[DisplayName("OAuth Client Secret")]
[MyBrowsable()]

        public string OAuthClientSecret {
          get { return _OAuthClientSecret; }
          // Stored in plain text in both the field and the base store, and written out by the
          // ConnectionString getter like any other value.
          set {
            _OAuthClientSecret = value;
            SetValue("OAuth Client Secret", value);
          }
        }
        /// <summary>
        /// The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("OAuth")]
[DefaultValue("%APPDATA%\\CData\\Twitter Data Provider\\OAuthSettings.txt")]
[Description("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.")]
[DisplayName("OAuth Settings Location")]

        public string OAuthSettingsLocation {
          get { return _OAuthSettingsLocation; }
          set {
            _OAuthSettingsLocation = value;
            SetValue("OAuth Settings Location", value);
          }
        }
        /// <summary>
        /// Use offline mode to get the data from the cache instead of the live source.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Caching")]
[DefaultValue(false)]
[Description("Use offline mode to get the data from the cache instead of the live source.")]
[DisplayName("Offline")]

        public bool Offline {
          get { return _Offline; }
          // Boolean defaulting to false. The indexer getter returns it boxed as a bool, not as a
          // string.
          set {
            _Offline = value;
            SetValue("Offline", value);
          }
        }
        /// <summary>
        /// These hidden properties are used only in specific use cases.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("")]
[Description("These hidden properties are used only in specific use cases.")]
[DisplayName("Other")]

        public string Other {
          get { return _Other; }
          // One string for the whole setting. This class does not split it into separate keys and
          // does not route it into the extra-key dictionary.
          set {
            _Other = value;
            SetValue("Other", value);
          }
        }
        /// <summary>
        /// The allowed idle time for a connection before it is closed.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("")]
[Description("The allowed idle time for a connection before it is closed.")]
[DisplayName("Pool Idle Timeout")]

        public string PoolIdleTimeout {
          get { return _PoolIdleTimeout; }
          // Empty by default. Remove restores "" rather than a numeric default.
          set {
            _PoolIdleTimeout = value;
            SetValue("Pool Idle Timeout", value);
          }
        }
        /// <summary>
        /// The maximum connections in the pool.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("100")]
[Description("The maximum connections in the pool.")]
[DisplayName("Pool Max Size")]

        public string PoolMaxSize {
          get { return _PoolMaxSize; }
          // Stored as text. There is no check that it is at least PoolMinSize, so a maximum of "1"
          // with a minimum of "5" is accepted.
          set {
            _PoolMaxSize = value;
            SetValue("Pool Max Size", value);
          }
        }
        /// <summary>
        /// The minimum number of connections in the pool.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("1")]
[Description("The minimum number of connections in the pool.")]
[DisplayName("Pool Min Size")]

        public string PoolMinSize {
          get { return _PoolMinSize; }
          // Default "1", restored by Clear and Remove. It is not compared with PoolMaxSize.
          set {
            _PoolMinSize = value;
            SetValue("Pool Min Size", value);
          }
        }
        /// <summary>
        /// The max seconds to wait for an available connection.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("")]
[Description("The max seconds to wait for an available connection.")]
[DisplayName("Pool Wait Time")]

        public string PoolWaitTime {
          get { return _PoolWaitTime; }
          // Empty by default and stored as text without parsing.
          set {
            _PoolWaitTime = value;
            SetValue("Pool Wait Time", value);
          }
        }
        /// <summary>
        /// The authentication type to use to authenticate to the ProxyServer proxy.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Proxy")]
[DefaultValue("BASIC")]
[Description("The authentication type to use to authenticate to the ProxyServer proxy.")]
[DisplayName("Proxy Auth Scheme")]
[TypeConverter(typeof(TwitterConnectionStringBuilderConverter))]
[CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]

        public string ProxyAuthScheme {
          get { return _ProxyAuthScheme; }
          // The candidate list BASIC, DIGEST, NONE, NEGOTIATE, NTLM, PROPRIETARY is not enforced
          // here. Clear and Remove restore "BASIC".
          set {
            _ProxyAuthScheme = value;
            SetValue("Proxy Auth Scheme", value);
          }
        }
        /// <summary>
        /// This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Proxy")]
[DefaultValue(true)]
[Description("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.")]
[DisplayName("Proxy Auto Detect")]

        public bool ProxyAutoDetect {
          get { return _ProxyAutoDetect; }
          // One of only two settings whose default is true, the other being SupportEnhancedSQL.
          // Remove therefore sets it back to true, not false, and a null arriving through the
          // indexer becomes false via Convert.ToBoolean.
          set {
            _ProxyAutoDetect = value;
            SetValue("Proxy Auto Detect", value);
          }
        }
        /// <summary>
        /// A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Proxy")]
[DefaultValue("")]
[Description("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .")]
[DisplayName("Proxy Exceptions")]

        public string ProxyExceptions {
          get { return _ProxyExceptions; }
          // The semicolon-separated host list is held as one string. This class never splits it.
          set {
            _ProxyExceptions = value;
            SetValue("Proxy Exceptions", value);
          }
        }
        /// <summary>
        /// A password to be used to authenticate to the ProxyServer proxy.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Proxy")]
[DefaultValue("")]
[Description("A password to be used to authenticate to the ProxyServer proxy.")]
[PasswordPropertyTextAttribute(true)]
[DisplayName("Proxy Password")]

        public string ProxyPassword {
          get { return _ProxyPassword; }
          // Marked with PasswordPropertyText for display only. Its value is mirrored and
          // serialized like any other string.
          set {
            _ProxyPassword = value;
            SetValue("Proxy Password", value);
          }
        }
        /// <summary>
        /// The TCP port the ProxyServer proxy is running on.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Proxy")]
[DefaultValue("80")]
[Description("The TCP port the ProxyServer proxy is running on.")]
[DisplayName("Proxy Port")]

        public string ProxyPort {
          get { return _ProxyPort; }
          // Default "80", stored as text and not checked for range.
          set {
            _ProxyPort = value;
            SetValue("Proxy Port", value);
          }
        }
        /// <summary>
        /// The hostname or IP address of a proxy to route HTTP traffic through.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Proxy")]
[DefaultValue("")]
[Description("The hostname or IP address of a proxy to route HTTP traffic through.")]
[DisplayName("Proxy Server")]

        public string ProxyServer {
          get { return _ProxyServer; }
          // Empty by default. This class has no rule linking it to ProxyAutoDetect.
          set {
            _ProxyServer = value;
            SetValue("Proxy Server", value);
          }
        }
        /// <summary>
        /// The SSL type to use when connecting to the ProxyServer proxy.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Proxy")]
[DefaultValue("AUTO")]
[Description("The SSL type to use when connecting to the ProxyServer proxy.")]
[DisplayName("Proxy SSL Type")]
[TypeConverter(typeof(TwitterConnectionStringBuilderConverter))]
[CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]

        public string ProxySSLType {
          get { return _ProxySSLType; }
          // Candidate list not enforced. The default "AUTO" is restored by Clear and Remove.
          set {
            _ProxySSLType = value;
            SetValue("Proxy SSL Type", value);
          }
        }
        /// <summary>
        /// A user name to be used to authenticate to the ProxyServer proxy.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Proxy")]
[DefaultValue("")]
[Description("A user name to be used to authenticate to the ProxyServer proxy.")]
[DisplayName("Proxy User")]

        public string ProxyUser {
          get { return _ProxyUser; }
          // Plain string, mirrored under "Proxy User".
          set {
            _ProxyUser = value;
            SetValue("Proxy User", value);
          }
        }
        /// <summary>
        /// This property indicates whether or not to include pseudo columns as columns to the table.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("")]
[Description("This property indicates whether or not to include pseudo columns as columns to the table.")]
[DisplayName("Pseudo Columns")]

        public string PseudoColumns {
          get { return _PseudoColumns; }
          // Empty by default and stored as text.
          set {
            _PseudoColumns = value;
            SetValue("Pseudo Columns", value);
          }
        }
        /// <summary>
        /// You can use this property to enforce read-only access to Twitter from the provider.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue(false)]
[Description("You can use this property to enforce read-only access to Twitter from the provider.")]
[DisplayName("Readonly")]

        public bool Readonly {
          get { return _Readonly; }
          // A single-word name, so "Readonly" serves as display name, Remove key and, lowercased,
          // indexer key. Both comparisons in ContainsKey test the same text.
          set {
            _Readonly = value;
            SetValue("Readonly", value);
          }
        }
        /// <summary>
        /// The runtime key used for licensing.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("")]
[Description("The runtime key used for licensing.")]
[DisplayName("RTK")]

        public string RTK {
          get { return _RTK; }
          // The display name is all capitals, while the indexer key is "rtk". Case-insensitive
          // comparison makes "rtk", "Rtk" and "RTK" equivalent everywhere in this class.
          set {
            _RTK = value;
            SetValue("RTK", value);
          }
        }
        /// <summary>
        /// Default SearchTerms if none are specified. Used for some tables such as Tweets where SearchTerms may be specified.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Misc")]
[DefaultValue("")]
[Description("Default SearchTerms if none are specified. Used for some tables such as Tweets where SearchTerms may be specified.")]
[DisplayName("Search Terms")]

        public string SearchTerms {
          get { return _SearchTerms; }
          // Empty by default. The string is stored as one value even if it contains spaces, since
          // only keys are stripped of whitespace, never values.
          set {
            _SearchTerms = value;
            SetValue("Search Terms", value);
          }
        }
        /// <summary>
        /// The certificate to be accepted from the server when connecting using TLS/SSL.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("")]
[Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
[EditorAttribute(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
[DisplayName("SSL Server Cert")]

        public string SSLServerCert {
          get { return _SSLServerCert; }
          // The multiline editor lets the value contain line breaks. Only the key is normalized,
          // so the value's whitespace and line breaks are kept.
          set {
            _SSLServerCert = value;
            SetValue("SSL Server Cert", value);
          }
        }
        /// <summary>
        /// The number of results to return per page of data retrieved from the Twitter stream.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("50")]
[Description("The number of results to return per page of data retrieved from the Twitter stream.")]
[DisplayName("Stream Page Size")]

        public string StreamPageSize {
          get { return _StreamPageSize; }
          // Default "50", held as text without parsing.
          set {
            _StreamPageSize = value;
            SetValue("Stream Page Size", value);
          }
        }
        /// <summary>
        /// The maximum number of seconds to continue waiting for results while streaming. When this value is reached and no tweets are returned, then the connection will be closed.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("0")]
[Description("The maximum number of seconds to continue waiting for results while streaming. When this value is reached and no tweets are returned, then the connection will be closed.")]
[DisplayName("Stream Timeout")]

        public string StreamTimeout {
          get { return _StreamTimeout; }
          // Default "0", held as text without parsing.
          set {
            _StreamTimeout = value;
            SetValue("Stream Timeout", value);
          }
        }
        /// <summary>
        /// This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue(true)]
[Description("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.")]
[DisplayName("Support Enhanced SQL")]

        public bool SupportEnhancedSQL {
          get { return _SupportEnhancedSQL; }
          // The second setting that defaults to true. Remove and Clear both set it back to true.
          set {
            _SupportEnhancedSQL = value;
            SetValue("Support Enhanced SQL", value);
          }
        }
        /// <summary>
        /// This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Schema")]
[DefaultValue("")]
[Description("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.")]
[DisplayName("Tables")]

        public string Tables {
          get { return _Tables; }
          // A comma-separated list such as "TableA,TableB" is held as one string and never split
          // here.
          set {
            _Tables = value;
            SetValue("Tables", value);
          }
        }
        /// <summary>
        /// The value in seconds until the timeout error is thrown, canceling the operation.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue("60")]
[Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
[DisplayName("Timeout")]

        public string Timeout {
          get { return _Timeout; }
          // Default "60". Through the indexer this setting is matched by the key "timeout".
          set {
            _Timeout = value;
            SetValue("Timeout", value);
          }
        }
        /// <summary>
        /// A boolean that indicates whether or not you would like to use app-only authentication.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Authentication")]
[DefaultValue(false)]
[Description("A boolean that indicates whether or not you would like to use app-only authentication.")]
[DisplayName("Use App Only Authentication")]

        public bool UseAppOnlyAuthentication {
          get { return _UseAppOnlyAuthentication; }
          // Boolean defaulting to false. Through the indexer it accepts only strings
          // Convert.ToBoolean understands.
          set {
            _UseAppOnlyAuthentication = value;
            SetValue("Use App Only Authentication", value);
          }
        }
        /// <summary>
        /// This property enables connection pooling.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("")]
[DefaultValue(false)]
[Description("This property enables connection pooling.")]
[DisplayName("Use Connection Pooling")]

        public bool UseConnectionPooling {
          get { return _UseConnectionPooling; }
          // Boolean defaulting to false. Mirrored into the base store as "True" or "False".
          set {
            _UseConnectionPooling = value;
            SetValue("Use Connection Pooling", value);
          }
        }
        /// <summary>
        /// The verbosity level that determines the amount of detail included in the log file.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Logging")]
[DefaultValue("1")]
[Description("The verbosity level that determines the amount of detail included in the log file.")]
[DisplayName("Verbosity")]

        public string Verbosity {
          get { return _Verbosity; }
          // Default "1", stored as text.
          set {
            _Verbosity = value;
            SetValue("Verbosity", value);
          }
        }
        /// <summary>
        /// Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.
        /// </summary>
[RefreshProperties(RefreshProperties.All)]
[Category("Schema")]
[DefaultValue("")]
[Description("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.")]
[DisplayName("Views")]

        public string Views {
          get { return _Views; }
          // The last of the 55 named settings. Each one is listed separately in Keys, Clear,
          // Remove, ContainsKey, TryGetValue and TrySetValue, so adding or renaming a setting
          // means editing all of those lists.
          set {
            _Views = value;
            SetValue("Views", value);
          }
        }

        /// <summary>
        /// gets or sets the value associated with the specifed key.
        /// </summary>
        /// <remarks>property value can be either the strongly typed value or a string (which will then be coerced to the target type).</remarks>
        /// <param name="key">a case insesitive keyword</param>
        /// <returns>the value associated with the key</returns>
        public override object this [string key] {
            get {
                // The getter returns typed values: a boxed bool for boolean settings, a string for
                // the others, and a string or null for extra keys.
                object value = null;
                // Any spacing or case of a known name works, e.g. this["Max  Rows"] normalizes to
                // "maxrows" and returns "-1" by default.
                if (TryGetValue (key, out value)) {
                    return value;
                } else {
                    // An unknown key throws ArgumentException instead of returning null.
                    // InvalidKeyword only builds the exception, so the throw happens here.
                    throw this.InvalidKeyword (key);
                }
            }
            set {
                // TrySetValue converts the value and calls the matching property setter, or stores
                // it in the extra-key dictionary. A failed conversion, such as FormatException,
                // escapes from this call.
                if (!TrySetValue (key, value)) {
                    // Names that are neither named settings nor listed extra keys, including
                    // "_persist_" names, are rejected with ArgumentException.
                    throw this.InvalidKeyword (key);
                }
            }
        }

        /// <summary>
        /// Clears the contents of the TwitterConnectionStringBuilder instance.
        /// Resets all properties to their default values.
        /// </summary>
        public override void Clear() {
// Empties the base store first, so no key counts as present for Remove until a setter mirrors it
// again.
base.Clear();
// Each default below must match the DefaultValue attribute and the value Remove restores for the
// same setting.
_AccountId = "";
_AutoCache = false;
_CacheConnection = "";
_CacheLocation = "%APPDATA%\\CData\\Twitter Data Provider";
_CacheMetadata = false;
_CacheProvider = "";
_CacheTolerance = "600";
_CallbackURL = "";
_ConnectionLifeTime = "0";
_FirewallPassword = "";
_FirewallPort = "";
_FirewallServer = "";
_FirewallType = "NONE";
_FirewallUser = "";
_InitiateOAuth = "OFF";
_IsPremiumTwitter = false;
_Location = "%APPDATA%\\CData\\Twitter Data Provider\\Schema";
_Logfile = "";
_MaxLogFileCount = "";
_MaxLogFileSize = "100MB";
_MaxRateLimitDelay = "60";
_MaxRows = "-1";
_OAuthAccessToken = "";
_OAuthAccessTokenSecret = "";
_OAuthClientId = "";
_OAuthClientSecret = "";
_OAuthSettingsLocation = "%APPDATA%\\CData\\Twitter Data Provider\\OAuthSettings.txt";
_Offline = false;
_Other = "";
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
_SearchTerms = "";
_SSLServerCert = "";
_StreamPageSize = "50";
_StreamTimeout = "0";
_SupportEnhancedSQL = true;
_Tables = "";
_Timeout = "60";
_UseAppOnlyAuthentication = false;
_UseConnectionPooling = false;
_Verbosity = "1";
_Views = "";
// Dropping the dictionary removes every extra value. UndocumentedProperties creates a new empty
// one on the next access.
_undocumentedProperties = null;            
        }

        public override ICollection Keys {
            // Returns only the 55 spaced display names. Extra keys and "_persist_" keys are never
            // part of this collection.
            get {
                // The list is built once and then reused. Its order is the order the
                // ConnectionString getter writes the named settings in.
                if (_validKeyWords==null) {
                  // Names are added in the same alphabetical order as the properties. Each must
                  // equal the string its setter passes to SetValue.
                  List<string> knownKeys = new List<string>();
                  knownKeys.Add("Account Id");
                  knownKeys.Add("Auto Cache");
                  knownKeys.Add("Cache Connection");
                  knownKeys.Add("Cache Location");
                  knownKeys.Add("Cache Metadata");
                  knownKeys.Add("Cache Provider");
                  knownKeys.Add("Cache Tolerance");
                  knownKeys.Add("Callback URL");
                  knownKeys.Add("Connection Life Time");
                  knownKeys.Add("Firewall Password");
                  knownKeys.Add("Firewall Port");
                  knownKeys.Add("Firewall Server");
                  knownKeys.Add("Firewall Type");
                  knownKeys.Add("Firewall User");
                  knownKeys.Add("Initiate OAuth");
                  knownKeys.Add("Is Premium Twitter");
                  knownKeys.Add("Location");
                  knownKeys.Add("Logfile");
                  knownKeys.Add("Max Log File Count");
                  knownKeys.Add("Max Log File Size");
                  knownKeys.Add("Max Rate Limit Delay");
                  knownKeys.Add("Max Rows");
                  knownKeys.Add("OAuth Access Token");
                  knownKeys.Add("OAuth Access Token Secret");
                  knownKeys.Add("OAuth Client Id");
                  knownKeys.Add("OAuth Client Secret");
                  knownKeys.Add("OAuth Settings Location");
                  knownKeys.Add("Offline");
                  knownKeys.Add("Other");
                  knownKeys.Add("Pool Idle Timeout");
                  knownKeys.Add("Pool Max Size");
                  knownKeys.Add("Pool Min Size");
                  knownKeys.Add("Pool Wait Time");
                  knownKeys.Add("Proxy Auth Scheme");
                  knownKeys.Add("Proxy Auto Detect");
                  knownKeys.Add("Proxy Exceptions");
                  knownKeys.Add("Proxy Password");
                  knownKeys.Add("Proxy Port");
                  knownKeys.Add("Proxy Server");
                  knownKeys.Add("Proxy SSL Type");
                  knownKeys.Add("Proxy User");
                  knownKeys.Add("Pseudo Columns");
                  knownKeys.Add("Readonly");
                  knownKeys.Add("RTK");
                  knownKeys.Add("Search Terms");
                  knownKeys.Add("SSL Server Cert");
                  knownKeys.Add("Stream Page Size");
                  knownKeys.Add("Stream Timeout");
                  knownKeys.Add("Support Enhanced SQL");
                  knownKeys.Add("Tables");
                  knownKeys.Add("Timeout");
                  knownKeys.Add("Use App Only Authentication");
                  knownKeys.Add("Use Connection Pooling");
                  knownKeys.Add("Verbosity");
                  knownKeys.Add("Views");
                  // The read-only wrapper keeps callers from adding or removing names through the
                  // returned collection.
                  _validKeyWords = new ReadOnlyCollection<string>(knownKeys.ToArray());
                }
                // The same instance is returned on every call after the first.
                return _validKeyWords;
            }
        }

        /// <summary>
        /// Removes the entry with the specified key from the TwitterConnectionStringBuilder instance.
        /// </summary>
        /// <param name="key">The key of the key/value pair to be removed from the connection string in this TwitterConnectionStringBuilder. </param>
        /// <returns>true if the key existed within the connection string and was removed; false if the key did not exist.</returns>
        public override bool Remove (string key) {
            // Only the spaced display name matches here. Remove("AccountId") fails even though
            // TryGetValue accepts it, because no whitespace is stripped. The base store must hold
            // the key for Remove to succeed; otherwise the field is left as is and the method
            // moves on.
            if (_comparer.Compare("Account Id", key) == 0 && base.Remove("Account Id")) {
                _AccountId = "";
                return true;
            }
            // The && short-circuits, so base.Remove runs only for the one display name that
            // matches. For a boolean setting a successful remove restores false.
            if (_comparer.Compare("Auto Cache", key) == 0 && base.Remove("Auto Cache")) {
                _AutoCache = false;
                return true;
            }
            if (_comparer.Compare("Cache Connection", key) == 0 && base.Remove("Cache Connection")) {
                _CacheConnection = "";
                return true;
            }
            if (_comparer.Compare("Cache Location", key) == 0 && base.Remove("Cache Location")) {
                _CacheLocation = "%APPDATA%\\CData\\Twitter Data Provider";
                return true;
            }
            if (_comparer.Compare("Cache Metadata", key) == 0 && base.Remove("Cache Metadata")) {
                _CacheMetadata = false;
                return true;
            }
            if (_comparer.Compare("Cache Provider", key) == 0 && base.Remove("Cache Provider")) {
                _CacheProvider = "";
                return true;
            }
            // Removing a setting writes its literal default straight into the field without
            // calling the setter, so nothing new is mirrored into the base store.
            if (_comparer.Compare("Cache Tolerance", key) == 0 && base.Remove("Cache Tolerance")) {
                _CacheTolerance = "600";
                return true;
            }
            if (_comparer.Compare("Callback URL", key) == 0 && base.Remove("Callback URL")) {
                _CallbackURL = "";
                return true;
            }
            if (_comparer.Compare("Connection Life Time", key) == 0 && base.Remove("Connection Life Time")) {
                _ConnectionLifeTime = "0";
                return true;
            }
            if (_comparer.Compare("Firewall Password", key) == 0 && base.Remove("Firewall Password")) {
                _FirewallPassword = "";
                return true;
            }
            if (_comparer.Compare("Firewall Port", key) == 0 && base.Remove("Firewall Port")) {
                _FirewallPort = "";
                return true;
            }
            if (_comparer.Compare("Firewall Server", key) == 0 && base.Remove("Firewall Server")) {
                _FirewallServer = "";
                return true;
            }
            if (_comparer.Compare("Firewall Type", key) == 0 && base.Remove("Firewall Type")) {
                _FirewallType = "NONE";
                return true;
            }
            if (_comparer.Compare("Firewall User", key) == 0 && base.Remove("Firewall User")) {
                _FirewallUser = "";
                return true;
            }
            if (_comparer.Compare("Initiate OAuth", key) == 0 && base.Remove("Initiate OAuth")) {
                _InitiateOAuth = "OFF";
                return true;
            }
            if (_comparer.Compare("Is Premium Twitter", key) == 0 && base.Remove("Is Premium Twitter")) {
                _IsPremiumTwitter = false;
                return true;
            }
            // For single-word names such as "Location", the Remove key and the display name are
            // identical.
            if (_comparer.Compare("Location", key) == 0 && base.Remove("Location")) {
                _Location = "%APPDATA%\\CData\\Twitter Data Provider\\Schema";
                return true;
            }
            if (_comparer.Compare("Logfile", key) == 0 && base.Remove("Logfile")) {
                _Logfile = "";
                return true;
            }
            if (_comparer.Compare("Max Log File Count", key) == 0 && base.Remove("Max Log File Count")) {
                _MaxLogFileCount = "";
                return true;
            }
            if (_comparer.Compare("Max Log File Size", key) == 0 && base.Remove("Max Log File Size")) {
                _MaxLogFileSize = "100MB";
                return true;
            }
            if (_comparer.Compare("Max Rate Limit Delay", key) == 0 && base.Remove("Max Rate Limit Delay")) {
                _MaxRateLimitDelay = "60";
                return true;
            }
            if (_comparer.Compare("Max Rows", key) == 0 && base.Remove("Max Rows")) {
                _MaxRows = "-1";
                return true;
            }
            if (_comparer.Compare("OAuth Access Token", key) == 0 && base.Remove("OAuth Access Token")) {
                _OAuthAccessToken = "";
                return true;
            }
            if (_comparer.Compare("OAuth Access Token Secret", key) == 0 && base.Remove("OAuth Access Token Secret")) {
                _OAuthAccessTokenSecret = "";
                return true;
            }
            if (_comparer.Compare("OAuth Client Id", key) == 0 && base.Remove("OAuth Client Id")) {
                _OAuthClientId = "";
                return true;
            }
            if (_comparer.Compare("OAuth Client Secret", key) == 0 && base.Remove("OAuth Client Secret")) {
                _OAuthClientSecret = "";
                return true;
            }
            if (_comparer.Compare("OAuth Settings Location", key) == 0 && base.Remove("OAuth Settings Location")) {
                _OAuthSettingsLocation = "%APPDATA%\\CData\\Twitter Data Provider\\OAuthSettings.txt";
                return true;
            }
            if (_comparer.Compare("Offline", key) == 0 && base.Remove("Offline")) {
                _Offline = false;
                return true;
            }
            if (_comparer.Compare("Other", key) == 0 && base.Remove("Other")) {
                _Other = "";
                return true;
            }
            if (_comparer.Compare("Pool Idle Timeout", key) == 0 && base.Remove("Pool Idle Timeout")) {
                _PoolIdleTimeout = "";
                return true;
            }
            if (_comparer.Compare("Pool Max Size", key) == 0 && base.Remove("Pool Max Size")) {
                _PoolMaxSize = "100";
                return true;
            }
            if (_comparer.Compare("Pool Min Size", key) == 0 && base.Remove("Pool Min Size")) {
                _PoolMinSize = "1";
                return true;
            }
            if (_comparer.Compare("Pool Wait Time", key) == 0 && base.Remove("Pool Wait Time")) {
                _PoolWaitTime = "";
                return true;
            }
            if (_comparer.Compare("Proxy Auth Scheme", key) == 0 && base.Remove("Proxy Auth Scheme")) {
                _ProxyAuthScheme = "BASIC";
                return true;
            }
            // The default restored here is true, matching Clear and the DefaultValue attribute.
            if (_comparer.Compare("Proxy Auto Detect", key) == 0 && base.Remove("Proxy Auto Detect")) {
                _ProxyAutoDetect = true;
                return true;
            }
            if (_comparer.Compare("Proxy Exceptions", key) == 0 && base.Remove("Proxy Exceptions")) {
                _ProxyExceptions = "";
                return true;
            }
            if (_comparer.Compare("Proxy Password", key) == 0 && base.Remove("Proxy Password")) {
                _ProxyPassword = "";
                return true;
            }
            if (_comparer.Compare("Proxy Port", key) == 0 && base.Remove("Proxy Port")) {
                _ProxyPort = "80";
                return true;
            }
            if (_comparer.Compare("Proxy Server", key) == 0 && base.Remove("Proxy Server")) {
                _ProxyServer = "";
                return true;
            }
            if (_comparer.Compare("Proxy SSL Type", key) == 0 && base.Remove("Proxy SSL Type")) {
                _ProxySSLType = "AUTO";
                return true;
            }
            if (_comparer.Compare("Proxy User", key) == 0 && base.Remove("Proxy User")) {
                _ProxyUser = "";
                return true;
            }
            if (_comparer.Compare("Pseudo Columns", key) == 0 && base.Remove("Pseudo Columns")) {
                _PseudoColumns = "";
                return true;
            }
            if (_comparer.Compare("Readonly", key) == 0 && base.Remove("Readonly")) {
                _Readonly = false;
                return true;
            }
            if (_comparer.Compare("RTK", key) == 0 && base.Remove("RTK")) {
                _RTK = "";
                return true;
            }
            if (_comparer.Compare("Search Terms", key) == 0 && base.Remove("Search Terms")) {
                _SearchTerms = "";
                return true;
            }
            if (_comparer.Compare("SSL Server Cert", key) == 0 && base.Remove("SSL Server Cert")) {
                _SSLServerCert = "";
                return true;
            }
            if (_comparer.Compare("Stream Page Size", key) == 0 && base.Remove("Stream Page Size")) {
                _StreamPageSize = "50";
                return true;
            }
            if (_comparer.Compare("Stream Timeout", key) == 0 && base.Remove("Stream Timeout")) {
                _StreamTimeout = "0";
                return true;
            }
            if (_comparer.Compare("Support Enhanced SQL", key) == 0 && base.Remove("Support Enhanced SQL")) {
                _SupportEnhancedSQL = true;
                return true;
            }
            if (_comparer.Compare("Tables", key) == 0 && base.Remove("Tables")) {
                _Tables = "";
                return true;
            }
            if (_comparer.Compare("Timeout", key) == 0 && base.Remove("Timeout")) {
                _Timeout = "60";
                return true;
            }
            if (_comparer.Compare("Use App Only Authentication", key) == 0 && base.Remove("Use App Only Authentication")) {
                _UseAppOnlyAuthentication = false;
                return true;
            }
            if (_comparer.Compare("Use Connection Pooling", key) == 0 && base.Remove("Use Connection Pooling")) {
                _UseConnectionPooling = false;
                return true;
            }
            if (_comparer.Compare("Verbosity", key) == 0 && base.Remove("Verbosity")) {
                _Verbosity = "1";
                return true;
            }
            if (_comparer.Compare("Views", key) == 0 && base.Remove("Views")) {
                _Views = "";
                return true;
            }
            // Reached for unknown keys, for compact names such as "ProxyPort", and for named
            // settings not present in the base store. Extra-key values are never removed by this
            // method.
            return false;
        }


        /// <summary>
        /// Determines whether the TwitterConnectionStringBuilder contains a specific key.
        /// </summary>
        /// <param name="keyword">The key to locate in the TwitterConnectionStringBuilder.</param>
        /// <returns>true if the TwitterConnectionStringBuilder contains an entry with the specified key; otherwise false.</returns>
        public override bool ContainsKey(string keyword) {
            // Each known setting matches in two forms: the compact name and the spaced display
            // name, both ignoring case. It returns true whether or not the setting has a value,
            // e.g. ContainsKey("ACCOUNTID") is true on a fresh builder.
            if (_comparer.Compare("AccountId", keyword) == 0 || _comparer.Compare("Account Id", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("AutoCache", keyword) == 0 || _comparer.Compare("Auto Cache", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("CacheConnection", keyword) == 0 || _comparer.Compare("Cache Connection", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("CacheLocation", keyword) == 0 || _comparer.Compare("Cache Location", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("CacheMetadata", keyword) == 0 || _comparer.Compare("Cache Metadata", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("CacheProvider", keyword) == 0 || _comparer.Compare("Cache Provider", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("CacheTolerance", keyword) == 0 || _comparer.Compare("Cache Tolerance", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("CallbackURL", keyword) == 0 || _comparer.Compare("Callback URL", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("ConnectionLifeTime", keyword) == 0 || _comparer.Compare("Connection Life Time", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("FirewallPassword", keyword) == 0 || _comparer.Compare("Firewall Password", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("FirewallPort", keyword) == 0 || _comparer.Compare("Firewall Port", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("FirewallServer", keyword) == 0 || _comparer.Compare("Firewall Server", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("FirewallType", keyword) == 0 || _comparer.Compare("Firewall Type", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("FirewallUser", keyword) == 0 || _comparer.Compare("Firewall User", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("InitiateOAuth", keyword) == 0 || _comparer.Compare("Initiate OAuth", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("IsPremiumTwitter", keyword) == 0 || _comparer.Compare("Is Premium Twitter", keyword) == 0) {
                return true;
            }
            // For single-word names both comparisons test the same string, so the second adds
            // nothing but keeps the pattern uniform.
            if (_comparer.Compare("Location", keyword) == 0 || _comparer.Compare("Location", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("Logfile", keyword) == 0 || _comparer.Compare("Logfile", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("MaxLogFileCount", keyword) == 0 || _comparer.Compare("Max Log File Count", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("MaxLogFileSize", keyword) == 0 || _comparer.Compare("Max Log File Size", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("MaxRateLimitDelay", keyword) == 0 || _comparer.Compare("Max Rate Limit Delay", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("MaxRows", keyword) == 0 || _comparer.Compare("Max Rows", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("OAuthAccessToken", keyword) == 0 || _comparer.Compare("OAuth Access Token", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("OAuthAccessTokenSecret", keyword) == 0 || _comparer.Compare("OAuth Access Token Secret", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("OAuthClientId", keyword) == 0 || _comparer.Compare("OAuth Client Id", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("OAuthClientSecret", keyword) == 0 || _comparer.Compare("OAuth Client Secret", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("OAuthSettingsLocation", keyword) == 0 || _comparer.Compare("OAuth Settings Location", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("Offline", keyword) == 0 || _comparer.Compare("Offline", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("Other", keyword) == 0 || _comparer.Compare("Other", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("PoolIdleTimeout", keyword) == 0 || _comparer.Compare("Pool Idle Timeout", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("PoolMaxSize", keyword) == 0 || _comparer.Compare("Pool Max Size", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("PoolMinSize", keyword) == 0 || _comparer.Compare("Pool Min Size", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("PoolWaitTime", keyword) == 0 || _comparer.Compare("Pool Wait Time", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("ProxyAuthScheme", keyword) == 0 || _comparer.Compare("Proxy Auth Scheme", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("ProxyAutoDetect", keyword) == 0 || _comparer.Compare("Proxy Auto Detect", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("ProxyExceptions", keyword) == 0 || _comparer.Compare("Proxy Exceptions", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("ProxyPassword", keyword) == 0 || _comparer.Compare("Proxy Password", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("ProxyPort", keyword) == 0 || _comparer.Compare("Proxy Port", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("ProxyServer", keyword) == 0 || _comparer.Compare("Proxy Server", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("ProxySSLType", keyword) == 0 || _comparer.Compare("Proxy SSL Type", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("ProxyUser", keyword) == 0 || _comparer.Compare("Proxy User", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("PseudoColumns", keyword) == 0 || _comparer.Compare("Pseudo Columns", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("Readonly", keyword) == 0 || _comparer.Compare("Readonly", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("RTK", keyword) == 0 || _comparer.Compare("RTK", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("SearchTerms", keyword) == 0 || _comparer.Compare("Search Terms", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("SSLServerCert", keyword) == 0 || _comparer.Compare("SSL Server Cert", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("StreamPageSize", keyword) == 0 || _comparer.Compare("Stream Page Size", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("StreamTimeout", keyword) == 0 || _comparer.Compare("Stream Timeout", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("SupportEnhancedSQL", keyword) == 0 || _comparer.Compare("Support Enhanced SQL", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("Tables", keyword) == 0 || _comparer.Compare("Tables", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("Timeout", keyword) == 0 || _comparer.Compare("Timeout", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("UseAppOnlyAuthentication", keyword) == 0 || _comparer.Compare("Use App Only Authentication", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("UseConnectionPooling", keyword) == 0 || _comparer.Compare("Use Connection Pooling", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("Verbosity", keyword) == 0 || _comparer.Compare("Verbosity", keyword) == 0) {
                return true;
            }
            if (_comparer.Compare("Views", keyword) == 0 || _comparer.Compare("Views", keyword) == 0) {
                return true;
            }
            // Extra keys and any other names are answered only by the base store. A value kept
            // just in the extra-key dictionary, such as "batchsize", is not seen here.
            return base.ContainsKey(keyword);
        }

        /// <summary>
        /// Returns rather than throws, so each caller decides where the throw happens. The keyword
        /// is inserted into the "{0}" slot of the message.
        /// </summary>
        private Exception InvalidKeyword(string keyword) {
          // The message text is formatted by MessageFormatter2 with the keyword as its single
          // argument.
          return new ArgumentException(MessageFormatter2.Format("Keyword not supported: '{0}'", new object[] { keyword }));
        }

        /// <summary>
        /// Called only by the property setters, always with the spaced display name, which is also
        /// the key Remove deletes.
        /// </summary>
        private void SetValue(string key, object value) {
          // Goes to base[key] directly, so this class's own indexer and TrySetValue are not
          // re-entered. Non-null values are stored as strings, e.g. true becomes "True", and null
          // is passed on unchanged.
          base[key] = (value != null) ? Convert.ToString(value) : null;
        }

        /// <summary>
        /// Retrieves a value corresponding to the supplied key from this TwitterConnectionStringBuilder.
        /// </summary>
        /// <param name="key">The key of the item to retrieve.</param>
        /// <param name="value">The value corresponding to the key.</param>
        /// <returns>true if keyword was found within the connection string, false otherwise.</returns>
        public override bool TryGetValue (string key, out object value) {
            // Deletes every run of whitespace and lowercases, e.g. "Use Connection  Pooling"
            // becomes "useconnectionpooling". A null key makes Regex.Replace throw
            // ArgumentNullException before any lookup.
            key = regex.Replace(key, String.Empty).ToLowerInvariant();
            // Ensures value is null on every path that returns false.
            value = null;

            // Keys are compared in compact lowercase form. A name that still contains punctuation,
            // such as "account_id", matches nothing here.
            if (_comparer.Compare("accountid", key) == 0) {
                value = this.AccountId;
                return true;
            }
            if (_comparer.Compare("autocache", key) == 0) {
                // Boolean settings come back as boxed bool values, not strings. Callers such as
                // the ConnectionString getter convert them to text themselves.
                value = this.AutoCache;
                return true;
            }
            if (_comparer.Compare("cacheconnection", key) == 0) {
                value = this.CacheConnection;
                return true;
            }
            if (_comparer.Compare("cachelocation", key) == 0) {
                value = this.CacheLocation;
                return true;
            }
            if (_comparer.Compare("cachemetadata", key) == 0) {
                value = this.CacheMetadata;
                return true;
            }
            if (_comparer.Compare("cacheprovider", key) == 0) {
                value = this.CacheProvider;
                return true;
            }
            if (_comparer.Compare("cachetolerance", key) == 0) {
                value = this.CacheTolerance;
                return true;
            }
            if (_comparer.Compare("callbackurl", key) == 0) {
                value = this.CallbackURL;
                return true;
            }
            if (_comparer.Compare("connectionlifetime", key) == 0) {
                value = this.ConnectionLifeTime;
                return true;
            }
            if (_comparer.Compare("firewallpassword", key) == 0) {
                value = this.FirewallPassword;
                return true;
            }
            if (_comparer.Compare("firewallport", key) == 0) {
                value = this.FirewallPort;
                return true;
            }
            if (_comparer.Compare("firewallserver", key) == 0) {
                value = this.FirewallServer;
                return true;
            }
            if (_comparer.Compare("firewalltype", key) == 0) {
                value = this.FirewallType;
                return true;
            }
            if (_comparer.Compare("firewalluser", key) == 0) {
                value = this.FirewallUser;
                return true;
            }
            if (_comparer.Compare("initiateoauth", key) == 0) {
                value = this.InitiateOAuth;
                return true;
            }
            if (_comparer.Compare("ispremiumtwitter", key) == 0) {
                value = this.IsPremiumTwitter;
                return true;
            }
            if (_comparer.Compare("location", key) == 0) {
                value = this.Location;
                return true;
            }
            if (_comparer.Compare("logfile", key) == 0) {
                value = this.Logfile;
                return true;
            }
            if (_comparer.Compare("maxlogfilecount", key) == 0) {
                value = this.MaxLogFileCount;
                return true;
            }
            if (_comparer.Compare("maxlogfilesize", key) == 0) {
                value = this.MaxLogFileSize;
                return true;
            }
            if (_comparer.Compare("maxratelimitdelay", key) == 0) {
                value = this.MaxRateLimitDelay;
                return true;
            }
            if (_comparer.Compare("maxrows", key) == 0) {
                value = this.MaxRows;
                return true;
            }
            if (_comparer.Compare("oauthaccesstoken", key) == 0) {
                value = this.OAuthAccessToken;
                return true;
            }
            if (_comparer.Compare("oauthaccesstokensecret", key) == 0) {
                value = this.OAuthAccessTokenSecret;
                return true;
            }
            if (_comparer.Compare("oauthclientid", key) == 0) {
                value = this.OAuthClientId;
                return true;
            }
            if (_comparer.Compare("oauthclientsecret", key) == 0) {
                value = this.OAuthClientSecret;
                return true;
            }
            if (_comparer.Compare("oauthsettingslocation", key) == 0) {
                value = this.OAuthSettingsLocation;
                return true;
            }
            if (_comparer.Compare("offline", key) == 0) {
                value = this.Offline;
                return true;
            }
            if (_comparer.Compare("other", key) == 0) {
                value = this.Other;
                return true;
            }
            if (_comparer.Compare("poolidletimeout", key) == 0) {
                value = this.PoolIdleTimeout;
                return true;
            }
            if (_comparer.Compare("poolmaxsize", key) == 0) {
                value = this.PoolMaxSize;
                return true;
            }
            if (_comparer.Compare("poolminsize", key) == 0) {
                value = this.PoolMinSize;
                return true;
            }
            if (_comparer.Compare("poolwaittime", key) == 0) {
                value = this.PoolWaitTime;
                return true;
            }
            if (_comparer.Compare("proxyauthscheme", key) == 0) {
                value = this.ProxyAuthScheme;
                return true;
            }
            if (_comparer.Compare("proxyautodetect", key) == 0) {
                value = this.ProxyAutoDetect;
                return true;
            }
            if (_comparer.Compare("proxyexceptions", key) == 0) {
                value = this.ProxyExceptions;
                return true;
            }
            if (_comparer.Compare("proxypassword", key) == 0) {
                value = this.ProxyPassword;
                return true;
            }
            if (_comparer.Compare("proxyport", key) == 0) {
                value = this.ProxyPort;
                return true;
            }
            if (_comparer.Compare("proxyserver", key) == 0) {
                value = this.ProxyServer;
                return true;
            }
            if (_comparer.Compare("proxyssltype", key) == 0) {
                value = this.ProxySSLType;
                return true;
            }
            if (_comparer.Compare("proxyuser", key) == 0) {
                value = this.ProxyUser;
                return true;
            }
            if (_comparer.Compare("pseudocolumns", key) == 0) {
                value = this.PseudoColumns;
                return true;
            }
            if (_comparer.Compare("readonly", key) == 0) {
                value = this.Readonly;
                return true;
            }
            if (_comparer.Compare("rtk", key) == 0) {
                value = this.RTK;
                return true;
            }
            if (_comparer.Compare("searchterms", key) == 0) {
                value = this.SearchTerms;
                return true;
            }
            if (_comparer.Compare("sslservercert", key) == 0) {
                value = this.SSLServerCert;
                return true;
            }
            if (_comparer.Compare("streampagesize", key) == 0) {
                value = this.StreamPageSize;
                return true;
            }
            if (_comparer.Compare("streamtimeout", key) == 0) {
                value = this.StreamTimeout;
                return true;
            }
            if (_comparer.Compare("supportenhancedsql", key) == 0) {
                value = this.SupportEnhancedSQL;
                return true;
            }
            if (_comparer.Compare("tables", key) == 0) {
                value = this.Tables;
                return true;
            }
            if (_comparer.Compare("timeout", key) == 0) {
                value = this.Timeout;
                return true;
            }
            if (_comparer.Compare("useapponlyauthentication", key) == 0) {
                value = this.UseAppOnlyAuthentication;
                return true;
            }
            if (_comparer.Compare("useconnectionpooling", key) == 0) {
                value = this.UseConnectionPooling;
                return true;
            }
            if (_comparer.Compare("verbosity", key) == 0) {
                value = this.Verbosity;
                return true;
            }
            if (_comparer.Compare("views", key) == 0) {
                value = this.Views;
                return true;
            }

// Listed extra keys count as found even when no value was set. The list is compared with
// case-sensitive List.Contains, which works because the key is already lowercased.
if(ProviderUndocumentedPropertyList.Contains(key))
            {
              // The dictionary uses the default case-sensitive comparer. Entries are stored in
              // normalized form by TrySetValue, so the normalized key finds them.
              if(UndocumentedProperties.ContainsKey(key))
              {
                value = UndocumentedProperties[key];
              }
              else
              {
                // A listed extra key that was never set is still reported as found, with a null
                // value. The indexer getter returns null for it instead of throwing.
                value = null;
              }
              // Returning true for any listed name means the indexer getter never throws for these
              // keys.
              return true;
            }
            else if(key.StartsWith("_persist_"))
            {
              // Names starting with "_persist_" are read from the same dictionary. TrySetValue has
              // no branch for them, so this class never adds them; they arrive only through the
              // internal UndocumentedProperties property.
              value = UndocumentedProperties.ContainsKey(key) ? UndocumentedProperties[key] : null;
              return true;
            }
            // Unknown names return false with value left null. The indexer turns this into
            // ArgumentException.
            return false;
        }

/// <summary>
/// Internal so other code in the assembly can read and write extra values directly, bypassing
/// TrySetValue and its list check.
/// </summary>
internal Dictionary<string, string> UndocumentedProperties {
   get {
     // Created on first use and again after Clear has set the field to null, so callers never see
     // null.
     if(_undocumentedProperties == null)
     {
       // Uses ordinal, case-sensitive keys, unlike the case-insensitive comparison used for named
       // settings. Entries must therefore already be in lowercase form to be found.
       _undocumentedProperties = new Dictionary<string, string>();
     }
     return _undocumentedProperties;
  }
}
/// <summary>
/// Private and filled on first read from GetDefaultUndocumentedPropertyList, giving each builder
/// its own list instance.
/// </summary>
private List<string> ProviderUndocumentedPropertyList{ 
  get {
    // Only the first read builds the list. Clear leaves it in place.
    if(_providerUndocumentedPropertyList == null)
    {
      _providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
    }
    return _providerUndocumentedPropertyList;
  }
}
/// <summary>
/// Creates a new list on every call, so no instance shares or changes another's copy.
/// </summary>
private static List<string> GetDefaultUndocumentedPropertyList() {

  // Every entry is lowercase with no whitespace, the same form the normalizer produces. A name
  // added with capitals or spaces would never match a normalized key.
  List<string> retList = new List<string>(new string[] {"allowloadlocalinfile","allowlocalinfile","allowreadonlycolumnsinupdate","batchsize","booleanasbit","booleancolumnsize","cachecommandtimeout","cachedriver","cacheoptions","cacheschema","cachestatusconnection","cachestatusprovider","cachetransactionsize","charset","checkpromptmode","class","clientculture","connectonopen","connecttimeout","contentbidiformatstr","convertdatetimetogmt","culture","database","datestringformat","datetimestringformat","defaultcolumnsize","defaultdecimalprecision","defaultdecimalscale","defaultdomain","defaulttimestampscale","directquerylimit","disabletelemetry","driver","emptydatevalue","enableforeignkeydetection","enableloosecriteriaevaluation","enablemultipesyncs","enablepowerbicriteriamodifier","encalgo","enciv","enckey","enckeylen","excludeembeddedschemas","executestoredprocforschema","hideconnectionstringinlog","ignoretypeerrors","ignoretypes","includedualtable","includesynonyms","jar","jdbcdriverclassname","jdbcurl","limitkeysize","logprefix","maptoint","maptolongvarchar","maptowvarchar","maximumcolumnsize","maxkeycolumnsize","maxprecision","maxthreads","metadatabidiformatstr","minimumdatetime","oauthtokenleasetime","odadriverclass","odajndiname","odapassword","odapropertyconfigid","odaurl","odauser","oemkey","password","preferreddateformats","preloaddatalocation","prompt","pwd","querycache","remarksreporting","replaceinvaliddateswithnull","replaceinvalidtypeswithnull","replicateignoredeletederrors","replicateinterval","replicatestartdate","returncatalog","returnschema","returnviewsastables","schemacacheduration","selectmethod","setbigstringtryclob","sslcert","supportaccesslinkedmode","supportscatalogsintabledefinitions","supportsschemasintabledefinitions","throwskeynotfound","timestringformat","transactionasbatch","uid","uppercaseidentifiers","url","usecacheinaccesslinkedmode","user","username","validatestoredprocedureparameters"});
  // The caller stores this list as is, so its order decides the order of extra keys in the
  // ConnectionString getter.
  return retList;
}


        /// <summary>
        /// Private counterpart of TryGetValue used by the indexer setter. It uses the same key
        /// normalization, so any spacing or case of a known name is accepted.
        /// </summary>
        private bool TrySetValue (string key, object value) {
            // The same normalization as in TryGetValue. "Proxy Port" and "PROXYPORT" both become
            // "proxyport".
            key = regex.Replace(key, String.Empty).ToLowerInvariant();
            if (_comparer.Compare("accountid", key) == 0) {
                // String settings go through Convert.ToString, so a null value becomes "" and a
                // number such as 42 becomes "42", using the current culture.
                AccountId = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("autocache", key) == 0) {
                // Convert.ToBoolean accepts a bool, a number (zero is false), or the strings
                // "true" or "false" ignoring case and surrounding whitespace. Other strings throw
                // FormatException and no field changes.
                AutoCache = Convert.ToBoolean(value);
                return true;
            }
            if (_comparer.Compare("cacheconnection", key) == 0) {
                CacheConnection = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("cachelocation", key) == 0) {
                CacheLocation = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("cachemetadata", key) == 0) {
                CacheMetadata = Convert.ToBoolean(value);
                return true;
            }
            if (_comparer.Compare("cacheprovider", key) == 0) {
                CacheProvider = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("cachetolerance", key) == 0) {
                CacheTolerance = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("callbackurl", key) == 0) {
                CallbackURL = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("connectionlifetime", key) == 0) {
                ConnectionLifeTime = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("firewallpassword", key) == 0) {
                FirewallPassword = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("firewallport", key) == 0) {
                FirewallPort = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("firewallserver", key) == 0) {
                FirewallServer = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("firewalltype", key) == 0) {
                // Values for settings with candidate lists are converted to strings and stored
                // without checking them against the list.
                FirewallType = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("firewalluser", key) == 0) {
                FirewallUser = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("initiateoauth", key) == 0) {
                InitiateOAuth = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("ispremiumtwitter", key) == 0) {
                IsPremiumTwitter = Convert.ToBoolean(value);
                return true;
            }
            if (_comparer.Compare("location", key) == 0) {
                Location = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("logfile", key) == 0) {
                Logfile = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("maxlogfilecount", key) == 0) {
                MaxLogFileCount = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("maxlogfilesize", key) == 0) {
                MaxLogFileSize = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("maxratelimitdelay", key) == 0) {
                MaxRateLimitDelay = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("maxrows", key) == 0) {
                MaxRows = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("oauthaccesstoken", key) == 0) {
                OAuthAccessToken = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("oauthaccesstokensecret", key) == 0) {
                OAuthAccessTokenSecret = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("oauthclientid", key) == 0) {
                OAuthClientId = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("oauthclientsecret", key) == 0) {
                OAuthClientSecret = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("oauthsettingslocation", key) == 0) {
                OAuthSettingsLocation = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("offline", key) == 0) {
                Offline = Convert.ToBoolean(value);
                return true;
            }
            if (_comparer.Compare("other", key) == 0) {
                Other = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("poolidletimeout", key) == 0) {
                PoolIdleTimeout = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("poolmaxsize", key) == 0) {
                PoolMaxSize = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("poolminsize", key) == 0) {
                PoolMinSize = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("poolwaittime", key) == 0) {
                PoolWaitTime = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("proxyauthscheme", key) == 0) {
                ProxyAuthScheme = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("proxyautodetect", key) == 0) {
                ProxyAutoDetect = Convert.ToBoolean(value);
                return true;
            }
            if (_comparer.Compare("proxyexceptions", key) == 0) {
                ProxyExceptions = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("proxypassword", key) == 0) {
                ProxyPassword = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("proxyport", key) == 0) {
                ProxyPort = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("proxyserver", key) == 0) {
                ProxyServer = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("proxyssltype", key) == 0) {
                ProxySSLType = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("proxyuser", key) == 0) {
                ProxyUser = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("pseudocolumns", key) == 0) {
                PseudoColumns = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("readonly", key) == 0) {
                Readonly = Convert.ToBoolean(value);
                return true;
            }
            if (_comparer.Compare("rtk", key) == 0) {
                RTK = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("searchterms", key) == 0) {
                SearchTerms = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("sslservercert", key) == 0) {
                SSLServerCert = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("streampagesize", key) == 0) {
                StreamPageSize = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("streamtimeout", key) == 0) {
                StreamTimeout = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("supportenhancedsql", key) == 0) {
                SupportEnhancedSQL = Convert.ToBoolean(value);
                return true;
            }
            if (_comparer.Compare("tables", key) == 0) {
                Tables = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("timeout", key) == 0) {
                Timeout = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("useapponlyauthentication", key) == 0) {
                UseAppOnlyAuthentication = Convert.ToBoolean(value);
                return true;
            }
            if (_comparer.Compare("useconnectionpooling", key) == 0) {
                UseConnectionPooling = Convert.ToBoolean(value);
                return true;
            }
            if (_comparer.Compare("verbosity", key) == 0) {
                Verbosity = Convert.ToString(value);
                return true;
            }
            if (_comparer.Compare("views", key) == 0) {
                Views = Convert.ToString(value);
                return true;
            }

// Only names from the provider list are accepted here. A "_persist_" name falls through and
// returns false, so the indexer setter rejects it.
if(ProviderUndocumentedPropertyList.Contains(key))
            {
              // The existing entry is overwritten, so the last value set for a repeated key wins.
              if(UndocumentedProperties.ContainsKey(key))
              {
                // Stored as a string, and only in the dictionary, not in the base store. The
                // ConnectionString getter's second loop is the only place these values are written
                // out.
                UndocumentedProperties[key] = Convert.ToString(value);
              }
              else
              {
                // A null value is stored as "", because Convert.ToString turns null into an empty
                // string.
                UndocumentedProperties.Add(key, Convert.ToString(value));
              }
              // No field or base-store entry changes for extra keys, so ContainsKey and Remove do
              // not see them.
              return true;
            }
            // The indexer setter turns false into ArgumentException naming the original key.
            return false;
        }

        /// <summary>
        /// Matches one or more whitespace characters and is shared by all instances. Replacing each
        /// match with the empty string deletes all spacing from a key.
        /// </summary>
        private static Regex regex = new Regex("\\s+");
    }
}
