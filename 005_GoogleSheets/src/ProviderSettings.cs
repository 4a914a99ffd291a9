/*
 * Supplies the fixed, process-wide configuration data of a data provider: the names of supported
 * operations, the key-value separator, the names of secret properties, named built-in values, and
 * a flat table of 77 connection properties. All members are static, so callers use the class name
 * and need no instance. The shared mutable state is two lazily filled caches plus the public
 * fields at the end of the class. GetSupportedOperations fills its cache under a lock on syncRoot,
 * while GetKeyValueSeparators fills its cache without one. GetDefaultSetting and
 * GetConnectionSettings read those fields or hand the call to RuntimeLicenseChecker and
 * NodeIdProvider. No call order is required, because each lazy getter builds its value on first
 * use.
 */
namespace GoogleSheets {
	using System;
	using System.Collections.Generic;
	using System.Reflection;

	/// <summary>
	/// Every member is static, so callers reach it through the class name and an instance would
	/// carry no state of its own.
	/// </summary>
	internal sealed class ProviderSettings {
    /// <summary>
    /// Cache for GetKeyValueSeparators; it stays null until the first call, and after that the same
    /// array is handed to every caller.
    /// </summary>
    private static string[] keyValueSeparators;
    /// <summary>
    /// Cache for GetSupportedOperations; it stays null until the first call and is read and written
    /// only while syncRoot is held.
    /// </summary>
    private static string supportedOperations;


        /// <summary>
        /// Returns the comma-separated list of operation names and builds it once, on the first
        /// call. The null check and the assignment both run under the lock, so only one caller ever
        /// stores the value and later callers read the finished string.
        /// </summary>
        public static string GetSupportedOperations()
        {
            // d carries the result out of the try block, so the return runs after finally has
            // released the lock.
            string d;
            object syncObject;
            // The lock object is copied into syncObject so that Exit in finally releases exactly
            // the object that Enter took. Enter sits outside the try, so if it throws, no Exit
            // runs for a lock that was never held; this is the usual expansion of a lock
            // statement.
            System.Threading.Monitor.Enter(syncObject = syncRoot);
            try {
                if (supportedOperations == null) {
                    // The list ends with a comma, so splitting it on ',' gives the ten names oauth
                    // through bulkdelete plus one empty trailing entry, eleven items in all.
                    // Adding an operation as "name," keeps every entry in the same form.
                    supportedOperations = "oauth,transactions,assignedid,select,insert,update,delete,bulkinsert,bulkupdate,bulkdelete,";
                }
                d = supportedOperations;
            } finally {
            // Runs on every path out of the try, including an exception during the assignment, so
            // syncRoot is released in every case.
            System.Threading.Monitor.Exit(syncObject);
        }
            return d;
        }
    /// <summary>
    /// Returns the strings that split a key from its value, built once as a one-element array that
    /// holds "=".
    /// </summary>
    public static string[] GetKeyValueSeparators()
    {
 // Unlike GetSupportedOperations there is no lock here, so two first calls can each build an
 // array. Both arrays hold the single "=" entry, and whichever assignment lands last is kept.
 if(keyValueSeparators==null)
            {
                // The list is turned into an array, so more separators can be added with further
                // Add calls before ToArray.
                var seps = new List<string>();
                seps.Add("=");
                keyValueSeparators = seps.ToArray();
            }
            // The cached array itself is returned, not a copy, so a caller that overwrites an
            // element changes the separator for every later caller.
            return keyValueSeparators;
        }
        /// <summary>
        /// Returns six property names marked as secret. A new list and array are built on every
        /// call, so a caller may change its result without affecting anyone else.
        /// </summary>
        public static string[] GetSecretPropertyNames()
        {
            List<string> pwdProps = new List<string>();
            // This list and the tenth field of GetPropertyMetadata overlap but differ.
            // OAuthClientSecret is flagged there and absent here, and OAuthEncryptKey, OdaPassword
            // and Password have no row in that table, so the two lists are kept up separately.
            pwdProps.Add("FirewallPassword");
            pwdProps.Add("OAuthEncryptKey");
            pwdProps.Add("OAuthJWTCertPassword");
            pwdProps.Add("OdaPassword");
            pwdProps.Add("Password");
            pwdProps.Add("ProxyPassword");
                        
            return pwdProps.ToArray();
        }
        /// <summary>
        /// Looks up a named built-in value. Names are tested one after another with ErrorContext.EqualsIC
        /// and the first match returns its value. An unknown name returns null, and so does a
        /// failed SNO lookup, so callers must handle null.
        /// </summary>
        public static string GetDefaultSetting(string s) {
            // Reads the public ProductName field at call time, so a reassignment of that field
            // shows up here.
            if(ErrorContext.EqualsIC("Product",s)) return ProductName;
            // A literal equal to ProviderVersion, not a read of that field, so changing the
            // version means editing both places; its third part matches BuildNumber.
            if(ErrorContext.EqualsIC("Version",s)) return "19.0.7285.0";
            // Datasource maps to the ProviderName field rather than to a literal of its own.
            if(ErrorContext.EqualsIC("Datasource",s)) return ProviderName;
            // Delegates to NodeIdProvider.d on every call; nothing is cached here.
            if(ErrorContext.EqualsIC("NodeId",s)) return NodeIdProvider.d();
            if(ErrorContext.EqualsIC("HelpURL",s)) return "https://docs.example/help/RLE/ado/default.htm";
            if(ErrorContext.EqualsIC("SKU",s)) return "RLE";
            // Delegates to RuntimeLicenseChecker.s on every call. Any exception it throws
            // propagates to the caller, unlike in the SNO branch below.
            if(ErrorContext.EqualsIC("License",s)) return RuntimeLicenseChecker.s();
            // The path of the assembly that holds this class, computed through reflection on each
            // call.
            if(ErrorContext.EqualsIC("Location",s)) return System.Reflection.Assembly.GetExecutingAssembly().Location;
            // Environment.Version is the version of the common language runtime the process is
            // running on, turned into dotted text by Version.ToString.
            if(ErrorContext.EqualsIC("Environment",s)) return Environment.Version.ToString();
            // DataSyncVersion, DataSyncCategory and AppCfg return fixed literals with no matching
            // field, so they can be changed only in these lines.
            if(ErrorContext.EqualsIC("DataSyncVersion",s)) return "Starter";
            if(ErrorContext.EqualsIC("DataSyncCategory",s)) return "Source";
            if(ErrorContext.EqualsIC("AppCfg",s)) return "OAUTH_WEB";
            // Returns the schema path with %APPDATA% left as written.
            // Environment.ExpandEnvironmentVariables is not applied here, so the caller gets the
            // raw token.
            if(ErrorContext.EqualsIC("DefaultLocation",s)) return GetDefaultSchemaLocation();
            // Returns the text "false", not a bool, because every answer from this method is a
            // string.
            if(ErrorContext.EqualsIC("RealDB",s)) return "false";
            // The only branch wrapped in try/catch: any exception thrown by
            // RuntimeLicenseChecker.q is caught here instead of reaching the caller.
            if(ErrorContext.EqualsIC("SNO",s)) 
            {
                try 
                { 
                   // The casts give each null argument a parameter type, so the call binds to
                   // bool[], bool[], int[].
                   return RuntimeLicenseChecker.q((bool[])null, (bool[])null, (int[])null);
                }
                catch(Exception)
                {
                }
                // The catch block is empty, so the exception is dropped without a trace, and the
                // null returned here looks the same to a caller as an unknown name.
                return null;
            }
            // Reached when none of the names above matched s.
            return null;
        }
        /// <summary>
        /// Builds a flat array of strings, eleven per property, and wraps it in a
        /// PropertyMetadataSet. The fields of each group are: display name, description, type
        /// ("string" or "bool"), comma-separated allowed values or empty, default value, category
        /// or empty, a flag, an empty field, another flag, a flag set for four secret rows, and the
        /// compact key. The 77 groups give 847 entries, so adding or removing a single entry shifts
        /// every later group.
        /// </summary>
        public static PropertyMetadataSet GetPropertyMetadata()
        {
            // Property k takes entries 11k through 11k+10. For example, APIKey fills indexes 0 to
            // 10 with its key at index 10, and AutoAdjustRange starts at index 11.
            List<string> md = new List<string>();
            md.Add("API Key");
            md.Add("If your client application does not use OAuth 2.0, then it must include an API key when it calls an API that's enabled within a Google Cloud Platform project.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Connection");
            // The seventh field is "false" in every row except OAuthAccessToken, where it is
            // "true".
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("APIKey");
            md.Add("Auto Adjust Range");
            md.Add("If set to true, the driver will automatically expand the dimensions in case the updated/insert/deleted value is outside the range of the sheet.");
            md.Add("bool");
            md.Add("");
            // Boolean defaults appear as "False" here and "false" in AutoCache, and also as "True"
            // and "true" elsewhere, so the table does not keep to one capitalisation.
            md.Add("False");
            // The category field is empty for many rows; only some rows carry a group such as
            // Connection, Caching, Firewall, OAuth, JWTOAuth, Logging, Proxy, Schema or Data.
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("AutoAdjustRange");
            md.Add("Auto Cache");
            md.Add("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .");
            md.Add("bool");
            md.Add("");
            md.Add("false");
            md.Add("Caching");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("AutoCache");
            md.Add("Cache Connection");
            // This description ties CacheConnection to CacheProvider and says that setting both
            // overrides CacheLocation, so renaming any of those keys leaves this text stale.
            md.Add("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Caching");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("CacheConnection");
            md.Add("Cache Location");
            md.Add("Specifies the path to the cache when caching to a file.");
            md.Add("string");
            md.Add("");
            md.Add("%APPDATA%\\CData\\GoogleSheets Data Provider");
            md.Add("Caching");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("CacheLocation");
            md.Add("Cache Metadata");
            md.Add("This property determines whether or not to cache the table metadata to a file store.");
            md.Add("bool");
            md.Add("");
            md.Add("false");
            md.Add("Caching");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("CacheMetadata");
            md.Add("Cache Provider");
            md.Add("The name of the provider to be used to cache data.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Caching");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("CacheProvider");
            md.Add("Cache Tolerance");
            md.Add("The tolerance for stale data in the cache specified in seconds when using AutoCache .");
            md.Add("string");
            md.Add("");
            // Numeric settings such as this 600-second tolerance are typed "string", so the
            // numbers and their defaults are kept as text.
            md.Add("600");
            md.Add("Caching");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("CacheTolerance");
            md.Add("Connection Life Time");
            md.Add("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.");
            md.Add("string");
            md.Add("");
            md.Add("0");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ConnectionLifeTime");
            md.Add("Date Time Render Option");
            // The description names ValueRenderOption and its FormattedValue choice, so renaming
            // that key or option would make this text wrong.
            md.Add("Determines how dates, times, and durations should be represented in the output. This is ignored if the ValueRenderOption is FormattedValue. The default datetime render option is SerialNumber.");
            md.Add("string");
            // Allowed values are separated by commas without spaces. Here the default on the next
            // line, SerialNumber, happens to be the first choice.
            md.Add("SerialNumber,FormattedString");
            md.Add("SerialNumber");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("DateTimeRenderOption");
            md.Add("Define Tables");
            md.Add("Define the tables within the Google Spreadsheet.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Connection");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("DefineTables");
            md.Add("Delete Row Or Column");
            md.Add("Indicates whether or not the row or column should be deleted.");
            md.Add("bool");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("DeleteRowOrColumn");
            md.Add("Firewall Password");
            md.Add("A password used to authenticate to a proxy-based firewall.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Firewall");
            md.Add("false");
            md.Add("");
            md.Add("false");
            // The tenth field is "true" for exactly four rows: FirewallPassword,
            // OAuthClientSecret, OAuthJWTCertPassword and ProxyPassword. It is "false" for every
            // other row.
            md.Add("true");
            md.Add("FirewallPassword");
            md.Add("Firewall Port");
            md.Add("The TCP port for a proxy-based firewall.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Firewall");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("FirewallPort");
            md.Add("Firewall Server");
            md.Add("The name or IP address of a proxy-based firewall.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Firewall");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("FirewallServer");
            md.Add("Firewall Type");
            md.Add("The protocol used by a proxy-based firewall.");
            md.Add("string");
            md.Add("NONE,TUNNEL,SOCKS4,SOCKS5");
            md.Add("NONE");
            md.Add("Firewall");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("FirewallType");
            md.Add("Firewall User");
            md.Add("The user name to use to authenticate with a proxy-based firewall.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Firewall");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("FirewallUser");
            md.Add("Folder Id");
            md.Add("A comma separated list of the folders' ids from which to retrieve spreadsheets in the format FolderId='id1,id2,id3'.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Connection");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("FolderId");
            md.Add("Folder Name");
            md.Add("A comma separated list of the folders' names from which to retrieve spreadsheets in the format FolderName='name1,name2'.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Connection");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("FolderName");
            md.Add("Header");
            md.Add("Indicates whether or not the first row should be used as a column header.");
            md.Add("bool");
            md.Add("");
            md.Add("true");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Header");
            md.Add("Initiate OAuth");
            md.Add("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.");
            md.Add("string");
            md.Add("OFF,GETANDREFRESH,REFRESH");
            md.Add("OFF");
            md.Add("OAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("InitiateOAuth");
            md.Add("Insert Data Option");
            md.Add("Determines how existing data is changed when new data is input.");
            md.Add("string");
            md.Add("Overwrite,InsertRows");
            md.Add("Overwrite");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("InsertDataOption");
            md.Add("Location");
            md.Add("A path to the directory that contains the schema files defining tables, views, and stored procedures.");
            md.Add("string");
            md.Add("");
            // The same literal that GetDefaultSchemaLocation returns. Nothing links the two, so a
            // change to one has to be copied to the other.
            md.Add("%APPDATA%\\CData\\GoogleSheets Data Provider\\Schema");
            md.Add("Schema");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Location");
            md.Add("Logfile");
            md.Add("A path to the log file.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Logging");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Logfile");
            md.Add("Max Log File Count");
            md.Add("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Logging");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("MaxLogFileCount");
            md.Add("Max Log File Size");
            md.Add("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.");
            md.Add("string");
            md.Add("");
            md.Add("100MB");
            md.Add("Logging");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("MaxLogFileSize");
            md.Add("Max Rows");
            md.Add("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.");
            md.Add("string");
            md.Add("");
            md.Add("-1");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("MaxRows");
            md.Add("Null Value Mode");
            md.Add("Indicates whether to read empty cells as null or as empty.");
            md.Add("string");
            md.Add("ReadAsNull,ReadAsEmpty");
            md.Add("ReadAsNull");
            md.Add("Data");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("NullValueMode");
            md.Add("OAuth Access Token");
            md.Add("The access token for connecting using OAuth.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("OAuth");
            md.Add("true");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthAccessToken");
            md.Add("OAuth Client Id");
            md.Add("The client ID assigned when you register your application with an OAuth authorization server.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("OAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthClientId");
            md.Add("OAuth Client Secret");
            md.Add("The client secret assigned when you register your application with an OAuth authorization server.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("OAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("true");
            md.Add("OAuthClientSecret");
            md.Add("OAuth JWT Cert");
            md.Add("The JWT Certificate store.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("JWTOAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthJWTCert");
            md.Add("OAuth JWT Cert Password");
            md.Add("The password for the OAuth JWT certificate.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("JWTOAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("true");
            md.Add("OAuthJWTCertPassword");
            md.Add("OAuth JWT Cert Subject");
            md.Add("The subject of the OAuth JWT certificate.");
            md.Add("string");
            md.Add("");
            md.Add("*");
            md.Add("JWTOAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthJWTCertSubject");
            md.Add("OAuth JWT Cert Type");
            md.Add("The type of key store containing the JWT Certificate.");
            md.Add("string");
            md.Add("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB");
            // OAuthJWTCertType is the only row that lists allowed values but leaves the default
            // empty.
            md.Add("");
            md.Add("JWTOAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthJWTCertType");
            md.Add("OAuth JWT Issuer");
            md.Add("The issuer of the Java Web Token.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("JWTOAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthJWTIssuer");
            md.Add("OAuth JWT Subject");
            md.Add("The user subject for which the application is requesting delegated access.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("JWTOAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthJWTSubject");
            md.Add("OAuth Refresh Token");
            md.Add("The OAuth refresh token for the corresponding OAuth access token.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("OAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthRefreshToken");
            md.Add("OAuth Settings Location");
            md.Add("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.");
            md.Add("string");
            md.Add("");
            md.Add("%APPDATA%\\CData\\GoogleSheets Data Provider\\OAuthSettings.txt");
            md.Add("OAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthSettingsLocation");
            md.Add("OAuth Verifier");
            md.Add("The verifier code returned from the OAuth authorization URL.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("OAuth");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("OAuthVerifier");
            md.Add("Offline");
            md.Add("Use offline mode to get the data from the cache instead of the live source.");
            md.Add("bool");
            md.Add("");
            md.Add("false");
            md.Add("Caching");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Offline");
            md.Add("Orientation");
            md.Add("Indicates whether the data in the sheet is laid out horizontally or vertically.");
            md.Add("string");
            md.Add("Horizontal,Vertical");
            // Vertical is the default even though Horizontal is listed first, so the default is
            // not always the first allowed value.
            md.Add("Vertical");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Orientation");
            md.Add("Other");
            md.Add("These hidden properties are used only in specific use cases.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Other");
            md.Add("Page Size");
            md.Add("The number of results to return per page of data retrieved from the Google Sheets API.");
            md.Add("string");
            md.Add("");
            md.Add("1000");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("PageSize");
            md.Add("Percentage To Decimal");
            md.Add("Boolean determining if percentage columns should be considered as decimal.");
            md.Add("bool");
            md.Add("");
            md.Add("False");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("PercentageToDecimal");
            md.Add("Pool Idle Timeout");
            md.Add("The allowed idle time for a connection before it is closed.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("PoolIdleTimeout");
            md.Add("Pool Max Size");
            md.Add("The maximum connections in the pool.");
            md.Add("string");
            md.Add("");
            md.Add("100");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("PoolMaxSize");
            md.Add("Pool Min Size");
            md.Add("The minimum number of connections in the pool.");
            md.Add("string");
            md.Add("");
            // Pool defaults are 100 for the maximum and 1 for the minimum, while PoolIdleTimeout
            // and PoolWaitTime have empty defaults.
            md.Add("1");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("PoolMinSize");
            md.Add("Pool Wait Time");
            md.Add("The max seconds to wait for an available connection.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("PoolWaitTime");
            md.Add("Primary Key Identifier");
            md.Add("Set this property to control the name of the primary key.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("PrimaryKeyIdentifier");
            md.Add("Proxy Auth Scheme");
            md.Add("The authentication type to use to authenticate to the ProxyServer proxy.");
            md.Add("string");
            md.Add("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY");
            md.Add("BASIC");
            md.Add("Proxy");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ProxyAuthScheme");
            md.Add("Proxy Auto Detect");
            // ProxyAutoDetect defaults to True, and its description says it takes precedence over
            // the other Proxy rows.
            md.Add("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.");
            md.Add("bool");
            md.Add("");
            md.Add("True");
            md.Add("Proxy");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ProxyAutoDetect");
            md.Add("Proxy Exceptions");
            md.Add("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Proxy");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ProxyExceptions");
            md.Add("Proxy Password");
            md.Add("A password to be used to authenticate to the ProxyServer proxy.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Proxy");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("true");
            md.Add("ProxyPassword");
            md.Add("Proxy Port");
            md.Add("The TCP port the ProxyServer proxy is running on.");
            md.Add("string");
            md.Add("");
            md.Add("80");
            md.Add("Proxy");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ProxyPort");
            md.Add("Proxy Server");
            md.Add("The hostname or IP address of a proxy to route HTTP traffic through.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Proxy");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ProxyServer");
            md.Add("Proxy SSL Type");
            md.Add("The SSL type to use when connecting to the ProxyServer proxy.");
            md.Add("string");
            md.Add("AUTO,ALWAYS,NEVER,TUNNEL");
            md.Add("AUTO");
            md.Add("Proxy");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ProxySSLType");
            md.Add("Proxy User");
            md.Add("A user name to be used to authenticate to the ProxyServer proxy.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Proxy");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ProxyUser");
            md.Add("Pseudo Columns");
            md.Add("This property indicates whether or not to include pseudo columns as columns to the table.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("PseudoColumns");
            md.Add("Readonly");
            md.Add("You can use this property to enforce read-only access to Google Spreadsheets from the provider.");
            md.Add("bool");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Readonly");
            md.Add("Row Scan Depth");
            // This description refers to TypeDetectionScheme and its RowScan option; the
            // TypeDetectionScheme row further down makes RowScan the default.
            md.Add("Set this property to control the number of rows scanned when TypeDetectionScheme is set to RowScan.");
            md.Add("string");
            md.Add("");
            md.Add("50");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("RowScanDepth");
            md.Add("RTK");
            md.Add("The runtime key used for licensing.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("RTK");
            md.Add("Show Empty Rows");
            md.Add("Indicates whether or not the empty rows should be pushed.");
            md.Add("bool");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ShowEmptyRows");
            md.Add("Show Trashed Files");
            md.Add("Indicates whether or not the trashed files will be listed.");
            md.Add("bool");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ShowTrashedFiles");
            md.Add("Spreadsheet");
            md.Add("A comma-separated list of the names or Ids of the spreadsheets to be viewed.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Connection");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Spreadsheet");
            md.Add("SSL Server Cert");
            md.Add("The certificate to be accepted from the server when connecting using TLS/SSL.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("SSLServerCert");
            md.Add("Support Enhanced SQL");
            md.Add("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.");
            md.Add("bool");
            md.Add("");
            md.Add("true");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("SupportEnhancedSQL");
            md.Add("Tables");
            md.Add("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Schema");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Tables");
            md.Add("Team Drive Support");
            md.Add("Determines whether or not to retrieve Team Drive items.");
            md.Add("bool");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("TeamDriveSupport");
            md.Add("Timeout");
            md.Add("The value in seconds until the timeout error is thrown, canceling the operation.");
            md.Add("string");
            md.Add("");
            md.Add("60");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Timeout");
            md.Add("Type Detection Scheme");
            md.Add("Determines how to determine the data types of columns.");
            md.Add("string");
            md.Add("None,RowScan");
            md.Add("RowScan");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("TypeDetectionScheme");
            md.Add("Use Connection Pooling");
            md.Add("This property enables connection pooling.");
            md.Add("bool");
            md.Add("");
            md.Add("False");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("UseConnectionPooling");
            md.Add("Use Simple Names");
            md.Add("Boolean determining if simple names should be used for tables and columns.");
            md.Add("bool");
            md.Add("");
            md.Add("False");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("UseSimpleNames");
            md.Add("Value Input Option");
            md.Add("Determines how inserted values should be treated.");
            md.Add("string");
            md.Add("UserEntered,Raw");
            md.Add("UserEntered");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ValueInputOption");
            md.Add("Value Render Option");
            md.Add("Determines how values should be rendered in the output.");
            md.Add("string");
            md.Add("FormattedValue,UnformattedValue,Formula");
            md.Add("FormattedValue");
            md.Add("");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("ValueRenderOption");
            md.Add("Verbosity");
            md.Add("The verbosity level that determines the amount of detail included in the log file.");
            md.Add("string");
            md.Add("");
            md.Add("1");
            md.Add("Logging");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Verbosity");
            md.Add("Views");
            md.Add("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.");
            md.Add("string");
            md.Add("");
            md.Add("");
            md.Add("Schema");
            md.Add("false");
            md.Add("");
            md.Add("false");
            md.Add("false");
            md.Add("Views");
            // Each call allocates a new list, a new array and a new PropertyMetadataSet; nothing
            // is cached between calls.
            return new  PropertyMetadataSet(md.ToArray());
        }

        /// <summary>
        /// Returns whatever RuntimeLicenseChecker.n produces, with nothing added by this class.
        /// </summary>
        public static ConnectionSettings GetConnectionSettings()
        {         
            return RuntimeLicenseChecker.n();   
        }

        /// <summary>
        /// Backs the DefaultLocation setting in GetDefaultSetting; the same literal also appears as
        /// the Location default in GetPropertyMetadata.
        /// </summary>
        private static string GetDefaultSchemaLocation()
        {
            return "%APPDATA%\\CData\\GoogleSheets Data Provider\\Schema";
        }
        /// <summary>
        /// Equal to the third part of ProviderVersion and of the Version literal in
        /// GetDefaultSetting. Like the fields below, it is public and not readonly, so code
        /// anywhere in the assembly can reassign it.
        /// </summary>
        public static string BuildNumber = "7285";
        /// <summary>
        /// Returned for the Datasource setting and read at call time.
        /// </summary>
        public static string ProviderName = "Google Sheets";
        public static string ProductCode = "RLREA";
        public static string ProviderNamespace = "System.Data.CData.GoogleSheets";
        public static string FrameworkDescription = "ADO.NET Provider .NET 3.5";
        /// <summary>
        /// GetDefaultSetting returns its own copy of this literal for Version, so reassigning this
        /// field does not change that answer.
        /// </summary>
        public static string ProviderVersion = "19.0.7285.0";
        /// <summary>
        /// Returned for the Product setting and read at call time.
        /// </summary>
        public static string ProductName = "CData ADO.NET Provider for Google Sheets 2019";
        /// <summary>
        /// Lock object for GetSupportedOperations. It is declared after the methods, but static
        /// field initializers run before any static field is first used, so it is set before that
        /// method first locks on it.
        /// </summary>
        private static object syncRoot = new Object();
        public static bool IsEnabled = true;

    }
}
