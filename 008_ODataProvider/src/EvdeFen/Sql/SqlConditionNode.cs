namespace EvdeFen.Sql
{
    /// <summary>
    /// A node of a WHERE, HAVING or ON condition: a comparison (SqlCriteria), AND / OR
    /// (SqlCondition), NOT (SqlConditionNot), IN (SELECT ...) or EXISTS (SELECT ...).
    /// </summary>
    public abstract class SqlConditionNode : SqlExpression
    {
        public override void Accept(ISqlQueryVisitor visitor)
        {
            visitor.Visit(this);
        }
    }
}
