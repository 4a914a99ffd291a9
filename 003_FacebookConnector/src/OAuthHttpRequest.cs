/*
 * Abstract HTTP request that keeps its whole configuration and its last response in protected
 * fields, leaving the transport to subclasses through Execute and the response accessors. Callers
 * fill in headers, query, form and file settings through the setters and Add methods. They then
 * call a verb method, which stores the method name (and the URL when one is given), runs Execute
 * and returns ResponseBody. Fields persist between calls on one instance. ResetRequest clears only
 * the per-request maps and paths and leaves the URL, timeouts, proxy and certificate settings in
 * place.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace FacebookConnector {
    internal abstract class OAuthHttpRequest : RequestBase {
        protected internal ActionContext requestContext;
        /// <summary>
        /// Called by every verb method after method, and optionally requestUrl, has been set;
        /// ResponseBody is read as soon as it returns.
        /// </summary>
        protected internal abstract void Execute();

        protected internal string requestUrl = null;
        protected internal CaseInsensitiveMap headers = new CaseInsensitiveMap();
        protected internal String[] paramNames = null;
        protected internal String[] paramValues = null;
        protected internal String[] fileNames = null;
        protected internal String contentType = null;
        protected internal string contentEncoding = null;
        protected internal string userAgent = "";
        protected internal string referer = "";
        protected internal String accept = "";
        protected internal string cacheControl = "";
        protected internal String charset = null;
        protected internal string followRedirects = "false";
        /// <summary>
        /// timeout and timeoutSeconds are separate fields with separate accessors: timeout starts
        /// at -1 until Timeout(int) sets it, while timeoutSeconds starts at 60.
        /// </summary>
        protected internal int timeout = -1;
        protected internal String proxyHost = null;
        protected internal String proxyUser = null;
        protected internal String proxyPassword = null;
        protected internal String certPath = null;
        protected internal String proxyMode = "auto";
        protected internal String certPassword = null;
        protected internal int port = -1;
        protected internal String proxyServer = null;
        protected internal String retryUrl = null;
        protected internal String boundary = null;
        /// <summary>
        /// Kept apart from postParams; nothing in this class adds its entries to Body or to
        /// requestUrl.
        /// </summary>
        protected internal CaseInsensitiveMap queryParams = new CaseInsensitiveMap();
        protected internal int timeoutSeconds = 60;
        protected internal String outputFile = null;
        protected internal String filePath = null;
        protected internal string fileName = null;
        protected internal String method = null;
        protected internal String accept2 = null;
        protected internal byte[] fileData = null;
        protected internal bool keepAlive = true;
        protected internal CaseInsensitiveMap responseHeaders = new CaseInsensitiveMap();
        protected internal CaseInsensitiveMap responseParams = new CaseInsensitiveMap();
        /// <summary>
        /// The body and response buffers start as empty arrays rather than null.
        /// </summary>
        protected internal byte[] body = new byte[0];
        protected internal byte[] responseData = new byte[0];
        protected internal CaseInsensitiveMap postParams = new CaseInsensitiveMap();
        protected internal string errorMessage = null;
        protected internal byte[] requestData = null;
        /// <summary>
        /// HttpVersion(string) only ever stores "1.0" or "1.1" here.
        /// </summary>
        protected internal string httpVersion = "1.1";
        protected internal string requestKind = "URL";
        protected internal String redirectLocation = null;
        protected internal bool sendCookies = true;
        protected internal string encodingName = "utf-8";
        protected internal String jsonp = null;
        protected internal string mimeType = "";
        protected internal string statusMessage = "";
        protected internal String bearerToken = null;
        protected internal IConnectionListener responseHandler = null;
        protected internal String requestTag = null;
        protected internal int retryCount = 1;
        protected internal String cacheKey = null;
        protected internal String redirectUrl = null;
        protected internal bool isSending = false;

        /// <summary>
        /// Left to subclasses, unlike AddFormField, which only stores into postParams.
        /// </summary>
        public abstract void AddFormFile(string name, string value);

        /// <summary>
        /// Joins every entry of the map as key=value pairs separated by '&amp;', in the order the
        /// C() enumerator yields them. Only the values pass through StringHelper.Dc; keys are
        /// appended as they are. For keys a and b with values 1 and x, the result is "a=" + Dc("1")
        /// + "&amp;b=" + Dc("x").
        /// </summary>
        protected internal string BuildQueryString(CaseInsensitiveMap parameters) {

            StringAppender builder = new StringAppender();

            KeyEnumerator keys = parameters.C();

            while (keys.Fu()) {

                string key = (string)keys.Fm();

                // The separator goes before each pair after the first, judged by builder.D() being
                // above zero.
                if (builder.D() > 0) {
                    builder.Append("&");
                }

                builder.Append(key);
                builder.Append("=");
                // Each value is cast to string, so a map entry holding another type throws
                // InvalidCastException here.
                builder.Append(StringHelper.Dc((string)parameters.t(key)));
            }

            string query = builder.ToString();

            return query;

        }
        
        /// <summary>
        /// Form fields go into postParams, which Body serializes only when no file path is set.
        /// </summary>
        public void AddFormField(string name, string value) {
            postParams.y(name, value);
        }

        public void SetResponseHandler(IConnectionListener handler) {
            responseHandler = handler;
        }

        public void AddHeader(string name, string value) {
            headers.y(name, value);
        }

        /// <summary>
        /// Every verb method follows the same steps: record the lower-case method name, run Execute
        /// and return ResponseBody. The overloads without a URL reuse whatever requestUrl is
        /// already set.
        /// </summary>
        public string Get() {
            method = "get";
            Execute();
            string result = ResponseBody();
            return result;
        }

        public string Get(string url) {
            requestUrl = url;
            method = "get";
            Execute();
            string result = ResponseBody();
            return result;
        }

        public string Post() {
            method = "post";
            Execute();
            string result = ResponseBody();
            return result;
        }

        public string Post(string url) {
            requestUrl = url;
            method = "post";
            Execute();
            string result = ResponseBody();
            return result;
        }

        public string Put() {
            method = "put";
            Execute();
            string result = ResponseBody();
            return result;
        }

        public string Put(string url) {
            requestUrl = url;
            method = "put";
            Execute();
            string result = ResponseBody();
            return result;
        }

        public string Delete() {
            method = "delete";
            Execute();
            string result = ResponseBody();
            return result;
        }

        public string Delete(string url) {
            requestUrl = url;
            method = "delete";
            Execute();
            string result = ResponseBody();
            return result;
        }

        public string Head() {
            method = "head";
            Execute();
            string result = ResponseBody();
            return result;
        }

        public string Head(string url) {
            requestUrl = url;
            method = "head";
            Execute();
            string result = ResponseBody();
            return result;
        }

        /// <summary>
        /// Upload has only the URL overload; the "upload" method name is left for Execute to act
        /// on.
        /// </summary>
        public string Upload(string url) {
            requestUrl = url;
            method = "upload";
            Execute();
            string result = ResponseBody();
            return result;
        }

        /// <summary>
        /// Response accessors are left to subclasses; ResponseBody is the one the verb methods
        /// return.
        /// </summary>
        public abstract string ResponseText();
        public abstract string ResponseUrl();
        public abstract int StatusCode();
        public abstract string StatusText();
        public abstract string ResponseBody();
        public abstract byte[] ResponseBytes();
        public abstract Stream ResponseStream();

        /// <summary>
        /// Clears only the headers, the parameter arrays, the query and form maps and the file
        /// path. requestUrl, method, fileName, fileData, the response fields and the connection
        /// settings stay as the previous request left them.
        /// </summary>
        public void ResetRequest() {

            headers = new CaseInsensitiveMap();
            paramNames = null;
            paramValues = null;
            queryParams = new CaseInsensitiveMap();
            filePath = null;
            postParams = new CaseInsensitiveMap();
        }

        /// <summary>
        /// These accessors hand back the stored fields themselves, whose content is whatever
        /// Execute left there.
        /// </summary>
        public CaseInsensitiveMap ResponseHeaders() {
            CaseInsensitiveMap result = responseHeaders;
            return result;
        }

        public CaseInsensitiveMap ResponseParams() {
            CaseInsensitiveMap result = responseParams;
            return result;
        }

        public string MimeType() {
            string result = mimeType;
            return result;
        }

        public string StatusMessage() {
            string result = statusMessage;
            return result;
        }

        public string HttpVersion() {
            string result = httpVersion;
            return result;
        }

        /// <summary>
        /// Null resets the version to 1.1, "1" and "1.0" both store "1.0", and "1.1" stores itself.
        /// Anything else throws HttpClientException and leaves the current value unchanged.
        /// </summary>
        public void HttpVersion(string version) {
            if (version == null) {
                httpVersion = "1.1";
                return;
            } else if (version.Equals("1.0") || version.Equals("1")) {
                httpVersion = "1.0";
            } else if (version.Equals("1.1")) {
                httpVersion = "1.1";
            } else {
                throw new HttpClientException("Unknown HTTP Protocol version: " + version);
            }
        }

        public string RequestUrl() {
            string result = requestUrl;
            return result;
        }

        public void RequestUrl(string value) {
            requestUrl = value;
        }

        /// <summary>
        /// Replaces the whole header map, dropping any headers added earlier with AddHeader.
        /// </summary>
        public void Headers(CaseInsensitiveMap value) {
            headers = value;
        }

        public CaseInsensitiveMap Headers() {
            CaseInsensitiveMap result = headers;
            return result;
        }

        public string ContentType() {
            string result = contentType;
            return result;
        }

        public void ContentType(string value) {
            contentType = value;
        }

        public string ContentEncoding() {
            string result = contentEncoding;
            return result;
        }

        public void ContentEncoding(string value) {
            contentEncoding = value;
        }

        public string UserAgent() {
            string result = userAgent;
            return result;
        }

        public void UserAgent(string value) {
            userAgent = value;
        }

        public string Charset() {
            string result = charset;
            return result;
        }

        public void Charset(string value) {
            charset = value;
        }

        public void Timeout(int value) {
            timeout = value;
        }

        public int Timeout() {
            int result = timeout;
            return result;
        }

        public void ProxyHost(string value) {
            proxyHost = value;
        }

        public string ProxyHost() {
            string result = proxyHost;
            return result;
        }

        public void ProxyUser(string value) {
            proxyUser = value;
        }

        public string ProxyUser() {
            string result = proxyUser;
            return result;
        }

        public void ProxyPassword(string value) {
            proxyPassword = value;
        }

        public string ProxyPassword() {
            string result = proxyPassword;
            return result;
        }

        public void CertPath(string value) {
            certPath = value;
        }

        public string CertPath() {
            string result = certPath;
            return result;
        }

        public void ProxyMode(string value) {
            proxyMode = value;
        }

        public string ProxyMode() {
            string result = proxyMode;
            return result;
        }

        public void CertPassword(string value) {
            certPassword = value;
        }

        public string CertPassword() {
            string result = certPassword;
            return result;
        }

        public void Port(int value) {
            port = value;
        }

        public int Port() {
            int result = port;
            return result;
        }

        public void ProxyServer(string value) {
            proxyServer = value;
        }

        public string ProxyServer() {
            string result = proxyServer;
            return result;
        }

        public void RetryUrl(string value) {
            retryUrl = value;
        }

        public string RetryUrl() {
            string result = retryUrl;
            return result;
        }

        public string Boundary() {
            string result = boundary;
            return result;
        }

        public void Boundary(string value) {
            boundary = value;
        }

        /// <summary>
        /// QueryParams(map) replaces the map that AddQueryParam writes to.
        /// </summary>
        public CaseInsensitiveMap QueryParams() {
            CaseInsensitiveMap result = queryParams;
            return result;
        }

        public void QueryParams(CaseInsensitiveMap value) {
            queryParams = value;
        }

        public void AddQueryParam(string name, string value) {
            queryParams.y(name, value);
        }

        public int TimeoutSeconds() {
            int result = timeoutSeconds;
            return result;
        }

        public void TimeoutSeconds(int value) {
            timeoutSeconds = value;
        }

        public string OutputFile() {
            string result = outputFile;
            return result;
        }

        public string FilePath() {
            string result = filePath;
            return result;
        }

        public void FilePath(string value) {
            SetFilePath(value);
        }

        /// <summary>
        /// Returns filePath when it is non-empty, or when postParams.b() is not above zero, in
        /// which case filePath may still be null. Otherwise the form fields are serialized with
        /// BuildQueryString, so a set file path always wins over form fields.
        /// </summary>
        public string Body() {

            if ((filePath != null && !filePath.Equals("")) || !(postParams.b() > 0)) {
                return filePath;
            }

            string query = BuildQueryString(postParams);
            return query;
        }

        public void SetFilePath(string value) {
            if (StringHelper.Df(value)) {
                return;
            }

            if (value.StartsWith("file://")) {
                filePath = StringHelper.E(StringOps.Substring(value, 7));
            } else {
                filePath = value;
            }
        }

        public void FileName(string value) {
            fileName = value;
        }

        public string FileName() {
            string result = fileName;
            return result;
        }

        public bool KeepAlive() {
            bool result = keepAlive;
            return result;
        }

        public void KeepAlive(bool value) {
            keepAlive = value;
        }

        public string Jsonp() {
            string result = jsonp;
            return result;
        }

        public void Jsonp(string value) {
            jsonp = value;
        }

    }
}
