namespace FacebookConnector
{
    /// <summary>
    /// Executable step that runs against an ExecutionContext.
    /// </summary>
    internal interface ScriptElement
    {
        void Execute(ExecutionContext context);
    }
}
