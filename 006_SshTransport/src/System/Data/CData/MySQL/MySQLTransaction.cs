using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.MySQL
{
	/// <summary>
	/// A transaction begun on a MySQLConnection. A transaction made without an isolation level
	/// (the provider does not support transactions) commits and rolls back nothing.
	/// </summary>
	public class MySQLTransaction : DbTransaction
	{
		private MySQLConnection connection;
		private readonly IsolationLevel isolationLevel;
		private readonly bool active;

		internal MySQLTransaction(MySQLConnection connection, IsolationLevel isolationLevel)
		{
			this.connection = connection;
			this.isolationLevel = isolationLevel;
			active = true;
		}

		internal MySQLTransaction(MySQLConnection connection)
		{
			this.connection = connection;
			isolationLevel = IsolationLevel.Unspecified;
			active = false;
		}

		public new MySQLConnection Connection { get { return connection; } }
		protected override DbConnection DbConnection { get { return connection; } }
		public override IsolationLevel IsolationLevel { get { return isolationLevel; } }

		public override void Commit()
		{
			if (connection == null) throw new InvalidOperationException("The transaction has already been committed or rolled back.");
			if (active) connection._dataConnection.CommitTransaction();
			connection = null;
		}

		public override void Rollback()
		{
			if (connection == null) throw new InvalidOperationException("The transaction has already been committed or rolled back.");
			if (active) connection._dataConnection.RollbackTransaction();
			connection = null;
		}

		protected override void Dispose(bool disposing)
		{
			// A transaction neither committed nor rolled back is rolled back when it is disposed.
			if (disposing && connection != null && active && connection.State == ConnectionState.Open)
			{
				try { Rollback(); } catch (Exception) { }
			}
			connection = null;
			base.Dispose(disposing);
		}
	}
}
