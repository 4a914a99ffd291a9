/*
 * Holds a parsed CACHE statement as flags and strings that the internal setters (SetOption,
 * SetRenameTo, SetTransaction, SetTransactionId) fill, with the statement whose rows are cached
 * kept apart in _cacheStatement. Table and column lookups fall back to that inner statement, so
 * when no table is named the cache target and its columns come from the query itself.
 * IsRenameStatement and IsTransactionStatement tell the RENAME and TRANSACTION forms apart. Clone
 * gives the copy its own inner statement.
 */
namespace EvdeFen.Sql
{
    /// <summary>
    /// CACHE [table] [WITH option, ...] statement: runs a query (or GETDELETED) and keeps its rows
    /// in a cache table. Options: TRUNCATE, AUTOCOMMIT, SCHEMAONLY, DROPEXISTING, ALTERSCHEMA,
    /// KEEPSCHEMA, CONTINUEONERROR (each may be = FALSE) and TRANSACTIONID = 'id'. Other forms:
    /// CACHE RENAME table TO name, and CACHE OPEN | COMMIT | ROLLBACK TRANSACTION 'id'.
    /// </summary>
    public class SqlCacheStatement : SqlStatement
    {
        /// <summary>
        /// The query (or GETDELETED) whose rows are cached; while null, GetColumns returns this
        /// statement's own columns and GetTable has only the named table.
        /// </summary>
        private SqlStatement _cacheStatement;
        private string _transactionId;
        private bool _autoCommit;
        private bool _schemaOnly;
        private bool _truncate;
        private bool _dropExisting;
        private bool _alterSchema;
        private bool _keepSchema;
        private bool _continueOnError;
        /// <summary>
        /// Non-null only for the RENAME form; IsRenameStatement tests exactly this.
        /// </summary>
        private string _renameTo;
        /// <summary>
        /// At most one of these three flags is true, because SetTransaction is the only setter and
        /// assigns all three from one kind at once.
        /// </summary>
        private bool _openTransaction;
        private bool _commitTransaction;
        private bool _rollbackTransaction;

        public SqlCacheStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public SqlStatement GetCacheStatement()
        {
            return _cacheStatement;
        }

        public void SetCacheStatement(SqlStatement cacheStatement)
        {
            _cacheStatement = cacheStatement;
        }

        /// <summary>The cache table: the one named, or the cached statement's table.</summary>
        public override SqlTable GetTable()
        {
            // Null only when no table is named and there is either no inner statement or one with
            // no table.
            return table ?? (_cacheStatement == null ? null : _cacheStatement.GetTable());
        }

        public override string GetTableName()
        {
            SqlTable t = GetTable();
            // A missing table gives a null name rather than an exception.
            return t == null ? null : t.GetName();
        }

        public override SqlCollection<SqlColumn> GetColumns()
        {
            // Once an inner statement is set, its columns win over any held by this statement, so
            // the cached columns are the query's.
            return _cacheStatement == null ? columns : _cacheStatement.GetColumns();
        }

        public string GetTransactionId()
        {
            return _transactionId;
        }

        public void SetTransactionId(string transactionId)
        {
            _transactionId = transactionId;
        }

        public bool GetAutoCommit()
        {
            return _autoCommit;
        }

        public bool GetSchemaOnly()
        {
            return _schemaOnly;
        }

        public bool IsSchemaOnly()
        {
            return _schemaOnly;
        }

        public bool GetTruncate()
        {
            return _truncate;
        }

        public bool IsTruncate()
        {
            return _truncate;
        }

        public bool GetDropExisting()
        {
            return _dropExisting;
        }

        public bool IsDropExisting()
        {
            return _dropExisting;
        }

        public bool GetAlterSchema()
        {
            return _alterSchema;
        }

        public bool IsKeepSchema()
        {
            return _keepSchema;
        }

        public bool GetContinueOnError()
        {
            return _continueOnError;
        }

        public bool IsRenameStatement()
        {
            return _renameTo != null;
        }

        public string GetRenameTo()
        {
            return _renameTo;
        }

        /// <summary>
        /// Returns the same value as GetRenameTo.
        /// </summary>
        public string GetNewTableName()
        {
            return _renameTo;
        }

        public bool IsTransactionStatement()
        {
            return _openTransaction || _commitTransaction || _rollbackTransaction;
        }

        public bool GetOpenTransaction()
        {
            return _openTransaction;
        }

        public bool IsOpenTransaction()
        {
            return _openTransaction;
        }

        public bool GetCommitTransaction()
        {
            return _commitTransaction;
        }

        public bool IsCommitTransaction()
        {
            return _commitTransaction;
        }

        public bool GetRollbackTransaction()
        {
            return _rollbackTransaction;
        }

        public bool IsRollbackTransaction()
        {
            return _rollbackTransaction;
        }

        /// <summary>Sets an option by its name; false for an unknown name.</summary>
        internal bool SetOption(string name, bool value)
        {
            // The name is upper-cased with the invariant culture, so "truncate" and "Truncate"
            // both match, and a null name throws NullReferenceException; SetOption("KeepSchema",
            // false), for example, clears _keepSchema and returns true.
            switch (name.ToUpperInvariant())
            {
                case "TRUNCATE":
                    _truncate = value;
                    return true;
                case "AUTOCOMMIT":
                    _autoCommit = value;
                    return true;
                case "SCHEMAONLY":
                    _schemaOnly = value;
                    return true;
                case "DROPEXISTING":
                    _dropExisting = value;
                    return true;
                case "ALTERSCHEMA":
                    _alterSchema = value;
                    return true;
                case "KEEPSCHEMA":
                    _keepSchema = value;
                    return true;
                case "CONTINUEONERROR":
                    _continueOnError = value;
                    return true;
            }
            // Unknown names, TRANSACTIONID among them, change no flag.
            return false;
        }

        internal void SetRenameTo(string renameTo)
        {
            _renameTo = renameTo;
        }

        internal void SetTransaction(string kind)
        {
            // Matching is exact and case-sensitive: "OPEN" sets only the first flag, while any
            // other text, "open" included, clears all three.
            _openTransaction = kind == "OPEN";
            _commitTransaction = kind == "COMMIT";
            _rollbackTransaction = kind == "ROLLBACK";
        }

        public override object Clone()
        {
            // MemberwiseClone carries every flag and string over; only the inner statement then
            // needs its own clone, so edits to the copy's query stay out of this one.
            SqlCacheStatement copy = (SqlCacheStatement)MemberwiseClone();
            copy._cacheStatement = _cacheStatement == null ? null : (SqlStatement)_cacheStatement.Clone();
            copy.Copy(this);
            return copy;
        }
    }
}
