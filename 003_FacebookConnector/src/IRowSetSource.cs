namespace FacebookConnector
{
    /// <summary>
    /// Combines ITableSource with tQe and IBytesProvider.
    /// </summary>
    internal interface IRowSetSource : ITableSource, tQe, IBytesProvider
    {
        tQm GetRows();
    }
}
