/*
 * Checks the SQL-to-CAML step on its own against a fixed set of task columns, then checks the
 * GetListItems client against the local service. Caml parses the SQL and hands its SELECT to
 * CamlQueryBuilder. An empty result means no part of the WHERE goes to the server. The client
 * tests capture, through a Rows writer, what the client emits for each returned row, and they
 * inspect the recorded SOAP request.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// A SELECT on a list with a WHERE: the query builder turns the WHERE into CAML, the list item
    /// client sends it in GetListItems, and the rows of the response come back.
    /// </summary>
    public class ListItemsTests
    {
        /// <summary>
        /// Keeps only what WriteTriple receives, as id, title and created; every other writer call
        /// is dropped.
        /// </summary>
        private sealed class Rows : IJsonStringWriter
        {
            public readonly List<string[]> Items = new List<string[]>();
            public void WriteString(string fileName) { }
            public void WriteTriple(int row, string id, string title, string created) { Items.Add(new[] { id, title, created }); }
            public void WriteNumbered(int code, string message) { }
            public void WritePacked(byte[] data, string name, string type, string value, bool[] flags) { }
            public void WriteTail(string value) { }
        }

        /// <summary>
        /// A column whose internal name goes in the extra parameters under internalcolumnname and
        /// whose SharePoint type goes under other:datasourcedatatype. The expected CAML puts that
        /// internal name in FieldRef and that type, in lower case, in Value Type.
        /// </summary>
        private static ColumnInfo Column(string name, string internalName, string type)
        {
            SharePointProvider.RequestParameters extra = new SharePointProvider.RequestParameters();
            extra.Add("internalcolumnname", internalName);
            extra.Add("other:datasourcedatatype", type);
            return new ColumnInfo(0, name, null, "SharePoint", "Tasks", null, name, null, ColumnInfo.DATA_TYPE_VARCHAR, 255, 0, 0, type, false, false, false, true, false, false, false, "", "", extra);
        }

        private static ColumnResolver TaskColumns()
        {
            // Percent maps to PercentComplete and Due Date to DueDate. Owner is absent, which is
            // what makes the unknown-column case below fail.
            return new ColumnResolver(new[] { Column("ID", "ID", "Counter"), Column("Title", "Title", "Text"), Column("Due Date", "DueDate", "DateTime"), Column("Percent", "PercentComplete", "Number") });
        }

        private static string Caml(string sql, string version = "sharepoint2013")
        {
            SqlParser parser = SqlParser.Parse(sql);
            // The version defaults to the on-premises value; passing "sharepointonline" changes
            // how IN is written.
            return new CamlQueryBuilder().BuildViewQuery("CAMLQuery", parser.GetSelect(), TaskColumns(), version, false, true);
        }

        [Fact]
        public void WhereRulesDecideWhatTheServerFilters()
        {
            // LIKE: a trailing wildcard begins, wildcards on both sides contain, a leading one alone stays local.
            Assert.Equal("<Query><Where><BeginsWith><FieldRef Name='Title'/><Value Type='text'>Wr</Value></BeginsWith></Where></Query>", Caml("SELECT * FROM Tasks WHERE Title LIKE 'Wr%'"));
            Assert.Equal("<Query><Where><Contains><FieldRef Name='Title'/><Value Type='text'>ri</Value></Contains></Where></Query>", Caml("SELECT * FROM Tasks WHERE Title LIKE '%ri%'"));
            // '%te' only ends with "te", which has no CAML operator in these expectations, so the
            // whole WHERE is left out.
            Assert.Equal("", Caml("SELECT * FROM Tasks WHERE Title LIKE '%te'"));
            // IN: on premises a chain of Eq joined by Or, online an In with Values.
            Assert.Equal("<Query><Where><Or><Eq><FieldRef Name='ID'/><Value Type='counter'>1</Value></Eq><Eq><FieldRef Name='ID'/><Value Type='counter'>2</Value></Eq></Or></Where></Query>", Caml("SELECT * FROM Tasks WHERE ID IN (1, 2)"));
            Assert.Equal("<Query><Where><In><FieldRef Name='ID'/><Values><Value Type='counter'>1</Value><Value Type='counter'>2</Value></Values></In></Where></Query>", Caml("SELECT * FROM Tasks WHERE ID IN (1, 2)", "sharepointonline"));
            // AND keeps the side it can send, OR sends nothing unless both sides translate.
            Assert.Equal("<Query><Where><Eq><FieldRef Name='Title'/><Value Type='text'>Write</Value></Eq></Where></Query>", Caml("SELECT * FROM Tasks WHERE Title = 'Write' AND Title LIKE '%te'"));
            // An OR with one untranslatable side cannot be narrowed on the server, because rows
            // that match only that side would be lost.
            Assert.Equal("", Caml("SELECT * FROM Tasks WHERE Title = 'Write' OR Title LIKE '%te'"));
            // A column the list does not have is an error, not a local filter.
            Exception error = Assert.ThrowsAny<Exception>(() => Caml("SELECT * FROM Tasks WHERE Owner = 'me'"));
            Assert.Equal("The Owner column is not found.", error.Message);
        }

        [Fact]
        public void ALikeWithAWildcardInsideStaysLocal()
        {
            // Sent as BeginsWith "We", the server would drop "Write me".
            Assert.Equal("", Caml("SELECT * FROM Tasks WHERE Title LIKE 'W%e%'"));
        }

        [Fact]
        public void ServerFaultBecomesTheErrorWithItsDetail()
        {
            using (LocalSharePointServer server = new LocalSharePointServer())
            {
                // The local server holds no list named Missing, so it answers GetListItems with
                // status 500 and a fault whose errorstring is "List does not exist." and whose
                // errorcode is 0x82000006. The test expects the message to join the two.
                ListItemsClient client = new ListItemsClient(new Rows(), new object());
                client.SetSiteUrl(server.Url);
                client.SetListName("Missing");
                DirectoryException error = Assert.Throws<DirectoryException>(() => client.GetListItems());
                Assert.Equal(909, error.G());
                Assert.Equal("List does not exist. (0x82000006)", error.Message);
            }
        }

        [Fact]
        public void SelectWithWhereSendsItsCamlInGetListItemsAndReadsTheRows()
        {
            using (LocalSharePointServer server = new LocalSharePointServer())
            {
                server.Lists["Tasks"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "ID", "1" }, { "Title", "Write" }, { "PercentComplete", "0.5" }, { "Created", "2024-01-01 10:00:00" } },
                    new Dictionary<string, string> { { "ID", "2" }, { "Title", "Write" }, { "PercentComplete", "0.9" }, { "Created", "2024-01-02 10:00:00" } },
                    new Dictionary<string, string> { { "ID", "3" }, { "Title", "Test" }, { "PercentComplete", "0.9" }, { "Created", "2024-01-03 10:00:00" } } };
                // Of the three rows only ID 2 passes. Row 1 fails 0.5 > 0.6, and row 3 fails Title
                // = 'Write'. The server ignores OrderBy, which does not matter here.
                string caml = Caml("SELECT * FROM [Tasks] WHERE Title = 'Write' AND [Percent] > 0.6 ORDER BY ID DESC");
                Assert.Equal("<Query><Where><And><Eq><FieldRef Name='Title'/><Value Type='text'>Write</Value></Eq><Gt><FieldRef Name='PercentComplete'/><Value Type='number'>0.6</Value></Gt></And></Where>"
                    + "<OrderBy><FieldRef Name='ID' Ascending='False'/></OrderBy></Query>", caml);

                Rows rows = new Rows();
                ListItemsClient client = new ListItemsClient(rows, new object());
                client.SetSiteUrl(server.Url);
                client.SetListName("Tasks");
                client.SetQuery(caml);
                client.GetListItems();

                LocalSharePointServer.Request request = Assert.Single(server.Requests);
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/GetListItems", request.SoapAction);
                Assert.Contains("<listName>Tasks</listName>", request.Body);
                // The CAML sits inside the query element as raw XML, not escaped. This is the form
                // the server's Between and XElement.Parse read back.
                Assert.Contains("<query>" + caml + "</query>", request.Body);
                string[] row = Assert.Single(rows.Items);
                Assert.Equal(new[] { "2", "Write", "2024-01-02 10:00:00" }, row);
                // The server writes every stored field as an ows_ attribute, so a value that never
                // reaches WriteTriple can still be read from row 0.
                Assert.Equal("0.9", client.FindMatchingValue(0, "ows_PercentComplete"));
            }
        }
    }
}
