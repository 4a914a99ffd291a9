#region Using Directives
using FacebookConnector;

using System;
using System.Data;
using System.Data.Common;
#endregion

namespace System.Data.CData.Facebook
{
	#region FacebookTransaction class

	///<summary>
	/// Represents a transaction to be made in a database.
	///</summary>
	/// <remarks>
	/// The FacebookTransaction object enables you to establish transactions against the database.
	/// A new FacebookTransaction object is created by calling the
	/// BeginTransaction method of the FacebookConnection object.
	/// A transaction represents a set of changes (insert, update, and delete) to be made in the database.
	/// It can be commited to validate the changes, or it can be rolled back to invalidate the changes.
	/// </remarks>
	public class FacebookTransaction : DbTransaction
	{
		#region Fields
		/// <summary>
		/// May be null. Commit and Rollback then only mark the transaction closed.
		/// </summary>
		private FacebookConnection connection;	
		/// <summary>
		/// True from construction until the first Commit or Rollback. A second call throws
		/// InvalidOperationException.
		/// </summary>
		private bool open;
		private Data.IsolationLevel isolationLevel;
		#endregion

		#region Constructors
		
		/// <summary>
		/// Initializes a new instance of the FacebookTransaction class.
		/// </summary>
		/// <remarks>This constructor is called only by the FacebookTransaction object from an existing FacebookConnection.</remarks>
		/// <param name="connection">A FacebookConnection object on which to relate the transaction.</param>
		public FacebookTransaction(FacebookConnection connection) : this(connection, System.Data.IsolationLevel.ReadCommitted)
		{
		}

		/// <summary>
		/// Initializes a new instance of the FacebookTransaction class.
		/// </summary>
		/// <remarks>This constructor is called only by the FacebookTransaction object after you call FacebookConnection.BeginTransaction.</remarks>
		/// <param name="connection">A FacebookConnection object on which to relate the transaction.</param>
		/// <param name="isolationLevel">A value of the IsolationLevel enumeration that represents the transaction's level of isolation.</param>
		public FacebookTransaction(FacebookConnection connection, IsolationLevel isolationLevel)
		{
			this.connection = connection;
			this.open = true;
			this.isolationLevel = isolationLevel;
		}
		#endregion
		
		#region Properties
		/// <summary>
		/// Gets the IsolationLevel for this transaction.
		/// </summary>
		/// <value>The IsolationLevel for this transaction.</value>
		public override IsolationLevel IsolationLevel
		{
			get { return isolationLevel; }
		}

		#endregion

		#region Methods
		/// <summary>
		/// Commits the database transaction.
		/// </summary>
		public override void Commit()
		{
			// Guards against committing twice, or committing after a rollback.
			if(!open)
				throw new InvalidOperationException(ErrorFactory.Format("Transaction has already been committed or is not pending", new object[0]));
			// The commit goes through the connection, which does nothing when transactions are not
			// enabled.
			if(null != connection)
				connection.CommitTransaction();
			// Set only after CommitTransaction returns. If the commit throws, the transaction
			// stays open and can still be rolled back or disposed.
			open = false;
		}

		/// <summary>
		/// Rolls back a transaction from a pending state.
		/// </summary>
		public override void Rollback()
		{
			// Guards against rolling back twice, or after a commit.
			if(!open)
				throw new InvalidOperationException(ErrorFactory.Format("Transaction has already been committed or is not pending", new object[0]));
			if(null != connection)
				connection.RollbackTransaction();
			// Set only after RollbackTransaction returns. If it throws, the transaction remains
			// open.
			open = false;
		}

		/// <summary>
		/// Specifies the FacebookConnection object associated with the transaction.
		/// </summary>
		/// <remarks>
		/// This returns a reference to a FacebookConnection object.
		/// </remarks>
		protected override System.Data.Common.DbConnection DbConnection
        {
            get { return this.connection; }
        }

		/// <summary>
		/// Specifies the FacebookConnection object associated with the transaction.
		/// </summary>
		/// <remarks>
		/// This returns a reference to a FacebookConnection object.
		/// </remarks>
		public FacebookConnection Connection
		{
			get { return this.connection; }
		}
		#endregion
		#region IDisposable Members
		/// <summary>
		/// Disposes the object.
		/// </summary>
		/// <param name="disposing">Specifies if unmanaged resources should be disposed.</param>
		/// <remarks>
		///      The Dispose method rolls the transaction back, if it is pending.
		/// </remarks>
		protected override void Dispose(bool disposing)
		{
			// Only explicit disposal rolls back. Finalization does not touch the connection, which
			// may already have been collected.
			if(disposing)
			{
				// A pending transaction is rolled back on Dispose, so a using block without Commit
				// discards the changes.
				if(this.open && null != Connection)
					this.Rollback();
			}
		}
		#endregion
	}
	#endregion
}
