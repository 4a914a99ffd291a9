/*
 * Moves to the next of several results, returning a success flag.
 */
namespace EvdeFen.Sql
{
    public interface IMultipleResultSet
    {
        bool NextResult();
    }
}
