/*
 * Base class for the one-argument aggregate functions, which report themselves as server-side and
 * aggregate and return null from Evaluate. Prepare rejects any argument count other than one. It
 * then asks the overridable CreateResultArgument for result metadata; subclasses override that
 * step only to change the result type. If the argument has no dynamic binding, the result carries
 * the argument's static value, or the SqlValue null instance when that is missing too.
 */
using System;

using EvdeFen.Sql;

namespace ODataProvider
{
	internal abstract class AggregateFunction : DynamicFunction
	{
		public static string AvgName = "AVG";
		public static string StdevName = "STDEV";
		public static string StdevpName = "STDEVP";
		public static string VarName = "VAR";
		public static string VarpName = "VARP";
		public static string MedianName = "MEDIAN";
		public static string SumName = "SUM";
		public static string MaxName = "MAX";
		public static string MinName = "MIN";
		public static string CountName = "COUNT";
		public static string CountBigName = "COUNT_BIG";
		protected AggregateFunction(string name, int returnType) : base(name, returnType, 1, 1) {
		}
		/// <summary>
		/// The name-only constructor passes -99 where the other constructor passes an explicit
		/// return type.
		/// </summary>
		protected AggregateFunction(string name) : base(name, -99, 1, 1) {
		}
		/// <summary>
		/// Returns null when the argument has no dynamic binding, which sends Prepare to its
		/// static-value branch. Otherwise the metadata copies the argument's data type and column
		/// size and uses the function name for both name slots.
		/// </summary>
		protected virtual IFunctionArg CreateResultArgument(IFunctionArg[] args) {
			ColumnInfo dynamicBinding = args[0].GetDynamicBinding();
			IFunctionArg result;
			bool flag = dynamicBinding == null;
			if (flag) {
				result = null;
			}
			else {
				result = new FunctionArgument(new MetaInfo(-1, "", "", "", "", this.GetName(), this.GetName(), dynamicBinding.GetDataType(), 0, dynamicBinding.GetColumnSize(), 0, 0, false, false, false, true, true, false, false, null, null, null), null);
			}
			return result;
		}
		public override bool ED() {
			return true;
		}
		public override object Evaluate(object[] values) {
			return null;
		}
		public override bool IsServerSideFunction() {
			return true;
		}
		public override bool IsAggregateFunction() {
			return true;
		}
		public override IFunctionArg Prepare(IFunctionArg[] args) {
			bool flag = args.Length != 1;
			if (flag) {
				throw new Exception("Wrong list of parameters in the aggregate function " + this.GetName());
			}
			IFunctionArg functionArg = this.CreateResultArgument(args);
			bool flag2 = functionArg != null;
			IFunctionArg result;
			if (flag2) {
				result = functionArg;
			}
			else {
				SqlValue staticBinding = args[0].GetStaticBinding();
				flag2 = (staticBinding == null);
				if (flag2) {
					staticBinding = SqlValue.GetNullValueInstance();
				}
				result = new FunctionArgument(null, staticBinding);
			}
			return result;
		}
	}
}
