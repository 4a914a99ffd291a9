namespace FacebookConnector
{
    /// <summary>
    /// Adds GetRows returning an IRowData on top of handle, byte and single-row access.
    /// </summary>
    internal interface IRowSet : IRowSetHandle, IBytesProvider, IRowProvider
    {
        IRowData GetRows();
    }
}
