namespace FacebookConnector
{
    /// <summary>
    /// Schema, data and index are each returned as a tQm.
    /// </summary>
    internal interface ITableProvider
    {
        tQm GetSchema();
        tQm GetData();
        tQm GetIndex();
    }
}
