namespace EvdeFen.Sql
{
    /// <summary>SELECT [DISTINCT] columns FROM tables [WHERE] [GROUP BY] [HAVING] [ORDER BY] [LIMIT] [OFFSET].</summary>
    public class SqlSelectStatement : SqlQueryStatement
    {
        public SqlSelectStatement() : base(null)
        {
        }

        public SqlSelectStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public override object Clone()
        {
            SqlSelectStatement copy = new SqlSelectStatement(dialectProcessor);
            copy.Copy(this);
            return copy;
        }
    }
}
