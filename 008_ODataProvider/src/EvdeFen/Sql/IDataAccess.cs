/*
 * Declares full access to a data source: connecting, testing, resetting and disconnecting,
 * auto-commit, transactions and integer isolation levels. It also covers metadata lookups from
 * catalogs down to procedure parameters, each returning an info array, and preparing or executing
 * a SQLQuery into an IResultSet.
 */
using ODataProvider;

namespace EvdeFen.Sql
{
    public interface IDataAccess
    {
        DbOption GetDbOption();
        IDataAccess GetNext();

        int GetIsolationLevel();
        bool GetAutoCommit();

        CatalogInfo[] GetCatalogs();
        SchemaInfo[] GetSchemas(string catalog);
        TableInfo[] GetTables(string catalog, string schema, string table);
        TableInfo[] GetViews(string catalog, string schema, string view);
        ColumnInfo[] GetColumns(string catalog, string schema, string table);
        IndexInfo[] GetIndexes(string catalog, string schema, string table);
        SpInfo[] GetProcedures(string catalog, string schema, string procedure);
        SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure);

        IResultSet PrepareQuery(SQLQuery sqlQuery);

        /// <summary>
        /// behavior is an integer code passed in together with the command parameters.
        /// </summary>
        IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection commandParameters, int behavior);

        void TestConnection();
        void Connect();
        void Disconnect();
        void Reset();
        void SetAutoCommit(bool commitOption);
        void BeginTransaction();
        void CommitTransaction();
        void RollbackTransaction();
        void SetIsolationLevel(int level);
    }
}
