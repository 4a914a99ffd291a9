/*
 * Operand that holds a value and an integer type code, -99 when none is given; ReadValue returns
 * the code.
 */
namespace GoogleSheets
{
	internal class ValueOperand : OperandOps, IOperand
	{
		private int valueCode;

		public ValueOperand(object value) : this(value, -99)
		{
		}

		public ValueOperand(object value, int code) : base(value)
		{
			valueCode = code;
		}

		public override int ReadValue()
		{
			return valueCode;
		}
	}
}
