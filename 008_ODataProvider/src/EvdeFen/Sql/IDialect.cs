namespace EvdeFen.Sql
{
    /// <summary>
    /// What a provider adds to the SQL the engine reads and writes: statements of its own,
    /// comparison operators of its own, terms it reads and writes itself, and how statements
    /// are rebuilt. A member that returns null (or "") leaves the work to the engine.
    /// </summary>
    public interface IDialect
    {
        RebuildOptions GetRebuildOptions();
        SqlStatement Parse(SqlTokenizer source);
        string GetCustomCompareOp(SqlTokenizer source);
        SqlExpression ReadTerm(SqlTokenizer source);
        string WriteTerm(SqlExpression expression);
        string Build(SqlStatement statement);
    }
}
