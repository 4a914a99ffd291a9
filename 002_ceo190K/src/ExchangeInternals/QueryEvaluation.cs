using System;
using EvdeFen.Sql;
using ODataProvider;

namespace ceo190K {
	/// <summary>
	/// Says which parts of a SELECT the service takes (the SQLCapabilityCriteria of a schema, Q the
	/// default): UF asks, part by part, Ub for each select list item, Uq for the WHERE as a whole
	/// and Uh for it, Ul for each GROUP BY item, Un for each ORDER BY item, Uw for the LIMIT and Ud
	/// for the OFFSET; what a part refuses is left to the engine (the answer is then partial, or
	/// none when set with f). By default every part is taken.
	/// </summary>
	internal class QueryEvaluatorBase : IQueryEvaluation {
		public static readonly QueryEvaluatorBase Q = new QueryEvaluatorBase();
		protected internal IDataConnection U;
		/// <summary>Whether the LIMIT and the ORDER BY are taken.</summary>
		protected internal bool w = true;
		protected internal bool bby = true;
		private SQLQuery query;
		private ResultInfo forced = ResultInfo.Complete;
		private bool set = false;
		private Result result;

		public IDataConnection GetConnection() { return U; }
		public void SetConnection(IDataConnection connection) { U = connection; }

		public IQueryEvaluationResult CanExecute(SQLQuery sqlQuery) {
			query = sqlQuery;
			SqlQueryStatement select = sqlQuery.GetQuery().GetSelect();
			if (select == null) {
				return new QueryEvaluationResult(sqlQuery);
			}
			return UF(select);
		}

		/// <summary>Sets the answer whatever the parts say.</summary>
		protected internal void f(ResultInfo info) {
			forced = info;
			set = true;
		}

		protected internal virtual IQueryEvaluationResult UF(SqlQueryStatement statement) {
			result = new Result(query);
			if (statement.GetColumns() != null) {
				foreach (SqlColumn column in statement.GetColumns()) {
					if (!Ub(column)) result.Refuse(OperationRank.SelectListItem, column);
				}
			}
			SqlConditionNode criteria = statement.GetCriteria();
			if (!Uq(criteria) || (criteria != null && !Uh(criteria))) {
				result.Refuse(OperationRank.Where, criteria);
			}
			if (statement.GetGroupBy() != null) {
				foreach (SqlExpression item in statement.GetGroupBy()) {
					if (!Ul(item)) result.Refuse(OperationRank.Grouping, item);
				}
			}
			if (statement.GetOrderBy() != null) {
				foreach (SqlOrderSpec order in statement.GetOrderBy()) {
					if (!Un(order)) result.Refuse(OperationRank.OrderBy, order);
				}
			}
			if (statement.GetLimitExpr() != null && !Uw(statement.GetLimitExpr())) {
				result.Refuse(OperationRank.Limit, statement.GetLimitExpr());
			}
			if (statement.GetOffsetExpr() != null && !Ud(statement.GetOffsetExpr())) {
				result.Refuse(OperationRank.Offset, statement.GetOffsetExpr());
			}
			if (set) {
				result.info = forced;
			}
			return result;
		}

		protected internal virtual bool Ub(SqlColumn column) { return true; }
		protected internal virtual bool Ul(SqlExpression expression) { return true; }
		protected internal virtual bool Uq(SqlConditionNode condition) { return true; }
		protected internal virtual bool Ud(SqlExpression expression) { return true; }
		protected internal virtual bool Uw(SqlExpression expression) { return w; }
		protected internal virtual bool Uh(SqlExpression expression) { return true; }
		protected internal virtual bool Un(SqlOrderSpec orderSpec) { return bby; }

		private sealed class Result : QueryEvaluationResult {
			internal ResultInfo info = ResultInfo.Complete;

			public Result(SQLQuery query) : base(query) { }

			internal void Refuse(OperationRank rank, object element) {
				info = ResultInfo.Partial;
				GetUnsupportedElements().Add(element);
				ValueList<object> elements;
				if (!GetUnsupportedOperations().TryGetValue(rank, out elements)) {
					elements = new ValueList<object>();
					GetUnsupportedOperations()[rank] = elements;
				}
				elements.Add(element);
			}

			public override ResultInfo GetResultInfo() { return info; }
		}
	}
}
