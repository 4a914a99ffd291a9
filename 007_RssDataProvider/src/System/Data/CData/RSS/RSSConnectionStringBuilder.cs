using System; 
using System.Collections; 
using System.Collections.Generic; 
using System.ComponentModel; 
using System.Data.Common; 
using System.ComponentModel.Design; 
using System.ComponentModel.Design.Serialization; 
using System.Drawing; 
using System.Drawing.Design; 
using System.Collections.ObjectModel; 
using System.Runtime.CompilerServices; 
using System.Text.RegularExpressions;

namespace System.Data.CData.RSS { 
	 [TypeConverter(typeof(RSSConnectionStringBuilderPropertySorter))]
	 [DefaultProperty("AuthScheme")]
	 public class RSSConnectionStringBuilder : DbConnectionStringBuilder { 

		 private string _AuthScheme;
		 private string _AuthToken;
		 private bool _AutoCache;
		 private string _CacheConnection;
		 private string _CacheLocation;
		 private bool _CacheMetadata;
		 private string _CacheProvider;
		 private string _CacheTolerance;
		 private string _ConnectionLifeTime;
		 private string _FirewallPassword;
		 private string _FirewallPort;
		 private string _FirewallServer;
		 private string _FirewallType;
		 private string _FirewallUser;
		 private string _Format;
		 private string _GenerateSchemaFiles;
		 private string _Location;
		 private string _Logfile;
		 private string _MaxLogFileCount;
		 private string _MaxLogFileSize;
		 private string _MaxRows;
		 private bool _Offline;
		 private string _Other;
		 private string _Password;
		 private string _PoolIdleTimeout;
		 private string _PoolMaxSize;
		 private string _PoolMinSize;
		 private string _PoolWaitTime;
		 private string _ProxyAuthScheme;
		 private bool _ProxyAutoDetect;
		 private string _ProxyExceptions;
		 private string _ProxyPassword;
		 private string _ProxyPort;
		 private string _ProxyServer;
		 private string _ProxySSLType;
		 private string _ProxyUser;
		 private string _PseudoColumns;
		 private string _RTK;
		 private string _SSLServerCert;
		 private bool _SupportEnhancedSQL;
		 private string _Tables;
		 private string _Timeout;
		 private string _URI;
		 private bool _UseConnectionPooling;
		 private string _User;
		 private string _Verbosity;
		 private string _Views;

		private System.Collections.Generic.Dictionary<string, string> _undocumentedProperties;

		private System.Collections.Generic.List<string> _providerUndocumentedPropertyList;
		public RSSConnectionStringBuilder() : this("") {
		} 
		private ReadOnlyCollection<string> _validKeyWords = null;
		StringComparer _comparer = StringComparer.OrdinalIgnoreCase;


		/// <summary>
		/// The string is applied only after Clear, so every field starts from its default and
		/// keywords absent from the string keep that default.
		/// </summary>
		public RSSConnectionStringBuilder(string connString) {
			Clear();

			ConnectionString = connString;
		}

		
		public string ConnectionString {
			get {
				RssDataProvider.ConnectionStringWriter writer = new RssDataProvider.ConnectionStringWriter();

				 // Only keywords stored in the base dictionary are written. Those get there only
				 // through a property setter, so defaults assigned by Clear never appear in the
				 // output. Lower-casing is harmless because TryGetValue strips whitespace and
				 // compares without regard to case, so "Auth Scheme" becomes "authscheme".
				 foreach (string keywordString in Keys)
		        { // iterate the list of keys 
					string keyword = keywordString.ToLowerInvariant();

					object tempValue;
		            // ShouldSerialize asks the base dictionary whether the keyword holds a value.
		            // TryGetValue matches only the known names, the provider's extra names and
		            // "_persist_" keys, so a stored keyword outside those sets is dropped from the
		            // output.
		            if (ShouldSerialize(keyword) && TryGetValue(keyword, out tempValue)) { 
		                // Values are written in the invariant culture, so a bool becomes "True" or
		                // "False" whatever the thread culture is.
		                writer.Add(keyword, (this[keyword] == null) ? null : Convert.ToString(this[keyword], System.Globalization.CultureInfo.InvariantCulture)); 
		            }
		        } // iterate the list of keys

				// Extra provider keywords come last and only when a value was set for them. One
				// that is in the list but never assigned is left out instead of being written
				// empty.
				foreach (string keywordString in ProviderUndocumentedPropertyList) {
		            string keyword = keywordString.ToLowerInvariant();

		            if (UndocumentedProperties.ContainsKey(keyword)) { 
		                writer.Add(keyword, UndocumentedProperties[keyword]); 
		            }
		        } 

				return writer.ToConnectionString();
			}
			set{
				// A null or empty string goes straight to the base class and skips the parser. The
				// fields hold whatever Clear or earlier assignments left in them.
				if (string.IsNullOrEmpty(value)) {
		            base.ConnectionString = value;
		            return;
		        } 
		        // The string is parsed and then re-written, so base.ConnectionString always
		        // receives the writer's normalized form rather than the caller's raw text.
		        RssDataProvider.ConnectionStringParser builder = new RssDataProvider.ConnectionStringParser(value);  

				RssDataProvider.ConnectionStringWriter writer = new RssDataProvider.ConnectionStringWriter(); 
				RssDataProvider.ConnectionStringPair pair;

				while ((pair = builder.Next()) != null)
		        { 
					writer.Add(pair.Key, pair.Value);
		        }


				// The base setter parses this string and assigns each pair through the overridden
				// indexer. That routes every keyword into TrySetValue and the typed properties,
				// and an unknown keyword throws from there.
				base.ConnectionString = writer.ToConnectionString();
			}
		}
		/// <summary>
		/// Gets a collection containing the keywords.
		/// </summary>
		public override ICollection Keys { 
			get {
				// The list is built once per instance and cached. It holds the spaced display
				// names in the same order as the properties, and the getter serializes in this
				// order.
				if (_validKeyWords == null) {
		            var tmpCollection = new List<string>();	
					tmpCollection.Add("Auth Scheme");
					tmpCollection.Add("Auth Token");
					tmpCollection.Add("Auto Cache");
					tmpCollection.Add("Cache Connection");
					tmpCollection.Add("Cache Location");
					tmpCollection.Add("Cache Metadata");
					tmpCollection.Add("Cache Provider");
					tmpCollection.Add("Cache Tolerance");
					tmpCollection.Add("Connection Life Time");
					tmpCollection.Add("Firewall Password");
					tmpCollection.Add("Firewall Port");
					tmpCollection.Add("Firewall Server");
					tmpCollection.Add("Firewall Type");
					tmpCollection.Add("Firewall User");
					tmpCollection.Add("Format");
					tmpCollection.Add("Generate Schema Files");
					tmpCollection.Add("Location");
					tmpCollection.Add("Logfile");
					tmpCollection.Add("Max Log File Count");
					tmpCollection.Add("Max Log File Size");
					tmpCollection.Add("Max Rows");
					tmpCollection.Add("Offline");
					tmpCollection.Add("Other");
					tmpCollection.Add("Password");
					tmpCollection.Add("Pool Idle Timeout");
					tmpCollection.Add("Pool Max Size");
					tmpCollection.Add("Pool Min Size");
					tmpCollection.Add("Pool Wait Time");
					tmpCollection.Add("Proxy Auth Scheme");
					tmpCollection.Add("Proxy Auto Detect");
					tmpCollection.Add("Proxy Exceptions");
					tmpCollection.Add("Proxy Password");
					tmpCollection.Add("Proxy Port");
					tmpCollection.Add("Proxy Server");
					tmpCollection.Add("Proxy SSL Type");
					tmpCollection.Add("Proxy User");
					tmpCollection.Add("Pseudo Columns");
					tmpCollection.Add("RTK");
					tmpCollection.Add("SSL Server Cert");
					tmpCollection.Add("Support Enhanced SQL");
					tmpCollection.Add("Tables");
					tmpCollection.Add("Timeout");
					tmpCollection.Add("URI");
					tmpCollection.Add("Use Connection Pooling");
					tmpCollection.Add("User");
					tmpCollection.Add("Verbosity");
					tmpCollection.Add("Views");
					_validKeyWords = new ReadOnlyCollection<string>(tmpCollection.ToArray());
				}
				return _validKeyWords;
			}
		}

		/// <summary>
		/// Returns whether the keyword lookup was successful.
		/// </summary>
		/// <param name="key">The keyword to remove.</param>
		/// <returns><code>true</code> if the keyword was removed, otherwise <code>false</code></returns>
		public override bool Remove(string key) { 
			// Each branch needs the spaced display name, because the property setters store
			// entries in the base dictionary under that name. The reset values here must match
			// Clear and the DefaultValue attributes, or a removed keyword would read back
			// differently from a fresh builder.
			if (_comparer.Compare("Auth Scheme", key) == 0 && base.Remove(key)) {
				_AuthScheme = "NONE";
				return true;
			}
			if (_comparer.Compare("Auth Token", key) == 0 && base.Remove(key)) {
				_AuthToken = "";
				return true;
			}
			if (_comparer.Compare("Auto Cache", key) == 0 && base.Remove(key)) {
				_AutoCache = false;
				return true;
			}
			if (_comparer.Compare("Cache Connection", key) == 0 && base.Remove(key)) {
				_CacheConnection = "";
				return true;
			}
			if (_comparer.Compare("Cache Location", key) == 0 && base.Remove(key)) {
				// The environment variable is kept unexpanded here. Nothing in this class resolves
				// it.
				_CacheLocation = "%APPDATA%\\CData\\RSS Data Provider";
				return true;
			}
			if (_comparer.Compare("Cache Metadata", key) == 0 && base.Remove(key)) {
				_CacheMetadata = false;
				return true;
			}
			if (_comparer.Compare("Cache Provider", key) == 0 && base.Remove(key)) {
				_CacheProvider = "";
				return true;
			}
			if (_comparer.Compare("Cache Tolerance", key) == 0 && base.Remove(key)) {
				_CacheTolerance = "600";
				return true;
			}
			if (_comparer.Compare("Connection Life Time", key) == 0 && base.Remove(key)) {
				_ConnectionLifeTime = "0";
				return true;
			}
			if (_comparer.Compare("Firewall Password", key) == 0 && base.Remove(key)) {
				_FirewallPassword = "";
				return true;
			}
			if (_comparer.Compare("Firewall Port", key) == 0 && base.Remove(key)) {
				_FirewallPort = "";
				return true;
			}
			if (_comparer.Compare("Firewall Server", key) == 0 && base.Remove(key)) {
				_FirewallServer = "";
				return true;
			}
			if (_comparer.Compare("Firewall Type", key) == 0 && base.Remove(key)) {
				_FirewallType = "NONE";
				return true;
			}
			if (_comparer.Compare("Firewall User", key) == 0 && base.Remove(key)) {
				_FirewallUser = "";
				return true;
			}
			if (_comparer.Compare("Format", key) == 0 && base.Remove(key)) {
				_Format = "RSS";
				return true;
			}
			if (_comparer.Compare("Generate Schema Files", key) == 0 && base.Remove(key)) {
				_GenerateSchemaFiles = "Never";
				return true;
			}
			if (_comparer.Compare("Location", key) == 0 && base.Remove(key)) {
				_Location = "%APPDATA%\\CData\\RSS Data Provider\\Schema";
				return true;
			}
			if (_comparer.Compare("Logfile", key) == 0 && base.Remove(key)) {
				_Logfile = "";
				return true;
			}
			if (_comparer.Compare("Max Log File Count", key) == 0 && base.Remove(key)) {
				_MaxLogFileCount = "";
				return true;
			}
			if (_comparer.Compare("Max Log File Size", key) == 0 && base.Remove(key)) {
				_MaxLogFileSize = "100MB";
				return true;
			}
			if (_comparer.Compare("Max Rows", key) == 0 && base.Remove(key)) {
				// "-1" is the default row limit, the same value Clear assigns.
				_MaxRows = "-1";
				return true;
			}
			if (_comparer.Compare("Offline", key) == 0 && base.Remove(key)) {
				_Offline = false;
				return true;
			}
			if (_comparer.Compare("Other", key) == 0 && base.Remove(key)) {
				_Other = "";
				return true;
			}
			if (_comparer.Compare("Password", key) == 0 && base.Remove(key)) {
				_Password = "";
				return true;
			}
			if (_comparer.Compare("Pool Idle Timeout", key) == 0 && base.Remove(key)) {
				_PoolIdleTimeout = "";
				return true;
			}
			if (_comparer.Compare("Pool Max Size", key) == 0 && base.Remove(key)) {
				_PoolMaxSize = "100";
				return true;
			}
			if (_comparer.Compare("Pool Min Size", key) == 0 && base.Remove(key)) {
				_PoolMinSize = "1";
				return true;
			}
			if (_comparer.Compare("Pool Wait Time", key) == 0 && base.Remove(key)) {
				_PoolWaitTime = "";
				return true;
			}
			if (_comparer.Compare("Proxy Auth Scheme", key) == 0 && base.Remove(key)) {
				_ProxyAuthScheme = "BASIC";
				return true;
			}
			if (_comparer.Compare("Proxy Auto Detect", key) == 0 && base.Remove(key)) {
				// Proxy Auto Detect and Support Enhanced SQL are the only settings that reset to
				// true.
				_ProxyAutoDetect = true;
				return true;
			}
			if (_comparer.Compare("Proxy Exceptions", key) == 0 && base.Remove(key)) {
				_ProxyExceptions = "";
				return true;
			}
			if (_comparer.Compare("Proxy Password", key) == 0 && base.Remove(key)) {
				_ProxyPassword = "";
				return true;
			}
			if (_comparer.Compare("Proxy Port", key) == 0 && base.Remove(key)) {
				_ProxyPort = "80";
				return true;
			}
			if (_comparer.Compare("Proxy Server", key) == 0 && base.Remove(key)) {
				_ProxyServer = "";
				return true;
			}
			if (_comparer.Compare("Proxy SSL Type", key) == 0 && base.Remove(key)) {
				_ProxySSLType = "AUTO";
				return true;
			}
			if (_comparer.Compare("Proxy User", key) == 0 && base.Remove(key)) {
				_ProxyUser = "";
				return true;
			}
			if (_comparer.Compare("Pseudo Columns", key) == 0 && base.Remove(key)) {
				_PseudoColumns = "";
				return true;
			}
			if (_comparer.Compare("RTK", key) == 0 && base.Remove(key)) {
				_RTK = "";
				return true;
			}
			if (_comparer.Compare("SSL Server Cert", key) == 0 && base.Remove(key)) {
				_SSLServerCert = "";
				return true;
			}
			if (_comparer.Compare("Support Enhanced SQL", key) == 0 && base.Remove(key)) {
				_SupportEnhancedSQL = true;
				return true;
			}
			if (_comparer.Compare("Tables", key) == 0 && base.Remove(key)) {
				_Tables = "";
				return true;
			}
			if (_comparer.Compare("Timeout", key) == 0 && base.Remove(key)) {
				_Timeout = "60";
				return true;
			}
			if (_comparer.Compare("URI", key) == 0 && base.Remove(key)) {
				_URI = "";
				return true;
			}
			if (_comparer.Compare("Use Connection Pooling", key) == 0 && base.Remove(key)) {
				_UseConnectionPooling = false;
				return true;
			}
			if (_comparer.Compare("User", key) == 0 && base.Remove(key)) {
				_User = "";
				return true;
			}
			if (_comparer.Compare("Verbosity", key) == 0 && base.Remove(key)) {
				_Verbosity = "1";
				return true;
			}
			if (_comparer.Compare("Views", key) == 0 && base.Remove(key)) {
				_Views = "";
				return true;
			}
			// Unknown keywords, and the unspaced forms such as "AuthScheme", return false and
			// leave everything unchanged, even though ContainsKey accepts them.
			return false;
		}

		/// <summary>
		/// Resets the connection string to default values.
		/// </summary>
		public override void Clear() {
			// These defaults must stay equal to the Remove branches and the DefaultValue
			// attributes on the properties. The entries held in the base dictionary are removed too.
			base.Clear();
			_AuthScheme = "NONE";
			_AuthToken = "";
			_AutoCache = false;
			_CacheConnection = "";
			_CacheLocation = "%APPDATA%\\CData\\RSS Data Provider";
			_CacheMetadata = false;
			_CacheProvider = "";
			_CacheTolerance = "600";
			_ConnectionLifeTime = "0";
			_FirewallPassword = "";
			_FirewallPort = "";
			_FirewallServer = "";
			_FirewallType = "NONE";
			_FirewallUser = "";
			_Format = "RSS";
			_GenerateSchemaFiles = "Never";
			_Location = "%APPDATA%\\CData\\RSS Data Provider\\Schema";
			_Logfile = "";
			_MaxLogFileCount = "";
			_MaxLogFileSize = "100MB";
			_MaxRows = "-1";
			_Offline = false;
			_Other = "";
			_Password = "";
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
			_RTK = "";
			_SSLServerCert = "";
			_SupportEnhancedSQL = true;
			_Tables = "";
			_Timeout = "60";
			_URI = "";
			_UseConnectionPooling = false;
			_User = "";
			_Verbosity = "1";
			_Views = "";

				// Extra provider values are dropped by releasing the dictionary.
				// UndocumentedProperties recreates it empty on next use.
				_undocumentedProperties = null;
		} 

	    /// <summary>
	    /// Indicates whether the specified key exists in this <see cref="RSSConnectionStringBuilder"/> instance.
	    /// </summary>
		/// <returns><c>true</c> if the <see cref="RSSConnectionStringBuilder"/> contains an element with the specified key; otherwise, <c>false</c>.</returns>
	    /// <param name="keyword">The key to locate in the <see cref="RSSConnectionStringBuilder"/>.</param>
	    public override bool ContainsKey(string keyword) { 
			// Both the spelling without spaces and the spaced display name count as present.
			// Single-word names list the same string twice, which is harmless.
			if (_comparer.Compare("AuthScheme", keyword) == 0 || 
				_comparer.Compare("Auth Scheme", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("AuthToken", keyword) == 0 || 
				_comparer.Compare("Auth Token", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("AutoCache", keyword) == 0 || 
				_comparer.Compare("Auto Cache", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("CacheConnection", keyword) == 0 || 
				_comparer.Compare("Cache Connection", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("CacheLocation", keyword) == 0 || 
				_comparer.Compare("Cache Location", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("CacheMetadata", keyword) == 0 || 
				_comparer.Compare("Cache Metadata", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("CacheProvider", keyword) == 0 || 
				_comparer.Compare("Cache Provider", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("CacheTolerance", keyword) == 0 || 
				_comparer.Compare("Cache Tolerance", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("ConnectionLifeTime", keyword) == 0 || 
				_comparer.Compare("Connection Life Time", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("FirewallPassword", keyword) == 0 || 
				_comparer.Compare("Firewall Password", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("FirewallPort", keyword) == 0 || 
				_comparer.Compare("Firewall Port", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("FirewallServer", keyword) == 0 || 
				_comparer.Compare("Firewall Server", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("FirewallType", keyword) == 0 || 
				_comparer.Compare("Firewall Type", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("FirewallUser", keyword) == 0 || 
				_comparer.Compare("Firewall User", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Format", keyword) == 0 || 
				_comparer.Compare("Format", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("GenerateSchemaFiles", keyword) == 0 || 
				_comparer.Compare("Generate Schema Files", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Location", keyword) == 0 || 
				_comparer.Compare("Location", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Logfile", keyword) == 0 || 
				_comparer.Compare("Logfile", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("MaxLogFileCount", keyword) == 0 || 
				_comparer.Compare("Max Log File Count", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("MaxLogFileSize", keyword) == 0 || 
				_comparer.Compare("Max Log File Size", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("MaxRows", keyword) == 0 || 
				_comparer.Compare("Max Rows", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Offline", keyword) == 0 || 
				_comparer.Compare("Offline", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Other", keyword) == 0 || 
				_comparer.Compare("Other", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Password", keyword) == 0 || 
				_comparer.Compare("Password", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("PoolIdleTimeout", keyword) == 0 || 
				_comparer.Compare("Pool Idle Timeout", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("PoolMaxSize", keyword) == 0 || 
				_comparer.Compare("Pool Max Size", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("PoolMinSize", keyword) == 0 || 
				_comparer.Compare("Pool Min Size", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("PoolWaitTime", keyword) == 0 || 
				_comparer.Compare("Pool Wait Time", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("ProxyAuthScheme", keyword) == 0 || 
				_comparer.Compare("Proxy Auth Scheme", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("ProxyAutoDetect", keyword) == 0 || 
				_comparer.Compare("Proxy Auto Detect", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("ProxyExceptions", keyword) == 0 || 
				_comparer.Compare("Proxy Exceptions", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("ProxyPassword", keyword) == 0 || 
				_comparer.Compare("Proxy Password", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("ProxyPort", keyword) == 0 || 
				_comparer.Compare("Proxy Port", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("ProxyServer", keyword) == 0 || 
				_comparer.Compare("Proxy Server", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("ProxySSLType", keyword) == 0 || 
				_comparer.Compare("Proxy SSL Type", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("ProxyUser", keyword) == 0 || 
				_comparer.Compare("Proxy User", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("PseudoColumns", keyword) == 0 || 
				_comparer.Compare("Pseudo Columns", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("RTK", keyword) == 0 || 
				_comparer.Compare("RTK", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("SSLServerCert", keyword) == 0 || 
				_comparer.Compare("SSL Server Cert", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("SupportEnhancedSQL", keyword) == 0 || 
				_comparer.Compare("Support Enhanced SQL", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Tables", keyword) == 0 || 
				_comparer.Compare("Tables", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Timeout", keyword) == 0 || 
				_comparer.Compare("Timeout", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("URI", keyword) == 0 || 
				_comparer.Compare("URI", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("UseConnectionPooling", keyword) == 0 || 
				_comparer.Compare("Use Connection Pooling", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("User", keyword) == 0 || 
				_comparer.Compare("User", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Verbosity", keyword) == 0 || 
				_comparer.Compare("Verbosity", keyword) == 0) { 
				return true;
			}
			if (_comparer.Compare("Views", keyword) == 0 || 
				_comparer.Compare("Views", keyword) == 0) { 
				return true;
			}
			// Keywords outside the fixed set fall back to what the base dictionary holds.
			return base.ContainsKey(keyword);
		}

		private Exception InvalidKeyword(string keyword) { 
			// The error is an ArgumentException that names the rejected keyword. The indexer
			// throws it for both get and set.
			return new ArgumentException(RssDataProvider.MessageFormatter.Format("Keyword not supported: '{0}'", new object[] { keyword }));
		} 
		private void SetValue(string key, object value) { 
			// The default culture applies here, unlike the invariant culture used when
			// ConnectionString is read back. A null value stores null rather than an empty string.
			base[key] = (value == null) ? null : Convert.ToString(value); 
		} 

		/// <summary> 
		/// Get or sets the value associated with the keyword. 
		/// </summary> 
		/// <remarks> 
		/// Keyword performs a case-insensitive search for matching properties. 
		/// </remarks> 
		public override object this[string key] { 
			get { 
				object value = null;	
				// Every known keyword returns its current value, including defaults that were
				// never set, so reading a known name never throws.
				if (TryGetValue(key, out value)) { 
					return value; 
				} 
				throw InvalidKeyword(key); 
			} 
			set { 
				// A keyword is rejected only when TrySetValue matches none of the fixed names and
				// is not in the provider list.
				if (!TrySetValue(key, value)) { 
					throw InvalidKeyword(key); 
				} 
			} 
		} 

		// use regex to remove any white space
		private static Regex regex = new Regex(@"\s+");

		public override bool TryGetValue(String key, out Object value) { 



			// After this step every comparison below runs against a lower-case key with no spaces.
			key = regex.Replace(key, string.Empty).ToLowerInvariant() ;
			value = null;
			if (_comparer.Compare("authscheme", key) == 0) {
				value = AuthScheme;
				return true;
			}
			if (_comparer.Compare("authtoken", key) == 0) {
				value = AuthToken;
				return true;
			}
			if (_comparer.Compare("autocache", key) == 0) {
				value = AutoCache;
				return true;
			}
			if (_comparer.Compare("cacheconnection", key) == 0) {
				value = CacheConnection;
				return true;
			}
			if (_comparer.Compare("cachelocation", key) == 0) {
				value = CacheLocation;
				return true;
			}
			if (_comparer.Compare("cachemetadata", key) == 0) {
				value = CacheMetadata;
				return true;
			}
			if (_comparer.Compare("cacheprovider", key) == 0) {
				value = CacheProvider;
				return true;
			}
			if (_comparer.Compare("cachetolerance", key) == 0) {
				value = CacheTolerance;
				return true;
			}
			if (_comparer.Compare("connectionlifetime", key) == 0) {
				value = ConnectionLifeTime;
				return true;
			}
			if (_comparer.Compare("firewallpassword", key) == 0) {
				value = FirewallPassword;
				return true;
			}
			if (_comparer.Compare("firewallport", key) == 0) {
				value = FirewallPort;
				return true;
			}
			if (_comparer.Compare("firewallserver", key) == 0) {
				value = FirewallServer;
				return true;
			}
			if (_comparer.Compare("firewalltype", key) == 0) {
				value = FirewallType;
				return true;
			}
			if (_comparer.Compare("firewalluser", key) == 0) {
				value = FirewallUser;
				return true;
			}
			if (_comparer.Compare("format", key) == 0) {
				value = Format;
				return true;
			}
			if (_comparer.Compare("generateschemafiles", key) == 0) {
				value = GenerateSchemaFiles;
				return true;
			}
			if (_comparer.Compare("location", key) == 0) {
				value = Location;
				return true;
			}
			if (_comparer.Compare("logfile", key) == 0) {
				value = Logfile;
				return true;
			}
			if (_comparer.Compare("maxlogfilecount", key) == 0) {
				value = MaxLogFileCount;
				return true;
			}
			if (_comparer.Compare("maxlogfilesize", key) == 0) {
				value = MaxLogFileSize;
				return true;
			}
			if (_comparer.Compare("maxrows", key) == 0) {
				value = MaxRows;
				return true;
			}
			if (_comparer.Compare("offline", key) == 0) {
				value = Offline;
				return true;
			}
			if (_comparer.Compare("other", key) == 0) {
				value = Other;
				return true;
			}
			if (_comparer.Compare("password", key) == 0) {
				value = Password;
				return true;
			}
			if (_comparer.Compare("poolidletimeout", key) == 0) {
				value = PoolIdleTimeout;
				return true;
			}
			if (_comparer.Compare("poolmaxsize", key) == 0) {
				value = PoolMaxSize;
				return true;
			}
			if (_comparer.Compare("poolminsize", key) == 0) {
				value = PoolMinSize;
				return true;
			}
			if (_comparer.Compare("poolwaittime", key) == 0) {
				value = PoolWaitTime;
				return true;
			}
			if (_comparer.Compare("proxyauthscheme", key) == 0) {
				value = ProxyAuthScheme;
				return true;
			}
			if (_comparer.Compare("proxyautodetect", key) == 0) {
				value = ProxyAutoDetect;
				return true;
			}
			if (_comparer.Compare("proxyexceptions", key) == 0) {
				value = ProxyExceptions;
				return true;
			}
			if (_comparer.Compare("proxypassword", key) == 0) {
				value = ProxyPassword;
				return true;
			}
			if (_comparer.Compare("proxyport", key) == 0) {
				value = ProxyPort;
				return true;
			}
			if (_comparer.Compare("proxyserver", key) == 0) {
				value = ProxyServer;
				return true;
			}
			if (_comparer.Compare("proxyssltype", key) == 0) {
				value = ProxySSLType;
				return true;
			}
			if (_comparer.Compare("proxyuser", key) == 0) {
				value = ProxyUser;
				return true;
			}
			if (_comparer.Compare("pseudocolumns", key) == 0) {
				value = PseudoColumns;
				return true;
			}
			if (_comparer.Compare("rtk", key) == 0) {
				value = RTK;
				return true;
			}
			if (_comparer.Compare("sslservercert", key) == 0) {
				value = SSLServerCert;
				return true;
			}
			if (_comparer.Compare("supportenhancedsql", key) == 0) {
				value = SupportEnhancedSQL;
				return true;
			}
			if (_comparer.Compare("tables", key) == 0) {
				value = Tables;
				return true;
			}
			if (_comparer.Compare("timeout", key) == 0) {
				value = Timeout;
				return true;
			}
			if (_comparer.Compare("uri", key) == 0) {
				value = URI;
				return true;
			}
			if (_comparer.Compare("useconnectionpooling", key) == 0) {
				value = UseConnectionPooling;
				return true;
			}
			if (_comparer.Compare("user", key) == 0) {
				value = User;
				return true;
			}
			if (_comparer.Compare("verbosity", key) == 0) {
				value = Verbosity;
				return true;
			}
			if (_comparer.Compare("views", key) == 0) {
				value = Views;
				return true;
			}
			// Extra provider keywords count as found even when unset; the value is then null.
			if (ProviderUndocumentedPropertyList.Contains(key)) {
				if (UndocumentedProperties.ContainsKey(key)) {
					value = UndocumentedProperties[key];
				}
				else {
					value = null;
				}
				return true;
			}
			// This check runs only after every known name has failed to match. A stored value is
			// returned; reading records nothing.
			if (key.StartsWith("_persist_")) { 
	                value = UndocumentedProperties.ContainsKey(key) ? UndocumentedProperties[key] : null; 
	                return true; 
	            }
			return false;
		} 
		
		/// <summary>
		/// The dictionary is created lazily, so Clear can discard it simply by setting the field to
		/// null.
		/// </summary>
		internal System.Collections.Generic.Dictionary<string, string> UndocumentedProperties {
			get {
				if (_undocumentedProperties == null) {
					_undocumentedProperties = new System.Collections.Generic.Dictionary<string, string>();
				}
				return _undocumentedProperties;
			}
		}

		// Get a sorted list of the property names that were not in the documentation
		private System.Collections.Generic.List<string> ProviderUndocumentedPropertyList {
			get {
				if (_providerUndocumentedPropertyList == null) {
					_providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
				}
				return _providerUndocumentedPropertyList;
			}
		}

		private static System.Collections.Generic.List<string> GetDefaultUndocumentedPropertyList() {
			// Entries must stay lower-case with no spaces. Lookups first normalize the key that
			// way and then use List.Contains, which is case-sensitive.
			System.Collections.Generic.List<string> tmp = new System.Collections.Generic.List<string>(new string[] {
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
		  "oauthtokenleasetime",
		  "odadriverclass",
		  "odajndiname",
		  "odapassword",
		  "odapropertyconfigid",
		  "odaurl",
		  "odauser",
		  "oemkey",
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
		  "username",
		  "validatestoredprocedureparameters",
		});
			return tmp;
		}

		private bool TrySetValue(String key, Object value) { 
			// Keys are normalized the same way as in TryGetValue, so any spacing or case reaches
			// the same property.
			key = regex.Replace(key, string.Empty).ToLowerInvariant();
			if (_comparer.Compare("authscheme", key) == 0) {
				// Convert.ToString turns a null object into an empty string, so a string setting
				// is never null after this call.
				AuthScheme = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("authtoken", key) == 0) {
				AuthToken = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("autocache", key) == 0) {
				// Convert.ToBoolean accepts a bool or the strings "true" and "false" in any case,
				// and a null value gives false. Any other string throws a FormatException out of
				// the indexer.
				AutoCache = Convert.ToBoolean(value);
				return true;
			}
			if (_comparer.Compare("cacheconnection", key) == 0) {
				CacheConnection = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("cachelocation", key) == 0) {
				CacheLocation = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("cachemetadata", key) == 0) {
				CacheMetadata = Convert.ToBoolean(value);
				return true;
			}
			if (_comparer.Compare("cacheprovider", key) == 0) {
				CacheProvider = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("cachetolerance", key) == 0) {
				CacheTolerance = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("connectionlifetime", key) == 0) {
				ConnectionLifeTime = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("firewallpassword", key) == 0) {
				FirewallPassword = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("firewallport", key) == 0) {
				FirewallPort = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("firewallserver", key) == 0) {
				FirewallServer = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("firewalltype", key) == 0) {
				FirewallType = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("firewalluser", key) == 0) {
				FirewallUser = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("format", key) == 0) {
				Format = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("generateschemafiles", key) == 0) {
				GenerateSchemaFiles = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("location", key) == 0) {
				Location = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("logfile", key) == 0) {
				Logfile = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("maxlogfilecount", key) == 0) {
				MaxLogFileCount = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("maxlogfilesize", key) == 0) {
				MaxLogFileSize = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("maxrows", key) == 0) {
				MaxRows = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("offline", key) == 0) {
				Offline = Convert.ToBoolean(value);
				return true;
			}
			if (_comparer.Compare("other", key) == 0) {
				Other = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("password", key) == 0) {
				Password = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("poolidletimeout", key) == 0) {
				PoolIdleTimeout = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("poolmaxsize", key) == 0) {
				PoolMaxSize = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("poolminsize", key) == 0) {
				PoolMinSize = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("poolwaittime", key) == 0) {
				PoolWaitTime = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("proxyauthscheme", key) == 0) {
				ProxyAuthScheme = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("proxyautodetect", key) == 0) {
				ProxyAutoDetect = Convert.ToBoolean(value);
				return true;
			}
			if (_comparer.Compare("proxyexceptions", key) == 0) {
				ProxyExceptions = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("proxypassword", key) == 0) {
				ProxyPassword = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("proxyport", key) == 0) {
				ProxyPort = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("proxyserver", key) == 0) {
				ProxyServer = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("proxyssltype", key) == 0) {
				ProxySSLType = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("proxyuser", key) == 0) {
				ProxyUser = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("pseudocolumns", key) == 0) {
				PseudoColumns = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("rtk", key) == 0) {
				RTK = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("sslservercert", key) == 0) {
				SSLServerCert = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("supportenhancedsql", key) == 0) {
				SupportEnhancedSQL = Convert.ToBoolean(value);
				return true;
			}
			if (_comparer.Compare("tables", key) == 0) {
				Tables = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("timeout", key) == 0) {
				Timeout = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("uri", key) == 0) {
				URI = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("useconnectionpooling", key) == 0) {
				UseConnectionPooling = Convert.ToBoolean(value);
				return true;
			}
			if (_comparer.Compare("user", key) == 0) {
				User = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("verbosity", key) == 0) {
				Verbosity = Convert.ToString(value);
				return true;
			}
			if (_comparer.Compare("views", key) == 0) {
				Views = Convert.ToString(value);
				return true;
			}
			// An extra provider keyword is stored as a string, and assigning it again overwrites
			// the earlier value.
			if (ProviderUndocumentedPropertyList.Contains(key))
	            { 
	                if (UndocumentedProperties.ContainsKey(key)) { 
	                    UndocumentedProperties[key] = Convert.ToString(value); 
	                } else { 
	                    UndocumentedProperties.Add(key, Convert.ToString(value)); 
	                } 
	                return true; 
	            }
			// Returning false makes the indexer throw the "Keyword not supported" error.
			return false;
		} 
	
		 
		/// <summary>
		 /// The scheme used for HTTP authentication. Accepted entries are NTLM, BASIC, DIGEST, NONE, or KERBEROSDELEGATION.
		 /// </summary>
		[DefaultValue("NONE")]
		[Category("Authentication")]
		[Description("The scheme used for HTTP authentication. Accepted entries are NTLM, BASIC, DIGEST, NONE, or KERBEROSDELEGATION.")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Auth Scheme")]
		public string AuthScheme {
			get { return _AuthScheme; }
			// The field is updated first and the base entry second. The base entry is what
			// ConnectionString serializes, so the name passed to SetValue must match the display
			// name in Keys exactly.
			set { _AuthScheme = value; SetValue("Auth Scheme", value); }
		}

		 /// <summary>
		 /// The token used for authentication.
		 /// </summary>
		[DisplayName("Auth Token")]
		[Description("The token used for authentication.")]
		[DefaultValue("")]
		[Category("Authentication")]
		[RefreshProperties(RefreshProperties.All)]
		public string AuthToken {
			get { return _AuthToken; }
			set { _AuthToken = value; SetValue("Auth Token", value); }
		}

		 /// <summary>
		 /// Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider . When this property is TRUE, the driver automatically attempts to use the cache whenever performing SELECT queries on the data source specified in URI . In this way, you do not need to call the GetCacheManager function in order to access your cache. The AutoCache property does not affect INSERT, UPDATE, or DELETE queries. These queries will always be sent to the live data source. The tolerance for stale data in the cache can be specified with CacheTolerance . If CacheConnection and CacheProvider are set, all other Cache properties will also be ignored. Cleaning Up Cached Data When AutoCache is TRUE, the driver will populate the cache with data retrieved automatically for you. This cache may become filled with stale data, however, and should be gotten rid of periodically. The easiest way to get rid of such stale data is to set AutoCache to FALSE and call the Stored Procedure ManageCache and use the description PERFORM_CLEANUP . This will remove all stale records from the cache files found in CacheLocation . Here record staleness depends on CacheTolerance .
		 /// </summary>
		[Category("Caching")]
		[Description("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Auto Cache")]
		[DefaultValue(false)]
		public bool AutoCache {
			get { return _AutoCache; }
			// A bool is stored in the base dictionary as "True" or "False".
			set { _AutoCache = value; SetValue("Auto Cache", value); }
		}

		 /// <summary>
		 /// The connection string for the cache database.The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.
		 /// </summary>
		[DefaultValue("")]
		[DisplayName("Cache Connection")]
		[Description("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.")]
		[Category("Caching")]
		[RefreshProperties(RefreshProperties.All)]
		public string CacheConnection {
			get { return _CacheConnection; }
			set { _CacheConnection = value; SetValue("Cache Connection", value); }
		}

		 /// <summary>
		 /// Specifies the path to the cache when caching to a file.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("%APPDATA%\\CData\\RSS Data Provider")]
		[Category("Caching")]
		[DisplayName("Cache Location")]
		[Description("Specifies the path to the cache when caching to a file.")]
		public string CacheLocation {
			get { return _CacheLocation; }
			set { _CacheLocation = value; SetValue("Cache Location", value); }
		}

		 /// <summary>
		 /// This property determines whether or not to cache the table metadata to a file store.
		 /// </summary>
		[Category("Caching")]
		[DisplayName("Cache Metadata")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(false)]
		[Description("This property determines whether or not to cache the table metadata to a file store.")]
		public bool CacheMetadata {
			get { return _CacheMetadata; }
			set { _CacheMetadata = value; SetValue("Cache Metadata", value); }
		}

		 /// <summary>
		 /// The name of the provider to be used to cache data.The name of the provider to be used to cache data. This can be the name of any ADO.NET provider that has been defined in machine.config. This property is always used in conjunction with CacheConnection . Setting both properties will override the value set for CacheLocation for caching data.
		 /// </summary>
		[DisplayName("Cache Provider")]
		[DefaultValue("")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("The name of the provider to be used to cache data.")]
		[Category("Caching")]
		public string CacheProvider {
			get { return _CacheProvider; }
			set { _CacheProvider = value; SetValue("Cache Provider", value); }
		}

		 /// <summary>
		 /// The tolerance for stale data in the cache specified in seconds when using AutoCache .The tolerance for stale data in the cache specified in seconds when using AutoCache . The default value is 600, which means that any data older than 10 minutes will result in the driver querying the live data source. Note that if AutoCache is FALSE, this value is ignored.
		 /// </summary>
		[DisplayName("Cache Tolerance")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("The tolerance for stale data in the cache specified in seconds when using AutoCache .")]
		[Category("Caching")]
		[DefaultValue("600")]
		public string CacheTolerance {
			get { return _CacheTolerance; }
			// The value stays a string and is not checked to be numeric here. The default "600"
			// matches the DefaultValue attribute.
			set { _CacheTolerance = value; SetValue("Cache Tolerance", value); }
		}

		 /// <summary>
		 /// The maximum lifetime of a connection in seconds.The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.
		 /// </summary>
		[Category("")]
		[DisplayName("Connection Life Time")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("0")]
		[Description("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.")]
		public string ConnectionLifeTime {
			get { return _ConnectionLifeTime; }
			set { _ConnectionLifeTime = value; SetValue("Connection Life Time", value); }
		}

		 /// <summary>
		 /// A password used to authenticate to a proxy-based firewall.
		 /// </summary>
		[DisplayName("Firewall Password")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[Category("Firewall")]
		[PasswordPropertyText(true)]
		[Description("A password used to authenticate to a proxy-based firewall.")]
		public string FirewallPassword {
			get { return _FirewallPassword; }
			set { _FirewallPassword = value; SetValue("Firewall Password", value); }
		}

		 /// <summary>
		 /// The TCP port for a proxy-based firewall.
		 /// </summary>
		[DefaultValue("")]
		[DisplayName("Firewall Port")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Firewall")]
		[Description("The TCP port for a proxy-based firewall.")]
		public string FirewallPort {
			get { return _FirewallPort; }
			set { _FirewallPort = value; SetValue("Firewall Port", value); }
		}

		 /// <summary>
		 /// The name or IP address of a proxy-based firewall.
		 /// </summary>
		[Category("Firewall")]
		[DisplayName("Firewall Server")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("The name or IP address of a proxy-based firewall.")]
		[DefaultValue("")]
		public string FirewallServer {
			get { return _FirewallServer; }
			set { _FirewallServer = value; SetValue("Firewall Server", value); }
		}

		 /// <summary>
		 /// The protocol used by a proxy-based firewall.
		 /// </summary>
		[DisplayName("Firewall Type")]
		[Category("Firewall")]
		[CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
		[RefreshProperties(RefreshProperties.All)]
		[TypeConverter(typeof(RSSConnectionStringBuilderConverter))]
		[DefaultValue("NONE")]
		[Description("The protocol used by a proxy-based firewall.")]
		public string FirewallType {
			get { return _FirewallType; }
			// The candidate list applies only to the property editor. The setter accepts any
			// string.
			set { _FirewallType = value; SetValue("Firewall Type", value); }
		}

		 /// <summary>
		 /// The user name to use to authenticate with a proxy-based firewall.The user name to use to authenticate with a proxy-based firewall. Use the FirewallType property to select the firewall type.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[Category("Firewall")]
		[DefaultValue("")]
		[Description("The user name to use to authenticate with a proxy-based firewall.")]
		[DisplayName("Firewall User")]
		public string FirewallUser {
			get { return _FirewallUser; }
			set { _FirewallUser = value; SetValue("Firewall User", value); }
		}

		 /// <summary>
		 /// The Format property specifies whether the data is in RSS or ATOM.The Format property specifies whether the data is in RSS or ATOM.
		 /// </summary>
		[DisplayName("Format")]
		[CandidateValue("RSS,ATOM")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Feed")]
		[TypeConverter(typeof(RSSConnectionStringBuilderConverter))]
		[Description("The Format property specifies whether the data is in RSS or ATOM.")]
		[DefaultValue("RSS")]
		public string Format {
			get { return _Format; }
			// Format accepts any string here, not just RSS or ATOM. The value is passed on without
			// any check.
			set { _Format = value; SetValue("Format", value); }
		}

		 /// <summary>
		 /// Indicates the user preference as to when schemas should be generated and saved.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[TypeConverter(typeof(RSSConnectionStringBuilderConverter))]
		[CandidateValue("Never,OnUse,OnStart")]
		[DefaultValue("Never")]
		[Category("")]
		[DisplayName("Generate Schema Files")]
		[Description("Indicates the user preference as to when schemas should be generated and saved.")]
		public string GenerateSchemaFiles {
			get { return _GenerateSchemaFiles; }
			set { _GenerateSchemaFiles = value; SetValue("Generate Schema Files", value); }
		}

		 /// <summary>
		 /// A path to the directory that contains the schema files defining tables, views, and stored procedures.
		 /// </summary>
		[DisplayName("Location")]
		[Editor(typeof(FolderSelector), typeof(UITypeEditor))]
		[Category("Schema")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("%APPDATA%\\CData\\RSS Data Provider\\Schema")]
		[Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
		public string Location {
			get { return _Location; }
			// The editor attribute lets the property grid pick a folder, and the value is kept as
			// a plain string.
			set { _Location = value; SetValue("Location", value); }
		}

		 /// <summary>
		 /// A path to the log file.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Logfile")]
		[Description("A path to the log file.")]
		[Category("Logging")]
		[Editor(typeof(FileSelector), typeof(UITypeEditor))]
		[DefaultValue("")]
		public string Logfile {
			get { return _Logfile; }
			set { _Logfile = value; SetValue("Logfile", value); }
		}

		 /// <summary>
		 /// A string specifying the maximum file count of log files.A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.
		 /// </summary>
		[Category("Logging")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Max Log File Count")]
		[DefaultValue("")]
		[Description("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.")]
		public string MaxLogFileCount {
			get { return _MaxLogFileCount; }
			set { _MaxLogFileCount = value; SetValue("Max Log File Count", value); }
		}

		 /// <summary>
		 /// A string specifying the maximum size in bytes for a log file (for example, 10 MB).A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.
		 /// </summary>
		[DisplayName("Max Log File Size")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Logging")]
		[Description("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
		[DefaultValue("100MB")]
		public string MaxLogFileSize {
			get { return _MaxLogFileSize; }
			// The size stays text such as "100MB". No parsing happens in this class.
			set { _MaxLogFileSize = value; SetValue("Max Log File Size", value); }
		}

		 /// <summary>
		 /// Limits the number of rows returned rows when no aggregation or group by is used in the query.Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[Description("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.")]
		[DisplayName("Max Rows")]
		[DefaultValue("-1")]
		[Category("")]
		public string MaxRows {
			get { return _MaxRows; }
			// The value stays a string, so "-1" is never converted to a number here.
			set { _MaxRows = value; SetValue("Max Rows", value); }
		}

		 /// <summary>
		 /// Use offline mode to get the data from the cache instead of the live source.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[Category("Caching")]
		[DisplayName("Offline")]
		[Description("Use offline mode to get the data from the cache instead of the live source.")]
		[DefaultValue(false)]
		public bool Offline {
			get { return _Offline; }
			set { _Offline = value; SetValue("Offline", value); }
		}

		 /// <summary>
		 /// These hidden properties are used only in specific use cases.
		 /// </summary>
		[DisplayName("Other")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("")]
		[DefaultValue("")]
		[Description("These hidden properties are used only in specific use cases.")]
		public string Other {
			get { return _Other; }
			set { _Other = value; SetValue("Other", value); }
		}

		 /// <summary>
		 /// The password to use during authentication.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[Category("Authentication")]
		[PasswordPropertyText(true)]
		[Description("The password to use during authentication.")]
		[DisplayName("Password")]
		public string Password {
			get { return _Password; }
			// PasswordPropertyText only masks the value in the editor. The value is still written
			// in plain text by ConnectionString.
			set { _Password = value; SetValue("Password", value); }
		}

		 /// <summary>
		 /// The allowed idle time for a connection before it is closed.
		 /// </summary>
		[DisplayName("Pool Idle Timeout")]
		[DefaultValue("")]
		[Description("The allowed idle time for a connection before it is closed.")]
		[Category("")]
		[RefreshProperties(RefreshProperties.All)]
		public string PoolIdleTimeout {
			get { return _PoolIdleTimeout; }
			set { _PoolIdleTimeout = value; SetValue("Pool Idle Timeout", value); }
		}

		 /// <summary>
		 /// The maximum connections in the pool.
		 /// </summary>
		[DefaultValue("100")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("The maximum connections in the pool.")]
		[DisplayName("Pool Max Size")]
		[Category("")]
		public string PoolMaxSize {
			get { return _PoolMaxSize; }
			set { _PoolMaxSize = value; SetValue("Pool Max Size", value); }
		}

		 /// <summary>
		 /// The minimum number of connections in the pool.
		 /// </summary>
		[Category("")]
		[DisplayName("Pool Min Size")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("The minimum number of connections in the pool.")]
		[DefaultValue("1")]
		public string PoolMinSize {
			get { return _PoolMinSize; }
			set { _PoolMinSize = value; SetValue("Pool Min Size", value); }
		}

		 /// <summary>
		 /// The max seconds to wait for an available connection.
		 /// </summary>
		[Description("The max seconds to wait for an available connection.")]
		[Category("")]
		[DisplayName("Pool Wait Time")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		public string PoolWaitTime {
			get { return _PoolWaitTime; }
			set { _PoolWaitTime = value; SetValue("Pool Wait Time", value); }
		}

		 /// <summary>
		 /// The authentication type to use to authenticate to the ProxyServer proxy.The authentication type to use to authenticate to the ProxyServer proxy. The proxy type is determined by the ProxyAutoDetect value: false: The value specified in this option is used. true: The value specified in this option is overridden. ProxyAuthScheme Description Basic (Default) Basic authentication encodes your credentials and passes it to ProxyServer . This authentication type is vulnerable to a number of attacks and should be only ever used over an SSL encrypted channel. Digest SASL Digest authentication (RFC 2617) uses the MD5 hash algorithm to encipher credentials and sends them through ProxyServer . The authentication request is sent through unencrypted, so the plug-in is subject to probable plain-text attacks (no data is sent in plain-text, the authentication request has just the same or less security as the connection). This authentication scheme is perfect for Active Directory authentication for servers that don't support Windows authentication. None No authentication should be used to connect to ProxyServer . Negotiate This will attempt to use SPNEGO and choose Kerberos or NTLM. NTLM NTLM negotiate a connection using a challenge-response mechanism; the credentials themselves are not transmitted. Proprietary The provider will not handle authentication to ProxyServer . It is assumed that the caller will handle this. Before setting this property, please review Proxy Authentication .
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Proxy Auth Scheme")]
		[CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]
		[TypeConverter(typeof(RSSConnectionStringBuilderConverter))]
		[DefaultValue("BASIC")]
		[Description("The authentication type to use to authenticate to the ProxyServer proxy.")]
		[Category("Proxy")]
		public string ProxyAuthScheme {
			get { return _ProxyAuthScheme; }
			set { _ProxyAuthScheme = value; SetValue("Proxy Auth Scheme", value); }
		}

		 /// <summary>
		 /// This indicates whether to use the system proxy settings or not.This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.
		 /// </summary>
		[DisplayName("Proxy Auto Detect")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(true)]
		[Category("Proxy")]
		[Description("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.")]
		public bool ProxyAutoDetect {
			get { return _ProxyAutoDetect; }
			// This defaults to true, unlike the other bool settings except Support Enhanced SQL.
			// An explicit false must therefore be set for it to appear in the connection string.
			set { _ProxyAutoDetect = value; SetValue("Proxy Auto Detect", value); }
		}

		 /// <summary>
		 /// A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .
		 /// </summary>
		[Category("Proxy")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .")]
		[DefaultValue("")]
		[DisplayName("Proxy Exceptions")]
		public string ProxyExceptions {
			get { return _ProxyExceptions; }
			set { _ProxyExceptions = value; SetValue("Proxy Exceptions", value); }
		}

		 /// <summary>
		 /// A password to be used to authenticate to the ProxyServer proxy.
		 /// </summary>
		[Category("Proxy")]
		[DisplayName("Proxy Password")]
		[RefreshProperties(RefreshProperties.All)]
		[PasswordPropertyText(true)]
		[Description("A password to be used to authenticate to the ProxyServer proxy.")]
		[DefaultValue("")]
		public string ProxyPassword {
			get { return _ProxyPassword; }
			set { _ProxyPassword = value; SetValue("Proxy Password", value); }
		}

		 /// <summary>
		 /// The TCP port the ProxyServer proxy is running on.The TCP port the ProxyServer proxy is running on. The proxy configuration is determined by the ProxyAutoDetect value: false: The proxy specified by the ProxyServer and ProxyPort properties is used. true: The value specified in this option is overridden.
		 /// </summary>
		[DisplayName("Proxy Port")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("80")]
		[Description("The TCP port the ProxyServer proxy is running on.")]
		[Category("Proxy")]
		public string ProxyPort {
			get { return _ProxyPort; }
			set { _ProxyPort = value; SetValue("Proxy Port", value); }
		}

		 /// <summary>
		 /// The hostname or IP address of a proxy to route HTTP traffic through.The hostname or IP address of a proxy to route HTTP traffic through. To use ProxyServer , there are 3 parameters to set: ProxyServer (the hostname or IP address of the proxy to go through), ProxyPort (the port the proxy is running on), and ProxyAutoDetect , which if set to True, will cause the connector to use the proxy settings from the system, overriding any other settings. Note, if ProxyAutoDetect is set to False, then ProxyServer and ProxyPort will be used.
		 /// </summary>
		[Category("Proxy")]
		[DisplayName("Proxy Server")]
		[Description("The hostname or IP address of a proxy to route HTTP traffic through.")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		public string ProxyServer {
			get { return _ProxyServer; }
			set { _ProxyServer = value; SetValue("Proxy Server", value); }
		}

		 /// <summary>
		 /// The SSL type to use when connecting to the ProxyServer proxy.
		 /// </summary>
		[DisplayName("Proxy SSL Type")]
		[Category("Proxy")]
		[TypeConverter(typeof(RSSConnectionStringBuilderConverter))]
		[RefreshProperties(RefreshProperties.All)]
		[CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
		[DefaultValue("AUTO")]
		[Description("The SSL type to use when connecting to the ProxyServer proxy.")]
		public string ProxySSLType {
			get { return _ProxySSLType; }
			set { _ProxySSLType = value; SetValue("Proxy SSL Type", value); }
		}

		 /// <summary>
		 /// A user name to be used to authenticate to the ProxyServer proxy.A user name to be used to authenticate to the ProxyServer proxy. This is only required if the proxy requires authentication.
		 /// </summary>
		[Description("A user name to be used to authenticate to the ProxyServer proxy.")]
		[Category("Proxy")]
		[DisplayName("Proxy User")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		public string ProxyUser {
			get { return _ProxyUser; }
			set { _ProxyUser = value; SetValue("Proxy User", value); }
		}

		 /// <summary>
		 /// This property indicates whether or not to include pseudo columns as columns to the table.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[Description("This property indicates whether or not to include pseudo columns as columns to the table.")]
		[DisplayName("Pseudo Columns")]
		[Category("")]
		[DefaultValue("")]
		public string PseudoColumns {
			get { return _PseudoColumns; }
			set { _PseudoColumns = value; SetValue("Pseudo Columns", value); }
		}

		 /// <summary>
		 /// The runtime key used for licensing.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[Category("")]
		[DefaultValue("")]
		[DisplayName("RTK")]
		[Description("The runtime key used for licensing.")]
		public string RTK {
			get { return _RTK; }
			set { _RTK = value; SetValue("RTK", value); }
		}

		 /// <summary>
		 /// The certificate to be accepted from the server when connecting using TLS/SSL.The certificate to be accepted from the server when connecting using TLS/SSL. If using a TLS/SSL connection, this property can be used to specify the TLS/SSL certificate to be accepted from the server. Any other certificate that is not trusted by the machine is rejected. This property can take the following forms: A full PEM Certificate (example: the text between "-----BEGIN CERTIFICATE-----" and "-----END CERTIFICATE-----" ). This value can also be read as a file, using the syntax "-----BEGIN..." A path to a local file containing the certificate. The thumbprint (a SHA-1 hash) of a certificate in the user's personal store. If using a certificate on Windows, the certificate can be installed using the "Certificates" Snap-in to the MMC. The public key of the certificate in SSH format. If not specified, any certificate trusted by the machine is accepted. SSLServerCert='*' will trust any server certificate (not recommended).
		 /// </summary>
		[Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(UITypeEditor))]
		[DefaultValue("")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("SSL Server Cert")]
		[Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
		[Category("")]
		public string SSLServerCert {
			get { return _SSLServerCert; }
			// The multiline editor allows a full PEM block. Line breaks are kept in the stored
			// value as they are.
			set { _SSLServerCert = value; SetValue("SSL Server Cert", value); }
		}

		 /// <summary>
		 /// This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.
		 /// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Support Enhanced SQL")]
		[DefaultValue(true)]
		[Category("")]
		[Description("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.")]
		public bool SupportEnhancedSQL {
			get { return _SupportEnhancedSQL; }
			// This defaults to true, so Remove and Clear also restore true.
			set { _SupportEnhancedSQL = value; SetValue("Support Enhanced SQL", value); }
		}

		 /// <summary>
		 /// This property restricts the tables reported to a subset of the available tables.This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.
		 /// </summary>
		[DisplayName("Tables")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Schema")]
		[Description("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.")]
		[DefaultValue("")]
		public string Tables {
			get { return _Tables; }
			set { _Tables = value; SetValue("Tables", value); }
		}

		 /// <summary>
		 /// The value in seconds until the timeout error is thrown, canceling the operation.The value in seconds until the timeout error is thrown, canceling the operation.
		 /// </summary>
		[DisplayName("Timeout")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("")]
		[Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
		[DefaultValue("60")]
		public string Timeout {
			get { return _Timeout; }
			set { _Timeout = value; SetValue("Timeout", value); }
		}

		 /// <summary>
		 /// The URI (Uniform Resource Identifier) of the feed.
		 /// </summary>
		[DisplayName("URI")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Feed")]
		[DefaultValue("")]
		[Description("The URI (Uniform Resource Identifier) of the feed.")]
		public string URI {
			get { return _URI; }
			set { _URI = value; SetValue("URI", value); }
		}

		 /// <summary>
		 /// This property enables connection pooling.This property enables connection pooling. Enabled connections are stored in a Connection pool for better performance with short-lived connections. If set to FALSE, the Connection pool parameters are ignored.
		 /// </summary>
		[Category("")]
		[DisplayName("Use Connection Pooling")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(false)]
		[Description("This property enables connection pooling.")]
		public bool UseConnectionPooling {
			get { return _UseConnectionPooling; }
			// This defaults to false, and the pool size settings are still stored when it is
			// false.
			set { _UseConnectionPooling = value; SetValue("Use Connection Pooling", value); }
		}

		 /// <summary>
		 /// The username to use during authentication.
		 /// </summary>
		[Category("Authentication")]
		[DisplayName("User")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[Description("The username to use during authentication.")]
		public string User {
			get { return _User; }
			set { _User = value; SetValue("User", value); }
		}

		 /// <summary>
		 /// The verbosity level that determines the amount of detail included in the log file.
		 /// </summary>
		[Category("Logging")]
		[DisplayName("Verbosity")]
		[DefaultValue("1")]
		[Description("The verbosity level that determines the amount of detail included in the log file.")]
		[RefreshProperties(RefreshProperties.All)]
		public string Verbosity {
			get { return _Verbosity; }
			set { _Verbosity = value; SetValue("Verbosity", value); }
		}

		 /// <summary>
		 /// Restricts the views reported to a subset of the available tables.Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.
		 /// </summary>
		[DisplayName("Views")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.")]
		[DefaultValue("")]
		[Category("Schema")]
		public string Views {
			get { return _Views; }
			// This is the last property, and its display name must stay in step with Keys, Remove,
			// ContainsKey, TryGetValue and TrySetValue.
			set { _Views = value; SetValue("Views", value); }
		}

	}
}
