/*
 * Names the query parts used as keys for unsupported operations in evaluation results.
 */
namespace EvdeFen.Sql
{
    public enum OperationRank
    {
        None,
        Where,
        Join,
        Grouping,
        Having,
        OrderBy,
        Limit,
        Offset,
        SubSelect,
        Union,
        SelectListItem,
        Full
    };
}
