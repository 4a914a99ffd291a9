using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace GoogleSheets.Tests
{
    /// <summary>
    /// A local stand-in for the Sheets and Drive web services, reached as the provider's proxy: it accepts
    /// the CONNECT for the service's host, speaks TLS with the test certificate (localhost.pfx) and
    /// answers each request with the JSON body the test gives for its path and query. Code that is
    /// given the service's address instead reaches it as http://127.0.0.1:Port/, and a request
    /// without a CONNECT is answered the same way in plain HTTP. It records the requests it answered.
    /// </summary>
    internal sealed class LocalSheetsServer : IDisposable
    {
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly X509Certificate2 certificate;
        private readonly Func<string, string> respond;
        private readonly Thread thread;
        public readonly List<string> Requests = new List<string>();
        public readonly List<string> Targets = new List<string>();
        public readonly List<string> Authorizations = new List<string>();
        public readonly List<string> Bodies = new List<string>();
        /// <summary>The Location header of the answer to a path and query (an upload session's address), none when null.</summary>
        public Func<string, string> Location = target => null;

        public LocalSheetsServer(Func<string, string> respond)
        {
            this.respond = respond;
            certificate = new X509Certificate2(Path.Combine(Path.GetDirectoryName(typeof(LocalSheetsServer).Assembly.Location), "localhost.pfx"), "test");
            listener.Start();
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
                    {
                        try { Handle(client.GetStream()); } catch (IOException) { }
                    }
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
            catch (InvalidOperationException) { }
        }

        private void Handle(NetworkStream network)
        {
            List<string> first = ReadHead(network);
            if (!first[0].StartsWith("CONNECT ", StringComparison.Ordinal))
            {
                Answer(network, first);
                return;
            }
            Targets.Add(first[0]);
            byte[] ok = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established\r\n\r\n");
            network.Write(ok, 0, ok.Length);
            using (SslStream tls = new SslStream(network, false))
            {
                tls.AuthenticateAsServer(certificate, false, SslProtocols.Tls12, false);
                Answer(tls, ReadHead(tls));
            }
        }

        /// <summary>Reads the body of the request whose head is given and writes the answer.</summary>
        private void Answer(Stream stream, List<string> head)
        {
            string target = head[0].Split(' ')[1];
            Requests.Add(head[0].Split(' ')[0] + " " + target);
            int length = 0;
            foreach (string line in head)
            {
                if (line.StartsWith("Authorization:", StringComparison.OrdinalIgnoreCase))
                    Authorizations.Add(line.Substring("Authorization:".Length).Trim());
                if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase))
                    length = int.Parse(line.Substring("Content-Length:".Length).Trim());
            }
            byte[] posted = new byte[length];
            for (int read = 0; read < length; ) read += stream.Read(posted, read, length - read);
            Bodies.Add(Encoding.UTF8.GetString(posted));
            string body = respond(target);
            byte[] bytes = Encoding.UTF8.GetBytes(body ?? "{\"error\":\"not found\"}");
            string status = body == null ? "404 Not Found" : "200 OK";
            string location = Location(target);
            byte[] header = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + "\r\nContent-Type: application/json; charset=UTF-8\r\nContent-Length: " + bytes.Length + (location == null ? "" : "\r\nLocation: " + location) + "\r\nConnection: close\r\n\r\n");
            stream.Write(header, 0, header.Length);
            stream.Write(bytes, 0, bytes.Length);
            stream.Flush();
        }

        private static List<string> ReadHead(Stream s)
        {
            List<string> lines = new List<string>();
            StringBuilder line = new StringBuilder();
            int c;
            while ((c = s.ReadByte()) >= 0)
            {
                if (c == '\n')
                {
                    string l = line.ToString().TrimEnd('\r');
                    line.Length = 0;
                    if (l.Length == 0) break;
                    lines.Add(l);
                }
                else line.Append((char)c);
            }
            return lines;
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }
}
