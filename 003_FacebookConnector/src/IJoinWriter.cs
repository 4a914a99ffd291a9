namespace FacebookConnector
{
    /// <summary>
    /// Single-call writer that consumes one TagElement per call.
    /// </summary>
    internal interface IJoinWriter
    {
        void Write(TagElement element);
    }
}
