namespace EvdeFen.Sql
{
    /// <summary>Where the next page of a paged result starts, as a page watcher is told.</summary>
    public class PageInfo
    {
        private readonly object _nextPage;

        public PageInfo(object nextPage)
        {
            _nextPage = nextPage;
        }

        public object GetNextPage()
        {
            return _nextPage;
        }
    }
}
