/*
 * Returns column descriptions for a table named by catalog, schema and name.
 */
namespace EvdeFen.Sql
{
    public interface IDataMetadata
    {
        ColumnInfo[] GetTableMetadata(string catalog, string schema, string table);
    }
}
