using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	/// <summary>
	/// The connection under the public one: it holds the connection settings (names without case
	/// or spaces), opens and closes the data-access chain that ProviderConfig builds, answers the
	/// engine's metadata questions through that chain and writes the log (Logfile, Verbosity).
	/// </summary>
	internal abstract partial class NativeConnection2 : IDataConnection {
		private readonly ObjectDictionary properties = new ObjectDictionary();
		private readonly string frameworkName;
		private IDataAccess dataAccess;
		private bool initialized;
		private bool open;
		private int isolationLevel;
		private LogSubscription logSubscription;
		private SchemaDefinitionHandler schemaDefinitionHandler;
		private ConnectionLogger logger;
		private readonly PlatformServices platformServices = new PlatformServices();

		/// <summary>The most rows a result gives; -1 for no limit.</summary>
		public int RowLimit = -1;
		public readonly ConnectionSettings Settings = new ConnectionSettings();

		protected NativeConnection2(string frameworkName) { this.frameworkName = frameworkName; }

		/// <summary>Takes the settings of the connection string (and SetConnectionProperty).</summary>
		public void SetProperties(ObjectDictionary values) {
			foreach (DictionaryEntry e in values) properties[ConnectionStringUtil.NormalizeKey((string)e.Key)] = e.Value == null ? null : Convert.ToString(e.Value, System.Globalization.CultureInfo.InvariantCulture);
			RowLimit = GetIntProperty("maxrows", RowLimit);
			initialized = true;
		}

		public bool IsInitialized() { return initialized; }
		public bool IsOpen() { return open; }

		public void Open() {
			GetDataAccess().Connect();
			open = true;
		}

		public void Close() {
			if (dataAccess != null) dataAccess.Disconnect();
			dataAccess = null;
			open = false;
		}

		/// <summary>The data-access chain, made on first use (with the enhanced SQL layer unless SupportEnhancedSQL is false).</summary>
		public IDataAccess GetDataAccess() {
			if (dataAccess == null)
				dataAccess = ProviderConfig.CreateDataAccess(this, ConnectionStringUtil.ParseBool(GetConnectionProperty("supportenhancedsql"), true) ? DataAccessOptions.EnhancedQuery : DataAccessOptions.Default);
			return dataAccess;
		}

		public PlatformServices GetPlatformServices() { return platformServices; }
		public object GetContext() { return this; }

		public string GetConnectionProperty(string name) { return properties[ConnectionStringUtil.NormalizeKey(name)] as string; }
		public void SetConnectionProperty(string name, string value) { properties[ConnectionStringUtil.NormalizeKey(name)] = value; }

		public ODataProvider.ValueList<string> ListConnectionPropertyNames() {
			ODataProvider.ValueList<string> names = new ODataProvider.ValueList<string>();
			foreach (object key in properties.Keys) names.Add((string)key);
			names.Sort(StringComparer.Ordinal);
			return names;
		}

		public int GetIntProperty(string name, int defaultValue) { return ConnectionStringUtil.WM(GetConnectionProperty(name), defaultValue); }
		public int GetConnectionTimeout() { return GetIntProperty("timeout", 60); }
		public string GetCatalogName() { return "EvdeFen"; }
		public string GetSchemaName() { return "GoogleCalendar"; }

		public TableInfo[] GetTables(string catalog, string schema, string table) { return GetDataAccess().GetTables(catalog, schema, table); }
		public TableInfo[] GetViews(string catalog, string schema, string view) { return GetDataAccess().GetViews(catalog, schema, view); }
		public ColumnInfo[] GetColumns(string catalog, string schema, string table) { return GetDataAccess().GetColumns(catalog, schema, table); }
		public SpInfo[] GetProcedures(string catalog, string schema, string procedure) { return GetDataAccess().GetProcedures(catalog, schema, procedure); }
		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) { return GetDataAccess().GetProcedureParameters(catalog, schema, procedure); }

		public object GetDbOption(DbOptions option) { return ProviderConfig.OptionsBuilder.GetConfigAsObject(option); }
		public void RegisterFunction(IFunction function) { FunctionRegistry.Register(function); }
		public IFunctionResolver GetFunctionResolver(SqlStatement statement) { return FunctionRegistry.Resolver; }

		public ILogger GetLogger() {
			if (logger == null) logger = new ConnectionLogger(this);
			return logger;
		}

		/// <summary>Writes a line to the log at a level (1 errors and queries, 2 more detail, 3 requests ...).</summary>
		public void RC(string message, int level) { GetLogger().Log(level, "", message); }

		/// <summary>The key of the pool this connection's requests share: its settings in order.</summary>
		public string JY() {
			StringBuilder sb = new StringBuilder();
			foreach (string name in ListConnectionPropertyNames()) sb.Append(name).Append('=').Append(GetConnectionProperty(name)).Append(';');
			return QueryHelper.ComputeNameHash(sb.ToString());
		}

		/// <summary>Whether queries are passed to the source as they are (QueryPassthrough).</summary>
		public bool JR() { return ConnectionStringUtil.ParseBool(GetConnectionProperty("querypassthrough"), false); }

		/// <summary>The tables and, when asked, the views of a name.</summary>
		public TableCollection r(string catalog, string schema, string table, bool withViews) {
			TableCollection tables = new TableCollection(GetTables(catalog, schema, table));
			if (withViews) tables.AddRange(GetViews(catalog, schema, table));
			return tables;
		}

		public TableCollection e(string catalog, string schema, string table) { return new TableCollection(GetTables(catalog, schema, table)); }

		public TableCollection r(string catalog, string schema, string table, bool withViews, int unused) { return r(catalog, schema, table, withViews); }

		// The metadata's questions: options, tables, columns, procedures, indexes and keys as the
		// metadata tables list them.
		public IDataTypeExtension Ji() { return null; }
		public DbOption WW() { return ProviderConfig.OptionsBuilder.Build(); }
		public string RV(DbOptions option, string defaultValue) { return ProviderConfig.OptionsBuilder.GetConfigAsString(option, defaultValue); }
		public bool Rj(DbOptions option, bool defaultValue) { return ProviderConfig.OptionsBuilder.GetConfigAsBoolean(option, defaultValue); }
		public string ii(DbOptions option) { string[] values = ProviderConfig.OptionsBuilder.GetConfigAsStringArray(option, null); return values == null ? null : string.Join(",", values); }
		public object ij(DbOptions option) { return ProviderConfig.OptionsBuilder.GetConfigAsObject(option); }
		public bool Rk(string name, bool defaultValue) { return ConnectionStringUtil.ParseBool(GetConnectionProperty(name), defaultValue); }

		/// <summary>Whether the provider supports a feature (ProviderSettings.GetSupportedFeatures).</summary>
		public bool iy(string feature) { return ("," + ProviderSettings.GetSupportedFeatures()).IndexOf("," + feature + ",", StringComparison.OrdinalIgnoreCase) >= 0; }

		public CatalogInfo[] Y() { return GetDataAccess().GetCatalogs(); }
		public SchemaInfo[] N(string catalog) { return GetDataAccess().GetSchemas(catalog); }
		public ColumnInfoCollection p(string catalog, string schema, string table) { return new ColumnInfoCollection(GetColumns(catalog, schema, table)); }
		public TableCollection B(string catalog, string schema, string view) { return new TableCollection(GetViews(catalog, schema, view)); }
		public IndexInfoCollection r(string catalog, string schema, string table) { return new IndexInfoCollection(GetDataAccess().GetIndexes(catalog, schema, table)); }
		public ProcedureInfoCollection L(string catalog, string schema, string procedure, bool withHidden) { return new ProcedureInfoCollection(GetProcedures(catalog, schema, procedure)); }
		public ParameterInfoCollection w(string catalog, string schema, string procedure) { return new ParameterInfoCollection(GetProcedureParameters(catalog, schema, procedure)); }

		/// <summary>The tables (and views) of the given types ("TABLE", "VIEW"; all for none).</summary>
		public TableCollection T(string catalog, string schema, string table, string[] types, TableListOptions options) {
			TableCollection tables = new TableCollection();
			if (types == null || Array.Exists(types, t => ConnectionStringUtil.EqualsIgnoreCase(t, "TABLE"))) tables.AddRange(GetTables(catalog, schema, table));
			if (types == null || Array.Exists(types, t => ConnectionStringUtil.EqualsIgnoreCase(t, "VIEW"))) tables.AddRange(GetViews(catalog, schema, table));
			if (!options.IncludeHidden) tables.RemoveMatching(1001, "");
			if (options.Sort) tables.Sort();
			return tables;
		}

		public TableCollection i(string catalog, string schema, string table, string[] types, TableListOptions options) { return T(catalog, schema, table, types, options); }

		/// <summary>A table's columns, without hidden ones unless asked (options.IncludeHidden).</summary>
		public ColumnInfo[] c(string catalog, string schema, string table, ColumnListOptions options) {
			ColumnInfoCollection columns = new ColumnInfoCollection(GetColumns(catalog, schema, table));
			if (!options.IncludeHidden) columns.RemoveMatching(1001, "");
			return columns.ToArray();
		}

		/// <summary>The foreign keys a table has (type 1: imported, 2: exported) when the chain knows them.</summary>
		public ForeignKeyInfo[] x(string catalog, string schema, string table, int type) {
			IRelationalDataAccess relational = GetDataAccess() as IRelationalDataAccess;
			return relational == null ? new ForeignKeyInfo[0] : relational.GetForeignKeys(catalog, schema, table, type) ?? new ForeignKeyInfo[0];
		}

		public MetadataQueryRunner S() { return new MetadataQueryRunner(this); }

		/// <summary>The last INSERT, UPDATE or DELETE run on this connection (null before any).</summary>
		public CacheTableWriter AA() { return lastResult; }
		internal void SetLastResult(CacheTableWriter result) { lastResult = result; }
		private CacheTableWriter lastResult;

		/// <summary>The cache that REPLICATE fills; the provider keeps none.</summary>
		public CacheSourceOptions FW() {
			CacheSourceOptions options = new CacheSourceOptions();
			options.U = GetConnectionTimeout();
			return options;
		}

		public void SetIsolationLevel(int level) { isolationLevel = level; GetDataAccess().SetIsolationLevel(level); }
		public void StartTransaction() { GetDataAccess().BeginTransaction(); }
		public void SetLogSubscription(LogSubscription subscription) { logSubscription = subscription; }
		public LogSubscription GetLogSubscription() { return logSubscription; }
		public void SetSchemaDefinitionHandler(SchemaDefinitionHandler handler) { schemaDefinitionHandler = handler; }
		public SchemaDefinitionHandler GetSchemaDefinitionHandler() { return schemaDefinitionHandler; }
	}

	/// <summary>The provider's native connection for a platform.</summary>
	internal class NativeConnectionImpl : NativeConnection2 {
		public NativeConnectionImpl(string frameworkName) : base(frameworkName) { }
	}

	/// <summary>How values cross the connection: DateTime parameters go as UTC when ConvertToUtc is set.</summary>
	internal sealed class ConnectionSettings {
		public bool ConvertToUtc;
	}

	/// <summary>Whom the connection tells of its log lines.</summary>
	internal delegate void LogSubscription(int level, string message);

	/// <summary>
	/// The connection's log: a line goes to the Logfile setting's file when its level is at most
	/// Verbosity (1 by default), and to the subscription.
	/// </summary>
	internal sealed class ConnectionLogger : ILogger {
		private readonly NativeConnection2 connection;
		public ConnectionLogger(NativeConnection2 connection) { this.connection = connection; }

		public void Log(int logLevel, string code, string message) {
			LogSubscription subscription = connection.GetLogSubscription();
			if (subscription != null) subscription(logLevel, message);
			string file = connection.GetConnectionProperty("logfile");
			if (string.IsNullOrEmpty(file) || logLevel > connection.GetIntProperty("verbosity", 1)) return;
			lock (typeof(ConnectionLogger)) {
				File.AppendAllText(Environment.ExpandEnvironmentVariables(file), DateTime.Now.ToString("s") + " [" + logLevel + "] " + (string.IsNullOrEmpty(code) ? "" : "[" + code + "] ") + message + Environment.NewLine);
			}
		}
		public void Log(int logLevel, string code, byte[] message) { Log(logLevel, code, message, 0, message.Length); }
		public void Log(int logLevel, string code, byte[] message, int offset, int length) { Log(logLevel, code, Encoding.UTF8.GetString(message, offset, length)); }
		public void Log(int logLevel, string code, string format, string[] args) { Log(logLevel, code, string.Format(format, (object[])args)); }
		public void LogException(int verbosity, string code, Exception ex) { Log(verbosity, code, ex.Message); }
	}

	/// <summary>
	/// The functions registered for the provider's SQL (GoogleCalendarConnection.RegisterFunction),
	/// found by name without regard to case.
	/// </summary>
	internal static class FunctionRegistry {
		private static readonly Dictionary<string, IFunction> functions = new Dictionary<string, IFunction>(StringComparer.OrdinalIgnoreCase);
		public static readonly IFunctionResolver Resolver = new RegisteredFunctions();

		public static void Register(IFunction function) {
			lock (functions) functions[function.GetName()] = function;
		}

		private sealed class RegisteredFunctions : IFunctionResolver {
			public IFunction ResolveFunction(SqlFormulaColumn formula) { return GetRegisteredFunction(formula.GetColumnName(), 0); }
			public IFunction GetRegisteredFunction(string name, int searchOptions) {
				IFunction f;
				lock (functions) return name != null && functions.TryGetValue(name, out f) ? f : null;
			}
			public void Register(IFunction function) { FunctionRegistry.Register(function); }
			public bool IsServerSideFunction(string tableName, SqlFormulaColumn formula) { return false; }
		}
	}

	/// <summary>Makes the statements of a connection.</summary>
	internal sealed class PlatformServices {
		public Statement CreateStatement(NativeConnection2 connection, int commandType, string commandText) {
			return new Statement(connection, commandType, commandText);
		}
	}

	/// <summary>
	/// One command's statement: its text parsed (a table name for CommandType.TableDirect, a
	/// procedure name for StoredProcedure), run on the connection's data-access chain with the
	/// command's parameters; a CACHE statement runs on the CACHE executor. Every statement asks for an open connection and the licence check
	/// before it runs (type hints 2 and 4).
	/// </summary>
	internal sealed class Statement {
		private NativeConnection2 connection;
		private SqlParser query;
		private int commandType;
		private int behavior;
		private IResultSet openResult;

		public Statement(NativeConnection2 connection, int commandType, string commandText) {
			this.connection = connection;
			this.commandType = commandType;
			this.query = Parse(commandType, commandText);
		}

		private static SqlParser Parse(int commandType, string text) {
			string sql = text;
			if (commandType == (int)System.Data.CommandType.TableDirect) sql = "SELECT * FROM [" + text + "]";
			else if (commandType == (int)System.Data.CommandType.StoredProcedure && !text.TrimStart().StartsWith("EXEC", StringComparison.OrdinalIgnoreCase)) sql = "EXEC [" + text + "]";
			return SqlParser.Parse(sql);
		}

		public SqlParser GetQuery() { return query; }
		public void SetQuery(SqlParser value) { query = value; }
		public int GetCommandType() { return commandType; }
		public void SetCommandType(int value) { commandType = value; }
		public NativeConnection2 GetConnection() { return connection; }
		public void SetConnection(NativeConnection2 value) { connection = value; }
		public void SetBehavior(int value) { behavior = value; }
		public int GetTypeHints() { return 2 | 4; }
		public IResultSet GetOpenResult() { return openResult; }
		public SqlTable GetTable() { return query.GetStatement() == null ? null : query.GetStatement().GetTable(); }
		public void Prepare() { }
		public void Initialize() { }

		public IResultSet Execute(QueryParameterCollection parameters) {
			QueryHelper.BindParameters(query, parameters, null);
			QueryStatEntry stat = ProgressTracker.Start(connection.GetConnectionProperty("_userconnection"), query.GetOriginal());
			long start = StopwatchClock.ElapsedMilliseconds();
			try {
				if (query.GetStatementType() == StatementType.CACHE) {
					// The CACHE statement runs on its own executor.
					CacheExecutor executor = new CacheExecutor();
					executor.SetConnection(connection);
					executor.AX(query);
					openResult = executor.AA(parameters);
					return openResult;
				}
				openResult = connection.GetDataAccess().ExecuteQuery(new SQLQuery(query, commandType), parameters, behavior);
				QueryHelper.LogQueryExecuted(connection, query, behavior, -1, start);
				return openResult;
			} finally {
				ProgressTracker.End(stat, openResult == null ? 0 : openResult.GetRowsAffected());
			}
		}

		public void Close() {
			if (openResult != null) openResult.Close();
			openResult = null;
		}
	}
}
