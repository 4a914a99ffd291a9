/*
 * Runs each query twice against the same local service, once over SOAP (no prefix) and once with
 * Schema=REST and an access token, and checks the rows or the error together with what reached the
 * server. The expected titles follow from three-valued logic, in which any comparison on Fern's
 * missing Price is unknown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.CData.SharePoint;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// The part of a WHERE that the CAML (SOAP) or the $filter (Schema=REST) leaves to the data
    /// access, on a list of plants whose Fern has no Price: a column the list lacks is refused
    /// before any item is read, and a NULL compared is unknown, so that NOT does not take it.
    /// </summary>
    public class EvaluatedWhereTests
    {
        /// <summary>
        /// Fern has no Price entry at all, so both the server's CAML and $filter evaluators treat
        /// it as missing. Any column outside ID, Title, Price and Qty is unknown to the list.
        /// </summary>
        private static LocalSharePointServer PlantsServer()
        {
            LocalSharePointServer server = new LocalSharePointServer();
            server.Lists["Plants"] = new List<Dictionary<string, string>> {
                new Dictionary<string, string> { { "ID", "1" }, { "Title", "Rose" }, { "Price", "5" }, { "Qty", "3" } },
                new Dictionary<string, string> { { "ID", "2" }, { "Title", "Fern" }, { "Qty", "4" } },
                new Dictionary<string, string> { { "ID", "3" }, { "Title", "Sage" }, { "Price", "9" }, { "Qty", "1" } } };
            // Each "Name Type" pair becomes one field with that name as Name and DisplayName; for
            // example, "Price Number" gives Name Price and Type Number.
            server.Fields["Plants"] = new[] { "ID Counter", "Title Text", "Price Number", "Qty Integer" }
                .Select(f => new Dictionary<string, string> { { "Name", f.Split(' ')[0] }, { "DisplayName", f.Split(' ')[0] }, { "Type", f.Split(' ')[1] } }).ToList();
            return server;
        }

        [Theory]
        [InlineData("")]
        [InlineData("Schema=REST;OAuth Access Token=tok;")]
        public void AColumnTheListLacksIsRefusedBeforeAnyItemIsReadOrChanged(string schema)
        {
            using (LocalSharePointServer server = PlantsServer())
            using (SharePointConnection connection = new SharePointConnection(schema + "URL=" + server.Url + ";"))
            {
                Assert.Equal("The Colour column is not found.", Assert.ThrowsAny<Exception>(() => PublicClassTests.Change(connection, "UPDATE [Plants] SET Qty = 7 WHERE NOT (Colour = 'red')")).Message);
                // The unknown column still has to be caught when it sits inside NOT, inside an OR,
                // next to a condition (Qty > 100) that matches no row on its own.
                Assert.Equal("The Colur column is not found.", Assert.ThrowsAny<Exception>(() => PublicClassTests.Change(connection, "DELETE FROM [Plants] WHERE Qty > 100 OR NOT (Colur * 1 = 5)")).Message);
                Assert.Equal("The Colour column is not found.", Assert.ThrowsAny<Exception>(() => PublicClassTests.Rows(connection, "SELECT * FROM [Plants] WHERE Colour = 'red'")).Message);
                // No request may ask for items. REST item paths contain /Items, and the SOAP item
                // calls have SOAPActions ending in ListItems.
                Assert.DoesNotContain(server.Requests, r => r.Path.Contains("/Items") || (r.SoapAction ?? "").EndsWith("ListItems"));
                // The quantities are unchanged, so the refused UPDATE wrote nothing.
                Assert.Equal(new[] { "3", "4", "1" }, server.Lists["Plants"].Select(r => r["Qty"]));
            }
        }

        [Theory]
        [InlineData("")]
        [InlineData("Schema=REST;OAuth Access Token=tok;")]
        public void ANullComparedIsUnknownSoNotDoesNotTakeIt(string schema)
        {
            using (LocalSharePointServer server = PlantsServer())
            using (SharePointConnection connection = new SharePointConnection(schema + "URL=" + server.Url + ";"))
            {
                // Rose gives 15 > 20, which is false, so NOT takes it. Sage gives 27 > 20, which
                // is true, so NOT drops it. Fern's comparison is unknown, and NOT of unknown stays
                // unknown.
                Assert.Equal(new[] { "Rose" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Plants] WHERE NOT (Price * 3 > 20)"));
                Assert.Equal(new[] { "Rose" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Plants] WHERE NOT (Price * 3 > 20 AND Qty > 0)"));
                // Fern comes back through the OR, because unknown OR (4 = 4) is true.
                Assert.Equal(new[] { "Rose", "Fern" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Plants] WHERE NOT (Price * 3 > 20) OR Qty * 1 = 4"));
                Assert.Equal(new[] { "Fern" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Plants] WHERE Price * 1 IS NULL"));
            }
        }
    }
}
