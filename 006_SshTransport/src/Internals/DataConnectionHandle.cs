/*
 * Implements the data-connection contract that the data-access layers read: settings,
 * transactions, statement execution and metadata. Open builds the access chain through the
 * subclass's CreateDataAccess and connects it once. Later calls go through GetAccess, which throws
 * until Open has succeeded and again after Close. Statements are parsed under the dialect
 * GetDbOption names, then run, and each run's affected-row count is kept for LastResult.
 * ConnectionHolder wraps a handle and passes every call on to it.
 */
using System;
using System.Data;
using System.Globalization;
using System.Threading;
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// The provider side of a MySQLConnection: holds its settings, opens the chain of data-access
	/// layers (made by CreateDataAccess) and runs statements and metadata requests through it. It
	/// is the IDataConnection that the data-access layers read their settings from.
	/// </summary>
	internal abstract partial class DataConnectionHandle : IDataConnection
	{
		/// <summary>
		/// Shared by all instances; each constructor takes the next value atomically, so every
		/// handle gets a different setting value.
		/// </summary>
		private static int handleCount;

		private ConnectionProperties properties = new ConnectionProperties();
		private readonly string description;
		private readonly string settingValue;
		/// <summary>
		/// Created once per handle; the constructor sets it to the current culture, falling back to
		/// invariant if that culture cannot be built.
		/// </summary>
		private readonly IValueConverter converter = IValueConverter.Factory.Create();
		private IDataAccess access;
		private bool open;
		private LogSink logSink;
		private SchemaDefinitionBase schemaDefinition;
		/// <summary>
		/// Stays -1 until a statement runs, and becomes -1 again whenever ExecuteQuery gets a null
		/// result.
		/// </summary>
		private int lastRowsAffected = -1;
		internal int defaultRowLimit = -1;

		public DataConnectionHandle(string description)
		{
			this.description = description;
			settingValue = Interlocked.Increment(ref handleCount).ToString(CultureInfo.InvariantCulture);
			converter.SetCulture(CultureInfo.CurrentCulture.Name);
		}

		public IValueConverter GetValueConverter() { return converter; }
		public string GetSettingValue() { return settingValue; }

		/// <summary>
		/// Takes a copy, so later changes to the caller's ConnectionProperties do not reach this
		/// handle, and changes here do not reach the caller.
		/// </summary>
		public void SetParameters(ConnectionProperties values) { properties = values.Clone(); }
		public string GetConnectionProperty(string name) { return properties.Get(name); }
		public void SetConnectionProperty(string name, string value) { properties.Set(name, value); }
		public int GetConnectionPropertyAsInt(string name, int defaultValue) { return SecurityHelpers.ParseInt(properties.Get(name), defaultValue); }

		public global::ODataProvider.ValueList<string> ListConnectionPropertyNames()
		{
			global::ODataProvider.ValueList<string> names = new global::ODataProvider.ValueList<string>();
			foreach (string name in properties.Names) names.Add(name);
			return names;
		}

		public void Open()
		{
			// Repeated calls do nothing. open becomes true only after Connect returns, so a
			// throwing Connect leaves the handle closed and the next Open builds a new chain.
			if (open) return;
			access = CreateDataAccess();
			access.Connect();
			open = true;
		}

		/// <summary>Makes the chain of data-access layers for this connection.</summary>
		protected internal abstract IDataAccess CreateDataAccess();

		public void Close()
		{
			if (access != null)
			{
				// The chain is dropped and the handle marked closed even when Disconnect throws,
				// so Open can start over; the exception still propagates.
				try { access.Disconnect(); } finally { access = null; open = false; }
			}
		}

		public bool IsOpen() { return open; }
		public void TestConnection() { GetAccess().TestConnection(); }
		/// <summary>
		/// 30 is the fallback passed to ParseInt for the timeout setting.
		/// </summary>
		public int GetTimeout() { return GetConnectionPropertyAsInt("timeout", 30); }
		/// <summary>
		/// Catalog and schema names both come from the same database setting.
		/// </summary>
		public string GetCatalogName() { return properties.Get("database"); }
		public string GetSchemaName() { return properties.Get("database"); }
		public int GetLastRowsAffected() { return lastRowsAffected; }

		public void SetLogger(LogSink sink) { logSink = sink; }
		/// <summary>
		/// Returns null; log lines go through logSink, which SetLogger attaches.
		/// </summary>
		public ILogger GetLogger() { return null; }
		public void SetSchemaDefinition(SchemaDefinitionBase definition) { schemaDefinition = definition; }

		public void SetTransactionLevel(int isolationLevel) { GetAccess().SetIsolationLevel(isolationLevel); }

		public void BeginTransaction() { GetAccess().BeginTransaction(); }
		public void CommitTransaction() { GetAccess().CommitTransaction(); }
		public void RollbackTransaction() { GetAccess().RollbackTransaction(); }

		private IDataAccess GetAccess()
		{
			// Both are checked because a failed Open can leave access set while open stays false.
			if (!open || access == null) throw new InvalidOperationException("The connection is not open.");
			return access;
		}

		/// <summary>
		/// Reads a statement under the dialect the provider names (DbOptions.Dialect: a dialect, or
		/// "MySQL", whose strings may be double-quoted and hold backslash escapes).
		/// </summary>
		private SqlParser Parse(string sql)
		{
			// The option may be an IDialect object or the string "MySQL" in any case; any other
			// value, null included, leaves the parser's default dialect.
			object configured = GetDbOption(DbOptions.Dialect);
			IDialect dialect = configured as IDialect;
			if (dialect == null && "MySQL".Equals(configured as string, StringComparison.OrdinalIgnoreCase)) dialect = new MySQLDialect();
			return dialect == null ? SqlParser.Parse(sql) : SqlParser.Parse(sql, dialect);
		}

		/// <summary>
		/// Runs a statement (command type 1 text, 4 stored procedure) with its parameters and
		/// returns its result.
		/// </summary>
		public IResultSet ExecuteQuery(int commandType, string sql, QueryParameterCollection parameters, int behavior)
		{
			return ExecuteQuery(new SQLQuery(Parse(sql), commandType), parameters, behavior);
		}

		/// <summary>
		/// Prepares a statement on the server where the data access does so (INSERT, UPDATE and
		/// DELETE); the returned query is run again and again by ExecuteQuery.
		/// </summary>
		public SQLQuery PrepareQuery(int commandType, string sql)
		{
			SQLQuery query = new SQLQuery(Parse(sql), commandType);
			// A null result means the access layer did no server-side preparation; the query still
			// runs through ExecuteQuery without it.
			IResultSet prepared = GetAccess().PrepareQuery(query);
			if (prepared != null) query.SetPrepared(prepared);
			return query;
		}

		public IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior)
		{
			// Nothing is written unless SetLogger has attached a sink; statements are logged at
			// level 2.
			if (logSink != null) logSink.Write(2, "Executing: " + query.GetQuery().GetOriginal());
			IResultSet result = GetAccess().ExecuteQuery(query, parameters, behavior);
			// Stored before returning, so LastResult reports this statement; if ExecuteQuery
			// throws, the previous count stays.
			lastRowsAffected = result == null ? -1 : result.GetRowsAffected();
			return result;
		}

		public DataTable GetSchema(string collection, string[] restrictions)
		{
			// Restrictions are positional (0 catalog, 1 schema, 2 object name); a missing or short
			// array gives null for the absent entries.
			string r0 = Restriction(restrictions, 0), r1 = Restriction(restrictions, 1), r2 = Restriction(restrictions, 2);
			DataTable table = new DataTable(collection);
			// Collection names match ignoring case; an unknown name throws an ArgumentException,
			// which ExceptionTranslator passes through unchanged.
			if (SecurityHelpers.EqualsIgnoreCase(collection, SchemaCollections.MetaDataCollections))
			{
				table.Columns.Add("CollectionName");
				foreach (string name in new string[] { SchemaCollections.MetaDataCollections, SchemaCollections.Databases, SchemaCollections.Tables, SchemaCollections.Views, SchemaCollections.Columns, SchemaCollections.Procedures })
					table.Rows.Add(name);
			}
			else if (SecurityHelpers.EqualsIgnoreCase(collection, SchemaCollections.Databases))
			{
				table.Columns.Add("DATABASE_NAME");
				// Databases ignores restrictions; every schema the access layer returns becomes a
				// row.
				foreach (SchemaInfo schema in GetAccess().GetSchemas(null)) table.Rows.Add(schema.GetSchemaName());
			}
			else if (SecurityHelpers.EqualsIgnoreCase(collection, SchemaCollections.Tables) || SecurityHelpers.EqualsIgnoreCase(collection, SchemaCollections.Views))
			{
				bool views = SecurityHelpers.EqualsIgnoreCase(collection, SchemaCollections.Views);
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("TABLE_TYPE");
				foreach (TableInfo info in views ? GetViews(r0, r1, r2) : GetTables(r0, r1, r2))
				{
					// The data access lists every table of the database; the name restriction is applied here.
					if (r2 == null || SecurityHelpers.EqualsIgnoreCase(r2, info.GetTableName()))
						table.Rows.Add(info.GetCatalogName(), info.GetSchemaName(), info.GetTableName(), info.GetTableType());
				}
			}
			else if (SecurityHelpers.EqualsIgnoreCase(collection, SchemaCollections.Columns))
			{
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("COLUMN_NAME");
				table.Columns.Add("ORDINAL_POSITION", typeof(int)); table.Columns.Add("DATA_TYPE"); table.Columns.Add("IS_NULLABLE", typeof(bool));
				// Rows keep the access layer's order and filtering; the restrictions are not
				// checked again here.
				foreach (ColumnInfo info in GetColumns(r0, r1, r2))
					table.Rows.Add(info.GetCatalogName(), info.GetSchemaName(), info.GetTableName(), info.GetColumnName(), info.GetOrdinal(), info.GetDataTypeName(), info.GetIsNullable());
			}
			else if (SecurityHelpers.EqualsIgnoreCase(collection, SchemaCollections.Procedures))
			{
				table.Columns.Add("SPECIFIC_CATALOG"); table.Columns.Add("SPECIFIC_SCHEMA"); table.Columns.Add("SPECIFIC_NAME");
				foreach (SpInfo info in GetProcedures(r0, r1, r2))
					table.Rows.Add(info.GetCatalogName(), info.GetSchemaName(), info.GetProcedureName());
			}
			else
			{
				throw new ArgumentException("The schema collection '" + collection + "' is not supported.");
			}
			return table;
		}

		private static string Restriction(string[] restrictions, int index)
		{
			return (restrictions != null && index < restrictions.Length) ? restrictions[index] : null;
		}

		public TableInfo[] GetTables(string catalog, string schema, string table) { return GetAccess().GetTables(catalog, schema, table); }
		public TableInfo[] GetViews(string catalog, string schema, string view) { return GetAccess().GetViews(catalog, schema, view); }
		public ColumnInfo[] GetColumns(string catalog, string schema, string table) { return GetAccess().GetColumns(catalog, schema, table); }
		public SpInfo[] GetProcedures(string catalog, string schema, string procedure) { return GetAccess().GetProcedures(catalog, schema, procedure); }
		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) { return GetAccess().GetProcedureParameters(catalog, schema, procedure); }

		/// <summary>
		/// Supplied by the subclass; Parse reads DbOptions.Dialect through it.
		/// </summary>
		public abstract object GetDbOption(DbOptions option);

		/// <summary>
		/// Registers in the process-wide FunctionRegistry rather than on this handle.
		/// </summary>
		public void RegisterFunction(IFunction function) { FunctionRegistry.Register(function); }
		public IFunctionResolver GetFunctionResolver(EvdeFen.Sql.SqlStatement statement) { return null; }
	}

	/// <summary>
	/// The IDataConnection the data-access layers are given: it passes every request on to the
	/// connection handle it holds (K and GetConnection give the handle).
	/// </summary>
	internal sealed class ConnectionHolder : IDataConnection
	{
		/// <summary>
		/// Every member passes its call on to this handle, so the holder has no state of its own
		/// and always reflects the handle's current settings.
		/// </summary>
		private readonly DataConnectionHandle handle;

		public ConnectionHolder(DataConnectionHandle handle) { this.handle = handle; }

		public IDataConnection GetConnection() { return handle; }
		public IDataConnection K() { return handle; }

		public string GetCatalogName() { return handle.GetCatalogName(); }
		public string GetSchemaName() { return handle.GetSchemaName(); }
		public global::ODataProvider.ValueList<string> ListConnectionPropertyNames() { return handle.ListConnectionPropertyNames(); }
		public string GetConnectionProperty(string name) { return handle.GetConnectionProperty(name); }
		public void SetConnectionProperty(string name, string value) { handle.SetConnectionProperty(name, value); }
		public TableInfo[] GetTables(string catalog, string schema, string table) { return handle.GetTables(catalog, schema, table); }
		public TableInfo[] GetViews(string catalog, string schema, string view) { return handle.GetViews(catalog, schema, view); }
		public ColumnInfo[] GetColumns(string catalog, string schema, string table) { return handle.GetColumns(catalog, schema, table); }
		public SpInfo[] GetProcedures(string catalog, string schema, string procedure) { return handle.GetProcedures(catalog, schema, procedure); }
		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) { return handle.GetProcedureParameters(catalog, schema, procedure); }
		public object GetDbOption(DbOptions option) { return handle.GetDbOption(option); }
		public void RegisterFunction(IFunction function) { handle.RegisterFunction(function); }
		public IFunctionResolver GetFunctionResolver(EvdeFen.Sql.SqlStatement statement) { return handle.GetFunctionResolver(statement); }
		public ILogger GetLogger() { return handle.GetLogger(); }
	}

}
