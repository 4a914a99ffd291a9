namespace EvdeFen.Sql
{
    /// <summary>
    /// INSERT INTO table (columns) VALUES (values) or INSERT INTO table (columns) SELECT ...
    /// Each column carries its value (SqlColumn.GetValueExpr); further rows of a multi-row VALUES
    /// are kept in GetValues.
    /// </summary>
    public class SqlInsertStatement : SqlStatement
    {
        protected SqlQueryStatement select;
        protected SqlCollection<SqlCollection<SqlExpression>> values = new SqlCollection<SqlCollection<SqlExpression>>();

        public SqlInsertStatement() : base(null)
        {
        }

        public SqlInsertStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        /// <summary>The SELECT that gives the rows, or null for VALUES.</summary>
        public SqlQueryStatement GetSelect()
        {
            return select;
        }

        public void SetSelect(SqlQueryStatement select)
        {
            this.select = select;
        }

        /// <summary>Every row of VALUES, the first included.</summary>
        public SqlCollection<SqlCollection<SqlExpression>> GetValues()
        {
            return values;
        }

        public override object Clone()
        {
            SqlInsertStatement copy = new SqlInsertStatement(dialectProcessor);
            copy.Copy(this);
            return copy;
        }

        protected override void Copy(SqlStatement obj)
        {
            SqlInsertStatement s = (SqlInsertStatement)obj;
            select = s.select == null ? null : (SqlQueryStatement)s.select.Clone();
            values = (SqlCollection<SqlCollection<SqlExpression>>)s.values.Clone();
            base.Copy(obj);
        }
    }
}
