using System;
using System.ComponentModel;
using System.Data;
using System.Data.CData.RSS;
using System.Linq;
using Xunit;

namespace RSS.Tests
{
    public class FeedTests
    {
        /// <summary>An open connection to a feed, begun behind the license check (which refuses every key).</summary>
        private static RSSConnection Open(string connectionString)
        {
            RSSConnection connection = new RSSConnection(connectionString);
            connection.RuntimeLicense = "ANY-KEY";
            Assert.Throws<LicenseException>(() => connection.Open());
            Assert.Equal(ConnectionState.Closed, connection.State);
            connection.OpenFeed();
            return connection;
        }

        /// <summary>What the add-in does with a feed: the first view of TABLES, then SELECT * FROM it through an adapter.</summary>
        private static DataTable ReadFirstView(RSSConnection connection)
        {
            DataTable tables = connection.GetSchema("TABLES", null);
            DataRow[] views = tables.Select("TABLE_TYPE='VIEW'");
            Assert.Single(views);
            string table = (string)views[0]["TABLE_NAME"];
            RSSCommand command = connection.CreateCommand();
            command.CommandText = "SELECT * FROM [" + table + "]";
            command.CommandType = CommandType.Text;
            DataTable data = new DataTable();
            RSSDataAdapter adapter = new RSSDataAdapter();
            adapter.SelectCommand = command;
            adapter.Fill(data);
            data.TableName = table;
            return data;
        }

        [Fact]
        public void RssFeedIsOneViewWhoseItemsAreRows()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("timeout=30;uri=" + server.Url("/news.rss") + ";format=RSS;Other='UserAgent=RssTests/1.0'"))
            {
                DataTable data = ReadFirstView(connection);

                Assert.Equal("Local_News_Today", data.TableName);
                Assert.Equal(2, data.Rows.Count);
                DataRow first = data.Rows[0];
                Assert.Equal("First story", first["title"]);
                Assert.Equal("http://127.0.0.1/news/1", first["Link"]);
                Assert.Equal("The first & best story.", first["Description"]);
                Assert.Equal("http://127.0.0.1/img/1.jpg", first["EnclosureURL"]);
                Assert.Equal("http://127.0.0.1/img/1-large.jpg", first["MediaContentURL"]);
                Assert.Equal("http://127.0.0.1/img/1-small.jpg", first["MediaThumbnailURL"]);
                Assert.Equal("town\r\nweather", first["Category"]);
                Assert.Equal(new DateTime(2003, 6, 10, 4, 0, 0, DateTimeKind.Utc), ((DateTime)first["PubDate"]).ToUniversalTime());
                Assert.Equal("Local News: Today", first["FeedTitle"]);
                DataRow second = data.Rows[1];
                Assert.Equal("Second story", second["title"]);
                Assert.Equal("<p>Second</p>", second["Description"]);
                Assert.Equal(DBNull.Value, second["EnclosureURL"]);
                Assert.Equal("Local News: Today", second["FeedTitle"]);
                Assert.All(server.UserAgents, a => Assert.Equal("RssTests/1.0", a));
            }
        }

        [Fact]
        public void FtpFeedIsReadThroughTheFtpSessionAndAWrongPasswordFailsTheRead()
        {
            using (LocalFtpServer server = new LocalFtpServer("reader", "secret"))
            {
                using (RSSConnection connection = Open("timeout=30;uri=ftp://reader:secret@127.0.0.1:" + server.Port + "/feeds/news.rss;format=RSS"))
                {
                    DataTable data = ReadFirstView(connection);
                    Assert.Equal(2, data.Rows.Count);
                    Assert.Equal("Second story", data.Rows[1]["title"]);
                }
                Assert.Contains("CWD /feeds", server.Commands);
                Assert.Contains("RETR news.rss", server.Commands);

                using (RSSConnection connection = Open("timeout=30;uri=ftp://127.0.0.1:" + server.Port + "/feeds/news.rss;user=reader;password=wrong;format=RSS"))
                {
                    Exception error = Assert.ThrowsAny<Exception>(() => connection.GetSchema("TABLES", null));
                    Assert.Contains("530", error.Message);
                }
                Assert.Contains("PASS wrong", server.Commands);
            }
        }

        [Fact]
        public void AnFtpServerUrlWithoutAPathSetsItsHostAndPort()
        {
            RssDataProvider.FtpSession session = new RssDataProvider.FtpSession(null, null);
            session.SetServer("ftp://127.0.0.1:2121");
            Assert.Equal("127.0.0.1", session.GetRemoteHost());
            Assert.Equal(2121, session.GetRemotePort());
        }

        [Fact]
        public void AtomFeedIsOneViewWhoseEntriesAreRows()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/news.atom") + ";format=ATOM"))
            {
                DataTable data = ReadFirstView(connection);

                Assert.Equal("Atom_Sample", data.TableName);
                Assert.Equal(new[] { "Atom entry one", "Atom entry two" }, data.Rows.Cast<DataRow>().Select(r => (string)r["title"]).ToArray());
                Assert.Equal("http://127.0.0.1/atom/1", data.Rows[0]["LinkHRef"]);
                Assert.Equal("http://127.0.0.1/img/a1.jpg", data.Rows[0]["MediaThumbnailURL"]);
                Assert.Equal(DBNull.Value, data.Rows[1]["MediaThumbnailURL"]);
            }
        }

        [Fact]
        public void FirstQueryWritesTheSchemaFileWhenAskedOnUse()
        {
            string folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "rss-schema-" + Guid.NewGuid().ToString("N"));
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/news.rss") + ";GenerateSchemaFiles=OnUse;Location=" + folder))
            {
                Assert.False(System.IO.Directory.Exists(folder));
                ReadFirstView(connection);

                System.Xml.XmlDocument schema = new System.Xml.XmlDocument();
                schema.Load(System.IO.Path.Combine(folder, "Local_News_Today.rsd"));
                System.Xml.XmlElement enclosure = (System.Xml.XmlElement)schema.SelectSingleNode("//attr[@name='EnclosureUrl']");
                Assert.Equal("item/enclosure/@url", enclosure.GetAttribute("xpath"));
                Assert.Equal("true", ((System.Xml.XmlElement)schema.SelectSingleNode("//attr[@name='title']")).GetAttribute("key"));
            }
            System.IO.Directory.Delete(folder, true);
        }

        [Fact]
        public void FeedIsReadThroughASocks5FirewallWithItsUserAndPassword()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (LocalSocks5Server firewall = new LocalSocks5Server("fwuser", "fwpass"))
            using (RSSConnection connection = Open("timeout=30;firewall type=SOCKS5;firewall server=127.0.0.1;firewall port=" + firewall.Port
                + ";firewall user=fwuser;firewall password=fwpass;uri=" + server.Url("/news.rss") + ";format=RSS;Other='UserAgent=RssTests/1.0'"))
            {
                DataTable data = ReadFirstView(connection);

                Assert.Equal(new[] { "First story", "Second story" }, data.Rows.Cast<DataRow>().Select(r => (string)r["title"]).ToArray());
                Assert.NotEmpty(firewall.Destinations);
                Assert.All(firewall.Destinations, d => Assert.Equal(new Uri(server.Url("/")).Authority, d));
                Assert.All(firewall.Users, u => Assert.Equal("fwuser", u));
                Assert.All(server.UserAgents, a => Assert.Equal("RssTests/1.0", a));
            }
        }

        [Fact]
        public void FirewallThatRefusesTheUserFailsTheRead()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (LocalSocks5Server firewall = new LocalSocks5Server("fwuser", "fwpass"))
            using (RSSConnection connection = Open("firewall type=SOCKS5;firewall server=127.0.0.1;firewall port=" + firewall.Port
                + ";firewall user=fwuser;firewall password=wrong;uri=" + server.Url("/news.rss")))
            {
                Assert.Throws<RSSException>(() => connection.GetSchema("TABLES"));
                Assert.Empty(server.Paths);
            }
        }

        [Fact]
        public void SelectTakesTheNamedColumnsAndTheLimitAndRefusesAFilter()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/news.rss")))
            {
                DataTable data = new DataTable();
                new RSSDataAdapter("SELECT [EnclosureUrl], title FROM [Local_News_Today] LIMIT 1", connection).Fill(data);

                Assert.Equal(new[] { "EnclosureUrl", "title" }, data.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToArray());
                Assert.Single(data.Rows);
                Assert.Equal("http://127.0.0.1/img/1.jpg", data.Rows[0]["EnclosureUrl"]);
                Assert.Throws<RSSException>(() => new RSSCommand("SELECT * FROM [Other]", connection).ExecuteReader());
            }
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/news.rss") + ";SupportEnhancedSQL=false"))
            {
                Assert.Throws<NotSupportedException>(() => new RSSCommand("SELECT * FROM [Local_News_Today] WHERE title = 'x'", connection).ExecuteReader());
            }
        }

        [Fact]
        public void WhereAndOrderByAreTakenInMemoryOverTheFeedsItems()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/news.rss")))
            {
                DataTable data = new DataTable();
                new RSSDataAdapter("SELECT title, EnclosureURL FROM [Local_News_Today] WHERE EnclosureURL IS NULL OR title LIKE 'F%'", connection).Fill(data);
                Assert.Equal(new[] { "First story", "Second story" }, data.Rows.Cast<DataRow>().Select(r => (string)r["title"]).ToArray());

                RSSCommand command = new RSSCommand("SELECT title FROM [Local_News_Today] WHERE PubDate > @after ORDER BY title DESC", connection);
                command.Parameters.Add(new RSSParameter("@after", "2003-06-10T12:00:00"));
                data = new DataTable();
                new RSSDataAdapter(command).Fill(data);
                Assert.Equal(new[] { "Second story" }, data.Rows.Cast<DataRow>().Select(r => (string)r["title"]).ToArray());

                data = new DataTable();
                new RSSDataAdapter("SELECT title FROM [Local_News_Today] ORDER BY PubDate DESC LIMIT 1", connection).Fill(data);
                Assert.Equal("Second story", data.Rows[0]["title"]);

                Assert.Throws<RSSException>(() => new RSSCommand("SELECT * FROM [Local_News_Today] WHERE Missing = 1", connection).ExecuteReader());
            }
        }

        /// <summary>A UNION is refused: the feed's table whole (its left SELECT without its WHERE) is no answer to it.</summary>
        [Fact]
        public void AUnionIsRefused()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/news.rss")))
            {
                NotSupportedException refused = Assert.Throws<NotSupportedException>(() => new RSSCommand("SELECT title FROM [Local_News_Today] WHERE title = 'First story' UNION ALL SELECT title FROM [Local_News_Today] WHERE title = 'Second story'", connection).ExecuteReader());
                Assert.Equal("The UNION ALL is not evaluated in memory.", refused.Message);
            }
        }

        [Fact]
        public void GroupByDistinctAndJoinsOfTheFeedRunInMemory()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/news.rss")))
            {
                DataTable data = new DataTable();
                new RSSDataAdapter("SELECT FeedTitle, COUNT(*) AS Items, COUNT(EnclosureURL) AS Enclosed, SUM(EnclosureLength) AS Bytes FROM [Local_News_Today] GROUP BY FeedTitle", connection).Fill(data);
                DataRow group = Assert.Single(data.Rows.Cast<DataRow>());
                Assert.Equal(new object[] { "Local News: Today", 2, 1, 1234m }, group.ItemArray);

                data = new DataTable();
                new RSSDataAdapter("SELECT DISTINCT FeedTitle FROM [Local_News_Today]", connection).Fill(data);
                Assert.Equal("Local News: Today", Assert.Single(data.Rows.Cast<DataRow>())["FeedTitle"]);

                data = new DataTable();
                new RSSDataAdapter("SELECT a.title AS Earlier, b.title AS Later FROM [Local_News_Today] a LEFT JOIN [Local_News_Today] b ON a.PubDate < b.PubDate ORDER BY a.PubDate", connection).Fill(data);
                Assert.Equal(new[] { "First story", "Second story" }, data.Rows.Cast<DataRow>().Select(r => (string)r["Earlier"]).ToArray());
                Assert.Equal(new object[] { "Second story", DBNull.Value }, data.Rows.Cast<DataRow>().Select(r => r["Later"]).ToArray());
            }
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/news.rss") + ";SupportEnhancedSQL=false"))
            {
                Assert.Throws<NotSupportedException>(() => new RSSCommand("SELECT DISTINCT FeedTitle FROM [Local_News_Today]", connection).ExecuteReader());
            }
        }

        [Fact]
        public void MetadataTablesListTheFeedItsColumnsAndTheConnectionsSettings()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/news.rss") + ";RTK=SECRET-KEY"))
            {
                DataTable views = new DataTable();
                new RSSDataAdapter("SELECT TableName, TableType FROM sys_views WHERE TableName LIKE 'Local%'", connection).Fill(views);
                Assert.Equal("Local_News_Today", Assert.Single(views.Rows.Cast<DataRow>())["TableName"]);
                Assert.Equal("VIEW", views.Rows[0]["TableType"]);
                DataTable none = new DataTable();
                new RSSDataAdapter("SELECT * FROM sys_tables WHERE TableType = 'TABLE'", connection).Fill(none);
                Assert.Empty(none.Rows);

                RSSCommand columns = new RSSCommand("SELECT ColumnName, DataTypeName FROM sys_viewcolumns WHERE TableName = @t AND ColumnName LIKE '%URL'", connection);
                columns.Parameters.Add(new RSSParameter("@t", "Local_News_Today"));
                DataTable data = new DataTable();
                new RSSDataAdapter(columns).Fill(data);
                Assert.Contains("EnclosureUrl", data.Rows.Cast<DataRow>().Select(r => (string)r["ColumnName"]));
                Assert.All(data.Rows.Cast<DataRow>(), r => Assert.EndsWith("URL", (string)r["ColumnName"], StringComparison.OrdinalIgnoreCase));

                DataTable props = new DataTable();
                new RSSDataAdapter("SELECT Name, Value FROM sys_connection_props", connection).Fill(props);
                Assert.Equal(server.Url("/news.rss"), props.Select("Name = 'URI'").Single()["Value"]);
                Assert.Equal(DBNull.Value, props.Select("Name = 'RTK'").Single()["Value"]);
            }
        }

        /// <summary>A feed file is read in chunks of 10240 bytes: a character whose bytes a chunk's end splits stays whole.</summary>
        [Fact]
        public void FeedFileWithACharacterAcrossTheChunkBoundaryKeepsItsText()
        {
            string head = "<?xml version=\"1.0\" encoding=\"utf-8\"?><rss version=\"2.0\"><channel><title>Umlauts</title><item><title>Long</title><description>";
            // Each ü is two bytes, the first of them at an odd distance from byte 10240.
            head = head.Replace("<description>", (10240 - head.Length) % 2 == 0 ? " <description>" : "<description>");
            string text = new string('\u00fc', 6000);
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "rss-chunks-" + Guid.NewGuid().ToString("N") + ".rss");
            System.IO.File.WriteAllText(file, head + text + "</description></item></channel></rss>", new System.Text.UTF8Encoding(false));
            try
            {
                using (RSSConnection connection = Open("uri=" + file))
                {
                    DataTable data = ReadFirstView(connection);
                    Assert.Equal(text, Assert.Single(data.Rows.Cast<DataRow>())["Description"]);
                }
            }
            finally
            {
                System.IO.File.Delete(file);
            }
        }

        [Fact]
        public void TheErrorMessageXPathInputFailsTheReadWithTheMessageFound()
        {
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "rss-error-" + Guid.NewGuid().ToString("N") + ".xml");
            System.IO.File.WriteAllText(file, "<response><error>Quota exceeded</error></response>");
            try
            {
                RssDataProvider.ConfigReader inputs = new RssDataProvider.ConfigReader();
                inputs.Push("uri", file);
                inputs.Push("errormsgxpath", "/response/error");
                RssDataProvider.CacheException e = Assert.Throws<RssDataProvider.CacheException>(() => new RssDataProvider.ConfigSource(null, null).Exec(new RssDataProvider.XmlGetRowsOperation(), inputs, null));
                Assert.Equal("Quota exceeded", e.Message);
            }
            finally
            {
                System.IO.File.Delete(file);
            }
        }

        [Fact]
        public void TheJwtCertificateStoreTypeIsTakenByName()
        {
            RssDataProvider.ConfigReader inputs = new RssDataProvider.ConfigReader();
            inputs.Push("jwt_cert_store_type", "PFXFILE");
            Assert.Equal(2, RssDataProvider.OAuthContext.CreateFromConfig(inputs).GetJwtCertStoreType());
        }

        [Fact]
        public void FeedThatIsNotFoundFailsTheSchemaRead()
        {
            using (LocalFeedServer server = new LocalFeedServer())
            using (RSSConnection connection = Open("uri=" + server.Url("/missing.rss")))
            {
                RSSException e = Assert.Throws<RSSException>(() => connection.GetSchema("TABLES"));
                Assert.Contains("404", e.Message);
            }
        }
    }
}
