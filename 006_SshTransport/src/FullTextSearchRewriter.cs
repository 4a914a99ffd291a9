/*
 * Rewrites a query condition whose left side is a SEARCH formula column with at least two
 * parameters into a MATCH formula column, adding a search-mode clause as an extra string
 * parameter. The clause comes from the FullTextSearchMode connection property. The new criteria
 * keeps the original operator and right side and passes "PREDICT TRUE" as its third argument. Any
 * other condition goes to the base rewriter unchanged.
 */
using EvdeFen.Sql;
using System;

namespace SshTransport
{
	internal sealed class FullTextSearchRewriter : SqlRewriterBase
	{
		protected internal override SqlConditionNode RewriteCondition(SqlCriteria criteria)
		{
			if (criteria.GetLeft() is SqlFormulaColumn)
			{
				SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn)criteria.GetLeft();
				if (SecurityHelpers.MatchesWildcard("SEARCH", sqlFormulaColumn.GetColumnName()))
				{
					SqlCollection<SqlExpression> expressions = sqlFormulaColumn.GetParameters();
					// With fewer than two parameters the condition falls through to the base
					// rewrite untouched.
					if (expressions.Size() >= 2)
					{
						string text = GetSearchModeClause(q.GetConnectionProperty("FullTextSearchMode"));
						SqlCollection<SqlExpression> sqlCollection = new SqlCollection<SqlExpression>();
						// The original parameters are copied into a new collection so the mode
						// string can follow them; with mode BOOLEAN, SEARCH(col, 'x') becomes
						// MATCH(col, 'x', 'IN BOOLEAN MODE').
						sqlCollection.AddAll(expressions);
						sqlCollection.Add(new SqlValueExpression(new SqlValue(EvdeFen.Sql.SqlValueType.STRING, text)));
						SqlFormulaColumn left = new SqlFormulaColumn("MATCH", sqlCollection);
						return new SqlCriteria(left, criteria.GetOperator(), "PREDICT TRUE", criteria.GetRight());
					}
				}
			}
			return base.RewriteCondition(criteria);
		}

		private static string GetSearchModeClause(string mode)
		{
			string result = "IN NATURAL LANGUAGE MODE";
			string result2 = "IN BOOLEAN MODE";
			string result3;
			// NATURAL is tested before BOOLEAN. A null or empty mode falls back to natural
			// language mode, and any other value throws with the mode in the message.
			if (SecurityHelpers.MatchesWildcard("NATURAL", mode))
			{
				result3 = result;
			}
			else if (SecurityHelpers.MatchesWildcard("BOOLEAN", mode))
			{
				result3 = result2;
			}
			else
			{
				if (SecurityHelpers.IsNullOrEmpty(mode))
				{
					result3 = result;
					return result3;
				}
				string format = "Unrecognized full text search mode was found: [{0}].";
				string[] arg = new string[]
				{
					mode
				};
				throw new Exception(SecurityHelpers.FormatTemplate(format, arg));
			}
			return result3;
		}
	}
}
