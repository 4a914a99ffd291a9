/*
 * Runs a CREATE statement. ValidateProvider applies the base checks, then throws when r is true
 * and azl.NF(ProviderCapability.DDL) returns false. EB otherwise wraps t in a SQLQuery and passes
 * it, with w and Q, to h().ExecuteQuery.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// CreateTableOperation
	/// </summary>
	internal sealed class CreateTableCommand : StatementExecutor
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
			if (r && !azl.NF(ProviderCapability.DDL))
			{
				throw ErrorFactory2.Create("CreateTableStatement", "The provider does not allow the {0} operation.", "CREATE");
			}
		}
	}
}
