/*
 * Pages through results: positions within a page, sizes the cache, moves between pages, and
 * reports paging support.
 */
namespace EvdeFen.Sql
{
    public interface IPageResult
    {
        bool SetIndexWithinPage(int idx);
        int GetRowsInPage();
        void SetCacheSize(int size);
        int GetCacheSize();
        bool MoveToFirstPage();
        bool NextPage();

        bool IsPagingSupport();
    }
}
