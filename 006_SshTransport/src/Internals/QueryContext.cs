using System;

namespace SshTransport
{
	/// <summary>
	/// One statement run on a client connection: kind 1 is SQL text (SqlStatement), kind 4 a
	/// stored-procedure call (CallStatement) whose text is the procedure name. BindParameter binds an input
	/// value by name, AddOutputParameter registers an output parameter, SetStatementType records the statement type, ExecuteQuery runs the
	/// statement and returns its result, ExecuteUpdate runs it and returns the affected rows, Prepare prepares it on
	/// the server; ClearParameters clears the bound values before ExecuteBatch runs it once per
	/// parameter set of a batch.
	/// </summary>
	internal class QueryContext
	{
		private readonly MySqlClientConnection connection;
		private readonly SqlStatement statement;
		private readonly int kind;
		private EvdeFen.Sql.StatementType statementType;

		public QueryContext(string sql, int kind, MySqlClientConnection connection)
		{
			this.connection = connection;
			this.kind = kind;
			statement = (kind == 4) ? new CallStatement() : new SqlStatement();
			statement.Bind(connection.GetSession(), sql, connection.GetLoggerOrNull());
		}

		public void BindParameter(string name, int fieldType, string value)
		{
			statement.AddParameter(1, fieldType, name, value);
		}

		/// <summary>Binds a value by name with the given direction (3 is input/output).</summary>
		public void BindParameter(string name, int fieldType, string value, int kind)
		{
			statement.AddParameter(kind, fieldType, name, value);
		}

		public void AddOutputParameter(string name)
		{
			statement.AddParameter(2, FieldType.UNDEFINED, name, null);
		}

		public void SetStatementType(EvdeFen.Sql.StatementType type)
		{
			statementType = type;
		}

		/// <summary>Clears the bound parameters before a batch is run.</summary>
		public void ClearParameters()
		{
			statement.ResetParameters();
		}

		/// <summary>
		/// Sends the statement once per parameter set of the batch, in one write, and records each
		/// reply's affected rows or error in the batch.
		/// </summary>
		public void ExecuteBatch(ResponseReader batch)
		{
			CharsetSettings charset = connection.GetSession().GetResultCharset();
			for (int i = 0; i < batch.GetParameterSetCount(); i++)
			{
				statement.ResetParameters();
				EvdeFen.Sql.QueryParameterCollection parameters = batch.Get(i);
				for (int j = 0; parameters != null && j < parameters.Size(); j++)
				{
					EvdeFen.Sql.QueryParameter parameter = parameters.Get(j);
					statement.AddParameter(1, FieldType.UNDEFINED, parameter.GetName(), parameter.GetValueAsString());
				}
				statement.resolvedText.Clear();
				statement.ResolveSql(false);
				PacketWriter writer = new PacketWriter();
				ProtocolHelper.WriteQueryCommand(statement.EncodeIdentifiers(statement.resolvedText.GetText()), charset, writer);
				batch.GetPackets().WriteBytes(writer.BuildPacket(0));
			}
			statement.ReadResponses(batch);
		}

		public MySqlResultSet ExecuteQuery()
		{
			MySqlResultSet result = (kind == 4) ? new MySqlStoredProcResultSet(this, connection) : new MySqlResultSet(this, connection);
			result.SetRawMode(connection.ShouldConvertZeroDates());
			statement.Execute(result);
			return result;
		}

		public int ExecuteUpdate()
		{
			MySqlResultSet result = ExecuteQuery();
			int count = result.GetRowsAffected();
			result.Close();
			return count;
		}

		public MySqlResultSet Prepare()
		{
			MySqlResultSet result = new MySqlResultSet(this, connection);
			statement.Prepare(result);
			return result;
		}
	}
}
