/*
 * Tests of SqlMemoryQuery, which reads each table of a SELECT through the ProxyIDataAccess chain
 * it wraps and then works out joins, grouping, aggregates, HAVING, DISTINCT, computed columns,
 * ordering and paging in memory. Run passes the parameter @kind as Office and collects the
 * result's column aliases and rows.
 */
using System.Collections.Generic;
using System.Linq;
using EvdeFen.Sql;
using Xunit;

namespace EvdeFen.Sql.Tests
{
    /// <summary>The in-memory rest of a SELECT over the rows a provider's chain gives for each table.</summary>
    public class MemoryQueryTests
    {
        /// <summary>The chain: the tables Items and Owners as SELECT * gives them (it applies no WHERE), and the statements that reached it.</summary>
        private sealed class Tables : ProxyIDataAccess
        {
            /// <summary>
            /// The original text of each statement the chain receives, in order, showing what was
            /// pushed down to a table.
            /// </summary>
            public readonly List<string> Queries = new List<string>();

            public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection commandParameters, int behavior)
            {
                Queries.Add(sqlQuery.GetQuery().GetOriginal());
                // Only the exact name Owners gets the owner rows; any other table gets the Items
                // rows.
                if (sqlQuery.GetQuery().GetSelect().GetTableName() == "Owners")
                {
                    return new MemoryResultSet(new[] { new ColumnInfo("Id", ColumnInfo.DATA_TYPE_INTEGER, 10), new ColumnInfo("Name", ColumnInfo.DATA_TYPE_VARCHAR, 50) },
                        new List<object[]> { new object[] { 1, "Ann" }, new object[] { 2, "Bob" }, new object[] { 3, "Cid" } });
                }
                // Ink and Bin have no Price and Mug no Owner: the nulls that the aggregate, left
                // join and IS NOT NULL cases rely on.
                return new MemoryResultSet(new[] { new ColumnInfo("Id", ColumnInfo.DATA_TYPE_INTEGER, 10), new ColumnInfo("Name", ColumnInfo.DATA_TYPE_VARCHAR, 50),
                    new ColumnInfo("Owner", ColumnInfo.DATA_TYPE_INTEGER, 10), new ColumnInfo("Price", ColumnInfo.DATA_TYPE_DECIMAL, 10), new ColumnInfo("Kind", ColumnInfo.DATA_TYPE_VARCHAR, 50) },
                    new List<object[]>
                    {
                        new object[] { 1, "Pen", 1, 2.5m, "Office" }, new object[] { 2, "Ink", 1, null, "Office" }, new object[] { 3, "Cup", 2, 4m, "Kitchen" },
                        new object[] { 4, "Mug", null, 6m, "Kitchen" }, new object[] { 5, "Pad", 1, 1.5m, "Office" }, new object[] { 6, "Bin", 3, null, "Misc" },
                    });
            }
        }

        private static List<object[]> Run(string sql, Tables tables, out string[] names)
        {
            QueryParameterCollection parameters = new QueryParameterCollection();
            parameters.Add(new QueryParameter("@kind", ColumnInfo.DATA_TYPE_VARCHAR, "Office"));
            IResultSet result = new SqlMemoryQuery(tables, true, false).ExecuteQuery(new SQLQuery(SqlParser.Parse(sql), 1), parameters, 0);
            // An expression with no alias is named by its printed form, such as AVG([Price]).
            names = result.GetMetadata().Select(c => c.GetColumnAlias()).ToArray();
            List<object[]> rows = new List<object[]>();
            while (result.Next())
                rows.Add(Enumerable.Range(0, result.GetColumnCount()).Select(i => result.GetValue(i)).ToArray());
            return rows;
        }

        private static List<object[]> Run(string sql)
        {
            string[] names;
            return Run(sql, new Tables(), out names);
        }

        [Fact]
        public void AggregatesLeaveOutNullsHavingFiltersGroupsAndOrderByTakesAnAlias()
        {
            string[] names;
            List<object[]> rows = Run("SELECT Kind, COUNT(*) AS n, COUNT(Price) AS priced, SUM(Price) AS total, AVG(Price), MIN(Name) AS first FROM Items GROUP BY Kind HAVING COUNT(*) > 1 ORDER BY total DESC", new Tables(), out names);
            Assert.Equal(new[] { "Kind", "n", "priced", "total", "AVG([Price])", "first" }, names);
            // Kitchen has Cup 4 and Mug 6: 2 rows, total 10, average 5. Office has Pen 2.5, Ink
            // with no price and Pad 1.5: 3 rows but 2 priced, total 4 and average 4 / 2 = 2, as
            // the null is left out; MIN(Name) is Ink. Misc has one row and fails the HAVING.
            Assert.Equal(new object[] { "Kitchen", 2, 2, 10m, 5m, "Cup" }, rows[0]);
            Assert.Equal(new object[] { "Office", 3, 2, 4m, 2m, "Ink" }, rows[1]);
            Assert.Equal(2, rows.Count);

            // No group: one row of all rows, also when none is left; SUM of no value is NULL.
            Assert.Equal(new object[] { 0, null, null }, Assert.Single(Run("SELECT COUNT(*), SUM(Price), MAX(Name) FROM Items WHERE Id > 100")));
            // The Office rows all have Owner 1, so the distinct count is 1, and SUM adds 2.5 and
            // 1.5, skipping Ink's null.
            Assert.Equal(new object[] { 1, 4m }, Assert.Single(Run("SELECT COUNT(DISTINCT Owner), SUM(Price) FROM Items WHERE Kind = @kind")));
            // With GROUP BY, no rows give no groups and so no row at all.
            Assert.Empty(Run("SELECT Kind, COUNT(*) FROM Items WHERE Id > 100 GROUP BY Kind"));
        }

        [Fact]
        public void JoinsReadEachTableWholeAndALeftJoinKeepsARowWithoutAMatch()
        {
            Tables tables = new Tables();
            string[] names;
            List<object[]> rows = Run("SELECT i.Name, o.Name AS OwnerName FROM Items i LEFT JOIN Owners o ON i.Owner = o.Id WHERE i.Kind <> 'Office' ORDER BY i.Id", tables, out names);
            Assert.Equal(new[] { "Name", "OwnerName" }, names);
            // Without Office, Cup, Mug and Bin remain; Mug's null Owner matches no owner, so its
            // OwnerName is null.
            Assert.Equal(new[] { new object[] { "Cup", "Bob" }, new object[] { "Mug", null }, new object[] { "Bin", "Cid" } }, rows);
            // With a join, each table is read as SELECT * under its alias and the WHERE stays in
            // memory.
            Assert.Equal(new[] { "SELECT * FROM [Items] AS [i]", "SELECT * FROM [Owners] AS [o]" }, tables.Queries);

            // The inner join drops Mug: Ann owns Pen, Ink and Pad, Bob owns Cup and Cid owns Bin.
            Assert.Equal(new[] { new object[] { "Ann", 3 }, new object[] { "Bob", 1 }, new object[] { "Cid", 1 } },
                Run("SELECT o.Name, COUNT(*) FROM Items i JOIN Owners o ON i.Owner = o.Id GROUP BY o.Name ORDER BY o.Name"));
            // Three owners paired with three give 9 rows, less the 3 where both ids agree.
            Assert.Equal(6, Run("SELECT o.* FROM Owners o, Owners p WHERE o.Id <> p.Id").Count);
        }

        [Fact]
        public void ASingleTableSendsItsWhereAlongAndDistinctExpressionsAndPagingApplyHere()
        {
            Tables tables = new Tables();
            string[] names;
            List<object[]> rows = Run("SELECT Name, Price * 2 AS Twice FROM Items WHERE Price IS NOT NULL ORDER BY Twice DESC LIMIT 2 OFFSET 1", tables, out names);
            // With one table the WHERE goes to the chain as part of the statement.
            Assert.Equal(new[] { "SELECT * FROM [Items] WHERE [Price] IS NOT NULL" }, tables.Queries);
            Assert.Equal(new[] { "Name", "Twice" }, names);
            // Twice is 12 for Mug, 8 for Cup, 5 for Pen and 3 for Pad; OFFSET 1 skips Mug and
            // LIMIT 2 keeps Cup and Pen.
            Assert.Equal(new[] { new object[] { "Cup", 8m }, new object[] { "Pen", 5m } }, rows);

            Assert.Equal(new[] { new object[] { "Kitchen" }, new object[] { "Misc" }, new object[] { "Office" } }, Run("SELECT DISTINCT Kind FROM Items ORDER BY 1"));
            // Mug drops out for its null Owner, leaving three distinct pairs sorted by descending
            // Kind.
            Assert.Equal(new[] { new object[] { 1, "Office" }, new object[] { 3, "Misc" }, new object[] { 2, "Kitchen" } }, Run("SELECT DISTINCT Owner, Kind FROM Items WHERE Owner IS NOT NULL ORDER BY Kind DESC"));
        }

        /// <summary>A sub-query in the WHERE is refused, as it is not evaluated here, before its WHERE is sent along to a table.</summary>
        [Fact]
        public void ASubQueryInTheWhereIsRefusedBeforeATableIsRead()
        {
            Tables tables = new Tables();
            string[] names;
            System.NotSupportedException refused = Assert.Throws<System.NotSupportedException>(() => Run("SELECT Name FROM Items WHERE Kind = 'Office' AND Owner IN (SELECT Id FROM Owners WHERE Name = 'Ann')", tables, out names));
            Assert.Equal("The sub-query (SELECT [Id] FROM [Owners] WHERE [Name] = 'Ann') is not evaluated in memory.", refused.Message);
            Assert.Empty(tables.Queries);
        }
    }
}
