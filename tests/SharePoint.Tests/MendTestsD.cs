using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Data.CData.SharePoint;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// Cases for mends of issue 49: the outputs a procedure declares are the ones it fills.
    /// </summary>
    public class MendTestsD
    {
        /// <summary>A site whose Lists.asmx has no lists and answers AddAttachment with the new attachment's URL.</summary>
        private sealed class AttachmentSite : IDisposable
        {
            private readonly HttpListener listener = new HttpListener();
            public readonly string Url;
            public string Body;

            public AttachmentSite()
            {
                TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                int port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
                Url = "http://127.0.0.1:" + port + "/sites/test/";
                listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
                listener.Start();
                new Thread(Serve) { IsBackground = true }.Start();
            }

            private void Serve()
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); }
                    catch (Exception) { return; }
                    string body;
                    using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8)) body = reader.ReadToEnd();
                    string action = (context.Request.Headers["SOAPAction"] ?? "").Trim('"');
                    string method = action.Substring(action.LastIndexOf('/') + 1);
                    if (method == "AddAttachment") Body = body;
                    byte[] data = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>"
                        + "<" + method + "Response xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\"><" + method + "Result>" + (method == "AddAttachment" ? "Lists/Tasks/Attachments/1/a.txt" : "<Lists />") + "</" + method + "Result></" + method + "Response></soap:Body></soap:Envelope>");
                    context.Response.ContentType = "text/xml; charset=utf-8";
                    context.Response.ContentLength64 = data.Length;
                    context.Response.OutputStream.Write(data, 0, data.Length);
                    context.Response.Close();
                }
            }

            public void Dispose()
            {
                try { listener.Stop(); listener.Close(); } catch (Exception) { }
            }
        }

        [Fact]
        public void AddAttachmentFillsItsResultOutput()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllText(file, "hello");
            try
            {
                using (AttachmentSite site = new AttachmentSite())
                using (SharePointConnection connection = new SharePointConnection("User=ann;Password=pw;Auth Scheme=NTLM;URL=" + site.Url + ";Share Point Edition=SharePoint On-Premise;"))
                using (SharePointDataReader reader = PublicClassTests.Run(connection, "EXEC AddAttachment @File = '" + file + "', @List = 'Tasks', @ItemID = '1'"))
                {
                    Assert.Contains("<listItemID>1</listItemID>", site.Body);
                    Assert.True(reader.Read());
                    Assert.Equal(site.Url + "Lists/Tasks/Attachments/1/a.txt", reader["URL"]);
                    Assert.Equal("True", reader["Result"]);
                }
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
