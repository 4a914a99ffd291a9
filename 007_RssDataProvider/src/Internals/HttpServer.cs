// The small HTTP server that CallbackListener (the OAuth redirect listener) runs, written from its
// calls: it listens on this machine, hands each request to its owner (HandleRequest) and sends
// the owner's answer back (Q). TLS with a certificate given (r); the sockets and TLS are the
// framework's.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Net;
    using System.Net.Security;
    using System.Net.Sockets;
    using System.Security.Cryptography.X509Certificates;
    using System.Text;
    using System.Threading;

    /// <summary>Takes the requests an HTTP server receives.</summary>
    internal interface IRequestHandler
    {
        void HandleRequest(string connID, byte[] buffer, bool eom);
    }

    /// <summary>The other events of an HTTP server.</summary>
    internal interface IListenerCallbacks
    {
        void OnError(string connID, int connType, string ip);
        void OnDataReceived(string connID, int ssl_state, bool[] bCheck);
        void OnHeaderReceived(string connID, int errCode, string errString);
        void OnResponseSent(string connID, int errCode, string errString);
        void OnConnectionClosed(string connID);
        void OnHeaderParsed(string setting, string value);
        void OnFormDataReceived(string command, byte[] data, string directoryPath, string lineBreak, string boundary, bool[] dataEOM);
    }

    /// <summary>
    /// Listens (R) at the address of its root URL (b; W gives it), on 127.0.0.1 and a free port
    /// when none is given: U the most connections at once, S the receive buffer, v/C the timeout in
    /// seconds, T a header of the last request, Q answers a connection and closes it, p stops
    /// listening, I closes all.
    /// </summary>
    internal sealed class HttpServer
    {
        private readonly IRequestHandler owner;
        private readonly Dictionary<string, Stream> connections = new Dictionary<string, Stream>();
        private readonly Dictionary<string, string> headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private TcpListener listener;
        private string rootUrl = "http://127.0.0.1:0/";
        private int maxConnections = 1;
        private int bufferSize = 65536;
        private int timeout = 60;
        private bool keepListening;
        private X509Certificate2 certificate;
        private int next;

        public HttpServer(IRequestHandler owner)
        {
            this.owner = owner;
        }

        public void U(int connections) => maxConnections = connections;

        public void S(int size) => bufferSize = size;

        /// <summary>Whether the server listens again after a request (else one request is taken).</summary>
        public void D(bool listenAgain) => keepListening = listenAgain;

        public void v(int seconds) => timeout = seconds;

        public int C() => timeout;

        public void b(string url) => rootUrl = url;

        public string W() => listener == null ? rootUrl : new UriBuilder(rootUrl) { Port = ((IPEndPoint)listener.LocalEndpoint).Port }.Uri.ToString();

        public bool H() => listener != null;

        /// <summary>The server's TLS certificate (a PKCS#12 store of the type given, its password, its subject).</summary>
        public void r(int storeType, byte[] store, string password, string subject)
        {
            certificate = store == null ? null : new X509Certificate2(store, password);
        }

        public string T(string name)
        {
            lock (headers)
            {
                string value;
                return headers.TryGetValue(name, out value) ? value : "";
            }
        }

        public void R(bool listen)
        {
            if (!listen)
            {
                p();
                return;
            }
            Uri uri = new Uri(rootUrl);
            listener = new TcpListener(IPAddress.Loopback, uri.Port);
            listener.Start(maxConnections);
            new Thread(Accept) { IsBackground = true }.Start(listener);
        }

        public void p()
        {
            if (listener != null) listener.Stop();
            listener = null;
        }

        public void I()
        {
            p();
            lock (connections)
            {
                foreach (Stream stream in connections.Values) stream.Close();
                connections.Clear();
            }
        }

        private void Accept(object state)
        {
            TcpListener current = (TcpListener)state;
            try
            {
                do
                {
                    TcpClient client = current.AcceptTcpClient();
                    client.ReceiveTimeout = client.SendTimeout = timeout * 1000;
                    Serve(client);
                }
                while (keepListening);
            }
            catch (Exception)
            {
                // The listener was stopped.
            }
        }

        private void Serve(TcpClient client)
        {
            string id = Interlocked.Increment(ref next).ToString();
            try
            {
                Stream stream = client.GetStream();
                if (certificate != null)
                {
                    SslStream ssl = new SslStream(stream, false);
                    ssl.AuthenticateAsServer(certificate);
                    stream = ssl;
                }
                lock (connections) connections[id] = stream;
                MemoryStream request = new MemoryStream();
                byte[] buffer = new byte[bufferSize];
                int count;
                while ((count = stream.Read(buffer, 0, buffer.Length)) > 0)
                {
                    request.Write(buffer, 0, count);
                    if (Encoding.UTF8.GetString(request.ToArray()).Contains("\r\n\r\n")) break;
                }
                string head = Encoding.UTF8.GetString(request.ToArray());
                lock (headers)
                {
                    headers.Clear();
                    foreach (string line in head.Split(new[] { "\r\n" }, StringSplitOptions.None))
                    {
                        int colon = line.IndexOf(':');
                        if (colon > 0)
                        {
                            headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
                            if (owner is IListenerCallbacks events) events.OnHeaderParsed(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim());
                        }
                    }
                }
                owner.HandleRequest(id, request.ToArray(), true);
            }
            catch (Exception e)
            {
                if (owner is IListenerCallbacks events) events.OnError(id, 0, e.Message);
                Close(id);
            }
        }

        /// <summary>Sends the answer and closes the connection.</summary>
        public void Q(string connID, string text)
        {
            Stream stream;
            lock (connections)
            {
                if (!connections.TryGetValue(connID, out stream)) return;
            }
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
            stream.Flush();
            if (owner is IListenerCallbacks events) events.OnResponseSent(connID, 0, "");
            Close(connID);
        }

        private void Close(string connID)
        {
            Stream stream;
            lock (connections)
            {
                if (!connections.TryGetValue(connID, out stream)) return;
                connections.Remove(connID);
            }
            stream.Close();
            if (owner is IListenerCallbacks events) events.OnConnectionClosed(connID);
        }
    }

    /// <summary>
    /// The decrypter of the embedded certificate that CallbackListener passes: hidden data, which
    /// this build does not decode.
    /// </summary>
    internal static class AesHelper
    {
        public static byte[] DecryptAes(string key, string encrypted)
        {
            throw new NotSupportedException("Embedded data is not decoded in this build.");
        }
    }
}
