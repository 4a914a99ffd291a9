namespace EvdeFen.Sql
{
    /// <summary>
    /// Two queries joined by UNION, UNION ALL, EXCEPT or INTERSECT. Its columns and table are the
    /// left query's; its ORDER BY, LIMIT and OFFSET apply to the whole.
    /// </summary>
    public class SqlSelectUnionStatement : SqlQueryStatement
    {
        private SqlQueryStatement _left;
        private SqlQueryStatement _right;
        private UnionType _unionType;

        public SqlSelectUnionStatement(IDialect dialectProcessor, SqlQueryStatement left, UnionType unionType, SqlQueryStatement right) : base(dialectProcessor)
        {
            _left = left;
            _unionType = unionType;
            _right = right;
        }

        public SqlQueryStatement GetLeft()
        {
            return _left;
        }

        public SqlQueryStatement GetRight()
        {
            return _right;
        }

        public UnionType GetUnionType()
        {
            return _unionType;
        }

        public override SqlTable GetTable()
        {
            return _left.GetTable();
        }

        public override string GetTableName()
        {
            return _left.GetTableName();
        }

        public override SqlCollection<SqlColumn> GetColumns()
        {
            return _left.GetColumns();
        }

        /// <summary>
        /// A union has no WHERE of its own: a data access that asks for one reads it as one SELECT
        /// of its left table. A union is not evaluated in memory, so it is refused there (a server
        /// that runs SQL, as 006's, is sent the text and asks for none).
        /// </summary>
        public override SqlConditionNode GetCriteria()
        {
            throw new System.NotSupportedException("The " + _unionType.ToString().Replace('_', ' ') + " is not evaluated in memory.");
        }

        public override void Accept(ISqlQueryVisitor visitor)
        {
            visitor.Visit(this);
            _left.Accept(visitor);
            _right.Accept(visitor);
        }

        public override object Clone()
        {
            SqlSelectUnionStatement copy = new SqlSelectUnionStatement(dialectProcessor, (SqlQueryStatement)_left.Clone(), _unionType, (SqlQueryStatement)_right.Clone());
            copy.Copy(this);
            return copy;
        }
    }
}
