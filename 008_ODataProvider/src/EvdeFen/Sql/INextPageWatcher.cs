/*
 * Receives notifications when results move to another page or a page ends.
 */
namespace EvdeFen.Sql
{
    public interface INextPageWatcher
    {
        void OnNextPage(object sender);
        void OnPageEnd(PageInfo nextPage);
    }
}
