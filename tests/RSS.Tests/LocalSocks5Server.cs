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
    /// A SOCKS5 firewall on 127.0.0.1 that takes only the user name and password it is given,
    /// connects each request to the host and port asked for, and relays the bytes both ways. It
    /// records the users and the destinations.
    /// </summary>
    internal sealed class LocalSocks5Server : IDisposable
    {
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly string user, password;
        public readonly List<string> Users = new List<string>();
        public readonly List<string> Destinations = new List<string>();

        public LocalSocks5Server(string user, string password)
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
                    TcpClient client = listener.AcceptTcpClient();
                    new Thread(() => { try { Handle(client); } catch (IOException) { } finally { client.Close(); } }) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
            catch (InvalidOperationException) { }
        }

        private void Handle(TcpClient client)
        {
            NetworkStream s = client.GetStream();
            byte[] hello = Read(s, 2);
            byte[] methods = Read(s, hello[1]);
            if (Array.IndexOf(methods, (byte)2) < 0) { s.Write(new byte[] { 5, 0xFF }, 0, 2); return; }
            s.Write(new byte[] { 5, 2 }, 0, 2);
            Read(s, 1);
            string u = Encoding.UTF8.GetString(Read(s, Read(s, 1)[0]));
            string p = Encoding.UTF8.GetString(Read(s, Read(s, 1)[0]));
            lock (Users) Users.Add(u);
            bool ok = u == user && p == password;
            s.Write(new byte[] { 1, (byte)(ok ? 0 : 1) }, 0, 2);
            if (!ok) return;
            byte[] request = Read(s, 4);
            string host = request[3] == 3 ? Encoding.ASCII.GetString(Read(s, Read(s, 1)[0])) : new IPAddress(Read(s, 4)).ToString();
            byte[] portBytes = Read(s, 2);
            int port = portBytes[0] << 8 | portBytes[1];
            lock (Destinations) Destinations.Add(host + ":" + port);
            using (TcpClient target = new TcpClient(host, port))
            {
                s.Write(new byte[] { 5, 0, 0, 1, 127, 0, 0, 1, 0, 0 }, 0, 10);
                NetworkStream t = target.GetStream();
                Thread back = new Thread(() => { try { t.CopyTo(s); } catch (IOException) { } catch (ObjectDisposedException) { } }) { IsBackground = true };
                back.Start();
                try { s.CopyTo(t); } catch (IOException) { }
                back.Join(5000);
            }
        }

        private static byte[] Read(Stream s, int count)
        {
            byte[] data = new byte[count];
            for (int read = 0; read < count;)
            {
                int n = s.Read(data, read, count - read);
                if (n <= 0) throw new IOException("closed");
                read += n;
            }
            return data;
        }

        public void Dispose() => listener.Stop();
    }
}
