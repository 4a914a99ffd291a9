using EvdeFen.Sql;

namespace RssDataProvider {
/**
 * @hidden
 * This class is for internal use only. Do not use it in your code.
 **/

internal class ResultCollector : IResultSink
{
  public void AddResult(IConnectionSettings2 p) {
    ((MutableResultItem)p).SetCollected(true);
    _results.Add(p);
    _count++;
  }
  internal ItemList<IConnectionSettings2> GetResults() {
    return _results;
  }
  internal ItemList<IConnectionSettings2> TakeResults() {
    ItemList<IConnectionSettings2> p = _results;
    // The caller takes ownership of the old list; the count is not reset.
    _results = new ItemList<IConnectionSettings2>();
    return p;
  }

  private ItemList<IConnectionSettings2> _results = new ItemList<IConnectionSettings2>();
  private int _count = 0;
}

}
