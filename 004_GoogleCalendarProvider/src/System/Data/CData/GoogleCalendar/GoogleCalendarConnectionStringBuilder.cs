/*
 * Keeps a typed, editable view of a Google Calendar provider connection string on top of
 * DbConnectionStringBuilder. Every documented setting is held twice: once in a private field that
 * its property reads, and once as text in the base builder's store under its spaced display name,
 * which SetValue writes from the property setter. The indexer normalises string keys by removing
 * whitespace and lower-casing them. TryGetValue and TrySetValue then dispatch each key to one of
 * those properties, or, for a fixed list of extra lower-case keys, to a separate dictionary.
 * Reading ConnectionString rebuilds the text from the stored keys plus those extras, and Clear and
 * Remove restore each field to the same default that its DefaultValue attribute declares.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.ComponentModel;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Common;

using System.Data.CData.GoogleCalendar;
using GoogleCalendarProvider;

namespace System.Data.CData.GoogleCalendar {
  /// <summary>
  /// The class attributes feed design-time tools: the type converter controls how the property grid
  /// presents these settings, and InitiateOAuth is the property selected first. For the same reason
  /// every property carries DisplayName, Category, Description and RefreshProperties.All, the last
  /// making the grid re-read all values after any edit.
  /// </summary>
  [TypeConverterAttribute(typeof(GoogleCalendarConnectionStringBuilderPropertySorter))]
  [DefaultPropertyAttribute("InitiateOAuth")]
  public class GoogleCalendarConnectionStringBuilder : DbConnectionStringBuilder {
	/// <summary>
	/// Starts from an empty string, which goes through the same Clear-then-assign path, so every
	/// field is left at its default.
	/// </summary>
	public GoogleCalendarConnectionStringBuilder() : this("") { }

	/// <summary>
	/// Cached, read-only list of the display names that Keys returns; it is built on first access
	/// and reused for the life of the instance.
	/// </summary>
	private ReadOnlyCollection< string > _validKeyWords = null;
	/// <summary>
	/// Case-insensitive ordinal comparer used for every keyword match below, so "TIMEOUT" and
	/// "timeout" select the same branch. It does not ignore spaces, which is why TryGetValue and
	/// TrySetValue strip whitespace first.
	/// </summary>
	private StringComparer _comparer = StringComparer.OrdinalIgnoreCase;
	/// <summary>
	/// Clear must run before the connection string is assigned. It empties the base store and puts
	/// each typed field at its default, so settings absent from connString keep their defaults
	/// instead of stale values.
	/// </summary>
	public GoogleCalendarConnectionStringBuilder(string connString) : base() {
		Clear();
		// Goes through this class's ConnectionString setter, not the base one, so the text is
		// re-serialised before the base builder sees it.
		ConnectionString = connString;
	}

	/// <summary>
	/// Hides the base property with new, so code holding a plain DbConnectionStringBuilder
	/// reference reaches the base version. Only code typed as this class gets the rebuilt text
	/// below.
	/// </summary>
	public new string ConnectionString {
		get {
			// The getter does not return the base text; it rebuilds it from current values.
			// Documented keys come first, in the order of Keys, and then the extra keys, in list
			// order.
			ConnectionStringWriter tempVar = new ConnectionStringWriter();
			foreach (string key in Keys) {
				// Keys holds spaced names such as "Auto Cache". The lower-case form still matches
				// case-insensitively, and TryGetValue later strips the space to reach the
				// property.
				string lowerCaseKey = key.ToLowerInvariant();
				// Only keys that the base builder reports through ShouldSerialize are written, so
				// a setting never assigned since Clear is left out even though its property has a
				// default. TryGetValue must also accept the key.
				if (ShouldSerialize(lowerCaseKey) && TryGetValue(lowerCaseKey, out object _)) {
					// Values are converted with the invariant culture, so a bool is written as
					// True or False. For AutoCache set to true, the writer's a receives ("auto
					// cache", "True"). A null value is passed as null.
					tempVar.a(lowerCaseKey, this[lowerCaseKey] == null ? null : Convert.ToString(this[lowerCaseKey], System.Globalization.CultureInfo.InvariantCulture));
				}
			}
			// Extra properties never enter the base store. They are kept in UndocumentedProperties
			// and added here, and only those actually set appear, e.g. "batchsize" after Batch
			// Size=50 was assigned.
			foreach (string key in ProviderUndocumentedPropertyList) {
				string lowerCaseKey = key.ToLowerInvariant();
				if (UndocumentedProperties.ContainsKey(lowerCaseKey)) {
					tempVar.a(lowerCaseKey, UndocumentedProperties[lowerCaseKey]);
				}
			}
			return tempVar.Q();
		}
		set {
			// Null or empty input skips re-serialising and is handed straight to the base builder.
			if (string.IsNullOrEmpty(value)) {
				base.ConnectionString = value;
				return;
			}
			// Parses the incoming text and passes the Value and Hint of each result of B to a
			// writer until B returns null. The result is a re-serialised string rather than the
			// raw input.
			ConnectionStringParser tempVar = new ConnectionStringParser(value);
			NameValueHint tempVar2;
			ConnectionStringWriter tempVar3 = new ConnectionStringWriter();
			while ((tempVar2 = tempVar.B()) != null) {
				tempVar3.a(tempVar2.Value, tempVar2.Hint);
			}
			// Only the re-serialised text reaches the base builder, never the raw value.
			base.ConnectionString = tempVar3.Q();
		}
	}
	/// <summary>
	/// Every documented setting follows this pattern: a private field read by the getter, and a
	/// setter that updates the field and mirrors the value into the base store under the
	/// DisplayName text. Adding or renaming a setting means keeping several things in step: the
	/// DisplayName, the SetValue key, the Keys entry, the DefaultValue, the defaults in Clear and
	/// Remove, and the compact lower-case name in TryGetValue, TrySetValue and ContainsKey.
	/// </summary>
	private bool _AutoCache;
	[DisplayName("Auto Cache")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .")]
	public bool AutoCache {
		get { return _AutoCache;  }
		set
		{ 
			// Field first, then the base store. The getter reads only the field, while
			// ConnectionString reads the base store through ShouldSerialize, so both must change
			// together.
			_AutoCache = value;
			// The bool is stored through SetValue as the text True or False.
			SetValue("Auto Cache", value);
		}
	}

	/// <summary>
	/// Empty string is the default here and in Clear. An explicitly assigned "" is still written to
	/// the base store through SetValue.
	/// </summary>
	private string _CacheConnection;
	[DisplayName("Cache Connection")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.")]
	public string CacheConnection {
		get { return _CacheConnection;  }
		set
		{ 
			_CacheConnection = value;
			SetValue("Cache Connection", value);
		}
	}

	/// <summary>
	/// The default keeps %APPDATA% unexpanded. Nothing in this class resolves the variable, so the
	/// getter and ConnectionString return the literal text.
	/// </summary>
	private string _CacheLocation;
	[DisplayName("Cache Location")]
	[DefaultValue("%APPDATA%\\CData\\GoogleCalendar Data Provider")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("Specifies the path to the cache when caching to a file.")]
	public string CacheLocation {
		get { return _CacheLocation;  }
		set
		{ 
			_CacheLocation = value;
			SetValue("Cache Location", value);
		}
	}

	/// <summary>
	/// Bool flag that defaults to false. Clear and Remove both put it back to false.
	/// </summary>
	private bool _CacheMetadata;
	[DisplayName("Cache Metadata")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("This property determines whether or not to cache the table metadata to a file store.")]
	public bool CacheMetadata {
		get { return _CacheMetadata;  }
		set
		{ 
			_CacheMetadata = value;
			SetValue("Cache Metadata", value);
		}
	}

	/// <summary>
	/// Empty by default; the setter stores whatever name is given, unchecked.
	/// </summary>
	private string _CacheProvider;
	[DisplayName("Cache Provider")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("The name of the provider to be used to cache data.")]
	public string CacheProvider {
		get { return _CacheProvider;  }
		set
		{ 
			_CacheProvider = value;
			SetValue("Cache Provider", value);
		}
	}

	/// <summary>
	/// Although it holds seconds, CacheTolerance is a string, so "abc" is accepted and stored as
	/// is, with no numeric check in this class. The same holds for other numeric-looking settings
	/// such as ConnectionLifeTime, MaxRows and the pool sizes.
	/// </summary>
	private string _CacheTolerance;
	[DisplayName("Cache Tolerance")]
	[DefaultValue("600")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("The tolerance for stale data in the cache specified in seconds when using AutoCache .")]
	public string CacheTolerance {
		get { return _CacheTolerance;  }
		set
		{ 
			_CacheTolerance = value;
			SetValue("Cache Tolerance", value);
		}
	}

	/// <summary>
	/// The default "0" is the same text that Clear and Remove restore.
	/// </summary>
	private string _ConnectionLifeTime;
	[DisplayName("Connection Life Time")]
	[DefaultValue("0")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.")]
	public string ConnectionLifeTime {
		get { return _ConnectionLifeTime;  }
		set
		{ 
			_ConnectionLifeTime = value;
			SetValue("Connection Life Time", value);
		}
	}

	/// <summary>
	/// PasswordPropertyText makes the property grid mask the value. The plain text is still kept in
	/// the field and the base store, and ConnectionString writes it out.
	/// </summary>
	private string _FirewallPassword;
	[DisplayName("Firewall Password")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[PasswordPropertyTextAttribute(true)]
	[Category("Firewall")]
	[Description("A password used to authenticate to a proxy-based firewall.")]
	public string FirewallPassword {
		get { return _FirewallPassword;  }
		set
		{ 
			_FirewallPassword = value;
			SetValue("Firewall Password", value);
		}
	}

	/// <summary>
	/// The port is a string with an empty default; no range check happens here.
	/// </summary>
	private string _FirewallPort;
	[DisplayName("Firewall Port")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Firewall")]
	[Description("The TCP port for a proxy-based firewall.")]
	public string FirewallPort {
		get { return _FirewallPort;  }
		set
		{ 
			_FirewallPort = value;
			SetValue("Firewall Port", value);
		}
	}

	private string _FirewallServer;
	[DisplayName("Firewall Server")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Firewall")]
	[Description("The name or IP address of a proxy-based firewall.")]
	public string FirewallServer {
		get { return _FirewallServer;  }
		set
		{ 
			_FirewallServer = value;
			SetValue("Firewall Server", value);
		}
	}

	/// <summary>
	/// The CandidateValue list and the converter serve the property grid. The setter itself accepts
	/// any string, so a value outside NONE,TUNNEL,SOCKS4,SOCKS5 is stored unchanged.
	/// </summary>
	private string _FirewallType;
	[CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
	[TypeConverter(typeof(GoogleCalendarConnectionStringBuilderConverter))]
	[DisplayName("Firewall Type")]
	[DefaultValue("NONE")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Firewall")]
	[Description("The protocol used by a proxy-based firewall.")]
	public string FirewallType {
		get { return _FirewallType;  }
		set
		{ 
			_FirewallType = value;
			SetValue("Firewall Type", value);
		}
	}

	private string _FirewallUser;
	[DisplayName("Firewall User")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Firewall")]
	[Description("The user name to use to authenticate with a proxy-based firewall.")]
	public string FirewallUser {
		get { return _FirewallUser;  }
		set
		{ 
			_FirewallUser = value;
			SetValue("Firewall User", value);
		}
	}

	/// <summary>
	/// Named by the class's DefaultProperty attribute. Like the other candidate-list settings, its
	/// setter does not check the value against OFF,GETANDREFRESH,REFRESH.
	/// </summary>
	private string _InitiateOAuth;
	[CandidateValue("OFF,GETANDREFRESH,REFRESH")]
	[TypeConverter(typeof(GoogleCalendarConnectionStringBuilderConverter))]
	[DisplayName("Initiate OAuth")]
	[DefaultValue("OFF")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("OAuth")]
	[Description("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.")]
	public string InitiateOAuth {
		get { return _InitiateOAuth;  }
		set
		{ 
			_InitiateOAuth = value;
			SetValue("Initiate OAuth", value);
		}
	}

	/// <summary>
	/// The FolderSelector editor only affects the design-time grid. The stored value is a plain
	/// path string with the same unexpanded %APPDATA% default as CacheLocation.
	/// </summary>
	private string _Location;
	[DisplayName("Location")]
	[DefaultValue("%APPDATA%\\CData\\GoogleCalendar Data Provider\\Schema")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Schema")]
	[EditorAttribute(typeof(FolderSelector), typeof(System.Drawing.Design.UITypeEditor))]
	[Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
	public string Location {
		get { return _Location;  }
		set
		{ 
			_Location = value;
			SetValue("Location", value);
		}
	}

	/// <summary>
	/// The FileSelector editor only shapes design-time editing; the value is kept as a plain string
	/// with an empty default.
	/// </summary>
	private string _Logfile;
	[DisplayName("Logfile")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[EditorAttribute(typeof(FileSelector), typeof(System.Drawing.Design.UITypeEditor))]
	[Category("Logging")]
	[Description("A path to the log file.")]
	public string Logfile {
		get { return _Logfile;  }
		set
		{ 
			_Logfile = value;
			SetValue("Logfile", value);
		}
	}

	/// <summary>
	/// The default is empty, unlike MaxLogFileSize; Clear and Remove restore that empty text.
	/// </summary>
	private string _MaxLogFileCount;
	[DisplayName("Max Log File Count")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Logging")]
	[Description("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.")]
	public string MaxLogFileCount {
		get { return _MaxLogFileCount;  }
		set
		{ 
			_MaxLogFileCount = value;
			SetValue("Max Log File Count", value);
		}
	}

	/// <summary>
	/// Size is kept as text such as "100MB"; nothing in this class parses it into bytes.
	/// </summary>
	private string _MaxLogFileSize;
	[DisplayName("Max Log File Size")]
	[DefaultValue("100MB")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Logging")]
	[Description("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
	public string MaxLogFileSize {
		get { return _MaxLogFileSize;  }
		set
		{ 
			_MaxLogFileSize = value;
			SetValue("Max Log File Size", value);
		}
	}

	/// <summary>
	/// The default "-1" is a string, and Clear and Remove restore the same text.
	/// </summary>
	private string _MaxRows;
	[DisplayName("Max Rows")]
	[DefaultValue("-1")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.")]
	public string MaxRows {
		get { return _MaxRows;  }
		set
		{ 
			_MaxRows = value;
			SetValue("Max Rows", value);
		}
	}

	/// <summary>
	/// The extra MyBrowsable attribute is the only difference from its neighbours; storage and
	/// lookup follow the same pattern.
	/// </summary>
	private string _OAuthAccessToken;
	[DisplayName("OAuth Access Token")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[MyBrowsable]
	[Category("OAuth")]
	[Description("The access token for connecting using OAuth.")]
	public string OAuthAccessToken {
		get { return _OAuthAccessToken;  }
		set
		{ 
			_OAuthAccessToken = value;
			SetValue("OAuth Access Token", value);
		}
	}

	private string _OAuthClientId;
	[DisplayName("OAuth Client Id")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("OAuth")]
	[Description("The client ID assigned when you register your application with an OAuth authorization server.")]
	public string OAuthClientId {
		get { return _OAuthClientId;  }
		set
		{ 
			_OAuthClientId = value;
			SetValue("OAuth Client Id", value);
		}
	}

	private string _OAuthClientSecret;
	[DisplayName("OAuth Client Secret")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("OAuth")]
	[Description("The client secret assigned when you register your application with an OAuth authorization server.")]
	public string OAuthClientSecret {
		get { return _OAuthClientSecret;  }
		set
		{ 
			_OAuthClientSecret = value;
			SetValue("OAuth Client Secret", value);
		}
	}

	/// <summary>
	/// The multiline editor lets the grid accept text spanning several lines; the setter stores it
	/// unchanged as one string.
	/// </summary>
	private string _OAuthJWTCert;
	[DisplayName("OAuth JWT Cert")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[EditorAttribute(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
	[Category("JWTOAuth")]
	[Description("The JWT Certificate store.")]
	public string OAuthJWTCert {
		get { return _OAuthJWTCert;  }
		set
		{ 
			_OAuthJWTCert = value;
			SetValue("OAuth JWT Cert", value);
		}
	}

	/// <summary>
	/// Masked in the grid by PasswordPropertyText, but stored and serialized as plain text like the
	/// other settings.
	/// </summary>
	private string _OAuthJWTCertPassword;
	[DisplayName("OAuth JWT Cert Password")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[PasswordPropertyTextAttribute(true)]
	[Category("JWTOAuth")]
	[Description("The password for the OAuth JWT certificate.")]
	public string OAuthJWTCertPassword {
		get { return _OAuthJWTCertPassword;  }
		set
		{ 
			_OAuthJWTCertPassword = value;
			SetValue("OAuth JWT Cert Password", value);
		}
	}

	/// <summary>
	/// The default is "*", one of the few non-empty defaults. Clear and Remove must keep restoring
	/// that same text.
	/// </summary>
	private string _OAuthJWTCertSubject;
	[DisplayName("OAuth JWT Cert Subject")]
	[DefaultValue("*")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("JWTOAuth")]
	[Description("The subject of the OAuth JWT certificate.")]
	public string OAuthJWTCertSubject {
		get { return _OAuthJWTCertSubject;  }
		set
		{ 
			_OAuthJWTCertSubject = value;
			SetValue("OAuth JWT Cert Subject", value);
		}
	}

	/// <summary>
	/// The default is empty, and the setter stores any string, whether or not it appears in the
	/// CandidateValue list.
	/// </summary>
	private string _OAuthJWTCertType;
	[CandidateValue("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB")]
	[TypeConverter(typeof(GoogleCalendarConnectionStringBuilderConverter))]
	[DisplayName("OAuth JWT Cert Type")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("JWTOAuth")]
	[Description("The type of key store containing the JWT Certificate.")]
	public string OAuthJWTCertType {
		get { return _OAuthJWTCertType;  }
		set
		{ 
			_OAuthJWTCertType = value;
			SetValue("OAuth JWT Cert Type", value);
		}
	}

	private string _OAuthJWTIssuer;
	[DisplayName("OAuth JWT Issuer")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("JWTOAuth")]
	[Description("The issuer of the Java Web Token.")]
	public string OAuthJWTIssuer {
		get { return _OAuthJWTIssuer;  }
		set
		{ 
			_OAuthJWTIssuer = value;
			SetValue("OAuth JWT Issuer", value);
		}
	}

	private string _OAuthJWTSubject;
	[DisplayName("OAuth JWT Subject")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("JWTOAuth")]
	[Description("The user subject for which the application is requesting delegated access.")]
	public string OAuthJWTSubject {
		get { return _OAuthJWTSubject;  }
		set
		{ 
			_OAuthJWTSubject = value;
			SetValue("OAuth JWT Subject", value);
		}
	}

	private string _OAuthRefreshToken;
	[DisplayName("OAuth Refresh Token")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("OAuth")]
	[Description("The OAuth refresh token for the corresponding OAuth access token.")]
	public string OAuthRefreshToken {
		get { return _OAuthRefreshToken;  }
		set
		{ 
			_OAuthRefreshToken = value;
			SetValue("OAuth Refresh Token", value);
		}
	}

	/// <summary>
	/// The default path stays unexpanded like the other %APPDATA% settings, and any value given is
	/// stored verbatim.
	/// </summary>
	private string _OAuthSettingsLocation;
	[DisplayName("OAuth Settings Location")]
	[DefaultValue("%APPDATA%\\CData\\GoogleCalendar Data Provider\\OAuthSettings.txt")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("OAuth")]
	[Description("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.")]
	public string OAuthSettingsLocation {
		get { return _OAuthSettingsLocation;  }
		set
		{ 
			_OAuthSettingsLocation = value;
			SetValue("OAuth Settings Location", value);
		}
	}

	private string _OAuthVerifier;
	[DisplayName("OAuth Verifier")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("OAuth")]
	[Description("The verifier code returned from the OAuth authorization URL.")]
	public string OAuthVerifier {
		get { return _OAuthVerifier;  }
		set
		{ 
			_OAuthVerifier = value;
			SetValue("OAuth Verifier", value);
		}
	}

	/// <summary>
	/// Bool setting. TrySetValue converts with Convert.ToBoolean, so "true" or "False" work, a null
	/// value gives false, and text such as "yes" or "1" throws FormatException.
	/// </summary>
	private bool _Offline;
	[DisplayName("Offline")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("Use offline mode to get the data from the cache instead of the live source.")]
	public bool Offline {
		get { return _Offline;  }
		set
		{ 
			_Offline = value;
			SetValue("Offline", value);
		}
	}

	/// <summary>
	/// A single free-form string; this class does not split it into further settings.
	/// </summary>
	private string _Other;
	[DisplayName("Other")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("These hidden properties are used only in specific use cases.")]
	public string Other {
		get { return _Other;  }
		set
		{ 
			_Other = value;
			SetValue("Other", value);
		}
	}

	private string _PoolIdleTimeout;
	[DisplayName("Pool Idle Timeout")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("The allowed idle time for a connection before it is closed.")]
	public string PoolIdleTimeout {
		get { return _PoolIdleTimeout;  }
		set
		{ 
			_PoolIdleTimeout = value;
			SetValue("Pool Idle Timeout", value);
		}
	}

	/// <summary>
	/// Pool Max Size defaults to "100" and Pool Min Size to "1". Both are strings, and nothing here
	/// compares the two.
	/// </summary>
	private string _PoolMaxSize;
	[DisplayName("Pool Max Size")]
	[DefaultValue("100")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("The maximum connections in the pool.")]
	public string PoolMaxSize {
		get { return _PoolMaxSize;  }
		set
		{ 
			_PoolMaxSize = value;
			SetValue("Pool Max Size", value);
		}
	}

	private string _PoolMinSize;
	[DisplayName("Pool Min Size")]
	[DefaultValue("1")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("The minimum number of connections in the pool.")]
	public string PoolMinSize {
		get { return _PoolMinSize;  }
		set
		{ 
			_PoolMinSize = value;
			SetValue("Pool Min Size", value);
		}
	}

	private string _PoolWaitTime;
	[DisplayName("Pool Wait Time")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("The max seconds to wait for an available connection.")]
	public string PoolWaitTime {
		get { return _PoolWaitTime;  }
		set
		{ 
			_PoolWaitTime = value;
			SetValue("Pool Wait Time", value);
		}
	}

	/// <summary>
	/// Clear and Remove restore the default "BASIC"; the setter accepts any string.
	/// </summary>
	private string _ProxyAuthScheme;
	[CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]
	[TypeConverter(typeof(GoogleCalendarConnectionStringBuilderConverter))]
	[DisplayName("Proxy Auth Scheme")]
	[DefaultValue("BASIC")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("The authentication type to use to authenticate to the ProxyServer proxy.")]
	public string ProxyAuthScheme {
		get { return _ProxyAuthScheme;  }
		set
		{ 
			_ProxyAuthScheme = value;
			SetValue("Proxy Auth Scheme", value);
		}
	}

	/// <summary>
	/// One of only two bool settings whose default is true, the other being SupportEnhancedSQL.
	/// Clear and Remove set it back to true, not false.
	/// </summary>
	private bool _ProxyAutoDetect;
	[DisplayName("Proxy Auto Detect")]
	[DefaultValue(true)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.")]
	public bool ProxyAutoDetect {
		get { return _ProxyAutoDetect;  }
		set
		{ 
			_ProxyAutoDetect = value;
			SetValue("Proxy Auto Detect", value);
		}
	}

	private string _ProxyExceptions;
	[DisplayName("Proxy Exceptions")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .")]
	public string ProxyExceptions {
		get { return _ProxyExceptions;  }
		set
		{ 
			_ProxyExceptions = value;
			SetValue("Proxy Exceptions", value);
		}
	}

	/// <summary>
	/// Masked in the grid, yet written into the base store and the rebuilt connection string as
	/// plain text.
	/// </summary>
	private string _ProxyPassword;
	[DisplayName("Proxy Password")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[PasswordPropertyTextAttribute(true)]
	[Category("Proxy")]
	[Description("A password to be used to authenticate to the ProxyServer proxy.")]
	public string ProxyPassword {
		get { return _ProxyPassword;  }
		set
		{ 
			_ProxyPassword = value;
			SetValue("Proxy Password", value);
		}
	}

	private string _ProxyPort;
	[DisplayName("Proxy Port")]
	[DefaultValue("80")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("The TCP port the ProxyServer proxy is running on.")]
	public string ProxyPort {
		get { return _ProxyPort;  }
		set
		{ 
			_ProxyPort = value;
			SetValue("Proxy Port", value);
		}
	}

	private string _ProxyServer;
	[DisplayName("Proxy Server")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("The hostname or IP address of a proxy to route HTTP traffic through.")]
	public string ProxyServer {
		get { return _ProxyServer;  }
		set
		{ 
			_ProxyServer = value;
			SetValue("Proxy Server", value);
		}
	}

	private string _ProxySSLType;
	[CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
	[TypeConverter(typeof(GoogleCalendarConnectionStringBuilderConverter))]
	[DisplayName("Proxy SSL Type")]
	[DefaultValue("AUTO")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("The SSL type to use when connecting to the ProxyServer proxy.")]
	public string ProxySSLType {
		get { return _ProxySSLType;  }
		set
		{ 
			_ProxySSLType = value;
			SetValue("Proxy SSL Type", value);
		}
	}

	private string _ProxyUser;
	[DisplayName("Proxy User")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("A user name to be used to authenticate to the ProxyServer proxy.")]
	public string ProxyUser {
		get { return _ProxyUser;  }
		set
		{ 
			_ProxyUser = value;
			SetValue("Proxy User", value);
		}
	}

	private string _PseudoColumns;
	[DisplayName("Pseudo Columns")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("This property indicates whether or not to include pseudo columns as columns to the table.")]
	public string PseudoColumns {
		get { return _PseudoColumns;  }
		set
		{ 
			_PseudoColumns = value;
			SetValue("Pseudo Columns", value);
		}
	}

	/// <summary>
	/// A plain flag here; nothing in this class acts on it beyond storing it.
	/// </summary>
	private bool _Readonly;
	[DisplayName("Readonly")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("You can use this property to enforce read-only access to Google Calendar from the provider.")]
	public bool Readonly {
		get { return _Readonly;  }
		set
		{ 
			_Readonly = value;
			SetValue("Readonly", value);
		}
	}

	private string _RTK;
	[DisplayName("RTK")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("The runtime key used for licensing.")]
	public string RTK {
		get { return _RTK;  }
		set
		{ 
			_RTK = value;
			SetValue("RTK", value);
		}
	}

	/// <summary>
	/// Edited in the grid with a multiline editor, so a certificate pasted over several lines is
	/// kept as one string.
	/// </summary>
	private string _SSLServerCert;
	[DisplayName("SSL Server Cert")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[EditorAttribute(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
	[Category("")]
	[Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
	public string SSLServerCert {
		get { return _SSLServerCert;  }
		set
		{ 
			_SSLServerCert = value;
			SetValue("SSL Server Cert", value);
		}
	}

	/// <summary>
	/// Defaults to true, so after Clear or Remove it is enabled.
	/// </summary>
	private bool _SupportEnhancedSQL;
	[DisplayName("Support Enhanced SQL")]
	[DefaultValue(true)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.")]
	public bool SupportEnhancedSQL {
		get { return _SupportEnhancedSQL;  }
		set
		{ 
			_SupportEnhancedSQL = value;
			SetValue("Support Enhanced SQL", value);
		}
	}

	/// <summary>
	/// A list such as TableA,TableB is kept as one string; no splitting happens in this class.
	/// </summary>
	private string _Tables;
	[DisplayName("Tables")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Schema")]
	[Description("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.")]
	public string Tables {
		get { return _Tables;  }
		set
		{ 
			_Tables = value;
			SetValue("Tables", value);
		}
	}

	/// <summary>
	/// Keeps "60" as its default text; any string is accepted.
	/// </summary>
	private string _Timeout;
	[DisplayName("Timeout")]
	[DefaultValue("60")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
	public string Timeout {
		get { return _Timeout;  }
		set
		{ 
			_Timeout = value;
			SetValue("Timeout", value);
		}
	}

	/// <summary>
	/// Bool flag that defaults to false and is stored in the base store as True or False text.
	/// </summary>
	private bool _UseConnectionPooling;
	[DisplayName("Use Connection Pooling")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("")]
	[Description("This property enables connection pooling.")]
	public bool UseConnectionPooling {
		get { return _UseConnectionPooling;  }
		set
		{ 
			_UseConnectionPooling = value;
			SetValue("Use Connection Pooling", value);
		}
	}

	/// <summary>
	/// The default text is "1"; no level range is enforced here.
	/// </summary>
	private string _Verbosity;
	[DisplayName("Verbosity")]
	[DefaultValue("1")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Logging")]
	[Description("The verbosity level that determines the amount of detail included in the log file.")]
	public string Verbosity {
		get { return _Verbosity;  }
		set
		{ 
			_Verbosity = value;
			SetValue("Verbosity", value);
		}
	}

	/// <summary>
	/// Like Tables, a comma list kept as a single string.
	/// </summary>
	private string _Views;
	[DisplayName("Views")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Schema")]
	[Description("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.")]
	public string Views {
		get { return _Views;  }
		set
		{ 
			_Views = value;
			SetValue("Views", value);
		}
	}

	/// <summary>
	/// Indexer for string keys. Reads and writes go through TryGetValue and TrySetValue, so any
	/// spacing or casing of a known name works. Unknown keys throw the ArgumentException from
	/// InvalidKeyword instead of returning null.
	/// </summary>
	public override object this[string key] {
		get {
			object value = null;
			// For an extra key that was never set, TryGetValue still succeeds, so the getter
			// returns null rather than throwing.
			if (TryGetValue(key, out value)) {
				return value;
			}
			else {
				throw InvalidKeyword(key);
			}
		}
		// Conversion errors from TrySetValue propagate unchanged, such as FormatException for a
		// bool given "maybe". Only an unrecognised key turns into the keyword exception.
		set { if (!TrySetValue(key, value)) { throw InvalidKeyword(key); } }
	}

	/// <summary>
	/// Resets the builder. It empties the base store, puts every field back to the default named in
	/// its DefaultValue attribute, and discards the extra-property dictionary.
	/// </summary>
	public override void Clear() {
		// The base store is emptied first. The field assignments below bypass the setters, so they
		// do not add keys back to the store.
		base.Clear();
		_AutoCache = false;
		_CacheConnection = "";
		_CacheLocation = "%APPDATA%\\CData\\GoogleCalendar Data Provider";
		_CacheMetadata = false;
		_CacheProvider = "";
		_CacheTolerance = "600";
		_ConnectionLifeTime = "0";
		_FirewallPassword = "";
		_FirewallPort = "";
		_FirewallServer = "";
		_FirewallType = "NONE";
		_FirewallUser = "";
		_InitiateOAuth = "OFF";
		_Location = "%APPDATA%\\CData\\GoogleCalendar Data Provider\\Schema";
		_Logfile = "";
		_MaxLogFileCount = "";
		_MaxLogFileSize = "100MB";
		_MaxRows = "-1";
		_OAuthAccessToken = "";
		_OAuthClientId = "";
		_OAuthClientSecret = "";
		_OAuthJWTCert = "";
		_OAuthJWTCertPassword = "";
		_OAuthJWTCertSubject = "*";
		_OAuthJWTCertType = "";
		_OAuthJWTIssuer = "";
		_OAuthJWTSubject = "";
		_OAuthRefreshToken = "";
		_OAuthSettingsLocation = "%APPDATA%\\CData\\GoogleCalendar Data Provider\\OAuthSettings.txt";
		_OAuthVerifier = "";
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
		_SSLServerCert = "";
		_SupportEnhancedSQL = true;
		_Tables = "";
		_Timeout = "60";
		_UseConnectionPooling = false;
		_Verbosity = "1";
		_Views = "";
		// Setting the dictionary to null drops all extra properties; UndocumentedProperties
		// creates a fresh empty one on next access.
		_undocumentedProperties = null;
	}

	/// <summary>
	/// Returns the display names of the documented settings only. Extra properties are never
	/// listed, which is why the ConnectionString getter walks them separately.
	/// </summary>
	public override ICollection Keys {
		get {
			// Built once per instance and then cached. The order here is the order in which
			// ConnectionString emits the documented settings.
			if (_validKeyWords == null) {
				List<string> kwl = new List<string>();
				kwl.Add("Auto Cache");
				kwl.Add("Cache Connection");
				kwl.Add("Cache Location");
				kwl.Add("Cache Metadata");
				kwl.Add("Cache Provider");
				kwl.Add("Cache Tolerance");
				kwl.Add("Connection Life Time");
				kwl.Add("Firewall Password");
				kwl.Add("Firewall Port");
				kwl.Add("Firewall Server");
				kwl.Add("Firewall Type");
				kwl.Add("Firewall User");
				kwl.Add("Initiate OAuth");
				kwl.Add("Location");
				kwl.Add("Logfile");
				kwl.Add("Max Log File Count");
				kwl.Add("Max Log File Size");
				kwl.Add("Max Rows");
				kwl.Add("OAuth Access Token");
				kwl.Add("OAuth Client Id");
				kwl.Add("OAuth Client Secret");
				kwl.Add("OAuth JWT Cert");
				kwl.Add("OAuth JWT Cert Password");
				kwl.Add("OAuth JWT Cert Subject");
				kwl.Add("OAuth JWT Cert Type");
				kwl.Add("OAuth JWT Issuer");
				kwl.Add("OAuth JWT Subject");
				kwl.Add("OAuth Refresh Token");
				kwl.Add("OAuth Settings Location");
				kwl.Add("OAuth Verifier");
				kwl.Add("Offline");
				kwl.Add("Other");
				kwl.Add("Pool Idle Timeout");
				kwl.Add("Pool Max Size");
				kwl.Add("Pool Min Size");
				kwl.Add("Pool Wait Time");
				kwl.Add("Proxy Auth Scheme");
				kwl.Add("Proxy Auto Detect");
				kwl.Add("Proxy Exceptions");
				kwl.Add("Proxy Password");
				kwl.Add("Proxy Port");
				kwl.Add("Proxy Server");
				kwl.Add("Proxy SSL Type");
				kwl.Add("Proxy User");
				kwl.Add("Pseudo Columns");
				kwl.Add("Readonly");
				kwl.Add("RTK");
				kwl.Add("SSL Server Cert");
				kwl.Add("Support Enhanced SQL");
				kwl.Add("Tables");
				kwl.Add("Timeout");
				kwl.Add("Use Connection Pooling");
				kwl.Add("Verbosity");
				kwl.Add("Views");
				// The array is wrapped in a ReadOnlyCollection, so callers cannot add or remove
				// names.
				_validKeyWords = new ReadOnlyCollection<string>(kwl.ToArray());
			}
			return _validKeyWords;
		}
	}

	/// <summary>
	/// Removes a setting from the base store and, only if that succeeds, resets its field to the
	/// default. Matching uses the spaced display name and ignores case but not spaces, so "auto
	/// cache" matches and "AutoCache" does not.
	/// </summary>
	public override bool Remove(string key)
	{
		// base.Remove runs only after the name matches. For a matching name that was never set, it
		// returns false and leaves the field as is; the remaining branches then fail and the
		// method returns false.
		if (_comparer.Compare(key, "Auto Cache") == 0 &&
			base.Remove(key)) {

			_AutoCache = false;
			return true;
		}
		else if (_comparer.Compare(key, "Cache Connection") == 0 &&
			base.Remove(key)) {

			_CacheConnection = "";
			return true;
		}
		else if (_comparer.Compare(key, "Cache Location") == 0 &&
			base.Remove(key)) {

			_CacheLocation = "%APPDATA%\\CData\\GoogleCalendar Data Provider";
			return true;
		}
		else if (_comparer.Compare(key, "Cache Metadata") == 0 &&
			base.Remove(key)) {

			_CacheMetadata = false;
			return true;
		}
		else if (_comparer.Compare(key, "Cache Provider") == 0 &&
			base.Remove(key)) {

			_CacheProvider = "";
			return true;
		}
		else if (_comparer.Compare(key, "Cache Tolerance") == 0 &&
			base.Remove(key)) {

			_CacheTolerance = "600";
			return true;
		}
		else if (_comparer.Compare(key, "Connection Life Time") == 0 &&
			base.Remove(key)) {

			_ConnectionLifeTime = "0";
			return true;
		}
		else if (_comparer.Compare(key, "Firewall Password") == 0 &&
			base.Remove(key)) {

			_FirewallPassword = "";
			return true;
		}
		else if (_comparer.Compare(key, "Firewall Port") == 0 &&
			base.Remove(key)) {

			_FirewallPort = "";
			return true;
		}
		else if (_comparer.Compare(key, "Firewall Server") == 0 &&
			base.Remove(key)) {

			_FirewallServer = "";
			return true;
		}
		else if (_comparer.Compare(key, "Firewall Type") == 0 &&
			base.Remove(key)) {

			_FirewallType = "NONE";
			return true;
		}
		else if (_comparer.Compare(key, "Firewall User") == 0 &&
			base.Remove(key)) {

			_FirewallUser = "";
			return true;
		}
		else if (_comparer.Compare(key, "Initiate OAuth") == 0 &&
			base.Remove(key)) {

			_InitiateOAuth = "OFF";
			return true;
		}
		else if (_comparer.Compare(key, "Location") == 0 &&
			base.Remove(key)) {

			_Location = "%APPDATA%\\CData\\GoogleCalendar Data Provider\\Schema";
			return true;
		}
		else if (_comparer.Compare(key, "Logfile") == 0 &&
			base.Remove(key)) {

			_Logfile = "";
			return true;
		}
		else if (_comparer.Compare(key, "Max Log File Count") == 0 &&
			base.Remove(key)) {

			_MaxLogFileCount = "";
			return true;
		}
		else if (_comparer.Compare(key, "Max Log File Size") == 0 &&
			base.Remove(key)) {

			_MaxLogFileSize = "100MB";
			return true;
		}
		else if (_comparer.Compare(key, "Max Rows") == 0 &&
			base.Remove(key)) {

			_MaxRows = "-1";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Access Token") == 0 &&
			base.Remove(key)) {

			_OAuthAccessToken = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Client Id") == 0 &&
			base.Remove(key)) {

			_OAuthClientId = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Client Secret") == 0 &&
			base.Remove(key)) {

			_OAuthClientSecret = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Cert") == 0 &&
			base.Remove(key)) {

			_OAuthJWTCert = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Cert Password") == 0 &&
			base.Remove(key)) {

			_OAuthJWTCertPassword = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Cert Subject") == 0 &&
			base.Remove(key)) {

			_OAuthJWTCertSubject = "*";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Cert Type") == 0 &&
			base.Remove(key)) {

			_OAuthJWTCertType = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Issuer") == 0 &&
			base.Remove(key)) {

			_OAuthJWTIssuer = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Subject") == 0 &&
			base.Remove(key)) {

			_OAuthJWTSubject = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Refresh Token") == 0 &&
			base.Remove(key)) {

			_OAuthRefreshToken = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Settings Location") == 0 &&
			base.Remove(key)) {

			_OAuthSettingsLocation = "%APPDATA%\\CData\\GoogleCalendar Data Provider\\OAuthSettings.txt";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Verifier") == 0 &&
			base.Remove(key)) {

			_OAuthVerifier = "";
			return true;
		}
		else if (_comparer.Compare(key, "Offline") == 0 &&
			base.Remove(key)) {

			_Offline = false;
			return true;
		}
		else if (_comparer.Compare(key, "Other") == 0 &&
			base.Remove(key)) {

			_Other = "";
			return true;
		}
		else if (_comparer.Compare(key, "Pool Idle Timeout") == 0 &&
			base.Remove(key)) {

			_PoolIdleTimeout = "";
			return true;
		}
		else if (_comparer.Compare(key, "Pool Max Size") == 0 &&
			base.Remove(key)) {

			_PoolMaxSize = "100";
			return true;
		}
		else if (_comparer.Compare(key, "Pool Min Size") == 0 &&
			base.Remove(key)) {

			_PoolMinSize = "1";
			return true;
		}
		else if (_comparer.Compare(key, "Pool Wait Time") == 0 &&
			base.Remove(key)) {

			_PoolWaitTime = "";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Auth Scheme") == 0 &&
			base.Remove(key)) {

			_ProxyAuthScheme = "BASIC";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Auto Detect") == 0 &&
			base.Remove(key)) {

			_ProxyAutoDetect = true;
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Exceptions") == 0 &&
			base.Remove(key)) {

			_ProxyExceptions = "";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Password") == 0 &&
			base.Remove(key)) {

			_ProxyPassword = "";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Port") == 0 &&
			base.Remove(key)) {

			_ProxyPort = "80";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Server") == 0 &&
			base.Remove(key)) {

			_ProxyServer = "";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy SSL Type") == 0 &&
			base.Remove(key)) {

			_ProxySSLType = "AUTO";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy User") == 0 &&
			base.Remove(key)) {

			_ProxyUser = "";
			return true;
		}
		else if (_comparer.Compare(key, "Pseudo Columns") == 0 &&
			base.Remove(key)) {

			_PseudoColumns = "";
			return true;
		}
		else if (_comparer.Compare(key, "Readonly") == 0 &&
			base.Remove(key)) {

			_Readonly = false;
			return true;
		}
		else if (_comparer.Compare(key, "RTK") == 0 &&
			base.Remove(key)) {

			_RTK = "";
			return true;
		}
		else if (_comparer.Compare(key, "SSL Server Cert") == 0 &&
			base.Remove(key)) {

			_SSLServerCert = "";
			return true;
		}
		else if (_comparer.Compare(key, "Support Enhanced SQL") == 0 &&
			base.Remove(key)) {

			_SupportEnhancedSQL = true;
			return true;
		}
		else if (_comparer.Compare(key, "Tables") == 0 &&
			base.Remove(key)) {

			_Tables = "";
			return true;
		}
		else if (_comparer.Compare(key, "Timeout") == 0 &&
			base.Remove(key)) {

			_Timeout = "60";
			return true;
		}
		else if (_comparer.Compare(key, "Use Connection Pooling") == 0 &&
			base.Remove(key)) {

			_UseConnectionPooling = false;
			return true;
		}
		else if (_comparer.Compare(key, "Verbosity") == 0 &&
			base.Remove(key)) {

			_Verbosity = "1";
			return true;
		}
		else if (_comparer.Compare(key, "Views") == 0 &&
			base.Remove(key)) {

			_Views = "";
			return true;
		}
		else {
			// Unknown names, compact-form names and every extra property end here and return false
			// without changing anything.
			return false;
		}
	}

	/// <summary>
	/// Reports whether a keyword is known, accepting the compact or spaced form in any case, e.g.
	/// "proxyport" and "Proxy Port". It does not check whether a value was set, and it hands any
	/// other name to the base store.
	/// </summary>
	public override bool ContainsKey(string keyword) {
		if (_comparer.Compare(keyword, "AutoCache") == 0 || _comparer.Compare(keyword, "Auto Cache") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "CacheConnection") == 0 || _comparer.Compare(keyword, "Cache Connection") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "CacheLocation") == 0 || _comparer.Compare(keyword, "Cache Location") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "CacheMetadata") == 0 || _comparer.Compare(keyword, "Cache Metadata") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "CacheProvider") == 0 || _comparer.Compare(keyword, "Cache Provider") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "CacheTolerance") == 0 || _comparer.Compare(keyword, "Cache Tolerance") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "ConnectionLifeTime") == 0 || _comparer.Compare(keyword, "Connection Life Time") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "FirewallPassword") == 0 || _comparer.Compare(keyword, "Firewall Password") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "FirewallPort") == 0 || _comparer.Compare(keyword, "Firewall Port") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "FirewallServer") == 0 || _comparer.Compare(keyword, "Firewall Server") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "FirewallType") == 0 || _comparer.Compare(keyword, "Firewall Type") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "FirewallUser") == 0 || _comparer.Compare(keyword, "Firewall User") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "InitiateOAuth") == 0 || _comparer.Compare(keyword, "Initiate OAuth") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "Location") == 0 || _comparer.Compare(keyword, "Location") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "Logfile") == 0 || _comparer.Compare(keyword, "Logfile") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "MaxLogFileCount") == 0 || _comparer.Compare(keyword, "Max Log File Count") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "MaxLogFileSize") == 0 || _comparer.Compare(keyword, "Max Log File Size") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "MaxRows") == 0 || _comparer.Compare(keyword, "Max Rows") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthAccessToken") == 0 || _comparer.Compare(keyword, "OAuth Access Token") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthClientId") == 0 || _comparer.Compare(keyword, "OAuth Client Id") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthClientSecret") == 0 || _comparer.Compare(keyword, "OAuth Client Secret") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthJWTCert") == 0 || _comparer.Compare(keyword, "OAuth JWT Cert") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthJWTCertPassword") == 0 || _comparer.Compare(keyword, "OAuth JWT Cert Password") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthJWTCertSubject") == 0 || _comparer.Compare(keyword, "OAuth JWT Cert Subject") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthJWTCertType") == 0 || _comparer.Compare(keyword, "OAuth JWT Cert Type") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthJWTIssuer") == 0 || _comparer.Compare(keyword, "OAuth JWT Issuer") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthJWTSubject") == 0 || _comparer.Compare(keyword, "OAuth JWT Subject") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthRefreshToken") == 0 || _comparer.Compare(keyword, "OAuth Refresh Token") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthSettingsLocation") == 0 || _comparer.Compare(keyword, "OAuth Settings Location") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "OAuthVerifier") == 0 || _comparer.Compare(keyword, "OAuth Verifier") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "Offline") == 0 || _comparer.Compare(keyword, "Offline") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "Other") == 0 || _comparer.Compare(keyword, "Other") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "PoolIdleTimeout") == 0 || _comparer.Compare(keyword, "Pool Idle Timeout") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "PoolMaxSize") == 0 || _comparer.Compare(keyword, "Pool Max Size") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "PoolMinSize") == 0 || _comparer.Compare(keyword, "Pool Min Size") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "PoolWaitTime") == 0 || _comparer.Compare(keyword, "Pool Wait Time") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "ProxyAuthScheme") == 0 || _comparer.Compare(keyword, "Proxy Auth Scheme") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "ProxyAutoDetect") == 0 || _comparer.Compare(keyword, "Proxy Auto Detect") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "ProxyExceptions") == 0 || _comparer.Compare(keyword, "Proxy Exceptions") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "ProxyPassword") == 0 || _comparer.Compare(keyword, "Proxy Password") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "ProxyPort") == 0 || _comparer.Compare(keyword, "Proxy Port") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "ProxyServer") == 0 || _comparer.Compare(keyword, "Proxy Server") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "ProxySSLType") == 0 || _comparer.Compare(keyword, "Proxy SSL Type") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "ProxyUser") == 0 || _comparer.Compare(keyword, "Proxy User") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "PseudoColumns") == 0 || _comparer.Compare(keyword, "Pseudo Columns") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "Readonly") == 0 || _comparer.Compare(keyword, "Readonly") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "RTK") == 0 || _comparer.Compare(keyword, "RTK") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "SSLServerCert") == 0 || _comparer.Compare(keyword, "SSL Server Cert") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "SupportEnhancedSQL") == 0 || _comparer.Compare(keyword, "Support Enhanced SQL") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "Tables") == 0 || _comparer.Compare(keyword, "Tables") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "Timeout") == 0 || _comparer.Compare(keyword, "Timeout") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "UseConnectionPooling") == 0 || _comparer.Compare(keyword, "Use Connection Pooling") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "Verbosity") == 0 || _comparer.Compare(keyword, "Verbosity") == 0) {
			return true;
		}
		else if (_comparer.Compare(keyword, "Views") == 0 || _comparer.Compare(keyword, "Views") == 0) {
			return true;
		}
		else {
			// TrySetValue keeps extra-property values in UndocumentedProperties rather than the
			// base store, so this fallback does not find them.
			return base.ContainsKey(keyword);
		}
	}

    /// <summary>
    /// Builds, but does not throw, the ArgumentException the indexer raises. The message comes from
    /// MessageFormatter.Format with the offending key as its only argument.
    /// </summary>
    private Exception InvalidKeyword(string keyword) {
        return new ArgumentException(MessageFormatter.Format("Keyword not supported: '{0}'", new object[] { keyword }));
    }

	/// <summary>
	/// Writes into the base store under the given display name. A non-null value is stored as its
	/// Convert.ToString text, so true becomes "True", and null is passed on as null.
	/// </summary>
	private void SetValue(string key, object value) {
		base[key] = value == null ? null : Convert.ToString(value);
	}

	/// <summary>
	/// Looks a key up by removing all whitespace and lower-casing it, then comparing it with the
	/// compact names. "Proxy Auto Detect", "proxyautodetect" and "PROXY AUTO  DETECT" all reach
	/// ProxyAutoDetect. Documented settings always succeed and return the current property value: a
	/// boxed bool for bool properties, otherwise a string.
	/// </summary>
	public override bool TryGetValue(string key, out object value) {
		// Normalisation runs before any comparison, so the branches below only need
		// whitespace-free lower-case names. A null key throws ArgumentNullException from
		// Regex.Replace.
		key = regex.Replace(key, string.Empty).ToLowerInvariant();
		value = null;
		if (_comparer.Compare(key, "autocache") == 0) {
			// Returns the property value, not the base-store text, so a default that was never set
			// is still reported.
			value = AutoCache;
			return true;
		}
		else if (_comparer.Compare(key, "cacheconnection") == 0) {
			value = CacheConnection;
			return true;
		}
		else if (_comparer.Compare(key, "cachelocation") == 0) {
			value = CacheLocation;
			return true;
		}
		else if (_comparer.Compare(key, "cachemetadata") == 0) {
			value = CacheMetadata;
			return true;
		}
		else if (_comparer.Compare(key, "cacheprovider") == 0) {
			value = CacheProvider;
			return true;
		}
		else if (_comparer.Compare(key, "cachetolerance") == 0) {
			value = CacheTolerance;
			return true;
		}
		else if (_comparer.Compare(key, "connectionlifetime") == 0) {
			value = ConnectionLifeTime;
			return true;
		}
		else if (_comparer.Compare(key, "firewallpassword") == 0) {
			value = FirewallPassword;
			return true;
		}
		else if (_comparer.Compare(key, "firewallport") == 0) {
			value = FirewallPort;
			return true;
		}
		else if (_comparer.Compare(key, "firewallserver") == 0) {
			value = FirewallServer;
			return true;
		}
		else if (_comparer.Compare(key, "firewalltype") == 0) {
			value = FirewallType;
			return true;
		}
		else if (_comparer.Compare(key, "firewalluser") == 0) {
			value = FirewallUser;
			return true;
		}
		else if (_comparer.Compare(key, "initiateoauth") == 0) {
			value = InitiateOAuth;
			return true;
		}
		else if (_comparer.Compare(key, "location") == 0) {
			value = Location;
			return true;
		}
		else if (_comparer.Compare(key, "logfile") == 0) {
			value = Logfile;
			return true;
		}
		else if (_comparer.Compare(key, "maxlogfilecount") == 0) {
			value = MaxLogFileCount;
			return true;
		}
		else if (_comparer.Compare(key, "maxlogfilesize") == 0) {
			value = MaxLogFileSize;
			return true;
		}
		else if (_comparer.Compare(key, "maxrows") == 0) {
			value = MaxRows;
			return true;
		}
		else if (_comparer.Compare(key, "oauthaccesstoken") == 0) {
			value = OAuthAccessToken;
			return true;
		}
		else if (_comparer.Compare(key, "oauthclientid") == 0) {
			value = OAuthClientId;
			return true;
		}
		else if (_comparer.Compare(key, "oauthclientsecret") == 0) {
			value = OAuthClientSecret;
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtcert") == 0) {
			value = OAuthJWTCert;
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtcertpassword") == 0) {
			value = OAuthJWTCertPassword;
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtcertsubject") == 0) {
			value = OAuthJWTCertSubject;
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtcerttype") == 0) {
			value = OAuthJWTCertType;
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtissuer") == 0) {
			value = OAuthJWTIssuer;
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtsubject") == 0) {
			value = OAuthJWTSubject;
			return true;
		}
		else if (_comparer.Compare(key, "oauthrefreshtoken") == 0) {
			value = OAuthRefreshToken;
			return true;
		}
		else if (_comparer.Compare(key, "oauthsettingslocation") == 0) {
			value = OAuthSettingsLocation;
			return true;
		}
		else if (_comparer.Compare(key, "oauthverifier") == 0) {
			value = OAuthVerifier;
			return true;
		}
		else if (_comparer.Compare(key, "offline") == 0) {
			value = Offline;
			return true;
		}
		else if (_comparer.Compare(key, "other") == 0) {
			value = Other;
			return true;
		}
		else if (_comparer.Compare(key, "poolidletimeout") == 0) {
			value = PoolIdleTimeout;
			return true;
		}
		else if (_comparer.Compare(key, "poolmaxsize") == 0) {
			value = PoolMaxSize;
			return true;
		}
		else if (_comparer.Compare(key, "poolminsize") == 0) {
			value = PoolMinSize;
			return true;
		}
		else if (_comparer.Compare(key, "poolwaittime") == 0) {
			value = PoolWaitTime;
			return true;
		}
		else if (_comparer.Compare(key, "proxyauthscheme") == 0) {
			value = ProxyAuthScheme;
			return true;
		}
		else if (_comparer.Compare(key, "proxyautodetect") == 0) {
			value = ProxyAutoDetect;
			return true;
		}
		else if (_comparer.Compare(key, "proxyexceptions") == 0) {
			value = ProxyExceptions;
			return true;
		}
		else if (_comparer.Compare(key, "proxypassword") == 0) {
			value = ProxyPassword;
			return true;
		}
		else if (_comparer.Compare(key, "proxyport") == 0) {
			value = ProxyPort;
			return true;
		}
		else if (_comparer.Compare(key, "proxyserver") == 0) {
			value = ProxyServer;
			return true;
		}
		else if (_comparer.Compare(key, "proxyssltype") == 0) {
			value = ProxySSLType;
			return true;
		}
		else if (_comparer.Compare(key, "proxyuser") == 0) {
			value = ProxyUser;
			return true;
		}
		else if (_comparer.Compare(key, "pseudocolumns") == 0) {
			value = PseudoColumns;
			return true;
		}
		else if (_comparer.Compare(key, "readonly") == 0) {
			value = Readonly;
			return true;
		}
		else if (_comparer.Compare(key, "rtk") == 0) {
			value = RTK;
			return true;
		}
		else if (_comparer.Compare(key, "sslservercert") == 0) {
			value = SSLServerCert;
			return true;
		}
		else if (_comparer.Compare(key, "supportenhancedsql") == 0) {
			value = SupportEnhancedSQL;
			return true;
		}
		else if (_comparer.Compare(key, "tables") == 0) {
			value = Tables;
			return true;
		}
		else if (_comparer.Compare(key, "timeout") == 0) {
			value = Timeout;
			return true;
		}
		else if (_comparer.Compare(key, "useconnectionpooling") == 0) {
			value = UseConnectionPooling;
			return true;
		}
		else if (_comparer.Compare(key, "verbosity") == 0) {
			value = Verbosity;
			return true;
		}
		else if (_comparer.Compare(key, "views") == 0) {
			value = Views;
			return true;
		}
		else if (ProviderUndocumentedPropertyList.Contains(key)) {
			if (UndocumentedProperties.ContainsKey(key))
				value = UndocumentedProperties[key];
			else
				value = null;
			return true;
		}
		else if (key.StartsWith("_persist_")) {
			value = UndocumentedProperties.ContainsKey(key) ? UndocumentedProperties[key] : null;
			return true;
		}
		else {
			// Only keys outside all three groups fail, and the indexer turns that into the keyword
			// exception.
			return false;
		}
	}

	/// <summary>
	/// Holds extra-property values keyed by normalised name. It is null until first needed and is
	/// reset to null by Clear.
	/// </summary>
	private Dictionary<string, string> _undocumentedProperties = null;
	/// <summary>
	/// Creates the dictionary on first access, so callers never see null. It uses the default
	/// case-sensitive comparer, which works because keys are lower-cased before they reach it.
	/// </summary>
	internal Dictionary<string, string> UndocumentedProperties {
		get {
			if (_undocumentedProperties == null) {
				_undocumentedProperties = new Dictionary<string, string>();
			}
			return _undocumentedProperties; 
		}
	}

	/// <summary>
	/// Per-instance copy of the allowed extra keys, filled on first use.
	/// </summary>
	private List<string> _providerUndocumentedPropertyList = null;
	private List<string> ProviderUndocumentedPropertyList {
		get {
			if (_providerUndocumentedPropertyList == null) {
				_providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
			}
			return _providerUndocumentedPropertyList; 
		}
	}

	/// <summary>
	/// Returns a new list on each call, so every instance owns its copy. Entries are lower-case
	/// with no spaces because they are compared against the normalised key, and their order is the
	/// order in which ConnectionString emits the extras that were set.
	/// </summary>
	private static List<string> GetDefaultUndocumentedPropertyList() {
		return new List<string>(new string[]{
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
		 "callbackurl",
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
		 "validatestoredprocedureparameters",
		});
	}

	/// <summary>
	/// Counterpart of TryGetValue for writes. It normalises the key the same way, converts the
	/// value with Convert.ToBoolean or Convert.ToString, and assigns it through the property
	/// setter, which also updates the base store. It returns false only for keys it does not
	/// recognise.
	/// </summary>
	private bool TrySetValue(string key, object value) {
		// Same whitespace removal and lower-casing as TryGetValue, so reads and writes accept the
		// same spellings.
		key = regex.Replace(key, string.Empty).ToLowerInvariant();
		if (_comparer.Compare(key, "autocache") == 0) {
			// Convert.ToBoolean accepts a bool or the text true/false in any case. Null gives
			// false, and other text throws FormatException before the setter runs, leaving the
			// field unchanged.
			AutoCache = Convert.ToBoolean(value);
			return true;
		}
		else if (_comparer.Compare(key, "cacheconnection") == 0) {
			// Convert.ToString turns a null value into an empty string, so assigning null stores
			// "" rather than removing the setting. A number such as 600 becomes "600".
			CacheConnection = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "cachelocation") == 0) {
			CacheLocation = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "cachemetadata") == 0) {
			CacheMetadata = Convert.ToBoolean(value);
			return true;
		}
		else if (_comparer.Compare(key, "cacheprovider") == 0) {
			CacheProvider = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "cachetolerance") == 0) {
			CacheTolerance = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "connectionlifetime") == 0) {
			ConnectionLifeTime = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "firewallpassword") == 0) {
			FirewallPassword = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "firewallport") == 0) {
			FirewallPort = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "firewallserver") == 0) {
			FirewallServer = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "firewalltype") == 0) {
			FirewallType = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "firewalluser") == 0) {
			FirewallUser = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "initiateoauth") == 0) {
			InitiateOAuth = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "location") == 0) {
			Location = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "logfile") == 0) {
			Logfile = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "maxlogfilecount") == 0) {
			MaxLogFileCount = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "maxlogfilesize") == 0) {
			MaxLogFileSize = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "maxrows") == 0) {
			MaxRows = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthaccesstoken") == 0) {
			OAuthAccessToken = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthclientid") == 0) {
			OAuthClientId = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthclientsecret") == 0) {
			OAuthClientSecret = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtcert") == 0) {
			OAuthJWTCert = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtcertpassword") == 0) {
			OAuthJWTCertPassword = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtcertsubject") == 0) {
			OAuthJWTCertSubject = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtcerttype") == 0) {
			OAuthJWTCertType = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtissuer") == 0) {
			OAuthJWTIssuer = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthjwtsubject") == 0) {
			OAuthJWTSubject = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthrefreshtoken") == 0) {
			OAuthRefreshToken = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthsettingslocation") == 0) {
			OAuthSettingsLocation = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "oauthverifier") == 0) {
			OAuthVerifier = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "offline") == 0) {
			Offline = Convert.ToBoolean(value);
			return true;
		}
		else if (_comparer.Compare(key, "other") == 0) {
			Other = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "poolidletimeout") == 0) {
			PoolIdleTimeout = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "poolmaxsize") == 0) {
			PoolMaxSize = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "poolminsize") == 0) {
			PoolMinSize = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "poolwaittime") == 0) {
			PoolWaitTime = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "proxyauthscheme") == 0) {
			ProxyAuthScheme = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "proxyautodetect") == 0) {
			ProxyAutoDetect = Convert.ToBoolean(value);
			return true;
		}
		else if (_comparer.Compare(key, "proxyexceptions") == 0) {
			ProxyExceptions = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "proxypassword") == 0) {
			ProxyPassword = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "proxyport") == 0) {
			ProxyPort = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "proxyserver") == 0) {
			ProxyServer = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "proxyssltype") == 0) {
			ProxySSLType = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "proxyuser") == 0) {
			ProxyUser = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "pseudocolumns") == 0) {
			PseudoColumns = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "readonly") == 0) {
			Readonly = Convert.ToBoolean(value);
			return true;
		}
		else if (_comparer.Compare(key, "rtk") == 0) {
			RTK = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "sslservercert") == 0) {
			SSLServerCert = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "supportenhancedsql") == 0) {
			SupportEnhancedSQL = Convert.ToBoolean(value);
			return true;
		}
		else if (_comparer.Compare(key, "tables") == 0) {
			Tables = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "timeout") == 0) {
			Timeout = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "useconnectionpooling") == 0) {
			UseConnectionPooling = Convert.ToBoolean(value);
			return true;
		}
		else if (_comparer.Compare(key, "verbosity") == 0) {
			Verbosity = Convert.ToString(value);
			return true;
		}
		else if (_comparer.Compare(key, "views") == 0) {
			Views = Convert.ToString(value);
			return true;
		}
		else if (ProviderUndocumentedPropertyList.Contains(key)) {
			if (UndocumentedProperties.ContainsKey(key))
				UndocumentedProperties[key] = Convert.ToString(value);
			else
				UndocumentedProperties.Add(key, Convert.ToString(value));
			return true;
		}
		else {
			// Keys outside both groups are rejected here, including those starting with _persist_.
			return false;
		}
	}

    /// <summary>
    /// Shared by all instances. It matches any run of whitespace, so removing matches joins "Max
    /// Log File Size" into "MaxLogFileSize" before lower-casing.
    /// </summary>
    private static Regex regex = new Regex(@"\s+");
  }
}
