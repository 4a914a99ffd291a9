/*
 * Wraps one SQL statement with the text it was read from and its kind, so providers can ask for a
 * typed view of it. Parse runs a SqlTokenizer and a SqlStatementReader over the text, takes the
 * kind the reader reports, and works the kind out from the tree's runtime class when the reader
 * says UNKNOWN. Any exception on the way is caught and turned into a wrapper that carries a
 * SqlParseException. The Get methods cast the one stored statement and return null when it is of
 * another class, and Clone copies the tree through the statement's own Clone.
 */
using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A statement as the providers hand it around: its original text, its tree and its kind.
    /// Parse never throws: a statement that can't be read keeps the error in
    /// failedParseException, reports StatementType.UNPARSED and has no statement.
    /// </summary>
    public class SqlParser : ISqlCloneable
    {
        /// <summary>
        /// One instance, built once for the class, that GetDialectProcessor hands to every caller;
        /// the Parse overloads shown here do not use it.
        /// </summary>
        private static readonly Dialect DefaultDialect = new Dialect();

        /// <summary>
        /// Null after a successful Parse or a constructor call; set only in Parse's catch block,
        /// and shared by reference with any clone.
        /// </summary>
        public Exception failedParseException;

        private readonly string _original;
        private SqlStatement _statement;
        private StatementType _statementType;

        /// <summary>
        /// There is no source text, so GetOriginal falls back to rebuilding it with the statement's
        /// ToString.
        /// </summary>
        public SqlParser(SqlStatement statement) : this(null, statement, TypeOf(statement))
        {
        }

        public SqlParser(string original, SqlStatement statement, StatementType statementType)
        {
            _original = original;
            _statement = statement;
            _statementType = statementType;
        }

        public static SqlParser Parse(string sql)
        {
            // A null dialect goes to both the tokenizer and the reader, so neither gets this
            // class's default instance from here.
            return Parse(sql, null);
        }

        public static SqlParser Parse(string sql, IDialect dialect)
        {
            try
            {
                // The tokenizer and the reader get the same dialect, so a dialect's token rules
                // and statement rules are always used together.
                SqlStatementReader reader = new SqlStatementReader(new SqlTokenizer(sql, dialect), dialect);
                StatementType type;
                SqlStatement statement = reader.ReadStatement(out type);
                // The reader's own kind wins; TypeOf is only the fallback, so a reader can label a
                // statement more narrowly than its class would.
                if (type == StatementType.UNKNOWN)
                    type = TypeOf(statement);
                return new SqlParser(sql, statement, type);
            }
            catch (Exception ex)
            {
                SqlParser failed = new SqlParser(sql, null, StatementType.UNPARSED);
                // A SqlParseException is kept as thrown; any other exception keeps its message and
                // is wrapped together with the full text and -1.
                failed.failedParseException = ex is SqlParseException ? ex : new SqlParseException(ex.Message, sql, -1);
                return failed;
            }
        }

        /// <summary>The dialect statements are read with when a provider names none.</summary>
        public static Dialect GetDialectProcessor()
        {
            return DefaultDialect;
        }

        /// <summary>
        /// Checked in this order with `is`, so where one class derives from another the narrower
        /// kind is tested first, such as UPSERT before INSERT and CALL before EXEC. A null
        /// statement or an unlisted class gives UNKNOWN.
        /// </summary>
        private static StatementType TypeOf(SqlStatement statement)
        {
            if (statement is SqlQueryStatement)
                return StatementType.SELECT;
            if (statement is SqlUpsertStatement)
                return StatementType.UPSERT;
            if (statement is SqlInsertStatement)
                return StatementType.INSERT;
            if (statement is SqlUpdateStatement)
                return StatementType.UPDATE;
            if (statement is SqlDeleteStatement)
                return StatementType.DELETE;
            if (statement is SqlCallableStatement)
                return StatementType.CALL;
            if (statement is SqlExecStatement)
                return StatementType.EXEC;
            if (statement is SqlCreateTableStatement)
                return StatementType.CREATE;
            if (statement is SqlDropStatement)
                return StatementType.DROP;
            if (statement is SqlAlterTableStatement)
                return StatementType.ALTERTABLE;
            if (statement is SqlReplicateStatement)
                return StatementType.REPLICATE;
            if (statement is SqlGetDeletedStatement)
                return StatementType.GETDELETED;
            if (statement is SqlCacheStatement)
                return StatementType.CACHE;
            if (statement is SqlSelectIntoStatement)
                return StatementType.SELECTINTO;
            if (statement is SqlKillStatement)
                return StatementType.KILL;
            if (statement is SqlResetStatement)
                return StatementType.RESET;
            if (statement is SqlCommitStatement)
                return StatementType.COMMIT;
            if (statement is SqlXmlStatement)
                return StatementType.XML;
            return StatementType.UNKNOWN;
        }

        /// <summary>The text the statement was parsed from; for a built statement, its rebuilt text.</summary>
        public string GetOriginal()
        {
            // For parsed statements the stored text is returned even if the tree has since been
            // changed; only a statement built without text is rebuilt. With both null the result
            // is null.
            if (_original == null && _statement != null)
                return _statement.ToString();
            return _original;
        }

        public SqlStatement GetStatement()
        {
            return _statement;
        }

        public StatementType GetStatementType()
        {
            return _statementType;
        }

        public SqlQueryStatement GetSelect()
        {
            return _statement as SqlQueryStatement;
        }

        public SqlInsertStatement GetInsert()
        {
            // Upserts are left out so that GetInsert and GetUpsert never both return the same
            // object.
            return _statement is SqlUpsertStatement ? null : _statement as SqlInsertStatement;
        }

        public SqlUpsertStatement GetUpsert()
        {
            return _statement as SqlUpsertStatement;
        }

        public SqlUpdateStatement GetUpdate()
        {
            return _statement as SqlUpdateStatement;
        }

        public SqlDeleteStatement GetDelete()
        {
            return _statement as SqlDeleteStatement;
        }

        /// <summary>The EXEC statement, or null (a CALL is GetCallable).</summary>
        public SqlExecStatement GetExec()
        {
            return _statement is SqlCallableStatement ? null : _statement as SqlExecStatement;
        }

        public SqlCallableStatement GetCallable()
        {
            return _statement as SqlCallableStatement;
        }

        public bool IsStoredProcedure()
        {
            // Uses `is`, so it is true for any subclass of SqlExecStatement, which GetExec itself
            // leaves out when that subclass is SqlCallableStatement.
            return _statement is SqlExecStatement;
        }

        public SqlReplicateStatement GetReplicate()
        {
            return _statement as SqlReplicateStatement;
        }

        public SqlGetDeletedStatement GetGetDeleted()
        {
            return _statement as SqlGetDeletedStatement;
        }

        public SqlCacheStatement GetCache()
        {
            return _statement as SqlCacheStatement;
        }

        public SqlSelectIntoStatement GetSelectInto()
        {
            return _statement as SqlSelectIntoStatement;
        }

        public SqlKillStatement GetKill()
        {
            return _statement as SqlKillStatement;
        }

        public SqlResetStatement GetReset()
        {
            return _statement as SqlResetStatement;
        }

        /// <summary>The XML statement a dialect read, or null.</summary>
        public SqlXmlStatement GetXml()
        {
            return _statement as SqlXmlStatement;
        }

        public SqlCreateTableStatement GetCreateTable()
        {
            return _statement as SqlCreateTableStatement;
        }

        public SqlDropStatement GetDrop()
        {
            return _statement as SqlDropStatement;
        }

        public SqlAlterTableStatement GetAlterTable()
        {
            return _statement as SqlAlterTableStatement;
        }

        /// <summary>The statement's parameters in the order they are written.</summary>
        public SqlCollection<SqlValueExpression> GetParameterList()
        {
            // A failed parse has no statement, so it gets a new empty collection rather than null.
            return _statement == null ? new SqlCollection<SqlValueExpression>() : _statement.GetParameterList();
        }

        public object Clone()
        {
            // The copy keeps the same text and kind, and gets its own tree only when there is one
            // to clone.
            SqlParser copy = new SqlParser(_original, _statement == null ? null : (SqlStatement)_statement.Clone(), _statementType);
            copy.failedParseException = failedParseException;
            return copy;
        }

        public override string ToString()
        {
            // Can return null when the parser has neither text nor statement.
            return GetOriginal();
        }
    }
}
