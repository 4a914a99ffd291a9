using System;

namespace SshTransport
{
	/// <summary>
	/// One statement run on a client connection: kind 1 is SQL text (SqlStatement), kind 4 a
	/// stored-procedure call (CallStatement) whose text is the procedure name. O binds an input
	/// value by name, q registers an output parameter, c runs the statement and returns its
	/// result, S runs it and returns the affected rows, y prepares it on the server.
	/// </summary>
	internal class QueryContext
	{
		private readonly MySqlClientConnection connection;
		private readonly SqlStatement statement;
		private readonly int kind;

		public QueryContext(string sql, int kind, MySqlClientConnection connection)
		{
			this.connection = connection;
			this.kind = kind;
			statement = (kind == 4) ? new CallStatement() : new SqlStatement();
			statement.Bind(connection.GetSession(), sql, connection.GetLoggerOrNull());
		}

		public void O(string name, int fieldType, string value)
		{
			statement.AddParameter(1, fieldType, name, value);
		}

		public void q(string name)
		{
			statement.AddParameter(2, FieldType.UNDEFINED, name, null);
		}

		public MySqlResultSet c()
		{
			MySqlResultSet result = (kind == 4) ? new MySqlStoredProcResultSet(this, connection) : new MySqlResultSet(this, connection);
			result.SetRawMode(connection.ShouldConvertZeroDates());
			statement.Execute(result);
			return result;
		}

		public int S()
		{
			MySqlResultSet result = c();
			int count = result.GetRowsAffected();
			result.Close();
			return count;
		}

		public MySqlResultSet y()
		{
			MySqlResultSet result = new MySqlResultSet(this, connection);
			statement.Prepare(result);
			return result;
		}
	}
}
