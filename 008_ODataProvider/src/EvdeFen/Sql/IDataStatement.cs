/*
 * Exposes a statement's parsed query, command type, behavior and bound parameters.
 */
namespace EvdeFen.Sql
{
    public interface IDataStatement
    {
        SqlParser GetQuery();
        int GetCommandType();
        int GetBehavior();
        QueryParameterCollection GetCommandParameters();
    }
}
