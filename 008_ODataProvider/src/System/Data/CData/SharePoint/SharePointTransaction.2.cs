/*
 * Transaction that can be finished once: Commit or Rollback forwards to the connection, then marks
 * the transaction finished. A second finish throws. Disposing a transaction that is still pending
 * rolls it back.
 */
namespace System.Data.CData.SharePoint
{
    using System;
    using System.Data;

    public class SharePointTransaction : System.Data.Common.DbTransaction
    {
        private SharePointConnection connection;
        /// <summary>
        /// True from construction until a Commit or Rollback completes.
        /// </summary>
        private bool open;
        private IsolationLevel isolationLevel;

        /// <summary>
        /// Without an explicit level, ReadCommitted is recorded.
        /// </summary>
        public SharePointTransaction(SharePointConnection connection)
            : this(connection, IsolationLevel.ReadCommitted)
        { }

        public SharePointTransaction(SharePointConnection connection, IsolationLevel isolationLevel) {
            this.connection = connection;
            this.open = true;
            this.isolationLevel = isolationLevel;
        }

        public override IsolationLevel IsolationLevel
        {
            get
            {
                return isolationLevel;
            }
        }

        /// <summary>
        /// A second Commit, or a Commit after Rollback, throws. With a null connection the
        /// transaction is only marked finished.
        /// </summary>
        public override void Commit() {
            if (!open) {
                throw new System.InvalidOperationException(SharePointProvider.ExceptionFactory.O("Transaction has already been committed or is not pending", new object[0]));
            }
            if (connection != null) {
                connection.CommitTransaction();
            }
            // This is set only after CommitTransaction returns, so if that call throws the
            // transaction stays pending.
            this.open = false;
        }

        public override void Rollback() {
            if (!open) {
                throw new System.InvalidOperationException(SharePointProvider.ExceptionFactory.O("Transaction has already been committed or is not pending", new object[0]));
            }
            if (connection != null) {
                connection.RollbackTransaction();
            }
            this.open = false;
        }

        protected override System.Data.Common.DbConnection DbConnection
        {
            get { return this.connection; }
        }

        public SharePointConnection Connection {
            get { return this.connection; }
        }
        /// <summary>
        /// Rolls back only when disposing and only if the transaction is still pending with a
        /// connection. A finished transaction is left untouched.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing) {
                if (this.open && null != this.Connection) {
                    this.Rollback();
                }
            }
        }
    }
}
