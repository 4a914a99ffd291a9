/*
 * Adds relational lookups: catalog and user result sets, and foreign keys filtered by key type.
 */
namespace EvdeFen.Sql
{
    public interface IRelationalDataAccess
    {
        IResultSet GetRelationalCatalogs(string catalogName);
        IResultSet GetRelationalUsers(string userName);
        ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int keyType);
    }
}
