/*
 * Splits a SELECT on the Pages table into one query per Id value found in its criteria. Any other
 * statement, a Pages query without criteria, or one that yields no ids produces null, and
 * SplitQuery returns that null as is.
 */
using EvdeFen.Sql;
using System;

namespace FacebookConnector
{
    internal class PageQueryRewriter : IQuerySlicer
    {
        public SQLQuery[] SplitQuery(ConnectionSession connection, SQLQuery sqlQuery)
        {
            SQLQuery[] queries = BuildPageQueries(sqlQuery);
            return queries;
        }
        private SQLQuery[] BuildPageQueries(SQLQuery sqlQuery)
        {
            SQLQuery[] queries = null;
            SqlParser query = sqlQuery.GetQuery();
            if (query.GetStatementType() == StatementType.SELECT)
            {
                string tableName = sqlQuery.GetQuery().GetStatement().GetTableName();
                if (Strings.EqualsIgnoreCase(tableName, "Pages"))
                {
                    SqlQueryStatement select = sqlQuery.GetQuery().GetSelect();
                    if (select.GetCriteria() != null)
                    {
                        ItemList<string> ids = new ItemList<string>();
                        DataTypeConverter.y(select.GetCriteria(), ids, "Id");
                        if (ids.H() > 0)
                        {
                            queries = new SQLQuery[ids.H()];
                            for (int i = 0; i < ids.H(); i++)
                            {
                                // The caller's table-name casing is kept, the select list becomes
                                // *, and each id is quoted as an SQL string literal.
                                queries[i] = new SQLQuery(SqlParser.Parse("SELECT * FROM " + tableName + " WHERE Id='" + EscapeLiteral(ids.RK(i)) + "'"), 1);
                            }
                        }
                    }
                }
            }

            SQLQuery[] result = queries;
            return result;
        }
        /// <summary>
        /// Doubles single quotes, so an id a'b becomes a''b inside the literal; null stays null.
        /// </summary>
        private static string EscapeLiteral(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
