namespace EvdeFen.Sql
{
    /// <summary>Receives the statement, its tables, columns and conditions as a statement is walked.</summary>
    public interface ISqlQueryVisitor
    {
        void Visit(SqlStatement statement);
        void Visit(SqlTable table);
        void Visit(SqlColumn column);
        void Visit(SqlConditionNode condition);
    }
}
