/*
 * A clause node built from GROUP BY expressions and ORDER BY specs. It adds the order specs as
 * children first, then the grouping expressions. ReplaceKey lazily builds an IEnumerableCriteria
 * from those children, and most members then delegate to it. Because of this, ReplaceKey must run
 * before GetSource, FindNode, ApplyOrdering and the other members that use the criteria without a
 * null check. An optional order map links condition nodes to their specs so RemoveOrder and
 * ReplaceKey can keep the two in step.
 */
using ODataProvider;
using System;
using System.Collections.Generic;
using EvdeFen.Sql;
using System.Numerics;
using System.Runtime.CompilerServices;
using CData = EvdeFen;
using Vn = System.Type;
namespace ODataProvider
{
	internal sealed class OrderByClause : ClauseNode, ChildNode, ConditionNode, ConditionBase, CriteriaValue
	{
		private IEnumerableCriteria criteria;

		private bool hasGrouping;

		private CData.Sql.SqlCollection<CData.Sql.SqlOrderSpec> orderSpecs;

		private StringDictionary<ConditionNode, CData.Sql.SqlOrderSpec> orderMap;

		/// <summary>
		/// The node name is "ORDER BY" only when there is no GROUP BY list. Grouping counts as
		/// present only if that list is also non-empty.
		/// </summary>
		public OrderByClause(CData.Sql.SqlCollection<CData.Sql.SqlExpression> groupBy, CData.Sql.SqlCollection<CData.Sql.SqlOrderSpec> orderBy) : base(groupBy == null ? "ORDER BY" : "GROUP", null)
		{
			this.hasGrouping = groupBy != null && groupBy.Size() > 0;
			if (orderBy != null && orderBy.Size() > 0)
			{
				// The specs are copied into a collection owned by this node, which RemoveOrder
				// later shrinks. An empty or null ORDER BY list leaves orderSpecs null.
				this.orderSpecs = new CData.Sql.SqlCollection<CData.Sql.SqlOrderSpec>();
				using (CData.Sql.SqlCollectionEnum<CData.Sql.SqlOrderSpec> enumerator = orderBy.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						CData.Sql.SqlOrderSpec current = enumerator.Current;
						this.orderSpecs.Add(current);
					}
				}
			}
			if (this.HasOrdering())
			{
				using (CData.Sql.SqlCollectionEnum<CData.Sql.SqlOrderSpec> enumerator2 = this.orderSpecs.GetEnumerator())
				{
					while (enumerator2.MoveNext())
					{
						CData.Sql.SqlOrderSpec current2 = enumerator2.Current;
						this.AddChild(current2);
					}
				}
			}
			if (this.hasGrouping)
			{
				using (CData.Sql.SqlCollectionEnum<CData.Sql.SqlExpression> enumerator3 = groupBy.GetEnumerator())
				{
					while (enumerator3.MoveNext())
					{
						CData.Sql.SqlExpression current3 = enumerator3.Current;
						this.AddChild(current3);
					}
				}
			}
		}

		public CData.Sql.SqlCollection<CData.Sql.SqlOrderSpec> GetOrderSpecs()
		{
			CData.Sql.SqlCollection<CData.Sql.SqlOrderSpec> result = this.orderSpecs;
			return result;
		}

		public override ValueList<ChildNode> GetSource()
		{
			ValueList<ChildNode> result = this.criteria.GetSource();
			return result;
		}

		protected override CData.Sql.ColumnInfo GetColumnInfo(int index, int position)
		{
			CData.Sql.ColumnInfo result = this.criteria.GetColumnInfo(index, position);
			return result;
		}

		protected override CriteriaValue FindNode(EvalContext context)
		{
			CriteriaValue result = this.criteria.FindNode(context);
			return result;
		}

		public override void ReplaceKey(ChildNode oldKey, ChildNode newKey)
		{
			if (this.criteria == null)
			{
				// The criteria are created on first use from the operands, in the order the
				// constructor added them: order specs, then grouping expressions.
				this.criteria = IEnumerableCriteria.Create(this.hasGrouping, base.GetOperands(), this, null, null);
			}
			this.criteria.ReplaceKey(oldKey, newKey);
			// When the replaced node has an order spec, the spec is re-keyed to the new node so
			// later RemoveOrder calls still find it.
			if (oldKey != null && this.orderMap != null && this.orderMap.ContainsKey((ConditionNode)oldKey))
			{
				CData.Sql.SqlOrderSpec value = this.orderMap.Get((ConditionNode)oldKey);
				this.orderMap.RemoveKey((ConditionNode)oldKey);
				this.orderMap.Put((ConditionNode)newKey, value);
			}
		}

		/// <summary>
		/// Each spec becomes a direction and a nulls flag. DESC NULLS FIRST gives -1 and 1, while
		/// ASC without NULLS FIRST gives 1 and -1. These are passed to the criteria before ordering
		/// is applied.
		/// </summary>
		public override void ApplyOrdering(BindContext context)
		{
			if (this.HasOrdering() && this.orderSpecs != null)
			{
				int[] array = new int[this.orderSpecs.Size()];
				int[] array2 = new int[this.orderSpecs.Size()];
				int num = 0;
				using (CData.Sql.SqlCollectionEnum<CData.Sql.SqlOrderSpec> enumerator = this.orderSpecs.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						CData.Sql.SqlOrderSpec current = enumerator.Current;
						array[num] = (object.Equals(current.GetOrder(), CData.Sql.SortOrder.Desc) ? -1 : 1);
						array2[num++] = (current.IsNullsFirst() ? 1 : -1);
					}
				}
				this.criteria.SetSortDirections(array, array2);
			}
			this.criteria.ApplyOrdering(context);
		}

		public override CriteriaValue FindChild(EvalContext context)
		{
			CriteriaValue result = this.criteria.FindChild(context);
			return result;
		}

		public override bool IsFlat()
		{
			bool result = this.criteria.IsFlat();
			return result;
		}

		/// <summary>
		/// Grouping, ordering and node presence are each reported as true if either this clause or
		/// any ancestor has them.
		/// </summary>
		public override bool HasGrouping()
		{
			bool result = (this.GetParent() != null && this.GetParent().HasGrouping()) || this.hasGrouping;
			return result;
		}

		public override bool HasOrdering()
		{
			bool result = (this.GetParent() != null && this.GetParent().HasOrdering()) || this.orderSpecs != null;
			return result;
		}

		public override bool HasNodes()
		{
			bool result = (this.GetParent() != null && this.GetParent().HasNodes()) || (this.criteria != null && this.criteria.HasNodes());
			return result;
		}

		public override void ApplyFilter(IGroupMap groups)
		{
			if (this.criteria != null)
			{
				this.criteria.ApplyFilter(groups);
			}
		}

		public override string GetAlias()
		{
			string result = null;
			return result;
		}

		public override string GetTableName()
		{
			string result = null;
			return result;
		}

		public override int GetSortRank()
		{
			int result = 2147483647;
			return result;
		}

		public override int GetPriority()
		{
			int result = 2147483647;
			return result;
		}

		/// <summary>
		/// Finds the first criterion that is the node itself or one of its ancestors, and moves it
		/// to index 0. The walk stops at the first ancestor that has no parent, so the topmost node
		/// is never compared. With no criteria yet, nothing happens.
		/// </summary>
		internal void MoveToFront(ChildNode node)
		{
			if (this.criteria == null)
			{
				return;
			}
			for (int i = 0; i < this.criteria.Size(); i++)
			{
				CriteriaValue item = this.criteria.Get(i);
				ConditionNode ancestor = node;
				while (ancestor.GetParent() != null)
				{
					if (item == ancestor)
					{
						CriteriaValue value = this.criteria.Get(i);
						this.criteria.RemoveAt(i);
						this.criteria.Insert(0, value);
						return;
					}
					ancestor = ancestor.GetParent();
				}
			}
		}

		public override ConditionNode[] GetChildren()
		{
			ConditionNode[] result = this.criteria.GetChildren();
			return result;
		}

		/// <summary>
		/// Only nodes listed in the order map are removed. Their criterion, spec and child are all
		/// dropped. When the last spec goes, orderSpecs becomes null, so this clause alone no
		/// longer reports ordering.
		/// </summary>
		public void RemoveOrder(ChildNode node)
		{
			if (!this.HasOrdering() || this.orderMap == null)
			{
				return;
			}
			if (this.orderMap.ContainsKey((ConditionNode)node))
			{
				CData.Sql.SqlOrderSpec item = this.orderMap.Get((ConditionNode)node);
				this.criteria.Remove(node);
				this.orderSpecs.Remove(item);
				if (this.orderSpecs.Size() == 0)
				{
					this.orderSpecs = null;
				}
				base.RemoveChild(item);
			}
		}

		public void SetOrderMap(StringDictionary<ConditionNode, CData.Sql.SqlOrderSpec> map)
		{
			this.orderMap = map;
		}

		public bool IsAggregate()
		{
			bool result = false;
			return result;
		}

		public bool IsCorrelated()
		{
			bool result = false;
			return result;
		}
	}
}
