namespace EvdeFen.Sql
{
    /// <summary>UPDATE table SET column = value, ... [FROM ...] [WHERE criteria]. Each column carries its value.</summary>
    public class SqlUpdateStatement : SqlStatement
    {
        protected SqlQueryStatement select;

        public SqlUpdateStatement() : base(null)
        {
        }

        public SqlUpdateStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        /// <summary>The query of an UPDATE ... SELECT, or null.</summary>
        public SqlQueryStatement GetSelect()
        {
            return select;
        }

        public void SetSelect(SqlQueryStatement select)
        {
            this.select = select;
        }

        public override object Clone()
        {
            SqlUpdateStatement copy = new SqlUpdateStatement(dialectProcessor);
            copy.Copy(this);
            return copy;
        }

        protected override void Copy(SqlStatement obj)
        {
            SqlUpdateStatement s = (SqlUpdateStatement)obj;
            select = s.select == null ? null : (SqlQueryStatement)s.select.Clone();
            base.Copy(obj);
        }
    }
}
