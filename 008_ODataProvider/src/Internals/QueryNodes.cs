using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// A builder of the client-side query tree as its visitors see it: Ip is the builder above it
	/// (null at the root), IR runs a step on the builder and the builders below it.
	/// </summary>
	internal interface IQueryBuilderNode<T>
	{
		IQueryBuilderNode<T> Ip();

		void IR<TNode>(IQueryBuilderVisitor<TNode, T> step);
	}

	/// <summary>A step run on each builder of the tree (EH), with the builder's owner.</summary>
	internal interface IQueryBuilderVisitor<TNode, TOwner>
	{
		void EH(IQueryBuilderNode<TOwner> builder, TOwner owner);
	}

	/// <summary>
	/// What binding a query tree collects: the tables of each nesting level (go) and, once all
	/// are bound, the bound mark (IL).
	/// </summary>
	internal class BindContext
	{
		private StringDictionary<int, ValueList<SqlTable>> tablesByLevel = new StringDictionary<int, ValueList<SqlTable>>();

		private bool bound;

		/// <summary>Adds the tables of a nesting level (0: the outer statement).</summary>
		public void go(int level, ValueList<SqlTable> tables)
		{
			ValueList<SqlTable> list;
			if (!this.tablesByLevel.TryGetValue(level, out list))
			{
				list = new ValueList<SqlTable>();
				this.tablesByLevel[level] = list;
			}
			list.AddRange(tables);
		}

		/// <summary>The tables of a nesting level (empty when none).</summary>
		public ValueList<SqlTable> GetTables(int level)
		{
			ValueList<SqlTable> list;
			return this.tablesByLevel.TryGetValue(level, out list) ? list : new ValueList<SqlTable>();
		}

		public void IL(bool value) { this.bound = value; }

		public bool IsBound() { return this.bound; }
	}

	/// <summary>
	/// A node that takes part in a row's evaluation as a child of another: its table alias, its
	/// result column (gJ), whether its value is fixed (CI), binding (CQ) and its value on a row
	/// (CD; Cv the value a group gives, where the node is evaluated over the rows of a group).
	/// </summary>
	internal interface ChildNode : ConditionNode
	{
		string GetAlias();

		ColumnInfo gJ(int bias, int row);
	}

	/// <summary>
	/// The base of computed nodes (formula columns, wrapped expressions): its formula column (CL),
	/// its children (CC, gv adds or replaces one), its result column (gS, a when it has none of its
	/// own), binding (CQ binds each child) and evaluation (CD is Co, the node's value on a row).
	/// </summary>
	internal abstract class ExpressionBase : NamedNode, ChildNode
	{
		private ValueList<ChildNode> children = new ValueList<ChildNode>();

		private SqlFormulaColumn formula;

		private ValueList<object> sqlChildren = new ValueList<object>();

		protected ExpressionBase(string name, ConditionNode parent) : base(name, parent)
		{
		}

		/// <summary>Sets the formula column the node computes.</summary>
		public void CL(SqlFormulaColumn column) { this.formula = column; }

		/// <summary>The formula text (the node's name when it has no formula column).</summary>
		public string CL() { return this.formula == null ? this.GetName() : this.formula.ToString(); }

		/// <summary>The alias the node's result is read under.</summary>
		public virtual string GetAlias() { return this.formula == null ? this.GetName() : (this.formula.GetAlias() ?? this.CL()); }

		/// <summary>Adds a child (previous null) or puts it in the place of the previous one.</summary>
		public virtual void gv(ChildNode previous, ChildNode child)
		{
			int index = previous == null ? -1 : this.children.IndexOf(previous);
			if (index < 0) this.children.Add(child);
			else this.children[index] = child;
		}

		public virtual ValueList<ChildNode> CC() { return this.children; }

		/// <summary>Adds a part of the statement (expression, order item) the node is made of; its node comes as a child (gv).</summary>
		protected void AddChild(object element) { this.sqlChildren.Add(element); }

		/// <summary>The parts of the statement the node is made of.</summary>
		public ValueList<object> GetSqlChildren() { return this.sqlChildren; }

		/// <summary>A node needs every row when one of its children does.</summary>
		public override bool NeedsFullScan()
		{
			foreach (ChildNode child in this.CC()) if (child is NamedNode && ((NamedNode)child).NeedsFullScan()) return true;
			return false;
		}

		/// <summary>A node reads a join's table alias when one of its children does.</summary>
		public override bool HasAlias()
		{
			foreach (ChildNode child in this.CC()) if (child is NamedNode && ((NamedNode)child).HasAlias()) return true;
			return false;
		}

		/// <summary>Whether the value is fixed: every child's is.</summary>
		public override bool CI()
		{
			foreach (ChildNode child in this.CC()) if (!child.CI()) return false;
			return true;
		}

		/// <summary>Binds the children to the statement's tables.</summary>
		public override void CQ(BindContext context)
		{
			foreach (ChildNode child in this.CC()) child.CQ(context);
		}

		public override CriteriaValue CD(EvalContext row) { return this.Co(row); }

		protected abstract CriteriaValue Co(EvalContext row);

		public override CriteriaValue Cv(EvalContext row) { return this.Co(row); }

		public ColumnInfo gJ(int bias, int row) { return this.gS(bias, row); }

		protected virtual ColumnInfo gS(int bias, int row) { return this.a(bias); }

		/// <summary>The result column of a node with no column of its own: text under the node's alias.</summary>
		protected ColumnInfo a(int bias)
		{
			string alias = this.GetAlias();
			return new ColumnInfo(null, null, alias, alias, ColumnInfo.DATA_TYPE_VARCHAR, 2000);
		}
	}
}
