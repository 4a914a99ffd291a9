/*
 * Declares, without behavior, what callers use on a provider connection: option lookups, catalog
 * metadata listings, and access to the query runner and data-access chain. Options are read either
 * by a DbOptions value or by name, and some overloads take a fallback.
 */
namespace RssDataProvider
{
    using EvdeFen.Sql;

    /// <summary>
    /// The provider's data connection as its data-access layers and metadata tables see it: the
    /// connection's settings and metadata (IDataConnection), its options, its listings of tables,
    /// columns, indexes and procedures, and the data-access chain its queries run through.
    /// </summary>
    internal interface IQueryRequest : IDataConnection
    {
        DbOption GetDbOption();
        DbOption GetDbOptions();
        IDataAccess GetDbAccess();
        IDataTypeExtension GetDataTypeExtension();
        string GetConnectionId();
        /// <summary>
        /// The new modifier hides the IDataConnection member of the same name, so calls made
        /// through an IQueryRequest reference bind to this declaration.
        /// </summary>
        new ItemList<string> ListConnectionPropertyNames();

        /// <summary>
        /// Overloads with defaultValue give the value the caller wants when the option is absent;
        /// the others leave that case to the implementation.
        /// </summary>
        bool GetConfigAsBoolean(DbOptions option, bool defaultValue);
        bool GetConfigAsBoolean(string name);
        bool GetConfigAsBoolean(string name, bool defaultValue);
        string GetConfigAsString(DbOptions option);
        string GetConfigAsString(DbOptions option, string defaultValue);
        object GetConfigAsObject(DbOptions option);

        CatalogInfo[] GetCatalogs();
        SchemaInfo[] GetSchemas(string catalog);
        TableResultSet ListTables(string catalog, string schema, string table, string[] types, TableSelectOptions options);
        TableResultSet ListTablesExt(string catalog, string schema, string table, string[] types, TableSelectOptions options);
        /// <summary>
        /// This overload replaces the types filter and the select options with a single expand
        /// flag.
        /// </summary>
        TableResultSet ListTables(string catalog, string schema, string table, bool expand);
        TableResultSet ListViews(string catalog, string schema, string view);
        ColumnInfo[] GetColumns(string catalog, string schema, string table, SelectOptions options);
        IRowReader GetColumnRecordSet(string catalog, string schema, string table);
        IndexResultSet ListIndexes(string catalog, string schema, string table);
        ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int kind);
        ProcResultSet ListProcedures(string catalog, string schema, string procedure, bool expand);
        SpParameterResultSet GetSpParameters(string catalog, string schema, string procedure);
        LastIdentityInfo GetLastIdentityInfo();
        InternalQueryRunner GetQueryRunner();
        void ShowException(string message, int level);
    }
}
