/*
 * Declares the SUM, AVG, MIN and MAX aggregates. Each one only supplies its name, and AVG also
 * fixes a return type code.
 */
namespace SharePointProvider
{
	internal sealed class SumFunction : AggregateFunction
	{
		public SumFunction() : base("SUM")
		{
		}
	}
	internal sealed class AverageFunction : AggregateFunction
	{
		public AverageFunction() : base("AVG", 8)
		{
		}
	}
	internal sealed class MinFunction : AggregateFunction
	{
		public MinFunction() : base("MIN")
		{
		}
	}
	internal sealed class MaxFunction : AggregateFunction
	{
		public MaxFunction() : base("MAX")
		{
		}
	}
}
