/*
 * Rewrites a parsed SQL statement in place by walking its clauses and letting subclasses swap
 * nodes through the overridable Visit overloads. Modify saves and restores the current statement,
 * clause and change flag, so subqueries, union halves and the SELECT inside INSERT, UPDATE or
 * DELETE are walked by calling Modify again during the walk. Each Visit returns its input or a
 * replacement, and a different reference sets the change flag. The caller then stores the
 * replacement through a setter or builds a new parent node. SqlParameterCollector reuses the walk
 * without replacing anything and only overrides the expression Visit to record parameters as they
 * are reached.
 */
namespace EvdeFen.Sql
{
    /// <summary>
    /// Walks a statement clause by clause and lets a subclass replace its parts: each Visit
    /// returns the node to keep, the same one or a new one. _clause tells which clause is being
    /// walked and _statement which statement. Modify tells whether anything was replaced.
    /// Clauses are walked in the order they are written: columns, tables, WHERE, GROUP BY,
    /// HAVING, ORDER BY, LIMIT and OFFSET.
    /// </summary>
    public abstract class SqlModifier
    {
        /// <summary>
        /// Values for _clause: OFFSET has no value of its own and is walked while _clause is still
        /// LIMIT, and joins and ON conditions under a table are walked under TABLE.
        /// </summary>
        public enum CLAUSE_TYPE
        {
            COLUMNS,
            TABLE,
            CRITERIA,
            GROUPBY,
            HAVING,
            ORDERBY,
            LIMIT
        }

        protected CLAUSE_TYPE _clause;
        protected SqlStatement _statement;
        /// <summary>
        /// Set by any replacement in the current walk, including replacements inside nested
        /// statements once their Modify returns; it is read back as Modify's result.
        /// </summary>
        private bool _modified;

        public bool Modify(SqlParser parser)
        {
            // A null parser gives false without walking anything.
            return parser != null && Modify(parser.GetStatement());
        }

        /// <summary>
        /// Nested statements call this same method in the middle of a walk, so the outer statement,
        /// clause and flag are saved and the flag is reset; the return value then reports only
        /// changes under this statement.
        /// </summary>
        public bool Modify(SqlStatement statement)
        {
            if (statement == null)
                return false;
            SqlStatement outerStatement = _statement;
            CLAUSE_TYPE outerClause = _clause;
            bool outerModified = _modified;
            _statement = statement;
            _modified = false;
            try
            {
                Walk(statement);
                return _modified;
            }
            finally
            {
                // Merging rather than restoring lets a change inside a subquery count for the
                // enclosing statement: if the outer walk had seen no change and the subquery
                // replaced one node, the outer flag becomes true. The finally block also restores
                // state when a Visit throws.
                _modified = outerModified || _modified;
                _statement = outerStatement;
                _clause = outerClause;
            }
        }

        /// <summary>
        /// Flags a change only when Visit returned a different reference; a Visit that edits the
        /// same object and returns it is not counted here.
        /// </summary>
        private T Keep<T>(T before, T after) where T : class
        {
            if (!ReferenceEquals(before, after))
                _modified = true;
            return after;
        }

        private void Walk(SqlStatement statement)
        {
            // A union's halves are walked as statements of their own, then GROUP BY through OFFSET
            // are walked on the union itself; columns, table and WHERE are not walked at this
            // level.
            if (statement is SqlSelectUnionStatement)
            {
                SqlSelectUnionStatement union = (SqlSelectUnionStatement)statement;
                Modify(union.GetLeft());
                Modify(union.GetRight());
                _statement = statement;
                WalkQueryTail(union);
                return;
            }
            _clause = CLAUSE_TYPE.COLUMNS;
            if (statement.GetColumns() != null)
                statement.SetColumns(Keep(statement.GetColumns(), Visit(statement.GetColumns())));
            if (statement is SqlInsertStatement)
            {
                // The collection Visit replaces items inside each row itself, so its return value
                // is not stored.
                SqlCollection<SqlCollection<SqlExpression>> rows = ((SqlInsertStatement)statement).GetValues();
                for (int r = 1; r < rows.Size(); r++)
                    Visit(rows.Get(r));
            }
            _clause = CLAUSE_TYPE.TABLE;
            if (statement.GetTable() != null)
            {
                // SetTable is called only when a different table comes back.
                SqlTable table = Visit(statement.GetTable());
                if (!ReferenceEquals(table, statement.GetTable()))
                {
                    _modified = true;
                    statement.SetTable(table);
                }
            }
            // INSERT, UPDATE and DELETE may carry a SELECT, which is walked as its own statement
            // between the TABLE and CRITERIA clauses; any other statement type gets null here.
            SqlQueryStatement nested = statement is SqlInsertStatement ? ((SqlInsertStatement)statement).GetSelect()
                : statement is SqlUpdateStatement ? ((SqlUpdateStatement)statement).GetSelect()
                : statement is SqlDeleteStatement ? ((SqlDeleteStatement)statement).GetSelect() : null;
            if (nested != null)
            {
                Modify(nested);
                _statement = statement;
            }
            _clause = CLAUSE_TYPE.CRITERIA;
            if (statement.GetCriteria() != null)
                statement.SetCriteria(Keep(statement.GetCriteria(), Visit(statement.GetCriteria())));
            // A statement that is not a SqlQueryStatement ends its walk after WHERE.
            if (statement is SqlQueryStatement)
                WalkQueryTail((SqlQueryStatement)statement);
        }

        private void WalkQueryTail(SqlQueryStatement query)
        {
            _clause = CLAUSE_TYPE.GROUPBY;
            if (query.GetGroupBy() != null)
                query.SetGroupBy(Keep(query.GetGroupBy(), Visit(query.GetGroupBy())));
            _clause = CLAUSE_TYPE.HAVING;
            if (query.GetHavingClause() != null)
                query.SetHavingClause(Keep(query.GetHavingClause(), Visit(query.GetHavingClause())));
            _clause = CLAUSE_TYPE.ORDERBY;
            if (query.GetOrderBy() != null)
                query.SetOrderBy(Keep(query.GetOrderBy(), Visit(query.GetOrderBy())));
            _clause = CLAUSE_TYPE.LIMIT;
            if (query.GetLimitExpr() != null)
                query.SetLimitExpr(Keep(query.GetLimitExpr(), Visit(query.GetLimitExpr())));
            // OFFSET is visited while _clause is still LIMIT, so subclasses see both under the
            // same value.
            if (query.GetOffsetExpr() != null)
                query.SetOffsetExpr(Keep(query.GetOffsetExpr(), Visit(query.GetOffsetExpr())));
        }

        /// <summary>Visits every item, keeping what each Visit returns in its place.</summary>
        protected virtual SqlCollection<T> Visit<T>(SqlCollection<T> items)
        {
            // Items are replaced through Set and the same collection is returned. SqlColumn is
            // tested before SqlExpression because a column is also an expression and must reach
            // the column overload. Items of any other type are kept as they are.
            for (int i = 0; i < items.Size(); i++)
            {
                object item = items.Get(i);
                object kept;
                if (item is SqlColumn)
                    kept = Visit((SqlColumn)item);
                else if (item is SqlOrderSpec)
                    kept = Visit((SqlOrderSpec)item);
                else if (item is SqlTable)
                    kept = Visit((SqlTable)item);
                else if (item is SqlExpression)
                    kept = Visit((SqlExpression)item);
                else
                    kept = item;
                if (!ReferenceEquals(kept, item))
                {
                    _modified = true;
                    items.Set(i, (T)kept);
                }
            }
            return items;
        }

        /// <summary>Visits a nested query, a nested join, a table function and the joins that follow.</summary>
        protected virtual SqlTable Visit(SqlTable table)
        {
            // The nested query is changed in place through Modify; the table object is kept.
            if (table.IsNestedQueryTable())
            {
                Modify(table.GetQuery());
            }
            if (table.IsNestedJoinTable())
            {
                SqlTable inner = Visit(table.GetNestedJoin());
                if (!ReferenceEquals(inner, table.GetNestedJoin()))
                {
                    _modified = true;
                    // A changed nested join is passed to a new SqlTable with every other part
                    // copied across, and the alias is passed only when HasAlias reports one.
                    table = new SqlTable(table.GetCatalog(), table.GetSchema(), table.GetName(), table.HasAlias() ? table.GetAlias() : null, table.GetJoin(), inner, table.GetQuery(), table.GetTableValueFunction(), table.GetCrossApply());
                }
            }
            // The join is read after any rebuild above. The joined table is visited recursively,
            // so a chain A JOIN B JOIN C is walked through B and then C. A join with no ON
            // condition keeps a null condition.
            SqlJoin join = table.GetJoin();
            if (join != null)
            {
                SqlTable joined = Visit(join.GetTable());
                SqlConditionNode condition = join.GetCondition() == null ? null : Visit(join.GetCondition());
                if (!ReferenceEquals(joined, join.GetTable()) || !ReferenceEquals(condition, join.GetCondition()))
                {
                    _modified = true;
                    table.SetJoin(new SqlJoin(join.GetJoinType(), joined, condition));
                }
            }
            return table;
        }

        /// <summary>Visits the value a column carries and a function's arguments.</summary>
        protected virtual SqlColumn Visit(SqlColumn column)
        {
            // Formula arguments are replaced inside their own collection. The column object itself
            // is always returned, edited in place when its value changes.
            if (column is SqlFormulaColumn)
            {
                Visit(((SqlFormulaColumn)column).GetParameters());
            }
            else if (column.GetValueExpr() != null)
            {
                SqlExpression value = column.GetValueExpr();
                // A subquery value goes straight to VisitSubQuery, so an override of the
                // expression Visit is not called for it.
                SqlExpression kept = value is SqlSubQueryExpression ? VisitSubQuery((SqlSubQueryExpression)value) : Visit(value);
                if (!ReferenceEquals(kept, value))
                {
                    _modified = true;
                    column.SetValueExpr(kept);
                }
            }
            return column;
        }

        /// <summary>Visits an expression's operands; conditions and columns go to their own Visit.</summary>
        protected virtual SqlExpression Visit(SqlExpression expr)
        {
            // Conditions and columns are tested first so they reach their own overloads, which
            // subclasses may override.
            if (expr is SqlConditionNode)
                return Visit((SqlConditionNode)expr);
            if (expr is SqlColumn)
                return Visit((SqlColumn)expr);
            if (expr is SqlOperationExpression)
            {
                SqlOperationExpression op = (SqlOperationExpression)expr;
                // Operands are visited left then right. A new node is built only when either one
                // came back different, since the operation has no setters.
                SqlExpression left = Visit(op.GetLeft());
                SqlExpression right = Visit(op.GetRight());
                if (ReferenceEquals(left, op.GetLeft()) && ReferenceEquals(right, op.GetRight()))
                    return expr;
                _modified = true;
                return new SqlOperationExpression(op.GetOperator(), left, right);
            }
            if (expr is SqlExpressionList)
            {
                SqlExpression[] items = ((SqlExpressionList)expr).GetExprList();
                // Items are written back into the array from GetExprList, and the list object
                // itself is returned.
                for (int i = 0; i < items.Length; i++)
                    items[i] = Keep(items[i], Visit(items[i]));
                return expr;
            }
            if (expr is SqlSubQueryExpression)
                return VisitSubQuery((SqlSubQueryExpression)expr);
            return expr;
        }

        /// <summary>
        /// The subquery may be changed inside, but the expression wrapping it is always returned as
        /// it was.
        /// </summary>
        private SqlExpression VisitSubQuery(SqlSubQueryExpression expr)
        {
            Modify(expr.GetQuery());
            return expr;
        }

        /// <summary>Visits the operands of a comparison and the parts of AND, OR and NOT.</summary>
        protected virtual SqlConditionNode Visit(SqlConditionNode node)
        {
            if (node is SqlCriteria)
            {
                // A SqlCriteria is changed in place through its setters and returned as it is, so
                // only Keep records the change.
                SqlCriteria criteria = (SqlCriteria)node;
                if (criteria.GetLeft() != null)
                    criteria.SetLeft(Keep(criteria.GetLeft(), Visit(criteria.GetLeft())));
                if (criteria.GetRight() != null)
                    criteria.SetRight(Keep(criteria.GetRight(), Visit(criteria.GetRight())));
                return node;
            }
            if (node is SqlCondition)
            {
                SqlCondition condition = (SqlCondition)node;
                SqlExpression left = Visit(condition.GetLeft());
                SqlExpression right = Visit(condition.GetRight());
                if (ReferenceEquals(left, condition.GetLeft()) && ReferenceEquals(right, condition.GetRight()))
                    return node;
                _modified = true;
                // The node is rebuilt with the same logic operator and the new operands.
                return new SqlCondition(left, condition.GetLogicOp(), right);
            }
            if (node is SqlConditionNot)
            {
                SqlExpression inner = Visit(((SqlConditionNot)node).GetCondition());
                if (ReferenceEquals(inner, ((SqlConditionNot)node).GetCondition()))
                    return node;
                _modified = true;
                return new SqlConditionNot(inner);
            }
            if (node is SqlConditionInSelect)
            {
                SqlConditionInSelect inSelect = (SqlConditionInSelect)node;
                SqlExpression left = Visit(inSelect.GetLeft());
                // The subquery is walked in place. Only a changed left operand rebuilds the node,
                // and the NOT IN flag is carried over from the operator.
                Modify(inSelect.GetSubQuery());
                if (ReferenceEquals(left, inSelect.GetLeft()))
                    return node;
                _modified = true;
                return new SqlConditionInSelect(left, inSelect.GetSubQuery(), inSelect.GetOperator() == ComparisonType.NOT_IN);
            }
            // An EXISTS subquery is walked in place, and the node is always kept.
            if (node is SqlConditionExists)
                Modify(((SqlConditionExists)node).GetSubQuery());
            return node;
        }

        protected virtual SqlOrderSpec Visit(SqlOrderSpec spec)
        {
            SqlExpression expr = Visit(spec.GetExpr());
            if (ReferenceEquals(expr, spec.GetExpr()))
                return spec;
            _modified = true;
            // Rebuilt with the same direction and NULLS settings; only the expression changes.
            return new SqlOrderSpec(expr, spec.GetOrder(), spec.IsNullsFirst(), spec.HasNulls());
        }
    }

    /// <summary>Gathers a statement's parameters in the order they are written.</summary>
    internal sealed class SqlParameterCollector : SqlModifier
    {
        /// <summary>
        /// The caller's collection, filled during Collect.
        /// </summary>
        private readonly SqlCollection<SqlValueExpression> _parameters;

        private SqlParameterCollector(SqlCollection<SqlValueExpression> parameters)
        {
            _parameters = parameters;
        }

        public static void Collect(SqlStatement statement, SqlCollection<SqlValueExpression> parameters)
        {
            // Modify's result is ignored: nothing is replaced, and parameters land in the
            // collection the caller passed.
            new SqlParameterCollector(parameters).Modify(statement);
        }

        protected override SqlExpression Visit(SqlExpression expr)
        {
            // Recorded when reached, before base.Visit walks any operands, so the order follows
            // the walk: clause by clause, then left operand before right.
            if (SqlValueExpression.IsParameter(expr))
                _parameters.Add((SqlValueExpression)expr);
            return base.Visit(expr);
        }
    }
}
