/*
 * Declares a parameterless Reset and a getter for a list of rows.
 */
namespace RssDataProvider
{
	internal interface IRecordCursor {
		void Reset();
		ItemList<IConnectionSettings2> GetRows();
	}
}
