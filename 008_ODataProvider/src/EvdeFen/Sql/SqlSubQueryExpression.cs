namespace EvdeFen.Sql
{
    /// <summary>A parenthesized SELECT used as a value or as the right side of IN.</summary>
    public class SqlSubQueryExpression : SqlExpression
    {
        private SqlQueryStatement _query;

        public SqlSubQueryExpression(SqlQueryStatement query)
        {
            _query = query;
        }

        public SqlQueryStatement GetQuery()
        {
            return _query;
        }

        public override void Accept(ISqlQueryVisitor visitor)
        {
            _query.Accept(visitor);
        }

        public override object Clone()
        {
            return new SqlSubQueryExpression((SqlQueryStatement)_query.Clone());
        }
    }
}
