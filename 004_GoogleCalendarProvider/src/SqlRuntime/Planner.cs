// Stands in for the query planner runtime that the part's source lacks: what the formula column
// node, the plan executors and the query rewriters (FormulaColumnExpression.cs) are built on. The
// column node base holds its column, definition and table and answers as a plain column of its
// table; the plan's options (PlanOptions) hold the plan's settings and tables; the requests and
// rewritten queries hold what they are given. Evaluating a node for a row needs the planner's
// expression evaluator, which isn't in this build, and refuses with a clear error.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	/// <summary>A node that visits columns.</summary>
	internal interface IColumnVisitor
	{
	}

	/// <summary>A copy of a column node.</summary>
	internal interface IColumnNodeCopy
	{
	}

	/// <summary>A statement's scope a node can rewrite (Eh: the scope with the columns' text).</summary>
	internal interface ISqlScope
	{
		ISqlScope Eh(string columns);
	}

	/// <summary>A function that only the client evaluates.</summary>
	internal interface ClientOnlyFunction
	{
	}

	/// <summary>
	/// A column node of a plan: its column (qh), its definition (the parent node, yX()) and table;
	/// it is a column of its table, not a filter, key or aggregate.
	/// </summary>
	internal abstract class ColumnNodeBase : IJoinNode, IColumnNodeCopy
	{
		private readonly SqlColumn column;
		private readonly IJoinNode definition;
		private readonly SqlTable table;
		private ExecutionPlan plan;
		private int position = -1;

		protected ColumnNodeBase(SqlColumn column, IJoinNode definition, SqlTable table)
		{
			this.column = column;
			this.definition = definition;
			this.table = table;
		}

		protected ColumnNodeBase(IColumnNode other)
		{
			ColumnNodeBase node = (ColumnNodeBase)other;
			column = node.column;
			definition = node.definition;
			table = node.table;
			position = node.position;
		}

		protected abstract IColumnNodeCopy CreateCopy();

		public virtual ISqlScope RewriteScope(ISqlScope scope) { return scope; }

		public virtual bool SupportsRewrite() { return false; }

		/// <summary>The column.</summary>
		public SqlColumn qh() { return column; }

		public IColumnNodeCopy Copy() { return CreateCopy(); }

		public IColumnAliasable yA(IJoinRow row) { return (IColumnAliasable)yX(row); }

		public object yX(IJoinRow row)
		{
			throw new NotSupportedException(MessageFormatter.Format("The column [{0}] can't be evaluated: the query planner is not part of this build.", column.GetColumnName()));
		}

		public IJoinNode yX() { return definition; }
		public bool yd() { return false; }
		public bool yE() { return false; }
		public bool yO() { return false; }
		public bool yi() { return false; }
		public bool yb() { return false; }
		public void yP(IOrderBuffer buffer) { }
		public void yh(ExecutionPlan plan) { this.plan = plan; }
		public void yR(int position) { this.position = position; }
		public string yn() { return table == null ? null : table.GetAlias(); }
		public object ym() { return position; }
		public SimpleList<IColumnScope> ys() { return null; }
		public IJoinNode[] yF() { return new IJoinNode[] { this }; }

		public ColumnInfo hi(int position, int part)
		{
			string name = column.GetAlias() ?? column.GetColumnName();
			return new ColumnInfo(position, table == null ? null : table.GetName(), yn(), column.GetColumnName(), name, ColumnInfo.DATA_TYPE_VARCHAR, 2000);
		}

		public void hE(IColumnScope child, JoinTableBinder binder)
		{
			throw new NotSupportedException("A column node has no child nodes.");
		}
	}

	internal partial class ResultState
	{
		/// <summary>What a result is: none yet, or the primary result.</summary>
		internal enum ResultKind
		{
			None,
			Primary
		}
	}

	/// <summary>The base of the plan executors.</summary>
	internal abstract class ExecutorCore<U, S>
	{
	}

	/// <summary>A request for a plan on a connection (tj: its source, null for a scoped one).</summary>
	internal class ConnectionRequest<S>
	{
		private readonly object source;

		public ConnectionRequest(object source) { this.source = source; }

		public object tj() { return source; }
	}

	/// <summary>A request for a statement's plan (x: the statement); it is handed the plan (x(plan), T).</summary>
	internal class ScopedConnection<S> : ConnectionRequest<S>
	{
		private readonly SqlStatement statement;
		private ExecutionPlan plan;

		public ScopedConnection(SqlStatement statement) : base(null) { this.statement = statement; }

		public SqlStatement x() { return statement; }
		public void x(ExecutionPlan plan) { this.plan = plan; }
		public void T(ExecutionPlan plan) { this.plan = plan; }
		public ExecutionPlan GetPlan() { return plan; }
	}

	/// <summary>Makes the join cursor of a table of a statement (RF): the planner's.</summary>
	internal interface PlanBuilder
	{
		IChainedJoin RF(SqlStatement statement, SqlTable table, JoinType joinType);
	}

	/// <summary>A query rewritten for the planner: the builder, the statement and its sub table.</summary>
	internal sealed class RewrittenQuery
	{
		public readonly PlanBuilder Builder;
		public readonly SqlQueryStatement Statement;
		public readonly SqlTable SubTable;

		public RewrittenQuery(PlanBuilder builder, SqlQueryStatement statement, SqlTable subTable)
		{
			Builder = builder;
			Statement = statement;
			SubTable = subTable;
		}
	}

	/// <summary>Where a rewritten statement comes from (v); Q names a table after a function.</summary>
	internal abstract class RewriteSource
	{
		public abstract SqlQueryStatement v();

		/// <summary>A function's name as a table name: letters, digits and underscores, in lower case.</summary>
		public static string Q(string name) { return Regex.Replace(name ?? "", "[^A-Za-z0-9_]", "_").ToLowerInvariant(); }
	}

	/// <summary>
	/// The options of a plan (the plan as the connection executor hands it on): its flag (yC),
	/// limits (hG), tables (yk), mode (tE) and the columns registered for its tables (y). It has no
	/// expression nodes of its own.
	/// </summary>
	internal sealed class PlanOptions : ExecutionPlan, PlanMode
	{
		private bool flag;
		private int limit = -1;
		private int offset = -1;
		private int mode;
		private readonly SimpleList<SqlTable> tables = new SimpleList<SqlTable>();
		private readonly KeyedRows<string, SimpleList<ColumnInfo>> aliases = new KeyedRows<string, SimpleList<ColumnInfo>>();

		public void yC(bool value) { flag = value; }
		public void hG(int limit, int offset) { this.limit = limit; this.offset = offset; }
		public SimpleList<IJoinNode> tt() { return new SimpleList<IJoinNode>(); }
		public int tb() { return 0; }
		public SimpleList<IJoinNode> tq() { return new SimpleList<IJoinNode>(); }
		public SimpleList<IJoinNode> td() { return new SimpleList<IJoinNode>(); }
		public IJoinScope tm() { return null; }
		public PlanMode tE() { return this; }
		public int qF() { return mode; }
		public void SetMode(int mode) { this.mode = mode; }
		public JoinMap<IColumnNode, JoinRangeSpec> hF(SqlTable table, int outerColumnCount) { return new JoinMap<IColumnNode, JoinRangeSpec>(); }

		public void y(bool fromQuery, bool nested, SimpleList<SqlTable> tables, KeyedRows<string, SimpleList<ColumnInfo>> aliases, ColumnInfo[] columns, int outerColumnCount)
		{
			foreach (SqlTable t in tables) if (!this.tables.Contains(t)) this.tables.Add(t);
			foreach (KeyValuePair<string, SimpleList<ColumnInfo>> e in aliases) this.aliases[e.Key] = e.Value;
		}

		/// <summary>The tables of the plan from an index.</summary>
		public IList<SqlTable> yk(int from) { return tables.GetRange(from, tables.Count - from); }
	}

	/// <summary>A table with a join after it (H): a copy of the table carrying the join.</summary>
	internal static class TableJoinFactory
	{
		public static SqlTable H(SqlTable table, SqlJoin join)
		{
			SqlTable copy = (SqlTable)table.Clone();
			copy.SetJoin(join);
			return copy;
		}
	}

	/// <summary>The names the chain's driver calls a join cursor by (RW, V, th).</summary>
	internal static class ChainedJoinNames
	{
		public static void RW(this IChainedJoin join, ExecutionPlan plan, int outerColumnCount, ColumnInfo[] outerColumns) { join.Initialize(plan, outerColumnCount, outerColumns); }
		public static void V(this IChainedJoin join, int limit, int offset, int maxBatch, int pageSize) { join.SetLimits(limit, offset, maxBatch, pageSize); }
		public static void th(this IChainedJoin join, IChainedJoin next) { join.SetChain(next); }
	}

	/// <summary>A value as an int, or the default when it isn't one (GetValueAsInt(default)).</summary>
	internal static class SqlValueNames
	{
		public static int GetValueAsInt(this SqlValue value, int defaultValue)
		{
			try { return value.GetValueAsInt(); }
			catch (Exception) { return defaultValue; }
		}
	}

	/// <summary>The builder writes the text of a list of columns (BuildColumns): the select list of a SELECT of them.</summary>
	internal static class ColumnListBuilder
	{
		public static string BuildColumns(this SqlBuilder builder, SqlCollection<SqlColumn> columns)
		{
			SqlSelectStatement select = new SqlSelectStatement((IDialect)null);
			select.SetColumns(columns);
			builder.SetStatement(select);
			string text = builder.Build();
			return text.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) ? text.Substring(7) : text;
		}
	}
}
