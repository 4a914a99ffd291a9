namespace EvdeFen.Sql
{
    /// <summary>REPLICATE destination [SELECT ...]: copies a query's rows into a table; with no query, the table of that name.</summary>
    public class SqlReplicateStatement : SqlStatement
    {
        private SqlQueryStatement _select;

        public SqlReplicateStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        /// <summary>The query whose rows are copied.</summary>
        public SqlQueryStatement GetSelect()
        {
            return _select;
        }

        public void SetSelect(SqlQueryStatement select)
        {
            _select = select;
        }

        public SqlStatement GetStatement()
        {
            return _select;
        }

        public override object Clone()
        {
            SqlReplicateStatement copy = new SqlReplicateStatement(dialectProcessor);
            copy._select = _select == null ? null : (SqlQueryStatement)_select.Clone();
            copy.Copy(this);
            return copy;
        }
    }
}
