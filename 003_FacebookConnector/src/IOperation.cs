namespace FacebookConnector
{
    /// <summary>
    /// GetDescription describes the operation. Execute runs it against a context.
    /// </summary>
    internal interface IOperation
    {
        string GetDescription();
        void Execute(ActionContext context);
    }
}
