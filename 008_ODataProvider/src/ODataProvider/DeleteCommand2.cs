/*
 * Handles DELETE statements for the DataCommand pipeline. It rejects them when the capability
 * check fails, returns 0 rows early for a DELETE with no criteria when SupportDeleteAll is off,
 * and supplies the source table and SQL text the base class uses. Av and GetSourceTable report a
 * DELETE that carries a nested select. Uy builds a DELETE whose select reads the given columns
 * from a companion #Temp table, and AC builds a bare DELETE FROM. AS enables bulk mode from the
 * statement text and the batch mode setting.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// DeleteOperation
	/// </summary>
	internal sealed class DeleteCommand2 : DataCommand
	{
		/// <summary>
		/// Compile
		/// </summary>
		protected internal override void ValidateProvider()
		{
			base.ValidateProvider();
			// The capability test only applies when t actually holds a DELETE; other statements
			// pass even if DELETE is not allowed.
			if (r && !azl.NF(ProviderCapability.DELETE) && t.GetDelete() != null)
			{
				throw ErrorFactory2.Create("DeleteStatement", "The provider does not allow the {0} operation.", "DELETE");
			}
		}
		/// <summary>
		/// Execute
		/// </summary>
		protected internal override int UR(IDataMetadata metadata, SqlStatement statement)
		{
			// A DELETE with no criteria returns 0 affected rows without reaching the base
			// execution when SupportDeleteAll is set off; unset, it runs.
			if (t.GetStatement().GetCriteria() == null && ConfigAccess.v.GetConfigAsBoolean(DbOptions.SupportDeleteAll, true) == false)
			{
				return 0;
			}
			return base.UR(metadata, statement);
		}
		/// <summary>
		/// HandleSelectInUpdateOrDelete
		/// </summary>
		protected internal override bool Av()
		{
			// All three links must be non-null, so a DELETE without a nested select reports false.
			return t != null && t.GetDelete() != null && t.GetDelete().GetSelect() != null;
		}
		/// <summary>
		/// GetSelectTable
		/// </summary>
		protected internal override SqlTable GetSourceTable()
		{
			if (t != null && t.GetDelete() != null && t.GetDelete().GetSelect() != null)
			{
				return t.GetDelete().GetSelect().GetTable();
			}
			return null;
		}
		/// <summary>
		/// GetSelectStatement
		/// </summary>
		protected internal override string Uy(SqlCollection<SqlColumn> columns, ColumnInfo[] columnInfos)
		{
			SqlCollection<SqlColumn> keyColumns = new SqlCollection<SqlColumn>();
			// Each entry of columnInfos becomes one selected column, keeping its order.
			foreach (ColumnInfo info in columnInfos)
			{
				keyColumns.Add(new SqlGeneralColumn(info.GetColumnName()));
			}
			SqlSelectStatement  select = new SqlSelectStatement ();
			// The temp table shares E's catalog and schema and appends #Temp to the name: for
			// table Orders it reads Orders#Temp.
			select.SetTable(new SqlTable(E.GetCatalog(), E.GetSchema(), E.GetName() + "#Temp"));
			select.SetColumns(keyColumns);
			SqlDeleteStatement delete = new SqlDeleteStatement();
			delete.SetTable(E);
			delete.SetSelect(select);
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetStatement(delete);
			return builder.Build();
		}
		protected internal override string AC(SqlCollection<SqlColumn> columns)
		{
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			string tableName = builder.BuildTable(E);
			CamlStringBuilder sql = new CamlStringBuilder();
			// No WHERE clause is added, so the text addresses every row of E.
			sql.vQ("DELETE FROM ").vQ(tableName);
			return sql.ToString();
		}
		/// <summary>
		/// UseBulkOperation
		/// </summary>
		protected internal override bool AS()
		{
			// True only when azl.Nc's text for the statement contains BULK_DELETE and
			// BatchOperationMode is not General. Both tests ignore case, so a mode of general also
			// turns bulk off.
			return StringHelper.ContainsIgnoreCase(azl.Nc(t.GetStatement()), "BULK_DELETE") && !StringHelper.EqualsIgnoreCase("General", azl.NU(DbOptions.BatchOperationMode));
		}
	}
}
