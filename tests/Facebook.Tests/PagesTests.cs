using System;
using System.Collections.Generic;
using System.Linq;
using EvdeFen.Sql;
using FacebookConnector;
using Xunit;

namespace Facebook.Tests
{
    /// <summary>
    /// The add-in's page read (DynamicLikes: SELECT * FROM Pages WHERE ID=@ID), begun behind the
    /// command's licence check: the statement runs on the session's data access chain, through the
    /// Pages schema script and the select operation, to a local Graph server reached through the
    /// ProxyServer/ProxyPort settings (TLS, accepted by SSLServerCert).
    /// </summary>
    public class PagesTests
    {
        private static IResultSet Select(LocalGraphServer server, string id)
        {
            return Select(server, "SELECT * FROM Pages WHERE ID=@ID", id);
        }

        private static IResultSet Select(LocalGraphServer server, string sql, string id, params string[] extra)
        {
            ConnectionProperties settings = new ConnectionProperties();
            for (int i = 0; i + 1 < extra.Length; i += 2)
                settings.Set(extra[i], extra[i + 1]);
            settings.Set("OAuthAccessToken", "page-token");
            settings.Set("Version", "2.12");
            settings.Set("ProxyServer", "127.0.0.1");
            settings.Set("ProxyPort", server.Port.ToString());
            settings.Set("SSLServerCert", server.Thumbprint);
            ConnectionSession session = new DefaultProviderConnection("test");
            session.Configure(settings);
            session.Open();
            AdoStatement statement = new System.Data.CData.Facebook.StatementFactory().CreateStatement(session, 1, sql);
            QueryParameterCollection parameters = new QueryParameterCollection();
            if (id != null)
                parameters.Add(new QueryParameter("@ID", id));
            return statement.GetResultSet(parameters);
        }

        private static Dictionary<string, object> Row(IResultSet result)
        {
            Dictionary<string, object> row = new Dictionary<string, object>();
            ColumnInfo[] columns = result.GetMetadata();
            for (int i = 0; i < columns.Length; i++)
                row[columns[i].GetColumnName()] = result.GetValue(i);
            return row;
        }

        [Fact]
        public void PageByIdBecomesOneGraphRequestAndOneRow()
        {
            string json = "{\"id\":\"20531316728\",\"name\":\"Example Page\",\"category\":\"Company\",\"link\":\"https://www.facebook.com/example\"," +
                          "\"about\":\"About it\",\"description\":\"Described\",\"location\":{\"street\":\"1 Main St\",\"city\":\"Springfield\",\"country\":\"United States\",\"zip\":\"12345\",\"latitude\":37.48,\"longitude\":-122.15}," +
                          "\"phone\":\"555-0100\",\"website\":\"example.com\",\"founded\":\"2004\",\"mission\":\"To connect\",\"fan_count\":1234,\"checkins\":56,\"talking_about_count\":78,\"were_here_count\":90}";
            using (LocalGraphServer server = new LocalGraphServer(r => r.Target.Contains("/me/accounts") ? "{\"data\":[]}" : json))
            {
                IResultSet result = Select(server, "20531316728");

                Assert.True(result.Next());
                Dictionary<string, object> row = Row(result);
                Assert.False(result.Next());

                // The pages the account manages are read first (their tokens replace the user's for them); then the page.
                Assert.Equal(2, server.Requests.Count);
                Assert.StartsWith("/v2.12/me/accounts?", server.Requests[0].Target);
                LocalGraphServer.Request request = server.Requests[1];
                Assert.Equal("graph.facebook.com:443", request.Host);
                Assert.Equal("GET", request.Method);
                Uri target = new Uri("https://graph.facebook.com" + request.Target);
                Assert.Equal("/v2.12/20531316728/", target.AbsolutePath);
                Dictionary<string, string> query = target.Query.TrimStart('?').Split('&').Select(p => p.Split(new[] { '=' }, 2)).ToDictionary(p => p[0], p => Uri.UnescapeDataString(p[1]));
                Assert.Equal("page-token", query["access_token"]);
                // Top-level fields (location{street,city,...} is one).
                string[] fields = System.Text.RegularExpressions.Regex.Split(query["fields"], ",(?![^{]*})").Select(f => f.Trim().Split('{')[0]).ToArray();
                foreach (string field in new[] { "id", "name", "category", "link", "about", "description", "location", "phone", "website", "founded", "mission", "fan_count", "checkins", "talking_about_count", "were_here_count" })
                    Assert.Contains(field, fields);

                Assert.Equal("20531316728", row["ID"]);
                Assert.Equal("Example Page", row["Name"]);
                Assert.Equal("Company", row["Category"]);
                Assert.Equal("https://www.facebook.com/example", row["Link"]);
                Assert.Equal("About it", row["About"]);
                Assert.Equal("Described", row["Description"]);
                Assert.Equal("1 Main St", row["LocationStreet"]);
                Assert.Equal("Springfield", row["LocationCity"]);
                Assert.Equal("United States", row["LocationCountry"]);
                Assert.Equal("12345", row["LocationZip"]);
                Assert.Equal(37.48, row["LocationLatitude"]);
                Assert.Equal("555-0100", row["Phone"]);
                Assert.Equal("example.com", row["Website"]);
                Assert.Equal("2004", row["Founded"]);
                Assert.Equal("To connect", row["Mission"]);
                Assert.Equal(1234, row["Likes"]);
                Assert.Equal(56, row["Checkins"]);
                Assert.Equal(78, row["TalkingAboutCount"]);
                Assert.Equal(90, row["WereHereCount"]);
            }
        }
    
        [Fact]
        public void ManagedPagesFollowTheNextPageLink()
        {
            // Without an ID the pages the account manages are listed; paging.next is followed as
            // the server gives it until a page has none.
            using (LocalGraphServer server = new LocalGraphServer(r => r.Target.Contains("after=P2")
                ? "{\"data\":[{\"id\":\"3\",\"name\":\"Third\"}]}"
                : "{\"data\":[{\"id\":\"1\",\"name\":\"First\"},{\"id\":\"2\",\"name\":\"Second\"}],\"paging\":{\"next\":\"https://graph.facebook.com/v2.12/me/accounts?after=P2\"}}"))
            {
                IResultSet result = Select(server, "SELECT * FROM Pages", null);
                System.Collections.Generic.List<string> names = new System.Collections.Generic.List<string>();
                int name = Array.FindIndex(result.GetMetadata(), c => c.GetColumnName() == "Name");
                while (result.Next())
                    names.Add((string)result.GetValue(name));
                Assert.Equal(new[] { "First", "Second", "Third" }, names);
                // The account's pages are read once for their tokens, then listed by the query.
                Assert.Equal(4, server.Requests.Count);
                Assert.All(server.Requests, r => Assert.StartsWith("/v2.12/me/accounts?", r.Target));
            }
        }

        private static string AccessToken(LocalGraphServer.Request request)
        {
            Uri target = new Uri("https://graph.facebook.com" + request.Target);
            return target.Query.TrimStart('?').Split('&').Select(p => p.Split(new[] { '=' }, 2)).Where(p => p[0] == "access_token").Select(p => Uri.UnescapeDataString(p[1])).Single();
        }

        [Fact]
        public void APageTheAccountManagesIsReadWithThePageToken()
        {
            using (LocalGraphServer server = new LocalGraphServer(r => r.Target.Contains("/me/accounts")
                ? "{\"data\":[{\"id\":\"42\",\"username\":\"OurPage\",\"access_token\":\"token-of-42\"}]}"
                : "{\"id\":\"42\",\"name\":\"Ours\"}"))
            {
                IResultSet result = Select(server, "42");
                Assert.True(result.Next());
                Assert.Equal("page-token", AccessToken(server.Requests[0]));
                Assert.Equal("token-of-42", AccessToken(server.Requests.Last()));
                Assert.Contains("/42/", server.Requests.Last().Target);
            }
        }

        [Fact]
        public void AuthenticateAsPageTakesTheTokenOfThePageNamedAndRefusesOneNotManaged()
        {
            Func<LocalGraphServer.Request, string> answer = r => r.Target.Contains("/me/accounts")
                ? "{\"data\":[{\"id\":\"42\",\"name\":\"Our Page\",\"access_token\":\"token-of-42\"}]}"
                : "{\"id\":\"7\",\"name\":\"Other\"}";
            using (LocalGraphServer server = new LocalGraphServer(answer))
            {
                IResultSet result = Select(server, "SELECT * FROM Pages WHERE ID=@ID", "7", "AuthenticateAsPage", "our page");
                Assert.True(result.Next());
                Assert.Equal("token-of-42", AccessToken(server.Requests.Last()));
                Assert.Contains("/7/", server.Requests.Last().Target);
            }
            using (LocalGraphServer server = new LocalGraphServer(answer))
            {
                Exception e = Assert.ThrowsAny<Exception>(() => Select(server, "SELECT * FROM Pages WHERE ID=@ID", "7", "AuthenticateAsPage", "Someone Else").Next());
                Assert.Contains("Unable to authenticate as Someone Else", e.Message);
            }
        }
    }
}
