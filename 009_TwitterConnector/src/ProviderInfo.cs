/*
 * Supplies fixed descriptive data for a Twitter data provider: identity strings, the feature and
 * operator lists it advertises, the names of password-bearing settings, single values looked up by
 * key, and a metadata table for each connection property. All members are static, so callers read
 * the public fields or call the getters directly, and no getter needs another to run first. Two
 * lists are built on first use and cached in static fields, one of them under a lock. The rest are
 * rebuilt on each call or fetched from LicenseManager, MachineIdentity and the runtime, and
 * GetConnectionValue maps a key name onto one of these values.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;

namespace Twitter.Connector {
  /// <summary>
  /// Holds no instance state: every field and method is static, so the class works as a container
  /// for provider-wide constants and lookups.
  /// </summary>
  internal sealed class ProviderInfo {
    /// <summary>
    /// These identity strings are public static fields rather than constants, so other code can
    /// reassign them at run time; GetConnectionValue reads DisplayName and DataSourceName at call
    /// time and will return any reassigned value.
    /// </summary>
    public static string BuildNumber = "7285";
    public static string DataSourceName = "Twitter";
    public static string ProductCode = "RTREA";
    public static string ProviderInvariantName = "System.Data.CData.Twitter";
    public static string ProviderDescription = "ADO.NET Provider .NET 3.5";
    public static string ProviderVersion = "19.0.7285.0";
    public static string DisplayName = "CData ADO.NET Provider for Twitter 2019";
    /// <summary>
    /// Lock object used only by GetSupportedFeatures to guard the lazy set-up of supportedFeatures;
    /// GetSupportedOperators does not take it.
    /// </summary>
    private static object syncRoot = new object();
    /// <summary>
    /// Returns the comma-separated feature list, creating it on the first call and handing back the
    /// cached string afterwards. The literal ends with a trailing comma, so splitting it on commas
    /// yields an empty last element that callers must tolerate or drop.
    /// </summary>
    public static string GetSupportedFeatures() {
      string result;

      // Monitor.Enter paired with Monitor.Exit in a finally block behaves like a lock statement:
      // the lock is released even if the body throws, so later callers cannot be blocked forever.
      Monitor.Enter(syncRoot);
      try {
        // Only the first caller to reach this point under the lock sees null and assigns the
        // field; every later caller skips the assignment and reads the same string.
        if (supportedFeatures == null)
          supportedFeatures = "oauth,transactions,assignedid,limit,select,insert,update,delete,replicate,";

        // The value is copied into a local inside the lock so the return below, which runs after
        // the lock is released, does not read the shared field again.
        result = supportedFeatures;
      }
      finally {
        Monitor.Exit(syncRoot);
      }

      return result;
    }

    public static bool IsEnabled = true;
    /// <summary>
    /// Cache for GetSupportedOperators, null until that method first runs.
    /// </summary>
    private static string[] supportedOperators;

    /// <summary>
    /// Returns the two query operators the provider reports, "=" and "AND". The array is built on
    /// first use and stored, so every later call returns that same array instance rather than a
    /// copy.
    /// </summary>
    public static string[] GetSupportedOperators() {
      // This check runs without a lock, so two threads calling at the same moment may each build
      // an array; the contents are identical and whichever assignment lands last is the one kept.
      if (supportedOperators == null)
        supportedOperators = new List<string>() { "=", "AND" }.ToArray();

      return supportedOperators;
    }

    /// <summary>
    /// Cache for GetSupportedFeatures, read and written only while holding syncRoot.
    /// </summary>
    private static string supportedFeatures;

    /// <summary>
    /// Returns the four setting names treated as passwords. A new array is built on every call, so
    /// a caller may change the one it receives without affecting other callers.
    /// </summary>
    public static string[] GetPasswordProperties() {
      return new List<string>() { "FirewallPassword", "OdaPassword", "Password", "ProxyPassword" } .ToArray();
    }

    /// <summary>
    /// Maps a key such as "Product", "Version" or "SNO" to a single provider value, comparing the
    /// key through StringHelper.EqualsIgnoreCase. The chain is tested top to bottom and the first
    /// matching key wins. A key that matches none of the names yields null.
    /// </summary>
    public static string GetConnectionValue(string property) {
      string name;

      // Example: for "Datasource" the first two tests fail and the third matches, giving
      // DataSourceName, "Twitter". For "Foo" every named test fails, the !SNO test is true, and
      // the result is null.
      if (StringHelper.EqualsIgnoreCase("Product", property))
        name = DisplayName;
      else if (StringHelper.EqualsIgnoreCase("Version", property))
        name = "19.0.7285.0";
      else if (StringHelper.EqualsIgnoreCase("Datasource", property))
        name = DataSourceName;
      else if (StringHelper.EqualsIgnoreCase("NodeId", property))
        name = MachineIdentity.GetNodeId();
      else if (StringHelper.EqualsIgnoreCase("HelpURL", property))
        name = "https://help.provider.example/RTE/ado/default.htm";
      else if (StringHelper.EqualsIgnoreCase("SKU", property))
        name = "RTE";
      else if (StringHelper.EqualsIgnoreCase("License", property))
        name = LicenseManager.GetLicenseInfo();
      else if (StringHelper.EqualsIgnoreCase("Location", property))
        name = Assembly.GetExecutingAssembly().Location;
      else if (StringHelper.EqualsIgnoreCase("Environment", property))
        name = Environment.Version.ToString();
      else if (StringHelper.EqualsIgnoreCase("DataSyncVersion", property))
        name = "Standard";
      else if (StringHelper.EqualsIgnoreCase("DataSyncCategory", property))
        name = "Source";
      else if (StringHelper.EqualsIgnoreCase("AppCfg", property))
        name = "OAUTH_WEB";
      else if (StringHelper.EqualsIgnoreCase("DefaultLocation", property))
        name = GetDefaultLocation();
      else if (StringHelper.EqualsIgnoreCase("RealDB", property))
        name = "false";
      else if (!StringHelper.EqualsIgnoreCase("SNO", property))
        name = null;
      else {
        // Only the "SNO" key reaches this branch, because the negated test just above sends every
        // other unmatched key to null. Any exception from the serial-number lookup is caught and
        // turned into null, so a failed licence check never escapes to the caller of
        // GetConnectionValue.
        try {
          name = LicenseManager.GetSerialNumber(null, null, null);
        }
        catch (Exception) {
          name = null;
        }
      }

      // The result is null for unknown keys and for a failed serial-number lookup. Most other keys
      // give a literal, a static field, or a value fetched fresh on each call, such as the node
      // id, licence info, assembly location and runtime version.
      return name;
    }

    /// <summary>
    /// Builds the metadata table for every connection setting from one flat list of strings. Each
    /// setting takes eleven consecutive strings: display name, description, value type,
    /// comma-separated allowed values (empty when free-form), default value, category (possibly
    /// empty), three further flag slots, and finally the setting's key name. A new collection is
    /// built on each call.
    /// </summary>
    public static PropertyMetadataCollection GetConnectionProperties() {
      // Because the strings carry no labels, their position alone decides their meaning. Adding or
      // removing a single string shifts every later entry out of step, so a setting must always be
      // added or removed as a whole group of eleven. Entries are kept in alphabetical order of
      // display name. Example: "Firewall Type" has allowed values "NONE,TUNNEL,SOCKS4,SOCKS5",
      // default "NONE", category "Firewall" and key "FirewallType".
      PropertyMetadataCollection properties = new PropertyMetadataCollection(new List<string>()
      {
        "Account Id",
        "Identifier of the advertising account. This Id is used to get analytic stats for the account that is identified by this Id. The AddAccounts view can be used to list available accounts with their specific Ids.",
        "string",
        "",
        "",
        "Authentication",
        "false",
        "",
        "false",
        "false",
        "AccountId",
        "Auto Cache",
        "Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .",
        "bool",
        "",
        "false",
        "Caching",
        "false",
        "",
        "false",
        "false",
        "AutoCache",
        "Cache Connection",
        "The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.",
        "string",
        "",
        "",
        "Caching",
        "false",
        "",
        "false",
        "false",
        "CacheConnection",
        "Cache Location",
        "Specifies the path to the cache when caching to a file.",
        "string",
        "",
        "%APPDATA%\\CData\\Twitter Data Provider",
        "Caching",
        "false",
        "",
        "false",
        "false",
        "CacheLocation",
        "Cache Metadata",
        "This property determines whether or not to cache the table metadata to a file store.",
        "bool",
        "",
        "false",
        "Caching",
        "false",
        "",
        "false",
        "false",
        "CacheMetadata",
        "Cache Provider",
        "The name of the provider to be used to cache data.",
        "string",
        "",
        "",
        "Caching",
        "false",
        "",
        "false",
        "false",
        "CacheProvider",
        "Cache Tolerance",
        "The tolerance for stale data in the cache specified in seconds when using AutoCache .",
        "string",
        "",
        "600",
        "Caching",
        "false",
        "",
        "false",
        "false",
        "CacheTolerance",
        "Callback URL",
        "The OAuth callback URL to return to when authenticating. This value must match the callback URL you specify in your app settings.",
        "string",
        "",
        "",
        "OAuth",
        "false",
        "",
        "false",
        "false",
        "CallbackURL",
        "Connection Life Time",
        "The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.",
        "string",
        "",
        "0",
        "",
        "false",
        "",
        "false",
        "false",
        "ConnectionLifeTime",
        "Firewall Password",
        "A password used to authenticate to a proxy-based firewall.",
        "string",
        "",
        "",
        "Firewall",
        "false",
        "",
        "false",
        "true",
        "FirewallPassword",
        "Firewall Port",
        "The TCP port for a proxy-based firewall.",
        "string",
        "",
        "",
        "Firewall",
        "false",
        "",
        "false",
        "false",
        "FirewallPort",
        "Firewall Server",
        "The name or IP address of a proxy-based firewall.",
        "string",
        "",
        "",
        "Firewall",
        "false",
        "",
        "false",
        "false",
        "FirewallServer",
        "Firewall Type",
        "The protocol used by a proxy-based firewall.",
        "string",
        "NONE,TUNNEL,SOCKS4,SOCKS5",
        "NONE",
        "Firewall",
        "false",
        "",
        "false",
        "false",
        "FirewallType",
        "Firewall User",
        "The user name to use to authenticate with a proxy-based firewall.",
        "string",
        "",
        "",
        "Firewall",
        "false",
        "",
        "false",
        "false",
        "FirewallUser",
        "Initiate OAuth",
        "Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.",
        "string",
        "OFF,GETANDREFRESH,REFRESH",
        "OFF",
        "OAuth",
        "false",
        "",
        "false",
        "false",
        "InitiateOAuth",
        "Is Premium Twitter",
        "Specifies if is Twitter Premium account. This is false by default.",
        "bool",
        "",
        "false",
        "",
        "false",
        "",
        "false",
        "false",
        "IsPremiumTwitter",
        "Location",
        "A path to the directory that contains the schema files defining tables, views, and stored procedures.",
        "string",
        "",
        "%APPDATA%\\CData\\Twitter Data Provider\\Schema",
        "Schema",
        "false",
        "",
        "false",
        "false",
        "Location",
        "Logfile",
        "A path to the log file.",
        "string",
        "",
        "",
        "Logging",
        "false",
        "",
        "false",
        "false",
        "Logfile",
        "Max Log File Count",
        "A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.",
        "string",
        "",
        "",
        "Logging",
        "false",
        "",
        "false",
        "false",
        "MaxLogFileCount",
        "Max Log File Size",
        "A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.",
        "string",
        "",
        "100MB",
        "Logging",
        "false",
        "",
        "false",
        "false",
        "MaxLogFileSize",
        "Max Rate Limit Delay",
        "The maximum amount of time to delay (in seconds) before submitting a request if it would be rate limited.",
        "string",
        "",
        "60",
        "",
        "false",
        "",
        "false",
        "false",
        "MaxRateLimitDelay",
        "Max Rows",
        "Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.",
        "string",
        "",
        "-1",
        "",
        "false",
        "",
        "false",
        "false",
        "MaxRows",
        "OAuth Access Token",
        "The access token for connecting using OAuth.",
        "string",
        "",
        "",
        "OAuth",
        "true",
        "",
        "false",
        "false",
        "OAuthAccessToken",
        "OAuth Access Token Secret",
        "The OAuth access token secret for connecting using OAuth.",
        "string",
        "",
        "",
        "OAuth",
        "true",
        "",
        "false",
        "false",
        "OAuthAccessTokenSecret",
        "OAuth Client Id",
        "The client ID assigned when you register your application with an OAuth authorization server.",
        "string",
        "",
        "",
        "OAuth",
        "true",
        "",
        "false",
        "false",
        "OAuthClientId",
        "OAuth Client Secret",
        "The client secret assigned when you register your application with an OAuth authorization server.",
        "string",
        "",
        "",
        "OAuth",
        "true",
        "",
        "false",
        "true",
        "OAuthClientSecret",
        "OAuth Settings Location",
        "The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.",
        "string",
        "",
        "%APPDATA%\\CData\\Twitter Data Provider\\OAuthSettings.txt",
        "OAuth",
        "false",
        "",
        "false",
        "false",
        "OAuthSettingsLocation",
        "Offline",
        "Use offline mode to get the data from the cache instead of the live source.",
        "bool",
        "",
        "false",
        "Caching",
        "false",
        "",
        "false",
        "false",
        "Offline",
        "Other",
        "These hidden properties are used only in specific use cases.",
        "string",
        "",
        "",
        "",
        "false",
        "",
        "false",
        "false",
        "Other",
        "Pool Idle Timeout",
        "The allowed idle time for a connection before it is closed.",
        "string",
        "",
        "",
        "",
        "false",
        "",
        "false",
        "false",
        "PoolIdleTimeout",
        "Pool Max Size",
        "The maximum connections in the pool.",
        "string",
        "",
        "100",
        "",
        "false",
        "",
        "false",
        "false",
        "PoolMaxSize",
        "Pool Min Size",
        "The minimum number of connections in the pool.",
        "string",
        "",
        "1",
        "",
        "false",
        "",
        "false",
        "false",
        "PoolMinSize",
        "Pool Wait Time",
        "The max seconds to wait for an available connection.",
        "string",
        "",
        "",
        "",
        "false",
        "",
        "false",
        "false",
        "PoolWaitTime",
        "Proxy Auth Scheme",
        "The authentication type to use to authenticate to the ProxyServer proxy.",
        "string",
        "BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY",
        "BASIC",
        "Proxy",
        "false",
        "",
        "false",
        "false",
        "ProxyAuthScheme",
        "Proxy Auto Detect",
        "This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.",
        "bool",
        "",
        "True",
        "Proxy",
        "false",
        "",
        "false",
        "false",
        "ProxyAutoDetect",
        "Proxy Exceptions",
        "A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .",
        "string",
        "",
        "",
        "Proxy",
        "false",
        "",
        "false",
        "false",
        "ProxyExceptions",
        "Proxy Password",
        "A password to be used to authenticate to the ProxyServer proxy.",
        "string",
        "",
        "",
        "Proxy",
        "false",
        "",
        "false",
        "true",
        "ProxyPassword",
        "Proxy Port",
        "The TCP port the ProxyServer proxy is running on.",
        "string",
        "",
        "80",
        "Proxy",
        "false",
        "",
        "false",
        "false",
        "ProxyPort",
        "Proxy Server",
        "The hostname or IP address of a proxy to route HTTP traffic through.",
        "string",
        "",
        "",
        "Proxy",
        "false",
        "",
        "false",
        "false",
        "ProxyServer",
        "Proxy SSL Type",
        "The SSL type to use when connecting to the ProxyServer proxy.",
        "string",
        "AUTO,ALWAYS,NEVER,TUNNEL",
        "AUTO",
        "Proxy",
        "false",
        "",
        "false",
        "false",
        "ProxySSLType",
        "Proxy User",
        "A user name to be used to authenticate to the ProxyServer proxy.",
        "string",
        "",
        "",
        "Proxy",
        "false",
        "",
        "false",
        "false",
        "ProxyUser",
        "Pseudo Columns",
        "This property indicates whether or not to include pseudo columns as columns to the table.",
        "string",
        "",
        "",
        "",
        "false",
        "",
        "false",
        "false",
        "PseudoColumns",
        "Readonly",
        "You can use this property to enforce read-only access to Twitter from the provider.",
        "bool",
        "",
        "false",
        "",
        "false",
        "",
        "false",
        "false",
        "Readonly",
        "RTK",
        "The runtime key used for licensing.",
        "string",
        "",
        "",
        "",
        "false",
        "",
        "false",
        "false",
        "RTK",
        "Search Terms",
        "Default SearchTerms if none are specified. Used for some tables such as Tweets where SearchTerms may be specified.",
        "string",
        "",
        "",
        "Misc",
        "false",
        "",
        "false",
        "false",
        "SearchTerms",
        "SSL Server Cert",
        "The certificate to be accepted from the server when connecting using TLS/SSL.",
        "string",
        "",
        "",
        "",
        "false",
        "",
        "false",
        "false",
        "SSLServerCert",
        "Stream Page Size",
        "The number of results to return per page of data retrieved from the Twitter stream.",
        "string",
        "",
        "50",
        "",
        "false",
        "",
        "false",
        "false",
        "StreamPageSize",
        "Stream Timeout",
        "The maximum number of seconds to continue waiting for results while streaming. When this value is reached and no tweets are returned, then the connection will be closed.",
        "string",
        "",
        "0",
        "",
        "false",
        "",
        "false",
        "false",
        "StreamTimeout",
        "Support Enhanced SQL",
        "This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.",
        "bool",
        "",
        "true",
        "",
        "false",
        "",
        "false",
        "false",
        "SupportEnhancedSQL",
        "Tables",
        "This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.",
        "string",
        "",
        "",
        "Schema",
        "false",
        "",
        "false",
        "false",
        "Tables",
        "Timeout",
        "The value in seconds until the timeout error is thrown, canceling the operation.",
        "string",
        "",
        "60",
        "",
        "false",
        "",
        "false",
        "false",
        "Timeout",
        "Use App Only Authentication",
        "A boolean that indicates whether or not you would like to use app-only authentication.",
        "bool",
        "",
        "False",
        "Authentication",
        "false",
        "",
        "false",
        "false",
        "UseAppOnlyAuthentication",
        "Use Connection Pooling",
        "This property enables connection pooling.",
        "bool",
        "",
        "False",
        "",
        "false",
        "",
        "false",
        "false",
        "UseConnectionPooling",
        "Verbosity",
        "The verbosity level that determines the amount of detail included in the log file.",
        "string",
        "",
        "1",
        "Logging",
        "false",
        "",
        "false",
        "false",
        "Verbosity",
        "Views",
        "Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.",
        "string",
        "",
        "",
        "Schema",
        "false",
        "",
        "false",
        "false",
        "Views"
      }.ToArray());
      // In this list the seventh string of a group is "true" only for the four OAuth credentials:
      // access token, access token secret, client id and client secret. The tenth is "true" only
      // for FirewallPassword, OAuthClientSecret and ProxyPassword, a set that differs from the
      // names GetPasswordProperties returns.
      return properties;
    }

    /// <summary>
    /// Returns the default connection options straight from LicenseManager.GetDefaultOptions;
    /// nothing from this class is merged into the result.
    /// </summary>
    public static ConnectionOptions GetDefaults() {
      ConnectionOptions options = LicenseManager.GetDefaultOptions();
      return options;
    }

    /// <summary>
    /// Returns the same path text used as the default for the "Location" setting in
    /// GetConnectionProperties. The "%APPDATA%" token is left unexpanded here, so any expansion has
    /// to happen in the caller.
    /// </summary>
    private static string GetDefaultLocation() {
      return "%APPDATA%\\CData\\Twitter Data Provider\\Schema";
    }

    /// <summary>
    /// Public parameterless constructor. Because every member is static, an instance carries no
    /// data of its own, and creating one has no effect on the values above.
    /// </summary>
    public ProviderInfo() {
    }
  }
}
