/*
 * Declares batch execution: queue queries, with or without parameters, run them together, then
 * read each entry's affected rows and error by index.
 */
using System;

namespace EvdeFen.Sql
{
    public interface IBatchOperationMgr
    {
        void AddBatch(SqlParser query);
        void AddBatch(SqlParser query, QueryParameterCollection parameters);
        void ClearBatch();
        int[] ExecuteBatch();
        int GetBatchAffectedRows(int index);
        System.Exception GetBatchError(int index);
        int GetBatchCount();
    }
}
