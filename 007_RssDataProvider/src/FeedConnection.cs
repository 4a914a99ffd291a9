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

        public ODataProvider.ValueList<string> ListConnectionPropertyNames() => new ODataProvider.ValueList<string>(settings.GetNames());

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

        /// <summary>The columns of the feed table.</summary>
        public ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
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
    }
}
