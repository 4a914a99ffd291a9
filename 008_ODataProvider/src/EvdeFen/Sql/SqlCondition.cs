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

        /// <summary>
        /// AND and OR of three values: a false side makes AND false and a true side makes OR true
        /// even when the other side depends on the row; otherwise an unknown side leaves it unknown.
        /// </summary>
        public override SqlValue Evaluate()
        {
            SqlValue left = _left.Evaluate();
            SqlValue right = _right.Evaluate();
            bool? l = left.Truth();
            bool? r = right.Truth();
            bool unknown = left.GetValueType() == SqlValueType.UNKNOWN || right.GetValueType() == SqlValueType.UNKNOWN;
            if (_logicOp == SqlLogicalOperator.Or)
                return SqlValue.FromTruth(l == true || r == true ? true : l == null || r == null ? (bool?)null : false, unknown);
            return SqlValue.FromTruth(l == false || r == false ? false : l == null || r == null ? (bool?)null : true, unknown);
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
