/*
 * Set operators that combine query results: UNION, UNION ALL, EXCEPT and INTERSECT.
 */
namespace EvdeFen.Sql
{
    public enum UnionType
    {
        UNION,
        UNION_ALL,
        EXCEPT,
        INTERSECT
    }
}
