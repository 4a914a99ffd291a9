/*
 * Turns cache settings into a CacheOptions object and supplies per-database SQL dialects that open
 * connections and produce column types, quoted identifiers, paged selects and upsert statements.
 * CacheOptions.CreateFromOptions reads values from a configuration node first and then applies a
 * comma-separated option string taken from the connection string, so the string's entries win over
 * the node. DatabaseProvider keeps a static registry of shared dialect instances keyed by
 * upper-cased provider name, and FromName hands out a fresh copy so per-instance state is not
 * shared between callers. That state is the cached rebuild options and the resolved provider name.
 * Connections come from an assembly-qualified type name, a fixed reflected type or
 * DbProviderFactories, with fallback provider names tried after the primary one. SqlServerProvider
 * and MySqlProvider override type mappings and quoting, and build the statement that merges a
 * "_TEMP" table into its target.
 */
using System;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Reflection;

namespace SharePointProvider {
	/// <summary>
	/// Holds the cache and replication settings as plain get/set pairs with defaults taken from the
	/// field initializers below, plus a bit mask recording which identifier-case settings were
	/// assigned.
	/// </summary>
	internal class CacheOptions {
		/// <summary>
		/// Bit 1 is set by SetStoresUpperCaseIdentifiers and bit 2 by
		/// SetStoresLowerCaseIdentifiers. A caller can use these bits to tell an assigned false
		/// from the default false. When CreateFromOptions gets a non-null node, it calls both
		/// setters, so both bits end up set.
		/// </summary>
		public bool HasFlag(int flag) {
			return (this.flags & flag) != 0;
		}
		public bool GetStoresUpperCaseIdentifiers() {
			return storesUpperCaseIdentifiers;
		}
		public void SetStoresUpperCaseIdentifiers(bool value) {
			storesUpperCaseIdentifiers = value;
			this.flags |= 1;
		}
		public bool GetStoresLowerCaseIdentifiers() {
			return storesLowerCaseIdentifiers;
		}
		public void SetStoresLowerCaseIdentifiers(bool value) {
			storesLowerCaseIdentifiers = value;
			this.flags |= 2;
		}
		public bool GetAlterSchema() {
			return alterSchema;
		}
		public void SetAlterSchema(bool value) {
			alterSchema = value;
		}
		public bool GetSkipDeleted() {
			return skipDeleted;
		}
		public void SetSkipDeleted(bool value) {
			skipDeleted = value;
		}
		public bool GetAutoCommit() {
			return autoCommit;
		}
		public void SetAutoCommit(bool value) {
			autoCommit = value;
		}
		public bool GetAutoTruncateStrings() {
			return autoTruncateStrings;
		}
		public void SetAutoTruncateStrings(bool value) {
			autoTruncateStrings = value;
		}
		public bool GetWithTruncate() {
			return withTruncate;
		}
		public void SetWithTruncate(bool value) {
			withTruncate = value;
		}
		public void SetDropExisting(bool value) {
			dropExisting = value;
		}
		public bool GetDropExisting() {
			return dropExisting;
		}
		public void SetColumnNameIncludeVowels(bool value) {
			columnNameIncludeVowels = value;
		}
		public bool GetColumnNameIncludeVowels() {
			return columnNameIncludeVowels;
		}
		public void SetColumnNameMaxSize(int value) {
			columnNameMaxSize = value;
		}
		public int GetColumnNameMaxSize() {
			return columnNameMaxSize;
		}
		public void SetBatchSize(int value) {
			batchSize = value;
		}
		public int GetBatchSize() {
			return batchSize;
		}
		public void SetTransactionRows(int value) {
			transactionRows = value;
		}
		public int GetTransactionRows() {
			return transactionRows;
		}
		public bool GetReplaceInvalidDatesWithNull() {
			return replaceInvalidDatesWithNull;
		}
		public void SetReplaceInvalidDatesWithNull(bool value) {
			replaceInvalidDatesWithNull = value;
		}
		public bool GetEnforcePrimaryKeys() {
			return enforcePrimaryKeys;
		}
		public void SetEnforcePrimaryKeys(bool value) {
			enforcePrimaryKeys = value;
		}
		public void SetContinueOnError(bool value) {
			continueOnError = value;
		}
		public int GetReplicateInterval() {
			return replicateInterval;
		}
		public void SetReplicateInterval(int value) {
			replicateInterval = value;
		}
		public void SetReplicateIntervalUnit(string value) {
			replicateIntervalUnit = value;
		}
		public string GetReplicateIntervalUnit() {
			return replicateIntervalUnit;
		}
		public bool GetContinueOnError() {
			return continueOnError;
		}
		public void SetUseTempTable(bool value) {
			useTempTable = value;
		}
		public bool GetUseTempTable() {
			return useTempTable;
		}
		public int GetTransactionSize() {
			return transactionSize;
		}
		public void SetTransactionSize(int value) {
			transactionSize = value;
		}
		public int GetCommandTimeout() {
			return commandTimeout;
		}
		public void SetCommandTimeout(int value) {
			commandTimeout = value;
		}
		/// <summary>
		/// Builds the options in three layers: field defaults, then node values, then flags from
		/// the cache option string. A node value that is missing or unparsable falls back to the
		/// current value through the default argument of ParseBool/ParseInt. If connectionString is
		/// null, the node's ConnectionString entry is used instead. With both arguments null, the
		/// result keeps every default.
		/// </summary>
		public static CacheOptions CreateFromOptions(string connectionString, IDataNode2 node) {
			CacheOptions options = new CacheOptions();
			if (connectionString == null && node != null) {
				connectionString = node.FindText("ConnectionString");
			}
			string cacheOptions = ExtractCacheOptions(connectionString);
			if (node != null) {
				// Each setting accepts two node names. The first name is used when present, and
				// the second only when the first returns null.
				string withTruncate = node.FindText("WithTruncate") ?? node.FindText("TruncateTableData");
				string dropExisting = node.FindText("DropExisting") ?? node.FindText("DropTable");
				options.SetContinueOnError(CamlHelpers.ParseBool(node.FindText("ContinueOnError"), options.GetContinueOnError()));
				options.SetAutoTruncateStrings(CamlHelpers.ParseBool(node.FindText("AutoTruncateStrings"), options.GetAutoTruncateStrings()));
				options.SetAutoCommit(CamlHelpers.ParseBool(node.FindText("AutoCommit"), options.GetAutoCommit()));
				options.SetDropExisting(CamlHelpers.ParseBool(dropExisting, options.GetDropExisting()));
				options.SetSkipDeleted(CamlHelpers.ParseBool(node.FindText("SkipDeleted"), options.GetSkipDeleted()));
				options.SetColumnNameIncludeVowels(CamlHelpers.ParseBool(node.FindText("ColumnNameIncludeVowels"), options.GetColumnNameIncludeVowels()));
				options.SetColumnNameMaxSize(CamlHelpers.ParseInt(node.FindText("ColumnNameMaxSize"), options.GetColumnNameMaxSize()));
				options.SetWithTruncate(CamlHelpers.ParseBool(withTruncate, options.GetWithTruncate()));
				options.SetStoresUpperCaseIdentifiers(CamlHelpers.ParseBool(node.FindText("StoresUpperCaseIdentifiers"), options.GetStoresUpperCaseIdentifiers()));
				options.SetStoresLowerCaseIdentifiers(CamlHelpers.ParseBool(node.FindText("StoresLowerCaseIdentifiers"), options.GetStoresLowerCaseIdentifiers()));
				options.SetEnforcePrimaryKeys(CamlHelpers.ParseBool(node.FindText("EnforcePrimaryKeys"), options.enforcePrimaryKeys));
				options.SetReplaceInvalidDatesWithNull(CamlHelpers.ParseBool(node.FindText("ReplaceInvalidDatesWithNull"), options.GetReplaceInvalidDatesWithNull()));
				options.SetCommandTimeout(CamlHelpers.ParseInt(node.FindText("CommandTimeout"), options.GetCommandTimeout()));
				// TransactionSize from the node feeds both transactionSize and transactionRows.
				// The option-string branch below sets only transactionRows.
				options.SetTransactionSize(CamlHelpers.ParseInt(node.FindText("TransactionSize"), options.GetTransactionSize()));
				options.SetTransactionRows(CamlHelpers.ParseInt(node.FindText("TransactionSize"), options.GetTransactionRows()));
				options.SetBatchSize(CamlHelpers.ParseInt(node.FindText("BatchSize"), options.GetBatchSize()));
				options.SetAlterSchema(CamlHelpers.ParseBool(node.FindText("AlterSchema"), options.GetAlterSchema()));
				options.SetUseTempTable(CamlHelpers.ParseBool(node.FindText("UseTempTable"), options.GetUseTempTable()));
				options.SetReplicateInterval(CamlHelpers.ParseInt(node.FindText("ReplicateInterval"), options.GetReplicateInterval()));
				options.SetReplicateIntervalUnit(CamlHelpers.ValueOrDefault(node.FindText("ReplicateIntervalUnit"), options.GetReplicateIntervalUnit()));
			}
			if (!string.IsNullOrEmpty(cacheOptions)) {
				// All whitespace is removed before splitting, so "BatchSize = 500" becomes
				// "batchsize=500" (after the ToLower below), and "Auto Commit" becomes
				// "AutoCommit".
				cacheOptions = CamlHelpers.RegexReplace(cacheOptions, "\\s+", "");
				string[] entries = SplitHelper.Split(cacheOptions, ",");
				foreach (string entry in entries) {
					// The entry is lower-cased once, so the StartsWith checks compare against
					// lower-cased names. Any value after "=" is lower-cased too; for example,
					// "ReplicateIntervalUnit=Weeks" yields the unit "weeks".
					string option = entry.ToLower();
					// Bare names are plain flags that can only turn a setting on. Names matched
					// with StartsWith carry an "=value" part and go through the Parse*Option
					// helpers.
					if (SplitHelper.EqualsIgnoreCase(option, "AutoCommit")) {
						options.SetAutoCommit(true);
					} else if (SplitHelper.EqualsIgnoreCase(option, "AutoTruncateStrings")) {
						options.SetAutoTruncateStrings(true);
					} else if (option.StartsWith("AlterSchema".ToLower())) {
						options.SetAlterSchema(ParseBoolOption(option));
					} else if (SplitHelper.EqualsIgnoreCase(option, "DropTable") || SplitHelper.EqualsIgnoreCase(option, "DropExisting")) {
						options.SetDropExisting(true);
					} else if (SplitHelper.EqualsIgnoreCase(option, "SkipDeleted")) {
						options.SetSkipDeleted(true);
					} else if (SplitHelper.EqualsIgnoreCase(option, "WithTruncate") || SplitHelper.EqualsIgnoreCase(option, "TruncateTableData")) {
						options.SetWithTruncate(true);
					} else if (SplitHelper.EqualsIgnoreCase(option, "DropExisting")) {
						options.SetDropExisting(true);
					} else if (SplitHelper.EqualsIgnoreCase(option, "EnforcePrimaryKeys")) {
						options.SetEnforcePrimaryKeys(true);
					} else if (option.StartsWith("BatchSize".ToLower())) {
						options.SetBatchSize(ParseIntOption(option));
					} else if (option.StartsWith("ColumnNameMaxSize".ToLower())) {
						options.SetColumnNameMaxSize(ParseIntOption(option));
					} else if (option.StartsWith("TransactionSize".ToLower())) {
						options.SetTransactionRows(ParseIntOption(option));
					} else if (option.StartsWith("ColumnNameIncludeVowels".ToLower())) {
						options.SetColumnNameIncludeVowels(ParseBoolOption(option));
					} else if (option.StartsWith("CommandTimeout".ToLower())) {
						options.SetCommandTimeout(ParseIntOption(option));
					} else if (SplitHelper.EqualsIgnoreCase(option, "ReplaceInvalidDatesWithNull")) {
						options.SetReplaceInvalidDatesWithNull(true);
					} else if (SplitHelper.EqualsIgnoreCase(option, "StoresUpperCaseIdentifiers")) {
						options.SetStoresUpperCaseIdentifiers(true);
					} else if (SplitHelper.EqualsIgnoreCase(option, "StoresLowerCaseIdentifiers")) {
						options.SetStoresLowerCaseIdentifiers(true);
					} else if (SplitHelper.EqualsIgnoreCase(option, "ContinueOnError")) {
						options.SetContinueOnError(true);
					} else if (option.StartsWith("ReplicateInterval=".ToLower())) {
						options.SetReplicateInterval(ParseIntOption(option));
					} else if (option.StartsWith("ReplicateIntervalUnit".ToLower())) {
						options.SetReplicateIntervalUnit(ParseStringOption(option));
					} else if (option.StartsWith("temp") || option.StartsWith("temporary") || option.StartsWith("UseTempTable".ToLower())) {
						options.SetUseTempTable(ParseBoolOption(option));
					}
				}
			}
			return options;
		}
		/// <summary>
		/// Returns the integer after the first "=", or -1 when there is no value, the value fails
		/// to convert, or it is 0. So "commandtimeout=0" gives -1, not 0. Only ProviderException
		/// from the conversion is caught; other exceptions propagate.
		/// </summary>
		private static int ParseIntOption(string option) {
			string[] parts = SplitHelper.Split(option, "=");
			int value = -1;
			if (parts.Length > 1) {
				try {
					value = CamlHelpers.ToInt32(parts[1]);
				} catch (ProviderException) {
					value = -1;
				}
			}
			if (value == 0) {
				value = -1;
			}
			return value;
		}
		/// <summary>
		/// A bare name with no "=" counts as true. Otherwise the text after "=" is parsed with
		/// false as the default, and false is also used if the parse throws ProviderException.
		/// </summary>
		private static bool ParseBoolOption(string option) {
			string[] parts = SplitHelper.Split(option, "=");
			if (parts.Length == 1) {
				return true;
			}
			bool value;
			try {
				value = CamlHelpers.ParseBool(parts[1], false);
			} catch (ProviderException) {
				value = false;
			}
			return value;
		}
		/// <summary>
		/// Returns the text after the first "=", or an empty string when the entry has no "=".
		/// </summary>
		private static string ParseStringOption(string option) {
			string[] parts = SplitHelper.Split(option, "=");
			string value = "";
			if (parts.Length != 1) {
				value = parts[1];
			}
			return value;
		}
		/// <summary>
		/// Looks for a "cacheoptions" parameter at the top level of the connection string, then
		/// inside a nested "other" parameter; the nested value replaces the top-level one when both
		/// exist. Parse errors are swallowed. If neither is found, the whole connection string is
		/// returned, and CreateFromOptions then splits it on commas and matches each piece as an
		/// option.
		/// </summary>
		public static string ExtractCacheOptions(string connectionString) {
			string result = null;
			try {
				if (connectionString != null) {
					RequestParameters parameters = TypeMapper.Parse(connectionString);
					if (parameters.ContainsKey("cacheoptions")) {
						result = (string)parameters.Get("cacheoptions");
					}
					if (parameters.ContainsKey("other")) {
						RequestParameters other = TypeMapper.Parse((string)parameters.Get("other"));
						if (other.ContainsKey("cacheoptions")) {
							result = (string)other.Get("cacheoptions");
						}
					}
				}
			} catch (Exception) {
			}
			if (result == null) {
				result = connectionString;
			}
			return result;
		}
		/// <summary>
		/// Field initializers are the defaults used when neither the node nor the option string
		/// sets a value. For example, batchSize 100, transactionRows 50000, commandTimeout 300 and
		/// a replicate interval of 180 "days".
		/// </summary>
		private bool storesUpperCaseIdentifiers = false;
		private bool storesLowerCaseIdentifiers = false;
		private bool enforcePrimaryKeys = true;
		private bool replaceInvalidDatesWithNull = false;
		private bool autoCommit = false;
		private bool skipDeleted = false;
		private bool autoTruncateStrings = false;
		private bool alterSchema = true;
		private bool withTruncate = false;
		private bool dropExisting = false;
		private bool columnNameIncludeVowels = true;
		private bool continueOnError = false;
		private bool useTempTable = true;
		private int columnNameMaxSize = -1;
		private int batchSize = 100;
		private int transactionRows = 50000;
		private int transactionSize = 0;
		private int commandTimeout = 300;
		private int replicateInterval = 180;
		private string replicateIntervalUnit = "days";
		/// <summary>
		/// Bit mask read by HasFlag; see the identifier-case setters.
		/// </summary>
		private int flags = 0;
		public CacheOptions() {
		}
	}
	/// <summary>
	/// Base dialect. Abstract members give the SQL type names and capability flags for one
	/// database, and virtual members supply defaults that subclasses override. Instances carry
	/// lazily filled state (rebuildOptions, providerName), which is why FromName copies registry
	/// entries.
	/// </summary>
	internal abstract class DatabaseProvider {
		/// <summary>
		/// Keys are upper-cased provider names filled in by the static constructor, and lookups in
		/// FromName upper-case the requested name to match, so matching ignores case.
		/// </summary>
		private static TypedHashtable<string, DatabaseProvider> registry;
		internal static SqlServerProvider SqlServer;
		internal static global::SqlServerDialect SqliteCsharp;
		internal static SqliteProvider Sqlite;
		internal static MySqlProvider MySql;
		internal static CDataMySqlProvider CDataMySql;
		internal static OracleProvider Oracle;
		internal static OracleClientProvider OracleClient;
		internal static SqlServerDialect Access;
		internal static global::MySqlProvider Npgsql;
		internal static Db2Provider Db2;
		private static JetProvider jet;
		private EvdeFen.Sql.RebuildOptions rebuildOptions;
		private string providerName;
		public abstract string GetProviderName();
		public abstract string GetTinyIntType();
		public abstract string GetBitType();
		public abstract string GetIntType();
		public abstract string GetBigIntType();
		public abstract string GetFloatType();
		protected internal abstract int GetMaxPrecision();
		public abstract string GetTimeType();
		public abstract string GetDateTimeType();
		public abstract string GetMaxStringType();
		public abstract string GetStringType(int length);
		public abstract bool SupportsTempTable();
		public abstract bool SupportsNamedParameters();
		public abstract bool SupportsCaseInsensitiveNames();
		public abstract string GetRenameSql(string oldName, string newName);
		protected internal abstract DatabaseProvider CreateCopy();
		/// <summary>
		/// Creates one shared instance per dialect and registers it under an upper-cased provider
		/// invariant name. These shared instances serve as templates for FromName, which copies
		/// them.
		/// </summary>
		static DatabaseProvider() {
			registry = new TypedHashtable<string, DatabaseProvider>();
			SqlServer = new SqlServerProvider();
			SqliteCsharp = new global::SqlServerDialect();
			Sqlite = new SqliteProvider();
			MySql = new MySqlProvider();
			CDataMySql = new CDataMySqlProvider();
			Oracle = new OracleProvider();
			OracleClient = new OracleClientProvider();
			Access = new SqlServerDialect();
			Npgsql = new global::MySqlProvider();
			Db2 = new Db2Provider();
			jet = new JetProvider();
			registry.Put("System.Data.SqlClient".ToUpper(), SqlServer);
			registry.Put("Community.CsharpSqlite.SQLiteClient.SqliteConnection".ToUpper(), SqliteCsharp);
			registry.Put("System.Data.SQLite".ToUpper(), Sqlite);
			registry.Put("MySql.Data.MySqlClient".ToUpper(), MySql);
			registry.Put("System.Data.CData.MySQL".ToUpper(), CDataMySql);
			registry.Put("Oracle.DataAccess.Client".ToUpper(), Oracle);
			registry.Put("System.Data.OracleClient".ToUpper(), OracleClient);
			registry.Put("Microsoft.ACE.OLEDB.12.0".ToUpper(), Access);
			registry.Put("Microsoft.Jet.OLEDB.4.0".ToUpper(), jet);
			registry.Put("Npgsql".ToUpper(), Npgsql);
			registry.Put("IBM.Data.DB2".ToUpper(), Db2);
		}
		/// <summary>
		/// Creates an unconfigured connection through the primary provider name and any fallbacks,
		/// then assigns the connection string. If no connection could be created, it throws a
		/// ConnectionException naming the provider. The details come only from the primary attempt,
		/// and they are empty when the assembly-qualified path failed.
		/// </summary>
		public virtual DbConnection CreateConnection2(string connectionString) {
			string error;
			DbConnection connection = CreateConnection(out error);
			if (connection == null) {
				object[] arguments = new object[] { this.GetConnectionName(), error };
				throw ExceptionFactory.Create("ConnectionException", "Unable to establish a connection using provider [{0}]. Details: {1}", arguments);
			}
			connection.ConnectionString = connectionString;
			return connection;
		}
		/// <summary>
		/// Returns the resolved provider name, defaulting to GetProviderName. When fallback names
		/// exist, it first creates and disposes a throwaway connection, because CreateConnectionFor
		/// overwrites providerName with whichever name actually produced a connection.
		/// </summary>
		public string GetConnectionName() {
			if (string.IsNullOrEmpty(providerName)) {
				providerName = GetProviderName();
			}
			if (fallbackProviders.Length > 0) {
				using (DbConnection connection = this.CreateDefaultConnection()) {
				}
			}
			return providerName;
		}
		public void SetConnectionName(string name) {
			providerName = name;
		}
		private DbConnection CreateDefaultConnection() {
			string error;
			return CreateConnection(out error);
		}
		/// <summary>
		/// Tries the configured or default provider name first, then each fallback name in order,
		/// stopping at the first that returns a connection. Errors from fallback attempts are
		/// discarded.
		/// </summary>
		private DbConnection CreateConnection(out string error) {
			if (string.IsNullOrEmpty(providerName)) {
				providerName = GetProviderName();
			}
			DbConnection connection = CreateConnectionFor(providerName, out error);
			if (connection == null) {
				foreach (string fallback in fallbackProviders) {
					connection = TryCreateConnection(fallback);
					if (connection != null) {
						break;
					}
				}
			}
			return connection;
		}
		private DbConnection TryCreateConnection(string name) {
			string error;
			return CreateConnectionFor(name, out error);
		}
		/// <summary>
		/// Chooses among three paths. A name containing a comma is treated as "Type, Assembly" and
		/// loaded by reflection. One specific name maps to a fixed reflected type. Anything else
		/// goes to DbProviderFactories. A successful path overwrites providerName with the name
		/// that worked.
		/// </summary>
		private DbConnection CreateConnectionFor(string name, out string error) {
			if (string.IsNullOrEmpty(name)) {
				error = "The cache provider cannot be empty.";
				return null;
			}
			error = "";
			if (name.IndexOf(',') > -1) {
				return LoadFromAssembly(name);
			}
			DbConnection connection = null;
			if (string.Compare(name, "Community.CsharpSqlite.SQLiteClient.SqliteConnection", true) == 0) {
				// Instantiates the type through its assembly-qualified name instead of going
				// through a provider factory.
				connection = (DbConnection)Activator.CreateInstance(Type.GetType("SharePointProvider.olh, System.Data.CData.SharePoint, Version=16.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf"));
				providerName = name;
			}
			if (connection == null) {
				connection = this.CreateFromFactory(name, out error);
				if (connection != null) {
					providerName = name;
				}
			}
			return connection;
		}
		/// <summary>
		/// Uses the first two comma-separated parts as type name and assembly name; any further
		/// parts are ignored. For example, "My.Factory, MyAssembly" loads type "My.Factory" from
		/// MyAssembly.dll. The loaded type may be a DbProviderFactory, whose CreateConnection is
		/// used, or a DbConnection. Any other type, or any failure, yields null.
		/// </summary>
		private DbConnection LoadFromAssembly(string name) {
			string typeName = "";
			string assemblyName = "";
			if (name.IndexOf(',') > -1) {
				string[] parts = name.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
				if (parts.Length > 1) {
					typeName = parts[0].Trim();
					assemblyName = parts[1].Trim();
				}
			}
			DbConnection connection = null;
			if (!string.IsNullOrEmpty(assemblyName)) {
				try {
					Assembly assembly = null;
					try {
						// First looks for the assembly file next to the executing assembly; if
						// that fails, the partial-name load below is tried.
						string path = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), assemblyName + ".dll");
						AssemblyName reference = AssemblyName.GetAssemblyName(path);
						assembly = Assembly.Load(reference);
					} catch (Exception) {
					}
					if (assembly == null) {
						try {
							assembly = Assembly.LoadWithPartialName(assemblyName);
						} catch (Exception) {
						}
					}
					if (assembly != null) {
						Type type = assembly.GetType(typeName);
						if (type != null) {
							object instance = Activator.CreateInstance(type);
							if (instance is DbProviderFactory) {
								connection = ((DbProviderFactory)instance).CreateConnection();
								providerName = name;
							} else if (instance is DbConnection) {
								connection = (DbConnection)instance;
								providerName = name;
							}
						}
					}
				} catch (Exception) {
				}
			}
			return connection;
		}
		/// <summary>
		/// Asks DbProviderFactories for the invariant name. A missing registration throws, and its
		/// message becomes the error text that CreateConnection2 reports.
		/// </summary>
		private DbConnection CreateFromFactory(string name, out string error) {
			error = "";
			try {
				DbProviderFactory factory = DbProviderFactories.GetFactory(name);
				if (factory != null) {
					return factory.CreateConnection();
				}
			} catch (Exception ex) {
				error = ex.Message;
			}
			return null;
		}
		public virtual string GetQuoteFormat() {
			return "\"{0}\"";
		}
		public virtual object ConvertParameterValue(object value, DbType type) {
			return value;
		}
		public virtual DbType MapDbType(DbType type) {
			return type;
		}
		/// <summary>
		/// Clamps precision to 1..GetMaxPrecision() and scale to 0..GetMaxScale(), and then to at
		/// most the precision. On MySqlProvider (max 65, max scale 30): (70, 40) gives decimal(65,
		/// 30) and (10, 20) gives decimal(10, 10). On any dialect, (0, -1) gives decimal(1, 0).
		/// </summary>
		public virtual string GetDecimalType(int precision, int scale) {
			if (precision < 1) {
				precision = 1;
			}
			if (precision > GetMaxPrecision()) {
				precision = GetMaxPrecision();
			}
			if (scale < 0) {
				scale = 0;
			}
			if (scale > GetMaxScale()) {
				scale = GetMaxScale();
			}
			if (scale > precision) {
				scale = precision;
			}
			return "decimal(" + precision + ", " + scale + ")";
		}
		public virtual string GetAutoIncrementClause() {
			return " INTEGER Primary Key AUTOINCREMENT ";
		}
		/// <summary>
		/// By default the scale limit equals the precision limit, so SqlServerProvider allows
		/// decimal(38, 38).
		/// </summary>
		protected internal virtual int GetMaxScale() {
			return GetMaxPrecision();
		}
		public virtual bool SupportsRowLimit() {
			return true;
		}
		public virtual bool SupportsTopClause() {
			return true;
		}
		public virtual bool SupportsBatching() {
			return true;
		}
		public virtual bool SupportsSchemaQualifiedNames() {
			return false;
		}
		public virtual bool SupportsOutputParameters() {
			return false;
		}
		/// <summary>
		/// Built once per instance from the dialect's virtual members, then reused. FromName
		/// returns copies so that each caller builds its own.
		/// </summary>
		public virtual EvdeFen.Sql.RebuildOptions GetRebuildOptions() {
			if (rebuildOptions == null) {
				rebuildOptions = new EvdeFen.Sql.RebuildOptions(GetQuoteFormat(), GetParameterPrefix(), SupportsTempTable(), SupportsNamedParameters(), SupportsCaseInsensitiveNames(), SupportsSchemaQualifiedNames(), SupportsOutputParameters(), false);
			}
			return rebuildOptions;
		}
		public virtual string GetParameterPrefix() {
			return "@{0}";
		}
		/// <summary>
		/// When this flag is true, SqlServerProvider.ConvertParameterValue turns out-of-range dates
		/// into null instead of throwing.
		/// </summary>
		public void SetThrowOnRangeError(bool value) {
			nullOnRangeError = value;
		}
		public bool GetThrowOnRangeError() {
			return nullOnRangeError;
		}
		/// <summary>
		/// Returns a new copy of the registered dialect, or null for an unknown name. A null name
		/// throws from ToUpper.
		/// </summary>
		public static DatabaseProvider FromName(string name) {
			DatabaseProvider provider = registry.Get(name.ToUpper());
			if (provider != null) {
				provider = provider.CreateCopy();
			}
			return provider;
		}
		/// <summary>
		/// Creates a fresh instance for each call, and any kind not listed falls back to
		/// GenericProvider.
		/// </summary>
		public static DatabaseProvider FromKind(ProviderKind kind) {
			DatabaseProvider provider;
			switch (kind) {
			case ProviderKind.MySql:
				provider = new MySqlProvider();
				break;
			case ProviderKind.Oracle:
				provider = new OracleProvider();
				break;
			case ProviderKind.PostgreSql:
				provider = new global::MySqlProvider();
				break;
			case ProviderKind.SqlServer:
				provider = new SqlServerProvider();
				break;
			default:
				provider = new GenericProvider();
				break;
			}
			return provider;
		}
		/// <summary>
		/// Uses the builder registered as "Sqlite" and shapes its output with this dialect's
		/// quoting, parameter prefix and capability flags.
		/// </summary>
		public virtual string BuildRebuildSql(EvdeFen.Sql.SqlParser parser) {
			EvdeFen.Sql.SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder("Sqlite");
			builder.SetBuildOptions(GetRebuildOptions());
			return builder.Build(parser.GetStatement());
		}
		public virtual string GetStatementSuffix() {
			return "";
		}
		/// <summary>
		/// Oracle names are quoted and then upper-cased as a whole; other dialects only quote them.
		/// </summary>
		public string QuoteName(string name) {
			return this is OracleProvider ? QuoteIdentifier2(name).ToUpper() : QuoteIdentifier2(name);
		}
		public virtual string BuildUpsertSql(string table, ItemList<string> columns, int[] keyIndexes) {
			return null;
		}
		public virtual string GetMinimumVersion() {
			return null;
		}
		public virtual string QuoteIdentifier2(string name) {
			return string.Format(GetQuoteFormat(), name);
		}
		private bool nullOnRangeError = false;
		private string[] fallbackProviders = new string[0];
		protected DatabaseProvider() {
		}
	}
	/// <summary>
	/// SQL Server dialect: bracket quoting, nvarchar types, sp_rename, ROW_NUMBER paging and
	/// MERGE-based upserts.
	/// </summary>
	internal sealed class SqlServerProvider : DatabaseProvider {
		public SqlServerProvider() {
		}
		public override string GetDateTimeType() {
			return "datetime";
		}
		public override string GetFloatType() {
			return "float";
		}
		public override string GetBigIntType() {
			return "bigint";
		}
		protected internal override int GetMaxPrecision() {
			return 38;
		}
		public override string GetTimeType() {
			return "time";
		}
		public override string GetIntType() {
			return "int";
		}
		public override string GetTinyIntType() {
			return "tinyint";
		}
		public override string GetBitType() {
			return "bit";
		}
		public override string GetMaxStringType() {
			return "nvarchar(max)";
		}
		/// <summary>
		/// Lengths up to 4000 map to nvarchar(n); for example, 4001 becomes nvarchar(max).
		/// </summary>
		public override string GetStringType(int length) {
			if (length > 4000) {
				return "nvarchar(max)";
			}
			return "nvarchar(" + length + ")";
		}
		public override string GetAutoIncrementClause() {
			return " INT IDENTITY(1,1) Primary Key ";
		}
		public override string GetProviderName() {
			return "System.Data.SqlClient";
		}
		public override bool SupportsTempTable() {
			return false;
		}
		public override bool SupportsNamedParameters() {
			return true;
		}
		public override bool SupportsCaseInsensitiveNames() {
			return false;
		}
		public override string GetQuoteFormat() {
			return "[{0}]";
		}
		protected internal override DatabaseProvider CreateCopy() {
			return new SqlServerProvider();
		}
		/// <summary>
		/// Checks date-typed parameters holding a DateTime against MinDateValue..MaxDateValue.
		/// Values outside that range become null when GetThrowOnRangeError() is true, and raise a
		/// SqlException otherwise. Other types and in-range values pass through unchanged.
		/// </summary>
		public override object ConvertParameterValue(object value, DbType type) {
			switch (type) {
			case DbType.Date:
			case DbType.DateTime:
			case DbType.DateTimeOffset:
				if (value is DateTime) {
					DateTime date = (DateTime)value;
					if (date > MaxDateValue || date < MinDateValue) {
						if (GetThrowOnRangeError()) {
							return null;
						}
						object[] arguments = new object[] { value.ToString() };
						throw ExceptionFactory.Create("SqlException", "Value [{0}] does not fall within the expected range,", arguments);
					}
				}
				break;
			}
			return value;
		}
		/// <summary>
		/// Emits "sp_rename old,new" with both names quoted through the rebuild options.
		/// </summary>
		public override string GetRenameSql(string oldName, string newName) {
			SqlTextBuilder2 sql = new SqlTextBuilder2();
			sql.Append("sp_rename ");
			sql.Append(GetRebuildOptions().QuoteIdentifier(oldName));
			sql.Append(",");
			sql.Append(GetRebuildOptions().QuoteIdentifier(newName));
			return sql.ToString();
		}
		public override string BuildRebuildSql(EvdeFen.Sql.SqlParser parser) {
			return BuildPagedSelect(parser, GetRebuildOptions());
		}
		/// <summary>
		/// A statement that is not a select, or lacks either a positive limit or a positive offset,
		/// is built unchanged. Paging requires at least one ORDER BY item and otherwise raises
		/// error 403. For example, offset 20 and limit 10 produce the filter RowNum &gt;= 21 AND
		/// RowNum &lt; 31, which keeps rows 21 to 30.
		/// </summary>
		internal static string BuildPagedSelect(EvdeFen.Sql.SqlParser parser, EvdeFen.Sql.RebuildOptions options) {
			EvdeFen.Sql.SqlQueryStatement select = parser.GetSelect();
			EvdeFen.Sql.SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder("Sqlite");
			builder.SetBuildOptions(options);
			if (select == null || select.GetLimit() <= 0 || select.GetOffset() <= 0) {
				return builder.Build(parser.GetStatement());
			}
			if (select.GetOrderBy().Size() <= 0) {
				throw ErrorFactory.Create(403);
			}
			int offset = select.GetOffset();
			int limit = select.GetLimit();
			select.SetLimitExpr(new EvdeFen.Sql.SqlValueExpression(EvdeFen.Sql.SqlValueType.NUMBER, (select.GetLimit() + offset).ToString()));
			select.SetLimitExpr(new EvdeFen.Sql.SqlValueExpression(EvdeFen.Sql.SqlValueType.NUMBER, limit.ToString()));
			string where = "";
			if (!CamlHelpers.IsNullOrEmpty(builder.BuildCriteria(select.GetCriteria()))) {
				where = " WHERE " + builder.BuildCriteria(select.GetCriteria());
			}
			return "SELECT * FROM (SELECT ROW_NUMBER() OVER (" + BuildOrderBy(select, options) + ") AS RowNum, "
				+ builder.BuildColumns(select.GetColumns()) + " FROM " + select.GetTable().GetFullName() + where
				+ ") AS RowConstrainedResult WHERE RowNum >= " + (offset + 1)
				+ " AND RowNum < " + (limit + offset + 1) + " ORDER BY RowNum";
		}
		/// <summary>
		/// Joins the order items into one clause with quoted column names. For example, Name
		/// ascending then Id descending gives "ORDER BY [Name] ASC ,[Id] DESC ".
		/// </summary>
		private static string BuildOrderBy(EvdeFen.Sql.SqlQueryStatement select, EvdeFen.Sql.RebuildOptions options) {
			string orderBy = "ORDER BY ";
			for (int index = 0; index < select.GetOrderBy().Size(); index++) {
				string separator = index == 0 ? "" : ",";
				EvdeFen.Sql.SqlOrderSpec spec = select.GetOrderBy().Get(index);
				string column = options.QuoteIdentifier(spec.GetResolvedColumnName());
				bool ascending = spec.GetOrder() == EvdeFen.Sql.SortOrder.Asc;
				orderBy = orderBy + separator + column + (ascending ? " ASC " : " DESC ");
			}
			return orderBy;
		}
		/// <summary>
		/// Merges the "&lt;table&gt;_TEMP" table (B) into the target (A). Key columns, given by
		/// their positions in columns, form the ON condition, and non-key columns form the UPDATE
		/// SET list. Every column appears in the INSERT. With columns (Id, Name) and keys [0], the
		/// statement matches on A.[Id]=B.[Id] and updates A.[Name]=B.[Name].
		/// </summary>
		public override string BuildUpsertSql(string table, ItemList<string> columns, int[] keyIndexes) {
			string tempTable = table + "_TEMP";
			SqlTextBuilder2 keyMatch = new SqlTextBuilder2();
			SqlTextBuilder2 updates = new SqlTextBuilder2();
			SqlTextBuilder2 insertColumns = new SqlTextBuilder2();
			SqlTextBuilder2 insertValues = new SqlTextBuilder2();
			for (int index = 0; index < columns.GetCount(); index++) {
				string column = columns.Get(index);
				if (insertColumns.GetLength() > 0) {
					insertColumns.Append(",");
				}
				insertColumns.Append(QuoteName(column));
				bool isKey = false;
				for (int keyIndex = 0; keyIndex < keyIndexes.Length; keyIndex++) {
					if (keyIndexes[keyIndex] == index) {
						isKey = true;
						if (keyMatch.GetLength() > 0) {
							keyMatch.Append(" AND ");
						}
						keyMatch.Append("A.").Append(QuoteName(column)).Append("=B.").Append(QuoteName(column));
					}
				}
				if (!isKey) {
					if (updates.GetLength() > 0) {
						updates.Append(",");
					}
					updates.Append("A.").Append(QuoteName(column)).Append("=B.").Append(QuoteName(column));
				}
				if (insertValues.GetLength() > 0) {
					insertValues.Append(",");
				}
				insertValues.Append("B.").Append(QuoteName(column));
			}
			// When every column is a key, the WHEN MATCHED branch is left out, because there is
			// nothing to update.
			return "MERGE " + QuoteName(table) + " AS A USING " + QuoteName(tempTable) + " AS B ON (" + keyMatch.ToString() + ")"
				+ (updates.GetLength() > 0 ? " WHEN MATCHED THEN UPDATE SET " + updates.ToString() : "")
				+ " WHEN NOT MATCHED THEN INSERT (" + insertColumns.ToString() + ") VALUES (" + insertValues.ToString() + ");";
		}
		public override string GetMinimumVersion() {
			return "10.0.0";
		}
		/// <summary>
		/// Doubles each closing bracket inside the name, so "a]b" becomes "[a]]b]".
		/// </summary>
		public override string QuoteIdentifier2(string name) {
			if (!CamlHelpers.IsNullOrEmpty(name) && name.IndexOf(']') != -1) {
				name = CamlHelpers.Replace(name, "]", "]]");
			}
			return string.Format(GetQuoteFormat(), name);
		}
		/// <summary>
		/// Inclusive bounds used by ConvertParameterValue. The maximum carries no fraction of a
		/// second, so a value later than that final whole second counts as out of range.
		/// </summary>
		public static DateTime MaxDateValue = new DateTime(9999, 12, 31, 23, 59, 59, 0);
		public static DateTime MinDateValue = new DateTime(1753, 1, 1, 0, 0, 0, 0);
	}
	/// <summary>
	/// MySQL dialect: backtick quoting, varchar/longtext string types, decimal scale capped at 30,
	/// and INSERT ... ON DUPLICATE KEY UPDATE upserts.
	/// </summary>
	internal class MySqlProvider : DatabaseProvider {
		public override string GetProviderName() {
			return "MySql.Data.MySqlClient";
		}
		public override string GetAutoIncrementClause() {
			return " INTEGER PRIMARY KEY AUTO_INCREMENT ";
		}
		public override string GetDateTimeType() {
			return "datetime";
		}
		public override string GetTimeType() {
			return "time";
		}
		public override string GetFloatType() {
			return "double";
		}
		protected internal override int GetMaxPrecision() {
			return 65;
		}
		protected internal override int GetMaxScale() {
			return 30;
		}
		public override string GetBigIntType() {
			return "bigint";
		}
		public override string GetIntType() {
			return "int";
		}
		public override string GetTinyIntType() {
			return "tinyint";
		}
		public override string GetBitType() {
			return "bit";
		}
		public override string GetMaxStringType() {
			return "longtext";
		}
		/// <summary>
		/// Lengths up to 255 map to varchar(n), and longer ones to longtext.
		/// </summary>
		public override string GetStringType(int length) {
			if (length > 255) {
				return "longtext";
			}
			return "varchar(" + length + ")";
		}
		public override string GetQuoteFormat() {
			return "`{0}`";
		}
		/// <summary>
		/// Rename SQL is built through OracleProvider's shared helper using this dialect's rebuild
		/// options.
		/// </summary>
		public override string GetRenameSql(string oldName, string newName) {
			return OracleProvider.BuildRenameSql(oldName, newName, GetRebuildOptions());
		}
		protected internal override DatabaseProvider CreateCopy() {
			return new MySqlProvider();
		}
		public override bool SupportsTempTable() {
			return true;
		}
		public override bool SupportsNamedParameters() {
			return false;
		}
		public override bool SupportsCaseInsensitiveNames() {
			return true;
		}
		/// <summary>
		/// Copies every row of "&lt;table&gt;_TEMP" into the target with SELECT *, so the temp
		/// table's column order must match the target's. Rows that collide with an existing key
		/// update every listed column from B.
		/// </summary>
		public override string BuildUpsertSql(string table, ItemList<string> columns, int[] keyIndexes) {
			string tempTable = table + "_TEMP";
			SqlTextBuilder2 updates = new SqlTextBuilder2();
			for (int index = 0; index < columns.GetCount(); index++) {
				string column = columns.Get(index);
				if (updates.GetLength() > 0) {
					updates.Append(",");
				}
				updates.Append(QuoteName(column)).Append("=").Append("B.").Append(QuoteName(column));
			}
			return "INSERT INTO " + QuoteName(table) + " SELECT * FROM " + QuoteName(tempTable) + " AS B ON DUPLICATE KEY UPDATE " + updates.ToString();
		}
		public override string GetMinimumVersion() {
			return "4.1.0";
		}
		/// <summary>
		/// Doubles each backtick inside the name, so "a`b" becomes "`a``b`".
		/// </summary>
		public override string QuoteIdentifier2(string name) {
			if (!CamlHelpers.IsNullOrEmpty(name) && name.IndexOf('`') != -1) {
				name = CamlHelpers.Replace(name, "`", "``");
			}
			return string.Format(GetQuoteFormat(), name);
		}
		public MySqlProvider() {
		}
	}
}
