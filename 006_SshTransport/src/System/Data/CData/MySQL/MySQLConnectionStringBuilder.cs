/*
 * Holds the connection settings for a database provider as typed properties, each mirrored into
 * the string store of the `DbConnectionStringBuilder` base class. A caller's key is matched
 * case-insensitively after all whitespace is stripped, so "Max Rows", "maxrows" and "MaxRows"
 * reach the same property. The indexer, `TryGetValue` and `TrySetValue` route a key to its typed
 * property. Each property setter writes its backing field and then the base store under the spaced
 * display name. Keys outside the documented set but found in a fixed lowercase list go to a
 * separate dictionary and are appended when the connection string is rebuilt. `Clear` and `Remove`
 * restore the same per-key defaults that the `DefaultValue` attributes declare.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Common;
using System.Text.RegularExpressions;
using System.Drawing.Design;
using System.Drawing;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Security.Policy;
using System.Runtime.CompilerServices;
using SshTransport;

namespace System.Data.CData.MySQL {
  #region Connection String Builder
  /// <summary>
  /// Every documented key is listed in six places: `Keys`, `ContainsKey`, `Remove`, `Clear`,
  /// `TryGetValue` and `TrySetValue`. Its default appears in three of them: the `DefaultValue`
  /// attribute, `Clear` and `Remove`. Adding or renaming a setting means editing each of these
  /// places, because a key missing from `TrySetValue` makes the indexer throw `ArgumentException`.
  /// </summary>
  [DefaultProperty("Server")]
  [TypeConverter(typeof(MySQLConnectionStringBuilderPropertySorter))]
  public class MySQLConnectionStringBuilder : DbConnectionStringBuilder {
    #region Constructors
    
    /// <summary>
    /// Delegates with an empty string, which the `ConnectionString` setter passes straight to the
    /// base class, so the instance starts with all defaults and an empty base store.
    /// </summary>
    public MySQLConnectionStringBuilder() : this ("") {}

    /// <summary>
    /// Cache of the display-name keys, built on the first read of `Keys` and reused afterwards;
    /// `Clear` does not reset it because the list never changes.
    /// </summary>
    private ReadOnlyCollection<string> _validKeyWords = null;

    /// <summary>
    /// Ordinal, case-insensitive comparison used by every key match below, so "PORT" and "port"
    /// both match "Port" without culture-specific casing rules.
    /// </summary>
    private StringComparer _comparer = StringComparer.OrdinalIgnoreCase;

    /// <summary>
    /// `Clear` has to run first so that the backing fields hold their defaults before any key from
    /// the string overwrites them; keys absent from the string keep those defaults.
    /// </summary>
    public MySQLConnectionStringBuilder(string connString) {
      // initialize all field values to their defaults
      Clear();
      ConnectionString = connString;
    }
    
    /// <summary>
    /// Builds the connection string from the typed properties rather than from the raw base text,
    /// so values come out in invariant-culture form and keys come out lowercased. Any undocumented
    /// key that has been set is appended after the documented keys.
    /// </summary>
    public string ConnectionString {
      get {
        // `KeyValueWriter` collects the pairs and produces the final string at the end of the
        // getter.
        var builder = new KeyValueWriter();

        // Walks the documented display names in `Keys` order, so the output order is fixed by that
        // list, not by the order in which values were set.
        foreach (string key in Keys) {
          // A display name such as "Connection Life Time" becomes "connection life time".
          // `TryGetValue` strips the spaces, so the lookup resolves to the same property, while
          // the writer receives the spaced lowercase name.
          string k = key.ToLowerInvariant();
          // The base `ShouldSerialize` checks whether the key is held in the base store. A value
          // is held only after it has been assigned through a property, the indexer or a parsed
          // string since the last `Clear`, so untouched defaults are left out of the output.
          if (this.ShouldSerialize(k)) {
            object value;
            if (this.TryGetValue(k, out value)) {
              // `this[k]` runs the lookup a second time and yields the typed value, such as a
              // `bool` or `int`. That value is formatted with the invariant culture, so `Timeout`
              // 30 is written as "30" and `UseSSL` true as "True", whatever the thread culture is.
              builder.Set(k, this[k] == null ? null : Convert.ToString(this[k], System.Globalization.CultureInfo.InvariantCulture));
            }
          }
        }

        //serialize undocumented properties
        foreach (String p in ProviderUndocumentedPropertyList)
        {
          // The undocumented keys are already lowercase, so this call does not change them. It
          // keeps the dictionary lookup on the same casing that `TrySetValue` used when it stored
          // them.
          string k = p.ToLowerInvariant();
          // Only keys present in the dictionary are written. Keys from the list that were never
          // set are skipped, even though `TryGetValue` reports them as found with a null value.
          if (UndocumentedProperties.ContainsKey(k))
          {
            builder.Set(k, UndocumentedProperties[k]);
          }
        }

        // Undocumented pairs follow all documented ones because they are added to the writer after
        // the first loop.
        return builder.ToConnectionString();
      }
      set {
        // Null or empty input goes straight to the base setter, which empties the base store; the
        // constructor's "" takes this path.
        if (String.IsNullOrEmpty(value)) {
          base.ConnectionString = value;
        } else {
          // Non-empty input is parsed by `ConnectionStringParser` and rewritten pair by pair
          // through `KeyValueWriter`. The base class then receives that rewritten form, not the
          // caller's raw text.
          ConnectionStringParser s = new ConnectionStringParser(value);
          KeyValueWriter sNew = new KeyValueWriter();
          ParsedConnectionInfo current;
          while ((current = s.NextElement()) != null) {
            sNew.Set(current.Key, current.Value);
          }
          // The base setter parses this string, calls the overridden `Clear`, and assigns each
          // pair through this class's indexer. For "Port=3307;Use SSL=true", "port" reaches `Port`
          // = "3307" and "usessl" reaches `UseSSL` = `Convert.ToBoolean("true")` = true. An
          // unknown key throws `ArgumentException` from the indexer.
          base.ConnectionString = sNew.ToConnectionString();
        }
      }
    }
    #endregion
    #region Private Members
    // Private and backing store for properties
    
    string _Characterset;
    /// <summary>
    /// Backing stores for the typed properties, with `_Characterset` just above. Most are strings
    /// even when the value is numeric, such as ports and pool sizes, so no parsing or range check
    /// happens here. `Clear` assigns their defaults directly, bypassing the setters, so the base
    /// store stays empty.
    /// </summary>
    string _ConnectionLifeTime;
    string _Database;
    string _FirewallPassword;
    string _FirewallPort;
    string _FirewallServer;
    string _FirewallType;
    string _FirewallUser;
    /// <summary>
    /// Boolean settings are converted with `Convert.ToBoolean` when set through the indexer, so a
    /// string "true" or "False" is accepted, "1" throws `FormatException`, and null gives false.
    /// </summary>
    bool _IntegratedSecurity;
    string _Location;
    string _Logfile;
    string _MaxLogFileCount;
    string _MaxLogFileSize;
    string _MaxRows;
    string _Other;
    string _Password;
    string _PoolIdleTimeout;
    string _PoolMaxSize;
    string _PoolMinSize;
    string _PoolWaitTime;
    string _Port;
    bool _QueryPassthrough;
    bool _Readonly;
    bool _ReturnCatalog;
    string _RTK;
    string _Server;
    string _SSHClientCert;
    string _SSHClientCertPassword;
    string _SSHClientCertSubject;
    string _SSHClientCertType;
    string _SSHPassword;
    string _SSHPort;
    string _SSHServer;
    string _SSHServerFingerPrint;
    string _SSHUser;
    string _SSLClientCert;
    string _SSLClientCertPassword;
    string _SSLClientCertSubject;
    string _SSLClientCertType;
    string _SSLServerCert;
    string _Tables;
    /// <summary>
    /// The only integer setting; the indexer converts incoming values with `Convert.ToInt32`, so
    /// "45" becomes 45 and a non-numeric string throws `FormatException`.
    /// </summary>
    int _Timeout;
    bool _UseConnectionPooling;
    string _User;
    bool _UseSSH;
    bool _UseSSL;
    string _Verbosity;
    string _Views;
    bool _ZeroDatesToNull;

    /// <summary>
    /// Values for keys that appear in the undocumented list, stored under their lowercase,
    /// space-free names. It is created lazily by `UndocumentedProperties`, and `Clear` sets it back
    /// to null.
    /// </summary>
    private Dictionary<string, string> _undocumentedProperties;

    /// <summary>
    /// Lowercase names accepted as undocumented keys, filled once per instance from
    /// `GetDefaultUndocumentedPropertyList`.
    /// </summary>
    private List<string> _providerUndocumentedPropertyList;

    #endregion
    #region Public Members
    // Public interface for all connection properties

    [Category("")]
    [DisplayName("Characterset")]
    [DefaultValue("")]
    [Description("The default client character set used by the provider. For example, 'utf8'.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Characterset {
      // Each property follows this pattern: the getter returns the backing field, and the setter
      // writes the field and then the base store. The base store therefore always holds the string
      // form of the last assigned value.
      get { return _Characterset; }
      set {
        _Characterset = value;
        // The base store is keyed by the spaced display name ("Characterset" here, "Connection
        // Life Time" for the next property). This is the name that `ShouldSerialize` and `Remove`
        // later look for.
        SetValue("Characterset", value);
      }
    }

    /// <summary>
    /// The default "0" is kept as a string and must match the value `Clear` and `Remove` assign to
    /// `_ConnectionLifeTime`.
    /// </summary>
    [Category("")]
    [DisplayName("Connection Life Time")]
    [DefaultValue("0")]
    [Description("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string ConnectionLifeTime {
      get { return _ConnectionLifeTime; }
      set {
        _ConnectionLifeTime = value;
        SetValue("Connection Life Time", value);
      }
    }

    /// <summary>
    /// Uses the display name "Database", which is identical to its space-stripped form, so the
    /// indexer and the base store use the same spelling.
    /// </summary>
    [MyBrowsable]
    [Category("Authentication")]
    [DisplayName("Database")]
    [DefaultValue("")]
    [Description("The name of the MySQL database.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Database {
      get { return _Database; }
      set {
        _Database = value;
        SetValue("Database", value);
      }
    }

    /// <summary>
    /// `PasswordPropertyText` makes property grids mask the value; the value itself is stored and
    /// serialized as plain text like every other key.
    /// </summary>
    [Category("Firewall")]
    [DisplayName("Firewall Password")]
    [DefaultValue("")]
    [Description("A password used to authenticate to a proxy-based firewall.")]
    [PasswordPropertyText(true)]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string FirewallPassword {
      get { return _FirewallPassword; }
      set {
        _FirewallPassword = value;
        SetValue("Firewall Password", value);
      }
    }

    [Category("Firewall")]
    [DisplayName("Firewall Port")]
    [DefaultValue("")]
    [Description("The TCP port for a proxy-based firewall.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string FirewallPort {
      get { return _FirewallPort; }
      set {
        _FirewallPort = value;
        SetValue("Firewall Port", value);
      }
    }

    [Category("Firewall")]
    [DisplayName("Firewall Server")]
    [DefaultValue("")]
    [Description("The name or IP address of a proxy-based firewall.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string FirewallServer {
      get { return _FirewallServer; }
      set {
        _FirewallServer = value;
        SetValue("Firewall Server", value);
      }
    }

    /// <summary>
    /// `CandidateValue` lists the expected choices, but the setter accepts any string and stores it
    /// unchanged. The default "NONE" is restored by both `Clear` and `Remove`.
    /// </summary>
    [Category("Firewall")]
    [DisplayName("Firewall Type")]
    [DefaultValue("NONE")]
    [CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
    [Description("The protocol used by a proxy-based firewall.")]
    [TypeConverter(typeof(MySQLConnectionStringBuilderConverter))]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string FirewallType {
      get { return _FirewallType; }
      set {
        _FirewallType = value;
        SetValue("Firewall Type", value);
      }
    }

    [Category("Firewall")]
    [DisplayName("Firewall User")]
    [DefaultValue("")]
    [Description("The user name to use to authenticate with a proxy-based firewall.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string FirewallUser {
      get { return _FirewallUser; }
      set {
        _FirewallUser = value;
        SetValue("Firewall User", value);
      }
    }

    /// <summary>
    /// Assigning true stores "True" in the base store, because `SetValue` formats the `bool` with
    /// `Convert.ToString`.
    /// </summary>
    [Category("")]
    [DisplayName("Integrated Security")]
    [DefaultValue(false)]
    [Description("Whether or not to authenticate with Windows authentication.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public bool IntegratedSecurity {
      get { return _IntegratedSecurity; }
      set {
        _IntegratedSecurity = value;
        SetValue("Integrated Security", value);
      }
    }

    /// <summary>
    /// The default path text appears identically in this attribute, in `Clear` and in `Remove`;
    /// changing one without the others makes a reset value differ from the designer default.
    /// </summary>
    [Category("Schema")]
    [DisplayName("Location")]
    [DefaultValue("%APPDATA%\\CData\\MySQL Data Provider\\Schema")]
    [Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
    [Editor(typeof(FolderSelector), typeof(UITypeEditor))]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Location {
      get { return _Location; }
      set {
        _Location = value;
        SetValue("Location", value);
      }
    }

    /// <summary>
    /// The editor attribute only affects property-grid editing; the path is stored as given and is
    /// not checked here.
    /// </summary>
    [Category("Logging")]
    [DisplayName("Logfile")]
    [DefaultValue("")]
    [Description("A path to the log file.")]
    [Editor(typeof(System.Data.CData.MySQL.FileSelector), typeof(System.Drawing.Design.UITypeEditor))]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Logfile {
      get { return _Logfile; }
      set {
        _Logfile = value;
        SetValue("Logfile", value);
      }
    }

    [Category("Logging")]
    [DisplayName("Max Log File Count")]
    [DefaultValue("")]
    [Description("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string MaxLogFileCount {
      get { return _MaxLogFileCount; }
      set {
        _MaxLogFileCount = value;
        SetValue("Max Log File Count", value);
      }
    }

    /// <summary>
    /// "100MB" is a free-form string; this class does not parse the unit or the number.
    /// </summary>
    [Category("Logging")]
    [DisplayName("Max Log File Size")]
    [DefaultValue("100MB")]
    [Description("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string MaxLogFileSize {
      get { return _MaxLogFileSize; }
      set {
        _MaxLogFileSize = value;
        SetValue("Max Log File Size", value);
      }
    }

    /// <summary>
    /// The default "-1" is stored as a string and is not parsed here; `Clear` and `Remove` restore
    /// the same text.
    /// </summary>
    [Category("")]
    [DisplayName("Max Rows")]
    [DefaultValue("-1")]
    [Description("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string MaxRows {
      get { return _MaxRows; }
      set {
        _MaxRows = value;
        SetValue("Max Rows", value);
      }
    }

    /// <summary>
    /// Holds a single free-form string; this class does not split it into further keys.
    /// </summary>
    [Category("")]
    [DisplayName("Other")]
    [DefaultValue("")]
    [Description("These hidden properties are used only in specific use cases.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Other {
      get { return _Other; }
      set {
        _Other = value;
        SetValue("Other", value);
      }
    }

    [MyBrowsable]
    [Category("Authentication")]
    [DisplayName("Password")]
    [DefaultValue("")]
    [Description("The password required for authentication with the MySQL server.")]
    [PasswordPropertyText(true)]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Password {
      get { return _Password; }
      set {
        _Password = value;
        SetValue("Password", value);
      }
    }

    [Category("")]
    [DisplayName("Pool Idle Timeout")]
    [DefaultValue("")]
    [Description("The allowed idle time for a connection before it is closed.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string PoolIdleTimeout {
      get { return _PoolIdleTimeout; }
      set {
        _PoolIdleTimeout = value;
        SetValue("Pool Idle Timeout", value);
      }
    }

    /// <summary>
    /// Pool sizes are strings with defaults "100" and "1". Nothing in this class checks that the
    /// minimum stays at or below the maximum.
    /// </summary>
    [Category("")]
    [DisplayName("Pool Max Size")]
    [DefaultValue("100")]
    [Description("The maximum connections in the pool.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string PoolMaxSize {
      get { return _PoolMaxSize; }
      set {
        _PoolMaxSize = value;
        SetValue("Pool Max Size", value);
      }
    }

    [Category("")]
    [DisplayName("Pool Min Size")]
    [DefaultValue("1")]
    [Description("The minimum number of connections in the pool.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string PoolMinSize {
      get { return _PoolMinSize; }
      set {
        _PoolMinSize = value;
        SetValue("Pool Min Size", value);
      }
    }

    [Category("")]
    [DisplayName("Pool Wait Time")]
    [DefaultValue("")]
    [Description("The max seconds to wait for an available connection.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string PoolWaitTime {
      get { return _PoolWaitTime; }
      set {
        _PoolWaitTime = value;
        SetValue("Pool Wait Time", value);
      }
    }

    /// <summary>
    /// Kept as a string so that a comma-separated list such as "3306, 3307" can be stored
    /// unchanged; the default "3306" is restored by `Clear` and `Remove`.
    /// </summary>
    [MyBrowsable]
    [Category("Authentication")]
    [DisplayName("Port")]
    [DefaultValue("3306")]
    [Description("The port of the MySQL server. Supports cluster servers, for example: '3306, 3307', the number of the port should match with Servers.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Port {
      get { return _Port; }
      set {
        _Port = value;
        SetValue("Port", value);
      }
    }

    /// <summary>
    /// One of two boolean settings whose default is true; `Clear` and `Remove` set
    /// `_QueryPassthrough` back to true, not false.
    /// </summary>
    [Category("")]
    [DisplayName("Query Passthrough")]
    [DefaultValue(true)]
    [Description("This option passes the query to the MySQL server as is.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public bool QueryPassthrough {
      get { return _QueryPassthrough; }
      set {
        _QueryPassthrough = value;
        SetValue("Query Passthrough", value);
      }
    }

    [Category("")]
    [DisplayName("Readonly")]
    [DefaultValue(false)]
    [Description("You can use this property to enforce read-only access to MySQL from the provider.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public bool Readonly {
      get { return _Readonly; }
      set {
        _Readonly = value;
        SetValue("Readonly", value);
      }
    }

    [Category("")]
    [DisplayName("Return Catalog")]
    [DefaultValue(false)]
    [Description("When set to False, this will return null for catalog when querying getCatalogs, getSchemas, getTables, getViews, getProcedures, getColumns, getProcedureParameters or getIndex.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public bool ReturnCatalog {
      get { return _ReturnCatalog; }
      set {
        _ReturnCatalog = value;
        SetValue("Return Catalog", value);
      }
    }

    /// <summary>
    /// Stored and serialized like any other string setting; it is not treated specially here.
    /// </summary>
    [Category("")]
    [DisplayName("RTK")]
    [DefaultValue("")]
    [Description("The runtime key used for licensing.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string RTK {
      get { return _RTK; }
      set {
        _RTK = value;
        SetValue("RTK", value);
      }
    }

    /// <summary>
    /// Marked as the default property on the class. The value may hold a comma-separated host list,
    /// which is kept as one string.
    /// </summary>
    [MyBrowsable]
    [Category("Authentication")]
    [DisplayName("Server")]
    [DefaultValue("")]
    [Description("The host name or IP address of the server. Supports cluster servers, for example '192.168.0.1,192.168.0.2'.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Server {
      get { return _Server; }
      set {
        _Server = value;
        SetValue("Server", value);
      }
    }

    [Category("SSH")]
    [DisplayName("SSH Client Cert")]
    [DefaultValue("")]
    [Description("The SSH client certificate store for SSH Client Authentication.")]
    [Editor(typeof(MultilineStringEditor), typeof(UITypeEditor))]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSHClientCert {
      get { return _SSHClientCert; }
      set {
        _SSHClientCert = value;
        SetValue("SSH Client Cert", value);
      }
    }

    [Category("SSH")]
    [DisplayName("SSH Client Cert Password")]
    [DefaultValue("")]
    [Description("The password for the SSH client certificate.")]
    [PasswordPropertyText(true)]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSHClientCertPassword {
      get { return _SSHClientCertPassword; }
      set {
        _SSHClientCertPassword = value;
        SetValue("SSH Client Cert Password", value);
      }
    }

    [Category("SSH")]
    [DisplayName("SSH Client Cert Subject")]
    [DefaultValue("*")]
    [Description("The subject of the SSH client certificate.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSHClientCertSubject {
      get { return _SSHClientCertSubject; }
      set {
        _SSHClientCertSubject = value;
        SetValue("SSH Client Cert Subject", value);
      }
    }

    /// <summary>
    /// The same candidate list is used by `SSLClientCertType`; the setter stores any string without
    /// checking it against the list.
    /// </summary>
    [Category("SSH")]
    [DisplayName("SSH Client Cert Type")]
    [DefaultValue("")]
    [CandidateValue("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB")]
    [Description("The type of key store containing the SSH client certificate.")]
    [TypeConverter(typeof(MySQLConnectionStringBuilderConverter))]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSHClientCertType {
      get { return _SSHClientCertType; }
      set {
        _SSHClientCertType = value;
        SetValue("SSH Client Cert Type", value);
      }
    }

    [Category("SSH")]
    [DisplayName("SSH Password")]
    [DefaultValue("")]
    [Description("The SSH password.")]
    [PasswordPropertyText(true)]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSHPassword {
      get { return _SSHPassword; }
      set {
        _SSHPassword = value;
        SetValue("SSH Password", value);
      }
    }

    /// <summary>
    /// The default "22" is a string, restored verbatim by `Clear` and `Remove`.
    /// </summary>
    [Category("SSH")]
    [DisplayName("SSH Port")]
    [DefaultValue("22")]
    [Description("The SSH port.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSHPort {
      get { return _SSHPort; }
      set {
        _SSHPort = value;
        SetValue("SSH Port", value);
      }
    }

    [Category("SSH")]
    [DisplayName("SSH Server")]
    [DefaultValue("")]
    [Description("The SSH server.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSHServer {
      get { return _SSHServer; }
      set {
        _SSHServer = value;
        SetValue("SSH Server", value);
      }
    }

    [Category("SSH")]
    [DisplayName("SSH Server Finger Print")]
    [DefaultValue("")]
    [Description("The SSH server fingerprint.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSHServerFingerPrint {
      get { return _SSHServerFingerPrint; }
      set {
        _SSHServerFingerPrint = value;
        SetValue("SSH Server Finger Print", value);
      }
    }

    [Category("SSH")]
    [DisplayName("SSH User")]
    [DefaultValue("")]
    [Description("The SSH user.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSHUser {
      get { return _SSHUser; }
      set {
        _SSHUser = value;
        SetValue("SSH User", value);
      }
    }

    /// <summary>
    /// `MultilineStringEditor` allows multi-line text in property grids; the text is kept exactly
    /// as given.
    /// </summary>
    [Category("SSL")]
    [DisplayName("SSL Client Cert")]
    [DefaultValue("")]
    [Description("The TLS/SSL client certificate store for SSL Client Authentication (2-way SSL).")]
    [Editor(typeof(MultilineStringEditor), typeof(UITypeEditor))]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSLClientCert {
      get { return _SSLClientCert; }
      set {
        _SSLClientCert = value;
        SetValue("SSL Client Cert", value);
      }
    }

    [Category("SSL")]
    [DisplayName("SSL Client Cert Password")]
    [DefaultValue("")]
    [Description("The password for the TLS/SSL client certificate.")]
    [PasswordPropertyText(true)]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSLClientCertPassword {
      get { return _SSLClientCertPassword; }
      set {
        _SSLClientCertPassword = value;
        SetValue("SSL Client Cert Password", value);
      }
    }

    [Category("SSL")]
    [DisplayName("SSL Client Cert Subject")]
    [DefaultValue("*")]
    [Description("The subject of the TLS/SSL client certificate.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSLClientCertSubject {
      get { return _SSLClientCertSubject; }
      set {
        _SSLClientCertSubject = value;
        SetValue("SSL Client Cert Subject", value);
      }
    }

    [Category("SSL")]
    [DisplayName("SSL Client Cert Type")]
    [DefaultValue("")]
    [CandidateValue("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB")]
    [Description("The type of key store containing the TLS/SSL client certificate.")]
    [TypeConverter(typeof(MySQLConnectionStringBuilderConverter))]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSLClientCertType {
      get { return _SSLClientCertType; }
      set {
        _SSLClientCertType = value;
        SetValue("SSL Client Cert Type", value);
      }
    }

    [Category("")]
    [DisplayName("SSL Server Cert")]
    [DefaultValue("")]
    [Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
    [Editor(typeof(MultilineStringEditor), typeof(UITypeEditor))]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string SSLServerCert {
      get { return _SSLServerCert; }
      set {
        _SSLServerCert = value;
        SetValue("SSL Server Cert", value);
      }
    }

    [Category("Schema")]
    [DisplayName("Tables")]
    [DefaultValue("")]
    [Description("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Tables {
      get { return _Tables; }
      set {
        _Tables = value;
        SetValue("Tables", value);
      }
    }

    /// <summary>
    /// `SetValue` stores the integer as text, for example "30", so the base store remains
    /// string-only.
    /// </summary>
    [Category("")]
    [DisplayName("Timeout")]
    [DefaultValue(30)]
    [Description("The value in seconds until the connection timeout error is thrown.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public int Timeout {
      get { return _Timeout; }
      set {
        _Timeout = value;
        SetValue("Timeout", value);
      }
    }

    [Category("")]
    [DisplayName("Use Connection Pooling")]
    [DefaultValue(false)]
    [Description("This property enables connection pooling.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public bool UseConnectionPooling {
      get { return _UseConnectionPooling; }
      set {
        _UseConnectionPooling = value;
        SetValue("Use Connection Pooling", value);
      }
    }

    /// <summary>
    /// The display name "User" is also its space-stripped form; the undocumented list separately
    /// contains "uid" and "username", which do not map to this property.
    /// </summary>
    [MyBrowsable]
    [Category("Authentication")]
    [DisplayName("User")]
    [DefaultValue("")]
    [Description("The user to authenticate when connecting to MySQL.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string User {
      get { return _User; }
      set {
        _User = value;
        SetValue("User", value);
      }
    }

    [Category("SSH")]
    [DisplayName("Use SSH")]
    [DefaultValue(false)]
    [Description("Use SSH.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public bool UseSSH {
      get { return _UseSSH; }
      set {
        _UseSSH = value;
        SetValue("Use SSH", value);
      }
    }

    [Category("Authentication")]
    [DisplayName("Use SSL")]
    [DefaultValue(false)]
    [Description("This field sets whether SSL is enabled.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public bool UseSSL {
      get { return _UseSSL; }
      set {
        _UseSSL = value;
        SetValue("Use SSL", value);
      }
    }

    [Category("Logging")]
    [DisplayName("Verbosity")]
    [DefaultValue("1")]
    [Description("The verbosity level that determines the amount of detail included in the log file.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Verbosity {
      get { return _Verbosity; }
      set {
        _Verbosity = value;
        SetValue("Verbosity", value);
      }
    }

    [Category("Schema")]
    [DisplayName("Views")]
    [DefaultValue("")]
    [Description("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public string Views {
      get { return _Views; }
      set {
        _Views = value;
        SetValue("Views", value);
      }
    }

    /// <summary>
    /// The second boolean setting whose default is true; `Clear` and `Remove` restore
    /// `_ZeroDatesToNull` to true.
    /// </summary>
    [Category("")]
    [DisplayName("Zero Dates To Null")]
    [DefaultValue(true)]
    [Description("Whether or not to return Date and DateTime values consisting of all zeros as NULL.")]
    [RefreshProperties(System.ComponentModel.RefreshProperties.All)]
    public bool ZeroDatesToNull {
      get { return _ZeroDatesToNull; }
      set {
        _ZeroDatesToNull = value;
        SetValue("Zero Dates To Null", value);
      }
    }

    /// <summary>
    /// Every key access, including the base class's parsing, goes through `TryGetValue` and
    /// `TrySetValue`. Key spelling, case and spaces are therefore normalized before a property is
    /// chosen.
    /// </summary>
    public override object this[string key] {
      get {
        object value = null;
        // On a hit, the value keeps its property type, so `this["timeout"]` returns the `int` 30
        // by default, not "30".
        if (TryGetValue(key, out value)) {
          return value;
        } 
        else
        {
          // A key that matches no property, no undocumented name and no "_persist_" prefix throws
          // `ArgumentException` naming the key.
          throw InvalidKeyword(key);
        }

      }
      set {

        // `TrySetValue` returns false for any key it cannot route, including "_persist_" keys that
        // `TryGetValue` does accept. Such a key throws instead of being stored.
        if (!TrySetValue(key, value)) {
          throw InvalidKeyword(key);
        }
      }
    }

    /// <summary>
    /// Empties the base store first, then writes every backing field directly without going through
    /// its setter. As a result, no default is re-added to the base store and `ShouldSerialize`
    /// reports every key as unset.
    /// </summary>
    public override void Clear() {
      base.Clear();
      // Each value here must match the property's `DefaultValue` attribute and the value `Remove`
      // restores for the same key.
      _Characterset = "";
      _ConnectionLifeTime = "0";
      _Database = "";
      _FirewallPassword = "";
      _FirewallPort = "";
      _FirewallServer = "";
      _FirewallType = "NONE";
      _FirewallUser = "";
      _IntegratedSecurity = false;
      _Location = "%APPDATA%\\CData\\MySQL Data Provider\\Schema";
      _Logfile = "";
      _MaxLogFileCount = "";
      _MaxLogFileSize = "100MB";
      _MaxRows = "-1";
      _Other = "";
      _Password = "";
      _PoolIdleTimeout = "";
      _PoolMaxSize = "100";
      _PoolMinSize = "1";
      _PoolWaitTime = "";
      _Port = "3306";
      _QueryPassthrough = true;
      _Readonly = false;
      _ReturnCatalog = false;
      _RTK = "";
      _Server = "";
      _SSHClientCert = "";
      _SSHClientCertPassword = "";
      _SSHClientCertSubject = "*";
      _SSHClientCertType = "";
      _SSHPassword = "";
      _SSHPort = "22";
      _SSHServer = "";
      _SSHServerFingerPrint = "";
      _SSHUser = "";
      _SSLClientCert = "";
      _SSLClientCertPassword = "";
      _SSLClientCertSubject = "*";
      _SSLClientCertType = "";
      _SSLServerCert = "";
      _Tables = "";
      _Timeout = 30;
      _UseConnectionPooling = false;
      _User = "";
      _UseSSH = false;
      _UseSSL = false;
      _Verbosity = "1";
      _Views = "";
      _ZeroDatesToNull = true;
      // Dropping the dictionary discards every undocumented value; `UndocumentedProperties`
      // creates a fresh empty one on the next access.
      _undocumentedProperties = null;
    }

    /// <summary>
    /// Returns the 49 display names, with spaces, in a fixed order. The `ConnectionString` getter
    /// iterates this order, and it drives the order of serialized output.
    /// </summary>
    public override ICollection Keys {
      get {
        // Built only once per instance; a read-only wrapper is returned so callers cannot add to
        // or remove from the cached list.
        if (_validKeyWords == null) {
          List<string> validKeyWords = new List<string>();
          validKeyWords.Add("Characterset");
          validKeyWords.Add("Connection Life Time");
          validKeyWords.Add("Database");
          validKeyWords.Add("Firewall Password");
          validKeyWords.Add("Firewall Port");
          validKeyWords.Add("Firewall Server");
          validKeyWords.Add("Firewall Type");
          validKeyWords.Add("Firewall User");
          validKeyWords.Add("Integrated Security");
          validKeyWords.Add("Location");
          validKeyWords.Add("Logfile");
          validKeyWords.Add("Max Log File Count");
          validKeyWords.Add("Max Log File Size");
          validKeyWords.Add("Max Rows");
          validKeyWords.Add("Other");
          validKeyWords.Add("Password");
          validKeyWords.Add("Pool Idle Timeout");
          validKeyWords.Add("Pool Max Size");
          validKeyWords.Add("Pool Min Size");
          validKeyWords.Add("Pool Wait Time");
          validKeyWords.Add("Port");
          validKeyWords.Add("Query Passthrough");
          validKeyWords.Add("Readonly");
          validKeyWords.Add("Return Catalog");
          validKeyWords.Add("RTK");
          validKeyWords.Add("Server");
          validKeyWords.Add("SSH Client Cert");
          validKeyWords.Add("SSH Client Cert Password");
          validKeyWords.Add("SSH Client Cert Subject");
          validKeyWords.Add("SSH Client Cert Type");
          validKeyWords.Add("SSH Password");
          validKeyWords.Add("SSH Port");
          validKeyWords.Add("SSH Server");
          validKeyWords.Add("SSH Server Finger Print");
          validKeyWords.Add("SSH User");
          validKeyWords.Add("SSL Client Cert");
          validKeyWords.Add("SSL Client Cert Password");
          validKeyWords.Add("SSL Client Cert Subject");
          validKeyWords.Add("SSL Client Cert Type");
          validKeyWords.Add("SSL Server Cert");
          validKeyWords.Add("Tables");
          validKeyWords.Add("Timeout");
          validKeyWords.Add("Use Connection Pooling");
          validKeyWords.Add("User");
          validKeyWords.Add("Use SSH");
          validKeyWords.Add("Use SSL");
          validKeyWords.Add("Verbosity");
          validKeyWords.Add("Views");
          validKeyWords.Add("Zero Dates To Null");
          // The list is copied to an array before wrapping, so the cached collection does not
          // depend on the temporary list.
          _validKeyWords = (new ReadOnlyCollection<string>
           ((string[])(validKeyWords.ToArray())));
        }
        return _validKeyWords;
      }
    }

    /// <summary>
    /// Matches only the spaced display names. For example, "max rows" matches case-insensitively,
    /// but "MaxRows" matches no branch and returns false. On a match, the field is reset only if
    /// `base.Remove` found the key in the base store.
    /// </summary>
    public override bool Remove(string key) {
      // Each branch pairs a key with the same default that `Clear` assigns, so removing a key
      // leaves it in the same state as a fresh instance.
      if (_comparer.Compare(key, "Characterset") == 0) {
        // If the key was never set, `base.Remove` returns false, the field is left as it is, and
        // the method falls through to return false.
        if (base.Remove(key)) {
          _Characterset = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Connection Life Time") == 0) {
        if (base.Remove(key)) {
          _ConnectionLifeTime = "0";
          return true;
        }
      } else if (_comparer.Compare(key, "Database") == 0) {
        if (base.Remove(key)) {
          _Database = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Firewall Password") == 0) {
        if (base.Remove(key)) {
          _FirewallPassword = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Firewall Port") == 0) {
        if (base.Remove(key)) {
          _FirewallPort = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Firewall Server") == 0) {
        if (base.Remove(key)) {
          _FirewallServer = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Firewall Type") == 0) {
        if (base.Remove(key)) {
          _FirewallType = "NONE";
          return true;
        }
      } else if (_comparer.Compare(key, "Firewall User") == 0) {
        if (base.Remove(key)) {
          _FirewallUser = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Integrated Security") == 0) {
        if (base.Remove(key)) {
          _IntegratedSecurity = false;
          return true;
        }
      } else if (_comparer.Compare(key, "Location") == 0) {
        if (base.Remove(key)) {
          _Location = "%APPDATA%\\CData\\MySQL Data Provider\\Schema";
          return true;
        }
      } else if (_comparer.Compare(key, "Logfile") == 0) {
        if (base.Remove(key)) {
          _Logfile = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Max Log File Count") == 0) {
        if (base.Remove(key)) {
          _MaxLogFileCount = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Max Log File Size") == 0) {
        if (base.Remove(key)) {
          _MaxLogFileSize = "100MB";
          return true;
        }
      } else if (_comparer.Compare(key, "Max Rows") == 0) {
        if (base.Remove(key)) {
          _MaxRows = "-1";
          return true;
        }
      } else if (_comparer.Compare(key, "Other") == 0) {
        if (base.Remove(key)) {
          _Other = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Password") == 0) {
        if (base.Remove(key)) {
          _Password = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Pool Idle Timeout") == 0) {
        if (base.Remove(key)) {
          _PoolIdleTimeout = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Pool Max Size") == 0) {
        if (base.Remove(key)) {
          _PoolMaxSize = "100";
          return true;
        }
      } else if (_comparer.Compare(key, "Pool Min Size") == 0) {
        if (base.Remove(key)) {
          _PoolMinSize = "1";
          return true;
        }
      } else if (_comparer.Compare(key, "Pool Wait Time") == 0) {
        if (base.Remove(key)) {
          _PoolWaitTime = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Port") == 0) {
        if (base.Remove(key)) {
          _Port = "3306";
          return true;
        }
      } else if (_comparer.Compare(key, "Query Passthrough") == 0) {
        if (base.Remove(key)) {
          _QueryPassthrough = true;
          return true;
        }
      } else if (_comparer.Compare(key, "Readonly") == 0) {
        if (base.Remove(key)) {
          _Readonly = false;
          return true;
        }
      } else if (_comparer.Compare(key, "Return Catalog") == 0) {
        if (base.Remove(key)) {
          _ReturnCatalog = false;
          return true;
        }
      } else if (_comparer.Compare(key, "RTK") == 0) {
        if (base.Remove(key)) {
          _RTK = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Server") == 0) {
        if (base.Remove(key)) {
          _Server = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSH Client Cert") == 0) {
        if (base.Remove(key)) {
          _SSHClientCert = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSH Client Cert Password") == 0) {
        if (base.Remove(key)) {
          _SSHClientCertPassword = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSH Client Cert Subject") == 0) {
        if (base.Remove(key)) {
          _SSHClientCertSubject = "*";
          return true;
        }
      } else if (_comparer.Compare(key, "SSH Client Cert Type") == 0) {
        if (base.Remove(key)) {
          _SSHClientCertType = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSH Password") == 0) {
        if (base.Remove(key)) {
          _SSHPassword = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSH Port") == 0) {
        if (base.Remove(key)) {
          _SSHPort = "22";
          return true;
        }
      } else if (_comparer.Compare(key, "SSH Server") == 0) {
        if (base.Remove(key)) {
          _SSHServer = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSH Server Finger Print") == 0) {
        if (base.Remove(key)) {
          _SSHServerFingerPrint = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSH User") == 0) {
        if (base.Remove(key)) {
          _SSHUser = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSL Client Cert") == 0) {
        if (base.Remove(key)) {
          _SSLClientCert = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSL Client Cert Password") == 0) {
        if (base.Remove(key)) {
          _SSLClientCertPassword = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSL Client Cert Subject") == 0) {
        if (base.Remove(key)) {
          _SSLClientCertSubject = "*";
          return true;
        }
      } else if (_comparer.Compare(key, "SSL Client Cert Type") == 0) {
        if (base.Remove(key)) {
          _SSLClientCertType = "";
          return true;
        }
      } else if (_comparer.Compare(key, "SSL Server Cert") == 0) {
        if (base.Remove(key)) {
          _SSLServerCert = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Tables") == 0) {
        if (base.Remove(key)) {
          _Tables = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Timeout") == 0) {
        if (base.Remove(key)) {
          _Timeout = 30;
          return true;
        }
      } else if (_comparer.Compare(key, "Use Connection Pooling") == 0) {
        if (base.Remove(key)) {
          _UseConnectionPooling = false;
          return true;
        }
      } else if (_comparer.Compare(key, "User") == 0) {
        if (base.Remove(key)) {
          _User = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Use SSH") == 0) {
        if (base.Remove(key)) {
          _UseSSH = false;
          return true;
        }
      } else if (_comparer.Compare(key, "Use SSL") == 0) {
        if (base.Remove(key)) {
          _UseSSL = false;
          return true;
        }
      } else if (_comparer.Compare(key, "Verbosity") == 0) {
        if (base.Remove(key)) {
          _Verbosity = "1";
          return true;
        }
      } else if (_comparer.Compare(key, "Views") == 0) {
        if (base.Remove(key)) {
          _Views = "";
          return true;
        }
      } else if (_comparer.Compare(key, "Zero Dates To Null") == 0) {
        if (base.Remove(key)) {
          _ZeroDatesToNull = true;
          return true;
        }
      }

      // Undocumented keys and unknown keys reach this line and return false; their dictionary
      // entries are not touched.
      return false;
    }

    /// <summary>
    /// Accepts both the compact name and the spaced display name of each documented key,
    /// case-insensitively. The input keeps its spaces here, so " Port" or "Max  Rows" would miss
    /// the explicit checks.
    /// </summary>
    public override bool ContainsKey(string keyword) {
      if (_comparer.Compare(keyword, "Characterset") == 0
         || _comparer.Compare(keyword, "Characterset") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "ConnectionLifeTime") == 0
         || _comparer.Compare(keyword, "Connection Life Time") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Database") == 0
         || _comparer.Compare(keyword, "Database") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "FirewallPassword") == 0
         || _comparer.Compare(keyword, "Firewall Password") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "FirewallPort") == 0
         || _comparer.Compare(keyword, "Firewall Port") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "FirewallServer") == 0
         || _comparer.Compare(keyword, "Firewall Server") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "FirewallType") == 0
         || _comparer.Compare(keyword, "Firewall Type") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "FirewallUser") == 0
         || _comparer.Compare(keyword, "Firewall User") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "IntegratedSecurity") == 0
         || _comparer.Compare(keyword, "Integrated Security") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Location") == 0
         || _comparer.Compare(keyword, "Location") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Logfile") == 0
         || _comparer.Compare(keyword, "Logfile") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "MaxLogFileCount") == 0
         || _comparer.Compare(keyword, "Max Log File Count") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "MaxLogFileSize") == 0
         || _comparer.Compare(keyword, "Max Log File Size") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "MaxRows") == 0
         || _comparer.Compare(keyword, "Max Rows") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Other") == 0
         || _comparer.Compare(keyword, "Other") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Password") == 0
         || _comparer.Compare(keyword, "Password") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "PoolIdleTimeout") == 0
         || _comparer.Compare(keyword, "Pool Idle Timeout") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "PoolMaxSize") == 0
         || _comparer.Compare(keyword, "Pool Max Size") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "PoolMinSize") == 0
         || _comparer.Compare(keyword, "Pool Min Size") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "PoolWaitTime") == 0
         || _comparer.Compare(keyword, "Pool Wait Time") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Port") == 0
         || _comparer.Compare(keyword, "Port") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "QueryPassthrough") == 0
         || _comparer.Compare(keyword, "Query Passthrough") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Readonly") == 0
         || _comparer.Compare(keyword, "Readonly") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "ReturnCatalog") == 0
         || _comparer.Compare(keyword, "Return Catalog") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "RTK") == 0
         || _comparer.Compare(keyword, "RTK") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Server") == 0
         || _comparer.Compare(keyword, "Server") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSHClientCert") == 0
         || _comparer.Compare(keyword, "SSH Client Cert") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSHClientCertPassword") == 0
         || _comparer.Compare(keyword, "SSH Client Cert Password") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSHClientCertSubject") == 0
         || _comparer.Compare(keyword, "SSH Client Cert Subject") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSHClientCertType") == 0
         || _comparer.Compare(keyword, "SSH Client Cert Type") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSHPassword") == 0
         || _comparer.Compare(keyword, "SSH Password") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSHPort") == 0
         || _comparer.Compare(keyword, "SSH Port") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSHServer") == 0
         || _comparer.Compare(keyword, "SSH Server") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSHServerFingerPrint") == 0
         || _comparer.Compare(keyword, "SSH Server Finger Print") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSHUser") == 0
         || _comparer.Compare(keyword, "SSH User") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSLClientCert") == 0
         || _comparer.Compare(keyword, "SSL Client Cert") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSLClientCertPassword") == 0
         || _comparer.Compare(keyword, "SSL Client Cert Password") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSLClientCertSubject") == 0
         || _comparer.Compare(keyword, "SSL Client Cert Subject") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSLClientCertType") == 0
         || _comparer.Compare(keyword, "SSL Client Cert Type") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "SSLServerCert") == 0
         || _comparer.Compare(keyword, "SSL Server Cert") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Tables") == 0
         || _comparer.Compare(keyword, "Tables") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Timeout") == 0
         || _comparer.Compare(keyword, "Timeout") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "UseConnectionPooling") == 0
         || _comparer.Compare(keyword, "Use Connection Pooling") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "User") == 0
         || _comparer.Compare(keyword, "User") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "UseSSH") == 0
         || _comparer.Compare(keyword, "Use SSH") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "UseSSL") == 0
         || _comparer.Compare(keyword, "Use SSL") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Verbosity") == 0
         || _comparer.Compare(keyword, "Verbosity") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "Views") == 0
         || _comparer.Compare(keyword, "Views") == 0) {
        return true;
      } else if (_comparer.Compare(keyword, "ZeroDatesToNull") == 0
         || _comparer.Compare(keyword, "Zero Dates To Null") == 0) {
        return true;
      }

      // Any other keyword is answered by the base store, which holds only keys written through
      // `SetValue`. Undocumented values are kept in `UndocumentedProperties`, so they are not
      // found here.
      return base.ContainsKey(keyword);
    }

    /// <summary>
    /// Builds the exception without throwing it, so each caller controls where the throw happens.
    /// </summary>
    private Exception InvalidKeyword(string keyword) {
      return new ArgumentException(
        MessageFormatter.Format("Keyword not supported: '{0}'",
                       new object[] { keyword }));
    }

    /// <summary>
    /// Writes to the base store by display name. Null is passed through as null instead of being
    /// converted, and any other value is turned into text with `Convert.ToString` under the current
    /// culture.
    /// </summary>
    private void SetValue(string key, object value) {
      base[key] = (value == null ? null : Convert.ToString(value));
    }

    /// <summary>
    /// Normalizes the key and returns the matching property's current value, typed as the property
    /// is. Keys from the undocumented list and keys starting with "_persist_" also count as found,
    /// even when no value has been stored for them.
    /// </summary>
    public override bool TryGetValue(string key, out object value)
    {
      // Removes every whitespace run and lowercases the result, so "Connection Life Time",
      // "connectionLifeTime" and "connection  life time" all become "connectionlifetime". Every
      // comparison below uses this normalized form.
      key = regex.Replace(key, string.Empty).ToLowerInvariant();
      value = null;
      if (_comparer.Compare(key, "characterset") == 0)
      {
        value = Characterset;
        return true;
      }
      else if (_comparer.Compare(key, "connectionlifetime") == 0)
      {
        value = ConnectionLifeTime;
        return true;
      }
      else if (_comparer.Compare(key, "database") == 0)
      {
        value = Database;
        return true;
      }
      else if (_comparer.Compare(key, "firewallpassword") == 0)
      {
        value = FirewallPassword;
        return true;
      }
      else if (_comparer.Compare(key, "firewallport") == 0)
      {
        value = FirewallPort;
        return true;
      }
      else if (_comparer.Compare(key, "firewallserver") == 0)
      {
        value = FirewallServer;
        return true;
      }
      else if (_comparer.Compare(key, "firewalltype") == 0)
      {
        value = FirewallType;
        return true;
      }
      else if (_comparer.Compare(key, "firewalluser") == 0)
      {
        value = FirewallUser;
        return true;
      }
      else if (_comparer.Compare(key, "integratedsecurity") == 0)
      {
        // Returns the `bool` value itself; callers that need text, such as the `ConnectionString`
        // getter, convert it afterwards.
        value = IntegratedSecurity;
        return true;
      }
      else if (_comparer.Compare(key, "location") == 0)
      {
        value = Location;
        return true;
      }
      else if (_comparer.Compare(key, "logfile") == 0)
      {
        value = Logfile;
        return true;
      }
      else if (_comparer.Compare(key, "maxlogfilecount") == 0)
      {
        value = MaxLogFileCount;
        return true;
      }
      else if (_comparer.Compare(key, "maxlogfilesize") == 0)
      {
        value = MaxLogFileSize;
        return true;
      }
      else if (_comparer.Compare(key, "maxrows") == 0)
      {
        value = MaxRows;
        return true;
      }
      else if (_comparer.Compare(key, "other") == 0)
      {
        value = Other;
        return true;
      }
      else if (_comparer.Compare(key, "password") == 0)
      {
        value = Password;
        return true;
      }
      else if (_comparer.Compare(key, "poolidletimeout") == 0)
      {
        value = PoolIdleTimeout;
        return true;
      }
      else if (_comparer.Compare(key, "poolmaxsize") == 0)
      {
        value = PoolMaxSize;
        return true;
      }
      else if (_comparer.Compare(key, "poolminsize") == 0)
      {
        value = PoolMinSize;
        return true;
      }
      else if (_comparer.Compare(key, "poolwaittime") == 0)
      {
        value = PoolWaitTime;
        return true;
      }
      else if (_comparer.Compare(key, "port") == 0)
      {
        value = Port;
        return true;
      }
      else if (_comparer.Compare(key, "querypassthrough") == 0)
      {
        value = QueryPassthrough;
        return true;
      }
      else if (_comparer.Compare(key, "readonly") == 0)
      {
        value = Readonly;
        return true;
      }
      else if (_comparer.Compare(key, "returncatalog") == 0)
      {
        value = ReturnCatalog;
        return true;
      }
      else if (_comparer.Compare(key, "rtk") == 0)
      {
        value = RTK;
        return true;
      }
      else if (_comparer.Compare(key, "server") == 0)
      {
        value = Server;
        return true;
      }
      else if (_comparer.Compare(key, "sshclientcert") == 0)
      {
        value = SSHClientCert;
        return true;
      }
      else if (_comparer.Compare(key, "sshclientcertpassword") == 0)
      {
        value = SSHClientCertPassword;
        return true;
      }
      else if (_comparer.Compare(key, "sshclientcertsubject") == 0)
      {
        value = SSHClientCertSubject;
        return true;
      }
      else if (_comparer.Compare(key, "sshclientcerttype") == 0)
      {
        value = SSHClientCertType;
        return true;
      }
      else if (_comparer.Compare(key, "sshpassword") == 0)
      {
        value = SSHPassword;
        return true;
      }
      else if (_comparer.Compare(key, "sshport") == 0)
      {
        value = SSHPort;
        return true;
      }
      else if (_comparer.Compare(key, "sshserver") == 0)
      {
        value = SSHServer;
        return true;
      }
      else if (_comparer.Compare(key, "sshserverfingerprint") == 0)
      {
        value = SSHServerFingerPrint;
        return true;
      }
      else if (_comparer.Compare(key, "sshuser") == 0)
      {
        value = SSHUser;
        return true;
      }
      else if (_comparer.Compare(key, "sslclientcert") == 0)
      {
        value = SSLClientCert;
        return true;
      }
      else if (_comparer.Compare(key, "sslclientcertpassword") == 0)
      {
        value = SSLClientCertPassword;
        return true;
      }
      else if (_comparer.Compare(key, "sslclientcertsubject") == 0)
      {
        value = SSLClientCertSubject;
        return true;
      }
      else if (_comparer.Compare(key, "sslclientcerttype") == 0)
      {
        value = SSLClientCertType;
        return true;
      }
      else if (_comparer.Compare(key, "sslservercert") == 0)
      {
        value = SSLServerCert;
        return true;
      }
      else if (_comparer.Compare(key, "tables") == 0)
      {
        value = Tables;
        return true;
      }
      else if (_comparer.Compare(key, "timeout") == 0)
      {
        // Returns the `int` property value, which is 30 after `Clear`.
        value = Timeout;
        return true;
      }
      else if (_comparer.Compare(key, "useconnectionpooling") == 0)
      {
        value = UseConnectionPooling;
        return true;
      }
      else if (_comparer.Compare(key, "user") == 0)
      {
        value = User;
        return true;
      }
      else if (_comparer.Compare(key, "usessh") == 0)
      {
        value = UseSSH;
        return true;
      }
      else if (_comparer.Compare(key, "usessl") == 0)
      {
        value = UseSSL;
        return true;
      }
      else if (_comparer.Compare(key, "verbosity") == 0)
      {
        value = Verbosity;
        return true;
      }
      else if (_comparer.Compare(key, "views") == 0)
      {
        value = Views;
        return true;
      }
      else if (_comparer.Compare(key, "zerodatestonull") == 0)
      {
        value = ZeroDatesToNull;
        return true;
      }
      else if (ProviderUndocumentedPropertyList.Contains(key))
      {
        // Key names in the list are lowercase, and the normalized key is lowercase too, so the
        // case-sensitive `List.Contains` above still matches, for example "Batch Size" becomes
        // "batchsize".
        if (UndocumentedProperties.ContainsKey(key))
        {
          value = UndocumentedProperties[key];
        }
        else
        {
          // A known undocumented key that has not been set still returns true with a null value,
          // so the indexer yields null instead of throwing.
          value = null;
        }
        return true;
      }
      else if (key.StartsWith("_persist_"))
      {
        // Keys with this prefix are read from the same dictionary and report success with null
        // when absent. The comparison uses the lowercased key, so the prefix matches regardless of
        // the caller's casing.
        string persisted;
        // Reading through this property creates the dictionary if `Clear` had dropped it; a
        // missing key leaves `persisted` null.
        UndocumentedProperties.TryGetValue(key, out persisted);
        value = persisted;
        return true;
      }
        
      // Reached only for keys outside all documented names, the undocumented list and the
      // "_persist_" prefix; the indexer turns this into `ArgumentException`.
      return false;
    }

    /// <summary>
    /// Creates the dictionary on first use, so code outside the class can read and write
    /// undocumented values without a null check, even after `Clear`.
    /// </summary>
    internal Dictionary<string, string> UndocumentedProperties
    {
      get {
        if (_undocumentedProperties == null)
        {
          _undocumentedProperties = new Dictionary<string, string>();
        }
        return _undocumentedProperties;
      }
    }

    /// <summary>
    /// Loaded on first use and kept for the instance's lifetime; `Clear` does not reset it.
    /// </summary>
    private List<string> ProviderUndocumentedPropertyList
    {
      get {
        if (_providerUndocumentedPropertyList == null)
        {
          _providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
        }
        return _providerUndocumentedPropertyList;
      }
    }

    /// <summary>
    /// Returns a new list on each call, so each builder instance owns its own copy. Every entry is
    /// lowercase with no spaces, matching the form that `TryGetValue` and `TrySetValue` produce.
    /// </summary>
    private static List<string> GetDefaultUndocumentedPropertyList()
    {
      List<string> keys = new List<string>(new string[] {"allowloadlocalinfile",
"allowlocalinfile",
"allowreadonlycolumnsinupdate",
"autocache",
"batchsize",
"booleanasbit",
"booleancolumnsize",
"cachecommandtimeout",
"cacheconnection",
"cachedriver",
"cachelocation",
"cachemetadata",
"cacheoptions",
"cacheprovider",
"cacheschema",
"cachestatusconnection",
"cachestatusprovider",
"cachetolerance",
"cachetransactionsize",
"callbackurl",
"charset",
"checkpromptmode",
"class",
"clientculture",
"connectionstring",
"connectonopen",
"connecttimeout",
"contentbidiformatstr",
"convertdatetimetogmt",
"culture",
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
"fulltextsearchmode",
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
"oauthtokenleasetime",
"odadriverclass",
"odajndiname",
"odapassword",
"odapropertyconfigid",
"odaurl",
"odauser",
"oemkey",
"offline",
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
"username",
"validatestoredprocedureparameters" } );
// The list order is the order in which the `ConnectionString` getter appends undocumented pairs.
return keys;
    }

    /// <summary>
    /// Normalizes the key as `TryGetValue` does, converts the value to the property's type, and
    /// assigns it through the property setter. That setter also updates the base store, or, for
    /// undocumented keys, stores the text in the dictionary.
    /// </summary>
    private  bool TrySetValue(string key, object value)
    {
      // "Use SSL" and "USESSL" both become "usessl" here, so callers may use either the display or
      // compact spelling.
      key = regex.Replace(key, string.Empty).ToLowerInvariant();
      if (_comparer.Compare(key, "characterset") == 0)
      {
        // `Convert.ToString` turns a null value into an empty string. A null assigned through the
        // indexer therefore stores "" here, unlike a direct property set of null, which stores
        // null.
        Characterset = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "connectionlifetime") == 0)
      {
        ConnectionLifeTime = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "database") == 0)
      {
        Database = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "firewallpassword") == 0)
      {
        FirewallPassword = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "firewallport") == 0)
      {
        FirewallPort = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "firewallserver") == 0)
      {
        FirewallServer = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "firewalltype") == 0)
      {
        FirewallType = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "firewalluser") == 0)
      {
        FirewallUser = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "integratedsecurity") == 0)
      {
        // `Convert.ToBoolean` accepts `bool` values and the strings "True" or "False" in any case;
        // other strings such as "yes" throw `FormatException` before the property changes.
        IntegratedSecurity = Convert.ToBoolean(value);
        return true;
      }
      else if (_comparer.Compare(key, "location") == 0)
      {
        Location = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "logfile") == 0)
      {
        Logfile = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "maxlogfilecount") == 0)
      {
        MaxLogFileCount = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "maxlogfilesize") == 0)
      {
        MaxLogFileSize = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "maxrows") == 0)
      {
        MaxRows = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "other") == 0)
      {
        Other = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "password") == 0)
      {
        Password = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "poolidletimeout") == 0)
      {
        PoolIdleTimeout = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "poolmaxsize") == 0)
      {
        PoolMaxSize = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "poolminsize") == 0)
      {
        PoolMinSize = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "poolwaittime") == 0)
      {
        PoolWaitTime = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "port") == 0)
      {
        Port = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "querypassthrough") == 0)
      {
        QueryPassthrough = Convert.ToBoolean(value);
        return true;
      }
      else if (_comparer.Compare(key, "readonly") == 0)
      {
        Readonly = Convert.ToBoolean(value);
        return true;
      }
      else if (_comparer.Compare(key, "returncatalog") == 0)
      {
        ReturnCatalog = Convert.ToBoolean(value);
        return true;
      }
      else if (_comparer.Compare(key, "rtk") == 0)
      {
        RTK = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "server") == 0)
      {
        Server = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sshclientcert") == 0)
      {
        SSHClientCert = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sshclientcertpassword") == 0)
      {
        SSHClientCertPassword = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sshclientcertsubject") == 0)
      {
        SSHClientCertSubject = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sshclientcerttype") == 0)
      {
        SSHClientCertType = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sshpassword") == 0)
      {
        SSHPassword = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sshport") == 0)
      {
        SSHPort = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sshserver") == 0)
      {
        SSHServer = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sshserverfingerprint") == 0)
      {
        SSHServerFingerPrint = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sshuser") == 0)
      {
        SSHUser = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sslclientcert") == 0)
      {
        SSLClientCert = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sslclientcertpassword") == 0)
      {
        SSLClientCertPassword = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sslclientcertsubject") == 0)
      {
        SSLClientCertSubject = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sslclientcerttype") == 0)
      {
        SSLClientCertType = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "sslservercert") == 0)
      {
        SSLServerCert = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "tables") == 0)
      {
        Tables = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "timeout") == 0)
      {
        // A non-numeric string throws `FormatException`, and a null value becomes 0, so
        // "Timeout=abc" aborts the assignment while a null sets the timeout to 0.
        Timeout = Convert.ToInt32(value);
        return true;
      }
      else if (_comparer.Compare(key, "useconnectionpooling") == 0)
      {
        UseConnectionPooling = Convert.ToBoolean(value);
        return true;
      }
      else if (_comparer.Compare(key, "user") == 0)
      {
        User = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "usessh") == 0)
      {
        UseSSH = Convert.ToBoolean(value);
        return true;
      }
      else if (_comparer.Compare(key, "usessl") == 0)
      {
        UseSSL = Convert.ToBoolean(value);
        return true;
      }
      else if (_comparer.Compare(key, "verbosity") == 0)
      {
        Verbosity = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "views") == 0)
      {
        Views = Convert.ToString(value);
        return true;
      }
      else if (_comparer.Compare(key, "zerodatestonull") == 0)
      {
        ZeroDatesToNull = Convert.ToBoolean(value);
        return true;
      }
      else if (ProviderUndocumentedPropertyList.Contains(key))
      {
        // The dictionary is obtained through `UndocumentedProperties`, so it exists even if
        // `Clear` has just nulled it.
        if (UndocumentedProperties.ContainsKey(key))
        {
          UndocumentedProperties[key] = Convert.ToString(value);
        }
        else
        {
          // Keys are stored in their normalized form, for example "batchsize", which is the form
          // that both the `ConnectionString` getter and `TryGetValue` look up.
          UndocumentedProperties.Add(key, Convert.ToString(value));
        }
        // Undocumented values never reach the base store, so they are emitted only through the
        // list loop in the `ConnectionString` getter.
        return true;
      }

      // A false result makes the indexer setter throw; no field or dictionary entry has been
      // changed at this point.
      return false;
    }
        
    /// <summary>
    /// Matches one or more whitespace characters. Both key normalizers use it to remove all spaces,
    /// tabs and line breaks from a key.
    /// </summary>
    private static readonly Regex regex = new Regex("\\s+");
    
    #endregion
  }
  #endregion
  
}
