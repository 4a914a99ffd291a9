/*
 * Declares one parameterless method that returns an array of ColumnInfo.
 */
namespace RssDataProvider
{
	internal interface IColumnInfoProvider {
		EvdeFen.Sql.ColumnInfo[] GetColumnInfos();
	}
}
