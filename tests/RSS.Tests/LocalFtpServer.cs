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
    /// A small FTP server on 127.0.0.1 (one user, passive mode only) that serves the test feeds in
    /// Data/ under /feeds: USER, PASS, CWD, TYPE, SIZE, PASV, RETR, QUIT. It records the commands.
    /// </summary>
    internal sealed class LocalFtpServer : IDisposable
    {
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly string user, password;
        public readonly List<string> Commands = new List<string>();

        public LocalFtpServer(string user, string password)
        {
            this.user = user;
            this.password = password;
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

        private void Serve()
        {
            try
            {
                while (true)
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    {
                        Session(client.GetStream());
                    }
                }
            }
            catch (Exception) { }
        }

        private void Session(NetworkStream stream)
        {
            StreamReader reader = new StreamReader(stream, Encoding.ASCII);
            void Reply(string line) { byte[] b = Encoding.ASCII.GetBytes(line + "\r\n"); stream.Write(b, 0, b.Length); }
            Reply("220 ready");
            string given = null, directory = "/";
            bool loggedIn = false;
            TcpListener data = null;
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                lock (Commands) Commands.Add(line);
                string verb = line.Split(' ')[0].ToUpperInvariant();
                string arg = line.Length > verb.Length ? line.Substring(verb.Length + 1) : "";
                string file = Path.Combine(Path.GetDirectoryName(LocalFeedServer.DataFile("x")), arg);
                if (verb == "USER") { given = arg; Reply("331 password please"); }
                else if (verb == "PASS") { loggedIn = given == user && arg == password; Reply(loggedIn ? "230 logged in" : "530 login incorrect"); }
                else if (verb == "QUIT") { Reply("221 bye"); return; }
                else if (!loggedIn) Reply("530 not logged in");
                else if (verb == "CWD") { directory = arg; Reply(arg == "/feeds" ? "250 ok" : "550 no such directory"); }
                else if (verb == "TYPE") Reply("200 ok");
                else if (verb == "SIZE") Reply(File.Exists(file) ? "213 " + new FileInfo(file).Length : "550 no such file");
                else if (verb == "PASV")
                {
                    data = new TcpListener(IPAddress.Loopback, 0);
                    data.Start();
                    int port = ((IPEndPoint)data.LocalEndpoint).Port;
                    Reply("227 Entering Passive Mode (127,0,0,1," + port / 256 + "," + port % 256 + ")");
                }
                else if (verb == "RETR" && data != null && directory == "/feeds" && File.Exists(file))
                {
                    using (TcpClient transfer = data.AcceptTcpClient())
                    {
                        Reply("150 opening data connection");
                        byte[] content = File.ReadAllBytes(file);
                        transfer.GetStream().Write(content, 0, content.Length);
                    }
                    data.Stop();
                    data = null;
                    Reply("226 transfer complete");
                }
                else if (verb == "RETR") Reply("550 no such file");
                else Reply("502 not implemented");
            }
        }

        public void Dispose() => listener.Stop();
    }
}
