/*
 * Drives the ListService client against the local service and captures what it writes through a
 * bulk writer: one row per list from GetListCollection and one entry per field from GetList. The
 * last test sets Basic credentials on the server and expects a wrong password to fail and the
 * right one to succeed.
 */
using System;
using System.Collections.Generic;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// The Lists.asmx client against the local SharePoint service: the SOAP request it builds and
    /// the lists it reads back from the response.
    /// </summary>
    public class ListServiceTests
    {
        /// <summary>
        /// Records WriteBulk calls as list rows, with the numbers turned into text, and
        /// WriteRowBulk calls as field entries. The tests check only these two.
        /// </summary>
        private sealed class Lists : IJsonBulkWriter
        {
            public readonly List<string[]> Rows = new List<string[]>();
            public readonly List<string[]> Fields = new List<string[]>();
            public void WriteBulk(string id, int serverTemplate, int baseType, string title, string description, string created, string modified, int itemCount, string defaultViewUrl)
            {
                Rows.Add(new[] { id, serverTemplate.ToString(), baseType.ToString(), title, description, created, modified, itemCount.ToString(), defaultViewUrl });
            }
            public void WriteRowBulk(string type, string name, string displayName, bool required, string columnName) { Fields.Add(new[] { type, name, displayName, required.ToString(), columnName }); }
            public void WriteBulkQuad(string name, string displayName, string type, string description) { }
            public void WriteBulkPair(string title, string url) { }
            public void WriteNumberedBulk(int code, string message) { }
            public void WriteRowSet(string name, string type, string value, string prefix, string suffix) { }
            public void WriteRowCounted(string name, string type, string value, string suffix, int count) { }
            public void WriteBulkFlagged(byte[] data, string name, string type, string value, bool[] flags) { }
            public void WriteBulkLabel(string label) { }
        }

        [Fact]
        public void GetListCollectionPostsTheSoapRequestAndReadsTheLists()
        {
            using (LocalSharePointServer server = new LocalSharePointServer())
            {
                server.Lists["Tasks"] = new List<Dictionary<string, string>> { new Dictionary<string, string> { { "ID", "1" }, { "Title", "Write" } } };
                // An empty list whose title holds an ampersand. The server escapes it as &amp; in
                // its XML, and the client is expected to give the plain title back.
                server.Lists["Contacts & Partners"] = new List<Dictionary<string, string>>();
                Lists lists = new Lists();
                ListService client = new ListService(lists, new object());
                client.SetSiteUrl(server.Url);
                client.SetState(4);

                client.SendMessage();

                LocalSharePointServer.Request request = Assert.Single(server.Requests);
                Assert.Equal("/sites/test/_vti_bin/Lists.asmx", request.Path);
                Assert.Equal("http://schemas.microsoft.com/sharepoint/soap/GetListCollection", request.SoapAction);
                // GetListCollection must be the first element inside the SOAP Body, whatever
                // prefix the envelope uses.
                Assert.True(request.Body.Contains(":Body><GetListCollection"), request.Body);
                Assert.Equal(2, lists.Rows.Count);
                // All values except the title, item count and view URL are fixed by the local
                // server. Tasks gets ID 00000001 because it is the first list the server
                // enumerates.
                Assert.Equal(new[] { "{00000001-0000-0000-0000-000000000000}", "100", "0", "Tasks", "The Tasks list", "20240101 10:00:00", "20240102 11:00:00", "1", "/sites/test/Lists/Tasks/AllItems.aspx" }, lists.Rows[0]);
                Assert.Equal("Contacts & Partners", lists.Rows[1][3]);
            }
        }
    
        [Fact]
        public void GetListReadsTheColumnsOfAList()
        {
            using (LocalSharePointServer server = new LocalSharePointServer())
            {
                server.Lists["Tasks"] = new List<Dictionary<string, string>> { new Dictionary<string, string> { { "ID", "1" } } };
                server.Fields["Tasks"] = new List<Dictionary<string, string>> {
                    new Dictionary<string, string> { { "Name", "Title" }, { "DisplayName", "Title" }, { "Type", "Text" }, { "Required", "TRUE" }, { "ColName", "nvarchar1" } },
                    new Dictionary<string, string> { { "Name", "Due_x0020_Date" }, { "DisplayName", "Due Date" }, { "Type", "DateTime" }, { "ColName", "datetime1" }, { "Default", "[today]" } } };
                Lists lists = new Lists();
                ListService client = new ListService(lists, new object());
                client.SetSiteUrl(server.Url);

                // No SendMessage follows. The test expects this call alone to have posted GetList
                // for Tasks and read its fields.
                client.SetMethodName("Tasks");

                Assert.Contains("<listName>Tasks</listName>", Assert.Single(server.Requests).Body);
                Assert.Equal(new[] { "Text", "Title", "Title", "True", "nvarchar1" }, lists.Fields[0]);
                // Due Date has no Required attribute, and the client reports that as False. Its
                // Default child element does not stop the field from being read.
                Assert.Equal(new[] { "DateTime", "Due_x0020_Date", "Due Date", "False", "datetime1" }, lists.Fields[1]);
            }
        }
    
        [Fact]
        public void TheUserAndPasswordReachTheServer()
        {
            using (LocalSharePointServer server = new LocalSharePointServer())
            {
                // From here on, every request must carry Basic credentials for ann:p@ss, or the
                // server answers 401 with an HTML body.
                server.BasicCredentials = "ann:p@ss";
                server.Lists["Tasks"] = new List<Dictionary<string, string>>();
                Lists lists = new Lists();
                ListService client = new ListService(lists, new object());
                client.SetSiteUrl(server.Url);
                client.SetState(0);
                SharePointSoapClient settings = client;
                // Seen as a SharePointSoapClient, SetMethodName and SetMethodNamespace take the
                // values that the two sends below show reaching the server as the Basic user and
                // password.
                settings.SetMethodName("ann");
                settings.SetMethodNamespace("wrong");
                // The wrong password gets the server's 401, which the client raises as a
                // DirectoryException.
                DirectoryException denied = Assert.Throws<DirectoryException>(() => client.SendMessage());
                Assert.Equal(151, denied.G());

                settings.SetMethodNamespace("p@ss");
                // The same client with the corrected password gets through, and Tasks is read.
                client.SendMessage();
                Assert.Equal("Tasks", Assert.Single(lists.Rows)[3]);
            }
        }
    }
}
