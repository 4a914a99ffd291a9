/*
 * Operand that holds a fixed value and its printed text, with shared instances for 1, -1, 0 and
 * null.
 */
namespace GoogleSheets
{
	internal class ConstantValue : ValueOperand
	{
		public static ConstantValue One = new ConstantValue(1, "1");

		public static ConstantValue MinusOne = new ConstantValue(-1, "-1");

		public static ConstantValue Zero = new ConstantValue(0, "0");

		public static ConstantValue Null = new ConstantValue(null, "<null>");

		private string text;

		public ConstantValue(object value, string text) : this(value, text, -99)
		{
		}

		public ConstantValue(object value, string text, int code) : base(value, code)
		{
			this.text = text;
		}

		/// <summary>
		/// The copy keeps the value, the text and the type code read through ReadValue.
		/// </summary>
		public virtual IOperand Copy()
		{
			IOperand result = new ConstantValue(this.GetValue(), this.text, this.ReadValue());
			return result;
		}

		/// <summary>
		/// Does nothing, so ReadOnlySet can't change a constant such as the shared One; SetValue is
		/// the only way to write.
		/// </summary>
		public override void ReadOnlySet(object value)
		{
		}

		public override void SetValue(object value)
		{
			base.ReadOnlySet(value);
		}

		/// <summary>
		/// A null text prints as the Null constant's text, "&lt;null&gt;".
		/// </summary>
		public override string ToString()
		{
			string result = (this.text == null) ? ConstantValue.Null.ToString() : this.text;
			return result;
		}
	}
}
