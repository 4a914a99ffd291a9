// The firewall side of the part's HTTP transfer (ChannelHost): with firewall_type TUNNEL, SOCKS4 or
// SOCKS5 the request goes through a connection that the firewall (firewall_server, firewall_port,
// firewall_user, firewall_password) opens to the feed's host, and HTTP is spoken over it.
namespace RssDataProvider
{
    using System;
    using System.Globalization;
    using System.IO;
    using System.Net;
    using System.Net.Security;
    using System.Net.Sockets;
    using System.Text;

    internal partial class ChannelHost
    {
        /// <summary>
        /// Holds the socket OpenTunnel opens for one request attempt; the finally block in
        /// GetThroughFirewall closes it and clears it after every pass, including passes that
        /// follow a redirect.
        /// </summary>
        private TcpClient firewallClient;

        /// <summary>
        /// Sends the request over a fresh firewall connection on each loop pass and follows
        /// redirects by starting a new pass with the resolved Location; only the final response
        /// reaches the sink as status, headers, body chunks and OnSetupDone.
        /// </summary>
        private void GetThroughFirewall(string method, string type)
        {
            Uri uri = new Uri(options.GetUrl());
            // The timeout setting is in seconds, with 60 when it is absent or unreadable; for
            // example, 30 becomes 30000 ms for the socket's send and receive timeouts.
            int timeout = StringUtil2.ToInt(options.Setting("timeout"), 60) * 1000;
            for (int redirects = 0; ; redirects++)
            {
                try
                {
                    // The tunnel goes to the feed's host and port, so for https the TLS handshake
                    // below runs end to end through the firewall, checked against the feed's host
                    // name rather than the firewall's.
                    Stream stream = OpenTunnel(type, uri.Host, uri.Port, timeout);
                    if (uri.Scheme == Uri.UriSchemeHttps)
                    {
                        SslStream ssl = new SslStream(stream, false);
                        ssl.AuthenticateAsClient(uri.Host);
                        stream = ssl;
                    }
                    WriteRequest(stream, method, uri);
                    int status;
                    string reason;
                    global::ColumnMap headers = ReadHead(stream, out status, out reason);
                    string location = (string)headers.Get("location");
                    // A 3xx is followed only when it carries Location and fewer than five
                    // redirects have been followed; the sixth 3xx in a row is handled like a final
                    // response.
                    if (status >= 300 && status < 400 && location != null && redirects < 5)
                    {
                        uri = new Uri(uri, location);
                        // Only 303 switches to GET; since WriteRequest sends inputData only for
                        // non-GET methods, the body is dropped after a 303 and kept after 301, 302
                        // or 307.
                        if (status == 303) method = "GET";
                        continue;
                    }
                    if (sink != null) sink.OnStatus(status, reason);
                    foreach (System.Collections.Generic.KeyValuePair<object, object> h in headers)
                    {
                        // ReadHead stores header names in lower case; the sink gets them with
                        // restored capitals through HeaderName.
                        responseHeaders.Put(h.Key, h.Value);
                        if (sink != null) sink.ApplyHeader(HeaderName((string)h.Key), (string)h.Value);
                    }
                    // The body is passed to the sink before the status check, so an error
                    // response's body still arrives as data chunks before the exception.
                    ReadBody(stream, headers);
                    if (sink != null) sink.OnSetupDone(1);
                    if (status >= 400) throw new RequestException("HTTP " + status + " " + reason);
                    return;
                }
                finally
                {
                    // This also runs on continue, which closes the connection of a redirect
                    // response before the next pass opens a new one.
                    if (firewallClient != null) firewallClient.Close();
                    firewallClient = null;
                }
            }
        }

        /// <summary>A connection to host:port through the firewall.</summary>
        private Stream OpenTunnel(string type, string host, int port, int timeout)
        {
            string server = options.Setting("firewall_server");
            if (StringUtil2.IsNullOrEmpty(server)) throw new RequestException("The firewall server must be given for firewall type " + type + ".");
            // With no firewall_port, or one that cannot be read, TUNNEL uses 80 and both SOCKS
            // types use 1080.
            int firewallPort = StringUtil2.ToInt(options.Setting("firewall_port"), type == "TUNNEL" ? 80 : 1080);
            string user = options.Setting("firewall_user");
            string password = options.Setting("firewall_password") ?? "";
            firewallClient = new TcpClient();
            firewallClient.ReceiveTimeout = firewallClient.SendTimeout = timeout;
            firewallClient.Connect(server, firewallPort);
            NetworkStream s = firewallClient.GetStream();
            switch (type)
            {
                case "TUNNEL":
                    {
                        StringBuilder sb = new StringBuilder();
                        // HTTP CONNECT: the request line and the Host header both name the feed's
                        // host:port, and an empty line ends the head.
                        sb.Append("CONNECT ").Append(host).Append(':').Append(port).Append(" HTTP/1.1\r\nHost: ").Append(host).Append(':').Append(port).Append("\r\n");
                        if (!StringUtil2.IsNullOrEmpty(user))
                        {
                            sb.Append("Proxy-Authorization: Basic ").Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password))).Append("\r\n");
                        }
                        sb.Append("\r\n");
                        byte[] b = Encoding.ASCII.GetBytes(sb.ToString());
                        s.Write(b, 0, b.Length);
                        int status;
                        string reason;
                        // The proxy's reply headers are read and discarded, which leaves the
                        // stream at the start of the tunneled bytes; any status but 200 fails.
                        ReadHead(s, out status, out reason);
                        if (status != 200) throw new RequestException("The firewall refused the tunnel: " + status + " " + reason);
                        return s;
                    }
                case "SOCKS4":
                    {
                        // SOCKS4a: the host is sent by name.
                        MemoryStream m = new MemoryStream();
                        // Version 4, command 1 (connect).
                        m.WriteByte(4);
                        m.WriteByte(1);
                        // Port in network byte order: 8080 gives the bytes 0x1F and 0x90.
                        m.WriteByte((byte)(port >> 8));
                        m.WriteByte((byte)port);
                        m.Write(new byte[] { 0, 0, 0, 1 }, 0, 4);
                        byte[] u = Encoding.ASCII.GetBytes(user ?? "");
                        m.Write(u, 0, u.Length);
                        m.WriteByte(0);
                        byte[] h = Encoding.ASCII.GetBytes(host);
                        m.Write(h, 0, h.Length);
                        m.WriteByte(0);
                        s.Write(m.ToArray(), 0, (int)m.Length);
                        // The reply is always 8 bytes; only its second byte is checked, and 90
                        // means granted.
                        byte[] reply = ReadExactly(s, 8);
                        if (reply[1] != 90) throw new RequestException("The SOCKS4 firewall refused the connection (" + reply[1] + ").");
                        return s;
                    }
                case "SOCKS5":
                    {
                        bool withPassword = !StringUtil2.IsNullOrEmpty(user);
                        // Greeting: version 5, the method count, then method 0 (none) and, when a
                        // user is set, method 2 (user name and password).
                        byte[] hello = withPassword ? new byte[] { 5, 2, 0, 2 } : new byte[] { 5, 1, 0 };
                        s.Write(hello, 0, hello.Length);
                        byte[] choice = ReadExactly(s, 2);
                        // Username/password subnegotiation version 1: length-prefixed user, then
                        // length-prefixed password; a second reply byte of 0 means accepted.
                        if (choice[1] == 2 && withPassword)
                        {
                            byte[] u = Encoding.UTF8.GetBytes(user);
                            byte[] p = Encoding.UTF8.GetBytes(password);
                            MemoryStream a = new MemoryStream();
                            a.WriteByte(1);
                            a.WriteByte((byte)u.Length);
                            a.Write(u, 0, u.Length);
                            a.WriteByte((byte)p.Length);
                            a.Write(p, 0, p.Length);
                            s.Write(a.ToArray(), 0, (int)a.Length);
                            if (ReadExactly(s, 2)[1] != 0) throw new RequestException("The SOCKS5 firewall refused the user name and password.");
                        }
                        else if (choice[1] != 0)
                        {
                            throw new RequestException("The SOCKS5 firewall accepts none of the offered authentication methods.");
                        }
                        byte[] name = Encoding.ASCII.GetBytes(host);
                        MemoryStream r = new MemoryStream();
                        // Connect request: version 5, command 1, reserved 0, address type 3
                        // (domain name), then the name's length byte, the name and the port.
                        r.Write(new byte[] { 5, 1, 0, 3, (byte)name.Length }, 0, 5);
                        r.Write(name, 0, name.Length);
                        r.WriteByte((byte)(port >> 8));
                        r.WriteByte((byte)port);
                        s.Write(r.ToArray(), 0, (int)r.Length);
                        byte[] head = ReadExactly(s, 4);
                        if (head[1] != 0) throw new RequestException("The SOCKS5 firewall refused the connection (" + head[1] + ").");
                        // The bound address in the reply sets how many bytes follow: type 1 has 4,
                        // type 4 has 16, and otherwise a length byte gives the count; 2 more bytes
                        // for the port are skipped too, so an IPv4 reply consumes 6 more bytes.
                        int rest = head[3] == 1 ? 4 : head[3] == 4 ? 16 : ReadExactly(s, 1)[0];
                        ReadExactly(s, rest + 2);
                        return s;
                    }
                default:
                    throw new RequestException("Unknown firewall type " + type + ".");
            }
        }

        private void WriteRequest(Stream stream, string method, Uri uri)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(method).Append(' ').Append(uri.PathAndQuery).Append(" HTTP/1.1\r\n");
            // The port is added only when it is not the scheme's default: https on 443 gives just
            // the host, on 8443 it gives host:8443.
            sb.Append("Host: ").Append(uri.IsDefaultPort ? uri.Host : uri.Host + ":" + uri.Port).Append("\r\n");
            string agent = options.Setting("useragent");
            if (!StringUtil2.IsNullOrEmpty(agent)) sb.Append("User-Agent: ").Append(agent).Append("\r\n");
            if (!StringUtil2.IsNullOrEmpty(options.Accept)) sb.Append("Accept: ").Append(options.Accept).Append("\r\n");
            foreach (System.Collections.Generic.KeyValuePair<object, object> h in options.Headers)
            {
                sb.Append((string)h.Key).Append(": ").Append((string)h.Value).Append("\r\n");
            }
            string user = options.Setting("user");
            // An empty authscheme counts as BASIC; with any other scheme no Authorization header
            // is written here.
            string scheme = StringUtil2.IfEmpty(options.Setting("authscheme"), "BASIC").ToUpperInvariant();
            if (!StringUtil2.IsNullOrEmpty(user) && scheme == "BASIC")
            {
                sb.Append("Authorization: Basic ").Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + (options.Setting("password") ?? "")))).Append("\r\n");
            }
            byte[] body = null;
            // Content-Length is the UTF-8 byte count, not the string length, so non-ASCII input
            // gives a larger value.
            if (inputData != null && method != "GET")
            {
                body = Encoding.UTF8.GetBytes(inputData);
                sb.Append("Content-Type: ").Append(StringUtil2.IfEmpty(options.ContentType, "application/x-www-form-urlencoded")).Append("\r\n");
                sb.Append("Content-Length: ").Append(body.Length).Append("\r\n");
            }
            // Connection: close lets ReadBody read a response without a length or chunking until
            // the server closes the connection.
            sb.Append("Connection: close\r\n\r\n");
            byte[] head = Encoding.ASCII.GetBytes(sb.ToString());
            stream.Write(head, 0, head.Length);
            if (body != null) stream.Write(body, 0, body.Length);
            stream.Flush();
        }

        /// <summary>Reads a status line and headers (names in lower case).</summary>
        private static global::ColumnMap ReadHead(Stream stream, out int status, out string reason)
        {
            string line = ReadLine(stream);
            // Splitting into at most three parts keeps spaces in the reason: "HTTP/1.1 404 Not
            // Found" gives status 404 and reason "Not Found".
            string[] parts = (line ?? "").Split(new[] { ' ' }, 3);
            if (parts.Length < 2 || !int.TryParse(parts[1], out status)) throw new RequestException("Invalid HTTP response: " + line);
            reason = parts.Length > 2 ? parts[2] : "";
            global::ColumnMap headers = new global::ColumnMap();
            // Stops at the empty line or at end of stream (null); lines without a colon, or
            // starting with one, are skipped.
            while (!string.IsNullOrEmpty(line = ReadLine(stream)))
            {
                int colon = line.IndexOf(':');
                if (colon > 0) headers.Put(line.Substring(0, colon).Trim().ToLowerInvariant(), line.Substring(colon + 1).Trim());
            }
            return headers;
        }

        /// <summary>
        /// Chooses by header: chunked transfer, a Content-Length count, or reading until the
        /// connection closes; every piece goes to the sink with its running offset in the body.
        /// </summary>
        private void ReadBody(Stream stream, global::ColumnMap headers)
        {
            long position = 0;
            if (StringUtil2.EqualsIgnoreCase((string)headers.Get("transfer-encoding"), "chunked"))
            {
                while (true)
                {
                    // Chunk extensions after ';' are dropped and the size is hex: "1a;x=y" gives
                    // 26.
                    string size = ReadLine(stream).Split(';')[0].Trim();
                    int n = int.Parse(size, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                    if (n == 0) break;
                    byte[] chunk = ReadExactly(stream, n);
                    if (sink != null) sink.OnDataChunk(1, position, 0, chunk);
                    position += n;
                    // Consumes the CRLF that ends each chunk's data.
                    ReadLine(stream);
                }
                // Skips any trailer lines up to the empty line that ends the message.
                while (!string.IsNullOrEmpty(ReadLine(stream))) { }
                return;
            }
            // -1 marks an absent Content-Length, so the loop ends only when Read returns 0; a
            // length of 0 reads nothing.
            long length = StringUtil2.IsNullOrEmpty((string)headers.Get("content-length")) ? -1 : long.Parse((string)headers.Get("content-length"), CultureInfo.InvariantCulture);
            byte[] buffer = new byte[10240];
            while (length != 0)
            {
                // With a known length it never reads past the body: 25000 bytes arrive as at most
                // 10240, 10240 and 4520.
                int n = stream.Read(buffer, 0, length < 0 ? buffer.Length : (int)Math.Min(buffer.Length, length));
                if (n <= 0) break;
                byte[] chunk = new byte[n];
                Array.Copy(buffer, chunk, n);
                if (sink != null) sink.OnDataChunk(1, position, 0, chunk);
                position += n;
                if (length > 0) length -= n;
            }
        }

        /// <summary>
        /// Reads one byte at a time so nothing past the line is buffered, since body or tunneled
        /// bytes follow on the same stream; each byte becomes one char, CR is dropped, and null
        /// means the stream ended before any byte.
        /// </summary>
        private static string ReadLine(Stream stream)
        {
            StringBuilder sb = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) >= 0 && b != '\n')
            {
                if (b != '\r') sb.Append((char)b);
            }
            return b < 0 && sb.Length == 0 ? null : sb.ToString();
        }

        /// <summary>
        /// Loops because Read may return fewer bytes than asked; an end of stream before count
        /// bytes throws.
        /// </summary>
        private static byte[] ReadExactly(Stream stream, int count)
        {
            byte[] data = new byte[count];
            int read = 0;
            while (read < count)
            {
                int n = stream.Read(data, read, count - read);
                if (n <= 0) throw new RequestException("The connection closed early.");
                read += n;
            }
            return data;
        }

        /// <summary>A header name in its usual capitals (content-type: Content-Type).</summary>
        private static string HeaderName(string lower)
        {
            char[] c = lower.ToCharArray();
            for (int i = 0; i < c.Length; i++)
            {
                if (i == 0 || c[i - 1] == '-') c[i] = char.ToUpperInvariant(c[i]);
            }
            return new string(c);
        }
    }
}
