namespace FacebookConnector
{
    /// <summary>
    /// Fetches rows for a string and input row, either into an IRecordArrayHandler or as a returned
    /// array.
    /// </summary>
    internal interface IRecordFetcher
    {
        void Fetch(string str, ColumnInfo input, IRecordArrayHandler handler);
        ColumnInfo[] Fetch(string str, ColumnInfo input);
    }
}
