/*
 * Logical connectives joining conditions; Unknown is first, so it is the default.
 */
using ODataProvider;

namespace EvdeFen.Sql
{
    public enum SqlLogicalOperator
    {
        Unknown,
        And,
        Or
    }

}
