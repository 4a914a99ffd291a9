/*
 * MAX aggregate; its result takes the argument's data type and column size.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal sealed class MaxFunction : AggregateFunction
	{
		public MaxFunction() : base(AggregateFunction.MaxName) {
		}
	}
}
