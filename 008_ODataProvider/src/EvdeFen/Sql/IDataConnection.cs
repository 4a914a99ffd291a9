/*
 * Exposes a live connection's current catalog and schema, its named string properties, table,
 * view, column and procedure metadata, and option values. RegisterFunction adds functions,
 * GetFunctionResolver returns a resolver for a given statement, and GetLogger supplies the logger.
 */
using ODataProvider;

namespace EvdeFen.Sql
{
    public interface IDataConnection
    {
        string GetCatalogName();
        string GetSchemaName();
        ValueList<string> ListConnectionPropertyNames();
        string GetConnectionProperty(string name);
        void SetConnectionProperty(string name, string value);
        TableInfo[] GetTables(string catalog, string schema, string table);
        TableInfo[] GetViews(string catalog, string schema, string view);
        ColumnInfo[] GetColumns(string catalog, string schema, string table);
        SpInfo[] GetProcedures(string catalog, string schema, string procedure);
        SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure);
        object GetDbOption(DbOptions option);
        void RegisterFunction(IFunction function);
        IFunctionResolver GetFunctionResolver(SqlStatement statement);
        ILogger GetLogger();

    }

}
