namespace EvdeFen.Sql
{
    /// <summary>A literal or parameter given as an item of a select list.</summary>
    public class SqlConstantColumn : SqlColumn
    {
        public SqlConstantColumn(SqlValueExpression expr) : this(null, expr)
        {
        }

        public SqlConstantColumn(string alias, SqlValueExpression expr) : base(null, expr == null ? null : expr.GetValueAsString(), alias, expr)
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
