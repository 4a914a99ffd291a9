/*
 * HTTP-style request and response contract. Request settings such as URL, method, body, headers,
 * parameters, cookies, credentials, proxy, certificate, timeout, redirects, retries and encoding
 * are get and set pairs; Send performs the exchange, and the response is read as text, bytes, a
 * Stream, status and headers.
 */
using System.IO;

namespace FacebookConnector
{
    internal interface IResultReader
    {
        /// <summary>
        /// Attaches an IConnectionListener, the same callback contract IResultWriter extends.
        /// </summary>
        void SetListener(IConnectionListener listener);
        /// <summary>
        /// Both header calls take a name and a value; these feed the request side, apart from the
        /// response headers read later.
        /// </summary>
        void AddHeader(string str, string str2);
        void SetHeader(string str, string str2);
        void AddParameter(string str, string str2);
        /// <summary>
        /// GetResponseUrl has no setter, unlike GetRequestUrl and SetRequestUrl further down.
        /// </summary>
        string GetResponseUrl();
        string GetHeader(string str);
        string GetVersion();
        string GetParameter(string str);
        string GetContentType();
        string GetCookie(string str);
        string GetReason();
        string GetAttribute(string str);
        string GetHost();
        string GetQueryValue(string str);
        string GetFormValue(string str);
        /// <summary>
        /// Send has no parameters, so request details are supplied through this reader's setters
        /// rather than through the call itself.
        /// </summary>
        void Send();
        /// <summary>
        /// Response accessors follow: text, int status code and text, content type, encoding, raw
        /// bytes and a Stream.
        /// </summary>
        string GetResponseText();
        int GetStatusCode();
        string GetStatusText();
        string GetResponseContentType();
        string GetResponseEncoding();
        byte[] GetResponseBytes();
        Stream GetResponseStream();
        /// <summary>
        /// Headers, cookies and parameters are exposed as CaseInsensitiveMap values.
        /// </summary>
        CaseInsensitiveMap GetResponseHeaders();
        CaseInsensitiveMap GetCookies();
        string GetProxyType();
        string GetProxyPort();
        string GetAccept();
        void SetAccept(string str);
        string GetReferer();
        void SetReferer(string str);
        /// <summary>
        /// GetHeaders and SetHeaders exchange a whole CaseInsensitiveMap, distinct from the map
        /// GetResponseHeaders returns.
        /// </summary>
        CaseInsensitiveMap GetHeaders();
        void SetHeaders(CaseInsensitiveMap headers);
        string GetUserAgent();
        void SetUserAgent(string str);
        string GetProxyServer();
        void SetProxyServer(string str);
        string GetProxyUser();
        void SetProxyUser(string str);
        string GetProxyPassword();
        void SetProxyPassword(string str);
        int GetTimeout();
        void SetTimeout(int i);
        string GetRequestUrl();
        void SetRequestUrl(string str);
        string GetHttpMethod();
        void SetHttpMethod(string str);
        string GetRequestContentType();
        void SetRequestContentType(string str);
        string GetBody();
        void SetBody(string str);
        /// <summary>
        /// The body can be given as a string through SetBody or named by a string through
        /// SetBodyFile.
        /// </summary>
        void SetBodyFile(string str);
        string GetAuthScheme();
        string GetUserName();
        void SetUserName(string str);
        int GetMaxRedirects();
        void SetMaxRedirects(int i);
        void SetPassword(string str);
        string GetPassword();
        /// <summary>
        /// Pairs with GetAuthScheme declared earlier; SetUserName and SetPassword hold the matching
        /// credentials.
        /// </summary>
        void SetAuthScheme(string str);
        string GetCertificate();
        string GetCertificateStore();
        void SetCertificate(string str);
        /// <summary>
        /// The whole parameter map can be read or replaced here, while AddParameter and
        /// GetParameter work with single entries.
        /// </summary>
        CaseInsensitiveMap GetParameters();
        void SetParameters(CaseInsensitiveMap parameters);
        /// <summary>
        /// Sets one cookie by name and value; GetCookie reads one and GetCookies returns all as a
        /// map.
        /// </summary>
        void SetCookie(string str, string str2);
        int GetRetryCount();
        void SetRetryCount(int i);
        string GetEncoding();
        void SetEncoding(string str);
        string GetToken();
        void SetToken(string str);
        string GetLogFile();
        void SetLogFile(string str);
        string GetLocalAddress();
        bool IsFollowRedirects();
        void SetFollowRedirects(bool z);
        string GetSslProtocol();
        void SetSslProtocol(string str);
    }
}
