namespace EvdeFen.Sql
{
    /// <summary>CALL procedure(args) or the escape form {call procedure(args)}; arguments as in EXEC.</summary>
    public class SqlCallableStatement : SqlExecStatement
    {
        public SqlCallableStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public override object Clone()
        {
            SqlCallableStatement copy = new SqlCallableStatement(dialectProcessor);
            copy.Copy(this);
            return copy;
        }
    }
}
