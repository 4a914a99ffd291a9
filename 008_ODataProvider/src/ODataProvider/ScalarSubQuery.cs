/*
 * Runs a subquery that is expected to give one value. It accepts a result with one column and at
 * most one affected row, and it reads column 0 of the first row in that column's own declared
 * type.
 */
namespace ODataProvider {
    using System;
    using EvdeFen.Sql;

    class ScalarSubQuery : CtG {
        internal ScalarSubQuery(SqlSubQueryExpression sqe, String tableAlias, ConditionNode row, bool deep, ExecutionContext coeCache, IDataConnection conn)
        : base(sqe, tableAlias, row, deep, coeCache, conn, true) {
        }

        protected override Ctx CreateCopy(SqlSubQueryExpression subquery, String cacheRoot, ConditionNode row,
            bool deep, ExecutionContext coeCache, IDataConnection conn) {
            return new ScalarSubQuery(subquery, cacheRoot, row, deep, coeCache, conn);
        }

        protected override bool IsSingleColumn(IResultSet rs) {
            // Unlike the IN variant, this also checks GetRowsAffected, so a result reporting more
            // than one row fails the test.
            return (rs.GetColumnCount() == 1) && (rs.GetRowsAffected() <= 1);
        }

        protected override CriteriaValue ReadValue(IResultSet rs) {
            CriteriaValue result = !rs.Next() ? CriteriaOutcome.X : 
                new EvaluatedResult(rs.GetValue(0, rs.GetMetadata()[0].GetDataType()));
            return result;
        }
    }
}
