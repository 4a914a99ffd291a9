/*
 * COUNT_BIG aggregate, passing return type 12 to the base constructor.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal sealed class CountBigFunction : AggregateFunction
	{
		public CountBigFunction() : base(AggregateFunction.CountBigName, 12) {
		}
	}
}
