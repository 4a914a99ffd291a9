namespace FacebookConnector
{
    /// <summary>
    /// Combines ITableSource with IRowSetHandle and IBytesProvider.
    /// </summary>
    internal interface IRowSetSource : ITableSource, IRowSetHandle, IBytesProvider
    {
        IRowData GetRows();
    }
}
