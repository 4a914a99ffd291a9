namespace FacebookConnector
{
    /// <summary>
    /// Logs one message string together with an int value.
    /// </summary>
    internal interface IMessageLogger
    {
        void LogMessage(string str, int i);
    }
}
