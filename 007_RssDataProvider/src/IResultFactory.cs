/*
 * Creates an IResultRow from a request, an index and a name.
 */
namespace RssDataProvider
{
	internal interface IResultFactory {
		IResultRow CreateResult(IQueryRequest request, int index, string name);
	}
}
