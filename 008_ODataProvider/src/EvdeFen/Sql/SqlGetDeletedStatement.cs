namespace EvdeFen.Sql
{
    /// <summary>GETDELETED FROM table [WHERE criteria]: the keys of the rows deleted at the source.</summary>
    public class SqlGetDeletedStatement : SqlStatement
    {
        public SqlGetDeletedStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public override object Clone()
        {
            SqlGetDeletedStatement copy = new SqlGetDeletedStatement(dialectProcessor);
            copy.Copy(this);
            return copy;
        }
    }
}
