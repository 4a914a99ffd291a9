/*
 * COUNT aggregate, passing return type 11 to the base constructor.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal sealed class CountFunction : AggregateFunction
	{
		public CountFunction() : base(AggregateFunction.CountName, 11) {
		}
	}
}
