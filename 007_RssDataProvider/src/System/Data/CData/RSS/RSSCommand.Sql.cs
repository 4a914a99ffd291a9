namespace System.Data.CData.RSS
{
    using System.Data.Common;
    using EvdeFen.Sql;
    using RssDataProvider;

    public partial class RSSCommand
    {
        /// <summary>
        /// Runs the command through the connection's data-access chain: a SQL statement (Text) as
        /// the SQL engine parses it, or SELECT * of the table named (TableDirect). The parameters
        /// go with it, by name.
        /// </summary>
        private FeedResultSet Execute(FeedConnection feed, CommandBehavior behavior)
        {
            SqlParser query;
            switch (commandType)
            {
                case CommandType.TableDirect:
                    query = InternalQueryRunner.SelectAll(new SqlTable(commandText.Trim().Trim('[', ']')));
                    break;
                case CommandType.Text:
                    query = SqlParser.Parse(commandText);
                    if (query.failedParseException != null)
                    {
                        throw new RSSException("Invalid query: " + query.failedParseException.Message, query.failedParseException);
                    }
                    break;
                default:
                    throw new NotSupportedException("The feed has no stored procedures.");
            }
            QueryParameterCollection values = new QueryParameterCollection();
            foreach (DbParameter p in parameters) values.Add(new QueryParameter(p.ParameterName, p.Value));
            // The query is kept among the connection's queries (sys_querystats) while it runs.
            SQLStats stats = QueryCache.Start(feed.GetConnectionId(), commandText);
            try
            {
                FeedResultSet result = (FeedResultSet)feed.GetDbAccess().ExecuteQuery(new SQLQuery(query, (int)commandType), values, (int)behavior);
                stats.rows = result.Rows.Count;
                return result;
            }
            finally
            {
                stats.isRunning = false;
            }
        }
    }
}
