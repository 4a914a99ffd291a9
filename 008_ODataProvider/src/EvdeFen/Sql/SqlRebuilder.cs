/*
 * Turns a statement tree back into SQL text. Build first offers the whole statement to the
 * statement's dialect, or to the constructor's dialect, and writes the text itself only when that
 * dialect returns null or empty. For its own writing it dispatches on the statement class into
 * Write methods that all append to one StringBuilder, recursing for subqueries, unions, joins and
 * nested expressions. Every expression passes through WriteExpr, which first asks the
 * constructor's dialect for a term. RebuildOptions decides quoting, TOP or LIMIT and OFFSET, how
 * parameters are written, backslash escaping and the auto-increment keyword.
 */
using System;
using System.Text;

namespace EvdeFen.Sql
{
    /// <summary>The text writer behind SqlBuilder: one method per kind of statement and node.</summary>
    internal sealed class SqlRebuilder
    {
        /// <summary>
        /// Used by Build only when the statement has no dialect of its own, yet it is the only
        /// dialect WriteExpr asks for terms, whatever the statement's dialect.
        /// </summary>
        private readonly IDialect _dialect;
        /// <summary>
        /// Never null, because SetRebuildOption replaces null with the default options.
        /// </summary>
        private RebuildOptions _options = RebuildOptions.Default;
        /// <summary>
        /// True only inside a Build call on a MySQL-read statement; BuildExpr, BuildColumns and
        /// BuildTable run with it false.
        /// </summary>
        private bool _readAsMySql;

        public SqlRebuilder(IDialect dialect)
        {
            _dialect = dialect;
        }

        public RebuildOptions GetRebuildOption()
        {
            return _options;
        }

        public void SetRebuildOption(RebuildOptions options)
        {
            _options = options ?? RebuildOptions.Default;
        }

        public string Build(SqlStatement statement)
        {
            // A null statement rebuilds to empty text rather than throwing.
            if (statement == null)
                return "";
            IDialect dialect = statement.GetDialectProcessor() ?? _dialect;
            if (dialect != null)
            {
                string text = dialect.Build(statement);
                // An empty or null result means the dialect declines, and the generic writer below
                // takes over.
                if (!string.IsNullOrEmpty(text))
                    return text;
            }
            StringBuilder sb = new StringBuilder();
            // Strings read under MySQL's rules hold their escapes decoded; MySQL gets them escaped again.
            _readAsMySql = statement.GetDialectProcessor() is MySQLDialect;
            WriteStatement(sb, statement);
            _readAsMySql = false;
            return sb.ToString();
        }

        public string BuildExpr(SqlExpression expression)
        {
            StringBuilder sb = new StringBuilder();
            WriteExpr(sb, expression);
            return sb.ToString();
        }

        public string BuildColumns(SqlCollection<SqlColumn> columns)
        {
            StringBuilder sb = new StringBuilder();
            WriteColumns(sb, columns, true);
            return sb.ToString();
        }

        public string BuildTable(SqlTable table)
        {
            StringBuilder sb = new StringBuilder();
            WriteTable(sb, table);
            return sb.ToString();
        }

        private string Quote(string name)
        {
            return _options.QuoteIdentifier(name);
        }

        private void WriteStatement(StringBuilder sb, SqlStatement statement)
        {
            if (statement is SqlQueryStatement)
                WriteQuery(sb, (SqlQueryStatement)statement);
            else if (statement is SqlInsertStatement)
                WriteInsert(sb, (SqlInsertStatement)statement);
            else if (statement is SqlUpdateStatement)
                WriteUpdate(sb, (SqlUpdateStatement)statement);
            else if (statement is SqlDeleteStatement)
                WriteDelete(sb, (SqlDeleteStatement)statement);
            else if (statement is SqlExecStatement)
                WriteExec(sb, (SqlExecStatement)statement);
            else if (statement is SqlDropStatement)
            {
                // The keyword TABLE is always written, whatever the dropped object is.
                sb.Append("DROP TABLE ");
                if (((SqlDropStatement)statement).HasIfExists())
                    sb.Append("IF EXISTS ");
                WriteTableName(sb, statement.GetTable());
            }
            else if (statement is SqlCreateTableStatement)
                WriteCreate(sb, (SqlCreateTableStatement)statement);
            else if (statement is SqlAlterTableStatement)
                WriteAlter(sb, (SqlAlterTableStatement)statement);
            else if (statement is SqlReplicateStatement)
            {
                sb.Append("REPLICATE ");
                WriteTableName(sb, statement.GetTable());
                sb.Append(' ');
                // The target is written as a bare name without alias, followed by the full query,
                // for example REPLICATE t SELECT * FROM s.
                WriteQuery(sb, ((SqlReplicateStatement)statement).GetSelect());
            }
            else if (statement is SqlGetDeletedStatement)
            {
                sb.Append("GETDELETED FROM ");
                // WriteTablePrimary is used here, so an alias on the table is written, unlike the
                // bare names of REPLICATE and DROP.
                WriteTablePrimary(sb, statement.GetTable());
                if (statement.GetCriteria() != null)
                {
                    sb.Append(" WHERE ");
                    WriteExpr(sb, statement.GetCriteria());
                }
            }
            else if (statement is SqlSelectIntoStatement)
            {
                // The query is built first as text and the INTO clause is spliced in before the
                // first " FROM ". For example, SELECT a FROM t with target x becomes SELECT a INTO
                // x FROM t. With no FROM, INTO goes at the end.
                string query = BuildQuery(((SqlSelectIntoStatement)statement).GetSelectStatement());
                int from = query.IndexOf(" FROM ", StringComparison.Ordinal);
                StringBuilder into = new StringBuilder(" INTO ");
                WriteTableName(into, ((SqlSelectIntoStatement)statement).GetSelectIntoTable());
                sb.Append(from < 0 ? query + into : query.Insert(from, into.ToString()));
            }
            else if (statement is SqlKillStatement)
                sb.Append("KILL '").Append((((SqlKillStatement)statement).GetQueryId() ?? "").Replace("'", "''")).Append('\'');
            else if (statement is SqlResetStatement)
                sb.Append(((SqlResetStatement)statement).GetResetSchemaCache() ? "RESET SCHEMA CACHE" : "RESET");
            else if (statement is SqlCommitStatement)
                sb.Append("COMMIT");
            else if (statement is SqlPassThroughStatement)
                sb.Append(((SqlPassThroughStatement)statement).GetText());
            else
                throw new NotSupportedException("The statement " + statement.GetType().Name + " can't be rebuilt.");
        }

        private string BuildQuery(SqlQueryStatement query)
        {
            StringBuilder sb = new StringBuilder();
            WriteQuery(sb, query);
            return sb.ToString();
        }

        private void WriteQuery(StringBuilder sb, SqlQueryStatement query)
        {
            // A union writes its left side, the operator and its right side, then its own ORDER
            // BY, LIMIT and OFFSET after both. The sides get no parentheses, and DISTINCT and TOP
            // are not written for the union node itself.
            if (query is SqlSelectUnionStatement)
            {
                SqlSelectUnionStatement union = (SqlSelectUnionStatement)query;
                WriteQuery(sb, union.GetLeft());
                switch (union.GetUnionType())
                {
                    case UnionType.UNION_ALL:
                        sb.Append(" UNION ALL ");
                        break;
                    case UnionType.EXCEPT:
                        sb.Append(" EXCEPT ");
                        break;
                    case UnionType.INTERSECT:
                        sb.Append(" INTERSECT ");
                        break;
                    // UNION and any other value fall back to a plain UNION.
                    default:
                        sb.Append(" UNION ");
                        break;
                }
                WriteQuery(sb, union.GetRight());
                WriteOrderAndLimit(sb, query);
                return;
            }
            sb.Append("SELECT ");
            if (query.IsDistinct())
                sb.Append("DISTINCT ");
            // GetUseTop and GetUseLimit are checked separately, so the options decide whether the
            // limit is written as TOP, as LIMIT, as both or as neither.
            if (_options.GetUseTop() && query.GetLimitExpr() != null)
            {
                sb.Append("TOP ");
                WriteExpr(sb, query.GetLimitExpr());
                sb.Append(' ');
            }
            // Aliases are written here; a null or empty list writes *.
            WriteColumns(sb, query.GetColumns(), true);
            if (query.GetTable() != null)
            {
                sb.Append(" FROM ");
                WriteTable(sb, query.GetTable());
            }
            if (query.GetCriteria() != null)
            {
                sb.Append(" WHERE ");
                WriteExpr(sb, query.GetCriteria());
            }
            // An empty GROUP BY collection is treated like a missing one, and no keyword is
            // written.
            if (query.GetGroupBy() != null && query.GetGroupBy().Size() > 0)
            {
                sb.Append(" GROUP BY ");
                for (int i = 0; i < query.GetGroupBy().Size(); i++)
                {
                    if (i > 0)
                        sb.Append(", ");
                    WriteExpr(sb, query.GetGroupBy().Get(i));
                }
            }
            if (query.GetHavingClause() != null)
            {
                sb.Append(" HAVING ");
                WriteExpr(sb, query.GetHavingClause());
            }
            WriteOrderAndLimit(sb, query);
        }

        private void WriteOver(StringBuilder sb, SqlOverClause over)
        {
            sb.Append(" OVER (");
            // The separator starts empty and becomes a space once a part is written, so OVER
            // (PARTITION BY a ORDER BY b) has single spaces and OVER (ORDER BY b) has no leading
            // space.
            string space = "";
            if (over.GetPartitionClause() != null && over.GetPartitionClause().Size() > 0)
            {
                sb.Append("PARTITION BY ");
                for (int i = 0; i < over.GetPartitionClause().Size(); i++)
                {
                    if (i > 0)
                        sb.Append(", ");
                    WriteExpr(sb, over.GetPartitionClause().Get(i));
                }
                space = " ";
            }
            if (over.GetOrderClause() != null && over.GetOrderClause().Size() > 0)
            {
                sb.Append(space);
                WriteOrderSpecs(sb, over.GetOrderClause());
                space = " ";
            }
            if (over.GetFrameClause() != null)
                sb.Append(space).Append(over.GetFrameClause());
            sb.Append(')');
        }

        private void WriteOrderSpecs(StringBuilder sb, SqlCollection<SqlOrderSpec> orderBy)
        {
            sb.Append("ORDER BY ");
            for (int i = 0; i < orderBy.Size(); i++)
            {
                SqlOrderSpec spec = orderBy.Get(i);
                if (i > 0)
                    sb.Append(", ");
                WriteExpr(sb, spec.GetExpr());
                // Only descending order writes a keyword, so ascending and unspecified both come
                // out bare. NULLS FIRST or NULLS LAST appears only when the spec carries one.
                if (spec.GetOrder() == SortOrder.Desc)
                    sb.Append(" DESC");
                if (spec.HasNulls())
                    sb.Append(spec.IsNullsFirst() ? " NULLS FIRST" : " NULLS LAST");
            }
        }

        /// <summary>
        /// Writes ORDER BY, then LIMIT, then OFFSET, each led by a space. OFFSET can appear without
        /// LIMIT if the options allow it.
        /// </summary>
        private void WriteOrderAndLimit(StringBuilder sb, SqlQueryStatement query)
        {
            SqlCollection<SqlOrderSpec> orderBy = query.GetOrderBy();
            if (orderBy != null && orderBy.Size() > 0)
            {
                sb.Append(' ');
                WriteOrderSpecs(sb, orderBy);
            }
            if (_options.GetUseLimit() && query.GetLimitExpr() != null)
            {
                sb.Append(" LIMIT ");
                WriteExpr(sb, query.GetLimitExpr());
            }
            if (_options.GetUseOffset() && query.GetOffsetExpr() != null)
            {
                sb.Append(" OFFSET ");
                WriteExpr(sb, query.GetOffsetExpr());
            }
        }

        private void WriteColumns(StringBuilder sb, SqlCollection<SqlColumn> columns, bool withAlias)
        {
            if (columns == null || columns.Size() == 0)
            {
                sb.Append('*');
                return;
            }
            for (int i = 0; i < columns.Size(); i++)
            {
                if (i > 0)
                    sb.Append(", ");
                SqlColumn column = columns.Get(i);
                WriteExpr(sb, column);
                // A wildcard never gets AS even if it carries an alias; other aliases are quoted.
                if (withAlias && column.HasAlias() && !(column is SqlWildcardColumn))
                    sb.Append(" AS ").Append(Quote(column.GetAlias()));
            }
        }

        private void WriteInsert(StringBuilder sb, SqlInsertStatement insert)
        {
            // One writer serves both kinds, told apart only by the keyword.
            sb.Append(insert is SqlUpsertStatement ? "UPSERT INTO " : "INSERT INTO ");
            WriteTableName(sb, insert.GetTable());
            SqlCollection<SqlColumn> columns = insert.GetColumns();
            if (columns != null && columns.Size() > 0)
            {
                sb.Append(" (");
                for (int i = 0; i < columns.Size(); i++)
                {
                    if (i > 0)
                        sb.Append(", ");
                    // Only the bare quoted column name is written, with no table prefix.
                    sb.Append(Quote(columns.Get(i).GetColumnName()));
                }
                sb.Append(')');
            }
            // INSERT ... SELECT ends after the query, and any value rows are not written.
            if (insert.GetSelect() != null)
            {
                sb.Append(' ');
                WriteQuery(sb, insert.GetSelect());
                return;
            }
            sb.Append(" VALUES ");
            // With no value rows, one row is made from the columns' own value expressions; with no
            // columns at all this writes VALUES ().
            if (insert.GetValues().Size() == 0)
            {
                sb.Append('(');
                for (int i = 0; columns != null && i < columns.Size(); i++)
                {
                    if (i > 0)
                        sb.Append(", ");
                    WriteValue(sb, columns.Get(i).GetValueExpr());
                }
                sb.Append(')');
                return;
            }
            // Rows are separated by commas, so rows (1, 2) and (3, 4) become VALUES (1, 2), (3,
            // 4).
            for (int r = 0; r < insert.GetValues().Size(); r++)
            {
                SqlCollection<SqlExpression> row = insert.GetValues().Get(r);
                if (r > 0)
                    sb.Append(", ");
                sb.Append('(');
                for (int i = 0; i < row.Size(); i++)
                {
                    if (i > 0)
                        sb.Append(", ");
                    // The first row's values are the columns' own, which a caller may have replaced.
                    WriteValue(sb, r == 0 && columns != null && i < columns.Size() ? columns.Get(i).GetValueExpr() : row.Get(i));
                }
                sb.Append(')');
            }
        }

        private void WriteValue(StringBuilder sb, SqlExpression value)
        {
            // A missing value is written as the NULL literal rather than left out, which keeps
            // positions in line with the column list.
            if (value == null)
                sb.Append("NULL");
            else
                WriteExpr(sb, value);
        }

        private void WriteUpdate(StringBuilder sb, SqlUpdateStatement update)
        {
            sb.Append("UPDATE ");
            WriteTableName(sb, update.GetTable());
            sb.Append(" SET ");
            SqlCollection<SqlColumn> columns = update.GetColumns();
            // Assumes a non-null column list; each column is written as quoted name = value.
            for (int i = 0; i < columns.Size(); i++)
            {
                if (i > 0)
                    sb.Append(", ");
                sb.Append(Quote(columns.Get(i).GetColumnName())).Append(" = ");
                WriteValue(sb, columns.Get(i).GetValueExpr());
            }
            if (update.GetCriteria() != null)
            {
                sb.Append(" WHERE ");
                WriteExpr(sb, update.GetCriteria());
            }
        }

        private void WriteDelete(StringBuilder sb, SqlDeleteStatement delete)
        {
            sb.Append("DELETE FROM ");
            WriteTableName(sb, delete.GetTable());
            if (delete.GetCriteria() != null)
            {
                sb.Append(" WHERE ");
                WriteExpr(sb, delete.GetCriteria());
            }
        }

        private void WriteExec(StringBuilder sb, SqlExecStatement exec)
        {
            // CALL writes name(arg, ...) with positional arguments only; EXEC writes name arg, ...
            // and may add names.
            bool call = exec is SqlCallableStatement;
            sb.Append(call ? "CALL " : "EXEC ");
            WriteTableName(sb, exec.GetTable());
            sb.Append(call ? "(" : (exec.GetColumns().Size() > 0 ? " " : ""));
            for (int i = 0; i < exec.GetColumns().Size(); i++)
            {
                SqlColumn arg = exec.GetColumns().Get(i);
                if (i > 0)
                    sb.Append(", ");
                // A name is written only when it differs from the positional form for its place.
                // For example, @1 at index 0 writes just the value, while @id writes @id = value.
                if (!call && arg.GetColumnName() != null && !IsPositionalName(arg.GetColumnName(), i))
                    sb.Append(arg.GetColumnName()).Append(" = ");
                WriteValue(sb, arg.GetValueExpr());
            }
            if (call)
                sb.Append(')');
        }

        internal static bool IsPositionalName(string name, int index)
        {
            // Exact comparison with "@" and the 1-based position, so @2 at index 0 is not
            // positional.
            return name == "@" + (index + 1);
        }

        private void WriteCreate(StringBuilder sb, SqlCreateTableStatement create)
        {
            sb.Append("CREATE TABLE ");
            if (create.HasIfNotExists())
                sb.Append("IF NOT EXISTS ");
            // The table is written as a bare name; aliases have no place in CREATE.
            WriteTableName(sb, create.GetTable());
            sb.Append(" (");
            for (int i = 0; i < create.GetColumnDefinitions().Size(); i++)
            {
                if (i > 0)
                    sb.Append(", ");
                WriteColumnDefinition(sb, create.GetColumnDefinitions().Get(i));
            }
            sb.Append(')');
        }

        private void WriteColumnDefinition(StringBuilder sb, SqlColumnDefinition definition)
        {
            sb.Append(Quote(definition.ColumnName));
            if (definition.DataType != null)
            {
                // Size, and scale within it, are written only after a type, and scale only when
                // size is also set. For example, DECIMAL with 10 and 2 gives DECIMAL(10,2).
                sb.Append(' ').Append(definition.DataType);
                if (!string.IsNullOrEmpty(definition.ColumnSize))
                {
                    sb.Append('(').Append(definition.ColumnSize);
                    if (!string.IsNullOrEmpty(definition.Scale))
                        sb.Append(',').Append(definition.Scale);
                    sb.Append(')');
                }
            }
            if (definition.Path != null)
                sb.Append(" '").Append(definition.Path.Replace("'", "''")).Append('\'');
            if (definition.IsKey)
                sb.Append(" PRIMARY KEY");
            if (definition.IsAutoIncrement)
                sb.Append(' ').Append(_options.GetAutoIncrementKeyword());
            if (!definition.IsNullable)
                sb.Append(" NOT NULL");
            if (definition.DefaultValue != null)
                sb.Append(" DEFAULT ").Append(definition.DefaultValue);
        }

        private void WriteAlter(StringBuilder sb, SqlAlterTableStatement alter)
        {
            sb.Append("ALTER TABLE ");
            if (alter.HasIfExists())
                sb.Append("IF EXISTS ");
            WriteTableName(sb, alter.GetTable());
            // The two rename forms return before the column definitions are looked at, so any
            // definitions are ignored for them.
            if (alter.GetAlterOption() == SqlAlterOptions.RENAME_TABLE)
            {
                sb.Append(" RENAME TO ").Append(Quote(alter.GetRenameTable().GetName()));
                return;
            }
            if (alter.GetAlterOption() == SqlAlterOptions.RENAME_COLUMN)
            {
                sb.Append(" RENAME COLUMN ").Append(Quote(alter.GetRenameFrom().GetColumnName())).Append(" TO ").Append(Quote(alter.GetRenameTo().GetColumnName()));
                return;
            }
            SqlCollection<SqlColumnDefinition> definitions = alter.GetColumnDefinitions();
            for (int i = 0; i < definitions.Size(); i++)
            {
                // Every definition repeats the operation, for example ALTER TABLE t ADD a INT, ADD
                // b INT.
                sb.Append(i > 0 ? ", " : " ");
                switch (alter.GetAlterOption())
                {
                    case SqlAlterOptions.DROP_COLUMN:
                        sb.Append(alter.HasIfExistsForColumn() ? "DROP COLUMN IF EXISTS " : "DROP COLUMN ").Append(Quote(definitions.Get(i).ColumnName));
                        break;
                    case SqlAlterOptions.ALTER_COLUMN:
                        sb.Append("ALTER COLUMN ");
                        WriteColumnDefinition(sb, definitions.Get(i));
                        break;
                    // ADD and any option not listed above are written as an add.
                    default:
                        sb.Append(alter.HasColumnKeyword() ? "ADD COLUMN " : "ADD ");
                        if (alter.HasIfNotExistsForColumn())
                            sb.Append("IF NOT EXISTS ");
                        WriteColumnDefinition(sb, definitions.Get(i));
                        break;
                }
            }
        }

        private void WriteTableName(StringBuilder sb, SqlTable table)
        {
            if (table == null)
                return;
            if (!string.IsNullOrEmpty(table.GetCatalog()))
                sb.Append(Quote(table.GetCatalog())).Append('.');
            // A catalog with no schema still writes the empty schema place, so catalog cat and
            // table t give cat..t.
            if (!string.IsNullOrEmpty(table.GetSchema()))
                sb.Append(Quote(table.GetSchema())).Append('.');
            else if (!string.IsNullOrEmpty(table.GetCatalog()))
                sb.Append('.');
            sb.Append(Quote(table.GetName()));
        }

        private void WriteTable(StringBuilder sb, SqlTable table)
        {
            WriteTablePrimary(sb, table);
            WriteCrossApply(sb, table.GetCrossApply());
            // Each join hangs off the previous join's table, so the loop follows the chain to its
            // end. Every joined table is written with its cross applies and then its ON condition
            // when there is one.
            for (SqlJoin join = table.GetJoin(); join != null; join = join.GetTable().GetJoin())
            {
                switch (join.GetJoinType())
                {
                    case JoinType.COMMA:
                        sb.Append(", ");
                        break;
                    case JoinType.LEFT:
                        sb.Append(" LEFT OUTER JOIN ");
                        break;
                    case JoinType.RIGHT:
                        sb.Append(" RIGHT OUTER JOIN ");
                        break;
                    case JoinType.FULL:
                        sb.Append(" FULL OUTER JOIN ");
                        break;
                    case JoinType.CROSS:
                        sb.Append(" CROSS JOIN ");
                        break;
                    case JoinType.NATURAL:
                        sb.Append(" NATURAL JOIN ");
                        break;
                    // Inner joins and any join type not listed above are written as INNER JOIN.
                    default:
                        sb.Append(" INNER JOIN ");
                        break;
                }
                WriteTablePrimary(sb, join.GetTable());
                WriteCrossApply(sb, join.GetTable().GetCrossApply());
                if (join.GetCondition() != null)
                {
                    sb.Append(" ON ");
                    WriteExpr(sb, join.GetCondition());
                }
            }
        }

        private void WriteCrossApply(StringBuilder sb, SqlCrossApply apply)
        {
            // Cross applies form their own chain from one table. Each one writes the function, an
            // optional WITH column list and an optional alias.
            for (; apply != null; apply = apply.GetCrossApply())
            {
                sb.Append(" CROSS APPLY ");
                WriteExpr(sb, apply.GetFunction());
                if (apply.GetColumnDefinitions().Size() > 0)
                {
                    sb.Append(" WITH (");
                    for (int i = 0; i < apply.GetColumnDefinitions().Size(); i++)
                    {
                        if (i > 0)
                            sb.Append(", ");
                        WriteColumnDefinition(sb, apply.GetColumnDefinitions().Get(i));
                    }
                    sb.Append(')');
                }
                if (apply.GetAlias() != null)
                    sb.Append(" AS ").Append(Quote(apply.GetAlias()));
            }
        }

        /// <summary>One table of a FROM clause without the joins that follow it.</summary>
        private void WriteTablePrimary(StringBuilder sb, SqlTable table)
        {
            // A derived table always gets AS and its alias, even though other kinds of table write
            // an alias only when they have one.
            if (table.IsNestedQueryTable())
            {
                sb.Append('(');
                WriteQuery(sb, table.GetQuery());
                sb.Append(") AS ").Append(Quote(table.GetAlias()));
            }
            else if (table.IsNestedJoinTable())
            {
                sb.Append('(');
                WriteTable(sb, table.GetNestedJoin());
                sb.Append(')');
            }
            else if (table.IsFunctionValueTable())
            {
                WriteExpr(sb, table.GetTableValueFunction());
                if (table.HasAlias())
                    sb.Append(" AS ").Append(Quote(table.GetAlias()));
            }
            else
            {
                WriteTableName(sb, table);
                // String != compares values, so an alias equal to the table name is dropped: t AS
                // t is written as t.
                if (table.HasAlias() && table.GetAlias() != table.GetName())
                    sb.Append(" AS ").Append(Quote(table.GetAlias()));
            }
        }

        /// <summary>
        /// Higher binds tighter: *, / and % are 3, + and - are 2, and concatenation and anything
        /// else are 1. Operands that are not operations count as 4 in WriteOperand.
        /// </summary>
        private static int Precedence(SqlOperationType op)
        {
            switch (op)
            {
                case SqlOperationType.MULTIPLY:
                case SqlOperationType.DIVIDE:
                case SqlOperationType.MODULUS:
                    return 3;
                case SqlOperationType.PLUS:
                case SqlOperationType.MINUS:
                    return 2;
            }
            return 1;
        }

        private static string OperatorText(SqlOperationType op)
        {
            switch (op)
            {
                case SqlOperationType.CONCAT:
                    return "||";
                case SqlOperationType.MINUS:
                    return "-";
                case SqlOperationType.MULTIPLY:
                    return "*";
                case SqlOperationType.DIVIDE:
                    return "/";
                case SqlOperationType.MODULUS:
                    return "%";
            }
            return "+";
        }

        private void WriteOperand(StringBuilder sb, SqlExpression operand, int parent, bool right)
        {
            SqlOperationExpression op = operand as SqlOperationExpression;
            int p = op == null ? 4 : Precedence(op.GetOperator());
            // Wraps an operand that binds looser than its parent, or that binds as tightly and
            // sits on the right. For example, a * (b + c) and a - (b - c) keep their parentheses,
            // while (a - b) - c is written a - b - c. The right side of + also stays wrapped: a +
            // (b + c).
            bool wrap = p < parent || (right && p == parent);
            if (wrap)
                sb.Append('(');
            WriteExpr(sb, operand);
            if (wrap)
                sb.Append(')');
        }

        private void WriteCondition(StringBuilder sb, SqlExpression node, SqlLogicalOperator parent)
        {
            SqlCondition condition = node as SqlCondition;
            // Only an OR inside an AND needs parentheses. An AND inside an OR binds tighter
            // already, so (a OR b) AND c keeps them and a AND b OR c gets none.
            bool wrap = condition != null && condition.GetLogicOp() == SqlLogicalOperator.Or && parent == SqlLogicalOperator.And;
            if (wrap)
                sb.Append('(');
            WriteExpr(sb, node);
            if (wrap)
                sb.Append(')');
        }

        public void WriteExpr(StringBuilder sb, SqlExpression expr)
        {
            // The constructor's dialect gets first say on every expression, nested ones included;
            // a non-empty term replaces the generic writing.
            if (_dialect != null)
            {
                string term = _dialect.WriteTerm(expr);
                if (!string.IsNullOrEmpty(term))
                {
                    sb.Append(term);
                    return;
                }
            }
            if (expr is SqlValueExpression)
            {
                WriteValueExpr(sb, (SqlValueExpression)expr);
            }
            else if (expr is SqlWildcardColumn)
            {
                SqlColumn column = (SqlColumn)expr;
                // A qualified wildcard writes the quoted table name first, for example t.*.
                if (column.GetTable() != null)
                    sb.Append(Quote(column.GetTableName())).Append('.');
                sb.Append('*');
            }
            else if (expr is SqlFormulaColumn)
            {
                SqlFormulaColumn formula = (SqlFormulaColumn)expr;
                // The function name is written raw and unquoted, and each argument goes through
                // WriteExpr.
                sb.Append(formula.GetColumnName()).Append('(');
                if (formula.IsDistinct())
                    sb.Append("DISTINCT ");
                for (int i = 0; i < formula.GetParameters().Size(); i++)
                {
                    if (i > 0)
                        sb.Append(", ");
                    WriteExpr(sb, formula.GetParameters().Get(i));
                }
                sb.Append(')');
                if (formula.GetOverClause() != null)
                    WriteOver(sb, formula.GetOverClause());
            }
            else if (expr is SqlConstantColumn || expr is SqlOperationColumn)
            {
                // These columns are written as their value expression; any alias is added by
                // WriteColumns, not here.
                WriteExpr(sb, ((SqlColumn)expr).GetValueExpr());
            }
            else if (expr is SqlSubQueryColumn)
            {
                WriteExpr(sb, ((SqlColumn)expr).GetValueExpr());
            }
            else if (expr is SqlColumn)
            {
                SqlColumn column = (SqlColumn)expr;
                // A plain column is written with a quoted table prefix when it has a table, for
                // example t.c.
                if (column.GetTable() != null)
                    sb.Append(Quote(column.GetTableName())).Append('.');
                sb.Append(Quote(column.GetColumnName()));
            }
            else if (expr is SqlOperationExpression)
            {
                SqlOperationExpression op = (SqlOperationExpression)expr;
                int p = Precedence(op.GetOperator());
                WriteOperand(sb, op.GetLeft(), p, false);
                sb.Append(' ').Append(OperatorText(op.GetOperator())).Append(' ');
                WriteOperand(sb, op.GetRight(), p, true);
            }
            else if (expr is SqlExpressionList)
            {
                sb.Append('(');
                SqlExpression[] items = ((SqlExpressionList)expr).GetExprList();
                for (int i = 0; i < items.Length; i++)
                {
                    if (i > 0)
                        sb.Append(", ");
                    WriteExpr(sb, items[i]);
                }
                sb.Append(')');
            }
            else if (expr is SqlSubQueryExpression)
            {
                sb.Append('(');
                WriteQuery(sb, ((SqlSubQueryExpression)expr).GetQuery());
                sb.Append(')');
            }
            else if (expr is SqlCriteria)
            {
                SqlCriteria criteria = (SqlCriteria)expr;
                WriteExpr(sb, criteria.GetLeft());
                // A criterion with no operator, no right side, or one that IsPredictTrue marks,
                // writes only its left side.
                if (criteria.GetOperator() == ComparisonType.NONE || criteria.GetRight() == null || criteria.IsPredictTrue())
                    return;
                sb.Append(' ').Append(criteria.GetOperatorAsString()).Append(' ');
                WriteExpr(sb, criteria.GetRight());
                if (criteria.GetEscape() != null)
                {
                    sb.Append(" ESCAPE ");
                    WriteExpr(sb, criteria.GetEscape());
                }
            }
            else if (expr is SqlCondition)
            {
                SqlCondition condition = (SqlCondition)expr;
                WriteCondition(sb, condition.GetLeft(), condition.GetLogicOp());
                // Or writes OR; every other logic operator writes AND.
                sb.Append(condition.GetLogicOp() == SqlLogicalOperator.Or ? " OR " : " AND ");
                WriteCondition(sb, condition.GetRight(), condition.GetLogicOp());
            }
            else if (expr is SqlConditionNot)
            {
                // NOT always wraps its operand, so no precedence check is needed here.
                sb.Append("NOT (");
                WriteExpr(sb, ((SqlConditionNot)expr).GetCondition());
                sb.Append(')');
            }
            else if (expr is SqlConditionInSelect)
            {
                SqlConditionInSelect inSelect = (SqlConditionInSelect)expr;
                WriteExpr(sb, inSelect.GetLeft());
                // Only NOT_IN writes NOT IN; every other operator writes IN.
                sb.Append(inSelect.GetOperator() == ComparisonType.NOT_IN ? " NOT IN (" : " IN (");
                WriteQuery(sb, inSelect.GetSubQuery());
                sb.Append(')');
            }
            else if (expr is SqlConditionExists)
            {
                sb.Append("EXISTS (");
                WriteQuery(sb, ((SqlConditionExists)expr).GetSubQuery());
                sb.Append(')');
            }
            else if (expr != null)
            {
                throw new NotSupportedException("The expression " + expr.GetType().Name + " can't be rebuilt.");
            }
        }

        private void WriteValueExpr(StringBuilder sb, SqlValueExpression value)
        {
            if (value.IsParameter())
            {
                string pattern = _options.GetParaNamePattern();
                // A parameter is written as ? when the pattern is ? or the parameter is itself
                // named ?; otherwise its stored name is written as it stands.
                if (pattern == "?" || value.GetParameterName() == "?")
                    sb.Append('?');
                else
                    sb.Append(value.GetParameterName());
                return;
            }
            SqlValue v = value.GetValue();
            // NULL, numbers and booleans are written bare, and every other type becomes a quoted
            // string.
            switch (v.GetValueType())
            {
                case SqlValueType.NULL:
                    sb.Append("NULL");
                    break;
                case SqlValueType.NUMBER:
                case SqlValueType.BOOLEAN:
                    sb.Append(v.GetValueAsString());
                    break;
                default:
                    string text = v.GetValueAsString() ?? "";
                    // Backslashes are doubled before quotes, and only for MySQL-read statements
                    // with the option on. For example, a\b'c becomes 'a\\b''c'. A null string
                    // becomes ''.
                    if (_readAsMySql && _options.GetBackslashEscapes())
                        text = text.Replace("\\", "\\\\");
                    sb.Append('\'').Append(text.Replace("'", "''")).Append('\'');
                    break;
            }
        }
    }
}
