// The part's HTTP transfer (ChannelHost and its options and listeners), written from its callers
// (FeedRequestBase, ConnectionPool.cs): a GET or POST through System.Net, whose response headers
// and body chunks are handed to the listener as they arrive.
namespace RssDataProvider
{
    using System;
    using System.IO;
    using System.Net;
    using System.Text;

    /// <summary>Receives a transfer: the response headers, the body in chunks (channel 1), its end.</summary>
    internal interface IContentSink
    {
        void ApplyHeader(string p0, string p1);
        void OnDataChunk(int p0, long p1, int p2, byte[] p3);
        void OnSetupDone(int p0);
        void OnStatus(int p0, string p1);
    }

    /// <summary>Receives decoded characters.</summary>
    internal interface IByteSink
    {
        void OnChars(char[] p0, int p1, int p2);
    }

    /// <summary>The XML-event side of a request listener (no member is called through it).</summary>
    internal interface IXmlEvents
    {
    }

    /// <summary>The content side of a request listener (no member is called through it).</summary>
    internal interface IContentHandler
    {
    }

    /// <summary>A source a transfer reads its input from.</summary>
    internal interface IAttachable
    {
    }

    /// <summary>A listener that keeps the bytes of a transfer's body, for its text afterwards.</summary>
    internal abstract class ChannelBase
    {
        private readonly MemoryStream data = new MemoryStream();
        private string charset = "utf-8";
        private bool received;

        protected internal abstract void Attach(ChannelHost host);
        protected internal abstract void Detach(ChannelHost host);

        /// <summary>Keeps a chunk of the body.</summary>
        protected internal void KeepChunk(int channel, byte[] bytes, int offset, int count)
        {
            if (channel != 1) return;
            received = true;
            data.Write(bytes, offset, count);
        }

        /// <summary>The body as text, or null when none came.</summary>
        public string GetText()
        {
            if (!received) return null;
            return Encoding.GetEncoding(charset).GetString(data.ToArray());
        }

        public void ApplyHeader(string p0, string p1)
        {
            if (p0.Equals("Content-Type", StringComparison.OrdinalIgnoreCase))
            {
                int at = p1.IndexOf("charset=", StringComparison.OrdinalIgnoreCase);
                if (at >= 0)
                {
                    try
                    {
                        charset = Encoding.GetEncoding(p1.Substring(at + 8).Split(';', ' ')[0].Trim('"')).WebName;
                    }
                    catch (ArgumentException) { }
                }
            }
        }

        public void OnSetupDone(int p0) { }
        public void OnStatus(int p0, string p1) { }
        public void OnChars(char[] p0, int p1, int p2) { }
    }

    /// <summary>Decodes bytes in a charset and hands the characters on, across chunk borders.</summary>
    internal class CharsetDecoder
    {
        private readonly Decoder decoder;
        private readonly IByteSink target;
        private readonly IRowSink rowTarget;

        public CharsetDecoder(string encoding, IByteSink target)
        {
            this.decoder = Encoding.GetEncoding(encoding.Trim('"')).GetDecoder();
            this.target = target;
        }

        /// <summary>Hands the characters to an XML event sink (its AppendCharacters).</summary>
        public CharsetDecoder(string encoding, IRowSink target)
        {
            this.decoder = Encoding.GetEncoding(encoding.Trim('"')).GetDecoder();
            this.rowTarget = target;
        }

        private void Hand(char[] chars, int n)
        {
            if (target != null) target.OnChars(chars, 0, n);
            else rowTarget.AppendCharacters(chars, 0, n);
        }

        public void Decode(byte[] bytes, int offset, int count)
        {
            char[] chars = new char[decoder.GetCharCount(bytes, offset, count)];
            int n = decoder.GetChars(bytes, offset, count, chars, 0);
            if (n > 0) Hand(chars, n);
        }

        public void Flush()
        {
            char[] chars = new char[8];
            int n = decoder.GetChars(new byte[0], 0, 0, chars, 0, true);
            if (n > 0) Hand(chars, n);
        }
    }

    /// <summary>The settings of one HTTP request, taken from an operation's inputs.</summary>
    internal class HttpRequestOptions
    {
        private readonly ConfigReader settings;
        private string url;
        private string accept;
        private string contentType;
        private string errorMessagePath;
        private bool readResultSet;
        private int minLogVerbosity;
        private readonly global::ColumnMap headers = new global::ColumnMap();

        public HttpRequestOptions(ConfigReader settings)
        {
            this.settings = settings ?? new ConfigReader();
            // header:name#/header:value# pairs are sent as they are.
            for (int i = 0; i < this.settings.Count("header:name"); i++)
            {
                AddHeader(this.settings.GetAt("header:name", i), this.settings.GetAt("header:value", i));
            }
        }

        public void SetUrl(string value) { url = value; }
        public string GetUrl() => url;
        public void SetMinLogVerbosity(int value) { minLogVerbosity = value; }
        public void SetHTTPAccept(string value) { accept = value; }
        public void SetHTTPReadResultSet(bool value) { readResultSet = value; }
        public void SetHTTPErrorMsgPath(string value) { errorMessagePath = value; }
        public void SetHTTPContentType(string value) { contentType = value; }
        public void AddHeader(string name, string value) { if (!StringUtil2.IsNullOrEmpty(name)) headers.Put(name, value); }

        /// <summary>The error-message paths (the first is the one the request was given).</summary>
        public ColumnList<string> GetErrorMessagePaths()
        {
            ColumnList<string> list = new ColumnList<string>();
            if (!StringUtil2.IsNullOrEmpty(errorMessagePath)) list.Add(errorMessagePath);
            return list;
        }
        /// <summary>The secondary error-message paths (none are set by the operations).</summary>
        public ColumnList<string> GetSecondaryErrorMessagePaths() => new ColumnList<string>();
        /// <summary>The expected error responses (none are set by the operations).</summary>
        public ColumnList<ErrorResult> GetErrorResponses() => new ColumnList<ErrorResult>();

        internal string Setting(string name) => settings.Get(name);
        internal string Accept => accept;
        internal string ContentType => contentType;
        internal global::ColumnMap Headers => headers;
    }

    /// <summary>One HTTP exchange.</summary>
    internal partial class ChannelHost
    {
        private readonly HttpRequestOptions options;
        private IContentSink sink;
        private IAttachable source;
        private string inputData;
        private HttpWebRequest request;
        private readonly global::ColumnMap responseHeaders = new global::ColumnMap();

        public ChannelHost(HttpRequestOptions options) { this.options = options; }

        public void AddLowLevelHttpEventListener(IContentSink listener) { sink = listener; }
        public void SetInputSource(IAttachable value) { source = value; }
        public void SetInputData(string value) { inputData = value; }

        /// <summary>The response headers by lower-case name.</summary>
        public global::ColumnMap GetResponseHeaders() => responseHeaders;

        /// <summary>Sends the request with the method and hands the response to the listener.</summary>
        public void Get(string method)
        {
            string firewall = options.Setting("firewall_type");
            if (!StringUtil2.IsNullOrEmpty(firewall) && !StringUtil2.EqualsIgnoreCase(firewall, "NONE"))
            {
                GetThroughFirewall(StringUtil2.IfEmpty(method, "GET"), firewall.ToUpperInvariant());
                return;
            }
            request = (HttpWebRequest)WebRequest.Create(options.GetUrl());
            request.Method = StringUtil2.IfEmpty(method, "GET");
            int timeout = StringUtil2.ToInt(options.Setting("timeout"), 60);
            if (timeout > 0) request.Timeout = request.ReadWriteTimeout = timeout * 1000;
            if (!StringUtil2.IsNullOrEmpty(options.Accept)) request.Accept = options.Accept;
            string agent = options.Setting("useragent");
            if (!StringUtil2.IsNullOrEmpty(agent)) request.UserAgent = agent;
            foreach (System.Collections.Generic.KeyValuePair<object, object> h in options.Headers)
            {
                request.Headers[(string)h.Key] = (string)h.Value;
            }
            SetCredentials();
            SetProxy();
            if (inputData != null && request.Method != "GET")
            {
                byte[] body = Encoding.UTF8.GetBytes(inputData);
                request.ContentType = StringUtil2.IfEmpty(options.ContentType, "application/x-www-form-urlencoded");
                request.ContentLength = body.Length;
                using (Stream s = request.GetRequestStream()) s.Write(body, 0, body.Length);
            }
            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e)
            {
                response = e.Response as HttpWebResponse;
                if (response == null) throw;
            }
            using (response)
            {
                if (sink != null) sink.OnStatus((int)response.StatusCode, response.StatusDescription);
                foreach (string name in response.Headers.AllKeys)
                {
                    responseHeaders.Put(name.ToLowerInvariant(), response.Headers[name]);
                    if (sink != null) sink.ApplyHeader(name, response.Headers[name]);
                }
                using (Stream body = response.GetResponseStream())
                {
                    byte[] buffer = new byte[10240];
                    long position = 0;
                    int n;
                    while ((n = body.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        byte[] chunk = new byte[n];
                        Array.Copy(buffer, chunk, n);
                        if (sink != null) sink.OnDataChunk(1, position, 0, chunk);
                        position += n;
                    }
                }
                if (sink != null) sink.OnSetupDone(1);
                if ((int)response.StatusCode >= 400)
                {
                    throw new RequestException("HTTP " + (int)response.StatusCode + " " + response.StatusDescription);
                }
            }
        }

        private void SetCredentials()
        {
            string user = options.Setting("user");
            if (StringUtil2.IsNullOrEmpty(user)) return;
            string password = options.Setting("password") ?? "";
            string scheme = StringUtil2.IfEmpty(options.Setting("authscheme"), "BASIC").ToUpperInvariant();
            if (scheme == "NONE") return;
            if (scheme == "BASIC")
            {
                request.Headers[HttpRequestHeader.Authorization] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
                return;
            }
            string domain = null;
            int slash = user.IndexOf('\\');
            if (slash > 0)
            {
                domain = user.Substring(0, slash);
                user = user.Substring(slash + 1);
            }
            CredentialCache cache = new CredentialCache();
            cache.Add(request.RequestUri, scheme == "DIGEST" ? "Digest" : scheme == "NTLM" ? "NTLM" : "Negotiate", new NetworkCredential(user, password, domain));
            request.Credentials = cache;
        }

        /// <summary>
        /// proxy_auto takes the system's proxy and goes before the other proxy settings; else
        /// proxy_server (with proxy_port, proxy_user, proxy_password) is used; else none.
        /// </summary>
        private void SetProxy()
        {
            if (StringUtil2.ToBoolean(options.Setting("proxy_auto"), false))
            {
                return;
            }
            string server = options.Setting("proxy_server");
            if (StringUtil2.IsNullOrEmpty(server))
            {
                request.Proxy = null;
                return;
            }
            WebProxy proxy = new WebProxy(server, StringUtil2.ToInt(options.Setting("proxy_port"), 80));
            if (!StringUtil2.IsNullOrEmpty(options.Setting("proxy_user")))
            {
                proxy.Credentials = new NetworkCredential(options.Setting("proxy_user"), options.Setting("proxy_password"));
            }
            request.Proxy = proxy;
        }

        public void Abort() { if (request != null) request.Abort(); }

        public void Close() { request = null; }
    }

    /// <summary>
    /// The cloud sources (ftp, ftps, gdrive, box, sp, s3, dropbox): ftp and ftps are read through
    /// FtpSession; the other services are outside servers that this build does not reach.
    /// </summary>
    internal class CloudSource
    {
        public virtual void DoRequest() { }
        public virtual void Close() { }
    }

    /// <summary>
    /// An ftp:// or ftps:// feed (user, password, directory and file in the URI; else the
    /// connection's User and Password): downloaded in passive mode, its bytes handed to the
    /// request's listener as the body (channel 1), the end of the transfer as its end.
    /// </summary>
    internal sealed class FtpSource : CloudSource, FtpEventSink
    {
        private readonly string url;
        private readonly ConfigReader settings;
        private readonly IContentSink listener;
        private FtpSession session;

        public FtpSource(string url, ConfigReader settings, IContentSink listener)
        {
            this.url = url;
            this.settings = settings ?? new ConfigReader();
            this.listener = listener;
        }

        public override void DoRequest()
        {
            session = new FtpSession(this, null);
            session.SetServer(url);
            if (!url.Substring(0, url.IndexOf('/', url.IndexOf("//") + 2) + 1).Contains("@") && !StringUtil2.IsNullOrEmpty(settings.Get("user")))
            {
                session.SetUser(settings.Get("user"));
                session.SetPassword(settings.Get("password"));
            }
            session.gm(StringUtil2.ToInt(settings.Get("timeout"), FtpSettings.dpg));
            session.SetPassive(true);
            session.Download();
        }

        public override void Close()
        {
            if (session != null) session.ConnectOrDisconnect(false);
            session = null;
        }

        public void OnTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) => listener.OnDataChunk(direction, bytesTransferred, percentDone, text);

        public void OnEndTransfer(int direction) => listener.OnSetupDone(direction);

        public void OnError(int code, string description) => listener.OnStatus(code, description);

        public void OnReply(string command, int replyCode, string replyText) { }
        public void OnStartTransfer(int direction) { }
        public void OnLog(int level, string message) { }
        public void OnDirEntry(string entry, string fileName, bool isDirectory, long fileSize, string fileTime) { }
    }

    internal static class TransferFactory
    {
        public static CloudSource CreateTransfer(string url, ConfigReader settings, IByteSink listener)
        {
            if (url.StartsWith("ftp://") || url.StartsWith("ftps://"))
            {
                return new FtpSource(url, settings, (IContentSink)listener);
            }
            throw new RequestException("The source " + url.Substring(0, url.IndexOf(':')) + ":// is not supported by this build.");
        }
    }
}
