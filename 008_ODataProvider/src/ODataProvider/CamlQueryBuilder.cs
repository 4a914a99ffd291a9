/*
 * Translates a parsed SQL statement into CAML text for a SharePoint list view, either as a Query
 * element with Where and OrderBy parts or as a comma-separated list of internal column names.
 * BuildViewQuery picks the output by option name. For a CAMLQuery it delegates the criteria tree
 * to BuildCondition, which walks the tree recursively. At each comparison leaf, the helper methods
 * find the column and the literal, format the literal by the column's data-source type, map the
 * SQL operator to a CAML element name and render it with BuildComparison. Any leaf that cannot be
 * expressed yields null, and the And/Or handling in BuildCondition decides how that null spreads.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;
    using System;

    internal class CamlQueryBuilder : CamlQueryBuilderBase
    {
        /// <summary>
        /// Option names are matched case-insensitively against the option argument of
        /// BuildViewQuery.
        /// </summary>
        private static string SelectColumnsOption = "SPSelectColumns";
        private static string CamlQueryOption = "CAMLQuery";
        /// <summary>
        /// Fallback Where used when defaults are requested and the statement has no criteria, so
        /// the query still carries a condition on ID.
        /// </summary>
        private static string DefaultWhere = "<IsNotNull><FieldRef Name='ID'/></IsNotNull>";
        private static string DefaultOrderBy = "<OrderBy><FieldRef Name=\"ID\" /></OrderBy>";

        /// <summary>
        /// Returns an empty string when the option matches neither known name or when nothing can
        /// be produced. The columns argument supplies per-column extra info, from which the
        /// internal column name is read.
        /// </summary>
        public string BuildViewQuery(string option, SqlQueryStatement statement, ColumnResolver columns, string version, bool useDefaults, bool includeCriteria)
        {
            if (TextHelper.EqualsIgnoreCase(option, CamlQueryOption))
            {
                // Without criteria the result is only the default ID ordering, even if the
                // statement has its own ORDER BY.
                if (!includeCriteria)
                {
                    return "<Query>" + DefaultOrderBy + "</Query>";
                }

                string where = null;
                if (statement != null)
                {
                    // With no statement at all, where stays null and no Where element is produced
                    // whatever useDefaults says.
                    if (statement.GetCriteria() == null)
                    {
                        where = useDefaults ? DefaultWhere : null;
                    }
                    else
                    {
                        where = BuildCondition(statement, statement.GetCriteria(), columns, version);
                    }
                }

                string whereXml = "";
                // BuildCondition returns null for untranslatable criteria; that case, like an
                // empty string, omits the Where element entirely.
                if (!StringHelper.IsNullOrEmpty(where))
                {
                    whereXml = StringHelper.Format("<Where>{0}</Where>", new string[] { where });
                }

                string orderXml = "";
                if (statement != null && statement.GetOrderBy() != null)
                {
                    foreach (SqlOrderSpec spec in statement.GetOrderBy())
                    {
                        // Only plain column references can be ordered on; expressions and columns
                        // unknown to the resolver are skipped silently rather than failing the
                        // query.
                        if (!(spec.GetExpr() is SqlGeneralColumn))
                        {
                            continue;
                        }
                        string columnName = ((SqlGeneralColumn) spec.GetExpr()).GetColumnName();
                        ColumnInfo info = columns.h(columnName);
                        if (info == null)
                        {
                            continue;
                        }
                        columnName = info.GetExtraInfo("internalcolumnname");
                        // Any order other than ASC, including an unspecified one, is written as
                        // Ascending='False'.
                        string ascending = spec.GetOrder() == SqlOrderType.ASC ? "True" : "False";
                        orderXml = orderXml + StringHelper.Format("<FieldRef Name='{0}' Ascending='{1}'/>", new string[] { columnName, ascending });
                    }

                    if (!StringHelper.IsNullOrEmpty(orderXml))
                    {
                        orderXml = "<OrderBy>" + orderXml + "</OrderBy>";
                    }
                    else
                    {
                        // Reached when every ORDER BY entry was skipped; the ID ordering replaces
                        // it only if defaults are allowed.
                        orderXml = useDefaults ? DefaultOrderBy : "";
                    }
                }

                // Example: no criteria, useDefaults true and no ORDER BY gives
                // "<Query><Where><IsNotNull><FieldRef Name='ID'/></IsNotNull></Where></Query>".
                if (whereXml.Length > 0 || orderXml.Length > 0)
                {
                    return "<Query>" + whereXml + orderXml + "</Query>";
                }
                return "";
            }

            if (TextHelper.EqualsIgnoreCase(option, SelectColumnsOption))
            {
                CamlStringBuilder builder = new CamlStringBuilder();
                if (statement != null && statement.GetColumns() != null)
                {
                    SqlCollection<SqlColumn> selected = statement.GetColumns();
                    // A star select yields an empty string instead of a column list.
                    if (selected.Get(0).Equals("*"))
                    {
                        return "";
                    }
                    foreach (SqlColumn column in selected)
                    {
                        ColumnInfo info = columns.h(column.GetColumnName());
                        // Separators go between names only, so two columns give "A,B" with no
                        // trailing comma.
                        if (builder.X() > 0)
                        {
                            builder.vQ(",");
                        }
                        builder.vQ(info.GetExtraInfo("internalcolumnname"));
                    }
                }
                return builder.ToString();
            }

            return "";
        }

        /// <summary>
        /// Returns the CAML element name, or null when the criteria cannot be expressed. That null
        /// makes BuildCondition drop the leaf. The empty string from the default branch is not null
        /// and is passed on to BuildComparison.
        /// </summary>
        private static string GetOperatorName(SqlCriteria criteria)
        {
            switch (criteria.GetOperator())
            {
                case ComparisonType.EQUAL:
                    return "Eq";
                case ComparisonType.BIGGER_EQUAL:
                    return "Geq";
                case ComparisonType.NOT_EQUAL:
                    return "Neq";
                case ComparisonType.SMALLER_EQUAL:
                    return "Leq";
                case ComparisonType.SMALLER:
                    return "Lt";
                case ComparisonType.BIGGER:
                    return "Gt";
                case ComparisonType.IS:
                    return "IsNull";
                case ComparisonType.IS_NOT:
                    return "IsNotNull";
                case ComparisonType.CONTAINS:
                    return "Contains";
                case ComparisonType.IN:
                    return "In";
                case ComparisonType.LIKE:
                    // LIKE maps only to patterns with wildcards at the ends. "%abc%" trims to
                    // "abc" and gives Contains, and "abc%" gives BeginsWith. "%abc" reaches the
                    // final null, and "a%b" keeps an inner % after trimming, so it also returns
                    // null.
                    SqlValue value = GetValue(criteria);
                    if (value == null)
                    {
                        return null;
                    }
                    string pattern = value.GetValueAsString("");
                    if (pattern.Trim('%').Contains("%"))
                    {
                        return null;
                    }
                    if (pattern.StartsWith("%") && pattern.EndsWith("%"))
                    {
                        return "Contains";
                    }
                    if (pattern.EndsWith("%"))
                    {
                        return "BeginsWith";
                    }
                    return null;
                default:
                    string customOperator = criteria.GetCustomOp();
                    if (!StringHelper.IsNullOrEmpty(customOperator) && TextHelper.EqualsIgnoreCase(customOperator, "BEGINSWITH"))
                    {
                        return "BeginsWith";
                    }
                    return "";
            }
        }

        /// <summary>
        /// Accepts a column compared with a literal or a literal list on either side.
        /// Column-to-column or nested expressions are rejected, so BuildCondition returns null for
        /// them.
        /// </summary>
        private static bool IsColumnValueCriteria(SqlCriteria criteria)
        {
            if (criteria.GetLeft() is SqlGeneralColumn && (criteria.GetRight() is SqlValueExpression || criteria.GetRight() is SqlExpressionList))
            {
                return true;
            }
            if ((criteria.GetLeft() is SqlValueExpression || criteria.GetLeft() is SqlExpressionList) && criteria.GetRight() is SqlGeneralColumn)
            {
                return true;
            }
            return false;
        }

        private static SqlGeneralColumn GetColumn(SqlCriteria criteria)
        {
            if (criteria.GetLeft() is SqlGeneralColumn)
            {
                return (SqlGeneralColumn) criteria.GetLeft();
            }
            if (criteria.GetRight() is SqlGeneralColumn)
            {
                return (SqlGeneralColumn) criteria.GetRight();
            }
            return null;
        }

        /// <summary>
        /// The right side is checked first, so for "col = 5" the literal 5 is returned, and for "5
        /// = col" the left side is returned instead.
        /// </summary>
        private static SqlExpression GetValueExpression(SqlCriteria criteria)
        {
            if (criteria.GetRight() is SqlValueExpression || criteria.GetRight() is SqlExpressionList)
            {
                return criteria.GetRight();
            }
            if (criteria.GetLeft() is SqlValueExpression || criteria.GetLeft() is SqlExpressionList)
            {
                return criteria.GetLeft();
            }
            return null;
        }

        private static SqlValue GetValue(SqlCriteria criteria)
        {
            SqlValueExpression expression = (SqlValueExpression) GetValueExpression(criteria);
            return expression == null ? null : expression.Evaluate();
        }

        /// <summary>
        /// Returns null as soon as any list item is not a plain literal, so an IN list containing a
        /// subexpression is not translated at all.
        /// </summary>
        private static SqlValue[] GetValues(SqlCriteria criteria)
        {
            SqlExpressionList list = (SqlExpressionList) GetValueExpression(criteria);
            if (list == null)
            {
                return null;
            }
            SqlExpression[] items = list.GetExprList();
            SqlValue[] values = new SqlValue[items.Length];
            for (int i = 0; i < items.Length; i++)
            {
                if (!(items[i] is SqlValueExpression))
                {
                    return null;
                }
                values[i] = ((SqlValueExpression) items[i]).Evaluate();
            }
            return values;
        }

        /// <summary>
        /// The valueType here is the lowercased data-source type. LIKE values lose every %, so
        /// "%abc%" is sent as "abc" alongside the operator chosen in GetOperatorName. Datetime
        /// values go through DateTimeParser with the pattern below, and booleans become "1" or "0"
        /// through BooleanParser.
        /// </summary>
        private static string FormatValue(ComparisonType comparison, string valueType, string value)
        {
            if (comparison == ComparisonType.LIKE)
            {
                value = StripWildcards(value);
            }
            if (valueType.Equals("datetime"))
            {
                string format = "yyyy-MM-dd'T'HH:mm:ssZ";
                DateTimeParser parsed = DateTimeParser.N(value, false, true);
                return parsed.Z(format);
            }
            if (valueType.Equals("boolean"))
            {
                return BooleanParser.IsTrue(value) ? "1" : "0";
            }
            return value;
        }

        private static string StripWildcards(string value)
        {
            return value == null ? null : value.Replace("%", "");
        }

        /// <summary>
        /// Builds one CAML comparison element. IsNull and IsNotNull ignore the values list, which
        /// is empty for a SQL NULL literal. For example, "Title IS NULL" becomes
        /// "&lt;IsNull&gt;&lt;FieldRef Name='Title'/&gt;&lt;/IsNull&gt;".
        /// </summary>
        private static string BuildComparison(string fieldName, string valueType, string operatorName, ValueList<string> values, string version)
        {
            if (operatorName.Equals("IsNull") || operatorName.Equals("IsNotNull"))
            {
                return StringHelper.Format("<{0}><FieldRef Name='{1}'/></{0}>", new string[] { operatorName, fieldName });
            }

            if (operatorName.Equals("In"))
            {
                CamlStringBuilder builder = new CamlStringBuilder();
                // Online versions get a single In element holding a Values list. Other versions
                // build one Eq element per value and, from the second value on, add Or tags, so IN
                // (1,2) becomes an Or of two Eq elements.
                if (IsOnline(version))
                {
                    builder.vQ(StringHelper.Format("<{0}><FieldRef Name='{1}'/><Values>", new string[] { operatorName, fieldName }));
                    for (int i = 0; i < values.G(); i++)
                    {
                        builder.vQ(StringHelper.Format("<Value Type='{0}'>{1}</Value>", new string[] { valueType, StringHelper.EscapeXml(values.Cy(i)) }));
                    }
                    builder.vQ(StringHelper.Format("</Values></{0}>", new string[] { operatorName }));
                }
                else
                {
                    for (int i = 0; i < values.G(); i++)
                    {
                        builder.vQ(StringHelper.Format("<Eq><FieldRef Name='{0}'/>", new string[] { fieldName }));
                        builder.vQ(StringHelper.Format("<Value Type='{0}'>{1}</Value></Eq>", new string[] { valueType, StringHelper.EscapeXml(values.Cy(i)) }));
                        if (i > 0)
                        {
                            builder.AS(0, "<Or>");
                            builder.vQ("</Or>");
                        }
                    }
                }
                return builder.ToString();
            }

            string valueXml;
            if (valueType.Equals("datetime"))
            {
                // For datetime values, IncludeTimeValue makes the comparison use the time part as
                // well as the date, and StorageTZ marks the value as being in storage time.
                valueXml = StringHelper.Format("<Value IncludeTimeValue='TRUE' StorageTZ='TRUE' Type='{0}'>{1}</Value>", new string[] { valueType, StringHelper.EscapeXml(values.Cy(0)) });
            }
            else
            {
                valueXml = StringHelper.Format("<Value Type='{0}'>{1}</Value>", new string[] { valueType, StringHelper.EscapeXml(values.Cy(0)) });
            }

            // For these id-typed columns LookupId='TRUE' is set, so the value is compared with the
            // lookup item's ID rather than its display text.
            if (valueType.Equals("user_id") || valueType.Equals("lookup_id") || valueType.Equals("taxonomyfieldtype_id"))
            {
                return StringHelper.Format("<{0}><FieldRef Name='{1}' LookupId='TRUE'/>{2}</{0}>", new string[] { operatorName, fieldName, valueXml });
            }
            return StringHelper.Format("<{0}><FieldRef Name='{1}'/>{2}</{0}>", new string[] { operatorName, fieldName, valueXml });
        }

        private static bool IsOnline(string version)
        {
            // The comparison is exact and case-sensitive, and a null version counts as not online.
            return version != null && (version.Equals("sharepointonline") || version.Equals("online"));
        }

        /// <summary>
        /// Returns a CAML fragment or null, where null means the expression cannot be translated. A
        /// column that is absent from a non-null resolver throws an error instead of returning
        /// null.
        /// </summary>
        public static string BuildCondition(SqlStatement statement, SqlExpression expression, ColumnResolver columns, string version)
        {
            if (expression is SqlCriteria)
            {
                SqlCriteria criteria = (SqlCriteria) expression;
                if (!IsColumnValueCriteria(criteria))
                {
                    return null;
                }

                SqlGeneralColumn column = GetColumn(criteria);
                SqlColumn resolved = statement.GetResolvedColumn(column.GetTableName(), column.GetColumnName());
                // The statement's resolved column name is used when it resolves to a plain column,
                // so an alias such as "t.x AS y" is matched by its underlying name.
                string columnName = resolved is SqlGeneralColumn ? resolved.GetColumnName() : column.GetColumnName();

                // Configured pseudo-columns are not list fields, so criteria on them are left out
                // of the CAML (null) rather than reported as missing.
                string[] pseudoColumns = ConfigAccess.v.GetConfigAsStringArray(DbOptions.PseudoColumns, new string[0]);
                foreach (string pseudoColumn in pseudoColumns)
                {
                    if (StringHelper.EqualsIgnoreCase(columnName, pseudoColumn))
                    {
                        return null;
                    }
                }

                if (columns == null || columns.W(columnName, columnName) == -1)
                {
                    throw ErrorMessages.CreateError("SharePointException", "The {0} column is not found.", new string[] { columnName });
                }
                ColumnInfo info = columns.h(columnName);
                // The internal column name is preferred; the SQL name is kept when no internal
                // name is recorded.
                columnName = StringHelper.IfEmpty(info.GetExtraInfo("internalcolumnname"), columnName);
                string dataType = info.GetExtraInfo("other:datasourcedatatype");
                string valueType = StringHelper.IsNullOrEmpty(dataType) ? "text" : dataType.ToLower();

                ComparisonType comparison = criteria.GetOperator();
                ValueList<string> values = new ValueList<string>();
                if (comparison == ComparisonType.IN)
                {
                    SqlValue[] items = GetValues(criteria);
                    if (items == null)
                    {
                        return null;
                    }
                    foreach (SqlValue item in items)
                    {
                        values.Add(FormatValue(comparison, valueType, item.GetValueAsString("")));
                    }
                }
                else
                {
                    SqlValue value = GetValue(criteria);
                    if (value == null)
                    {
                        return null;
                    }
                    // A SQL NULL literal adds no value, which is what IsNull and IsNotNull expect.
                    if (value.GetValueType() != SqlValueType.NULL)
                    {
                        values.Add(FormatValue(comparison, valueType, value.GetValueAsString("")));
                    }
                }

                // The rename happens after FormatValue, so values of calculated columns are
                // formatted by their lowercase type but emitted with Type='Calculated'.
                if (valueType.StartsWith("calculated"))
                {
                    valueType = "Calculated";
                }

                string operatorName = GetOperatorName(criteria);
                if (operatorName == null)
                {
                    return null;
                }
                return BuildComparison(columnName, valueType, operatorName, values, version);
            }

            if (expression is SqlCondition)
            {
                SqlCondition condition = (SqlCondition) expression;
                SqlExpression left = condition.GetLeft();
                SqlExpression right = condition.GetRight();

                // Wrapping in And/Or is suppressed when either side is a queryoptions or viewid
                // criterion, or when the operator is unknown. The other side is then returned
                // bare.
                bool wrap = !(right is SqlCriteria && (((SqlCriteria) right).GetResolvedLeftName().ToLower().Equals("queryoptions") || ((SqlCriteria) right).GetResolvedLeftName().ToLower().Equals("viewid")))
                    && !(left is SqlCriteria && (((SqlCriteria) left).GetResolvedLeftName().ToLower().Equals("queryoptions") || ((SqlCriteria) left).GetResolvedLeftName().ToLower().Equals("viewid")))
                    && condition.GetLogicOp() != SqlLogicalOperator.Unknown;

                string leftXml = null;
                string rightXml = null;
                // Queryoptions criteria are never translated. A viewid criterion is still passed
                // to BuildCondition and only affects wrapping.
                if (!(left is SqlCriteria && ((SqlCriteria) left).GetResolvedLeftName().ToLower().Equals("queryoptions")))
                {
                    leftXml = BuildCondition(statement, left, columns, version);
                }
                if (!(right is SqlCriteria && ((SqlCriteria) right).GetResolvedLeftName().ToLower().Equals("queryoptions")))
                {
                    rightXml = BuildCondition(statement, right, columns, version);
                }
                // With only one side translated there is nothing to combine, so that side is
                // returned without an And/Or element.
                if (leftXml == null || rightXml == null)
                {
                    wrap = false;
                }

                CamlStringBuilder builder = new CamlStringBuilder();
                string logicName = "";
                switch (condition.GetLogicOp())
                {
                    // For And, a translated side is kept even if the other side failed. "a = 1 AND
                    // b LIKE '%x'" gives only a's Eq element, which widens the result set.
                    case SqlLogicalOperator.And:
                        if (leftXml != null)
                        {
                            builder.vQ(leftXml);
                        }
                        if (rightXml != null)
                        {
                            builder.vQ(rightXml);
                        }
                        logicName = "And";
                        break;
                    case SqlLogicalOperator.Or:
                        logicName = "Or";
                        // For Or, both sides must translate; otherwise nothing is emitted and null
                        // is returned, because dropping one alternative would narrow the result
                        // set.
                        if (leftXml != null && rightXml != null)
                        {
                            builder.vQ(leftXml);
                            builder.vQ(rightXml);
                        }
                        break;
                }

                if (wrap)
                {
                    return "<" + logicName + ">" + builder.ToString() + "</" + logicName + ">";
                }
                return builder.X() == 0 ? null : builder.ToString();
            }

            return null;
        }
    }
}
