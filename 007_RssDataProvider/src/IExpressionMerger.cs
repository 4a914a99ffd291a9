/*
 * Declares an equality test and a combining step, each taking a pair of SqlExpression values.
 */
namespace RssDataProvider
{
	internal interface IExpressionMerger {
		bool AreEqual(EvdeFen.Sql.SqlExpression left, EvdeFen.Sql.SqlExpression right);
		EvdeFen.Sql.SqlExpression Combine(EvdeFen.Sql.SqlExpression left, EvdeFen.Sql.SqlExpression right);
	}
}
