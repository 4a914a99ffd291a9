/*
 * Rewrite takes a request and one SQLQuery and returns an array of SQLQuery values.
 */
namespace RssDataProvider
{
	internal interface IQueryRewriter {
		EvdeFen.Sql.SQLQuery[] Rewrite(IQueryRequest request, EvdeFen.Sql.SQLQuery query);
	}
}
