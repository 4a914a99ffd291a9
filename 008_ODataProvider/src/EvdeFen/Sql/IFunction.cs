namespace EvdeFen.Sql
{
    /// <summary>A function the engine can call by name when it evaluates a formula.</summary>
    public interface IFunction
    {
        string GetName();
        object Evaluate(object[] args);
    }
}
