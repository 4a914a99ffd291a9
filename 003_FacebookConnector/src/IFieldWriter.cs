namespace FacebookConnector
{
    /// <summary>
    /// Token callbacks for field output: values, start and end tokens, delimiters and int-indexed
    /// items, each passed as strings.
    /// </summary>
    internal interface IFieldWriter
    {
        void AppendValue(string str);
        void HandleEndToken(string str);
        void OnItemIndex(int i, string str);
        void OnDelimiter(string str);
        void HandleStartToken(string str);
    }
}
