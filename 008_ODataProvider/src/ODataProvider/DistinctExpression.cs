/*
 * Applies DISTINCT to a wrapped condition by remembering which values it has already let through.
 * NegateValue checks each value against a set kept per group key from IE(), so a value passes once
 * per group. Repeats, null values and values whose CU() holds come back as DuplicateResult. CQ
 * binds the child and then empties every group's set, so each new bind starts with nothing seen.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using EvdeFen.Sql;

namespace ODataProvider
{
	internal class DistinctExpression : WrappedExpression
	{
		/// <summary>
		/// Returned for nulls and repeats; it is also stored as the map value, where only the key
		/// matters.
		/// </summary>
		private static CriteriaValue DuplicateResult = CriteriaOutcome.X;
		/// <summary>
		/// Group used when CA() gives no group context, so all such values share one seen set.
		/// </summary>
		private static EvalContext DefaultGroup = new RowBase(0);
		private StringDictionary<int, StringDictionary<object, object>> seenByGroup = new StringDictionary<int, StringDictionary<object, object>>();
		public DistinctExpression(EvdeFen.Sql.SqlFormulaColumn column, ConditionNode child) : base("DISTINCT", child) {
			this.CL(column);
		}
		/// <summary>
		/// Rejects a '*' column child, so DISTINCT * fails with a syntax error naming CL() before
		/// the base stores the child.
		/// </summary>
		public override void gv(ChildNode previous, ChildNode child) {
			bool flag = child != null && child is ColumnOperand;
			if (flag) {
				flag = AliasHelper.Y(((ColumnOperand) child).HU(), "*");
				if (flag) {
					throw new Exception("Incorrect syntax near '*': " + this.CL());
				}
			}
			base.gv(previous, child);
		}
		public override void CQ(BindContext bindContext) {
			base.CQ(bindContext);
			IEnumerator enumerator = this.seenByGroup.Values.GetEnumerator();
			try {
				while (enumerator.MoveNext()) {
					StringDictionary<object, object> seenValues = (StringDictionary<object, object>) enumerator.Current;
					seenValues.Clear();
				}
			} finally {
				IDisposable disposable = enumerator as IDisposable;
				bool flag = disposable != null;
				if (flag) {
					disposable.Dispose();
				}
			}
		}
		public override void CH(int index) {
			bool flag = base.CA() != null;
			if (flag) {
				base.CA().CH(index);
			}
		}
		protected override CriteriaValue NegateValue(CriteriaValue value) {
			CriteriaValue result;
			bool flag = value == null || value.CU();
			if (flag) {
				result = DistinctExpression.DuplicateResult;
			}
			else {
				EvalContext group;
				// The group comes from CA() when its Cv() holds. Example: Cx() giving 5 in group 2
				// is recorded and returned, a second 5 in group 2 yields DuplicateResult, and a 5
				// in group 3 still passes.
				bool flag2 = base.CA() != null && base.CA().Cv();
				if (flag2) {
					group = ((CGl) base.CA()).Iw();
				}
				else {
					group = DistinctExpression.DefaultGroup;
				}
				flag2 = !this.seenByGroup.ContainsKey(group.IE());
				if (flag2) {
					this.seenByGroup.O(group.IE(), new StringDictionary<object, object>());
				}
				StringDictionary<object, object> seenValues = this.seenByGroup.e(group.IE());
				flag2 = seenValues.ContainsKey(value.Cx());
				if (flag2) {
					result = DistinctExpression.DuplicateResult;
				}
				else {
					seenValues.O(value.Cx(), DistinctExpression.DuplicateResult);
					result = value;
				}
			}
			return result;
		}
		protected override CriteriaValue NormalizeValue(CriteriaValue value) {
			CriteriaValue result = value;
			return result;
		}
	}
}
