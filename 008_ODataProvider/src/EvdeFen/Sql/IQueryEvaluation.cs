/*
 * Judges whether a query can run on the attached connection, returning an evaluation result.
 */
using ODataProvider;

namespace EvdeFen.Sql
{
    public interface IQueryEvaluation
    {
        IQueryEvaluationResult CanExecute(SQLQuery query);
        IDataConnection GetConnection();
        void SetConnection(IDataConnection connection);
    }
}
