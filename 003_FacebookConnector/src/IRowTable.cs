namespace FacebookConnector
{
    /// <summary>
    /// Row provider variant whose GetTable returns its data as one IRowData.
    /// </summary>
    internal interface IRowTable : IRowTableHandle, IBytesProvider, IRowProvider
    {
        IRowData GetTable();
    }
}
