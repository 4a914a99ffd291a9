/*
 * Expression node that wraps a single source node. ResolveValue passes the source's value through
 * TransformPrimary, and ResolveByIndex passes it through TransformSecondary. HasValue,
 * GetAliasName and ApplyParameters forward directly to the source, so SetSource must be called
 * before any of them.
 */
namespace SharePointProvider
{
	internal abstract class WrappedExpression : ExpressionNode
	{
		private ISqlNode source;

		private ItemList<ISqlNode> children;

		private int state = 0;

		protected abstract IEntry TransformPrimary(IEntry entry);

		protected abstract IEntry TransformSecondary(IEntry entry);

		protected WrappedExpression(string name, JoinNode owner) : base(name, owner)
		{
		}

		public override void SetSource(ISqlNode parent, ISqlNode child)
		{
			this.source = child;
			// Clearing the cached list makes GetChildren rebuild it around the new source.
			this.children = null;
		}

		public override ItemList<ISqlNode> GetChildren()
		{
			bool flag = this.children != null;
			ItemList<ISqlNode> result;
			if (flag)
			{
				result = this.children;
			}
			else
			{
				flag = (this.source != null);
				if (flag)
				{
					// Built on first use and cached. It stays null while no source is set.
					this.children = new ItemList<ISqlNode>();
					this.children.Add(this.source);
				}
				result = this.children;
			}
			return result;
		}

		public override bool HasValue()
		{
			return this.source.HasValue();
		}

		public override string GetAliasName()
		{
			return this.source.GetAliasName();
		}

		public override void ApplyParameters(IQueryProvider provider)
		{
			((JoinNode)this.source).ApplyParameters(provider);
		}

		public override IEntry ResolveValue(Row row)
		{
			return this.TransformPrimary(((JoinNode)this.source).ResolveValue(row));
		}

		public override IEntry ResolveByIndex(Row row)
		{
			return this.TransformSecondary(((JoinNode)this.source).ResolveByIndex(row));
		}
	}
}
