/*
 * Narrows QueryCapabilityEvaluator so that a formula column named count, compared without regard
 * to case, is never accepted; all other columns go through the base checks.
 */
using EvdeFen.Sql;

namespace ODataProvider{
	internal class CountFormulaAwareEvaluator : QueryCapabilityEvaluator
	{
		protected internal override bool ValidateColumn(SqlColumn b)
		{
			bool isCountFormula = b is SqlFormulaColumn && StringHelper.EqualsIgnoreCase("count", b.GetColumnName());
			if (isCountFormula)
			{
				return false;
			}

			return base.ValidateColumn(b);
		}
	}
}
