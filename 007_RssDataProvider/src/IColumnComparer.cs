/*
 * Declares one method comparing two SqlColumn values and returning a bool.
 */
namespace RssDataProvider
{
	internal interface IColumnComparer {
		bool ColumnsMatch(EvdeFen.Sql.SqlColumn left, EvdeFen.Sql.SqlColumn right);
	}
}
