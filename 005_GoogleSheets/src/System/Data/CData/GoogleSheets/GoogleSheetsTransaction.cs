/*
 * Tracks one pending transaction on a connection. Commit or Rollback is forwarded to the
 * connection once and then marks the transaction finished, and disposing a still-pending
 * transaction rolls it back.
 */
using System;
using System.Data.Common;
using System.Security.Permissions;
using GoogleSheets;

namespace System.Data.CData.GoogleSheets {
	public class GoogleSheetsTransaction : DbTransaction {
		private GoogleSheetsConnection connection;
		private bool open;
		private IsolationLevel isolationLevel;

		/// <summary>
		/// Defaults to ReadCommitted; the level is only stored and reported.
		/// </summary>
		public GoogleSheetsTransaction(GoogleSheetsConnection connection) : this(connection, IsolationLevel.ReadCommitted) { }

		public GoogleSheetsTransaction(GoogleSheetsConnection connection, IsolationLevel isolationLevel) {
			this.connection = connection;
			this.open = true;
			this.isolationLevel = isolationLevel;
		}

		public override System.Data.IsolationLevel IsolationLevel {
			get { return isolationLevel; }
		}

		public override void Commit() {
			// After either Commit or Rollback, any further Commit or Rollback throws.
			if (!open) {
				throw new InvalidOperationException(Localizer.Format("Transaction has already been committed or is not pending", new object[0]));
			}
			// With no connection the transaction is still marked finished.
			if (connection != null) {
				connection.CommitTransaction();
			}
			this.open = false;
		}

		public override void Rollback() {
			if (!open) {
				throw new InvalidOperationException(Localizer.Format("Transaction has already been committed or is not pending", new object[0]));
			}
			if (connection != null) {
				connection.RollbackTransaction();
			}
			this.open = false;
		}

		protected override DbConnection DbConnection {
			get { return connection; }
		}

		public GoogleSheetsConnection Connection {
			get { return connection; }
		}

		protected override void Dispose(bool disposing) {
			if (disposing) {
				// Only an explicit Dispose rolls back; a call with disposing false does nothing.
				if (open && null != Connection) {
					Rollback();
				}
			}
		}
	}
}
