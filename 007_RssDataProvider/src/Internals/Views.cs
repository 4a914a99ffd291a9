// What the defined views (ViewFilteringDataAccess, ViewDefinitionHandler) run on, written from
// their calls: the query runner through the connection's data-access chain, the file reader of the
// definition file, the table list, and the name helpers.
namespace RssDataProvider
{
    using EvdeFen.Sql;

    /// <summary>
    /// Runs a parsed query through the connection's data-access chain: SetMode the command type
    /// (1 text), SetFetchMode the command behavior (2 schema only: the metadata, no rows).
    /// </summary>
    internal sealed class QueryExecutor
    {
        private IQueryRequest connection;
        private SqlParser query;
        private int mode = 1;
        private int fetchMode = 0;

        public void SetConnection(IQueryRequest connection) => this.connection = connection;

        public void SetQuery(SqlParser query) => this.query = query;

        public void SetMode(int mode) => this.mode = mode;

        public void SetFetchMode(int fetchMode) => this.fetchMode = fetchMode;

        /// <summary>Checks that there is a connection and a query that parsed.</summary>
        public void Prepare()
        {
            if (connection == null || query == null)
            {
                throw new FtpException("QueryExecutor", "A connection and a query are needed.");
            }
            if (query.failedParseException != null)
            {
                throw new FtpException("QueryExecutor", StringUtil2.GetMessage(query.failedParseException));
            }
        }

        public IResultSet Execute(QueryParameterCollection parameters)
        {
            return connection.GetDbAccess().ExecuteQuery(new SQLQuery(query, mode), parameters, fetchMode);
        }

        public void Close()
        {
            connection = null;
            query = null;
        }
    }

    /// <summary>A local file read as bytes.</summary>
    internal sealed class CharReader : System.IO.FileStream
    {
        public CharReader(string path) : base(path, System.IO.FileMode.Open, System.IO.FileAccess.Read) { }
    }

    /// <summary>Tables and views listed by a data-access layer.</summary>
    internal sealed class TableInfoList : ItemList<TableInfo>
    {
    }

    internal static class ItemListExtensions
    {
        /// <summary>The count, as the callers ask for it with a call.</summary>
        public static int Count<T>(this ItemList<T> list) => list.Count;
    }
}
