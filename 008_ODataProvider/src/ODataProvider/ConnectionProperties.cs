/*
 * Serves fixed, process-wide descriptive data about the provider: a keyword list, the query
 * operators, the connection-property names that hold passwords or keys, single named values looked
 * up by name, and a metadata table describing every connection property. All members are static,
 * so every caller shares the same values and no instance is ever needed. The keyword string and
 * the operator array are built on first request and cached in static fields; the password names,
 * named values and metadata table are rebuilt on every call. GetConnectionProperty and the
 * metadata table both return literals that also appear in the static fields at the bottom, so
 * changing one place leaves the other untouched.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.Common;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace ODataProvider {
    internal sealed partial class ConnectionProperties
    {
        /// <summary>
        /// Null until the first GetOperators call fills it; from then on every caller receives this
        /// same array instance, not a copy.
        /// </summary>
        private static string[] cachedOperators;
        /// <summary>
        /// Null until the first GetSupportedKeywords call; it is read and written only while
        /// syncRoot is held.
        /// </summary>
        private static string cachedKeywords;

        /// <summary>
        /// Returns the keywords as one comma-separated string that ends with a trailing comma. A
        /// caller splitting on commas therefore gets an empty final element, 14 entries for the 13
        /// keywords here, unless it drops empty parts.
        /// </summary>
        public static string GetSupportedKeywords() 
    {
     // syncRoot is created by a static field initializer, which runs before any static method of
     // the class executes, so this lock object is never null here.
     object objectValue = ConnectionProperties.syncRoot;
     string result;
     // The lock is taken before the try so that Monitor.Exit in the finally only runs once the
     // lock is actually held.
     Monitor.Enter(objectValue);
     try
     {
         // Check and assignment both happen under the lock, so concurrent first callers store the
         // same literal once and every later call skips the assignment.
         if (ConnectionProperties.cachedKeywords == null)
                {
                    // Any new keyword goes inside this literal; callers see it only as part of the
                    // whole string, so keep the comma after each entry to match the existing
                    // format.
                    ConnectionProperties.cachedKeywords = "assignedid,orderby,limit,like,bulkinsert,bulkupdate,bulkdelete,select,insert,update,delete,replicate,oauth,";
                }
                // The result is copied to a local inside the lock and returned after the finally
                // has released it.
                result = ConnectionProperties.cachedKeywords;
     }
     finally
     {
     // Runs on both normal and exceptional exit, so the lock is never left held.
     Monitor.Exit(objectValue);
     }

     return result;
    }
    /// <summary>
    /// Returns the comparison and logical operators as an array in a fixed order. Multi-word
    /// operators such as IS NOT NULL are single entries, so a caller matching tokens must compare
    /// whole phrases, not single words.
    /// </summary>
    public static string[] GetOperators()		    {
       // The first call builds the array; every later call skips this block and returns the cached
       // instance, so any change a caller makes to the returned array is seen by all later
       // callers.
       if (ConnectionProperties.cachedOperators == null)
       {
       // The list is only a builder; it is turned into a fixed-size array once all 14 operators
       // have been added.
       List<string> list = new List<string>();
                    list.Add("=");
                    // Both != and <> are listed, so both inequality spellings are reported.
                    list.Add("!=");
                    list.Add("<>");
                    list.Add(">");
                    list.Add("<");
                    list.Add(">=");
                    list.Add("<=");
                    // The word operators are written in upper case exactly as listed; the method
                    // itself does no case handling.
                    list.Add("BEGINSWITH");
                    list.Add("CONTAINS");
                    list.Add("IN");
                    // IS NULL and IS NOT NULL take no right-hand value, unlike the comparison
                    // operators above them.
                    list.Add("IS NULL");
                    list.Add("IS NOT NULL");
                    // AND and OR are returned in the same array as the comparison operators, with
                    // nothing marking them as connectives.
                    list.Add("AND");
                    list.Add("OR");
                    // Assigning the finished array in one step means the field goes straight from
                    // null to a full 14-entry array, never to a partial one.
                    ConnectionProperties.cachedOperators = list.ToArray();
       }
       // Read into a local so the method returns exactly the array the field held at this point.
       string[] result = ConnectionProperties.cachedOperators;

       return result;
    }

    /// <summary>
    /// Returns a fresh array on each call, so callers may change it freely without affecting other
    /// callers.
    /// </summary>
    public static string[] GetPasswordPropertyNames() {
      // The six names are property keys in the same spelling the metadata table uses in its last
      // column, such as FirewallPassword and ProxyPassword.
      List<string> list = new List<string>();
      list.Add("FirewallPassword");
      list.Add("OAuthEncryptKey");
      list.Add("OdaPassword");
      list.Add("Password");
      list.Add("ProxyPassword");
      list.Add("SSLClientCertPassword");
      // ToArray copies the six strings into a new array each time; nothing is cached.
      string[] result = list.ToArray();
      return result;
    }

    /// <summary>
    /// Looks up one named value through a chain of StringHelper.EqualsIgnoreCase tests against
    /// fixed names and returns the first match. A name that matches none, including null or an
    /// empty string, falls through every branch to null. For example, "Datasource" returns the
    /// current DataSourceName field, while "Unknown" returns null.
    /// </summary>
    public static string GetConnectionProperty(string name)
    {
      string result;
      // The tests run top to bottom, so each name costs one comparison per branch before it; the
      // last branch, SNO, takes fourteen comparisons.
      if (StringHelper.EqualsIgnoreCase("Product", name))
      {
        // Reads the public static field at call time, so code that reassigns ProductTitle changes
        // what this returns.
        result = ConnectionProperties.ProductTitle;
      }
      else
      {
        if (StringHelper.EqualsIgnoreCase("Version", name))
        {
          // A literal with the same text as VersionString; this branch does not read that field,
          // so editing one leaves the other unchanged.
          result = "19.0.7285.0";
        }
        else
        {
          if (StringHelper.EqualsIgnoreCase("Datasource", name))
          {
            // Like the Product branch, this reads the mutable static field on every call.
            result = ConnectionProperties.DataSourceName;
          }
          else
          {
            if (StringHelper.EqualsIgnoreCase("NodeId", name))
            {
              // Delegated straight to LicenseBase.GetNodeId; any exception it throws passes to the
              // caller, unlike the SNO branch below.
              result = LicenseBase.GetNodeId();
            }
            else
            {
              if (StringHelper.EqualsIgnoreCase("HelpURL", name))
              {
                // A fixed string returned as is; nothing here builds or checks it.
                result = "https://docs.example/help/RSE/ado/default.htm";
              }
              else
              {
                if (StringHelper.EqualsIgnoreCase("SKU", name))
                {
                  // A constant short code; it is independent of ProviderCode, which holds
                  // different text.
                  result = "RSE";
                }
                else
                {
                  if (StringHelper.EqualsIgnoreCase("License", name))
                  {
                    // Delegated to LicenseValidator.GetLicenseInfo with no exception handling
                    // here.
                    result = LicenseValidator.GetLicenseInfo();
                  }
                  else
                  {
                    if (StringHelper.EqualsIgnoreCase("Location", name))
                    {
                      // Assembly.GetExecutingAssembly returns the assembly that contains this
                      // code, so the result is the file path of this provider's own assembly, not
                      // of the calling application.
                      result = Assembly.GetExecutingAssembly().Location;
                    }
                    else
                    {
                      if (StringHelper.EqualsIgnoreCase("Environment", name))
                      {
                        // Environment.Version is the version of the common language runtime the
                        // process runs on, formatted by Version.ToString.
                        result = Environment.Version.ToString();
                      }
                      else
                      {
                        if (StringHelper.EqualsIgnoreCase("DataSyncVersion", name))
                        {
                          // Constant labels; DataSyncVersion and DataSyncCategory return the same
                          // text whatever the runtime state.
                          result = "Professional";
                        }
                        else
                        {
                          if (StringHelper.EqualsIgnoreCase("DataSyncCategory", name))
                          {
                            result = "Source";
                          }
                          else
                          {
                            if (StringHelper.EqualsIgnoreCase("AppCfg", name))
                            {
                              // A constant label; it does not depend on any connection property
                              // value.
                              result = "OAUTH_WEB";
                            }
                            else
                            {
                              if (StringHelper.EqualsIgnoreCase("DefaultLocation", name))
                              {
                                // Goes through the private helper, which returns the same text as
                                // the default of the Location record in GetPropertyMetadata.
                                result = ConnectionProperties.GetDefaultLocation();
                              }
                              else
                              {
                                if (StringHelper.EqualsIgnoreCase("RealDB", name))
                                {
                                  // Returned as the string "false", not a bool, like every other
                                  // value this method gives.
                                  result = "false";
                                }
                                else
                                {
                                  // The only branch that guards its call: any exception from the
                                  // serial-number lookup is caught and turned into null.
                                  if (StringHelper.EqualsIgnoreCase("SNO", name))
                                  {
                                    try
                                    {
                                      // All three arguments are passed as null; what the callee
                                      // does with them is decided there.
                                      result = LicenseValidator.GetSerialNumber(null, null, null);
                                    }
                                    catch (Exception)
                                    {
                                      // Swallowing the exception means a caller cannot tell a
                                      // failed lookup from an unknown name, since both return
                                      // null.
                                      result = null;
                                    }
                                  }
                                  else
                                  {
                                    // The fall-through for any name not matched above, so callers
                                    // must be ready for null.
                                    result = null;
                                  }
                                }
                              }
                            }
                          }
                        }
                      }
                    }
                  }
                }
              }
            }
          }
        }
      }
      // The single exit point: every branch assigns result exactly once before reaching here.
      return result;
    }
     /// <summary>
     /// Builds a ConnectionPropertyTable from one flat array of strings in which each connection
     /// property takes eleven consecutive entries. The first is the display name, the second the
     /// description, the third the type name (string or bool), the fourth a comma-separated list of
     /// allowed values or empty, the fifth the default, the sixth a category or empty, the seventh
     /// to tenth true/false markers or empty, and the eleventh the key. The 74 records give 814
     /// strings. Adding or removing one string shifts every later record out of step, so edits must
     /// keep whole groups of eleven.
     /// </summary>
     public static ConnectionPropertyTable GetPropertyMetadata()
		    {   
		       // A fresh list and table are built on every call; nothing here is cached, so each
		       // caller gets its own table.
		       List<string> list = new List<string>();
                    // First record: the allowed list is
                    // NTLM,BASIC,DIGEST,FORMS,NONE,NEGOTIATE,KERBEROSDELEGATION and the default
                    // NTLM is one of them. Records appear in case-insensitive alphabetical order
                    // of their eleventh string, the key; in this record the eighth string is empty
                    // and the ninth is false.
                    list.Add("Auth Scheme");
                    list.Add("The scheme used for authenticating to SharePoint On-Premise instances. Accepted entries are NTLM, BASIC, DIGEST, FORMS, NONE, NEGOTIATE, and KERBEROSDELEGATION. NTLM is the default.");
                    list.Add("string");
                    list.Add("NTLM,BASIC,DIGEST,FORMS,NONE,NEGOTIATE,KERBEROSDELEGATION");
                    list.Add("NTLM");
                    list.Add("Authentication");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("AuthScheme");
                    // A bool record: its fourth string is empty because no choices are listed, and
                    // its default is the text false, not a bool value.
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
                    // Both the allowed list and the default are empty strings here, which is how a
                    // property with no preset value is encoded.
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
                    // The default holds an unexpanded %APPDATA% placeholder; this method stores it
                    // as plain text and does not resolve environment variables.
                    list.Add("Cache Location");
                    list.Add("Specifies the path to the cache when caching to a file.");
                    list.Add("string");
                    list.Add("");
                    list.Add("%APPDATA%\\CData\\SharePoint Data Provider");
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
                    // Numeric settings such as this tolerance are typed string and carry their
                    // default as text, here 600.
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
                    // Its category string is empty, unlike the Caching records around it;
                    // Connection Life Time, Continue On Error and several later records also have
                    // no category.
                    list.Add("Calculated Data Type");
                    list.Add("The data type to be used for calculated fields.");
                    list.Add("string");
                    list.Add("Calculated,Boolean,Date,DateTime,Double,Integer,String");
                    list.Add("Calculated");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("CalculatedDataType");
                    list.Add("Callback URL");
                    list.Add("The OAuth callback URL to return to when authenticating. This value must match the callback URL you specify in your Add-In settings.");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("OAuth");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("CallbackURL");
                    // The default 0 is stored as text like every other value; this method never
                    // parses it.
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
                    // This bool default is written True with a capital T, while Auto Cache uses
                    // false; casing of bool defaults varies across the table.
                    list.Add("Continue On Error");
                    list.Add("Indicates whether or not to continue updating items in a batch after an error.");
                    list.Add("bool");
                    list.Add("");
                    list.Add("True");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("ContinueOnError");
                    list.Add("Create ID Columns");
                    list.Add("Indicates whether or not to create supplemental ID columns for SharePoint columns that use values from information stored in other Lists.");
                    list.Add("bool");
                    list.Add("");
                    list.Add("True");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("CreateIDColumns");
                    // The tenth string is true in exactly five records: this one, OAuth Client
                    // Secret, Password, Proxy Password and SSL Client Cert Password. Every other
                    // record has false there.
                    list.Add("Firewall Password");
                    list.Add("A password used to authenticate to a proxy-based firewall.");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("Firewall");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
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
                    // The allowed list NONE,TUNNEL,SOCKS4,SOCKS5 contains the default NONE.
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
                    // The allowed list holds three comma-separated choices and the default
                    // RecursiveAll is among them.
                    list.Add("Folder Option");
                    list.Add("An option to determine how to display folders in results. Enter either FilesOnly, FilesAndFolders, Recursive, or RecursiveAll.");
                    list.Add("string");
                    list.Add("FilesOnly,FilesAndFolders,RecursiveAll");
                    list.Add("RecursiveAll");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("FolderOption");
                    // The default OFF is one of the three listed choices OFF, GETANDREFRESH and
                    // REFRESH.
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
                    list.Add("Kerberos KDC");
                    list.Add("The Kerberos Key Distribution Center (KDC) service used to authenticate the user.");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("Kerberos");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("KerberosKDC");
                    list.Add("Kerberos Realm");
                    list.Add("The Kerberos Realm used to authenticate the user with.");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("Kerberos");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("KerberosRealm");
                    list.Add("Kerberos SPN");
                    list.Add("The service principal name (SPN) for the Kerberos Domain Controller.");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("Kerberos");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("KerberosSPN");
                    // Its default is the same text that GetDefaultLocation returns, so the two
                    // literals stay equal only if both are edited together.
                    list.Add("Location");
                    list.Add("A path to the directory that contains the schema files defining tables, views, and stored procedures.");
                    list.Add("string");
                    list.Add("");
                    list.Add("%APPDATA%\\CData\\SharePoint Data Provider\\Schema");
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
                    // The default 100MB is a size written with a unit suffix, kept as a string.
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
                    // The default -1 is kept as text; no number is checked or parsed here.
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
                    list.Add("false");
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
                    // One of the five records whose tenth string is true.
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
                    // Another default that starts with the unexpanded %APPDATA% placeholder, like
                    // Cache Location and Location.
                    list.Add("OAuth Settings Location");
                    list.Add("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.");
                    list.Add("string");
                    list.Add("");
                    list.Add("%APPDATA%\\CData\\SharePoint Data Provider\\OAuthSettings.txt");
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
                    // Category and default are both empty, so only the type and the key separate
                    // this record from a blank one.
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
                    list.Add("Page Size");
                    list.Add("The number of results to return per page of data retrieved from SharePoint.");
                    list.Add("string");
                    list.Add("");
                    list.Add("1000");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("PageSize");
                    // One of the two records where both the seventh and tenth strings are true;
                    // the other four records with a true seventh string are Schema, Share Point
                    // Edition, URL and User.
                    list.Add("Password");
                    list.Add("The password used to authenticate the user.");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("Authentication");
                    list.Add("true");
                    list.Add("");
                    list.Add("false");
                    list.Add("true");
                    list.Add("Password");
                    // Idle timeout and wait time have no default and no category; the pool size
                    // records below carry the defaults 100 and 1.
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
                    // The default BASIC sits first in the allowed list
                    // BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY.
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
                    // Port numbers are typed string; the default 80 is text.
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
                    list.Add("You can use this property to enforce read-only access to SharePoint from the provider.");
                    list.Add("bool");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("Readonly");
                    // The key is RTK, the same as the display name, so key and label coincide
                    // here.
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
                    // The seventh string is true and the default SOAP is one of the two choices
                    // REST,SOAP.
                    list.Add("Schema");
                    list.Add("The type of schema to use.");
                    list.Add("string");
                    list.Add("REST,SOAP");
                    list.Add("SOAP");
                    list.Add("Schema");
                    list.Add("true");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("Schema");
                    // The allowed values contain spaces; since values are separated only by
                    // commas, each choice keeps its inner space, as does the default.
                    list.Add("Share Point Edition");
                    list.Add("The edition of SharePoint being used. Set either SharePoint Online or SharePoint On-Premise.");
                    list.Add("string");
                    list.Add("SharePoint Online,SharePoint OnPremise");
                    list.Add("SharePoint OnPremise");
                    list.Add("Authentication");
                    list.Add("true");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("SharePointEdition");
                    list.Add("Show Hidden Columns");
                    list.Add("Boolean determining if hidden columns should be shown or not. If false, all hidden columns will be removed from the column listing.");
                    list.Add("bool");
                    list.Add("");
                    list.Add("False");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("ShowHiddenColumns");
                    list.Add("Show Predefined Columns");
                    list.Add("Boolean determining if predefined columns should be shown or not. If false, all columns derived from a base type will be removed from the column listing.");
                    list.Add("bool");
                    list.Add("");
                    list.Add("True");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("ShowPredefinedColumns");
                    list.Add("Show Version Views");
                    list.Add("Indicate whether to display the view of list versions. Such as ListA_Versions.");
                    list.Add("bool");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("ShowVersionViews");
                    list.Add("SSL Client Cert");
                    list.Add("The TLS/SSL client certificate store for SSL Client Authentication (2-way SSL).");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("SSL");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("SSLClientCert");
                    list.Add("SSL Client Cert Password");
                    list.Add("The password for the TLS/SSL client certificate.");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("SSL");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("true");
                    list.Add("SSLClientCertPassword");
                    // The default is a single asterisk character stored as plain text.
                    list.Add("SSL Client Cert Subject");
                    list.Add("The subject of the TLS/SSL client certificate.");
                    list.Add("string");
                    list.Add("");
                    list.Add("*");
                    list.Add("SSL");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("SSLClientCertSubject");
                    // It lists sixteen allowed values but its default is empty, so no choice is
                    // preset.
                    list.Add("SSL Client Cert Type");
                    list.Add("The type of key store containing the TLS/SSL client certificate.");
                    list.Add("string");
                    list.Add("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB");
                    list.Add("");
                    list.Add("SSL");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("SSLClientCertType");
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
                    list.Add("SSO Domain");
                    list.Add("The domain of the user when using single sign-on (SSO).");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("SSODomain");
                    list.Add("STSURL");
                    list.Add("The URL of the security token service (STS) when using single sign-on (SSO).");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("STSURL");
                    // A bool whose default is the lower-case text true.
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
                    // The default 60 is text, and this record has no category.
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
                    // The seventh string is true, as it is for Password, Schema, Share Point
                    // Edition and User.
                    list.Add("URL");
                    list.Add("The base URL for the site.");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("Authentication");
                    list.Add("true");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("URL");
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
                    list.Add("Use Display Names");
                    list.Add("Boolean determining if the display names for the columns should be used instead of the API names.");
                    list.Add("bool");
                    list.Add("");
                    list.Add("True");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("UseDisplayNames");
                    // Display names and keys sort differently here: the key order UseDisplayNames,
                    // User, UseSimpleNames, UseSSO is alphabetical when case is ignored.
                    list.Add("User");
                    list.Add("The SharePoint user account used to authenticate.");
                    list.Add("string");
                    list.Add("");
                    list.Add("");
                    list.Add("Authentication");
                    list.Add("true");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("User");
                    list.Add("Use Simple Names");
                    list.Add("Boolean determining if simple names should be used for tables and columns.");
                    list.Add("bool");
                    list.Add("");
                    list.Add("False");
                    list.Add("");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("UseSimpleNames");
                    list.Add("Use SSO");
                    list.Add("Whether or not to use single sign-on (SSO) to authenticate to SharePoint Online.");
                    list.Add("bool");
                    list.Add("");
                    list.Add("false");
                    list.Add("Authentication");
                    list.Add("false");
                    list.Add("");
                    list.Add("false");
                    list.Add("false");
                    list.Add("UseSSO");
                    // The default verbosity is the text 1 and the category is Logging, like
                    // Logfile and the two Max Log File records.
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
                    // The last record; any new record should still end with its key string so the
                    // eleven-string grouping holds.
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
                    // The whole array goes to the ConnectionPropertyTable constructor in one
                    // piece; splitting it into records is left to that type.
                    ConnectionPropertyTable result = new ConnectionPropertyTable(list.ToArray());
                return result;
      }

        /// <summary>
        /// Gives the DefaultLocation value for GetConnectionProperty; it returns a constant with
        /// the placeholder left unexpanded.
        /// </summary>
        private static string GetDefaultLocation()
        {
            string result;

            // Must stay equal to the Location record's default if both places are meant to report
            // the same folder.
            result = "%APPDATA%\\CData\\SharePoint Data Provider\\Schema";

            return result;
        }
        /// <summary>
        /// Equals the third dot-separated part of VersionString; nothing ties the two together in
        /// code.
        /// </summary>
        public static string BuildNumber = "7285";
        /// <summary>
        /// Public and not readonly, so a reassignment changes what GetConnectionProperty returns
        /// for Datasource.
        /// </summary>
        public static string DataSourceName = "SharePoint";
        public static string ProviderCode = "RSREA";
        public static string ProviderNamespace = "System.Data.CData.SharePoint";
        public static string ProviderFramework = "ADO.NET Provider .NET 3.5";
        /// <summary>
        /// Holds the same text as the Version branch of GetConnectionProperty, which returns its
        /// own literal instead of this field.
        /// </summary>
        public static string VersionString = "19.0.7285.0";
        /// <summary>
        /// Returned by GetConnectionProperty for Product; as a mutable static it can be changed at
        /// run time.
        /// </summary>
        public static string ProductTitle = "CData ADO.NET Provider for SharePoint 2019";
        /// <summary>
        /// Lock object for the keyword cache only; it is private so no outside code can lock on it.
        /// </summary>
        private static object syncRoot = new object();
        public static bool IsEnabled = true;
    }
}
