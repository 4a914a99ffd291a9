namespace RssDataProvider
{
    using System;
    using System.Data.CData.RSS;
    using EvdeFen.Sql;

    /// <summary>
    /// The data connection behind RSSConnection: the connection string's settings, the runs of the
    /// feed procedures registered in ProviderRegistry with them, the feed table's name and columns
    /// once listed, and the data-access chain (ProviderRegistry.CreateDataAccess) that queries run
    /// through.
    /// </summary>
    internal class FeedConnection : IQueryRequest
    {
        private const string Operations = "MELMETRO.RSSADOOPS.";
        private readonly ConfigReader settings = new ConfigReader();
        private ItemList<ConfigReader> columns;
        private string tableName;
        private bool schemaWritten;
        private IDataAccess dataAccess;
        private static int lastConnectionId;
        private readonly string connectionId = System.Threading.Interlocked.Increment(ref lastConnectionId).ToString(System.Globalization.CultureInfo.InvariantCulture);

        public FeedConnection(RSSConnectionStringBuilder builder)
        {
            // Every property of the builder, under its name without spaces (URI, Format, Other, ...).
            foreach (System.Reflection.PropertyInfo p in typeof(RSSConnectionStringBuilder).GetProperties())
            {
                if (p.DeclaringType != typeof(RSSConnectionStringBuilder) || p.GetIndexParameters().Length > 0) continue;
                if (p.PropertyType != typeof(string) && p.PropertyType != typeof(bool)) continue;
                if (p.Name == "ConnectionString") continue;
                object value = p.GetValue(builder, null);
                if (value != null) settings.Push(p.Name, Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
            }
        }

        public ConfigReader Settings => settings;

        /// <summary>What opening does: with GenerateSchemaFiles=OnStart, the schema file is written.</summary>
        public void Start()
        {
            if (StringUtil2.EqualsIgnoreCase(settings.Get("GenerateSchemaFiles"), "OnStart")) WriteSchema();
        }

        private void WriteSchema()
        {
            Run("CREATESCHEMA", null);
            schemaWritten = true;
        }

        public string GetConnectionProperty(string name) => settings.Get(name);

        public void SetConnectionProperty(string name, string value) => settings.Push(name, value);

        ODataProvider.ValueList<string> IDataConnection.ListConnectionPropertyNames() => new ODataProvider.ValueList<string>(settings.GetNames());

        public ItemList<string> ListConnectionPropertyNames() => new ItemList<string>(settings.GetNames());

        /// <summary>The id of this connection, among the connections of the process.</summary>
        public string GetConnectionId() => connectionId;

        /// <summary>Runs the procedure registered under the name with the connection's settings; gives the rows it pushes.</summary>
        public ItemList<ConfigReader> Run(string name, ConfigReader inputs)
        {
            Type type = ProviderRegistry.OperationTypes.Get(Operations + name);
            if (type == null) throw new RSSException("The operation " + name + " is not registered.");
            IOperation operation = (IOperation)Activator.CreateInstance(type);
            ResultRows rows = new ResultRows();
            ConfigSource context = new ConfigSource(ConfigSource.WithDefaults(operation, inputs), rows);
            context.SetObject("_connection", settings);
            if (columns != null) context.SetObject("_columns", columns);
            operation.Execute(context);
            return rows.Rows;
        }

        /// <summary>Tries the feed source.</summary>
        public void Test() => Run("TESTCONNECTION", null);

        /// <summary>The feed's table name (listed once).</summary>
        public string GetTableName()
        {
            if (tableName == null)
            {
                ItemList<ConfigReader> rows = Run("LISTTABLES", null);
                tableName = rows.Count > 0 ? rows[0].Get("tablename") : null;
            }
            return tableName;
        }

        /// <summary>The feed table's columns (listed once): ColumnName, DataTypeName, ColumnSize, IsKey, other:xPath ...</summary>
        public ItemList<ConfigReader> GetColumns()
        {
            if (columns == null)
            {
                columns = Run("LISTCOLUMNS", null);
            }
            return columns;
        }

        /// <summary>The feed's items, one row each, with the table's columns.</summary>
        public ItemList<ConfigReader> GetFeed()
        {
            GetColumns();
            // With GenerateSchemaFiles=OnUse, the first query writes the schema file.
            if (!schemaWritten && StringUtil2.EqualsIgnoreCase(settings.Get("GenerateSchemaFiles"), "OnUse")) WriteSchema();
            return Run("GETFEED", null);
        }

        /// <summary>
        /// The data-access chain queries run through, made once: with SupportEnhancedSQL (the
        /// default) the chain holds the layer that filters and sorts the feed's rows in memory.
        /// </summary>
        public IDataAccess GetDbAccess()
        {
            if (dataAccess == null)
            {
                bool enhanced = StringUtil2.ToBoolean(settings.Get("SupportEnhancedSQL"), true);
                dataAccess = ProviderRegistry.CreateDataAccess(this, enhanced ? DataAccessOptions.EnhancedQuery : DataAccessOptions.Default);
            }
            return dataAccess;
        }

        public DbOption GetDbOption() => ProviderRegistry.OptionBuilder.Build();

        public object GetDbOption(DbOptions option) => ProviderRegistry.OptionBuilder.GetConfigAsObject(option);

        public string GetCatalogName() => RSSSchema.Catalog;

        public string GetSchemaName() => RSSSchema.Schema;

        /// <summary>The feed is a view: there are no tables.</summary>
        public TableInfo[] GetTables(string catalog, string schema, string table) => new TableInfo[0];

        /// <summary>The feed table, when it matches the names asked for (null matches any).</summary>
        public TableInfo[] GetViews(string catalog, string schema, string view)
        {
            string name = GetTableName();
            if (name == null || !Matches(catalog, GetCatalogName()) || !Matches(schema, GetSchemaName()) || !Matches(view, name)) return new TableInfo[0];
            return new TableInfo[] { new TableInfo(GetCatalogName(), GetSchemaName(), name, "VIEW", null, "The items of the feed.", false, null) };
        }

        /// <summary>The columns of the feed table, or of a metadata table (sys_...).</summary>
        public ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
            if (table != null && table.StartsWith("sys_", StringComparison.OrdinalIgnoreCase)) return new MetadataDataAccess(this).GetColumns(catalog, schema, table);
            string name = GetTableName();
            if (name == null || !Matches(catalog, GetCatalogName()) || !Matches(schema, GetSchemaName()) || !Matches(table, name)) return new ColumnInfo[0];
            return FeedResultSet.Describe(FeedColumn.Of(GetColumns()), this, name);
        }

        private static bool Matches(string asked, string value) => asked == null || StringUtil2.EqualsIgnoreCase(asked, value);

        /// <summary>The feed has no stored procedures.</summary>
        public SpInfo[] GetProcedures(string catalog, string schema, string procedure) => new SpInfo[0];

        public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) => new SpParameterInfo[0];

        /// <summary>The feed's queries call no functions: none is kept.</summary>
        public void RegisterFunction(IFunction function)
        {
        }

        public IFunctionResolver GetFunctionResolver(SqlStatement statement) => null;

        public ILogger GetLogger() => null;

        public DbOption GetDbOptions() => GetDbOption();

        /// <summary>The feed's columns are typed by the feed's own type names: no extension.</summary>
        public IDataTypeExtension GetDataTypeExtension() => null;

        public bool GetConfigAsBoolean(DbOptions option, bool defaultValue) => ProviderRegistry.OptionBuilder.GetConfigAsBoolean(option, defaultValue);

        /// <summary>A setting of the connection read as a flag (absent: false).</summary>
        public bool GetConfigAsBoolean(string name) => GetConfigAsBoolean(name, false);

        public bool GetConfigAsBoolean(string name, bool defaultValue) => StringUtil2.ToBoolean(settings.Get(name), defaultValue);

        public string GetConfigAsString(DbOptions option) => ProviderRegistry.OptionBuilder.GetConfigAsString(option);

        public string GetConfigAsString(DbOptions option, string defaultValue) => ProviderRegistry.OptionBuilder.GetConfigAsString(option, defaultValue);

        public object GetConfigAsObject(DbOptions option) => ProviderRegistry.OptionBuilder.GetConfigAsObject(option);

        public CatalogInfo[] GetCatalogs() => new CatalogInfo[] { new CatalogInfo(GetCatalogName(), null) };

        public SchemaInfo[] GetSchemas(string catalog) => Matches(catalog, GetCatalogName()) ? new SchemaInfo[] { new SchemaInfo(GetCatalogName(), GetSchemaName(), null) } : new SchemaInfo[0];

        /// <summary>The tables and views of the given types (all for none): the feed is a view.</summary>
        public TableResultSet ListTables(string catalog, string schema, string table, string[] types, TableSelectOptions options)
        {
            bool views = types == null || Array.Exists(types, t => StringUtil2.EqualsIgnoreCase(t, "VIEW"));
            return new TableResultSet(views ? GetViews(catalog, schema, table) : new TableInfo[0]);
        }

        public TableResultSet ListTablesExt(string catalog, string schema, string table, string[] types, TableSelectOptions options) => ListTables(catalog, schema, table, types, options);

        public TableResultSet ListTables(string catalog, string schema, string table, bool expand) => new TableResultSet(GetViews(catalog, schema, table));

        public TableResultSet ListViews(string catalog, string schema, string view) => new TableResultSet(GetViews(catalog, schema, view));

        public ColumnInfo[] GetColumns(string catalog, string schema, string table, SelectOptions options) => GetColumns(catalog, schema, table);

        public IRowReader GetColumnRecordSet(string catalog, string schema, string table) => new IRowReader(GetColumns(catalog, schema, table));

        /// <summary>The feed has no indexes, foreign keys or procedures.</summary>
        public IndexResultSet ListIndexes(string catalog, string schema, string table) => new IndexResultSet(null);

        public ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int kind) => new ForeignKeyInfo[0];

        public ProcResultSet ListProcedures(string catalog, string schema, string procedure, bool expand) => new ProcResultSet(GetProcedures(catalog, schema, procedure));

        public SpParameterResultSet GetSpParameters(string catalog, string schema, string procedure) => new SpParameterResultSet(GetProcedureParameters(catalog, schema, procedure));

        /// <summary>The feed is read-only: no statement ever wrote rows.</summary>
        public LastIdentityInfo GetLastIdentityInfo() => null;

        public InternalQueryRunner GetQueryRunner() => new InternalQueryRunner(this);

        /// <summary>Writes an error the metadata passes over to the Logfile, when the Verbosity reaches its level.</summary>
        public void ShowException(string message, int level)
        {
            string file = settings.Get("Logfile");
            if (StringUtil2.IsNullOrEmpty(file) || StringUtil2.ToInt(settings.Get("Verbosity"), 1) < level) return;
            System.IO.File.AppendAllText(file, DateTime.Now.ToString("s", System.Globalization.CultureInfo.InvariantCulture) + " " + message + Environment.NewLine);
        }
    }
}
