/*
 * Maps connection-string keywords to typed settings, using a property table read once at type load
 * to decide which keywords exist, their display names, their defaults and which of them are
 * boolean. The static constructor fills table and displayNames from one edition's rows and fills
 * undocumentedNames from another edition's hidden rows; all instances share these. Set writes each
 * known setting twice: a typed copy in values, keyed by table name, and a string copy in the base
 * dictionary, keyed by display name. Undocumented keys bypass both and go to a lazily created
 * string dictionary. Reading ConnectionString rebuilds the text from the known keys that were set,
 * in table order, then adds the undocumented ones.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data.Common;
using System.Drawing.Design;
using System.Globalization;
using System.Text.RegularExpressions;
using ceo190K;

namespace System.Data.CData.Exchange {
    /// <summary>
    /// Builds and parses connection strings for the Exchange data provider. The names, display
    /// names, defaults, candidate values and types of its properties come from the part's property
    /// table (RecordEnumerator, edition "ado"); hidden settings of the other editions' tables are kept aside as
    /// undocumented properties and written after the known keys.
    /// </summary>
    [TypeConverter(typeof(ExchangeConnectionStringBuilderPropertySorter))]
    [DefaultProperty("AuthScheme")]
    public class ExchangeConnectionStringBuilder : DbConnectionStringBuilder {
        /// <summary>
        /// The row layout built by the static constructor. Cell 0 is the name, cell 1 the display
        /// name, cell 2 the default text and cell 7 the type word that ToTyped compares with
        /// "bool". Cells 3 to 6 are stored but not read in this class.
        /// </summary>
        private const int NameCell = 0, DisplayCell = 1, DefaultCell = 2, TypeCell = 7;
        /// <summary>
        /// Matches any run of whitespace. Row and the undocumented lookups replace it with nothing,
        /// so "Auth Scheme", "AuthScheme" and " Auth  Scheme" all reduce to "AuthScheme" before the
        /// lookup.
        /// </summary>
        private static readonly Regex regex = new Regex("\\s+");
        /// <summary>
        /// Shared by table and values so that keyword lookups ignore case: "authscheme" and
        /// "AUTHSCHEME" find the same row. UndocumentedProperties does not use this comparer; it
        /// relies on keys being lowered before they are stored.
        /// </summary>
        private static readonly StringComparer comparer = StringComparer.OrdinalIgnoreCase;
        /// <summary>The rows of the property table by name without spaces, lower case.</summary>
        private static readonly Dictionary<string, string[]> table = new Dictionary<string, string[]>(comparer);
        /// <summary>
        /// Display names in the order the rows were read. Keys exposes this list read-only and the
        /// ConnectionString getter walks it, so this order is the order of known keys in the
        /// output.
        /// </summary>
        private static readonly List<string> displayNames = new List<string>();
        /// <summary>
        /// Lower-cased hidden names, with no repeats and none that also names a row of table. These
        /// are the only keys besides table rows that TryGetValue accepts, and this list sets the
        /// order in which undocumented keys are written.
        /// </summary>
        private static readonly List<string> undocumentedNames = new List<string>();

        /// <summary>
        /// The typed value of each property set on this instance, keyed by table name. A missing
        /// entry makes Get fall back to the table default, so emptying this map restores every
        /// default.
        /// </summary>
        private readonly Dictionary<string, object> values = new Dictionary<string, object>(comparer);
        /// <summary>
        /// Created on first use by UndocumentedProperties and dropped by Clear. Its keys are always
        /// lower case with no whitespace because TrySetValue normalises them before storing.
        /// </summary>
        private Dictionary<string, string> _undocumentedProperties;

        /// <summary>
        /// Runs once, before the type is first used, so table, displayNames and undocumentedNames
        /// are complete before any instance exists. Nothing in this class writes to them
        /// afterwards.
        /// </summary>
        static ExchangeConnectionStringBuilder() {
            // The "ado" rows define every known property; the second pass below only adds names to
            // undocumentedNames.
            RecordEnumerator rows = new RecordEnumerator("ado", false);
            rows.Reset();
            while (rows.MoveNext()) {
                string name = (string)rows.Current;
                // Each row keeps eight cells, in the order that NameCell, DisplayCell, DefaultCell
                // and TypeCell expect. A name read twice replaces its earlier row in table, while
                // displayNames gains a second entry.
                table[name] = new string[] { name, rows.Field1(), rows.Field2(), rows.Field3(), rows.Field4(), rows.Field5(), rows.Field6(), rows.Field7() };
                displayNames.Add(rows.Field1());
            }
            // The hidden rows of another edition's table are the settings that are accepted but
            // not shown.
            RecordEnumerator hidden = new RecordEnumerator("cloudhub", true);
            hidden.Reset();
            while (hidden.MoveNext()) {
                string name = (string)hidden.Current;
                // A hidden name that table already knows stays a normal property. Lowering before
                // the Contains check keeps one entry per name whatever its case: "Foo" followed by
                // "FOO" adds only "foo".
                if (!table.ContainsKey(name) && !undocumentedNames.Contains(name.ToLowerInvariant())) {
                    undocumentedNames.Add(name.ToLowerInvariant());
                }
            }
        }

        /// <summary>
        /// Passes an empty string on, and the ConnectionString setter hands that straight to the
        /// base, leaving every property at its table default.
        /// </summary>
        public ExchangeConnectionStringBuilder() : this("") {
        }

        public ExchangeConnectionStringBuilder(string connString) {
            // Clear runs before the text is parsed, so values and the undocumented map start empty
            // whatever the base setter does with its own dictionary.
            this.Clear();
            this.ConnectionString = connString;
        }

        /// <summary>
        /// The connection string, rebuilt on every read from the settings that were given.
        /// </summary>
        public new string ConnectionString {
            // The text is not cached. Each read walks all display names and the undocumented list
            // again, so the result always matches the current settings.
            get {
                System.Text.StringBuilder connectionString = new System.Text.StringBuilder();
                foreach (string prop in Keys) {
                    // The lowered display name is used both as the probe and as the keyword
                    // written out, so output keys are lower case and may contain spaces.
                    // TryGetValue later strips the spaces to find the row.
                    string key = prop.ToLowerInvariant();
                    object value;
                    // The base ShouldSerialize only checks the base dictionary, which holds only
                    // what Set stored under display names. An unset property is therefore left
                    // out, and its table default never appears in the output.
                    if (ShouldSerialize(key) && TryGetValue(key, out value)) {
                        // TryGetValue returns booleans typed, so a setting given as "true" is
                        // passed on here as "True". A null value is passed on as null.
                        CL.Append(connectionString, key, value == null ? null : System.Convert.ToString(value, CultureInfo.InvariantCulture));
                    }
                }
                // Undocumented keys follow the known ones, in the order of undocumentedNames
                // rather than the order they were set. Keys stored only because they start with
                // "_persist_" are not in that list, so they are not written here.
                foreach (string key in undocumentedNames) {
                    if (UndocumentedProperties.ContainsKey(key)) {
                        CL.Append(connectionString, key, UndocumentedProperties[key]);
                    }
                }
                return connectionString.ToString();
            }
            set {
                // Null or empty text goes straight to the base setter without the rebuild below;
                // the default constructor relies on this path.
                if (String.IsNullOrEmpty(value)) {
                    base.ConnectionString = value;
                    return;
                }
                CL reader = new CL(value);
                System.Text.StringBuilder normalized = new System.Text.StringBuilder();
                CC pair;
                // Pairs are read until the call returns null. The base setter then parses this
                // rebuilt text, not the caller's original string.
                while ((pair = reader.K()) != null) {
                    CL.Append(normalized, pair.r, pair.E);
                }
                // The base setter assigns each parsed pair through this class's indexer. An
                // unknown keyword therefore raises the ArgumentException from InvalidKeyword, and
                // a known one reaches Set.
                base.ConnectionString = normalized.ToString();
            }
        }

        public override object this[string key] {
            get {
                object value;
                // A known property that was never set returns its table default, and an
                // undocumented name that was never set returns null. Any other name throws.
                if (TryGetValue(key, out value)) {
                    return value;
                }
                throw InvalidKeyword(key);
            }
            set {
                // Table names go to the typed and base pair, hidden names and "_persist_" keys go
                // to the undocumented map, and every other name throws.
                if (!TrySetValue(key, value)) {
                    throw InvalidKeyword(key);
                }
            }
        }

        /// <summary>
        /// Lists every known display name, set or not, and no undocumented key. The shared static
        /// list is wrapped so that callers cannot change it.
        /// </summary>
        public override ICollection Keys {
            get { return new ReadOnlyCollection<string>(displayNames); }
        }

        /// <summary>Resets every property to its default and drops the undocumented settings.</summary>
        public override void Clear() {
            // base.Clear empties the display-name dictionary. values must be emptied as well, or
            // Get would keep returning old typed values after the base had dropped them.
            base.Clear();
            values.Clear();
            _undocumentedProperties = null;
        }

        /// <summary>
        /// Only table properties can be removed. An undocumented name has no row, so the call
        /// returns false and the name stays in UndocumentedProperties.
        /// </summary>
        public override bool Remove(string key) {
            string[] row = Row(key);
            // The base entry is keyed by display name, so the row is needed to find it. values is
            // cleared only when the base held the key, so a property that was never set returns
            // false.
            if (row != null && base.Remove(row[DisplayCell])) {
                values.Remove(row[NameCell]);
                return true;
            }
            return false;
        }

        /// <summary>
        /// True for every table property, set or not. Undocumented names give false here because
        /// they are never stored in the base, even though TryGetValue accepts them.
        /// </summary>
        public override bool ContainsKey(string keyword) {
            return Row(keyword) != null || base.ContainsKey(keyword);
        }

        public override bool TryGetValue(string key, out object value) {
            value = null;
            string[] row = Row(key);
            if (row != null) {
                // Get gives the set value or the table default, so this branch succeeds for every
                // table row.
                value = Get(row[NameCell]);
                return true;
            }
            // Undocumented names are stored lowered and without whitespace, so the key is
            // normalised the same way before the lookup. A null key has already failed Row, and
            // regex.Replace throws ArgumentNullException for it.
            key = regex.Replace(key, String.Empty).ToLowerInvariant();
            if (undocumentedNames.Contains(key)) {
                string text;
                // A hidden name that was never set still counts as found, with a null value.
                value = UndocumentedProperties.TryGetValue(key, out text) ? text : null;
                return true;
            }
            return false;
        }

        private bool TrySetValue(string key, object value) {
            string[] row = Row(key);
            if (row != null) {
                // Set converts through ToTyped, so a boolean property given "yes" throws
                // FormatException here instead of returning false.
                Set(row[NameCell], value);
                return true;
            }
            key = regex.Replace(key, String.Empty).ToLowerInvariant();
            // Names beginning with "_persist_" are accepted without being listed. They are kept in
            // UndocumentedProperties, but neither TryGetValue nor the ConnectionString getter
            // reads them back. The check runs after lowering, so "_PERSIST_x" also counts.
            if (undocumentedNames.Contains(key) || key.StartsWith("_persist_")) {
                // Values are kept as invariant-culture strings; a null value becomes an empty
                // string through Convert.ToString.
                UndocumentedProperties[key] = System.Convert.ToString(value, CultureInfo.InvariantCulture);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Never returns null, because the map is created on first access. Even the first read of
        /// ConnectionString creates it.
        /// </summary>
        internal Dictionary<string, string> UndocumentedProperties {
            get {
                if (_undocumentedProperties == null) {
                    _undocumentedProperties = new Dictionary<string, string>();
                }
                return _undocumentedProperties;
            }
        }

        private static string[] Row(string key) {
            string[] row;
            // Whitespace is removed but case is kept, since the table comparer ignores case. A
            // null key yields null instead of throwing, which lets callers fall through to their
            // own handling.
            return key != null && table.TryGetValue(regex.Replace(key, String.Empty), out row) ? row : null;
        }

        /// <summary>The typed value of a property: its setting, else the default of the table.</summary>
        private object Get(string name) {
            // A set value wins over the default. The name must be a table key, because table is
            // indexed directly and an unknown name throws KeyNotFoundException.
            object value;
            if (values.TryGetValue(name, out value)) {
                return value;
            }
            // The default text is converted on every call: for a boolean row "true" becomes true,
            // and a null default becomes false.
            return ToTyped(table[name], table[name][DefaultCell]);
        }

        /// <summary>
        /// Must be given a table name. The indexer passes row[NameCell] and each property passes
        /// its own name, so those names must match table rows.
        /// </summary>
        private void Set(string name, object value) {
            string[] row = table[name];
            // The typed copy is what the getters return. Converting first means a bad boolean
            // throws before the base dictionary changes, so the two copies stay in step.
            values[name] = ToTyped(row, value);
            // The base keeps the caller's value as a string, not the typed one: setting AutoCache
            // to "TRUE" stores true in values and "TRUE" here. A null value is passed to the base
            // indexer as null.
            base[row[DisplayCell]] = (value != null) ? System.Convert.ToString(value, CultureInfo.InvariantCulture) : null;
        }

        /// <summary>
        /// There are only two kinds. Rows typed "bool" become bool and every other row becomes a
        /// string, so number-like settings such as Timeout stay text and are never range-checked
        /// here.
        /// </summary>
        private static object ToTyped(string[] row, object value) {
            if (row[TypeCell] == "bool") {
                // A bool passes through unchanged and null gives false. Anything else goes through
                // Convert.ToBoolean: "True" or "false" in any case parse, the number 0 gives false
                // and 2 gives true, and other text throws FormatException.
                return value is bool ? value : (object)(value != null && System.Convert.ToBoolean(value, CultureInfo.InvariantCulture));
            }
            // Values are formatted with the invariant culture, so 1.5 becomes "1.5" whatever the
            // thread culture is; null stays null.
            return value == null ? null : System.Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Returned rather than thrown, so callers write throw InvalidKeyword(key) and the stack
        /// trace starts at the indexer.
        /// </summary>
        private Exception InvalidKeyword(string keyword) {
            return new ArgumentException(string.Format(CultureInfo.InvariantCulture, "Keyword not supported: '{0}'", keyword));
        }


        /// <summary>
        /// Every property below follows one pattern: the getter casts the result of Get and the
        /// setter calls Set with the property's own name, so that name must be a table row.
        /// DefaultValue only informs designers; when nothing is set, the getter returns the table's
        /// default cell.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue(false)]
        [Description("Control whether you want to always retrieve Table Dependencies (Foreign Keys). Setting this to TRUE might slow down queries and increase amount of calls made.")]
        [DisplayName("Always Request Table Dependencies")]
        public bool AlwaysRequestTableDependencies {
            // The bool cast requires this row's type cell to be "bool". Otherwise Get returns a
            // string or null and the cast throws.
            get { return (bool)Get("AlwaysRequestTableDependencies"); }
            set { Set("AlwaysRequestTableDependencies", value); }
        }

        /// <summary>
        /// CandidateValue lists the choices, but Set stores any text, so a value outside the list
        /// such as "FOO" is kept and written out unchanged.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [Category("Authentication")]
        [DefaultValue("BASIC")]
        [Description("The scheme used for authentication. Accepted entries are NTLM, BASIC, DIGEST, NONE, NEGOTIATE, KERBEROSDELEGATION and OAUTH.")]
        [DisplayName("Auth Scheme")]
        [CandidateValue("NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string AuthScheme {
            // Returns null after the property is set to null, because ToTyped keeps null for
            // string rows.
            get { return (string)Get("AuthScheme"); }
            set { Set("AuthScheme", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Caching")]
        [DefaultValue(false)]
        [Description("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .")]
        [DisplayName("Auto Cache")]
        public bool AutoCache {
            get { return (bool)Get("AutoCache"); }
            set { Set("AutoCache", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("Best")]
        [Description("The BodyType element identifies how the body text is formatted in the response. The possible options are: Best - The response will return the richest available content of body text, HTML - The response will return an item body as HTML, Text - The response will return an item body as plain text. The default is set to Best.")]
        [DisplayName("Body Type")]
        [CandidateValue("Best,HTML,Text")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string BodyType {
            get { return (string)Get("BodyType"); }
            set { Set("BodyType", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Caching")]
        [DefaultValue("")]
        [Description("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.")]
        [DisplayName("Cache Connection")]
        public string CacheConnection {
            get { return (string)Get("CacheConnection"); }
            set { Set("CacheConnection", value); }
        }

        /// <summary>
        /// The default holds %APPDATA% as literal text; nothing in this class expands environment
        /// variables.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [Category("Caching")]
        [DefaultValue("%APPDATA%\\EvdeFen\\Exchange Data Provider")]
        [Description("Specifies the path to the cache when caching to a file.")]
        [DisplayName("Cache Location")]
        public string CacheLocation {
            get { return (string)Get("CacheLocation"); }
            set { Set("CacheLocation", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Caching")]
        [DefaultValue(false)]
        [Description("This property determines whether or not to cache the table metadata to a file store.")]
        [DisplayName("Cache Metadata")]
        public bool CacheMetadata {
            get { return (bool)Get("CacheMetadata"); }
            set { Set("CacheMetadata", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Caching")]
        [DefaultValue("")]
        [Description("The name of the provider to be used to cache data.")]
        [DisplayName("Cache Provider")]
        public string CacheProvider {
            get { return (string)Get("CacheProvider"); }
            set { Set("CacheProvider", value); }
        }

        /// <summary>
        /// Numeric settings like this one are strings, so "600" and any other text pass through
        /// without parsing.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [Category("Caching")]
        [DefaultValue("600")]
        [Description("The tolerance for stale data in the cache specified in seconds when using AutoCache .")]
        [DisplayName("Cache Tolerance")]
        public string CacheTolerance {
            get { return (string)Get("CacheTolerance"); }
            set { Set("CacheTolerance", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("0")]
        [Description("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.")]
        [DisplayName("Connection Life Time")]
        public string ConnectionLifeTime {
            get { return (string)Get("ConnectionLifeTime"); }
            set { Set("ConnectionLifeTime", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue(false)]
        [Description("Control whether you want to disable server-side filtering. By default this property is set to False, and server-side filtering is attempted for all columns/tables.")]
        [DisplayName("Disable Server Side Filtering")]
        public bool DisableServerSideFiltering {
            get { return (bool)Get("DisableServerSideFiltering"); }
            set { Set("DisableServerSideFiltering", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Firewall")]
        [DefaultValue("")]
        [Description("A password used to authenticate to a proxy-based firewall.")]
        [DisplayName("Firewall Password")]
        [PasswordPropertyText(true)]
        public string FirewallPassword {
            // PasswordPropertyText makes property grids mask the value. It is still stored as
            // plain text and written into ConnectionString like any other setting.
            get { return (string)Get("FirewallPassword"); }
            set { Set("FirewallPassword", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Firewall")]
        [DefaultValue("")]
        [Description("The TCP port for a proxy-based firewall.")]
        [DisplayName("Firewall Port")]
        public string FirewallPort {
            get { return (string)Get("FirewallPort"); }
            set { Set("FirewallPort", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Firewall")]
        [DefaultValue("")]
        [Description("The name or IP address of a proxy-based firewall.")]
        [DisplayName("Firewall Server")]
        public string FirewallServer {
            get { return (string)Get("FirewallServer"); }
            set { Set("FirewallServer", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Firewall")]
        [DefaultValue("NONE")]
        [Description("The protocol used by a proxy-based firewall.")]
        [DisplayName("Firewall Type")]
        [CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string FirewallType {
            get { return (string)Get("FirewallType"); }
            set { Set("FirewallType", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Firewall")]
        [DefaultValue("")]
        [Description("The user name to use to authenticate with a proxy-based firewall.")]
        [DisplayName("Firewall User")]
        public string FirewallUser {
            get { return (string)Get("FirewallUser"); }
            set { Set("FirewallUser", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("")]
        [Description("Specify this GroupId in order to access the OneNote documents for this group.")]
        [DisplayName("Group Id")]
        public string GroupId {
            get { return (string)Get("GroupId"); }
            set { Set("GroupId", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("PrincipalName")]
        [Description("The type of identifier to use with impersonation while sending requests to the Exchange site.")]
        [DisplayName("Impersonation Type")]
        [CandidateValue("PrincipalName,SID,PrimarySmtpAddress,SmtpAddress")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string ImpersonationType {
            get { return (string)Get("ImpersonationType"); }
            set { Set("ImpersonationType", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("")]
        [Description("The user to impersonate while sending requests to the Exchange site.")]
        [DisplayName("Impersonation User")]
        public string ImpersonationUser {
            get { return (string)Get("ImpersonationUser"); }
            set { Set("ImpersonationUser", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue(false)]
        [Description("A boolean indicating if additional content should be retrieved.")]
        [DisplayName("Include Content")]
        public bool IncludeContent {
            get { return (bool)Get("IncludeContent"); }
            set { Set("IncludeContent", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("OAuth")]
        [DefaultValue("OFF")]
        [Description("Set this property to initiate the process to obtain or refresh the OAuth access token when you connect.")]
        [DisplayName("Initiate OAuth")]
        [CandidateValue("OFF,GETANDREFRESH,REFRESH")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string InitiateOAuth {
            get { return (string)Get("InitiateOAuth"); }
            set { Set("InitiateOAuth", value); }
        }

        /// <summary>
        /// The Editor attribute gives property grids the FolderSelector editor, but Set accepts any
        /// text, whether or not it names a folder.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [Category("Schema")]
        [DefaultValue("%APPDATA%\\EvdeFen\\Exchange Data Provider\\Schema")]
        [Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
        [DisplayName("Location")]
        [Editor(typeof(FolderSelector), typeof(UITypeEditor))]
        public string Location {
            get { return (string)Get("Location"); }
            set { Set("Location", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Logging")]
        [DefaultValue("")]
        [Description("A path to the log file.")]
        [DisplayName("Logfile")]
        [Editor(typeof(FileSelector), typeof(UITypeEditor))]
        public string Logfile {
            get { return (string)Get("Logfile"); }
            set { Set("Logfile", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Logging")]
        [DefaultValue("")]
        [Description("A string specifying the maximum file count of log files. When the limit is hit, a new log is created in the same folder with the date and time appended to the end and the oldest log file will be deleted.")]
        [DisplayName("Max Log File Count")]
        public string MaxLogFileCount {
            get { return (string)Get("MaxLogFileCount"); }
            set { Set("MaxLogFileCount", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Logging")]
        [DefaultValue("100MB")]
        [Description("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
        [DisplayName("Max Log File Size")]
        public string MaxLogFileSize {
            get { return (string)Get("MaxLogFileSize"); }
            set { Set("MaxLogFileSize", value); }
        }

        /// <summary>
        /// The default is the text "-1". Like every non-bool property, the value is neither parsed
        /// nor range-checked when set.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("-1")]
        [Description("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.")]
        [DisplayName("Max Rows")]
        public string MaxRows {
            get { return (string)Get("MaxRows"); }
            set { Set("MaxRows", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("OAuth")]
        [DefaultValue("")]
        [Description("The access token for connecting using OAuth.")]
        [DisplayName("OAuth Access Token")]
        public string OAuthAccessToken {
            get { return (string)Get("OAuthAccessToken"); }
            set { Set("OAuthAccessToken", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("OAuth")]
        [DefaultValue("")]
        [Description("The client ID assigned when you register your application with an OAuth authorization server.")]
        [DisplayName("OAuth Client Id")]
        public string OAuthClientId {
            get { return (string)Get("OAuthClientId"); }
            set { Set("OAuthClientId", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("OAuth")]
        [DefaultValue("")]
        [Description("The client secret assigned when you register your application with an OAuth authorization server.")]
        [DisplayName("OAuth Client Secret")]
        [PasswordPropertyText(true)]
        public string OAuthClientSecret {
            get { return (string)Get("OAuthClientSecret"); }
            set { Set("OAuthClientSecret", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("OAuth")]
        [DefaultValue("CODE")]
        [Description("The grant type for the OAuth flow.")]
        [DisplayName("OAuth Grant Type")]
        [CandidateValue("CODE,CLIENT,PASSWORD")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string OAuthGrantType {
            get { return (string)Get("OAuthGrantType"); }
            set { Set("OAuthGrantType", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("OAuth")]
        [DefaultValue("%APPDATA%\\EvdeFen\\Exchange Data Provider\\OAuthSettings.txt")]
        [Description("The location of the settings file where OAuth values are saved when InitiateOAuth is set to GETANDREFRESH or REFRESH. Alternatively, this can be held in memory by specifying a value starting with memory://.")]
        [DisplayName("OAuth Settings Location")]
        public string OAuthSettingsLocation {
            get { return (string)Get("OAuthSettingsLocation"); }
            set { Set("OAuthSettingsLocation", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("OAuth")]
        [DefaultValue("")]
        [Description("The verifier code returned from the OAuth authorization URL.")]
        [DisplayName("OAuth Verifier")]
        public string OAuthVerifier {
            get { return (string)Get("OAuthVerifier"); }
            set { Set("OAuthVerifier", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Caching")]
        [DefaultValue(false)]
        [Description("Use offline mode to get the data from the cache instead of the live source.")]
        [DisplayName("Offline")]
        public bool Offline {
            get { return (bool)Get("Offline"); }
            set { Set("Offline", value); }
        }

        /// <summary>
        /// This is a property of its own with a table row. It does not feed UndocumentedProperties,
        /// which only TrySetValue fills.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("")]
        [Description("These hidden properties are used only in specific use cases.")]
        [DisplayName("Other")]
        public string Other {
            get { return (string)Get("Other"); }
            set { Set("Other", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("1000")]
        [Description("The number of results to return per page of data retrieved from the Exchange server.")]
        [DisplayName("Page Size")]
        public string PageSize {
            get { return (string)Get("PageSize"); }
            set { Set("PageSize", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Authentication")]
        [DefaultValue("")]
        [Description("The password used to authenticate to the Exchange site.")]
        [DisplayName("Password")]
        [PasswordPropertyText(true)]
        public string Password {
            get { return (string)Get("Password"); }
            set { Set("Password", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Authentication")]
        [DefaultValue("Exchange_Online")]
        [Description("The Platform associated with the Exchange server.")]
        [DisplayName("Platform")]
        [CandidateValue("Exchange2007,Exchange2007_SP1,Exchange2010,Exchange2010_SP1,Exchange2010_SP2,Exchange2013,Exchange2013_SP1,Exchange_Online")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string Platform {
            get { return (string)Get("Platform"); }
            set { Set("Platform", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("")]
        [Description("The allowed idle time for a connection before it is closed.")]
        [DisplayName("Pool Idle Timeout")]
        public string PoolIdleTimeout {
            get { return (string)Get("PoolIdleTimeout"); }
            set { Set("PoolIdleTimeout", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("100")]
        [Description("The maximum connections in the pool.")]
        [DisplayName("Pool Max Size")]
        public string PoolMaxSize {
            get { return (string)Get("PoolMaxSize"); }
            set { Set("PoolMaxSize", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("1")]
        [Description("The minimum number of connections in the pool.")]
        [DisplayName("Pool Min Size")]
        public string PoolMinSize {
            get { return (string)Get("PoolMinSize"); }
            set { Set("PoolMinSize", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("")]
        [Description("The max seconds to wait for an available connection.")]
        [DisplayName("Pool Wait Time")]
        public string PoolWaitTime {
            get { return (string)Get("PoolWaitTime"); }
            set { Set("PoolWaitTime", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Proxy")]
        [DefaultValue("BASIC")]
        [Description("The authentication type to use to authenticate to the ProxyServer proxy.")]
        [DisplayName("Proxy Auth Scheme")]
        [CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string ProxyAuthScheme {
            get { return (string)Get("ProxyAuthScheme"); }
            set { Set("ProxyAuthScheme", value); }
        }

        /// <summary>
        /// One of the boolean rows whose default is true. With nothing set, Get converts the table
        /// default and this reads true; setting it to false stores false in values and "False" in
        /// the base.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [Category("Proxy")]
        [DefaultValue(true)]
        [Description("This indicates whether to use the system proxy settings or not. This takes precedence over other proxy settings, so you'll need to set ProxyAutoDetect to FALSE in order use custom proxy settings.")]
        [DisplayName("Proxy Auto Detect")]
        public bool ProxyAutoDetect {
            get { return (bool)Get("ProxyAutoDetect"); }
            set { Set("ProxyAutoDetect", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Proxy")]
        [DefaultValue("")]
        [Description("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .")]
        [DisplayName("Proxy Exceptions")]
        public string ProxyExceptions {
            get { return (string)Get("ProxyExceptions"); }
            set { Set("ProxyExceptions", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Proxy")]
        [DefaultValue("")]
        [Description("A password to be used to authenticate to the ProxyServer proxy.")]
        [DisplayName("Proxy Password")]
        [PasswordPropertyText(true)]
        public string ProxyPassword {
            get { return (string)Get("ProxyPassword"); }
            set { Set("ProxyPassword", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Proxy")]
        [DefaultValue("80")]
        [Description("The TCP port the ProxyServer proxy is running on.")]
        [DisplayName("Proxy Port")]
        public string ProxyPort {
            get { return (string)Get("ProxyPort"); }
            set { Set("ProxyPort", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Proxy")]
        [DefaultValue("")]
        [Description("The hostname or IP address of a proxy to route HTTP traffic through.")]
        [DisplayName("Proxy Server")]
        public string ProxyServer {
            get { return (string)Get("ProxyServer"); }
            set { Set("ProxyServer", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Proxy")]
        [DefaultValue("AUTO")]
        [Description("The SSL type to use when connecting to the ProxyServer proxy.")]
        [DisplayName("Proxy SSL Type")]
        [CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string ProxySSLType {
            get { return (string)Get("ProxySSLType"); }
            set { Set("ProxySSLType", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Proxy")]
        [DefaultValue("")]
        [Description("A user name to be used to authenticate to the ProxyServer proxy.")]
        [DisplayName("Proxy User")]
        public string ProxyUser {
            get { return (string)Get("ProxyUser"); }
            set { Set("ProxyUser", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("")]
        [Description("This property indicates whether or not to include pseudo columns as columns to the table.")]
        [DisplayName("Pseudo Columns")]
        public string PseudoColumns {
            get { return (string)Get("PseudoColumns"); }
            set { Set("PseudoColumns", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue(false)]
        [Description("You can use this property to enforce read-only access to Exchange from the provider.")]
        [DisplayName("Readonly")]
        public bool Readonly {
            get { return (bool)Get("Readonly"); }
            set { Set("Readonly", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("")]
        [Description("The runtime key used for licensing.")]
        [DisplayName("RTK")]
        public string RTK {
            get { return (string)Get("RTK"); }
            set { Set("RTK", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Schema")]
        [DefaultValue("EWS")]
        [Description("Specify the Exchange schema.")]
        [DisplayName("Schema")]
        [CandidateValue("EWS,MSGraph")]
        [TypeConverter(typeof(ExchangeConnectionStringBuilderConverter))]
        public string Schema {
            get { return (string)Get("Schema"); }
            set { Set("Schema", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Authentication")]
        [DefaultValue("")]
        [Description("The address of the Exchange server to which you are connecting.")]
        [DisplayName("Server")]
        public string Server {
            get { return (string)Get("Server"); }
            set { Set("Server", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("")]
        [Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
        [DisplayName("SSL Server Cert")]
        public string SSLServerCert {
            get { return (string)Get("SSLServerCert"); }
            set { Set("SSLServerCert", value); }
        }

        /// <summary>
        /// Also defaults to true, so after Clear it reads true again rather than false.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue(true)]
        [Description("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.")]
        [DisplayName("Support Enhanced SQL")]
        public bool SupportEnhancedSQL {
            get { return (bool)Get("SupportEnhancedSQL"); }
            set { Set("SupportEnhancedSQL", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Schema")]
        [DefaultValue("")]
        [Description("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.")]
        [DisplayName("Tables")]
        public string Tables {
            get { return (string)Get("Tables"); }
            set { Set("Tables", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Authentication")]
        [DefaultValue("")]
        [Description("The Microsoft Online tenant being used to access data. If not specified, your default tentant will be used.")]
        [DisplayName("Tenant")]
        public string Tenant {
            get { return (string)Get("Tenant"); }
            set { Set("Tenant", value); }
        }

        /// <summary>
        /// Kept as text, so "60" and "abc" are both accepted and passed on as they are.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("60")]
        [Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
        [DisplayName("Timeout")]
        public string Timeout {
            get { return (string)Get("Timeout"); }
            set { Set("Timeout", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue(false)]
        [Description("This property enables connection pooling.")]
        [DisplayName("Use Connection Pooling")]
        public bool UseConnectionPooling {
            get { return (bool)Get("UseConnectionPooling"); }
            set { Set("UseConnectionPooling", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Authentication")]
        [DefaultValue("")]
        [Description("The user who is authenticating to the Exchange site.")]
        [DisplayName("User")]
        public string User {
            get { return (string)Get("User"); }
            set { Set("User", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue("")]
        [Description("Specify this UserId in order to access Outlook resources for a pecific user. Required when OAuthGrantType is set to 'CLIENT'.")]
        [DisplayName("User Id")]
        public string UserId {
            get { return (string)Get("UserId"); }
            set { Set("UserId", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Logging")]
        [DefaultValue("1")]
        [Description("The verbosity level that determines the amount of detail included in the log file.")]
        [DisplayName("Verbosity")]
        public string Verbosity {
            get { return (string)Get("Verbosity"); }
            set { Set("Verbosity", value); }
        }

        [RefreshProperties(RefreshProperties.All)]
        [Category("Schema")]
        [DefaultValue("")]
        [Description("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.")]
        [DisplayName("Views")]
        public string Views {
            get { return (string)Get("Views"); }
            // A new property added here needs a matching table row, or its getter throws
            // KeyNotFoundException on the first read.
            set { Set("Views", value); }
        }
    }
}
