/*
 * Evaluates a SQL expression down to a single SQL value.
 */
namespace EvdeFen.Sql
{
    public interface ISqlExprEvaluator
    {
        SqlValue Evaluate(SqlExpression expr);
    }
}
