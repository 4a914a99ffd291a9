/*
 * Names the statement kinds; having no explicit values, members are numbered from 0 in declared
 * order, so inserting one shifts the numbers of all after it.
 */
namespace EvdeFen.Sql
{
    /// <summary>The kind of a parsed statement, as SqlParser.GetStatementType reports it.</summary>
    public enum StatementType
    {
        /// <summary>
        /// As the first member, UNKNOWN is 0, the value of a StatementType field never set.
        /// </summary>
        UNKNOWN,
        UNPARSED,
        SELECT,
        SELECTINTO,
        INSERT,
        UPDATE,
        DELETE,
        UPSERT,
        MERGE,
        EXEC,
        SP,
        CALL,
        CREATE,
        DROP,
        ALTERTABLE,
        REPLICATE,
        GETDELETED,
        CACHE,
        CHECKCACHE,
        QUERYCACHE,
        METAQUERY,
        MEMORYQUERY,
        LOADMEMORYQUERY,
        XML,
        COMMIT,
        KILL,
        RESET
    }
}
