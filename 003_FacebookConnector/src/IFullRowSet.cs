namespace FacebookConnector
{
    /// <summary>
    /// Lists IRowSet's bases again. C# allows this, and it has no further effect.
    /// </summary>
    internal interface IFullRowSet : IRowSet, tQe, IBytesProvider, IRowProvider
    {
        tQm GetFirst();
        tQm GetLast();
        tQm GetPrevious();
        tQm GetNext();
        tQm GetHeader();
        tQm GetFooter();
    }
}
