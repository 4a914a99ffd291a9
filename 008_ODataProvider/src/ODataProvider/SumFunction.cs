/*
 * SUM aggregate that widens some argument types before building the result metadata.
 */
using EvdeFen.Sql;

namespace ODataProvider
{
	internal sealed class SumFunction : AggregateFunction
	{
		public SumFunction() : base(AggregateFunction.SumName) {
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
				// Maps 2 to 11, and both 10 and 11 to 12; other codes, such as 7, stay as they
				// are.
				switch(num)
				{
				case 2:
					num = 11;
					break;
				case 10:
				case 11:
					num = 12;
					break;
				}
				result = new FunctionArgument(new MetaInfo(-1, "", "", "", "", this.GetName(), this.GetName(), num, 0, dynamicBinding.GetColumnSize(), 0, 0, false, false, false, true, true, false, false, null, null, null), null);
			}
			return result;
		}
	}
}
