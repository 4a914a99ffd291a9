using System;
using EvdeFen.Sql;

namespace GoogleSheets {
	/// <summary>
	/// The enhanced SQL layer at the head of the data-access chain (SupportEnhancedSQL, on by
	/// default; sys_sqlinfo's SUPPORTSENHANCEDSQL looks for it): the requests below carry only a
	/// part of a SELECT (a sheet's values request reads the whole sheet; a script table takes the
	/// WHERE's column = value pairs as its inputs), so a SELECT runs in memory (the engine's
	/// SqlMemoryQuery): each table is read below as SELECT * (one table with its WHERE), and the
	/// joins, WHERE, GROUP BY and aggregates, HAVING, select list, DISTINCT, ORDER BY, OFFSET and
	/// LIMIT are applied to the rows. Unions, the metadata tables and the other statements go on
	/// unchanged.
	/// </summary>
	internal class EnhancedDataAccess : ProxyIDataAccess {
		public EnhancedDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }

		public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior) {
			SqlSelectStatement select = sqlQuery.GetQuery().GetSelect() as SqlSelectStatement;
			if (select == null || select.GetTableName() == null || select.GetTableName().StartsWith("sys_", StringComparison.OrdinalIgnoreCase))
				return base.ExecuteQuery(sqlQuery, parameters, behavior);
			return new SqlMemoryQuery(next, true, false).ExecuteQuery(sqlQuery, parameters, behavior);
		}
	}
}
