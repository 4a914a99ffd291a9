namespace EvdeFen.Sql
{
    /// <summary>UPSERT INTO table (columns) VALUES (values): insert, or update the row with the same key.</summary>
    public class SqlUpsertStatement : SqlInsertStatement
    {
        public SqlUpsertStatement() : base(null)
        {
        }

        public SqlUpsertStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public override object Clone()
        {
            SqlUpsertStatement copy = new SqlUpsertStatement(dialectProcessor);
            copy.Copy(this);
            return copy;
        }
    }
}
