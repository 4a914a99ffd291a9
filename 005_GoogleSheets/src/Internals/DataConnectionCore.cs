using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.CData.GoogleSheets;
using System.Globalization;
using System.IO;
using System.Text;
using EvdeFen.Sql;

namespace GoogleSheets {
	/// <summary>
	/// The data connection under the public one: the connection settings (names without case or
	/// spaces, read from the table the public connection fills), the data-access chain that
	/// ConnectorConfiguration builds, opening and closing it, the engine's metadata questions, the
	/// log (Logfile, Verbosity and the connection's Log event) and the row limit of a trial.
	/// </summary>
	internal abstract partial class ConnectionHandle : IDataConnection {
		private Hashtable properties = new Hashtable();
		private IDataAccess dataAccess;
		private bool open;
		private LogEventHandler logHandler;
		private SchemaDefinitionAdapter schemaDefinition;
		private ILogger logger;

		/// <summary>The most rows a result gives while a trial runs out; -1 for no limit.</summary>
		public int TrialVersionRowsLimit = -1;

		/// <summary>Takes the table of settings the public connection fills (later entries reach it too).</summary>
		public void SetConnectionPropertyProvider(Hashtable values) { properties = values ?? new Hashtable(); }

		public string GetConnectionProperty(string name) {
			if (name == null) return null;
			object value = properties[ErrorContext.SpacelessNormalize(name)];
			return value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		public void SetConnectionProperty(string name, string value) { properties[ErrorContext.SpacelessNormalize(name)] = value; }

		public int GetConnectionPropertyAsInt(string name, int defaultValue) { return ErrorContext.ToInt(GetConnectionProperty(name), defaultValue); }

		/// <summary>A setting as a flag ("true"/"false"), or the default.</summary>
		public bool xx(string name, bool defaultValue) { return ErrorContext.ToBool(GetConnectionProperty(name), defaultValue); }

		/// <summary>The names of the settings, in order.</summary>
		public ExpressionList<string> ListConnectionPropertyNames() {
			List<string> names = new List<string>();
			foreach (object key in properties.Keys) names.Add(Convert.ToString(key, CultureInfo.InvariantCulture));
			names.Sort(StringComparer.Ordinal);
			return names;
		}

		ODataProvider.ValueList<string> IDataConnection.ListConnectionPropertyNames() {
			ODataProvider.ValueList<string> names = new ODataProvider.ValueList<string>();
			names.AddRange(ListConnectionPropertyNames());
			return names;
		}

		/// <summary>The data-access chain, made on first use (with the enhanced SQL layer unless SupportEnhancedSQL is false); its metadata is read through the metadata cache (Metadata).</summary>
		public IDataAccess GetDataAccess() {
			if (dataAccess == null)
				dataAccess = ConnectorConfiguration.CreateDataAccess(this, xx("SupportEnhancedSQL", true) ? DataAccessOptions.EnhancedQuery : DataAccessOptions.Default);
			return dataAccess;
		}

		/// <summary>The tables the connection keeps in memory (sub-SELECT rows, LastResultInfo).</summary>
		public ResultInfoReader v() {
			lock (this) {
				if (tempTables == null) tempTables = new ResultInfoReader();
				return tempTables;
			}
		}
		private ResultInfoReader tempTables;

		/// <summary>The tables of a name, with the views when includeViews is set.</summary>
		public TableInfoList I(string catalog, string schema, string table, bool includeViews) {
			TableInfoList tables = X(catalog, schema, table);
			if (includeViews) foreach (TableInfo view in GetViews(catalog, schema, table)) tables.Add(view);
			return tables;
		}

		public TableInfoList X(string catalog, string schema, string table) { return new TableInfoList(GetTables(catalog, schema, table)); }

		/// <summary>Whether statements go to the service as they are written (QueryPassthrough).</summary>
		public bool qW() { return xx("QueryPassthrough", false); }

		/// <summary>The key of the pool the connection's requests share: its user connection id.</summary>
		public string qq() { return GetConnectionProperty("_userconnection"); }

		/// <summary>Writes a line to the connection's log at a level.</summary>
		public void xa(string text, int level) { GetLogger().Log(level, "", text); }

		public bool IsOpen() { return open; }

		public void Open() {
			GetDataAccess().Connect();
			open = true;
		}

		public void Close() {
			if (dataAccess != null && open) dataAccess.Disconnect();
			dataAccess = null;
			metadataAccess = null;
			open = false;
		}

		/// <summary>Starts a transaction at an isolation level.</summary>
		public void Execute(int isolationLevel) {
			GetDataAccess().SetIsolationLevel(isolationLevel);
			GetDataAccess().BeginTransaction();
		}

		public void Commit() { GetDataAccess().CommitTransaction(); }

		public int GetTimeout() { return GetConnectionPropertyAsInt("Timeout", 60); }
		public string GetCatalogName() { return "EvdeFen"; }
		public string GetSchemaName() { return "GoogleSheets"; }

		public TableInfo[] GetTables(string catalog, string schema, string table) { return Metadata().GetTables(catalog, schema, table); }
		public TableInfo[] GetViews(string catalog, string schema, string view) { return Metadata().GetViews(catalog, schema, view); }
		public ColumnInfo[] GetColumns(string catalog, string schema, string table) { return Metadata().GetColumns(catalog, schema, table); }
		public SpInfo[] GetProcedures(string catalog, string schema, string procedure) { return Metadata().GetProcedures(catalog, schema, procedure); }
		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) { return Metadata().GetProcedureParameters(catalog, schema, procedure); }

		public object GetDbOption(DbOptions option) { return ConnectorConfiguration.optionBuilder.GetConfigAsObject(option); }
		public void RegisterFunction(EvdeFen.Sql.IFunction function) { FunctionRegistry.Register(function); }
		public IFunctionResolver GetFunctionResolver(SqlStatement statement) { return FunctionRegistry.Resolver; }

		public ILogger GetLogger() {
			if (logger == null) logger = new ConnectionLogger(this);
			return logger;
		}

		/// <summary>Whom the log lines go to besides the log file (null: nobody).</summary>
		public void Log(LogEventHandler handler) { logHandler = handler; }
		internal LogEventHandler GetLogHandler() { return logHandler; }

		/// <summary>The schema definitions read instead of the provider's own (null: none).</summary>
		public void SchemaDefinitionImpl(SchemaDefinitionAdapter adapter) { schemaDefinition = adapter; }
		public SchemaDefinitionAdapter GetSchemaDefinition() { return schemaDefinition; }
	}

	/// <summary>The data connection of the provider on this framework.</summary>
	internal sealed class DataConnectionCore : ConnectionHandle {
		private readonly string frameworkName;
		public DataConnectionCore(string frameworkName) { this.frameworkName = frameworkName; }
		public string GetFrameworkName() { return frameworkName; }
	}

	/// <summary>
	/// The connection's log: a line goes to the Logfile setting's file when its level is at most
	/// Verbosity (1 by default), and to the connection's Log event.
	/// </summary>
	internal sealed class ConnectionLogger : ILogger {
		private readonly ConnectionHandle connection;
		public ConnectionLogger(ConnectionHandle connection) { this.connection = connection; }

		public void Log(int logLevel, string code, string message) {
			LogEventHandler handler = connection.GetLogHandler();
			if (handler != null) handler(connection, message);
			string file = connection.GetConnectionProperty("Logfile");
			if (string.IsNullOrEmpty(file) || logLevel > connection.GetConnectionPropertyAsInt("Verbosity", 1)) return;
			lock (typeof(ConnectionLogger)) {
				File.AppendAllText(Environment.ExpandEnvironmentVariables(file), DateTime.Now.ToString("s", CultureInfo.InvariantCulture) + " [" + logLevel + "] " + (string.IsNullOrEmpty(code) ? "" : "[" + code + "] ") + message + Environment.NewLine);
			}
		}
		public void Log(int logLevel, string code, byte[] message) { Log(logLevel, code, message, 0, message.Length); }
		public void Log(int logLevel, string code, byte[] message, int offset, int length) { Log(logLevel, code, Encoding.UTF8.GetString(message, offset, length)); }
		public void Log(int logLevel, string code, string format, string[] args) { Log(logLevel, code, string.Format(CultureInfo.InvariantCulture, format, (object[])args)); }
		public void LogException(int verbosity, string code, Exception ex) { Log(verbosity, code, ex.Message); }
	}

	/// <summary>
	/// The functions registered for the provider's SQL (GoogleSheetsConnection.RegisterFunction and
	/// the connector's own, h), found by name without regard to case.
	/// </summary>
	internal static class FunctionRegistry {
		private static readonly Dictionary<string, EvdeFen.Sql.IFunction> functions = new Dictionary<string, EvdeFen.Sql.IFunction>(StringComparer.OrdinalIgnoreCase);
		public static readonly IFunctionResolver Resolver = new RegisteredFunctions();

		public static void Register(EvdeFen.Sql.IFunction function) {
			lock (functions) functions[function.GetName()] = function;
		}
		public static void h(EvdeFen.Sql.IFunction function) { Register(function); }

		private sealed class RegisteredFunctions : IFunctionResolver {
			public EvdeFen.Sql.IFunction ResolveFunction(SqlFormulaColumn formula) { return GetRegisteredFunction(formula.GetColumnName(), 0); }
			public EvdeFen.Sql.IFunction GetRegisteredFunction(string name, int searchOptions) {
				EvdeFen.Sql.IFunction f;
				lock (functions) return name != null && functions.TryGetValue(name, out f) ? f : null;
			}
			public void Register(EvdeFen.Sql.IFunction function) { FunctionRegistry.Register(function); }
			public bool IsServerSideFunction(string tableName, SqlFormulaColumn formula) {
				EvdeFen.Sql.IFunction f = ResolveFunction(formula);
				return f != null && f.IsServerSideFunction();
			}
		}
	}
}
