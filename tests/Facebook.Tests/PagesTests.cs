/*
 * Runs the Pages read of the Graph provider against LocalGraphServer, reached as an HTTPS proxy
 * whose certificate thumbprint is accepted. The full statement path is expected to fail before
 * sending anything. Most tests therefore drive the later pieces directly: FacebookOperation with
 * hand-made request inputs, the filter builder alone, the account-page token lookup and the
 * throttle. Session builds each connection with the same token, version and proxy settings, and
 * Inputs mirrors them as request inputs. Context wraps a session and an optional query in a
 * RequestContext, and Query parses a recorded request's query string for assertions.
 */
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
    /// command's licence check. Through the session's data access chain it stops where every
    /// operation copies the connection settings into its request: that step decrypts the embedded
    /// client secret first, hidden data that is not decoded. The steps behind it run on their own,
    /// with the request inputs that step would give, against a local Graph server reached through
    /// the proxy settings (TLS, accepted by the server certificate's thumbprint).
    /// </summary>
    public class PagesTests
    {
        private const string Sql = "SELECT * FROM Pages WHERE ID=@ID";

        private static ConnectionSession Session(LocalGraphServer server, params string[] extra)
        {
            ConnectionProperties settings = new ConnectionProperties();
            // extra is read as name-value pairs, and an odd trailing name is ignored because the
            // loop needs i + 1 in range. Extras are set before the fixed settings, so a pair
            // naming one of those is overwritten.
            for (int i = 0; i + 1 < extra.Length; i += 2)
                settings.Set(extra[i], extra[i + 1]);
            settings.Set("OAuthAccessToken", "page-token");
            settings.Set("Version", "2.12");
            settings.Set("ProxyServer", "127.0.0.1");
            settings.Set("ProxyPort", server.Port.ToString());
            // ProxyServer and ProxyPort send the requests to the local server, and its certificate
            // thumbprint makes its TLS accepted.
            settings.Set("SSLServerCert", server.Thumbprint);
            ConnectionSession session = new DefaultProviderConnection("test");
            session.Configure(settings);
            // Opened here, so every test starts from an open session.
            session.Open();
            return session;
        }

        /// <summary>The inputs the connection settings step puts into a request (token, version, proxy, certificate).</summary>
        private static ResultRow Inputs(LocalGraphServer server)
        {
            // Same values as the session settings, under the request-input names: AccessToken,
            // proxy_server, proxy_port and sslcert stand for OAuthAccessToken, ProxyServer,
            // ProxyPort and SSLServerCert.
            ResultRow inputs = new ResultRow();
            inputs.Set("AccessToken", "page-token");
            inputs.Set("Version", "2.12");
            inputs.Set("proxy_server", "127.0.0.1");
            inputs.Set("proxy_port", server.Port.ToString());
            inputs.Set("sslcert", server.Thumbprint);
            return inputs;
        }

        /// <summary>The objects the script layer gives an operation's context.</summary>
        private static RequestContext Context(ConnectionSession session, SqlParser query, QueryParameterCollection parameters)
        {
            // Keys compare case-insensitively; query and parameters are null for the tests that
            // run no statement.
            Dictionary<string, object> objects = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            objects["connection"] = session;
            objects["language.service"] = new ServiceProvider(session);
            objects["query"] = query;
            objects["parameters"] = parameters;
            return new RequestContext(new ResultRow(), objects);
        }

        private static QueryParameterCollection Id(string id)
        {
            QueryParameterCollection parameters = new QueryParameterCollection();
            // The parameter name keeps its @, as written in Sql.
            parameters.Add(new QueryParameter("@ID", id));
            return parameters;
        }

        private static string AccessToken(LocalGraphServer.Request request)
        {
            // Single throws when the request has no access_token, so a missing token fails the
            // assertion.
            return Query(request).Where(p => p.Key == "access_token").Select(p => p.Value).Single();
        }

        private static Dictionary<string, string> Query(LocalGraphServer.Request request)
        {
            // The recorded Target holds only a path and query, so a fixed scheme and host are
            // prefixed just to let Uri split the query. Pairs with no = are dropped, only the
            // first = splits a pair, and values are unescaped; for example, ?access_token=a%2Cb&x
            // gives access_token a,b and drops x.
            Uri target = new Uri("https://graph.facebook.com" + request.Target);
            return target.Query.TrimStart('?').Split('&').Select(p => p.Split(new[] { '=' }, 2)).Where(p => p.Length == 2).ToDictionary(p => p[0], p => Uri.UnescapeDataString(p[1]));
        }

        [Fact]
        public void PageByIdStopsAtTheHiddenClientSecretBeforeAnyRequest()
        {
            // The statement through the Pages script and the select operation: its first step
            // decrypts the embedded client secret, also when the user's own client and token are
            // set, and that stays hidden; so the read ends there and nothing is sent.
            using (LocalGraphServer server = new LocalGraphServer(r => "{\"id\":\"1\"}"))
            {
                ConnectionSession session = Session(server, "OAuthClientId", "own-client", "OAuthClientSecret", "own-secret");
                AdoStatement statement = new System.Data.CData.Facebook.StatementFactory().CreateStatement(session, 1, Sql);
                // The failure comes on the first Next, and Assert.Empty then shows that the server
                // saw no request at all.
                FilterException ex = Assert.Throws<FilterException>(() => statement.GetResultSet(Id("1")).Next());
                Assert.Contains("not decoded", ex.Message);
                Assert.Empty(server.Requests);
            }
        }

        [Fact]
        public void TheMetadataTablesAnswerInFrontOfTheHiddenClientSecret()
        {
            using (LocalGraphServer server = new LocalGraphServer(r => "{}"))
            {
                ConnectionSession session = Session(server);
                // sys_tables is answered from the provider's own metadata, so Pages is listed
                // without any request.
                IResultSet tables = new System.Data.CData.Facebook.StatementFactory().CreateStatement(session, 1, "SELECT * FROM sys_tables").GetResultSet(new QueryParameterCollection());
                List<string> names = new List<string>();
                while (tables.Next())
                    names.Add((string)tables.GetValue(Array.FindIndex(tables.GetMetadata(), c => c.GetColumnName() == "TableName")));
                Assert.Contains("Pages", names);
                Assert.Empty(server.Requests);
            }
        }

        [Fact]
        public void PageByIdBecomesOneGraphRequestAndARowWithTheAddInColumns()
        {
            // The select operation's steps past the connection settings: the statement's filters
            // and field list (FacebookFilterBuilder over the Pages columns), the request run as the
            // operation runs it (account page tokens first, then the page by its ID), and the
            // answer's values put under the table's columns.
            string json = "{\"id\":\"20531316728\",\"name\":\"Example Page\",\"category\":\"Company\",\"link\":\"https://www.facebook.com/example\"," +
                          "\"about\":\"About it\",\"description\":\"Described\",\"location\":{\"street\":\"1 Main St\",\"city\":\"Springfield\",\"country\":\"United States\",\"zip\":\"12345\",\"latitude\":37.48,\"longitude\":-122.15}," +
                          "\"phone\":\"555-0100\",\"website\":\"example.com\",\"founded\":\"2004\",\"mission\":\"To connect\",\"fan_count\":1234,\"checkins\":56,\"talking_about_count\":78,\"were_here_count\":90}";
            // The handler answers the account-page lookup with an empty list, so the page read
            // keeps the session's own token; every other request gets the page JSON.
            using (LocalGraphServer server = new LocalGraphServer(r => r.Target.Contains("/me/accounts") ? "{\"data\":[]}" : json))
            {
                ConnectionSession session = Session(server);
                // The statement as the operation reads it, its @ID bound by the layer above.
                SqlParser query = SqlParser.Parse("SELECT * FROM Pages WHERE ID='20531316728'");
                QueryParameterCollection parameters = new QueryParameterCollection();
                RequestContext context = Context(session, query, parameters);
                FacebookOperation operation = new FacebookOperation();
                operation.Context = context;
                operation.Connection = session;
                operation.Query = query;
                operation.Parameters = parameters;
                operation.Batch = new FacebookFilterBuilder();
                operation.RequestParams = Inputs(server);
                // LoadColumns fills operation.Columns, which the filter and field-list builders
                // read next.
                operation.LoadColumns();

                SqlStatement statement = query.GetStatement();
                // BuildFilters keys each WHERE condition as column[operator], e.g. id[=] for
                // ID='20531316728', and the ID request input is set from that key's entry.
                CountingMap<string, string> where = operation.Batch.BuildFilters(statement, parameters, operation.Columns, false);
                operation.RequestParams.Set("ID", where.H("id[=]"));
                // The field list comes from the statement and the Pages columns; nested values
                // such as the location ones form one brace-grouped field, as the assertion below
                // splits them.
                operation.RequestParams.Set("Fields", operation.Batch.BuildFieldList(statement, operation.Columns, where, context.iK()));
                operation.ActiveRequest = new EntityGet();
                // ExecuteThrottled runs the EntityGet request, and the server sees the account
                // lookup before the page itself. ProcessRows then puts the JSON values into the
                // context's rows under the table's column names.
                operation.ExecuteThrottled(operation);
                operation.ProcessRows(where, operation.Batch, false);

                // Two requests: the account-page lookup first, then the page by its ID.
                Assert.Equal(2, server.Requests.Count);
                Assert.StartsWith("/v2.12/me/accounts?", server.Requests[0].Target);
                LocalGraphServer.Request request = server.Requests[1];
                // Host is the CONNECT target, so the proxied request still names the Graph host
                // and port.
                Assert.Equal("graph.facebook.com:443", request.Host);
                Assert.Equal("GET", request.Method);
                Assert.StartsWith("/v2.12/20531316728/?", request.Target);
                Dictionary<string, string> inputs = Query(request);
                Assert.Equal("page-token", inputs["access_token"]);
                // Top-level fields (location{street,city,...} is one).
                string[] fields = System.Text.RegularExpressions.Regex.Split(inputs["fields"], ",(?![^{]*})").Select(f => f.Trim().Split('{')[0]).ToArray();
                foreach (string field in new[] { "id", "name", "category", "link", "about", "description", "location", "phone", "website", "founded", "mission", "fan_count", "checkins", "talking_about_count", "were_here_count" })
                    Assert.Contains(field, fields);

                IParameterBag row = context.Rows().Single();
                Assert.Equal("20531316728", row.GetValue("ID"));
                Assert.Equal("Example Page", row.GetValue("Name"));
                Assert.Equal("Company", row.GetValue("Category"));
                Assert.Equal("https://www.facebook.com/example", row.GetValue("Link"));
                Assert.Equal("About it", row.GetValue("About"));
                Assert.Equal("Described", row.GetValue("Description"));
                Assert.Equal("1 Main St", row.GetValue("LocationStreet"));
                Assert.Equal("Springfield", row.GetValue("LocationCity"));
                Assert.Equal("United States", row.GetValue("LocationCountry"));
                Assert.Equal("12345", row.GetValue("LocationZip"));
                // Numbers come back as text: latitude 37.48 as "37.48", and fan_count 1234 under
                // the Likes column.
                Assert.Equal("37.48", row.GetValue("LocationLatitude"));
                Assert.Equal("555-0100", row.GetValue("Phone"));
                Assert.Equal("example.com", row.GetValue("Website"));
                Assert.Equal("2004", row.GetValue("Founded"));
                Assert.Equal("To connect", row.GetValue("Mission"));
                Assert.Equal("1234", row.GetValue("Likes"));
                Assert.Equal("56", row.GetValue("Checkins"));
                Assert.Equal("78", row.GetValue("TalkingAboutCount"));
                Assert.Equal("90", row.GetValue("WereHereCount"));
            }
        }

        /// <summary>
        /// The column's extra metadata other:supportedfilters LIKE is what lets the pattern reach
        /// the filters. Keys use the lowercased column name, giving name[starts_with], and no
        /// not_contains entry may appear.
        /// </summary>
        [Fact]
        public void ALikePatternOnAFilterableColumnIsSentAsItsMatch()
        {
            // A text column whose filters take LIKE: 'Exam%' is sent as starts_with Exam.
            SharePointProvider.RequestParameters extra = new SharePointProvider.RequestParameters();
            extra.Add("other:supportedfilters", "LIKE");
            ColumnMetadata columns = new ColumnMetadata(new[] { new EvdeFen.Sql.ColumnInfo(0, "Name", null, null, "Pages", null, "Name", null, 12, 255, 0, 0, "string", false, false, false, true, false, false, false, "", "", extra) });
            SqlStatement statement = SqlParser.Parse("SELECT * FROM Pages WHERE Name LIKE 'Exam%'").GetStatement();
            CountingMap<string, string> where = new FacebookFilterBuilder().BuildFilters(statement, new QueryParameterCollection(), columns, false);
            Assert.Equal("Exam", where.H("name[starts_with]"));
            Assert.False(where.ContainsKey("name[not_contains]"));
        }

        [Fact]
        public void APageTheAccountManagesTakesItsPageToken()
        {
            // Before each request the pages the account manages are read, following paging.next
            // as the server gives it; a request on one of them takes that page's token.
            using (LocalGraphServer server = new LocalGraphServer(r => r.Target.Contains("after=P2")
                ? "{\"data\":[{\"id\":\"42\",\"username\":\"OurPage\",\"access_token\":\"token-of-42\"}]}"
                : "{\"data\":[{\"id\":\"1\",\"username\":\"First\",\"access_token\":\"token-of-1\"}],\"paging\":{\"next\":\"https://graph.facebook.com/v2.12/me/accounts?after=P2\"}}"))
            {
                ConnectionSession session = Session(server);
                RequestContext context = Context(session, null, null);
                ResultRow inputs = Inputs(server);
                inputs.Set("ID", "42");
                // ID 42 is a managed page that appears only on the second page of accounts.
                AccessTokenHelper.W(context, session, inputs);

                Assert.Equal("token-of-42", inputs.GetValue("AccessToken"));
                Assert.Equal(2, server.Requests.Count);
                Assert.All(server.Requests, r => Assert.StartsWith("/v2.12/me/accounts?", r.Target));
                // Both lookups go out with the session's own token, not a page token.
                Assert.All(server.Requests, r => Assert.Equal("page-token", AccessToken(r)));
                Assert.Contains("after=P2", server.Requests[1].Target);
                // The account's inputs are put back for the request that follows.
                Assert.Equal("42", inputs.GetValue("ID"));
                // RelationType and URL are empty afterwards, as they were before the lookup.
                Assert.True(string.IsNullOrEmpty(inputs.GetValue("RelationType")));
                Assert.True(string.IsNullOrEmpty(inputs.GetValue("URL")));
            }
        }

        /// <summary>
        /// ClearCaches drops the account pages read by the first resolve, so the second resolve
        /// reads them again: two resolves make two requests, and the second still gives
        /// token-of-42.
        /// </summary>
        [Fact]
        public void AfterClearCachesTheAccountPagesAreReadAgain()
        {
            using (LocalGraphServer server = new LocalGraphServer(r => "{\"data\":[{\"id\":\"42\",\"username\":\"OurPage\",\"access_token\":\"token-of-42\"}]}"))
            {
                ConnectionSession session = Session(server);
                AccountTokenResolver resolver = new AccountTokenResolver();
                ResultRow inputs = Inputs(server);
                inputs.Set("ID", "42");
                resolver.ResolveAccessToken(Context(session, null, null), inputs);
                resolver.ClearCaches();
                // Fresh inputs for the second resolve, so its token can't be left over from the
                // first call.
                inputs = Inputs(server);
                inputs.Set("ID", "42");
                resolver.ResolveAccessToken(Context(session, null, null), inputs);
                Assert.Equal("token-of-42", inputs.GetValue("AccessToken"));
                Assert.Equal(2, server.Requests.Count);
            }
        }

        [Fact]
        public void AFailedAccountReadIsReadAgainAndPutsTheInputsBack()
        {
            int calls = 0;
            // The first account read is answered with a Graph error, and every later one with the
            // page list.
            using (LocalGraphServer server = new LocalGraphServer(r => ++calls == 1 ? "{\"error\":{\"message\":\"Try later\"}}" : "{\"data\":[{\"id\":\"42\",\"username\":\"OurPage\",\"access_token\":\"token-of-42\"}]}"))
            {
                ConnectionSession session = Session(server);
                AccountTokenResolver resolver = new AccountTokenResolver();
                ResultRow inputs = Inputs(server);
                inputs.Set("ID", "42");
                inputs.Set("RelationType", "posts");
                // The failure must put RelationType back and must not be cached, since the same
                // resolver then succeeds on its second read.
                Assert.ThrowsAny<Exception>(() => resolver.ResolveAccessToken(Context(session, null, null), inputs));
                Assert.Equal("posts", inputs.GetValue("RelationType"));
                resolver.ResolveAccessToken(Context(session, null, null), inputs);
                Assert.Equal("token-of-42", inputs.GetValue("AccessToken"));
            }
        }

        /// <summary>An ad account request whose answer reports the account's usage.</summary>
        private sealed class UsageRequest : IRequestHandler
        {
            /// <summary>
            /// The value this fake request reports as its x-ad-account-usage output; 0.96 is used
            /// to reach the limit.
            /// </summary>
            public string Usage = "0";
            public void Execute(IRequestContext context)
            {
                context.SetOutput("x-ad-account-usage", Usage);
                context.iU();
            }
            public string GetDescription() { return ""; }
        }

        [Fact]
        public void UsageAtTheLimitAfterTheFirstWindowStillWaits()
        {
            // ThrottleSeconds 2: the usage reaches the limit after the first two seconds; the next
            // request waits until two seconds after the one that reported it.
            using (LocalGraphServer server = new LocalGraphServer(r => "{\"data\":[]}"))
            {
                ConnectionSession session = Session(server);
                FacebookOperation operation = new FacebookOperation();
                operation.Context = Context(session, null, null);
                operation.Connection = session;
                // throttleSeconds is a private field on ReportRequestBase, so reflection sets it
                // to 2 seconds.
                typeof(ReportRequestBase).GetField("throttleSeconds", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).SetValue(operation, 2);
                UsageRequest request = new UsageRequest();
                operation.ThrottleRequest(request, Inputs(server), operation, "x-ad-account-usage");
                // Sleeping 3 seconds puts the next usage report past the first 2-second window.
                System.Threading.Thread.Sleep(3000);
                request.Usage = "0.96";
                // This call reports 0.96, at the limit, so the call after it must wait until 2
                // seconds after this one.
                operation.ThrottleRequest(request, Inputs(server), operation, "x-ad-account-usage");
                System.Diagnostics.Stopwatch watch = System.Diagnostics.Stopwatch.StartNew();
                operation.ThrottleRequest(request, Inputs(server), operation, "x-ad-account-usage");
                // The bound is loose: the expected wait is close to 2 seconds, less the little
                // time taken since the reporting call.
                Assert.True(watch.Elapsed.TotalSeconds >= 0.9, "waited " + watch.Elapsed);
            }
        }

        [Fact]
        public void AuthenticateAsPageTakesTheTokenOfThePageNamedAndRefusesOneNotManaged()
        {
            // Every request gets one managed page, 42, named Our Page.
            Func<LocalGraphServer.Request, string> answer = r => "{\"data\":[{\"id\":\"42\",\"name\":\"Our Page\",\"access_token\":\"token-of-42\"}]}";
            using (LocalGraphServer server = new LocalGraphServer(answer))
            {
                ConnectionSession session = Session(server, "AuthenticateAsPage", "our page");
                RequestContext context = Context(session, null, null);
                ResultRow inputs = Inputs(server);
                Assert.True(AccessTokenHelper.y(session));
                AccessTokenHelper.x(context, session, inputs);
                // AuthenticateAsPage "our page" matches Our Page despite the case difference, and
                // that page's token replaces the input's.
                Assert.Equal("token-of-42", inputs.GetValue("AccessToken"));
                // The single lookup itself goes out with the session's own token.
                Assert.Equal("page-token", AccessToken(server.Requests.Single()));
            }
            using (LocalGraphServer server = new LocalGraphServer(answer))
            {
                ConnectionSession session = Session(server, "AuthenticateAsPage", "Someone Else");
                Exception e = Assert.ThrowsAny<Exception>(() => AccessTokenHelper.x(Context(session, null, null), session, Inputs(server)));
                // A page name not among the managed pages fails with a message naming it.
                Assert.Contains("Unable to authenticate as Someone Else", e.Message);
            }
        }

        [Fact]
        public void APageNotManagedLeavesTheRequestInputsAsTheyWere()
        {
            // The accounts search borrows RelationType, Target and URL (two pages of accounts);
            // refused, the request keeps its own values for the query that follows.
            using (LocalGraphServer server = new LocalGraphServer(r => r.Target.Contains("after=P2")
                ? "{\"data\":[{\"id\":\"42\",\"name\":\"Our Page\",\"access_token\":\"token-of-42\"}]}"
                : "{\"data\":[{\"id\":\"1\",\"name\":\"First\",\"access_token\":\"token-of-1\"}],\"paging\":{\"next\":\"https://graph.facebook.com/v2.12/me/accounts?after=P2\"}}"))
            {
                ConnectionSession session = Session(server, "AuthenticateAsPage", "Someone Else");
                ResultRow inputs = Inputs(server);
                inputs.Set("RelationType", "posts");
                inputs.Set("Target", "20531316728");
                Assert.ThrowsAny<Exception>(() => AccessTokenHelper.x(Context(session, null, null), session, inputs));
                // Both pages of accounts were read before the refusal.
                Assert.Equal(2, server.Requests.Count);
                Assert.Equal("posts", inputs.GetValue("RelationType"));
                Assert.Equal("20531316728", inputs.GetValue("Target"));
                // URL was empty before the search and is empty again afterwards.
                Assert.True(string.IsNullOrEmpty(inputs.GetValue("URL")));
            }
        }
    }
}
