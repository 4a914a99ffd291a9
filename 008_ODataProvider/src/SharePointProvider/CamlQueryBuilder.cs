/*
 * Translates a parsed SQL statement into SharePoint CAML text. BuildQuery picks its output by the
 * requested name: either a <Query> element holding <Where> and <OrderBy>, or a comma-separated
 * list of internal field names for the select list. BuildCriteria walks the criteria tree
 * recursively. It sends each column-to-value comparison through GetColumnReference, GetValue or
 * GetValues, FormatValue, GetCamlOperator and BuildComparison, and joins the results under <And>
 * or <Or>. Any part with no CAML form comes back as null and is dropped instead of failing, so the
 * CAML can filter less than the SQL does.
 */
namespace SharePointProvider
{
    using System;
    using EvdeFen.Sql;

    internal class CamlQueryBuilder : BaseQueryBuilder
    {
        /// <summary>
        /// Name that makes BuildQuery return the select-column list.
        /// </summary>
        private static string SelectColumnsKey = "SPSelectColumns";

        /// <summary>
        /// Name that makes BuildQuery return the CAML &lt;Query&gt; element.
        /// </summary>
        private static string CamlQueryKey = "CAMLQuery";

        /// <summary>
        /// Fallback filter that matches every item whose ID is not null.
        /// </summary>
        private static string DefaultWhere = "<IsNotNull><FieldRef Name='ID'/></IsNotNull>";

        /// <summary>
        /// Returns "" for any name other than the two keys. For the CAML key it also returns ""
        /// when neither a filter nor a sort survives translation, so the caller gets no
        /// &lt;Query&gt; element at all instead of an empty one.
        /// </summary>
        public string BuildQuery(string name, SqlQueryStatement statement, ColumnFilter columns, string edition, bool useDefaultWhere)
        {
            bool skip;
            skip = !SplitHelper.Compare2(name, CamlQueryKey);

            if (!skip)
            {
                string query;
                query = "";

                string where;
                where = "";

                string orderBy;
                orderBy = "";

                string criteria;
                criteria = null;
                skip = statement == null;

                if (!skip)
                {
                    // DefaultWhere applies only when the statement has no criteria and
                    // useDefaultWhere is set. Criteria that exist but translate to null leave the
                    // query without any <Where>, never with DefaultWhere.
                    skip = !(statement.GetCriteria() == null);

                    if (!skip)
                    {
                        criteria = useDefaultWhere ? DefaultWhere : null;
                    }
                    else
                    {
                        criteria = BuildCriteria(statement, statement.GetCriteria(), columns, edition);
                    }
                }

                skip = CamlHelpers.IsNullOrEmpty(criteria);

                if (!skip)
                {
                    where = CamlHelpers.Format("<Where>{0}</Where>", new string[] {
                        criteria.ToString()
                    });
                }

                skip = statement == null || statement.GetOrderBy() == null;

                if (!skip)
                {
                    SqlCollection<SqlOrderSpec> orderSpecs;
                    orderSpecs = statement.GetOrderBy();

                    SqlCollectionEnum<SqlOrderSpec> specEnum;
                    specEnum = orderSpecs.GetEnumerator();
                    try
                    {
                        while (specEnum.MoveNext())
                        {
                            SqlOrderSpec spec;
                            spec = specEnum.Current;
                            // Only plain column references can be sorted; computed expressions,
                            // and columns the filter doesn't know, are left out of the sort
                            // without an error.
                            skip = !(spec.GetExpr() is SqlGeneralColumn);

                            if (!skip)
                            {
                                string columnName;
                                columnName = ((SqlGeneralColumn)spec.GetExpr()).GetColumnName();

                                ColumnInfo info;
                                info = columns.GetColumn(columnName);
                                skip = info == null;

                                if (!skip)
                                {
                                    // CAML sorts by the stored internalcolumnname, so the
                                    // SQL-facing name is swapped for it here.
                                    columnName = info.GetExtraInfo("internalcolumnname");

                                    // An order value of 0 becomes Ascending='True' and any other
                                    // value 'False'. Specs are appended in SQL order, so the first
                                    // one stays the primary sort key.
                                    orderBy = orderBy + CamlHelpers.Format("<FieldRef Name='{0}' Ascending='{1}'/>", new string[] {
                                        columnName,
                                        (int)spec.GetOrder() == 0 ? "True" : "False"});
                                }
                            }
                        }
                    }
                    finally
                    {
                        skip = specEnum == null;
                        if (!skip)
                        {
                            ((IDisposable)specEnum).Dispose();
                        }
                    }

                    skip = CamlHelpers.IsNullOrEmpty(orderBy);

                    if (!skip)
                    {
                        orderBy = "<OrderBy>" + orderBy + "</OrderBy>";
                    }
                }

                // A query is emitted when at least one of where and orderBy is non-empty, with the
                // Where part written first.
                skip = where.Length <= 0 && !(orderBy.Length > 0);

                if (!skip)
                {
                    query = "<Query>" + where + orderBy + "</Query>";
                }

                return query;
            }
            else
            {
                // A name matching neither key falls through to the final empty return.
                skip = !SplitHelper.Compare2(name, SelectColumnsKey);

                if (!skip)
                {
                    SqlTextBuilder2 builder;
                    builder = new SqlTextBuilder2();
                    skip = statement == null || statement.GetColumns() == null;

                    if (!skip)
                    {
                        SqlCollection<SqlColumn> selected;
                        selected = statement.GetColumns();

                        // When the first selected column equals "*", the result is an empty string
                        // instead of a list of names.
                        skip = !selected.Get(0).Equals("*");

                        if (!skip)
                        {
                            return "";
                        }

                        SqlCollectionEnum<SqlColumn> columnEnum;
                        columnEnum = selected.GetEnumerator();
                        try
                        {
                            while (columnEnum.MoveNext())
                            {
                                SqlColumn column;
                                column = columnEnum.Current;

                                string columnName;
                                columnName = column.GetColumnName();

                                ColumnInfo info;
                                info = columns.GetColumn(columnName);

                                // A comma goes before every name except the first, so three
                                // columns give "A,B,C".
                                skip = builder.Length() <= 0;

                                if (!skip)
                                {
                                    builder.Append(",");
                                }

                                // Each SQL column name is replaced by its internalcolumnname; the
                                // lookup result is used directly, so every selected column must be
                                // present in columns.
                                builder.Append(info.GetExtraInfo("internalcolumnname"));
                            }
                        }
                        finally
                        {
                            skip = columnEnum == null;
                            if (!skip)
                            {
                                ((IDisposable)columnEnum).Dispose();
                            }
                        }
                    }

                    return builder.ToString();
                }
            }

            return "";
        }

        /// <summary>
        /// Maps the comparison to a CAML element name. A LIKE pattern CAML can't express gives
        /// null, which makes BuildCriteria drop the comparison. Unrecognised operators, other than
        /// a BEGINSWITH custom op, come back as "".
        /// </summary>
        private static string GetCamlOperator(SqlCriteria criteria)
        {
            string camlOperator;
            bool skip;
            ComparisonType comparison;
            comparison = criteria.GetOperator();
            switch (comparison)
            {
                case ComparisonType.EQUAL:
                    camlOperator = "Eq";
                    break;
                case ComparisonType.BIGGER_EQUAL:
                    camlOperator = "Geq";
                    break;
                case ComparisonType.NOT_EQUAL:
                    camlOperator = "Neq";
                    break;
                case ComparisonType.SMALLER_EQUAL:
                    camlOperator = "Leq";
                    break;
                case ComparisonType.SMALLER:
                    camlOperator = "Lt";
                    break;
                case ComparisonType.BIGGER:
                    camlOperator = "Gt";
                    break;
                case ComparisonType.IS:
                    camlOperator = "IsNull";
                    break;
                case ComparisonType.IS_NOT:
                    camlOperator = "IsNotNull";
                    break;
                case ComparisonType.CONTAINS:
                    camlOperator = "Contains";
                    break;
                case ComparisonType.IN:
                    camlOperator = "In";
                    break;
                case ComparisonType.LIKE:
                    // For LIKE, the placement of the % wildcards decides the element. '%abc%'
                    // gives Contains and 'abc%' gives BeginsWith, while '%abc', a pattern with no
                    // % at all, or a missing value gives null.
                    SqlValue value;
                    value = GetValue(criteria);
                    // A % inside the pattern, e.g. 'a%b%', has no CAML form either.
                    skip = value == null || value.GetValueAsString("").Trim('%').Contains("%");

                    if (!skip)
                    {
                        string pattern;
                        pattern = value.GetValueAsString("");
                        skip = !pattern.StartsWith("%") || !pattern.EndsWith("%");

                        if (!skip)
                        {
                            camlOperator = "Contains";
                        }
                        else
                        {
                            // Reached when % isn't at both ends; a trailing % alone is the only
                            // other shape CAML supports.
                            skip = !pattern.EndsWith("%");
                            if (!skip)
                            {
                                camlOperator = "BeginsWith";
                            }
                            else
                            {
                                camlOperator = null;
                            }
                        }
                    }
                    else
                    {
                        camlOperator = null;
                    }

                    break;
                // A custom operator matching BEGINSWITH maps to BeginsWith; the break inside the
                // if leaves the switch before the "" assignment below.
                default:
                    {
                        string customOp;
                        customOp = criteria.GetCustomOp();
                        skip = CamlHelpers.IsNullOrEmpty(customOp);

                        if (!skip)
                        {
                            skip = !SplitHelper.Compare2(customOp, "BEGINSWITH");
                            if (!skip)
                            {
                                camlOperator = "BeginsWith";
                                break;
                            }
                        }
                    }

                    camlOperator = "";
                    break;
            }

            return camlOperator;
        }

        /// <summary>
        /// True when a column reference sits on one side and a single value or value list on the
        /// other, in either order, so both "a = 5" and "5 = a" qualify. Column-to-column and
        /// value-to-value comparisons return false.
        /// </summary>
        private static bool IsColumnValueComparison(SqlCriteria criteria)
        {
            bool skip;
            skip = !(criteria.GetLeft() is SqlGeneralColumn) || (!(criteria.GetRight() is SqlValueExpression) && !(criteria.GetRight() is SqlExpressionList));

            if (!skip)
            {
                return true;
            }

            skip = !(criteria.GetLeft() is SqlValueExpression) && !(criteria.GetLeft() is SqlExpressionList) || !(criteria.GetRight() is SqlGeneralColumn);

            if (!skip)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Checks the left side first. BuildCriteria calls this only after IsColumnValueComparison
        /// passed, so exactly one side is a column and the result is not null there.
        /// </summary>
        private static SqlGeneralColumn GetColumnReference(SqlCriteria criteria)
        {
            bool skip;
            skip = !(criteria.GetLeft() is SqlGeneralColumn);

            if (!skip)
            {
                return (SqlGeneralColumn)criteria.GetLeft();
            }
            else
            {
                skip = !(criteria.GetRight() is SqlGeneralColumn);

                if (!skip)
                {
                    return (SqlGeneralColumn)criteria.GetRight();
                }
            }

            return null;
        }

        /// <summary>
        /// Mirror of GetColumnReference that checks the right side first; returns null when neither
        /// side is a value or a list.
        /// </summary>
        private static SqlExpression GetValueExpression(SqlCriteria criteria)
        {
            bool skip;
            skip = !(criteria.GetRight() is SqlValueExpression) && !(criteria.GetRight() is SqlExpressionList);

            if (!skip)
            {
                return criteria.GetRight();
            }
            else
            {
                skip = !(criteria.GetLeft() is SqlValueExpression) && !(criteria.GetLeft() is SqlExpressionList);

                if (!skip)
                {
                    return criteria.GetLeft();
                }
            }

            return null;
        }

        /// <summary>
        /// Evaluates the value side to a constant; returns null when neither side holds a value
        /// expression.
        /// </summary>
        private static SqlValue GetValue(SqlCriteria criteria)
        {
            SqlValueExpression expression;
            expression = (SqlValueExpression)GetValueExpression(criteria);

            SqlValue value;
            value = expression == null ? null : expression.Evaluate();

            return value;
        }

        /// <summary>
        /// Returns null when no side is a list, or when any list element is not a plain value
        /// expression, so one computed entry makes the whole IN untranslatable. Otherwise the
        /// values keep list order.
        /// </summary>
        private static SqlValue[] GetValues(SqlCriteria criteria)
        {
            SqlExpressionList list;
            list = (SqlExpressionList)GetValueExpression(criteria);

            bool skip;
            skip = list == null;

            if (!skip)
            {
                SqlExpression[] expressions;
                expressions = list.GetExprList();
                SqlValue[] values;
                values = new SqlValue[expressions.Length];

                for (int i = 0; i < expressions.Length; i++)
                {
                    skip = !(expressions[i] is SqlValueExpression);

                    if (!skip)
                    {
                        values[i] = ((SqlValueExpression)expressions[i]).Evaluate();
                    }
                    else
                    {
                        return null;
                    }
                }

                return values;
            }

            return null;
        }

        /// <summary>
        /// Converts a SQL literal to the text CAML expects for the field type; valueType arrives
        /// lowercased from BuildCriteria. LIKE values lose every %, so '%abc%' becomes 'abc'.
        /// Datetime values are parsed, shifted to UTC and written in ISO 8601 form with a trailing
        /// Z. Boolean values become "1" or "0", and other types pass through unchanged.
        /// </summary>
        private static string FormatValue(ComparisonType comparison, string valueType, string value)
        {
            bool skip;
            skip = !(comparison == ComparisonType.LIKE);

            if (!skip)
            {
                value = StripWildcards(value);
            }

            skip = !valueType.Equals("datetime");

            if (!skip)
            {
                string format;
                format = "yyyy-MM-dd'T'HH:mm:ss";

                DateTimeParser date;
                date = DateTimeParser.Parse(value).ToUniversalTime();

                string formatted;
                formatted = date.Format(format) + "Z";

                return formatted;
            }
            else
            {
                skip = !valueType.Equals("boolean");
                if (!skip)
                {
                    return BoolParser.Parse(value) ? "1" : "0";
                }
                else
                {
                    return value;
                }
            }
        }

        private static string StripWildcards(string value)
        {
            return value == null ? null : value.Replace("%", "");
        }

        /// <summary>
        /// Renders one comparison element, or returns null for a field named viewid in any letter
        /// case, which removes it from the tree. IsNull and IsNotNull take no value, matching
        /// BuildCriteria adding none for a NULL literal. Every other operator except In reads only
        /// the first value.
        /// </summary>
        private static string BuildComparison(string fieldName, string valueType, string camlOperator, ItemList<string> values, string edition)
        {
            bool skip;
            skip = fieldName.ToLower().Equals("viewid");

            if (!skip)
            {
                skip = !camlOperator.Equals("IsNull") && !camlOperator.Equals("IsNotNull");

                if (!skip)
                {
                    return CamlHelpers.Format("<{0}><FieldRef Name='{1}'/></{0}>", new string[] {
                        camlOperator,
                        fieldName});
                }
                else
                {
                    skip = !camlOperator.Equals("In");
                    if (!skip)
                    {
                        SqlTextBuilder2 builder;
                        builder = new SqlTextBuilder2();
                        // On an online edition the list becomes one native <In> element with a
                        // <Values> child; on any other edition it is expanded into Eq elements
                        // joined by Or.
                        skip = !IsOnline(edition);

                        if (!skip)
                        {
                            builder.Append(CamlHelpers.Format("<{0}><FieldRef Name='{1}'/><Values>", new string[] {
                                camlOperator,
                                fieldName}));

                            for (int j = 0; j < values.Count(); j++)
                            {
                                builder.Append(CamlHelpers.Format("<Value Type='{0}'>{1}</Value>", new string[] {
                                    valueType,
                                    CamlHelpers.XmlEscape(values.Get(j))}));
                            }

                            builder.Append(CamlHelpers.Format("</Values></{0}>", new string[] {
                                camlOperator}));
                        }
                        else
                        {
                            for (int j = 0; j < values.Count(); j++)
                            {
                                builder.Append(CamlHelpers.Format("<Eq><FieldRef Name='{0}'/>", new string[] {
                                    fieldName}));

                                builder.Append(CamlHelpers.Format("<Value Type='{0}'>{1}</Value></Eq>", new string[] {
                                    valueType,
                                    CamlHelpers.XmlEscape(values.Get(j))}));

                                // Each Eq after the first wraps everything built so far in a new
                                // <Or>, keeping every Or at two children. For values a, b, c the
                                // result is Or(Or(Eq a, Eq b), Eq c). An empty list yields "".
                                skip = j <= 0;
                                if (!skip)
                                {
                                    builder.Insert(0, "<Or>");
                                    builder.Append("</Or>");
                                }
                            }
                        }

                        return builder.ToString();
                    }

                    string valueXml;
                    valueXml = "";
                    // Date values get IncludeTimeValue so the time part counts in the comparison,
                    // not just the date.
                    skip = !valueType.Equals("datetime");

                    if (!skip)
                    {
                        valueXml = CamlHelpers.Format("<Value IncludeTimeValue='TRUE' StorageTZ='TRUE' Type='{0}'>{1}</Value>", new string[] {
                            valueType,
                            CamlHelpers.XmlEscape(values.Get(0))});
                    }
                    else
                    {
                        valueXml = CamlHelpers.Format("<Value Type='{0}'>{1}</Value>", new string[] {
                            valueType,
                            CamlHelpers.XmlEscape(values.Get(0))});
                    }

                    // These _id types are the ones ListColumnLoader gives its extra _ID columns,
                    // whose internal name is the same as the base field's. LookupId='TRUE' makes
                    // the comparison use the lookup item ID instead of the displayed text.
                    skip = !valueType.Equals("user_id") && !valueType.Equals("lookup_id") && !valueType.Equals("taxonomyfieldtype_id");

                    if (!skip)
                    {
                        return CamlHelpers.Format("<{0}><FieldRef Name='{1}' LookupId='TRUE'/>{2}</{0}>", new string[] {
                            camlOperator,
                            fieldName,
                            valueXml});
                    }
                    else
                    {
                        return CamlHelpers.Format("<{0}><FieldRef Name='{1}'/>{2}</{0}>", new string[] {
                            camlOperator,
                            fieldName,
                            valueXml});
                    }
                }
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Only the exact strings "sharepointonline" and "online" count; null or any other edition
        /// takes the Eq/Or path for In.
        /// </summary>
        private static bool IsOnline(string edition)
        {
            bool skip;
            skip = edition == null || !edition.Equals("sharepointonline") && !edition.Equals("online");

            if (!skip)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns CAML for a SqlCriteria leaf or a SqlCondition node, and null for any other
        /// expression. Null also means a branch could not be translated, and the condition logic
        /// below decides whether that drops one side or the whole node.
        /// </summary>
        public static string BuildCriteria(SqlStatement statement, SqlExpression expression, ColumnFilter columns, string edition)
        {
            bool skip;
            skip = !(expression is SqlCriteria);

            if (!skip)
            {
                SqlCriteria criteria;
                criteria = (SqlCriteria)expression;

                // Only column-versus-value comparisons translate; any other criteria return null.
                skip = IsColumnValueComparison(criteria);

                if (!skip)
                {
                    return null;
                }

                SqlGeneralColumn column;
                column = GetColumnReference(criteria);

                SqlColumn resolved;
                // The statement's resolved column replaces the referenced one only when it is
                // itself a plain column; otherwise the name as written is kept.
                resolved = statement.GetResolvedColumn(column.GetTableName(), column.GetColumnName());

                string columnName;
                skip = !(resolved is SqlGeneralColumn);

                if (!skip)
                {
                    columnName = resolved.GetColumnName();
                }
                else
                {
                    columnName = column.GetColumnName();
                }

                string dataType;
                dataType = "";

                skip = columns == null;

                if (!skip)
                {
                    ColumnInfo info;
                    info = columns.GetColumn(columnName);

                    // Without an internalcolumnname the SQL name is kept as the field name, and an
                    // empty DataSourceDataType makes the value type text.
                    columnName = CamlHelpers.Coalesce(info.GetExtraInfo("internalcolumnname"), columnName);
                    dataType = info.GetExtraInfo("DataSourceDataType");
                }

                string valueType;
                // For example, "DateTime" becomes "datetime", the form FormatValue and
                // BuildComparison compare against.
                valueType = CamlHelpers.IsNullOrEmpty(dataType) ? "text" : dataType.ToLower();

                ComparisonType comparison;
                comparison = criteria.GetOperator();

                ItemList<string> values;
                values = new ItemList<string>();

                skip = !(comparison == ComparisonType.IN);

                if (!skip)
                {
                    SqlValue[] list;
                    list = GetValues(criteria);

                    skip = !(list == null);

                    if (!skip)
                    {
                        return null;
                    }

                    for (int i = 0; i < list.Length; i++)
                    {
                        values.Add(FormatValue(comparison, valueType, list[i].GetValueAsString("")));
                    }
                }
                else
                {
                    SqlValue value;
                    value = GetValue(criteria);

                    skip = !(value == null);

                    if (!skip)
                    {
                        return null;
                    }

                    // A NULL literal adds no value, so the comparison reaches BuildComparison with
                    // an empty list and renders as a bare <IsNull> or <IsNotNull>.
                    if (value.GetValueType() != SqlValueType.NULL)
                    {
                        values.Add(FormatValue(comparison, valueType, value.GetValueAsString("")));
                    }
                }

                // Types starting with calculated, such as calculated(number), are sent as
                // Calculated. This comes after the values were formatted, so FormatValue saw the
                // full lowercase type name.
                skip = !valueType.StartsWith("calculated");
                if (!skip)
                {
                    valueType = "Calculated";
                }

                string camlOperator;
                camlOperator = GetCamlOperator(criteria);

                // Null marks a LIKE pattern with no CAML form; the whole comparison is dropped.
                if (camlOperator == null)
                {
                    return null;
                }

                return BuildComparison(columnName, valueType, camlOperator, values, edition);
            }

            skip = !(expression is SqlCondition);

            if (!skip)
            {
                SqlCondition condition;
                condition = (SqlCondition)expression;

                bool wrap;
                // Wrapping is turned off in any of these cases: either child is a queryoptions or
                // viewid criterion, the operator is Unknown, or either side fails to translate.
                // Only a node with two translated children gets its own <And> or <Or>.
                wrap = true;

                skip = ((!(condition.GetRight() is SqlCriteria) || !((SqlCriteria)condition.GetRight()).GetResolvedLeftName().ToLower().Equals("queryoptions") && !((SqlCriteria)condition.GetRight()).GetResolvedLeftName().ToLower().Equals("viewid")) && (!(condition.GetLeft() is SqlCriteria) || !((SqlCriteria)condition.GetLeft()).GetResolvedLeftName().ToLower().Equals("queryoptions") && !((SqlCriteria)condition.GetLeft()).GetResolvedLeftName().ToLower().Equals("viewid"))) && condition.GetLogicOp() != SqlLogicalOperator.Unknown;

                if (!skip)
                {
                    wrap = false;
                }

                string left;
                left = null;

                string right;
                right = null;

                // queryoptions criteria are never translated. viewid criteria are translated, but
                // BuildComparison returns null for them when their field name is viewid.
                skip = ((condition.GetLeft() is SqlCriteria) && ((SqlCriteria)condition.GetLeft()).GetResolvedLeftName().ToLower().Equals("queryoptions"));

                if (!skip)
                {
                    left = BuildCriteria(statement, condition.GetLeft(), columns, edition);
                }

                skip = ((condition.GetRight() is SqlCriteria) && ((SqlCriteria)condition.GetRight()).GetResolvedLeftName().ToLower().Equals("queryoptions"));

                if (!skip)
                {
                    right = BuildCriteria(statement, condition.GetRight(), columns, edition);
                }

                skip = left != null && right != null;

                if (!skip)
                {
                    wrap = false;
                }

                SqlTextBuilder2 builder;
                builder = new SqlTextBuilder2();

                string logicOp;
                logicOp = "";

                switch (condition.GetLogicOp())
                {
                    // With And, a side that fails to translate is dropped and the other side is
                    // returned alone. For example, "a = 1 AND b LIKE '%x'" yields only the Eq for
                    // a, so the CAML matches more rows than the SQL.
                    case SqlLogicalOperator.And:
                        {
                            skip = left == null;
                            if (!skip)
                            {
                                builder.Append(left);
                            }

                            skip = right == null;
                            if (!skip)
                            {
                                builder.Append(right);
                            }

                            logicOp = "And";
                        }

                        break;
                    // With Or, both sides must translate, since dropping one side would lose rows.
                    // A single failure makes the whole Or empty, and it then returns null to the
                    // level above.
                    case SqlLogicalOperator.Or:
                        {
                            logicOp = "Or";
                            skip = left == null || right == null;

                            if (!skip)
                            {
                                builder.Append(left);
                                builder.Append(right);
                            }
                        }

                        break;
                }

                skip = !wrap;
                if (!skip)
                {
                    return "<" + logicOp + ">" + builder.ToString() + "</" + logicOp + ">";
                }
                else
                {
                    // An unwrapped node returns its content as is, or null when nothing was
                    // appended.
                    return builder.Length() == 0 ? null : builder.ToString();
                }
            }

            return null;
        }
    }
}
