/*
 * Exercises Schema=REST end to end against LocalSharePointServer's Tasks site. The asserted
 * results show items 1 and 2 titled Write and item 3 titled Read, with item 1 below 0.6 complete
 * and items 2 and 3 at 0.9. Each test opens a connection with an OAuth access token and runs SQL
 * through the PublicClassTests helpers. It then inspects server.Requests.Last() for the method,
 * path, query and headers sent, and server.Lists for the items afterwards. The tests cover what
 * the OData query carries, what is left to in-memory evaluation, writes by item Id, the list
 * catalog, procedures and errors.
 */
using System;
using System.Collections.Generic;
using System.Data.CData.SharePoint;
using System.Linq;
using EvdeFen.Sql;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// Schema=REST, behind the licence check as the other tests: the connection takes the REST
    /// schema's options, and its statements run the operations the REST catalog's scripts name over
    /// the site's _api OData service, with the connection's OAuth access token.
    /// </summary>
    public class RestSchemaTests
    {
        private static string RestConnectionString(LocalSharePointServer server)
        {
            // Without a Schema option the connection string selects the SOAP path, as the first
            // test's second connection does.
            return "Schema=REST;URL=" + server.Url + ";OAuth Access Token=tok;";
        }

        /// <summary>
        /// The Tasks list is addressed through its GUID under the site's _api/Web path, and a
        /// single item by appending its Id in parentheses.
        /// </summary>
        private const string TasksItems = "/sites/test/_api/Web/Lists(guid'00000001-0000-0000-0000-000000000000')/Items";

        [Fact]
        public void TheRestSchemaTakesItsOwnQueryEvaluation()
        {
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            using (SharePointConnection rest = new SharePointConnection(RestConnectionString(server)))
            using (SharePointConnection soap = new SharePointConnection("URL=" + server.Url + ";"))
            {
                rest.Open();
                soap.Open();
                Assert.Equal(typeof(CountFormulaAwareEvaluator), rest.GetConnectionSettings().GetDbOption(DbOptions.QueryEvaluation));
                // The same server under the default schema gives a different evaluator, so the
                // option follows from Schema=REST and not from the site.
                Assert.NotEqual(typeof(CountFormulaAwareEvaluator), soap.GetConnectionSettings().GetDbOption(DbOptions.QueryEvaluation));
            }
        }

        [Fact]
        public void SelectOnAListSendsTheODataQueryOfItsWhereAndReadsTheItems()
        {
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            using (SharePointConnection connection = new SharePointConnection(RestConnectionString(server)))
            using (SharePointDataReader reader = PublicClassTests.Run(connection, "SELECT TOP 5 Title, PercentComplete FROM [Tasks] WHERE Title = 'Write' AND PercentComplete > 0.6"))
            {
                LocalSharePointServer.Request request = server.Requests.Last();
                Assert.Equal(TasksItems, request.Path);
                // Both WHERE conditions fit OData, so they are joined with and. Id is added to the
                // selected columns, the double literal gets a d suffix, and TOP 5 becomes $top=5.
                Assert.Equal("?$select=Title,PercentComplete,Id&$filter=Title eq 'Write' and PercentComplete gt 0.6d&$top=5", request.Query);
                // The connection's access token goes out as a Bearer Authorization header.
                Assert.Equal("Bearer tok", request.Authorization);
                // The reader's first two columns are the selected ones, in their SQL order.
                Assert.Equal(new[] { "Title", "PercentComplete" }, new[] { reader.GetName(0), reader.GetName(1) });
                Assert.True(reader.Read());
                Assert.Equal("Write", reader["Title"]);
                // Only item 2 is titled Write with more than 0.6, so exactly one row comes back.
                Assert.Equal(0.9, reader["PercentComplete"]);
                Assert.False(reader.Read());
            }
        }

        [Fact]
        public void InsertUpdateAndDeleteOnAListSendTheItem()
        {
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            using (SharePointConnection connection = new SharePointConnection(RestConnectionString(server)))
            {
                // The insert is one POST to the Items collection, with the body given as Atom XML
                // properties, each typed by m:type.
                Assert.Equal(1, PublicClassTests.Change(connection, "INSERT INTO [Tasks] (Title, PercentComplete) VALUES ('Plan', 0.25)"));
                LocalSharePointServer.Request insert = server.Requests.Last();
                Assert.Equal("POST " + TasksItems, insert.Method + " " + insert.Path);
                Assert.Contains("<d:Title m:type=\"Edm.String\">Plan</d:Title>", insert.Body);
                // The new item is stored fourth, with the next ID, 4.
                Assert.Equal(new[] { "4", "Plan", "0.25" }, new[] { server.Lists["Tasks"][3]["ID"], server.Lists["Tasks"][3]["Title"], server.Lists["Tasks"][3]["PercentComplete"] });

                // Only the items the WHERE selects change, each by its Id.
                Assert.Equal(2, PublicClassTests.Change(connection, "UPDATE [Tasks] SET PercentComplete = 1 WHERE Title = 'Write'"));
                LocalSharePointServer.Request update = server.Requests.Last();
                // Items 1 and 2 are PATCHed with one request each, and the last request seen is
                // item 2's.
                Assert.Equal("PATCH " + TasksItems + "(2)", update.Method + " " + update.Path);
                Assert.Contains("<d:PercentComplete m:type=\"Edm.Double\">1</d:PercentComplete>", update.Body);
                // Items 1 and 2 now hold 1, while item 3 keeps 0.9 and the inserted item keeps
                // 0.25.
                Assert.Equal(new[] { "1", "1", "0.9", "0.25" }, server.Lists["Tasks"].Select(r => r["PercentComplete"]).ToArray());

                Assert.Equal(1, PublicClassTests.Change(connection, "DELETE FROM [Tasks] WHERE Id = 3"));
                LocalSharePointServer.Request delete = server.Requests.Last();
                // An Id condition deletes one item through DELETE on Items(3).
                Assert.Equal("DELETE " + TasksItems + "(3)", delete.Method + " " + delete.Path);
                Assert.Equal(new[] { "1", "2", "4" }, server.Lists["Tasks"].Select(r => r["ID"]).ToArray());
            }
        }

        [Fact]
        public void AWhereTheFilterCannotCarryIsEvaluatedOnEachItemAndASubQueryIsRefused()
        {
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            using (SharePointConnection connection = new SharePointConnection(RestConnectionString(server)))
            {
                // A product cannot go into the $filter, so the query sent is empty and each item
                // is tested locally. Items 2 and 3 give 9 > 6.
                Assert.Equal(new[] { "2", "3" }, PublicClassTests.Rows(connection, "SELECT Id FROM [Tasks] WHERE PercentComplete * 10 > 6"));
                Assert.Equal("?", server.Requests.Last().Query);
                // LIMIT and OFFSET act after the local filter: of items 2 and 3, skipping one
                // leaves 3.
                Assert.Equal(new[] { "3" }, PublicClassTests.Rows(connection, "SELECT Id FROM [Tasks] WHERE PercentComplete * 10 > 6 LIMIT 1 OFFSET 1"));
                // Only item 1 has PercentComplete * 10 below 6.
                Assert.Equal(1, PublicClassTests.Change(connection, "UPDATE [Tasks] SET PercentComplete = 1 WHERE PercentComplete * 10 < 6"));
                Assert.Equal("The sub-query (SELECT [Title] FROM [Contacts]) is not evaluated in memory.", Assert.Throws<NotSupportedException>(() => PublicClassTests.Change(connection, "UPDATE [Tasks] SET PercentComplete = 0 WHERE Title IN (SELECT Title FROM [Contacts])")).Message);
                // Item 1 holds 1 from the first UPDATE and no value became 0, so the refused
                // UPDATE changed nothing.
                Assert.Equal(new[] { "1", "0.9", "0.9" }, server.Lists["Tasks"].Select(r => r["PercentComplete"]).ToArray());
            }
        }

        [Fact]
        public void AnOrderByTheServiceCannotTakeIsSortedInMemoryBeforeTheLimit()
        {
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            using (SharePointConnection connection = new SharePointConnection(RestConnectionString(server)))
            {
                // An ORDER BY on an expression cannot go to the service, so $top is held back as
                // well. All matching items come back, are sorted by descending ID and are then cut
                // to two: Read 3, Write 2.
                Assert.Equal(new[] { "Read 3", "Write 2" }, PublicClassTests.Rows(connection, "SELECT Title, ID FROM [Tasks] WHERE Title <> 'Plan' ORDER BY 0 - ID LIMIT 2"));
                Assert.DoesNotContain("$top", server.Requests.Last().Query);
                // The descending order is 3, 2, 1, so OFFSET 1 LIMIT 1 picks item 2.
                Assert.Equal(new[] { "Write 2" }, PublicClassTests.Rows(connection, "SELECT Title, ID FROM [Tasks] ORDER BY 0 - ID LIMIT 1 OFFSET 1"));
                // A column's order still goes to the service.
                PublicClassTests.Rows(connection, "SELECT Title FROM [Tasks] ORDER BY Title DESC LIMIT 2");
                // With the sort done by the service, the limit can go along as $top.
                Assert.Equal("?$select=Title,Id&$orderby=Title desc&$top=2", server.Requests.Last().Query);
            }
        }

        [Fact]
        public void SysTablesListsTheListsAndAnUnknownListIsAnError()
        {
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            using (SharePointConnection connection = new SharePointConnection(RestConnectionString(server)))
            {
                using (SharePointDataReader tables = PublicClassTests.Run(connection, "SELECT TableName FROM sys_tables"))
                {
                    List<object> names = new List<object>();
                    while (tables.Read()) names.Add(tables[0]);
                    // The catalog's table names are the site's lists, Contacts and Tasks, in this
                    // order.
                    Assert.Equal(new object[] { "Contacts", "Tasks" }, names);
                }
                Exception error = Assert.ThrowsAny<Exception>(() => PublicClassTests.Run(connection, "SELECT * FROM [Nope]"));
                // Naming a list the site lacks fails with the missing-table message.
                Assert.Equal("The table Nope does not exist.", error.Message);

                connection.TestConnection();
                // TestConnection requests the _api root of the site.
                Assert.Equal("/sites/test/_api/", server.Requests.Last().Path);
            }
        }

        [Fact]
        public void AProcedureRunsTheOperationOfItsOperationName()
        {
            // A unique temp file name keeps runs from colliding, and the file is deleted after the
            // check.
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".txt");
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            using (SharePointConnection connection = new SharePointConnection(RestConnectionString(server)))
            {
                // The document is stored under the library's path, which @Library together with
                // @RemoteFile names.
                server.Files["/Shared Documents/a.txt"] = "hello";
                using (SharePointDataReader reader = PublicClassTests.Run(connection, "EXEC DownloadDocument @File = '" + file + "', @Library = 'Shared Documents', @RemoteFile = 'a.txt'"))
                {
                    Assert.True(reader.Read());
                    // The procedure returns a row whose Result column reports Success, and the
                    // local file then holds the stored content.
                    Assert.Equal("Success", reader["Result"]);
                }
                Assert.Equal("hello", System.IO.File.ReadAllText(file));
                System.IO.File.Delete(file);
                // The OAuth procedures sign in with the embedded client credentials, which are not decoded.
                Assert.Contains("embedded client credentials", Assert.ThrowsAny<Exception>(() => PublicClassTests.Run(connection, "EXEC GetOAuthAccessToken")).Message);
            }
        }

        [Fact]
        public void AnAttachmentOfASubsiteIsDownloadedByItsPathBelowTheSubsite()
        {
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".txt");
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            using (SharePointConnection connection = new SharePointConnection("Schema=REST;URL=" + server.Url + "sub/;OAuth Access Token=tok;"))
            {
                // The stored path lies below the subsite, while @RemoteFile names the attachment
                // from the subsite's own root and in different letter case.
                server.Files["/sites/test/sub/lists/tasks/attachments/1/a.txt"] = "hello";
                using (SharePointDataReader reader = PublicClassTests.Run(connection, "EXEC DownloadAttachment @File = '" + file + "', @RemoteFile = '/Lists/Tasks/Attachments/1/a.txt'"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("Success", reader["Result"]);
                }
                Assert.Equal("hello", System.IO.File.ReadAllText(file));
                System.IO.File.Delete(file);
            }
        }

        [Fact]
        public void ARefusedRequestOfAListsFieldsIsAnError()
        {
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            {
                // The server now accepts only these Basic credentials, and the activity sends the
                // same user with a wrong password.
                server.BasicCredentials = "ann:p@ss";
                BuilderState input = new BuilderState();
                input.PutValue("siteurl", server.Url);
                input.PutValue("user", "ann");
                input.PutValue("password", "wrong");
                input.PutValue("list", "Tasks");
                // ListFieldsActivity takes its site, user, password and list from the
                // BuilderState. The refused request surfaces as an exception whose message
                // contains 401.
                Assert.Contains("401", Assert.ThrowsAny<Exception>(() => new ListFieldsActivity().Execute(new CommandArguments(input))).Message);
            }
        }
    }
}
