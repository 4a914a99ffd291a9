namespace FacebookConnector
{
    /// <summary>
    /// Combines three base interfaces and adds GetRows.
    /// </summary>
    internal interface IRowSet : tQe, IBytesProvider, IRowProvider
    {
        tQm GetRows();
    }
}
