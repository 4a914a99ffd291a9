using System.Data.CData.Twitter;
using EvdeFen.Sql;
using Twitter.Connector;
using Xunit;

namespace Twitter.Tests
{
    public class QueryTests
    {
        [Fact]
        public void SelectOnTweetsStopsAtTheHiddenClientIdBeforeAnyRequest()
        {
            // Behind the licence check: the command's statement through the connection's data
            // access chain. The Tweets script runs the registered operation, whose connection
            // settings decrypt the embedded client id first; that stays hidden, so the query
            // ends there, also with the user's own client id and tokens, and nothing is sent.
            using (LocalTwitterServer server = new LocalTwitterServer(r => "[]"))
            using (TwitterConnection connection = new TwitterConnection(
                "OAuth Client Id=ck;OAuth Client Secret=cs;OAuth Access Token=at;OAuth Access Token Secret=as;" +
                "Proxy Server=127.0.0.1;Proxy Port=" + server.Port + ";SSL Server Cert=" + server.Thumbprint))
            {
                SQLQuery query = new SQLQuery(SqlParser.Parse("SELECT * FROM Tweets WHERE ID > 100"), 1);
                ConnectorException ex = Assert.Throws<ConnectorException>(
                    () => connection.GetDataAccess().ExecuteQuery(query, new QueryParameterCollection(), 0));
                Assert.StartsWith("Unable to decrypt value", ex.Message);
                Assert.Empty(server.Requests);
            }
        }

        [Fact]
        public void ServiceDocumentContentTypeFollowsTheFormatOfTheOutputItem()
        {
            // The writer reads odata:format from the context's output item, where the request's options are.
            ExecutionContext context = new ExecutionContext(new Engine(), null, null, null, null, 8);
            context.GetOutputItem().SetAttribute("odata:format", "xml");
            Assert.Equal("application/xml;charset=utf-8", new AtomServiceDocumentWriter().GetContentType(context));
        }
    }
}
