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
        private sealed class Rows : ListCallbackTarget
        {
            public readonly List<string[]> Items = new List<string[]>();
            public void MQ(string fileName) { }
            public void xk(int row, string id, string title, string created) { Items.Add(new[] { id, title, created }); }
            public void IH(int code, string message) { }
        }

        private static ColumnInfo Column(string name, string internalName, string type)
        {
            SharePointProvider.RequestParameters extra = new SharePointProvider.RequestParameters();
            extra.Add("internalcolumnname", internalName);
            extra.Add("other:datasourcedatatype", type);
            return new ColumnInfo(0, name, null, "SharePoint", "Tasks", null, name, null, ColumnInfo.DATA_TYPE_VARCHAR, 255, 0, 0, type, false, false, false, true, false, false, false, "", "", extra);
        }

        private static ColumnResolver TaskColumns()
        {
            return new ColumnResolver(new[] { Column("ID", "ID", "Counter"), Column("Title", "Title", "Text"), Column("Due Date", "DueDate", "DateTime"), Column("Percent", "PercentComplete", "Number") });
        }

        private static string Caml(string sql)
        {
            SqlParser parser = SqlParser.Parse(sql);
            return new CamlQueryBuilder().BuildViewQuery("CAMLQuery", parser.GetSelect(), TaskColumns(), "sharepoint2013", true, true);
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
                Assert.Contains("<query>" + caml + "</query>", request.Body);
                string[] row = Assert.Single(rows.Items);
                Assert.Equal(new[] { "2", "Write", "2024-01-02 10:00:00" }, row);
                Assert.Equal("0.9", client.FindMatchingValue(0, "ows_PercentComplete"));
            }
        }
    }
}
