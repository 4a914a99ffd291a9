/*
 * Declares one bool test over a pair of SqlTable values.
 */
namespace RssDataProvider
{
	internal interface ITableRelator {
		bool AreRelated(EvdeFen.Sql.SqlTable left, EvdeFen.Sql.SqlTable right);
	}
}
