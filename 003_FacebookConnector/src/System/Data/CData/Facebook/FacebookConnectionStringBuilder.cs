/*
 * Builds and reads connection strings for the Facebook data provider on top of
 * DbConnectionStringBuilder, keeping each of 54 documented settings in two places: a typed backing
 * field that the public properties return, and text in the base class store under its spaced
 * display name, written by SetValue. Keys given to the indexer are normalized by stripping
 * whitespace and lowercasing. TryGetValue and TrySetValue then route each key to the matching
 * property, or to a per-instance dictionary for names on a fixed list of undocumented settings.
 * Clear and Remove put fields back to the same defaults that the DefaultValue attributes name.
 * Reading ConnectionString walks Keys and then the undocumented list, handing the pairs that have
 * been set to a composer. Writing it rebuilds the text through a parser and composer before the
 * base setter takes it.
 */
using System;
using System.Data.CData.Facebook;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Common;
using System.Text.RegularExpressions;
namespace System.Data.CData.Facebook {
    /// <include file='..\Doc\DocComments.xml' path='docs/FacebookConnectionStringBuilder/*' />
    [System.ComponentModel.TypeConverter(typeof(FacebookConnectionStringBuilderPropertySorter))]
    [System.ComponentModel.DefaultProperty("Version")]
    public class FacebookConnectionStringBuilder : DbConnectionStringBuilder
    {
        #region Fields
        /// <summary>
        /// Typed backing stores for the public properties, one per documented setting. Bool
        /// settings are kept as bool and all others as unparsed strings, including numeric-looking
        /// ones such as timeouts, ports and pool sizes. Clear fills these fields with defaults
        /// without touching the base store, so a field can hold a value that the base store has no
        /// entry for.
        /// </summary>
        string _AggregateFormat;
        string _AuthenticateAsPage;
        /// <summary>
        /// Bool fields get their values from Convert.ToBoolean in TrySetValue. Connection-string
        /// text such as "true" or "False" reaches them, while text like "1" or "yes" makes that
        /// conversion throw a FormatException before the field changes.
        /// </summary>
        bool _AutoCache;
        string _CacheConnection;
        string _CacheLocation;
        bool _CacheMetadata;
        string _CacheProvider;
        string _CacheTolerance;
        string _CallbackURL;
        string _ConnectionLifeTime;
        string _FirewallPassword;
        string _FirewallPort;
        string _FirewallServer;
        string _FirewallType;
        string _FirewallUser;
        string _InitiateOAuth;
        string _Location;
        string _Logfile;
        string _MaxLogFileCount;
        string _MaxLogFileSize;
        string _MaxRows;
        string _OAuthAccessToken;
        string _OAuthClientId;
        string _OAuthClientSecret;
        string _OAuthSettingsLocation;
        string _OAuthVerifier;
        bool _Offline;
        string _Other;
        string _Pagesize;
        string _PoolIdleTimeout;
        string _PoolMaxSize;
        string _PoolMinSize;
        string _PoolWaitTime;
        string _ProxyAuthScheme;
        bool _ProxyAutoDetect;
        string _ProxyExceptions;
        string _ProxyPassword;
        string _ProxyPort;
        string _ProxyServer;
        string _ProxySSLType;
        string _ProxyUser;
        string _PseudoColumns;
        bool _Readonly;
        string _RTK;
        string _SSLServerCert;
        bool _SupportEnhancedSQL;
        string _Tables;
        string _Target;
        string _Timeout;
        bool _UploadLinkedMedia;
        bool _UseConnectionPooling;
        string _Verbosity;
        string _Version;
        string _Views;

        /// <summary>
        /// Values for keys on the undocumented list, keyed by the lowercase, whitespace-free name
        /// that TrySetValue produces. The dictionary uses default case-sensitive string comparison,
        /// so only that normalized form finds an entry. It is created on first use through
        /// UndocumentedProperties and set back to null by Clear.
        /// </summary>
        Dictionary<string, string> _undocumentedProperties = null;
        /// <summary>
        /// Filled lazily from GetDefaultUndocumentedPropertyList. Its order fixes the order in
        /// which undocumented pairs are appended when ConnectionString is read, and Clear leaves it
        /// in place.
        /// </summary>
        List<string> _providerUndocumentedPropertyList = null;
        #endregion

        /// <include file='..\Doc\DocComments.xml' path='docs/FacebookConnectionStringBuilder/Constructor/*' />
        public FacebookConnectionStringBuilder() : this("")
        {
        }
        /// <summary>
        /// Cache for the Keys property, built on first read and then reused for the life of the
        /// instance, since the keyword list it holds is fixed.
        /// </summary>
        private ReadOnlyCollection<string> _validKeyWords = null;
        /// <summary>
        /// Ordinal, case-insensitive comparison used by every name match in Remove, ContainsKey,
        /// TryGetValue and TrySetValue. "TIMEOUT" and "timeout" therefore select the same branch,
        /// and no culture-specific rules take part.
        /// </summary>
        private StringComparer _comparer = StringComparer.OrdinalIgnoreCase;

        /// <include file='..\Doc\DocComments.xml' path='docs/FacebookConnectionStringBuilder/Constructor/*' />
        public FacebookConnectionStringBuilder(string connString)
        {
            // Clear runs first so that every field holds its default and the undocumented
            // dictionary is dropped before any parsed value lands. Without it the fields would
            // start at language defaults: null strings, and false for bools such as
            // ProxyAutoDetect and SupportEnhancedSQL, whose documented defaults are true.
            Clear();
            // Assigns through this class's ConnectionString, not the base one, so the input is
            // reparsed and recomposed before the base class sees it. The empty string passed by
            // the parameterless constructor takes the short branch and leaves the builder at its
            // defaults.
            ConnectionString = connString;
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ConnectionString/*' />
        public string ConnectionString {
            // Emits only the pairs that have been written. A documented setting appears once its
            // display name is in the base store, which happens when a property setter or the
            // indexer has run for it. An undocumented setting appears when the dictionary holds
            // it. A freshly cleared builder contributes no pairs, even though every property reads
            // back a default.
            get
            {
                // The composer collects pairs in call order. Documented keys therefore come out in
                // Keys order, followed by undocumented keys in list order.
                FacebookConnector.ConnectionStringComposer sb = new FacebookConnector.ConnectionStringComposer();
                foreach (string keyword in Keys) {
                    // Keys returns display names such as "Aggregate Format". Lowercasing gives
                    // "aggregate format", which is the key text passed to the composer.
                    // TryGetValue and the indexer still accept it because they strip the space.
                    string lowercaseKey = keyword.ToLowerInvariant();
                        object val;
                    // ShouldSerialize is the base class check against its own store, which only
                    // SetValue fills here, so a setting still at the default that Clear wrote into
                    // its field is skipped. TryGetValue then confirms that the name maps to a
                    // property. The value is read again through the indexer and formatted with the
                    // invariant culture, so a bool comes out as "True" or "False".
                    if (ShouldSerialize(lowercaseKey) && TryGetValue(lowercaseKey, out val))
                        sb.Append(lowercaseKey, this[lowercaseKey] == null ? null : Convert.ToString(this[lowercaseKey], System.Globalization.CultureInfo.InvariantCulture));
                }

                // Walks the whole undocumented list rather than the dictionary, so the output
                // follows list order, not insertion order. For example, if "Charset" is set before
                // "Batch Size", batchsize is still emitted before charset.
                foreach (string key in ProviderUndocumentedPropertyList) {
                    string lowercaseKey = key.ToLowerInvariant();
                    // TrySetValue lowercased the dictionary keys, so the lowercase list entry
                    // finds them. Names on the list that were never set are left out entirely.
                    if (UndocumentedProperties.ContainsKey(lowercaseKey))
                        sb.Append(lowercaseKey, UndocumentedProperties[lowercaseKey]);
                }
                // Build turns the collected pairs into the returned text. Nothing is cached, so
                // each read recomposes the text from the current field and dictionary state.
                return sb.Build();
            }
            // Null or empty input goes straight to the base setter. Any other input is parsed pair
            // by pair and rebuilt through the composer, and the base class receives the rebuilt
            // text. The DbConnectionStringBuilder setter clears the builder and assigns each
            // parsed pair through the overridden indexer. Every key therefore ends up in
            // TrySetValue, and an unknown keyword makes the whole assignment throw
            // ArgumentException.
            set
            {
                if (string.IsNullOrEmpty(value))
                    base.ConnectionString = value;
                else {
                    // The parser hands out pairs until Next returns null. Each key and value is
                    // copied unchanged into a new composer, so the base setter sees the composer's
                    // rendering of the same pairs.
                    FacebookConnector.ConnectionStringParser parsed = new FacebookConnector.ConnectionStringParser(value);
                    FacebookConnector.ConnectionStringComposer sb = new FacebookConnector.ConnectionStringComposer();
                    FacebookConnector.ConnectionStringPair current;
                    while ((current = parsed.Next()) != null)
                        sb.Append(current.Key, current.Value);

                    // This base assignment is what loads the parsed values into the typed fields,
                    // because the base setter calls back into this class's indexer for each pair.
                    base.ConnectionString = sb.Build();
                }
            }
            
        }
#region Properties
        /// <summary>
        /// Each property below follows one pattern. The getter returns the backing field. The
        /// setter writes the field and then mirrors the value as text into the base store under the
        /// spaced display name through SetValue. Reads always come from the field, while
        /// ConnectionString serialization checks the base store entry. No setter validates its
        /// value, so the candidate lists and numeric-looking defaults in the attributes are not
        /// enforced here.
        /// </summary>
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        /// <include file='..\Doc\DocComments.xml' path='docs/AggregateFormat/*' />
        [System.ComponentModel.DisplayName("Aggregate Format")]
        [CandidateValue("JSON,XML")]
        [System.ComponentModel.TypeConverter(typeof(FacebookConnectionStringBuilderConverter))]
        [System.ComponentModel.DefaultValue("JSON")]
        [System.ComponentModel.Description("The format aggregate or collection columns should return in.")]
        [System.ComponentModel.Category("Misc")]
        public string AggregateFormat {
            get {
                string value = _AggregateFormat;
                return value;
            }
            set {
                // Reached from the indexer through the normalized key "aggregateformat". Any text
                // is stored, not only the candidates listed in the attributes, and Clear or Remove
                // restore "JSON".
                _AggregateFormat = value;
                SetValue("Aggregate Format", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/AuthenticateAsPage/*' />
        [System.ComponentModel.Category("Authentication")]
        [System.ComponentModel.DisplayName("Authenticate As Page")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The name or Id of a page to authenticate as when making requests to Facebook.")]
        [System.ComponentModel.DefaultValue("")]
        public string AuthenticateAsPage {
            get {
                string value = _AuthenticateAsPage;
                return value;
            }
            set {
                // SetValue stores the text under "Authenticate As Page". An indexer write of null
                // arrives here as an empty string, because Convert.ToString in TrySetValue maps a
                // null object to "".
                _AuthenticateAsPage = value;
                SetValue("Authenticate As Page", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/AutoCache/*' />
        [System.ComponentModel.Category("Caching")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .")]
        [System.ComponentModel.DisplayName("Auto Cache")]
        [System.ComponentModel.DefaultValue(false)]
        public bool AutoCache {
            get {
                bool value = _AutoCache;
                return value;
            }
            set {
                // The bool is mirrored into the base store as "True" or "False". An indexer write
                // such as this["Auto Cache"] = "yes" never reaches this setter, because
                // Convert.ToBoolean throws first.
                _AutoCache = value;
                SetValue("Auto Cache", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/CacheConnection/*' />
        [System.ComponentModel.Description("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.")]
        [System.ComponentModel.DisplayName("Cache Connection")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Category("Caching")]
        public string CacheConnection {
            get {
                string value = _CacheConnection;
                return value;
            }
            set {
                // Stored independently of CacheProvider and CacheLocation. Nothing in this builder
                // checks that related cache settings are set together.
                _CacheConnection = value;
                SetValue("Cache Connection", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/CacheLocation/*' />
        [System.ComponentModel.Category("Caching")]
        [System.ComponentModel.DefaultValue("%APPDATA%\\CData\\Facebook Data Provider")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Cache Location")]
        [System.ComponentModel.Description("Specifies the path to the cache when caching to a file.")]
        public string CacheLocation {
            get {
                string value = _CacheLocation;
                return value;
            }
            set {
                // The default directory path is kept as literal text. The environment-variable
                // token in it is not expanded by this class.
                _CacheLocation = value;
                SetValue("Cache Location", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/CacheMetadata/*' />
        [System.ComponentModel.Description("This property determines whether or not to cache the table metadata to a file store.")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Cache Metadata")]
        [System.ComponentModel.DefaultValue(false)]
        [System.ComponentModel.Category("Caching")]
        public bool CacheMetadata {
            get {
                bool value = _CacheMetadata;
                return value;
            }
            set {
                // Clear and Remove("Cache Metadata") both restore false. Remove("CacheMetadata")
                // without the space matches no branch there and leaves this field unchanged.
                _CacheMetadata = value;
                SetValue("Cache Metadata", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/CacheProvider/*' />
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The name of the provider to be used to cache data.")]
        [System.ComponentModel.Category("Caching")]
        [System.ComponentModel.DisplayName("Cache Provider")]
        public string CacheProvider {
            get {
                string value = _CacheProvider;
                return value;
            }
            set {
                // Reached through "cacheprovider". The empty default means no entry is written to
                // the base store until something assigns it.
                _CacheProvider = value;
                SetValue("Cache Provider", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/CacheTolerance/*' />
        [System.ComponentModel.DefaultValue("600")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Category("Caching")]
        [System.ComponentModel.Description("The tolerance for stale data in the cache specified in seconds when using AutoCache .")]
        [System.ComponentModel.DisplayName("Cache Tolerance")]
        public string CacheTolerance {
            get {
                string value = _CacheTolerance;
                return value;
            }
            set {
                // Kept as text with default "600". A value is not parsed here, so non-numeric text
                // would be stored just as readily.
                _CacheTolerance = value;
                SetValue("Cache Tolerance", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/CallbackURL/*' />
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Category("OAuth")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The OAuth callback URL to return to when authenticating. This value must match the callback URL you specify in your app settings.")]
        [System.ComponentModel.DisplayName("Callback URL")]
        public string CallbackURL {
            get {
                string value = _CallbackURL;
                return value;
            }
            set {
                // The normalized key is "callbackurl", so "Callback URL", "CallbackUrl" and
                // "callback url" all reach this setter through the indexer.
                _CallbackURL = value;
                SetValue("Callback URL", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ConnectionLifeTime/*' />
        [System.ComponentModel.Description("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.")]
        [System.ComponentModel.Category("")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Connection Life Time")]
        [System.ComponentModel.DefaultValue("0")]
        public string ConnectionLifeTime {
            get {
                string value = _ConnectionLifeTime;
                return value;
            }
            set {
                // Default "0", restored by Clear and by Remove("Connection Life Time"). The value
                // is stored as text with no range check.
                _ConnectionLifeTime = value;
                SetValue("Connection Life Time", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/FirewallPassword/*' />
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.PasswordPropertyText(true)]
        [System.ComponentModel.Category("Firewall")]
        [System.ComponentModel.DisplayName("Firewall Password")]
        [System.ComponentModel.Description("A password used to authenticate to a proxy-based firewall.")]
        public string FirewallPassword {
            get {
                string value = _FirewallPassword;
                return value;
            }
            set {
                // PasswordPropertyText affects only how designers display the property. Storage
                // and serialization follow the same path as every other string setting.
                _FirewallPassword = value;
                SetValue("Firewall Password", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/FirewallPort/*' />
        [System.ComponentModel.Category("Firewall")]
        [System.ComponentModel.DisplayName("Firewall Port")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The TCP port for a proxy-based firewall.")]
        [System.ComponentModel.DefaultValue("")]
        public string FirewallPort {
            get {
                string value = _FirewallPort;
                return value;
            }
            set {
                // Empty by default rather than a number. The text is stored without any port-range
                // check.
                _FirewallPort = value;
                SetValue("Firewall Port", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/FirewallServer/*' />
        [System.ComponentModel.Category("Firewall")]
        [System.ComponentModel.DisplayName("Firewall Server")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The name or IP address of a proxy-based firewall.")]
        public string FirewallServer {
            get {
                string value = _FirewallServer;
                return value;
            }
            set {
                // Reached through "firewallserver". It is stored independently of the other
                // firewall settings.
                _FirewallServer = value;
                SetValue("Firewall Server", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/FirewallType/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Firewall Type")]
        [CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
        [System.ComponentModel.TypeConverter(typeof(FacebookConnectionStringBuilderConverter))]
        [System.ComponentModel.DefaultValue("NONE")]
        [System.ComponentModel.Description("The protocol used by a proxy-based firewall.")]
        [System.ComponentModel.Category("Firewall")]
        public string FirewallType {
            get {
                string value = _FirewallType;
                return value;
            }
            set {
                // Default "NONE". Values written through the indexer keep the casing they were
                // given, since only key names are normalized, never values.
                _FirewallType = value;
                SetValue("Firewall Type", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/FirewallUser/*' />
        [System.ComponentModel.DisplayName("Firewall User")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Category("Firewall")]
        [System.ComponentModel.Description("The user name to use to authenticate with a proxy-based firewall.")]
        public string FirewallUser {
            get {
                string value = _FirewallUser;
                return value;
            }
            set {
                // Reached through "firewalluser". The empty default is restored by Clear and
                // Remove.
                _FirewallUser = value;
                SetValue("Firewall User", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/InitiateOAuth/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Initiate OAuth")]
        [CandidateValue("OFF,GETANDREFRESH,REFRESH")]
        [System.ComponentModel.TypeConverter(typeof(FacebookConnectionStringBuilderConverter))]
        [System.ComponentModel.Description("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.")]
        [System.ComponentModel.DefaultValue("OFF")]
        [System.ComponentModel.Category("OAuth")]
        public string InitiateOAuth {
            get {
                string value = _InitiateOAuth;
                return value;
            }
            set {
                // Default "OFF". As with every setting, the value text is stored exactly as
                // written, so "off" and "OFF" are different stored strings.
                _InitiateOAuth = value;
                SetValue("Initiate OAuth", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Location/*' />
        [System.ComponentModel.Editor(typeof(FolderSelector), typeof(System.Drawing.Design.UITypeEditor))]
        [System.ComponentModel.DefaultValue("%APPDATA%\\CData\\Facebook Data Provider\\Schema")]
        [System.ComponentModel.Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
        [System.ComponentModel.Category("Schema")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Location")]
        public string Location {
            get {
                string value = _Location;
                return value;
            }
            set {
                // Default schema directory. The FolderSelector editor attribute is a designer hint
                // and plays no part in storage.
                _Location = value;
                SetValue("Location", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Logfile/*' />
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.DisplayName("Logfile")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Category("Logging")]
        [System.ComponentModel.Editor(typeof(FileSelector), typeof(System.Drawing.Design.UITypeEditor))]
        [System.ComponentModel.Description("A path to the log file.")]
        public string Logfile {
            get {
                string value = _Logfile;
                return value;
            }
            set {
                // Empty by default. The FileSelector editor attribute affects only designers.
                _Logfile = value;
                SetValue("Logfile", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/MaxLogFileCount/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Category("Logging")]
        [System.ComponentModel.DisplayName("Max Log File Count")]
        [System.ComponentModel.Description("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.")]
        [System.ComponentModel.DefaultValue("")]
        public string MaxLogFileCount {
            get {
                string value = _MaxLogFileCount;
                return value;
            }
            set {
                // Empty by default and stored as text. Nothing here converts it to a number.
                _MaxLogFileCount = value;
                SetValue("Max Log File Count", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/MaxLogFileSize/*' />
        [System.ComponentModel.DisplayName("Max Log File Size")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
        [System.ComponentModel.DefaultValue("100MB")]
        [System.ComponentModel.Category("Logging")]
        public string MaxLogFileSize {
            get {
                string value = _MaxLogFileSize;
                return value;
            }
            set {
                // Default "100MB" carries a unit suffix, so the setting is held as text rather
                // than as a number.
                _MaxLogFileSize = value;
                SetValue("Max Log File Size", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/MaxRows/*' />
        [System.ComponentModel.DisplayName("Max Rows")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Category("")]
        [System.ComponentModel.DefaultValue("-1")]
        [System.ComponentModel.Description("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.")]
        public string MaxRows {
            get {
                string value = _MaxRows;
                return value;
            }
            set {
                // Default "-1". The sign is kept as part of the text, and no numeric range applies
                // here.
                _MaxRows = value;
                SetValue("Max Rows", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/OAuthAccessToken/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [MyBrowsable()]
        [System.ComponentModel.DisplayName("OAuth Access Token")]
        [System.ComponentModel.Description("The access token for connecting using OAuth.")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Category("OAuth")]
        public string OAuthAccessToken {
            get {
                string value = _OAuthAccessToken;
                return value;
            }
            set {
                // Reached through "oauthaccesstoken". Like the other OAuth settings, it is stored
                // as given and cleared back to "".
                _OAuthAccessToken = value;
                SetValue("OAuth Access Token", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/OAuthClientId/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The client ID assigned when you register your application with an OAuth authorization server.")]
        [System.ComponentModel.Category("OAuth")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.DisplayName("OAuth Client Id")]
        public string OAuthClientId {
            get {
                string value = _OAuthClientId;
                return value;
            }
            set {
                // Reached through "oauthclientid". The empty default is restored by Clear and
                // Remove("OAuth Client Id").
                _OAuthClientId = value;
                SetValue("OAuth Client Id", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/OAuthClientSecret/*' />
        [System.ComponentModel.Description("The client secret assigned when you register your application with an OAuth authorization server.")]
        [System.ComponentModel.Category("OAuth")]
        [System.ComponentModel.DisplayName("OAuth Client Secret")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        public string OAuthClientSecret {
            get {
                string value = _OAuthClientSecret;
                return value;
            }
            set {
                // Reached through "oauthclientsecret". It is stored and serialized through the
                // same path as the other string settings.
                _OAuthClientSecret = value;
                SetValue("OAuth Client Secret", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/OAuthSettingsLocation/*' />
        [System.ComponentModel.DefaultValue("%APPDATA%\\CData\\Facebook Data Provider\\OAuthSettings.txt")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Category("OAuth")]
        [System.ComponentModel.Description("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.")]
        [System.ComponentModel.DisplayName("OAuth Settings Location")]
        public string OAuthSettingsLocation {
            get {
                string value = _OAuthSettingsLocation;
                return value;
            }
            set {
                // Default settings path, restored verbatim by Clear and Remove. A value starting
                // with a scheme prefix is stored as plain text; this class does not interpret it.
                _OAuthSettingsLocation = value;
                SetValue("OAuth Settings Location", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/OAuthVerifier/*' />
        [System.ComponentModel.Category("OAuth")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.DisplayName("OAuth Verifier")]
        [System.ComponentModel.Description("The verifier code returned from the OAuth authorization URL.")]
        public string OAuthVerifier {
            get {
                string value = _OAuthVerifier;
                return value;
            }
            set {
                // Reached through "oauthverifier". The value is stored unchanged.
                _OAuthVerifier = value;
                SetValue("OAuth Verifier", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Offline/*' />
        [System.ComponentModel.DisplayName("Offline")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue(false)]
        [System.ComponentModel.Description("Use offline mode to get the data from the cache instead of the live source.")]
        [System.ComponentModel.Category("Caching")]
        public bool Offline {
            get {
                bool value = _Offline;
                return value;
            }
            set {
                // A bool with default false. An indexer write of null becomes false through
                // Convert.ToBoolean.
                _Offline = value;
                SetValue("Offline", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Other/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.DisplayName("Other")]
        [System.ComponentModel.Description("These hidden properties are used only in specific use cases.")]
        [System.ComponentModel.Category("")]
        public string Other {
            get {
                string value = _Other;
                return value;
            }
            set {
                // Holds the whole value as a single string. The builder does not split it into
                // further key-value pairs.
                _Other = value;
                SetValue("Other", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Pagesize/*' />
        [System.ComponentModel.DisplayName("Pagesize")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Category("")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The maximum number of results to return per page from Facebook.")]
        public string Pagesize {
            get {
                string value = _Pagesize;
                return value;
            }
            set {
                // The display name has no space, so the compact and spaced spellings of this key
                // are the same text everywhere.
                _Pagesize = value;
                SetValue("Pagesize", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/PoolIdleTimeout/*' />
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Description("The allowed idle time for a connection before it is closed.")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Pool Idle Timeout")]
        [System.ComponentModel.Category("")]
        public string PoolIdleTimeout {
            get {
                string value = _PoolIdleTimeout;
                return value;
            }
            set {
                // Empty by default. It is stored as text without any time unit being applied.
                _PoolIdleTimeout = value;
                SetValue("Pool Idle Timeout", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/PoolMaxSize/*' />
        [System.ComponentModel.DefaultValue("100")]
        [System.ComponentModel.DisplayName("Pool Max Size")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Category("")]
        [System.ComponentModel.Description("The maximum connections in the pool.")]
        public string PoolMaxSize {
            get {
                string value = _PoolMaxSize;
                return value;
            }
            set {
                // Default "100". Nothing here relates it to PoolMinSize or to
                // UseConnectionPooling.
                _PoolMaxSize = value;
                SetValue("Pool Max Size", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/PoolMinSize/*' />
        [System.ComponentModel.Category("")]
        [System.ComponentModel.DisplayName("Pool Min Size")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The minimum number of connections in the pool.")]
        [System.ComponentModel.DefaultValue("1")]
        public string PoolMinSize {
            get {
                string value = _PoolMinSize;
                return value;
            }
            set {
                // Default "1". No check compares it with PoolMaxSize, so a minimum of "5" and a
                // maximum of "2" are both stored as given.
                _PoolMinSize = value;
                SetValue("Pool Min Size", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/PoolWaitTime/*' />
        [System.ComponentModel.Description("The max seconds to wait for an available connection.")]
        [System.ComponentModel.DisplayName("Pool Wait Time")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Category("")]
        [System.ComponentModel.DefaultValue("")]
        public string PoolWaitTime {
            get {
                string value = _PoolWaitTime;
                return value;
            }
            set {
                // Empty by default. It is stored as text and never parsed here.
                _PoolWaitTime = value;
                SetValue("Pool Wait Time", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ProxyAuthScheme/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("BASIC")]
        [CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]
        [System.ComponentModel.TypeConverter(typeof(FacebookConnectionStringBuilderConverter))]
        [System.ComponentModel.DisplayName("Proxy Auth Scheme")]
        [System.ComponentModel.Description("The authentication type to use to authenticate to the ProxyServer proxy.")]
        [System.ComponentModel.Category("Proxy")]
        public string ProxyAuthScheme {
            get {
                string value = _ProxyAuthScheme;
                return value;
            }
            set {
                // Default "BASIC". Any text is accepted, not only the attribute's candidate list.
                _ProxyAuthScheme = value;
                SetValue("Proxy Auth Scheme", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ProxyAutoDetect/*' />
        [System.ComponentModel.Category("Proxy")]
        [System.ComponentModel.DisplayName("Proxy Auto Detect")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue(true)]
        [System.ComponentModel.Description("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.")]
        public bool ProxyAutoDetect {
            get {
                bool value = _ProxyAutoDetect;
                return value;
            }
            set {
                // One of two bool settings whose default is true. Clear and Remove set it to true
                // explicitly, because a bool field would otherwise start as false.
                _ProxyAutoDetect = value;
                SetValue("Proxy Auto Detect", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ProxyExceptions/*' />
        [System.ComponentModel.Description("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .")]
        [System.ComponentModel.Category("Proxy")]
        [System.ComponentModel.DisplayName("Proxy Exceptions")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("")]
        public string ProxyExceptions {
            get {
                string value = _ProxyExceptions;
                return value;
            }
            set {
                // The semicolon-separated list is stored unchanged as one string. This class does
                // no quoting or splitting of it.
                _ProxyExceptions = value;
                SetValue("Proxy Exceptions", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ProxyPassword/*' />
        [System.ComponentModel.Description("A password to be used to authenticate to the ProxyServer proxy.")]
        [System.ComponentModel.Category("Proxy")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.PasswordPropertyText(true)]
        [System.ComponentModel.DisplayName("Proxy Password")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        public string ProxyPassword {
            get {
                string value = _ProxyPassword;
                return value;
            }
            set {
                // PasswordPropertyText only changes designer display. The value follows the normal
                // storage path.
                _ProxyPassword = value;
                SetValue("Proxy Password", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ProxyPort/*' />
        [System.ComponentModel.Description("The TCP port the ProxyServer proxy is running on.")]
        [System.ComponentModel.DisplayName("Proxy Port")]
        [System.ComponentModel.DefaultValue("80")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Category("Proxy")]
        public string ProxyPort {
            get {
                string value = _ProxyPort;
                return value;
            }
            set {
                // Default "80", kept as text.
                _ProxyPort = value;
                SetValue("Proxy Port", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ProxyServer/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The hostname or IP address of a proxy to route HTTP traffic through.")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.DisplayName("Proxy Server")]
        [System.ComponentModel.Category("Proxy")]
        public string ProxyServer {
            get {
                string value = _ProxyServer;
                return value;
            }
            set {
                // Empty by default. It is stored independently of ProxyAutoDetect.
                _ProxyServer = value;
                SetValue("Proxy Server", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ProxySSLType/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Proxy SSL Type")]
        [CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
        [System.ComponentModel.TypeConverter(typeof(FacebookConnectionStringBuilderConverter))]
        [System.ComponentModel.DefaultValue("AUTO")]
        [System.ComponentModel.Description("The SSL type to use when connecting to the ProxyServer proxy.")]
        [System.ComponentModel.Category("Proxy")]
        public string ProxySSLType {
            get {
                string value = _ProxySSLType;
                return value;
            }
            set {
                // Default "AUTO". The value casing is kept as written.
                _ProxySSLType = value;
                SetValue("Proxy SSL Type", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ProxyUser/*' />
        [System.ComponentModel.Description("A user name to be used to authenticate to the ProxyServer proxy.")]
        [System.ComponentModel.Category("Proxy")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Proxy User")]
        [System.ComponentModel.DefaultValue("")]
        public string ProxyUser {
            get {
                string value = _ProxyUser;
                return value;
            }
            set {
                // Reached through "proxyuser". The empty default is restored by Clear and Remove.
                _ProxyUser = value;
                SetValue("Proxy User", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/PseudoColumns/*' />
        [System.ComponentModel.Description("This property indicates whether or not to include pseudo columns as columns to the table.")]
        [System.ComponentModel.Category("")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Pseudo Columns")]
        public string PseudoColumns {
            get {
                string value = _PseudoColumns;
                return value;
            }
            set {
                // Empty by default. The value is stored as one string and not split.
                _PseudoColumns = value;
                SetValue("Pseudo Columns", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Readonly/*' />
        [System.ComponentModel.Category("")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Readonly")]
        [System.ComponentModel.DefaultValue(false)]
        [System.ComponentModel.Description("You can use this property to enforce read-only access to Facebook from the provider.")]
        public bool Readonly {
            get {
                bool value = _Readonly;
                return value;
            }
            set {
                // The key "Readonly" has no space, so ContainsKey, Remove and TryGetValue all use
                // the same single spelling.
                _Readonly = value;
                SetValue("Readonly", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/RTK/*' />
        [System.ComponentModel.DisplayName("RTK")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Description("The runtime key used for licensing.")]
        [System.ComponentModel.Category("")]
        public string RTK {
            get {
                string value = _RTK;
                return value;
            }
            set {
                // The display name, compact name and normalized key differ only in case, so "RTK"
                // and "rtk" reach the same branch everywhere.
                _RTK = value;
                SetValue("RTK", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/SSLServerCert/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.DisplayName("SSL Server Cert")]
        [System.ComponentModel.Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
        [System.ComponentModel.Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [System.ComponentModel.Category("")]
        public string SSLServerCert {
            get {
                string value = _SSLServerCert;
                return value;
            }
            set {
                // The multiline editor is a designer hint. Line breaks inside the text are stored
                // unchanged by this setter.
                _SSLServerCert = value;
                SetValue("SSL Server Cert", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/SupportEnhancedSQL/*' />
        [System.ComponentModel.DisplayName("Support Enhanced SQL")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.")]
        [System.ComponentModel.DefaultValue(true)]
        [System.ComponentModel.Category("")]
        public bool SupportEnhancedSQL {
            get {
                bool value = _SupportEnhancedSQL;
                return value;
            }
            set {
                // Default true, restored explicitly by Clear and Remove. Indexer writes go through
                // Convert.ToBoolean like every other bool setting.
                _SupportEnhancedSQL = value;
                SetValue("Support Enhanced SQL", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Tables/*' />
        [System.ComponentModel.DisplayName("Tables")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Category("Schema")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Description("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.")]
        public string Tables {
            get {
                string value = _Tables;
                return value;
            }
            set {
                // A list such as "TableA,TableB" is stored as one string. The builder neither
                // splits it nor checks the names.
                _Tables = value;
                SetValue("Tables", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Target/*' />
        [System.ComponentModel.DisplayName("Target")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Description("A default target if none is specified. Used for some tables, such as Comments, where a target may be specified.")]
        [System.ComponentModel.Category("Misc")]
        public string Target {
            get {
                string value = _Target;
                return value;
            }
            set {
                // Empty by default and stored as text.
                _Target = value;
                SetValue("Target", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Timeout/*' />
        [System.ComponentModel.DisplayName("Timeout")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
        [System.ComponentModel.DefaultValue("60")]
        [System.ComponentModel.Category("")]
        public string Timeout {
            get {
                string value = _Timeout;
                return value;
            }
            set {
                // Default "60", kept as text without parsing.
                _Timeout = value;
                SetValue("Timeout", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/UploadLinkedMedia/*' />
        [System.ComponentModel.DisplayName("Upload Linked Media")]
        [System.ComponentModel.Description("Upload linked photos or videos before inserting a new Post.")]
        [System.ComponentModel.Category("Other")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue(false)]
        public bool UploadLinkedMedia {
            get {
                bool value = _UploadLinkedMedia;
                return value;
            }
            set {
                // A bool with default false. Its category differs from the others, but it is
                // stored the same way.
                _UploadLinkedMedia = value;
                SetValue("Upload Linked Media", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/UseConnectionPooling/*' />
        [System.ComponentModel.Category("")]
        [System.ComponentModel.DisplayName("Use Connection Pooling")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue(false)]
        [System.ComponentModel.Description("This property enables connection pooling.")]
        public bool UseConnectionPooling {
            get {
                bool value = _UseConnectionPooling;
                return value;
            }
            set {
                // A bool with default false. The pool size and timeout settings are kept even
                // while this is false.
                _UseConnectionPooling = value;
                SetValue("Use Connection Pooling", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Verbosity/*' />
        [System.ComponentModel.DefaultValue("1")]
        [System.ComponentModel.Category("Logging")]
        [System.ComponentModel.DisplayName("Verbosity")]
        [System.ComponentModel.Description("The verbosity level that determines the amount of detail included in the log file.")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        public string Verbosity {
            get {
                string value = _Verbosity;
                return value;
            }
            set {
                // Default "1". It is stored as text, so "1" and "01" are different values here.
                _Verbosity = value;
                SetValue("Verbosity", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Version/*' />
        [System.ComponentModel.DefaultValue("5.0")]
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DisplayName("Version")]
        [System.ComponentModel.Description("The Facebook Graph API version to use.")]
        [System.ComponentModel.Category("Authentication")]
        public string Version {
            get {
                string value = _Version;
                return value;
            }
            set {
                // The class's DefaultProperty attribute names this property. The default "5.0" is
                // text, so "5.0" and "5" are stored as different values.
                _Version = value;
                SetValue("Version", value);
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/Views/*' />
        [System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.DisplayName("Views")]
        [System.ComponentModel.Description("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.")]
        [System.ComponentModel.Category("Schema")]
        public string Views {
            get {
                string value = _Views;
                return value;
            }
            set {
                // Empty by default. A comma list is kept as a single string.
                _Views = value;
                SetValue("Views", value);
            }
        }
        #endregion
        /// <include file='..\Doc\DocComments.xml' path='docs/ConnectionStringBuilder/*' />
        public override object this[string key] {
            // Lookup never consults the base store. TryGetValue answers from the fields or the
            // undocumented dictionary, so a documented key always returns its current field value,
            // even if it was never set. Any other key throws ArgumentException.
            get {
                object value = null;
                if (TryGetValue(key, out value)) {
                    return value;
                 } else {
                    // InvalidKeyword only returns the exception object; it is thrown here.
                    throw InvalidKeyword(key);
                 }
            }
            set {
                // TrySetValue converts the value and routes it to a property. It reports false
                // only for names that match no property and are not on the undocumented list. That
                // includes "_persist_" keys, which TryGetValue does accept for reading, so writing
                // them through this indexer throws.
                bool flag = TrySetValue(key, value);
                if (!flag) {
                    throw InvalidKeyword(key);
                }
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ConnectionStringBuilder/*' />
        public override void Clear() {
            // base.Clear empties the base store first. The fields below are then assigned
            // directly, not through the properties, so SetValue never runs: the base store stays
            // empty while every field holds its default. This split is what lets the
            // ConnectionString getter leave defaults out.
            base.Clear();
            // Each value here must match the DefaultValue attribute on its property and the value
            // restored in Remove. A change to one place needs the same change in all three.
            _AggregateFormat = "JSON";
            _AuthenticateAsPage = "";
            _AutoCache = false;
            _CacheConnection = "";
            _CacheLocation = "%APPDATA%\\CData\\Facebook Data Provider";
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
            _Location = "%APPDATA%\\CData\\Facebook Data Provider\\Schema";
            _Logfile = "";
            _MaxLogFileCount = "";
            _MaxLogFileSize = "100MB";
            _MaxRows = "-1";
            _OAuthAccessToken = "";
            _OAuthClientId = "";
            _OAuthClientSecret = "";
            _OAuthSettingsLocation = "%APPDATA%\\CData\\Facebook Data Provider\\OAuthSettings.txt";
            _OAuthVerifier = "";
            _Offline = false;
            _Other = "";
            _Pagesize = "";
            _PoolIdleTimeout = "";
            _PoolMaxSize = "100";
            _PoolMinSize = "1";
            _PoolWaitTime = "";
            _ProxyAuthScheme = "BASIC";
            // Set explicitly to true, since a bool field left alone would read false.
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
            _SSLServerCert = "";
            // Default true, set explicitly for the same reason as ProxyAutoDetect.
            _SupportEnhancedSQL = true;
            _Tables = "";
            _Target = "";
            _Timeout = "60";
            _UploadLinkedMedia = false;
            _UseConnectionPooling = false;
            _Verbosity = "1";
            _Version = "5.0";
            _Views = "";
            // Setting this to null discards all undocumented values. UndocumentedProperties
            // creates an empty dictionary on next use, while the list of undocumented names is
            // kept.
            _undocumentedProperties = null; 
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ConnectionStringBuilder/*' />
        public override ICollection Keys {
          // Returns the display names in a fixed order, whether or not they have been set. The
          // ConnectionString getter walks this order when it serializes documented settings.
          get {
            // Built once per instance and then reused. The read-only wrapper stops callers from
            // changing the keyword set.
            if (_validKeyWords == null) {
              List<string> args = new List<string>();
                        // These are the spaced display names that SetValue uses as base store
                        // keys. Remove compares against these exact spellings, ignoring case.
                        args.Add("Aggregate Format");
                        args.Add("Authenticate As Page");
                        args.Add("Auto Cache");
                        args.Add("Cache Connection");
                        args.Add("Cache Location");
                        args.Add("Cache Metadata");
                        args.Add("Cache Provider");
                        args.Add("Cache Tolerance");
                        args.Add("Callback URL");
                        args.Add("Connection Life Time");
                        args.Add("Firewall Password");
                        args.Add("Firewall Port");
                        args.Add("Firewall Server");
                        args.Add("Firewall Type");
                        args.Add("Firewall User");
                        args.Add("Initiate OAuth");
                        args.Add("Location");
                        args.Add("Logfile");
                        args.Add("Max Log File Count");
                        args.Add("Max Log File Size");
                        args.Add("Max Rows");
                        args.Add("OAuth Access Token");
                        args.Add("OAuth Client Id");
                        args.Add("OAuth Client Secret");
                        args.Add("OAuth Settings Location");
                        args.Add("OAuth Verifier");
                        args.Add("Offline");
                        args.Add("Other");
                        args.Add("Pagesize");
                        args.Add("Pool Idle Timeout");
                        args.Add("Pool Max Size");
                        args.Add("Pool Min Size");
                        args.Add("Pool Wait Time");
                        args.Add("Proxy Auth Scheme");
                        args.Add("Proxy Auto Detect");
                        args.Add("Proxy Exceptions");
                        args.Add("Proxy Password");
                        args.Add("Proxy Port");
                        args.Add("Proxy Server");
                        args.Add("Proxy SSL Type");
                        args.Add("Proxy User");
                        args.Add("Pseudo Columns");
                        args.Add("Readonly");
                        args.Add("RTK");
                        args.Add("SSL Server Cert");
                        args.Add("Support Enhanced SQL");
                        args.Add("Tables");
                        args.Add("Target");
                        args.Add("Timeout");
                        args.Add("Upload Linked Media");
                        args.Add("Use Connection Pooling");
                        args.Add("Verbosity");
                        args.Add("Version");
                        args.Add("Views");
              // The list is copied into an array before wrapping, so the wrapper does not depend
              // on the temporary list.
              _validKeyWords = new ReadOnlyCollection<string>(args.ToArray());
            }
            return _validKeyWords;
          }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ConnectionStringBuilder/*' />
        public override bool Remove(string key) {
            // Matches only the spaced display names, ignoring case, and succeeds only when
            // base.Remove finds the entry in the base store; the field is then reset to its Clear
            // default. For example, after Timeout = "30", Remove("timeout") drops the base entry,
            // sets the field back to "60" and returns true. A second call returns false because
            // the base entry is already gone.
            if (_comparer.Compare(key, "Aggregate Format") == 0 && base.Remove(key)){
                _AggregateFormat = "JSON";
                return true;
            }else if (_comparer.Compare(key, "Authenticate As Page") == 0 && base.Remove(key)){
                _AuthenticateAsPage = "";
                return true;
            }else if (_comparer.Compare(key, "Auto Cache") == 0 && base.Remove(key)){
                _AutoCache = false;
                return true;
            }else if (_comparer.Compare(key, "Cache Connection") == 0 && base.Remove(key)){
                _CacheConnection = "";
                return true;
            }else if (_comparer.Compare(key, "Cache Location") == 0 && base.Remove(key)){
                // Restores the full default directory path, the same text Clear writes.
                _CacheLocation = "%APPDATA%\\CData\\Facebook Data Provider";
                return true;
            }else if (_comparer.Compare(key, "Cache Metadata") == 0 && base.Remove(key)){
                _CacheMetadata = false;
                return true;
            }else if (_comparer.Compare(key, "Cache Provider") == 0 && base.Remove(key)){
                _CacheProvider = "";
                return true;
            }else if (_comparer.Compare(key, "Cache Tolerance") == 0 && base.Remove(key)){
                _CacheTolerance = "600";
                return true;
            }else if (_comparer.Compare(key, "Callback URL") == 0 && base.Remove(key)){
                _CallbackURL = "";
                return true;
            }else if (_comparer.Compare(key, "Connection Life Time") == 0 && base.Remove(key)){
                _ConnectionLifeTime = "0";
                return true;
            }else if (_comparer.Compare(key, "Firewall Password") == 0 && base.Remove(key)){
                _FirewallPassword = "";
                return true;
            }else if (_comparer.Compare(key, "Firewall Port") == 0 && base.Remove(key)){
                _FirewallPort = "";
                return true;
            }else if (_comparer.Compare(key, "Firewall Server") == 0 && base.Remove(key)){
                _FirewallServer = "";
                return true;
            }else if (_comparer.Compare(key, "Firewall Type") == 0 && base.Remove(key)){
                _FirewallType = "NONE";
                return true;
            }else if (_comparer.Compare(key, "Firewall User") == 0 && base.Remove(key)){
                _FirewallUser = "";
                return true;
            }else if (_comparer.Compare(key, "Initiate OAuth") == 0 && base.Remove(key)){
                _InitiateOAuth = "OFF";
                return true;
            }else if (_comparer.Compare(key, "Location") == 0 && base.Remove(key)){
                // Comparisons are whole-string, so "Cache Location" and "OAuth Settings Location"
                // never match this branch.
                _Location = "%APPDATA%\\CData\\Facebook Data Provider\\Schema";
                return true;
            }else if (_comparer.Compare(key, "Logfile") == 0 && base.Remove(key)){
                _Logfile = "";
                return true;
            }else if (_comparer.Compare(key, "Max Log File Count") == 0 && base.Remove(key)){
                _MaxLogFileCount = "";
                return true;
            }else if (_comparer.Compare(key, "Max Log File Size") == 0 && base.Remove(key)){
                _MaxLogFileSize = "100MB";
                return true;
            }else if (_comparer.Compare(key, "Max Rows") == 0 && base.Remove(key)){
                _MaxRows = "-1";
                return true;
            }else if (_comparer.Compare(key, "OAuth Access Token") == 0 && base.Remove(key)){
                _OAuthAccessToken = "";
                return true;
            }else if (_comparer.Compare(key, "OAuth Client Id") == 0 && base.Remove(key)){
                _OAuthClientId = "";
                return true;
            }else if (_comparer.Compare(key, "OAuth Client Secret") == 0 && base.Remove(key)){
                _OAuthClientSecret = "";
                return true;
            }else if (_comparer.Compare(key, "OAuth Settings Location") == 0 && base.Remove(key)){
                _OAuthSettingsLocation = "%APPDATA%\\CData\\Facebook Data Provider\\OAuthSettings.txt";
                return true;
            }else if (_comparer.Compare(key, "OAuth Verifier") == 0 && base.Remove(key)){
                _OAuthVerifier = "";
                return true;
            }else if (_comparer.Compare(key, "Offline") == 0 && base.Remove(key)){
                _Offline = false;
                return true;
            }else if (_comparer.Compare(key, "Other") == 0 && base.Remove(key)){
                _Other = "";
                return true;
            }else if (_comparer.Compare(key, "Pagesize") == 0 && base.Remove(key)){
                _Pagesize = "";
                return true;
            }else if (_comparer.Compare(key, "Pool Idle Timeout") == 0 && base.Remove(key)){
                _PoolIdleTimeout = "";
                return true;
            }else if (_comparer.Compare(key, "Pool Max Size") == 0 && base.Remove(key)){
                _PoolMaxSize = "100";
                return true;
            }else if (_comparer.Compare(key, "Pool Min Size") == 0 && base.Remove(key)){
                _PoolMinSize = "1";
                return true;
            }else if (_comparer.Compare(key, "Pool Wait Time") == 0 && base.Remove(key)){
                _PoolWaitTime = "";
                return true;
            }else if (_comparer.Compare(key, "Proxy Auth Scheme") == 0 && base.Remove(key)){
                _ProxyAuthScheme = "BASIC";
                return true;
            }else if (_comparer.Compare(key, "Proxy Auto Detect") == 0 && base.Remove(key)){
                // Resets to true, matching Clear, rather than to the false a bool would otherwise
                // hold.
                _ProxyAutoDetect = true;
                return true;
            }else if (_comparer.Compare(key, "Proxy Exceptions") == 0 && base.Remove(key)){
                _ProxyExceptions = "";
                return true;
            }else if (_comparer.Compare(key, "Proxy Password") == 0 && base.Remove(key)){
                _ProxyPassword = "";
                return true;
            }else if (_comparer.Compare(key, "Proxy Port") == 0 && base.Remove(key)){
                _ProxyPort = "80";
                return true;
            }else if (_comparer.Compare(key, "Proxy Server") == 0 && base.Remove(key)){
                _ProxyServer = "";
                return true;
            }else if (_comparer.Compare(key, "Proxy SSL Type") == 0 && base.Remove(key)){
                _ProxySSLType = "AUTO";
                return true;
            }else if (_comparer.Compare(key, "Proxy User") == 0 && base.Remove(key)){
                _ProxyUser = "";
                return true;
            }else if (_comparer.Compare(key, "Pseudo Columns") == 0 && base.Remove(key)){
                _PseudoColumns = "";
                return true;
            }else if (_comparer.Compare(key, "Readonly") == 0 && base.Remove(key)){
                _Readonly = false;
                return true;
            }else if (_comparer.Compare(key, "RTK") == 0 && base.Remove(key)){
                _RTK = "";
                return true;
            }else if (_comparer.Compare(key, "SSL Server Cert") == 0 && base.Remove(key)){
                _SSLServerCert = "";
                return true;
            }else if (_comparer.Compare(key, "Support Enhanced SQL") == 0 && base.Remove(key)){
                // Also resets to true, as in Clear.
                _SupportEnhancedSQL = true;
                return true;
            }else if (_comparer.Compare(key, "Tables") == 0 && base.Remove(key)){
                _Tables = "";
                return true;
            }else if (_comparer.Compare(key, "Target") == 0 && base.Remove(key)){
                _Target = "";
                return true;
            }else if (_comparer.Compare(key, "Timeout") == 0 && base.Remove(key)){
                _Timeout = "60";
                return true;
            }else if (_comparer.Compare(key, "Upload Linked Media") == 0 && base.Remove(key)){
                _UploadLinkedMedia = false;
                return true;
            }else if (_comparer.Compare(key, "Use Connection Pooling") == 0 && base.Remove(key)){
                _UseConnectionPooling = false;
                return true;
            }else if (_comparer.Compare(key, "Verbosity") == 0 && base.Remove(key)){
                _Verbosity = "1";
                return true;
            }else if (_comparer.Compare(key, "Version") == 0 && base.Remove(key)){
                _Version = "5.0";
                return true;
            }else if (_comparer.Compare(key, "Views") == 0 && base.Remove(key)){
                _Views = "";
                return true;
            }else{
                // Reached both for names outside the documented list and for a matching name with
                // no base entry. In the second case the field keeps its current value. Compact
                // spellings such as "ProxyPort" and any undocumented key also end here, and their
                // stored values are left untouched.
                return false;
            }
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ConnectionStringBuilder/*' />
        public override bool ContainsKey(string keyword) {
            // Returns true for every documented setting, in either its compact or spaced spelling
            // and whether or not it has been set. Unlike TryGetValue, it does not strip
            // whitespace, so "Proxy  Port" with two spaces falls through to the base check.
            if (_comparer.Compare(keyword, "AggregateFormat") == 0 || _comparer.Compare(keyword, "Aggregate Format") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "AuthenticateAsPage") == 0 || _comparer.Compare(keyword, "Authenticate As Page") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "AutoCache") == 0 || _comparer.Compare(keyword, "Auto Cache") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "CacheConnection") == 0 || _comparer.Compare(keyword, "Cache Connection") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "CacheLocation") == 0 || _comparer.Compare(keyword, "Cache Location") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "CacheMetadata") == 0 || _comparer.Compare(keyword, "Cache Metadata") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "CacheProvider") == 0 || _comparer.Compare(keyword, "Cache Provider") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "CacheTolerance") == 0 || _comparer.Compare(keyword, "Cache Tolerance") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "CallbackURL") == 0 || _comparer.Compare(keyword, "Callback URL") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "ConnectionLifeTime") == 0 || _comparer.Compare(keyword, "Connection Life Time") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "FirewallPassword") == 0 || _comparer.Compare(keyword, "Firewall Password") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "FirewallPort") == 0 || _comparer.Compare(keyword, "Firewall Port") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "FirewallServer") == 0 || _comparer.Compare(keyword, "Firewall Server") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "FirewallType") == 0 || _comparer.Compare(keyword, "Firewall Type") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "FirewallUser") == 0 || _comparer.Compare(keyword, "Firewall User") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "InitiateOAuth") == 0 || _comparer.Compare(keyword, "Initiate OAuth") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Location") == 0 || _comparer.Compare(keyword, "Location") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Logfile") == 0 || _comparer.Compare(keyword, "Logfile") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "MaxLogFileCount") == 0 || _comparer.Compare(keyword, "Max Log File Count") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "MaxLogFileSize") == 0 || _comparer.Compare(keyword, "Max Log File Size") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "MaxRows") == 0 || _comparer.Compare(keyword, "Max Rows") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "OAuthAccessToken") == 0 || _comparer.Compare(keyword, "OAuth Access Token") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "OAuthClientId") == 0 || _comparer.Compare(keyword, "OAuth Client Id") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "OAuthClientSecret") == 0 || _comparer.Compare(keyword, "OAuth Client Secret") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "OAuthSettingsLocation") == 0 || _comparer.Compare(keyword, "OAuth Settings Location") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "OAuthVerifier") == 0 || _comparer.Compare(keyword, "OAuth Verifier") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Offline") == 0 || _comparer.Compare(keyword, "Offline") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Other") == 0 || _comparer.Compare(keyword, "Other") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Pagesize") == 0 || _comparer.Compare(keyword, "Pagesize") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "PoolIdleTimeout") == 0 || _comparer.Compare(keyword, "Pool Idle Timeout") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "PoolMaxSize") == 0 || _comparer.Compare(keyword, "Pool Max Size") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "PoolMinSize") == 0 || _comparer.Compare(keyword, "Pool Min Size") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "PoolWaitTime") == 0 || _comparer.Compare(keyword, "Pool Wait Time") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "ProxyAuthScheme") == 0 || _comparer.Compare(keyword, "Proxy Auth Scheme") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "ProxyAutoDetect") == 0 || _comparer.Compare(keyword, "Proxy Auto Detect") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "ProxyExceptions") == 0 || _comparer.Compare(keyword, "Proxy Exceptions") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "ProxyPassword") == 0 || _comparer.Compare(keyword, "Proxy Password") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "ProxyPort") == 0 || _comparer.Compare(keyword, "Proxy Port") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "ProxyServer") == 0 || _comparer.Compare(keyword, "Proxy Server") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "ProxySSLType") == 0 || _comparer.Compare(keyword, "Proxy SSL Type") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "ProxyUser") == 0 || _comparer.Compare(keyword, "Proxy User") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "PseudoColumns") == 0 || _comparer.Compare(keyword, "Pseudo Columns") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Readonly") == 0 || _comparer.Compare(keyword, "Readonly") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "RTK") == 0 || _comparer.Compare(keyword, "RTK") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "SSLServerCert") == 0 || _comparer.Compare(keyword, "SSL Server Cert") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "SupportEnhancedSQL") == 0 || _comparer.Compare(keyword, "Support Enhanced SQL") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Tables") == 0 || _comparer.Compare(keyword, "Tables") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Target") == 0 || _comparer.Compare(keyword, "Target") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Timeout") == 0 || _comparer.Compare(keyword, "Timeout") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "UploadLinkedMedia") == 0 || _comparer.Compare(keyword, "Upload Linked Media") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "UseConnectionPooling") == 0 || _comparer.Compare(keyword, "Use Connection Pooling") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Verbosity") == 0 || _comparer.Compare(keyword, "Verbosity") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Version") == 0 || _comparer.Compare(keyword, "Version") == 0){
                return true;
            }else if (_comparer.Compare(keyword, "Views") == 0 || _comparer.Compare(keyword, "Views") == 0){
                return true;
            }else{
                // Anything else, including undocumented names, is looked up only in the base
                // store. Undocumented values are held in UndocumentedProperties rather than the
                // base store, so this lookup does not see them.
                return base.ContainsKey(keyword);
            }
        }

        /// <summary>
        /// Builds, but does not throw, the ArgumentException used by both indexer accessors. The
        /// keyword is passed as the argument for the {0} placeholder in the message.
        /// </summary>
        private Exception InvalidKeyword(string keyword) {
                return new ArgumentException(FacebookConnector.MessageFormatter.Format("Keyword not supported: '{0}'", new object[] { keyword }));
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ConnectionStringBuilder/*' />
        void SetValue(string key, object value) {
            // Writes through base[key], a non-virtual call to the DbConnectionStringBuilder
            // indexer, so it neither recurses into this class's indexer nor reaches TrySetValue.
            // Values become text through Convert.ToString, so true becomes "True" and a string
            // passes through unchanged. A null value is passed on as null.
            base[key] = value == null ? null : Convert.ToString(value);
        }

        /// <include file='..\Doc\DocComments.xml' path='docs/ConnectionStringBuilder/*' />
        public override bool TryGetValue(string key, out object value) {
            key = regex.Replace(key, string.Empty).ToLowerInvariant();
            // Preset so that every false return hands back null.
            value = null;
            // Each branch returns the property value, boxed as a bool or a string, and defaults
            // come back even for settings never set. The comparer ignores case, but the key is
            // already lowercase. That lowercase form also matters for the case-sensitive list and
            // dictionary lookups further down.
            if (_comparer.Compare(key, "aggregateformat") == 0){
                value = AggregateFormat;
                return true;
            }else if (_comparer.Compare(key, "authenticateaspage") == 0){
                value = AuthenticateAsPage;
                return true;
            }else if (_comparer.Compare(key, "autocache") == 0){
                // Returned as a boxed bool, not text. The ConnectionString getter formats it with
                // the invariant culture.
                value = AutoCache;
                return true;
            }else if (_comparer.Compare(key, "cacheconnection") == 0){
                value = CacheConnection;
                return true;
            }else if (_comparer.Compare(key, "cachelocation") == 0){
                value = CacheLocation;
                return true;
            }else if (_comparer.Compare(key, "cachemetadata") == 0){
                value = CacheMetadata;
                return true;
            }else if (_comparer.Compare(key, "cacheprovider") == 0){
                value = CacheProvider;
                return true;
            }else if (_comparer.Compare(key, "cachetolerance") == 0){
                value = CacheTolerance;
                return true;
            }else if (_comparer.Compare(key, "callbackurl") == 0){
                value = CallbackURL;
                return true;
            }else if (_comparer.Compare(key, "connectionlifetime") == 0){
                value = ConnectionLifeTime;
                return true;
            }else if (_comparer.Compare(key, "firewallpassword") == 0){
                value = FirewallPassword;
                return true;
            }else if (_comparer.Compare(key, "firewallport") == 0){
                value = FirewallPort;
                return true;
            }else if (_comparer.Compare(key, "firewallserver") == 0){
                value = FirewallServer;
                return true;
            }else if (_comparer.Compare(key, "firewalltype") == 0){
                value = FirewallType;
                return true;
            }else if (_comparer.Compare(key, "firewalluser") == 0){
                value = FirewallUser;
                return true;
            }else if (_comparer.Compare(key, "initiateoauth") == 0){
                value = InitiateOAuth;
                return true;
            }else if (_comparer.Compare(key, "location") == 0){
                // Only the exact normalized text "location" reaches this property. "Cache
                // Location" normalizes to "cachelocation" and matches an earlier branch instead.
                value = Location;
                return true;
            }else if (_comparer.Compare(key, "logfile") == 0){
                value = Logfile;
                return true;
            }else if (_comparer.Compare(key, "maxlogfilecount") == 0){
                value = MaxLogFileCount;
                return true;
            }else if (_comparer.Compare(key, "maxlogfilesize") == 0){
                value = MaxLogFileSize;
                return true;
            }else if (_comparer.Compare(key, "maxrows") == 0){
                value = MaxRows;
                return true;
            }else if (_comparer.Compare(key, "oauthaccesstoken") == 0){
                value = OAuthAccessToken;
                return true;
            }else if (_comparer.Compare(key, "oauthclientid") == 0){
                value = OAuthClientId;
                return true;
            }else if (_comparer.Compare(key, "oauthclientsecret") == 0){
                value = OAuthClientSecret;
                return true;
            }else if (_comparer.Compare(key, "oauthsettingslocation") == 0){
                value = OAuthSettingsLocation;
                return true;
            }else if (_comparer.Compare(key, "oauthverifier") == 0){
                value = OAuthVerifier;
                return true;
            }else if (_comparer.Compare(key, "offline") == 0){
                value = Offline;
                return true;
            }else if (_comparer.Compare(key, "other") == 0){
                value = Other;
                return true;
            }else if (_comparer.Compare(key, "pagesize") == 0){
                value = Pagesize;
                return true;
            }else if (_comparer.Compare(key, "poolidletimeout") == 0){
                value = PoolIdleTimeout;
                return true;
            }else if (_comparer.Compare(key, "poolmaxsize") == 0){
                value = PoolMaxSize;
                return true;
            }else if (_comparer.Compare(key, "poolminsize") == 0){
                value = PoolMinSize;
                return true;
            }else if (_comparer.Compare(key, "poolwaittime") == 0){
                value = PoolWaitTime;
                return true;
            }else if (_comparer.Compare(key, "proxyauthscheme") == 0){
                value = ProxyAuthScheme;
                return true;
            }else if (_comparer.Compare(key, "proxyautodetect") == 0){
                // Returns the field as a bool. After Clear this is true, even though no base store
                // entry exists.
                value = ProxyAutoDetect;
                return true;
            }else if (_comparer.Compare(key, "proxyexceptions") == 0){
                value = ProxyExceptions;
                return true;
            }else if (_comparer.Compare(key, "proxypassword") == 0){
                value = ProxyPassword;
                return true;
            }else if (_comparer.Compare(key, "proxyport") == 0){
                value = ProxyPort;
                return true;
            }else if (_comparer.Compare(key, "proxyserver") == 0){
                value = ProxyServer;
                return true;
            }else if (_comparer.Compare(key, "proxyssltype") == 0){
                value = ProxySSLType;
                return true;
            }else if (_comparer.Compare(key, "proxyuser") == 0){
                value = ProxyUser;
                return true;
            }else if (_comparer.Compare(key, "pseudocolumns") == 0){
                value = PseudoColumns;
                return true;
            }else if (_comparer.Compare(key, "readonly") == 0){
                value = Readonly;
                return true;
            }else if (_comparer.Compare(key, "rtk") == 0){
                value = RTK;
                return true;
            }else if (_comparer.Compare(key, "sslservercert") == 0){
                value = SSLServerCert;
                return true;
            }else if (_comparer.Compare(key, "supportenhancedsql") == 0){
                value = SupportEnhancedSQL;
                return true;
            }else if (_comparer.Compare(key, "tables") == 0){
                value = Tables;
                return true;
            }else if (_comparer.Compare(key, "target") == 0){
                value = Target;
                return true;
            }else if (_comparer.Compare(key, "timeout") == 0){
                value = Timeout;
                return true;
            }else if (_comparer.Compare(key, "uploadlinkedmedia") == 0){
                value = UploadLinkedMedia;
                return true;
            }else if (_comparer.Compare(key, "useconnectionpooling") == 0){
                value = UseConnectionPooling;
                return true;
            }else if (_comparer.Compare(key, "verbosity") == 0){
                value = Verbosity;
                return true;
            }else if (_comparer.Compare(key, "version") == 0){
                value = Version;
                return true;
            }else if (_comparer.Compare(key, "views") == 0){
                value = Views;
                return true;
            }else if (ProviderUndocumentedPropertyList.Contains(key)) {
                if (UndocumentedProperties.ContainsKey(key))
                    value = UndocumentedProperties[key];
                else
                    value = null;
                // Returns true for listed names whether or not a value is stored.
                return true;
            } else if (key.StartsWith ("_persist_")) {
                // A "_persist_" key reads as null; the builder stores none, so nothing is added here.
                return true;
            } else
                return false;
        }

        /// <summary>
        /// Created per instance on first access and internal, so other code in the assembly can
        /// reach values set through the indexer. Keys must be in the normalized lowercase form,
        /// because the dictionary compares them case-sensitively.
        /// </summary>
        internal Dictionary<string, string> UndocumentedProperties
        {
            get
            {
                // The check lets Clear drop the dictionary by setting the field to null, while
                // later reads and writes still get a usable, empty instance.
                if (_undocumentedProperties == null)
                {
                    _undocumentedProperties = new Dictionary<string, string>();
                    
                }
                return _undocumentedProperties;
            }
        }

        /// <summary>
        /// Loaded on first use and kept per instance. Both TryGetValue and TrySetValue check
        /// membership here before touching the dictionary.
        /// </summary>
        private List<string> ProviderUndocumentedPropertyList
        {
            get
            {
                // Loaded once; Clear does not reset this list, so it survives across Clear calls.
                if (_providerUndocumentedPropertyList == null)
                    _providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
                return _providerUndocumentedPropertyList;
            }
        }

        /// <summary>
        /// Returns a new list on each call, so each builder owns its own copy. Every entry is
        /// lowercase with no whitespace, the form that TryGetValue and TrySetValue produce; an
        /// entry in any other form could never match.
        /// </summary>
        private static List<string> GetDefaultUndocumentedPropertyList()
        {
            return new List<string>()
            {
                "allowloadlocalinfile",
                "allowlocalinfile",
                "allowreadonlycolumnsinupdate",
                "batchsize",
                "booleanasbit",
                "booleancolumnsize",
                "cachecommandtimeout",
                "cachedriver",
                "cacheoptions",
                "cacheschema",
                "cachestatusconnection",
                "cachestatusprovider",
                "cachetransactionsize",
                "charset",
                "checkpromptmode",
                "class",
                "clientculture",
                "connectonopen",
                "connecttimeout",
                "contentbidiformatstr",
                "convertdatetimetogmt",
                "culture",
                "database",
                "datestringformat",
                "datetimestringformat",
                "defaultcolumnsize",
                "defaultdecimalprecision",
                "defaultdecimalscale",
                "defaultdomain",
                "defaulttimestampscale",
                "directquerylimit",
                "disabletelemetry",
                "driver",
                "emptydatevalue",
                "enableforeignkeydetection",
                "enableloosecriteriaevaluation",
                "enablemultipesyncs",
                "enablepowerbicriteriamodifier",
                "encalgo",
                "enciv",
                "enckey",
                "enckeylen",
                "excludeembeddedschemas",
                "executestoredprocforschema",
                "hideconnectionstringinlog",
                "ignoretypeerrors",
                "ignoretypes",
                "includedualtable",
                "includesynonyms",
                "jar",
                "jdbcdriverclassname",
                "jdbcurl",
                "limitkeysize",
                "logprefix",
                "maptoint",
                "maptolongvarchar",
                "maptowvarchar",
                "maximumcolumnsize",
                "maxkeycolumnsize",
                "maxprecision",
                "maxthreads",
                "metadatabidiformatstr",
                "minimumdatetime",
                "oauthencryptkey",
                "oauthtokenleasetime",
                "odadriverclass",
                "odajndiname",
                "odapassword",
                "odapropertyconfigid",
                "odaurl",
                "odauser",
                "oemkey",
                "password",
                "permissions",
                "preferreddateformats",
                "preloaddatalocation",
                "prompt",
                "pwd",
                "querycache",
                "remarksreporting",
                "replaceinvaliddateswithnull",
                "replaceinvalidtypeswithnull",
                "replicateignoredeletederrors",
                "replicateinterval",
                "replicatestartdate",
                "returncatalog",
                "returnschema",
                "returnviewsastables",
                "schemacacheduration",
                "selectmethod",
                "setbigstringtryclob",
                "sslcert",
                "supportaccesslinkedmode",
                "supportscatalogsintabledefinitions",
                "supportsschemasintabledefinitions",
                "throwskeynotfound",
                "timestringformat",
                "transactionasbatch",
                "uid",
                "uppercaseidentifiers",
                "url",
                "usecacheinaccesslinkedmode",
                "user",
                "username",
                "validatestoredprocedureparameters"
            };
        }

        /// <summary>
        /// Uses the same normalization as TryGetValue, then converts the value to the property's
        /// type and assigns it through the public setter, which also mirrors it into the base
        /// store. String settings use Convert.ToString, which turns a null object into "". Bool
        /// settings use Convert.ToBoolean, which accepts "true" or "False" in any case, gives true
        /// for nonzero numbers and false for null, and throws FormatException for text like "yes".
        /// </summary>
        private bool TrySetValue(string key, object value)
        {
            // Must stay identical to the normalization in TryGetValue, so that any key that can be
            // written can also be read back.
            key = regex.Replace(key, string.Empty).ToLowerInvariant();
            if (_comparer.Compare(key, "aggregateformat") == 0){
                AggregateFormat = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "authenticateaspage") == 0){
                AuthenticateAsPage = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "autocache") == 0){
                // For example, this["Auto Cache"] = "TRUE" normalizes to "autocache", converts to
                // true, sets the field and writes "True" under "Auto Cache" in the base store.
                AutoCache = Convert.ToBoolean(value);
                return true;
            }else if (_comparer.Compare(key, "cacheconnection") == 0){
                CacheConnection = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "cachelocation") == 0){
                CacheLocation = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "cachemetadata") == 0){
                CacheMetadata = Convert.ToBoolean(value);
                return true;
            }else if (_comparer.Compare(key, "cacheprovider") == 0){
                CacheProvider = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "cachetolerance") == 0){
                CacheTolerance = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "callbackurl") == 0){
                CallbackURL = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "connectionlifetime") == 0){
                ConnectionLifeTime = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "firewallpassword") == 0){
                FirewallPassword = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "firewallport") == 0){
                FirewallPort = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "firewallserver") == 0){
                FirewallServer = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "firewalltype") == 0){
                FirewallType = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "firewalluser") == 0){
                FirewallUser = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "initiateoauth") == 0){
                InitiateOAuth = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "location") == 0){
                // Whole-string match, so "Cache Location" and "OAuth Settings Location" reach
                // their own branches, not this one.
                Location = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "logfile") == 0){
                Logfile = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "maxlogfilecount") == 0){
                MaxLogFileCount = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "maxlogfilesize") == 0){
                MaxLogFileSize = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "maxrows") == 0){
                MaxRows = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "oauthaccesstoken") == 0){
                OAuthAccessToken = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "oauthclientid") == 0){
                OAuthClientId = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "oauthclientsecret") == 0){
                OAuthClientSecret = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "oauthsettingslocation") == 0){
                OAuthSettingsLocation = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "oauthverifier") == 0){
                OAuthVerifier = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "offline") == 0){
                // Assigning null through the indexer gives false, which is also this setting's
                // default.
                Offline = Convert.ToBoolean(value);
                return true;
            }else if (_comparer.Compare(key, "other") == 0){
                Other = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "pagesize") == 0){
                Pagesize = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "poolidletimeout") == 0){
                PoolIdleTimeout = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "poolmaxsize") == 0){
                PoolMaxSize = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "poolminsize") == 0){
                PoolMinSize = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "poolwaittime") == 0){
                PoolWaitTime = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "proxyauthscheme") == 0){
                ProxyAuthScheme = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "proxyautodetect") == 0){
                ProxyAutoDetect = Convert.ToBoolean(value);
                // Convert.ToBoolean(null) returns false, so assigning null through the indexer
                // turns this off rather than restoring its default of true.
                return true;
            }else if (_comparer.Compare(key, "proxyexceptions") == 0){
                ProxyExceptions = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "proxypassword") == 0){
                ProxyPassword = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "proxyport") == 0){
                ProxyPort = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "proxyserver") == 0){
                ProxyServer = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "proxyssltype") == 0){
                ProxySSLType = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "proxyuser") == 0){
                ProxyUser = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "pseudocolumns") == 0){
                PseudoColumns = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "readonly") == 0){
                Readonly = Convert.ToBoolean(value);
                return true;
            }else if (_comparer.Compare(key, "rtk") == 0){
                RTK = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "sslservercert") == 0){
                SSLServerCert = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "supportenhancedsql") == 0){
                SupportEnhancedSQL = Convert.ToBoolean(value);
                return true;
            }else if (_comparer.Compare(key, "tables") == 0){
                Tables = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "target") == 0){
                Target = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "timeout") == 0){
                Timeout = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "uploadlinkedmedia") == 0){
                UploadLinkedMedia = Convert.ToBoolean(value);
                return true;
            }else if (_comparer.Compare(key, "useconnectionpooling") == 0){
                UseConnectionPooling = Convert.ToBoolean(value);
                return true;
            }else if (_comparer.Compare(key, "verbosity") == 0){
                Verbosity = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "version") == 0){
                Version = Convert.ToString(value);
                return true;
            }else if (_comparer.Compare(key, "views") == 0){
                Views = Convert.ToString(value);
                return true;
            }else if (ProviderUndocumentedPropertyList.Contains(key)) {
                if (UndocumentedProperties.ContainsKey(key))
                    UndocumentedProperties[key] = Convert.ToString(value);
                else
                    UndocumentedProperties.Add(key, Convert.ToString(value));
                // Reports success for any listed name. Unlisted names fall to the false branch,
                // and the indexer turns that into ArgumentException.
                return true;
            } else
                return false;
        }

        /// <summary>
        /// Shared by all instances. Regex instances are safe for concurrent use, and the pattern
        /// matches runs of any whitespace, including tabs and line breaks.
        /// </summary>
        static Regex regex= new Regex(@"\s+");
    }
}
