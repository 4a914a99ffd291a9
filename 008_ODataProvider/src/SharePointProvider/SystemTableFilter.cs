/*
 * Answers SqlExpressionVisitor hooks according to the table the current select reads. An order
 * spec on a plain column returns true unless the table is Groups, Roles, Users, Lists, Subsites or
 * Documents. An expression returns true unless the table is one of the first five. Joins and
 * functions are never allowed.
 */
namespace SharePointProvider
{
    using EvdeFen.Sql;

    internal class SystemTableFilter : SqlExpressionVisitor
    {
        protected internal override bool IsRestrictedOrderSpec(SqlOrderSpec spec)
        {
            bool matched;
            // An order spec on anything but a plain column returns false whatever the table.
            matched = spec.GetExpr() is SqlGeneralColumn;

            if (!matched)
            {
                return false;
            }

            matched = !IsTableOneOf(new string[] {
                "Groups",
                "Roles",
                "Users",
                "Lists",
                "Subsites",
                "Documents"});

            if (!matched)
            {
                return false;
            }

            return true;
        }

        protected internal override bool IsAllowedJoin(SqlExpression expression)
        {
            return false;
        }

        protected internal override bool IsRestrictedExpression(SqlExpression expression)
        {
            bool matched;
            matched = !IsTableOneOf(new string[] {
                "Groups",
                "Roles",
                "Users",
                "Lists",
                "Subsites"});

            if (!matched)
            {
                return false;
            }

            return true;
        }

        protected internal override bool IsAllowedFunction(SqlExpression expression)
        {
            return false;
        }

        /// <summary>
        /// Returns false when there is no context or select, so in that case every expression
        /// check, and every order spec on a column, returns true.
        /// </summary>
        private bool IsTableOneOf(string[] tableNames)
        {
            bool skip;
            skip = context == null || context.GetQuery().GetSelect() == null;

            if (!skip)
            {
                SqlStatement select;
                select = context.GetQuery().GetSelect();

                string tableName;
                tableName = select.GetTableName();

                for (int i = 0; i < tableNames.Length; i++)
                {
                    string candidate;
                    candidate = tableNames[i];

                    skip = !SplitHelper.Compare2(tableName, candidate);
                    if (!skip)
                    {
                        return true;
                    }
                }
            }

            return false;
        }
    }
}
