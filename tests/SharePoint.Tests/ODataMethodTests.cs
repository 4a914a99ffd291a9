/*
 * Checks which HTTP method the OData operations send. One test runs an UPDATE through a connection
 * whose Other property sets UpdateHTTPMethod=MERGE, against a local Tasks server, then checks the
 * recorded method, path and list values. The other calls ListOperation directly against an
 * HttpListener on a free loopback port that answers one request and records the method it saw.
 */
using System;
using System.Collections.Generic;
using System.Data.CData.SharePoint;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// The HTTP method the OData operations take from their httpmethod input: the UPDATE of
    /// Schema=REST with the UpdateHTTPMethod setting, and the delete operation on its own against a
    /// server on 127.0.0.1 that answers each request with 204 and notes its method.
    /// </summary>
    public class ODataMethodTests
    {
        /// <summary>
        /// Items path of the Tasks list; the update of Id 3 is expected at this path plus "(3)".
        /// </summary>
        private const string TasksItems = "/sites/test/_api/Web/Lists(guid'00000001-0000-0000-0000-000000000000')/Items";

        [Fact]
        public void AnUpdateSendsTheUpdateHttpMethodSetting()
        {
            using (LocalSharePointServer server = PublicClassTests.TasksServer())
            using (SharePointConnection connection = new SharePointConnection("Schema=REST;URL=" + server.Url + ";OAuth Access Token=tok;Other=\"UpdateHTTPMethod=MERGE\";"))
            {
                // Exactly one changed row must be reported for the single-item WHERE.
                Assert.Equal(1, PublicClassTests.Change(connection, "UPDATE [Tasks] SET PercentComplete = 1 WHERE Id = 3"));
                LocalSharePointServer.Request update = server.Requests.Last();
                Assert.Equal("MERGE " + TasksItems + "(3)", update.Method + " " + update.Path);
                // Afterwards the list holds 0.5, 0.9 and 1, the last matching the value the SET
                // assigned.
                Assert.Equal(new[] { "0.5", "0.9", "1" }, server.Lists["Tasks"].Select(r => r["PercentComplete"]).ToArray());
            }
        }

        [Fact]
        public void TheDeleteOperationSendsTheGivenHttpMethod()
        {
            // Port 0 lets the system pick a free port; the probe is stopped right after reading it
            // so HttpListener can bind that port.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            string url = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            List<string> requests = new List<string>();
            using (HttpListener listener = new HttpListener())
            {
                listener.Prefixes.Add(url);
                listener.Start();
                // Background thread serves one request only; the empty catch absorbs the exception
                // GetContext throws if the listener closes first.
                new Thread(() =>
                {
                    try
                    {
                        HttpListenerContext context = listener.GetContext();
                        // The X-HTTP-Method header wins over the verb when present, so a tunnelled
                        // method is recorded too; the lock guards the list the test thread reads.
                        lock (requests) requests.Add((context.Request.Headers["X-HTTP-Method"] ?? context.Request.HttpMethod) + " " + context.Request.Url.AbsolutePath);
                        context.Response.StatusCode = 204;
                        context.Response.Close();
                    }
                    catch (Exception) { }
                }) { IsBackground = true }.Start();

                BuilderState input = new BuilderState();
                // The id input carries the full item URL, so the request path is "/Items(1)".
                input.PutValue("id", url + "Items(1)");
                input.PutValue("format", "JSON");
                input.PutValue("httpmethod", "POST");
                new ListOperation().Execute(new CommandArguments(input));

                // The entry is added before the response closes, so once Execute has its answer
                // the single recorded request must read "POST /Items(1)".
                lock (requests) Assert.Equal("POST /Items(1)", Assert.Single(requests));
            }
        }
    }
}
