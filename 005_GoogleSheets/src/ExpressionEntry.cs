/*
 * Pairs a condition expression with its rank; ApplyRank may replace the expression.
 */
namespace GoogleSheets {
	internal class ExpressionEntry {
		public object expression;
		public EvdeFen.Sql.OperationRank rank;
		public ExpressionEntry(object expression,EvdeFen.Sql.OperationRank rank) {
			this.expression=expression;
			this.rank=rank;
		}
	}
}
