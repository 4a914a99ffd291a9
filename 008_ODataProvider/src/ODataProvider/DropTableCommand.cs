using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// DropTableOperation
	/// </summary>
	internal sealed class DropTableCommand : StatementExecutor
	{
		/// <summary>
		/// GetResultSet
		/// </summary>
		protected internal override IResultSet EB()
		{
			SQLQuery query = new SQLQuery(t, H, null, null);
			return h().ExecuteQuery(query, w, Q);
		}
		/// <summary>
		/// Compile
		/// </summary>
		protected internal override void ValidateProvider()
		{
			base.ValidateProvider();
			// Same DDL capability gate as create and alter, reported as DROP.
			if (r && !azl.NF(ProviderCapability.DDL))
			{
				throw ErrorFactory2.Create("DropTableStatement", "The provider does not allow the {0} operation.", "DROP");
			}
		}
	}
}
