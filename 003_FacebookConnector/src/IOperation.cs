namespace FacebookConnector
{
    /// <summary>
    /// GetName identifies the operation. Execute runs it against a context.
    /// </summary>
    internal interface IOperation
    {
        string GetName();
        void Execute(ActionContext context);
    }
}
