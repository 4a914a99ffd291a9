/*
 * Declares an equality test and a combining step for two SqlExpression values.
 */
using EvdeFen.Sql;

namespace ODataProvider {
    internal interface IJsonExpressionComparer {
        bool IsEqual(SqlExpression left, SqlExpression right);
        SqlExpression Combine(SqlExpression left, SqlExpression right);
    }
}
