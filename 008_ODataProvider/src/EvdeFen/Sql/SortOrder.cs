/*
 * Ascending or descending sort direction; a default SortOrder is Asc.
 */
namespace EvdeFen.Sql
{
    public enum SortOrder
    {
        Asc,
        Desc
    }
}
