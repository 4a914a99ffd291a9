namespace EvdeFen.Sql
{
    /// <summary>One item of ORDER BY: the expression, ASC or DESC, and NULLS FIRST / LAST when given.</summary>
    public class SqlOrderSpec : ISqlCloneable
    {
        private SqlExpression _expr;
        private SortOrder _order;
        private bool _nullsFirst;
        private bool _hasNulls;

        public SqlOrderSpec(SqlExpression expr, SortOrder order) : this(expr, order, false, false)
        {
        }

        public SqlOrderSpec(SqlExpression expr, SortOrder order, bool nullsFirst, bool hasNulls)
        {
            _expr = expr;
            _order = order;
            _nullsFirst = nullsFirst;
            _hasNulls = hasNulls;
        }

        public SqlExpression GetExpr()
        {
            return _expr;
        }

        public SortOrder GetOrder()
        {
            return _order;
        }

        public bool IsNullsFirst()
        {
            return _nullsFirst;
        }

        /// <summary>True when NULLS FIRST or NULLS LAST was given.</summary>
        public bool HasNulls()
        {
            return _hasNulls;
        }

        /// <summary>The name of the ordering column, or the expression's text.</summary>
        public string GetResolvedColumnName()
        {
            return _expr is SqlColumn && ((SqlColumn)_expr).GetColumnName() != null ? ((SqlColumn)_expr).GetColumnName() : _expr.ToString();
        }

        public object Clone()
        {
            return new SqlOrderSpec((SqlExpression)_expr.Clone(), _order, _nullsFirst, _hasNulls);
        }
    }
}
