/*
 * Plays a proxied HTTPS server on a background thread, handling one exchange per TCP connection.
 * It reads the client's CONNECT head, replies 200, then upgrades the same socket to TLS as server
 * and reads one HTTP request with its headers and Content-Length body. Each parsed request is
 * appended to Requests under a lock before the test's answer function is called. The answer goes
 * back as JSON with Connection: close, after which the socket is disposed. Dispose stops the
 * listener, which ends the accept loop.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace Facebook.Tests
{
    /// <summary>
    /// A local stand-in for the Graph API, reached through the provider's proxy setting: it takes
    /// the CONNECT of the proxied https request, answers it with TLS under the test certificate
    /// (data/server.pfx), records each request and answers with the body the test gives it.
    /// </summary>
    internal sealed class LocalGraphServer : IDisposable
    {
        /// <summary>
        /// Host holds the CONNECT target as host:port; any Host header the client sends stays in
        /// Headers.
        /// </summary>
        internal sealed class Request
        {
            public string Method;
            public string Target;
            public string Host;
            /// <summary>
            /// Header names compare case-insensitively, so Content-Length is found in any casing; a
            /// repeated header keeps its last value.
            /// </summary>
            public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public string Body = "";
        }

        /// <summary>
        /// Port 0 lets the OS choose a free loopback port, which Port reads back once the listener
        /// has started.
        /// </summary>
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly X509Certificate2 certificate;
        private readonly Func<Request, string> answer;
        private readonly Thread thread;
        public readonly List<Request> Requests = new List<Request>();

        public LocalGraphServer(Func<Request, string> answer)
        {
            this.answer = answer;
            // The certificate file is looked up beside the test assembly, and tests pass its
            // Thumbprint as the server certificate to accept.
            certificate = new X509Certificate2(Path.Combine(Path.GetDirectoryName(typeof(LocalGraphServer).Assembly.Location), "data", "server.pfx"), "test");
            listener.Start();
            // A background thread, so that a blocked accept cannot keep the test process alive.
            thread = new Thread(Serve) { IsBackground = true };
            thread.Start();
        }

        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }

        public string Thumbprint { get { return certificate.Thumbprint; } }

        private void Serve()
        {
            try
            {
                while (true)
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    using (NetworkStream net = client.GetStream())
                    {
                        // The first head line is the CONNECT request line, such as CONNECT
                        // graph.facebook.com:443 HTTP/1.1, and its second token is the tunnel
                        // target.
                        string connect = ReadHead(net)[0];
                        string host = connect.Split(' ')[1];
                        byte[] ok = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established\r\n\r\n");
                        net.Write(ok, 0, ok.Length);
                        // TLS runs over the same NetworkStream once the 200 line is sent; the
                        // client begins its handshake only after receiving it.
                        using (SslStream ssl = new SslStream(net))
                        {
                            ssl.AuthenticateAsServer(certificate);
                            List<string> head = ReadHead(ssl);
                            Request request = new Request { Host = host };
                            string[] line = head[0].Split(' ');
                            request.Method = line[0];
                            request.Target = line[1];
                            // Header lines start at index 1 and are split at their first colon, so
                            // values that contain colons, such as host:port, stay whole.
                            for (int i = 1; i < head.Count; i++)
                            {
                                int colon = head[i].IndexOf(':');
                                request.Headers[head[i].Substring(0, colon).Trim()] = head[i].Substring(colon + 1).Trim();
                            }
                            string length;
                            if (request.Headers.TryGetValue("Content-Length", out length))
                            {
                                byte[] body = new byte[int.Parse(length)];
                                int read = 0;
                                // Read may return fewer bytes than asked for, so it loops until
                                // the declared length is filled.
                                while (read < body.Length)
                                    read += ssl.Read(body, read, body.Length - read);
                                request.Body = Encoding.UTF8.GetString(body);
                            }
                            // Locked because the tests read Requests from their own thread.
                            lock (Requests)
                                Requests.Add(request);
                            byte[] content = Encoding.UTF8.GetBytes(answer(request));
                            // Content-Length counts the UTF-8 bytes of the answer, not its
                            // characters.
                            byte[] response = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK\r\nContent-Type: application/json\r\nContent-Length: " + content.Length + "\r\nConnection: close\r\n\r\n");
                            ssl.Write(response, 0, response.Length);
                            ssl.Write(content, 0, content.Length);
                            ssl.Flush();
                        }
                    }
                }
            }
            catch (Exception)
            {
                // The listener was stopped.
            }
        }

        /// <summary>
        /// Reads one byte at a time so that nothing past the blank line is consumed, since the TLS
        /// handshake follows the CONNECT head on the same stream. Lines end at LF with any trailing
        /// CR removed, and an empty line or the end of the stream ends the head.
        /// </summary>
        private static List<string> ReadHead(Stream s)
        {
            List<string> lines = new List<string>();
            StringBuilder current = new StringBuilder();
            while (true)
            {
                int b = s.ReadByte();
                if (b < 0)
                    break;
                if (b == '\n')
                {
                    string l = current.ToString().TrimEnd('\r');
                    current.Length = 0;
                    if (l.Length == 0)
                        break;
                    lines.Add(l);
                }
                else
                {
                    current.Append((char)b);
                }
            }
            return lines;
        }

        /// <summary>
        /// Stopping the listener makes the blocked AcceptTcpClient throw, and the serve loop ends
        /// in its catch.
        /// </summary>
        public void Dispose()
        {
            listener.Stop();
        }
    }
}
