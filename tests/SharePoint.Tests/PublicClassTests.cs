/*
 * Drives the provider through its public connection, command, adapter and reader against a local
 * list server, covering licence checks, the list and metadata tables, paged and filtered reads,
 * in-memory grouping and joins, writes, procedures and the site views. Most tests build a Tasks
 * list with TasksServer, open a connection on AddInConnectionString, and go through Run, Rows or
 * Change, which all take the connection's data settings, ask the provider for a Text statement and
 * execute it with no parameters. The server's request log is the shared evidence: tests count
 * requests or read the SOAPAction and body of the last one to see what was sent.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Net;
using System.Data.CData.SharePoint;
using EvdeFen.Sql;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// The add-in's queries through the public classes: they stop at the licence check; behind it,
    /// the statement the command makes runs on the data connection the public connection made from
    /// the add-in's connection string, and its rows come back through the public data reader.
    /// </summary>
    public class PublicClassTests
    {
        /// <summary>
        /// NTLM credentials and the on-premise edition give the connection string the tests share;
        /// callers append further settings, so it must end with a semicolon.
        /// </summary>
        private static string AddInConnectionString(LocalSharePointServer server)
        {
            return "User=ann;Password=pw;Auth Scheme=NTLM;URL=" + server.Url + ";Share Point Edition=SharePoint On-Premise;";
        }

        /// <summary>
        /// Three tasks, two of them titled Write, with PercentComplete 0.5, 0.9 and 0.9; grouping,
        /// filtering and update expectations below follow from these numbers.
        /// </summary>
        internal static LocalSharePointServer TasksServer()
        {
            LocalSharePointServer server = new LocalSharePointServer();
            server.Lists["Tasks"] = new List<Dictionary<string, string>> {
                new Dictionary<string, string> { { "ID", "1" }, { "Title", "Write" }, { "PercentComplete", "0.5" }, { "Created", "2024-01-01 10:00:00" } },
                new Dictionary<string, string> { { "ID", "2" }, { "Title", "Write" }, { "PercentComplete", "0.9" }, { "Created", "2024-01-02 10:00:00" } },
                new Dictionary<string, string> { { "ID", "3" }, { "Title", "Read" }, { "PercentComplete", "0.9" }, { "Created", "2024-01-03 10:00:00" } } };
            // PercentComplete is shown as "% Complete", so SQL uses the display name while
            // requests carry the internal name; ID is a Counter, which makes it the key.
            server.Fields["Tasks"] = new List<Dictionary<string, string>> {
                new Dictionary<string, string> { { "Name", "ID" }, { "DisplayName", "ID" }, { "Type", "Counter" } },
                new Dictionary<string, string> { { "Name", "Title" }, { "DisplayName", "Title" }, { "Type", "Text" }, { "Required", "TRUE" } },
                new Dictionary<string, string> { { "Name", "PercentComplete" }, { "DisplayName", "% Complete" }, { "Type", "Number" } },
                new Dictionary<string, string> { { "Name", "Created" }, { "DisplayName", "Created" }, { "Type", "DateTime" } } };
            // Contacts starts with no items and no field definitions; tests that query it add
            // both.
            server.Lists["Contacts"] = new List<Dictionary<string, string>>();
            return server;
        }

        /// <summary>Runs the text as the command would, on the data connection the public connection opened, and reads it with the public reader.</summary>
        internal static SharePointDataReader Run(SharePointConnection connection, string sql)
        {
            // Opening first is needed because the data settings used below come from the opened
            // connection.
            connection.Open();
            SharePointConnection2 data = connection.GetConnectionSettings();
            StatementExecutor statement = data.CreateProviderInfo().GetStatement(data, (int)CommandType.Text, sql);
            // The reader wraps the executed statement directly and must be opened before Read; the
            // caller owns it and disposes it.
            SharePointDataReader reader = new SharePointDataReader(statement.Execute(new QueryParameterCollection()), "Tasks", 0);
            reader.Open();
            return reader;
        }

        /// <summary>
        /// The licence string set here makes each public entry point fail before any request
        /// reaches the server.
        /// </summary>
        [Fact]
        public void TheAddInsQueriesStopAtTheLicenceCheck()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                // The licence is assigned after construction, before any call that would open the
                // connection.
                connection.RuntimeLicense = "YOUR_RUNTIME_LICENSE";
                SharePointCommand lists = new SharePointCommand("SELECT * FROM Lists", connection);
                Assert.Throws<LicenseException>(() => lists.ExecuteReader());
                SharePointCommand items = new SharePointCommand("SELECT * FROM [Tasks]", connection);
                items.CommandType = CommandType.Text;
                Assert.Throws<LicenseException>(() => new SharePointDataAdapter(items).Fill(new DataTable()));
                // GetSchema wraps the licence failure in a SharePointException, unlike
                // ExecuteReader and Fill, which throw LicenseException itself.
                SharePointException schema = Assert.Throws<SharePointException>(() => connection.GetSchema("Tables"));
                Assert.IsType<LicenseException>(schema.InnerException);
                // No request at all proves the check happens before any network work.
                Assert.Empty(server.Requests);
            }
        }

        /// <summary>
        /// With Cache Metadata the second GetTables is answered from the cache, so one request in
        /// total; without it both listings go to the server, giving two.
        /// </summary>
        [Theory]
        [InlineData(";Cache Metadata=true", 1)]
        [InlineData("", 2)]
        public void ListsAreTablesAndTheMetadataCacheAnswersARepeatedListing(string cacheSetting, int requests)
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server) + cacheSetting))
            {
                connection.Open();
                SharePointConnection2 data = connection.GetConnectionSettings();
                // Each list becomes a table in the server's order, while Lists is offered as the
                // only view.
                Assert.Equal(new[] { "Tasks", "Contacts" }, Array.ConvertAll(data.GetTables(null, null, null), t => t.GetTableName()));
                Assert.Equal("Lists", Assert.Single(data.GetViews(null, null, null)).GetTableName());
                Assert.Equal(2, data.GetTables(null, null, null).Length);
                Assert.Equal(requests, server.Requests.Count);
            }
        }

        /// <summary>
        /// The Lists table is read with a single GetListCollection request to the Lists web
        /// service, with no per-list request.
        /// </summary>
        [Fact]
        public void SelectFromListsSendsGetListCollectionAndReadsTheLists()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            using (SharePointDataReader reader = Run(connection, "SELECT * FROM Lists"))
            {
                Assert.True(reader.Read());
                Assert.Equal("Tasks", reader["Title"]);
                // ItemCount is a number and Created a DateTime, so the reader converts the
                // server's text values.
                Assert.Equal(3, reader["ItemCount"]);
                Assert.Equal(new DateTime(2024, 1, 1, 10, 0, 0), reader["Created"]);
                Assert.True(reader.Read());
                Assert.Equal("Contacts", reader["Title"]);
                Assert.False(reader.Read());
                LocalSharePointServer.Request request = Assert.Single(server.Requests);
                Assert.Equal("/sites/test/_vti_bin/Lists.asmx", request.Path);
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/GetListCollection", request.SoapAction);
            }
        }

        [Fact]
        public void ANewConnectionStringReplacesTheOneReadBefore()
        {
            // The string is read once (its settings are cached), then replaced: the connection
            // opens with the settings of the new string and reads the lists of its site.
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection("URL=http://127.0.0.1:1/old/;"))
            {
                // Reading ConnectionString here is what loads the first settings.
                Assert.Contains("127.0.0.1:1/old/", connection.ConnectionString);
                // Assigning a new string must drop those settings; opening on the old unreachable
                // address would fail instead.
                connection.ConnectionString = AddInConnectionString(server);
                using (SharePointDataReader reader = Run(connection, "SELECT * FROM Lists"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("Tasks", reader["Title"]);
                }
            }
        }

        /// <summary>
        /// sys_tables and sys_tablecolumns describe the lists from the same definitions the list
        /// reads use.
        /// </summary>
        [Fact]
        public void TheMetadataTablesDescribeTheListsAndTheirColumns()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                using (SharePointDataReader tables = Run(connection, "SELECT TableName, TableType, Description FROM sys_tables"))
                {
                    // Listed by name.
                    Assert.True(tables.Read());
                    // Contacts comes first because the rows are sorted by name, not in server
                    // order.
                    Assert.Equal("Contacts", tables[0]);
                    Assert.True(tables.Read());
                    Assert.Equal(new object[] { "Tasks", "TABLE", "The Tasks list" }, new[] { tables[0], tables[1], tables[2] });
                    Assert.False(tables.Read());
                }
                using (SharePointDataReader columns = Run(connection, "SELECT ColumnName, DataTypeName, IsKey FROM sys_tablecolumns WHERE TableName = 'Tasks'"))
                {
                    List<string> rows = new List<string>();
                    while (columns.Read()) rows.Add(columns[0] + " " + columns[1] + " " + columns[2]);
                    // Column names are display names and types map Counter to int, Text to
                    // varchar, Number to double and DateTime to datetime; only the Counter column
                    // is a key.
                    Assert.Equal(new[] { "ID int True", "Title varchar False", "% Complete double False", "Created datetime False" }, rows);
                }
            }
        }

        /// <summary>
        /// Readonly=true refuses a write before any request while reads still go through.
        /// </summary>
        [Fact]
        public void AReadOnlyConnectionRunsOnlyQueries()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server) + "Readonly=true;"))
            {
                Exception error = Assert.ThrowsAny<Exception>(() => Run(connection, "INSERT INTO [Tasks] (Title) VALUES ('Plan')"));
                Assert.Equal("The read-only data source supports only SELECT queries.", error.Message);
                Assert.Empty(server.Requests);
                using (SharePointDataReader reader = Run(connection, "SELECT Title FROM [Tasks] WHERE ID = 3"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("Read", reader["Title"]);
                }
            }
        }

        /// <summary>
        /// First a paged read of the whole list, then a TOP read on a fresh server so the request
        /// counts do not mix.
        /// </summary>
        [Fact]
        public void AListIsReadPageByPageAndCutToItsTop()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server) + "Page Size=2;"))
            using (SharePointDataReader reader = Run(connection, "SELECT ID FROM [Tasks]"))
            {
                List<object> ids = new List<object>();
                while (reader.Read()) ids.Add(reader["ID"]);
                Assert.Equal(new object[] { 1, 2, 3 }, ids);
                // Three requests: the list definition, a first page of items 1 and 2, and a second
                // page for item 3.
                Assert.Equal(3, server.Requests.Count);
                Assert.Contains("<rowLimit>2</rowLimit>", server.Requests[1].Body);
                // The second page asks to continue after item 2, the position the first page ended
                // on.
                Assert.Contains("<Paging ListItemCollectionPositionNext=\"Paged=TRUE&amp;p_ID=2\" />", server.Requests[2].Body);
            }
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            using (SharePointDataReader reader = Run(connection, "SELECT TOP 2 ID FROM [Tasks]"))
            {
                // TOP 2 yields items 1 and 2, so the second row read has ID 2 and a third Read
                // fails.
                Assert.True(reader.Read() && reader.Read());
                Assert.Equal(2, reader["ID"]);
                Assert.False(reader.Read());
            }
        }

        [Fact]
        public void TheListsAreFilteredAndOrderedAsAsked()
        {
            using (LocalSharePointServer server = TasksServer())
            {
                // Tickets is added so the LIKE has two matches; Contacts fails 'T%' and is left
                // out.
                server.Lists["Tickets"] = new List<Dictionary<string, string>>();
                using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
                using (SharePointDataReader reader = Run(connection, "SELECT Title FROM Lists WHERE Title LIKE 'T%' ORDER BY Title DESC"))
                {
                    List<object> titles = new List<object>();
                    while (reader.Read()) titles.Add(reader["Title"]);
                    // Descending order puts Tickets before Tasks.
                    Assert.Equal(new object[] { "Tickets", "Tasks" }, titles);
                }
            }
        }

        /// <summary>
        /// The Gt term goes into the CAML sent to GetListItems, while the LIKE is applied to the
        /// items returned.
        /// </summary>
        [Fact]
        public void SelectOnAListSendsTheCamlOfItsWhereAndFiltersWhatTheCamlCannotCarry()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            using (SharePointDataReader reader = Run(connection, "SELECT ID, [% Complete] AS Done FROM [Tasks] WHERE [% Complete] > 0.6 AND Title LIKE '%te'"))
            {
                // One GetList for the definition, then one GetListItems for the items.
                Assert.Equal(2, server.Requests.Count);
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/GetList", server.Requests[0].SoapAction);
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/GetListItems", server.Requests[1].SoapAction);
                // The CAML carries only the numeric comparison, under the internal field name.
                Assert.Contains("<query><Query><Where><Gt><FieldRef Name='PercentComplete'/><Value Type='number'>0.6</Value></Gt></Where></Query></query>", server.Requests[1].Body);
                // The reader names columns by their SQL alias, so [% Complete] appears as Done.
                Assert.Equal(new[] { "ID", "Done" }, new[] { reader.GetName(0), reader.GetName(1) });
                Assert.True(reader.Read());
                // Items 2 and 3 pass the 0.6 threshold with 0.9, but only item 2's title "Write"
                // ends in "te".
                Assert.Equal(2, reader["ID"]);
                Assert.Equal(0.9, reader["Done"]);
                Assert.False(reader.Read());
            }
        }
        /// <summary>
        /// Collects each row as its values joined by spaces, formatted with the invariant culture
        /// so 1.4 keeps its dot; a null value becomes an empty string.
        /// </summary>
        internal static List<string> Rows(SharePointConnection connection, string sql)
        {
            List<string> rows = new List<string>();
            using (SharePointDataReader reader = Run(connection, sql))
            {
                while (reader.Read()) rows.Add(string.Join(" ", Enumerable.Range(0, reader.FieldCount).Select(i => Convert.ToString(reader[i], System.Globalization.CultureInfo.InvariantCulture))));
            }
            return rows;
        }

        /// <summary>
        /// Contacts gets two people pointing at task titles, one of which matches no task, to test
        /// a LEFT JOIN.
        /// </summary>
        [Fact]
        public void GroupByDistinctAndAJoinOfTwoListsRunInMemory()
        {
            using (LocalSharePointServer server = TasksServer())
            {
                server.Lists["Contacts"].Add(new Dictionary<string, string> { { "ID", "1" }, { "Title", "Ann" }, { "Task", "Write" } });
                server.Lists["Contacts"].Add(new Dictionary<string, string> { { "ID", "2" }, { "Title", "Cid" }, { "Task", "Plan" } });
                server.Fields["Contacts"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "Name", "ID" }, { "DisplayName", "ID" }, { "Type", "Counter" } },
                    new Dictionary<string, string> { { "Name", "Title" }, { "DisplayName", "Title" }, { "Type", "Text" } },
                    new Dictionary<string, string> { { "Name", "Task" }, { "DisplayName", "Task" }, { "Type", "Text" } } };
                using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
                {
                    // Read has one item with 0.9; Write has two with 0.5 + 0.9 = 1.4, and ORDER BY
                    // Title puts Read first.
                    Assert.Equal(new[] { "Read 1 0.9", "Write 2 1.4" }, Rows(connection, "SELECT Title, COUNT(*) AS Items, SUM([% Complete]) AS Done FROM [Tasks] GROUP BY Title ORDER BY Title"));
                    // DISTINCT keeps the order in which each title first appears in the list.
                    Assert.Equal(new[] { "Write", "Read" }, Rows(connection, "SELECT DISTINCT Title FROM [Tasks]"));
                    // The CAML sorts by columns only: the lists' evaluation (CamlQueryEvaluator) answers Partial and the order is taken here.
                    Assert.Equal(new[] { "3", "2", "1" }, Rows(connection, "SELECT ID FROM [Tasks] ORDER BY 0 - ID"));
                    // The first contact's task Write matches items 1 and 2; the second's task Plan
                    // matches none, so its ID is null and Rows prints it as empty after the space.
                    Assert.Equal(new[] { "Ann 1", "Ann 2", "Cid " }, Rows(connection, "SELECT c.Title AS Contact, t.ID FROM [Contacts] c LEFT JOIN [Tasks] t ON t.Title = c.Task ORDER BY c.ID, t.ID"));
                }
                using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server) + "Support Enhanced SQL=false;"))
                {
                    // Turning off Support Enhanced SQL makes the same GROUP BY fail instead of
                    // running in memory.
                    Assert.Contains("Joins and GROUP BY are not evaluated here", Assert.ThrowsAny<Exception>(() => Run(connection, "SELECT Title, COUNT(*) FROM [Tasks] GROUP BY Title")).Message);
                }
            }
        }

        /// <summary>
        /// Like Run, but returns the statement's affected row count and reads no rows.
        /// </summary>
        internal static int Change(SharePointConnection connection, string sql)
        {
            connection.Open();
            SharePointConnection2 data = connection.GetConnectionSettings();
            return data.CreateProviderInfo().GetStatement(data, (int)CommandType.Text, sql).Execute(new QueryParameterCollection()).GetRowsAffected();
        }

        /// <summary>
        /// Each write becomes an UpdateListItems batch; the assertions decode the HTML-encoded body
        /// to check its Method elements.
        /// </summary>
        [Fact]
        public void InsertUpdateAndDeleteOnAListSendUpdateListItemsBatches()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                Assert.Equal(1, Change(connection, "INSERT INTO [Tasks] (Title, [% Complete]) VALUES ('Plan', 0.25)"));
                string insert = server.Requests.Last().Body;
                Assert.Contains("<listName>Tasks</listName>", insert);
                Assert.Contains("<Method ID=\"0\" Cmd=\"New\"><Field Name=\"Title\">Plan</Field><Field Name=\"PercentComplete\">0.25</Field></Method>", WebUtility.HtmlDecode(insert));
                // The server assigns the next ID, 4, to the new item, which becomes the fourth
                // entry.
                Assert.Equal("4", server.Lists["Tasks"][3]["ID"]);

                // Only the items the WHERE selects change, each by its ID.
                Assert.Equal(2, Change(connection, "UPDATE [Tasks] SET [% Complete] = 1 WHERE Title = 'Write'"));
                // Items 1 and 2 (both titled Write) now read 1, item 3 keeps 0.9 and the new item
                // keeps 0.25.
                Assert.Equal(new[] { "1", "1", "0.9", "0.25" }, server.Lists["Tasks"].Select(r => r["PercentComplete"]).ToArray());
                // The last request updates item 2 by its ID with only the changed field.
                Assert.Contains("<Method ID=\"0\" Cmd=\"Update\"><Field Name=\"ID\">2</Field><Field Name=\"PercentComplete\">1</Field></Method>", WebUtility.HtmlDecode(server.Requests.Last().Body));

                Assert.Equal(1, Change(connection, "DELETE FROM [Tasks] WHERE ID = 3"));
                Assert.Contains("<Method ID=\"0\" Cmd=\"Delete\"><Field Name=\"ID\">3</Field></Method>", WebUtility.HtmlDecode(server.Requests.Last().Body));
                Assert.Equal(new[] { "1", "2", "4" }, server.Lists["Tasks"].Select(r => r["ID"]).ToArray());
                // A WHERE that matches no item affects zero rows rather than failing.
                Assert.Equal(0, Change(connection, "DELETE FROM [Tasks] WHERE ID = 9"));
            }
        }

        /// <summary>
        /// Arithmetic in a WHERE is evaluated on each fetched item, while a sub-query is refused
        /// outright.
        /// </summary>
        [Fact]
        public void AWhereTheCamlCannotCarryIsEvaluatedOnEachItemAndASubQueryIsRefused()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                // Multiplying by 10 gives 5, 9 and 9, so only items 2 and 3 exceed 6.
                Assert.Equal(new[] { "2", "3" }, Rows(connection, "SELECT ID FROM [Tasks] WHERE [% Complete] * 10 > 6"));
                // Only item 1's 5 is below 6, so one item is set to 1.
                Assert.Equal(1, Change(connection, "UPDATE [Tasks] SET [% Complete] = 1 WHERE [% Complete] * 10 < 6"));
                Assert.Equal("The sub-query (SELECT [Title] FROM [Contacts]) is not evaluated in memory.", Assert.Throws<NotSupportedException>(() => Change(connection, "UPDATE [Tasks] SET [% Complete] = 0 WHERE Title IN (SELECT Title FROM [Contacts])")).Message);
                // Item 1 now reads 1 and the others 0.9: the refused sub-query update changed
                // nothing.
                Assert.Equal(new[] { "1", "0.9", "0.9" }, server.Lists["Tasks"].Select(r => r["PercentComplete"]).ToArray());
            }
        }

        /// <summary>
        /// The procedure sends a single SOAP call to the directory service; afterwards the Users
        /// view shows the added login.
        /// </summary>
        [Fact]
        public void AnExecOfAProcedureRunsTheOperationItsScriptNames()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                server.Groups["Members"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "Name", "Ann" }, { "LoginName", "i:0#.w|corp\\ann" } } };
                // The login added is not yet in the group; the result row has one bool Result
                // column.
                using (SharePointDataReader reader = Run(connection, "EXEC AddUserToGroup @LoginName = 'i:0#.w|corp\\dan', @Group = 'Members'"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal(true, reader["Result"]);
                    Assert.False(reader.Read());
                }
                LocalSharePointServer.Request request = server.Requests.Last();
                // Trim removes the quotes the SOAPAction header value may carry.
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/directory/AddUserCollectionToGroup", request.SoapAction.Trim('"'));
                Assert.Contains("<groupName>Members</groupName>", request.Body);
                // Descending order puts the login ending in "dan" before the existing one ending
                // in "ann", so the first row is the new member.
                using (SharePointDataReader reader = Run(connection, "SELECT LoginName FROM Users WHERE [Group] = 'Members' ORDER BY LoginName DESC"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("i:0#.w|corp\\dan", reader["LoginName"]);
                }
                // An unknown group surfaces the server's error text through the exception message.
                Assert.Contains("Group cannot be found", Assert.ThrowsAny<Exception>(() => Run(connection, "EXEC AddUserToGroup @LoginName = 'x', @Group = 'Nobody'")).Message);
                // CopyDocument is refused because there is no script runtime to run it.
                Assert.Contains("no script runtime", Assert.ThrowsAny<Exception>(() => Run(connection, "EXEC CopyDocument @DocumentName = 'a.txt'")).Message);
            }
        }

        /// <summary>
        /// CreateSchema writes one file per table, named after the list, into the directory given.
        /// </summary>
        [Fact]
        public void CreateSchemaWritesTheSchemaOfAListsColumns()
        {
            // A fresh folder per run, removed recursively in the finally block.
            string folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "sp-schema-" + Guid.NewGuid().ToString("N"));
            System.IO.Directory.CreateDirectory(folder);
            try
            {
                using (LocalSharePointServer server = TasksServer())
                using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
                {
                    using (SharePointDataReader reader = Run(connection, "EXEC CreateSchema @Table = 'Tasks', @SchemaDirectory = '" + folder + "'"))
                    {
                        Assert.True(reader.Read());
                        Assert.Equal("success", reader["Result"]);
                        // Columns is returned as the string "4", one per Tasks field.
                        Assert.Equal("4", reader["Columns"]);
                    }
                    string schema = System.IO.File.ReadAllText(System.IO.Path.Combine(folder, "Tasks.rsd"));
                    // The generated column keeps the internal name, maps Number to double and is
                    // marked read-only.
                    Assert.Contains("<attr name='PercentComplete' xs:type='double' description='An automatically generated column representing the % Complete field in SharePoint.' readonly='true' other='Number'/>", schema);
                    Assert.Contains("<api:set attr='list' value='Tasks'/>", schema);
                    // A table name containing "../" would place the file outside the schema
                    // directory, so it is refused.
                    Assert.Contains("must be written inside the schema directory", Assert.ThrowsAny<Exception>(() => Run(connection, "EXEC CreateSchema @Table = '../Tasks', @SchemaDirectory = '" + folder + "'")).Message);
                }
            }
            finally
            {
                System.IO.Directory.Delete(folder, true);
            }
        }

        /// <summary>
        /// Users needs a Group in its WHERE, which becomes the groupName of a
        /// GetUserCollectionFromGroup call.
        /// </summary>
        [Fact]
        public void TheUsersViewListsTheUsersOfTheGroupItsWhereGives()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                server.Groups["Members"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "ID", "7" }, { "Sid", "S-1-5-21-7" }, { "Name", "Ann" }, { "LoginName", "i:0#.w|corp\\ann" }, { "Email", "ann@corp.test" }, { "Notes", "" }, { "IsSiteAdmin", "True" }, { "IsDomainGroup", "False" } },
                    new Dictionary<string, string> { { "ID", "9" }, { "Sid", "S-1-5-21-9" }, { "Name", "Bob" }, { "LoginName", "i:0#.w|corp\\bob" }, { "Email", "bob@corp.test" }, { "Notes", "new" }, { "IsSiteAdmin", "False" }, { "IsDomainGroup", "False" } } };
                server.Groups["Owners"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "ID", "1" }, { "Sid", "S-1-5-21-1" }, { "Name", "Carl" }, { "LoginName", "i:0#.w|corp\\carl" }, { "Email", "" }, { "Notes", "" }, { "IsSiteAdmin", "True" }, { "IsDomainGroup", "False" } } };
                // Ordered by Name descending, the second member of Members comes first; Owners'
                // member never appears because only Members is requested.
                using (SharePointDataReader reader = Run(connection, "SELECT Name, LoginName, Email, IsSiteAdmin FROM Users WHERE [Group] = 'Members' ORDER BY Name DESC"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("Bob", reader["Name"]);
                    Assert.Equal("i:0#.w|corp\\bob", reader["LoginName"]);
                    // IsSiteAdmin is read as a bool from the server's "True"/"False" text.
                    Assert.Equal(false, reader["IsSiteAdmin"]);
                    Assert.True(reader.Read());
                    Assert.Equal("Ann", reader["Name"]);
                    Assert.Equal("ann@corp.test", reader["Email"]);
                    Assert.Equal(true, reader["IsSiteAdmin"]);
                    Assert.False(reader.Read());
                }
                LocalSharePointServer.Request request = server.Requests.Last();
                Assert.Equal("/sites/test/_vti_bin/UserGroup.asmx", request.Path);
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/directory/GetUserCollectionFromGroup", request.SoapAction.Trim('"'));
                Assert.Contains("<groupName>Members</groupName>", request.Body);
                // A missing group is reported with the server's error text rather than as an empty
                // result.
                Assert.Contains("Group cannot be found", Assert.ThrowsAny<Exception>(() => Run(connection, "SELECT Name FROM Users WHERE [Group] = 'Nobody'")).Message);
            }
        }

        /// <summary>
        /// Without a WHERE the site's groups are read; with UserName the groups of that login are
        /// read by a different call.
        /// </summary>
        [Fact]
        public void TheGroupsViewListsTheGroupsOfTheSiteOrOfTheUserItsWhereGives()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                server.Groups["Members"] = new List<Dictionary<string, string>> { new Dictionary<string, string> { { "Name", "Ann" }, { "LoginName", "i:0#.w|corp\\ann" } } };
                server.Groups["Owners"] = new List<Dictionary<string, string>> { new Dictionary<string, string> { { "Name", "Carl" }, { "LoginName", "i:0#.w|corp\\carl" } } };
                // Descending order puts Owners before Members; the description comes from the
                // server.
                using (SharePointDataReader reader = Run(connection, "SELECT Name, Description FROM Groups ORDER BY Name DESC"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("Owners", reader["Name"]);
                    Assert.True(reader.Read());
                    Assert.Equal("Members", reader["Name"]);
                    Assert.Equal("The Members group", reader["Description"]);
                    Assert.False(reader.Read());
                }
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/directory/GetGroupCollectionFromSite", server.Requests.Last().SoapAction.Trim('"'));
                // Only Owners contains this login, so one row comes back.
                using (SharePointDataReader reader = Run(connection, "SELECT Name FROM Groups WHERE UserName = 'i:0#.w|corp\\carl'"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("Owners", reader["Name"]);
                    Assert.False(reader.Read());
                }
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/directory/GetGroupCollectionFromUser", server.Requests.Last().SoapAction.Trim('"'));
                Assert.Contains("<userLoginName>i:0#.w|corp\\carl</userLoginName>", server.Requests.Last().Body);
            }
        }

        /// <summary>
        /// The Permissions view needs ObjectName and ObjectType, which go into the request body.
        /// </summary>
        [Fact]
        public void ThePermissionsViewListsThePermissionsOfTheListItsWhereGives()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                server.Permissions["Tasks"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "MemberID", "3" }, { "Mask", "138612833" }, { "MemberIsUser", "False" }, { "MemberGlobal", "True" }, { "GroupName", "Members" } },
                    new Dictionary<string, string> { { "MemberID", "7" }, { "Mask", "-1" }, { "MemberIsUser", "True" }, { "MemberGlobal", "False" }, { "UserLogin", "i:0#.w|corp\\ann" } } };
                // ORDER BY MemberID puts "3" before "7"; MemberID is read as a string.
                using (SharePointDataReader reader = Run(connection, "SELECT MemberID, Mask, MemberIsUser, RoleName FROM Permissions WHERE ObjectName = 'Tasks' AND ObjectType = 'List' ORDER BY MemberID"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("3", reader["MemberID"]);
                    Assert.Equal(138612833L, Convert.ToInt64(reader["Mask"]));
                    Assert.Equal(false, reader["MemberIsUser"]);
                    // For a group member RoleName takes the group's name.
                    Assert.Equal("Members", reader["RoleName"]);
                    Assert.True(reader.Read());
                    Assert.Equal(true, reader["MemberIsUser"]);
                    // For a user member RoleName takes the user's login instead.
                    Assert.Equal("i:0#.w|corp\\ann", reader["RoleName"]);
                    Assert.False(reader.Read());
                }
                Assert.Contains("<objectType>List</objectType>", server.Requests.Last().Body);
                // An ObjectType other than web or list is refused with a message naming the
                // allowed values.
                Assert.Contains("must be one of web/list", Assert.ThrowsAny<Exception>(() => Run(connection, "SELECT MemberID FROM Permissions WHERE ObjectName = 'Tasks' AND ObjectType = 'Folder'")).Message);
            }
        }

        /// <summary>
        /// Attachments needs both the list and the item ID from its WHERE.
        /// </summary>
        [Fact]
        public void TheAttachmentsViewListsTheAttachmentsOfTheItemItsWhereGives()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                server.Attachments["Tasks/2"] = new List<string> { "notes.txt", "plan.docx" };
                // ItemID is compared as text, and each row's Url is built from the site URL, the
                // list and the item ID.
                using (SharePointDataReader reader = Run(connection, "SELECT Name, Url, ItemID FROM Attachments WHERE List = 'Tasks' AND ItemID = '2'"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("notes.txt", reader["Name"]);
                    Assert.Equal(server.Url + "Lists/Tasks/Attachments/2/notes.txt", reader["Url"]);
                    Assert.Equal("2", reader["ItemID"]);
                    Assert.True(reader.Read());
                    Assert.Equal("plan.docx", reader["Name"]);
                    Assert.False(reader.Read());
                }
                LocalSharePointServer.Request request = server.Requests.Last();
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/GetAttachmentCollection", request.SoapAction.Trim('"'));
                Assert.Contains("<listItemID>2</listItemID>", request.Body);
                // The count taken here shows the refusal below sends nothing.
                int sent = server.Requests.Count;
                Assert.Contains("Both a List and an ItemId", Assert.ThrowsAny<Exception>(() => Run(connection, "SELECT * FROM Attachments WHERE List = 'Tasks'")).Message);
                // A WHERE with a List but no ItemID fails before any request is made.
                Assert.Equal(sent, server.Requests.Count);
            }
        }

        /// <summary>
        /// The view with display name All Items comes first although the server holds it second.
        /// </summary>
        [Fact]
        public void TheViewsViewListsTheViewsOfTheListItsWhereGivesByName()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                server.Views["Tasks"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "Name", "{B1}" }, { "DisplayName", "Late" }, { "Type", "GRID" }, { "Url", "/sites/test/Lists/Tasks/Late.aspx" }, { "DefaultView", "FALSE" } },
                    new Dictionary<string, string> { { "Name", "{A1}" }, { "DisplayName", "All Items" }, { "Type", "HTML" }, { "Url", "/sites/test/Lists/Tasks/AllItems.aspx" }, { "DefaultView", "TRUE" } } };
                using (SharePointDataReader reader = Run(connection, "SELECT ID, Name, Type, IsDefault, List FROM Views WHERE List = 'Tasks'"))
                {
                    Assert.True(reader.Read());
                    // ID joins the list name and the view's own Name with "|", so a view can be
                    // found again by this one value.
                    Assert.Equal("Tasks|{A1}", reader["ID"]);
                    Assert.Equal("All Items", reader["Name"]);
                    Assert.Equal("HTML", reader["Type"]);
                    Assert.Equal(true, reader["IsDefault"]);
                    Assert.Equal("Tasks", reader["List"]);
                    Assert.True(reader.Read());
                    Assert.Equal("Late", reader["Name"]);
                    Assert.Equal(false, reader["IsDefault"]);
                    Assert.False(reader.Read());
                }
                LocalSharePointServer.Request request = server.Requests.Last();
                Assert.Equal("/sites/test/_vti_bin/Views.asmx", request.Path);
                Assert.Contains("<listName>Tasks</listName>", request.Body);
                // Without a List in the WHERE the query is refused.
                Assert.Contains("specify the List", Assert.ThrowsAny<Exception>(() => Run(connection, "SELECT * FROM Views")).Message);
            }
        }

        [Fact]
        public void InsertsAndDeletesOnTheViewsViewAddAndDeleteViews()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                server.Views["Tasks"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "Name", "{A1}" }, { "DisplayName", "All Items" }, { "Type", "HTML" }, { "Url", "/sites/test/Lists/Tasks/AllItems.aspx" }, { "DefaultView", "TRUE" } } };
                // Inserting into Views adds a view to the named list and reports one row affected.
                Assert.Equal(1, Change(connection, "INSERT INTO Views (List, Name, Type, Fields) VALUES ('Tasks', 'Mine', 'GRID', 'Title')"));
                Assert.Contains("<viewName>Mine</viewName>", server.Requests.Last().Body);
                // The server gives the new view the next name, {V2}, after the existing {A1}.
                Assert.Equal(new[] { "{A1}", "{V2}" }, server.Views["Tasks"].Select(v => v["Name"]).ToArray());
                // The ID takes the "list|name" form the Views rows return, so DELETE finds the
                // list and the view from it.
                Assert.Equal(1, Change(connection, "DELETE FROM Views WHERE ID = 'Tasks|{A1}'"));
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/DeleteView", server.Requests.Last().SoapAction.Trim('"'));
                // Only the inserted view remains, shown by its display name.
                Assert.Equal(new[] { "Mine" }, server.Views["Tasks"].Select(v => v["DisplayName"]).ToArray());
            }
        }

        [Fact]
        public void TheSubsitesViewListsTheWebsOfTheSite()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                server.Webs.Add(new KeyValuePair<string, string>("Team", server.Url + "team"));
                server.Webs.Add(new KeyValuePair<string, string>("Sales", server.Url + "sales"));
                // Both webs are fetched from Webs.asmx and the Title filter drops Team afterwards.
                using (SharePointDataReader reader = Run(connection, "SELECT Title, Url FROM Subsites WHERE Title <> 'Team'"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("Sales", reader["Title"]);
                    Assert.Equal(server.Url + "sales", reader["Url"]);
                    Assert.False(reader.Read());
                }
                Assert.Equal("/sites/test/_vti_bin/Webs.asmx", server.Requests.Last().Path);
            }
        }
    
        [Fact]
        public void TheFileVersionsViewListsTheVersionsOfADocument()
        {
            using (LocalSharePointServer server = TasksServer())
            using (SharePointConnection connection = new SharePointConnection(AddInConnectionString(server)))
            {
                // Two versions keyed by "library/file"; the current one's label starts with "@"
                // and its URL points at the file itself.
                server.Versions["Shared Documents/plan.docx"] = new List<Dictionary<string, string>>
                {
                    new Dictionary<string, string> { { "version", "@2.0" }, { "url", server.Url + "Shared Documents/plan.docx" }, { "created", "2024-02-01T10:00:00Z" }, { "createdBy", "alice" }, { "size", "2048" }, { "comments", "second" } },
                    new Dictionary<string, string> { { "version", "1.0" }, { "url", server.Url + "_vti_history/512/Shared Documents/plan.docx" }, { "created", "2024-01-01T10:00:00Z" }, { "createdBy", "bob" }, { "size", "1024" }, { "comments", "first" } },
                };
                // ORDER BY ID sorts the version labels as text, which puts "1.0" before "@2.0".
                using (SharePointDataReader reader = Run(connection, "SELECT ID, CreateBy, Size, Comments FROM FileVersions WHERE Library = 'Shared Documents' AND File = 'plan.docx' ORDER BY ID"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("1.0", reader["ID"]);
                    Assert.Equal("bob", reader["CreateBy"]);
                    Assert.Equal("first", reader["Comments"]);
                    Assert.True(reader.Read());
                    Assert.Equal("@2.0", reader["ID"]);
                    // Size is compared as text since its column type is not fixed here.
                    Assert.Equal("2048", Convert.ToString(reader["Size"]));
                    Assert.False(reader.Read());
                }
                Assert.Equal("/sites/test/_vti_bin/versions.asmx", server.Requests.Last().Path);
                Assert.Contains("<fileName>Shared Documents/plan.docx</fileName>", server.Requests.Last().Body);
                // A Library without a File is refused.
                Assert.Contains("A File must be specified", Assert.ThrowsAny<Exception>(() => Run(connection, "SELECT * FROM FileVersions WHERE Library = 'Shared Documents'")).Message);
            }
        }
}
}
