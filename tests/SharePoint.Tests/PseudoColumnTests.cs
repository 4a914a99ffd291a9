/*
 * Exercises the pseudo columns of a SOAP list and the refusal of WHERE functions that would need
 * in-memory evaluation. A shared factory builds a four-item Bins list in two bays; each test opens
 * connections on it and reads the request bodies the server logged. With PseudoColumns=*=* the
 * CAMLQuery, QueryOptions and ViewId inputs are accepted as columns and go into the GetListItems
 * request, while other WHERE terms still filter the items; without that setting they are unknown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.CData.SharePoint;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// A SOAP list of bins (Bay A holds Nut and Bolt): with PseudoColumns=*=* the list has the
    /// inputs of GetListItems (CAMLQuery, QueryOptions, ViewId), which the request carries while
    /// the rest of the WHERE applies to the items; a function the data access would evaluate is refused.
    /// </summary>
    public class PseudoColumnTests
    {
        /// <summary>
        /// Items are "ID Title Bay Qty": bay A holds Nut (5) and Bolt (1), bay B holds Pin (7) and
        /// Cap (2), which the assertions' expected values follow from.
        /// </summary>
        private static LocalSharePointServer BinsServer()
        {
            LocalSharePointServer server = new LocalSharePointServer();
            server.Lists["Bins"] = new[] { "1 Nut A 5", "2 Bolt A 1", "3 Pin B 7", "4 Cap B 2" }.Select(r => r.Split(' '))
                .Select(r => new Dictionary<string, string> { { "ID", r[0] }, { "Title", r[1] }, { "Bay", r[2] }, { "Qty", r[3] } }).ToList();
            server.Fields["Bins"] = new[] { "ID Counter", "Title Text", "Bay Text", "Qty Integer" }
                .Select(f => new Dictionary<string, string> { { "Name", f.Split(' ')[0] }, { "DisplayName", f.Split(' ')[0] }, { "Type", f.Split(' ')[1] } }).ToList();
            return server;
        }

        [Fact]
        public void ThePseudoColumnsAreListedAndSentInGetListItems()
        {
            // A CAML query selecting bay B, sent verbatim as a pseudo column value.
            const string bayB = "<Query><Where><Eq><FieldRef Name=\"Bay\"/><Value Type=\"Text\">B</Value></Eq></Where></Query>";
            using (LocalSharePointServer server = BinsServer())
            using (SharePointConnection plain = new SharePointConnection("URL=" + server.Url + ";"))
            using (SharePointConnection connection = new SharePointConnection("PseudoColumns=*=*;URL=" + server.Url + ";"))
            {
                // Without PseudoColumns the same column name is not part of the list, so the
                // statement fails on it.
                Assert.Equal("The CAMLQuery column is not found.", Assert.ThrowsAny<Exception>(() => PublicClassTests.Rows(plain, "SELECT Title FROM [Bins] WHERE CAMLQuery = ''")).Message);
                // The four real columns come first; Skip(4) leaves just the three pseudo columns
                // in this order.
                Assert.Equal(new[] { "CAMLQuery", "QueryOptions", "ViewId" }, PublicClassTests.Rows(connection, "SELECT ColumnName FROM sys_tablecolumns WHERE TableName = 'Bins'").Skip(4));
                // The CAML picks bay B (Pin 7, Cap 2) and Qty > 2 then keeps only Pin, since Cap's
                // 2 is not greater than 2.
                Assert.Equal(new[] { "Pin" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Bins] WHERE CAMLQuery = '" + bayB + "' AND Qty > 2"));
                Assert.Contains("<query>" + bayB + "</query>", server.Requests.Last().Body);
                // QueryOptions and ViewId are both request inputs, and Bay = 'A' is the only real
                // filter, giving Nut and Bolt.
                Assert.Equal(new[] { "Nut", "Bolt" }, PublicClassTests.Rows(connection, "SELECT Title FROM [Bins] WHERE QueryOptions = '<QueryOptions><ViewAttributes Scope=\"Recursive\"/></QueryOptions>' AND ViewId = '{V1}' AND Bay = 'A'"));
                string body = server.Requests.Last().Body;
                Assert.Contains("<viewName>{V1}</viewName>", body);
                Assert.Contains("<queryOptions><QueryOptions><ViewAttributes Scope=\"Recursive\"/></QueryOptions></queryOptions>", body);
                // The Bay condition is turned into CAML by the provider, using single quotes and a
                // lower-case type, unlike the double-quoted text passed in as CAMLQuery.
                Assert.Contains("<query><Query><Where><Eq><FieldRef Name='Bay'/><Value Type='text'>A</Value></Eq></Where></Query></query>", body);
                // The update reuses the same CAML and extra filter, so only Pin's Qty changes,
                // giving 5, 1, 0, 2 below.
                Assert.Equal(1, PublicClassTests.Change(connection, "UPDATE [Bins] SET Qty = 0 WHERE CAMLQuery = '" + bayB + "' AND Qty > 2"));
                Assert.Equal(new[] { "5", "1", "0", "2" }, server.Lists["Bins"].Select(r => r["Qty"]));
            }
        }

        [Fact]
        public void AFunctionTheDataAccessWouldEvaluateIsRefused()
        {
            using (LocalSharePointServer server = BinsServer())
            using (SharePointConnection connection = new SharePointConnection("URL=" + server.Url + ";"))
            {
                // The same refusal must come from SELECT, UPDATE and DELETE, including when LOWER
                // is only one side of an AND.
                const string refusal = "The expression LOWER([Bay]) is not evaluated in memory.";
                Assert.Equal(refusal, Assert.ThrowsAny<Exception>(() => PublicClassTests.Rows(connection, "SELECT Title FROM [Bins] WHERE LOWER(Bay) = 'a'")).Message);
                Assert.Equal(refusal, Assert.ThrowsAny<Exception>(() => PublicClassTests.Change(connection, "UPDATE [Bins] SET Qty = 0 WHERE LOWER(Bay) = 'a'")).Message);
                Assert.Equal(refusal, Assert.ThrowsAny<Exception>(() => PublicClassTests.Change(connection, "DELETE FROM [Bins] WHERE Qty > 1 AND LOWER(Bay) = 'a'")).Message);
                // Quantities unchanged from the factory prove no refused statement wrote anything.
                Assert.Equal(new[] { "5", "1", "7", "2" }, server.Lists["Bins"].Select(r => r["Qty"]));
            }
        }
    }
}
