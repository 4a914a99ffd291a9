/*
 * MIN aggregate; its result takes the argument's data type and column size.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal sealed class MinFunction : AggregateFunction
	{
		public MinFunction() : base(AggregateFunction.MinName) {
		}
	}
}
