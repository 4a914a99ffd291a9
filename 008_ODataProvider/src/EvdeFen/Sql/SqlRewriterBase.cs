namespace EvdeFen.Sql
{
    /// <summary>
    /// A provider's rewrite of the comparisons of a statement (a function filter a provider
    /// configures as DbOptions.CustomizedProviderFunctionFilter): every SqlCriteria of the WHERE,
    /// HAVING and ON conditions goes through RewriteCondition, which returns what stands in
    /// its place. q is the connection the statement runs on.
    /// </summary>
    public abstract class SqlRewriterBase : SqlModifier
    {
        protected internal IDataConnection q;

        public void SetConnection(IDataConnection connection)
        {
            q = connection;
        }

        /// <summary>Rewrites the statement's conditions for the connection.</summary>
        public bool Rewrite(IDataConnection connection, SqlStatement statement)
        {
            q = connection;
            return Modify(statement);
        }

        /// <summary>The condition that replaces criteria; the criteria itself by default.</summary>
        protected internal virtual SqlConditionNode RewriteCondition(SqlCriteria criteria)
        {
            return criteria;
        }

        protected override SqlConditionNode Visit(SqlConditionNode node)
        {
            SqlConditionNode visited = base.Visit(node);
            return visited is SqlCriteria ? RewriteCondition((SqlCriteria)visited) : visited;
        }
    }
}
