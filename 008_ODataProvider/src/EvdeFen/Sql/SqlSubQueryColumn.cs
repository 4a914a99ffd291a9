namespace EvdeFen.Sql
{
    /// <summary>A scalar sub-query given as an item of a select list.</summary>
    public class SqlSubQueryColumn : SqlColumn
    {
        public SqlSubQueryColumn(string alias, SqlSubQueryExpression expr) : base(null, alias, alias, expr)
        {
        }
    }
}
