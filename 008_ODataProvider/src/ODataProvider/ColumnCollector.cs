/*
 * Walks a condition tree and gathers the plain columns it refers to into one list. The walk
 * descends through nested selects, unions, joins, subqueries, operations, formula parameters and
 * expression lists. CollectColumns seeds the walk. HandleCondition, HandleExpression,
 * HandleSelect, HandleTable and AddColumn then call one another recursively, all appending to the
 * same list. Only SqlGeneralColumn instances are ever added; formula, subquery and operation
 * columns are broken into their parts instead. The list keeps visiting order, and nothing here
 * removes a column that is reached twice.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// Description: GetColumnsRefferedInExpression
	/// </summary>
	internal sealed class ColumnCollector
	{
		/// <summary>
		/// GetAllColumns
		/// </summary>
		public static ValueList<SqlColumn> CollectColumns(SqlConditionNode condition)
		{
			// Each call starts a new list, so results from separate calls never mix.
			ValueList<SqlColumn> columns = new ValueList<SqlColumn>();
			HandleCondition(columns, condition);
			return columns;
		}
		/// <summary>
		/// addColumn
		/// </summary>
		private static void AddColumn(ValueList<SqlColumn> columns, SqlColumn column)
		{
			// A formula column contributes its arguments, not itself: a formula over columns A and
			// B adds A and B.
			if (column is SqlFormulaColumn)
			{
				foreach (SqlExpression parameter in ((SqlFormulaColumn)column).GetParameters())
				{
					HandleExpression(columns, parameter);
				}
			}
			else
			{
				// Subquery and operation columns are expanded through their single expression
				// rather than added.
				if (column is SqlSubQueryColumn || column is SqlOperationColumn)
				{
					HandleExpression(columns, column.GetExpr());
				}
				else
				{
					// Any column type not matched by these tests is dropped without error.
					if (column is SqlGeneralColumn)
					{
						columns.Add(column);
					}
				}
			}
		}
		/// <summary>
		/// HandleTable
		/// </summary>
		private static void HandleTable(ValueList<SqlColumn> columns, SqlTable table)
		{
			// The table's own query is walked before its join, so its columns come first in the
			// list.
			HandleSelect(columns, table.GetQuery());
			SqlJoin join = table.GetJoin();
			// The join condition, the joined table and the table-valued function column are
			// visited only when a join exists.
			if (join != null)
			{
				HandleCondition(columns, join.GetCondition());
				HandleTable(columns, join.GetTable());
				AddColumn(columns, table.GetTableValueFunction());
			}
		}
		/// <summary>
		/// handleSelect
		/// </summary>
		private static void HandleSelect(ValueList<SqlColumn> columns, SqlQueryStatement query)
		{
			// For a union, the left side is walked before the right side, recursively for chained
			// unions.
			if (query is SqlSelectUnionStatement)
			{
				SqlSelectUnionStatement union = (SqlSelectUnionStatement)query;
				HandleSelect(columns, union.GetLeft());
				HandleSelect(columns, union.GetRight());
			}
			else
			{
				if (query is SqlSelectStatement)
				{
					SqlSelectStatement select = (SqlSelectStatement)query;
					foreach (SqlColumn column in select.GetColumns())
					{
						AddColumn(columns, column);
					}
					// Order within a select is fixed: output columns first, then criteria, then
					// each table.
					HandleCondition(columns, select.GetCriteria());
					foreach (SqlTable table in select.GetTables())
					{
						HandleTable(columns, table);
					}
				}
			}
		}
		/// <summary>
		/// handleExpression
		/// </summary>
		private static void HandleExpression(ValueList<SqlColumn> columns, SqlExpression expression)
		{
			// Expressions are dispatched by runtime type. A null expression, or any type not
			// listed, fails every test and adds nothing.
			if (expression is SqlColumn)
			{
				AddColumn(columns, (SqlColumn)expression);
			}
			else
			{
				if (expression is SqlSubQueryExpression)
				{
					HandleSelect(columns, ((SqlSubQueryExpression)expression).GetQuery());
				}
				else
				{
					if (expression is SqlOperationExpression)
					{
						HandleExpression(columns, ((SqlOperationExpression)expression).GetLeft());
						HandleExpression(columns, ((SqlOperationExpression)expression).GetRight());
					}
					else
					{
						if (expression is SqlConditionNode)
						{
							HandleCondition(columns, (SqlConditionNode)expression);
						}
						else
						{
							if (expression is SqlExpressionList)
							{
								foreach (SqlExpression item in ((SqlExpressionList)expression).GetExprList())
								{
									HandleExpression(columns, item);
								}
							}
						}
					}
				}
			}
		}
		/// <summary>
		/// handleCondition
		/// </summary>
		private static void HandleCondition(ValueList<SqlColumn> columns, SqlConditionNode condition)
		{
			if (condition is SqlCondition)
			{
				SqlCondition simple = (SqlCondition)condition;
				HandleExpression(columns, simple.GetLeft());
				HandleExpression(columns, simple.GetRight());
			}
			else
			{
				if (condition is SqlConditionNot)
				{
					SqlConditionNot not = (SqlConditionNot)condition;
					// The negated condition is routed through HandleExpression, which reaches
					// HandleCondition through the SqlConditionNode branch.
					HandleExpression(columns, not.GetCondition());
				}
				else
				{
					if (condition is SqlConditionExists)
					{
						SqlConditionExists exists = (SqlConditionExists)condition;
						HandleSelect(columns, exists.GetSubQuery());
					}
					else
					{
						if (condition is SqlConditionInSelect)
						{
							SqlConditionInSelect inSelect = (SqlConditionInSelect)condition;
							HandleExpression(columns, inSelect.GetLeft());
							SqlExpression right = inSelect.GetRight();
							// An IN with no right side contributes only its left expression. A
							// non-null right side is expected to be a SqlSubQueryExpression
							// because of the cast.
							if (right != null)
							{
								HandleSelect(columns, ((SqlSubQueryExpression)right).GetQuery());
							}
						}
						else
						{
							if (condition is SqlCriteria)
							{
								SqlCriteria criteria = (SqlCriteria)condition;
								// When the left side is null, the right side is skipped as well,
								// but the escape expression is still walked.
								if (criteria.GetLeft() != null)
								{
									HandleExpression(columns, criteria.GetLeft());
									// With the custom operator PREDICT TRUE, compared ignoring
									// case, only the left side is collected.
									if (!StringHelper.EqualsIgnoreCase("PREDICT TRUE", criteria.GetCustomOp()))
									{
										HandleExpression(columns, criteria.GetRight());
									}
								}
								HandleExpression(columns, criteria.GetEscape());
							}
						}
					}
				}
			}
		}
	}
}
