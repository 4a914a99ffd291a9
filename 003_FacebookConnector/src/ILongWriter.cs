namespace FacebookConnector
{
    /// <summary>
    /// Writes a long paired with an int, plus int status codes with text.
    /// </summary>
    internal interface ILongWriter
    {
        void WriteStatus(int i, string str);
        void Write(long j, int i);
    }
}
