/*
 * Holds the fixed identity strings, the keyword and operator lists, and the connection-property
 * metadata of a MySQL data provider, all as static members of one class. Callers read the public
 * fields directly or call the getters. GetKeywords and GetComparisonOperators build their result
 * once and cache it in a private static field, while GetPasswordProperties and
 * BuildPropertyMetadata build a fresh array or list on every call. GetDefaultValue turns a name
 * into a value by mixing these fields, hard-coded strings and calls into LicenseKeyValidator and
 * NodeIdProvider. No member here depends on another having been called first, because each cache
 * fills itself on first use.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace SshTransport {
  /// <summary>
  /// Every member is static, so an instance created through the implicit constructor carries no
  /// state of its own; all callers share the same fields and caches.
  /// </summary>
  internal sealed class ProviderConfig {
    /// <summary>
    /// This field and the identity fields below are public, static and not readonly, so any code
    /// that can see this internal class can reassign them, and later readers see the new value.
    /// </summary>
    public static string BuildNumber = "7285";

    /// <summary>
    /// GetDefaultValue reads this field at call time for the "Datasource" branch, so a reassignment
    /// here changes that result.
    /// </summary>
    public static string DefaultDataSource = "MySQL";

    /// <summary>
    /// Read by no member shown in this class; its value is only stored here.
    /// </summary>
    public static string ProductCode = "DMREA";

    /// <summary>
    /// Stored here and read by no member in this class.
    /// </summary>
    public static string ProviderInvariantName = "System.Data.CData.MySQL";

    public static string ProviderDescription = "ADO.NET Provider .NET 3.5";

    /// <summary>
    /// The third part of this version string equals BuildNumber, 7285. GetDefaultValue returns its
    /// own literal "19.0.7285.0" for "Version" rather than this field, so reassigning
    /// ProductVersion does not change that result.
    /// </summary>
    public static string ProductVersion = "19.0.7285.0";

    /// <summary>
    /// GetDefaultValue returns this field for the "Product" branch and reads it at call time.
    /// </summary>
    public static string ProductDisplayName = "CData ADO.NET Provider for MySQL 2019";

    /// <summary>
    /// Serialises the first-call initialisation in GetKeywords; no other member in this class takes
    /// this lock.
    /// </summary>
    private static object syncLock = new object();

    /// <summary>
    /// Null until the first call to GetComparisonOperators, then holds the single array that the
    /// call and every later call return.
    /// </summary>
    private static string[] comparisonOperators = null;

    /// <summary>
    /// Null until GetKeywords first runs, then holds the one keyword string that all later calls
    /// return.
    /// </summary>
    private static string keywords=null;

    /// <summary>
    /// Starts true; being public and static, it can be flipped by any code that can see the class.
    /// </summary>
    public static bool IsEnabled = true;

    /// <summary>
    /// Returns a comma-separated list of capability keywords, building it once under syncLock so
    /// that concurrent first callers all get the same string.
    /// </summary>
    public static string GetKeywords() {
      lock (syncLock) {
        // The stored string ends with a comma, so splitting it on ',' gives one empty element
        // after "drop". For example, "a,b,".Split(',') yields "a", "b" and "". Callers that split
        // must skip or tolerate that empty entry.
        if(keywords == null)
          keywords = "transactions,assignedid,joins,aggs,count,distinct,countdistinct,orderby,offset,limit,like,groupby,having,groupbycollate,groupbynorelation,subqueries,union,unionall,select,insert,update,delete,merge,bulkinsert,bulkupdate,bulkdelete,create,alter,drop,";
        return keywords;
      }
    }

    /// <summary>
    /// Returns the SQL comparison operators as a cached array. Multi-word operators such as "NOT
    /// LIKE" and "IS NOT NULL" are single entries, so callers must match them as whole phrases
    /// rather than token by token.
    /// </summary>
    public static string[] GetComparisonOperators() {
      // The array is built only while the cache is null. Once assigned, later calls skip the build
      // and return the cached reference.
      if(comparisonOperators == null) {
          // The order of the Add calls below fixes the element order: 17 operators, starting with
          // "=" and ending with "NOT EXISTS".
          List<string> operators = new List<string>();
          operators.Add("=");
          operators.Add(">");
          operators.Add("<");
          operators.Add(">=");
          operators.Add("<=");
          operators.Add("<>");
          operators.Add("!=");
          operators.Add("LIKE");
          operators.Add("NOT LIKE");
          operators.Add("IN");
          operators.Add("NOT IN");
          operators.Add("IS NULL");
          operators.Add("IS NOT NULL");
          operators.Add("ANY");
          operators.Add("ALL");
          operators.Add("EXISTS");
          operators.Add("NOT EXISTS");
          // Every caller receives this same array instance rather than a copy, so writing into an
          // element changes what all later callers see.
          comparisonOperators = operators.ToArray();
      }
      return comparisonOperators;
    }


    /// <summary>
    /// Returns the connection-property names that hold passwords, six in all. A new list and array
    /// are built on each call, so a caller may change its copy without affecting other callers.
    /// </summary>
    public static string[] GetPasswordProperties() {
      List<string> names = new List<string>();
      names.Add("FirewallPassword");
      names.Add("OdaPassword");
      names.Add("Password");
      names.Add("SSHClientCertPassword");
      names.Add("SSHPassword");
      names.Add("SSLClientCertPassword");

      // ToArray copies the list into a new array, and that array is the only reference the caller
      // gets.
      string[] result = names.ToArray();
      return result;
    }

    /// <summary>
    /// Maps a lookup key to a default value. Each branch tests the key with SecurityHelpers.MatchesWildcard, and
    /// the first match wins, so keys earlier in the chain take priority. Unknown keys return null.
    /// </summary>
    public static string GetDefaultValue(string name) {
      // Branch order matters if MatchesWildcard can match more than one key for a given name, because only the
      // first matching branch is used.
      if(SecurityHelpers.MatchesWildcard("Product", name))
        return ProviderConfig.ProductDisplayName;
      else if(SecurityHelpers.MatchesWildcard("Version", name))
        return "19.0.7285.0";
      else if(SecurityHelpers.MatchesWildcard("Datasource", name))
        return ProviderConfig.DefaultDataSource;
      else if(SecurityHelpers.MatchesWildcard("NodeId", name))
        return NodeIdProvider.b();
      else if(SecurityHelpers.MatchesWildcard("HelpURL", name))
        return "https://docs.example/help/DME/ado/default.htm";
      else if(SecurityHelpers.MatchesWildcard("SKU", name))
        return "DME";
      else if(SecurityHelpers.MatchesWildcard("License", name))
        return LicenseKeyValidator.D();
      else if(SecurityHelpers.MatchesWildcard("Location", name))
        return Assembly.GetExecutingAssembly().Location;
      else if(SecurityHelpers.MatchesWildcard("Environment", name))
        return Environment.Version.ToString();
      else if(SecurityHelpers.MatchesWildcard("DataSyncVersion", name))
        return "Starter";
      else if(SecurityHelpers.MatchesWildcard("DataSyncCategory", name))
        return "Source,Destination";
      else if(SecurityHelpers.MatchesWildcard("AppCfg", name))
        return "";
      else if(SecurityHelpers.MatchesWildcard("DefaultLocation", name))
        return GetDefaultLocation();
      else if(SecurityHelpers.MatchesWildcard("RealDB", name))
        return "true";
      else if(SecurityHelpers.MatchesWildcard("SNO", name)) {
        // Only this branch wraps its call in a try block. Any exception from LicenseKeyValidator.G
        // becomes a null result, the same value an unknown key returns, so a caller cannot tell a
        // failure apart from a missing key.
        try {
          // All three arguments are passed as null.
          return LicenseKeyValidator.G(null, null, null);
        } catch(Exception) {
          // The caught exception is dropped without being logged or rethrown.
          return null;
        }
      } else
        return null;
    }

    /// <summary>
    /// Describes every connection property as a flat run of strings, eleven per property, and wraps
    /// the whole run in a ConnectionPropertyList. A new list is built on each call. Entries appear
    /// in case-insensitive alphabetical order of their key, for example UseConnectionPooling, then
    /// User, then UseSSH.
    /// </summary>
    public static ConnectionPropertyList BuildPropertyMetadata() {
      List<string> properties = new List<string>();
      // The first eleven Add calls make up one record, and every record follows the same slot
      // order. Slot 1 is the display name, slot 2 the description, slot 3 the value type, slot 4 a
      // comma-separated list of allowed values or "", slot 5 the default value, slot 6 the
      // category, then four flag slots, and slot 11 the key. The key is the display name without
      // spaces, so "SSH Server Finger Print" becomes "SSHServerFingerPrint".
      properties.Add("Characterset");
      properties.Add("The default client character set used by the provider. For example, 'utf8'.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Characterset");
      // Each new record starts right after the previous record's key. Adding or removing a single
      // slot shifts every later record out of step, so a record must always be added or removed as
      // a whole group of eleven strings.
      properties.Add("Connection Life Time");
      properties.Add("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.");
      properties.Add("string");
      properties.Add("");
      properties.Add("0");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("ConnectionLifeTime");
      properties.Add("Database");
      properties.Add("The name of the MySQL database.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      // Slot 7 is "true" only for Database, Password, Port, Server and User, all of which have the
      // Authentication category. It is "false" in every other record, including UseSSL, which also
      // has the Authentication category.
      properties.Add("Authentication");
      properties.Add("true");
      properties.Add("");
      // Across all records, slot 8 is always "" and slot 9 is always "false"; only slots 7 and 10
      // vary among the four flag slots.
      properties.Add("false");
      properties.Add("false");
      properties.Add("Database");
      properties.Add("Firewall Password");
      properties.Add("A password used to authenticate to a proxy-based firewall.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Firewall");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      // Slot 10 is "true" for FirewallPassword, Password and SSLClientCertPassword only.
      // SSHPassword and SSHClientCertPassword both have "false" here.
      properties.Add("true");
      properties.Add("FirewallPassword");
      properties.Add("Firewall Port");
      properties.Add("The TCP port for a proxy-based firewall.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Firewall");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("FirewallPort");
      properties.Add("Firewall Server");
      properties.Add("The name or IP address of a proxy-based firewall.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Firewall");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("FirewallServer");
      properties.Add("Firewall Type");
      properties.Add("The protocol used by a proxy-based firewall.");
      properties.Add("string");
      // This is one of the few records with a non-empty allowed-values slot. Its default, "NONE",
      // which comes next, is the first of the four allowed values.
      properties.Add("NONE,TUNNEL,SOCKS4,SOCKS5");
      properties.Add("NONE");
      properties.Add("Firewall");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("FirewallType");
      properties.Add("Firewall User");
      properties.Add("The user name to use to authenticate with a proxy-based firewall.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Firewall");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("FirewallUser");
      properties.Add("Integrated Security");
      properties.Add("Whether or not to authenticate with Windows authentication.");
      // For "bool" records, the defaults are written with mixed casing across entries ("False",
      // "false", "True", "true"), so a consumer that compares them as text sees a difference in
      // case only.
      properties.Add("bool");
      properties.Add("");
      properties.Add("False");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("IntegratedSecurity");
      properties.Add("Location");
      properties.Add("A path to the directory that contains the schema files defining tables, views, and stored procedures.");
      properties.Add("string");
      properties.Add("");
      // This default is the same literal that GetDefaultLocation returns. The two are separate
      // strings, so changing one leaves the other unchanged.
      properties.Add("%APPDATA%\\CData\\MySQL Data Provider\\Schema");
      properties.Add("Schema");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Location");
      properties.Add("Logfile");
      properties.Add("A path to the log file.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Logging");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Logfile");
      properties.Add("Max Log File Count");
      // Descriptions are free text in slot 2 and may contain commas, so a consumer must read them
      // by slot position rather than by splitting on commas.
      properties.Add("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Logging");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("MaxLogFileCount");
      properties.Add("Max Log File Size");
      properties.Add("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.");
      properties.Add("string");
      properties.Add("");
      properties.Add("100MB");
      properties.Add("Logging");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("MaxLogFileSize");
      properties.Add("Max Rows");
      properties.Add("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.");
      properties.Add("string");
      properties.Add("");
      // MaxRows has the default "-1", stored as a string like every other default in this list.
      properties.Add("-1");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("MaxRows");
      properties.Add("Other");
      // The "Other" record has an empty default and an empty category, like several other
      // uncategorised entries.
      properties.Add("These hidden properties are used only in specific use cases.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Other");
      properties.Add("Password");
      properties.Add("The password required for authentication with the MySQL server.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Authentication");
      properties.Add("true");
      properties.Add("");
      properties.Add("false");
      properties.Add("true");
      properties.Add("Password");
      properties.Add("Pool Idle Timeout");
      properties.Add("The allowed idle time for a connection before it is closed.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("PoolIdleTimeout");
      properties.Add("Pool Max Size");
      properties.Add("The maximum connections in the pool.");
      properties.Add("string");
      properties.Add("");
      properties.Add("100");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("PoolMaxSize");
      properties.Add("Pool Min Size");
      properties.Add("The minimum number of connections in the pool.");
      properties.Add("string");
      properties.Add("");
      properties.Add("1");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("PoolMinSize");
      properties.Add("Pool Wait Time");
      properties.Add("The max seconds to wait for an available connection.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("PoolWaitTime");
      properties.Add("Port");
      // The Port default is "3306". The description lets the value hold several ports to pair with
      // several servers, but the entry itself still has type "string" and no allowed-values list.
      properties.Add("The port of the MySQL server. Supports cluster servers, for example: '3306, 3307', the number of the port should match with Servers.");
      properties.Add("string");
      properties.Add("");
      properties.Add("3306");
      properties.Add("Authentication");
      properties.Add("true");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Port");
      properties.Add("Query Passthrough");
      properties.Add("This option passes the query to the MySQL server as is.");
      properties.Add("bool");
      properties.Add("");
      properties.Add("true");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("QueryPassthrough");
      properties.Add("Readonly");
      properties.Add("You can use this property to enforce read-only access to MySQL from the provider.");
      properties.Add("bool");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Readonly");
      properties.Add("Return Catalog");
      properties.Add("When set to False, this will return null for catalog when querying getCatalogs, getSchemas, getTables, getViews, getProcedures, getColumns, getProcedureParameters or getIndex.");
      properties.Add("bool");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("ReturnCatalog");
      properties.Add("RTK");
      properties.Add("The runtime key used for licensing.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("RTK");
      properties.Add("Server");
      properties.Add("The host name or IP address of the server. Supports cluster servers, for example '192.168.0.1,192.168.0.2'.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Authentication");
      properties.Add("true");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Server");
      properties.Add("SSH Client Cert");
      properties.Add("The SSH client certificate store for SSH Client Authentication.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSHClientCert");
      properties.Add("SSH Client Cert Password");
      properties.Add("The password for the SSH client certificate.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSHClientCertPassword");
      properties.Add("SSH Client Cert Subject");
      properties.Add("The subject of the SSH client certificate.");
      properties.Add("string");
      properties.Add("");
      properties.Add("*");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSHClientCertSubject");
      properties.Add("SSH Client Cert Type");
      properties.Add("The type of key store containing the SSH client certificate.");
      properties.Add("string");
      // The SSH and SSL client-cert-type records share the same sixteen allowed values. Unlike
      // FirewallType, their default slot is "", so no allowed value is preselected.
      properties.Add("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB");
      properties.Add("");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSHClientCertType");
      properties.Add("SSH Password");
      properties.Add("The SSH password.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSHPassword");
      properties.Add("SSH Port");
      properties.Add("The SSH port.");
      properties.Add("string");
      properties.Add("");
      properties.Add("22");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSHPort");
      properties.Add("SSH Server");
      properties.Add("The SSH server.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSHServer");
      properties.Add("SSH Server Finger Print");
      properties.Add("The SSH server fingerprint.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSHServerFingerPrint");
      properties.Add("SSH User");
      properties.Add("The SSH user.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSHUser");
      properties.Add("SSL Client Cert");
      properties.Add("The TLS/SSL client certificate store for SSL Client Authentication (2-way SSL).");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("SSL");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSLClientCert");
      properties.Add("SSL Client Cert Password");
      properties.Add("The password for the TLS/SSL client certificate.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("SSL");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("true");
      properties.Add("SSLClientCertPassword");
      properties.Add("SSL Client Cert Subject");
      properties.Add("The subject of the TLS/SSL client certificate.");
      properties.Add("string");
      properties.Add("");
      properties.Add("*");
      properties.Add("SSL");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSLClientCertSubject");
      properties.Add("SSL Client Cert Type");
      properties.Add("The type of key store containing the TLS/SSL client certificate.");
      properties.Add("string");
      properties.Add("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB");
      properties.Add("");
      properties.Add("SSL");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSLClientCertType");
      properties.Add("SSL Server Cert");
      properties.Add("The certificate to be accepted from the server when connecting using TLS/SSL.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("SSLServerCert");
      properties.Add("Tables");
      properties.Add("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Schema");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Tables");
      properties.Add("Timeout");
      properties.Add("The value in seconds until the connection timeout error is thrown.");
      // Timeout is the only record with type "int"; every other record uses "string" or "bool".
      properties.Add("int");
      properties.Add("");
      properties.Add("30");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Timeout");
      properties.Add("Use Connection Pooling");
      properties.Add("This property enables connection pooling.");
      properties.Add("bool");
      properties.Add("");
      properties.Add("False");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("UseConnectionPooling");
      properties.Add("User");
      properties.Add("The user to authenticate when connecting to MySQL.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Authentication");
      properties.Add("true");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("User");
      properties.Add("Use SSH");
      properties.Add("Use SSH.");
      properties.Add("bool");
      properties.Add("");
      properties.Add("false");
      properties.Add("SSH");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("UseSSH");
      properties.Add("Use SSL");
      properties.Add("This field sets whether SSL is enabled.");
      properties.Add("bool");
      properties.Add("");
      properties.Add("false");
      properties.Add("Authentication");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("UseSSL");
      properties.Add("Verbosity");
      properties.Add("The verbosity level that determines the amount of detail included in the log file.");
      properties.Add("string");
      properties.Add("");
      properties.Add("1");
      properties.Add("Logging");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Verbosity");
      properties.Add("Views");
      properties.Add("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.");
      properties.Add("string");
      properties.Add("");
      properties.Add("");
      properties.Add("Schema");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("Views");
      properties.Add("Zero Dates To Null");
      properties.Add("Whether or not to return Date and DateTime values consisting of all zeros as NULL.");
      properties.Add("bool");
      properties.Add("");
      properties.Add("True");
      properties.Add("");
      properties.Add("false");
      properties.Add("");
      properties.Add("false");
      properties.Add("false");
      properties.Add("ZeroDatesToNull");

      // The constructor receives the whole flat array: 49 records of 11 strings, 539 entries in
      // all. How it splits them back into records depends on the eleven-slot layout above.
      ConnectionPropertyList list = new ConnectionPropertyList(properties.ToArray());
      return list;
    }

    /// <summary>
    /// Passes through whatever LicenseKeyValidator.H() returns, with no caching or checks here.
    /// </summary>
    public static ProviderSchema GetProviderSchema() {
      ProviderSchema schema = LicenseKeyValidator.H();
      return schema;
    }

    /// <summary>
    /// Supplies the value for the "DefaultLocation" branch of GetDefaultValue.
    /// </summary>
    private static string GetDefaultLocation() {
      // The %APPDATA% token is returned as literal text; nothing in this method expands it, so any
      // code that needs a real path must expand the environment variable itself.
      string location = "%APPDATA%\\CData\\MySQL Data Provider\\Schema";
      return location;
    }
  }
}
