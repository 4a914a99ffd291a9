namespace FacebookConnector
{
    /// <summary>
    /// Single accessor returning the ITableProvider for schema, data and index.
    /// </summary>
    internal interface ITableSource
    {
        ITableProvider GetProvider();
    }
}
