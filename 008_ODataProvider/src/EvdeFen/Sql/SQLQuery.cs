/*
 * Carries a parsed statement from a command to the data access, along with its command type and
 * optional query and batch ids. SetPrepared records the prepared result once a link has prepared
 * the query. ToString gives the parser's original text, which ProxyIDataAccess puts into its
 * not-supported message.
 */
namespace EvdeFen.Sql
{
    /// <summary>
    /// A statement as a command hands it to the data access: the parsed statement, the command
    /// type (1 text, 4 stored procedure), the query and batch ids, and what preparing it gave.
    /// </summary>
    public class SQLQuery
    {
        private SqlParser _query;
        private readonly int _commandType;
        private readonly string _queryId;
        private readonly string _batchId;
        private object _settings;
        private bool _prepared;
        private IResultSet _preparedResult;

        /// <summary>
        /// The query and batch ids are null with this constructor.
        /// </summary>
        public SQLQuery(SqlParser query, int commandType) : this(query, commandType, null, null)
        {
        }

        public SQLQuery(SqlParser query, int commandType, string queryId, string batchId)
        {
            _query = query;
            _commandType = commandType;
            _queryId = queryId;
            _batchId = batchId;
        }

        public SqlParser GetQuery()
        {
            return _query;
        }

        public int GetCommandType()
        {
            return _commandType;
        }

        public string GetQueryId()
        {
            return _queryId;
        }

        public string GetBatchId()
        {
            return _batchId;
        }

        public object GetSettings()
        {
            return _settings;
        }

        public void SetSettings(object settings)
        {
            _settings = settings;
        }

        public bool IsPrepared()
        {
            return _prepared;
        }

        public IResultSet GetPreparedResult()
        {
            return _preparedResult;
        }

        /// <summary>
        /// Marks the query as prepared even when the result is null. Nothing here clears the
        /// prepared state again.
        /// </summary>
        public void SetPrepared(IResultSet preparedResult)
        {
            _prepared = true;
            _preparedResult = preparedResult;
        }

        public override string ToString()
        {
            // Null when there is no parser, so a message built from it shows nothing for the
            // query.
            return _query == null ? null : _query.GetOriginal();
        }
    }
}
