using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using EvdeFen.Sql;
using ODataProvider;
using SharePointProvider;

namespace ceo190K {
	/// <summary>
	/// The provider's data connection: its connection properties (names without case), and the
	/// tables the part ships as data (Tables/*.txt, one line per column: name, type, flags,
	/// FieldURI, response path, FieldIndex), which GetTables and GetColumns report.
	/// </summary>
	internal class ExchangeDataConnection : IDataConnection {
		private readonly Dictionary<string, string> properties = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private static readonly Dictionary<string, ColumnInfo[]> tables = LoadTables();
		/// <summary>The row limit of a trial licence; -1 when there is none.</summary>
		internal int awu = -1;

		private bool open;
		private bool inTransaction;
		private int isolationLevel;
		private ConnectionBase.LogEventHandler log;
		private ISchemaDefinitionSource schemaDefinition;
		/// <summary>The information of the last result (such as the rows it affected), by name.</summary>
		internal readonly Dictionary<string, object> LastResult = new Dictionary<string, object>();

		public ExchangeDataConnection() { }

		/// <summary>A data connection for the given framework (the name is kept for the log).</summary>
		public ExchangeDataConnection(string framework) {
			properties["framework"] = framework ?? "";
		}

		/// <summary>Whether queries go to the service as written (QueryPassthrough), with no filters added or splits made.</summary>
		internal bool IsQueryPassthrough() {
			return BoolProperty("QueryPassthrough", false);
		}

		/// <summary>Whether the connection is open.</summary>
		internal bool IsOpen() {
			return open;
		}
		internal void Open() {
			open = true;
			Log("Open: server=" + GetConnectionProperty("server"));
		}
		internal void Close() {
			open = false;
			inTransaction = false;
		}
		/// <summary>The timeout in seconds (Timeout, 60 by default).</summary>
		internal int Timeout() {
			return G("timeout", 60);
		}
		/// <summary>Sets the log handler; null removes it.</summary>
		internal void SetLog(ConnectionBase.LogEventHandler handler) {
			log = handler;
		}
		internal void Log(string message) {
			if (log != null) {
				log(this, message);
			}
		}
		/// <summary>Sets the schema definitions to read; null clears them.</summary>
		internal void SetSchemaDefinition(ISchemaDefinitionSource definitions) {
			schemaDefinition = definitions;
		}
		/// <summary>The isolation level of the next transaction.</summary>
		internal void SetIsolationLevel(int level) {
			isolationLevel = level;
		}
		/// <summary>Begins a transaction.</summary>
		internal void BeginTransaction() {
			inTransaction = true;
		}
		internal void CommitTransaction() {
			inTransaction = false;
		}
		internal void RollbackTransaction() {
			inTransaction = false;
		}

		/// <summary>
		/// Runs a procedure on this connection: its input holds the connection properties, its
		/// context the connection and the parsed query; returns the rows it publishes.
		/// </summary>
		internal OperationItem[] RunProcedure(IOperation procedure, SqlParser query) {
			return RunProcedure(procedure, query, new OperationItem());
		}

		/// <summary>Runs a procedure with the given values among its inputs (after the connection properties).</summary>
		internal OperationItem[] RunProcedure(IOperation procedure, SqlParser query, OperationItem values) {
			OperationItem input = new OperationItem();
			foreach (KeyValuePair<string, string> property in properties) {
				input.ReplaceAttribute(property.Key, property.Value);
			}
			AL.CopyAttributes(values, input, true);
			OperationContext context = new OperationContext(input);
			context.Put("connection", this);
			context.Put("query", query);
			procedure.Run(context);
			OperationItem[] rows = context.Published();
			if (query != null && query.GetStatement() != null && (query.GetStatementType() == StatementType.INSERT
				|| query.GetStatementType() == StatementType.UPDATE || query.GetStatementType() == StatementType.DELETE)) {
				lastWrite = new LastModification(query.GetStatement().GetTable(), new SimpleList<OperationItem>(rows), null, query);
			}
			LastResult.Clear();
			if (rows.Length > 0 && rows[rows.Length - 1].Has("@affectedrows")) {
				LastResult["@affectedrows"] = rows[rows.Length - 1].GetAttribute("@affectedrows");
			}
			return rows;
		}

		/// <summary>Takes over the connection properties (names already normalised by AL.PropertyKey).</summary>
		internal void SetProperties(OrderedNameMap values) {
			foreach (string key in values.Keys()) {
				properties[key] = Convert.ToString(values.Get(key), CultureInfo.InvariantCulture);
			}
		}

		/// <summary>The last INSERT, UPDATE or DELETE run on this connection (sys_identity), or null.</summary>
		private LastModification lastWrite;
		private readonly string id = Guid.NewGuid().ToString("N");

		internal LastModification LastWrite() {
			return lastWrite;
		}

		/// <summary>The id of this connection (sys_querystats, sys_syncstatus).</summary>
		internal string Id() {
			return id;
		}

		/// <summary>The connection's cache database (none is kept).</summary>
		internal CacheDatabase GetCacheDatabase() {
			return new CacheDatabase();
		}

		/// <summary>Writes a message to the connection's log.</summary>
		internal void WriteLog(string message, int level) {
			Log(message);
		}

		/// <summary>The data access chain the connection's statements run through (ExchangeProviderConfig.m).</summary>
		internal IDataAccess DataAccessChain() {
			DataAccessOptions options = AL.ParseBool(GetConnectionProperty("supportenhancedsql"), true) ? DataAccessOptions.EnhancedQuery : DataAccessOptions.Default;
			return ExchangeProviderConfig.m(this, options);
		}

		/// <summary>The extension that names the data types (none: the type names are the engine's).</summary>
		internal IDataTypeExtension DataTypeExtension() {
			return null;
		}

		internal DbOption BuildDbOption() {
			return ExchangeProviderConfig.G.Build();
		}

		internal bool OptionAsBoolean(DbOptions option, bool defaultValue) {
			return ExchangeProviderConfig.G.GetConfigAsBoolean(option, defaultValue);
		}

		internal string OptionAsString(DbOptions option, string defaultValue) {
			return ExchangeProviderConfig.G.GetConfigAsString(option, defaultValue);
		}

		/// <summary>An option as a list text (a list option joined by commas).</summary>
		internal string OptionAsList(DbOptions option) {
			object value = ExchangeProviderConfig.G.GetConfigAsObject(option, null);
			string[] list = value as string[];
			return list != null ? string.Join(",", list) : (string)value;
		}

		internal object OptionAsObject(DbOptions option) {
			return ExchangeProviderConfig.G.GetConfigAsObject(option, null);
		}

		/// <summary>Whether the provider's capability list (ProviderInfo.I) names the capability.</summary>
		internal bool HasCapability(string capability) {
			return Array.Exists(ProviderInfo.I().Split(','), c => StringHelpers.EqualsIgnoreCase(c.Trim(), capability));
		}

		internal CatalogInfo[] Catalogs() {
			return new CatalogInfo[] { new CatalogInfo(GetCatalogName(), null) };
		}

		internal SchemaInfo[] Schemas(string catalog) {
			return new SchemaInfo[] { new SchemaInfo(GetCatalogName(), GetSchemaName(), null) };
		}

		/// <summary>The tables of the given types (all when none are given), sorted when the options ask.</summary>
		internal TableListing Tables(string catalog, string schema, string table, string[] tableTypes, TableListingOptions options) {
			List<TableInfo> found = new List<TableInfo>();
			foreach (TableInfo info in GetTables(catalog, schema, table)) {
				if (tableTypes == null || tableTypes.Length == 0 || Array.Exists(tableTypes, t => StringHelpers.EqualsIgnoreCase(t, info.GetTableType()))) {
					found.Add(info);
				}
			}
			TableListing tables = new TableListing(found);
			if (options != null && options.k) {
				tables.G();
			}
			return tables;
		}

		/// <summary>The tables when the table types are customized (the provider keeps one kind).</summary>
		internal TableListing CustomizedTables(string catalog, string schema, string table, string[] tableTypes, TableListingOptions options) {
			return Tables(catalog, schema, table, tableTypes, options);
		}

		internal TableListing Views(string catalog, string schema, string view) {
			return new TableListing(GetViews(catalog, schema, view));
		}

		/// <summary>Tables and views together.</summary>
		internal TableListing TablesAndViews(string catalog, string schema, string table, bool includeHidden) {
			List<TableInfo> found = new List<TableInfo>(GetTables(catalog, schema, table));
			found.AddRange(GetViews(catalog, schema, table));
			return new TableListing(found);
		}

		/// <summary>The columns of a table, or of every table when none is named.</summary>
		internal TableColumns AllColumns(string catalog, string schema, string table) {
			return new TableColumns(Columns(catalog, schema, table, null));
		}

		internal ColumnInfo[] Columns(string catalog, string schema, string table, ColumnListingOptions options) {
			if (!AL.IsNullOrEmpty(table)) {
				return GetColumns(catalog, schema, table);
			}
			List<ColumnInfo> all = new List<ColumnInfo>();
			foreach (TableInfo info in GetTables(catalog, schema, null)) {
				all.AddRange(GetColumns(catalog, schema, info.GetTableName()));
			}
			return all.ToArray();
		}

		/// <summary>The foreign keys of a table (imported 1, exported 2): the Exchange tables declare none.</summary>
		internal ForeignKeyInfo[] ForeignKeys(string catalog, string schema, string table, int kind) {
			return new ForeignKeyInfo[0];
		}

		internal ProcedureListing Procedures(string catalog, string schema, string procedure, bool includeHidden) {
			return new ProcedureListing(GetProcedures(catalog, schema, procedure));
		}

		internal ProcedureParameterListing ProcedureParameters(string catalog, string schema, string procedure) {
			return new ProcedureParameterListing(GetProcedureParameters(catalog, schema, procedure));
		}

		/// <summary>The indexes of the tables: the key column of each is its primary key.</summary>
		internal IndexListing Indexes(string catalog, string schema, string table) {
			List<IndexInfo> found = new List<IndexInfo>();
			foreach (ColumnInfo column in Columns(catalog, schema, table, null)) {
				if (column.GetIsKey()) {
					found.Add(new IndexInfo(GetCatalogName(), GetSchemaName(), column.GetTableName(), "PrimaryKey", column.GetColumnName(), true, true, 0, "A", 1, null));
				}
			}
			return new IndexListing(found);
		}

		public string GetConnectionProperty(string name) {
			string value;
			return name != null && properties.TryGetValue(name, out value) ? value : "";
		}

		public void SetConnectionProperty(string name, string value) {
			properties[name] = value;
		}

		public ValueList<string> ListConnectionPropertyNames() {
			return new ValueList<string>(properties.Keys);
		}

		/// <summary>A property read as an integer, with a default.</summary>
		internal int G(string name, int defaultValue) {
			return AL.ParseInt(GetConnectionProperty(name), defaultValue);
		}

		/// <summary>A property read as a boolean, with a default.</summary>
		internal bool BoolProperty(string name, bool defaultValue) {
			return AL.ParseBool(GetConnectionProperty(name), defaultValue);
		}

		public string GetCatalogName() {
			return "EvdeFen";
		}

		public string GetSchemaName() {
			return "Exchange";
		}

		public TableInfo[] GetTables(string catalog, string schema, string table) {
			if (Graph) {
				return Named(graphTables ?? (graphTables = GraphTables("LISTTABLES", "TABLE")), table);
			}
			List<TableInfo> found = new List<TableInfo>();
			foreach (string name in tables.Keys) {
				if (AL.IsNullOrEmpty(table) || StringHelpers.EqualsIgnoreCase(name, table)) {
					found.Add(new TableInfo(GetCatalogName(), GetSchemaName(), name, "TABLE", null, "", false, null));
				}
			}
			return found.ToArray();
		}

		public TableInfo[] GetViews(string catalog, string schema, string view) {
			if (Graph) {
				return Named(graphViews ?? (graphViews = GraphTables("LISTVIEWS", "VIEW")), view);
			}
			return new TableInfo[0];
		}

		/// <summary>Whether the connection reads Microsoft Graph (Schema=MSGraph): its tables, views and columns are what the Graph procedures list.</summary>
		internal bool Graph {
			get { return AL.EqualsIgnoreCase(GetConnectionProperty("schema"), "msgraph"); }
		}

		private TableInfo[] graphTables;
		private TableInfo[] graphViews;
		private readonly Dictionary<string, ColumnInfo[]> graphColumns = new Dictionary<string, ColumnInfo[]>(StringComparer.OrdinalIgnoreCase);

		private OperationItem[] RunGraph(string procedure, string table) {
			OperationItem values = new OperationItem();
			values.ReplaceAttribute("url", GraphHelpers.GraphRoot(this));
			if (table != null) {
				values.ReplaceAttribute("tablename", table);
			}
			return RunProcedure(ProcedureDataAccess.Procedure("MELMETRO.OUTLOOKADOOPS." + procedure), null, values);
		}

		private static TableInfo[] Named(TableInfo[] tables, string name) {
			if (AL.IsNullOrEmpty(name)) {
				return tables;
			}
			return Array.FindAll(tables, t => StringHelpers.EqualsIgnoreCase(t.GetTableName(), name));
		}

		/// <summary>The tables or views a Graph procedure lists (TableName, Description and the other values as extra information).</summary>
		private TableInfo[] GraphTables(string procedure, string type) {
			List<TableInfo> found = new List<TableInfo>();
			foreach (OperationItem row in RunGraph(procedure, null)) {
				RequestParameters extra = new RequestParameters();
				foreach (string name in row.Names()) {
					if (name != "TableName" && name != "Description") {
						extra.Add(name, row.GetAttribute(name));
					}
				}
				found.Add(new TableInfo(GetCatalogName(), GetSchemaName(), row.GetAttribute("TableName"), type, null, row.GetAttribute("Description"), false, extra));
			}
			return found.ToArray();
		}

		/// <summary>The columns LISTCOLUMNS gives a Graph table (ColumnName, DataTypeName, ColumnSize, IsKey, IsNullable, IsReadOnly, Description, References and the other values as extra information).</summary>
		private ColumnInfo[] GraphColumns(string table) {
			ColumnInfo[] known;
			if (graphColumns.TryGetValue(table, out known)) {
				return known;
			}
			List<ColumnInfo> columns = new List<ColumnInfo>();
			foreach (OperationItem row in RunGraph("LISTCOLUMNS", table)) {
				if (!AL.IsNullOrEmpty(row.GetAttribute("TableName")) && !StringHelpers.EqualsIgnoreCase(row.GetAttribute("TableName"), table)) {
					continue;
				}
				RequestParameters extra = new RequestParameters();
				foreach (string name in row.Names()) {
					if (name.StartsWith("other:") || name == "required" || name == "ispseudocolumn" || name == "References") {
						extra.Add(name, row.GetAttribute(name));
					}
				}
				string type = AL.DefaultIfEmpty(row.GetAttribute("DataTypeName"), "string");
				bool key = AL.ParseBool(row.GetAttribute("IsKey"), false);
				columns.Add(new ColumnInfo(columns.Count, null, GetCatalogName(), GetSchemaName(), table, null, row.GetAttribute("ColumnName"), null, DataTypeNames.DataType(type), AL.ParseInt(row.GetAttribute("ColumnSize"), 0),
					AL.ParseInt(row.GetAttribute("NumericPrecision"), 0), AL.ParseInt(row.GetAttribute("NumericScale"), 0), type, false, true, false, AL.ParseBool(row.GetAttribute("IsNullable"), true), AL.ParseBool(row.GetAttribute("IsReadOnly"), false), key, false,
					row.GetAttribute("Description"), AL.IsNullOrEmpty(row.GetAttribute("References")) ? null : row.GetAttribute("References"), extra));
			}
			return graphColumns[table] = columns.ToArray();
		}

		/// <summary>The columns of a table; an unknown table is an error.</summary>
		public ColumnInfo[] GetColumns(string catalog, string schema, string table) {
			// The metadata tables (sys_...) are the metadata access's.
			if (table != null && table.StartsWith("sys_", StringComparison.OrdinalIgnoreCase)) {
				return new MetadataDataAccess(this).GetColumns(catalog, schema, table);
			}
			if (Graph) {
				if (GetTables(catalog, schema, table).Length == 0 && GetViews(catalog, schema, table).Length == 0) {
					throw new OperationException("", XI.u("The table [{0}] does not exist.", table));
				}
				return GraphColumns(table);
			}
			foreach (KeyValuePair<string, ColumnInfo[]> entry in tables) {
				if (StringHelpers.EqualsIgnoreCase(entry.Key, table)) {
					return entry.Value;
				}
			}
			throw new OperationException("", XI.u("The table [{0}] does not exist.", table));
		}

		/// <summary>The procedures EXEC runs: the operations ExchangeProviderConfig registers, each under the last part of its key, once.</summary>
		public SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
			List<SpInfo> found = new List<SpInfo>();
			foreach (string key in ExchangeProviderConfig.I.Keys) {
				string name = key.Substring(key.LastIndexOf('.') + 1);
				if ((AL.IsNullOrEmpty(procedure) || StringHelpers.EqualsIgnoreCase(name, procedure)) && !found.Exists(p => StringHelpers.EqualsIgnoreCase(p.GetProcedureName(), name))) {
					found.Add(new SpInfo(GetCatalogName(), GetSchemaName(), name, "PROCEDURE", null, null));
				}
			}
			return found.ToArray();
		}

		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
			return new SpParameterInfo[0];
		}

		public object GetDbOption(DbOptions option) {
			return null;
		}

		public void RegisterFunction(IFunction function) {
		}

		public IFunctionResolver GetFunctionResolver(SqlStatement statement) {
			return null;
		}

		public ILogger GetLogger() {
			return null;
		}

		private static Dictionary<string, ColumnInfo[]> LoadTables() {
			Dictionary<string, ColumnInfo[]> loaded = new Dictionary<string, ColumnInfo[]>(StringComparer.OrdinalIgnoreCase);
			Assembly assembly = typeof(ExchangeDataConnection).Assembly;
			const string prefix = "ceo190K.Tables.";
			foreach (string resource in assembly.GetManifestResourceNames()) {
				if (!resource.StartsWith(prefix) || !resource.EndsWith(".txt")) {
					continue;
				}
				string table = resource.Substring(prefix.Length, resource.Length - prefix.Length - 4);
				using (StreamReader reader = new StreamReader(assembly.GetManifestResourceStream(resource))) {
					loaded[table] = ReadTable(table, reader);
				}
			}
			return loaded;
		}

		/// <summary>Reads one table definition; lines starting with '#' are comments.</summary>
		internal static ColumnInfo[] ReadTable(string table, TextReader reader) {
			List<ColumnInfo> columns = new List<ColumnInfo>();
			string line;
			while ((line = reader.ReadLine()) != null) {
				if (line.Trim().Length == 0 || line.StartsWith("#")) {
					continue;
				}
				string[] cells = line.Split('\t');
				string name = cells[0];
				string type = Cell(cells, 1);
				string flags = Cell(cells, 2);
				RequestParameters extra = new RequestParameters();
				extra.Add("other:fieldURI", Cell(cells, 3));
				extra.Add("other:xPath", Cell(cells, 4));
				extra.Add("other:fieldIndex", Cell(cells, 5));
				bool key = flags.Contains("key");
				bool readOnly = flags.Contains("readonly");
				columns.Add(new ColumnInfo(columns.Count, null, "EvdeFen", "Exchange", table, null, name, null, DataType(type), type == "string" || type == "aggregate" ? 2000 : 0, 0, 0, type, false, true, false, !key, readOnly, key, false, "", "", extra));
			}
			return columns.ToArray();
		}

		private static string Cell(string[] cells, int index) {
			return index < cells.Length ? cells[index].Trim() : "";
		}

		private static int DataType(string type) {
			switch (type) {
				case "datetime": return ColumnInfo.DATA_TYPE_TIMESTAMP;
				case "bool": return ColumnInfo.DATA_TYPE_BOOLEAN;
				case "int": return ColumnInfo.DATA_TYPE_INTEGER;
				default: return ColumnInfo.DATA_TYPE_VARCHAR;
			}
		}
	}

	/// <summary>The data connection the connection makes (for a framework named by ProviderInfo.s).</summary>
	internal sealed class Nu : ExchangeDataConnection {
		public Nu(string framework) : base(framework) { }
	}
}
