using System;

using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// Visitor holding another visitor, which Ip returns; a null node is skipped.
	/// </summary>
	internal abstract class DelegatingVisitor<TResult> : CtQ<TResult>
	{
		private CtQ<TResult> inner;
		public DelegatingVisitor(CtQ<TResult> inner) {
			this.inner = inner;
		}
		public void IR<TNode>(Chk<TNode, TResult> node) {
			try {
				bool flag = node != null;
				if (flag) {
					this.Visit<TNode>(node);
				}
			} catch (Exception ex) {
				// Rethrowing this way restarts the exception's stack trace at this method.
				throw ex;
			}
		}
		public CtQ<TResult> Ip() {
			return this.inner;
		}
		protected abstract void Visit<TNode>(Chk<TNode, TResult> node);
	}
}
