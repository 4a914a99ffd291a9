/*
 * Holds the left side, sub-query and NOT flag of an IN (SELECT ...) condition, and presents them
 * as a comparison through GetLeft, GetOperator and GetRight.
 */
namespace EvdeFen.Sql
{
    /// <summary>left [NOT] IN (SELECT ...).</summary>
    public class SqlConditionInSelect : SqlConditionNode
    {
        private SqlExpression _left;
        private SqlQueryStatement _subQuery;
        private bool _notIn;

        public SqlConditionInSelect(SqlExpression left, SqlQueryStatement subQuery, bool notIn)
        {
            _left = left;
            _subQuery = subQuery;
            _notIn = notIn;
        }

        public SqlExpression GetLeft()
        {
            return _left;
        }

        /// <summary>The sub-query as the right side of the comparison.</summary>
        public SqlExpression GetRight()
        {
            // Builds a new wrapper on each call, so two calls never return the same object.
            return new SqlSubQueryExpression(_subQuery);
        }

        public SqlQueryStatement GetSubQuery()
        {
            return _subQuery;
        }

        public ComparisonType GetOperator()
        {
            return _notIn ? ComparisonType.NOT_IN : ComparisonType.IN;
        }

        public override void Accept(ISqlQueryVisitor visitor)
        {
            // The visitor reaches this node and the left side, but not the sub-query.
            visitor.Visit(this);
            _left.Accept(visitor);
        }

        public override object Clone()
        {
            return new SqlConditionInSelect((SqlExpression)_left.Clone(), (SqlQueryStatement)_subQuery.Clone(), _notIn);
        }
    }
}
