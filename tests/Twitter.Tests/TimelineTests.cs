/*
 * Runs the timeline and direct-message handlers against a LocalTwitterServer whose lambda chooses
 * a response body per request, then inspects the recorded requests and the rows handed to Rows.
 * Context supplies shared credentials, points the proxy at the local server, and sets min_id;
 * tests add fields to its execution context before calling Execute. The home timeline test
 * recomputes the OAuth 1.0a HMAC-SHA1 signature from the received header and query string, using
 * Enc for percent-encoding, so any change in how the connector builds or signs requests makes it
 * fail.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Twitter.Connector;
using Xunit;

namespace Twitter.Tests
{
    public class TimelineTests
    {
        private sealed class Rows : IRowReceiver
        {
            public readonly List<ExecutionContext2> All = new List<ExecutionContext2>();
            public void ReceiveRow(ExecutionContext2 row) { All.Add(row); }
        }

        private static ContextWrapper Context(LocalTwitterServer server, Rows rows)
        {
            RecordAdapter input = new RecordAdapter();
            input.SetValue("oauth_client_id", "consumer-key");
            input.SetValue("oauth_client_secret", "consumer-secret");
            input.SetValue("token", "access-token");
            input.SetValue("secret_key", "access-secret");
            input.SetValue("proxy_server", "127.0.0.1");
            input.SetValue("proxy_port", server.Port.ToString());
            input.SetValue("sslcert", server.Thumbprint);
            // min_id 100 is expected to reach the service as since_id=100 in the timeline query.
            input.SetValue("min_id", "100");
            return new ContextWrapper(input, rows);
        }

        private static string Enc(string s)
        {
            // The Replace calls ensure ! * ' ( ) end up percent-encoded, the RFC 3986 form OAuth
            // signing uses; for example a(b) becomes a%28b%29.
            return Uri.EscapeDataString(s).Replace("!", "%21").Replace("*", "%2A").Replace("'", "%27").Replace("(", "%28").Replace(")", "%29");
        }

        [Fact]
        public void HomeTimelineSendsSignedRequestAndTurnsJsonIntoRows()
        {
            string json = "[{\"id\":501,\"full_text\":\"hello world\",\"user\":{\"screen_name\":\"alice\"}}," +
                          "{\"id\":500,\"full_text\":\"second\",\"user\":{\"screen_name\":\"bob\"}}]";
            using (LocalTwitterServer server = new LocalTwitterServer(r => json))
            {
                Rows rows = new Rows();
                new HomeTimelineHandler().Execute(Context(server, rows));

                LocalTwitterServer.Request request = server.Requests.Single();
                Assert.Equal("api.twitter.com:443", request.Host);
                Assert.Equal("GET", request.Method);
                Assert.Equal("/1.1/statuses/home_timeline.json?since_id=100&tweet_mode=extended&count=200", request.Target);

                // The OAuth 1.0a signature, checked against one computed here from what arrived.
                string header = request.Headers["Authorization"];
                Assert.StartsWith("OAuth ", header);
                // The header is OAuth followed by comma-separated key="value" pairs; Substring(6)
                // drops the prefix, each pair splits on its first = only, and quotes are trimmed
                // before unescaping. A repeated key would make ToDictionary throw.
                Dictionary<string, string> oauth = header.Substring(6).Split(',')
                    .Select(p => p.Trim().Split(new[] { '=' }, 2))
                    .ToDictionary(p => Uri.UnescapeDataString(p[0]), p => Uri.UnescapeDataString(p[1].Trim('"')));
                Assert.Equal("consumer-key", oauth["oauth_consumer_key"]);
                Assert.Equal("access-token", oauth["oauth_token"]);
                Assert.Equal("HMAC-SHA1", oauth["oauth_signature_method"]);
                // Every oauth_ parameter except the signature itself goes into the signature base,
                // together with the decoded query parameters added below.
                List<KeyValuePair<string, string>> parameters = oauth.Where(p => p.Key != "oauth_signature").ToList();
                string query = request.Target.Substring(request.Target.IndexOf('?') + 1);
                foreach (string pair in query.Split('&'))
                {
                    string[] kv = pair.Split('=');
                    parameters.Add(new KeyValuePair<string, string>(Uri.UnescapeDataString(kv[0]), Uri.UnescapeDataString(kv[1])));
                }
                // Pairs are encoded first, then sorted ordinally as whole key=value strings and
                // joined with &.
                string normalized = string.Join("&", parameters.Select(p => Enc(p.Key) + "=" + Enc(p.Value)).OrderBy(s => s, StringComparer.Ordinal));
                // The base string is the method, the encoded URL without its query, and the
                // encoded parameter string, joined by &.
                string baseString = "GET&" + Enc("https://api.twitter.com/1.1/statuses/home_timeline.json") + "&" + Enc(normalized);
                // The signing key is the consumer secret and the token secret joined by &.
                using (HMACSHA1 hmac = new HMACSHA1(Encoding.ASCII.GetBytes("consumer-secret&access-secret")))
                    Assert.Equal(Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(baseString))), oauth["oauth_signature"]);

                // Each status is a row; nested values are flattened and the next page token is the
                // row's id less one.
                Assert.Equal(2, rows.All.Count);
                Assert.Equal("501", rows.All[0].GetValue("id"));
                Assert.Equal("hello world", rows.All[0].GetValue("full_text"));
                Assert.Equal("alice", rows.All[0].GetValue("user_screen_name"));
                // The first status has id 501, so its nextpage is 501 less one, 500.
                Assert.Equal("500", rows.All[0].GetValue("nextpage"));
                Assert.Equal("bob", rows.All[1].GetValue("user_screen_name"));
            }
        }

        [Fact]
        public void ServiceErrorInResponseBecomesException()
        {
            // The body is an errors array instead of a list of statuses; its message must appear
            // in the resulting ApiException.
            string json = "{\"errors\":[{\"message\":\"Rate limit exceeded\",\"code\":88}]}";
            using (LocalTwitterServer server = new LocalTwitterServer(r => json))
            {
                Rows rows = new Rows();
                ApiException ex = Assert.Throws<ApiException>(() => new HomeTimelineHandler().Execute(Context(server, rows)));
                Assert.Contains("Rate limit exceeded", ex.Message);
            }
        }

        [Fact]
        public void DirectMessageToAScreenNameIsSentToThatUsersId()
        {
            // Answers the user lookup with user 42 and any other request with a message_create
            // event whose id is 9.
            using (LocalTwitterServer server = new LocalTwitterServer(r => r.Target.StartsWith("/1.1/users/show.json")
                ? "{\"id\":42,\"id_str\":\"42\",\"screen_name\":\"alice\"}" : "{\"event\":{\"id\":\"9\",\"type\":\"message_create\"}}"))
            {
                Rows rows = new Rows();
                ContextWrapper context = Context(server, rows);
                context.GetExecutionContext().SetValue("recipient_screen_name", "alice");
                context.GetExecutionContext().SetValue("text", "hi");
                new SendDirectMessageCommand().Execute(context);

                // Order matters: the screen name is resolved first, then the message is posted
                // with recipient_id set to the string 42.
                Assert.Equal("/1.1/users/show.json?screen_name=alice", server.Requests[0].Target);
                Assert.StartsWith("/1.1/direct_messages/events/new.json", server.Requests[1].Target);
                Assert.Contains("\"recipient_id\":\"42\"", server.Requests[1].Body);
                // Exactly one row comes back, and it carries the event's id as its id column.
                Assert.Equal("9", rows.All.Single().GetValue("id"));
            }
        }
    }
}
