/*
 * Reads one statement by recursive descent: ReadStatement calls ReadOne, which lets the dialect
 * try first and then dispatches on the first keyword to a reader for each statement kind.
 * Expressions descend through ReadOr, ReadAnd, ReadNot, ReadComparison, ReadAdditive, ReadTerm,
 * ReadUnary and ReadPrimary, which fixes precedence from loosest to tightest. Two fields carry
 * state across calls: every parameter read is appended to _parameters, and an INTO in any query
 * term sets _selectInto. Where a dialect hook or a lookahead may decline, the tokenizer position
 * is saved and restored, so the next reader sees the same token.
 */
using System;
using System.Collections.Generic;

namespace EvdeFen.Sql
{
    /// <summary>
    /// Reads one statement from a tokenizer into the statement tree (recursive descent). Errors
    /// are SqlParseException, thrown by the tokenizer's Error.
    /// </summary>
    internal sealed class SqlStatementReader
    {
        /// <summary>Words that end an expression or a clause: never read as a name or an alias.</summary>
        private static readonly HashSet<string> Reserved = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "IN", "LIKE", "IS", "BETWEEN", "EXISTS",
            "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "NATURAL", "ON", "USING", "AS",
            "GROUP", "BY", "HAVING", "ORDER", "ASC", "DESC", "LIMIT", "OFFSET", "UNION", "EXCEPT",
            "INTERSECT", "INTO", "VALUES", "SET", "CASE", "WHEN", "THEN", "ELSE", "END", "ESCAPE",
            "DISTINCT", "ALL", "NULLS", "APPLY"
        };

        private readonly SqlTokenizer _tok;
        private readonly IDialect _dialect;
        /// <summary>
        /// Every parameter token that ReadPrimary reads, in reading order across the whole
        /// statement, subqueries included. ReadStatement copies this list onto the finished
        /// statement.
        /// </summary>
        private readonly SqlCollection<SqlValueExpression> _parameters = new SqlCollection<SqlValueExpression>();
        /// <summary>
        /// Target of an INTO read by ReadQueryTerm. ReadOne checks it after ReadQuery returns and,
        /// when it is set, wraps the query in a SqlSelectIntoStatement. Any query term can set it,
        /// nested ones included, and this class never clears it.
        /// </summary>
        private SqlTable _selectInto;

        public SqlStatementReader(SqlTokenizer tokenizer, IDialect dialect)
        {
            _tok = tokenizer;
            _dialect = dialect;
        }

        /// <summary>Reads a whole statement, which must end the text (a trailing ; is allowed).</summary>
        public SqlStatement ReadStatement(out StatementType type)
        {
            SqlStatement statement = ReadOne(out type);
            // A single trailing semicolon is optional; anything left after it is an error.
            _tok.Accept(";");
            // Catches text the grammar stopped short of. For example, in SELECT 1 2 the 2 is a
            // number, not an alias, so the select list ends and 2 is reported here.
            if (!_tok.EOF())
                throw _tok.Error("Unexpected " + SqlTokenizer.Describe(_tok.LookaheadToken2()) + ".");
            if (statement != null)
            {
                // Replaces whatever list the statement holds with the reader's, so parameters from
                // the WHERE, subqueries and values all appear in the order they occur in the text.
                SqlCollection<SqlValueExpression> list = statement.GetParameterList();
                list.Clear();
                list.AddAll(_parameters);
            }
            return statement;
        }

        private SqlStatement ReadOne(out StatementType type)
        {
            // The dialect gets the first chance at the whole statement. If it returns null,
            // Restore rewinds to the saved mark, so the standard dispatch starts at the same first
            // token.
            if (_dialect != null)
            {
                int[] mark = _tok.Save();
                SqlStatement own = _dialect.Parse(_tok);
                if (own != null)
                {
                    // A statement the dialect parsed has no known kind here, so it is reported as
                    // UNKNOWN.
                    type = StatementType.UNKNOWN;
                    return own;
                }
                _tok.Restore(mark);
            }
            // Only peeked. Most readers below re-expect their own keyword; KILL, RESET, COMMIT and
            // ALTER consume it here instead.
            SqlToken first = _tok.LookaheadToken2();
            // A leading parenthesis also starts a query, as in (SELECT a FROM t) UNION SELECT b
            // FROM u.
            if (first.Equals("SELECT") || first.Equals("("))
            {
                type = StatementType.SELECT;
                SqlQueryStatement query = ReadQuery();
                // _selectInto is filled while ReadQuery runs, so it can only be tested after the
                // query is read.
                if (_selectInto == null)
                    return query;
                type = StatementType.SELECTINTO;
                return new SqlSelectIntoStatement(_dialect, query, _selectInto);
            }
            if (first.Equals("INSERT") || first.Equals("UPSERT"))
            {
                type = first.Equals("INSERT") ? StatementType.INSERT : StatementType.UPSERT;
                return ReadInsert();
            }
            if (first.Equals("UPDATE"))
            {
                type = StatementType.UPDATE;
                return ReadUpdate();
            }
            if (first.Equals("DELETE"))
            {
                type = StatementType.DELETE;
                return ReadDelete();
            }
            if (first.Equals("EXEC") || first.Equals("EXECUTE"))
            {
                type = StatementType.EXEC;
                return ReadExec();
            }
            // An escape opener starts the {call name(...)} form, which ReadCall unwraps.
            if (first.Equals("CALL") || first.Kind == TokenKind.ESCInitiator)
            {
                type = StatementType.CALL;
                return ReadCall();
            }
            if (first.Equals("CREATE"))
            {
                type = StatementType.CREATE;
                return ReadCreate();
            }
            if (first.Equals("DROP"))
            {
                type = StatementType.DROP;
                return ReadDrop();
            }
            if (first.Equals("REPLICATE"))
            {
                type = StatementType.REPLICATE;
                return ReadReplicate();
            }
            if (first.Equals("GETDELETED"))
            {
                type = StatementType.GETDELETED;
                return ReadGetDeleted();
            }
            if (first.Equals("CACHE"))
            {
                type = StatementType.CACHE;
                return ReadCache();
            }
            if (first.Equals("KILL"))
            {
                type = StatementType.KILL;
                _tok.NextToken();
                // With no token left, the name is null.
                return new SqlKillStatement(_dialect, _tok.EOF() ? null : ReadName());
            }
            if (first.Equals("RESET"))
            {
                type = StatementType.RESET;
                _tok.NextToken();
                // RESET SCHEMA CACHE sets the flag, and SCHEMA must then be followed by CACHE. A
                // bare RESET passes false.
                bool schemaCache = _tok.Accept("SCHEMA");
                if (schemaCache)
                    _tok.Expect("CACHE");
                return new SqlResetStatement(_dialect, schemaCache);
            }
            if (first.Equals("COMMIT"))
            {
                type = StatementType.COMMIT;
                _tok.NextToken();
                return new SqlCommitStatement(_dialect);
            }
            if (first.Equals("ALTER"))
            {
                type = StatementType.ALTERTABLE;
                _tok.NextToken();
                // The rest of an ALTER is read by the SqlAlterTableStatement constructor itself
                // from the same tokenizer.
                return new SqlAlterTableStatement(_tok, _dialect);
            }
            // An empty token means the text held no statement at all, which gets its own message.
            throw _tok.Error(first.IsEmpty() ? "The statement is empty." : "Unrecognized keyword: " + first.Value);
        }

        // ---- queries ----

        public SqlQueryStatement ReadQuery()
        {
            // Set operators are read left to right with equal binding, so A UNION B EXCEPT C
            // becomes a union of (A UNION B) and C under EXCEPT.
            SqlQueryStatement query = ReadQueryTerm();
            while (true)
            {
                UnionType unionType;
                if (_tok.Accept("UNION"))
                    unionType = _tok.Accept("ALL") ? UnionType.UNION_ALL : UnionType.UNION;
                else if (_tok.Accept("EXCEPT"))
                    unionType = UnionType.EXCEPT;
                else if (_tok.Accept("INTERSECT"))
                    unionType = UnionType.INTERSECT;
                else
                    break;
                query = new SqlSelectUnionStatement(_dialect, query, unionType, ReadQueryTerm());
            }
            // ORDER BY and LIMIT after the last term attach to the outermost query, so for a union
            // they apply to the combined rows. A plain SELECT gets them on itself.
            ReadOrderAndLimit(query);
            return query;
        }

        private SqlQueryStatement ReadQueryTerm()
        {
            // A parenthesized term goes through the full ReadQuery, so (SELECT ... ORDER BY x
            // LIMIT 1) keeps its own ordering and limit inside the union.
            if (_tok.Accept("("))
            {
                SqlQueryStatement inner = ReadQuery();
                _tok.Expect(")");
                return inner;
            }
            _tok.Expect("SELECT");
            SqlSelectStatement select = new SqlSelectStatement(_dialect);
            // ALL is accepted and has no effect; only DISTINCT sets a flag.
            if (_tok.Accept("DISTINCT"))
                select.SetDistinct(true);
            else
                _tok.Accept("ALL");
            // TOP takes any primary and is stored as the limit; LIMIT and OFFSET go through
            // ReadPrimaryValue instead.
            if (_tok.Accept("TOP"))
                select.SetLimitExpr(ReadPrimary());
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
            do
            {
                columns.Add(ReadSelectItem());
            } while (_tok.Accept(","));
            select.SetColumns(columns);
            // INTO sits between the select list and FROM. Its target goes to the shared field
            // rather than onto the select.
            if (_tok.Accept("INTO"))
            {
                string[] into = ReadQualifiedName();
                _selectInto = new SqlTable(into[0], into[1], into[2]);
            }
            // FROM is optional, so SELECT 1 gives a select with no table.
            if (_tok.Accept("FROM"))
                select.SetTable(ReadTableList());
            if (_tok.Accept("WHERE"))
                select.SetCriteria(ReadCondition());
            if (_tok.Accept("GROUP"))
            {
                _tok.Expect("BY");
                SqlCollection<SqlExpression> groupBy = new SqlCollection<SqlExpression>();
                do
                {
                    groupBy.Add(ReadExpression());
                } while (_tok.Accept(","));
                select.SetGroupBy(groupBy);
            }
            if (_tok.Accept("HAVING"))
                select.SetHavingClause(ReadCondition());
            return select;
        }

        private void ReadOrderAndLimit(SqlQueryStatement query)
        {
            // ReadOrderSpecs reads from BY onward, because ORDER has just been accepted here.
            if (_tok.Accept("ORDER"))
                query.SetOrderBy(ReadOrderSpecs());
            ReadLimit(query);
        }

        /// <summary>BY expr [ASC | DESC] [NULLS FIRST | LAST], ... (ORDER already read).</summary>
        private SqlCollection<SqlOrderSpec> ReadOrderSpecs()
        {
            _tok.Expect("BY");
            SqlCollection<SqlOrderSpec> orderBy = new SqlCollection<SqlOrderSpec>();
            do
            {
                SqlExpression expr = ReadExpression();
                // Ascending is the default. ASC is accepted only to be consumed.
                SortOrder order = SortOrder.Asc;
                if (_tok.Accept("DESC"))
                    order = SortOrder.Desc;
                else
                    _tok.Accept("ASC");
                // hasNulls records whether NULLS was written at all; nullsFirst means something
                // only when it is true. NULLS must be followed by FIRST or LAST.
                bool hasNulls = false, nullsFirst = false;
                if (_tok.Accept("NULLS"))
                {
                    hasNulls = true;
                    if (_tok.Accept("FIRST"))
                        nullsFirst = true;
                    else
                        _tok.Expect("LAST");
                }
                orderBy.Add(new SqlOrderSpec(expr, order, nullsFirst, hasNulls));
            } while (_tok.Accept(","));
            return orderBy;
        }

        private void ReadLimit(SqlQueryStatement query)
        {
            // Three shapes are read: LIMIT 10 gives limit 10; LIMIT 5, 10 gives offset 5 and limit
            // 10; OFFSET 5 ROWS FETCH NEXT 10 ROWS ONLY gives offset 5 and limit 10. LIMIT 10
            // OFFSET 20 sets both.
            if (_tok.Accept("LIMIT"))
            {
                SqlExpression first = ReadPrimaryValue();
                if (_tok.Accept(","))
                {
                    // LIMIT offset, count
                    query.SetOffsetExpr(first);
                    query.SetLimitExpr(ReadPrimaryValue());
                }
                else
                {
                    query.SetLimitExpr(first);
                }
            }
            if (_tok.Accept("OFFSET"))
            {
                query.SetOffsetExpr(ReadPrimaryValue());
                // After OFFSET, ROWS or ROW is optional. After the FETCH count, one of them is
                // required, and then ONLY.
                if (!_tok.Accept("ROWS"))
                    _tok.Accept("ROW");
                if (_tok.Accept("FETCH"))
                {
                    if (!_tok.Accept("NEXT"))
                        _tok.Expect("FIRST");
                    query.SetLimitExpr(ReadPrimaryValue());
                    if (!_tok.Accept("ROWS"))
                        _tok.Expect("ROW");
                    _tok.Expect("ONLY");
                }
            }
        }

        /// <summary>A number or a parameter, as LIMIT, OFFSET and TOP take.</summary>
        private SqlExpression ReadPrimaryValue()
        {
            SqlToken token = _tok.LookaheadToken2();
            // Only the lookahead kind is checked before ReadPrimary reads the value. A written -1
            // fails here because its first token is the minus operator, while a ( lets a
            // parenthesized value through.
            if (token.Kind != TokenKind.Number && token.Kind != TokenKind.Parameter && !token.Equals("("))
                throw _tok.Error("Expected a number but found " + SqlTokenizer.Describe(token) + ".");
            return ReadPrimary();
        }

        private SqlColumn ReadSelectItem()
        {
            // The expression is read first and then wrapped in the column type matching its node
            // kind. Any other kind of node is refused.
            SqlExpression expr = ReadExpression();
            string alias = ReadAlias();
            if (expr is SqlColumn)
            {
                SqlColumn column = (SqlColumn)expr;
                if (alias != null)
                {
                    // t.* AS x is refused, because a wildcard names many columns.
                    if (column is SqlWildcardColumn)
                        throw _tok.Error("A * column can't have an alias.");
                    column.SetAlias(alias);
                }
                return column;
            }
            if (expr is SqlValueExpression)
                return new SqlConstantColumn(alias, (SqlValueExpression)expr);
            if (expr is SqlOperationExpression)
                return new SqlOperationColumn(alias, (SqlOperationExpression)expr);
            if (expr is SqlSubQueryExpression)
                return new SqlSubQueryColumn(alias, (SqlSubQueryExpression)expr);
            throw _tok.Error("A condition can't be a column of the select list.");
        }

        /// <summary>[AS] alias, or null.</summary>
        private string ReadAlias()
        {
            // After AS, an identifier, a quoted string or any keyword is taken as the alias, so
            // SELECT a AS from works.
            if (_tok.Accept("AS"))
            {
                SqlToken name = _tok.NextToken();
                if (name.Kind != TokenKind.Identifier && name.Kind != TokenKind.Str && name.Kind != TokenKind.Keyword)
                    throw _tok.Error("Expected an alias but found " + SqlTokenizer.Describe(name) + ".");
                return name.Value;
            }
            SqlToken next = _tok.LookaheadToken2();
            // Without AS, only names that IsName allows are taken as aliases, so in SELECT a FROM
            // t the reserved FROM ends the item instead of becoming an alias.
            if (IsName(next))
            {
                _tok.NextToken();
                return next.Value;
            }
            return null;
        }

        private static bool IsName(SqlToken token)
        {
            // Keywords outside Reserved count as names, so a column or alias may be called, for
            // example, DATE.
            return token.Kind == TokenKind.Identifier || (token.Kind == TokenKind.Keyword && !Reserved.Contains(token.Value));
        }

        // ---- tables ----

        /// <summary>The FROM clause: the first table, with every join hung on the table before it.</summary>
        private SqlTable ReadTableList()
        {
            // Joins form a chain, not a tree: each join hangs on the table read just before it.
            // FROM a JOIN b ON c1 LEFT JOIN c ON c2 gives a joined INNER to b, and b joined LEFT
            // to c.
            SqlTable first = ReadTablePrimary();
            SqlTable last = first;
            while (true)
            {
                JoinType joinType;
                // A comma is recorded as a COMMA join with no condition.
                if (_tok.Accept(","))
                    joinType = JoinType.COMMA;
                else if (_tok.Accept("JOIN"))
                    joinType = JoinType.INNER;
                else if (_tok.Accept("INNER"))
                    joinType = ExpectJoin(JoinType.INNER);
                else if (_tok.Accept("LEFT"))
                    joinType = ExpectJoin(JoinType.LEFT);
                else if (_tok.Accept("RIGHT"))
                    joinType = ExpectJoin(JoinType.RIGHT);
                else if (_tok.Accept("FULL"))
                    joinType = ExpectJoin(JoinType.FULL);
                else if (_tok.Accept("CROSS"))
                {
                    // CROSS APPLY joins nothing. It attaches a function to the last table read,
                    // and the loop goes on looking for further joins.
                    if (_tok.Accept("APPLY"))
                    {
                        ReadCrossApply(last);
                        continue;
                    }
                    joinType = ExpectJoin(JoinType.CROSS);
                }
                else if (_tok.Accept("NATURAL"))
                    joinType = ExpectJoin(JoinType.NATURAL);
                else
                    break;
                SqlTable joined = ReadTablePrimary();
                SqlConditionNode condition = null;
                // ON is required for INNER, LEFT, RIGHT and FULL. For COMMA, CROSS and NATURAL it
                // is optional and kept if written.
                if (_tok.Accept("ON"))
                    condition = ReadCondition();
                else if (joinType == JoinType.INNER || joinType == JoinType.LEFT || joinType == JoinType.RIGHT || joinType == JoinType.FULL)
                    throw _tok.Error("Expected ON after the joined table " + joined.GetAlias() + ".");
                last.SetJoin(new SqlJoin(joinType, joined, condition));
                // The next join attaches to the table just joined, which extends the chain.
                last = joined;
            }
            return first;
        }

        /// <summary>function(args) [WITH (name type ['path'], ...)] [[AS] alias], CROSS APPLY already read.</summary>
        private void ReadCrossApply(SqlTable table)
        {
            // The function name comes from ReadName, so it may be a quoted string or a
            // non-reserved keyword. ReadFunction then reads the arguments and any OVER.
            SqlFormulaColumn function = ReadFunction(ReadName());
            SqlCollection<SqlColumnDefinition> columns = new SqlCollection<SqlColumnDefinition>();
            // WITH declares the columns the function yields, read by ParseHelper into the list.
            if (_tok.Accept("WITH"))
                ParseHelper.ParsingColumnDefinitionsInParentheses(_tok, columns);
            SqlCrossApply apply = new SqlCrossApply(function, columns, ReadAlias(), null);
            if (table.GetCrossApply() == null)
            {
                table.SetCrossApply(apply);
                return;
            }
            // A second CROSS APPLY on the same table is appended at the end of the existing apply
            // chain, so the applies keep the order they were written in.
            SqlCrossApply last = table.GetCrossApply();
            while (last.GetCrossApply() != null)
                last = last.GetCrossApply();
            last.SetCrossApply(apply);
        }

        private JoinType ExpectJoin(JoinType joinType)
        {
            // OUTER is an optional word between the join kind and JOIN, so LEFT OUTER JOIN reads
            // as LEFT.
            _tok.Accept("OUTER");
            _tok.Expect("JOIN");
            return joinType;
        }

        private SqlTable ReadTablePrimary()
        {
            if (_tok.Accept("("))
            {
                // Inside parentheses, a query gives a derived table, and the alias after the
                // closing parenthesis is passed for both its name and its alias. Otherwise a whole
                // nested table list is read.
                if (_tok.LookaheadToken2().Equals("SELECT") || _tok.LookaheadToken2().Equals("("))
                {
                    SqlQueryStatement query = ReadQuery();
                    _tok.Expect(")");
                    string alias = ReadAlias();
                    return new SqlTable(query, alias, alias);
                }
                SqlTable inner = ReadTableList();
                _tok.Expect(")");
                return new SqlTable(null, null, null, ReadAlias(), null, inner, null, null);
            }
            string[] parts = ReadQualifiedName();
            // A name followed by ( is a table-valued function. It is named by the last part of the
            // name, and the earlier parts are kept on the table.
            if (_tok.LookaheadToken2().Equals("("))
            {
                SqlFormulaColumn function = ReadFunction(parts[2]);
                string alias = ReadAlias();
                return new SqlTable(parts[0], parts[1], parts[2], alias, null, null, null, function);
            }
            return new SqlTable(parts[0], parts[1], parts[2], ReadAlias());
        }

        /// <summary>name, schema.name or catalog.schema.name as {catalog, schema, name}.</summary>
        public string[] ReadQualifiedName()
        {
            List<string> parts = new List<string>();
            parts.Add(ReadName());
            // Two dots in a row leave an empty part: cat..t gives {cat, null, t}.
            while (_tok.Accept("."))
                parts.Add(_tok.LookaheadToken2().Equals(".") ? null : ReadName());
            if (parts.Count > 3)
                throw _tok.Error("Too many parts in the name " + string.Join(".", parts.ToArray()) + ".");
            // Shorter names are padded with nulls at the front, so t gives {null, null, t} and s.t
            // gives {null, s, t}.
            while (parts.Count < 3)
                parts.Insert(0, null);
            return parts.ToArray();
        }

        public string ReadName()
        {
            SqlToken token = _tok.NextToken();
            // Identifiers, non-reserved keywords and quoted strings are accepted as names.
            if (token.Kind == TokenKind.Identifier || (token.Kind == TokenKind.Keyword && !Reserved.Contains(token.Value)) || token.Kind == TokenKind.Str)
                return token.Value;
            throw _tok.Error("Expected a name but found " + SqlTokenizer.Describe(token) + ".");
        }

        // ---- conditions and expressions ----

        /// <summary>A condition; a bare expression becomes a criteria with no operator.</summary>
        public SqlConditionNode ReadCondition()
        {
            return AsCondition(ReadOr());
        }

        private static SqlConditionNode AsCondition(SqlExpression expr)
        {
            // A bare expression becomes a criteria with no operator, so WHERE active yields a
            // criteria on active with ComparisonType.NONE.
            return expr as SqlConditionNode ?? new SqlCriteria(expr, ComparisonType.NONE, null);
        }

        public SqlExpression ReadExpression()
        {
            return ReadOr();
        }

        private SqlExpression ReadOr()
        {
            // AND is read inside each OR operand, so it binds tighter: a OR b AND c gives a OR (b
            // AND c). Both operators chain to the left.
            SqlExpression left = ReadAnd();
            while (_tok.Accept("OR"))
                left = new SqlCondition(AsCondition(left), SqlLogicalOperator.Or, AsCondition(ReadAnd()));
            return left;
        }

        private SqlExpression ReadAnd()
        {
            SqlExpression left = ReadNot();
            while (_tok.Accept("AND"))
                left = new SqlCondition(AsCondition(left), SqlLogicalOperator.And, AsCondition(ReadNot()));
            return left;
        }

        private SqlExpression ReadNot()
        {
            // NOT recurses into itself, so NOT NOT x is read. It binds looser than a comparison,
            // so NOT a = 1 negates the whole comparison.
            if (_tok.Accept("NOT"))
                return new SqlConditionNot(AsCondition(ReadNot()));
            if (_tok.Accept("EXISTS"))
            {
                _tok.Expect("(");
                SqlQueryStatement query = ReadQuery();
                _tok.Expect(")");
                return new SqlConditionExists(query);
            }
            return ReadComparison();
        }

        private SqlExpression ReadComparison()
        {
            // At most one comparison is read per level, so in a = b = c the second = is left
            // unread and ends the expression.
            SqlExpression left = ReadAdditive();
            SqlToken op = _tok.LookaheadToken2();
            if (op.Kind == TokenKind.Operator)
            {
                ComparisonType type;
                switch (op.Value)
                {
                    case "=":
                        type = ComparisonType.EQUAL;
                        break;
                    case "<>":
                    case "!=":
                        type = ComparisonType.NOT_EQUAL;
                        break;
                    case ">":
                        type = ComparisonType.BIGGER;
                        break;
                    case ">=":
                        type = ComparisonType.BIGGER_EQUAL;
                        break;
                    case "<":
                        type = ComparisonType.SMALLER;
                        break;
                    case "<=":
                        type = ComparisonType.SMALLER_EQUAL;
                        break;
                    // An operator that is not a comparison, such as a closing one the caller
                    // expects, leaves the left side as it is.
                    default:
                        return left;
                }
                _tok.NextToken();
                return new SqlCriteria(left, type, ReadAdditive());
            }
            // A dialect comparison operator is tried only when the lookahead is not an operator
            // token. The reader then consumes exactly one token for it.
            if (_dialect != null)
            {
                string custom = _dialect.GetCustomCompareOp(_tok);
                if (custom != null)
                {
                    _tok.NextToken();
                    return new SqlCriteria(left, custom, ReadAdditive());
                }
            }
            bool not = false;
            if (op.Equals("NOT"))
            {
                // NOT belongs to this comparison only before LIKE, IN or BETWEEN. Otherwise the
                // position is rewound and the left side returned, so the caller sees the NOT
                // again.
                int[] mark = _tok.Save();
                _tok.NextToken();
                SqlToken after = _tok.LookaheadToken2();
                if (!after.Equals("LIKE") && !after.Equals("IN") && !after.Equals("BETWEEN"))
                {
                    _tok.Restore(mark);
                    return left;
                }
                not = true;
                op = after;
            }
            if (_tok.Accept("LIKE"))
            {
                SqlExpression pattern = ReadAdditive();
                SqlExpression escape = null;
                if (_tok.Accept("ESCAPE"))
                    escape = ReadPrimary();
                // NOT LIKE has no operator of its own. The LIKE criteria is wrapped in a
                // SqlConditionNot.
                SqlCriteria like = new SqlCriteria(left, ComparisonType.LIKE, pattern, escape);
                return not ? (SqlExpression)new SqlConditionNot(like) : like;
            }
            if (_tok.Accept("IN"))
            {
                _tok.Expect("(");
                // IN (SELECT ...) becomes a subquery condition that carries the NOT flag. A value
                // list becomes an IN or NOT_IN criteria over a SqlExpressionList.
                if (_tok.LookaheadToken2().Equals("SELECT"))
                {
                    SqlQueryStatement query = ReadQuery();
                    _tok.Expect(")");
                    return new SqlConditionInSelect(left, query, not);
                }
                List<SqlExpression> items = new List<SqlExpression>();
                do
                {
                    items.Add(ReadAdditive());
                } while (_tok.Accept(","));
                _tok.Expect(")");
                return new SqlCriteria(left, not ? ComparisonType.NOT_IN : ComparisonType.IN, new SqlExpressionList(items.ToArray()));
            }
            if (_tok.Accept("BETWEEN"))
            {
                // The bounds are read with ReadAdditive, not ReadAnd, so the AND between them is
                // taken here by Expect rather than as a logical AND.
                SqlExpression low = ReadAdditive();
                _tok.Expect("AND");
                SqlExpression high = ReadAdditive();
                // x BETWEEN 1 AND 5 becomes x >= 1 AND x <= 5. The left side is cloned so the two
                // criteria do not share one node.
                SqlCondition between = new SqlCondition(
                    new SqlCriteria(left, ComparisonType.BIGGER_EQUAL, low),
                    SqlLogicalOperator.And,
                    new SqlCriteria((SqlExpression)left.Clone(), ComparisonType.SMALLER_EQUAL, high));
                return not ? (SqlExpression)new SqlConditionNot(between) : between;
            }
            if (_tok.Accept("IS"))
            {
                bool isNot = _tok.Accept("NOT");
                SqlToken value = _tok.NextToken();
                // Only IS NULL and IS NOT NULL are read. Any other token after IS is an error.
                if (value.Kind != TokenKind.Null || value.IsEmpty())
                    throw _tok.Error("Expected NULL after IS but found " + SqlTokenizer.Describe(value) + ".");
                return new SqlCriteria(left, isNot ? ComparisonType.IS_NOT : ComparisonType.IS, new SqlValueExpression(SqlValueType.NULL, null));
            }
            return left;
        }

        private SqlExpression ReadAdditive()
        {
            // Plus, minus and || chain to the left, as in a - b - c giving (a - b) - c. Each
            // operand comes from ReadTerm, so *, / and % bind tighter.
            SqlExpression left = ReadTerm();
            while (true)
            {
                SqlToken op = _tok.LookaheadToken2();
                SqlOperationType type;
                if (op.Kind != TokenKind.Operator)
                    return left;
                if (op.Value == "+")
                    type = SqlOperationType.PLUS;
                else if (op.Value == "-")
                    type = SqlOperationType.MINUS;
                else if (op.Value == "||")
                    type = SqlOperationType.CONCAT;
                else
                    return left;
                _tok.NextToken();
                left = new SqlOperationExpression(type, left, ReadTerm());
            }
        }

        private SqlExpression ReadTerm()
        {
            SqlExpression left = ReadUnary();
            while (true)
            {
                SqlToken op = _tok.LookaheadToken2();
                SqlOperationType type;
                if (op.Kind != TokenKind.Operator)
                    return left;
                if (op.Value == "*")
                    type = SqlOperationType.MULTIPLY;
                else if (op.Value == "/")
                    type = SqlOperationType.DIVIDE;
                else if (op.Value == "%")
                    type = SqlOperationType.MODULUS;
                else
                    return left;
                _tok.NextToken();
                left = new SqlOperationExpression(type, left, ReadUnary());
            }
        }

        private SqlExpression ReadUnary()
        {
            SqlToken op = _tok.LookaheadToken2();
            // A unary plus is dropped and its operand returned.
            if (op.Kind == TokenKind.Operator && (op.Value == "-" || op.Value == "+"))
            {
                _tok.NextToken();
                SqlExpression operand = ReadUnary();
                if (op.Value == "+")
                    return operand;
                SqlValueExpression value = operand as SqlValueExpression;
                // A minus on a number literal is folded into the literal's text: -5 gives "-5",
                // and --5 strips the inner sign again, giving "5".
                if (value != null && !value.IsParameter() && value.GetValueType() == SqlValueType.NUMBER)
                {
                    string text = value.GetValueAsString();
                    return new SqlValueExpression(SqlValueType.NUMBER, text.StartsWith("-", StringComparison.Ordinal) ? text.Substring(1) : "-" + text);
                }
                // Any other operand, a parameter included, becomes 0 - operand: -@p gives 0 - @p.
                return new SqlOperationExpression(SqlOperationType.MINUS, new SqlValueExpression(SqlValueType.NUMBER, "0"), operand);
            }
            return ReadPrimary();
        }

        private SqlExpression ReadPrimary()
        {
            if (_dialect != null)
            {
                // The dialect may read a primary term first. If it declines, the position is
                // restored for the standard cases.
                int[] mark = _tok.Save();
                SqlExpression own = _dialect.ReadTerm(_tok);
                if (own != null)
                    return own;
                _tok.Restore(mark);
            }
            SqlToken token = _tok.LookaheadToken2();
            if (token.IsEmpty())
                throw _tok.Error("Unexpected end of the statement.");
            switch (token.Kind)
            {
                case TokenKind.Number:
                    _tok.NextToken();
                    return new SqlValueExpression(SqlValueType.NUMBER, token.Value);
                case TokenKind.Str:
                    _tok.NextToken();
                    return new SqlValueExpression(SqlValueType.STRING, token.Value);
                case TokenKind.Null:
                    _tok.NextToken();
                    return new SqlValueExpression(SqlValueType.NULL, null);
                case TokenKind.Bool:
                    _tok.NextToken();
                    // Boolean literals are stored in lower case whatever their case in the text.
                    return new SqlValueExpression(SqlValueType.BOOLEAN, token.Value.ToLowerInvariant());
                case TokenKind.Parameter:
                    {
                        _tok.NextToken();
                        SqlValueExpression parameter = new SqlValueExpression(token.Value);
                        // Named and positional parameters are both appended in reading order. This
                        // is the list ReadStatement hands to the statement.
                        _parameters.Add(parameter);
                        return parameter;
                    }
                case TokenKind.Open:
                    {
                        _tok.NextToken();
                        // After an opening parenthesis, SELECT starts a subquery.
                        if (_tok.LookaheadToken2().Equals("SELECT"))
                        {
                            SqlQueryStatement query = ReadQuery();
                            _tok.Expect(")");
                            return new SqlSubQueryExpression(query);
                        }
                        SqlExpression inner = ReadOr();
                        // A comma after the first expression makes a row list such as (a, b, c).
                        // Its later items are read with ReadAdditive.
                        if (_tok.LookaheadToken2().Equals(","))
                        {
                            List<SqlExpression> items = new List<SqlExpression>();
                            items.Add(inner);
                            while (_tok.Accept(","))
                                items.Add(ReadAdditive());
                            _tok.Expect(")");
                            return new SqlExpressionList(items.ToArray());
                        }
                        _tok.Expect(")");
                        return inner;
                    }
                case TokenKind.ESCInitiator:
                    return ReadEscape();
                case TokenKind.Operator:
                    // A bare * is the wildcard column, as in SELECT * or COUNT(*).
                    if (token.Value == "*")
                    {
                        _tok.NextToken();
                        return new SqlWildcardColumn();
                    }
                    break;
                case TokenKind.Identifier:
                case TokenKind.Keyword:
                    return ReadNameTerm();
            }
            throw _tok.Error("Unexpected " + SqlTokenizer.Describe(token) + ".");
        }

        /// <summary>{d '...'}, {t '...'}, {ts '...'} and {fn function(...)}.</summary>
        private SqlExpression ReadEscape()
        {
            _tok.NextToken();
            SqlToken kind = _tok.NextToken();
            SqlExpression result;
            // {fn f(x)} yields the expression inside the braces with no wrapper.
            if (kind.Equals("fn"))
            {
                result = ReadExpression();
            }
            else if (kind.Equals("d") || kind.Equals("t") || kind.Equals("ts"))
            {
                SqlToken value = _tok.NextToken();
                if (value.Kind != TokenKind.Str)
                    throw _tok.Error("Expected a date in quotes.");
                // {d ...}, {t ...} and {ts ...} all become DATETIME values holding the quoted text
                // unchanged.
                result = new SqlValueExpression(SqlValueType.DATETIME, value.Value);
            }
            else
            {
                throw _tok.Error("Unrecognized escape {" + kind.Value + ".");
            }
            // Every escape must close with the escape terminator.
            if (_tok.NextToken().Kind != TokenKind.ESCTerminator)
                throw _tok.Error("Expected }.");
            return result;
        }

        /// <summary>A column (name, table.name, schema.table.name, table.*) or a function call.</summary>
        private SqlExpression ReadNameTerm()
        {
            SqlToken first = _tok.NextToken();
            // A reserved keyword is allowed here only as a function name, as in LEFT(name, 3).
            if (first.Kind == TokenKind.Keyword && Reserved.Contains(first.Value) && !_tok.LookaheadToken2().Equals("("))
                throw _tok.Error("Unexpected keyword " + first.Value + ".");
            // A quoted name followed by ( is not read as a function call.
            if (_tok.LookaheadToken2().Equals("(") && !first.WasQuoted)
                return ReadFunction(first.Value);
            List<string> parts = new List<string>();
            parts.Add(first.Value);
            while (_tok.Accept("."))
            {
                SqlToken next = _tok.NextToken();
                // A * after a dot makes a wildcard whose table is built from all the parts before
                // it, as in s.t.*.
                if (next.Kind == TokenKind.Operator && next.Value == "*")
                    return new SqlWildcardColumn(TableOf(parts, parts.Count));
                if (next.Kind != TokenKind.Identifier && next.Kind != TokenKind.Keyword)
                    throw _tok.Error("Expected a name after . but found " + SqlTokenizer.Describe(next) + ".");
                parts.Add(next.Value);
            }
            // Up to four parts are allowed: catalog, schema, table and column.
            if (parts.Count > 4)
                throw _tok.Error("Too many parts in the column name.");
            string column = parts[parts.Count - 1];
            // s.t.c gives column c on table t in schema s. A single part gives a column with no
            // table.
            return parts.Count == 1 ? new SqlGeneralColumn(column) : new SqlGeneralColumn(TableOf(parts, parts.Count - 1), column);
        }

        private static SqlTable TableOf(List<string> parts, int count)
        {
            // The table is taken from the first count parts, reading the name, schema and catalog
            // backwards from the last of them.
            string name = parts[count - 1];
            string schema = count >= 2 ? parts[count - 2] : null;
            string catalog = count >= 3 ? parts[count - 3] : null;
            return new SqlTable(catalog, schema, name).AsPseudo();
        }

        private SqlFormulaColumn ReadFunction(string name)
        {
            _tok.Expect("(");
            SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
            bool distinct = false;
            // An empty list, as in NOW(), leaves no parameters. Otherwise DISTINCT may lead the
            // arguments, as in COUNT(DISTINCT x).
            if (!_tok.Accept(")"))
            {
                distinct = _tok.Accept("DISTINCT");
                do
                {
                    parameters.Add(ReadExpression());
                } while (_tok.Accept(","));
                _tok.Expect(")");
            }
            // Function names are stored in upper case.
            SqlFormulaColumn function = new SqlFormulaColumn(name.ToUpperInvariant(), parameters);
            function.SetDistinct(distinct);
            if (_tok.LookaheadToken2().Equals("OVER"))
            {
                _tok.NextToken();
                function.SetOverClause(ReadOver());
            }
            return function;
        }

        /// <summary>(PARTITION BY exprs ORDER BY specs ROWS | RANGE frame), OVER already read.</summary>
        private SqlOverClause ReadOver()
        {
            _tok.Expect("(");
            SqlCollection<SqlExpression> partition = new SqlCollection<SqlExpression>();
            SqlCollection<SqlOrderSpec> order = new SqlCollection<SqlOrderSpec>();
            string frame = null;
            if (_tok.Accept("PARTITION"))
            {
                _tok.Expect("BY");
                do
                {
                    partition.Add(ReadExpression());
                } while (_tok.Accept(","));
            }
            if (_tok.Accept("ORDER"))
                order = ReadOrderSpecs();
            SqlToken kind = _tok.LookaheadToken2();
            // The window frame is not parsed. Tokens are skipped up to the ) that closes OVER at
            // nesting depth 0, and the raw text between is kept.
            if (kind.Equals("ROWS") || kind.Equals("RANGE"))
            {
                int[] start = _tok.Save();
                int depth = 0;
                while (!_tok.EOF() && (depth > 0 || !_tok.LookaheadToken2().Equals(")")))
                {
                    SqlToken t = _tok.NextToken();
                    depth += t.Equals("(") ? 1 : t.Equals(")") ? -1 : 0;
                }
                // The saved mark's first element is used as a start offset into the text, so ROWS
                // BETWEEN 1 PRECEDING AND CURRENT ROW is kept as written. Trim drops surrounding
                // spaces.
                frame = _tok.GetText().Substring(start[0], _tok.CurrentPosition() - start[0]).Trim();
            }
            _tok.Expect(")");
            return new SqlOverClause(partition, order, frame);
        }

        // ---- data changes ----

        private SqlStatement ReadInsert()
        {
            // The first token decides between INSERT and UPSERT, and both then require INTO.
            bool upsert = _tok.NextToken().Equals("UPSERT");
            _tok.Expect("INTO");
            SqlInsertStatement insert = upsert ? new SqlUpsertStatement(_dialect) : new SqlInsertStatement(_dialect);
            string[] name = ReadQualifiedName();
            insert.SetTable(new SqlTable(name[0], name[1], name[2]));
            List<string> names = new List<string>();
            if (_tok.Accept("("))
            {
                do
                {
                    string[] column = ReadQualifiedName();
                    // Only the last part of each listed column is kept, so t.a becomes a.
                    names.Add(column[2]);
                } while (_tok.Accept(","));
                _tok.Expect(")");
            }
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
            // With a query source, the columns are the listed names with no values attached.
            if (_tok.LookaheadToken2().Equals("SELECT") || _tok.LookaheadToken2().Equals("("))
            {
                insert.SetSelect(ReadQuery());
                foreach (string n in names)
                    columns.Add(new SqlGeneralColumn(n));
                insert.SetColumns(columns);
                return insert;
            }
            _tok.Expect("VALUES");
            do
            {
                _tok.Expect("(");
                SqlCollection<SqlExpression> row = new SqlCollection<SqlExpression>();
                do
                {
                    row.Add(ReadExpression());
                } while (_tok.Accept(","));
                _tok.Expect(")");
                // When a column list is given, each row must have exactly as many values as the
                // list has names.
                if (names.Count > 0 && row.Size() != names.Count)
                    throw _tok.Error(string.Format("The INSERT names {0} columns but gives {1} values.", names.Count, row.Size()));
                insert.GetValues().Add(row);
            } while (_tok.Accept(","));
            // The do loop guarantees at least one row. The columns take their values from the
            // first row only, and all rows stay in GetValues: INSERT INTO t (a, b) VALUES (1, 2),
            // (3, 4) gives columns a=1 and b=2.
            SqlCollection<SqlExpression> firstRow = insert.GetValues().Get(0);
            for (int i = 0; i < names.Count; i++)
                columns.Add(new SqlGeneralColumn(names[i], firstRow.Get(i)));
            insert.SetColumns(columns);
            return insert;
        }

        private SqlStatement ReadUpdate()
        {
            _tok.Expect("UPDATE");
            SqlUpdateStatement update = new SqlUpdateStatement(_dialect);
            string[] name = ReadQualifiedName();
            // An alias may follow the table name. Each SET target keeps only its last name part.
            update.SetTable(new SqlTable(name[0], name[1], name[2], ReadAlias()));
            _tok.Expect("SET");
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
            do
            {
                string[] column = ReadQualifiedName();
                _tok.Expect("=");
                columns.Add(new SqlGeneralColumn(column[2], ReadExpression()));
            } while (_tok.Accept(","));
            update.SetColumns(columns);
            if (_tok.Accept("WHERE"))
                update.SetCriteria(ReadCondition());
            return update;
        }

        private SqlStatement ReadDelete()
        {
            _tok.Expect("DELETE");
            // FROM is optional, so DELETE t WHERE ... is read the same as DELETE FROM t WHERE ...
            _tok.Accept("FROM");
            SqlDeleteStatement delete = new SqlDeleteStatement(_dialect);
            string[] name = ReadQualifiedName();
            delete.SetTable(new SqlTable(name[0], name[1], name[2], ReadAlias()));
            if (_tok.Accept("WHERE"))
                delete.SetCriteria(ReadCondition());
            return delete;
        }

        // ---- procedures ----

        private SqlStatement ReadExec()
        {
            _tok.NextToken();
            SqlExecStatement exec = new SqlExecStatement(_dialect);
            string[] name = ReadQualifiedName();
            exec.SetTable(new SqlTable(name[0], name[1], name[2]));
            SqlCollection<SqlColumn> arguments = new SqlCollection<SqlColumn>();
            SqlToken next = _tok.LookaheadToken2();
            // With nothing or only ; after the name, the procedure gets no arguments.
            if (!next.IsEmpty() && !next.Equals(";"))
            {
                // Parentheses around the arguments are optional, and EXEC p() gives an empty list.
                bool parenthesized = _tok.Accept("(");
                if (!parenthesized || !_tok.LookaheadToken2().Equals(")"))
                {
                    do
                    {
                        arguments.Add(ReadArgument(arguments.Size()));
                    } while (_tok.Accept(","));
                }
                if (parenthesized)
                    _tok.Expect(")");
            }
            exec.SetColumns(arguments);
            return exec;
        }

        /// <summary>@name = value, or a value given by position (named @1, @2, ...).</summary>
        private SqlColumn ReadArgument(int index)
        {
            SqlToken token = _tok.LookaheadToken2();
            // @name = value gives a named argument. A parameter not followed by = is rewound and
            // read as a positional value.
            if (token.Kind == TokenKind.Parameter && token.Value != "?")
            {
                int[] mark = _tok.Save();
                _tok.NextToken();
                if (_tok.Accept("="))
                    return new SqlGeneralColumn(token.Value, ReadExpression());
                _tok.Restore(mark);
            }
            // Positional arguments are named by their place in the list: EXEC p 5, @x = 2 gives @1
            // = 5 and @x = 2. ? is always positional.
            return new SqlGeneralColumn("@" + (index + 1), ReadExpression());
        }

        private SqlStatement ReadCall()
        {
            // The escaped form {call p(...)} must also end with the escape terminator.
            bool escaped = _tok.LookaheadToken2().Kind == TokenKind.ESCInitiator;
            if (escaped)
                _tok.NextToken();
            _tok.Expect("CALL");
            SqlCallableStatement call = new SqlCallableStatement(_dialect);
            string[] name = ReadQualifiedName();
            call.SetTable(new SqlTable(name[0], name[1], name[2]));
            SqlCollection<SqlColumn> arguments = new SqlCollection<SqlColumn>();
            if (_tok.Accept("("))
            {
                if (!_tok.Accept(")"))
                {
                    do
                    {
                        arguments.Add(ReadArgument(arguments.Size()));
                    } while (_tok.Accept(","));
                    _tok.Expect(")");
                }
            }
            call.SetColumns(arguments);
            if (escaped && _tok.NextToken().Kind != TokenKind.ESCTerminator)
                throw _tok.Error("Expected }.");
            return call;
        }

        // ---- replication and caching ----

        private SqlStatement ReadReplicate()
        {
            _tok.Expect("REPLICATE");
            SqlReplicateStatement replicate = new SqlReplicateStatement(_dialect);
            string[] name = ReadQualifiedName();
            replicate.SetTable(new SqlTable(name[0], name[1], name[2]));
            // With no query, the source is SELECT * FROM a table of the same name as the
            // destination.
            if (_tok.LookaheadToken2().Equals("SELECT") || _tok.LookaheadToken2().Equals("("))
            {
                replicate.SetSelect(ReadQuery());
            }
            else
            {
                SqlSelectStatement select = new SqlSelectStatement(_dialect);
                select.GetColumns().Add(new SqlWildcardColumn());
                select.SetTable(new SqlTable(name[0], name[1], name[2]));
                replicate.SetSelect(select);
            }
            return replicate;
        }

        private SqlStatement ReadGetDeleted()
        {
            _tok.Expect("GETDELETED");
            _tok.Expect("FROM");
            SqlGetDeletedStatement deleted = new SqlGetDeletedStatement(_dialect);
            string[] name = ReadQualifiedName();
            deleted.SetTable(new SqlTable(name[0], name[1], name[2], ReadAlias()));
            if (_tok.Accept("WHERE"))
                deleted.SetCriteria(ReadCondition());
            return deleted;
        }

        private SqlStatement ReadCache()
        {
            _tok.Expect("CACHE");
            SqlCacheStatement cache = new SqlCacheStatement(_dialect);
            SqlToken next = _tok.LookaheadToken2();
            // CACHE OPEN, COMMIT or ROLLBACK TRANSACTION id holds only the transaction action and
            // its id, and reads nothing after the id.
            if (next.Equals("OPEN") || next.Equals("COMMIT") || next.Equals("ROLLBACK"))
            {
                _tok.NextToken();
                _tok.Expect("TRANSACTION");
                cache.SetTransaction(next.Value.ToUpperInvariant());
                cache.SetTransactionId(ReadName());
                return cache;
            }
            // CACHE RENAME a TO b names the source with a qualified name and the new name with a
            // single name.
            if (_tok.Accept("RENAME"))
            {
                string[] from = ReadQualifiedName();
                cache.SetTable(new SqlTable(from[0], from[1], from[2]));
                _tok.Expect("TO");
                cache.SetRenameTo(ReadName());
                return cache;
            }
            // A table name is read unless the inner statement or the option list starts here.
            if (!next.Equals("SELECT") && !next.Equals("GETDELETED") && !next.Equals("WITH") && !next.Equals("("))
            {
                string[] name = ReadQualifiedName();
                cache.SetTable(new SqlTable(name[0], name[1], name[2]));
            }
            if (_tok.Accept("WITH"))
            {
                do
                {
                    string option = ReadName();
                    if (string.Equals(option, "TRANSACTIONID", StringComparison.OrdinalIgnoreCase))
                    {
                        _tok.Expect("=");
                        cache.SetTransactionId(ReadName());
                        continue;
                    }
                    // An option written alone is true. With = it is false only when the next token
                    // equals FALSE, and true for any other token.
                    bool value = true;
                    if (_tok.Accept("="))
                        value = !_tok.NextToken().Equals("FALSE");
                    // SetOption reports whether it knows the name; an unknown option is an error.
                    if (!cache.SetOption(option, value))
                        throw _tok.Error("Unknown CACHE option " + option + ".");
                } while (_tok.Accept(","));
            }
            StatementType inner;
            // The cached statement is read by a nested ReadOne, so the dialect hook and every kind
            // apply. Its type is discarded, and GETDELETED is read directly.
            cache.SetCacheStatement(_tok.LookaheadToken2().Equals("GETDELETED") ? ReadGetDeleted() : ReadOne(out inner));
            return cache;
        }

        // ---- tables ----

        private SqlStatement ReadCreate()
        {
            _tok.Expect("CREATE");
            _tok.Expect("TABLE");
            SqlCreateTableStatement create = new SqlCreateTableStatement(_dialect);
            // IF NOT EXISTS must appear whole, and it sets the flag.
            if (_tok.Accept("IF"))
            {
                _tok.Expect("NOT");
                _tok.Expect("EXISTS");
                create.SetIfNotExists(true);
            }
            string[] name = ReadQualifiedName();
            create.SetTable(new SqlTable(name[0], name[1], name[2]));
            // The column definitions are read by ParseHelper into the statement's own list.
            ParseHelper.ParsingColumnDefinitionsInParentheses(_tok, create.GetColumnDefinitions());
            return create;
        }

        private SqlStatement ReadDrop()
        {
            _tok.Expect("DROP");
            _tok.Expect("TABLE");
            SqlDropStatement drop = new SqlDropStatement(_dialect);
            // Whatever ParseHelper.IfExistsExists returns is stored as the IF EXISTS flag before
            // the table name is read.
            drop.SetIfExists(ParseHelper.IfExistsExists(_tok));
            string[] name = ReadQualifiedName();
            drop.SetTable(new SqlTable(name[0], name[1], name[2]));
            return drop;
        }
    }
}
