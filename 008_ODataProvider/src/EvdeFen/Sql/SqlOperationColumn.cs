namespace EvdeFen.Sql
{
    /// <summary>An operation (a + b, a || b) given as an item of a select list.</summary>
    public class SqlOperationColumn : SqlColumn
    {
        public SqlOperationColumn(string alias, SqlOperationExpression expr) : base(null, alias, alias, expr)
        {
        }

        public override bool IsEvaluatable()
        {
            return valueExpr.IsEvaluatable();
        }

        public override SqlValue Evaluate()
        {
            return valueExpr.Evaluate();
        }
    }
}
