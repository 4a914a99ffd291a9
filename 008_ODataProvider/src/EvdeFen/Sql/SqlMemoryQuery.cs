using System;
using System.Collections.Generic;

namespace EvdeFen.Sql
{
    /// <summary>
    /// The in-memory rest of a SELECT (SupportEnhancedSQL): each table of the FROM clause is read
    /// through the provider's own data access as SELECT * (the WHERE goes along for one table when
    /// the source takes it), the rows of INNER, LEFT and CROSS joins are joined here, then the
    /// WHERE, GROUP BY with COUNT, SUM, AVG, MIN and MAX (NULLs left out, as SQL does), HAVING,
    /// the select list (columns, *, table.*, expressions and aliases), DISTINCT, ORDER BY (also on
    /// an alias or a select-list position), OFFSET and LIMIT are applied to the rows. Expressions
    /// are evaluated by the statement tree itself, on a copy whose columns and parameters hold
    /// the row's values.
    /// </summary>
    public class SqlMemoryQuery
    {
        private static readonly string[] AggregateNames = { "COUNT", "SUM", "AVG", "MIN", "MAX" };
        private readonly IDataAccess _source;
        private readonly bool _sendsCriteria;
        private readonly bool _appliesCriteria;

        /// <summary>
        /// source reads the tables; sendsCriteria: a query of one table sends its WHERE along, and
        /// its AND-ed conditions on pseudo columns (inputs the source takes, of which the rows hold
        /// no value) are then the source's;
        /// appliesCriteria: the source then gives only the rows the WHERE holds for (its WHERE may
        /// name input columns the rows lack), so it is not evaluated again here.
        /// </summary>
        public SqlMemoryQuery(IDataAccess source, bool sendsCriteria, bool appliesCriteria)
        {
            _source = source;
            _sendsCriteria = sendsCriteria;
            _appliesCriteria = sendsCriteria && appliesCriteria;
        }

        /// <summary>True when a SELECT has what a table request can't take: a join, GROUP BY, HAVING, DISTINCT, an aggregate, or a computed or aliased item.</summary>
        public static bool IsEnhanced(SqlQueryStatement select)
        {
            if (select.IsJoinQuery() || select.IsDistinct() || select.GetHavingClause() != null || (select.GetGroupBy() != null && select.GetGroupBy().Size() > 0))
                return true;
            foreach (SqlColumn column in select.GetColumns())
            {
                if (!(column is SqlWildcardColumn) && !(column is SqlGeneralColumn && column.GetValueExpr() == null && !column.HasAlias()))
                    return true;
            }
            return false;
        }

        /// <summary>True when a query is a SELECT of a table that IsEnhanced holds for.</summary>
        public static bool IsEnhanced(SQLQuery query)
        {
            SqlQueryStatement select = query.GetQuery() == null ? null : query.GetQuery().GetSelect();
            return select is SqlSelectStatement && select.GetTableName() != null && IsEnhanced(select);
        }

        /// <summary>Refuses a condition that holds a sub-query (IN (SELECT ...), EXISTS (SELECT ...) or a (SELECT ...) value), which is not evaluated in memory.</summary>
        public static void RefuseSubQueries(SqlExpression criteria)
        {
            if (criteria != null)
                SubQueryFinder.Refuse(criteria);
        }

        public IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior)
        {
            SqlQueryStatement select = sqlQuery.GetQuery().GetSelect();
            RefuseSubQueries(select.GetCriteria());
            bool single = !select.IsJoinQuery();
            Rows from = Read(sqlQuery, select, select.GetTable(), single && _sendsCriteria, parameters, behavior);
            foreach (SqlJoin join in select.GetJoins())
                from = Join(from, Read(sqlQuery, select, join.GetTable(), false, parameters, behavior), join, parameters);
            // A WHERE sent along is evaluated here but for what the source applies (all of it, or its conditions on pseudo columns).
            SqlExpression criteria = !(single && _sendsCriteria) ? select.GetCriteria() : _appliesCriteria ? null : WithoutPseudoColumns(select.GetCriteria(), from);
            if (criteria != null)
                from.values = from.values.FindAll(row => IsTrue(new Binder(from, row, null, parameters).Evaluate(criteria)));

            SqlCollection<SqlExpression> groupBy = select.GetGroupBy() ?? new SqlCollection<SqlExpression>();
            List<Binder> scopes = new List<Binder>();
            if (groupBy.Size() == 0 && select.GetHavingClause() == null && !AggregateFinder.Has(select))
            {
                foreach (object[] row in from.values)
                    scopes.Add(new Binder(from, row, null, parameters));
            }
            else
            {
                List<SqlValue[]> keys = new List<SqlValue[]>();
                foreach (object[] row in from.values)
                {
                    SqlValue[] key = new SqlValue[groupBy.Size()];
                    for (int i = 0; i < key.Length; i++)
                        key[i] = new Binder(from, row, null, parameters).Evaluate(groupBy.Get(i));
                    int group = keys.FindIndex(k => Same(k, key));
                    if (group < 0)
                    {
                        keys.Add(key);
                        scopes.Add(new Binder(from, row, new List<object[]>(), parameters));
                        group = scopes.Count - 1;
                    }
                    scopes[group].group.Add(row);
                }
                if (scopes.Count == 0 && groupBy.Size() == 0)
                    scopes.Add(new Binder(from, null, new List<object[]>(), parameters));
            }
            if (select.GetHavingClause() != null)
                scopes = scopes.FindAll(scope => IsTrue(scope.Evaluate(select.GetHavingClause())));

            // The select list: a source column by its index, or an expression.
            List<int> indexes = new List<int>();
            List<SqlExpression> exprs = new List<SqlExpression>();
            List<string> names = new List<string>();
            foreach (SqlColumn column in select.GetColumns())
            {
                if (column is SqlWildcardColumn)
                {
                    for (int i = 0; i < from.columns.Count; i++)
                    {
                        if (column.GetTable() == null || from.IsOf(i, column.GetTableName()))
                            Add(indexes, exprs, names, i, null, from.columns[i].GetColumnAlias());
                    }
                }
                else if (column is SqlGeneralColumn && column.GetValueExpr() == null)
                {
                    int i = from.IndexOf(column.GetTableName(), column.GetColumnName());
                    Add(indexes, exprs, names, i, null, column.HasAlias() ? column.GetAlias() : from.columns[i].GetColumnAlias());
                }
                else
                {
                    SqlExpression expr = column is SqlFormulaColumn ? column : column.GetValueExpr();
                    Add(indexes, exprs, names, -1, expr, column.HasAlias() ? column.GetAlias() : expr.ToString());
                }
            }

            List<SqlValue[]> results = new List<SqlValue[]>();
            List<SqlValue[]> sortKeys = new List<SqlValue[]>();
            SqlCollection<SqlOrderSpec> orderBy = select.GetOrderBy() ?? new SqlCollection<SqlOrderSpec>();
            foreach (Binder scope in scopes)
            {
                SqlValue[] values = new SqlValue[names.Count];
                for (int k = 0; k < values.Length; k++)
                {
                    values[k] = indexes[k] >= 0 ? from.Value(scope.row, indexes[k]) : scope.Evaluate(exprs[k]);
                }
                scope.SetOutputs(names, values);
                if (select.IsDistinct() && results.Exists(r => Same(r, values)))
                    continue;
                SqlValue[] key = new SqlValue[orderBy.Size()];
                for (int j = 0; j < key.Length; j++)
                {
                    SqlExpression expr = orderBy.Get(j).GetExpr();
                    bool position = expr is SqlValueExpression && !((SqlValueExpression)expr).IsParameter() && ((SqlValueExpression)expr).GetValueType() == SqlValueType.NUMBER;
                    key[j] = position ? values[expr.Evaluate().GetValueAsInt() - 1] : scope.Evaluate(expr);
                }
                results.Add(values);
                sortKeys.Add(key);
            }

            List<int> order = new List<int>();
            for (int i = 0; i < results.Count; i++)
                order.Add(i);
            order.Sort((a, b) =>
            {
                for (int j = 0; j < orderBy.Size(); j++)
                {
                    int c = Compare(sortKeys[a][j], sortKeys[b][j], orderBy.Get(j));
                    if (c != 0)
                        return c;
                }
                return a.CompareTo(b);
            });
            int offset = Math.Min(Math.Max(select.GetOffset(), 0), order.Count);
            order.RemoveRange(0, offset);
            if (select.GetLimit() >= 0 && order.Count > select.GetLimit())
                order.RemoveRange(select.GetLimit(), order.Count - select.GetLimit());

            ColumnInfo[] infos = new ColumnInfo[names.Count];
            for (int k = 0; k < infos.Length; k++)
            {
                ColumnInfo c = indexes[k] >= 0 ? from.columns[indexes[k]] : null;
                infos[k] = c != null ? new ColumnInfo(k + 1, c.GetTableName(), c.GetTableAlias(), c.GetColumnName(), names[k], c) : new ColumnInfo(k + 1, new ColumnInfo(names[k], names[k], TypeOf(results, k), 2000));
            }
            List<object[]> rows = new List<object[]>();
            foreach (int i in order)
            {
                object[] row = new object[names.Count];
                for (int k = 0; k < row.Length; k++)
                    row[k] = indexes[k] >= 0 ? results[i][k].GetOriginalValue() : ToObject(results[i][k]);
                rows.Add(row);
            }
            return new MemoryResultSet(infos, rows);
        }

        private static void Add(List<int> indexes, List<SqlExpression> exprs, List<string> names, int index, SqlExpression expr, string name)
        {
            indexes.Add(index);
            exprs.Add(expr);
            names.Add(name);
        }

        /// <summary>The rows of one table: SELECT * of it through the source, with the statement's WHERE when given.</summary>
        private Rows Read(SQLQuery sqlQuery, SqlQueryStatement select, SqlTable table, bool withCriteria, QueryParameterCollection parameters, int behavior)
        {
            if (table == null || table.IsNestedQueryTable() || table.IsNestedJoinTable() || table.IsFunctionValueTable())
                throw new NotSupportedException("Only tables can be read in memory: " + select + ".");
            SqlSelectStatement all = new SqlSelectStatement(select.GetDialectProcessor());
            SqlTable single = (SqlTable)table.Clone();
            single.SetJoin(null);
            all.SetTable(single);
            all.GetColumns().Add(new SqlWildcardColumn());
            if (withCriteria && select.GetCriteria() != null)
            {
                all.SetCriteria((SqlConditionNode)select.GetCriteria().Clone());
                SqlParameterCollector.Collect(all, all.GetParameterList());
            }
            IResultSet result = _source.ExecuteQuery(new SQLQuery(new SqlParser(all), sqlQuery.GetCommandType(), sqlQuery.GetQueryId(), sqlQuery.GetBatchId()), parameters, behavior);
            Rows rows = new Rows();
            foreach (ColumnInfo column in result.GetMetadata())
            {
                rows.columns.Add(column);
                rows.tables.Add(table);
            }
            while (result.Next())
            {
                object[] row = new object[rows.columns.Count];
                for (int i = 0; i < row.Length; i++)
                    row[i] = result.GetValue(i);
                rows.values.Add(row);
            }
            result.Close();
            return rows;
        }

        /// <summary>The WHERE without its AND-ed conditions on a pseudo column; null when none is left.</summary>
        private static SqlExpression WithoutPseudoColumns(SqlExpression criteria, Rows from)
        {
            SqlCondition and = criteria as SqlCondition;
            if (and != null && and.GetLogicOp() == SqlLogicalOperator.And)
            {
                SqlExpression left = WithoutPseudoColumns(and.GetLeft(), from), right = WithoutPseudoColumns(and.GetRight(), from);
                if (left == and.GetLeft() && right == and.GetRight())
                    return criteria;
                return left == null || right == null ? left ?? right : new SqlCondition(left, SqlLogicalOperator.And, right);
            }
            SqlCriteria condition = criteria as SqlCriteria;
            return condition != null && (from.IsPseudo(condition.GetLeft()) || from.IsPseudo(condition.GetRight())) ? null : criteria;
        }

        /// <summary>Each left row with each right row the ON condition holds for; a LEFT join keeps an unmatched left row with NULLs.</summary>
        private static Rows Join(Rows left, Rows right, SqlJoin join, QueryParameterCollection parameters)
        {
            JoinType type = join.GetJoinType();
            if (type != JoinType.INNER && type != JoinType.LEFT && type != JoinType.CROSS && type != JoinType.COMMA)
                throw new NotSupportedException("The " + type + " join is not evaluated in memory.");
            Rows joined = new Rows();
            joined.columns.AddRange(left.columns);
            joined.columns.AddRange(right.columns);
            joined.tables.AddRange(left.tables);
            joined.tables.AddRange(right.tables);
            foreach (object[] l in left.values)
            {
                bool matched = false;
                foreach (object[] r in right.values)
                {
                    object[] row = Concat(l, r);
                    if (join.GetCondition() == null || IsTrue(new Binder(joined, row, null, parameters).Evaluate(join.GetCondition())))
                    {
                        joined.values.Add(row);
                        matched = true;
                    }
                }
                if (!matched && type == JoinType.LEFT)
                    joined.values.Add(Concat(l, new object[right.columns.Count]));
            }
            return joined;
        }

        private static object[] Concat(object[] left, object[] right)
        {
            object[] row = new object[left.Length + right.Length];
            left.CopyTo(row, 0);
            right.CopyTo(row, left.Length);
            return row;
        }

        private static bool IsTrue(SqlValue value)
        {
            return value.GetValueType() == SqlValueType.BOOLEAN && value.GetValueAsBool(false);
        }

        /// <summary>True when two lists of values are equal item by item (NULL equal to NULL), as GROUP BY and DISTINCT compare.</summary>
        private static bool Same(SqlValue[] a, SqlValue[] b)
        {
            for (int i = 0; i < a.Length; i++)
            {
                if (SqlValueComparer.Compare(a[i], b[i]) != 0)
                    return false;
            }
            return true;
        }

        /// <summary>Two sort keys in an ORDER BY item's direction; NULL first ascending and last descending unless NULLS FIRST / LAST says otherwise.</summary>
        private static int Compare(SqlValue x, SqlValue y, SqlOrderSpec spec)
        {
            int c = SqlValueComparer.Compare(x, y);
            if (spec.HasNulls() && (x.IsNull() || y.IsNull()))
                return c == 0 ? 0 : (x.IsNull() == spec.IsNullsFirst() ? -1 : 1);
            return spec.GetOrder() == SortOrder.Desc ? -c : c;
        }

        /// <summary>A computed value as an object of its data type.</summary>
        private static object ToObject(SqlValue value)
        {
            object original = value.GetOriginalValue();
            if (!value.IsKnown() || !(original is string))
                return value.IsKnown() ? original : null;
            switch (value.GetValueType())
            {
                case SqlValueType.NUMBER:
                    return value.GetValueAsNumber();
                case SqlValueType.BOOLEAN:
                    return value.GetValueAsBool();
                case SqlValueType.DATETIME:
                    return value.GetValueAsDate();
            }
            return original;
        }

        /// <summary>The data type of a computed column: its first value's (text read as its kind), VARCHAR when every value is NULL.</summary>
        private static int TypeOf(List<SqlValue[]> results, int k)
        {
            foreach (SqlValue[] values in results)
            {
                if (values[k].IsKnown())
                    return values[k].GetOriginalValue() is string ? SqlValue.ToDataType(values[k].GetValueType()) : values[k].GetDataType();
            }
            return ColumnInfo.DATA_TYPE_VARCHAR;
        }

        /// <summary>Rows with their columns and the table each column comes from.</summary>
        private sealed class Rows
        {
            public readonly List<ColumnInfo> columns = new List<ColumnInfo>();
            public readonly List<SqlTable> tables = new List<SqlTable>();
            public List<object[]> values = new List<object[]>();

            /// <summary>True when the column at i is of the table a qualifier (alias or name) names.</summary>
            public bool IsOf(int i, string qualifier)
            {
                return string.Equals(tables[i].GetAlias(), qualifier, StringComparison.OrdinalIgnoreCase) || string.Equals(tables[i].GetName(), qualifier, StringComparison.OrdinalIgnoreCase);
            }

            /// <summary>True when the expression is a column the source marks as a pseudo column (ispseudocolumn).</summary>
            public bool IsPseudo(SqlExpression expr)
            {
                SqlColumn column = expr as SqlGeneralColumn;
                int i = column == null || column.GetValueExpr() != null ? -1 : columns.FindIndex(c => string.Equals(c.GetColumnName(), column.GetColumnName(), StringComparison.OrdinalIgnoreCase));
                return i >= 0 && string.Equals(columns[i].GetExtraInfo("ispseudocolumn"), "true", StringComparison.OrdinalIgnoreCase);
            }

            public int IndexOf(string qualifier, string name)
            {
                for (int i = 0; i < columns.Count; i++)
                {
                    if (string.Equals(columns[i].GetColumnName(), name, StringComparison.OrdinalIgnoreCase) && (qualifier == null || IsOf(i, qualifier)))
                        return i;
                }
                throw new KeyNotFoundException("The column " + (qualifier == null ? "" : qualifier + ".") + name + " does not exist.");
            }

            public SqlValue Value(object[] row, int i)
            {
                return new SqlValue(columns[i].GetDataType(), row == null ? null : row[i]);
            }
        }

        /// <summary>
        /// A row (and, grouped, the rows of its group) against which a copy of an expression has
        /// its columns, aggregates and parameters replaced by their values and is evaluated; the
        /// select list's values stand under their names for ORDER BY.
        /// </summary>
        private sealed class Binder : SqlModifier
        {
            private readonly Rows _rows;
            public readonly object[] row;
            public readonly List<object[]> group;
            private readonly QueryParameterCollection _parameters;
            private List<string> _names;
            private SqlValue[] _outputs;

            public Binder(Rows rows, object[] row, List<object[]> group, QueryParameterCollection parameters)
            {
                _rows = rows;
                this.row = row;
                this.group = group;
                _parameters = parameters;
            }

            public void SetOutputs(List<string> names, SqlValue[] outputs)
            {
                _names = names;
                _outputs = outputs;
            }

            public SqlValue Evaluate(SqlExpression expr)
            {
                SqlValue value = Visit((SqlExpression)expr.Clone()).Evaluate();
                if (value.GetValueType() == SqlValueType.UNKNOWN)
                    throw new NotSupportedException("The expression " + expr + " is not evaluated in memory.");
                return value;
            }

            protected override SqlExpression Visit(SqlExpression expr)
            {
                if (expr is SqlFormulaColumn && AggregateFinder.IsAggregate((SqlFormulaColumn)expr))
                    return new SqlValueExpression(Aggregate((SqlFormulaColumn)expr));
                if (expr is SqlGeneralColumn && ((SqlColumn)expr).GetValueExpr() == null)
                {
                    SqlColumn column = (SqlColumn)expr;
                    int output = _names == null || column.GetTable() != null ? -1 : _names.FindIndex(n => string.Equals(n, column.GetColumnName(), StringComparison.OrdinalIgnoreCase));
                    return new SqlValueExpression(output >= 0 ? _outputs[output] : _rows.Value(row, _rows.IndexOf(column.GetTableName(), column.GetColumnName())));
                }
                if (SqlValueExpression.IsParameter(expr) && !expr.IsEvaluatable())
                {
                    string name = ((SqlValueExpression)expr).GetParameterName();
                    QueryParameter parameter = _parameters == null ? null : _parameters.Get(name);
                    if (parameter == null)
                        throw new KeyNotFoundException("Unable to bind the parameter: " + name + ".");
                    return new SqlValueExpression(new SqlValue(parameter.GetDataType(), parameter.GetOriginalValue()));
                }
                return base.Visit(expr);
            }

            /// <summary>COUNT, SUM, AVG, MIN or MAX over the group's non-NULL values (COUNT(*) counts rows); NULL over none, 0 for COUNT.</summary>
            private SqlValue Aggregate(SqlFormulaColumn function)
            {
                if (group == null)
                    throw new NotSupportedException("The aggregate " + function + " is not allowed here.");
                string name = function.GetColumnName().ToUpperInvariant();
                bool star = function.GetParameters().Size() == 0 || function.GetParameters().Get(0) is SqlWildcardColumn;
                List<SqlValue> values = new List<SqlValue>();
                foreach (object[] member in group)
                {
                    SqlValue value = star ? new SqlValue(SqlValueType.BOOLEAN, "true") : new Binder(_rows, member, null, _parameters).Evaluate(function.GetParameters().Get(0));
                    if (!value.IsNull() && !(function.IsDistinct() && values.Exists(v => SqlValueComparer.Compare(v, value) == 0)))
                        values.Add(value);
                }
                if (name == "COUNT")
                    return new SqlValue(ColumnInfo.DATA_TYPE_INTEGER, values.Count);
                if (values.Count == 0)
                    return SqlValue.NULL;
                if (name == "MIN" || name == "MAX")
                {
                    SqlValue best = values[0];
                    foreach (SqlValue value in values)
                    {
                        int c = SqlValueComparer.Compare(value, best);
                        if (name == "MIN" ? c < 0 : c > 0)
                            best = value;
                    }
                    return best;
                }
                decimal sum = 0;
                foreach (SqlValue value in values)
                    sum += value.GetValueAsNumber();
                return new SqlValue(ColumnInfo.DATA_TYPE_DECIMAL, name == "AVG" ? sum / values.Count : sum);
            }
        }

        /// <summary>Finds an aggregate in a SELECT's list, HAVING or ORDER BY.</summary>
        private sealed class AggregateFinder : SqlModifier
        {
            private bool _found;

            public static bool IsAggregate(SqlFormulaColumn function)
            {
                return function.GetOverClause() == null && Array.IndexOf(AggregateNames, function.GetColumnName().ToUpperInvariant()) >= 0;
            }

            public static bool Has(SqlQueryStatement select)
            {
                AggregateFinder finder = new AggregateFinder();
                foreach (SqlColumn column in select.GetColumns())
                    finder.Visit((SqlExpression)column);
                if (select.GetOrderBy() != null)
                {
                    foreach (SqlOrderSpec spec in select.GetOrderBy())
                        finder.Visit(spec.GetExpr());
                }
                return finder._found;
            }

            protected override SqlExpression Visit(SqlExpression expr)
            {
                if (expr is SqlFormulaColumn && IsAggregate((SqlFormulaColumn)expr))
                {
                    _found = true;
                    return expr;
                }
                return base.Visit(expr);
            }
        }

        /// <summary>Refuses the first sub-query of a condition.</summary>
        private sealed class SubQueryFinder : SqlModifier
        {
            public static void Refuse(SqlExpression criteria)
            {
                new SubQueryFinder().Visit(criteria);
            }

            protected override SqlExpression Visit(SqlExpression expr)
            {
                SqlQueryStatement query = expr is SqlConditionInSelect ? ((SqlConditionInSelect)expr).GetSubQuery() : expr is SqlConditionExists ? ((SqlConditionExists)expr).GetSubQuery()
                    : expr is SqlSubQueryExpression ? ((SqlSubQueryExpression)expr).GetQuery() : null;
                if (query != null)
                    throw new NotSupportedException("The sub-query (" + query + ") is not evaluated in memory.");
                return base.Visit(expr);
            }
        }
    }

    /// <summary>Rows of values in memory with their columns.</summary>
    public sealed class MemoryResultSet : IResultSet
    {
        private readonly ColumnInfo[] _columns;
        private readonly List<object[]> _rows;
        private int _index = -1;

        public MemoryResultSet(ColumnInfo[] columns, List<object[]> rows)
        {
            _columns = columns;
            _rows = rows;
        }

        public bool Previous()
        {
            if (_index < 0)
                return false;
            _index--;
            return _index >= 0;
        }

        public bool Next()
        {
            if (_index < _rows.Count)
                _index++;
            return _index < _rows.Count;
        }

        public bool Absolute(int row)
        {
            _index = row - 1;
            return _index >= 0 && _index < _rows.Count;
        }

        public void Close()
        {
            _index = _rows.Count;
        }

        public ColumnInfo[] GetMetadata()
        {
            return _columns;
        }

        public int GetColumnCount()
        {
            return _columns.Length;
        }

        public int GetRowsAffected()
        {
            return -1;
        }

        public void AddNextPageWatcher(INextPageWatcher watcher)
        {
        }

        public object GetValue(int colIndex)
        {
            return _rows[_index][colIndex];
        }

        public object GetValue(int colIndex, int dataType)
        {
            return GetValue(colIndex);
        }
    }
}
