/*
 * Holds the fixed identity strings of a data provider and answers metadata queries about it.
 * Callers look up values by name through GetProviderValue, get feature, operator and
 * password-property lists, and build the connection-property descriptor table, which is written
 * out as one flat string array that PropertyDescriptorTable receives. Only two members keep lazily
 * built state: the supported-features string, created under a lock, and the comparison-operator
 * array, cached on first use. License, node and schema data are not computed here but fetched on
 * each call from LicenseKeyStore and LicenseHelper.
 */
using System.Collections.Generic;
using System.Reflection;

namespace GoogleCalendarProvider
{
    /// <summary>
    /// All members are static, so the class is never instantiated and every caller in the process
    /// shares one set of these values.
    /// </summary>
    internal sealed class ProviderSettings
    {
        /// <summary>
        /// The third component of ProviderVersion repeats this number; the two are separate
        /// literals, so editing one leaves the other unchanged.
        /// </summary>
        public static string BuildNumber = "7285";

        /// <summary>
        /// GetProviderValue reads this field on every "Datasource" request, so reassigning it at
        /// run time changes what later lookups return.
        /// </summary>
        public static string DataSourceName = "Google Calendar";

        public static string ProductCode = "EGREA";

        public static string ProviderNamespace = "System.Data.CData.GoogleCalendar";

        public static string ProviderFrameworkName = "ADO.NET Provider .NET 3.5";

        /// <summary>
        /// GetProviderValue answers "Version" with its own literal rather than this field, so
        /// reassigning ProviderVersion does not change that lookup.
        /// </summary>
        public static string ProviderVersion = "19.0.7285.0";

        /// <summary>
        /// Read live by GetProviderValue for the "Product" key, like DataSourceName.
        /// </summary>
        public static string ProductName = "CData ADO.NET Provider for Google Calendar 2019";

        /// <summary>
        /// Lock object taken only by GetSupportedFeatures; no other member here synchronizes on it.
        /// </summary>
        private static object syncRoot = new object();

        public static bool isEnabled = true;

        /// <summary>
        /// Stays null until the first GetComparisonOperators call fills it, then keeps the same
        /// array for the rest of the process.
        /// </summary>
        private static string[] comparisonOperators = null;

        /// <summary>
        /// Null until the first GetSupportedFeatures call; after that it holds the shared string
        /// that every later call returns.
        /// </summary>
        private static string supportedFeatures = null;

        /// <summary>
        /// Lazily creates the feature string and returns it. Every call returns the same
        /// comma-separated text, which ends in a trailing comma, so splitting it on ',' gives seven
        /// feature names followed by one empty element.
        /// </summary>
        public static string GetSupportedFeatures()
        {
            string result;
            // Both the null check and the assignment run inside the lock, so concurrent first
            // calls store one value and all of them read it back.
            lock (syncRoot)
            {
                // The null-coalescing assignment only writes on the first call; later calls store
                // the existing reference back unchanged.
                supportedFeatures = supportedFeatures ?? "oauth,transactions,limit,select,insert,update,delete,";
                result = supportedFeatures;
            }
            return result;
        }

        /// <summary>
        /// Returns the cached operator array, building it on the first call. The result holds
        /// exactly one element, a single comma-joined string, rather than one element per operator,
        /// so callers that need individual operators must split that element themselves.
        /// </summary>
        public static string[] GetComparisonOperators()
        {
            List<string> list;
            string[] result;
            // The same array instance goes to every caller after the first, so a caller that
            // writes into it changes what all later callers receive.
            if (comparisonOperators == null)
            {
                list = new List<string>();
                // Stored exactly as written, including its order and any repetition; nothing here
                // trims or removes duplicates.
                list.Add("=,AND,>,<,=,<=,>=");
                comparisonOperators = list.ToArray();
            }
            result = comparisonOperators;
            return result;
        }

        /// <summary>
        /// Builds a new six-element array of property names on each call, so callers may change
        /// their copy without affecting others. This list is separate from the last-but-one flag
        /// column in BuildPropertyTable, which marks FirewallPassword, OAuthClientSecret,
        /// OAuthJWTCertPassword and ProxyPassword, so editing one does not update the other.
        /// </summary>
        public static string[] GetPasswordProperties()
        {
            List<string> list = new List<string>();
            list.Add("FirewallPassword");
            list.Add("OAuthEncryptKey");
            list.Add("OAuthJWTCertPassword");
            list.Add("OdaPassword");
            list.Add("Password");
            list.Add("ProxyPassword");
            return list.ToArray();
        }

        /// <summary>
        /// Looks up one provider value by key name. Each key is tested in turn with
        /// ConnectionStringUtil.EqualsIgnoreCase, the first match decides the result, and a name
        /// that matches none falls through to null. Some keys return fixed literals, Product and
        /// Datasource read the static fields, NodeId, License and SNO call licensing helpers on
        /// every request, Location reports the file path of the assembly holding this code, and
        /// Environment reports the running runtime version as text.
        /// </summary>
        public static string GetProviderValue(string name)
        {
            string result;

            // The tests run in sequence, so a new key added to this chain must not share its name
            // with an earlier key, or it would never be reached.
            if (ConnectionStringUtil.EqualsIgnoreCase("Product", name)) result = ProductName;
            else if (ConnectionStringUtil.EqualsIgnoreCase("Version", name)) result = "19.0.7285.0";
            else if (ConnectionStringUtil.EqualsIgnoreCase("Datasource", name)) result = DataSourceName;
            else if (ConnectionStringUtil.EqualsIgnoreCase("NodeId", name)) result = LicenseHelper.GetNodeId();
            else if (ConnectionStringUtil.EqualsIgnoreCase("HelpURL", name)) result = "https://docs.example/help/EGE/ado/default.htm";
            else if (ConnectionStringUtil.EqualsIgnoreCase("SKU", name)) result = "EGE";
            else if (ConnectionStringUtil.EqualsIgnoreCase("License", name)) result = LicenseKeyStore.GetLicense();
            else if (ConnectionStringUtil.EqualsIgnoreCase("Location", name)) result = Assembly.GetExecutingAssembly().Location;
            else if (ConnectionStringUtil.EqualsIgnoreCase("Environment", name)) result = System.Environment.Version.ToString();
            else if (ConnectionStringUtil.EqualsIgnoreCase("DataSyncVersion", name)) result = "Starter";
            else if (ConnectionStringUtil.EqualsIgnoreCase("DataSyncCategory", name)) result = "Source";
            else if (ConnectionStringUtil.EqualsIgnoreCase("AppCfg", name)) result = "OAUTH_WEB";
            else if (ConnectionStringUtil.EqualsIgnoreCase("DefaultLocation", name)) result = GetDefaultLocation();
            else if (ConnectionStringUtil.EqualsIgnoreCase("RealDB", name)) result = "false";
            else if (ConnectionStringUtil.EqualsIgnoreCase("SNO", name))
            {
                // Unlike the other helper calls in this chain, only the serial-number lookup is
                // wrapped, so an exception from LicenseHelper.GetNodeId or
                // LicenseKeyStore.GetLicense still reaches the caller.
                try
                {
                    // All three arguments are passed as null, so the lookup gets no
                    // caller-specific input.
                    result = LicenseKeyStore.GetSerialNumber(null, null, null);
                }
                catch (System.Exception)
                {
                    // Any exception becomes null, the same result as an unknown key, so a caller
                    // cannot tell a failed serial lookup from an unrecognized name.
                    result = null;
                }
            }
            else result = null;

            // Null stands for "no value" here, whether the name was unknown or the SNO lookup
            // failed.
            return result;
        }

        /// <summary>
        /// Creates the descriptor table for every connection property. The list is a flat sequence
        /// of 54 records of 11 strings each, 594 strings in all, and PropertyDescriptorTable gets
        /// the array with no separators between records. Within a record the slots hold, in order:
        /// display name, description, type name, allowed values as a comma list, default value,
        /// category, three flag or value slots, a flag that is "true" only for the secret-like
        /// entries, and last the connection-string key.
        /// </summary>
        public static PropertyDescriptorTable BuildPropertyTable()
        {
            // A record that adds or drops a string shifts every later record out of step, because
            // nothing in the array marks where one record ends and the next begins.
            List<string> list = new List<string>();
            // Record 0 starts here: display name "Auto Cache", type "bool", default "false",
            // category "Caching", and key "AutoCache" in the eleventh slot, at index 10. Records
            // follow in case-insensitive alphabetical order of their keys, so placing a new record
            // by that rule keeps the order intact.
            list.Add("Auto Cache");
            list.Add("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .");
            list.Add("bool");
            list.Add("");
            list.Add("false");
            list.Add("Caching");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("AutoCache");
            // Record 1 begins at index 11. In general, record n fills indices 11n through 11n+10,
            // with its key at 11n+10.
            list.Add("Cache Connection");
            list.Add("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Caching");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("CacheConnection");
            list.Add("Cache Location");
            list.Add("Specifies the path to the cache when caching to a file.");
            list.Add("string");
            list.Add("");
            list.Add("%APPDATA%\\CData\\GoogleCalendar Data Provider");
            list.Add("Caching");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("CacheLocation");
            list.Add("Cache Metadata");
            list.Add("This property determines whether or not to cache the table metadata to a file store.");
            list.Add("bool");
            list.Add("");
            list.Add("false");
            list.Add("Caching");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("CacheMetadata");
            list.Add("Cache Provider");
            list.Add("The name of the provider to be used to cache data.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Caching");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("CacheProvider");
            list.Add("Cache Tolerance");
            list.Add("The tolerance for stale data in the cache specified in seconds when using AutoCache .");
            list.Add("string");
            list.Add("");
            list.Add("600");
            list.Add("Caching");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("CacheTolerance");
            list.Add("Connection Life Time");
            list.Add("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.");
            list.Add("string");
            list.Add("");
            list.Add("0");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("ConnectionLifeTime");
            // Record 7 covers indices 77 to 87: the display name sits at 77, the "true" in the
            // tenth slot at 86, and the key FirewallPassword at 87.
            list.Add("Firewall Password");
            list.Add("A password used to authenticate to a proxy-based firewall.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Firewall");
            list.Add("false");
            list.Add("");
            list.Add("false");
            // This tenth-slot "true" also appears for OAuthClientSecret, OAuthJWTCertPassword and
            // ProxyPassword; every other record carries "false" here.
            list.Add("true");
            list.Add("FirewallPassword");
            list.Add("Firewall Port");
            list.Add("The TCP port for a proxy-based firewall.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Firewall");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("FirewallPort");
            list.Add("Firewall Server");
            list.Add("The name or IP address of a proxy-based firewall.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Firewall");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("FirewallServer");
            list.Add("Firewall Type");
            list.Add("The protocol used by a proxy-based firewall.");
            list.Add("string");
            // Among the 54 records, only this one and the entries for InitiateOAuth,
            // OAuthJWTCertType, ProxyAuthScheme and ProxySSLType fill the allowed-values slot;
            // here the default "NONE" is one of the four listed values.
            list.Add("NONE,TUNNEL,SOCKS4,SOCKS5");
            list.Add("NONE");
            list.Add("Firewall");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("FirewallType");
            list.Add("Firewall User");
            list.Add("The user name to use to authenticate with a proxy-based firewall.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Firewall");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("FirewallUser");
            list.Add("Initiate OAuth");
            list.Add("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.");
            list.Add("string");
            list.Add("OFF,GETANDREFRESH,REFRESH");
            // The default "OFF" is the first of the three allowed values listed just above it.
            list.Add("OFF");
            list.Add("OAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("InitiateOAuth");
            list.Add("Location");
            list.Add("A path to the directory that contains the schema files defining tables, views, and stored procedures.");
            list.Add("string");
            list.Add("");
            // Holds the same text that GetDefaultLocation returns; they are separate literals, so
            // a change to one must be repeated in the other. The %APPDATA% token is stored
            // unexpanded, as in the other path defaults.
            list.Add("%APPDATA%\\CData\\GoogleCalendar Data Provider\\Schema");
            list.Add("Schema");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("Location");
            list.Add("Logfile");
            list.Add("A path to the log file.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Logging");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("Logfile");
            list.Add("Max Log File Count");
            list.Add("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Logging");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("MaxLogFileCount");
            list.Add("Max Log File Size");
            list.Add("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.");
            list.Add("string");
            list.Add("");
            list.Add("100MB");
            list.Add("Logging");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("MaxLogFileSize");
            list.Add("Max Rows");
            list.Add("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.");
            list.Add("string");
            list.Add("");
            // Defaults are kept as text even when they look numeric, so this value reaches the
            // table as the string "-1".
            list.Add("-1");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("MaxRows");
            list.Add("OAuth Access Token");
            list.Add("The access token for connecting using OAuth.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("OAuth");
            // The seventh slot is "true" only in the OAuthAccessToken record; all 53 other records
            // hold "false" here.
            list.Add("true");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthAccessToken");
            list.Add("OAuth Client Id");
            list.Add("The client ID assigned when you register your application with an OAuth authorization server.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("OAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthClientId");
            list.Add("OAuth Client Secret");
            list.Add("The client secret assigned when you register your application with an OAuth authorization server.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("OAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            // The tenth-slot flag is set here for a client secret, which GetPasswordProperties
            // does not name.
            list.Add("true");
            list.Add("OAuthClientSecret");
            list.Add("OAuth JWT Cert");
            list.Add("The JWT Certificate store.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("JWTOAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthJWTCert");
            list.Add("OAuth JWT Cert Password");
            list.Add("The password for the OAuth JWT certificate.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("JWTOAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("true");
            list.Add("OAuthJWTCertPassword");
            list.Add("OAuth JWT Cert Subject");
            list.Add("The subject of the OAuth JWT certificate.");
            list.Add("string");
            list.Add("");
            list.Add("*");
            list.Add("JWTOAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthJWTCertSubject");
            list.Add("OAuth JWT Cert Type");
            list.Add("The type of key store containing the JWT Certificate.");
            list.Add("string");
            // This record leaves its default slot empty and lists sixteen allowed key-store types,
            // unlike the other four records with allowed values, which each name one of their
            // values as the default.
            list.Add("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB");
            list.Add("");
            list.Add("JWTOAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthJWTCertType");
            list.Add("OAuth JWT Issuer");
            list.Add("The issuer of the Java Web Token.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("JWTOAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthJWTIssuer");
            list.Add("OAuth JWT Subject");
            list.Add("The user subject for which the application is requesting delegated access.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("JWTOAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthJWTSubject");
            list.Add("OAuth Refresh Token");
            list.Add("The OAuth refresh token for the corresponding OAuth access token.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("OAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthRefreshToken");
            list.Add("OAuth Settings Location");
            list.Add("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.");
            list.Add("string");
            list.Add("");
            list.Add("%APPDATA%\\CData\\GoogleCalendar Data Provider\\OAuthSettings.txt");
            list.Add("OAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthSettingsLocation");
            list.Add("OAuth Verifier");
            list.Add("The verifier code returned from the OAuth authorization URL.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("OAuth");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("OAuthVerifier");
            list.Add("Offline");
            list.Add("Use offline mode to get the data from the cache instead of the live source.");
            list.Add("bool");
            list.Add("");
            list.Add("false");
            list.Add("Caching");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("Offline");
            list.Add("Other");
            // The Other record has no category, like several records in this table, such as
            // ConnectionLifeTime, MaxRows and the four Pool entries.
            list.Add("These hidden properties are used only in specific use cases.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("Other");
            list.Add("Pool Idle Timeout");
            list.Add("The allowed idle time for a connection before it is closed.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("PoolIdleTimeout");
            list.Add("Pool Max Size");
            list.Add("The maximum connections in the pool.");
            list.Add("string");
            list.Add("");
            list.Add("100");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("PoolMaxSize");
            list.Add("Pool Min Size");
            list.Add("The minimum number of connections in the pool.");
            list.Add("string");
            list.Add("");
            list.Add("1");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("PoolMinSize");
            list.Add("Pool Wait Time");
            list.Add("The max seconds to wait for an available connection.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("PoolWaitTime");
            list.Add("Proxy Auth Scheme");
            list.Add("The authentication type to use to authenticate to the ProxyServer proxy.");
            list.Add("string");
            list.Add("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY");
            list.Add("BASIC");
            list.Add("Proxy");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("ProxyAuthScheme");
            list.Add("Proxy Auto Detect");
            list.Add("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.");
            list.Add("bool");
            list.Add("");
            // Boolean defaults are not written the same way throughout: this record and
            // UseConnectionPooling use "True" and "False", while the rest use lowercase, so any
            // code that reads these defaults sees both casings.
            list.Add("True");
            list.Add("Proxy");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("ProxyAutoDetect");
            list.Add("Proxy Exceptions");
            list.Add("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Proxy");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("ProxyExceptions");
            list.Add("Proxy Password");
            list.Add("A password to be used to authenticate to the ProxyServer proxy.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Proxy");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("true");
            list.Add("ProxyPassword");
            list.Add("Proxy Port");
            list.Add("The TCP port the ProxyServer proxy is running on.");
            list.Add("string");
            list.Add("");
            list.Add("80");
            list.Add("Proxy");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("ProxyPort");
            list.Add("Proxy Server");
            list.Add("The hostname or IP address of a proxy to route HTTP traffic through.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Proxy");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("ProxyServer");
            list.Add("Proxy SSL Type");
            list.Add("The SSL type to use when connecting to the ProxyServer proxy.");
            list.Add("string");
            list.Add("AUTO,ALWAYS,NEVER,TUNNEL");
            list.Add("AUTO");
            list.Add("Proxy");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("ProxySSLType");
            list.Add("Proxy User");
            list.Add("A user name to be used to authenticate to the ProxyServer proxy.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Proxy");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("ProxyUser");
            list.Add("Pseudo Columns");
            list.Add("This property indicates whether or not to include pseudo columns as columns to the table.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("PseudoColumns");
            list.Add("Readonly");
            list.Add("You can use this property to enforce read-only access to Google Calendar from the provider.");
            list.Add("bool");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("Readonly");
            // The key of this record is in upper case, which sorts it after Readonly only when
            // comparing without regard to case.
            list.Add("RTK");
            list.Add("The runtime key used for licensing.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("RTK");
            list.Add("SSL Server Cert");
            list.Add("The certificate to be accepted from the server when connecting using TLS/SSL.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("SSLServerCert");
            list.Add("Support Enhanced SQL");
            list.Add("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.");
            list.Add("bool");
            list.Add("");
            list.Add("true");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("SupportEnhancedSQL");
            list.Add("Tables");
            list.Add("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Schema");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("Tables");
            list.Add("Timeout");
            list.Add("The value in seconds until the timeout error is thrown, canceling the operation.");
            list.Add("string");
            list.Add("");
            list.Add("60");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("Timeout");
            list.Add("Use Connection Pooling");
            list.Add("This property enables connection pooling.");
            list.Add("bool");
            list.Add("");
            // This capitalized "False" is the second of the two boolean defaults that differ in
            // casing from the rest of the table.
            list.Add("False");
            list.Add("");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("UseConnectionPooling");
            list.Add("Verbosity");
            list.Add("The verbosity level that determines the amount of detail included in the log file.");
            list.Add("string");
            list.Add("");
            list.Add("1");
            list.Add("Logging");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("Verbosity");
            list.Add("Views");
            list.Add("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.");
            list.Add("string");
            list.Add("");
            list.Add("");
            list.Add("Schema");
            list.Add("false");
            list.Add("");
            list.Add("false");
            list.Add("false");
            list.Add("Views");
            // The array keeps the exact insertion order of the list, which the fixed 11-slot
            // record layout relies on.
            string[] values = list.ToArray();
            // A new table is built on every call; nothing here caches it, so repeated calls create
            // repeated arrays and tables.
            PropertyDescriptorTable result = new PropertyDescriptorTable(values);
            return result;
        }

        /// <summary>
        /// Delegates directly to LicenseKeyStore.GetProviderInfo on each call and returns its
        /// result unchanged, with no caching or null handling in this class.
        /// </summary>
        public static ProviderInfo GetSchemaInfo()
        {
            ProviderInfo result = LicenseKeyStore.GetProviderInfo();
            return result;
        }

        /// <summary>
        /// Used only by the "DefaultLocation" key in GetProviderValue. It returns the path with
        /// %APPDATA% left unexpanded, so any expansion has to happen in the caller.
        /// </summary>
        private static string GetDefaultLocation()
        {
            return "%APPDATA%\\CData\\GoogleCalendar Data Provider\\Schema";
        }
    }
}
