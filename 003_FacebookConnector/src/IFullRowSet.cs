namespace FacebookConnector
{
    /// <summary>
    /// Row set adding first, last, previous, next, header and footer access on top of IRowSet.
    /// </summary>
    internal interface IFullRowSet : IRowSet, IRowSetHandle, IBytesProvider, IRowProvider
    {
        IRowData GetFirst();
        IRowData GetLast();
        IRowData GetPrevious();
        IRowData GetNext();
        IRowData GetHeader();
        IRowData GetFooter();
    }
}
