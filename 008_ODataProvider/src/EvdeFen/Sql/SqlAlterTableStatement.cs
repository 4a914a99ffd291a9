/*
 * Parses the tail of an ALTER TABLE statement from a tokenizer into an object that records the
 * target table, one action kind, and the columns or names that action touches. The tokenizing
 * constructor reads the table identifier and then hands off to ParseOptions, which picks the
 * action from the next keyword and fills either the column definition list or the rename fields.
 * Getters expose the parsed flags and list. Clone and Copy duplicate a statement, cloning the
 * column definition list while assigning every other field directly.
 */
using System;
using SharePointProvider;

namespace EvdeFen.Sql
{
    public partial class SqlAlterTableStatement : SqlStatement
    {
        private SqlAlterOptions _alterOption;
        private bool _hasIfExists = false;

        private bool _hasIfNotExistsForColumn = false;

        private bool _hasColumnKeyword = false;

        private bool _hasIfExistsForColumn = false;

        /// <summary>
        /// Starts empty; ADD and ALTER append full definitions, DROP appends definitions that hold
        /// only a column name, and the rename actions leave it empty.
        /// </summary>
        private SqlCollection<SqlColumnDefinition> _columnDefinitions = new SqlCollection<SqlColumnDefinition>();
        public SqlAlterTableStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public SqlAlterTableStatement(SqlTokenizer tokenizer, IDialect dialectProcessor) : base(dialectProcessor)
        {
            // The next token must be TABLE; an optional IF EXISTS after it is recorded before the
            // table identifier is read.
            tokenizer.Expect("TABLE");
            _hasIfExists = ParseHelper.IfExistsExists(tokenizer);
            var identifier = ParseHelper.ParseIdentifier(tokenizer);
            // Only element 2 of the parsed identifier becomes tableName; elements 0 and 1 go to
            // SqlTable with it, and tableName is passed for both of the last two arguments.
            tableName = identifier[2];
            table = new SqlTable(identifier[0], identifier[1], tableName, tableName);
            ParseOptions(tokenizer);
        }

        public override void Accept(ISqlQueryVisitor visitor)
        {
        }

        public SqlAlterOptions GetAlterOption()
        {
            return _alterOption;
        }

        public SqlCollection<SqlColumnDefinition> GetColumnDefinitions()
        {
            return _columnDefinitions;
        }

        public bool HasIfExists()
        {
            return _hasIfExists;
        }

        public bool HasIfNotExistsForColumn()
        {
            return _hasIfNotExistsForColumn;
        }

        public bool HasIfExistsForColumn()
        {
            return _hasIfExistsForColumn;
        }

        public bool HasColumnKeyword()
        {
            return _hasColumnKeyword;
        }

        public override object Clone()
        {
            SqlAlterTableStatement stmt = new SqlAlterTableStatement(null);
            stmt.Copy(this);
            return stmt;
        }

        protected override void Copy(SqlStatement obj)
        {
            base.Copy(obj);
            // The cast throws InvalidCastException when obj is any other statement type, after
            // base.Copy has already run.
            SqlAlterTableStatement raw = (SqlAlterTableStatement) obj;
            _alterOption = raw._alterOption;
            _hasIfExists = raw._hasIfExists;
            _hasIfNotExistsForColumn = raw._hasIfNotExistsForColumn;
            _hasColumnKeyword = raw._hasColumnKeyword;
            _hasIfExistsForColumn = raw._hasIfExistsForColumn;
            _renameFrom = raw._renameFrom;
            _renameTo = raw._renameTo;
            _renameTable = raw._renameTable;
            // Only the column definition list is cloned; a null list stays null, and the other
            // fields above are assigned straight from the source.
            _columnDefinitions = raw._columnDefinitions == null ? null : (SqlCollection<SqlColumnDefinition>) raw._columnDefinitions.Clone();

        }

        private void ParseOptions(SqlTokenizer tokenizer)
        {
            // After a keyword matches, each branch calls Next to step past it before reading
            // further tokens.
            SqlToken keyword = tokenizer.NextKeyword();
            if (keyword.Equals("ADD"))
            {
                _alterOption = SqlAlterOptions.ADD_COLUMN;
                tokenizer.Next();
                keyword = tokenizer.NextKeyword();
                // COLUMN after ADD is optional; when it is present, the following keyword is read
                // again so the IF and parenthesis checks look past it.
                if (keyword.Equals("COLUMN"))
                {
                    tokenizer.Next();
                    keyword = tokenizer.NextKeyword();
                    _hasColumnKeyword = true;
                }

                // Example: ADD COLUMN IF NOT EXISTS c INT sets ADD_COLUMN, the COLUMN flag and the
                // IF NOT EXISTS flag, and adds one definition; an IF not followed by NOT EXISTS
                // fails in Expect.
                if (keyword.Equals("IF"))
                {
                    tokenizer.Next();
                    tokenizer.Expect("NOT");
                    tokenizer.Expect("EXISTS");
                    _hasIfNotExistsForColumn = true;
                    SqlColumnDefinition columnDefinition = ParseHelper.ParseColumnDefinition(tokenizer);
                    _columnDefinitions.Add(columnDefinition);
                }
                else if (keyword.Equals(SqlToken.OpenParen))
                {
                    // Next is not called here, so the helper receives the tokenizer still at the
                    // opening parenthesis and appends straight into _columnDefinitions.
                    ParseHelper.ParsingColumnDefinitionsInParentheses(tokenizer, _columnDefinitions);
                }
                else
                {
                    SqlColumnDefinition columnDefinition = ParseHelper.ParseColumnDefinition(tokenizer);
                    _columnDefinitions.Add(columnDefinition);
                }
            }
            else if (keyword.Equals("DROP"))
            {
                _alterOption = SqlAlterOptions.DROP_COLUMN;
                tokenizer.Next();
                // Unlike ADD, DROP requires the COLUMN keyword.
                tokenizer.Expect("COLUMN");
                _hasIfExistsForColumn = ParseHelper.IfExistsExists(tokenizer);
                keyword = tokenizer.NextKeyword();
                SqlCollection<SqlColumn> columns;
                if (keyword.Equals(SqlToken.OpenParen))
                {
                    // The opening parenthesis is consumed here, and the matching close parenthesis
                    // is required after the column list.
                    tokenizer.Next();
                    columns = ParseHelper.ParseColumns(tokenizer, this);
                    tokenizer.Expect(SqlToken.CloseParen.Text);
                }
                else
                {
                    columns = ParseHelper.ParseColumns(tokenizer, this);
                }
                // Each dropped column becomes a definition with only ColumnName set, so callers
                // read DROP targets from the same list as ADD and ALTER.
                SqlCollectionEnum<SqlColumn> en = columns.GetEnumerator();
                try
                {
                    while (en.MoveNext())
                    {
                        SqlColumn column = en.Current;
                        var columnDefinition = new SqlColumnDefinition();
                        columnDefinition.ColumnName = column.GetColumnName();
                        _columnDefinitions.Add(columnDefinition);
                    }
                }
                finally
                {
                    // The enumerator is disposed even when building or adding a definition throws.
                    if (en != null) ((IDisposable)en).Dispose();
                }
            }
            else if (keyword.Equals("ALTER"))
            {
                _alterOption = SqlAlterOptions.ALTER_COLUMN;
                tokenizer.Next();
                tokenizer.Expect("COLUMN");
                SqlColumnDefinition columnDefinition = ParseHelper.ParseColumnDefinition(tokenizer);
                _columnDefinitions.Add(columnDefinition);
            }
            else if (keyword.Equals("RENAME"))
            {
                tokenizer.Next();
                // A TO right after RENAME means the table itself is renamed; only element 2 of the
                // new identifier is kept, and the early return leaves the column rename fields
                // unset.
                if (tokenizer.NextKeyword().Equals("TO"))
                {
                    tokenizer.Next();
                    _alterOption = SqlAlterOptions.RENAME_TABLE;
                    string newName = ParseHelper.ParseIdentifier(tokenizer)[2];
                    _renameTable = new SqlTable(newName);
                    return;
                }
                // Otherwise the form must be RENAME COLUMN old TO new; the option is set before
                // COLUMN is checked, and each name again keeps only element 2 of its identifier.
                _alterOption = SqlAlterOptions.RENAME_COLUMN;
                tokenizer.Expect("COLUMN");
                _renameFrom = new SqlGeneralColumn(ParseHelper.ParseIdentifier(tokenizer)[2]);
                tokenizer.Expect("TO");
                _renameTo = new SqlGeneralColumn(ParseHelper.ParseIdentifier(tokenizer)[2]);
            }
            else
            {
                // Any action other than ADD, DROP, ALTER or RENAME throws a tokenizer error.
                throw tokenizer.Error(MessageFormatter.Format("Unrecognized keyword: {0}", keyword.Text));
            }
        }
    }
}
