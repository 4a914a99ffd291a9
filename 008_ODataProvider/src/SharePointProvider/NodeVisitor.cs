/*
 * Request wrapper that holds an inner request, exposed by GetInner. Accept passes a non-null
 * converter to the subclass's VisitNode and ignores a null one.
 */
using System;

namespace SharePointProvider
{
	internal abstract class NodeVisitor<T> : IQueryRequest<T>
	{
		private IQueryRequest<T> inner;

		public NodeVisitor(IQueryRequest<T> inner)
		{
			this.inner = inner;
		}

		public void Accept<TSource>(IConverter<TSource, T> converter)
		{
			try
			{
				bool flag = converter != null;
				if (flag)
				{
					this.VisitNode<TSource>(converter);
				}
			}
			catch (Exception)
			{
				throw;
			}
		}

		public IQueryRequest<T> GetInner()
		{
			return this.inner;
		}

		protected abstract void VisitNode<TSource>(IConverter<TSource, T> converter);
	}
}
