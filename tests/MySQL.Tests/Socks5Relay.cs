/*
 * A minimal SOCKS5 relay on a loopback port picked by the OS. The constructor starts a background
 * accept loop, and each client gets its own thread. That thread does the handshake, connects to
 * the requested host, counts the tunnel, then copies bytes both ways with two pumps. Dispose stops
 * the listener, which ends the accept loop; tunnels already open keep running on background
 * threads.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace MySQL.Tests
{
    /// <summary>
    /// A SOCKS5 firewall for the tests, on this machine: accepts the no-authentication method,
    /// connects by host name and relays both ways. Connections counts the tunnels it opened.
    /// </summary>
    internal sealed class Socks5Relay : IDisposable
    {
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        /// <summary>
        /// This is a public field so that Interlocked.Increment can take it by ref.
        /// </summary>
        public int Connections;

        public Socks5Relay()
        {
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }

        /// <summary>
        /// The loop ends when AcceptTcpClient throws, as it does after Dispose stops the listener;
        /// the exception is swallowed.
        /// </summary>
        private void Accept()
        {
            try
            {
                while (true)
                {
                    TcpClient client = listener.AcceptTcpClient();
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Loops because Stream.Read may return fewer bytes than asked for. A return of 0 means the
        /// peer closed, and it becomes an IOException.
        /// </summary>
        private static byte[] Read(Stream stream, int count)
        {
            byte[] data = new byte[count];
            for (int read = 0; read < count;)
            {
                int n = stream.Read(data, read, count - read);
                if (n <= 0) throw new IOException("closed");
                read += n;
            }
            return data;
        }

        private void Serve(TcpClient client)
        {
            try
            {
                NetworkStream s = client.GetStream();
                // The greeting gives the version and a method count. The method list is read and
                // discarded, and the relay replies 5, 0 (no authentication) whatever was offered.
                byte[] greeting = Read(s, 2);
                Read(s, greeting[1]);
                s.Write(new byte[] { 5, 0 }, 0, 2);
                byte[] head = Read(s, 4);
                // Header bytes: version, command, reserved, address type. Only address type 3, a
                // domain name, is handled; any other type returns without a reply.
                if (head[3] != 3) return;
                int length = Read(s, 1)[0];
                string host = System.Text.Encoding.ASCII.GetString(Read(s, length));
                byte[] portBytes = Read(s, 2);
                // The port is big-endian: bytes 0x0C 0xEA give 3306.
                TcpClient target = new TcpClient(host, (portBytes[0] << 8) | portBytes[1]);
                Interlocked.Increment(ref Connections);
                s.Write(new byte[] { 5, 0, 0, 1, 127, 0, 0, 1, 0, 0 }, 0, 10);
                NetworkStream t = target.GetStream();
                // One direction runs on a new thread and the other on this one.
                new Thread(() => Pump(t, s)) { IsBackground = true }.Start();
                Pump(s, t);
            }
            catch (Exception)
            {
            }
        }

        private static void Pump(Stream from, Stream to)
        {
            byte[] buffer = new byte[8192];
            try
            {
                int n;
                while ((n = from.Read(buffer, 0, buffer.Length)) > 0) to.Write(buffer, 0, n);
            }
            catch (Exception)
            {
            }
            // Closing the destination passes end-of-stream or a failure on to the other side.
            try { to.Close(); } catch (Exception) { }
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }
}
