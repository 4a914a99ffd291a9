/*
 * Rewrites literal values in the criteria and columns clauses into numbered parameters. Each
 * non-parameter value becomes "@" followed by the parameter list size plus one, and the new
 * expression is appended to that list; with two parameters already present, the next one is "@3".
 * Expression lists are rewritten in place. A general column is replaced only if its value
 * expression actually changed.
 */
using System;
using EvdeFen;
using EvdeFen.Sql;

namespace ODataProvider {
/// <summary>
/// Collect values in query criteria and output SQLQuery with parameterized value exprs.
/// </summary>
internal class ParameterizingModifier : SqlModifier {
	protected override SqlExpression Visit(SqlExpression expr) {
		if ((_clause == CLAUSE_TYPE.CRITERIA || _clause == CLAUSE_TYPE.COLUMNS)) {
			if (expr is SqlValueExpression) {
				SqlValueExpression r = (SqlValueExpression)expr;
				if (!r.IsParameter()) {
					String r1 = "@" + (_statement.GetParameterList().Size() + 1);
					var r2 = new SqlValueExpression(r1, r.Evaluate());
					_statement.GetParameterList().Add(r2);
					return r2;
				}
			} else if (expr is SqlExpressionList) {
				var n = ((SqlExpressionList)expr).GetExprList();
				for (var n1 = 0; n1 < n.Length; ++n1) {
					var r = n[n1];
					n[n1] = Visit(r);
				}
				return expr;
			}
		}
		return base.Visit(expr);
	}
	protected override SqlColumn Visit(SqlColumn expr) {
		if (_clause == CLAUSE_TYPE.COLUMNS) {
			if (expr is SqlGeneralColumn) {
				var r = (SqlGeneralColumn)expr;
				if (r.GetValueExpr() != null) {
					var r1 = Visit(r.GetValueExpr());
					if (r1 != r.GetValueExpr()) {
						return new SqlGeneralColumn(r.GetColumnName(), r1);
					}
				}
			}
		}
		return base.Visit(expr);
	}
	protected override SqlConditionNode Visit(SqlConditionNode expr) {
		if (expr is SqlCriteria) {
			var r = (SqlCriteria)expr;
			// IS and IS NOT comparisons are returned untouched, so their operands are never
			// parameterized.
			if (ComparisonType.IS == r.GetOperator() || ComparisonType.IS_NOT == r.GetOperator()) {
				return expr;
			}
		}
		return base.Visit(expr);
	}
	} // ParameterizingModifier
}
