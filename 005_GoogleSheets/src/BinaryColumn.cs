/*
 * Base for computed columns with two operand sources. For each row, BuildOperand takes each side's
 * operand and passes both to Combine; at the end, Finish passes both sides' Finish results to
 * CombineFinal. The sources list is cached and rebuilt after either side changes.
 */
using System.Diagnostics.Contracts;
namespace GoogleSheets
{
	internal abstract class BinaryColumn : ComputedColumn
	{
		private IColumnSource left;

		private IColumnSource right;

		/// <summary>
		/// Cached list with left before right; null means it is rebuilt on the next GetSources.
		/// </summary>
		private ExpressionList<IColumnSource> sources;

		protected BinaryColumn(string alias, IColumnExpression inner) : base(alias, inner)
		{
		}

		protected abstract IOperand Combine(IOperand leftOperand, IOperand rightOperand);

		protected abstract IOperand CombineFinal(IOperand leftOperand, IOperand rightOperand);

		internal void SetLeft(IColumnSource source)
		{
			this.left = source;
			this.sources = null;
		}

		internal void SetRight(IColumnSource source)
		{
			this.right = source;
			this.sources = null;
		}

		internal IColumnSource GetLeft()
		{
			IColumnSource result = this.left;
			return result;
		}

		internal IColumnSource GetRight()
		{
			IColumnSource result = this.right;
			return result;
		}

		/// <summary>
		/// Compares by reference and checks both sides, so an expression used on both sides is
		/// replaced on both.
		/// </summary>
		public override void ReplaceSource(IColumnSource oldSource, IColumnSource newSource)
		{
			if (this.left == oldSource)
			{
				this.SetLeft(newSource);
			}
			if (this.right == oldSource)
			{
				this.SetRight(newSource);
			}
		}

		/// <summary>
		/// A missing side counts as resolved; only sides that are present must resolve.
		/// </summary>
		public override bool IsResolved()
		{
			bool result = (this.left == null || ((IColumnExpression)this.left).IsResolved()) && (this.right == null || ((IColumnExpression)this.right).IsResolved());
			return result;
		}

		public override void Prepare(IParameterSink sink)
		{
			if (this.left != null)
			{
				((IColumnExpression)this.left).Prepare(sink);
			}
			if (this.right != null)
			{
				((IColumnExpression)this.right).Prepare(sink);
			}
		}

		/// <summary>
		/// Returns null when neither side is set; otherwise a list with the left side before the
		/// right.
		/// </summary>
		public override ExpressionList<IColumnSource> GetSources()
		{
			ExpressionList<IColumnSource> result;
			if (this.sources != null)
			{
				result = this.sources;
			}
			else
			{
				if (!(this.left == null && this.right == null))
				{
					this.sources = new ExpressionList<IColumnSource>();
					if (this.left != null)
					{
						this.sources.Add(this.left);
					}
					if (this.right != null)
					{
						this.sources.Add(this.right);
					}
				}
				result = this.sources;
			}
			return result;
		}

		/// <summary>
		/// Both sides must be set here, although Prepare and IsResolved accept missing sides.
		/// </summary>
		protected override IOperand BuildOperand(IOperandList operands)
		{
			Contract.Assert(this.left != null && this.right != null);
			IOperand result = this.Combine(((IColumnExpression)this.left).GetOperand(operands), ((IColumnExpression)this.right).GetOperand(operands));
			return result;
		}

		public override IOperand Finish(IOperandList operands)
		{
			Contract.Assert(this.left != null && this.right != null);
			IOperand result = this.CombineFinal(((IColumnExpression)this.left).Finish(operands), ((IColumnExpression)this.right).Finish(operands));
			return result;
		}
	}
}
