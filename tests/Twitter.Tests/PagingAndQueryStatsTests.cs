/*
 * Drives paging commands against the local server and checks the query strings they build. Ad
 * stats for many entity ids are split into requests of 19, with the remainder carried in the next
 * page token. A user search started at a given page reports the following page. Rows in
 * sys_querystats can be filtered by connection id. Input supplies the shared credentials and proxy
 * settings, and Query reads one unescaped parameter from a recorded target.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.CData.Twitter;
using EvdeFen.Sql;
using Twitter.Connector;
using Xunit;

namespace Twitter.Tests
{
    public class PagingAndQueryStatsTests
    {
        private sealed class Rows : IRowReceiver
        {
            public readonly List<ExecutionContext2> All = new List<ExecutionContext2>();
            public void ReceiveRow(ExecutionContext2 row) { All.Add(row); }
        }

        private static RecordAdapter Input(LocalTwitterServer server)
        {
            RecordAdapter input = new RecordAdapter();
            input.SetValue("oauth_client_id", "consumer-key");
            input.SetValue("oauth_client_secret", "consumer-secret");
            input.SetValue("token", "access-token");
            input.SetValue("secret_key", "access-secret");
            input.SetValue("proxy_server", "127.0.0.1");
            input.SetValue("proxy_port", server.Port.ToString());
            input.SetValue("sslcert", server.Thumbprint);
            return input;
        }

        /// <summary>
        /// Takes the text after the first '?'. With no '?', IndexOf gives -1, so the whole target
        /// is used. Returns the first pair that starts with name=, unescaped, or null when none
        /// does.
        /// </summary>
        private static string Query(LocalTwitterServer.Request request, string name)
        {
            foreach (string pair in request.Target.Substring(request.Target.IndexOf('?') + 1).Split('&'))
                if (pair.StartsWith(name + "="))
                    return Uri.UnescapeDataString(pair.Substring(name.Length + 1));
            return null;
        }

        [Fact]
        public void AdStatsForManyEntitiesAreRequestedNineteenAtATimeAcrossPages()
        {
            // 40 ids: the first page asks for 19 and hands the rest on as its next page token,
            // which the second page splits again.
            string accounts = "{\"data\":[{\"id\":\"acc\",\"name\":\"a\"}]}";
            string stats = "{\"data\":[{\"id\":\"c1\"}],\"request\":{\"params\":{\"entity\":\"CAMPAIGN\"}}}";
            // The account lookup and the stats calls share one server and are told apart by path.
            using (LocalTwitterServer server = new LocalTwitterServer(r => r.Target.StartsWith("/6/accounts") ? accounts : stats))
            {
                // Forty quoted ids in parentheses: ('c1','c2',…,'c40').
                string ids = "(" + string.Join(",", Enumerable.Range(1, 40).Select(i => "'c" + i + "'")) + ")";
                string next = null;
                for (int page = 0; page < 2; page++)
                {
                    RecordAdapter input = Input(server);
                    input.SetValue("accountId", "acc");
                    input.SetValue("entity", "CAMPAIGN");
                    input.SetValue("entityId", ids);
                    input.SetValue("granularity", "TOTAL");
                    input.SetValue("starttime", "2020-01-01T00:00:00Z");
                    input.SetValue("endtime", "2020-01-02T00:00:00Z");
                    if (next != null)
                        input.SetValue("rows@next", next + "|1");
                    Rows rows = new Rows();
                    new AccountStatsCommand().Execute(new ContextWrapper(input, rows));
                    // The last row of each page carries nextpage, the token for the following
                    // call.
                    next = rows.All.Last().GetValue("nextpage");
                }
                List<LocalTwitterServer.Request> statRequests = server.Requests.Where(r => r.Target.StartsWith("/6/stats/")).ToList();
                // Two pages make two stats requests, c1–c19 and then c20–c38; c39 and c40 would
                // need a third page, which the loop never runs.
                Assert.Equal(2, statRequests.Count);
                Assert.Equal(string.Join(",", Enumerable.Range(1, 19).Select(i => "c" + i)), Query(statRequests[0], "entity_ids"));
                Assert.Equal(string.Join(",", Enumerable.Range(20, 19).Select(i => "c" + i)), Query(statRequests[1], "entity_ids"));
            }
        }

        [Fact]
        public void UserSearchFromAGivenPageOffersTheFollowingPageNext()
        {
            using (LocalTwitterServer server = new LocalTwitterServer(r => "[{\"id\":7,\"screen_name\":\"alice\"}]"))
            {
                RecordAdapter input = Input(server);
                input.SetValue("searchterms", "news");
                input.SetValue("page", "5");
                Rows rows = new Rows();
                new UserSearch().Execute(new ContextWrapper(input, rows));

                // The given page is sent unchanged and nextpage is one more: page 5 gives 6.
                Assert.Equal("5", Query(server.Requests.Single(), "page"));
                Assert.Equal("6", rows.All.Single().GetValue("nextpage"));
            }
        }

        [Fact]
        public void QueryStatsCanBeSelectedByConnectionId()
        {
            // Registered as TwitterCommand registers each statement (the command itself stays
            // behind the licence check).
            QueryStatsRegistry.Start("stats-a", "SELECT * FROM Tweets");
            // The registry is static, so both entries are visible to the connection created next,
            // and the ConnectionId filter must return only stats-b.
            QueryStatsRegistry.Start("stats-b", "SELECT * FROM Users");
            using (TwitterConnection connection = new TwitterConnection("OAuth Access Token=at"))
            {
                IResultSet result = connection.GetDataAccess().ExecuteQuery(
                    new SQLQuery(SqlParser.Parse("SELECT ConnectionId, Sql FROM sys_querystats WHERE ConnectionId = 'stats-b'"), 1), new QueryParameterCollection(), 0);
                Assert.True(result.Next());
                Assert.Equal("stats-b", result.GetValue(0));
                Assert.Equal("SELECT * FROM Users", result.GetValue(1));
                // Exactly one row comes back because stats-a is filtered out.
                Assert.False(result.Next());
            }
        }
    }
}
