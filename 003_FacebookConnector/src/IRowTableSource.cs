namespace FacebookConnector
{
    /// <summary>
    /// Combines ITableSource with tQO and IBytesProvider.
    /// </summary>
    internal interface IRowTableSource : ITableSource, tQO, IBytesProvider
    {
        tQm GetTable();
    }
}
