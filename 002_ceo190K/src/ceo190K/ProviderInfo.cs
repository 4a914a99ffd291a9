using System;
using System.Collections.Generic;
using System.Linq;

namespace ceo190K {
  /// <summary>
  /// Has only static members, so every caller in the assembly shares the same field values and
  /// cached arrays. Being internal, it cannot be reached directly from outside the assembly.
  /// </summary>
  internal sealed class ProviderInfo {
    /// <summary>
    /// Holds the same digits as the third part of eww, but the two are separate literals, so
    /// changing one leaves the other as it was.
    /// </summary>
    static public string O = "7285";
    /// <summary>
    /// Returned by T for the key Datasource. As a writable public static field, an assignment
    /// anywhere in the assembly changes what T reports from then on.
    /// </summary>
    static public string j = "Exchange";
    static public string K = "CEREA";
    static public string a = "System.Data.CData.Exchange";
    static public string s = "ADO.NET Provider .NET 3.5";
    /// <summary>
    /// Returned by T for the key Version. It is a separate literal from O, so the two must be
    /// edited together to keep them equal.
    /// </summary>
    static public string eww = "19.0.7285.0";
    /// <summary>
    /// Returned by T for the key Product. Like the other public fields it is not readonly, so T
    /// reports whatever value it holds at call time.
    /// </summary>
    static public string d = "CData ADO.NET Provider for Exchange 2019";
    /// <summary>
    /// Cache filled by C. It stays null until C first runs, and after that the same array instance
    /// goes to every caller, so writing into it changes what later callers see.
    /// </summary>
    private static string[] operators;
    /// <summary>
    /// Cache for I. It is read and assigned only inside the lock on syncRoot.
    /// </summary>
    private static string capabilities;
    /// <summary>
    /// Lock object taken only by I. Because it is private, no code outside this class can take the
    /// same lock.
    /// </summary>
    static private object syncRoot = new object();

    static public bool ewx = true;


    /// <summary>
    /// Returns the capability names as one comma-separated string that ends with a trailing comma.
    /// Splitting on ',' therefore gives seven names plus one empty last element, unless empty
    /// entries are removed.
    /// </summary>
    public static string I() {

      // Holding the lock across the null check and the assignment keeps the check-then-assign step
      // from interleaving between threads.
      lock (syncRoot) {
        if (capabilities == null) {
          capabilities = "oauth,limit,like,select,insert,update,delete,";
        }
        return capabilities;
      }
    }

    /// <summary>
    /// Returns twelve comparison and logical operators in the order they are added. Both &lt;&gt;
    /// and != are listed as separate entries, and IN, LIKE, AND, OR and NOT are uppercase words.
    /// </summary>
    public static string[] C() {
      if (operators == null) {
        List<string> L=new List<string>();
        L.Add("=");
        L.Add("<>");
        L.Add("!=");
        L.Add("<");
        L.Add("<=");
        L.Add(">");
        L.Add(">=");
        L.Add("IN");
        L.Add("LIKE");
        L.Add("AND");
        L.Add("OR");
        L.Add("NOT");
        // operators is assigned only after the list is complete, so it is either null or a full
        // twelve-element array, never partly filled.
        operators=L.ToArray();
      }
      return operators;
    }
  /// <summary>
  /// Returns five setting key names, allocating a new array on each call, so a caller may change
  /// its copy without affecting anyone else. These names are written out here, apart from the
  /// tenth-field flag in f's records, and neither list is derived from the other.
  /// </summary>
  public static string[] V(){
    List<string> L=new List<string>();
    L.Add("FirewallPassword");
    L.Add("OAuthEncryptKey");
    L.Add("OdaPassword");
    L.Add("Password");
    L.Add("ProxyPassword");
    return L.ToArray();
  }
/// <summary>
/// Maps a key name to a string through a chain of AL.EqualsIgnoreCase tests against fixed keys. The
/// first match returns at once, and a name that matches no key falls through to the final return
/// null. Every branch returns text, even for values that read as booleans or paths.
/// </summary>
public static string T(string name){
    if( AL.EqualsIgnoreCase("Product",name)){
      return d;
    }
    else if(AL.EqualsIgnoreCase("Version",name)){
      return eww;
    }
    else if(AL.EqualsIgnoreCase("Datasource",name)){
      return j;
  }
    else if(AL.EqualsIgnoreCase("NodeId",name)){
      // Comes from VtW.L() on each request, because this method caches nothing.
      return VtW.L();
 }else if(AL.EqualsIgnoreCase("HelpURL",name)){
      return "https://docs.vendor.example/help/CEE/ado/default.htm";
 }
    else if(AL.EqualsIgnoreCase("SKU",name)){
      return "CEE";
    }
    else if(AL.EqualsIgnoreCase("License",name)){
      // Delegates to bEm.Y() on each request and does not catch exceptions, unlike the SNO branch
      // below.
      return bEm.Y();
    }
    else if( AL.EqualsIgnoreCase("Location",name)){
      // The file path of the assembly that holds this class, read by reflection on every call.
      return   System.Reflection.Assembly.GetExecutingAssembly().Location;
    }
    else if( AL.EqualsIgnoreCase("Environment",name)){
      // The common language runtime version, converted with Version.ToString, so it comes back as
      // dot-separated numbers.
      return   Environment.Version.ToString();
    }
    else if( AL.EqualsIgnoreCase("DataSyncVersion",name)){
      return   "Standard";
    }
    else if( AL.EqualsIgnoreCase("DataSyncCategory",name)){
      return   "Source";
    }
    else if( AL.EqualsIgnoreCase("AppCfg",name)){
      return   "OAUTH_WEB";
    }
    else if( AL.EqualsIgnoreCase("DefaultLocation",name)){
      // Delegates to DefaultLocation, whose path equals the default of the Location record built
      // in f. Editing one without the other would make T and the settings table disagree.
      return DefaultLocation();
    }
    else if( AL.EqualsIgnoreCase("RealDB",name)){
      // Returned as the text false rather than a bool, because T's return type is string.
      return "false";
  }
else
  if(AL.EqualsIgnoreCase("SNO",name)){
  try{
    // Any exception thrown by bEm.D is caught and discarded. Control then leaves the if chain and
    // reaches return null, so callers get the same result as for an unknown key and cannot tell
    // the two cases apart.
    return bEm.D(null,null,null);
  }catch(Exception){}
}
    // Reached for any name that matches none of the keys, and for SNO when bEm.D throws.
    return null;
  }
    /// <summary>
    /// Builds one flat list of strings in which every setting takes exactly 11 consecutive entries.
    /// In order these are: display name, description, type ("bool" or "string"), comma-separated
    /// allowed values (empty when any value is accepted), default, category (empty for none), a
    /// "true"/"false" flag, an always-empty field, an always-"false" flag, a "true"/"false" flag
    /// set only on secret-bearing settings, and the key name. ConnectionPropertyRows receives the array without the
    /// count, so adding or removing a single line shifts every later record. Example: 64 settings ×
    /// 11 = 704 strings.
    /// </summary>
    static public ConnectionPropertyRows f(){
      // The list is built fresh on every call and nothing caches it, so each call allocates all
      // 704 strings and a new ConnectionPropertyRows again.
      List<string> L=new List<string>();
      // Each record starts with its display name and ends with its key name ten entries later.
      // Here the key is AlwaysRequestTableDependencies, the display name with the spaces removed.
      L.Add("Always Request Table Dependencies");
      L.Add("Control whether you want to always retrieve Table Dependencies (Foreign Keys). Setting this to TRUE might slow down queries and increase amount of calls made.");
      L.Add("bool");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("AlwaysRequestTableDependencies");
      // The allowed values are one comma-joined string, and the default BASIC is one of them.
      // Records whose allowed-values field is empty accept any value.
      L.Add("Auth Scheme");
      L.Add("The scheme used for authentication. Accepted entries are NTLM, BASIC, DIGEST, NONE, NEGOTIATE, KERBEROSDELEGATION and OAUTH.");
      L.Add("string");
      L.Add("NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH");
      L.Add("BASIC");
      L.Add("Authentication");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("AuthScheme");
      L.Add("Auto Cache");
      L.Add("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .");
      L.Add("bool");
      L.Add("");
      L.Add("false");
      // Category Caching is shared by AutoCache, CacheConnection, CacheLocation, CacheMetadata,
      // CacheProvider, CacheTolerance and Offline. Records with an empty category field, such as
      // BodyType, have none.
      L.Add("Caching");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("AutoCache");
      L.Add("Body Type");
      L.Add("The BodyType element identifies how the body text is formatted in the response. The possible options are: Best - The response will return the richest available content of body text, HTML - The response will return an item body as HTML, Text - The response will return an item body as plain text. The default is set to Best.");
      L.Add("string");
      L.Add("Best,HTML,Text");
      L.Add("Best");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("BodyType");
      L.Add("Cache Connection");
      L.Add("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Caching");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("CacheConnection");
      L.Add("Cache Location");
      L.Add("Specifies the path to the cache when caching to a file.");
      L.Add("string");
      L.Add("");
      // The default keeps the %APPDATA% token as literal text, and nothing in this method expands
      // it to a real folder.
      L.Add("%APPDATA%\\CData\\Exchange Data Provider");
      L.Add("Caching");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("CacheLocation");
      L.Add("Cache Metadata");
      L.Add("This property determines whether or not to cache the table metadata to a file store.");
      L.Add("bool");
      L.Add("");
      L.Add("false");
      L.Add("Caching");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("CacheMetadata");
      L.Add("Cache Provider");
      L.Add("The name of the provider to be used to cache data.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Caching");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("CacheProvider");
      L.Add("Cache Tolerance");
      L.Add("The tolerance for stale data in the cache specified in seconds when using AutoCache .");
      L.Add("string");
      L.Add("");
      L.Add("600");
      L.Add("Caching");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("CacheTolerance");
      L.Add("Connection Life Time");
      L.Add("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.");
      L.Add("string");
      L.Add("");
      L.Add("0");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ConnectionLifeTime");
      L.Add("Disable Server Side Filtering");
      L.Add("Control whether you want to disable server-side filtering. By default this property is set to False, and server-side filtering is attempted for all columns/tables.");
      L.Add("bool");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("DisableServerSideFiltering");
      L.Add("Firewall Password");
      L.Add("A password used to authenticate to a proxy-based firewall.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Firewall");
      L.Add("false");
      L.Add("");
      L.Add("false");
      // A true tenth field marks this as a secret-bearing setting. The same flag is true on
      // OAuthClientSecret, Password and ProxyPassword, four records in all.
      L.Add("true");
      L.Add("FirewallPassword");
      L.Add("Firewall Port");
      L.Add("The TCP port for a proxy-based firewall.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Firewall");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("FirewallPort");
      L.Add("Firewall Server");
      L.Add("The name or IP address of a proxy-based firewall.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Firewall");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("FirewallServer");
      L.Add("Firewall Type");
      L.Add("The protocol used by a proxy-based firewall.");
      L.Add("string");
      L.Add("NONE,TUNNEL,SOCKS4,SOCKS5");
      L.Add("NONE");
      L.Add("Firewall");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("FirewallType");
      L.Add("Firewall User");
      L.Add("The user name to use to authenticate with a proxy-based firewall.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Firewall");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("FirewallUser");
      L.Add("Group Id");
      L.Add("Specify this GroupId in order to access the OneNote documents for this group.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("GroupId");
      L.Add("Impersonation Type");
      L.Add("The type of identifier to use with impersonation while sending requests to the Exchange site.");
      L.Add("string");
      L.Add("PrincipalName,SID,PrimarySmtpAddress,SmtpAddress");
      L.Add("PrincipalName");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ImpersonationType");
      L.Add("Impersonation User");
      L.Add("The user to impersonate while sending requests to the Exchange site.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ImpersonationUser");
      L.Add("Include Content");
      L.Add("A boolean indicating if additional content should be retrieved.");
      L.Add("bool");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("IncludeContent");
      L.Add("Initiate OAuth");
      L.Add("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.");
      L.Add("string");
      L.Add("OFF,GETANDREFRESH,REFRESH");
      L.Add("OFF");
      L.Add("OAuth");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("InitiateOAuth");
      L.Add("Location");
      L.Add("A path to the directory that contains the schema files defining tables, views, and stored procedures.");
      L.Add("string");
      L.Add("");
      // Same path that DefaultLocation returns, so T's DefaultLocation answer matches this
      // record's default.
      L.Add("%APPDATA%\\CData\\Exchange Data Provider\\Schema");
      L.Add("Schema");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Location");
      L.Add("Logfile");
      L.Add("A path to the log file.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Logging");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Logfile");
      L.Add("Max Log File Count");
      L.Add("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Logging");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("MaxLogFileCount");
      L.Add("Max Log File Size");
      L.Add("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.");
      L.Add("string");
      L.Add("");
      L.Add("100MB");
      L.Add("Logging");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("MaxLogFileSize");
      L.Add("Max Rows");
      L.Add("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.");
      L.Add("string");
      L.Add("");
      L.Add("-1");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("MaxRows");
      L.Add("OAuth Access Token");
      L.Add("The access token for connecting using OAuth.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("OAuth");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("OAuthAccessToken");
      L.Add("OAuth Client Id");
      L.Add("The client ID assigned when you register your application with an OAuth authorization server.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("OAuth");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("OAuthClientId");
      L.Add("OAuth Client Secret");
      L.Add("The client secret assigned when you register your application with an OAuth authorization server.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("OAuth");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("true");
      L.Add("OAuthClientSecret");
      L.Add("OAuth Grant Type");
      L.Add("The grant type for the OAuth flow.");
      L.Add("string");
      L.Add("CODE,CLIENT,PASSWORD");
      L.Add("CODE");
      L.Add("OAuth");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("OAuthGrantType");
      L.Add("OAuth Settings Location");
      L.Add("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.");
      L.Add("string");
      L.Add("");
      L.Add("%APPDATA%\\CData\\Exchange Data Provider\\OAuthSettings.txt");
      L.Add("OAuth");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("OAuthSettingsLocation");
      L.Add("OAuth Verifier");
      L.Add("The verifier code returned from the OAuth authorization URL.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("OAuth");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("OAuthVerifier");
      L.Add("Offline");
      L.Add("Use offline mode to get the data from the cache instead of the live source.");
      L.Add("bool");
      L.Add("");
      L.Add("false");
      L.Add("Caching");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Offline");
      L.Add("Other");
      L.Add("These hidden properties are used only in specific use cases.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Other");
      L.Add("Page Size");
      L.Add("The number of results to return per page of data retrieved from the Exchange server.");
      L.Add("string");
      L.Add("");
      L.Add("1000");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("PageSize");
      L.Add("Password");
      L.Add("The password used to authenticate to the Exchange site.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Authentication");
      // A true seventh field appears on five records only: Password, Schema, Server, Tenant and
      // User. Every other record has false here.
      L.Add("true");
      L.Add("");
      L.Add("false");
      // Both the seventh and tenth fields are true here, which makes Password the only record with
      // both flags set.
      L.Add("true");
      L.Add("Password");
      L.Add("Platform");
      L.Add("The Platform associated with the Exchange server.");
      L.Add("string");
      L.Add("Exchange2007,Exchange2007_SP1,Exchange2010,Exchange2010_SP1,Exchange2010_SP2,Exchange2013,Exchange2013_SP1,Exchange_Online");
      L.Add("Exchange_Online");
      L.Add("Authentication");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Platform");
      L.Add("Pool Idle Timeout");
      L.Add("The allowed idle time for a connection before it is closed.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("PoolIdleTimeout");
      L.Add("Pool Max Size");
      L.Add("The maximum connections in the pool.");
      L.Add("string");
      L.Add("");
      L.Add("100");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("PoolMaxSize");
      L.Add("Pool Min Size");
      L.Add("The minimum number of connections in the pool.");
      L.Add("string");
      L.Add("");
      L.Add("1");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("PoolMinSize");
      L.Add("Pool Wait Time");
      L.Add("The max seconds to wait for an available connection.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("PoolWaitTime");
      L.Add("Proxy Auth Scheme");
      L.Add("The authentication type to use to authenticate to the ProxyServer proxy.");
      L.Add("string");
      L.Add("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY");
      L.Add("BASIC");
      L.Add("Proxy");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ProxyAuthScheme");
      L.Add("Proxy Auto Detect");
      L.Add("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.");
      L.Add("bool");
      L.Add("");
      // This bool default is written True with a capital letter, as is False for
      // UseConnectionPooling. The other bool records use lowercase, so a case-sensitive comparison
      // would treat these two differently from the rest.
      L.Add("True");
      L.Add("Proxy");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ProxyAutoDetect");
      L.Add("Proxy Exceptions");
      L.Add("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Proxy");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ProxyExceptions");
      L.Add("Proxy Password");
      L.Add("A password to be used to authenticate to the ProxyServer proxy.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Proxy");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("true");
      L.Add("ProxyPassword");
      L.Add("Proxy Port");
      L.Add("The TCP port the ProxyServer proxy is running on.");
      L.Add("string");
      L.Add("");
      L.Add("80");
      L.Add("Proxy");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ProxyPort");
      L.Add("Proxy Server");
      L.Add("The hostname or IP address of a proxy to route HTTP traffic through.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Proxy");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ProxyServer");
      L.Add("Proxy SSL Type");
      L.Add("The SSL type to use when connecting to the ProxyServer proxy.");
      L.Add("string");
      L.Add("AUTO,ALWAYS,NEVER,TUNNEL");
      L.Add("AUTO");
      L.Add("Proxy");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ProxySSLType");
      L.Add("Proxy User");
      L.Add("A user name to be used to authenticate to the ProxyServer proxy.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Proxy");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("ProxyUser");
      L.Add("Pseudo Columns");
      L.Add("This property indicates whether or not to include pseudo columns as columns to the table.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("PseudoColumns");
      L.Add("Readonly");
      L.Add("You can use this property to enforce read-only access to Exchange from the provider.");
      L.Add("bool");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Readonly");
      L.Add("RTK");
      L.Add("The runtime key used for licensing.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("RTK");
      L.Add("Schema");
      L.Add("Specify the Exchange schema.");
      L.Add("string");
      L.Add("EWS,MSGraph");
      L.Add("EWS");
      L.Add("Schema");
      // Schema is one of the five records with a true seventh field. Its category is also Schema,
      // the same text as its key name.
      L.Add("true");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Schema");
      L.Add("Server");
      L.Add("The address of the Exchange server to which you are connecting.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Authentication");
      L.Add("true");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Server");
      L.Add("SSL Server Cert");
      L.Add("The certificate to be accepted from the server when connecting using TLS/SSL.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("SSLServerCert");
      L.Add("Support Enhanced SQL");
      L.Add("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.");
      L.Add("bool");
      L.Add("");
      L.Add("true");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("SupportEnhancedSQL");
      L.Add("Tables");
      L.Add("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Schema");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Tables");
      L.Add("Tenant");
      L.Add("The Microsoft Online tenant being used to access data. If not specified, your default tentant will be used.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Authentication");
      L.Add("true");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Tenant");
      L.Add("Timeout");
      L.Add("The value in seconds until the timeout error is thrown, canceling the operation.");
      L.Add("string");
      L.Add("");
      L.Add("60");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Timeout");
      L.Add("Use Connection Pooling");
      L.Add("This property enables connection pooling.");
      L.Add("bool");
      L.Add("");
      // The second bool default written with a capital letter. It differs only in case from the
      // lowercase false used by the other bool records.
      L.Add("False");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("UseConnectionPooling");
      L.Add("User");
      L.Add("The user who is authenticating to the Exchange site.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Authentication");
      L.Add("true");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("User");
      L.Add("User Id");
      L.Add("Specify this UserId in order to access Outlook resources for a pecific user. Required when OAuthGrantType is set to 'CLIENT'.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("UserId");
      L.Add("Verbosity");
      L.Add("The verbosity level that determines the amount of detail included in the log file.");
      L.Add("string");
      L.Add("");
      L.Add("1");
      L.Add("Logging");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Verbosity");
      L.Add("Views");
      L.Add("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.");
      L.Add("string");
      L.Add("");
      L.Add("");
      L.Add("Schema");
      L.Add("false");
      L.Add("");
      L.Add("false");
      L.Add("false");
      L.Add("Views");
      // ConnectionPropertyRows receives the whole flat array; the 11-field layout has to match however ConnectionPropertyRows splits it.
      ConnectionPropertyRows ccf=new ConnectionPropertyRows(L.ToArray());
      // The caller gets a new object each time. Changes made to one returned instance do not reach
      // the next call.
      return ccf;
    }

    /// <summary>
    /// Returns bEm.Q() unchanged. The local variable only holds the value before it is returned and
    /// adds no processing.
    /// </summary>
    static public tg Q() {
      tg result = bEm.Q();

      return result;
    }

    /// <summary>
    /// Returns a fixed path that still holds the unexpanded %APPDATA% token, and nothing here
    /// resolves it. T returns this string for DefaultLocation, and it matches the default of the
    /// Location record in f.
    /// </summary>
    static private string DefaultLocation() {
      string result = "%APPDATA%\\CData\\Exchange Data Provider\\Schema";

      return result;
    }
  }
}
