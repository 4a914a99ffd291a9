namespace EvdeFen.Sql
{
    /// <summary>Two conditions joined by AND or OR.</summary>
    public class SqlCondition : SqlConditionNode
    {
        private SqlExpression _left;
        private SqlLogicalOperator _logicOp;
        private SqlExpression _right;

        public SqlCondition(SqlExpression left, SqlLogicalOperator logicOp, SqlExpression right)
        {
            _left = left;
            _logicOp = logicOp;
            _right = right;
        }

        public SqlExpression GetLeft()
        {
            return _left;
        }

        public SqlExpression GetRight()
        {
            return _right;
        }

        public SqlLogicalOperator GetLogicOp()
        {
            return _logicOp;
        }

        public override bool IsEvaluatable()
        {
            return _left.IsEvaluatable() && _right.IsEvaluatable();
        }

        public override SqlValue Evaluate()
        {
            bool l = _left.Evaluate().GetValueAsBool();
            bool r = _right.Evaluate().GetValueAsBool();
            bool result = _logicOp == SqlLogicalOperator.Or ? l || r : l && r;
            return new SqlValue(SqlValueType.BOOLEAN, result ? "true" : "false");
        }

        public override void Accept(ISqlQueryVisitor visitor)
        {
            visitor.Visit(this);
            _left.Accept(visitor);
            _right.Accept(visitor);
        }

        public override object Clone()
        {
            return new SqlCondition((SqlExpression)_left.Clone(), _logicOp, (SqlExpression)_right.Clone());
        }
    }
}
