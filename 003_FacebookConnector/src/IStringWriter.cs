namespace FacebookConnector
{
    /// <summary>
    /// Writes int-tagged strings and sets an int indent.
    /// </summary>
    internal interface IStringWriter
    {
        void Write(int i, string str);
        void SetIndent(int i);
    }
}
