/*
 * Holds one comparison with its operator, optional custom operator text and LIKE escape, and can
 * evaluate it when its sides are evaluatable. Evaluate checks IsEvaluatable first, then handles IS
 * / IS NOT, FALSE and IN / NOT IN from the left value. Only after those does it evaluate the right
 * side for LIKE and the ordered comparisons. OperatorToString supplies the SQL text, and
 * ResolveName supplies the names that GetResolvedLeftName and GetResolvedRightName return.
 */
using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A comparison: left operator right. IN takes a SqlExpressionList on the right, IS and
    /// IS NOT take NULL, LIKE may carry an escape character. A custom operator (one a dialect
    /// reads) has the CUSTOM type and keeps its text.
    /// </summary>
    public class SqlCriteria : SqlConditionNode
    {
        private SqlExpression _left;
        private ComparisonType _operator;
        private SqlExpression _right;
        private string _customOp;
        /// <summary>
        /// Set only by the constructor that takes an escape; it is evaluated as a string for LIKE
        /// and cloned, but never visited.
        /// </summary>
        private SqlExpression _escape;

        public SqlCriteria(SqlExpression left, ComparisonType op, SqlExpression right)
        {
            _left = left;
            _operator = op;
            _right = right;
        }

        public SqlCriteria(SqlExpression left, ComparisonType op, SqlExpression right, SqlExpression escape) : this(left, op, right)
        {
            _escape = escape;
        }

        /// <summary>
        /// Sets the type to CUSTOM, so GetOperatorAsString prints the custom text.
        /// </summary>
        public SqlCriteria(SqlExpression left, string customOp, SqlExpression right) : this(left, ComparisonType.CUSTOM, right)
        {
            _customOp = customOp;
        }

        /// <summary>
        /// A comparison a provider has rewritten into a predicate of its own: customOp "PREDICT TRUE"
        /// marks a left side that is itself the condition (MATCH ... AGAINST), written alone.
        /// </summary>
        public SqlCriteria(SqlExpression left, ComparisonType op, string customOp, SqlExpression right) : this(left, op, right)
        {
            // Keeps op as given; unless op is CUSTOM, OperatorToString still prints op's own
            // symbol, and the text is read only through GetCustomOp and IsPredictTrue.
            _customOp = customOp;
        }

        /// <summary>True when the left side stands for the whole condition (custom operator PREDICT TRUE).</summary>
        public bool IsPredictTrue()
        {
            // Ignores case; a null custom operator gives false.
            return string.Equals(_customOp, "PREDICT TRUE", StringComparison.OrdinalIgnoreCase);
        }

        public SqlExpression GetLeft()
        {
            return _left;
        }

        public void SetLeft(SqlExpression left)
        {
            _left = left;
        }

        public SqlExpression GetRight()
        {
            return _right;
        }

        public void SetRight(SqlExpression right)
        {
            _right = right;
        }

        public ComparisonType GetOperator()
        {
            return _operator;
        }

        public string GetCustomOp()
        {
            return _customOp;
        }

        /// <summary>The escape character of LIKE, or null.</summary>
        public SqlExpression GetEscape()
        {
            return _escape;
        }

        public string GetOperatorAsString()
        {
            return OperatorToString(_operator, _customOp);
        }

        internal static string OperatorToString(ComparisonType op, string customOp)
        {
            // Types without a case here, FALSE among them, give an empty string; CUSTOM gives
            // customOp, which may be null.
            switch (op)
            {
                case ComparisonType.EQUAL:
                    return "=";
                case ComparisonType.BIGGER_EQUAL:
                    return ">=";
                case ComparisonType.BIGGER:
                    return ">";
                case ComparisonType.SMALLER_EQUAL:
                    return "<=";
                case ComparisonType.SMALLER:
                    return "<";
                case ComparisonType.NOT_EQUAL:
                    return "<>";
                case ComparisonType.IS_NOT:
                    return "IS NOT";
                case ComparisonType.IS:
                    return "IS";
                case ComparisonType.LIKE:
                    return "LIKE";
                case ComparisonType.IN:
                    return "IN";
                case ComparisonType.NOT_IN:
                    return "NOT IN";
                case ComparisonType.CONTAINS:
                    return "CONTAINS";
                case ComparisonType.CUSTOM:
                    return customOp;
            }
            return "";
        }

        /// <summary>The column name of the left side, or its text when it is no column.</summary>
        public string GetResolvedLeftName()
        {
            return ResolveName(_left);
        }

        public string GetResolvedRightName()
        {
            return ResolveName(_right);
        }

        private static string ResolveName(SqlExpression expr)
        {
            if (expr == null)
                return null;
            // A named column other than a constant column gives its bare name with no table
            // qualifier; anything else, constant and nameless columns included, gives its ToString
            // text.
            if (expr is SqlColumn && !(expr is SqlConstantColumn) && ((SqlColumn)expr).GetColumnName() != null)
                return ((SqlColumn)expr).GetColumnName();
            return expr.ToString();
        }

        public override bool IsEvaluatable()
        {
            // A null right side counts as evaluatable, since the IS, IS NOT and FALSE paths never
            // read it.
            return _left != null && _left.IsEvaluatable() && (_right == null || _right.IsEvaluatable());
        }

        /// <summary>Compares two known values; the result is a BOOLEAN value, or NULL.</summary>
        public override SqlValue Evaluate()
        {
            // Returns UNKNOWN before either side is evaluated when either one can't be.
            if (!IsEvaluatable())
                return SqlValue.UNKNOWN;
            SqlValue left = _left.Evaluate();
            if (_operator == ComparisonType.IS || _operator == ComparisonType.IS_NOT)
            {
                // IS and IS NOT read only the left value, so x IS NULL with x NULL gives true,
                // never NULL.
                bool isNull = left.IsNull();
                return new SqlValue(SqlValueType.BOOLEAN, (_operator == ComparisonType.IS ? isNull : !isNull) ? "true" : "false");
            }
            if (_operator == ComparisonType.FALSE)
                return new SqlValue(SqlValueType.BOOLEAN, "false");
            // Accepts either an expression list or a single right expression, and compares every
            // item even after a match; when any item compares as 0, IN gives true and NOT IN
            // false, and when none does, the reverse.
            if (_operator == ComparisonType.IN || _operator == ComparisonType.NOT_IN)
            {
                bool found = false;
                SqlExpression[] items = _right is SqlExpressionList ? ((SqlExpressionList)_right).GetExprList() : new SqlExpression[] { _right };
                foreach (SqlExpression item in items)
                {
                    if (SqlValueComparer.Compare(left, item.Evaluate()) == 0)
                        found = true;
                }
                return new SqlValue(SqlValueType.BOOLEAN, found == (_operator == ComparisonType.IN) ? "true" : "false");
            }
            SqlValue right = _right.Evaluate();
            // From here on, a NULL on either side makes the result NULL rather than false.
            if (left.IsNull() || right.IsNull())
                return SqlValue.NULL;
            bool result;
            if (_operator == ComparisonType.LIKE)
            {
                // A missing escape passes null to Like.
                result = SqlValueComparer.Like(left.GetValueAsString(), right.GetValueAsString(), _escape == null ? null : _escape.Evaluate().GetValueAsString());
            }
            else
            {
                // With c the result of SqlValueComparer.Compare, c = -1 makes SMALLER,
                // SMALLER_EQUAL and NOT_EQUAL true and the other three false.
                int c = SqlValueComparer.Compare(left, right);
                switch (_operator)
                {
                    case ComparisonType.EQUAL:
                        result = c == 0;
                        break;
                    case ComparisonType.NOT_EQUAL:
                        result = c != 0;
                        break;
                    case ComparisonType.BIGGER:
                        result = c > 0;
                        break;
                    case ComparisonType.BIGGER_EQUAL:
                        result = c >= 0;
                        break;
                    case ComparisonType.SMALLER:
                        result = c < 0;
                        break;
                    case ComparisonType.SMALLER_EQUAL:
                        result = c <= 0;
                        break;
                    // CONTAINS and CUSTOM reach this branch and throw, naming the operator's text.
                    default:
                        throw new InvalidOperationException("The operator " + GetOperatorAsString() + " can't be evaluated.");
                }
            }
            return new SqlValue(SqlValueType.BOOLEAN, result ? "true" : "false");
        }

        public override void Accept(ISqlQueryVisitor visitor)
        {
            // Visits this node, then the left side, then the right, skipping null sides; the
            // escape is not visited.
            visitor.Visit(this);
            if (_left != null)
                _left.Accept(visitor);
            if (_right != null)
                _right.Accept(visitor);
        }

        public override object Clone()
        {
            // MemberwiseClone keeps the operator and custom text; each side and the escape is then
            // cloned, so the copy shares no expression nodes.
            SqlCriteria copy = (SqlCriteria)MemberwiseClone();
            copy._left = _left == null ? null : (SqlExpression)_left.Clone();
            copy._right = _right == null ? null : (SqlExpression)_right.Clone();
            copy._escape = _escape == null ? null : (SqlExpression)_escape.Clone();
            return copy;
        }
    }
}
