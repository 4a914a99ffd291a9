namespace FacebookConnector
{
    /// <summary>
    /// Combines three base interfaces and adds GetTable.
    /// </summary>
    internal interface IRowTable : tQO, IBytesProvider, IRowProvider
    {
        tQm GetTable();
    }
}
