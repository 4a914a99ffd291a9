/*
 * Base for columns computed from other expressions. CreateOperand hands off to BuildOperand, there
 * is no text name, and position and width both report int.MaxValue instead of a real slot.
 */
namespace GoogleSheets
{
	internal abstract class ComputedColumn : ColumnExpressionBase, IColumnSource, IColumnExpression, IExpressionNode, IOperand
	{
		protected ComputedColumn(string alias, IColumnExpression inner) : base(alias, inner)
		{
		}

		protected abstract IOperand BuildOperand(IOperandList operands);

		protected override IOperand CreateOperand(IOperandList operands)
		{
			IOperand result = this.BuildOperand(operands);
			return result;
		}

		/// <summary>
		/// Null here makes BuildColumnInfo use an empty name.
		/// </summary>
		public override string GetTextName()
		{
			return null;
		}

		public override int GetPosition()
		{
			int result = 2147483647;
			return result;
		}

		public override int GetWidth()
		{
			int result = 2147483647;
			return result;
		}

		public override IColumnExpression[] GetOperands()
		{
			IColumnExpression[] operands = new IColumnExpression[1];
			operands[0] = this;
			return operands;
		}

		public bool IsWindowed()
		{
			return false;
		}

		public bool IsCorrelated()
		{
			return false;
		}
	}
}
