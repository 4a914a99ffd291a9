/*
 * Drives FilterStreamOperation against a LocalTwitterServer that answers every request with one
 * fixed body, then checks the single request the operation sent and the rows it delivered.
 * PublicStream builds the shared input record with credentials, points the connector's proxy at
 * the local server's port and passes the server's thumbprint as sslcert. Rows captures every
 * delivered row in arrival order, so tests can index them.
 */
using System.Collections.Generic;
using System.Linq;
using Twitter.Connector;
using Xunit;

namespace Twitter.Tests
{
    public class StreamTests
    {
        /// <summary>
        /// Receiver handed to ContextWrapper; ReceiveRow only appends, so All[0] is always the
        /// first row delivered.
        /// </summary>
        private sealed class Rows : IRowReceiver
        {
            public readonly List<ExecutionContext2> All = new List<ExecutionContext2>();
            public void ReceiveRow(ExecutionContext2 row) { All.Add(row); }
        }

        private static RecordAdapter PublicStream(LocalTwitterServer server)
        {
            RecordAdapter input = new RecordAdapter();
            input.SetValue("oauth_client_id", "consumer-key");
            input.SetValue("oauth_client_secret", "consumer-secret");
            input.SetValue("token", "access-token");
            input.SetValue("secret_key", "access-secret");
            input.SetValue("proxy_server", "127.0.0.1");
            input.SetValue("proxy_port", server.Port.ToString());
            input.SetValue("sslcert", server.Thumbprint);
            input.SetValue("streamtype", "public");
            return input;
        }

        [Fact]
        public void FilteredStreamTurnsEachLineIntoARow()
        {
            // Two JSON statuses separated by an empty line; the assertions expect exactly ids 7
            // and 8, so the blank line must yield no row.
            string body = "{\"id\":7,\"text\":\"first\",\"user\":{\"screen_name\":\"alice\"}}\r\n\r\n" +
                          "{\"id\":8,\"text\":\"second\",\"user\":{\"screen_name\":\"bob\"}}\r\n";
            using (LocalTwitterServer server = new LocalTwitterServer(r => body))
            {
                RecordAdapter input = PublicStream(server);
                // The name/value pair keyed with a trailing # becomes the request body, checked
                // below as track=news.
                input.SetValue("parameter:name#", "track");
                input.SetValue("parameter:value#", "news");
                Rows rows = new Rows();

                new FilterStreamOperation().Execute(new ContextWrapper(input, rows));

                LocalTwitterServer.Request request = server.Requests.Single();
                Assert.Equal("stream.twitter.com:443", request.Host);
                Assert.Equal("POST", request.Method);
                Assert.Equal("/1.1/statuses/filter.json", request.Target);
                Assert.Equal("track=news", request.Body);
                Assert.StartsWith("OAuth ", request.Headers["Authorization"]);
                Assert.Equal(new[] { "7", "8" }, rows.All.Select(r => r.GetValue("id")).ToArray());
                // The nested user.screen_name is read back from the flattened column
                // user_screen_name.
                Assert.Equal("bob", rows.All[1].GetValue("user_screen_name"));
            }
        }

        [Fact]
        public void ABrokenLineInTheStreamFailsTheOperation()
        {
            // The text property has no value, so this line is not valid JSON and must surface as
            // an ApiException whose message names the problem.
            using (LocalTwitterServer server = new LocalTwitterServer(r => "{\"id\":7,\"text\":}\r\n"))
            {
                ApiException ex = Assert.Throws<ApiException>(() => new FilterStreamOperation().Execute(new ContextWrapper(PublicStream(server), new Rows())));
                Assert.Contains("Invalid JSON", ex.Message);
            }
        }
    }
}
