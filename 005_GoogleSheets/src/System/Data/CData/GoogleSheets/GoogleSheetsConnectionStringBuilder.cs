/*
 * Keeps every documented setting twice: in a typed backing field read by its property, and as text
 * in the base DbConnectionStringBuilder store under its display name, which decides whether
 * ConnectionString writes it out. Lookups by name strip all whitespace and lower the result before
 * a switch maps it to a property, so the indexer, TryGetValue, TrySetValue and ContainsKey accept
 * "Auto Cache", "autocache" or "AUTO  CACHE" alike. Names not documented but found in the
 * hidden-name list go to a separate dictionary, never into the base store, and are written after
 * the documented settings. Adding a setting means keeping its field, property, DefaultValue
 * attribute, Clear, Keys, Remove, ContainsKey, TryGetValue and TrySetValue in step.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data.Common;
using System.Text;
using System.Text.RegularExpressions;

namespace System.Data.CData.GoogleSheets {
  /// <summary>
  /// The typed settings of a connection string, one property per documented setting (their names,
  /// defaults and categories as in ProviderSettings.GetPropertyMetadata), and the hidden options
  /// the provider also accepts. Keys match with any case and spacing ("Auto Cache", "AutoCache").
  /// </summary>
  [TypeConverterAttribute(typeof(GoogleSheetsConnectionStringBuilderPropertySorter))]
  [DefaultPropertyAttribute("InitiateOAuth")]
  public class GoogleSheetsConnectionStringBuilder : DbConnectionStringBuilder {
	/// <summary>
	/// An empty string leaves every setting at the default that Clear assigns and no hidden
	/// options.
	/// </summary>
	public GoogleSheetsConnectionStringBuilder() : this("") { }

	/// <summary>
	/// Filled on the first read of Keys and kept for the builder's lifetime. Clear does not reset
	/// it, since the list of names never changes.
	/// </summary>
	private ReadOnlyCollection<string> _validKeyWords = null;
	/// <summary>
	/// Used only by Remove, so removal ignores case but, unlike every other lookup here, does not
	/// ignore spacing.
	/// </summary>
	private StringComparer _comparer = StringComparer.OrdinalIgnoreCase;

	public GoogleSheetsConnectionStringBuilder(string connString) : base() {
		// Clear runs first so the typed fields hold their defaults for every setting the string
		// leaves out.
		Clear();
		// The base setter parses the text and hands each pair to this class's indexer override.
		// Each key therefore goes through TrySetValue, and an unsupported keyword ends in an
		// ArgumentException thrown from the constructor.
		ConnectionString = connString;
	}

	/// <summary>Documented settings that are set, in Keys order, then the hidden options that hold a value.</summary>
	public new string ConnectionString {
		// Declared with new rather than override, so code that holds the builder as a
		// DbConnectionStringBuilder calls the base getter, not this one.
		get {
			StringBuilder text = new StringBuilder();
			// Walking Keys fixes the output order to the display-name order listed there, not the
			// order in which settings were assigned.
			foreach (string key in Keys) {
				// The lowered display name serves as both lookup key and written key. For example,
				// "Cache Tolerance" becomes "cache tolerance", which TryGetValue then strips to
				// "cachetolerance".
				string lowerCaseKey = key.ToLowerInvariant();
				object value;
				// ShouldSerialize is true only for names the base store holds, that is, settings
				// whose property setter ran since the last Clear or Remove. The value itself comes
				// from the typed property, so booleans arrive as bool rather than as stored text.
				if (ShouldSerialize(key) && TryGetValue(lowerCaseKey, out value)) {
					// Invariant conversion turns a boolean into "True" or "False". AutoCache set
					// to true is written as "auto cache=True", and AppendKeyValuePair adds the
					// separator between pairs and any quoting the value needs.
					AppendKeyValuePair(text, lowerCaseKey, value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
				}
			}
			// Hidden options follow the documented ones, in the order of the hidden-name list
			// rather than the order they were set, and only those with a dictionary entry are
			// written. For example, a stored "batchsize" of "500" adds "batchsize=500".
			foreach (string key in ProviderUndocumentedPropertyList) {
				if (UndocumentedProperties.ContainsKey(key)) {
					AppendKeyValuePair(text, key, UndocumentedProperties[key]);
				}
			}
			return text.ToString();
		}
		// Parsing is left to the base class, which reaches this class's Clear and indexer
		// overrides for each pair.
		set { base.ConnectionString = value; }
	}

	/// <summary>
	/// As for every setting below, the DefaultValue attribute, the value Clear assigns and the
	/// value Remove resets to are written separately and must agree.
	/// </summary>
	private string _APIKey;
	[DisplayName("API Key")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Connection")]
	[Description("If your client application does not use OAuth 2.0, then it must include an API key when it calls an API that's enabled within a Google Cloud Platform project.")]
	public string APIKey {
		get { return _APIKey; }
		set {
			// The field is written first and then the base store, under the display name. The base
			// entry is what makes ConnectionString include the setting, so changing only the field
			// would alter the value read back but leave it out of the output.
			_APIKey = value;
			SetValue("API Key", value);
		}
	}

	/// <summary>
	/// Boolean settings keep a bool field, while SetValue stores the text "True" or "False" in the
	/// base store.
	/// </summary>
	private bool _AutoAdjustRange;
	[DisplayName("Auto Adjust Range")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("If set to true, the driver will automatically expand the dimensions in case the updated/insert/deleted value is outside the range of the sheet.")]
	public bool AutoAdjustRange {
		get { return _AutoAdjustRange; }
		set {
			_AutoAdjustRange = value;
			SetValue("Auto Adjust Range", value);
		}
	}

	private bool _AutoCache;
	[DisplayName("Auto Cache")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .")]
	public bool AutoCache {
		get { return _AutoCache; }
		set {
			_AutoCache = value;
			SetValue("Auto Cache", value);
		}
	}

	/// <summary>
	/// Empty by default. Like other text settings, an empty value still counts as set once the
	/// setter has run, and is then written out as an empty pair.
	/// </summary>
	private string _CacheConnection;
	[DisplayName("Cache Connection")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.")]
	public string CacheConnection {
		get { return _CacheConnection; }
		set {
			_CacheConnection = value;
			SetValue("Cache Connection", value);
		}
	}

	/// <summary>
	/// The default is stored as literal text; nothing in this class expands %APPDATA% into a real
	/// folder.
	/// </summary>
	private string _CacheLocation;
	[DisplayName("Cache Location")]
	[DefaultValue("%APPDATA%\\CData\\GoogleSheets Data Provider")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("Specifies the path to the cache when caching to a file.")]
	public string CacheLocation {
		get { return _CacheLocation; }
		set {
			_CacheLocation = value;
			SetValue("Cache Location", value);
		}
	}

	private bool _CacheMetadata;
	[DisplayName("Cache Metadata")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("This property determines whether or not to cache the table metadata to a file store.")]
	public bool CacheMetadata {
		get { return _CacheMetadata; }
		set {
			_CacheMetadata = value;
			SetValue("Cache Metadata", value);
		}
	}

	/// <summary>
	/// A plain string; this class does not check the name against any list of installed providers.
	/// </summary>
	private string _CacheProvider;
	[DisplayName("Cache Provider")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("The name of the provider to be used to cache data.")]
	public string CacheProvider {
		get { return _CacheProvider; }
		set {
			_CacheProvider = value;
			SetValue("Cache Provider", value);
		}
	}

	/// <summary>
	/// Numeric-looking settings such as this one are kept as strings. Neither the setter nor
	/// TrySetValue checks that the text is a number, so "abc" is stored as given.
	/// </summary>
	private string _CacheTolerance;
	[DisplayName("Cache Tolerance")]
	[DefaultValue("600")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("The tolerance for stale data in the cache specified in seconds when using AutoCache .")]
	public string CacheTolerance {
		get { return _CacheTolerance; }
		set {
			_CacheTolerance = value;
			SetValue("Cache Tolerance", value);
		}
	}

	/// <summary>
	/// The default is the text "0", not a number; any conversion to a duration happens outside this
	/// class.
	/// </summary>
	private string _ConnectionLifeTime;
	[DisplayName("Connection Life Time")]
	[DefaultValue("0")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.")]
	public string ConnectionLifeTime {
		get { return _ConnectionLifeTime; }
		set {
			_ConnectionLifeTime = value;
			SetValue("Connection Life Time", value);
		}
	}

	private string _DateTimeRenderOption;
	/// <summary>
	/// The candidate list and the converter serve the property grid. The setter stores whatever
	/// string it receives, in the case it was given, so "serialnumber" is kept lowercase.
	/// </summary>
	[CandidateValue("SerialNumber,FormattedString")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Date Time Render Option")]
	[DefaultValue("SerialNumber")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Determines how dates, times, and durations should be represented in the output. This is ignored if the ValueRenderOption is FormattedValue. The default datetime render option is SerialNumber.")]
	public string DateTimeRenderOption {
		get { return _DateTimeRenderOption; }
		set {
			_DateTimeRenderOption = value;
			SetValue("Date Time Render Option", value);
		}
	}

	/// <summary>
	/// Stored as a single string; any list or mapping syntax inside it is not parsed by this class.
	/// </summary>
	private string _DefineTables;
	[DisplayName("Define Tables")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Connection")]
	[Description("Define the tables within the Google Spreadsheet.")]
	public string DefineTables {
		get { return _DefineTables; }
		set {
			_DefineTables = value;
			SetValue("Define Tables", value);
		}
	}

	private bool _DeleteRowOrColumn;
	[DisplayName("Delete Row Or Column")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Indicates whether or not the row or column should be deleted.")]
	public bool DeleteRowOrColumn {
		get { return _DeleteRowOrColumn; }
		set {
			_DeleteRowOrColumn = value;
			SetValue("Delete Row Or Column", value);
		}
	}

	private string _FirewallPassword;
	/// <summary>
	/// The password attribute masks the text in the property grid only. The value is held in the
	/// base store and written by ConnectionString like any other setting.
	/// </summary>
	[DisplayName("Firewall Password")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Firewall")]
	[Description("A password used to authenticate to a proxy-based firewall.")]
	[PasswordPropertyTextAttribute(true)]
	public string FirewallPassword {
		get { return _FirewallPassword; }
		set {
			_FirewallPassword = value;
			SetValue("Firewall Password", value);
		}
	}

	/// <summary>
	/// Empty by default, unlike ProxyPort, whose default is "80"; both are text rather than
	/// numbers.
	/// </summary>
	private string _FirewallPort;
	[DisplayName("Firewall Port")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Firewall")]
	[Description("The TCP port for a proxy-based firewall.")]
	public string FirewallPort {
		get { return _FirewallPort; }
		set {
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
		get { return _FirewallServer; }
		set {
			_FirewallServer = value;
			SetValue("Firewall Server", value);
		}
	}

	private string _FirewallType;
	[CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Firewall Type")]
	[DefaultValue("NONE")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Firewall")]
	[Description("The protocol used by a proxy-based firewall.")]
	public string FirewallType {
		get { return _FirewallType; }
		set {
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
		get { return _FirewallUser; }
		set {
			_FirewallUser = value;
			SetValue("Firewall User", value);
		}
	}

	/// <summary>
	/// The comma-separated list stays one string here; splitting into individual ids is left to
	/// code that reads the setting.
	/// </summary>
	private string _FolderId;
	[DisplayName("Folder Id")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Connection")]
	[Description("A comma separated list of the folders' ids from which to retrieve spreadsheets in the format FolderId='id1,id2,id3'.")]
	public string FolderId {
		get { return _FolderId; }
		set {
			_FolderId = value;
			SetValue("Folder Id", value);
		}
	}

	private string _FolderName;
	[DisplayName("Folder Name")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Connection")]
	[Description("A comma separated list of the folders' names from which to retrieve spreadsheets in the format FolderName='name1,name2'.")]
	public string FolderName {
		get { return _FolderName; }
		set {
			_FolderName = value;
			SetValue("Folder Name", value);
		}
	}

	/// <summary>
	/// One of the few boolean settings whose default is true. Clear and Remove set it back to true,
	/// not false.
	/// </summary>
	private bool _Header;
	[DisplayName("Header")]
	[DefaultValue(true)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Indicates whether or not the first row should be used as a column header.")]
	public bool Header {
		get { return _Header; }
		set {
			_Header = value;
			SetValue("Header", value);
		}
	}

	private string _InitiateOAuth;
	/// <summary>
	/// The class-level DefaultProperty attribute names this property, so a property grid selects it
	/// first.
	/// </summary>
	[CandidateValue("OFF,GETANDREFRESH,REFRESH")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Initiate OAuth")]
	[DefaultValue("OFF")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("OAuth")]
	[Description("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.")]
	public string InitiateOAuth {
		get { return _InitiateOAuth; }
		set {
			_InitiateOAuth = value;
			SetValue("Initiate OAuth", value);
		}
	}

	private string _InsertDataOption;
	[CandidateValue("Overwrite,InsertRows")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Insert Data Option")]
	[DefaultValue("Overwrite")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Determines how existing data is changed when new data is input.")]
	public string InsertDataOption {
		get { return _InsertDataOption; }
		set {
			_InsertDataOption = value;
			SetValue("Insert Data Option", value);
		}
	}

	private string _Location;
	/// <summary>
	/// The same %APPDATA% literal as CacheLocation, here with a Schema subfolder. FolderSelector
	/// supplies the folder picker in the designer.
	/// </summary>
	[DisplayName("Location")]
	[DefaultValue("%APPDATA%\\CData\\GoogleSheets Data Provider\\Schema")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Schema")]
	[Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
	[EditorAttribute(typeof(FolderSelector), typeof(System.Drawing.Design.UITypeEditor))]
	public string Location {
		get { return _Location; }
		set {
			_Location = value;
			SetValue("Location", value);
		}
	}

	/// <summary>
	/// FileSelector gives the designer a file picker; the path is stored as typed and not checked
	/// for existence here.
	/// </summary>
	private string _Logfile;
	[DisplayName("Logfile")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Logging")]
	[Description("A path to the log file.")]
	[EditorAttribute(typeof(FileSelector), typeof(System.Drawing.Design.UITypeEditor))]
	public string Logfile {
		get { return _Logfile; }
		set {
			_Logfile = value;
			SetValue("Logfile", value);
		}
	}

	/// <summary>
	/// Empty by default, which differs from MaxLogFileSize's "100MB"; neither value is parsed in
	/// this class.
	/// </summary>
	private string _MaxLogFileCount;
	[DisplayName("Max Log File Count")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Logging")]
	[Description("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.")]
	public string MaxLogFileCount {
		get { return _MaxLogFileCount; }
		set {
			_MaxLogFileCount = value;
			SetValue("Max Log File Count", value);
		}
	}

	private string _MaxLogFileSize;
	[DisplayName("Max Log File Size")]
	[DefaultValue("100MB")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Logging")]
	[Description("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
	public string MaxLogFileSize {
		get { return _MaxLogFileSize; }
		set {
			_MaxLogFileSize = value;
			SetValue("Max Log File Size", value);
		}
	}

	private string _MaxRows;
	/// <summary>
	/// "-1" is the default text. Like other counts, it stays a string here, so "-1" and "- 1" are
	/// both accepted as given.
	/// </summary>
	[DisplayName("Max Rows")]
	[DefaultValue("-1")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.")]
	public string MaxRows {
		get { return _MaxRows; }
		set {
			_MaxRows = value;
			SetValue("Max Rows", value);
		}
	}

	private string _NullValueMode;
	[CandidateValue("ReadAsNull,ReadAsEmpty")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Null Value Mode")]
	[DefaultValue("ReadAsNull")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Data")]
	[Description("Indicates whether to read empty cells as null or as empty.")]
	public string NullValueMode {
		get { return _NullValueMode; }
		set {
			_NullValueMode = value;
			SetValue("Null Value Mode", value);
		}
	}

	/// <summary>
	/// Token settings are ordinary strings. Once set, they are written by ConnectionString with the
	/// rest of the settings.
	/// </summary>
	private string _OAuthAccessToken;
	[DisplayName("OAuth Access Token")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("OAuth")]
	[Description("The access token for connecting using OAuth.")]
	public string OAuthAccessToken {
		get { return _OAuthAccessToken; }
		set {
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
		get { return _OAuthClientId; }
		set {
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
		get { return _OAuthClientSecret; }
		set {
			_OAuthClientSecret = value;
			SetValue("OAuth Client Secret", value);
		}
	}

	/// <summary>
	/// MultilineStringEditor lets the designer edit a multi-line value, such as a certificate body,
	/// in one text box.
	/// </summary>
	private string _OAuthJWTCert;
	[DisplayName("OAuth JWT Cert")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("JWTOAuth")]
	[Description("The JWT Certificate store.")]
	[EditorAttribute(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
	public string OAuthJWTCert {
		get { return _OAuthJWTCert; }
		set {
			_OAuthJWTCert = value;
			SetValue("OAuth JWT Cert", value);
		}
	}

	private string _OAuthJWTCertPassword;
	[DisplayName("OAuth JWT Cert Password")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("JWTOAuth")]
	[Description("The password for the OAuth JWT certificate.")]
	[PasswordPropertyTextAttribute(true)]
	public string OAuthJWTCertPassword {
		get { return _OAuthJWTCertPassword; }
		set {
			_OAuthJWTCertPassword = value;
			SetValue("OAuth JWT Cert Password", value);
		}
	}

	private string _OAuthJWTCertSubject;
	[DisplayName("OAuth JWT Cert Subject")]
	[DefaultValue("*")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("JWTOAuth")]
	[Description("The subject of the OAuth JWT certificate.")]
	public string OAuthJWTCertSubject {
		get { return _OAuthJWTCertSubject; }
		set {
			_OAuthJWTCertSubject = value;
			SetValue("OAuth JWT Cert Subject", value);
		}
	}

	private string _OAuthJWTCertType;
	/// <summary>
	/// The default is an empty string, which is not one of the listed candidates. The setter
	/// accepts it like any other text.
	/// </summary>
	[CandidateValue("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("OAuth JWT Cert Type")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("JWTOAuth")]
	[Description("The type of key store containing the JWT Certificate.")]
	public string OAuthJWTCertType {
		get { return _OAuthJWTCertType; }
		set {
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
		get { return _OAuthJWTIssuer; }
		set {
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
		get { return _OAuthJWTSubject; }
		set {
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
		get { return _OAuthRefreshToken; }
		set {
			_OAuthRefreshToken = value;
			SetValue("OAuth Refresh Token", value);
		}
	}

	private string _OAuthSettingsLocation;
	[DisplayName("OAuth Settings Location")]
	[DefaultValue("%APPDATA%\\CData\\GoogleSheets Data Provider\\OAuthSettings.txt")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("OAuth")]
	[Description("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.")]
	public string OAuthSettingsLocation {
		get { return _OAuthSettingsLocation; }
		set {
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
		get { return _OAuthVerifier; }
		set {
			_OAuthVerifier = value;
			SetValue("OAuth Verifier", value);
		}
	}

	private bool _Offline;
	[DisplayName("Offline")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Caching")]
	[Description("Use offline mode to get the data from the cache instead of the live source.")]
	public bool Offline {
		get { return _Offline; }
		set {
			_Offline = value;
			SetValue("Offline", value);
		}
	}

	private string _Orientation;
	[CandidateValue("Horizontal,Vertical")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Orientation")]
	[DefaultValue("Vertical")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Indicates whether the data in the sheet is laid out horizontally or vertically.")]
	public string Orientation {
		get { return _Orientation; }
		set {
			_Orientation = value;
			SetValue("Orientation", value);
		}
	}

	private string _Other;
	/// <summary>
	/// Free text kept as one string; this class does not split it into further options.
	/// </summary>
	[DisplayName("Other")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("These hidden properties are used only in specific use cases.")]
	public string Other {
		get { return _Other; }
		set {
			_Other = value;
			SetValue("Other", value);
		}
	}

	/// <summary>
	/// The default "1000" is text. A value such as "0" or "-5" is stored without checks.
	/// </summary>
	private string _PageSize;
	[DisplayName("Page Size")]
	[DefaultValue("1000")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("The number of results to return per page of data retrieved from the Google Sheets API.")]
	public string PageSize {
		get { return _PageSize; }
		set {
			_PageSize = value;
			SetValue("Page Size", value);
		}
	}

	private bool _PercentageToDecimal;
	[DisplayName("Percentage To Decimal")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Boolean determining if percentage columns should be considered as decimal.")]
	public bool PercentageToDecimal {
		get { return _PercentageToDecimal; }
		set {
			_PercentageToDecimal = value;
			SetValue("Percentage To Decimal", value);
		}
	}

	private string _PoolIdleTimeout;
	[DisplayName("Pool Idle Timeout")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("The allowed idle time for a connection before it is closed.")]
	public string PoolIdleTimeout {
		get { return _PoolIdleTimeout; }
		set {
			_PoolIdleTimeout = value;
			SetValue("Pool Idle Timeout", value);
		}
	}

	/// <summary>
	/// Pool sizes are stored independently as text, "100" and "1" by default; nothing here compares
	/// the two.
	/// </summary>
	private string _PoolMaxSize;
	[DisplayName("Pool Max Size")]
	[DefaultValue("100")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("The maximum connections in the pool.")]
	public string PoolMaxSize {
		get { return _PoolMaxSize; }
		set {
			_PoolMaxSize = value;
			SetValue("Pool Max Size", value);
		}
	}

	private string _PoolMinSize;
	[DisplayName("Pool Min Size")]
	[DefaultValue("1")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("The minimum number of connections in the pool.")]
	public string PoolMinSize {
		get { return _PoolMinSize; }
		set {
			_PoolMinSize = value;
			SetValue("Pool Min Size", value);
		}
	}

	private string _PoolWaitTime;
	[DisplayName("Pool Wait Time")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("The max seconds to wait for an available connection.")]
	public string PoolWaitTime {
		get { return _PoolWaitTime; }
		set {
			_PoolWaitTime = value;
			SetValue("Pool Wait Time", value);
		}
	}

	private string _PrimaryKeyIdentifier;
	[DisplayName("Primary Key Identifier")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Set this property to control the name of the primary key.")]
	public string PrimaryKeyIdentifier {
		get { return _PrimaryKeyIdentifier; }
		set {
			_PrimaryKeyIdentifier = value;
			SetValue("Primary Key Identifier", value);
		}
	}

	private string _ProxyAuthScheme;
	[CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Proxy Auth Scheme")]
	[DefaultValue("BASIC")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("The authentication type to use to authenticate to the ProxyServer proxy.")]
	public string ProxyAuthScheme {
		get { return _ProxyAuthScheme; }
		set {
			_ProxyAuthScheme = value;
			SetValue("Proxy Auth Scheme", value);
		}
	}

	private bool _ProxyAutoDetect;
	/// <summary>
	/// Also defaults to true, so Clear and Remove reset it to true.
	/// </summary>
	[DisplayName("Proxy Auto Detect")]
	[DefaultValue(true)]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.")]
	public bool ProxyAutoDetect {
		get { return _ProxyAutoDetect; }
		set {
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
		get { return _ProxyExceptions; }
		set {
			_ProxyExceptions = value;
			SetValue("Proxy Exceptions", value);
		}
	}

	private string _ProxyPassword;
	[DisplayName("Proxy Password")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("A password to be used to authenticate to the ProxyServer proxy.")]
	[PasswordPropertyTextAttribute(true)]
	public string ProxyPassword {
		get { return _ProxyPassword; }
		set {
			_ProxyPassword = value;
			SetValue("Proxy Password", value);
		}
	}

	/// <summary>
	/// The default port is the text "80", restored by Clear and Remove.
	/// </summary>
	private string _ProxyPort;
	[DisplayName("Proxy Port")]
	[DefaultValue("80")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("The TCP port the ProxyServer proxy is running on.")]
	public string ProxyPort {
		get { return _ProxyPort; }
		set {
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
		get { return _ProxyServer; }
		set {
			_ProxyServer = value;
			SetValue("Proxy Server", value);
		}
	}

	private string _ProxySSLType;
	[CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Proxy SSL Type")]
	[DefaultValue("AUTO")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Proxy")]
	[Description("The SSL type to use when connecting to the ProxyServer proxy.")]
	public string ProxySSLType {
		get { return _ProxySSLType; }
		set {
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
		get { return _ProxyUser; }
		set {
			_ProxyUser = value;
			SetValue("Proxy User", value);
		}
	}

	private string _PseudoColumns;
	[DisplayName("Pseudo Columns")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("This property indicates whether or not to include pseudo columns as columns to the table.")]
	public string PseudoColumns {
		get { return _PseudoColumns; }
		set {
			_PseudoColumns = value;
			SetValue("Pseudo Columns", value);
		}
	}

	private bool _Readonly;
	[DisplayName("Readonly")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("You can use this property to enforce read-only access to Google Spreadsheets from the provider.")]
	public bool Readonly {
		get { return _Readonly; }
		set {
			_Readonly = value;
			SetValue("Readonly", value);
		}
	}

	/// <summary>
	/// The default "50" is text. It is kept regardless of the value of TypeDetectionScheme.
	/// </summary>
	private string _RowScanDepth;
	[DisplayName("Row Scan Depth")]
	[DefaultValue("50")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Set this property to control the number of rows scanned when TypeDetectionScheme is set to RowScan.")]
	public string RowScanDepth {
		get { return _RowScanDepth; }
		set {
			_RowScanDepth = value;
			SetValue("Row Scan Depth", value);
		}
	}

	private string _RTK;
	[DisplayName("RTK")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("The runtime key used for licensing.")]
	public string RTK {
		get { return _RTK; }
		set {
			_RTK = value;
			SetValue("RTK", value);
		}
	}

	private bool _ShowEmptyRows;
	[DisplayName("Show Empty Rows")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Indicates whether or not the empty rows should be pushed.")]
	public bool ShowEmptyRows {
		get { return _ShowEmptyRows; }
		set {
			_ShowEmptyRows = value;
			SetValue("Show Empty Rows", value);
		}
	}

	private bool _ShowTrashedFiles;
	[DisplayName("Show Trashed Files")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Indicates whether or not the trashed files will be listed.")]
	public bool ShowTrashedFiles {
		get { return _ShowTrashedFiles; }
		set {
			_ShowTrashedFiles = value;
			SetValue("Show Trashed Files", value);
		}
	}

	/// <summary>
	/// Names and ids share one comma-separated string; this class makes no distinction between
	/// them.
	/// </summary>
	private string _Spreadsheet;
	[DisplayName("Spreadsheet")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Connection")]
	[Description("A comma-separated list of the names or Ids of the spreadsheets to be viewed.")]
	public string Spreadsheet {
		get { return _Spreadsheet; }
		set {
			_Spreadsheet = value;
			SetValue("Spreadsheet", value);
		}
	}

	/// <summary>
	/// Uses the same multi-line editor as OAuthJWTCert.
	/// </summary>
	private string _SSLServerCert;
	[DisplayName("SSL Server Cert")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
	[EditorAttribute(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
	public string SSLServerCert {
		get { return _SSLServerCert; }
		set {
			_SSLServerCert = value;
			SetValue("SSL Server Cert", value);
		}
	}

	private bool _SupportEnhancedSQL;
	/// <summary>
	/// Another true default; resetting it through Clear or Remove restores true.
	/// </summary>
	[DisplayName("Support Enhanced SQL")]
	[DefaultValue(true)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.")]
	public bool SupportEnhancedSQL {
		get { return _SupportEnhancedSQL; }
		set {
			_SupportEnhancedSQL = value;
			SetValue("Support Enhanced SQL", value);
		}
	}

	private string _Tables;
	[DisplayName("Tables")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Schema")]
	[Description("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.")]
	public string Tables {
		get { return _Tables; }
		set {
			_Tables = value;
			SetValue("Tables", value);
		}
	}

	private bool _TeamDriveSupport;
	[DisplayName("Team Drive Support")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Determines whether or not to retrieve Team Drive items.")]
	public bool TeamDriveSupport {
		get { return _TeamDriveSupport; }
		set {
			_TeamDriveSupport = value;
			SetValue("Team Drive Support", value);
		}
	}

	/// <summary>
	/// Stored as the text "60". CommandTimeout on a command is a separate integer with its own
	/// default.
	/// </summary>
	private string _Timeout;
	[DisplayName("Timeout")]
	[DefaultValue("60")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
	public string Timeout {
		get { return _Timeout; }
		set {
			_Timeout = value;
			SetValue("Timeout", value);
		}
	}

	private string _TypeDetectionScheme;
	[CandidateValue("None,RowScan")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Type Detection Scheme")]
	[DefaultValue("RowScan")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Determines how to determine the data types of columns.")]
	public string TypeDetectionScheme {
		get { return _TypeDetectionScheme; }
		set {
			_TypeDetectionScheme = value;
			SetValue("Type Detection Scheme", value);
		}
	}

	private bool _UseConnectionPooling;
	[DisplayName("Use Connection Pooling")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("This property enables connection pooling.")]
	public bool UseConnectionPooling {
		get { return _UseConnectionPooling; }
		set {
			_UseConnectionPooling = value;
			SetValue("Use Connection Pooling", value);
		}
	}

	private bool _UseSimpleNames;
	[DisplayName("Use Simple Names")]
	[DefaultValue(false)]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Boolean determining if simple names should be used for tables and columns.")]
	public bool UseSimpleNames {
		get { return _UseSimpleNames; }
		set {
			_UseSimpleNames = value;
			SetValue("Use Simple Names", value);
		}
	}

	/// <summary>
	/// Like the other option lists, the candidates guide the property grid but do not restrict the
	/// setter.
	/// </summary>
	private string _ValueInputOption;
	[CandidateValue("UserEntered,Raw")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Value Input Option")]
	[DefaultValue("UserEntered")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Determines how inserted values should be treated.")]
	public string ValueInputOption {
		get { return _ValueInputOption; }
		set {
			_ValueInputOption = value;
			SetValue("Value Input Option", value);
		}
	}

	private string _ValueRenderOption;
	[CandidateValue("FormattedValue,UnformattedValue,Formula")]
	[TypeConverter(typeof(GoogleSheetsConnectionStringBuilderConverter))]
	[DisplayName("Value Render Option")]
	[DefaultValue("FormattedValue")]
	[RefreshProperties(RefreshProperties.All)]
	[Description("Determines how values should be rendered in the output.")]
	public string ValueRenderOption {
		get { return _ValueRenderOption; }
		set {
			_ValueRenderOption = value;
			SetValue("Value Render Option", value);
		}
	}

	private string _Verbosity;
	/// <summary>
	/// Held as the text "1" rather than a number, like the other numeric settings.
	/// </summary>
	[DisplayName("Verbosity")]
	[DefaultValue("1")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Logging")]
	[Description("The verbosity level that determines the amount of detail included in the log file.")]
	public string Verbosity {
		get { return _Verbosity; }
		set {
			_Verbosity = value;
			SetValue("Verbosity", value);
		}
	}

	private string _Views;
	[DisplayName("Views")]
	[DefaultValue("")]
	[RefreshProperties(RefreshProperties.All)]
	[Category("Schema")]
	[Description("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.")]
	public string Views {
		get { return _Views; }
		set {
			_Views = value;
			SetValue("Views", value);
		}
	}

	/// <summary>
	/// Reads go through TryGetValue. A documented name returns the typed value and a hidden name
	/// returns its text or null; any other name throws ArgumentException.
	/// </summary>
	public override object this[string key] {
		get {
			object value = null;
			// For example, this["Batch Size"] normalizes to "batchsize", a hidden name, and
			// returns null when it was never set instead of throwing.
			if (TryGetValue(key, out value)) return value;
			throw InvalidKeyword(key);
		}
		// Writes go through TrySetValue. A name that is neither documented nor hidden throws the
		// same "Keyword not supported" exception.
		set { if (!TrySetValue(key, value)) { throw InvalidKeyword(key); } }
	}

	/// <summary>Puts every setting back to its default and drops the hidden options.</summary>
	public override void Clear() {
		// Emptying the base store first makes ShouldSerialize false for every key, so
		// ConnectionString returns an empty string until a setting is written again.
		base.Clear();
		// Assigning the fields directly, not through the properties, resets the values without
		// putting anything back into the base store.
		_APIKey = "";
		_AutoAdjustRange = false;
		_AutoCache = false;
		_CacheConnection = "";
		_CacheLocation = "%APPDATA%\\CData\\GoogleSheets Data Provider";
		_CacheMetadata = false;
		_CacheProvider = "";
		_CacheTolerance = "600";
		_ConnectionLifeTime = "0";
		_DateTimeRenderOption = "SerialNumber";
		_DefineTables = "";
		_DeleteRowOrColumn = false;
		_FirewallPassword = "";
		_FirewallPort = "";
		_FirewallServer = "";
		_FirewallType = "NONE";
		_FirewallUser = "";
		_FolderId = "";
		_FolderName = "";
		_Header = true;
		_InitiateOAuth = "OFF";
		_InsertDataOption = "Overwrite";
		_Location = "%APPDATA%\\CData\\GoogleSheets Data Provider\\Schema";
		_Logfile = "";
		_MaxLogFileCount = "";
		_MaxLogFileSize = "100MB";
		_MaxRows = "-1";
		_NullValueMode = "ReadAsNull";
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
		_OAuthSettingsLocation = "%APPDATA%\\CData\\GoogleSheets Data Provider\\OAuthSettings.txt";
		_OAuthVerifier = "";
		_Offline = false;
		_Orientation = "Vertical";
		_Other = "";
		_PageSize = "1000";
		_PercentageToDecimal = false;
		_PoolIdleTimeout = "";
		_PoolMaxSize = "100";
		_PoolMinSize = "1";
		_PoolWaitTime = "";
		_PrimaryKeyIdentifier = "";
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
		_RowScanDepth = "50";
		_RTK = "";
		_ShowEmptyRows = false;
		_ShowTrashedFiles = false;
		_Spreadsheet = "";
		_SSLServerCert = "";
		_SupportEnhancedSQL = true;
		_Tables = "";
		_TeamDriveSupport = false;
		_Timeout = "60";
		_TypeDetectionScheme = "RowScan";
		_UseConnectionPooling = false;
		_UseSimpleNames = false;
		_ValueInputOption = "UserEntered";
		_ValueRenderOption = "FormattedValue";
		_Verbosity = "1";
		_Views = "";
		// Dropping the dictionary discards every hidden option. The next access to
		// UndocumentedProperties makes a new, empty one.
		_undocumentedProperties = null;
	}

	/// <summary>The documented settings by display name.</summary>
	public override ICollection Keys {
		get {
			// Built once on first use. The order of these names is the order ConnectionString
			// writes the settings.
			if (_validKeyWords == null) {
				List<string> kwl = new List<string>();
				kwl.Add("API Key");
				kwl.Add("Auto Adjust Range");
				kwl.Add("Auto Cache");
				kwl.Add("Cache Connection");
				kwl.Add("Cache Location");
				kwl.Add("Cache Metadata");
				kwl.Add("Cache Provider");
				kwl.Add("Cache Tolerance");
				kwl.Add("Connection Life Time");
				kwl.Add("Date Time Render Option");
				kwl.Add("Define Tables");
				kwl.Add("Delete Row Or Column");
				kwl.Add("Firewall Password");
				kwl.Add("Firewall Port");
				kwl.Add("Firewall Server");
				kwl.Add("Firewall Type");
				kwl.Add("Firewall User");
				kwl.Add("Folder Id");
				kwl.Add("Folder Name");
				kwl.Add("Header");
				kwl.Add("Initiate OAuth");
				kwl.Add("Insert Data Option");
				kwl.Add("Location");
				kwl.Add("Logfile");
				kwl.Add("Max Log File Count");
				kwl.Add("Max Log File Size");
				kwl.Add("Max Rows");
				kwl.Add("Null Value Mode");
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
				kwl.Add("Orientation");
				kwl.Add("Other");
				kwl.Add("Page Size");
				kwl.Add("Percentage To Decimal");
				kwl.Add("Pool Idle Timeout");
				kwl.Add("Pool Max Size");
				kwl.Add("Pool Min Size");
				kwl.Add("Pool Wait Time");
				kwl.Add("Primary Key Identifier");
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
				kwl.Add("Row Scan Depth");
				kwl.Add("RTK");
				kwl.Add("Show Empty Rows");
				kwl.Add("Show Trashed Files");
				kwl.Add("Spreadsheet");
				kwl.Add("SSL Server Cert");
				kwl.Add("Support Enhanced SQL");
				kwl.Add("Tables");
				kwl.Add("Team Drive Support");
				kwl.Add("Timeout");
				kwl.Add("Type Detection Scheme");
				kwl.Add("Use Connection Pooling");
				kwl.Add("Use Simple Names");
				kwl.Add("Value Input Option");
				kwl.Add("Value Render Option");
				kwl.Add("Verbosity");
				kwl.Add("Views");
				// The read-only wrapper over an array copy keeps callers from adding or removing
				// names.
				_validKeyWords = new ReadOnlyCollection<string>(kwl.ToArray());
			}
			return _validKeyWords;
		}
	}

	/// <summary>Resets a setting, named by its display name, that the string holds.</summary>
	public override bool Remove(string key) {
		// Each branch matches the display name exactly apart from case, then needs base.Remove to
		// succeed. If the base store lacks the key, the && stops that branch, no later name can
		// match, and the method returns false with the field unchanged.
		if (_comparer.Compare(key, "API Key") == 0 && base.Remove(key)) {
			// Removing resets the field to the same default Clear uses, so TryGetValue reports the
			// default afterwards and ConnectionString omits the setting.
			_APIKey = "";
			return true;
		}
		else if (_comparer.Compare(key, "Auto Adjust Range") == 0 && base.Remove(key)) {
			_AutoAdjustRange = false;
			return true;
		}
		else if (_comparer.Compare(key, "Auto Cache") == 0 && base.Remove(key)) {
			// For example, Remove("auto cache") reaches this branch and resets AutoCache, while
			// Remove("AutoCache") matches no branch because the spacing differs.
			_AutoCache = false;
			return true;
		}
		else if (_comparer.Compare(key, "Cache Connection") == 0 && base.Remove(key)) {
			_CacheConnection = "";
			return true;
		}
		else if (_comparer.Compare(key, "Cache Location") == 0 && base.Remove(key)) {
			_CacheLocation = "%APPDATA%\\CData\\GoogleSheets Data Provider";
			return true;
		}
		else if (_comparer.Compare(key, "Cache Metadata") == 0 && base.Remove(key)) {
			_CacheMetadata = false;
			return true;
		}
		else if (_comparer.Compare(key, "Cache Provider") == 0 && base.Remove(key)) {
			_CacheProvider = "";
			return true;
		}
		else if (_comparer.Compare(key, "Cache Tolerance") == 0 && base.Remove(key)) {
			_CacheTolerance = "600";
			return true;
		}
		else if (_comparer.Compare(key, "Connection Life Time") == 0 && base.Remove(key)) {
			_ConnectionLifeTime = "0";
			return true;
		}
		else if (_comparer.Compare(key, "Date Time Render Option") == 0 && base.Remove(key)) {
			_DateTimeRenderOption = "SerialNumber";
			return true;
		}
		else if (_comparer.Compare(key, "Define Tables") == 0 && base.Remove(key)) {
			_DefineTables = "";
			return true;
		}
		else if (_comparer.Compare(key, "Delete Row Or Column") == 0 && base.Remove(key)) {
			_DeleteRowOrColumn = false;
			return true;
		}
		else if (_comparer.Compare(key, "Firewall Password") == 0 && base.Remove(key)) {
			_FirewallPassword = "";
			return true;
		}
		else if (_comparer.Compare(key, "Firewall Port") == 0 && base.Remove(key)) {
			_FirewallPort = "";
			return true;
		}
		else if (_comparer.Compare(key, "Firewall Server") == 0 && base.Remove(key)) {
			_FirewallServer = "";
			return true;
		}
		else if (_comparer.Compare(key, "Firewall Type") == 0 && base.Remove(key)) {
			_FirewallType = "NONE";
			return true;
		}
		else if (_comparer.Compare(key, "Firewall User") == 0 && base.Remove(key)) {
			_FirewallUser = "";
			return true;
		}
		else if (_comparer.Compare(key, "Folder Id") == 0 && base.Remove(key)) {
			_FolderId = "";
			return true;
		}
		else if (_comparer.Compare(key, "Folder Name") == 0 && base.Remove(key)) {
			_FolderName = "";
			return true;
		}
		else if (_comparer.Compare(key, "Header") == 0 && base.Remove(key)) {
			// Header resets to true, matching its default.
			_Header = true;
			return true;
		}
		else if (_comparer.Compare(key, "Initiate OAuth") == 0 && base.Remove(key)) {
			_InitiateOAuth = "OFF";
			return true;
		}
		else if (_comparer.Compare(key, "Insert Data Option") == 0 && base.Remove(key)) {
			_InsertDataOption = "Overwrite";
			return true;
		}
		else if (_comparer.Compare(key, "Location") == 0 && base.Remove(key)) {
			_Location = "%APPDATA%\\CData\\GoogleSheets Data Provider\\Schema";
			return true;
		}
		else if (_comparer.Compare(key, "Logfile") == 0 && base.Remove(key)) {
			_Logfile = "";
			return true;
		}
		else if (_comparer.Compare(key, "Max Log File Count") == 0 && base.Remove(key)) {
			_MaxLogFileCount = "";
			return true;
		}
		else if (_comparer.Compare(key, "Max Log File Size") == 0 && base.Remove(key)) {
			_MaxLogFileSize = "100MB";
			return true;
		}
		else if (_comparer.Compare(key, "Max Rows") == 0 && base.Remove(key)) {
			_MaxRows = "-1";
			return true;
		}
		else if (_comparer.Compare(key, "Null Value Mode") == 0 && base.Remove(key)) {
			_NullValueMode = "ReadAsNull";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Access Token") == 0 && base.Remove(key)) {
			_OAuthAccessToken = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Client Id") == 0 && base.Remove(key)) {
			_OAuthClientId = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Client Secret") == 0 && base.Remove(key)) {
			_OAuthClientSecret = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Cert") == 0 && base.Remove(key)) {
			_OAuthJWTCert = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Cert Password") == 0 && base.Remove(key)) {
			_OAuthJWTCertPassword = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Cert Subject") == 0 && base.Remove(key)) {
			// The subject resets to "*", its non-empty default.
			_OAuthJWTCertSubject = "*";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Cert Type") == 0 && base.Remove(key)) {
			_OAuthJWTCertType = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Issuer") == 0 && base.Remove(key)) {
			_OAuthJWTIssuer = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth JWT Subject") == 0 && base.Remove(key)) {
			_OAuthJWTSubject = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Refresh Token") == 0 && base.Remove(key)) {
			_OAuthRefreshToken = "";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Settings Location") == 0 && base.Remove(key)) {
			_OAuthSettingsLocation = "%APPDATA%\\CData\\GoogleSheets Data Provider\\OAuthSettings.txt";
			return true;
		}
		else if (_comparer.Compare(key, "OAuth Verifier") == 0 && base.Remove(key)) {
			_OAuthVerifier = "";
			return true;
		}
		else if (_comparer.Compare(key, "Offline") == 0 && base.Remove(key)) {
			_Offline = false;
			return true;
		}
		else if (_comparer.Compare(key, "Orientation") == 0 && base.Remove(key)) {
			_Orientation = "Vertical";
			return true;
		}
		else if (_comparer.Compare(key, "Other") == 0 && base.Remove(key)) {
			_Other = "";
			return true;
		}
		else if (_comparer.Compare(key, "Page Size") == 0 && base.Remove(key)) {
			_PageSize = "1000";
			return true;
		}
		else if (_comparer.Compare(key, "Percentage To Decimal") == 0 && base.Remove(key)) {
			_PercentageToDecimal = false;
			return true;
		}
		else if (_comparer.Compare(key, "Pool Idle Timeout") == 0 && base.Remove(key)) {
			_PoolIdleTimeout = "";
			return true;
		}
		else if (_comparer.Compare(key, "Pool Max Size") == 0 && base.Remove(key)) {
			_PoolMaxSize = "100";
			return true;
		}
		else if (_comparer.Compare(key, "Pool Min Size") == 0 && base.Remove(key)) {
			_PoolMinSize = "1";
			return true;
		}
		else if (_comparer.Compare(key, "Pool Wait Time") == 0 && base.Remove(key)) {
			_PoolWaitTime = "";
			return true;
		}
		else if (_comparer.Compare(key, "Primary Key Identifier") == 0 && base.Remove(key)) {
			_PrimaryKeyIdentifier = "";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Auth Scheme") == 0 && base.Remove(key)) {
			_ProxyAuthScheme = "BASIC";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Auto Detect") == 0 && base.Remove(key)) {
			// Resets to true, its default.
			_ProxyAutoDetect = true;
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Exceptions") == 0 && base.Remove(key)) {
			_ProxyExceptions = "";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Password") == 0 && base.Remove(key)) {
			_ProxyPassword = "";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Port") == 0 && base.Remove(key)) {
			_ProxyPort = "80";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy Server") == 0 && base.Remove(key)) {
			_ProxyServer = "";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy SSL Type") == 0 && base.Remove(key)) {
			_ProxySSLType = "AUTO";
			return true;
		}
		else if (_comparer.Compare(key, "Proxy User") == 0 && base.Remove(key)) {
			_ProxyUser = "";
			return true;
		}
		else if (_comparer.Compare(key, "Pseudo Columns") == 0 && base.Remove(key)) {
			_PseudoColumns = "";
			return true;
		}
		else if (_comparer.Compare(key, "Readonly") == 0 && base.Remove(key)) {
			_Readonly = false;
			return true;
		}
		else if (_comparer.Compare(key, "Row Scan Depth") == 0 && base.Remove(key)) {
			_RowScanDepth = "50";
			return true;
		}
		else if (_comparer.Compare(key, "RTK") == 0 && base.Remove(key)) {
			_RTK = "";
			return true;
		}
		else if (_comparer.Compare(key, "Show Empty Rows") == 0 && base.Remove(key)) {
			_ShowEmptyRows = false;
			return true;
		}
		else if (_comparer.Compare(key, "Show Trashed Files") == 0 && base.Remove(key)) {
			_ShowTrashedFiles = false;
			return true;
		}
		else if (_comparer.Compare(key, "Spreadsheet") == 0 && base.Remove(key)) {
			_Spreadsheet = "";
			return true;
		}
		else if (_comparer.Compare(key, "SSL Server Cert") == 0 && base.Remove(key)) {
			_SSLServerCert = "";
			return true;
		}
		else if (_comparer.Compare(key, "Support Enhanced SQL") == 0 && base.Remove(key)) {
			_SupportEnhancedSQL = true;
			return true;
		}
		else if (_comparer.Compare(key, "Tables") == 0 && base.Remove(key)) {
			_Tables = "";
			return true;
		}
		else if (_comparer.Compare(key, "Team Drive Support") == 0 && base.Remove(key)) {
			_TeamDriveSupport = false;
			return true;
		}
		else if (_comparer.Compare(key, "Timeout") == 0 && base.Remove(key)) {
			_Timeout = "60";
			return true;
		}
		else if (_comparer.Compare(key, "Type Detection Scheme") == 0 && base.Remove(key)) {
			_TypeDetectionScheme = "RowScan";
			return true;
		}
		else if (_comparer.Compare(key, "Use Connection Pooling") == 0 && base.Remove(key)) {
			_UseConnectionPooling = false;
			return true;
		}
		else if (_comparer.Compare(key, "Use Simple Names") == 0 && base.Remove(key)) {
			_UseSimpleNames = false;
			return true;
		}
		else if (_comparer.Compare(key, "Value Input Option") == 0 && base.Remove(key)) {
			_ValueInputOption = "UserEntered";
			return true;
		}
		else if (_comparer.Compare(key, "Value Render Option") == 0 && base.Remove(key)) {
			_ValueRenderOption = "FormattedValue";
			return true;
		}
		else if (_comparer.Compare(key, "Verbosity") == 0 && base.Remove(key)) {
			_Verbosity = "1";
			return true;
		}
		else if (_comparer.Compare(key, "Views") == 0 && base.Remove(key)) {
			_Views = "";
			return true;
		}
		// Hidden options and unknown names always end here. Remove never touches
		// UndocumentedProperties.
		return false;
	}

	public override bool ContainsKey(string keyword) {
		// Whitespace is stripped and the result lowered before the switch, so "Proxy  Port" and
		// "PROXYPORT" both match. A null keyword makes Regex.Replace throw ArgumentNullException.
		string key = regex.Replace(keyword, string.Empty).ToLowerInvariant();
		switch (key) {
			case "apikey":
			case "autoadjustrange":
			case "autocache":
			case "cacheconnection":
			case "cachelocation":
			case "cachemetadata":
			case "cacheprovider":
			case "cachetolerance":
			case "connectionlifetime":
			case "datetimerenderoption":
			case "definetables":
			case "deleteroworcolumn":
			case "firewallpassword":
			case "firewallport":
			case "firewallserver":
			case "firewalltype":
			case "firewalluser":
			case "folderid":
			case "foldername":
			case "header":
			case "initiateoauth":
			case "insertdataoption":
			case "location":
			case "logfile":
			case "maxlogfilecount":
			case "maxlogfilesize":
			case "maxrows":
			case "nullvaluemode":
			case "oauthaccesstoken":
			case "oauthclientid":
			case "oauthclientsecret":
			case "oauthjwtcert":
			case "oauthjwtcertpassword":
			case "oauthjwtcertsubject":
			case "oauthjwtcerttype":
			case "oauthjwtissuer":
			case "oauthjwtsubject":
			case "oauthrefreshtoken":
			case "oauthsettingslocation":
			case "oauthverifier":
			case "offline":
			case "orientation":
			case "other":
			case "pagesize":
			case "percentagetodecimal":
			case "poolidletimeout":
			case "poolmaxsize":
			case "poolminsize":
			case "poolwaittime":
			case "primarykeyidentifier":
			case "proxyauthscheme":
			case "proxyautodetect":
			case "proxyexceptions":
			case "proxypassword":
			case "proxyport":
			case "proxyserver":
			case "proxyssltype":
			case "proxyuser":
			case "pseudocolumns":
			case "readonly":
			case "rowscandepth":
			case "rtk":
			case "showemptyrows":
			case "showtrashedfiles":
			case "spreadsheet":
			case "sslservercert":
			case "supportenhancedsql":
			case "tables":
			case "teamdrivesupport":
			case "timeout":
			case "typedetectionscheme":
			case "useconnectionpooling":
			case "usesimplenames":
			case "valueinputoption":
			case "valuerenderoption":
			case "verbosity":
			case "views":
				// A documented name counts as present whether or not it was ever set, so this
				// reports supported names rather than assigned ones.
				return true;
		}
		// Any other name, hidden options included, is looked up in the base store with the
		// spelling passed in. Hidden values live only in UndocumentedProperties, so
		// ContainsKey("batchsize") gets its answer from the base store alone.
		return base.ContainsKey(keyword);
	}

	private Exception InvalidKeyword(string keyword) {
		// The exception is returned, not thrown, so the indexer raises it with its own throw
		// statement.
		return new ArgumentException(string.Format("Keyword not supported: '{0}'", keyword));
	}

	private void SetValue(string key, object value) {
		// Convert.ToString uses the current culture here, unlike the invariant conversion in
		// ConnectionString. For the strings and booleans the setters pass in, the text is the
		// same.
		base[key] = value == null ? null : Convert.ToString(value);
	}

	/// <summary>Reads a setting by any spelling of its name; a hidden option reads as its value or null.</summary>
	public override bool TryGetValue(string key, out object value) {
		// Uses the same normalization as ContainsKey, so "Use Simple Names" becomes
		// "usesimplenames".
		key = regex.Replace(key, string.Empty).ToLowerInvariant();
		value = null;
		switch (key) {
			// Each documented name returns its typed property, so string settings return their
			// text, defaults included.
			case "apikey": value = APIKey; return true;
			// Boolean settings come back boxed as bool, not as the "True" or "False" text held in
			// the base store.
			case "autoadjustrange": value = AutoAdjustRange; return true;
			case "autocache": value = AutoCache; return true;
			case "cacheconnection": value = CacheConnection; return true;
			case "cachelocation": value = CacheLocation; return true;
			case "cachemetadata": value = CacheMetadata; return true;
			case "cacheprovider": value = CacheProvider; return true;
			case "cachetolerance": value = CacheTolerance; return true;
			case "connectionlifetime": value = ConnectionLifeTime; return true;
			case "datetimerenderoption": value = DateTimeRenderOption; return true;
			case "definetables": value = DefineTables; return true;
			case "deleteroworcolumn": value = DeleteRowOrColumn; return true;
			case "firewallpassword": value = FirewallPassword; return true;
			case "firewallport": value = FirewallPort; return true;
			case "firewallserver": value = FirewallServer; return true;
			case "firewalltype": value = FirewallType; return true;
			case "firewalluser": value = FirewallUser; return true;
			case "folderid": value = FolderId; return true;
			case "foldername": value = FolderName; return true;
			case "header": value = Header; return true;
			case "initiateoauth": value = InitiateOAuth; return true;
			case "insertdataoption": value = InsertDataOption; return true;
			case "location": value = Location; return true;
			case "logfile": value = Logfile; return true;
			case "maxlogfilecount": value = MaxLogFileCount; return true;
			case "maxlogfilesize": value = MaxLogFileSize; return true;
			case "maxrows": value = MaxRows; return true;
			case "nullvaluemode": value = NullValueMode; return true;
			case "oauthaccesstoken": value = OAuthAccessToken; return true;
			case "oauthclientid": value = OAuthClientId; return true;
			case "oauthclientsecret": value = OAuthClientSecret; return true;
			case "oauthjwtcert": value = OAuthJWTCert; return true;
			case "oauthjwtcertpassword": value = OAuthJWTCertPassword; return true;
			case "oauthjwtcertsubject": value = OAuthJWTCertSubject; return true;
			case "oauthjwtcerttype": value = OAuthJWTCertType; return true;
			case "oauthjwtissuer": value = OAuthJWTIssuer; return true;
			case "oauthjwtsubject": value = OAuthJWTSubject; return true;
			case "oauthrefreshtoken": value = OAuthRefreshToken; return true;
			case "oauthsettingslocation": value = OAuthSettingsLocation; return true;
			case "oauthverifier": value = OAuthVerifier; return true;
			case "offline": value = Offline; return true;
			case "orientation": value = Orientation; return true;
			case "other": value = Other; return true;
			case "pagesize": value = PageSize; return true;
			case "percentagetodecimal": value = PercentageToDecimal; return true;
			case "poolidletimeout": value = PoolIdleTimeout; return true;
			case "poolmaxsize": value = PoolMaxSize; return true;
			case "poolminsize": value = PoolMinSize; return true;
			case "poolwaittime": value = PoolWaitTime; return true;
			case "primarykeyidentifier": value = PrimaryKeyIdentifier; return true;
			case "proxyauthscheme": value = ProxyAuthScheme; return true;
			case "proxyautodetect": value = ProxyAutoDetect; return true;
			case "proxyexceptions": value = ProxyExceptions; return true;
			case "proxypassword": value = ProxyPassword; return true;
			case "proxyport": value = ProxyPort; return true;
			case "proxyserver": value = ProxyServer; return true;
			case "proxyssltype": value = ProxySSLType; return true;
			case "proxyuser": value = ProxyUser; return true;
			case "pseudocolumns": value = PseudoColumns; return true;
			case "readonly": value = Readonly; return true;
			case "rowscandepth": value = RowScanDepth; return true;
			case "rtk": value = RTK; return true;
			case "showemptyrows": value = ShowEmptyRows; return true;
			case "showtrashedfiles": value = ShowTrashedFiles; return true;
			case "spreadsheet": value = Spreadsheet; return true;
			case "sslservercert": value = SSLServerCert; return true;
			case "supportenhancedsql": value = SupportEnhancedSQL; return true;
			case "tables": value = Tables; return true;
			case "teamdrivesupport": value = TeamDriveSupport; return true;
			case "timeout": value = Timeout; return true;
			case "typedetectionscheme": value = TypeDetectionScheme; return true;
			case "useconnectionpooling": value = UseConnectionPooling; return true;
			case "usesimplenames": value = UseSimpleNames; return true;
			case "valueinputoption": value = ValueInputOption; return true;
			case "valuerenderoption": value = ValueRenderOption; return true;
			case "verbosity": value = Verbosity; return true;
			case "views": value = Views; return true;
		}
		// A hidden name reports true even when it was never set, with value left null.
		if (ProviderUndocumentedPropertyList.Contains(key)) {
			string hidden;
			// Dictionary.TryGetValue sets hidden to null when the key is absent, and that null is
			// what the method returns.
			UndocumentedProperties.TryGetValue(key, out hidden);
			value = hidden;
			return true;
		}
		// Unknown names give false with value null. The indexer turns this into an
		// ArgumentException.
		return false;
	}

	/// <summary>
	/// Holds hidden options by their normalized lowercase name. These values never enter the base
	/// store, so ShouldSerialize and the base ContainsKey do not see them.
	/// </summary>
	private Dictionary<string, string> _undocumentedProperties = null;
	internal Dictionary<string, string> UndocumentedProperties {
		get {
			// Created on first access and discarded by Clear. It uses the default case-sensitive
			// comparer, which suits the lowered keys TrySetValue writes.
			if (_undocumentedProperties == null) _undocumentedProperties = new Dictionary<string, string>();
			return _undocumentedProperties;
		}
	}

	private List<string> _providerUndocumentedPropertyList = null;
	private List<string> ProviderUndocumentedPropertyList {
		get {
			// Each builder gets its own list from the static factory on first use.
			if (_providerUndocumentedPropertyList == null) _providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
			return _providerUndocumentedPropertyList;
		}
	}

	private static List<string> GetDefaultUndocumentedPropertyList() {
		// The names are lowercase with no spaces, so they compare directly with normalized keys.
		// Contains scans the list from the start.
		return new List<string>(new string[] {
			"allowloadlocalinfile", "allowlocalinfile", "allowreadonlycolumnsinupdate", "batchsize",
			"booleanasbit", "booleancolumnsize", "cachecommandtimeout", "cachedriver", "cacheoptions",
			"cacheschema", "cachestatusconnection", "cachestatusprovider", "cachetransactionsize", "callbackurl",
			"charset", "checkpromptmode", "class", "clientculture", "connectonopen", "connecttimeout",
			"contentbidiformatstr", "convertdatetimetogmt", "culture", "database", "datestringformat",
			"datetimestringformat", "defaultcolumnsize", "defaultdecimalprecision", "defaultdecimalscale",
			"defaultdomain", "defaulttimestampscale", "directquerylimit", "disabletelemetry", "driver",
			"emptydatevalue", "enableforeignkeydetection", "enableloosecriteriaevaluation", "enablemultipesyncs",
			"enablepowerbicriteriamodifier", "encalgo", "enciv", "enckey", "enckeylen", "excludeembeddedschemas",
			"executestoredprocforschema", "hideconnectionstringinlog", "ignoretypeerrors", "ignoretypes",
			"includedualtable", "includesynonyms", "jar", "jdbcdriverclassname", "jdbcurl", "limitkeysize",
			"logprefix", "maptoint", "maptolongvarchar", "maptowvarchar", "maximumcolumnsize", "maxkeycolumnsize",
			"maxprecision", "maxthreads", "metadatabidiformatstr", "minimumdatetime", "oauthencryptkey",
			"oauthtokenleasetime", "odadriverclass", "odajndiname", "odapassword", "odapropertyconfigid",
			"odaurl", "odauser", "oemkey", "password", "preferreddateformats", "preloaddatalocation",
			"prompt", "pwd", "querycache", "remarksreporting", "replaceinvaliddateswithnull", "replaceinvalidtypeswithnull",
			"replicateignoredeletederrors", "replicateinterval", "replicatestartdate", "returncatalog",
			"returnschema", "returnviewsastables", "schemacacheduration", "selectmethod", "setbigstringtryclob",
			"sslcert", "supportaccesslinkedmode", "supportscatalogsintabledefinitions", "supportsschemasintabledefinitions",
			"throwskeynotfound", "timestringformat", "transactionasbatch", "uid", "uppercaseidentifiers",
			"url", "usecacheinaccesslinkedmode", "user", "username", "validatestoredprocedureparameters",
		});
	}

	/// <summary>Sets a setting by any spelling of its name; false for a name that is neither documented nor hidden.</summary>
	private bool TrySetValue(string key, object value) {
		// Uses the same normalization as TryGetValue and ContainsKey, so any spelling that reads a
		// setting can also write it.
		key = regex.Replace(key, string.Empty).ToLowerInvariant();
		switch (key) {
			// Convert.ToString turns null into an empty string. Assigning null through the indexer
			// therefore stores "", and the setting is still written by ConnectionString.
			case "apikey": APIKey = Convert.ToString(value); return true;
			// Convert.ToBoolean accepts a bool, a number (non-zero is true), or the strings "true"
			// and "false" in any case. Text such as "yes" or "1" throws FormatException, and null
			// gives false.
			case "autoadjustrange": AutoAdjustRange = Convert.ToBoolean(value); return true;
			case "autocache": AutoCache = Convert.ToBoolean(value); return true;
			case "cacheconnection": CacheConnection = Convert.ToString(value); return true;
			case "cachelocation": CacheLocation = Convert.ToString(value); return true;
			case "cachemetadata": CacheMetadata = Convert.ToBoolean(value); return true;
			case "cacheprovider": CacheProvider = Convert.ToString(value); return true;
			case "cachetolerance": CacheTolerance = Convert.ToString(value); return true;
			case "connectionlifetime": ConnectionLifeTime = Convert.ToString(value); return true;
			case "datetimerenderoption": DateTimeRenderOption = Convert.ToString(value); return true;
			case "definetables": DefineTables = Convert.ToString(value); return true;
			case "deleteroworcolumn": DeleteRowOrColumn = Convert.ToBoolean(value); return true;
			case "firewallpassword": FirewallPassword = Convert.ToString(value); return true;
			case "firewallport": FirewallPort = Convert.ToString(value); return true;
			case "firewallserver": FirewallServer = Convert.ToString(value); return true;
			case "firewalltype": FirewallType = Convert.ToString(value); return true;
			case "firewalluser": FirewallUser = Convert.ToString(value); return true;
			case "folderid": FolderId = Convert.ToString(value); return true;
			case "foldername": FolderName = Convert.ToString(value); return true;
			// For example, "Header=false" in a connection string sets Header to false and stores
			// the text "False" under "Header".
			case "header": Header = Convert.ToBoolean(value); return true;
			case "initiateoauth": InitiateOAuth = Convert.ToString(value); return true;
			case "insertdataoption": InsertDataOption = Convert.ToString(value); return true;
			case "location": Location = Convert.ToString(value); return true;
			case "logfile": Logfile = Convert.ToString(value); return true;
			case "maxlogfilecount": MaxLogFileCount = Convert.ToString(value); return true;
			case "maxlogfilesize": MaxLogFileSize = Convert.ToString(value); return true;
			case "maxrows": MaxRows = Convert.ToString(value); return true;
			case "nullvaluemode": NullValueMode = Convert.ToString(value); return true;
			case "oauthaccesstoken": OAuthAccessToken = Convert.ToString(value); return true;
			case "oauthclientid": OAuthClientId = Convert.ToString(value); return true;
			case "oauthclientsecret": OAuthClientSecret = Convert.ToString(value); return true;
			case "oauthjwtcert": OAuthJWTCert = Convert.ToString(value); return true;
			case "oauthjwtcertpassword": OAuthJWTCertPassword = Convert.ToString(value); return true;
			case "oauthjwtcertsubject": OAuthJWTCertSubject = Convert.ToString(value); return true;
			case "oauthjwtcerttype": OAuthJWTCertType = Convert.ToString(value); return true;
			case "oauthjwtissuer": OAuthJWTIssuer = Convert.ToString(value); return true;
			case "oauthjwtsubject": OAuthJWTSubject = Convert.ToString(value); return true;
			case "oauthrefreshtoken": OAuthRefreshToken = Convert.ToString(value); return true;
			case "oauthsettingslocation": OAuthSettingsLocation = Convert.ToString(value); return true;
			case "oauthverifier": OAuthVerifier = Convert.ToString(value); return true;
			case "offline": Offline = Convert.ToBoolean(value); return true;
			case "orientation": Orientation = Convert.ToString(value); return true;
			case "other": Other = Convert.ToString(value); return true;
			case "pagesize": PageSize = Convert.ToString(value); return true;
			case "percentagetodecimal": PercentageToDecimal = Convert.ToBoolean(value); return true;
			case "poolidletimeout": PoolIdleTimeout = Convert.ToString(value); return true;
			case "poolmaxsize": PoolMaxSize = Convert.ToString(value); return true;
			case "poolminsize": PoolMinSize = Convert.ToString(value); return true;
			case "poolwaittime": PoolWaitTime = Convert.ToString(value); return true;
			case "primarykeyidentifier": PrimaryKeyIdentifier = Convert.ToString(value); return true;
			case "proxyauthscheme": ProxyAuthScheme = Convert.ToString(value); return true;
			case "proxyautodetect": ProxyAutoDetect = Convert.ToBoolean(value); return true;
			case "proxyexceptions": ProxyExceptions = Convert.ToString(value); return true;
			case "proxypassword": ProxyPassword = Convert.ToString(value); return true;
			case "proxyport": ProxyPort = Convert.ToString(value); return true;
			case "proxyserver": ProxyServer = Convert.ToString(value); return true;
			case "proxyssltype": ProxySSLType = Convert.ToString(value); return true;
			case "proxyuser": ProxyUser = Convert.ToString(value); return true;
			case "pseudocolumns": PseudoColumns = Convert.ToString(value); return true;
			case "readonly": Readonly = Convert.ToBoolean(value); return true;
			case "rowscandepth": RowScanDepth = Convert.ToString(value); return true;
			case "rtk": RTK = Convert.ToString(value); return true;
			case "showemptyrows": ShowEmptyRows = Convert.ToBoolean(value); return true;
			case "showtrashedfiles": ShowTrashedFiles = Convert.ToBoolean(value); return true;
			case "spreadsheet": Spreadsheet = Convert.ToString(value); return true;
			case "sslservercert": SSLServerCert = Convert.ToString(value); return true;
			case "supportenhancedsql": SupportEnhancedSQL = Convert.ToBoolean(value); return true;
			case "tables": Tables = Convert.ToString(value); return true;
			case "teamdrivesupport": TeamDriveSupport = Convert.ToBoolean(value); return true;
			case "timeout": Timeout = Convert.ToString(value); return true;
			case "typedetectionscheme": TypeDetectionScheme = Convert.ToString(value); return true;
			case "useconnectionpooling": UseConnectionPooling = Convert.ToBoolean(value); return true;
			case "usesimplenames": UseSimpleNames = Convert.ToBoolean(value); return true;
			case "valueinputoption": ValueInputOption = Convert.ToString(value); return true;
			case "valuerenderoption": ValueRenderOption = Convert.ToString(value); return true;
			case "verbosity": Verbosity = Convert.ToString(value); return true;
			case "views": Views = Convert.ToString(value); return true;
		}
		// Checked only after the documented names, so a hidden name never shadows a documented
		// one.
		if (ProviderUndocumentedPropertyList.Contains(key)) {
			// For example, this["Batch Size"] = 500 stores "500" under "batchsize". A repeated
			// hidden name overwrites its earlier value, and nothing is added to the base store.
			UndocumentedProperties[key] = Convert.ToString(value);
			return true;
		}
		// The indexer setter converts this false into an ArgumentException.
		return false;
	}

	/// <summary>
	/// One shared instance matches any run of whitespace, spaces and tabs alike, and is used by
	/// every lookup except Remove.
	/// </summary>
	private static Regex regex = new Regex(@"\s+");
  }
}
