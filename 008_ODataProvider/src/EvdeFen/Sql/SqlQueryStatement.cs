/*
 * Base class for SELECT and UNION trees, holding the clauses that come after the FROM and WHERE of
 * the base statement. Getters and setters store and return the collections and expressions by
 * reference, while GetLimit and GetOffset evaluate their expressions into plain integers.
 * GetTables and GetJoins walk the FROM chain that starts at the inherited table, following each
 * join to its table. Copy clones every clause it owns before handing the rest of the work to the
 * base class, so a copied query does not share clause objects with the one it came from.
 */
namespace EvdeFen.Sql
{
    /// <summary>
    /// A query: a SELECT, or SELECTs joined by UNION. Holds what both share: GROUP BY, HAVING,
    /// ORDER BY, LIMIT and OFFSET (-1 when not given).
    /// </summary>
    public abstract class SqlQueryStatement : SqlStatement
    {
        /// <summary>
        /// GROUP BY and ORDER BY start empty rather than null, but their setters accept null and
        /// the rebuilder checks for both.
        /// </summary>
        protected SqlCollection<SqlExpression> groupBy = new SqlCollection<SqlExpression>();
        /// <summary>
        /// HAVING, LIMIT and OFFSET stay null until a setter assigns them; null means the clause is
        /// absent.
        /// </summary>
        protected SqlConditionNode havingClause;
        protected SqlCollection<SqlOrderSpec> orderBy = new SqlCollection<SqlOrderSpec>();
        protected SqlExpression limitExpr;
        protected SqlExpression offsetExpr;
        protected bool distinct;
        protected bool fromLast;

        protected SqlQueryStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public virtual SqlCollection<SqlOrderSpec> GetOrderBy()
        {
            return orderBy;
        }

        public virtual void SetOrderBy(SqlCollection<SqlOrderSpec> orderBy)
        {
            // Stores the caller's collection itself, so later changes the caller makes to it show
            // up in this query.
            this.orderBy = orderBy;
        }

        public SqlCollection<SqlExpression> GetGroupBy()
        {
            return groupBy;
        }

        public void SetGroupBy(SqlCollection<SqlExpression> groupBy)
        {
            this.groupBy = groupBy;
        }

        /// <summary>Sets GROUP BY; withRollup is kept for callers that give it and not written.</summary>
        public void SetGroupByClause(SqlCollection<SqlExpression> groupBy, bool withRollup)
        {
            this.groupBy = groupBy;
        }

        public SqlConditionNode GetHavingClause()
        {
            return havingClause;
        }

        public void SetHavingClause(SqlConditionNode havingClause)
        {
            this.havingClause = havingClause;
        }

        public SqlExpression GetLimitExpr()
        {
            return limitExpr;
        }

        public void SetLimitExpr(SqlExpression limitExpr)
        {
            this.limitExpr = limitExpr;
        }

        public SqlExpression GetOffsetExpr()
        {
            return offsetExpr;
        }

        public void SetOffsetExpr(SqlExpression offsetExpr)
        {
            this.offsetExpr = offsetExpr;
        }

        /// <summary>The row limit, or -1 when none is given or it is a parameter with no value yet.</summary>
        public int GetLimit()
        {
            return ToInt(limitExpr);
        }

        /// <summary>The rows to skip, or -1 when none is given.</summary>
        public int GetOffset()
        {
            return ToInt(offsetExpr);
        }

        private static int ToInt(SqlExpression expr)
        {
            // Any expression that can't be evaluated now, or that evaluates to NULL, counts as
            // absent. For example, LIMIT 10 gives 10, and no LIMIT gives -1. A literal LIMIT -1
            // also gives -1, which matches the absent case.
            if (expr == null || !expr.IsEvaluatable())
                return -1;
            SqlValue value = expr.Evaluate();
            return value.IsNull() ? -1 : value.GetValueAsInt();
        }

        public bool IsDistinct()
        {
            return distinct;
        }

        public void SetDistinct(bool distinct)
        {
            this.distinct = distinct;
        }

        public bool GetFromLast()
        {
            return fromLast;
        }

        public void SetFromLast(bool fromLast)
        {
            this.fromLast = fromLast;
        }

        /// <summary>True when the select list is * alone.</summary>
        public bool IsAsteriskQuery()
        {
            SqlCollection<SqlColumn> list = GetColumns();
            // A null or empty select list counts as *, so a query with no columns is treated the
            // same as SELECT *. A single t.* does not count, because its wildcard has a table.
            return list == null || list.Size() == 0 || (list.Size() == 1 && list.Get(0) is SqlWildcardColumn && list.Get(0).GetTable() == null);
        }

        /// <summary>Every table of the FROM clause, joined ones included, in order.</summary>
        public SqlCollection<SqlTable> GetTables()
        {
            SqlCollection<SqlTable> tables = new SqlCollection<SqlTable>();
            // Follows table, then its join's table, then that table's join, and so on. For
            // example, FROM a JOIN b JOIN c gives a, b, c. A nested join table is added as one
            // entry and is not opened up. There is no table when the query has no FROM.
            for (SqlTable t = table; t != null; t = t.GetJoin() == null ? null : t.GetJoin().GetTable())
                tables.Add(t);
            return tables;
        }

        /// <summary>The joins of the FROM clause, in order.</summary>
        public SqlCollection<SqlJoin> GetJoins()
        {
            SqlCollection<SqlJoin> joins = new SqlCollection<SqlJoin>();
            // Gives one entry fewer than GetTables for a plain chain, so FROM a JOIN b JOIN c
            // gives two joins.
            for (SqlTable t = table; t != null && t.GetJoin() != null; t = t.GetJoin().GetTable())
                joins.Add(t.GetJoin());
            return joins;
        }

        public override bool IsJoinQuery()
        {
            // A FROM that is only a parenthesised nested join counts as a join query even though
            // its first table has no join of its own.
            return table != null && (table.HasJoin() || table.IsNestedJoinTable());
        }

        public override void Accept(ISqlQueryVisitor visitor)
        {
            // The base statement is visited first and HAVING after it, so visitors see HAVING
            // last.
            base.Accept(visitor);
            if (havingClause != null)
                havingClause.Accept(visitor);
        }

        protected override void Copy(SqlStatement obj)
        {
            SqlQueryStatement q = (SqlQueryStatement)obj;
            // Each clause is cloned, or left null when the source has none, before the base copy
            // runs, so the copy can be changed without touching the source.
            groupBy = q.groupBy == null ? null : (SqlCollection<SqlExpression>)q.groupBy.Clone();
            havingClause = q.havingClause == null ? null : (SqlConditionNode)q.havingClause.Clone();
            orderBy = q.orderBy == null ? null : (SqlCollection<SqlOrderSpec>)q.orderBy.Clone();
            limitExpr = q.limitExpr == null ? null : (SqlExpression)q.limitExpr.Clone();
            offsetExpr = q.offsetExpr == null ? null : (SqlExpression)q.offsetExpr.Clone();
            distinct = q.distinct;
            fromLast = q.fromLast;
            base.Copy(obj);
        }
    }
}
