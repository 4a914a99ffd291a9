/*
 * Reports a query as complete and returns it unchanged to run as it is. The three collections are
 * created empty with each instance and nothing here fills them. Because the getters return the
 * same instances on every call, anything a caller adds is seen by later calls.
 */
using System;
using ODataProvider;

namespace EvdeFen.Sql
{
    /// <summary>
    /// The evaluation of a query a data access runs as a whole (the metadata tables): complete,
    /// executable as it is, with nothing left unsupported.
    /// </summary>
    public class QueryEvaluationResult : IQueryEvaluationResult
    {
        private readonly SQLQuery _query;
        private readonly ValueList<Object> _unsupportedElements = new ValueList<Object>();
        private readonly StringDictionary<OperationRank, ValueList<Object>> _unsupportedOperations = new StringDictionary<OperationRank, ValueList<Object>>();
        private readonly StringDictionary<Object, Object> _executionTips = new StringDictionary<Object, Object>();

        public QueryEvaluationResult(SQLQuery query)
        {
            _query = query;
        }

        public virtual ResultInfo GetResultInfo()
        {
            // Always Complete, whatever query was given.
            return ResultInfo.Complete;
        }

        public virtual SQLQuery GetExecutableQuery()
        {
            // The same SQLQuery that was passed in, with no rewriting.
            return _query;
        }

        public virtual ValueList<Object> GetUnsupportedElements()
        {
            return _unsupportedElements;
        }

        public virtual StringDictionary<OperationRank, ValueList<Object>> GetUnsupportedOperations()
        {
            return _unsupportedOperations;
        }

        public virtual StringDictionary<Object, Object> GetExecutionTips()
        {
            return _executionTips;
        }
    }
}
