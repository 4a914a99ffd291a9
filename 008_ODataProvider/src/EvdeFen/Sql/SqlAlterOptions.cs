/*
 * Names the table changes an ALTER can make: to columns, the table name, or foreign keys.
 */
namespace EvdeFen.Sql
{
    public enum SqlAlterOptions
    {
        ADD_COLUMN,
        ALTER_COLUMN,
        DROP_COLUMN,
        RENAME_COLUMN,
        RENAME_TABLE,
        ADD_FOREIGN_KEY
    }
}
