namespace FacebookConnector
{
    /// <summary>
    /// Writes a string at an int position or removes by position.
    /// </summary>
    internal interface IIndexedWriter
    {
        void WriteAt(int i, string str);
        void Remove(int i);
    }
}
