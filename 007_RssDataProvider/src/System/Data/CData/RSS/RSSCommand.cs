/*
 * Wraps a SELECT statement or a table name as an ADO.NET command over an open RSSConnection.
 * ExecuteReader gets the connection's feed and runs the query through Execute in
 * RSSCommand.Sql.cs. It then trims the rows to the MaxRows setting and, for SingleRow, to one row,
 * and hands columns and rows to an RSSDataReader. ExecuteScalar takes the first column of the
 * first row by that same path, and ExecuteNonQuery always throws.
 */
namespace System.Data.CData.RSS
{
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data.Common;
    using RssDataProvider;

    /// <summary>
    /// A query of the feed table: a SELECT statement (Text) or the table's name (TableDirect).
    /// The feed is read-only.
    /// </summary>
    public partial class RSSCommand : DbCommand, ICloneable
    {
        private string commandText = "";
        private int commandTimeout = 30;
        private CommandType commandType = CommandType.Text;
        private RSSConnection connection;
        private readonly RSSParameterCollection parameters = new RSSParameterCollection();
        private UpdateRowSource updatedRowSource = UpdateRowSource.None;

        public RSSCommand() { }

        public RSSCommand(string commandText) { CommandText = commandText; }

        public RSSCommand(string commandText, RSSConnection connection)
        {
            CommandText = commandText;
            this.connection = connection;
        }

        [DefaultValue("")]
        public override string CommandText
        {
            get { return commandText; }
            // A null text is stored as empty, so Execute can Trim it for TableDirect without a
            // null check.
            set { commandText = value ?? ""; }
        }

        [DefaultValue(30)]
        public override int CommandTimeout
        {
            get { return commandTimeout; }
            set
            {
                // Zero is accepted; only negative values throw.
                if (value < 0) throw new ArgumentException("The timeout cannot be negative.");
                commandTimeout = value;
            }
        }

        [DefaultValue(CommandType.Text)]
        public override CommandType CommandType
        {
            get { return commandType; }
            set { commandType = value; }
        }

        public new RSSConnection Connection
        {
            get { return connection; }
            set { connection = value; }
        }

        protected override DbConnection DbConnection
        {
            get { return connection; }
            // A connection of any other DbConnection type fails this cast with
            // InvalidCastException.
            set { connection = (RSSConnection)value; }
        }

        public new RSSParameterCollection Parameters => parameters;

        protected override DbParameterCollection DbParameterCollection => parameters;

        protected override DbTransaction DbTransaction { get; set; }

        [Browsable(false)]
        public override bool DesignTimeVisible { get; set; } = true;

        public override UpdateRowSource UpdatedRowSource
        {
            get { return updatedRowSource; }
            set { updatedRowSource = value; }
        }

        public new RSSParameter CreateParameter() => new RSSParameter();

        protected override DbParameter CreateDbParameter() => CreateParameter();

        public override void Prepare()
        {
        }

        public override void Cancel()
        {
        }

        public object Clone()
        {
            // The copy shares the same connection object; each parameter is rebuilt from its name
            // and value.
            RSSCommand copy = new RSSCommand(commandText, connection) { commandType = commandType, commandTimeout = commandTimeout };
            foreach (RSSParameter p in parameters) copy.parameters.Add(new RSSParameter(p.ParameterName, p.Value));
            return copy;
        }

        public new RSSDataReader ExecuteReader() => ExecuteReader(CommandBehavior.Default);

        public new RSSDataReader ExecuteReader(CommandBehavior behavior)
        {
            if (connection == null) throw new InvalidOperationException("You must specify a connection object before executing the command.");
            // Feed is read outside the try, so its InvalidOperationException for a closed
            // connection reaches the caller as is.
            FeedConnection feed = connection.Feed;
            try
            {
                FeedResultSet result = Execute(feed, behavior);
                ItemList<ConfigReader> rows = result.Rows;
                // A negative limit means no limit, and -1 is the fallback passed to ToInt. A limit
                // of 0 removes every row. Example: 25 rows with MaxRows 10 removes the 15 rows
                // from index 10 on.
                int limit = StringUtil2.ToInt(feed.GetConnectionProperty("MaxRows"), -1);
                if (limit >= 0 && rows.Count > limit) rows.RemoveRange(limit, rows.Count - limit);
                // SingleRow is applied after MaxRows and keeps at most the first row.
                if ((behavior & CommandBehavior.SingleRow) != 0 && rows.Count > 1) rows.RemoveRange(1, rows.Count - 1);
                // With CloseConnection the reader gets the connection and closing the reader
                // closes it; otherwise null is passed.
                return new RSSDataReader(result.Columns, rows, (behavior & CommandBehavior.CloseConnection) != 0 ? connection : null);
            }
            catch (Exception e) when (!(e is DbException) && !(e is NotSupportedException) && !(e is InvalidOperationException))
            {
                // Only exceptions other than DbException, NotSupportedException and
                // InvalidOperationException are wrapped in RSSException. The NotSupportedException
                // that Execute throws for StoredProcedure passes through unchanged.
                throw RSSException.Wrap(e);
            }
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => ExecuteReader(behavior);

        public override object ExecuteScalar()
        {
            using (RSSDataReader reader = ExecuteReader(CommandBehavior.SingleRow))
            {
                // Gives null, not DBNull, when there is no row or no column; a value the item
                // lacks comes back as DBNull from GetValue.
                return reader.Read() && reader.FieldCount > 0 ? reader.GetValue(0) : null;
            }
        }

        public override int ExecuteNonQuery()
        {
            throw new NotSupportedException("The feed is read-only.");
        }
    }
}
