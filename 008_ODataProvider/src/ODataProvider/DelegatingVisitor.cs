/*
 * Node that keeps an inner node, returned by Ip(). IR hands each non-null visitor to the
 * subclass's Visit and ignores a null one.
 */
using System;

using EvdeFen.Sql;

namespace ODataProvider
{
	internal abstract class DelegatingVisitor<TResult> : IQueryBuilderNode<TResult>
	{
		private IQueryBuilderNode<TResult> inner;
		public DelegatingVisitor(IQueryBuilderNode<TResult> inner) {
			this.inner = inner;
		}
		public void IR<TNode>(IQueryBuilderVisitor<TNode, TResult> node) {
			try {
				bool flag = node != null;
				if (flag) {
					this.Visit<TNode>(node);
				}
			} catch (Exception ex) {
				throw ex;
			}
		}
		public IQueryBuilderNode<TResult> Ip() {
			return this.inner;
		}
		protected abstract void Visit<TNode>(IQueryBuilderVisitor<TNode, TResult> node);
	}
}
