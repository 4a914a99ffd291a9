/*
 * Runs the REST HTTP layer against an HttpListener on a loopback port. HttpRequestHandler wraps an
 * HttpRequest built from a BuilderState, and HttpExecutor sends it. A background thread answers
 * each request and records the method, content type, body and Authorization header of the last
 * authorized one. It serves either a JSON list reply with a cookie or a 404 JSON error. The tests
 * then compare those recorded values and the handler's view of the reply.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>The REST path's HTTP layer (HttpRequestHandler over the pooled connection) against a server on 127.0.0.1.</summary>
    public class RestHttpTests : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string url;
        /// <summary>
        /// Written by the server thread and read by the test after the call returns.
        /// </summary>
        private string lastBody, lastAuthorization, lastMethod, lastContentType;

        public RestHttpTests()
        {
            // Binding to port 0 lets the OS choose a free port. The probe is stopped so that
            // HttpListener can take that port.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            url = "http://127.0.0.1:" + port + "/";
            listener.Prefixes.Add(url);
            listener.Start();
            // The thread is a background thread so that a Serve loop still waiting on GetContext
            // does not keep the test process alive.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                // GetContext throws once Dispose closes the listener, which ends the loop and the
                // thread.
                try { context = listener.GetContext(); } catch (Exception) { return; }
                string authorization = context.Request.Headers["Authorization"];
                // A request without credentials gets a 401 with a Basic challenge and is not
                // recorded. So the last* fields only ever come from a request that carried an
                // Authorization header.
                if (authorization == null)
                {
                    context.Response.StatusCode = 401;
                    context.Response.AddHeader("WWW-Authenticate", "Basic realm=\"test\"");
                    context.Response.Close();
                    continue;
                }
                lastAuthorization = authorization;
                lastMethod = context.Request.HttpMethod;
                lastContentType = context.Request.ContentType;
                lastBody = new StreamReader(context.Request.InputStream).ReadToEnd();
                byte[] answer;
                if (context.Request.Url.AbsolutePath == "/_api/web/lists")
                {
                    // The cookie lets the first test check that the handler keeps the reply's
                    // cookies.
                    context.Response.AddHeader("Set-Cookie", "sid=abc; path=/");
                    context.Response.ContentType = "application/json";
                    answer = Encoding.UTF8.GetBytes("{\"d\":{\"results\":[{\"Title\":\"Tasks\"}]}}");
                }
                else
                {
                    // Any other path gets a 404 whose JSON body carries the error text under
                    // error.message.value.
                    context.Response.StatusCode = 404;
                    context.Response.ContentType = "application/json";
                    answer = Encoding.UTF8.GetBytes("{\"error\":{\"code\":\"-1\",\"message\":{\"lang\":\"en-US\",\"value\":\"List 'Nope' does not exist.\"}}}");
                }
                context.Response.OutputStream.Write(answer, 0, answer.Length);
                context.Response.Close();
            }
        }

        public void Dispose() { listener.Close(); }

        private HttpRequest Request(string path)
        {
            BuilderState item = new BuilderState();
            // The path is appended to the listener's base URL, which already ends in a slash.
            item.PutValue("url", url + path);
            item.PutValue("user", "alice");
            item.PutValue("password", "secret");
            item.PutValue("authscheme", "BASIC");
            return new HttpRequest(item);
        }

        [Fact]
        public void PostSendsTheBodyWithCredentialsAndReadsTheResponse()
        {
            HttpRequest request = Request("_api/web/lists");
            request.lJ("application/json");
            HttpRequestHandler handler = new HttpRequestHandler(request);
            handler.SetRequestBody("{\"Title\":\"a b\"}");
            byte[] body = new HttpExecutor().h(handler, "post");

            Assert.Equal("POST", lastMethod);
            Assert.Equal("application/json", lastContentType);
            Assert.Equal("{\"Title\":\"a b\"}", lastBody);
            // The expected header is the Basic scheme over the base64 of user:password, whether
            // the client sent it up front or after the 401 challenge.
            Assert.Equal("Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes("alice:secret")), lastAuthorization);
            Assert.Equal(200, handler.GetStatusCode());
            Assert.Contains("\"Title\":\"Tasks\"", Encoding.UTF8.GetString(body));
            // The handler reports the content type the server set on the reply.
            Assert.Equal("application/json", handler.GetContentTypeHeader());
            Assert.StartsWith("abc", (string)handler.GetCookies()["sid"]);
        }

        [Fact]
        public void AnErrorStatusGivesTheServersMessage()
        {
            HttpRequestHandler handler = new HttpRequestHandler(Request("_api/web/lists/GetByTitle('Nope')"));
            // The 404 reply surfaces as a thrown CompileException instead of a returned body.
            CompileException error = Assert.ThrowsAny<CompileException>(() => new HttpExecutor().h(handler, "get"));
            Assert.Equal("404", error.G());
            // The message is the value field of the reply's error.message object, not the status
            // line.
            Assert.Equal("List 'Nope' does not exist.", error.Message);
        }
    }
}
