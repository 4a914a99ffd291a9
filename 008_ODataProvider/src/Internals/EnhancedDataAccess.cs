using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The enhanced SQL layer over the data access (SupportEnhancedSQL): a SELECT of the site's
	/// tables that has a join, GROUP BY, HAVING, DISTINCT, an aggregate or a computed or aliased
	/// item, or an ORDER BY that its query evaluation answers Partial for, runs in memory (the
	/// engine's SqlMemoryQuery) over each table read below as SELECT * (one table with its WHERE,
	/// which the CAML carries as far as it can and the data access applies whole: a Partial answer
	/// for the WHERE alone changes no row, so a query without an ORDER BY is not evaluated, as the
	/// lists' evaluation reads the list's columns for each condition). Other statements and the
	/// sys_ tables go on unchanged.
	/// </summary>
	internal sealed class EnhancedDataAccess : ProxyIDataAccess
	{
		public EnhancedDataAccess(SharePointConnection2 connection, IDataAccess next) : base(connection, next)
		{
		}

		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior)
		{
			SqlQueryStatement select = query.GetQuery() == null ? null : query.GetQuery().GetSelect();
			if (!(select is SqlSelectStatement) || select.GetTable() == null || select.GetTable().GetName() == null
				|| ColumnInfoFactory.W(select.GetTable().GetName()).StartsWith("sys_", StringComparison.OrdinalIgnoreCase)
				|| (!SqlMemoryQuery.IsEnhanced(select) && (select.GetOrderBy() == null || select.GetOrderBy().Size() == 0
					|| ((SharePointConnection2)connection).CreateQueryEvaluation().CanExecute(query).GetResultInfo() != ResultInfo.Partial)))
			{
				return base.ExecuteQuery(query, parameters, behavior);
			}
			return new SqlMemoryQuery(next, true, true).ExecuteQuery(query, parameters, behavior);
		}
	}
}
