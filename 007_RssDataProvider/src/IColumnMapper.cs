/*
 * Maps a SqlColumn to a SqlExpression, with a separate bool check per column.
 */
namespace RssDataProvider
{
	internal interface IColumnMapper {
		EvdeFen.Sql.SqlExpression MapColumn(EvdeFen.Sql.SqlColumn column);
		bool IsMapped(EvdeFen.Sql.SqlColumn column);
	}
}
