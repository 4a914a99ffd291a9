/*
 * Turns the WHERE, SELECT and ORDER BY parts of a parsed SQL statement into Facebook request
 * parameters, driven by per-column metadata read through ColumnMetadata. BuildFilters resets
 * fullyPushed and walks the criteria with ApplyCriteria, which fills a map keyed column[operator]
 * and puts supported IN values into the shared filterValues. BuildFilterParameter serializes that
 * map. BuildFieldList hands filterValues to AppendFields as aggregation groups, so those groups
 * exist only after BuildFilters has run on the same instance. With enhancedSqlSupported on,
 * criteria that cannot be sent clear fullyPushed instead of throwing.
 */
using EvdeFen.Sql;
using System;
using System.Collections.Generic;
using System.Text;

namespace FacebookConnector
{
    internal  class FacebookFilterBuilder : FilterBuilderBase
 {
     /// <summary>
     /// False after BuildFilters when enhanced SQL let some criterion through without turning it
     /// into a filter; each BuildFilters call sets it back to true first.
     /// </summary>
     public bool IsFullyPushed() {
        bool flag = this.fullyPushed;
        return flag;
     }
     /// <summary>
     /// Looks up the lower-cased name in filterValues, where ApplyCriteria stores entries under the
     /// key Strings.vq makes from the column name; an unknown name gets a new empty list that is
     /// not stored.
     /// </summary>
     public ItemList<string> GetSupportedFilterValues(string str) {
        ItemList<string> dictionary;
        bool flag = !this.filterValues.ContainsKey((object)str.ToLower());
        if (!flag) {
            dictionary = this.filterValues.H(str.ToLower());
        } else {
            dictionary = new ItemList<string>();
        }
        return dictionary;
     }
     public void SetEnhancedSqlSupport(bool enabled) {
        // Defaults to true; while on, OR and other non-AND logic, unsupported operators or
        // columns, and functions in criteria clear fullyPushed instead of throwing
        // FilterException.
        this.enhancedSqlSupported = enabled;
     }
    /// <summary>
    /// Groups the selected columns by their other:breakdown metadata. A column counts only when
    /// mapper.M returns true for its name and its breakdown is non-empty. The entry added is
    /// other:breakdownname, or other:internalcolumnname when that is empty. Scanning stops at the
    /// first wildcard column, so columns before it count and those after it do not. Example: two
    /// columns sharing breakdown b with breakdown names n1 and n2 give {b: [n1, n2]}. A null column
    /// collection gives an empty map.
    /// </summary>
    public CountingMap<string, ItemList<string>> GetBreakdownMap(EvdeFen.Sql.SqlStatement statement, ColumnMetadata mapper) {
        CountingMap<string, ItemList<string>> dictionary = new CountingMap<string, ItemList<string>>();
        bool flag = statement.GetColumns() == null;
        if (!flag) {
            bool flag2 = false;
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> sqlCollection = statement.GetColumns();
            int num = 0;
            while (num < sqlCollection.Size()) {
                flag = !(sqlCollection.Get(num) is EvdeFen.Sql.SqlWildcardColumn);
                if (!flag) {
                    flag2 = true;
                    break;
                }
                flag = flag2 || !mapper.M(sqlCollection.Get(num).GetColumnName());
                if (!flag) {
                    int num2 = mapper.C(sqlCollection.Get(num).GetColumnName());
                    flag = Strings.IsNullOrEmpty(mapper.mR(num2, "other:breakdown"));
                    if (!flag) {
                        ItemList<string> dictionary2 = null;
                        string text = mapper.mR(num2, "other:breakdown");
                        flag = !dictionary.ContainsKey((object)text);
                        if (!flag) {
                            dictionary2 = dictionary.H(text);
                        } else {
                            dictionary2 = new ItemList<string>();
                            dictionary.k(text, dictionary2);
                        }
                        string text2 = mapper.mR(num2, "other:breakdownname");
                        flag = !Strings.IsNullOrEmpty(text2);
                        if (!flag) {
                            text2 = mapper.mR(num2, "other:internalcolumnname");
                        }
                        dictionary2.Add(text2);
                    }
                }
                num++;
            }
        }
        return dictionary;
     }
     public string BuildFilterParameter(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.QueryParameterCollection parameters, ColumnMetadata mapper) {
        // Filters are built with aggSupported true, so a column qualifies by having a non-empty
        // other:selectname rather than by its other:supportedfilters list.
        CountingMap<string, string> dictionary = BuildFilters(statement, parameters, mapper, true);
        StringBuilder stringBuilder = new StringBuilder();
        bool flag;
        KeyCursor keys = dictionary.M();
        while (keys.wD()) {
            string Item = (string)keys.wf();
            string text = dictionary.H(Item);
            // Keys arrive from ApplyCriteria as column[operator]. StringHelper.u is called on the
            // span before '[' and on the span between '[' and ']'. The first result is then looked
            // up for other:selectname to give the field, and the second is written as the type.
            string text2 = StringHelper.u(Item, 0, Item.IndexOf('['));
            text2 = mapper.mR(text2, "other:selectname");
            string text3 = StringHelper.u(Item, Item.IndexOf('[') + 1, Item.IndexOf(']'));
            flag = stringBuilder.Length <= 0;
            if (!flag) {
                stringBuilder.Append(",");
            }
            stringBuilder.Append("{");
            stringBuilder.Append("\"field\": ");
            stringBuilder.Append(Strings.wA(text2));
            stringBuilder.Append(", \"type\": ");
            stringBuilder.Append(Strings.wA(text3));
            stringBuilder.Append(", \"value\": ");
            // A value starting with '[' is the list ApplyCriteria built from an expression list,
            // whose items already went through Strings.wA, so it is appended as is; any other
            // value goes through Strings.wA here.
            flag = !text.StartsWith("[");
            if (!flag) {
                stringBuilder.Append(text);
            } else {
                stringBuilder.Append(Strings.wA(text));
            }
            stringBuilder.Append("}");
        }
        // With no entries the result is an empty string rather than an empty filters parameter;
        // otherwise the comma-joined objects pass through Strings.vR inside &filters=[...].
        flag = stringBuilder.Length > 0;
        string result;
        if (!flag) {
            result = stringBuilder.ToString();
        } else {
            result = "&filters=[" + Strings.vR(stringBuilder.ToString()) + "]";
        }
        return result;
     }
    /// <summary>
    /// A null column collection yields an empty string, and so does a lone wildcard on the
    /// adinsights table (any case). Every other statement goes through AppendFields with
    /// filterValues as the aggregation groups.
    /// </summary>
    public string BuildFieldList(EvdeFen.Sql.SqlStatement statement, ColumnMetadata mapper, CountingMap<string, string> filters, IParameterBag connection) {
        bool flag = statement.GetColumns() == null;
        string result;
        if (!flag) {
            StringBuilder stringBuilder = new StringBuilder();
            bool flag2 = true;
            flag = (statement.GetColumns().Size() != 1 || !(statement.GetColumns().Get(0) is EvdeFen.Sql.SqlWildcardColumn) || !"adinsights".Equals(statement.GetTableName().ToLower()));
            if (!flag) {
                flag2 = false;
            }
            flag = !flag2;
            if (!flag) {
                FacebookFilterBuilder.AppendFields(stringBuilder, statement, mapper, filters, connection, this.filterValues);
            }
            result = stringBuilder.ToString();
        } else {
            result = "";
        }
        return result;
    }
     public CountingMap<string, string> BuildFilters(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.QueryParameterCollection parameters, ColumnMetadata mapper, bool aggSupported) {
        // fullyPushed is reset on each call, but filterValues is not cleared, so IN values
        // gathered by earlier calls on this instance remain in it.
        this.fullyPushed = true;
        CountingMap<string, string> dictionary = new CountingMap<string, string>();
        this.ApplyCriteria(statement, statement.GetCriteria(), dictionary, parameters, mapper, aggSupported);
        CountingMap<string, string> result = dictionary;
        return result;
     }
     /// <summary>
     /// Only the first ORDER BY item of a query statement is used; later items are ignored. That
     /// column must pass mapper.M and have a non-empty other:internalcolumnname, else the result is
     /// empty. Any order other than Desc is sent as asc. Example: ORDER BY on a column with
     /// internal name spend, descending, gives &amp;sort_by= followed by Strings.vR of spend, then
     /// &amp;sort_dir=desc.
     /// </summary>
     public string BuildSortParameter(EvdeFen.Sql.SqlStatement statement, ColumnMetadata mapper) {
        string text = "";
        bool flag = !(statement is EvdeFen.Sql.SqlQueryStatement);
        if (!flag) {
            EvdeFen.Sql.SqlQueryStatement sqlQueryStatement = (EvdeFen.Sql.SqlQueryStatement)statement;
            flag = sqlQueryStatement.GetOrderBy().Size() == 0;
            if (!flag) {
                EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> orderBy = sqlQueryStatement.GetOrderBy();
                EvdeFen.Sql.SqlOrderSpec sqlOrderSpec = orderBy.Get(0);
                string resolvedColumnName = sqlOrderSpec.GetResolvedColumnName();
                flag = (!mapper.M(resolvedColumnName) || Strings.IsNullOrEmpty(mapper.mR(resolvedColumnName, "other:internalcolumnname")));
                if (!flag) {
                    text = "&sort_by=" + Strings.vR(mapper.mR(resolvedColumnName, "other:internalcolumnname")) + "&sort_dir=" + ((sqlOrderSpec.GetOrder() == EvdeFen.Sql.SortOrder.Desc) ? "desc" : "asc");
                }
            }
        }
        string result = text;
        return result;
     }
     /// <summary>
     /// Walks the WHERE expression recursively. A condition is checked, then both of its sides are
     /// walked. A single criterion either adds one entry to properties under the lower-cased column
     /// and operator, or, for a pushable IN, adds its values to filterValues instead.
     /// </summary>
     private void ApplyCriteria(EvdeFen.Sql.SqlStatement sqlStatement, EvdeFen.Sql.SqlExpression Expression, CountingMap<string, string> properties, EvdeFen.Sql.QueryParameterCollection qparams, ColumnMetadata mapper, bool aggSupported) {
        bool flag = Expression == null;
        if (!flag) {
            flag = (Expression is EvdeFen.Sql.SqlCondition);
            if (flag) {
                EvdeFen.Sql.SqlCondition sqlCondition = (EvdeFen.Sql.SqlCondition)Expression;
                EvdeFen.Sql.SqlExpression left = sqlCondition.GetLeft();
                // For the AND check only the two criteria meeting at this operator are compared:
                // the left side is followed down its right children and the right side down its
                // left children. Example: in (a AND b) AND c, b and c are compared here, and a and
                // b when the inner condition is walked.
                while (left is EvdeFen.Sql.SqlCondition) {
                    left = ((EvdeFen.Sql.SqlCondition)left).GetRight();
                }
                string text = "";
                // Either side of a criterion may hold the column; with no column side the name
                // stays empty, which lets the AND check below pass.
                flag = (((EvdeFen.Sql.SqlCriteria)left).GetLeft() is EvdeFen.Sql.SqlColumn);
                if (!flag) {
                    flag = (((EvdeFen.Sql.SqlCriteria)left).GetRight() is EvdeFen.Sql.SqlColumn);
                    if (flag) {
                        text = ((EvdeFen.Sql.SqlCriteria)left).GetResolvedRightName();
                    }
                } else {
                    text = ((EvdeFen.Sql.SqlCriteria)left).GetResolvedLeftName();
                }
                EvdeFen.Sql.SqlExpression right = sqlCondition.GetRight();
                while (right is EvdeFen.Sql.SqlCondition) {
                    right = ((EvdeFen.Sql.SqlCondition)right).GetLeft();
                }
                string text2 = "";
                flag = (((EvdeFen.Sql.SqlCriteria)right).GetLeft() is EvdeFen.Sql.SqlColumn);
                if (!flag) {
                    flag = (((EvdeFen.Sql.SqlCriteria)right).GetRight() is EvdeFen.Sql.SqlColumn);
                    if (flag) {
                        text2 = ((EvdeFen.Sql.SqlCriteria)right).GetResolvedRightName();
                    }
                } else {
                    text2 = ((EvdeFen.Sql.SqlCriteria)right).GetResolvedLeftName();
                }
                switch (sqlCondition.GetLogicOp())
                {
                case EvdeFen.Sql.SqlLogicalOperator.And:
                        {
                            // Two criteria on the same column (ignoring case) joined by AND must
                            // use two different operators, neither of them "="; the same operator
                            // twice, or "=" with anything, throws.
                            flag = (text2.Length > 0 && text.ToLower().Equals(text2.ToLower()));
                            if (flag) {
                                string operatorAsString = ((EvdeFen.Sql.SqlCriteria)left).GetOperatorAsString();
                                string operatorAsString2 = ((EvdeFen.Sql.SqlCriteria)right).GetOperatorAsString();
                                flag = (!operatorAsString.Equals(operatorAsString2) && !operatorAsString.Equals("=") && !operatorAsString2.Equals("="));
                                if (!flag) {
                                    throw new FilterException("FacebookAttributeBuilder", "Invalid use of AND operator.  An AND cannot be performed on the same column using the specified operators: " + text + " AND " + text2);
                                }
                            }
                            break;
                        }
                case EvdeFen.Sql.SqlLogicalOperator.Or:
                            // With enhanced SQL an OR subtree is left wholly unpushed: nothing
                            // under it is added and fullyPushed goes false.
                            flag = !this.enhancedSqlSupported;
                            if (!flag) {
                                this.fullyPushed = false;
                                return;
                            }
                            throw new FilterException("FacebookAttributeBuilder", "The OR operator is not supported unless the SupportEnhancedSql option is enabled.");
                        default:
                            flag = !this.enhancedSqlSupported;
                            if (!flag) {
                                this.fullyPushed = false;
                                return;
                            }
                            throw new FilterException("FacebookAttributeBuilder", "Invalid logical operator.  Only the AND operator is supported unless the SupportEnhancedSql option is enabled.");
                        }
                    this.ApplyCriteria(sqlStatement, sqlCondition.GetLeft(), properties, qparams, mapper, aggSupported);
                    this.ApplyCriteria(sqlStatement, sqlCondition.GetRight(), properties, qparams, mapper, aggSupported);
                } else {
                    flag = !(Expression is EvdeFen.Sql.SqlCriteria);
                    if (!flag) {
                        EvdeFen.Sql.SqlCriteria sqlCriteria = (EvdeFen.Sql.SqlCriteria)Expression;
                        EvdeFen.Sql.ComparisonType @operator = sqlCriteria.GetOperator();
                        EvdeFen.Sql.SqlColumn sqlColumn;
                        EvdeFen.Sql.SqlExpression right2;
                        flag = (sqlCriteria.GetLeft() is EvdeFen.Sql.SqlColumn);
                        // The column may stand on either side of the operator, and right2 is
                        // always the other side. A criterion with no column on either side is
                        // skipped without touching fullyPushed.
                        if (!flag) {
                            flag = (sqlCriteria.GetRight() is EvdeFen.Sql.SqlColumn);
                            if (!flag) {
                                return;
                            } else {
                                sqlColumn = (EvdeFen.Sql.SqlColumn)sqlCriteria.GetRight();
                                right2 = sqlCriteria.GetLeft();
                            }
                        } else {
                            sqlColumn = (EvdeFen.Sql.SqlColumn)sqlCriteria.GetLeft();
                            right2 = sqlCriteria.GetRight();
                        }
                        flag = (sqlColumn is EvdeFen.Sql.SqlFormulaColumn || sqlColumn is EvdeFen.Sql.SqlOperationColumn);
                        if (!flag) {
                            string text3 = sqlCriteria.GetOperatorAsString();
                            string text4 = sqlColumn.GetColumnName().ToLower();
                            bool flag2 = false;
                            // A column for which mapper.M returns false is dropped with no error
                            // and with fullyPushed unchanged.
                            flag = mapper.M(text4);
                            if (!flag) {
                                return;
                            } else {
                                // flag2 marks the criterion as pushable. With aggSupported it
                                // needs a non-empty other:selectname; otherwise the operator text
                                // must appear in the column's other:supportedfilters.
                                flag = aggSupported;
                                if (!flag) {
                                    flag2 = FacebookFilterBuilder.IsFilterSupported(text3, mapper.mR(text4, "other:supportedfilters"));
                                } else {
                                    flag2 = !Strings.IsNullOrEmpty(mapper.mR(text4, "other:selectname"));
                                }
                            }
                            // A pushable IN does not go into properties. Its literal values are
                            // gathered into the filterValues set for the column, skipping empty
                            // values, repeats and any item that is not a SqlValueExpression.
                            flag = (@operator == EvdeFen.Sql.ComparisonType.IN && flag2);
                            if (flag) {
                                EvdeFen.Sql.SqlExpression[] exprList = ((EvdeFen.Sql.SqlExpressionList)right2).GetExprList();
                                string key = Strings.vq(sqlColumn.GetColumnName());
                                EvdeFen.Sql.SqlExpression[] array = exprList;
                                for (int i = 0; i < array.Length; i++) {
                                    EvdeFen.Sql.SqlExpression sqlExpression = array[i];
                                    flag = (sqlExpression is EvdeFen.Sql.SqlValueExpression);
                                    if (flag) {
                                        ItemList<string> hashSet = null;
                                        flag = this.filterValues.ContainsKey((object)key);
                                        if (flag) {
                                            hashSet = this.filterValues.H(key);
                                        } else {
                                            hashSet = new ItemList<string>();
                                            this.filterValues.k(key, hashSet);
                                        }
                                        string valueAsString = ((EvdeFen.Sql.SqlValueExpression)sqlExpression).Evaluate().GetValueAsString(null);
                                        flag = (Strings.IsNullOrEmpty(valueAsString) || hashSet.Contains(valueAsString));
                                        if (!flag) {
                                            hashSet.Add(valueAsString);
                                        }
                                    }
                                }
                            } else {
                                flag = flag2;
                                if (!flag) {
                                    // A criterion that is not pushable still becomes pushable when
                                    // it is EQUAL and Strings.xj returns true for the column's
                                    // IsPseudoColumn metadata.
                                    flag2 = (@operator == EvdeFen.Sql.ComparisonType.EQUAL && Strings.xj(mapper.mR(text4, "IsPseudoColumn"), false));
                                }
                                flag = (@operator == EvdeFen.Sql.ComparisonType.NOT_IN);
                                if (flag) {
                                    text3 = "not_in";
                                } else {
                                    // A LIKE is renamed "like" at this point. Further down it
                                    // becomes ends_with, starts_with or contains with its wildcards
                                    // removed.
                                    flag = (@operator == EvdeFen.Sql.ComparisonType.LIKE);
                                    if (flag) {
                                        text3 = "like";
                                    } else {
                                        // Reached only for operators other than NOT_IN and LIKE,
                                        // and regardless of flag2. An operator outside this set
                                        // leaves the criterion unpushed with enhanced SQL and
                                        // throws otherwise.
                                        bool supportedOperator = @operator == EvdeFen.Sql.ComparisonType.EQUAL || @operator == EvdeFen.Sql.ComparisonType.NOT_EQUAL || @operator == EvdeFen.Sql.ComparisonType.SMALLER || @operator == EvdeFen.Sql.ComparisonType.SMALLER_EQUAL || @operator == EvdeFen.Sql.ComparisonType.BIGGER || @operator == EvdeFen.Sql.ComparisonType.BIGGER_EQUAL || @operator == EvdeFen.Sql.ComparisonType.IN || @operator == EvdeFen.Sql.ComparisonType.LIKE;
                                        flag = !supportedOperator;
                                        if (flag) {
                                            flag = !this.enhancedSqlSupported;
                                            if (!flag) {
                                                this.fullyPushed = false;
                                                return;
                                            }
                                            throw new FilterException("FacebookAttributeBuilder", "The operator [" + sqlCriteria.GetOperatorAsString() + "] is not supported.");
                                        }
                                    }
                                }
                                string text2 = "";
                                // An expression list becomes '[' plus Strings.wA of each item
                                // joined by commas plus ']', with NULL items as empty strings. An
                                // empty list leaves the value empty with no brackets. Evaluation
                                // errors become FilterException carrying the original message.
                                flag = (right2 is EvdeFen.Sql.SqlExpressionList);
                                if (flag) {
                                    EvdeFen.Sql.SqlExpressionList sqlExpressionList = (EvdeFen.Sql.SqlExpressionList)right2;
                                    for (int j = 0; j < sqlExpressionList.GetExprList().Length; j++) {
                                        EvdeFen.Sql.SqlValue sqlValue;
                                        try {
                                            sqlValue = sqlExpressionList.GetExprList()[j].Evaluate();
                                        } catch (global::System.Exception exception) {
                                            throw new FilterException("", ErrorTextHelper.MessageOf(exception));
                                        }
                                        string itemValue;
                                        flag = (sqlValue.GetValueType() == EvdeFen.Sql.SqlValueType.NULL);
                                        if (!flag) {
                                            itemValue = sqlValue.GetValueAsString("").Trim();
                                        } else {
                                            itemValue = "";
                                        }
                                        flag = text2.Equals("");
                                        if (!flag) {
                                            text2 += ",";
                                        } else {
                                            text2 += "[";
                                        }
                                        text2 += Strings.wA(itemValue);
                                    }
                                    flag = text2.Equals("");
                                    if (!flag) {
                                        text2 += "]";
                                    }
                                } else {
                                    try {
                                        // A scalar NULL becomes an empty string; evaluation errors
                                        // become FilterException carrying the original message.
                                        flag = (right2.Evaluate().GetValueType() == EvdeFen.Sql.SqlValueType.NULL);
                                        if (!flag) {
                                            EvdeFen.Sql.SqlValue sqlValue2 = right2.Evaluate();
                                            text2 = sqlValue2.GetValueAsString("");
                                        } else {
                                            text2 = "";
                                        }
                                    } catch (global::System.Exception exception2) {
                                        throw new FilterException("", ErrorTextHelper.MessageOf(exception2));
                                    }
                                }
                                // Only a leading and a trailing % decide the LIKE form. '%abc'
                                // chooses ends_with, 'abc%' chooses starts_with, and '%abc%'
                                // chooses contains, with StringHelper.u applied at each outer %. A
                                // pattern with no outer % such as 'a%c' chooses contains with no
                                // StringHelper.u call, so its value is unchanged. A not_like
                                // operator text becomes not_contains.
                                flag = flag2;
                                if (flag) {
                                    flag = text3.Equals("not_like");
                                    if (flag) {
                                        flag = (text2.IndexOf('%') == 0);
                                        if (flag) {
                                            text2 = StringHelper.u(text2, 1, text2.Length);
                                        }
                                        flag = (text2.Length > 0 && text2.LastIndexOf('%') == text2.Length - 1);
                                        if (flag) {
                                            text2 = StringHelper.u(text2, 0, text2.Length - 1);
                                        }
                                        text3 = "not_contains";
                                    } else {
                                        flag = text3.Equals("like");
                                        if (flag) {
                                            flag = (text2.IndexOf('%') == 0 && text2.LastIndexOf('%') != text2.Length - 1);
                                            if (flag) {
                                                text2 = StringHelper.u(text2, 1, text2.Length);
                                                text3 = "ends_with";
                                            } else {
                                                flag = (text2.IndexOf('%') != 0 && text2.LastIndexOf('%') == text2.Length - 1);
                                                if (flag) {
                                                    text2 = StringHelper.u(text2, 0, text2.Length - 1);
                                                    text3 = "starts_with";
                                                } else {
                                                    flag = (text2.IndexOf('%') == 0);
                                                    if (flag) {
                                                        text2 = StringHelper.u(text2, 1, text2.Length);
                                                    }
                                                    flag = (text2.Length > 0 && text2.LastIndexOf('%') == text2.Length - 1);
                                                    if (flag) {
                                                        text2 = StringHelper.u(text2, 0, text2.Length - 1);
                                                    }
                                                    text3 = "contains";
                                                }
                                            }
                                        }
                                    }
                                    string key2 = text4;
                                    // Keys look like spend[starts_with]. When the key is already
                                    // present, H's result for it and the new value are joined with
                                    // a comma and passed to k, so values a then b under one key
                                    // give a,b.
                                    key2 = key2 + "[" + text3 + "]";
                                    flag = !properties.ContainsKey((object)key2);
                                    if (!flag) {
                                        string value = properties.H(key2);
                                        properties.E(key2);
                                        properties.k(key2, value + "," + text2);
                                    } else {
                                        properties.k(key2, text2);
                                    }
                                } else {
                                    // A criterion that is not pushable adds nothing, and with
                                    // enhanced SQL it only clears fullyPushed. Otherwise it
                                    // throws, except for a Target column on any table, and
                                    // DatePreset, DateStart, DateEnd, TimeIncrement, Level or
                                    // AdEffectiveStatus on AdInsights, which return with no filter
                                    // and no error.
                                    flag = !this.enhancedSqlSupported;
                                    if (!flag) {
                                        this.fullyPushed = false;
                                    } else {
                                        flag = (!Strings.EqualsIgnoreCase(sqlStatement.GetTableName(), "AdInsights") || !Strings.EqualsIgnoreCase(text4, "DatePreset") && !Strings.EqualsIgnoreCase(text4, "DateStart") && !Strings.EqualsIgnoreCase(text4, "DateEnd") && !Strings.EqualsIgnoreCase(text4, "TimeIncrement") && !Strings.EqualsIgnoreCase(text4, "Level") && !Strings.EqualsIgnoreCase(text4, "AdEffectiveStatus")) && !Strings.EqualsIgnoreCase(text4, "Target");
                                        if (!flag) {
                                            return;
                                        }
                                        throw new FilterException("FacebookAttributeBuilder", "The Facebook API does not support filtering on the '" + text4 + "' column.");
                                    }
                                }
                            }
                        } else {
                            // Formula or operation columns in a criterion cannot be pushed: they
                            // clear fullyPushed with enhanced SQL and throw otherwise.
                            flag = !this.enhancedSqlSupported;
                            if (!flag) {
                                this.fullyPushed = false;
                            } else {
                                throw new FilterException("FacebookAttributeBuilder", "The Facebook API does not support functions in the filter.");
                            }
                        }
                    }
                }
            }
            }
        /// <summary>
        /// Exact, case-sensitive match of the operator text against the pieces Strings.Lp returns
        /// for the metadata and ","; empty or null metadata gives false.
        /// </summary>
        private static bool IsFilterSupported(string str, string str2) {
            bool result = false;
            bool flag = Strings.IsNullOrEmpty(str2);
            if (!flag) {
                string[] array = Strings.Lp(str2, ",");
                string[] array2 = array;
                for (int i = 0; i < array2.Length; i++) {
                    string text = array2[i];
                    flag = text.Equals(str);
                    if (flag) {
                        result = true;
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// A wildcard selects every mapped column (indices 0 up to Mapper.x() through Mapper.u);
        /// otherwise only selected columns passing Mapper.M are used. A column with empty
        /// other:selectname is skipped, and one without "col." is added through AddField as is.
        /// With "col.", the text after it names a group whose aggregationGroups values are added
        /// through ReportRequestBase.ToColumnKey. With no such group but Filters and conn both set,
        /// the GetOptionValue result is added; otherwise nothing is.
        /// </summary>
        private static void AppendFields(StringBuilder fieldRequestValue, EvdeFen.Sql.SqlStatement sqlStatement, ColumnMetadata Mapper, CountingMap<string, string> Filters, IParameterBag conn, CountingMap<string, ItemList<string>> aggregationGroups) {
        Dictionary<string, List<string>> dictionary = new Dictionary<string, List<string>>();
        List<string> list = new List<string>();
        bool hasWildcard = false;
        bool flag;
        EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> enumerator = sqlStatement.GetColumns().GetEnumerator();
        try {
            while (enumerator.MoveNext()) {
                EvdeFen.Sql.SqlColumn current = enumerator.Current;
                flag = (current is EvdeFen.Sql.SqlWildcardColumn);
                if (!flag) {
                    continue;
                }
                hasWildcard = true;
                break;
            }
        } finally {
            flag = (enumerator == null);
            if (!flag) {
                ((IDisposable)enumerator).Dispose();
            }
        }
        List<string> list2 = new List<string>();
        flag = hasWildcard;
        if (!flag) {
            enumerator = sqlStatement.GetColumns().GetEnumerator();
            try {
                while (enumerator.MoveNext()) {
                    EvdeFen.Sql.SqlColumn current2 = enumerator.Current;
                    flag = Mapper.M(current2.GetColumnName());
                    if (!flag) {
                        continue;
                    }
                    list2.Add(current2.GetColumnName());
                }
            } finally {
                flag = (enumerator == null);
                if (!flag) {
                    ((IDisposable)enumerator).Dispose();
                }
            }
        } else {
            for (int i = 0; i < Mapper.x(); i++) {
                list2.Add(Mapper.u(i));
            }
        }
        for (int j = 0; j < list2.Count; j++) {
            int num = Mapper.C(list2[j]);
            string text = Mapper.mR(num, "other:selectname");
            flag = Strings.IsNullOrEmpty(text);
            if (!flag) {
                flag = (text.IndexOf("col.") > -1);
                if (!flag) {
                    FacebookFilterBuilder.AddField(text, dictionary, list);
                    continue;
                }
                string key = text.Substring(text.IndexOf("col.") + 4);
                flag = (aggregationGroups != null && aggregationGroups.ContainsKey((object)key));
                if (flag) {
                    ItemList<string> dictionary2 = aggregationGroups.H(key);
                    RecordEnumerator<string> valueEnumerator = dictionary2.P();
                    try {
                        while (valueEnumerator.MoveNext()) {
                            string current3 = valueEnumerator.Current;
                            FacebookFilterBuilder.AddField(ReportRequestBase.ToColumnKey(current3), dictionary, list);
                        }
                    } finally {
                        flag = (valueEnumerator == null);
                        if (!flag) {
                            ((IDisposable)valueEnumerator).Dispose();
                        }
                    }
                } else {
                    flag = (Filters != null && conn != null);
                    if (!flag) {
                        continue;
                    }
                    text = ReportRequestBase.ToColumnKey(ReportRequestBase.GetOptionValue(key, Filters, conn));
                    FacebookFilterBuilder.AddField(text, dictionary, list);
                }
            }
        }
        // Names are written in first-seen order, each followed by its sub-fields in braces when it
        // has any, joined by ", ". Example: AddField calls with a-b, a-c and d give a{b,c}, d.
        foreach (string name in list) {
            List<string> list3 = dictionary[name];
            string str = name;
            for (int k = 0; k < list3.Count; k++) {
                flag = (k == 0);
                if (!flag) {
                    str += ",";
                } else {
                    str += "{";
                }
                str += list3[k];
            }
            flag = (dictionary[name].Count > 0);
            if (flag) {
                str += "}";
            }
            flag = (fieldRequestValue.Length > 0 && !Strings.IsNullOrEmpty(str));
            if (flag) {
                fieldRequestValue.Append(", ");
            }
            fieldRequestValue.Append(str);
        }
    }

        /// <summary>
        /// Splits at the first '-' only when it lies after index 0: the part before is the field
        /// name and everything after is one sub-field. A name with no '-' or starting with '-' is
        /// kept whole and adds no sub-field. Repeated sub-fields are kept, while a repeated name
        /// reuses its entry, so list holds each name once.
        /// </summary>
        private static void AddField(string str, Dictionary<string, List<string>> dictionary, List<string> list) {
        string str2 = "";
        bool flag = str.IndexOf('-') > 0;
        if (flag) {
            str2 = str.Substring(str.IndexOf('-') + 1);
            str = str.Substring(0, str.IndexOf('-'));
        }
        List<string> list2 = null;
        flag = dictionary.ContainsKey(str);
        if (flag) {
            list2 = dictionary[str];
        } else {
            list2 = new List<string>();
            dictionary[str] = list2;
            flag = !list.Contains(str);
            if (flag) {
                list.Add(str);
            }
        }
        flag = !Strings.IsNullOrEmpty(str2);
        if (flag) {
            list2.Add(str2);
        }
    }

    /// <summary>
    /// Defaults to true, so criteria the API cannot take are left unpushed rather than rejected
    /// until SetEnhancedSqlSupport(false) is called.
    /// </summary>
    private bool enhancedSqlSupported = true;
    private bool fullyPushed = true;
    /// <summary>
    /// Keyed by Strings.vq of a column name, it holds the distinct non-empty IN literals gathered
    /// by ApplyCriteria. GetSupportedFilterValues reads it, and BuildFieldList passes it to
    /// AppendFields as aggregation groups.
    /// </summary>
    private CountingMap<string, ItemList<string>> filterValues = new CountingMap<string, ItemList<string>>();
    }
}
