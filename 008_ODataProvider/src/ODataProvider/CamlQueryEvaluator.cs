/*
 * Decides which parts of a SQL query against a SharePoint-backed table may be pushed into the CAML
 * query and which are left for the engine to evaluate. EvaluateStatement stores in a field whether
 * the current table is a versions table, and CanPushCriteria reads that flag from the most recent
 * call. Versions tables accept only equality on the id column. Other tables refuse criteria on
 * columns marked non-filterable or typed as Lookup_Id. Ordering and list expressions are refused
 * for a fixed set of system-like table names.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;

    internal class CamlQueryEvaluator : QueryEvaluatorBase
    {
        /// <summary>
        /// Set in EvaluateStatement from the table name checked against "_Versions"; reset to false
        /// at the start of every call.
        /// </summary>
        private bool isVersionsTable;

        protected internal override bool IsOrderSpecSupported(SqlOrderSpec orderSpec)
        {
            if (!(orderSpec.GetExpr() is SqlGeneralColumn))
            {
                return false;
            }
            // Only plain column ordering is pushed, and only for tables outside this list,
            // compared case-insensitively.
            return !IsTable(new string[] { "Groups", "Roles", "Users", "Lists", "Subsites", "Documents" });
        }

        protected internal override bool RejectGeneralExpression(SqlExpression expression)
        {
            return false;
        }

        protected internal override bool IsListExpressionSupported(SqlExpression expression)
        {
            // Unlike ordering, list expressions remain allowed for the Documents table.
            return !IsTable(new string[] { "Groups", "Roles", "Users", "Lists", "Subsites" });
        }

        protected internal override bool RejectListExpression(SqlExpression expression)
        {
            return false;
        }

        protected internal override bool CanPushCriteria(SqlExpression expression)
        {
            if (expression is SqlCriteria)
            {
                SqlCriteria criteria = (SqlCriteria) expression;
                if (isVersionsTable)
                {
                    // On a versions table only "id = value" or "value = id" style equality is
                    // accepted, and it returns true without consulting the base rule.
                    if (criteria.GetOperator() == ComparisonType.EQUAL)
                    {
                        if (criteria.GetRight() is SqlGeneralColumn && StringHelper.EqualsIgnoreCase(criteria.GetResolvedRightName(), "id"))
                        {
                            return true;
                        }
                        if (criteria.GetLeft() is SqlGeneralColumn && StringHelper.EqualsIgnoreCase(criteria.GetResolvedLeftName(), "id"))
                        {
                            return true;
                        }
                    }
                    i(expression);
                    return false;
                }
                else
                {
                    try
                    {
                        ColumnResolver columns = ColumnProvider.V(this.bdk, this.bdl.GetQuery().GetStatement().GetTableName());
                        SqlGeneralColumn column = null;
                        if (criteria.GetLeft() is SqlGeneralColumn)
                        {
                            column = (SqlGeneralColumn) criteria.GetLeft();
                        }
                        else if (criteria.GetRight() is SqlGeneralColumn)
                        {
                            column = (SqlGeneralColumn) criteria.GetRight();
                        }

                        if (column != null)
                        {
                            ColumnInfo info = columns.X(column.GetColumnName(), column.GetAlias());
                            // A missing Filterable value counts as filterable (default true), so
                            // only an explicit false blocks pushing.
                            if (info != null && (!StringHelper.ToBool(info.GetExtraInfo("Filterable"), true) || StringHelper.EqualsIgnoreCase("Lookup_Id", info.GetExtraInfo("other:datasourcedatatype"))))
                            {
                                i(expression);
                                return false;
                            }
                        }
                    }
                    catch (CompileException)
                    {
                    }
                }
            }
            return base.CanPushCriteria(expression);
        }

        protected internal override IQueryEvaluationResult EvaluateStatement(SqlQueryStatement statement)
        {
            isVersionsTable = false;
            // The flag stays false when there is no query or statement.
            if (bdl.GetQuery() != null && bdl.GetQuery().GetStatement() != null)
            {
                SqlTable table = bdl.GetQuery().GetStatement().GetTable();
                if (StringHelper.z(table.GetName(), "_Versions", true))
                {
                    isVersionsTable = true;
                }
            }
            return base.EvaluateStatement(statement);
        }

        private bool IsTable(string[] tableNames)
        {
            // Returns false when there is no evaluation context or select, so the restrictions
            // above do not apply then.
            if (bdl == null || bdl.GetQuery().GetSelect() == null)
            {
                return false;
            }
            SqlStatement select = bdl.GetQuery().GetSelect();
            string tableName = select.GetTableName();
            foreach (string name in tableNames)
            {
                if (TextHelper.EqualsIgnoreCase(tableName, name))
                {
                    return true;
                }
            }
            return false;
        }
    }
}
