namespace EvdeFen.Sql
{
    /// <summary>
    /// EXEC / EXECUTE procedure [@name =] value, ... The procedure is the statement's table; each
    /// argument is a column named by its parameter (@name, or @1, @2... when given by position)
    /// that carries the value.
    /// </summary>
    public class SqlExecStatement : SqlStatement
    {
        public SqlExecStatement() : base(null)
        {
        }

        public SqlExecStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        /// <summary>The procedure's name.</summary>
        public string GetSPName()
        {
            return tableName;
        }

        public override object Clone()
        {
            SqlExecStatement copy = new SqlExecStatement(dialectProcessor);
            copy.Copy(this);
            return copy;
        }
    }
}
