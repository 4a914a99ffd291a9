namespace FacebookConnector
{
    /// <summary>
    /// GetRow returns an IRowData.
    /// </summary>
    internal interface IRowProvider
    {
        IRowData GetRow();
    }
}
