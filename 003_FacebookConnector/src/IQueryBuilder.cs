namespace FacebookConnector
{
    /// <summary>
    /// Builds a query string from two input strings.
    /// </summary>
    internal interface IQueryBuilder
    {
        string Build(string str, string str2);
    }
}
