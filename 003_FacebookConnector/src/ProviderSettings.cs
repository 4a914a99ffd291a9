/*
 * Holds fixed identity and configuration data for a data provider: product strings, a feature
 * list, the filter operators it accepts, the names of secret properties, per-key default values
 * and the full table of connection properties. Every member is static, so callers read them
 * without creating an instance. GetFeatures and GetOperators build their result once and keep it
 * in static fields, while GetSecretPropertyNames and BuildConnectionProperties build fresh arrays
 * on each call. GetDefaultValue answers a key with a literal, one of the static fields, or a call
 * into LicenseHelper or LicenseKeyStore. GetProviderConfig hands its work entirely to
 * LicenseKeyStore.
 */
using System;
using System.Collections.Generic;

namespace FacebookConnector
{
	/// <summary>
	/// No instance members are declared, and the public fields are writable, so an assignment to
	/// one of them anywhere in the assembly changes what every later caller reads.
	/// </summary>
	internal sealed class ProviderSettings
	{
		/// <summary>
		/// Cache for GetOperators: null until the first call fills it, after which that same array
		/// instance is returned on every call.
		/// </summary>
		private static string[] operators;
		/// <summary>
		/// Used only by GetFeatures; GetOperators does not take this lock.
		/// </summary>
		private static object syncLock = new object();
		/// <summary>
		/// Cache for GetFeatures, assigned on the first call while syncLock is held.
		/// </summary>
		private static string features;
		/// <summary>
		/// Public, writable and initialised to true; nothing in this class reads it.
		/// </summary>
		public static bool IsEnabled = true;

		/// <summary>
		/// Matches the third part of ProductVersion, but the two are separate literals, so changing
		/// one leaves the other as it was.
		/// </summary>
		public static string BuildNumber = "7285";

		/// <summary>
		/// Returned by GetDefaultValue for the key Datasource.
		/// </summary>
		public static string DataSourceName = "Facebook";
		public static string ProductCode = "RBREA";

		public static string ProviderInvariantName = "System.Data.CData.Facebook";

		public static string FrameworkDescription = "ADO.NET Provider .NET 3.5";

		/// <summary>
		/// GetDefaultValue answers the key Version with its own copy of this string rather than
		/// reading this field, so an edit here is not seen through that key.
		/// </summary>
		public static string ProductVersion = "19.0.7285.0";

		/// <summary>
		/// Returned by GetDefaultValue for the key Product; the field is read at call time, so an
		/// assignment to it is seen there.
		/// </summary>
		public static string ProductTitle = "CData ADO.NET Provider for Facebook 2019";

		/// <summary>
		/// Returns a comma-separated feature list. The lock makes the null check and the first
		/// assignment a single step, so concurrent first callers all get the same string; later
		/// calls still take the lock before reading the cached value.
		/// </summary>
		public static string GetFeatures()
		{
			string result;
			lock (syncLock)
			{
				if (features == null)
				{
					// The list ends with a comma, so splitting it on ',' gives ten elements: the
					// nine names plus an empty last one.
					features = "oauth,transactions,assignedid,limit,select,insert,update,delete,replicate,";
				}
				result = features;
			}
			return result;
		}

		/// <summary>
		/// Builds the operator list on the first call and caches it in operators without taking a
		/// lock. Callers receive the shared cached array, not a copy, so writing into the returned
		/// array changes what every later caller sees.
		/// </summary>
		public static string[] GetOperators()
		{
			if (operators == null)
			{
				// Multi-word operators such as NOT LIKE and NOT IN are stored as single entries
				// with one space between the words, and AND is the only logical connective listed.
				List<string> list = new List<string>();
				list.Add("=");
				list.Add("!=");
				list.Add(">");
				list.Add("<");
				list.Add(">=");
				list.Add("<=");
				list.Add("AND");
				list.Add("LIKE");
				list.Add("NOT LIKE");
				list.Add("IN");
				list.Add("NOT IN");
				// Eleven entries, kept in the order they were added.
				operators = list.ToArray();
			}
			return operators;
		}

		/// <summary>
		/// Builds a new five-element array on every call, so a caller may change it without
		/// affecting others. The names use the no-space key form found in the last slot of each
		/// BuildConnectionProperties row, such as FirewallPassword, not display names like Firewall
		/// Password.
		/// </summary>
		public static string[] GetSecretPropertyNames()
		{
			List<string> list = new List<string>();
			list.Add("FirewallPassword");
			list.Add("OAuthEncryptKey");
			list.Add("OdaPassword");
			list.Add("Password");
			list.Add("ProxyPassword");
			return list.ToArray();
		}

		/// <summary>
		/// Maps the key A to a default string by testing it against fifteen known names in turn
		/// with Strings.EqualsIgnoreCase. The first match decides the result, and later branches
		/// are not tested. A key that matches none of them returns null, so callers must read null
		/// as having no default.
		/// </summary>
		public static string GetDefaultValue(string A)
		{
			string result;
			if (Strings.EqualsIgnoreCase("Product", A))
			{
				result = ProductTitle;
			}
			else if (Strings.EqualsIgnoreCase("Version", A))
			{
				// A separate literal, not ProductVersion; keep the two in step when editing either
				// one.
				result = "19.0.7285.0";
			}
			else if (Strings.EqualsIgnoreCase("Datasource", A))
			{
				result = DataSourceName;
			}
			else if (Strings.EqualsIgnoreCase("NodeId", A))
			{
				// Computed by LicenseHelper on each call; nothing is cached here.
				result = LicenseHelper.GetNodeId();
			}
			else if (Strings.EqualsIgnoreCase("HelpURL", A))
			{
				result = "https://docs.example/help/RBE/ado/default.htm";
			}
			else if (Strings.EqualsIgnoreCase("SKU", A))
			{
				result = "RBE";
			}
			else if (Strings.EqualsIgnoreCase("License", A))
			{
				// Fetched from LicenseKeyStore on each call. Unlike the SNO branch, an exception
				// here is not caught and reaches the caller.
				result = LicenseKeyStore.GetLicense();
			}
			else if (Strings.EqualsIgnoreCase("Location", A))
			{
				// Path of the assembly containing this class, read through reflection at call
				// time; the framework gives an empty string when the assembly was loaded from
				// bytes rather than from a file.
				result = System.Reflection.Assembly.GetExecutingAssembly().Location;
			}
			else if (Strings.EqualsIgnoreCase("Environment", A))
			{
				// The runtime's version string from Environment.Version, not the product version
				// held in this class.
				result = Environment.Version.ToString();
			}
			else if (Strings.EqualsIgnoreCase("DataSyncVersion", A))
			{
				result = "Standard";
			}
			else if (Strings.EqualsIgnoreCase("DataSyncCategory", A))
			{
				result = "Source";
			}
			else if (Strings.EqualsIgnoreCase("AppCfg", A))
			{
				result = "OAUTH_WEB";
			}
			else if (Strings.EqualsIgnoreCase("DefaultLocation", A))
			{
				// Gives the same text as the default in the Location row of
				// BuildConnectionProperties, and the %APPDATA% placeholder comes back unexpanded.
				result = GetDefaultLocation();
			}
			else if (Strings.EqualsIgnoreCase("RealDB", A))
			{
				// Returned as the string false, not as a bool.
				result = "false";
			}
			else if (Strings.EqualsIgnoreCase("SNO", A))
			{
				// Any exception from the serial-number lookup is caught and turned into null, so a
				// caller cannot tell a failed lookup from an unknown key.
				try
				{
					// All three arguments are passed as null.
					result = LicenseKeyStore.GetSerialNumber(null, null, null);
				}
				catch (Exception)
				{
					result = null;
				}
			}
			else
			{
				result = null;
			}
			return result;
		}

		/// <summary>
		/// Describes every connection property as a flat string list that becomes one array for
		/// ConnectionPropertyTable. Each property takes eleven consecutive entries in a fixed slot
		/// order: display name, description, type (string or bool), comma-separated allowed values
		/// or empty, default, category or empty, a flag, an empty entry, two more flags, and the
		/// key without spaces. The 54 groups make 594 entries, so adding or dropping one entry
		/// inside a group shifts every later group out of this pattern.
		/// </summary>
		public static ConnectionPropertyTable BuildConnectionProperties()
		{
			List<string> list = new List<string>();
			// Where the allowed-values slot is filled, as with JSON,XML here, the default in the
			// next slot is one of the listed values in every such row of this table.
			list.Add("Aggregate Format");
			list.Add("The format aggregate or collection columns should return in.");
			list.Add("string");
			list.Add("JSON,XML");
			list.Add("JSON");
			list.Add("Misc");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("false");
			list.Add("AggregateFormat");
			list.Add("Authenticate As Page");
			list.Add("The name or Id of a page to authenticate as when making requests to Facebook.");
			list.Add("string");
			list.Add("");
			list.Add("");
			list.Add("Authentication");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("false");
			list.Add("AuthenticateAsPage");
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
			// Defaults containing %APPDATA% are stored as raw text; nothing in this class expands
			// the variable.
			list.Add("%APPDATA%\\CData\\Facebook Data Provider");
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
			list.Add("Callback URL");
			list.Add("The OAuth callback URL to return to when authenticating. This value must match the callback URL you specify in your app settings.");
			list.Add("string");
			list.Add("");
			list.Add("");
			list.Add("OAuth");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("false");
			list.Add("CallbackURL");
			list.Add("Connection Life Time");
			list.Add("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.");
			list.Add("string");
			list.Add("");
			// Numeric settings such as this one are typed string, with the number kept as text in
			// the default slot.
			list.Add("0");
			list.Add("");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("false");
			list.Add("ConnectionLifeTime");
			list.Add("Firewall Password");
			list.Add("A password used to authenticate to a proxy-based firewall.");
			list.Add("string");
			list.Add("");
			list.Add("");
			list.Add("Firewall");
			list.Add("false");
			list.Add("");
			list.Add("false");
			// The tenth slot is true only in the FirewallPassword, OAuthClientSecret and
			// ProxyPassword rows of this table.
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
			list.Add("%APPDATA%\\CData\\Facebook Data Provider\\Schema");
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
			// The seventh slot is true only in this OAuthAccessToken row; every other row has
			// false there.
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
			list.Add("true");
			list.Add("OAuthClientSecret");
			list.Add("OAuth Settings Location");
			// The description names InitiateOAuth values GETANDREFRESH and REFRESH, which match
			// the allowed values given in the InitiateOAuth row.
			list.Add("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.");
			list.Add("string");
			list.Add("");
			list.Add("%APPDATA%\\CData\\Facebook Data Provider\\OAuthSettings.txt");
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
			list.Add("Pagesize");
			list.Add("The maximum number of results to return per page from Facebook.");
			list.Add("string");
			list.Add("");
			list.Add("");
			list.Add("");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("false");
			list.Add("Pagesize");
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
			// Boolean defaults are written in mixed case across rows, True here and false or False
			// elsewhere, so a case-sensitive comparison with true would treat this row differently
			// from the others.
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
			list.Add("You can use this property to enforce read-only access to Facebook from the provider.");
			list.Add("bool");
			list.Add("");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("false");
			list.Add("Readonly");
			// Rows follow case-insensitive alphabetical order of display name, which puts Readonly
			// before RTK; a new row keeps that order only if it is placed by the same rule.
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
			list.Add("Target");
			list.Add("A default target if none is specified. Used for some tables, such as Comments, where a target may be specified.");
			list.Add("string");
			list.Add("");
			list.Add("");
			list.Add("Misc");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("false");
			list.Add("Target");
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
			list.Add("Upload Linked Media");
			list.Add("Upload linked photos or videos before inserting a new Post.");
			list.Add("bool");
			list.Add("");
			list.Add("False");
			list.Add("Other");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("false");
			list.Add("UploadLinkedMedia");
			list.Add("Use Connection Pooling");
			list.Add("This property enables connection pooling.");
			list.Add("bool");
			list.Add("");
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
			list.Add("Version");
			list.Add("The Facebook Graph API version to use.");
			list.Add("string");
			list.Add("");
			// This Version row is a connection property for the Graph API version. It is separate
			// from the Version key answered by GetDefaultValue.
			list.Add("5.0");
			list.Add("Authentication");
			list.Add("false");
			list.Add("");
			list.Add("false");
			list.Add("false");
			list.Add("Version");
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
			// A new list and array are built on every call, and ConnectionPropertyTable receives
			// only the finished array.
			return new ConnectionPropertyTable(list.ToArray());
		}

		/// <summary>
		/// Returns the same text as the Location row's default. It is called only from the
		/// DefaultLocation branch of GetDefaultValue.
		/// </summary>
		private static string GetDefaultLocation()
		{
			return "%APPDATA%\\CData\\Facebook Data Provider\\Schema";
		}

		/// <summary>
		/// Does no caching or checking of its own; each call goes to
		/// LicenseKeyStore.LoadProviderConfig and returns whatever that yields.
		/// </summary>
		public static ProviderConfig GetProviderConfig()
		{
			return LicenseKeyStore.LoadProviderConfig();
		}
	}
}
