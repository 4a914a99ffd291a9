namespace RssDataProvider
{
    using System;
    using System.Data.CData.RSS;

    /// <summary>
    /// The connection behind RSSConnection: the connection string's settings, the runs of the feed
    /// procedures with them, and the feed table's name and columns once listed.
    /// </summary>
    internal class FeedConnection
    {
        private readonly ConfigReader settings = new ConfigReader();
        private ItemList<ConfigReader> columns;
        private string tableName;
        private bool schemaWritten;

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
            Run(new CreateSchemaProcedure(), null);
            schemaWritten = true;
        }

        public string GetConnectionProperty(string name) => settings.Get(name);

        /// <summary>Runs a procedure with the connection's settings; gives the rows it pushes.</summary>
        public ItemList<ConfigReader> Run(IOperation operation, ConfigReader inputs)
        {
            ResultRows rows = new ResultRows();
            ConfigSource context = new ConfigSource(ConfigSource.WithDefaults(operation, inputs), rows);
            context.SetObject("_connection", settings);
            if (columns != null) context.SetObject("_columns", columns);
            operation.Execute(context);
            return rows.Rows;
        }

        /// <summary>Tries the feed source.</summary>
        public void Test() => Run(new TestConnectionProcedure(), null);

        /// <summary>The feed's table name (listed once).</summary>
        public string GetTableName()
        {
            if (tableName == null)
            {
                ItemList<ConfigReader> rows = Run(new ListTablesProcedure(), null);
                tableName = rows.Count > 0 ? rows[0].Get("tablename") : null;
            }
            return tableName;
        }

        /// <summary>The feed table's columns (listed once): ColumnName, DataTypeName, ColumnSize, IsKey, other:xPath ...</summary>
        public ItemList<ConfigReader> GetColumns()
        {
            if (columns == null)
            {
                columns = Run(new ListColumnsProcedure(), null);
            }
            return columns;
        }

        /// <summary>The feed's items, one row each, with the table's columns.</summary>
        public ItemList<ConfigReader> GetFeed()
        {
            GetColumns();
            // With GenerateSchemaFiles=OnUse, the first query writes the schema file.
            if (!schemaWritten && StringUtil2.EqualsIgnoreCase(settings.Get("GenerateSchemaFiles"), "OnUse")) WriteSchema();
            return Run(new GetFeedProcedure(), null);
        }
    }
}
