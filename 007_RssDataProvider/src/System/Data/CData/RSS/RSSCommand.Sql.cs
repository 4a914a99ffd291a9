namespace System.Data.CData.RSS
{
    using System.Collections.Generic;
    using EvdeFen.Sql;

    public partial class RSSCommand
    {
        /// <summary>
        /// Reads a SELECT of the feed table with the SQL engine: its table, its columns (names or
        /// *) and its LIMIT. The feed is read as it is: a WHERE, ORDER BY, GROUP BY, join,
        /// DISTINCT or computed column is refused.
        /// </summary>
        partial void ParseSelect(ref string table, ref List<string> columns, ref int limit)
        {
            SqlParser parser = SqlParser.Parse(commandText);
            if (parser.failedParseException != null)
            {
                throw new RSSException("Invalid query: " + parser.failedParseException.Message, parser.failedParseException);
            }
            SqlQueryStatement select = parser.GetSelect();
            if (select == null)
            {
                throw new NotSupportedException("The feed is read-only: only SELECT statements are supported.");
            }
            if (select.IsJoinQuery() || select.GetCriteria() != null || select.IsDistinct()
                || (select.GetOrderBy() != null && select.GetOrderBy().Size() > 0)
                || (select.GetGroupBy() != null && select.GetGroupBy().Size() > 0)
                || select.GetOffset() > 0)
            {
                throw new NotSupportedException("Only SELECT columns FROM the feed table [LIMIT n] is supported.");
            }
            table = select.GetTableName();
            limit = select.GetLimit();
            List<string> names = new List<string>();
            foreach (SqlColumn column in select.GetColumns())
            {
                if (column is SqlWildcardColumn)
                {
                    return;
                }
                if (!(column is SqlGeneralColumn) || column.GetValueExpr() != null || column.HasAlias())
                {
                    throw new NotSupportedException("Only column names and * can be selected.");
                }
                names.Add(column.GetColumnName());
            }
            columns = names;
        }
    }
}
