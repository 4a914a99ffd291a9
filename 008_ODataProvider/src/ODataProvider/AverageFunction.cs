/*
 * Result typing shared by the MEDIAN, STDEV, STDEVP, VAR and VARP subclasses through the protected
 * name constructor.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal class AverageFunction : AggregateFunction
	{
		public AverageFunction() : base(AggregateFunction.AvgName) {
		}
		protected AverageFunction(string name) : base(name) {
		}
		protected override IFunctionArg CreateResultArgument(IFunctionArg[] args) {
			ColumnInfo dynamicBinding = args[0].GetDynamicBinding();
			IFunctionArg result;
			bool flag = dynamicBinding == null;
			if (flag) {
				result = null;
			}
			else {
				int num = dynamicBinding.GetDataType();
				// Type code 7 passes through and every other code becomes 8; for example, 11 gives
				// 8. The column size is kept either way.
				if (num != 7) {
					num = 8;
				}
				result = new FunctionArgument(new MetaInfo(-1, "", "", "", "", this.GetName(), this.GetName(), num, 0, dynamicBinding.GetColumnSize(), 0, 0, false, false, false, true, true, false, false, null, null, null), null);
			}
			return result;
		}
	}
}
