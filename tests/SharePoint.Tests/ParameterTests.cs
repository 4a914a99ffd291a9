/*
 * Runs parameterised statements against a local list server on both the default SOAP path and the
 * REST schema, and checks that parameter values reach the items and that a missing parameter stops
 * the statement. Each case builds a SharePointCommand only to collect its parameters through
 * DeriveParameters, then runs the statement the provider makes on the opened connection's
 * settings. The server's list, field definitions and request log are the shared state the
 * assertions read.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.CData.SharePoint;
using System.Linq;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// The parameters (@name) of a statement take the values the command hands over (its
    /// DeriveParameters) before any request, on SOAP and on Schema=REST; one the command does not
    /// give is refused before any item is read or changed.
    /// </summary>
    public class ParameterTests
    {
        /// <summary>
        /// The empty string runs the default SOAP access; the second case adds Schema=REST with an
        /// access token, and the same statements must behave alike on both.
        /// </summary>
        [Theory]
        [InlineData("")]
        [InlineData("Schema=REST;OAuth Access Token=tok;")]
        public void AParameterisedUpdateChangesTheItemGivenAndAParameterNotGivenIsRefused(string schema)
        {
            using (LocalSharePointServer server = new LocalSharePointServer())
            using (SharePointConnection connection = new SharePointConnection(schema + "URL=" + server.Url + ";"))
            {
                // Two items differ only in values, so a WHERE on Title picks exactly one of them.
                server.Lists["Shelf"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "ID", "1" }, { "Title", "Bolt" }, { "Stock", "10" }, { "Weight", "1.5" } },
                    new Dictionary<string, string> { { "ID", "2" }, { "Title", "Nut" }, { "Stock", "20" }, { "Weight", "0.5" } } };
                // Each entry is "Name Type", split on the space into the field's name, display
                // name and type; Made is declared but no item holds it until the update.
                server.Fields["Shelf"] = new[] { "ID Counter", "Title Text", "Stock Integer", "Weight Number", "Made DateTime" }
                    .Select(f => new Dictionary<string, string> { { "Name", f.Split(' ')[0] }, { "DisplayName", f.Split(' ')[0] }, { "Type", f.Split(' ')[1] } }).ToList();
                connection.Open();
                // Returns rows affected; the command exists only so its Parameters feed
                // DeriveParameters, and the statement itself is built from the connection settings
                // and the SQL text.
                Func<string, SharePointParameter[], int> change = (sql, parameters) =>
                {
                    SharePointCommand command = new SharePointCommand(sql, connection);
                    foreach (SharePointParameter parameter in parameters) command.Parameters.Add(parameter);
                    SharePointConnection2 data = connection.GetConnectionSettings();
                    return data.CreateProviderInfo().GetStatement(data, (int)CommandType.Text, sql).Execute(command.DeriveParameters()).GetRowsAffected();
                };
                // A number, a NULL, a date and the WHERE's text, each from a parameter.
                Assert.Equal(1, change("UPDATE [Shelf] SET Stock = @n, Weight = @w, Made = @d WHERE Title = @t", new[] {
                    new SharePointParameter("@n", 7), new SharePointParameter("@w", DBNull.Value), new SharePointParameter("@d", new DateTime(2024, 6, 1, 12, 0, 0)), new SharePointParameter("@t", "Nut") }));
                // Only the Nut item changed: Stock 20 became 7 and Weight 0.5 became empty from
                // DBNull, while Bolt keeps "10 1.5".
                Assert.Equal(new[] { "10 1.5", "7 " }, server.Lists["Shelf"].Select(r => r["Stock"] + " " + r["Weight"]));
                // Only the date part of the DateTime parameter is checked, so the time formatting
                // of the stored value does not matter.
                Assert.StartsWith("2024-06-01", server.Lists["Shelf"][1]["Made"]);

                // The request count before the bad statement lets the test prove nothing was sent
                // for it.
                int requests = server.Requests.Count;
                Assert.Equal("Unable to bind the parameter: @k.", Assert.ThrowsAny<Exception>(() => change("DELETE FROM [Shelf] WHERE ID = @k", new SharePointParameter[0])).Message);
                // An unchanged count shows the unbound @k is refused before any request, and the
                // item count of two shows nothing was deleted.
                Assert.Equal(requests, server.Requests.Count);
                Assert.Equal(2, server.Lists["Shelf"].Count);
            }
        }
    }
}
