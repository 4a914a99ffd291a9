using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.CData.SharePoint;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// A SOAP list of bins (Bay A holds Nut and Bolt): a function the data access would evaluate is refused.
    /// </summary>
    public class PseudoColumnTests
    {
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
        public void AFunctionTheDataAccessWouldEvaluateIsRefused()
        {
            using (LocalSharePointServer server = BinsServer())
            using (SharePointConnection connection = new SharePointConnection("URL=" + server.Url + ";"))
            {
                const string refusal = "The expression LOWER([Bay]) is not evaluated in memory.";
                Assert.Equal(refusal, Assert.ThrowsAny<Exception>(() => PublicClassTests.Rows(connection, "SELECT Title FROM [Bins] WHERE LOWER(Bay) = 'a'")).Message);
                Assert.Equal(refusal, Assert.ThrowsAny<Exception>(() => PublicClassTests.Change(connection, "UPDATE [Bins] SET Qty = 0 WHERE LOWER(Bay) = 'a'")).Message);
                Assert.Equal(refusal, Assert.ThrowsAny<Exception>(() => PublicClassTests.Change(connection, "DELETE FROM [Bins] WHERE Qty > 1 AND LOWER(Bay) = 'a'")).Message);
                Assert.Equal(new[] { "5", "1", "7", "2" }, server.Lists["Bins"].Select(r => r["Qty"]));
            }
        }
    }
}
