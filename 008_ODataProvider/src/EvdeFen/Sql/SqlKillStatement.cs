/*
 * Three small statements: KILL with the id of the query to cancel, RESET with a flag for the
 * schema cache, and COMMIT with nothing beyond its dialect. Their values are readonly and set by
 * the constructor, so each Clone builds a new statement from the same dialect and values instead
 * of calling Copy.
 */
namespace EvdeFen.Sql
{
    /// <summary>KILL 'queryId': cancels a running query.</summary>
    public class SqlKillStatement : SqlStatement
    {
        private readonly string _queryId;

        public SqlKillStatement(IDialect dialectProcessor, string queryId) : base(dialectProcessor)
        {
            _queryId = queryId;
        }

        public string GetQueryId()
        {
            return _queryId;
        }

        public override object Clone()
        {
            return new SqlKillStatement(dialectProcessor, _queryId);
        }
    }

    /// <summary>RESET [SCHEMA CACHE]: clears what the connection keeps; SCHEMA CACHE clears the cached metadata.</summary>
    public class SqlResetStatement : SqlStatement
    {
        /// <summary>
        /// True for RESET SCHEMA CACHE and false for a plain RESET.
        /// </summary>
        private readonly bool _resetSchemaCache;

        public SqlResetStatement(IDialect dialectProcessor, bool resetSchemaCache) : base(dialectProcessor)
        {
            _resetSchemaCache = resetSchemaCache;
        }

        public bool GetResetSchemaCache()
        {
            return _resetSchemaCache;
        }

        public override object Clone()
        {
            return new SqlResetStatement(dialectProcessor, _resetSchemaCache);
        }
    }

    /// <summary>COMMIT: ends the running transaction.</summary>
    public class SqlCommitStatement : SqlStatement
    {
        public SqlCommitStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public override object Clone()
        {
            return new SqlCommitStatement(dialectProcessor);
        }
    }
}
