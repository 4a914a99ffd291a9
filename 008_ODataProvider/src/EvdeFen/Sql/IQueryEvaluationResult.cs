/*
 * Reports how much of a query can run, plus an executable query and unsupported elements. It also
 * gives unsupported operations grouped by rank, and execution tips.
 */
using System;

using ODataProvider;

namespace EvdeFen.Sql
{
    public interface IQueryEvaluationResult
    {
        ResultInfo GetResultInfo();
        SQLQuery GetExecutableQuery();
        ValueList<Object> GetUnsupportedElements();
        StringDictionary<OperationRank, ValueList<Object>> GetUnsupportedOperations();
        StringDictionary<Object, Object> GetExecutionTips();
    }
}
