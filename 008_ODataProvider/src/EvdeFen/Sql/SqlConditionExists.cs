/*
 * Holds the sub-query of an EXISTS condition; the inherited Accept visits only this node, not the
 * sub-query, and Clone copies the sub-query too.
 */
namespace EvdeFen.Sql
{
    /// <summary>EXISTS (SELECT ...).</summary>
    public class SqlConditionExists : SqlConditionNode
    {
        private SqlQueryStatement _subQuery;

        public SqlConditionExists(SqlQueryStatement subQuery)
        {
            _subQuery = subQuery;
        }

        public SqlQueryStatement GetSubQuery()
        {
            return _subQuery;
        }

        public override object Clone()
        {
            return new SqlConditionExists((SqlQueryStatement)_subQuery.Clone());
        }
    }
}
