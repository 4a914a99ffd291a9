/*
 * A parenthesized list of expressions, as on the right side of IN, which counts as evaluatable
 * only when every item is.
 */
namespace EvdeFen.Sql
{
    /// <summary>A parenthesized list of values, as the right side of IN.</summary>
    public class SqlExpressionList : SqlExpression
    {
        private SqlExpression[] _exprList;

        public SqlExpressionList(SqlExpression[] exprList)
        {
            // A null array becomes an empty one, so the other members never meet null.
            _exprList = exprList ?? new SqlExpression[0];
        }

        public SqlExpression[] GetExprList()
        {
            return _exprList;
        }

        public override bool IsEvaluatable()
        {
            // An empty list is evaluatable: the loop runs zero times and returns true.
            foreach (SqlExpression e in _exprList)
            {
                if (!e.IsEvaluatable())
                    return false;
            }
            return true;
        }

        public override object Clone()
        {
            // Each item is cloned into a new array, so the copy does not share the array with the
            // original.
            SqlExpression[] items = new SqlExpression[_exprList.Length];
            for (int i = 0; i < items.Length; i++)
                items[i] = (SqlExpression)_exprList[i].Clone();
            return new SqlExpressionList(items);
        }
    }
}
