/*
 * Kinds of table parts: nested join, nested query, plain table, join part.
 */
namespace EvdeFen.Sql
{
    public enum TablePartType
    {
        NestedJoin,
        NestedQuery,
        SimpleTable,
        JoinPart
    }
}
