/*
 * VARP aggregate typed like AVG: type 7 stays and other types become 8.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal sealed class VarpFunction : AverageFunction
	{
		public VarpFunction() : base(AggregateFunction.VarpName) {
		}
	}
}
