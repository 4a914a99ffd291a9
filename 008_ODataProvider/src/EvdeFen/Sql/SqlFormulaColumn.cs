namespace EvdeFen.Sql
{
    /// <summary>
    /// A function call: its name is the column name and its arguments are the parameters.
    /// COUNT(*) holds a wildcard column; COUNT(DISTINCT x) is flagged distinct.
    /// </summary>
    public class SqlFormulaColumn : SqlColumn
    {
        private SqlCollection<SqlExpression> _parameters;
        private bool _distinct;
        private SqlOverClause _overClause;

        public SqlFormulaColumn(string name, SqlCollection<SqlExpression> parameters) : this(name, null, parameters)
        {
        }

        public SqlFormulaColumn(string name, string alias, SqlCollection<SqlExpression> parameters) : base(null, name, alias, null)
        {
            _parameters = parameters ?? new SqlCollection<SqlExpression>();
        }

        public SqlCollection<SqlExpression> GetParameters()
        {
            return _parameters;
        }

        public bool IsDistinct()
        {
            return _distinct;
        }

        public void SetDistinct(bool distinct)
        {
            _distinct = distinct;
        }

        /// <summary>The OVER (...) clause of a window function, or null.</summary>
        public SqlOverClause GetOverClause()
        {
            return _overClause;
        }

        public void SetOverClause(SqlOverClause overClause)
        {
            _overClause = overClause;
        }

        public override object Clone()
        {
            SqlFormulaColumn copy = (SqlFormulaColumn)base.Clone();
            copy._parameters = (SqlCollection<SqlExpression>)_parameters.Clone();
            copy._overClause = _overClause == null ? null : (SqlOverClause)_overClause.Clone();
            return copy;
        }
    }
}
