/*
 * Rewrites and plans SQL for a query engine. FormulaColumnExpression narrows a scope to its own
 * formula column, and CompositeStatement passes visiting and cloning on to its child statements.
 * Two executors resolve a connection container into a plan: ConnectionExecutor hands out one
 * options object, and QueryPlanExecutor links the plan's tables into a chained join with paging
 * applied. The rewriters share a template in which Rewrite calls RewriteStatement and builds a
 * RewrittenQuery only when that call returns non-null. Two of them reshape SELECTs:
 * AggregateRewriter turns a HAVING over COUNT(1) or SUM(1) into a nested count, and
 * OverClauseRewriter turns OVER (PARTITION BY ...) aggregates into grouped subqueries that are
 * joined back.
 */
using System.Collections.Generic;
using EvdeFen.Sql;
using System;
namespace GoogleCalendarProvider {
	internal class FormulaColumnExpression : ColumnNodeBase, IColumnNode, IColumnScope, IJoinNode, IColumnVisitor, IColumnAliasable {
		
		public FormulaColumnExpression(SqlFormulaColumn c, IJoinNode colDef, SqlTable t) : base(c, colDef, t) {
		}
		
		protected FormulaColumnExpression(FormulaColumnExpression c) : base(c) {
		}
		
		protected override IColumnNodeCopy CreateCopy() {
			return new FormulaColumnExpression(this);
		}
		
		/// <summary>
		/// Builds a one-item column collection holding this node's formula column and hands the
		/// built columns to scope.Eh. The cast assumes qh() returns a SqlFormulaColumn; anything
		/// else throws InvalidCastException.
		/// </summary>
		public override ISqlScope RewriteScope(ISqlScope scope) {
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			SqlCollection<SqlColumn> newCols = new SqlCollection<SqlColumn>();
			newCols.Add((SqlFormulaColumn)qh());
			return scope.Eh(builder.BuildColumns(newCols));
		}
		
		public override bool SupportsRewrite() {
			return true;
		}
    }
	
	internal partial class ResultState {
		
		private int count;
		
		private ResultState.ResultKind kind;
		
		/// <summary>
		/// True for any kind except None. IsPrimary is narrower: it is true only for Primary.
		/// </summary>
		public bool HasKind() {
			return kind != ResultKind.None;
		}
		
		public bool IsPrimary() {
			return kind == ResultKind.Primary;
		}
		
		public int GetCount() {
			return count;
		}
	}
	
	/// <summary>
	/// Statement made only of child statements. It has no ORDER BY of its own, so SetOrderBy
	/// discards its argument and GetOrderBy always returns null.
	/// </summary>
	internal class CompositeStatement : SqlQueryStatement {
		
		private SimpleList<SqlQueryStatement> children = new SimpleList<SqlQueryStatement>();
		
		public CompositeStatement() : base(null) {
		}
		
		public void AddChild(SqlQueryStatement b) {
			children.Add(b);
		}
		
		public SimpleList<SqlQueryStatement> GetChildren() {
			return children;
		}
		
		public override void SetOrderBy(SqlCollection<SqlOrderSpec> l) {
		}
		
		public override SqlCollection<SqlOrderSpec> GetOrderBy() {
			return null;
		}
		
		/// <summary>
		/// Visits children in insertion order. The visitor is passed on to each child and is never
		/// applied to the composite itself.
		/// </summary>
		public override void Accept(ISqlQueryVisitor visitor) {
			ItemEnumerator<SqlQueryStatement> items = children.L();
			try {
				while (items.MoveNext()) {
					SqlQueryStatement child = items.Current;
					child.Accept(visitor);
				}
			} finally {
				// The finally block disposes the enumerator even when a child's Accept throws.
				if (items != null) {
					items.Dispose();
				}
			}
		}
		
		/// <summary>
		/// Clones each child through its own Clone, so the copy shares no child objects with this
		/// one. The children are added before Copy(this) runs.
		/// </summary>
		public override object Clone() {
			CompositeStatement copy = new CompositeStatement();
			ItemEnumerator<SqlQueryStatement> items = children.L();
			try {
				while (items.MoveNext()) {
					SqlQueryStatement child = items.Current;
					copy.AddChild((SqlQueryStatement)(child.Clone()));
				}
			} finally {
				if (items != null) {
					items.Dispose();
				}
			}
			copy.Copy(this);
			return copy;
		}
    }
	
	/// <summary>
	/// The constructor calls OnInitialize through Initialize. It runs inside the base constructor,
	/// before any derived constructor body, so an override can use only fields that have field
	/// initializers.
	/// </summary>
	internal abstract class ExecutorBase<U, S> : ExecutorCore<U, S> {
		
		public abstract U GetPlan();
		
		protected abstract U ResolveRequest(ConnectionRequest<S> c, S di);
		
		protected abstract U ResolveScoped(ScopedConnection<S> c, S di);
		
		protected abstract void OnInitialize(S s);
		
		protected ExecutorBase(S conn) {
			Initialize(conn);
		}
		
		private U TryResolveRequest(ConnectionRequest<S> request, S s) {
			try {
				return ResolveRequest(request, s);
			} catch (System.Exception e) {
				throw e;
			}
		}
		
		private U TryResolveScoped(ScopedConnection<S> c, S s) {
			try {
				return ResolveScoped(c, s);
			} catch (System.Exception e) {
				throw e;
			}
		}
		
		/// <summary>
		/// Chooses the path from container.tj(). When it returns null, the container is cast to
		/// ScopedConnection and resolved by ResolveScoped; a container that is not scoped throws
		/// InvalidCastException here. Otherwise ResolveRequest handles it.
		/// </summary>
		public U Resolve(ConnectionRequest<S> container, S s) {
			U ret;
			bool e = (container.tj() != null);
			if (!e) {
				ret = TryResolveScoped((ScopedConnection<S>)(container), s);
			} else {
				e = (container != null);
				if (e) {
					ret = TryResolveRequest(container, s);
				} else {
					U g;
					g = default(U);
					ret = g;
				}
			}
			return ret;
		}
		
		private void Initialize(S s) {
		    OnInitialize(s);
		}
	}
	
	/// <summary>
	/// Every resolution returns the same PlanOptions instance, which is created once during
	/// construction.
	/// </summary>
	internal class ConnectionExecutor : ExecutorBase<ExecutionPlan, EvdeFen.Sql.IDataConnection> {
		
		private PlanOptions planOptions;
		
		internal ConnectionExecutor(EvdeFen.Sql.IDataConnection dataConn) : base(dataConn) {
		}
		
		/// <summary>
		/// Runs from the base constructor, so planOptions exists before GetPlan or SetPlanFlag can
		/// be reached. It then passes false to yC on the new options.
		/// </summary>
		protected override void OnInitialize(EvdeFen.Sql.IDataConnection s) {
			planOptions = new PlanOptions();
			SetPlanFlag(false);
		}
		
		public override ExecutionPlan GetPlan() {
			return planOptions;
		}
		
		private void SetPlanFlag(bool value) {
			GetPlan().yC(value);
		}
		
		protected override ExecutionPlan ResolveRequest(ConnectionRequest<EvdeFen.Sql.IDataConnection> request, EvdeFen.Sql.IDataConnection s) {
			ExecutionPlan plan;
			// A request that is also scoped first receives the shared plan through x. Either way
			// the same plan object is returned.
			bool e = (request is ScopedConnection<EvdeFen.Sql.IDataConnection>);
			if (e) {
				((ScopedConnection<EvdeFen.Sql.IDataConnection>)(request)).x(GetPlan());
			}
			plan = GetPlan();
			return plan;
		}
		
		protected override ExecutionPlan ResolveScoped(ScopedConnection<EvdeFen.Sql.IDataConnection> scoped, EvdeFen.Sql.IDataConnection s) {
			// Gives the shared plan to the scoped connection through T and returns that same
			// instance.
			scoped.T(GetPlan());
			return GetPlan();
		}
	}
	
	/// <summary>
	/// Only the scoped path builds a plan. ResolveRequest returns null, and GetPlan stays null
	/// until ResolveScoped has run at least once.
	/// </summary>
	internal class QueryPlanExecutor : ExecutorBase<IChainedJoin, IDataConnection> {
		
		private ExecutionPlan plan;
		
		private IChainedJoin join;
		
		private PlanBuilder builder;
		
		/// <summary>
		/// Fetch size sent with every plan; no connection property changes it.
		/// </summary>
		private static int defaultFetchSize = 10;
		
		/// <summary>
		/// Used when SQLEngineCacheSize is missing or fails to parse. ApplyPaging multiplies it by
		/// 1000, so the default is 150000.
		/// </summary>
		private static int defaultCacheSize = 150;
		
		public override IChainedJoin GetPlan() {
			return join;
		}
		
		internal QueryPlanExecutor(IDataConnection conn, PlanBuilder planBuilder, ExecutionPlan executionPlan) : base(conn) {
			builder = planBuilder;
			plan = executionPlan;
		}
		
		/// <summary>
		/// Stores the new head in the join field before calling RW, so GetPlan sees this plan as
		/// soon as it is built.
		/// </summary>
		private IChainedJoin CreatePlan(ScopedConnection<IDataConnection> scoped, IDataConnection s) {
			try {
				join = BuildJoinPlan(scoped, s);
				join.RW(plan, 0, null);
				return join;
			} catch (System.Exception e) {
				throw e;
			}
		}
		
		private void ApplyPaging(IChainedJoin target, ScopedConnection<IDataConnection> scoped, IDataConnection s) {
			// A single-row execution mode forces a limit of 1 and ignores the statement's own
			// LIMIT. The offset is always read from the statement.
			int limit = (ExecutionModes.IsSingleRow(plan.tE().qF()) ? 1 : ReadLimit(scoped));
			int offset = ReadOffset(scoped);
			int fetchSize = defaultFetchSize;
			int cacheSize = defaultCacheSize;
			string value = s.GetConnectionProperty("SQLEngineCacheSize");
			bool e = (value != null);
			if (e) {
				try {
					cacheSize = int.Parse(value);
				} catch (System.Exception ex) {
					e = DiagnosticsLog.c();
					if (e) {
						string[] parts = { "Wrong connection property value: ", value, "[", ex.Message, "]" };
						DiagnosticsLog.Y(string.Concat(parts), 2);
					}
				}
			}
			// Clamps the value before scaling. For example, "20" becomes 20000, while "0" or "-5"
			// becomes 1 and then 1000.
			e = (cacheSize < 1);
			if (e) {
				cacheSize = 1;
			}
			cacheSize *= 1000;
			// Paging is set only on the head of the chain.
			target.V(limit, offset, fetchSize, cacheSize);
		}
		
		/// <summary>
		/// Links the tables from plan.yk(0) in order. The head gets JoinType.NONE, and table i gets
		/// the join type stored on table i-1. For tables A, B and C, where A's join is INNER and
		/// B's is LEFT, B is linked with INNER and C with LEFT.
		/// </summary>
		protected virtual IChainedJoin BuildJoinPlan(ScopedConnection<IDataConnection> c, IDataConnection s) {
			System.Collections.Generic.IList<SqlTable> tables = plan.yk(0);
			SqlTable first = tables[0];
			SqlJoin tableJoin = first.GetJoin();
			IChainedJoin head = CreateJoin(c.x(), first, JoinType.NONE);
			IChainedJoin current = head;
			for (int i = 1; i < tables.Count; i++) {
				SqlTable table = tables[i];
				IChainedJoin next = CreateJoin(c.x(), table, tableJoin.GetJoinType());
				current.th(next);
				current = next;
				tableJoin = table.GetJoin();
			}
			ApplyPaging(head, c, s);
			return head;
		}
		
		/// <summary>
		/// Assumes c.x() is a SqlSelectStatement and throws InvalidCastException otherwise.
		/// ReadOffset follows the same rule, and both are virtual so subclasses can read paging
		/// from elsewhere.
		/// </summary>
		protected virtual int ReadLimit(ScopedConnection<IDataConnection> c) {
			SqlSelectStatement select = (SqlSelectStatement)(c.x());
			return select.GetLimit();
		}
		
		protected virtual int ReadOffset(ScopedConnection<IDataConnection> c) {
			SqlSelectStatement select = (SqlSelectStatement)(c.x());
			return select.GetOffset();
		}
		
		private IChainedJoin CreateJoin(SqlStatement statement, SqlTable table, JoinType joinType) {
			return builder.RF(statement, table, joinType);
		}
		
		protected override IChainedJoin ResolveScoped(ScopedConnection<IDataConnection> c, IDataConnection s) {
			return CreatePlan(c, s);
		}
		
		protected override IChainedJoin ResolveRequest(ConnectionRequest<IDataConnection> c, IDataConnection s) {
			return null;
		}
		
		/// <summary>
		/// Left empty because builder and plan are assigned only after the base constructor has
		/// returned.
		/// </summary>
		protected override void OnInitialize(IDataConnection conn) {
		}
	}
	
	internal abstract class QueryRewriter {
		
		private IFunctionResolver functionResolver;
		
		private SqlQueryStatement statement;
		
		protected abstract SqlQueryStatement RewriteStatement(SqlQueryStatement c);
		
		protected abstract RewrittenQuery CreateResult(PlanBuilder m, SqlQueryStatement c);
		
		protected QueryRewriter(SqlQueryStatement c, IFunctionResolver resolver) {
		    functionResolver = resolver;
	        statement = c;
		}
		
		/// <summary>
		/// Returns a function only when e is a formula column and the resolver yields an aggregate
		/// for it. Every other expression gives null.
		/// </summary>
		protected IFunction ResolveAggregate(SqlExpression e) {
			IFunction function, result;
			bool isFormula = e is SqlFormulaColumn;
			if(!isFormula) {
				result = null;
			} else {
				function = functionResolver.ResolveFunction((SqlFormulaColumn)(e));
				bool isAggregate = (function != null && function.IsAggregateFunction());
				if(!isAggregate) {
					result = null;
				} else {
					result = function;
				}
			}
			return result;
		}
		
		/// <summary>
		/// A ClientOnlyFunction never counts as server-side, even when IsServerSideFunction reports
		/// true.
		/// </summary>
		protected bool IsServerSide(IFunction function) {
			return (function != null && function.IsServerSideFunction() && !(function is ClientOnlyFunction));
		}
		
		/// <summary>
		/// A null from RewriteStatement means the rewrite does not apply, so no RewrittenQuery is
		/// built.
		/// </summary>
		public RewrittenQuery Rewrite(PlanBuilder builder) {
			SqlQueryStatement rewritten = RewriteStatement(statement);
			RewrittenQuery result;
			bool e = (rewritten == null);
			if (e) {
				result = null;
			} else {
				result = CreateResult(builder, rewritten);
			}
			return result;
		}
	}
	
	internal abstract class TableAwareRewriter : QueryRewriter {
		
		/// <summary>
		/// Stays null unless a subclass calls SetTable during RewriteStatement. CreateResult passes
		/// whatever value it holds at that point.
		/// </summary>
		private SqlTable subTable = null;
		
		protected TableAwareRewriter(SqlQueryStatement sql, IFunctionResolver fResolver) : base(sql, fResolver) {
		}
		
		/// <summary>
		/// Sets the sub table used in the statement
		/// </summary>
		/// <param name="table"></param>
		protected void SetTable(SqlTable table) {
			subTable = table;
		}
		
		protected override RewrittenQuery CreateResult(PlanBuilder m, SqlQueryStatement c) {
			return new RewrittenQuery(m, c, subTable);
		}
	}
	
	/// <summary>
	/// Handles a single-table SELECT whose every column is COUNT(1) or SUM(1) and whose HAVING
	/// compares one of those with an integer constant. The query becomes an outer select filtering
	/// an inner COUNT(*) subquery. Both aggregates count rows, so each is read from that one count.
	/// </summary>
	internal sealed class AggregateRewriter : TableAwareRewriter {
		
		/// <summary>
		/// Filled as a side effect of IsRowCountAggregate, from the select list and from the HAVING
		/// checks alike.
		/// </summary>
		private SimpleList<SqlFormulaColumn> serverSideAggregates = new SimpleList<SqlFormulaColumn>();
		
		public AggregateRewriter(SqlQueryStatement sql, IFunctionResolver fResolver) : base(sql, fResolver) {
		}
		
		private SqlFormulaColumn CreateCountColumn() {
			SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
			parameters.Add(new SqlWildcardColumn());
			return new SqlFormulaColumn(countFunction, parameters);
		}
		
		/// <summary>
		/// Builds a fresh COUNT(*) column on each call. References to the count therefore use
		/// whatever alias GetAlias gives for a newly built column.
		/// </summary>
		private SqlFormulaColumn GetCountColumn() {
			return CreateCountColumn();
		}
		
		/// <summary>
		/// Requires a non-null evaluated value with data type code 11. With requireOne set, the
		/// value from GetValueAsInt(-1000) must also equal 1, so COUNT(1) passes, COUNT(2) fails,
		/// and a HAVING constant 5 passes when requireOne is false.
		/// </summary>
		private bool IsIntegerConstant(SqlExpression e, bool requireOne) {
			SqlValue f = e.Evaluate();
			bool R;
			bool j = (f == null || f.GetDataType() != 11 || requireOne && !(f.GetValueAsInt(-1000) == 1));
			if (!j) {
				R = true;
			} else {
				R = false;
			}
			return R;
		}
		
		/// <summary>
		/// Accepts only a COUNT or SUM aggregate with exactly one argument, an integer constant 1.
		/// A match returns true whether or not the function is server-side; only server-side
		/// matches are recorded.
		/// </summary>
		private bool IsRowCountAggregate(SqlExpression w) {
			IFunction function = ResolveAggregate(w);
			if (function == null) {
				return false;
			}
			bool isCountOrSum = FunctionNameComparer.J(function.GetName(), countFunction) || FunctionNameComparer.J(function.GetName(), sumFunction);
			if (!isCountOrSum) {
				return false;
			}
			SqlCollection<SqlExpression> parameters = ((SqlFormulaColumn)(w)).GetParameters();
			if (parameters == null || parameters.Size() != 1 || !IsIntegerConstant(parameters.Get(0), true)) {
				return false;
			}
			if (IsServerSide(function)) {
				serverSideAggregates.Add((SqlFormulaColumn)(w));
			}
			return true;
		}
		
		/// <summary>
		/// Only a single comparison is handled; anything that is not a SqlCriteria returns null.
		/// The aggregate may stand on either side, and the constant and operator are kept. For
		/// example, COUNT(1) &gt; 5 becomes alias &gt; 5, and 5 &lt; SUM(1) becomes 5 &lt; alias.
		/// </summary>
		private SqlCriteria RewriteHaving(SqlConditionNode u) {
			SqlCriteria criteria, result;
			bool isCriteria = u is SqlCriteria;
			if(!isCriteria) {
				result = null;
			} else {
				criteria = (SqlCriteria)(u);
				bool skip = (!IsRowCountAggregate(criteria.GetLeft()) || !IsIntegerConstant(criteria.GetRight(), false));
				if(!skip) {
					result = new SqlCriteria(new SqlGeneralColumn(GetCountColumn().GetAlias()), criteria.GetOperator(), criteria.GetRight());
				} else {
					skip = (!IsRowCountAggregate(criteria.GetRight()) || !IsIntegerConstant(criteria.GetLeft(), false));
					if(!skip) {
						result = new SqlCriteria(criteria.GetLeft(), criteria.GetOperator(), new SqlGeneralColumn(GetCountColumn().GetAlias()));
					} else {
						result = null;
					}
				}
			}
			return result;
		}
		
		/// <summary>
		/// Creates the subquery for aggregated formula columns
		/// </summary>
		/// <returns>
		/// Returns the new subquery for aggregated formula columns
		/// </returns>
		protected override SqlQueryStatement RewriteStatement(SqlQueryStatement statement) {
			if (!(statement is SqlSelectStatement)) {
				return null;
			}
			if (statement.GetGroupBy() != null && statement.GetGroupBy().Size() > 0) {
				return null;
			}
			if (statement.GetOrderBy() != null && statement.GetOrderBy().Size() > 0) {
				return null;
			}
			SqlTable table = statement.GetTable();
			if (table.HasJoin() || table.IsNestedQueryTable() || table.IsNestedJoinTable() || table.IsFunctionValueTable()) {
				return null;
			}
			foreach (SqlColumn column in statement.GetColumns()) {
				if (!IsRowCountAggregate(column)) {
					return null;
				}
			}
			// Each precondition above returns null, which leaves the statement unchanged. The
			// rewrite also needs a HAVING the code can convert and at least one server-side
			// aggregate, which the K() check on the recorded list enforces.
			SqlCriteria having = RewriteHaving(((SqlSelectStatement)(statement)).GetHavingClause());
			if (having == null) {
				return null;
			}
			if (serverSideAggregates.K() == 0) {
				return null;
			}
			// The inner table wraps a clone of the statement under the original table name and
			// alias. Later the inner clone loses its HAVING, and its columns are replaced by one
			// COUNT(*).
			SqlSelectStatement inner = (SqlSelectStatement)(statement.Clone());
			SqlTable innerTable = new SqlTable(inner, statement.GetTableName(), statement.GetTable().GetAlias());
			SqlCollection<SqlColumn> outerColumns = new SqlCollection<SqlColumn>();
			// Each original column turns into a reference to the inner count alias and keeps its
			// own alias.
			foreach (SqlColumn column in statement.GetColumns()) {
				SqlColumn outerColumn = new SqlGeneralColumn(innerTable, GetCountColumn().GetAlias(), column.GetAlias());
				outerColumns.Add(outerColumn);
			}
			// The outer clone reads from the inner table. The rewritten HAVING becomes its
			// criteria, and its own HAVING is removed.
			SqlSelectStatement outer = (SqlSelectStatement)(statement.Clone());
			outer.SetHavingClause(null);
			SqlCollection<SqlColumn> innerColumns = new SqlCollection<SqlColumn>();
			innerColumns.Add(GetCountColumn());
			inner.SetHavingClause(null);
			inner.SetColumns(innerColumns);
			outer.SetTable(innerTable);
			outer.SetCriteria(having);
			outer.SetColumns(outerColumns);
			return outer;
		}
		
		private static string sumFunction = "SUM";
		
		private static string countFunction = "COUNT";
	}
	
	internal sealed class DelegatingRewriter : TableAwareRewriter {
		
		private RewriteSource source;
		
		public DelegatingRewriter(RewriteSource m, SqlQueryStatement c, IFunctionResolver p) : base(c, p) {
			source = m;
		}
		
		/// <summary>
		/// Ignores the statement it is given. The result is whatever v() on the RewriteSource
		/// returns, and a null from v() means no rewrite.
		/// </summary>
		protected override SqlQueryStatement RewriteStatement(SqlQueryStatement o) {
			SqlQueryStatement g;
			g = source.v();
			return g;
		}
	}
	
	/// <summary>
	/// Replaces each aggregate that has a plain OVER (PARTITION BY ...) with a grouped subquery,
	/// joined back on the partition columns. For example, SUM(x) OVER (PARTITION BY a, b) becomes a
	/// subquery selecting SUM(x), a and b grouped by a and b, joined where a and b equal the
	/// subquery's a and b. An ORDER BY or frame inside OVER, or a partition expression that is not
	/// a column, leaves the query unchanged.
	/// </summary>
	internal sealed class OverClauseRewriter : TableAwareRewriter {
		
		public OverClauseRewriter(SqlQueryStatement sql, IFunctionResolver fResolver) : base(sql, fResolver) {
		}
		
		protected override SqlQueryStatement RewriteStatement(SqlQueryStatement sql) {
			if (!(sql is SqlSelectStatement)) {
				return null;
			}
			SqlCollection<SqlColumn> columns = sql.GetColumns();
			SimpleList<SqlFormulaColumn> windowed = null;
			foreach (SqlColumn column in columns) {
				if (!(column is SqlFormulaColumn)) {
					continue;
				}
				SqlFormulaColumn formula = (SqlFormulaColumn)(column);
				if (formula.GetOverClause() == null) {
					continue;
				}
				if (windowed == null) {
					windowed = new SimpleList<SqlFormulaColumn>();
				}
				// A windowed column rejected by ColumnNameValidator.c abandons the whole rewrite.
				if (!ColumnNameValidator.c(formula.GetColumnName())) {
					return null;
				}
				windowed.Add(formula);
			}
			if (windowed == null) {
				return null;
			}
			SqlCollection<SqlExpression> groupBy = sql.GetGroupBy();
			if (groupBy != null && groupBy.Size() > 0) {
				// Unlike the other unsupported shapes, GROUP BY together with OVER throws instead
				// of returning null.
				throw new System.Exception("Cannot use GROUP BY in a query containing OVER clause.");
			}
			SqlSelectStatement result = (SqlSelectStatement)(sql.Clone());
			SqlCollection<SqlColumn> resultColumns = result.GetColumns();
			SimpleList<SqlTable> partitionTables = new SimpleList<SqlTable>();
			SimpleList<SqlConditionNode> partitionConditions = new SimpleList<SqlConditionNode>();
			ItemEnumerator<SqlFormulaColumn> items = windowed.L();
			try {
				while (items.MoveNext()) {
					SqlFormulaColumn formula = items.Current;
					SqlOverClause over = formula.GetOverClause();
					SqlCollection<SqlExpression> partition = over.GetPartitionClause();
					SqlCollection<SqlOrderSpec> order = over.GetOrderClause();
					if (order != null && order.Size() > 0) {
						return null;
					}
					if (over.GetFrameClause() != null) {
						return null;
					}
					string alias = formula.GetAlias();
					// The partition table uses the same string for its name and its alias, and its
					// criteria refer to columns through that table.
					string tableName = RewriteSource.Q(formula.GetColumnName()) + "_partition";
					SqlFormulaColumn aggregate = new SqlFormulaColumn(formula.GetColumnName(), alias, formula.GetParameters());
					SqlCollection<SqlColumn> partitionColumns = new SqlCollection<SqlColumn>();
					partitionColumns.Add(aggregate);
					// Each partition query is a fresh clone of the original, keeping its table.
					// Its select list is only the aggregate, under the original alias. Its GROUP
					// BY is the partition list, and its ORDER BY is emptied.
					SqlSelectStatement partitionQuery = (SqlSelectStatement)(sql.Clone());
					partitionQuery.SetColumns(partitionColumns);
					partitionQuery.SetGroupByClause(partition, false);
					partitionQuery.SetOrderBy(new SqlCollection<SqlOrderSpec>());
					SqlTable partitionTable = new SqlTable(partitionQuery, tableName, tableName);
					// Matches by reference against the original column list and writes into the
					// same index of the cloned list. This relies on Clone keeping the column
					// order.
					for (int i = 0; i < columns.Size(); i++) {
						if (object.ReferenceEquals(columns.Get(i), formula)) {
							SqlColumn replacement = new SqlGeneralColumn(partitionTable, alias);
							resultColumns.RemoveAt(i);
							resultColumns.Add(i, replacement);
							break;
						}
					}
					SimpleList<SqlCriteria> criteria = new SimpleList<SqlCriteria>();
					foreach (SqlExpression expression in partition) {
						if (!(expression is SqlColumn)) {
							return null;
						}
						SqlColumn outerColumn = (SqlColumn)expression.Clone();
						SqlColumn innerColumn = (SqlColumn)expression.Clone();
						// The partition column is also selected inside the subquery, so the join
						// criteria can refer to it through the partition table by its alias.
						partitionColumns.Add(innerColumn);
						criteria.Add(new SqlCriteria(outerColumn, ComparisonType.EQUAL, new SqlGeneralColumn(partitionTable, outerColumn.GetAlias())));
					}
					// Several equalities are folded left into one AND tree, first with
					// second, then that result with the third, and so on.
					SqlConditionNode condition = null;
					if (criteria.K() > 0) {
						condition = criteria.yO(0);
						for (int i = 1; i < criteria.K(); i++) {
							condition = new SqlCondition(condition, SqlLogicalOperator.And, criteria.yO(i));
						}
					}
					// The two lists stay parallel, with one entry per windowed column. The
					// condition is null when the PARTITION BY list is empty.
					partitionTables.Add(partitionTable);
					partitionConditions.Add(condition);
				}
			} finally {
				if (items != null) {
					items.Dispose();
				}
			}
			SqlJoin join = null;
			// Builds the chain from the last partition table backward, so each inner join wraps
			// the ones after it.
			for (int i = partitionTables.K() - 1; i >= 0; i--) {
				SqlTable joined = TableJoinFactory.H(partitionTables.yO(i), join);
				SqlConditionNode condition = partitionConditions.yO(i);
				join = new SqlJoin(JoinType.INNER, joined, condition);
			}
			SqlCollection<SqlTable> tables = result.GetTables();
			bool singleTable = (tables.Size() == 1);
			// Prepends the original tables from the last to the second. The join that links table
			// i comes from table i-1's own join, and a missing join there abandons the rewrite.
			// For tables A and B with partitions P1 and P2, the final order is A, B, P1, P2.
			for (int i = tables.Size() - 1; i >= 1; i--) {
				SqlTable joined = TableJoinFactory.H(tables.Get(i), join);
				SqlJoin previous = tables.Get(i - 1).GetJoin();
				if (previous == null) {
					return null;
				}
				join = new SqlJoin(previous.GetJoinType(), joined, previous.GetCondition());
			}
			SqlTable root = TableJoinFactory.H(tables.Get(0), join);
			result.SetColumns(resultColumns);
			result.SetTable(root);
			// The rewritten root is given to the result only when the original statement read from
			// a single table.
			if (singleTable) {
				SetTable(root);
			}
			return result;
		}
	}
}
