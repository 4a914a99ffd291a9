namespace EvdeFen.Sql
{
    /// <summary>
    /// A function the engine calls by name when it evaluates a formula: how many arguments it
    /// takes, what it returns, whether it aggregates, whether the source runs it, and the call.
    /// </summary>
    public interface IFunction
    {
        string GetName();
        int GetReturnDataType();
        int GetMinArgs();
        int GetMaxArgs();
        bool IsAggregateFunction();
        bool IsServerSideFunction();
        bool IsEvaluatedOnServer();
        IFunctionArg Prepare(IFunctionArg[] args);
        object Evaluate(object[] values);
    }
}
