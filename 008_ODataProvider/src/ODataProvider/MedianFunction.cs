/*
 * MEDIAN aggregate typed like AVG: type 7 stays and other types become 8.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal sealed class MedianFunction : AverageFunction
	{
		public MedianFunction() : base(AggregateFunction.MedianName) {
		}
	}
}
