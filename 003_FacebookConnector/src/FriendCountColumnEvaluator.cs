/*
 * A query evaluator that records the statement's table, then counts a formula column named COUNT
 * on the Friends table as included, leaving every other column to the base rule.
 */
using EvdeFen.Sql;

namespace FacebookConnector {
    internal class FriendCountColumnEvaluator : QueryEvaluatorBase {
        private EvdeFen.Sql.SqlTable table;
        protected internal override EvdeFen.Sql.IQueryEvaluationResult EvaluateQuery(EvdeFen.Sql.SqlQueryStatement statement) {
            this.table = statement.GetTable();
            EvdeFen.Sql.IQueryEvaluationResult result = base.EvaluateQuery(statement);
            return result;
        }
        protected internal override bool IsColumnIncluded(EvdeFen.Sql.SqlColumn column) {
            bool flag = base.IsColumnIncluded(column);
            bool result;
            // this.table is set only by EvaluateQuery, so this check relies on that having run for
            // the statement first.
            bool flag2 = !(column is EvdeFen.Sql.SqlFormulaColumn) || !Strings.EqualsIgnoreCase(this.table.GetName(), "Friends") || !Strings.EqualsIgnoreCase(column.GetColumnName(), "COUNT");
            if (!flag2) {
                flag = true;
            }
            result = flag;
            return result;
        }
    }
}
