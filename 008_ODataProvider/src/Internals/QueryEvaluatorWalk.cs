using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The walk of the query evaluation over a SELECT: each AND-ed condition of the WHERE clause
	/// (CanPushCriteria; an IN list also IsListExpressionSupported and not RejectListExpression),
	/// each ORDER BY item (IsOrderSpecSupported) and each computed select item (not
	/// RejectGeneralExpression) the data access can't run itself is listed as unsupported under its
	/// rank (i), and the answer is then Partial: the engine does those parts on the rows. The hooks
	/// here accept everything, so a plain evaluation answers Complete.
	/// </summary>
	internal partial class QueryEvaluatorBase
	{
		/// <summary>The query being evaluated.</summary>
		protected internal SQLQuery bdl;

		private EvaluationResult result;

		/// <summary>The connection the evaluation asks.</summary>
		protected internal IDataConnection bdk { get { return this.connection; } }

		private IQueryEvaluationResult Walk(SQLQuery query)
		{
			this.bdl = query;
			this.result = new EvaluationResult(query);
			SqlQueryStatement statement = (query == null || query.GetQuery() == null) ? null : query.GetQuery().GetSelect();
			if (statement == null) return this.result;
			return this.Evaluate(statement);
		}

		protected internal virtual IQueryEvaluationResult EvaluateStatement(SqlQueryStatement statement)
		{
			if (statement.GetColumns() != null)
			{
				foreach (SqlColumn column in statement.GetColumns())
				{
					if (column is SqlFormulaColumn && this.RejectGeneralExpression(column)) this.i(column, OperationRank.SelectListItem);
				}
			}
			this.WalkCriteria(statement.GetCriteria());
			if (statement.GetOrderBy() != null)
			{
				foreach (SqlOrderSpec orderSpec in statement.GetOrderBy())
				{
					if (!this.IsOrderSpecSupported(orderSpec)) this.i(orderSpec, OperationRank.OrderBy);
				}
			}
			return this.result;
		}

		private void WalkCriteria(SqlExpression condition)
		{
			if (condition == null) return;
			SqlCondition logical = condition as SqlCondition;
			if (logical != null && logical.GetLogicOp() == SqlLogicalOperator.And)
			{
				this.WalkCriteria(logical.GetLeft());
				this.WalkCriteria(logical.GetRight());
				return;
			}
			SqlCriteria criteria = condition as SqlCriteria;
			if (criteria != null && criteria.GetRight() is SqlExpressionList
				&& (!this.IsListExpressionSupported(criteria.GetRight()) || this.RejectListExpression(criteria.GetRight())))
			{
				this.i(condition);
				return;
			}
			// CanPushCriteria may list the condition itself (i) and still answer true.
			if (!this.CanPushCriteria(condition) && !this.result.GetUnsupportedElements().Contains(condition)) this.i(condition);
		}

		/// <summary>Lists a condition of the WHERE clause as one the engine evaluates on the rows.</summary>
		protected internal void i(SqlExpression element)
		{
			this.i(element, OperationRank.Where);
		}

		private void i(object element, OperationRank rank)
		{
			if (this.result == null) return;
			if (!this.result.GetUnsupportedElements().Contains(element)) this.result.GetUnsupportedElements().Add(element);
			ValueList<object> elements;
			if (!this.result.GetUnsupportedOperations().TryGetValue(rank, out elements))
			{
				elements = new ValueList<object>();
				this.result.GetUnsupportedOperations()[rank] = elements;
			}
			elements.Add(element);
			this.result.SetResultInfo(ResultInfo.Partial);
		}

		/// <summary>Sets what the answer is (Complete, Partial, None).</summary>
		protected internal void N(ResultInfo info)
		{
			if (this.result != null) this.result.SetResultInfo(info);
		}

		protected internal virtual bool IsOrderSpecSupported(SqlOrderSpec orderSpec) { return this.ValidateOrderSpec(orderSpec); }

		protected internal virtual bool RejectGeneralExpression(SqlExpression expression) { return false; }

		protected internal virtual bool IsListExpressionSupported(SqlExpression expression) { return true; }

		protected internal virtual bool RejectListExpression(SqlExpression expression) { return false; }

		protected internal virtual bool CanPushCriteria(SqlExpression expression) { return true; }
	}

	/// <summary>The answer of a query evaluation whose kind (Complete, Partial, None) the walk sets.</summary>
	internal sealed class EvaluationResult : QueryEvaluationResult
	{
		private ResultInfo info = ResultInfo.Complete;

		public EvaluationResult(SQLQuery query) : base(query)
		{
		}

		public void SetResultInfo(ResultInfo value) { this.info = value; }

		public override ResultInfo GetResultInfo() { return this.info; }
	}
}

namespace ODataProvider
{
	internal static partial class ColumnProvider
	{
		/// <summary>The columns of a table of the connection, to be found by name.</summary>
		public static ColumnResolver V(EvdeFen.Sql.IDataConnection connection, string tableName)
		{
			return new ColumnResolver(connection.GetColumns(null, null, tableName));
		}
	}
}

namespace ODataProvider
{
	/// <summary>
	/// Makes the columns of a table from its schema rows (ColumnName, DataType or TypeName,
	/// ColumnSize or Length): one column a row, in the rows' order.
	/// </summary>
	internal sealed class ColumnInfoBuilder
	{
		public ColumnInfoBuilder(SharePointConnection2 connection, object options)
		{
		}

		/// <summary>The columns of the rows under the table's name (the flag the caller passes changes nothing here).</summary>
		public EvdeFen.Sql.ColumnInfo[] O(string tableName, ValueList<BuilderState> rows, bool flag)
		{
			EvdeFen.Sql.ColumnInfo[] columns = new EvdeFen.Sql.ColumnInfo[rows.Count];
			for (int i = 0; i < rows.Count; i++)
			{
				BuilderState row = rows[i];
				string name = row.GetValue("ColumnName") ?? row.GetValue("BaseColumnName");
				int dataType = TypeNameMapper.Code(row.GetValue("DataType") ?? row.GetValue("TypeName"));
				int size = StringHelper.ToInt(row.GetValue("ColumnSize") ?? row.GetValue("Length"), 2000);
				columns[i] = new EvdeFen.Sql.ColumnInfo(tableName, tableName, name, name, dataType, size);
			}
			return columns;
		}
	}
}
