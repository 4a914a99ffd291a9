/*
 * Declares stepping through Advance and HasNext, the current name, header and footer lists, and
 * row readers.
 */
namespace RssDataProvider
{
	internal interface IResultReader {
		void Advance();
		bool HasNext();
		string GetCurrentName();
		ItemList<IConnectionSettings2> GetHeaders();
		ItemList<IConnectionSettings2> GetFooters();
		IRowReader CreateRowReader();
	}
}
