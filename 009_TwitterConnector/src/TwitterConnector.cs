/*
 * Sends HTTP requests to the service and turns the answers into text or a stream.
 * TwitterConnector.ExecuteRequest merges the operation's and the request's settings and builds the
 * URL and body. It then sets timeout, proxy, certificate check and an Authorization header: an
 * explicit value, a bearer value or an OAuth 1.0a signature. Status and headers go to the
 * RequestBuilder. Full answers are returned and streamed ones go line by line to the builder's
 * listener. Answers of 400 or more pass through HttpClientRequest for the service's error text
 * before ConnectorException is thrown.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace Twitter.Connector
{
    /// <summary>
    /// The settings of one request, read from the request record: proxy, timeout, the accepted
    /// server certificate and where errors stand in a response.
    /// </summary>
    internal class RequestInfo
    {
        private readonly ExecutionContext2 record;

        public RequestInfo(ExecutionContext2 record)
        {
            // A null record becomes an empty RecordAdapter, so Record never returns null.
            this.record = record ?? new RecordAdapter();
        }

        public ExecutionContext2 Record()
        {
            return record;
        }
    }

    /// <summary>
    /// One exchange with the service: keeps the URL that was requested, the status and headers of
    /// the answer, and lets a running request be interrupted.
    /// </summary>
    internal class RequestBuilder
    {
        private readonly RequestInfo info;
        private string url = "";
        private int status;
        /// <summary>
        /// Filled by ExecuteRequest with the response header names lowercased.
        /// </summary>
        private readonly ItemBag headers = new ItemBag();
        /// <summary>
        /// Set by AddListener; ExecuteRequest streams to it only when it implements
        /// IStreamListener.
        /// </summary>
        private object listener;
        /// <summary>
        /// volatile so that an Interrupt from another thread is seen by the Stream loop, which
        /// checks it before each byte.
        /// </summary>
        private volatile bool interrupted;

        public RequestBuilder(RequestInfo info)
        {
            this.info = info;
        }

        internal void SetUrl(string value) { url = value; }
        internal void SetStatus(int value) { status = value; }
        internal ItemBag Headers() { return headers; }
        internal bool IsInterrupted() { return interrupted; }

        /// <summary>The URL of the last request: the source the rows are read from.</summary>
        public string GetUrl() { return url; }
        public string GetResponse() { return url; }
        public string GetResultPath() { return url; }
        public string GetFilterSpec() { return url; }

        public int Status() { return status; }

        public void AddListener(object value) { listener = value; }
        internal object Listener() { return listener; }

        public void Interrupt() { interrupted = true; }
    }

    /// <summary>
    /// Checks a response that gave no rows for an error of the service, by the error paths stored
    /// on the request (StringHelper.SetErrorPaths). GetError is the error text, "" when there is none.
    /// </summary>
    internal class HttpClientRequest
    {
        private readonly string source;
        private readonly RequestInfo info;
        /// <summary>
        /// JSON by default; SetIsJson(false) makes GetError return "" at once.
        /// </summary>
        private bool json = true;
        private string content = "";

        public HttpClientRequest(string source, RequestInfo info)
        {
            this.source = source;
            this.info = info;
        }

        /// <summary>Whether the content is JSON.</summary>
        public void SetIsJson(bool isJson) { json = isJson; }

        /// <summary>The content to check.</summary>
        public void SetContent(byte[] data) { content = System.Text.Encoding.UTF8.GetString(data); }

        public string GetError()
        {
            // Content that is not JSON, or is empty or only whitespace, reports no error.
            if (!json || StringHelper.IsNullOrEmpty(content.Trim()))
                return "";
            object root;
            try
            {
                root = JsonReader.Parse(content);
            }
            catch (Exception)
            {
                // Content that cannot be parsed counts as no error and is not rethrown.
                return "";
            }
            ExecutionContext2 request = info.Record();
            // The errormessagepath values are tried in order, and the i-th errorcodepath, if there
            // is one, belongs to the i-th message path.
            for (int i = 0; i < request.CountValues("errormessagepath"); i++)
            {
                string message = JsonReader.ValueAt(root, request.FindValue("errormessagepath", i));
                if (!StringHelper.IsNullOrEmpty(message))
                {
                    string code = request.CountValues("errorcodepath") > i ? JsonReader.ValueAt(root, request.FindValue("errorcodepath", i)) : null;
                    // Example: message "Rate limit exceeded" with code "88" gives "Rate limit
                    // exceeded (88)"; an empty code gives the message alone.
                    return StringHelper.IsNullOrEmpty(code) ? message : message + " (" + code + ")";
                }
            }
            return "";
        }
    }

    /// <summary>
    /// Sends the part's requests to the service: signs them with OAuth 1.0a (consumer key and
    /// secret, access token and secret) or, with app-only authentication, with the bearer token;
    /// goes through the proxy and accepts the server certificate that the settings name.
    /// </summary>
    internal class TwitterConnector : OAuthSettings
    {
        /// <summary>
        /// The operation context given at construction; its settings are used when ExecuteRequest
        /// gets no connection.
        /// </summary>
        private readonly IOperationContext context;
        private readonly Random random = new Random();

        public TwitterConnector(IOperationContext context)
        {
            this.context = context;
            // Input oauth_client_id goes into ConsumerKey, oauth_client_secret into
            // ConsumerSecret, token into Callback and secret_key into Source. SignatureHeader and
            // the bearer header read these back through the same accessors.
            ConsumerKey(context.GetInput("oauth_client_id"));
            ConsumerSecret(context.GetInput("oauth_client_secret"));
            Callback(context.GetInput("token"));
            Source(context.GetInput("secret_key"));
        }

        public IOperationContext Context()
        {
            return context;
        }

        public string Execute(RequestBuilder builder, RequestInfo info, ExecutionContext2 executionContext, string method, string url, ItemBag parameters, IOperationContext connection, bool raw, string body, bool readResponse)
        {
            // Forwards every argument unchanged to ExecuteRequest.
            return ExecuteRequest(builder, info, executionContext, method, url, parameters, connection, raw, body, readResponse);
        }

        /// <summary>
        /// Sends the request and returns the body of the answer. GET and DELETE carry the
        /// parameters in the query string, other methods in a form body unless a body is given (then
        /// the parameters go into the query string). The request carries an explicit authorization
        /// setting, else the bearer token with app-only authentication, else the OAuth 1.0a
        /// signature. Without readResponse the answer goes to the listener of the builder as it
        /// arrives (streams). An answer of 400 or above throws with the service's error text.
        /// </summary>
        public string ExecuteRequest(RequestBuilder builder, RequestInfo info, ExecutionContext2 executionContext, string method, string url, ItemBag parameters, IOperationContext connection, bool raw, string body, bool readResponse)
        {
            // A connection context, when given, replaces the connector's own context as the source
            // of settings.
            ExecutionContext2 settings = Settings(info, connection ?? context);
            if (parameters == null)
                parameters = new ItemBag();
            // Example: a POST with no body sends its parameters in an x-www-form-urlencoded body,
            // while a POST with a JSON body puts them in the query string.
            bool inQuery = method == "GET" || method == "DELETE" || body != null;
            string query = FormEncode(parameters);
            string target = url;
            if (inQuery && query.Length > 0)
                target += (url.IndexOf('?') >= 0 ? "&" : "?") + query;
            // The builder keeps the full target, including the appended query.
            builder.SetUrl(target);

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(target);
            request.Method = method;
            request.UserAgent = "TwitterConnector";
            int timeout = StringHelper.ToInt(settings.GetValue("timeout"), 60);
            // The setting is in seconds, with 60 as the fallback given to ToInt: 30 gives 30000 ms
            // for both connect and read-write timeouts, and 0 or below waits without limit.
            request.Timeout = request.ReadWriteTimeout = timeout > 0 ? timeout * 1000 : System.Threading.Timeout.Infinite;
            ApplyProxy(request, settings);
            ApplyServerCertificate(request, settings);

            if (!StringHelper.IsNullOrEmpty(settings.GetValue("authorization")))
                request.Headers["Authorization"] = settings.GetValue("authorization");
            else if (StringHelper.ParseBoolean(settings.GetValue("use_app_only_authentication"), false))
                request.Headers["Authorization"] = "Bearer " + Callback();
            else if (!StringHelper.IsNullOrEmpty(ConsumerKey()))
                request.Headers["Authorization"] = SignatureHeader(method, url, parameters, inQuery || body == null);

            byte[] payload = null;
            if (body != null)
            {
                payload = System.Text.Encoding.UTF8.GetBytes(body);
                // A given body is sent as UTF-8 JSON and is not part of the OAuth signature.
                request.ContentType = "application/json";
            }
            else if (!inQuery)
            {
                payload = System.Text.Encoding.ASCII.GetBytes(query);
                // The form body is the same encoded string that would otherwise go into the query.
                request.ContentType = "application/x-www-form-urlencoded";
            }
            if (payload != null)
            {
                // HttpWebRequest needs ContentLength set before GetRequestStream is called.
                request.ContentLength = payload.Length;
                using (Stream s = request.GetRequestStream())
                    s.Write(payload, 0, payload.Length);
            }

            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException ex)
            {
                // HttpWebRequest throws WebException for error statuses, and the response attached
                // to it is kept so the status and body can be read below. Only a failure without a
                // response, such as a timeout, throws here, with an empty code.
                response = ex.Response as HttpWebResponse;
                if (response == null)
                    throw new ConnectorException("", StringHelper.GetMessage(ex));
            }
            using (response)
            {
                builder.SetStatus((int)response.StatusCode);
                foreach (string name in response.Headers.AllKeys)
                    builder.Headers().Add(name.ToLowerInvariant(), response.Headers[name]);
                IStreamListener listener = builder.Listener() as IStreamListener;
                // Streaming needs three things: no full read asked for, a listener that implements
                // IStreamListener, and a status below 400. An error answer is read in full even
                // when streaming was asked for.
                if (!readResponse && listener != null && (int)response.StatusCode < 400)
                {
                    Stream(response, builder, listener);
                    // A streamed request returns "" because its data has already gone to the
                    // listener.
                    return "";
                }
                string text;
                using (StreamReader reader = new StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8))
                    text = reader.ReadToEnd();
                // LastResponse gets every full body, success or error; Status gets the body only
                // on errors.
                LastResponse(text);
                if ((int)response.StatusCode >= 400)
                {
                    Status(text);
                    // The error check reads errormessagepath and errorcodepath from the merged
                    // settings.
                    HttpClientRequest check = new HttpClientRequest(target, new RequestInfo(settings));
                    check.SetContent(System.Text.Encoding.UTF8.GetBytes(text));
                    string error = check.GetError();
                    // The exception code is the HTTP status as text. The message is the service's
                    // error text or, when none is found, the status and description, for example
                    // "429 Too Many Requests".
                    throw new ConnectorException(((int)response.StatusCode).ToString(CultureInfo.InvariantCulture),
                        StringHelper.IsNullOrEmpty(error) ? (int)response.StatusCode + " " + response.StatusDescription : error);
                }
                return text;
            }
        }

        /// <summary>
        /// Hands a streamed answer to its listener: the headers, then line by line (with its line
        /// end) until the answer ends or the request is interrupted.
        /// </summary>
        private static void Stream(HttpWebResponse response, RequestBuilder builder, IStreamListener listener)
        {
            foreach (string name in response.Headers.AllKeys)
                listener.OnHeader(name, response.Headers[name]);
            // Offset of the current line from the start of the stream, passed with each chunk.
            long position = 0;
            try
            {
                using (Stream input = response.GetResponseStream())
                {
                    MemoryStream line = new MemoryStream();
                    int b;
                    // Reading one byte at a time lets each line ending in '\n' be handed over as
                    // soon as it arrives.
                    while (!builder.IsInterrupted() && (b = input.ReadByte()) >= 0)
                    {
                        line.WriteByte((byte)b);
                        if (b != '\n')
                            continue;
                        byte[] data = line.ToArray();
                        line.SetLength(0);
                        // Example: "ab\ncd" gives (1, 0, 3, "ab\n") here and, after the loop, (1,
                        // 3, 2, "cd").
                        listener.OnDataReceived(1, position, data.Length, data);
                        position += data.Length;
                    }
                    // A last line without '\n' is still delivered unless the request was
                    // interrupted.
                    if (line.Length > 0 && !builder.IsInterrupted())
                        listener.OnDataReceived(1, position, (int)line.Length, line.ToArray());
                }
            }
            finally
            {
                // Inside finally, so an IStreamEvents listener is told of the close even when
                // reading throws.
                IStreamEvents events = listener as IStreamEvents;
                if (events != null)
                    events.OnCloseRequested(1);
            }
        }

        /// <summary>
        /// The settings of a request: the request record's values, and for names it lacks those
        /// of the operation's input.
        /// </summary>
        private static ExecutionContext2 Settings(RequestInfo info, IOperationContext context)
        {
            // The operation context's values are copied first, then the request record's.
            ExecutionContext2 settings = new RecordAdapter();
            if (context != null)
                StringHelper.CopyValues(context.GetExecutionContext(), settings, true);
            StringHelper.CopyValues(info.Record(), settings, true);
            return settings;
        }

        /// <summary>
        /// The OAuth 1.0a Authorization header: HMAC-SHA1 over the method, the URL without its
        /// query and the sorted, percent-encoded oauth_ and request parameters.
        /// </summary>
        internal string SignatureHeader(string method, string url, ItemBag parameters, bool signParameters)
        {
            // A nonce or timestamp already set is used as it is. Otherwise a new GUID in 32 hex
            // digits and the current Unix time in seconds are taken.
            if (StringHelper.IsNullOrEmpty(Nonce()))
                Nonce(Guid.NewGuid().ToString("N"));
            if (StringHelper.IsNullOrEmpty(Timestamp()))
                Timestamp(((long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds).ToString(CultureInfo.InvariantCulture));

            // Ordinal key order, which also sets the order of the header's fields.
            SortedDictionary<string, string> oauth = new SortedDictionary<string, string>(StringComparer.Ordinal);
            oauth["oauth_consumer_key"] = ConsumerKey();
            oauth["oauth_nonce"] = Nonce();
            oauth["oauth_signature_method"] = "HMAC-SHA1";
            oauth["oauth_timestamp"] = Timestamp();
            oauth["oauth_version"] = "1.0";
            if (!StringHelper.IsNullOrEmpty(Callback()))
                oauth["oauth_token"] = Callback();
            // Extra parameters whose names start with oauth_ join or override this set; other
            // extra parameters appear in neither the signature nor the header.
            foreach (string key in ExtraParameters().Keys)
                if (key.StartsWith("oauth_"))
                    oauth[key] = Convert.ToString(ExtraParameters().Get(key), CultureInfo.InvariantCulture);

            List<KeyValuePair<string, string>> all = new List<KeyValuePair<string, string>>();
            foreach (KeyValuePair<string, string> p in oauth)
                all.Add(new KeyValuePair<string, string>(TwitterConnectorBase.UrlEncode(p.Key), TwitterConnectorBase.UrlEncode(p.Value)));
            string baseUrl = url;
            int q = baseUrl.IndexOf('?');
            if (q >= 0)
            {
                // Pairs from the URL's own query are decoded and re-encoded so they match the
                // encoding of the others; a pair "flag" with no '=' is signed as "flag=".
                foreach (string pair in baseUrl.Substring(q + 1).Split('&'))
                {
                    if (pair.Length == 0) continue;
                    int eq = pair.IndexOf('=');
                    string k = eq < 0 ? pair : pair.Substring(0, eq);
                    string v = eq < 0 ? "" : pair.Substring(eq + 1);
                    all.Add(new KeyValuePair<string, string>(TwitterConnectorBase.UrlEncode(Uri.UnescapeDataString(k)), TwitterConnectorBase.UrlEncode(Uri.UnescapeDataString(v))));
                }
                // The base URL in the signature base string carries no query.
                baseUrl = baseUrl.Substring(0, q);
            }
            if (signParameters)
                foreach (string key in parameters.Keys)
                    all.Add(new KeyValuePair<string, string>(TwitterConnectorBase.UrlEncode(key), TwitterConnectorBase.UrlEncode(Convert.ToString(parameters.Get(key), CultureInfo.InvariantCulture) ?? "")));
            // Sorted by encoded key and, for repeated keys, by encoded value, as OAuth 1.0a
            // requires.
            all.Sort((a, b) => a.Key != b.Key ? string.CompareOrdinal(a.Key, b.Key) : string.CompareOrdinal(a.Value, b.Value));

            StringBuilder normalized = new StringBuilder();
            foreach (KeyValuePair<string, string> p in all)
            {
                if (normalized.Length > 0) normalized.Append('&');
                normalized.Append(p.Key).Append('=').Append(p.Value);
            }
            // The base string is the uppercased method, the encoded base URL and the encoded
            // joined pairs, separated by '&'.
            string baseString = method.ToUpperInvariant() + "&" + TwitterConnectorBase.UrlEncode(baseUrl) + "&" + TwitterConnectorBase.UrlEncode(normalized.ToString());
            // The HMAC key joins the encoded ConsumerSecret and Source with '&'; an empty Source
            // still leaves the trailing '&'.
            string key2 = TwitterConnectorBase.UrlEncode(ConsumerSecret()) + "&" + TwitterConnectorBase.UrlEncode(Source());
            string signature;
            using (HMACSHA1 hmac = new HMACSHA1(System.Text.Encoding.ASCII.GetBytes(key2)))
                signature = Convert.ToBase64String(hmac.ComputeHash(System.Text.Encoding.ASCII.GetBytes(baseString)));
            // Added only after signing, so the signature covers everything but itself and still
            // appears in the header.
            oauth["oauth_signature"] = signature;

            // Only the oauth values go into the header, each encoded and quoted and separated by
            // ", ", as in OAuth oauth_consumer_key="...", oauth_nonce="...".
            StringBuilder header = new StringBuilder("OAuth ");
            bool first = true;
            foreach (KeyValuePair<string, string> p in oauth)
            {
                if (!first) header.Append(", ");
                header.Append(TwitterConnectorBase.UrlEncode(p.Key)).Append("=\"").Append(TwitterConnectorBase.UrlEncode(p.Value)).Append('"');
                first = false;
            }
            // A nonce and a timestamp serve one request only.
            Nonce("");
            Timestamp("");
            return header.ToString();
        }

        private static string FormEncode(ItemBag parameters)
        {
            StringBuilder sb = new StringBuilder();
            // Keys go in the bag's order; a null value is written empty, as in "q=".
            foreach (string key in parameters.Keys)
            {
                if (sb.Length > 0) sb.Append('&');
                sb.Append(TwitterConnectorBase.UrlEncode(key)).Append('=')
                  .Append(TwitterConnectorBase.UrlEncode(Convert.ToString(parameters.Get(key), CultureInfo.InvariantCulture) ?? ""));
            }
            return sb.ToString();
        }

        /// <summary>proxy_server/proxy_port/proxy_user/proxy_password, or the system proxy with proxy_auto.</summary>
        private static void ApplyProxy(HttpWebRequest request, ExecutionContext2 settings)
        {
            // proxy_auto takes precedence over proxy_server.
            if (StringHelper.ParseBoolean(settings.GetValue("proxy_auto"), false))
            {
                request.Proxy = WebRequest.GetSystemWebProxy();
                return;
            }
            string server = settings.GetValue("proxy_server");
            if (StringHelper.IsNullOrEmpty(server))
            {
                // A null Proxy sends the request directly, without the system default proxy.
                request.Proxy = null;
                return;
            }
            // 80 is the fallback given to ToInt for proxy_port.
            int port = StringHelper.ToInt(settings.GetValue("proxy_port"), 80);
            WebProxy proxy = new WebProxy(server, port);
            // Local addresses are sent through the proxy as well.
            proxy.BypassProxyOnLocal = false;
            if (!StringHelper.IsNullOrEmpty(settings.GetValue("proxy_user")))
                proxy.Credentials = new NetworkCredential(settings.GetValue("proxy_user"), settings.GetValue("proxy_password"));
            request.Proxy = proxy;
        }

        /// <summary>
        /// sslcert names the one server certificate to accept: a PEM certificate, a file holding
        /// it, or its SHA-1 or MD5 thumbprint. "*" accepts any; empty leaves the usual checks.
        /// </summary>
        private static void ApplyServerCertificate(HttpWebRequest request, ExecutionContext2 settings)
        {
            string expected = settings.GetValue("sslcert");
            // "TRUSTED", in any case, acts like an empty setting: the platform's own validation
            // stays in place.
            if (StringHelper.IsNullOrEmpty(expected) || expected.Equals("TRUSTED", StringComparison.OrdinalIgnoreCase))
                return;
            request.ServerCertificateValidationCallback = delegate (object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors)
            {
                // The callback's result is that of CertificateMatches for the certificate the
                // server presented.
                return CertificateMatches(certificate, expected);
            };
        }

        internal static bool CertificateMatches(X509Certificate certificate, string expected)
        {
            if (expected == "*")
                return true;
            if (certificate == null)
                return false;
            string text = expected;
            // Text that is not PEM, has no invalid path characters and names an existing file is
            // replaced by that file's contents.
            if (text.IndexOf("-----BEGIN", StringComparison.Ordinal) < 0 && text.IndexOfAny(System.IO.Path.GetInvalidPathChars()) < 0 && File.Exists(text))
                text = File.ReadAllText(text);
            if (text.IndexOf("-----BEGIN", StringComparison.Ordinal) >= 0)
            {
                // The Base64 runs from the line after -----BEGIN to the first -----END, so only
                // the first certificate block is used.
                int start = text.IndexOf('\n', text.IndexOf("-----BEGIN", StringComparison.Ordinal)) + 1;
                int end = text.IndexOf("-----END", StringComparison.Ordinal);
                byte[] der = Convert.FromBase64String(text.Substring(start, end - start).Trim());
                // Both thumbprints are SHA-1 hex strings, compared without regard to case.
                return string.Equals(new X509Certificate2(der).Thumbprint, new X509Certificate2(certificate).Thumbprint, StringComparison.OrdinalIgnoreCase);
            }
            // Thumbprint text may contain colons or spaces: "AB:CD EF" is compared as "ABCDEF".
            string thumb = text.Replace(":", "").Replace(" ", "").Trim();
            byte[] raw = certificate.GetRawCertData();
            // The SHA-1 of the DER bytes (40 hex digits) is tried first, then the MD5 (32 hex
            // digits).
            using (SHA1 sha1 = SHA1.Create())
                if (string.Equals(Hex(sha1.ComputeHash(raw)), thumb, StringComparison.OrdinalIgnoreCase))
                    return true;
            using (MD5 md5 = MD5.Create())
                return string.Equals(Hex(md5.ComputeHash(raw)), thumb, StringComparison.OrdinalIgnoreCase);
        }

        private static string Hex(byte[] bytes)
        {
            StringBuilder sb = new StringBuilder();
            // Two uppercase hex digits per byte, so 10 becomes "0A".
            foreach (byte b in bytes) sb.Append(b.ToString("X2", CultureInfo.InvariantCulture));
            return sb.ToString();
        }
    }
}
