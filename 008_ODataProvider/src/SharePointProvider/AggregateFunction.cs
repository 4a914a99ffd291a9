/*
 * Base class for aggregate functions. IsEvaluatedOnServer reports true, so the local Evaluate only
 * returns null.
 */
namespace SharePointProvider
{
	internal class AggregateFunction : ServerFunction
	{
		protected AggregateFunction(string name, int returnType) : base(name, returnType, 1, 1)
		{
		}

		protected AggregateFunction(string name) : base(name, -1, 1, 1)
		{
		}

		public override object Evaluate(object[] args)
		{
			return null;
		}

		public override bool IsEvaluatedOnServer()
		{
			return true;
		}
	}
}
