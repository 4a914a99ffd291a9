/*
 * Checks which OData $filter the REST schema sends against a five-item Shelf list served by
 * LocalSharePointServer. It also checks that any part of the WHERE the filter cannot carry is
 * still applied to the items that come back. One test sends the Filter pseudo column's text as the
 * filter itself, one sends a LIKE holding an apostrophe, and one sends NOT. Each test reads
 * server.Requests.Last() right after a statement to see the query that statement sent.
 */
using System.Collections.Generic;
using System.Data.CData.SharePoint;
using System.Linq;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>The $filter Schema=REST sends, on a shelf whose Pin has no Weight: the Filter pseudo column with the rest of the WHERE, and NOT.</summary>
    public class RestFilterTests
    {
        /// <summary>
        /// Each row string splits into ID, Title, Aisle, Weight and Stock. A "-" drops that field,
        /// so item 4, Pin, has no Weight key at all. The field list gives Weight the Number type
        /// and Stock the Integer type.
        /// </summary>
        private static LocalSharePointServer ShelfServer()
        {
            LocalSharePointServer server = new LocalSharePointServer();
            server.Lists["Shelf"] = new[] { "1 Bolt A 2.5 4", "2 Nut A 7 9", "3 Gear B 8 6", "4 Pin A - 7", "5 Cog B 1 2" }.Select(r => r.Split(' '))
                .Select(r => new Dictionary<string, string> { { "ID", r[0] }, { "Title", r[1] }, { "Aisle", r[2] }, { "Weight", r[3] }, { "Stock", r[4] } }.Where(f => f.Value != "-").ToDictionary(f => f.Key, f => f.Value)).ToList();
            server.Fields["Shelf"] = new[] { "ID Counter", "Title Text", "Aisle Text", "Weight Number", "Stock Integer" }
                .Select(f => new Dictionary<string, string> { { "Name", f.Split(' ')[0] }, { "DisplayName", f.Split(' ')[0] }, { "Type", f.Split(' ')[1] } }).ToList();
            return server;
        }

        [Fact]
        public void TheFilterPseudoColumnIsTheFilterSentAndTheRestOfTheWhereStillApplies()
        {
            using (LocalSharePointServer server = ShelfServer())
            using (SharePointConnection connection = new SharePointConnection("Schema=REST;URL=" + server.Url + ";OAuth Access Token=tok;PseudoColumns=*=*;"))
            {
                // The doubled quotes in the SQL literal become single ones, so the $filter is
                // exactly Aisle eq 'A'. Stock > 4 is not sent but is applied to aisle A's items,
                // Bolt 4, Nut 9 and Pin 7, which leaves Nut and Pin.
                Assert.Equal(new[] { "Nut", "Pin" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Shelf] WHERE Filter = 'Aisle eq ''A''' AND Stock > 4"));
                Assert.Equal("?$filter=Aisle eq 'A'", server.Requests.Last().Query);
                // Pin has no Weight, so Weight * 1 > 2 keeps only Bolt (2.5) and Nut (7).
                Assert.Equal(new[] { "Bolt", "Nut" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Shelf] WHERE Filter = 'Aisle eq ''A''' AND Weight * 1 > 2"));
                Assert.Equal(2, PublicClassTests.Change(connection, "UPDATE [Shelf] SET Stock = 0 WHERE Stock > 4 AND Filter = 'Aisle eq ''A'''"));
                // Only Nut and Pin, the two rows the UPDATE counted, drop to 0; the others keep 4,
                // 6 and 2.
                Assert.Equal(new[] { "4", "0", "6", "0", "2" }, server.Lists["Shelf"].Select(r => r["Stock"]));
            }
        }

        [Fact]
        public void ALikeWithAnApostropheSendsTheQuoteDoubled()
        {
            using (LocalSharePointServer server = ShelfServer())
            using (SharePointConnection connection = new SharePointConnection("Schema=REST;URL=" + server.Url + ";OAuth Access Token=tok;"))
            {
                // A LIKE pattern with no wildcard goes out as eq, and the apostrophe is doubled
                // inside the OData string literal.
                Assert.Empty(PublicClassTests.Rows(connection, "SELECT Title FROM [Shelf] WHERE Title LIKE 'O''Neil'"));
                Assert.Equal("?$select=Title,Id&$filter=Title eq 'O''Neil'", server.Requests.Last().Query);
            }
        }

        [Fact]
        public void NotSendsItsConditionInParentheses()
        {
            using (LocalSharePointServer server = ShelfServer())
            using (SharePointConnection connection = new SharePointConnection("Schema=REST;URL=" + server.Url + ";OAuth Access Token=tok;"))
            {
                // Weight > 6 holds for Nut (7) and Gear (8). Of the rest, Pin, which has no
                // Weight, is not returned either.
                Assert.Equal(new[] { "Bolt", "Cog" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Shelf] WHERE NOT (Weight > 6)"));
                // The Number field's literal carries a d suffix, while the Integer literal for
                // Stock below has none.
                Assert.Equal("?$select=Title,Id&$filter=not (Weight gt 6d)", server.Requests.Last().Query);
                // Aisle A with Stock above 5 matches Nut (9) and Pin (7), so NOT leaves the other
                // three in list order.
                Assert.Equal(new[] { "Bolt", "Gear", "Cog" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Shelf] WHERE NOT (Aisle = 'A' AND Stock > 5)"));
                Assert.Equal("?$select=Title,Id&$filter=not (Aisle eq 'A' and Stock gt 5)", server.Requests.Last().Query);
            }
        }
    }
}
