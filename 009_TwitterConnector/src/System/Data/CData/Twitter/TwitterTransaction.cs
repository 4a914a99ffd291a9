/*
 * Tracks only whether a connection's transaction is still open, with no effect on the service.
 * Commit and Rollback each close it, and either one throws once it is already closed.
 */
using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.Twitter
{
    /// <summary>
    /// A transaction on a TwitterConnection. The service has none, so Commit and Rollback only end
    /// it; each may be called once.
    /// </summary>
    public class TwitterTransaction : DbTransaction
    {
        private readonly TwitterConnection connection;
        private readonly IsolationLevel isolationLevel;
        /// <summary>
        /// True from construction until Commit or Rollback.
        /// </summary>
        private bool open;

        /// <summary>
        /// Defaults to ReadCommitted; the level is only reported back.
        /// </summary>
        public TwitterTransaction(TwitterConnection connection) : this(connection, IsolationLevel.ReadCommitted)
        {
        }

        public TwitterTransaction(TwitterConnection connection, IsolationLevel isolationLevel)
        {
            this.connection = connection;
            this.isolationLevel = isolationLevel;
            this.open = true;
        }

        public override IsolationLevel IsolationLevel { get { return isolationLevel; } }

        public new TwitterConnection Connection { get { return connection; } }

        protected override DbConnection DbConnection { get { return connection; } }

        public override void Commit()
        {
            // Any end after the first throws, so Commit followed by Rollback throws as well.
            if (!open)
                throw new InvalidOperationException("Transaction has already been committed or is not pending");
            open = false;
        }

        public override void Rollback()
        {
            if (!open)
                throw new InvalidOperationException("Transaction has already been committed or is not pending");
            open = false;
        }
    }
}
