/*
 * Parses each kind of statement the SQL layer accepts and checks three things: the parsed tree,
 * the accessors the data providers read it through, and the text it is rebuilt to. A successful
 * parse is checked through ParseOk, which asserts that no parse error was stored. A failed parse
 * is read from failedParseException, because SqlParser.Parse keeps syntax errors instead of
 * throwing them. Rebuilt text comes from ToString, which writes bracketed names, or from
 * SqlBuilder.CreateBuilder with a dialect name such as "MySQL" or "Sqlite", which writes that
 * dialect's quoting and keywords.
 */
using System;
using EvdeFen.Sql;
using Xunit;

namespace EvdeFen.Sql.Tests
{
    /// <summary>Statements of each kind the providers' callers send: parsed, walked as the providers walk them, and rebuilt.</summary>
    public class ParserTests
    {
        /// <summary>
        /// Parses the text and fails the test if the parser stored an exception, so every test that
        /// uses it starts from a parser that holds a statement.
        /// </summary>
        private static SqlParser ParseOk(string sql)
        {
            SqlParser parser = SqlParser.Parse(sql);
            // SqlParser.Parse returns the parser even when parsing fails, so a syntax error only
            // shows up in this field.
            Assert.Null(parser.failedParseException);
            return parser;
        }

        /// <summary>
        /// Bare, bracketed and double-quoted table names all come back without their quotes, and a
        /// WHERE clause does not change the table that is reported.
        /// </summary>
        [Theory]
        [InlineData("SELECT * FROM Lists", "Lists")]
        [InlineData("SELECT * FROM [My List]", "My List")]
        [InlineData("select * from \"Tasks\" WHERE 0=1", "Tasks")]
        public void SelectFromOneTable(string sql, string table)
        {
            SqlParser parser = ParseOk(sql);
            Assert.Equal(StatementType.SELECT, parser.GetStatementType());
            SqlQueryStatement select = parser.GetSelect();
            Assert.Equal(table, select.GetTableName());
            Assert.True(select.IsAsteriskQuery());
            // A statement with no LIMIT reports -1, not 0, so callers can tell "no limit" apart
            // from a limit of zero.
            Assert.Equal(-1, select.GetLimit());
            // GetOriginal returns the input text exactly as given, lower-case keywords and quotes
            // included.
            Assert.Equal(sql, parser.GetOriginal());
        }

        [Fact]
        public void WhereTreeKeepsPrecedenceAndEveryPredicate()
        {
            // AND binds tighter than OR, so the root must be one OR whose left side is "a = 1" and
            // whose right side is the AND chain of every other predicate.
            SqlParser parser = ParseOk("SELECT a FROM t WHERE a = 1 OR b <> 'x' AND NOT c LIKE 'p\\%%' ESCAPE '\\' AND d IN (1, 2) AND e NOT IN ('z') AND f IS NULL AND g IS NOT NULL AND h BETWEEN 1 AND 5");
            // GetCriteria returns the root of the WHERE tree, which can be either a SqlCondition
            // joining two branches or a single SqlCriteria.
            SqlCondition or = Assert.IsType<SqlCondition>(parser.GetSelect().GetCriteria());
            Assert.Equal(SqlLogicalOperator.Or, or.GetLogicOp());
            SqlCriteria first = Assert.IsType<SqlCriteria>(or.GetLeft());
            Assert.Equal(ComparisonType.EQUAL, first.GetOperator());
            Assert.Equal("a", first.GetResolvedLeftName());
            // The metadata tables find the value a WHERE gives a column by the column's name in any case.
            Assert.True(((SqlColumn)first.GetLeft()).Equals("A"));
            Assert.False(((SqlColumn)first.GetLeft()).Equals("b"));
            // The right side is an expression, and Evaluate turns it into a value; the literal 1
            // reads back as the string "1".
            Assert.Equal("1", first.GetRight().Evaluate().GetValueAsString(null));
            Assert.Equal(SqlLogicalOperator.And, Assert.IsType<SqlCondition>(or.GetRight()).GetLogicOp());
            // On rebuild, NOT wraps its predicate in parentheses and BETWEEN 1 AND 5 becomes [h]
            // >= 1 AND [h] <= 5, while the LIKE pattern and its ESCAPE character come out
            // unchanged.
            Assert.Equal(
                "SELECT [a] FROM [t] WHERE [a] = 1 OR [b] <> 'x' AND NOT ([c] LIKE 'p\\%%' ESCAPE '\\') AND [d] IN (1, 2) AND [e] NOT IN ('z') AND [f] IS NULL AND [g] IS NOT NULL AND [h] >= 1 AND [h] <= 5",
                parser.GetStatement().ToString());
        }

        [Fact]
        public void ParenthesesGroupAnOrUnderAnAnd()
        {
            // Parentheses override precedence here, so the OR becomes the left child of the AND.
            SqlParser parser = ParseOk("SELECT * FROM t WHERE (a = 1 OR b = 2) AND c = 3");
            SqlCondition and = Assert.IsType<SqlCondition>(parser.GetSelect().GetCriteria());
            Assert.Equal(SqlLogicalOperator.And, and.GetLogicOp());
            Assert.Equal(SqlLogicalOperator.Or, Assert.IsType<SqlCondition>(and.GetLeft()).GetLogicOp());
            // The grouping parentheses are written back around the OR, which is what keeps the
            // rebuilt text's meaning the same as the parsed tree's.
            Assert.Equal("SELECT * FROM [t] WHERE ([a] = 1 OR [b] = 2) AND [c] = 3", parser.GetStatement().ToString());
        }

        [Fact]
        public void SelectWithJoinsFunctionsGroupingOrderAndPaging()
        {
            // A single statement that exercises column aliases, aggregates, two joins, GROUP BY,
            // HAVING, ORDER BY on both an alias and a name, and LIMIT with OFFSET.
            SqlParser parser = ParseOk("SELECT x.Title AS T, COUNT(*) AS n, MAX(y.Size) FROM Lists x LEFT JOIN Items y ON x.Id = y.ListId INNER JOIN Users u ON u.Id = y.Author GROUP BY x.Title HAVING COUNT(*) > 1 ORDER BY n DESC, T LIMIT 10 OFFSET 20");
            SqlQueryStatement select = parser.GetSelect();
            SqlCollection<SqlColumn> columns = select.GetColumns();
            Assert.Equal("Title", columns.Get(0).GetColumnName());
            Assert.Equal("x", columns.Get(0).GetTableName());
            Assert.Equal("T", columns.Get(0).GetAlias());
            SqlFormulaColumn count = Assert.IsType<SqlFormulaColumn>(columns.Get(1));
            Assert.Equal("COUNT", count.GetColumnName());
            // COUNT(*) keeps its star as a SqlWildcardColumn parameter rather than as a plain
            // column.
            Assert.IsType<SqlWildcardColumn>(count.GetParameters().Get(0));
            Assert.False(columns.Get(2).HasAlias());

            Assert.True(select.IsJoinQuery());
            // GetTables counts the FROM table and both joined tables, giving 3.
            Assert.Equal(3, select.GetTables().Size());
            // The first join hangs off the FROM table, while GetJoins lists the joins in the order
            // they appear.
            SqlJoin join = select.GetTable().GetJoin();
            Assert.Equal(JoinType.LEFT, join.GetJoinType());
            Assert.Equal("Items", join.GetTable().GetName());
            // A table alias resolves to the real table name, so y gives Items.
            Assert.Equal("Items", select.GetResolvedTableName("y"));
            Assert.Equal(JoinType.INNER, select.GetJoins().Get(1).GetJoinType());

            Assert.Equal(1, select.GetGroupBy().Size());
            Assert.NotNull(select.GetHavingClause());
            Assert.Equal(SortOrder.Desc, select.GetOrderBy().Get(0).GetOrder());
            // An ORDER BY or column alias resolves back to its select column; a null table name
            // means the alias alone is looked up.
            Assert.Equal("Title", select.GetResolvedColumn(null, "T").GetColumnName());
            Assert.Equal(10, select.GetLimit());
            Assert.Equal(20, select.GetOffset());
            // On rebuild, LEFT JOIN becomes LEFT OUTER JOIN and every table alias gains AS.
            Assert.Equal(
                "SELECT [x].[Title] AS [T], COUNT(*) AS [n], MAX([y].[Size]) FROM [Lists] AS [x] LEFT OUTER JOIN [Items] AS [y] ON [x].[Id] = [y].[ListId] INNER JOIN [Users] AS [u] ON [u].[Id] = [y].[Author] GROUP BY [x].[Title] HAVING COUNT(*) > 1 ORDER BY [n] DESC, [T] LIMIT 10 OFFSET 20",
                select.ToString());
        }

        [Fact]
        public void MySqlLimitFormAndUnionAndSubQueries()
        {
            // In the two-number form LIMIT 5, 10, the first number is the offset, so the offset is
            // 5.
            Assert.Equal(5, ParseOk("SELECT * FROM t LIMIT 5, 10").GetSelect().GetOffset());
            SqlParser union = ParseOk("SELECT a FROM t UNION ALL SELECT b FROM u ORDER BY 1");
            SqlSelectUnionStatement statement = Assert.IsType<SqlSelectUnionStatement>(union.GetStatement());
            Assert.Equal(UnionType.UNION_ALL, statement.GetUnionType());
            // The union reports the table name of its first SELECT.
            Assert.Equal("t", statement.GetTableName());
            // Asking a UNION ALL for its criteria throws NotSupportedException, and the message
            // names the union type.
            Assert.Equal("The UNION ALL is not evaluated in memory.", Assert.Throws<System.NotSupportedException>(() => statement.GetCriteria()).Message);
            // A subquery used as the FROM table and a subquery used with IN each keep their own
            // node types.
            SqlParser nested = ParseOk("SELECT * FROM (SELECT a FROM t) AS s WHERE a IN (SELECT b FROM u)");
            Assert.True(nested.GetSelect().GetTable().IsNestedQueryTable());
            Assert.IsType<SqlConditionInSelect>(nested.GetSelect().GetCriteria());
            Assert.Equal("SELECT * FROM (SELECT [a] FROM [t]) AS [s] WHERE [a] IN (SELECT [b] FROM [u])", nested.GetStatement().ToString());
        }

        [Fact]
        public void ParametersAreListedInOrderAndTakeTheirValues()
        {
            // Named (@name) and positional (?) parameters are listed together, in the order they
            // appear in the text.
            SqlParser parser = ParseOk("SELECT * FROM t WHERE a = @name AND b > ? ORDER BY c LIMIT @max");
            SqlCollection<SqlValueExpression> parameters = parser.GetParameterList();
            Assert.Equal(new[] { "@name", "?", "@max" }, new[] { parameters.Get(0).GetParameterName(), parameters.Get(1).GetParameterName(), parameters.Get(2).GetParameterName() });
            // While LIMIT is still an unbound parameter it reads as -1, the same as having no
            // LIMIT at all.
            Assert.Equal(-1, parser.GetSelect().GetLimit());
            // Setting a parameter's value changes what the statement reports, because GetLimit
            // reads the limit through the shared parameter object: binding 7 makes GetLimit return
            // 7.
            parameters.Get(2).UpdateValue(new SqlValue(ColumnInfo.DATA_TYPE_INTEGER, 7));
            Assert.Equal(7, parser.GetSelect().GetLimit());

            // A clone has its own parameter objects, so binding values on the copy leaves the
            // original statement alone.
            SqlParser copy = (SqlParser)parser.Clone();
            Assert.Equal(3, copy.GetParameterList().Size());
            Assert.NotSame(parameters.Get(0), copy.GetParameterList().Get(0));
        }

        [Fact]
        public void InsertUpdateDeleteUpsert()
        {
            // VALUES are paired with the column list by position, so Title takes 'Write it' and
            // Priority takes @p.
            SqlParser insert = ParseOk("INSERT INTO [Tasks] (Title, Priority) VALUES ('Write it', @p)");
            Assert.Equal(StatementType.INSERT, insert.GetStatementType());
            SqlCollection<SqlColumn> columns = insert.GetInsert().GetColumns();
            Assert.Equal("Title", columns.Get(0).GetColumnName());
            Assert.Equal("Write it", columns.Get(0).EvaluateValue().GetValueAsString());
            Assert.True(columns.Get(1).IsValueParameter());
            Assert.Equal("INSERT INTO [Tasks] ([Title], [Priority]) VALUES ('Write it', @p)", insert.GetStatement().ToString());

            // A SET value can be an expression; Done + 1 is rebuilt as [Done] + 1.
            SqlParser update = ParseOk("UPDATE Tasks SET Title = 'x', Done = Done + 1 WHERE ID = 3");
            Assert.Equal(StatementType.UPDATE, update.GetStatementType());
            Assert.Equal("Tasks", update.GetUpdate().GetTableName());
            Assert.Equal(2, update.GetUpdate().GetColumns().Size());
            Assert.Equal("UPDATE [Tasks] SET [Title] = 'x', [Done] = [Done] + 1 WHERE [ID] = 3", update.GetStatement().ToString());

            SqlParser delete = ParseOk("DELETE FROM Tasks WHERE ID = @id");
            Assert.Equal(StatementType.DELETE, delete.GetStatementType());
            Assert.Equal("DELETE FROM [Tasks] WHERE [ID] = @id", delete.GetStatement().ToString());

            // UPSERT is a statement type of its own: GetInsert returns null for it, and only
            // GetUpsert returns its statement.
            SqlParser upsert = ParseOk("UPSERT INTO Tasks (ID, Title) VALUES (1, 'a')");
            Assert.Equal(StatementType.UPSERT, upsert.GetStatementType());
            Assert.Null(upsert.GetInsert());
            Assert.NotNull(upsert.GetUpsert());
        }

        [Fact]
        public void ProceduresByExecAndCall()
        {
            // Named procedure arguments become columns that carry the @ name and the argument's
            // value.
            SqlParser exec = ParseOk("EXEC AddList @Name = 'Projects', @Template = 100");
            Assert.Equal(StatementType.EXEC, exec.GetStatementType());
            Assert.True(exec.IsStoredProcedure());
            Assert.Equal("AddList", exec.GetExec().GetTableName());
            SqlGeneralColumn first = Assert.IsType<SqlGeneralColumn>(exec.GetExec().GetColumns().Get(0));
            Assert.Equal("@Name", first.GetColumnName());
            Assert.Equal("Projects", first.EvaluateValue().GetValueAsString());
            Assert.Equal("EXEC [AddList] @Name = 'Projects', @Template = 100", exec.GetStatement().ToString());

            // A positional argument is named @ followed by its 1-based position, so the second
            // argument is named @2 even though its value is the parameter @b.
            Assert.Equal("@2", ParseOk("EXECUTE CheckIn 'a', @b").GetExec().GetColumns().Get(1).GetColumnName());
            // The {call ...} escape form parses as CALL, is read through GetCallable, and gives
            // null from GetExec.
            SqlParser call = ParseOk("{call GetUser(?, 'x')}");
            Assert.Equal(StatementType.CALL, call.GetStatementType());
            Assert.Null(call.GetExec());
            Assert.Equal("GetUser", call.GetCallable().GetSPName());
        }

        [Fact]
        public void TableStatements()
        {
            // IF NOT EXISTS, PRIMARY KEY and NOT NULL are all kept per column, and a column's size
            // is held as text ("255").
            SqlCreateTableStatement create = ParseOk("CREATE TABLE IF NOT EXISTS t (id int PRIMARY KEY, name varchar(255) NOT NULL)").GetCreateTable();
            Assert.True(create.GetCreateIfNotExists());
            Assert.True(create.GetColumnDefinitions().Get(0).IsKey);
            Assert.Equal("255", create.GetColumnDefinitions().Get(1).ColumnSize);
            Assert.Equal("CREATE TABLE IF NOT EXISTS [t] ([id] int PRIMARY KEY, [name] varchar(255) NOT NULL)", create.ToString());
            // One parsed statement is built for two dialects below; each builder writes PRIMARY
            // KEY first, then its own auto-increment keyword and its own name quoting.
            SqlStatement autoIncrement = ParseOk("CREATE TABLE t (id INT AUTO_INCREMENT PRIMARY KEY)").GetStatement();
            Assert.Equal("CREATE TABLE `t` (`id` INT PRIMARY KEY AUTO_INCREMENT)", SqlBuilder.CreateBuilder("MySQL").Build(autoIncrement));
            Assert.Equal("CREATE TABLE [t] ([id] INT PRIMARY KEY AUTOINCREMENT)", SqlBuilder.CreateBuilder("Sqlite").Build(autoIncrement));
            Assert.True(ParseOk("DROP TABLE IF EXISTS t").GetDrop().GetDropIfExist());
            // DROP COLUMN with a parenthesised list yields one column definition for each name,
            // here 2.
            SqlAlterTableStatement alter = ParseOk("ALTER TABLE t DROP COLUMN (a, b)").GetAlterTable();
            Assert.Equal(SqlAlterOptions.DROP_COLUMN, alter.GetAlterOption());
            Assert.Equal(2, alter.GetColumnDefinitions().Size());

            // Table synchronization builds ALTER TABLE from actions and runs the text it rebuilds to.
            SqlAlterTableStatement rename = new SqlAlterTableStatement();
            rename.SetTable(new SqlTable("Cache"));
            rename.SetAlterTableAction(new ReNameColumnAction(new SqlGeneralColumn("Old"), new SqlGeneralColumn("New")));
            // Builds the statement that was assembled in code, then parses the result to check
            // that the builder's text is itself valid input.
            SqlParser reparsed = ParseOk(SqlBuilder.CreateBuilder().Build(rename));
            Assert.Equal(SqlAlterOptions.RENAME_COLUMN, reparsed.GetAlterTable().GetAlterOption());
            Assert.Equal("New", reparsed.GetAlterTable().GetRenameTo().GetColumnName());
            SqlCollection<SqlColumnDefinition> added = new SqlCollection<SqlColumnDefinition>();
            added.Add(new SqlColumnDefinition { ColumnName = "Size", DataType = "int" });
            // ADD COLUMN for the Sqlite builder includes the COLUMN keyword before the new column.
            SqlAlterTableStatement add = new SqlAlterTableStatement(false, new AddColumnAction(added, true, false));
            add.SetTable(new SqlTable("Cache"));
            Assert.Equal("ALTER TABLE [Cache] ADD COLUMN [Size] int", SqlBuilder.CreateBuilder("Sqlite").Build(add));
            // The cast selects the constructor overload that takes a Dialect, since a bare null
            // would not say which overload is meant.
            SqlAlterTableStatement renameTable = new SqlAlterTableStatement((Dialect)null);
            renameTable.SetAlterTableAction(new ReNameTableAction(new SqlTable("Kept")));
            renameTable.SetTable(new SqlTable("Cache"));
            Assert.Equal("ALTER TABLE [Cache] RENAME TO [Kept]", SqlBuilder.CreateBuilder().Build(renameTable));
            Assert.Equal("Kept", ParseOk("ALTER TABLE [Cache] RENAME TO [Kept]").GetAlterTable().GetRenameTable().GetName());
        }

        [Fact]
        public void CachingAndReplicationStatements()
        {
            // REPLICATE pairs a target table with the SELECT that fills it.
            SqlParser replicate = ParseOk("REPLICATE [Copy] SELECT * FROM Items WHERE Modified > '2024-01-01'");
            Assert.Equal(StatementType.REPLICATE, replicate.GetStatementType());
            Assert.Equal("Copy", replicate.GetReplicate().GetTableName());
            Assert.Equal("Items", replicate.GetReplicate().GetSelect().GetTableName());
            // Without a SELECT, REPLICATE reads from the named table itself, so the implied SELECT
            // reads from Lists.
            Assert.Equal("Lists", ParseOk("REPLICATE Lists").GetReplicate().GetSelect().GetTableName());

            SqlParser deleted = ParseOk("GETDELETED FROM Items WHERE Id > 3");
            Assert.Equal(StatementType.GETDELETED, deleted.GetStatementType());
            Assert.Equal("GETDELETED FROM [Items] WHERE [Id] > 3", deleted.GetStatement().ToString());

            // WITH options are separated by commas; TRUNCATE is a flag, while AUTOCOMMIT takes a
            // value.
            SqlCacheStatement cache = ParseOk("CACHE Cached WITH TRUNCATE, AUTOCOMMIT = FALSE SELECT * FROM Lists").GetCache();
            Assert.Equal("Cached", cache.GetTableName());
            Assert.True(cache.IsTruncate());
            Assert.False(cache.GetAutoCommit());
            Assert.Equal("Lists", cache.GetCacheStatement().GetTableName());
            // A CACHE statement can wrap a GETDELETED statement instead of a SELECT.
            Assert.IsType<SqlGetDeletedStatement>(ParseOk("CACHE GETDELETED FROM Items").GetCache().GetCacheStatement());
            SqlCacheStatement open = ParseOk("CACHE OPEN TRANSACTION 'tx1'").GetCache();
            Assert.True(open.IsOpenTransaction());
            Assert.Equal("tx1", open.GetTransactionId());
            // An option CACHE does not recognise is a parse error, kept on the parser the same way
            // a syntax error is.
            Assert.NotNull(SqlParser.Parse("CACHE t WITH NOSUCHOPTION SELECT * FROM t").failedParseException);

            // SELECT INTO reports the bare target table name, yet the rebuilt text keeps the [db]
            // prefix.
            SqlParser into = ParseOk("SELECT a, b INTO [db].[t2] FROM t WHERE a = 1");
            Assert.Equal(StatementType.SELECTINTO, into.GetStatementType());
            Assert.Equal("t2", into.GetSelectInto().GetSelectIntoTable().GetName());
            Assert.Equal("SELECT [a], [b] INTO [db].[t2] FROM [t] WHERE [a] = 1", into.GetStatement().ToString());
        }

        [Theory]
        [InlineData("KILL 'q1'", StatementType.KILL, "KILL 'q1'")]
        [InlineData("RESET SCHEMA CACHE", StatementType.RESET, "RESET SCHEMA CACHE")]
        [InlineData("COMMIT", StatementType.COMMIT, "COMMIT")]
        [InlineData("SELECT * FROM t WHERE a <> N'x'", StatementType.SELECT, "SELECT * FROM [t] WHERE [a] <> 'x'")]
        public void ControlStatementsAndLiterals(string sql, StatementType type, string rebuilt)
        {
            // Control statements are rebuilt as they were written, and an N'x' literal loses its N
            // prefix.
            SqlParser parser = ParseOk(sql);
            Assert.Equal(type, parser.GetStatementType());
            Assert.Equal(rebuilt, parser.GetStatement().ToString());
        }

        [Fact]
        public void MySqlDialectReadsBackslashEscapesAndDoubleQuotedStrings()
        {
            // MySQL text as part 006 sends it: 'It\'s', "x\\y" and `quoted` names.
            SqlParser parser = SqlParser.Parse("INSERT INTO t (a, b, c) VALUES ('It\\'s', \"x\\\\y\\n\", `d`)", new MySQLDialect());
            // The dialect is passed straight to Parse, so ParseOk, which takes no dialect, cannot
            // be used here.
            Assert.Null(parser.failedParseException);
            SqlCollection<SqlColumn> values = parser.GetStatement().GetColumns();
            Assert.Equal("It's", values.Get(0).EvaluateValue().GetValueAsString(null));
            Assert.Equal("x\\y\n", values.Get(1).EvaluateValue().GetValueAsString(null));
            // On rebuild, the escaped quote is written as a doubled quote, the double-quoted value
            // becomes a single-quoted string with its backslash doubled, and `d` stays a column.
            Assert.Equal("INSERT INTO `t` (`a`, `b`, `c`) VALUES ('It''s', 'x\\\\y\n', `d`)", SqlBuilder.CreateBuilder("MySQL").Build(parser.GetStatement()));

            // The statement's own parameters are found past an escaped quote (006 binds them by these tokens).
            SqlTokenizer tokens = new SqlTokenizer("'a\\'?' ?", new MySQLDialect());
            // The escaped quote does not end the string, so the ? inside it is text and not a
            // parameter.
            Assert.Equal("a'?", tokens.NextToken().Value);
            Assert.True(tokens.NextToken().IsParameter());

            // Without the dialect a backslash is plain text and "..." names a column.
            SqlParser plain = ParseOk("SELECT * FROM t WHERE p = 'C:\\' AND b = \"x\"");
            // Here 'C:\' ends at its own quote, and "x" is treated as a column, which the MySQL
            // builder writes as `x`.
            Assert.Equal("SELECT * FROM `t` WHERE `p` = 'C:\\' AND `b` = `x`", SqlBuilder.CreateBuilder("MySQL").Build(plain.GetStatement()));
        }

        [Fact]
        public void CrossApplyDeclaresTheColumnsOfItsFunction()
        {
            // The WITH list declares the columns that the JSONTABLE function produces under the
            // alias j, each with a type and a JSON path.
            string sql = "SELECT p.Id, j.Name FROM Posts p CROSS APPLY JSONTABLE(p.Data, '$.items') WITH (Name varchar(50) '$.name', Likes int '$.likes') AS j";
            SqlQueryStatement select = ParseOk(sql).GetSelect();
            SqlCrossApply apply = select.GetTable().GetCrossApply();
            Assert.Equal("JSONTABLE", apply.GetFunction().GetColumnName());
            // The declared column is found by name regardless of case, so "likes" finds Likes.
            Assert.Equal("$.likes", apply.GetColumnDef("likes").Path);
            // j.Name is declared by the apply, while p.Id belongs to the real table Posts.
            Assert.True(apply.DeclaresColumn(select.GetColumns().Get(1), true));
            Assert.False(apply.DeclaresColumn(select.GetColumns().Get(0), false));
            // A column taken from the apply is bound to a pseudo table rather than to a stored
            // one.
            Assert.True(select.GetColumns().Get(1).GetTable().IsPseudoTable());
            Assert.Equal("SELECT [p].[Id], [j].[Name] FROM [Posts] AS [p] CROSS APPLY JSONTABLE([p].[Data], '$.items') WITH ([Name] varchar(50) '$.name', [Likes] int '$.likes') AS [j]", select.ToString());
        }

        [Fact]
        public void WindowFunctionKeepsItsOverClause()
        {
            // The OVER clause stays attached to the aggregate column; the partition list, the
            // order list and the frame text are kept separately.
            SqlFormulaColumn sum = Assert.IsType<SqlFormulaColumn>(ParseOk("SELECT SUM(x) OVER (PARTITION BY g ORDER BY d ROWS UNBOUNDED PRECEDING) FROM t").GetSelect().GetColumns().Get(0));
            Assert.Equal(1, sum.GetOverClause().GetPartitionClause().Size());
            Assert.Equal(1, sum.GetOverClause().GetOrderClause().Size());
            Assert.Equal("ROWS UNBOUNDED PRECEDING", sum.GetOverClause().GetFrameClause());
            Assert.Equal("SUM([x]) OVER (PARTITION BY [g] ORDER BY [d] ROWS UNBOUNDED PRECEDING)", sum.ToString());
        }

        /// <summary>
        /// These inputs cover a misspelled keyword, a WHERE with nothing after it, an unclosed
        /// string, a stray identifier, a VALUES count that does not match the column list, a JOIN
        /// without ON, and empty input.
        /// </summary>
        [Theory]
        [InlineData("SELEC * FROM t")]
        [InlineData("SELECT * FROM t WHERE")]
        [InlineData("SELECT * FROM t WHERE a = 'open")]
        [InlineData("SELECT a b c FROM t")]
        [InlineData("INSERT INTO t (a, b) VALUES (1)")]
        [InlineData("SELECT * FROM a JOIN b")]
        [InlineData("")]
        public void SyntaxErrorsAreKeptNotThrown(string sql)
        {
            // Parse is expected not to throw for any of these inputs.
            SqlParser parser = SqlParser.Parse(sql);
            SqlParseException error = Assert.IsType<SqlParseException>(parser.failedParseException);
            // Every stored parse error starts with the same "Malformed SQL Statement:" prefix,
            // whatever the cause.
            Assert.StartsWith("Malformed SQL Statement:", error.Message);
            Assert.Equal(StatementType.UNPARSED, parser.GetStatementType());
            Assert.Null(parser.GetSelect());
            Assert.Equal(sql, parser.GetOriginal());
        }
    }
}
