/*
 * A NOT condition node that wraps one child condition and inverts its value using three-valued
 * logic. It takes its alias from the joined table, if there is one, and requests a full scan if
 * either its base or the constructor flag asks for one.
 */
using System;
using EvdeFen.Sql;



using ODataProvider;
namespace ODataProvider
{
	internal class NotCondition : WrappedExpression, ConditionNode, ConditionBase
	{
		private bool requiresFullScan;

		private string alias;

		private SqlConditionNot condition;

		public NotCondition(SqlConditionNot notCondition, ConditionNode parent, SqlJoin join, bool fullScan) : base("NOT", parent)
		{
			this.requiresFullScan = fullScan;
			this.AddChild(notCondition);
			this.condition = notCondition;
			// The alias stays null when there is no join or the join has no table, and HasAlias
			// then falls back to the base.
			SqlTable sqlTable = (join == null) ? null : join.GetTable();
			this.alias = ((sqlTable == null) ? null : sqlTable.GetAlias());
		}

		public SqlExpression GetCondition()
		{
			return this.condition;
		}

		/// <summary>
		/// After base binding, the node adopts its child's value type. This step is skipped if
		/// there is no child.
		/// </summary>
		public override void CQ(BindContext context)
		{
			base.CQ(context);
			ConditionNode operand = this.GetChild();
			if (operand != null)
			{
				this.SetValueType(operand.GetValueType());
			}
		}

		/// <summary>
		/// A null input gives Unknown. Only a value equal to True becomes False, and any other
		/// non-null value becomes True.
		/// </summary>
		protected override CriteriaValue NegateValue(CriteriaValue value)
		{
			CriteriaValue result;
			if (value.IsNull())
			{
				result = CriteriaResult.Unknown;
			}
			else
			{
				result = ((value.CompareTo(CriteriaResult.True) == 0) ? CriteriaResult.False : CriteriaResult.True);
			}
			return result;
		}

		public override bool IsSingleOperand()
		{
			return true;
		}

		public override bool NeedsFullScan()
		{
			return base.NeedsFullScan() || this.requiresFullScan;
		}

		public override bool HasAlias()
		{
			return this.alias != null || base.HasAlias();
		}

		public override string GetAlias()
		{
			return this.alias;
		}

		/// <summary>
		/// Normalizing a value here means negating it.
		/// </summary>
		protected override CriteriaValue NormalizeValue(CriteriaValue value)
		{
			return this.NegateValue(value);
		}
	}
}
