// Stands in for the SQL executor runtime that the part's source lacks: the executor of one
// statement on a connection, the base of the CACHE statement's executor (CacheExecutor). AA runs
// the steps in order: An prepares, Ak checks, AF sets up, Aj runs the statement and As handles its
// result. A plain statement runs through the connection's data-access chain.
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	internal class SqlExecutor
	{
		/// <summary>Whether the client opened the connection (its features are checked).</summary>
		protected internal bool awj;
		/// <summary>The statement.</summary>
		protected internal SqlParser awf;
		/// <summary>The connection.</summary>
		protected internal NativeConnection2 E;
		/// <summary>The connection's log.</summary>
		protected internal ILogger awe;
		/// <summary>The parameters of the run.</summary>
		protected internal QueryParameterCollection awd;
		/// <summary>The command timeout in seconds.</summary>
		protected internal int x;
		/// <summary>When the run began (ms).</summary>
		protected internal long b;
		private string batchId;

		public SqlExecutor() { }

		public SqlExecutor(NativeConnection2 connection, SqlParser query, string batchId)
		{
			SetConnection(connection);
			this.batchId = batchId;
			AX(query);
		}

		public void SetConnection(NativeConnection2 connection)
		{
			E = connection;
			awe = connection == null ? null : connection.GetLogger();
			x = connection == null ? 0 : connection.GetConnectionTimeout();
		}

		/// <summary>Sets the statement.</summary>
		public virtual void AX(SqlParser query) { awf = query; }

		/// <summary>Prepares the run.</summary>
		public virtual void An() { }

		/// <summary>Ends the run (releases what it holds).</summary>
		public virtual void Am() { }

		/// <summary>Checks the statement.</summary>
		protected internal virtual void Ak() { }

		/// <summary>Sets up what the run needs.</summary>
		protected internal virtual void AF() { }

		/// <summary>Runs the statement through the connection's data-access chain.</summary>
		protected internal virtual IResultSet Aj()
		{
			return E.GetDataAccess().ExecuteQuery(new SQLQuery(awf, 1, null, batchId), awd, 0);
		}

		/// <summary>Handles the result of the run.</summary>
		protected internal virtual IResultSet As(IResultSet result) { return result; }

		/// <summary>The batch id of the run.</summary>
		public string L() { return batchId; }

		/// <summary>Sets the command timeout.</summary>
		public void Y(int timeout) { x = timeout; }

		/// <summary>Runs the statement with the parameters.</summary>
		public IResultSet AA(QueryParameterCollection parameters)
		{
			awd = parameters ?? new QueryParameterCollection();
			b = StopwatchClock.ElapsedMilliseconds();
			An();
			Ak();
			AF();
			return As(Aj());
		}

		/// <summary>The builder that writes a statement as text.</summary>
		public static SqlBuilder D() { return SqlBuilder.CreateBuilder(); }
	}

	/// <summary>An executor that reads its rows a number at a time (o).</summary>
	internal interface IFetchable
	{
		void o(int rows);
	}

	/// <summary>Makes the executor of a statement's text (Ry) on a connection.</summary>
	internal sealed class QueryCommandFactory
	{
		public SqlExecutor Ry(NativeConnection2 connection, int commandType, string text)
		{
			return new SqlExecutor(connection, SqlParser.Parse(text), null);
		}
	}
}
