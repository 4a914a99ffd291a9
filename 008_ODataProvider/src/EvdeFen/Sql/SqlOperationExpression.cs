/*
 * Holds a two-operand arithmetic or concatenation node and folds it to a constant when both
 * operands can be evaluated. Strings come from CONCAT, or from PLUS when either side is a string.
 * Every other case is computed in decimal and returned as invariant-culture text.
 */
namespace EvdeFen.Sql
{
    /// <summary>An arithmetic or concatenation of two operands (+, -, *, /, %, ||).</summary>
    public class SqlOperationExpression : SqlExpression
    {
        private SqlOperationType _operator;
        private SqlExpression _left;
        private SqlExpression _right;

        public SqlOperationExpression(SqlOperationType op, SqlExpression left, SqlExpression right)
        {
            _operator = op;
            _left = left;
            _right = right;
        }

        public SqlOperationType GetOperator()
        {
            return _operator;
        }

        public SqlExpression GetLeft()
        {
            return _left;
        }

        public SqlExpression GetRight()
        {
            return _right;
        }

        public override bool IsEvaluatable()
        {
            return _left.IsEvaluatable() && _right.IsEvaluatable();
        }

        public override SqlValue Evaluate()
        {
            // UNKNOWN is returned when either operand can't be evaluated, before anything is
            // computed; a null on either side then gives NULL.
            if (!IsEvaluatable())
                return SqlValue.UNKNOWN;
            SqlValue l = _left.Evaluate();
            SqlValue r = _right.Evaluate();
            if (l.IsNull() || r.IsNull())
                return SqlValue.NULL;
            // PLUS becomes concatenation when either side is a string, e.g. 'a' + 1 joins the
            // string forms of both values. PLUS on two non-strings is computed as a number.
            if (_operator == SqlOperationType.CONCAT || (_operator == SqlOperationType.PLUS && (l.GetValueType() == SqlValueType.STRING || r.GetValueType() == SqlValueType.STRING)))
                return new SqlValue(SqlValueType.STRING, l.GetValueAsString() + r.GetValueAsString());
            decimal a = l.GetValueAsNumber();
            decimal b = r.GetValueAsNumber();
            decimal result;
            switch (_operator)
            {
                case SqlOperationType.MINUS:
                    result = a - b;
                    break;
                case SqlOperationType.MULTIPLY:
                    result = a * b;
                    break;
                case SqlOperationType.DIVIDE:
                    // A zero divisor makes decimal division or remainder throw
                    // DivideByZeroException rather than return NULL.
                    result = a / b;
                    break;
                case SqlOperationType.MODULUS:
                    result = a % b;
                    break;
                // PLUS and any operator not listed above fall through to addition.
                default:
                    result = a + b;
                    break;
            }
            // Invariant culture keeps '.' as the decimal point, e.g. 7 / 2 gives "3.5".
            return new SqlValue(SqlValueType.NUMBER, result.ToString(System.Globalization.CultureInfo.InvariantCulture));
        }

        public override object Clone()
        {
            // Operands are cloned as well rather than shared.
            return new SqlOperationExpression(_operator, (SqlExpression)_left.Clone(), (SqlExpression)_right.Clone());
        }
    }
}
