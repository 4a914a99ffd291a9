using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// A function a query names, with its name, return type and argument count; the aggregates
	/// (AggregateFunction) derive from it. ED tells whether its result type comes from the column
	/// metadata of its argument rather than from its declared return type.
	/// </summary>
	internal abstract class DynamicFunction : IFunction
	{
		private readonly string name;
		private readonly int returnType;
		private readonly int minArgs;
		private readonly int maxArgs;

		protected DynamicFunction(string name, int returnType, int minArgs, int maxArgs)
		{
			this.name = name;
			this.returnType = returnType;
			this.minArgs = minArgs;
			this.maxArgs = maxArgs;
		}

		public string GetName() { return this.name; }
		public int GetReturnDataType() { return this.returnType; }
		public int GetMinArgs() { return this.minArgs; }
		public int GetMaxArgs() { return this.maxArgs; }

		/// <summary>Whether the result type comes from the argument's column metadata.</summary>
		public virtual bool ED() { return false; }

		public virtual bool IsAggregateFunction() { return false; }
		public virtual bool IsServerSideFunction() { return false; }
		public virtual bool IsEvaluatedOnServer() { return this.IsServerSideFunction(); }
		public abstract IFunctionArg Prepare(IFunctionArg[] args);
		public abstract object Evaluate(object[] values);
	}

	/// <summary>An argument or result of a function: bound to a column, or to a fixed value.</summary>
	internal sealed class FunctionArgument : IFunctionArg
	{
		private readonly ColumnInfo dynamicBinding;
		private readonly SqlValue staticBinding;

		public FunctionArgument(ColumnInfo dynamicBinding, SqlValue staticBinding)
		{
			this.dynamicBinding = dynamicBinding;
			this.staticBinding = staticBinding;
		}

		public ColumnInfo GetDynamicBinding() { return this.dynamicBinding; }
		public SqlValue GetStaticBinding() { return this.staticBinding; }
	}
}
