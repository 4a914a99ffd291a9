/*
 * Declares one void method that pairs a SqlStatement with IDataMetadata.
 */
namespace RssDataProvider
{
	internal interface IMetadataBinder {
		void BindMetadata(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata);
	}
}
