/*
 * Handles UPSERT statements as a DataCommand whose SQL-building and execution hooks do nothing. UR
 * reports 0 rows, and GetPreambleSql, Uy and AC return null. EM calls Z and, when ER is true,
 * replaces E with Jv(). ValidateProvider rejects an upsert when r is true and azl.NF returns false
 * for UPSERT.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// UpsertOperation
	/// </summary>
	internal sealed class UpsertCommand : DataCommand
	{
		/// <summary>
		/// BindTable
		/// </summary>
		protected internal override void EM()
		{
			Z();
			if (ER())
			{
				E = Jv();
			}
		}
		/// <summary>
		/// Compile
		/// </summary>
		protected internal override void ValidateProvider()
		{
			base.ValidateProvider();
			// The test only applies when t holds an upsert; other statements pass regardless of
			// capability.
			if (r && !azl.NF(ProviderCapability.UPSERT) && t.GetUpsert() != null)
			{
				throw ErrorFactory2.Create("UpsertStatement", "The provider does not allow the {0} operation.", "UPSERT");
			}
		}
		/// <summary>
		/// UseBulkOperation
		/// </summary>
		protected internal override bool AS()
		{
			// Both tests ignore case: a BULK_UPSERT marker in azl.Nc's text enables bulk mode
			// unless BatchOperationMode equals General.
			return StringHelper.ContainsIgnoreCase(azl.Nc(t.GetStatement()), "BULK_UPSERT") && !StringHelper.EqualsIgnoreCase("General", azl.NU(DbOptions.BatchOperationMode));
		}
		/// <summary>
		/// Execute
		/// </summary>
		protected internal override int UR(IDataMetadata metadata, SqlStatement statement)
		{
			return 0;
		}
		/// <summary>
		/// HandleSelectInUpdateOrDelete
		/// </summary>
		protected internal override bool Av()
		{
			// True only for an upsert with a nested select; GetSourceTable returns that select's
			// table in the same case and null otherwise.
			return t != null && t.GetUpsert() != null && t.GetUpsert().GetSelect() != null;
		}
		/// <summary>
		/// GetSelectTable
		/// </summary>
		protected internal override SqlTable GetSourceTable()
		{
			if (t != null && t.GetUpsert() != null && t.GetUpsert().GetSelect() != null)
			{
				return t.GetUpsert().GetSelect().GetTable();
			}
			return null;
		}
		/// <summary>
		/// GetInsertStatement
		/// </summary>
		protected internal override string GetPreambleSql(SqlCollection<SqlColumn> columns)
		{
			return null;
		}
		/// <summary>
		/// GetSelectStatement
		/// </summary>
		protected internal override string Uy(SqlCollection<SqlColumn> columns, ColumnInfo[] columnInfos)
		{
			return null;
		}
		/// <summary>
		/// GetUpdateStatement
		/// </summary>
		protected internal override string AC(SqlCollection<SqlColumn> columns)
		{
			return null;
		}
	}
}
