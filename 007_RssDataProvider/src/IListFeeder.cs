/*
 * Declares Feed, taking a count and a list of IConnectionSettings2 rows.
 */
namespace RssDataProvider
{
	internal interface IListFeeder {
		void Feed(int count, ItemList<IConnectionSettings2> rows);
	}
}
