/*
 * Transaction that forwards Commit and Rollback to its connection and permits only one of them;
 * after either, the transaction is closed and a second call throws InvalidOperationException.
 * Disposing an open transaction rolls it back, and the default isolation level is ReadCommitted.
 */
namespace System.Data.CData.SharePoint {
	public class SharePointTransaction : Common.DbTransaction {
    private SharePointConnection connection;
		private bool open;
			
		private IsolationLevel isolationLevel;

		public SharePointTransaction(SharePointConnection connection) : this(connection, IsolationLevel.ReadCommitted) {}

		public SharePointTransaction(SharePointConnection connection, IsolationLevel isolationLevel) {
			this.connection = connection;
			open = true;
			this.isolationLevel = isolationLevel;
		}

		public override IsolationLevel IsolationLevel {
			get {
				return isolationLevel;
			}
		}

		public override void Commit() {
			if (!open) {
				throw new InvalidOperationException(ODataProvider.ErrorFactory2.Localize("Transaction has already been committed or is not pending", new object[0]));
			}
			if (connection != null) {
				connection.CommitTransaction();
			}
			// The flag is cleared only after the connection call returns, so if CommitTransaction
			// throws, the transaction stays open and Dispose will attempt a rollback.
			open = false;
		}

    public override void Rollback() {
      if (!open) {
        throw new InvalidOperationException(ODataProvider.ErrorFactory2.Localize("Transaction has already been committed or is not pending", new object[0]));
      }
      if (connection != null) {
       connection.RollbackTransaction();
      }
      open = false;
    }
      
		protected override Common.DbConnection DbConnection {
			get {
				return connection;
			}
		}

    public SharePointConnection Connection {
      get {
        return connection;
      }
    }
    /// <summary>
    /// With disposing false nothing happens, so no rollback is attempted from a finalizer.
    /// </summary>
    protected override void Dispose(bool disposing) {
      if (disposing) {
        if (open && null != Connection) {
          // If we hold an open transaction, roll it back.
          Rollback();
        }
      }
    }

  }
}
