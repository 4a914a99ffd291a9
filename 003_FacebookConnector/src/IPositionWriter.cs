namespace FacebookConnector
{
    /// <summary>
    /// Writes one string together with an int.
    /// </summary>
    internal interface IPositionWriter
    {
        void Write(string str, int i);
    }
}
