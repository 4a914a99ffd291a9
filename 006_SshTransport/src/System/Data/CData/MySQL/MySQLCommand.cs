/*
 * Runs SQL text, table names and stored procedures through the connection's DataConnection handle.
 * Run checks that the connection is open, rewrites the text for TableDirect and StoredProcedure,
 * and converts the parameters through DeriveParameters and DataTypeOf. ExecuteNonQuery,
 * ExecuteScalar and ExecuteReader all go through Run, and their errors pass through
 * ExceptionTranslator.Translate. The command remembers the last reader it opened. It also keeps
 * the prepared query together with the text it was prepared from, so changing CommandText after
 * Prepare makes later runs go unprepared.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using SshTransport;

namespace System.Data.CData.MySQL
{
	/// <summary>
	/// A SQL statement or stored procedure to run on a MySQLConnection.
	/// </summary>
	public class MySQLCommand : DbCommand, IDbCommand, IDisposable, ICloneable
	{
		private MySQLConnection connection;
		private MySQLTransaction transaction;
		private readonly MySQLParameterCollection parameters = new MySQLParameterCollection();
		private string commandText = "";
		private int commandTimeout = 60;
		private CommandType commandType = CommandType.Text;
		private bool designTimeVisible = true;
		private UpdateRowSource updatedRowSource = UpdateRowSource.None;
		/// <summary>
		/// The last reader handed out. ExecuteDbDataReader closes it, if it is still open, before
		/// opening a new one.
		/// </summary>
		private MySQLDataReader currentReader;
		/// <summary>
		/// Used only together with preparedText. Run takes the prepared path only when CommandText
		/// still equals preparedText and the type is Text.
		/// </summary>
		private global::EvdeFen.Sql.SQLQuery preparedQuery;
		private string preparedText;

		public MySQLCommand() : this("", null) { }
		public MySQLCommand(string commandText) : this(commandText, null) { }
		public MySQLCommand(string commandText, MySQLConnection connection) : this(commandText, connection, null) { }

		public MySQLCommand(string commandText, MySQLConnection connection, MySQLTransaction transaction)
		{
			// These go through the property setters, so a null text is stored as an empty string.
			CommandText = commandText;
			Connection = connection;
			Transaction = transaction;
		}

		/// <summary>The copy shares the connection and transaction; its parameters are copies.</summary>
		public MySQLCommand(MySQLCommand cmd) : this(cmd.CommandText, cmd.Connection, cmd.Transaction)
		{
			CommandTimeout = cmd.CommandTimeout;
			CommandType = cmd.CommandType;
			DesignTimeVisible = cmd.DesignTimeVisible;
			UpdatedRowSource = cmd.UpdatedRowSource;
			foreach (MySQLParameter p in cmd.Parameters)
			{
				// Each parameter is added as its Clone(), not as the original instance.
				Parameters.Add(p.Clone());
			}
		}

		/// <summary>
		/// Null becomes the empty string, so CommandText is never null for Run or Prepare.
		/// </summary>
		public override string CommandText { get { return commandText; } set { commandText = value ?? ""; } }
		public override int CommandTimeout { get { return commandTimeout; } set { commandTimeout = value; } }
		public override CommandType CommandType { get { return commandType; } set { commandType = value; } }

		public new MySQLConnection Connection { get { return connection; } set { connection = value; } }
		/// <summary>
		/// The cast throws InvalidCastException for a DbConnection that is not a MySQLConnection. A
		/// null value passes the cast.
		/// </summary>
		protected override DbConnection DbConnection { get { return connection; } set { connection = (MySQLConnection)value; } }

		public new MySQLParameterCollection Parameters { get { return parameters; } }
		protected override DbParameterCollection DbParameterCollection { get { return parameters; } }

		public new MySQLTransaction Transaction { get { return transaction; } set { transaction = value; } }
		/// <summary>
		/// As with DbConnection, a DbTransaction of any other type fails the cast.
		/// </summary>
		protected override DbTransaction DbTransaction { get { return transaction; } set { transaction = (MySQLTransaction)value; } }

		[EditorBrowsable(EditorBrowsableState.Never), Browsable(false), DefaultValue(true)]
		public override bool DesignTimeVisible { get { return designTimeVisible; } set { designTimeVisible = value; } }
		public override UpdateRowSource UpdatedRowSource { get { return updatedRowSource; } set { updatedRowSource = value; } }

		public override void Cancel() { }

		/// <summary>
		/// Prepares the statement on the server (INSERT, UPDATE and DELETE); later executions of the
		/// same text send only the parameter values. Without an open connection this does nothing.
		/// </summary>
		public override void Prepare()
		{
			// Does nothing, without error, for a closed connection and for StoredProcedure or
			// TableDirect commands.
			if (connection == null || connection.State != ConnectionState.Open || commandType != CommandType.Text) return;
			try
			{
				preparedQuery = connection.DataConnection.PrepareQuery(1, CommandText);
				// Runs only after PrepareQuery returns. If it throws, the earlier prepared query
				// and text stay as they were.
				preparedText = CommandText;
			}
			catch (Exception e)
			{
				throw ExceptionTranslator.Translate(e);
			}
		}

		protected override DbParameter CreateDbParameter() { return new MySQLParameter(); }
		public new MySQLParameter CreateParameter() { return new MySQLParameter(); }

		private void VerifyConnectionPresentAndOpen()
		{
			// Run checks this first, so every execute method fails here before it reaches the
			// handle.
			if (connection == null) throw new InvalidOperationException("The Connection property has not been set.");
			if (connection.State != ConnectionState.Open) throw new InvalidOperationException("The connection is not open.");
		}

		/// <summary>The statement text and command type code the connection handle runs (1 text, 4 procedure).</summary>
		private global::EvdeFen.Sql.IResultSet Run(CommandBehavior behavior)
		{
			VerifyConnectionPresentAndOpen();
			string text = CommandText;
			int type = 1;
			// For example, a CommandText of Orders becomes SELECT * FROM Orders, still with type
			// code 1.
			if (commandType == CommandType.TableDirect) text = "SELECT * FROM " + CommandText;
			else if (commandType == CommandType.StoredProcedure)
			{
				// A procedure is named alone; the engine reads it as an EXEC call.
				text = "EXEC " + CommandText;
				type = 4;
			}
			// SchemaOnly asks the engine for an empty result type so that only column information
			// comes back. Any other behavior passes 0.
			int resultType = (behavior & CommandBehavior.SchemaOnly) != 0 ? ResultSetTypes.TYPE_EMPTY : 0;
			if (preparedQuery != null && preparedText == CommandText && commandType == CommandType.Text)
			{
				// This path leaves out the type code and rewritten text, since it is taken only
				// for plain text commands.
				return connection.DataConnection.ExecuteQuery(preparedQuery, DeriveParameters(), resultType);
			}
			return connection.DataConnection.ExecuteQuery(type, text, DeriveParameters(), resultType);
		}

		/// <summary>
		/// The parameters as the engine takes them: names without '@', the direction as
		/// QueryParameter.INPUT/OUTPUT/INPUT_OUTPUT/RETURN_VALUE, the type as a ColumnInfo data type,
		/// DBNull as null.
		/// </summary>
		internal global::EvdeFen.Sql.QueryParameterCollection DeriveParameters()
		{
			global::EvdeFen.Sql.QueryParameterCollection list = new global::EvdeFen.Sql.QueryParameterCollection();
			foreach (MySQLParameter p in parameters)
			{
				// Input, and any value not matched below, maps to INPUT.
				int direction = global::EvdeFen.Sql.QueryParameter.INPUT;
				switch (p.Direction)
				{
					case ParameterDirection.Output: direction = global::EvdeFen.Sql.QueryParameter.OUTPUT; break;
					case ParameterDirection.InputOutput: direction = global::EvdeFen.Sql.QueryParameter.INPUT_OUTPUT; break;
					case ParameterDirection.ReturnValue: direction = global::EvdeFen.Sql.QueryParameter.RETURN_VALUE; break;
				}
				// DBNull.Value becomes null, while other values are passed through unchanged.
				object value = p.Value == DBNull.Value ? null : p.Value;
				// The name is taken without its prefix, and the DbType is mapped through
				// DataTypeOf.
				list.Add(new global::EvdeFen.Sql.QueryParameter(p.GetUnprefixedName(), DataTypeOf(p.DbType), direction, value));
			}
			return list;
		}

		private static int DataTypeOf(DbType type)
		{
			switch (type)
			{
				case DbType.Binary: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_BINARY;
				case DbType.Boolean: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_BOOLEAN;
				case DbType.Byte: case DbType.SByte: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_TINYINT;
				case DbType.Int16: case DbType.UInt16: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_SMALLINT;
				case DbType.Int32: case DbType.UInt32: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_INTEGER;
				case DbType.Int64: case DbType.UInt64: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_BIGINT;
				case DbType.Decimal: case DbType.Currency: case DbType.VarNumeric: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_DECIMAL;
				case DbType.Double: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_DOUBLE;
				case DbType.Single: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_FLOAT;
				// All four date and date-time kinds map to the same DATE code.
				case DbType.Date: case DbType.DateTime: case DbType.DateTime2: case DbType.DateTimeOffset: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_DATE;
				case DbType.Time: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_TIME;
				case DbType.Object: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_NOT_SPECIFIED;
				// Covers every DbType not listed above, such as String, AnsiString, Guid and Xml.
				default: return global::EvdeFen.Sql.ColumnInfo.DATA_TYPE_VARCHAR;
			}
		}

		public override int ExecuteNonQuery()
		{
			try
			{
				global::EvdeFen.Sql.IResultSet result = Run(CommandBehavior.Default);
				// A null result counts as 0 rows affected.
				if (result == null) return 0;
				int count = result.GetRowsAffected();
				// The result set is closed here, because ExecuteNonQuery hands back only the
				// count.
				result.Close();
				return count;
			}
			catch (Exception e)
			{
				throw ExceptionTranslator.Translate(e);
			}
		}

		public override object ExecuteScalar()
		{
			using (DbDataReader reader = ExecuteReader())
			{
				// A result with no rows gives null, not DBNull. The using block disposes the
				// reader in every case.
				return reader.Read() ? reader.GetValue(0) : null;
			}
		}

		/// <summary>
		/// The cast holds because ExecuteDbDataReader always returns a MySQLDataReader.
		/// </summary>
		public new MySQLDataReader ExecuteReader() { return (MySQLDataReader)base.ExecuteReader(); }
		public new MySQLDataReader ExecuteReader(CommandBehavior behavior) { return (MySQLDataReader)base.ExecuteReader(behavior); }

		protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
		{
			// Only one reader is open per command; an earlier open one is closed first.
			if (currentReader != null && !currentReader.IsClosed) currentReader.Close();
			try
			{
				// The reader is given this command and the requested behavior along with the
				// engine result.
				currentReader = new MySQLDataReader(Run(behavior), this, behavior);
				return currentReader;
			}
			catch (Exception e)
			{
				throw ExceptionTranslator.Translate(e);
			}
		}

		/// <summary>
		/// Makes a copy through the copy constructor. The copy shares the connection and
		/// transaction but not the parameter objects.
		/// </summary>
		public object Clone() { return new MySQLCommand(this); }
	}
}
