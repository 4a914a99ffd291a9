/*
 * Implements an ADO.NET command for the Twitter provider. It holds the statement text, command
 * type, timeout, connection, transaction and parameters. Every ExecuteReader, ExecuteNonQuery and
 * ExecuteScalar call goes through the private Execute. Execute requires an open connection, parses
 * the text and records the statement in the query stats registry. It then hands the parsed query
 * and the derived parameters to the connection's data access. ExecuteReader wraps the result set
 * in a TwitterDataReader, ExecuteNonQuery reads the affected-row count and closes the set, and
 * ExecuteScalar reads the first column of the first row.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;

using EvdeFen.Sql;
using Twitter.Connector;

namespace System.Data.CData.Twitter
{
    /// <summary>
    /// A SQL statement or stored procedure to run against a TwitterConnection.
    /// </summary>
    public class TwitterCommand : DbCommand, ICloneable
    {
        private string commandText = "";
        /// <summary>
        /// Only stored, and copied by the clone constructor; Execute does not read it.
        /// </summary>
        private int commandTimeout = 30;
        /// <summary>
        /// Text runs the statement as written; StoredProcedure makes Execute put EXEC in front of
        /// it.
        /// </summary>
        private CommandType commandType = CommandType.Text;
        private TwitterConnection connection;
        private TwitterTransaction transaction;
        /// <summary>
        /// The collection belongs to this command and is never replaced; the clone constructor
        /// fills its own collection with each parameter's Clone().
        /// </summary>
        private readonly TwitterParameterCollection parameters = new TwitterParameterCollection();
        private bool designTimeVisible = true;
        private UpdateRowSource updatedRowSource = UpdateRowSource.None;

        public TwitterCommand() : this(null, null) { }
        public TwitterCommand(string commandText) : this(commandText, null) { }
        public TwitterCommand(string commandText, TwitterConnection connection) : this(commandText, connection, null) { }

        /// <summary>
        /// The text goes through the CommandText setter, so a null text is stored as an empty
        /// string.
        /// </summary>
        public TwitterCommand(string commandText, TwitterConnection connection, TwitterTransaction transaction)
        {
            CommandText = commandText;
            this.connection = connection;
            this.transaction = transaction;
        }

        /// <summary>
        /// Copies the text, connection, transaction, type, timeout and parameters;
        /// DesignTimeVisible and UpdatedRowSource keep their defaults.
        /// </summary>
        public TwitterCommand(TwitterCommand cmd) : this(cmd.CommandText, cmd.Connection, cmd.Transaction)
        {
            commandType = cmd.commandType;
            commandTimeout = cmd.commandTimeout;
            foreach (TwitterParameter p in cmd.Parameters)
                parameters.Add(p.Clone());
        }

        public override string CommandText
        {
            get { return commandText; }
            // Null is stored as "" so that Execute never prefixes or parses a null statement.
            set { commandText = value ?? ""; }
        }

        public override int CommandTimeout
        {
            get { return commandTimeout; }
            set { commandTimeout = value; }
        }

        public override CommandType CommandType
        {
            get { return commandType; }
            set { commandType = value; }
        }

        public new TwitterConnection Connection
        {
            get { return connection; }
            set { connection = value; }
        }

        protected override DbConnection DbConnection
        {
            get { return connection; }
            // The cast throws InvalidCastException for a connection of another provider type; null
            // passes through and detaches the command.
            set { connection = (TwitterConnection)value; }
        }

        public new TwitterParameterCollection Parameters { get { return parameters; } }

        protected override DbParameterCollection DbParameterCollection { get { return parameters; } }

        public new TwitterTransaction Transaction
        {
            get { return transaction; }
            set { transaction = value; }
        }

        protected override DbTransaction DbTransaction
        {
            get { return transaction; }
            // Same cast rule as DbConnection: a foreign transaction type throws, and null clears
            // the transaction.
            set { transaction = (TwitterTransaction)value; }
        }

        public override bool DesignTimeVisible
        {
            get { return designTimeVisible; }
            set { designTimeVisible = value; }
        }

        public override UpdateRowSource UpdatedRowSource
        {
            get { return updatedRowSource; }
            set { updatedRowSource = value; }
        }

        /// <summary>
        /// Has no effect on a running statement.
        /// </summary>
        public override void Cancel()
        {
        }

        /// <summary>
        /// Statements are parsed on each execution, so there is nothing to prepare in advance.
        /// </summary>
        public override void Prepare()
        {
        }

        protected override DbParameter CreateDbParameter()
        {
            return new TwitterParameter();
        }

        public new TwitterParameter CreateParameter()
        {
            return new TwitterParameter();
        }

        public new TwitterDataReader ExecuteReader()
        {
            return ExecuteReader(CommandBehavior.Default);
        }

        public new TwitterDataReader ExecuteReader(CommandBehavior behavior)
        {
            // Execute runs before the reader is built, so connection, state and parse errors are
            // thrown here rather than on Read.
            return new TwitterDataReader(Execute(behavior), behavior, connection);
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            return ExecuteReader(behavior);
        }

        public override int ExecuteNonQuery()
        {
            // A null result counts as 0 rows. The finally block closes the set even when reading
            // the count throws.
            IResultSet results = Execute(CommandBehavior.Default);
            try
            {
                return results != null ? results.GetRowsAffected() : 0;
            }
            finally
            {
                if (results != null)
                    results.Close();
            }
        }

        public override object ExecuteScalar()
        {
            // Returns null, not DBNull, when there is no row or no column; the using block
            // disposes the reader on every path.
            using (TwitterDataReader reader = ExecuteReader(CommandBehavior.SingleRow))
                return reader.Read() && reader.FieldCount > 0 ? reader.GetValue(0) : null;
        }

        public object Clone()
        {
            return new TwitterCommand(this);
        }

        /// <summary>
        /// Parses the statement (a stored procedure's name becomes EXEC name) and runs it through
        /// the connection's data access with the command's parameters.
        /// </summary>
        private IResultSet Execute(CommandBehavior behavior)
        {
            if (connection == null)
                throw new InvalidOperationException("The command has no connection.");
            if (connection.State != ConnectionState.Open)
                throw new InvalidOperationException("The connection is not open.");
            // Example: with StoredProcedure and the text GetTweets, the statement becomes EXEC
            // GetTweets; TableDirect is passed unchanged, like Text.
            string text = commandType == CommandType.StoredProcedure ? "EXEC " + commandText : commandText;
            // Parsing happens before the stats entry is started, so a syntax error adds nothing to
            // the registry.
            SqlParser query = SqlParser.Parse(text);
            // Each statement is kept in the query registry that sys_querystats lists.
            QueryStatsEntry stat = QueryStatsRegistry.Start(connection.DataConnection.GetConnectionProperty("_userconnection"), text);
            IResultSet result = null;
            try
            {
                // The casts pass the enums' numeric values, for example Text 1 and StoredProcedure
                // 4, along with the CommandBehavior flags.
                result = connection.GetDataAccess().ExecuteQuery(new SQLQuery(query, (int)commandType), DeriveParameters(), (int)behavior);
                return result;
            }
            finally
            {
                // End runs even when ExecuteQuery throws; result is then still null, so 0 rows are
                // recorded.
                QueryStatsRegistry.End(stat, result == null ? 0 : result.GetRowsAffected());
            }
        }

        /// <summary>The command's parameters for the engine: name without '@', type, direction, value.</summary>
        internal QueryParameterCollection DeriveParameters()
        {
            QueryParameterCollection collection = new QueryParameterCollection();
            foreach (TwitterParameter p in parameters)
            {
                // Input maps to 0, InputOutput to 2, and every other direction (Output,
                // ReturnValue) to 1.
                int direction = p.Direction == ParameterDirection.Input ? 0 : p.Direction == ParameterDirection.InputOutput ? 2 : 1;
                // DBNull.Value is passed to the engine as null.
                object value = p.Value == DBNull.Value ? null : p.Value;
                // The data type is always left unspecified, so a DbType set on the parameter is
                // not passed on.
                collection.Add(new QueryParameter(p.GetUnprefixedName(), ColumnInfo.DATA_TYPE_NOT_SPECIFIED, direction, value));
            }
            return collection;
        }
    }
}
