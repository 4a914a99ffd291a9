namespace FacebookConnector
{
    /// <summary>
    /// Handles one ResultRow within an ExecutionContext; IEntryWriter extends this contract.
    /// </summary>
    internal interface IRowHandler
    {
        void Handle(ExecutionContext context, ResultRow row);
    }
}
