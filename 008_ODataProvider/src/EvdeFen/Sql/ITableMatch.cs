/*
 * Decides, for each table and part type, whether to accept, unwind or create a table.
 */
namespace EvdeFen.Sql
{
    public interface ITableMatch
    {
        SqlTable Create(SqlTable t, TablePartType type);

        bool Accept(SqlTable t, TablePartType type);

        bool Unwind(SqlTable t, TablePartType type);
    }
}
