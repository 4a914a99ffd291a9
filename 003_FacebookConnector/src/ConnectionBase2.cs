namespace FacebookConnector
{
    /// <summary>
    /// LogMessage takes the text and an int.
    /// </summary>
    internal interface ConnectionBase2
    {
        void LogMessage(string str, int i);
    }
}
