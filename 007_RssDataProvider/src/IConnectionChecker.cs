/*
 * Tests a data connection for a bool result and exposes two IRecordInfo getters.
 */
namespace RssDataProvider
{
	internal interface IConnectionChecker {
		bool CanConnect(EvdeFen.Sql.IDataConnection connection);
		IRecordInfo GetPrimaryInfo();
		IRecordInfo GetFallbackInfo();
	}
}
