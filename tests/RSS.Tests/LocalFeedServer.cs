using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace RSS.Tests
{
    /// <summary>
    /// A small HTTP server on 127.0.0.1 that answers GET requests with the test feeds in Data/ by
    /// path (/news.rss, /news.atom) and 404 otherwise. It records each request's User-Agent.
    /// </summary>
    internal sealed class LocalFeedServer : IDisposable
    {
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly Thread thread;
        public readonly List<string> UserAgents = new List<string>();
        public readonly List<string> Paths = new List<string>();

        public LocalFeedServer()
        {
            listener.Start();
            thread = new Thread(Serve) { IsBackground = true };
            thread.Start();
        }

        public string Url(string path) => "http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port + path;

        public static string DataFile(string name) => Path.Combine(Path.GetDirectoryName(typeof(LocalFeedServer).Assembly.Location), "Data", name);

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

        private void Handle(NetworkStream stream)
        {
            StreamReader reader = new StreamReader(stream, Encoding.ASCII);
            string requestLine = reader.ReadLine();
            string line;
            string agent = null;
            while (!string.IsNullOrEmpty(line = reader.ReadLine()))
            {
                if (line.StartsWith("User-Agent:", StringComparison.OrdinalIgnoreCase)) agent = line.Substring(11).Trim();
            }
            string path = requestLine.Split(' ')[1];
            lock (Paths)
            {
                Paths.Add(path);
                UserAgents.Add(agent);
            }
            string file = DataFile(path.TrimStart('/'));
            byte[] body = File.Exists(file) ? File.ReadAllBytes(file) : Encoding.UTF8.GetBytes("<html>not found</html>");
            string status = File.Exists(file) ? "200 OK" : "404 Not Found";
            string type = path.EndsWith(".atom") ? "application/atom+xml; charset=utf-8" : "application/rss+xml; charset=utf-8";
            byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + "\r\nContent-Type: " + type + "\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
            stream.Write(head, 0, head.Length);
            stream.Write(body, 0, body.Length);
            stream.Flush();
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }
}
