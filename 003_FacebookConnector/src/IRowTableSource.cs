namespace FacebookConnector
{
    /// <summary>
    /// Combines ITableSource with IRowTableHandle and IBytesProvider.
    /// </summary>
    internal interface IRowTableSource : ITableSource, IRowTableHandle, IBytesProvider
    {
        IRowData GetTable();
    }
}
