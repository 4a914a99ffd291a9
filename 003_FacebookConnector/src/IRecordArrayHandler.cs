namespace FacebookConnector
{
    /// <summary>
    /// Callback receiving a batch of rows as one ColumnInfo array; IRecordFetcher's callback form
    /// takes one.
    /// </summary>
    internal interface IRecordArrayHandler
    {
        void Handle(ColumnInfo[] rows);
    }
}
