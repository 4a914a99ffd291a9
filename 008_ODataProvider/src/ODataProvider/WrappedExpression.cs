/*
 * Base class for expressions that wrap one child condition. Binding, alias, CI and the column
 * lookup forward to the child. Co passes the child's CD result through the NegateValue hook, and
 * Cv passes the child's Cv result through NormalizeValue.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal abstract class WrappedExpression : ExpressionBase
	{
		protected WrappedExpression(string name, ConditionNode child) : base(name, child) {
		}
		protected ConditionNode GetChild() {
			return this.g;
		}
		/// <summary>
		/// Replacing the child drops the cached list, so CC rebuilds it around the new child.
		/// </summary>
		public override void gv(ChildNode previous, ChildNode child) {
			this.g = child;
			this.v = null;
		}
		/// <summary>
		/// Builds the one-element child list lazily and caches it; with no child it returns null.
		/// </summary>
		public override ValueList<ChildNode> CC() {
			ValueList<ChildNode> result;
			bool flag = this.v != null;
			if (flag) {
				result = this.v;
			}
			else {
				flag = (this.g != null);
				if (flag) {
					this.v = new ValueList<ChildNode>();
					this.v.Add(this.g);
				}
				result = this.v;
			}
			return result;
		}
		public override bool CI() {
			return ((ConditionNode) this.g).CI();
		}
		public override string GetAlias() {
			return this.g.GetAlias();
		}
		public override void CQ(BindContext bindContext) {
			((ConditionNode) this.g).CQ(bindContext);
		}
		protected override CriteriaValue Co(EvalContext context) {
			return this.NegateValue(((ConditionNode) this.g).CD(context));
		}
		public override CriteriaValue Cv(EvalContext context) {
			return this.NormalizeValue(((ConditionNode) this.g).Cv(context));
		}
		/// <summary>
		/// Without a child, the column comes from a(bias).
		/// </summary>
		protected override EvdeFen.Sql.ColumnInfo gS(int bias, int row)
		{
			return (this.g == null) ? this.a(bias) : this.g.gJ(bias, row);
		}
		private ChildNode g;
		private ValueList<ChildNode> v;

		protected abstract CriteriaValue NegateValue(CriteriaValue value);
		protected abstract CriteriaValue NormalizeValue(CriteriaValue value);
	}
}
