/*
 * Runs an ALTER statement. ValidateProvider applies the base checks, then throws when r is true
 * and azl.NF(ProviderCapability.DDL) returns false. Otherwise EB wraps t in a SQLQuery and hands
 * it, with w and Q, to h().ExecuteQuery.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// AlterTableOperation
	/// </summary>
	internal sealed class AlterTableCommand : StatementExecutor
	{
		/// <summary>
		/// Compile
		/// </summary>
		protected internal override void ValidateProvider()
		{
			base.ValidateProvider();
			// Both conditions must hold to reject, so when r is false the capability is not
			// consulted at all.
			if (r && !azl.NF(ProviderCapability.DDL))
			{
				throw ErrorFactory2.Create("AlterTableStatement", "The provider does not allow the {0} operation.", "ALTER");
			}
		}
		/// <summary>
		/// GetResultSet
		/// </summary>
		protected internal override IResultSet EB()
		{
			SQLQuery query = new SQLQuery(t, H, null, null);
			return h().ExecuteQuery(query, w, Q);
		}
	}
}
