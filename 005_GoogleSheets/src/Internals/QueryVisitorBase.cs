using EvdeFen.Sql;
using ODataProvider;

namespace GoogleSheets {
	/// <summary>
	/// Decides what of a query the service can run (QueryEvaluatorBase): a SELECT's WHERE, ORDER BY
	/// items and select-list columns are offered to the subclass (AcceptsExpression, AcceptsOrderSpec,
	/// AcceptsColumn); what it refuses is noted with its rank (p) and left to be done after the
	/// request. Other statements run as they are.
	/// </summary>
	internal abstract class QueryVisitorBase : IQueryEvaluation {
		/// <summary>The connection whose tables the query reads.</summary>
		protected internal IDataConnection bbr;

		private Evaluation current;

		public IDataConnection GetConnection() { return bbr; }
		public void SetConnection(IDataConnection connection) { bbr = connection; }

		public virtual IQueryEvaluationResult CanExecute(SQLQuery query) {
			SqlQueryStatement select = query.GetQuery() == null ? null : query.GetQuery().GetStatement() as SqlQueryStatement;
			current = new Evaluation(query);
			return select == null ? current : BuildSelect(select);
		}

		protected internal virtual IQueryEvaluationResult BuildSelect(SqlQueryStatement statement) {
			if (statement.GetCriteria() != null && !AcceptsExpression(statement.GetCriteria())) p(statement.GetCriteria(), OperationRank.Where);
			if (statement.GetOrderBy() != null) foreach (SqlOrderSpec spec in statement.GetOrderBy()) if (!AcceptsOrderSpec(spec)) p(spec, OperationRank.OrderBy);
			if (statement.GetColumns() != null) foreach (SqlColumn column in statement.GetColumns()) if (!AcceptsColumn(column)) p(column, OperationRank.SelectListItem);
			return current;
		}

		protected internal abstract bool AcceptsExpression(SqlExpression expression);

		/// <summary>An ORDER BY item on a plain column.</summary>
		protected internal virtual bool AcceptsOrderSpec(SqlOrderSpec orderSpec) { return orderSpec.GetExpr() is SqlColumn && !(orderSpec.GetExpr() is SqlFormulaColumn); }

		/// <summary>A plain column (no formula).</summary>
		protected internal virtual bool AcceptsColumn(SqlColumn column) { return !(column is SqlFormulaColumn); }

		/// <summary>Notes an element the service cannot run, under its rank.</summary>
		protected internal void p(object element, OperationRank rank) {
			ValueList<object> elements;
			if (!current.GetUnsupportedOperations().TryGetValue(rank, out elements)) current.GetUnsupportedOperations()[rank] = elements = new ValueList<object>();
			if (!elements.Contains(element)) elements.Add(element);
			if (!current.GetUnsupportedElements().Contains(element)) current.GetUnsupportedElements().Add(element);
		}

		/// <summary>Complete while nothing is noted, else partial.</summary>
		private sealed class Evaluation : QueryEvaluationResult {
			public Evaluation(SQLQuery query) : base(query) { }
			public override ResultInfo GetResultInfo() { return GetUnsupportedElements().Count == 0 ? ResultInfo.Complete : ResultInfo.Partial; }
		}
	}
}
