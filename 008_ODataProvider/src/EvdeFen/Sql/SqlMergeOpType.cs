/*
 * Distinguishes the update branch of a SQL MERGE from its insert branch.
 */
namespace EvdeFen.Sql
{
    public enum SqlMergeOpType
    {
        MERGE_UPDATE,
        MERGE_INSERT
    }

}
