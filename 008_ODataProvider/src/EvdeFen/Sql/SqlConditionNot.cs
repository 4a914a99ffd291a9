/*
 * Wraps one condition and flips its truth when evaluated; visiting and cloning pass through to the
 * inner condition.
 */
namespace EvdeFen.Sql
{
    /// <summary>NOT condition.</summary>
    public class SqlConditionNot : SqlConditionNode
    {
        private SqlExpression _condition;

        public SqlConditionNot(SqlExpression condition)
        {
            _condition = condition;
        }

        public SqlExpression GetCondition()
        {
            return _condition;
        }

        public override bool IsEvaluatable()
        {
            return _condition.IsEvaluatable();
        }

        public override SqlValue Evaluate()
        {
            SqlValue value = _condition.Evaluate();
            // A known value is flipped into a BOOLEAN, true giving "false"; a value that is not
            // known is returned unchanged, so NOT of an unknown stays unknown.
            return value.IsKnown() ? new SqlValue(SqlValueType.BOOLEAN, value.GetValueAsBool() ? "false" : "true") : value;
        }

        public override void Accept(ISqlQueryVisitor visitor)
        {
            visitor.Visit(this);
            _condition.Accept(visitor);
        }

        public override object Clone()
        {
            return new SqlConditionNot((SqlExpression)_condition.Clone());
        }
    }
}
