using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// A builder of the client-side query tree as its visitors see it: Ip is the builder above it
	/// (null at the root), IR runs a step on the builder and the builders below it.
	/// </summary>
	internal interface CtQ<T>
	{
		CtQ<T> Ip();

		void IR<TNode>(Chk<TNode, T> step);
	}

	/// <summary>A step run on each builder of the tree (EH), with the builder's owner.</summary>
	internal interface Chk<TNode, TOwner>
	{
		void EH(CtQ<TOwner> builder, TOwner owner);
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
}
