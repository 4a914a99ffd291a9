namespace FacebookConnector
{
    /// <summary>
    /// Receives rows one at a time; some ActionContext.Run overloads accept one.
    /// </summary>
    internal interface IRowSink
    {
        void Add(ColumnInfo row);
    }
}
