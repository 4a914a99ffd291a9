namespace EvdeFen.Sql
{
    /// <summary>
    /// OVER ([PARTITION BY exprs] [ORDER BY specs] [ROWS | RANGE frame]) of a window function.
    /// The frame is kept as its text (WinFrameType and the bounds as written).
    /// </summary>
    public class SqlOverClause : ISqlCloneable
    {
        private SqlCollection<SqlExpression> _partitionClause;
        private SqlCollection<SqlOrderSpec> _orderClause;
        private string _frameClause;

        public SqlOverClause(SqlCollection<SqlExpression> partitionClause, SqlCollection<SqlOrderSpec> orderClause, string frameClause)
        {
            _partitionClause = partitionClause;
            _orderClause = orderClause;
            _frameClause = frameClause;
        }

        public SqlCollection<SqlExpression> GetPartitionClause()
        {
            return _partitionClause;
        }

        public SqlCollection<SqlOrderSpec> GetOrderClause()
        {
            return _orderClause;
        }

        /// <summary>The frame (e.g. "ROWS UNBOUNDED PRECEDING"), or null.</summary>
        public string GetFrameClause()
        {
            return _frameClause;
        }

        public object Clone()
        {
            return new SqlOverClause(_partitionClause == null ? null : (SqlCollection<SqlExpression>)_partitionClause.Clone(),
                _orderClause == null ? null : (SqlCollection<SqlOrderSpec>)_orderClause.Clone(), _frameClause);
        }
    }
}
