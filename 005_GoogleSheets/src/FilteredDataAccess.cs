/*
 * Adds extra WHERE conditions to SELECT queries before running them, but only when w.qW() is true.
 * For the main table and each joined table, it records the query's equality and IN criteria in U,
 * keyed by lowercase column name. It then looks up that table's keys through GetTableKeys. If none
 * of those key columns already has a matching recorded criterion, a condition is built for the
 * first key, parsed, and added to the statement. The base GetTableKeys returns null, so no
 * condition is added unless a subclass overrides it. U is replaced with an empty map once all
 * tables are handled.
 */
using EvdeFen.Sql;
using System;
using System.Data;
using StatementType = EvdeFen.Sql.StatementType;

namespace GoogleSheets
{
    internal partial class FilteredDataAccess : ProxyIDataAccess
    {
        public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int mode)
        {
            IResultSet result;
            // Both branches run the same query. The only difference is whether extra conditions
            // are added to it first.
            if (this.w.qW())
            {
                this.CollectTableFilters(query);
                result = base.ExecuteQuery(query, parameters, mode);
            }
            else
            {
                result = base.ExecuteQuery(query, parameters, mode);
            }
            return result;
        }

        public virtual void CollectTableFilters(SQLQuery query)
        {
            // Statements that are not SELECT are left unchanged, but U is still reset below.
            if (query.GetQuery().GetStatementType() == StatementType.SELECT)
            {
                SqlQueryStatement select = query.GetQuery().GetSelect();
                if (select.GetTable() != null)
                {
                    this.AddTableCondition(query, select.GetTable().GetName(), select.GetTable().GetAlias());
                    SqlCollectionEnum<SqlJoin> sqlCollectionEnum = select.GetJoins().GetEnumerator();
                    try
                    {
                        while (sqlCollectionEnum.MoveNext())
                        {
                            SqlJoin current = sqlCollectionEnum.Current;
                            this.AddTableCondition(query, current.GetTable().GetName(), current.GetTable().GetAlias());
                        }
                    }
                    finally
                    {
                        if (sqlCollectionEnum != null)
                        {
                            ((IDisposable)sqlCollectionEnum).Dispose();
                        }
                    }
                }
            }
            // The map is replaced after every table is processed. Criteria collected for one query
            // therefore do not affect the next one.
            this.U = new KeyIndexMap<string, FilterEntry>();
        }

        public virtual void AddTableCondition(SQLQuery query, string tableName, string alias)
        {
            // The whole WHERE clause is scanned again for each table, so U gathers every equality
            // criterion in the query, not just those for this alias.
            SqlExpression criteria = query.GetQuery().GetSelect().GetCriteria();
            if (criteria != null)
            {
                this.CollectColumnCriteria(criteria, alias);
            }
            ExpressionList<FilteredDataAccess.KeyInfo> keys = this.GetTableKeys(tableName);
            if (keys != null && keys.GetCount() > 0)
            {
                bool matched = false;
                ItemEnumerator<FilteredDataAccess.KeyInfo> enumerator = keys.CreateEnumerator();
                try
                {
                    // The loop stops at the first key whose column has a recorded criterion for
                    // this alias. One matching key is enough to skip adding a condition.
                    while (enumerator.MoveNext())
                    {
                        FilteredDataAccess.KeyInfo current = enumerator.Current;
                        matched = this.MatchesFilterAlias(alias, current.U);
                        if (matched)
                        {
                            break;
                        }
                    }
                }
                finally
                {
                    if (enumerator != null)
                    {
                        ((IDisposable)enumerator).Dispose();
                    }
                }
                if (!matched)
                {
                    // When nothing matched, only the first key is used to build the condition.
                    FilteredDataAccess.KeyInfo key = keys.ItemAt(0);
                    TextBuilder builder = new TextBuilder();
                    // When ErrorContext.fY is true for key.R, the template is just the text from
                    // placeholder {4}, with no IN clause.
                    if (ErrorContext.fY(key.R))
                    {
                        builder.Append("Select * From Dummy {4}");
                    }
                    else
                    {
                        // A non-empty connection property named by key.X becomes a single-value IN
                        // list. It takes priority over the fixed values in key.r.
                        if (key.X != null && !ErrorContext.fY(this.w.GetConnectionProperty(key.X)))
                        {
                            string value = this.w.GetConnectionProperty(key.X);
                            // Quotes are doubled for the SQL literal, and braces are doubled so
                            // the later KM substitution keeps them as literal braces. For example,
                            // O'Brien{1} is written as 'O''Brien{{1}}' and comes out as
                            // 'O''Brien{1}'.
                            builder.Append("Select * From Dummy WHERE {0}.{1} IN ('").Append(EscapeLiteral(value).Replace("{", "{{").Replace("}", "}}")).Append("')");
                        }
                        else
                        {
                            if (key.r != null && key.r.Length > 0)
                            {
                                builder.Append("Select * From Dummy WHERE {0}.{1} IN (");
                                // count only decides whether a comma goes before the item. With
                                // alias t, key.U Region and r = [N, S], the result is WHERE
                                // t.Region IN ('N','S').
                                int count = 0;
                                for (int i = 0; i < key.r.Length; i++)
                                {
                                    builder.Append(count == 0 ? "" : ",").Append("'" + EscapeLiteral(key.r[i]).Replace("{", "{{").Replace("}", "}}") + "'");
                                    count++;
                                }
                                builder.Append(")");
                            }
                            else
                            {
                                // With no fixed values, the key column must appear in a subquery
                                // on table {2}, column {3}, followed by the text from {4}.
                                builder.Append("Select * From Dummy WHERE {0}.{1} IN (SELECT {2}.{3} FROM {2} {4})");
                            }
                        }
                    }
                    string template = builder.ToString();
                    // Placeholders are filled as {0} alias, {1} key.U, {2} key.R, {3} key.t, and
                    // {4} ErrorContext.YI(key.N, "").
                    string[] formatArgs = { alias, key.U, key.R, key.t, ErrorContext.YI(key.N, "") };
                    string text = ErrorContext.KM(template, formatArgs);
                    // Dummy only carries the SQL text through the parser. Only the parsed WHERE
                    // criteria are added to the real statement.
                    SqlParser sqlParser = SqlParser.Parse(text);
                    query.GetQuery().GetStatement().AddCondition(sqlParser.GetSelect().GetCriteria());
                }
            }
        }

        public virtual bool CollectColumnCriteria(SqlExpression expression, string alias)
        {
            if (expression is SqlCondition)
            {
                SqlCondition condition = (SqlCondition)expression;
                // When b is set, OR branches are not searched, so only criteria joined by AND are
                // recorded.
                if (!b || condition.GetLogicOp() == SqlLogicalOperator.And)
                {
                    this.CollectColumnCriteria(condition.GetLeft(), alias);
                    this.CollectColumnCriteria(condition.GetRight(), alias);
                }
            }
            else
            {
                // Criteria under a NOT are still recorded as if they were not negated.
                if (expression is SqlConditionNot)
                {
                    return this.CollectColumnCriteria(((SqlConditionNot)expression).GetCondition(), alias);
                }
                if (expression is SqlCriteria)
                {
                    SqlCriteria sqlCriteria = (SqlCriteria)expression;
                    ComparisonType comparison = sqlCriteria.GetOperator();
                    if (this.IsEqualityOperator(comparison))
                    {
                        SqlGeneralColumn column = null;
                        SqlExpression valueExpression = null;
                        // The column may be on either side of the comparison. If neither side is a
                        // SqlGeneralColumn, nothing is recorded.
                        if (sqlCriteria.GetLeft() is SqlGeneralColumn)
                        {
                            column = (SqlGeneralColumn)sqlCriteria.GetLeft();
                            valueExpression = sqlCriteria.GetRight();
                        }
                        else
                        {
                            if (sqlCriteria.GetRight() is SqlGeneralColumn)
                            {
                                column = (SqlGeneralColumn)sqlCriteria.GetRight();
                                valueExpression = sqlCriteria.GetLeft();
                            }
                        }
                        if (column != null && valueExpression != null)
                        {
                            // The other side is evaluated to a string. For IN, this is whatever
                            // GetValueAsString returns for that expression.
                            string value = valueExpression.Evaluate().GetValueAsString(null);
                            FilterEntry entry = new FilterEntry();
                            entry.SetKey(column.GetColumnName());
                            entry.SetValue(value);
                            entry.SetTable(column.GetTable());
                            entry.SetComparison(comparison);
                            // The key is lowercased so lookups by MatchesFilterAlias do not depend
                            // on case.
                            this.U.R(entry.GetKey().ToLower(), entry);
                        }
                    }
                }
            }
            // Every path returns false.
            return false;
        }

        public virtual bool IsEqualityOperator(ComparisonType comparison)
        {
            return comparison == ComparisonType.EQUAL || comparison == ComparisonType.IN;
        }

        private bool MatchesFilterAlias(string alias, string columnName)
        {
            // The column name goes through ErrorContext.YI with "" and is lowercased before the
            // lookup, matching how entries are stored.
            FilterEntry entry = this.U.m(ErrorContext.YI(columnName, "").ToLower());
            bool result;
            if (entry == null)
            {
                result = false;
            }
            else
            {
                // An entry with no table counts as a match for any alias. Otherwise its alias must
                // pass ErrorContext.EqualsIC.
                result = entry.GetTable() == null || ErrorContext.EqualsIC(entry.GetTable().GetAlias(), alias);
            }
            return result;
        }

        public virtual ExpressionList<FilteredDataAccess.KeyInfo> GetTableKeys(string tableName)
        {
            // Returning null means no table has keys, so AddTableCondition adds nothing.
            return null;
        }

        private static string EscapeLiteral(string value)
        {
            // Doubling single quotes keeps the value inside one SQL string literal. null is
            // returned as null.
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
