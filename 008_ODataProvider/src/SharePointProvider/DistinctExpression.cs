/*
 * Wrapper that removes repeated values for DISTINCT. A value passes through the first time it is
 * seen and becomes the null entry after that. The set of seen values is cleared whenever
 * parameters are applied.
 */
using System;
using EvdeFen.Sql;

namespace SharePointProvider
{
	internal class DistinctExpression : WrappedExpression
	{
		private TypedHashtable<object, object> seenValues = new TypedHashtable<object, object>();

		private static IEntry nullEntry = ValueEntry.Null;

		public DistinctExpression(SqlFormulaColumn formula, JoinNode owner) : base("DISTINCT", owner)
		{
			this.SetOwnerValue(formula);
		}

		public override void SetSource(ISqlNode parent, ISqlNode child)
		{
			// A DISTINCT over a column named '*' is rejected before the source is stored.
			bool flag = child != null && child is IColumnNode;
			if (flag)
			{
				flag = StringUtil.EqualsIgnoreCase(((IColumnNode)child).GetName2(), "*");
				if (flag)
				{
					throw new Exception("Incorrect syntax near '*': " + this.GetDisplayName());
				}
			}
			base.SetSource(parent, child);
		}

		public override void ApplyParameters(IQueryProvider provider)
		{
			base.ApplyParameters(provider);
			this.seenValues.Clear();
		}

		protected override IEntry TransformPrimary(IEntry entry)
		{
			// Empty entries are never recorded, so they always map to the null entry.
			bool flag = entry == null || entry.IsEmpty();
			IEntry result;
			if (flag)
			{
				result = DistinctExpression.nullEntry;
			}
			else
			{
				flag = this.seenValues.ContainsKey(entry.GetValue());
				if (flag)
				{
					result = DistinctExpression.nullEntry;
				}
				else
				{
					this.seenValues.Put(entry.GetValue(), DistinctExpression.nullEntry);
					result = entry;
				}
			}
			return result;
		}

		protected override IEntry TransformSecondary(IEntry entry)
		{
			return entry;
		}

		protected override ColumnInfo CreateColumnInfo()
		{
			// Column metadata is taken from the single wrapped child.
			return ((JoinNode)this.GetChildren().ItemAt(0)).GetColumnInfoAt(-1);
		}
	}
}
