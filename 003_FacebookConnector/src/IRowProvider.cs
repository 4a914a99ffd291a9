namespace FacebookConnector
{
    /// <summary>
    /// GetRow returns a tQm.
    /// </summary>
    internal interface IRowProvider
    {
        tQm GetRow();
    }
}
