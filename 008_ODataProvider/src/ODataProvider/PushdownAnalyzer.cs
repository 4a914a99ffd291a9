/*
 * Decides how much of a SQL statement can be pushed down to the data source. LoadEvaluation takes
 * an evaluation result and files each unsupported element under an OperationRank in the
 * unsupported map. Loose elements are classified by GetRank, which searches the statement's WHERE,
 * HAVING, joins, select list, ORDER BY and GROUP BY with FindMatch. UpdatePushdownLevel then
 * lowers pushdownLevel to the lowest rank found. GetSupportLevel and the Can* queries compare a
 * rank with that level. ExecuteQuery tries a direct strategy, then a fallback strategy, then, when
 * an evaluation was loaded, a translated statement from the builder StatementBuilder.Create picks
 * for the same level.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	internal partial class PushdownAnalyzer
	{
		public PushdownAnalyzer(SqlStatement sqlStatement)
		{
			this.statement = sqlStatement;
		}

		internal void LoadEvaluation(IQueryEvaluationResult queryEvaluation, bool forceWhere)
		{
			this.unsupported = queryEvaluation.GetUnsupportedOperations();
			ValueList<object> extraElements = queryEvaluation.GetUnsupportedElements();
			this.resultInfo = queryEvaluation.GetResultInfo();
			this.executionTips = queryEvaluation.GetExecutionTips();
			// A null unsupported-operations result means there is no evaluation; hasEvaluation
			// gates Reclassify, the Limit path in CanLimit and the translated strategy in
			// ExecuteQuery.
			this.hasEvaluation = this.unsupported != null;
			if (!this.hasEvaluation)
			{
				this.unsupported = new KeyValueMap<OperationRank, ValueList<object>>();
				// partial is false for ResultInfo.None and for ResultInfo.Partial without extra
				// elements, and true otherwise. When it is false the WHERE clause is forced to
				// count as unsupported; when true, an empty list is passed to O under
				// OperationRank.Offset.
				bool partial = this.resultInfo != ResultInfo.None && (this.resultInfo != ResultInfo.Partial || extraElements != null);
				if (!partial)
				{
					forceWhere = true;
				}
				else
				{
					this.unsupported.O(OperationRank.Offset, new ValueList<object>());
				}
			}
			// A forced WHERE is represented by the single Placeholder.E element, which GetRank
			// maps straight back to Where; an existing Where entry is left as it is.
			if (forceWhere && !this.unsupported.ContainsKey(OperationRank.Where))
			{
				ValueList<object> whereElements = new ValueList<object>();
				whereElements.Add(Placeholder.E);
				this.unsupported.O(OperationRank.Where, whereElements);
			}
			this.AddElements(extraElements);
			if (this.hasEvaluation)
			{
				// Elements the evaluation listed as select-list or HAVING problems are rechecked,
				// since they may really belong to a lower rank.
				this.Reclassify(OperationRank.SelectListItem);
				this.Reclassify(OperationRank.Having);
			}
			// Runs last so the level reflects every rank filed above.
			this.UpdatePushdownLevel();
		}

		private void AddElements(ValueList<object> extraCheckElements)
		{
			if (extraCheckElements != null)
			{
				using (ItemEnumerator<object> enumerator = extraCheckElements.b())
				{
					while (enumerator.MoveNext())
					{
						object element = enumerator.Current;
						OperationRank rank = this.GetRank(element);
						this.AddUnsupported(element, rank);
					}
				}
			}
		}

		/// <summary>
		/// Appends to the list already filed for the rank; when there is none, it creates a new
		/// list and passes it to O first.
		/// </summary>
		protected void AddUnsupported(object anElement, OperationRank rank)
		{
			ValueList<object> elements = this.GetRankElements(rank);
			if (elements == null)
			{
				elements = new ValueList<object>();
				this.unsupported.O(rank, elements);
			}
			elements.Add(anElement);
		}

		private void UpdatePushdownLevel()
		{
			// Starts at Full and keeps the smallest rank seen. The field itself is only lowered,
			// never raised, so repeated loads can only narrow the pushdown.
			OperationRank lowest = OperationRank.Full;
			using (IEnumerator<OperationRank> enumerator = this.unsupported.d().GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					OperationRank current = enumerator.Current;
					if (lowest.CompareTo(current) > 0)
					{
						lowest = current;
					}
				}
			}
			if (this.pushdownLevel.CompareTo(lowest) > 0)
			{
				this.pushdownLevel = lowest;
			}
		}

		/// <summary>
		/// Checks run in a fixed order and the first hit wins, so an expression used both in WHERE
		/// and in the select list ranks Where. A Direct match maps to the clause's own rank, an
		/// Aggregate match maps to Grouping, and an element found nowhere ranks None.
		/// </summary>
		private OperationRank GetRank(object anElement)
		{
			MatchResult match;
			if (anElement == Placeholder.E)
			{
				return OperationRank.Where;
			}
			// Elements inside the WHERE criteria rank Where whatever the match kind.
			if (PushdownAnalyzer.FindMatch(this.statement.GetCriteria(), anElement) != MatchResult.None)
			{
				return OperationRank.Where;
			}
			if (this.statement is SqlSelectStatement)
			{
				match = PushdownAnalyzer.FindMatch(((SqlSelectStatement)this.statement).GetHavingClause(), anElement);
				if (match != MatchResult.None)
				{
					return match == MatchResult.Direct ? OperationRank.Having : OperationRank.Grouping;
				}
			}
			// Subquery, exists and in-select types rank SubSelect by type alone.
			if (anElement is SqlSubQueryExpression || anElement is SqlConditionExists || anElement is SqlConditionInSelect)
			{
				return OperationRank.SubSelect;
			}
			if (anElement is SqlJoin)
			{
				return OperationRank.Join;
			}
			SqlTable table = this.statement.GetTable();
			SqlJoin join = table.GetJoin();
			// Walks the join chain: each join's table may carry the next join, and the loop stops
			// when GetJoin gives null.
			while (join != null)
			{
				table = join.GetTable();
				if (PushdownAnalyzer.FindMatch(join.GetCondition(), anElement) != MatchResult.None)
				{
					return OperationRank.Join;
				}
				join = table.GetJoin();
			}
			// Operation expressions not found in WHERE, HAVING or a join condition rank None and
			// skip the select-list search below.
			if (anElement is SqlOperationExpression)
			{
				return OperationRank.None;
			}
			if (anElement is SqlExpression)
			{
				using (SqlCollectionEnum<SqlColumn> columns = this.statement.GetColumns().GetEnumerator())
				{
					while (columns.MoveNext())
					{
						SqlExpression column = columns.Current;
						match = PushdownAnalyzer.FindMatch(column, anElement);
						if (match != MatchResult.None)
						{
							return match == MatchResult.Direct ? OperationRank.SelectListItem : OperationRank.Grouping;
						}
					}
				}
			}
			if (anElement is SqlOrderSpec)
			{
				return OperationRank.OrderBy;
			}
			if (this.statement is SqlSelectStatement)
			{
				SqlSelectStatement select = (SqlSelectStatement)this.statement;
				// Limit and offset are recognized only by reference identity with the statement's
				// own expressions.
				if (anElement == select.GetLimitExpr())
				{
					return OperationRank.Limit;
				}
				if (anElement == select.GetOffsetExpr())
				{
					return OperationRank.Offset;
				}
				match = this.FindOrderMatch(select.GetOrderBy(), anElement);
				if (match != MatchResult.None)
				{
					return match == MatchResult.Direct ? OperationRank.OrderBy : OperationRank.Grouping;
				}
				SqlCollection<SqlExpression> groupBy = select.GetGroupBy();
				if (groupBy != null)
				{
					using (SqlCollectionEnum<SqlExpression> groups = groupBy.GetEnumerator())
					{
						while (groups.MoveNext())
						{
							if (PushdownAnalyzer.FindMatch(groups.Current, anElement) != MatchResult.None)
							{
								return OperationRank.Grouping;
							}
						}
					}
				}
			}
			if (this.statement is SqlSelectUnionStatement)
			{
				SqlSelectUnionStatement union = (SqlSelectUnionStatement)this.statement;
				if (anElement == union.GetLimitExpr())
				{
					return OperationRank.Limit;
				}
				if (anElement == union.GetOffsetExpr())
				{
					return OperationRank.Offset;
				}
				// Unions have no HAVING or GROUP BY here, so only limit, offset and order are
				// checked.
				match = this.FindOrderMatch(union.GetOrderBy(), anElement);
				if (match != MatchResult.None)
				{
					return match == MatchResult.Direct ? OperationRank.OrderBy : OperationRank.Grouping;
				}
			}
			return OperationRank.None;
		}

		/// <summary>
		/// Files an element again only under a strictly lower rank and never removes it from rank's
		/// list. Because the rank must be lower, the list being enumerated is never appended to
		/// during the loop.
		/// </summary>
		private void Reclassify(OperationRank rank)
		{
			ValueList<object> elements = this.unsupported.e(rank);
			if (elements != null)
			{
				using (ItemEnumerator<object> enumerator = elements.b())
				{
					while (enumerator.MoveNext())
					{
						object current = enumerator.Current;
						OperationRank operationRank = this.GetRank(current);
						if (rank.CompareTo(operationRank) > 0)
						{
							this.AddUnsupported(current, operationRank);
						}
					}
				}
			}
		}

		/// <summary>
		/// Gives the match kind for the first ORDER BY expression that contains the element; a null
		/// order list gives None.
		/// </summary>
		private MatchResult FindOrderMatch(SqlCollection<SqlOrderSpec> orderSpec, object anElement)
		{
			if (orderSpec != null)
			{
				using (SqlCollectionEnum<SqlOrderSpec> enumerator = orderSpec.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						SqlOrderSpec current = enumerator.Current;
						MatchResult match = PushdownAnalyzer.FindMatch(current.GetExpr(), anElement);
						if (match != MatchResult.None)
						{
							return match;
						}
					}
				}
			}
			return MatchResult.None;
		}

		private QueryExecutor Resolve(ExecutionStrategy resolver, ExecutionContext cancellationToken)
		{
			return resolver.i(cancellationToken);
		}

		private void Release(QueryExecutor dataSet)
		{
		}

		/// <summary>
		/// Ranks comparing below pushdownLevel are Full and ranks above it None. At the level
		/// itself the result is Partial only when a non-null list is filed for it, G() on it is
		/// positive, and the rank is neither Limit nor Offset.
		/// </summary>
		private SupportLevel GetSupportLevel(OperationRank rank)
		{
			if (this.pushdownLevel.CompareTo(rank) == 0)
			{
				ValueList<object> elements = this.GetRankElements(rank);
				if (elements == null)
				{
					return SupportLevel.None;
				}
				if (elements.G() <= 0 || rank == OperationRank.Limit || rank == OperationRank.Offset)
				{
					return SupportLevel.None;
				}
				return SupportLevel.Partial;
			}
			return (this.pushdownLevel.CompareTo(rank) > 0) ? SupportLevel.Full : SupportLevel.None;
		}

		/// <summary>
		/// Searches e's tree for anElement by reference. Conditions, criteria and operation
		/// expressions try left, then right; NOT looks inside its condition; a formula column
		/// checks its parameters. The first non-None result wins. A formula whose name NameHelper.a
		/// accepts reports itself, or any match inside it, as Aggregate; otherwise a match keeps
		/// the kind found where it occurred.
		/// </summary>
		public static MatchResult FindMatch(SqlExpression e, object anElement)
		{
			MatchResult match;
			if (e == null)
			{
				return MatchResult.None;
			}
			if (anElement == e)
			{
				bool aggregate = e is SqlFormulaColumn && NameHelper.a(((SqlFormulaColumn)e).GetColumnName());
				return aggregate ? MatchResult.Aggregate : MatchResult.Direct;
			}
			if (e is SqlCondition)
			{
				SqlCondition condition = (SqlCondition)e;
				match = PushdownAnalyzer.FindMatch(condition.GetLeft(), anElement);
				if (match != MatchResult.None)
				{
					return match;
				}
				return PushdownAnalyzer.FindMatch(condition.GetRight(), anElement);
			}
			if (e is SqlCriteria)
			{
				SqlCriteria criteria = (SqlCriteria)e;
				match = PushdownAnalyzer.FindMatch(criteria.GetLeft(), anElement);
				if (match != MatchResult.None)
				{
					return match;
				}
				return PushdownAnalyzer.FindMatch(criteria.GetRight(), anElement);
			}
			if (e is SqlConditionNot)
			{
				return PushdownAnalyzer.FindMatch(((SqlConditionNot)e).GetCondition(), anElement);
			}
			if (e is SqlFormulaColumn)
			{
				SqlFormulaColumn formula = (SqlFormulaColumn)e;
				bool aggregate = NameHelper.a(formula.GetColumnName());
				using (SqlCollectionEnum<SqlExpression> parameters = formula.GetParameters().GetEnumerator())
				{
					while (parameters.MoveNext())
					{
						SqlExpression current = parameters.Current;
						match = PushdownAnalyzer.FindMatch(current, anElement);
						if (match != MatchResult.None)
						{
							return aggregate ? MatchResult.Aggregate : match;
						}
					}
				}
			}
			else if (e is SqlOperationExpression)
			{
				SqlOperationExpression operation = (SqlOperationExpression)e;
				match = PushdownAnalyzer.FindMatch(operation.GetLeft(), anElement);
				if (match != MatchResult.None)
				{
					return match;
				}
				match = PushdownAnalyzer.FindMatch(operation.GetRight(), anElement);
				if (match != MatchResult.None)
				{
					return match;
				}
			}
			// Reached also when a formula column's parameters contain no match.
			return MatchResult.None;
		}

		public bool HasEvaluation()
		{
			return this.hasEvaluation;
		}

		/// <summary>
		/// Without an evaluation, a limit is allowed only when no Limit list is filed or G() on it
		/// is 0, resultInfo is Partial and limitValue is zero or less. For example, Partial with a
		/// limit of 10 gives false.
		/// </summary>
		public bool CanLimit(int limitValue)
		{
			if (!this.hasEvaluation)
			{
				ValueList<object> elements = this.GetRankElements(OperationRank.Limit);
				bool empty = elements == null || elements.G() == 0;
				return empty && this.resultInfo == ResultInfo.Partial && limitValue <= 0;
			}
			return this.GetSupportLevel(OperationRank.Limit) == SupportLevel.Full;
		}

		public bool CanOffset()
		{
			return this.GetSupportLevel(OperationRank.Offset) == SupportLevel.Full;
		}

		/// <summary>
		/// OrderBy and Where accept Partial support, while Offset and Limit need Full.
		/// </summary>
		public bool CanOrderBy()
		{
			return this.GetSupportLevel(OperationRank.OrderBy) != SupportLevel.None;
		}

		public bool CanFilter()
		{
			return this.GetSupportLevel(OperationRank.Where) != SupportLevel.None;
		}

		public ValueList<object> GetRankElements(OperationRank rank)
		{
			return this.unsupported.ContainsKey(rank) ? this.unsupported.e(rank) : null;
		}

		public ResultInfo GetResultInfo()
		{
			return this.resultInfo;
		}

		public SqlStatement GetStatement()
		{
			return this.statement;
		}

		public OperationRank GetPushdownLevel()
		{
			return this.pushdownLevel;
		}

		/// <summary>
		/// Strategies are tried in order, and the first one to yield a non-null executor runs the
		/// query with queryParams and offset. The translated strategy is used only with an
		/// evaluation, and null is returned when no strategy yields an executor.
		/// </summary>
		public IResultSet ExecuteQuery(SqlQueryStatement query, QueryParameterCollection queryParams, int offset, ExecutionContext cancellationToken, IDataConnection storageConnection)
		{
			QueryExecutor executor = null;
			try
			{
				IFunctionResolver functionResolver = storageConnection.GetFunctionResolver(query);
				ExecutionStrategy strategy = new DirectStrategy(query, functionResolver);
				executor = this.Resolve(strategy, cancellationToken);
				if (executor != null)
				{
					return executor.Execute(queryParams, offset);
				}
				strategy = new FallbackStrategy(query, functionResolver);
				executor = this.Resolve(strategy, cancellationToken);
				if (executor != null)
				{
					return executor.Execute(queryParams, offset);
				}
				if (!this.hasEvaluation)
				{
					return null;
				}
				StatementBuilder builder = StatementBuilder.Create(this);
				strategy = new TranslatedStrategy(builder, query, functionResolver);
				executor = this.Resolve(strategy, cancellationToken);
				if (executor != null)
				{
					return executor.Execute(queryParams, offset);
				}
				return null;
			}
			finally
			{
				// Release runs on every exit path, including exceptions, with the last executor
				// resolved, which may be null.
				this.Release(executor);
			}
		}

		public object GetExecutionTip(SqlExpression exp)
		{
			// Null when no tips were loaded or none is stored for this expression.
			if (this.executionTips == null || !this.executionTips.ContainsKey(exp))
			{
				return null;
			}
			return this.executionTips.e(exp);
		}

		private SqlStatement statement;

		private bool hasEvaluation;

		private KeyValueMap<object, object> executionTips;

		/// <summary>
		/// Starts at Full and is only ever lowered, by UpdatePushdownLevel.
		/// </summary>
		private OperationRank pushdownLevel = OperationRank.Full;

		/// <summary>
		/// Maps each rank to the elements that can't be pushed at that rank; after Reclassify an
		/// element may appear under several ranks.
		/// </summary>
		private KeyValueMap<OperationRank, ValueList<object>> unsupported = new KeyValueMap<OperationRank, ValueList<object>>();

		private ResultInfo resultInfo = ResultInfo.None;
	}
}
