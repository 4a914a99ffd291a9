namespace RssDataProvider
{
    using EvdeFen.Sql;

    /// <summary>
    /// The provider's data connection as its data-access layers see it: the connection's settings
    /// and metadata (IDataConnection), its option set, and the data-access chain its queries run
    /// through.
    /// </summary>
    internal interface IQueryRequest : IDataConnection
    {
        DbOption GetDbOption();
        IDataAccess GetDbAccess();
    }
}
