namespace FacebookConnector
{
    /// <summary>
    /// Schema, data and index are each returned as an IRowData.
    /// </summary>
    internal interface ITableProvider
    {
        IRowData GetSchema();
        IRowData GetData();
        IRowData GetIndex();
    }
}
