/*
 * COUNT aggregate, which supplies its name and a fixed return type code.
 */
namespace SharePointProvider
{
	internal sealed class CountFunction : AggregateFunction
	{
		public CountFunction() : base("COUNT", 11)
		{
		}
	}
}
