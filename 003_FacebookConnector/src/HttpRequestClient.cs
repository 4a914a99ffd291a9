/*
 * Implements an HTTP/1.x and HTTP/2 client on top of HttpComponentBase. A public action (GET,
 * POST, PUT, HEAD, DELETE or a session reset) goes through ExecuteAction and RunAction, which loop
 * over attempts so that redirects and authentication challenges can be retried. For each attempt,
 * ExecuteRequest chooses one of three routes: a hand-built request over the base connection, the
 * platform HttpWebRequest, or an HTTP/2 stream that can fall back to HTTP/1.1 through ALPN.
 * Incoming bytes reach OnDataReceived or HandleHttp2Event, which move ReceiveState from status
 * line to headers to body, undo chunking and gzip or deflate, and fill the response buffers.
 * CheckStatus raises non-success statuses as errors, and RunAction turns those into redirect or
 * authentication retries, while GetConfiguration reads and writes settings by name.
 */
using System;
using System.IO;
using System.Net;

namespace FacebookConnector
{
  /// <summary>
  /// Keeps all request settings and per-response state in fields, so one instance runs one action
  /// at a time; RunAction rejects a second action while currentAction is nonzero.
  /// </summary>
  internal sealed class HttpRequestClient : HttpComponentBase
  {
    /// <summary>
    /// Action being run: 0 when idle. RunAction maps 1 to GET, 2 to POST, 3 to HEAD, 4 to a session
    /// reset, 5 to PUT and 6 to DELETE, and header building, CheckStatus and PrepareRedirect test
    /// these values.
    /// </summary>
    private int currentAction = 0;
    /// <summary>
    /// Receive phase for HTTP/1: 0 waits for a status line, 1 reads headers, 2 reads the body and 3
    /// means done. HandleHttp2Event sets 4 when an HTTP/2 stream ends.
    /// </summary>
    protected internal int ReceiveState = 0;
    /// <summary>
    /// Tells how the body length is known: 0 not yet (Content-Length is accepted only in this
    /// mode), 1 Content-Length, 2 expecting a chunk-size line, 3 inside a chunk, 4 reading trailer
    /// lines after the last chunk.
    /// </summary>
    private int bodyMode = 0;
    /// <summary>
    /// Where body bytes go: 1 into responseBody, 2 through C to the local file. It is set to 0
    /// after a file write fails, so later data is dropped.
    /// </summary>
    protected internal int StreamMode = 0;
    /// <summary>
    /// Bytes still expected for a Content-Length body or for the current chunk; decremented as data
    /// arrives.
    /// </summary>
    private long remainingLength = 0;
    /// <summary>
    /// Body bytes counted as received on the wire, before decompression. They are compared with
    /// transferredDataLimit and reported in transfer events.
    /// </summary>
    private long bytesTransferred = 0;
    private bool keepAlive = false;
    private bool persistentConnection = false;
    private bool allowCompression = true;
    private bool useChunkedEncoding = false;
    private string url = "";
    private string urlScheme = "";
    private string urlServer = "";
    private string urlPath = "";
    private UrlEncoder urlEncoder = (UrlEncoder) null;
    private bool encodeUrl = false;
    private bool encodeQueryString = true;
    private bool encodeRedirectLocation = false;
    private bool getOn302Redirect = false;
    /// <summary>
    /// 0 leaves redirects to the caller, 1 follows any Location, and 2 follows only when the target
    /// keeps the current scheme (see PrepareRedirect).
    /// </summary>
    private int followRedirects = 0;
    private string redirectLocation = "";
    private string user = "";
    private string password = "";
    private string authorization = "";
    private string accept = "";
    private string acceptEncoding = "gzip, deflate";
    private string fromAddress = "";
    private string ifModifiedSince = "";
    private string referer = "";
    private string pragma = "";
    private string otherHeaders = "";
    private string statusLine = "";
    private string httpVersion = "1.1";
    private string userAgent = "IPWorks HTTP Component - www.vendor.example";
    /// <summary>
    /// Version actually in use. It starts equal to httpVersion for each request and drops to 1.1
    /// when HTTP/2 is not agreed through ALPN.
    /// </summary>
    private string negotiatedHttpVersion = "";
    private bool usePlatformClient = false;
    private bool abortRequested = false;
    private bool authChallengeReceived = false;
    private bool appendToLocalFile = false;
    private int authAttempts = 0;
    private string wwwAuthenticate = "";
    private string proxyAuthenticate = "";
    private string ntlmScheme = "NTLM";
    /// <summary>
    /// Token that followed the NTLM or Negotiate scheme name in the last challenge; empty when the
    /// challenge had none.
    /// </summary>
    private string authChallenge = "";
    private bool authenticateAfterHeader = true;
    private bool postDataAfterNegotiate = true;
    private bool keepCookiesOnUrlChange = false;
    private bool proxyAuthenticateAfterHeader = true;
    private DigestAuthenticator digestAuth = new DigestAuthenticator();
    private DigestAuthenticator proxyDigestAuth = new DigestAuthenticator();
    private Http2Session http2Session = (Http2Session) null;
    private int urlPort = 80;
    private int defaultPort = 80;
    protected internal string DefaultScheme = "http";
    /// <summary>
    /// Request body bytes, sent before any upload stream or attached file. A 303 redirect replaces
    /// them with HttpConnectionBase.v.
    /// </summary>
    private byte[] postData = HttpConnectionBase.v;
    private string range = "";
    private string contentType = "";
    private string returnedContentType = "";
    private string firewallScheme = "";
    private string httpMethod = "";
    private string requestMethod = "";
    /// <summary>
    /// Caps the bytes kept in responseBody while StreamMode is 1, and 0 keeps everything. The limit
    /// does not stop the download itself.
    /// </summary>
    private long transferredDataLimit = 0;
    /// <summary>
    /// Text of the last headers sent, which the SentHeaders setting returns with masking. For
    /// HTTP/2 it holds the pseudo-headers and header pairs instead of a request line.
    /// </summary>
    protected internal byte[] RequestHeaderBytes = (byte[]) null;
    /// <summary>
    /// When non-null, collects every uploaded byte for the TransferredRequest setting;
    /// SetUploadBuffering creates or drops it.
    /// </summary>
    protected internal ByteBuffer UploadBuffer = (ByteBuffer) null;
    private ObjectList cookies = new ObjectList();
    /// <summary>
    /// Raw Cookie header text set through configuration. It is sent once in place of the stored
    /// cookies and then cleared.
    /// </summary>
    private string httpCookies = "";
    private ByteBuffer responseHeaderText = new ByteBuffer();
    private ByteBuffer responseBody = new ByteBuffer();
    protected internal ProxySettings ProxySettingsInstance = new ProxySettings();
    private IHttpEventSink eventSink = (IHttpEventSink) null;
    /// <summary>
    /// -1 means no limit. Otherwise AddCookie stops adding new cookies at this count but still
    /// replaces matching ones.
    /// </summary>
    private int maxCookies = -1;
    /// <summary>
    /// -1 means no limit; otherwise AddHeader stops storing new received headers at this count.
    /// </summary>
    private int maxHeaders = -1;
    /// <summary>
    /// Holds the headers received in the response, filled by AddHeader from ProcessHeader.
    /// RunAction reads Connection from it and PrepareAuthRetry reads Proxy-Connection.
    /// </summary>
    protected internal ObjectList RequestHeaders = new ObjectList();
    private GzipDecompressor decompressor = (GzipDecompressor) null;
    /// <summary>
    /// -1 when the response is not compressed; otherwise ProcessHeader sets CompressionKind.u for
    /// gzip or CompressionKind.j for deflate.
    /// </summary>
    private int compressionKind = -1;
    private ByteStream decompressedData = (ByteStream) null;
    private byte[] decompressBuffer = HttpConnectionBase.v;
    private bool gzipHeaderParsed = false;
    private ByteBuffer gzipHeader = new ByteBuffer();
    private bool absoluteUri = false;
    /// <summary>
    /// Redirect budget per action. RunAction counts down from this value, and PrepareRedirect
    /// reports an error when it reaches 0.
    /// </summary>
    private int maxRedirectAttempts = 20;
    private int chunkSize = 16384;
    protected internal string HttpScheme = "HTTP";
    protected internal string HttpsScheme = "HTTPS";
    private bool allowIdenticalRedirectUrl = false;
    private bool negotiateComplete = false;
    private string secureHeaderFields = "";
    private bool allowNtlmFallback = false;
    private bool allowHttpFallback = true;
    /// <summary>
    /// Log threshold: LogSummary messages need level 1, LogDetail 2 and LogVerbose 3. Raw header
    /// and body dumps are written only at level 3 or more.
    /// </summary>
    private int logLevel = 1;
    /// <summary>
    /// Set after the reflection lookup, so the HttpWebRequest property is looked up only once per
    /// instance. certCallbackProperty stays null when the property does not exist.
    /// </summary>
    private bool certCallbackChecked = false;
    private System.Reflection.PropertyInfo certCallbackProperty = (System.Reflection.PropertyInfo) null;

    /// <summary>
    /// The owner ab becomes the event sink only when it implements IHttpEventSink; otherwise every
    /// Raise method does nothing.
    /// </summary>
    public HttpRequestClient(object ab, object ac) : base(ab, ac)
    {
      if (ab is IHttpEventSink)
        this.eventSink = (IHttpEventSink) ab;
      this.InitializeDefaults();
    }

    /// <summary>
    /// Sets most fields back to their declared values, then builds the helper objects.
    /// negotiatedHttpVersion, the two fallback flags, the event sink and the cached certificate
    /// lookup are not touched here.
    /// </summary>
    public void InitializeDefaults()
    {
      this.currentAction = 0;
      this.ReceiveState = 0;
      this.bodyMode = 0;
      this.StreamMode = 0;
      this.remainingLength = 0L;
      this.bytesTransferred = 0L;
      this.keepAlive = false;
      this.persistentConnection = false;
      this.allowCompression = true;
      this.useChunkedEncoding = false;
      this.url = "";
      this.urlScheme = "";
      this.urlServer = "";
      this.urlPath = "";
      this.urlEncoder = (UrlEncoder) null;
      this.encodeUrl = false;
      this.encodeQueryString = true;
      this.encodeRedirectLocation = false;
      this.getOn302Redirect = false;
      this.followRedirects = 0;
      this.redirectLocation = "";
      this.user = "";
      this.password = "";
      this.authorization = "";
      this.accept = "";
      this.acceptEncoding = "gzip, deflate";
      this.fromAddress = "";
      this.ifModifiedSince = "";
      this.referer = "";
      this.pragma = "";
      this.otherHeaders = "";
      this.statusLine = "";
      this.httpVersion = "1.1";
      this.userAgent = "IPWorks HTTP Component - www.vendor.example";
      this.usePlatformClient = false;
      this.abortRequested = false;
      this.authChallengeReceived = false;
      this.appendToLocalFile = false;
      this.authAttempts = 0;
      this.wwwAuthenticate = "";
      this.proxyAuthenticate = "";
      this.ntlmScheme = "NTLM";
      this.authChallenge = "";
      this.authenticateAfterHeader = true;
      this.postDataAfterNegotiate = true;
      this.keepCookiesOnUrlChange = false;
      this.proxyAuthenticateAfterHeader = true;
      this.digestAuth = new DigestAuthenticator();
      this.proxyDigestAuth = new DigestAuthenticator();
      this.http2Session = (Http2Session) null;
      this.urlPort = 80;
      this.defaultPort = 80;
      this.DefaultScheme = "http";
      this.postData = HttpConnectionBase.v;
      this.range = "";
      this.contentType = "";
      this.returnedContentType = "";
      this.firewallScheme = "";
      this.httpMethod = "";
      this.requestMethod = "";
      this.transferredDataLimit = 0L;
      this.RequestHeaderBytes = (byte[]) null;
      this.UploadBuffer = (ByteBuffer) null;
      this.cookies = new ObjectList();
      this.httpCookies = "";
      this.responseHeaderText = new ByteBuffer();
      this.responseBody = new ByteBuffer();
      this.ProxySettingsInstance = new ProxySettings();
      this.maxCookies = -1;
      this.maxHeaders = -1;
      this.RequestHeaders = new ObjectList();
      this.decompressor = (GzipDecompressor) null;
      this.compressionKind = -1;
      this.decompressedData = (ByteStream) null;
      this.decompressBuffer = HttpConnectionBase.v;
      this.gzipHeaderParsed = false;
      this.gzipHeader = new ByteBuffer();
      this.absoluteUri = false;
      this.maxRedirectAttempts = 20;
      this.chunkSize = 16384;
      this.HttpScheme = "HTTP";
      this.HttpsScheme = "HTTPS";
      this.allowIdenticalRedirectUrl = false;
      this.negotiateComplete = false;
      this.secureHeaderFields = "";
      // The URL encoder is created here for ParseUrl. P(3) and q('&', true) set its base mode, and
      // EncodeUrlComponent changes its '/' and '=' handling on each call.
      this.urlEncoder = new UrlEncoder((IDisposable) null, ((HttpConnectionBase) this).o);
      this.urlEncoder.P(3);
      this.urlEncoder.q('&', true);
      // The HTTP/2 session must exist before ResetState runs, because ResetState calls
      // http2Session.u().
      this.http2Session = new Http2Session(this);
      this.NR(false);
      this.ciq = 80;
      // ResetState overwrites several of the values just assigned and clears cookies, credentials
      // and proxy credentials.
      this.ResetState();
      this.logLevel = 1;
    }

    /// <summary>
    /// Discards all settings, cookies and credentials, not only the connection, by running the full
    /// reinitialization.
    /// </summary>
    public override void ResetSession()
    {
      this.InitializeDefaults();
    }

    /// <summary>
    /// Disposes the URL encoder before the base class releases its own resources.
    /// </summary>
    public override void ReleaseResources(bool ab)
    {
      if (this.urlEncoder != null)
        this.urlEncoder.Dispose();
      base.ReleaseResources(ab);
    }

    /// <summary>
    /// Turning keep-alive off while GI() reports true calls E() at once, the same call RunAction
    /// makes for action 0. Turning it on only affects later requests.
    /// </summary>
    public void SetKeepAlive(bool ab)
    {
      this.keepAlive = ab;
      if (ab || !this.GI())
        return;
      ((DHv) this).E();
    }

    public bool GetKeepAlive()
    {
      return this.keepAlive;
    }

    public void SetAuthenticateAfterHeader(bool ab)
    {
      this.authenticateAfterHeader = ab;
    }

    /// <summary>
    /// Sets the URL and runs action 6, so a DELETE is sent without a body.
    /// </summary>
    public void Delete(string ab)
    {
      this.SetUrl(ab);
      this.ExecuteAction(6);
    }

    /// <summary>
    /// Sets the URL and runs action 1, which RunAction sends as a GET without a body.
    /// </summary>
    public void SendPost(string ab)
    {
      this.SetUrl(ab);
      this.ExecuteAction(1);
    }

    /// <summary>
    /// abortRequested is read only by CheckAbort on the platform-client path, and SendHttp1Request
    /// clears it before each platform request.
    /// </summary>
    public override void AbortRequest()
    {
      this.abortRequested = true;
      base.AbortRequest();
    }

    /// <summary>
    /// Sets the URL and runs action 2, a POST whose body comes from post data, an upload stream or
    /// an attached file.
    /// </summary>
    public void Post(string ab)
    {
      this.SetUrl(ab);
      this.ExecuteAction(2);
    }

    /// <summary>
    /// Sets the URL and runs action 5, which RunAction sends as a PUT with a body.
    /// </summary>
    public void SendDelete(string ab)
    {
      this.SetUrl(ab);
      this.ExecuteAction(5);
    }

    /// <summary>
    /// Linear search using HttpCookie.Equals, returning -1 when no cookie matches. AddCookie uses
    /// the result to replace a cookie in place.
    /// </summary>
    public int FindCookie(HttpCookie ab)
    {
      for (int index = 0; index < this.cookies.d(); ++index)
      {
        if (ab.Equals(this.cookies.V(index)))
          return index;
      }
      return -1;
    }

    /// <summary>
    /// Called when a URL set by the caller changes host or port. It builds a new list holding only
    /// the cookies whose N() returns true, and does nothing when keepCookiesOnUrlChange is set or
    /// the list is empty.
    /// </summary>
    public void RemoveExpiredCookies()
    {
      if (this.keepCookiesOnUrlChange || this.cookies.d() == 0)
        return;
      ObjectList list = new ObjectList();
      for (int index = 0; index < this.cookies.d(); ++index)
      {
        HttpCookie cookie = (HttpCookie) this.cookies.O(index);
        if (cookie.N())
          list.x((object) cookie);
      }
      this.cookies = list;
    }

    /// <summary>
    /// Fills the firewall settings cgl from the system proxy list for scheme ab and picks a tunnel
    /// type. The type is 7 for http, 1 for https and 3 for socks, and 0 when no host or port was
    /// found or the scheme is anything else.
    /// </summary>
    private void ConfigureFirewall(string ab)
    {
      // Clearing a scheme that was set before also resets session state: URL, credentials and
      // cookies.
      if (this.firewallScheme.Length != 0 && ab.Length == 0)
        this.ResetSessionState();
      this.firewallScheme = ab;
      if (this.cgl == null)
        this.cgl = new UrlParts();
      this.cgl.l(this.GetProxyHost(ab));
      this.cgl.d(this.GetProxyPort(ab));
      // When y() and Qz() both hold, host and port come from b applied to the current URL instead,
      // provided it yields a non-empty host and a port of at least 0.
      if (HttpConnectionBase.y() && base.Qz())
      {
        string cc = "";
        int port = -1;
        this.b(this.url, ref cc, ref port);
        if (cc.Length > 0 && port > -1)
        {
          this.cgl.l(cc);
          this.cgl.d(port);
        }
      }
      string a = this.cgl.A();
      int x = this.cgl.x();
      if (a.Length == 0 || x == 0)
        this.cgl.x(0);
      else if (ab.Equals("http"))
        this.cgl.x(7);
      else if (ab.Equals("https"))
        this.cgl.x(1);
      else if (ab.Equals("socks"))
        this.cgl.x(3);
      else
        this.cgl.x(0);
    }

    private string GetProxyHost(string ab)
    {
      if (!ProxySettings.fH(base.Y))
        return "";
      StringTokenizer tokenizer = new StringTokenizer(ProxySettings.fG(base.Y), ";");
      while (tokenizer.M())
      {
        string str = tokenizer.S();
        int int32 = str.IndexOf("=");
        if (int32 < 0)
        {
          // With no '=', int32 is moved onto the second '/' of '://', so int32 + 1 below starts
          // the host in either form.
          int32 = str.IndexOf("://");
          if (int32 >= 0)
            int32 += 2;
        }
        int startIndex = str.LastIndexOf(":");
        if (int32 < 0 && startIndex > -1 && !ab.Equals("socks"))
          return TextHelper.z(str, 0, startIndex);
        if (startIndex > -1 && str.StartsWith(ab + "="))
          return TextHelper.z(str, int32 + 1, startIndex);
        if (startIndex > 0 && str.StartsWith(ab + "://"))
          return TextHelper.z(str, int32 + 1, startIndex);
      }
      return "";
    }

    private int GetProxyPort(string ab)
    {
      if (!ProxySettings.fH(base.Y))
        return 0;
      StringTokenizer tokenizer = new StringTokenizer(ProxySettings.fG(base.Y), ";");
      int num1 = 0;
      while (tokenizer.M())
      {
        string str = tokenizer.S();
        int num2 = str.IndexOf("=");
        int num3 = str.LastIndexOf(":");
        if (num3 > -1 && (num2 < 0 && !ab.Equals("socks") || str.StartsWith(ab + "=")))
          return int.Parse(TextHelper.vy(str, num3 + 1).Trim());
      }
      return num1;
    }

    /// <summary>
    /// If no tunnel type resulted (cgl.M() is 0), the socks entry is tried instead. For http or
    /// https, the host and port are copied into ProxySettingsInstance and the tunnel type is reset
    /// to 0, so the request goes through the ordinary proxy path rather than a firewall tunnel.
    /// </summary>
    public void ApplySystemProxy(string ab)
    {
      this.ConfigureFirewall(ab);
      if (this.cgl.M() == 0)
        this.ConfigureFirewall("socks");
      else if (ab.Equals("http") || ab.Equals("https"))
      {
        this.ProxySettingsInstance.I(this.cgl.A());
        this.ProxySettingsInstance.N(this.cgl.x());
        this.cgl.x(0);
      }
    }

    /// <summary>
    /// Runs before a new connection is opened. It checks server and scheme, applies system proxy
    /// settings unless the target is exempt, decides whether to connect to the proxy or the server,
    /// sets the security mode and tunnel parameters, and logs the route. Throws 152 when there is
    /// no host and 153 for a scheme other than http or https.
    /// </summary>
    private void PrepareConnection(string ab)
    {
      if (this.urlServer.Length == 0)
        throw new ErrorTextHelper(152, "No server specified in URL.");
      if (!StringHelper.C(this.urlScheme, this.HttpScheme) && !StringHelper.C(this.urlScheme, this.HttpsScheme))
        throw new ErrorTextHelper(153, "Specified URLScheme (" + this.urlScheme + ") is invalid.");
      string str1 = "Sending Request: " + ab + " (HTTP " + this.httpVersion + ") to " + this.GetUrl();
      string str2 = "";
      // ProxySettingsInstance.d() asks for automatic proxy settings. For a target that
      // ProxySettings.V reports true for, any tunnel type and proxy server are cleared instead.
      if (this.ProxySettingsInstance.d())
      {
        if (!ProxySettings.V(this.urlServer, this.urlPort, this.urlScheme))
        {
          this.ApplySystemProxy(this.urlScheme);
        }
        else
        {
          if (this.cgl != null)
            this.cgl.x(0);
          if (this.ProxySettingsInstance.V().Length > 0)
            this.ProxySettingsInstance.I("");
        }
      }
      // flag is true when ProxySettings.u exempts this target from the proxy. The firewall and
      // proxy objects are told so, and a direct connection follows.
      bool flag = ProxySettings.u(this.QG(), this.urlServer, this.urlPort, this.urlScheme);
      if (this.cgl != null)
        this.cgl.q(!flag);
      if (this.ProxySettingsInstance != null)
        this.ProxySettingsInstance.fj(!flag);
      // Ordinary proxy (proxy SSL mode other than 3): the connection goes to the proxy host,
      // request lines become absolute (see BuildRequestHeaders), and the log shows the credentials
      // with the password masked.
      if (this.ProxySettingsInstance.V().Length > 0 && this.ProxySettingsInstance.j(StringHelper.C(this.urlScheme, this.HttpsScheme)) != 3 && !flag)
      {
        this.cgl.x(0);
        this.wI(this.ProxySettingsInstance.V());
        this.wS(this.ProxySettingsInstance.T());
        str2 = " via proxy server '" + this.ProxySettingsInstance.V() + ":" + this.ProxySettingsInstance.T().ToString() + "' with credentials '" + this.ProxySettingsInstance.H() + "\\" + this.MaskPassword(this.ProxySettingsInstance.k()) + "' (" + this.ProxySettingsInstance.r() + ")";
      }
      else
      {
        this.wI(this.urlServer);
        this.wS(this.urlPort);
      }
      if (!TextHelper.jQ(this.userAgent))
        this.cgl.M(this.userAgent);
      // G(3) for http and G(1) for https; the proxy SSL mode can override this below.
      if (StringHelper.C(this.urlScheme, this.HttpScheme))
      {
        this.G(3);
      }
      else
      {
        if (!StringHelper.C(this.urlScheme, this.HttpsScheme))
          throw new ErrorTextHelper(153, "Specified URLScheme is invalid.");
        this.G(1);
      }
      if (this.ProxySettingsInstance.V().Length > 0 && !flag)
      {
        switch (this.ProxySettingsInstance.j(StringHelper.C(this.urlScheme, this.HttpsScheme)))
        {
          case 1:
            this.G(1);
            break;
          case 2:
            this.G(3);
            break;
          // Mode 3 tunnels through the proxy. Proxy auth scheme 0 or 3 gives tunnel type 1, scheme
          // 1 gives type 8 with the URL path, and 4 and 5 map to themselves. Address and
          // credentials come from ProxySettingsInstance.
          case 3:
            switch (this.ProxySettingsInstance.C())
            {
              case 0:
              case 3:
                this.cgl.x(1);
                break;
              case 1:
                this.cgl.x(8);
                this.cgl.j(this.GetUrlPath());
                break;
              case 4:
                this.cgl.x(4);
                break;
              case 5:
                this.cgl.x(5);
                break;
            }
            this.cgl.l(this.ProxySettingsInstance.V());
            this.cgl.d(this.ProxySettingsInstance.T());
            this.cgl.F(this.ProxySettingsInstance.H());
            this.cgl.A(this.ProxySettingsInstance.k());
            break;
        }
      }
      // Any remaining tunnel type replaces the proxy part of the log message with the tunnel
      // address.
      if (this.cgl.M() != 0 && !flag)
        str2 = " via proxy server '" + this.cgl.A() + ":" + this.cgl.x().ToString() + "'";
      this.LogInfo(str1 + str2);
    }

    /// <summary>
    /// Full HTTP/1 request head, request line included.
    /// </summary>
    public string BuildRequestText(string ab)
    {
      return this.BuildRequestHeaders(ab, true);
    }

    public string BuildRequestHeaders(string ab, bool ac)
    {
      this.requestMethod = ab;
      bool flag1 = this.urlPort == 80;
      if (this.QI() != 3)
        flag1 = this.urlPort == 443;
      TextBuilder hgD = new TextBuilder();
      if (ac)
      {
        hgD.Be(ab + " ");
        if (this.ProxySettingsInstance.V().Length > 0 && this.ProxySettingsInstance.j(StringHelper.C(this.urlScheme, this.HttpsScheme)) != 3)
        {
          hgD.Be(this.urlScheme + "://" + this.urlServer);
          if (!flag1)
            hgD.Be(":" + (object) this.urlPort);
        }
        if (this.absoluteUri)
          hgD.Be(this.url);
        else
          hgD.Be(this.urlPath);
        // Uses the negotiated version when one is set, so a fallback from 2.0 writes HTTP/1.1.
        hgD.Be(" HTTP/" + (TextHelper.jQ(this.negotiatedHttpVersion) ? this.httpVersion : this.negotiatedHttpVersion) + "\r\n");
      }
      // Host is skipped when OtherHeaders already starts with a Host header (its first five
      // characters are compared with 'host:') or when the absolute URI is sent.
      string str = this.otherHeaders.Length > 4 ? StringHelper.u(this.otherHeaders, 0, 5) : "";
      if (!(StringHelper.C(str, "host:") || this.absoluteUri))
      {
        hgD.Be("Host: " + this.urlServer);
        if (!flag1)
          hgD.Be(":" + (object) this.urlPort);
        hgD.Be("\r\n");
      }
      if (this.authorization.Length > 0)
        hgD.Be("Authorization: " + this.authorization + "\r\n");
      if (this.ProxySettingsInstance.N().Length > 0)
        hgD.Be("Proxy-Authorization: " + this.ProxySettingsInstance.N() + "\r\n");
      if (this.accept.Length > 0)
        hgD.Be("Accept: " + this.accept + "\r\n");
      if (this.allowCompression && this.acceptEncoding.Length > 0)
        hgD.Be("Accept-Encoding: " + this.acceptEncoding + "\r\n");
      if (this.fromAddress.Length > 0)
        hgD.Be("From: " + this.fromAddress + "\r\n");
      if (this.userAgent.Length > 0)
        hgD.Be("User-Agent: " + this.userAgent + "\r\n");
      if (this.ifModifiedSince.Length > 0)
        hgD.Be("If-Modified-Since: " + this.ifModifiedSince + "\r\n");
      if (this.referer.Length > 0)
        hgD.Be("Referer: " + this.referer + "\r\n");
      if (this.pragma.Length > 0)
        hgD.Be("Pragma: " + this.pragma + "\r\n");
      // Range and 'Connection: close' are written only for versions 1.1 and 2.0. close is left out
      // with keep-alive, with persistent NTLM or Negotiate connections, or through a proxy.
      // Version 1.0 sends Keep-Alive only when asked.
      if (this.httpVersion.Equals("1.1") || this.httpVersion.Equals("2.0"))
      {
        if (this.range.Length > 0)
          hgD.Be("Range: bytes=" + this.range + "\r\n");
        if (!(this.keepAlive || this.persistentConnection || this.ProxySettingsInstance.V().Length != 0))
          hgD.Be("Connection: close\r\n");
      }
      else if (this.httpVersion.Equals("1.0") && this.keepAlive)
        hgD.Be("Connection: Keep-Alive\r\n");
      // Configured cookie text is sent once and then cleared. Otherwise the stored cookies are
      // joined with '; ', e.g. 'Cookie: a=1; b=2'.
      if (this.httpCookies.Length > 0)
      {
        hgD.Be("Cookie: ").Be(this.httpCookies).Be("\r\n");
        this.httpCookies = "";
      }
      else if (this.cookies.d() > 0)
      {
        hgD.Be("Cookie: ").Be(this.GetCookie(0).ToString());
        int num = this.cookies.d();
        for (int index = 1; index < num; ++index)
          hgD.Be("; ").Be(this.GetCookie(index).ToString());
        hgD.Be("\r\n");
      }
      this.AppendExtraHeaders(hgD);
      // A body is expected when there is post data, an upload stream or an attached file, or when
      // the action is POST or PUT. GET, HEAD and DELETE never get body headers.
      bool flag2 = this.postData != null && this.postData.Length > 0 || base.o != null || this.cim != null && this.cim.Length > 0 || this.currentAction == 2 || this.currentAction == 5;
      if (flag2 && this.currentAction != 1 && this.currentAction != 3 && this.currentAction != 6)
      {
        // While ShouldSendBody holds the body back during an authentication handshake,
        // 'Content-Length: 0' is sent instead.
        if (!this.ShouldSendBody())
        {
          hgD.Be("Content-Length: 0\r\n");
        }
        else
        {
          if (this.contentType.Length > 0)
            hgD.Be("Content-Type: " + this.contentType + "\r\n");
          // Without chunking, Content-Length is the post data length plus H(): 10 bytes of post
          // data and an H() of 0 give 'Content-Length: 10'.
          if (this.useChunkedEncoding)
            hgD.Be("Transfer-Encoding: chunked\r\n");
          else
            hgD.Be("Content-Length: " + (object) (this.postData.Length + this.H()) + "\r\n");
        }
      }
      // OtherHeaders are appended as given, after the generated headers and before the blank line
      // that ends the head.
      if (this.otherHeaders.Length > 0)
        hgD.Be(this.otherHeaders);
      hgD.Be("\r\n");
      return hgD.ToString();
    }

    /// <summary>
    /// Decides whether the body goes out on this attempt. It always does when
    /// PostDataAfterNegotiate is off or the platform client is used. For scheme 1, which
    /// ProcessHeader pairs with digest challenges, the body waits for the first retry. For schemes
    /// 4 and 5 it waits until a challenge token has arrived, or, for 5, until negotiation is
    /// complete.
    /// </summary>
    private bool ShouldSendBody()
    {
      if (!this.postDataAfterNegotiate || this.usePlatformClient)
        return true;
      switch (base.v)
      {
        case 1:
          return this.authAttempts > 0;
        case 4:
        case 5:
          return base.v == 5 && this.negotiateComplete || this.authChallenge != null && this.authChallenge.Length > 0;
      }
      return true;
    }

    /// <summary>
    /// Returns ab with the values of the header names listed in ac (comma-separated) replaced by
    /// '******'. A leading request line, recognised because the first CRLF comes before the first
    /// ':', is kept as it is. With 'Authorization' listed, 'Authorization: Basic x' becomes
    /// 'Authorization: ******'. With no list, no match or any parse exception, the text comes back
    /// unchanged.
    /// </summary>
    private string MaskSecureHeaders(string ab, string ac)
    {
      if (TextHelper.jQ(ac))
        return ab;
      try
      {
        string[] strArray1 = TextHelper.l(ac, ",", true);
        if (strArray1.Length == 0)
          return ab;
        int num1 = ab.IndexOf("\r\n");
        int num2 = ab.IndexOf(":");
        string str1 = "";
        string str2 = ab;
        if (num1 < num2)
        {
          str1 = StringHelper.u(ab, 0, num1 + "\r\n".Length);
          str2 = StringHelper.V(ab, num1 + "\r\n".Length);
        }
        ObjectList headerList = new ObjectList();
        DIR.y(headerList, str2);
        bool flag = false;
        for (int index1 = 0; index1 < headerList.d(); ++index1)
        {
          HttpHeader header = (HttpHeader) headerList.O(index1);
          for (int index2 = 0; index2 < strArray1.Length; ++index2)
          {
            if (header.M(strArray1[index2]))
            {
              header.A("******");
              flag = true;
              break;
            }
          }
        }
        if (!flag)
          return ab;
        TextBuilder hgD = new TextBuilder();
        hgD.Be(str1);
        for (int index = 0; index < headerList.d(); ++index)
        {
          HttpHeader header = (HttpHeader) headerList.O(index);
          hgD.Be(header.H());
          hgD.Be(": ");
          hgD.Be(header.y());
          hgD.Be("\r\n");
        }
        hgD.Be("\r\n");
        return hgD.ToString();
      }
      catch (Exception)
      {
        return ab;
      }
    }

    /// <summary>
    /// Produces a flat list that alternates names and values. The four pseudo-headers come first,
    /// then the HTTP/1 header lines without Host, which :authority replaces. :authority carries the
    /// port unless it is 80.
    /// </summary>
    private ObjectList BuildHttp2Headers(string ab)
    {
      ObjectList headerList = new ObjectList();
      headerList.Add((object) ":method");
      headerList.Add((object) ab.ToUpper());
      headerList.Add((object) ":scheme");
      headerList.Add((object) this.urlScheme);
      headerList.Add((object) ":path");
      if (this.absoluteUri)
        headerList.Add((object) this.url);
      else
        headerList.Add((object) this.urlPath);
      headerList.Add((object) ":authority");
      if (this.urlPort == 80)
        headerList.Add((object) this.urlServer);
      else
        headerList.Add((object) (this.urlServer + ":" + (object) this.urlPort));
      // RequestHeaderBytes is first set to the HTTP/1 form, then overwritten at the end with the
      // name: value lines actually sent, so SentHeaders shows the HTTP/2 headers.
      this.RequestHeaderBytes = this.GetRequestBytes(ab);
      string[] strArray1 = TextHelper.vG(this.BuildRequestHeaders(ab, false), "\r\n");
      for (int index = 0; index < strArray1.Length; ++index)
      {
        string str1 = strArray1[index];
        int num = str1.IndexOf(":");
        if (num >= 0)
        {
          string str2 = StringHelper.u(str1, 0, num).Trim();
          string str3 = StringHelper.V(str1, num + 1).Trim();
          if (!StringHelper.C(str2, "Host"))
          {
            headerList.Add((object) str2);
            headerList.Add((object) str3);
          }
        }
      }
      string empty = string.Empty;
      for (int index = 0; index < headerList.d(); index += 2)
        empty = empty + (string) headerList.O(index) + ": " + (string) headerList.O(index + 1) + "\r\n";
      this.RequestHeaderBytes = TextEncoding.O(empty);
      return headerList;
    }

    protected internal byte[] GetRequestBytes(string ab)
    {
      return TextEncoding.O(this.BuildRequestText(ab));
    }

    /// <summary>
    /// Empty, so it adds nothing. BuildRequestHeaders calls it after the Cookie line and before the
    /// body headers.
    /// </summary>
    protected internal void AppendExtraHeaders(TextBuilder ab)
    {
    }

    /// <summary>
    /// Sends the request through HttpWebRequest instead of the base connection. It maps the
    /// settings and built header lines onto the request, chooses credentials and proxy, uploads the
    /// body when ac is true, and reads status, headers and body into the same fields and events as
    /// the socket path. Waiting is done by polling: the async callback only sets state.c, and the
    /// loops keep calling CheckAbort and jx until it is set.
    /// </summary>
    private void SendPlatformRequest(string ab, bool ac)
    {
      // Timeout is I() times bxn. A value of 0 becomes -1, which HttpWebRequest treats as no
      // timeout.
      int num1 = ((DHv) this).I() * bxn;
      int num2 = 0;
      // Each group of protocol flags from Bc() is copied only when all of its bits are set, and
      // the two larger values only when the platform's SecurityProtocolType defines them. The
      // process-wide ServicePointManager setting changes only if at least one flag was chosen.
      int num3 = this.Bc();
      if ((48 & num3) == 48)
        num2 |= 48;
      if ((192 & num3) == 192)
        num2 |= 192;
      if (Enum.IsDefined(typeof (SecurityProtocolType), (object) 768) && (768 & num3) == 768)
        num2 |= 768;
      if (Enum.IsDefined(typeof (SecurityProtocolType), (object) 3072) && (3072 & num3) == 3072)
        num2 |= 3072;
      if (num2 != 0)
        ServicePointManager.SecurityProtocol = (SecurityProtocolType) num2;
      // The port is always written into the URI, even when it is the default.
      string requestUriString = this.urlScheme + "://" + this.urlServer + ":" + (object) this.urlPort + this.urlPath;
      HttpWebRequest httpWebRequest = (HttpWebRequest) WebRequest.Create(new Uri(requestUriString));
      httpWebRequest.Method = ab;
      bool flag1 = false;
      // Scheme 2 sends the Authorization value as given. Without a user, schemes 4 and 5 use the
      // process's default credentials; with a user, a NetworkCredential with domain cge is used.
      // flag1 marks the remaining case, in which the built Authorization header line may pass
      // through below.
      if (base.v == 2)
        httpWebRequest.Headers["Authorization"] = this.authorization;
      if ((this.user == null || this.user.Length == 0) && (base.v == 4 || base.v == 5))
        httpWebRequest.Credentials = CredentialCache.DefaultCredentials;
      else if (this.user != null && this.user.Length > 0)
        httpWebRequest.Credentials = (ICredentials) new NetworkCredential(this.user, this.password, this.cge);
      else if (base.v != 2)
        flag1 = true;
      httpWebRequest.AllowAutoRedirect = this.followRedirects != 0;
      httpWebRequest.SendChunked = this.useChunkedEncoding;
      httpWebRequest.KeepAlive = this.keepAlive;
      httpWebRequest.PreAuthenticate = !this.authenticateAfterHeader;
      if (this.allowCompression)
        httpWebRequest.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
      httpWebRequest.Timeout = num1 == 0 ? -1 : num1;
      httpWebRequest.ReadWriteTimeout = num1 == 0 ? -1 : num1;
      this.AttachCertificateValidation(httpWebRequest);
      if (this.contentType != null && this.contentType.Length > 0)
        httpWebRequest.ContentType = this.contentType;
      httpWebRequest.AllowWriteStreamBuffering = false;
      // Header lines come from BuildRequestHeaders without the request line. Restricted headers
      // are set through HttpWebRequest properties, because the request rejects them in its Headers
      // collection. Connection, Host, Proxy-Authorization and Transfer-Encoding are dropped, since
      // the request derives them from its own settings and proxy.
      this.RequestHeaderBytes = this.GetRequestBytes(ab);
      ObjectList headerList = new ObjectList();
      DIR.y(headerList, this.BuildRequestHeaders(ab, false));
      foreach (HttpHeader header in headerList)
      {
        switch (header.H())
        {
          case "Accept":
            httpWebRequest.Accept = header.y();
            continue;
          // Authorization falls through to the Headers collection only when flag1 is set;
          // otherwise credentials already cover it.
          case "Authorization":
            if (!flag1)
              continue;
            break;
          case "Connection":
          case "Host":
          case "Proxy-Authorization":
          case "Transfer-Encoding":
            continue;
          case "Content-Length":
            httpWebRequest.ContentLength = long.Parse(header.y());
            continue;
          case "Content-Type":
            httpWebRequest.ContentType = header.y();
            continue;
          case "If-Modified-Since":
            // DateTime.Parse throws on an If-Modified-Since value it cannot read.
            httpWebRequest.IfModifiedSince = DateTime.Parse(header.y());
            continue;
          case "Referer":
            httpWebRequest.Referer = header.y();
            continue;
          case "User-Agent":
            httpWebRequest.UserAgent = header.y();
            continue;
        }
        httpWebRequest.Headers[header.H()] = header.y();
      }
      bool flag2 = false;
      // Proxy choice: the firewall's automatic flag uses the system proxy, tunnel types 1, 4 and 5
      // become a WebProxy with explicit or default credentials, and any other nonzero type throws
      // 118. ProxySettingsInstance's automatic flag or server is used only when no firewall proxy
      // applied.
      if (this.cgl.O())
      {
        httpWebRequest.Proxy = (IWebProxy) WebProxy.GetDefaultProxy();
        flag2 = true;
      }
      else
      {
        switch (this.cgl.M())
        {
          case 0:
            break;
          case 1:
          case 4:
          case 5:
            httpWebRequest.Proxy = (IWebProxy) new WebProxy(this.cgl.A(), this.cgl.x());
            flag2 = true;
            if (this.cgl.C() != null && this.cgl.C().Length > 0)
            {
              httpWebRequest.Proxy.Credentials = (ICredentials) new NetworkCredential(this.cgl.C(), this.cgl.j());
              break;
            }
            httpWebRequest.Proxy.Credentials = CredentialCache.DefaultCredentials;
            break;
          default:
            throw new ErrorTextHelper(118, "Only HTTP/NTLM/NEGOTIATE firewall tunnels are support with platform client.");
        }
      }
      if (!flag2)
      {
        if (this.ProxySettingsInstance.d())
        {
          httpWebRequest.Proxy = (IWebProxy) WebProxy.GetDefaultProxy();
        }
        else if (!TextHelper.jQ(this.ProxySettingsInstance.V()))
        {
          httpWebRequest.Proxy = (IWebProxy) new WebProxy(this.ProxySettingsInstance.V(), this.ProxySettingsInstance.T());
          if (!TextHelper.jQ(this.ProxySettingsInstance.H()))
            httpWebRequest.Proxy.Credentials = (ICredentials) new NetworkCredential(this.ProxySettingsInstance.H(), this.ProxySettingsInstance.k());
          else
            httpWebRequest.Proxy.Credentials = CredentialCache.DefaultCredentials;
        }
      }
      IAsyncResult asyncResult = (IAsyncResult) null;
      AsyncRequestState state = new AsyncRequestState();
      // The upload runs only for methods with a body (ac true).
      if (ac)
      {
        Stream stream1 = (Stream) null;
        try
        {
          // BeginGetRequestStream's callback only sets state.c. This loop keeps jx running and
          // notices aborts while the stream is pending.
          asyncResult = httpWebRequest.BeginGetRequestStream(new AsyncCallback(this.OnAsyncComplete), (object) state);
          while (!state.c)
          {
            this.CheckAbort(httpWebRequest);
            this.jx();
          }
          stream1 = httpWebRequest.EndGetRequestStream(asyncResult);
          this.NK((ErrorTextHelper) null);
        }
        catch (WebException ex)
        {
          ErrorTextHelper error = new ErrorTextHelper((Exception) ex, 151, "Cannot get HTTP request stream: " + ErrorTextHelper.MessageOf(ex));
          this.NK(error);
          throw error;
        }
        Stream stream2 = stream1;
        try
        {
          // The upload stream takes priority. The attached file is opened only when there is no
          // stream, and it is always closed afterwards (flag3), while cgx decides whether a
          // caller's stream is closed.
          Stream uploadStream = (Stream) base.o;
          bool flag3 = this.cgx;
          string str = "UploadStream";
          if (uploadStream == null && this.cim != null && this.cim.Length > 0)
          {
            try
            {
              uploadStream = (Stream) new FileStream(this.cim, FileMode.Open, FileAccess.Read);
              str = "AttachedFile";
              flag3 = true;
            }
            catch (IOException ex)
            {
              throw new ErrorTextHelper((Exception) ex, 151, "Cannot open AttachedFile: " + ErrorTextHelper.MessageOf(ex));
            }
          }
          // U[0].Y is the total upload size used for progress, and B counts the bytes written. The
          // start event fires only when something will be uploaded.
          base.B = 0L;
          base.U[0].Y = 0L;
          if (this.postData != null)
            base.U[0].Y += (long) this.postData.Length;
          if (uploadStream != null)
            base.U[0].Y += uploadStream.Length;
          if (base.U[0].Y > 0L)
            this.RaiseHeaderComplete(0);
          if (this.postData != null)
          {
            try
            {
              int num4 = this.postData.Length;
              int num5 = 0;
              // Post data is written in blocks of at most 4096 bytes, so 10000 bytes go out as
              // 4096, 4096 and 1808. Each block is mirrored into UploadBuffer when it exists.
              for (int cnt = Math.Min(num4, 4096); cnt > 0; cnt = Math.Min(num4, 4096))
              {
                this.CheckAbort(httpWebRequest);
                stream2.Write(this.postData, num5, cnt);
                if (this.UploadBuffer != null)
                  this.UploadBuffer.E(this.postData, num5, cnt);
                base.B += (long) cnt;
                this.RaiseTransfer(0, base.B, this.postData);
                num4 -= cnt;
                num5 += cnt;
              }
            }
            catch (IOException ex)
            {
              throw new ErrorTextHelper((Exception) ex, 151, "Cannot upload data: " + ErrorTextHelper.MessageOf(ex));
            }
          }
          if (uploadStream != null)
          {
            try
            {
              byte[] buffer = new byte[4096];
              int count;
              while ((count = uploadStream.Read(buffer, 0, buffer.Length)) > 0)
              {
                this.CheckAbort(httpWebRequest);
                stream2.Write(buffer, 0, count);
                if (this.UploadBuffer != null)
                  this.UploadBuffer.E(buffer, 0, count);
                base.B += (long) count;
                this.k(0, base.B, buffer, 0, count);
              }
            }
            catch (IOException ex)
            {
              throw new ErrorTextHelper((Exception) ex, 151, "Cannot upload " + str + ": " + ErrorTextHelper.MessageOf(ex));
            }
            finally
            {
              if (flag3)
                uploadStream.Close();
            }
          }
          if (base.U[0].Y > 0L)
            this.RaiseEndTransfer(0);
        }
        finally
        {
          if (stream2 != null)
            stream2.Dispose();
        }
      }
      int num6 = 0;
      string str1 = "";
      // The same state object is reused for the response wait, so its flag is cleared first.
      state.c = false;
      HttpWebResponse httpWebResponse = (HttpWebResponse) null;
      ErrorTextHelper responseError = (ErrorTextHelper) null;
      try
      {
        asyncResult = httpWebRequest.BeginGetResponse(new AsyncCallback(this.OnAsyncComplete), (object) state);
        while (!state.c)
        {
          this.CheckAbort(httpWebRequest);
          this.jx();
        }
        httpWebResponse = (HttpWebResponse) httpWebRequest.EndGetResponse(asyncResult);
      }
      catch (WebException ex)
      {
        // A WebException that carries a response, as non-success statuses do, is treated as a
        // normal reply. Its status and headers are still processed, and CheckStatus raises the
        // error later.
        if (ex.Response != null)
          httpWebResponse = (HttpWebResponse) ex.Response;
        else
          responseError = new ErrorTextHelper((Exception) ex, 151, "Cannot retrieve HTTP response: " + ErrorTextHelper.MessageOf(ex));
      }
      catch (ErrorTextHelper ex)
      {
        responseError = ex;
      }
      catch (Exception ex)
      {
        responseError = new ErrorTextHelper(ex, 151, "Cannot retrieve HTTP response: " + ErrorTextHelper.MessageOf(ex));
      }
      // Without an upload, NK receives the outcome here; with an upload it was already called once
      // the request stream was obtained.
      if (!ac)
        this.NK(responseError);
      if (responseError != null)
        throw responseError;
      using (httpWebResponse)
      {
        num6 = (int) httpWebResponse.StatusCode;
        str1 = httpWebResponse.StatusDescription;
        this.RaiseStatusLine(this.GetHttpVersion(), num6, str1);
        // The status line is rebuilt from the configured version, not from the version in the
        // server's reply.
        this.statusLine = "HTTP/" + this.GetHttpVersion() + " " + (object) num6 + " " + str1;
        headerList.Clear();
        this.responseHeaderText.G();
        foreach (string name in httpWebResponse.Headers.Keys)
        {
          string[] values = httpWebResponse.Headers.GetValues(name);
          for (int index = 0; index < values.Length; ++index)
          {
            string str2 = values[index];
            // Every value of a repeated header is recorded and processed on its own.
            this.responseHeaderText.q(TextHelper.vz(name + ": " + str2 + "\r\n", TextEncoding.H()));
            this.ProcessHeader(name, str2);
          }
        }
        try
        {
          try
          {
            using (Stream responseStream = httpWebResponse.GetResponseStream())
            {
              this.k();
              this.responseBody.G();
              // r() selects file output (StreamMode 2), with GetLocalFileOffset passed to q when a
              // local file name is set. Otherwise the body is kept in memory.
              if (this.r())
              {
                this.StreamMode = 2;
                if (base.G != null && base.G.Length > 0)
                  this.q(this.GetLocalFileOffset());
              }
              else
                this.StreamMode = 1;
              int count;
              byte[] buffer = new byte[4096];
              this.RaiseHeaderComplete(1);
              while ((count = responseStream.Read(buffer, 0, buffer.Length)) > 0)
              {
                this.CheckAbort(httpWebRequest);
                this.bytesTransferred += (long) count;
                if (this.StreamMode == 1)
                {
                  // Here bytesTransferred already includes this block, so the block is taken off
                  // first. With a limit of 100 and 110 bytes counted after a 20-byte block, 10 bytes
                  // are stored.
                  int stored = count;
                  if (this.transferredDataLimit > 0L)
                    stored = Math.Min(count, (int) (this.transferredDataLimit - (this.bytesTransferred - (long) count)));
                  if (stored > 0)
                    this.responseBody.E(buffer, 0, stored);
                  this.RaiseTransfer(1, this.bytesTransferred, TextHelper.x(buffer, 0, count));
                }
                else if (this.StreamMode == 2)
                {
                  // A file write error is recorded and stops later writes by setting StreamMode to
                  // 0. Reading continues, so the response still completes.
                  try
                  {
                    this.C(buffer, 0, count, HttpConnectionBase.v);
                    this.RaiseTransfer(1, this.bytesTransferred, HttpConnectionBase.v);
                  }
                  catch (ErrorTextHelper ex)
                  {
                    this.StreamMode = 0;
                    this.O(ex);
                    this.q(ex);
                  }
                }
              }
              this.RaiseEndTransfer(1);
            }
            this.NZ((ErrorTextHelper) null);
          }
          catch (Exception ex)
          {
            ErrorTextHelper error = new ErrorTextHelper(ex, 151, "HTTP protocol error. Cannot read reply: " + ErrorTextHelper.MessageOf(ex));
            this.NZ(error);
            throw error;
          }
        }
        finally
        {
          // CheckStatus runs even after a read error, so a non-success status still produces its
          // error; an exception thrown here replaces the one already propagating.
          this.CheckStatus();
        }
      }
    }

    /// <summary>
    /// Sets ServerCertificateValidationCallback through reflection, so the code also runs where
    /// HttpWebRequest lacks that property. The lookup result is cached, and the outcome is logged
    /// through fa.
    /// </summary>
    private void AttachCertificateValidation(HttpWebRequest ab)
    {
      if (!this.certCallbackChecked)
      {
        this.certCallbackChecked = true;
        this.certCallbackProperty = typeof (HttpWebRequest).GetProperty("ServerCertificateValidationCallback");
      }
      if (this.certCallbackProperty != null)
      {
        this.certCallbackProperty.SetValue((object) ab, (object) new System.Net.Security.RemoteCertificateValidationCallback(this.ValidateServerCertificate), (object[]) null);
        this.fa(".NET 4.5 or higher is present on this system. The SSLServerAuthentication event will be fired.");
      }
      else
        this.fa(".NET 4.5 or higher is not present on this system. The SSLServerAuthentication event will not be fired.");
    }

    /// <summary>
    /// Starts from whether the platform reported no policy errors, and lets the event raised
    /// through X overwrite that answer in flag[0]. The lock on o serializes the event with other
    /// code that locks the same object.
    /// </summary>
    private bool ValidateServerCertificate(object ab, System.Security.Cryptography.X509Certificates.X509Certificate ac, System.Security.Cryptography.X509Certificates.X509Chain ad, System.Net.Security.SslPolicyErrors ae)
    {
      bool[] flag = new bool[1]
      {
        ae == System.Net.Security.SslPolicyErrors.None
      };
      lock (((HttpConnectionBase) this).o)
        this.X(ac.GetRawCertData(), ac.Subject, ac.Issuer, "SslPolicyErrors." + ae.ToString(), flag);
      return flag[0];
    }

    /// <summary>
    /// Once AbortRequest has set the flag, aborts the platform request and calls M(). It is called
    /// in every platform polling and copy loop.
    /// </summary>
    private void CheckAbort(HttpWebRequest ab)
    {
      if (!this.abortRequested)
        return;
      ab.Abort();
      ((HttpConnectionBase) this).M();
    }

    /// <summary>
    /// Completion callback for both waits; it only sets the flag that the polling loops read.
    /// </summary>
    private void OnAsyncComplete(IAsyncResult ab)
    {
      (ab.AsyncState as AsyncRequestState).c = true;
    }

    /// <summary>
    /// Validates the version, resets the negotiated version and dispatches. Version 2.0 goes to
    /// SendHttp2Request, which may itself fall back to SendHttp1Request.
    /// </summary>
    protected internal void ExecuteRequest(string ab, bool ac)
    {
      this.ValidateHttpVersion(this.httpVersion);
      this.LogDetail("HTTP Method: " + ab, "Info");
      this.LogDetail("HTTP Version: " + this.httpVersion, "Info");
      this.negotiatedHttpVersion = this.httpVersion;
      ((HttpEventBase) this).j("");
      this.LogVerbose("UsePlatformHTTPClient: " + (object) this.usePlatformClient, "Info");
      this.LogVerbose("UseInternalSecurityAPI: " + (object) ((HttpConnectionBase) this).T(), "Info");
      if (this.httpVersion.Equals("2.0"))
        this.SendHttp2Request(ab, ac);
      else
        this.SendHttp1Request(ab, ac);
    }

    /// <summary>
    /// Sends one HTTP/1 request and reads its response. Status, challenge and header state left
    /// from a previous attempt is cleared first. The connection is prepared and opened only when
    /// GI() is false, so a kept-alive connection is reused. A send error is held while the response
    /// is still read in the finally block, because a server may answer, for example with 401,
    /// before the upload finishes; the error is rethrown afterwards.
    /// </summary>
    protected internal void SendHttp1Request(string ab, bool ac)
    {
      base.U[1].Y = 0L;
      this.statusLine = "";
      this.wwwAuthenticate = "";
      this.proxyAuthenticate = "";
      this.RequestHeaders.Clear();
      this.responseHeaderText.G();
      if (!this.GI())
        this.PrepareConnection(ab);
      // A configured method name replaces the one chosen by the action, while ac still decides
      // whether a body goes out.
      if (this.httpMethod.Length > 0)
        ab = this.httpMethod;
      if (this.usePlatformClient)
      {
        this.abortRequested = false;
        this.SendPlatformRequest(ab, ac);
      }
      else
      {
        if (!this.GI())
          this.q();
        this.RequestHeaderBytes = this.GetRequestBytes(ab);
        this.LogVerbose("Sending Headers", "Info");
        if (this.logLevel >= 3)
          this.LogVerbose(TextHelper.jx(this.RequestHeaderBytes), "RequestHeaders");
        Exception ex = (Exception) null;
        try
        {
          this.k(this.RequestHeaderBytes, 1);
          if (this.useChunkedEncoding)
            this.NN(true);
          long length = 0;
          // The body length is post data plus H(), counted only for body methods once
          // ShouldSendBody allows it. A chunked upload from a stream goes out even at length 0.
          if (ac && this.ShouldSendBody())
            length = this.H() + (long) this.postData.Length;
          if (length > 0L || this.useChunkedEncoding && base.o != null)
          {
            this.LogDetail("Upload Size: " + (object) length, "Info");
            base.U[0].Y = length;
            base.B = 0L;
            // Upload events are suppressed while a redirect is being followed.
            if (this.redirectLocation.Length == 0)
              this.RaiseHeaderComplete(0);
            if (this.postData.Length != 0)
            {
              this.LogDetail("Preparing PostData", "Info");
              // Post data goes first, then either the upload stream or the attached file, never
              // both.
              this.SendBody((BinaryStreamWrapper) new ByteArrayStreamSource(this.postData), "PostData", true);
            }
            if (base.o != null)
            {
              this.SendBody(base.o, "UploadStream", this.cgx);
              // A stream owned by the component (cgx) has been closed by SendBody and is dropped.
              if (this.cgx)
                base.o = null;
            }
            else if (this.cim != null && this.cim.Length > 0)
            {
              try
              {
                this.SendBody((BinaryStreamWrapper) new BufferedReader(this.cim), "AttachedFile", true);
              }
              catch (IOException ioEx)
              {
                throw new ErrorTextHelper((Exception) ioEx, 151, "Cannot open AttachedFile: " + ErrorTextHelper.MessageOf(ioEx));
              }
            }
            if (this.useChunkedEncoding)
            {
              // The zero-length chunk followed by a blank line ends a chunked body.
              this.d("0\r\n\r\n", 1);
              this.LogDetail("Sending Chunk: 0\r\n\r\n", "Info");
            }
            if (this.redirectLocation.Length == 0)
              this.RaiseEndTransfer(0);
          }
          this.LogDetail("Request Sent", "Info");
        }
        catch (Exception ex1)
        {
          ex = ex1;
        }
        finally
        {
          this.ReceiveResponse(ex);
          this.NN(false);
        }
        if (ex != null)
          throw new ErrorTextHelper(ex);
      }
    }

    /// <summary>
    /// Connects if needed, then checks the ALPN result for 'h2'. Without it the request falls back
    /// to HTTP/1.1, unless fallback is disabled or Qk() is false, both of which throw 161. With h2
    /// it sends a HEADERS block, DATA frames and an empty end-of-stream frame, then pumps jx until
    /// HandleHttp2Event marks the stream done with ReceiveState 4.
    /// </summary>
    protected internal void SendHttp2Request(string ab, bool ac)
    {
      this.RequestHeaders.Clear();
      this.responseHeaderText.G();
      if (!this.GI())
        this.PrepareConnection(ab);
      if (this.httpMethod.Length > 0)
        ab = this.httpMethod;
      if (!this.GI())
      {
        // H(true) is forced for the connect unless DYY.cxj is set, and the old value p is restored
        // in finally even when q throws.
        bool p = ((HttpConnectionBase) this).p;
        if (!DYY.cxj)
          this.H(true);
        try
        {
          this.q();
        }
        finally
        {
          this.H(p);
        }
      }
      bool flag1 = false;
      if (base.V().Length > 0)
      {
        this.LogDetail("Received ALPN: " + base.V(), "Info");
        // The ALPN string may list several protocols separated by commas; an exact 'h2' anywhere
        // counts.
        foreach (string str in TextHelper.vG(base.V(), ","))
        {
          if (str.Equals("h2"))
          {
            flag1 = true;
            break;
          }
        }
      }
      if (!flag1)
      {
        if (!this.allowHttpFallback)
          throw new ErrorTextHelper(161, "Server does not support HTTP/2 and AllowHTTPFallback is False.");
        if (!this.Qk())
          throw new ErrorTextHelper(161, "Plaintext URLs are not supported over HTTP/2.");
        this.fa("Server does not support ALPN protocol h2. Falling back to HTTP/1.1");
        this.negotiatedHttpVersion = "1.1";
        this.SendHttp1Request(ab, ac);
      }
      else
      {
        try
        {
          this.http2Session.k();
          if (this.useChunkedEncoding)
            this.NN(true);
          long length = 0;
          if (ac && this.ShouldSendBody())
            length = this.H() + (long) this.postData.Length;
          ObjectList ab1 = this.BuildHttp2Headers(ab);
          // The end-of-stream flag goes on the HEADERS frame only when no body follows.
          this.http2Session.Rt(ab1, length == 0L);
          if (length > 0L || this.useChunkedEncoding && base.o != null)
          {
            this.LogDetail("Upload Size: " + (object) length, "Info");
            base.U[0].Y = length;
            base.B = 0L;
            if (this.redirectLocation.Length == 0)
              this.RaiseHeaderComplete(0);
            if (this.postData.Length != 0)
            {
              this.LogDetail("Preparing PostData", "Info");
              this.SendHttp2Body((BinaryStreamWrapper) new ByteArrayStreamSource(this.postData), "PostData", true);
            }
            if (base.o != null)
            {
              this.SendHttp2Body(base.o, "UploadStream", this.cgx);
              if (this.cgx)
                base.o = null;
            }
            else if (this.cim != null && this.cim.Length > 0)
            {
              try
              {
                this.SendHttp2Body((BinaryStreamWrapper) new BufferedReader(this.cim), "AttachedFile", true);
              }
              catch (IOException ex)
              {
                throw new ErrorTextHelper((Exception) ex, 151, "Cannot open AttachedFile: " + ErrorTextHelper.MessageOf(ex));
              }
            }
            // An empty final DATA frame carries the end-of-stream flag after the body.
            this.http2Session.V(new byte[0], 0, 0, true);
          }
          this.LogDetail("Request Sent", "Info");
          this.NR(true);
          while (this.GI() && this.ReceiveState != 4)
            this.jx();
        }
        catch (Exception ex)
        {
          throw new ErrorTextHelper(ex);
        }
        // RaiseEndTransfer(0) fires in finally, even when http2Session.y or CheckStatus throws.
        try
        {
          this.http2Session.y();
          this.CheckStatus();
        }
        finally
        {
          this.RaiseEndTransfer(0);
        }
      }
    }

    /// <summary>
    /// Copies a body source to the connection, optionally in chunked framing, and closes the source
    /// afterwards when ad is true, ignoring IOException on close. The buffer is chunkSize bytes for
    /// chunked uploads with a positive chunkSize, otherwise 8192. Any failure becomes error 151
    /// naming the source ac.
    /// </summary>
    private void SendBody(BinaryStreamWrapper ab, string ac, bool ad)
    {
      try
      {
        try
        {
          byte[] numArray = !this.useChunkedEncoding || this.chunkSize <= 0 ? new byte[8192] : new byte[this.chunkSize];
          this.LogDetail("Sending Body: ", "Info");
          int num1;
          while ((num1 = ab.mt(numArray, 0, numArray.Length)) > 0)
          {
            // Chunked framing: a size line from TextHelper.jO, then the data, then
            // HttpConnectionBase.c. SendHttp1Request writes the final zero chunk.
            if (this.useChunkedEncoding)
            {
              if (this.logLevel >= 3)
                this.LogVerbose(TextHelper.jO(num1) + "\r\n", "RequestBody");
              this.d(TextHelper.jO(num1) + "\r\n", 1);
            }
            if (this.logLevel >= 3)
              this.LogVerbose(TextHelper.wD(numArray, 0, num1), "RequestBody");
            this.F(numArray, 0, num1, 2);
            if (this.useChunkedEncoding)
            {
              if (this.logLevel >= 3)
                this.LogVerbose("\r\n", "RequestBody");
              this.k(HttpConnectionBase.c, 1);
            }
          }
        }
        catch (Exception ex)
        {
          throw new ErrorTextHelper(ex, 151, "Cannot upload " + ac + ": " + ErrorTextHelper.MessageOf(ex));
        }
      }
      finally
      {
        if (ad)
        {
          try
          {
            ab.iD();
          }
          catch (IOException)
          {
          }
        }
      }
    }

    /// <summary>
    /// The same copy loop for HTTP/2. The buffer matches the session's F().r() value, which the
    /// ChunkSize setting updates, and every block is sent as a DATA frame without end-of-stream.
    /// </summary>
    private void SendHttp2Body(BinaryStreamWrapper ab, string ac, bool ad)
    {
      try
      {
        try
        {
          this.LogDetail("Sending Body: ", "Info");
          int num1;
          byte[] numArray = new byte[this.http2Session.F().r()];
          while ((num1 = ab.mt(numArray, 0, numArray.Length)) > 0)
          {
            if (this.logLevel >= 3)
              this.LogVerbose(TextHelper.jC(TextHelper.F(8, numArray, 0, num1, true)), "RequestBody");
            this.http2Session.V(numArray, 0, num1, false);
          }
        }
        catch (Exception ex)
        {
          throw new ErrorTextHelper(ex, 151, "Cannot upload " + ac + ": " + ErrorTextHelper.MessageOf(ex));
        }
      }
      finally
      {
        if (ad)
        {
          try
          {
            ab.iD();
          }
          catch (IOException)
          {
          }
        }
      }
    }

    /// <summary>
    /// Returns the second whitespace token, so 'HTTP/1.1 404 Not Found' gives '404'. A line with
    /// fewer tokens, or null, throws 151 quoting the line.
    /// </summary>
    protected internal string ParseStatusCode(string ab)
    {
      try
      {
        StringTokenizer tokenizer = new StringTokenizer(ab);
        tokenizer.S();
        return tokenizer.S();
      }
      catch (Exception)
      {
        string str = "Http protocol error. Cannot parse status line";
        if (ab != null)
          str = str + " \"" + ab + "\"";
        str += ".";
        throw new ErrorTextHelper(151, str);
      }
    }

    /// <summary>
    /// Returns everything after the code and the one character that follows it, so 'HTTP/1.1 404
    /// Not Found' gives 'Not Found'. Any failure gives an empty string.
    /// </summary>
    protected internal string ParseStatusText(string ab)
    {
      try
      {
        StringTokenizer tokenizer = new StringTokenizer(ab);
        tokenizer.S();
        string str = tokenizer.S();
        return StringHelper.V(ab, ab.IndexOf(str) + str.Length + 1);
      }
      catch (Exception)
      {
        return "";
      }
    }

    /// <summary>
    /// Reads one HTTP/1 response after the request head and body were sent; ab is the send error,
    /// if any. Status lines are read in a loop because OnDataReceived returns to state 0 after an
    /// interim 1xx reply, so '100 Continue' is skipped and the next status line read. It then pumps
    /// jx until the body is done, or for HEAD until the headers are done, and runs CheckStatus.
    /// </summary>
    private void ReceiveResponse(Exception ab)
    {
      try
      {
        this.cgd.Dh(true);
        this.ReceiveState = 0;
        // EndResponse(true, 0) switches reading to lines, ready for the status line.
        this.EndResponse(true, 0L);
        while (this.GI() && this.ReceiveState == 0)
        {
          this.LogDetail("Response Received", "Info");
          this.statusLine = this.j(0, this.M());
          try
          {
            string code = this.ParseStatusCode(this.statusLine);
            string text = this.ParseStatusText(this.statusLine);
            this.RaiseStatusLine(this.GetHttpVersion(), int.Parse(code.Trim()), text);
            this.LogDetail("Status Line: " + this.statusLine, "Info");
          }
          catch (FormatException)
          {
            string ib = "Http protocol error. Cannot parse response code in \"" + this.cib + "\".";
            throw new ErrorTextHelper(151, ib);
          }
          this.statusLine = this.cib;
          this.responseHeaderText.G();
          this.RequestHeaders.Clear();
          this.ReceiveState = 1;
          this.NR(true);
          // OnDataReceived consumes header lines until it leaves state 1.
          while (this.GI() && this.ReceiveState == 1)
            this.jx();
        }
        // A receive error stored in base.m is thrown here only when sending succeeded; otherwise
        // the send error decides below.
        if (ab == null && base.m != null)
          throw base.m;
        // HEAD (action 3) stops at state 2 because its response has headers only.
        while (this.GI() && this.ReceiveState != 3 && (this.currentAction != 3 || this.ReceiveState != 2))
          this.jx();
        this.LogDetail("Transfer Complete", "Info");
        this.LogInfo("Response: " + this.statusLine + ", " + (object) this.bytesTransferred + " Bytes Transferred");
        // The send error is rethrown here only when no status line arrived. Otherwise CheckStatus
        // checks the reply first, and SendHttp1Request rethrows the send error afterwards if
        // CheckStatus did not throw.
        if (ab != null && TextHelper.jQ(this.statusLine))
          throw new ErrorTextHelper(ab);
        this.CheckStatus();
      }
      finally
      {
        this.NR(false);
        this.cgd.Dh(false);
      }
      if (this.redirectLocation.Length == 0)
        this.RaiseEndTransfer(1);
    }

    /// <summary>
    /// Turns the current status into success or an error. 2xx and 101 return. Any other status
    /// throws 151, or 157 for 407, carrying the status text, and RunAction catches that error to
    /// decide on redirects and authentication retries. Before that, a challenge under auth scheme 3
    /// or proxy scheme 3 throws 160, and a Range request that did not get 206 throws 151.
    /// </summary>
    private void CheckStatus()
    {
      string code = this.ParseStatusCode(this.statusLine);
      if (this.wwwAuthenticate.Length > 0 && base.v == 3)
        throw new ErrorTextHelper(160, "Server requires authentication and AuthScheme was set to authNone.");
      if (this.proxyAuthenticate.Length > 0 && this.ProxySettingsInstance.C() == 3)
        throw new ErrorTextHelper(160, "Server requires proxy authentication and proxy AuthScheme was set to authNone.");
      if (this.range.Length > 0 && !code.Equals("206"))
      {
        string str = "HTTP protocol error. " + code + " " + this.ParseStatusText(this.statusLine);
        throw new ErrorTextHelper(151, str);
      }
      if (code.StartsWith("2") || code.Equals("101"))
        return;
      // 304 and 305 are not redirects for GET and HEAD, so any Location is dropped.
      if ((this.currentAction == 1 || this.currentAction == 3) && (code.Equals("304") || code.Equals("305")))
        this.redirectLocation = "";
      // 303, or 302 when GetOn302Redirect is set, turns the next attempt into a GET: post data is
      // dropped and an owned upload stream is closed and released.
      if (code.Equals("303") || code.Equals("302") && this.getOn302Redirect)
      {
        this.currentAction = 1;
        this.postData = HttpConnectionBase.v;
        if (this.cgx && base.o != null)
        {
          try
          {
            base.o.iD();
          }
          catch (IOException)
          {
          }
        }
        base.o = null;
      }
      // The message carries the line after the first space, e.g. '404 Not Found'.
      string str1 = "HTTP protocol error. " + StringHelper.V(this.statusLine, this.statusLine.IndexOf(' ') + 1) + ".";
      if (code.Equals("407"))
        throw new ErrorTextHelper(157, "Proxy error: " + str1);
      throw new ErrorTextHelper(151, str1);
    }

    /// <summary>
    /// Parses ab in radix ac: 10 for Content-Length and 16 for chunk sizes, where '1a' gives 26.
    /// Negative values, overflow and bad text throw 151.
    /// </summary>
    private long ParseLength(string ab, int ac)
    {
      try
      {
        long num = ac == 10 ? long.Parse(ab) : Convert.ToInt64(ab, ac);
        if (num >= 0L)
          return num;
      }
      catch (Exception)
      {
      }
      string ib = "HTTP protocol error. Value " + ab + " not valid.";
      throw new ErrorTextHelper(151, ib);
    }

    /// <summary>
    /// Any non-empty challenge makes the connection persistent. For NTLM and Negotiate challenges,
    /// the first token becomes ntlmScheme and the second, if present, authChallenge: 'Negotiate
    /// abc' gives 'Negotiate' and 'abc', while a bare 'NTLM' leaves authChallenge empty.
    /// </summary>
    private void ParseAuthChallenge(string ab)
    {
      if (ab.Length == 0)
        return;
      this.persistentConnection = true;
      string lower = ab.ToLower();
      if (!lower.StartsWith("ntlm") && !lower.StartsWith("negotiate"))
        return;
      StringTokenizer tokenizer = new StringTokenizer(ab);
      this.ntlmScheme = tokenizer.S();
      if (tokenizer.M())
        this.authChallenge = tokenizer.S();
      else
        this.authChallenge = "";
    }

    /// <summary>
    /// Records every header, then acts on the ones that change state, matching lower-cased names by
    /// prefix. HTTP/1 lines, HTTP/2 header pairs and the platform client all come through here, so
    /// this is the single place that handles redirects, challenges, compression, body length,
    /// content type and cookies.
    /// </summary>
    private void ProcessHeader(string ab, string ac)
    {
      this.AddHeader(ab, ac);
      ab = ab.ToLower();
      // HTTP/2 has no status line, so one is built from :status and the reason text from
      // Http2Session.b.
      if (ab.Equals(":status"))
      {
        int num = int.Parse(ac.Trim());
        string str = Http2Session.b(num);
        this.statusLine = "HTTP/" + this.GetHttpVersion() + " " + ac + " " + str;
        this.RaiseStatusLine(this.GetHttpVersion(), num, str);
      }
      else if (ab.StartsWith("location") && this.followRedirects != 0)
      {
        // Location is kept only while redirects are followed and the status is 3xx; a status line
        // that cannot be parsed is ignored.
        try
        {
          if (!this.ParseStatusCode(this.statusLine).StartsWith("3"))
            return;
          this.redirectLocation = ac;
        }
        catch (ErrorTextHelper)
        {
        }
      }
      else if (ab.StartsWith("www-authenticate"))
      {
        // A server challenge is taken when it matches the configured scheme, and scheme 7 accepts
        // any of them. A later accepted header replaces an earlier one. With AllowNTLMFallback,
        // Negotiate (5) accepts an NTLM challenge when none was taken yet.
        string lower = ac.ToLower();
        if ((base.v == 7 || base.v == 0) && lower.IndexOf("basic") > -1)
        {
          this.wwwAuthenticate = ac;
          this.ParseAuthChallenge(this.wwwAuthenticate);
        }
        else if ((base.v == 7 || base.v == 1) && lower.IndexOf("digest") > -1)
        {
          this.wwwAuthenticate = ac;
          this.digestAuth.C(this.wwwAuthenticate);
        }
        else if ((base.v == 7 || base.v == 4) && lower.IndexOf("ntlm") > -1)
        {
          this.wwwAuthenticate = ac;
          this.ParseAuthChallenge(this.wwwAuthenticate);
        }
        else if ((base.v == 7 || base.v == 5) && lower.IndexOf("negotiate") > -1)
        {
          this.wwwAuthenticate = ac;
          this.ParseAuthChallenge(this.wwwAuthenticate);
        }
        else if (this.allowNtlmFallback && base.v == 5 && TextHelper.jQ(this.wwwAuthenticate) && lower.IndexOf("ntlm") > -1)
        {
          this.wwwAuthenticate = ac;
          this.ParseAuthChallenge(this.wwwAuthenticate);
        }
      }
      else if (ab.StartsWith("proxy-authenticate"))
      {
        // Proxy challenges follow the same rules, with 6 accepting any scheme and 4 taking both
        // NTLM and Negotiate.
        int c = this.ProxySettingsInstance.C();
        string lower = ac.ToLower();
        if ((c == 6 || c == 0) && lower.IndexOf("basic") > -1)
        {
          this.proxyAuthenticate = ac;
          this.ParseAuthChallenge(this.proxyAuthenticate);
        }
        else if ((c == 6 || c == 1) && lower.IndexOf("digest") > -1)
        {
          this.proxyAuthenticate = ac;
          this.proxyDigestAuth.C(this.proxyAuthenticate);
        }
        else if ((c == 6 || c == 4) && (lower.IndexOf("ntlm") > -1 || lower.IndexOf("negotiate") > -1))
        {
          this.proxyAuthenticate = ac;
          this.ParseAuthChallenge(this.proxyAuthenticate);
        }
      }
      else if (this.allowCompression && ab.StartsWith("content-encoding"))
      {
        // gzip or deflate in Content-Encoding sets up a fresh decompressor with a 64 KB output
        // buffer; any other coding leaves the body as received.
        if (ac.IndexOf("gzip") > -1)
          this.compressionKind = CompressionKind.u;
        else if (ac.IndexOf("deflate") > -1)
          this.compressionKind = CompressionKind.j;
        if (this.compressionKind == -1)
          return;
        this.decompressor = new GzipDecompressor();
        this.decompressedData = new ByteStream();
        this.decompressBuffer = new byte[65536];
        this.gzipHeaderParsed = false;
      }
      else if (ab.StartsWith("content-length") && this.bodyMode == 0)
      {
        // Content-Length counts only while bodyMode is 0, so an earlier chunked Transfer-Encoding
        // wins, and a later one still switches to mode 2. An invalid length is recorded, the
        // connection is closed through wG(false), and the error is stored.
        try
        {
          this.remainingLength = this.ParseLength(ac.Trim(), 10);
          base.U[1].Y = this.remainingLength;
          this.bodyMode = 1;
        }
        catch (ErrorTextHelper ex)
        {
          this.q(ex);
          try
          {
            this.wG(false);
          }
          catch (ErrorTextHelper)
          {
          }
          this.O(ex);
        }
      }
      else if (ab.StartsWith("transfer-encoding"))
      {
        if (!TextHelper.vI(ac.Trim(), "chunked"))
          return;
        this.bodyMode = 2;
      }
      else if (ab.StartsWith("content-type"))
      {
        // Parameters are dropped, so 'text/html; charset=utf-8' becomes 'text/html'.
        int num = ac.IndexOf(";");
        if (num == -1)
          num = ac.Length;
        this.returnedContentType = StringHelper.u(ac, 0, num);
      }
      else
      {
        if (!ab.StartsWith("set-cookie"))
          return;
        // Set-Cookie values for which HttpCookie.q returns null are ignored.
        HttpCookie cookie = HttpCookie.q(ac);
        if (cookie == null)
          return;
        this.AddCookie(cookie);
      }
    }

    /// <summary>
    /// Receives each unit of HTTP/1 data, a line or a counted block depending on the last
    /// EndResponse call, and advances ReceiveState and bodyMode. When HTTP/2 is in use, the data
    /// goes to the session instead, which reports back through HandleHttp2Event.
    /// </summary>
    public override void OnDataReceived(byte[] ab, bool ac)
    {
      if (this.httpVersion.Equals("2.0") && this.negotiatedHttpVersion.Equals("2.0"))
      {
        this.http2Session.Rn(ab, ac);
        return;
      }
      switch (this.ReceiveState)
      {
        case 1:
          // In state 1 a non-empty line is a header, and HttpConnectionBase.c is appended after
          // its stored copy.
          if (ab.Length > 0)
          {
            this.responseHeaderText.q(ab).I(HttpConnectionBase.c);
            string str = TextHelper.jj(ab);
            string header = DIR.A(str);
            string headerValue = DIR.u(str);
            this.LogVerbose(str, "ResponseHeaders");
            this.ProcessHeader(header, headerValue);
            break;
          }
          try
          {
            // An empty line ends the headers. After an interim 1xx status other than 101, the
            // state goes back to 0 to read the next status line.
            bool finalStatus = this.statusLine.Length != 0 && (!this.ParseStatusCode(this.statusLine).StartsWith("1") || this.ParseStatusCode(this.statusLine).StartsWith("101"));
            if (!finalStatus)
            {
              this.bodyMode = 0;
              this.ReceiveState = 0;
              this.NR(false);
              break;
            }
          }
          catch (ErrorTextHelper ex)
          {
            this.q(ex);
          }
          int num1 = int.Parse(this.ParseStatusCode(this.statusLine).Trim());
          // Bodies of 401 and 407 replies are still stored but raise no transfer events.
          this.authChallengeReceived = num1 == 401 || num1 == 407;
          // No body follows when Content-Length is 0 or the status is 204, 304 or 101, so the
          // response is complete at once.
          if (!((this.bodyMode != 1 || this.remainingLength != 0L) && num1 != 204 && num1 != 304 && num1 != 101))
          {
            this.ReceiveState = 3;
            this.EndResponse(true, 0L);
            break;
          }
          this.ReceiveState = 2;
          if (this.redirectLocation.Length == 0)
          {
            bool flag = this.r();
            // File output is used only for 200, 201 and 206, or when a Range was requested; error
            // bodies stay in memory.
            if (num1 != 200 && num1 != 201 && num1 != 206 && this.range.Length == 0)
              flag = false;
            if (flag)
            {
              this.StreamMode = 2;
              if (base.G.Length != 0)
              {
                try
                {
                  this.q(this.GetLocalFileOffset());
                }
                catch (ErrorTextHelper ex)
                {
                  this.O(ex);
                  this.q(ex);
                }
              }
            }
            else
              this.StreamMode = 1;
            this.RaiseHeaderComplete(1);
          }
          // For a known length, the next read asks for the remainder or Gx() bytes, whichever is
          // smaller: Content-Length 500 with Gx() 4096 reads 500. Chunked bodies keep line mode
          // for the size line.
          if (this.bodyMode != 2)
          {
            if (this.bodyMode == 1 && this.remainingLength < (long) this.Gx())
              this.EndResponse(false, this.remainingLength);
            else
              this.EndResponse(false, (long) this.Gx());
          }
          break;
        case 2:
          // In chunked mode 2, each line is a chunk size with any ';' extension cut off. Size 0
          // moves to trailer mode 4; any other size enters mode 3 to read that many bytes. Empty
          // lines, such as the CRLF after chunk data, are skipped. A bad size closes the
          // connection and stores the error.
          if (this.bodyMode == 2 && ac)
          {
            if (ab.Length > 0)
            {
              try
              {
                string source = TextHelper.jj(ab).Trim();
                if (this.logLevel >= 3)
                  this.LogVerbose(source, "ResponseBody");
                int startIndex = source.IndexOf(";");
                if (startIndex > 0)
                  source = StringHelper.u(source, 0, startIndex);
                this.remainingLength = this.ParseLength(source, 16);
                if (this.remainingLength == 0L)
                {
                  this.bodyMode = 4;
                }
                else
                {
                  this.bodyMode = 3;
                  this.EndResponse(false, this.remainingLength);
                }
              }
              catch (ErrorTextHelper ex)
              {
                try
                {
                  this.O(false, false);
                }
                catch (ErrorTextHelper)
                {
                }
                this.O(ex);
              }
            }
            break;
          }
          // Trailer lines after the last chunk are stored like headers until an empty line
          // completes the response.
          if (this.bodyMode == 4)
          {
            if (ab.Length > 0)
            {
              this.responseHeaderText.q(ab).I(HttpConnectionBase.c);
              string str = TextHelper.jj(ab);
              string header = DIR.A(str);
              string headerValue = DIR.u(str);
              this.LogVerbose("Header: " + str, "ResponseHeaders");
              if (this.redirectLocation.Length == 0)
                this.AddHeader(header, headerValue);
            }
            else
              this.ReceiveState = 3;
            break;
          }
          if (this.redirectLocation.Length == 0)
          {
            int count = ab.Length;
            // Fixed-length data is capped at what is still expected.
            if (this.bodyMode == 3 || this.bodyMode == 1)
            {
              count = (int) Math.Min((long) count, this.remainingLength);
              this.remainingLength -= (long) count;
            }
            bool[] complete = new bool[1]
            {
              true
            };
            int received = count;
            // A gzip header split across reads leaves complete false; Decompress keeps the bytes
            // and nothing is delivered yet.
            ab = this.Decompress(ab, complete);
            if (!complete[0])
            {
              this.UpdateExpectedLength();
              break;
            }
            int count3 = ab.Length;
            // The limit is checked before bytesTransferred grows: with limit 100, 90 bytes counted
            // and 30 decompressed bytes, 10 are stored. A negative result stores nothing.
            if (this.StreamMode == 1 && this.transferredDataLimit > 0L)
              count3 = Math.Min(count3, (int) (this.transferredDataLimit - this.bytesTransferred));
            // bytesTransferred counts the bytes received, not the decompressed ones.
            this.bytesTransferred += (long) received;
            if (this.logLevel >= 3)
              this.LogVerbose(TextHelper.jC(ab), "ResponseBody");
            if (this.StreamMode == 1)
            {
              if (count3 > 0)
                this.responseBody.E(ab, 0, count3);
              if (!this.authChallengeReceived)
                this.RaiseTransfer(1, this.bytesTransferred, ab);
            }
            else if (this.StreamMode == 2)
            {
              try
              {
                this.C(ab, 0, count3, HttpConnectionBase.v);
                if (!this.authChallengeReceived)
                  this.RaiseTransfer(1, this.bytesTransferred, HttpConnectionBase.v);
              }
              catch (ErrorTextHelper ex)
              {
                this.StreamMode = 0;
                this.O(ex);
                this.q(ex);
              }
            }
          }
          else
          {
            // During a redirect the body is only counted and logged.
            this.bytesTransferred += (long) ab.Length;
            if (this.logLevel >= 3)
              this.LogVerbose(TextHelper.jC(ab), "ResponseBody");
          }
          this.UpdateExpectedLength();
          break;
      }
    }

    /// <summary>
    /// Returns ab unchanged when the response is not compressed. For gzip, header bytes collect in
    /// gzipHeader across calls and are parsed from the first byte each time; while more bytes are
    /// needed, ac[0] is set false (when ac is given) and ab is returned. Once the header is parsed,
    /// the bytes after it go to the decompressor, its output is drained through decompressBuffer
    /// until I() reports 0, and the collected output is returned.
    /// </summary>
    private byte[] Decompress(byte[] ab, bool[] ac)
    {
      bool flag = ac != null && ac.Length > 0;
      if (this.decompressor == null)
        return ab;
      if (this.compressionKind == CompressionKind.u && !this.gzipHeaderParsed)
      {
        this.gzipHeader.I(ab);
        int index = 0;
        byte[] n = this.gzipHeader.k();
        if (index + 3 > n.Length)
        {
          if (flag)
            ac[0] = false;
          return ab;
        }
        // The gzip ID bytes 31 and 139 and compression method 8 must come first; anything else
        // throws 102.
        if (n[index++] != 31 || n[index++] != 139 || n[index++] != 8)
          throw new ErrorTextHelper(102, "The GZIP header is invalid.");
        if (index + 7 > n.Length)
        {
          if (flag)
            ac[0] = false;
          return ab;
        }
        // Flag byte; the 6 bytes after it (modification time, extra flags and OS) are skipped.
        int num1 = n[index++];
        if ((num1 & 208) != 0)
          throw new ErrorTextHelper(102, "The GZIP header is invalid.");
        index += 6;
        // FEXTRA: a two-byte little-endian length followed by that many bytes, e.g. 10 and 1 give
        // 266.
        if ((num1 & 4) != 0)
        {
          if (index + 2 > n.Length)
          {
            if (flag)
              ac[0] = false;
            return ab;
          }
          int low = n[index++];
          int high = n[index++];
          int extraLength = low + (high << 8);
          if (index + extraLength > n.Length)
          {
            if (flag)
              ac[0] = false;
            return ab;
          }
          index += extraLength;
        }
        // FNAME: skips a zero-terminated file name.
        if ((num1 & 8) != 0)
        {
          while (index < n.Length && n[index++] != 0)
          {
          }
          if (index >= n.Length)
          {
            if (flag)
              ac[0] = false;
            return ab;
          }
        }
        if ((num1 & 16) != 0)
        {
          while (index < n.Length && n[index++] != 0)
          {
          }
          if (index >= n.Length)
          {
            if (flag)
              ac[0] = false;
            return ab;
          }
        }
        // FHCRC: skips the two-byte header checksum.
        if ((num1 & 2) != 0)
        {
          if (index + 2 > n.Length)
          {
            if (flag)
              ac[0] = false;
            return ab;
          }
          ++index;
          ++index;
        }
        this.gzipHeaderParsed = true;
        // Only the bytes after the header reach the decompressor, and the header buffer is
        // cleared.
        ab = TextHelper.x(n, index, n.Length - index);
        this.gzipHeader.G();
      }
      this.decompressor.N(ab, 0, ab.Length);
      int num12;
      do
      {
        num12 = this.decompressor.j(this.decompressBuffer, 0, this.decompressBuffer.Length);
        this.decompressedData.mm(this.decompressBuffer, 0, num12);
      }
      while (this.decompressor.I() > 0);
      byte[] numArray = this.decompressedData.k();
      this.decompressedData.x();
      return numArray;
    }

    /// <summary>
    /// Callback from the HTTP/2 session. Event 0 carries a header name and value, 1 marks the end
    /// of the headers, 2 carries a DATA payload and 3 marks the end of the stream. Event 1 handles
    /// no-body statuses and chooses file or memory output like OnDataReceived, with file output for
    /// 200 and 206 or a Range. Event 3 sets ReceiveState 4, which ends SendHttp2Request's wait.
    /// </summary>
    public void HandleHttp2Event(int ab, object ac)
    {
      if (ab == 0)
      {
        string str = (string) ((ObjectList) ac).O(0);
        string headerValue = (string) ((ObjectList) ac).O(1);
        byte[] bytes = TextHelper.jb(str + ":" + headerValue);
        this.responseHeaderText.q(bytes).I(HttpConnectionBase.c);
        if (this.logLevel >= 3)
          this.LogVerbose(TextHelper.jC(bytes), "ResponseHeaders");
        this.ProcessHeader(str, headerValue);
      }
      else if (ab == 1)
      {
        this.LogDetail("Response: " + this.statusLine, "Info");
        int num = int.Parse(this.ParseStatusCode(this.statusLine).Trim());
        this.authChallengeReceived = num == 401 || num == 407;
        if (!((this.bodyMode != 1 || this.remainingLength != 0L) && num != 204 && num != 304 && num != 101))
          this.ReceiveState = 3;
        if (this.redirectLocation.Length == 0)
        {
          bool flag = this.r();
          if (num != 200 && num != 206 && this.range.Length == 0)
            flag = false;
          if (flag)
          {
            this.StreamMode = 2;
            if (base.G.Length != 0)
            {
              try
              {
                this.q(this.GetLocalFileOffset());
              }
              catch (ErrorTextHelper ex)
              {
                this.O(ex);
                this.q(ex);
              }
            }
          }
          else
            this.StreamMode = 1;
          this.RaiseHeaderComplete(1);
        }
      }
      else if (ab == 2)
      {
        byte[] numArray = (byte[]) ac;
        if (this.redirectLocation.Length == 0)
        {
          int length1 = numArray.Length;
          numArray = this.Decompress(numArray, (bool[]) null);
          int length2 = numArray.Length;
          if (this.StreamMode == 1 && this.transferredDataLimit > 0L)
            length2 = Math.Min(length2, (int) (this.transferredDataLimit - this.bytesTransferred));
          if (this.logLevel >= 3)
            this.LogVerbose(TextHelper.jC(numArray), "ResponseBody");
          // bytesTransferred grows by the frame length before decompression.
          this.bytesTransferred += (long) length1;
          if (this.StreamMode == 1)
          {
            if (length2 > 0)
              this.responseBody.E(numArray, 0, length2);
            if (!this.authChallengeReceived)
              this.RaiseTransfer(1, this.bytesTransferred, numArray);
          }
          else if (this.StreamMode == 2)
          {
            try
            {
              this.C(numArray, 0, length2, HttpConnectionBase.v);
              if (!this.authChallengeReceived)
                this.RaiseTransfer(1, this.bytesTransferred, HttpConnectionBase.v);
            }
            catch (ErrorTextHelper ex)
            {
              this.StreamMode = 0;
              this.O(ex);
              this.q(ex);
            }
          }
        }
        else
          this.bytesTransferred += (long) numArray.Length;
      }
      else if (ab == 3)
      {
        this.ReceiveState = 4;
        this.LogDetail("Response Received", "Info");
        this.LogInfo("Response:" + this.statusLine + ", " + (object) this.GetResponseBody().Length + " Bytes Transferred");
      }
    }

    /// <summary>
    /// Sets the next read after body data. In mode 1, a remainder of 0 completes the response and a
    /// remainder smaller than Gx() is read exactly. In mode 3, a finished chunk returns to mode 2
    /// and line mode for the next size line.
    /// </summary>
    private void UpdateExpectedLength()
    {
      switch (this.bodyMode)
      {
        case 1:
          if (this.remainingLength == 0L)
          {
            this.ReceiveState = 3;
            this.EndResponse(true, 0L);
          }
          else if (this.remainingLength < (long) this.Gx())
            this.EndResponse(false, this.remainingLength);
          if (this.redirectLocation.Length > 0 && this.bytesTransferred >= this.remainingLength)
            this.ReceiveState = 3;
          break;
        case 3:
          if (this.remainingLength == 0L)
          {
            this.bodyMode = 2;
            this.EndResponse(true, 0L);
          }
          else if (this.remainingLength < (long) this.Gx())
            this.EndResponse(false, this.remainingLength);
          break;
      }
    }

    /// <summary>
    /// Changes how the connection splits incoming data: ab true passes HttpConnectionBase.c to Nh,
    /// otherwise HttpConnectionBase.v, and ac goes to cgd.De. The value of Gk() is saved, NR(false)
    /// applies during the change, and the saved value is restored afterwards.
    /// </summary>
    protected internal void EndResponse(bool ab, long ac)
    {
      bool gk = this.Gk();
      this.NR(false);
      this.T(ab);
      this.Nh(ab ? HttpConnectionBase.c : HttpConnectionBase.v);
      this.cgd.De((int) ac);
      this.NR(gk);
    }

    protected internal void ResetSessionState()
    {
      this.ResetState();
    }

    /// <summary>
    /// Offset for resuming a local file: 0 unless Append is set; otherwise the value
    /// ContentLengthParser gives for the file, or 0 when E() is false or anything throws.
    /// </summary>
    private long GetLocalFileOffset()
    {
      if (!this.appendToLocalFile)
        return 0;
      try
      {
        ContentLengthParser parser = new ContentLengthParser(base.G);
        if (!parser.E())
          return 0;
        return parser.P();
      }
      catch (Exception)
      {
        return 0;
      }
    }

    /// <summary>
    /// Clears per-URL and per-session state: URL parts back to the defaults, request strings, body,
    /// local and attached file names, digest state, challenges, server and proxy credentials,
    /// cookies, received headers, the HTTP/2 session and decompression. Connections stay persistent
    /// for NTLM and Negotiate (4 and 5).
    /// </summary>
    private void ResetState()
    {
      this.urlPort = this.defaultPort;
      this.urlScheme = this.DefaultScheme;
      this.postData = HttpConnectionBase.v;
      this.url = this.urlServer = this.urlPath = this.contentType = this.returnedContentType = this.accept = this.fromAddress = this.ifModifiedSince = this.referer = this.pragma = this.otherHeaders = this.statusLine = this.cim = base.G = this.httpMethod = this.redirectLocation = this.range = this.requestMethod = "";
      this.digestAuth.E();
      this.proxyDigestAuth.E();
      this.persistentConnection = base.v == 4 || base.v == 5;
      this.authChallenge = this.wwwAuthenticate = this.proxyAuthenticate = "";
      this.authAttempts = 0;
      this.ProxySettingsInstance.M("");
      this.ProxySettingsInstance.G("");
      this.ProxySettingsInstance.F = "";
      this.user = this.password = this.authorization = "";
      this.cookies.Clear();
      this.RequestHeaders.Clear();
      this.http2Session.u();
      this.ResetDecompression();
    }

    /// <summary>
    /// Drops decompression state; RunAction calls it before every attempt, so a compressed reply
    /// does not affect the next one.
    /// </summary>
    private void ResetDecompression()
    {
      this.decompressor = (GzipDecompressor) null;
      this.compressionKind = -1;
      this.decompressedData = (ByteStream) null;
      this.decompressBuffer = HttpConnectionBase.v;
      this.gzipHeaderParsed = false;
      this.gzipHeader.G();
    }

    /// <summary>
    /// Called at the top of every RunAction attempt, so bytesTransferred and the upload buffer
    /// describe only the last attempt.
    /// </summary>
    internal void ResetTransfer()
    {
      this.x();
      this.remainingLength = 0L;
      this.bytesTransferred = 0L;
      this.bodyMode = 0;
      this.StreamMode = 0;
      if (this.UploadBuffer == null)
        return;
      this.UploadBuffer.G();
    }

    /// <summary>
    /// Decides after an error status whether to follow the stored Location; ab is the remaining
    /// redirect budget. It returns true only when the redirect event left the accept flag set, in
    /// which case the error is cleared and the URL replaced relative to the current one. With the
    /// budget at 0 the error becomes 310. A 3xx other than 304 or 305 without Location, for GET,
    /// POST or HEAD with redirects on, replaces the error with 151.
    /// </summary>
    private bool PrepareRedirect(int ab)
    {
      if (this.redirectLocation.Length != 0)
      {
        bool flag1;
        switch (this.followRedirects)
        {
          case 1:
            flag1 = true;
            break;
          // Mode 2 parses the target into copies of the URL parts and follows only when the scheme
          // stays the same, so http to https is refused.
          case 2:
            string[] strArray1 = new string[1]{ this.urlScheme };
            string[] strArray2 = new string[1]{ this.urlServer };
            int[] numArray = new int[1]{ this.urlPort };
            string[] strArray3 = new string[1]{ this.urlPath };
            string[] strArray4 = new string[1]{ this.user };
            string[] strArray5 = new string[1]{ this.password };
            this.ParseUrl(this.redirectLocation, strArray1, strArray2, strArray3, strArray4, strArray5, numArray, true);
            flag1 = StringHelper.C(this.urlScheme, strArray1[0]);
            break;
          default:
            flag1 = false;
            break;
        }
        if (flag1)
        {
          if (ab > 0)
          {
            bool[] flag2 = new bool[1]{ true };
            this.RaiseRedirect(this.redirectLocation, flag2);
            if (flag2[0])
            {
              this.O((ErrorTextHelper) null);
              this.SetUrlInternal(this.redirectLocation, true);
            }
            return flag2[0];
          }
          this.O((ErrorTextHelper) null);
          this.O(new ErrorTextHelper(310, "There were too many redirects."));
          return false;
        }
      }
      else
      {
        string str = "";
        try
        {
          str = this.ParseStatusCode(this.statusLine);
        }
        catch (Exception)
        {
        }
        if (this.followRedirects != 0 && (this.currentAction == 1 || this.currentAction == 3 || this.currentAction == 2) && str.StartsWith("3") && !str.Equals("304") && !str.Equals("305"))
        {
          this.O((ErrorTextHelper) null);
          this.O(new ErrorTextHelper(151, "HTTP protocol error. Expected header 'redirectlocation' was not found."));
        }
      }
      return false;
    }

    /// <summary>
    /// Decides whether an authentication challenge allows another attempt; ab[0] receives whether
    /// the connection must be closed first. The proxy challenge is used only when the server sent
    /// none. Digest (1) retries only on the first attempt. NTLM and Negotiate (4, 5) retry until an
    /// authorization has been built and no further token arrives. Returns true when the stored
    /// error was cleared.
    /// </summary>
    private bool PrepareAuthRetry(bool[] ab)
    {
      if (this.wwwAuthenticate.Length != 0 || this.proxyAuthenticate.Length != 0)
      {
        bool flag = this.wwwAuthenticate.Length == 0;
        string lower = flag ? this.proxyAuthenticate.ToLower() : this.wwwAuthenticate.ToLower();
        int num = flag ? this.ProxySettingsInstance.C() : base.v;
        switch (num)
        {
          case 1:
            if (lower.StartsWith("digest") && this.authAttempts == 0)
              this.O((ErrorTextHelper) null);
            break;
          case 4:
          case 5:
            if (lower.StartsWith("ntlm") || lower.StartsWith("negotiate"))
            {
              if (flag)
              {
                if (!(this.ProxySettingsInstance.F.Length != 0 && this.authChallenge.Length == 0))
                  this.O((ErrorTextHelper) null);
                HttpHeader header = DIR.H(this.RequestHeaders, "Proxy-Connection");
                // For a proxy handshake, the connection is closed only if the proxy asked for it;
                // a server handshake clears the close flag so the same connection carries the next
                // message.
                ab[0] = header != null && TextHelper.vI(header.y(), "close");
              }
              else if (!(this.authorization.Length != 0 && this.authChallenge.Length == 0))
              {
                this.O((ErrorTextHelper) null);
                ab[0] = false;
              }
            }
            break;
        }
      }
      return base.m == null;
    }

    /// <summary>
    /// authAttempts is reset in finally, so each public action starts a fresh handshake count even
    /// when it throws.
    /// </summary>
    public void ExecuteAction(int ab)
    {
      try
      {
        this.RunAction(ab);
      }
      finally
      {
        this.authAttempts = 0;
      }
    }

    /// <summary>
    /// Runs one action as a loop of attempts. Each attempt clears the response state, builds
    /// authorization, sends the request and stores any error instead of throwing. Error codes 151,
    /// 157 and 32000 may lead to a redirect or an authentication retry, and 201 forces the
    /// connection closed. The loop repeats while a retry is chosen, the finally block resets action
    /// and challenge state, and M() runs at the end. Action 0 only calls E(), and a second action
    /// while one runs throws 143.
    /// </summary>
    public void RunAction(int ab)
    {
      if (ab == 0)
      {
        ((DHv) this).E();
        return;
      }
      if (this.currentAction != 0)
        throw new ErrorTextHelper(143, "Busy performing other action.");
      this.LogDetail("URL: " + this.GetUrl(), "Info");
      this.currentAction = ab;
      int num = this.maxRedirectAttempts;
      bool flag1;
      try
      {
        do
        {
          this.ResetTransfer();
          this.RequestHeaders.Clear();
          this.ResetDecompression();
          this.statusLine = "";
          this.redirectLocation = "";
          this.returnedContentType = "";
          this.ReceiveState = 0;
          this.responseHeaderText.G();
          this.responseBody.G();
          try
          {
            if (this.currentAction != 4)
            {
              this.BuildAuthorization(true);
              this.BuildProxyAuthorization();
            }
            // A challenge with no credentials to answer it fails the attempt with 160 without
            // sending anything.
            if (this.currentAction != 4 && this.wwwAuthenticate.Length > 0 && this.authorization.Length == 0)
              this.O(new ErrorTextHelper(160, "Server requires authentication but valid authorization credentials could not be found."));
            else if (this.currentAction != 4 && this.proxyAuthenticate.Length > 0 && this.ProxySettingsInstance.F.Length == 0)
            {
              this.O(new ErrorTextHelper(160, "Server requires proxy authentication but valid proxy authorization credentials could not be found."));
            }
            else
            {
              switch (this.currentAction)
              {
                case 1:
                  this.ExecuteRequest("GET", false);
                  break;
                case 2:
                  this.ExecuteRequest("POST", true);
                  break;
                case 3:
                  this.ExecuteRequest("HEAD", false);
                  break;
                case 4:
                  // Action 4 returns from inside the loop; finally still resets state, but the M()
                  // call after it is skipped.
                  this.ResetSessionState();
                  return;
                case 5:
                  this.ExecuteRequest("PUT", true);
                  break;
                case 6:
                  this.ExecuteRequest("DELETE", false);
                  break;
              }
            }
          }
          catch (ErrorTextHelper ex)
          {
            this.O(new ErrorTextHelper((Exception) ex));
          }
          // The connection stays open only with keep-alive on and no 'Connection: close' from the
          // server; ab1[0] starts as the opposite of that.
          bool flag = this.keepAlive;
          if (flag)
          {
            HttpHeader header = DIR.H(this.RequestHeaders, "Connection");
            flag = header == null || !TextHelper.vI(header.y(), "close");
          }
          bool[] ab1 = new bool[1] { !flag };
          flag1 = false;
          bool flag2 = false;
          if (base.m != null)
          {
            switch (base.m.P())
            {
              case 151:
              case 157:
              case 32000:
                // A redirect uses up one unit of the budget and restarts the authentication count.
                // Otherwise an authentication retry counts one attempt and keeps the connection
                // (flag2).
                if (this.PrepareRedirect(num))
                {
                  --num;
                  this.authAttempts = 0;
                  flag1 = true;
                  break;
                }
                if (this.PrepareAuthRetry(ab1))
                {
                  ++this.authAttempts;
                  flag1 = true;
                  flag2 = true;
                }
                break;
              case 201:
                ab1[0] = true;
                break;
            }
          }
          // When the connection is not kept, the loop pumps jx until both the connection and any
          // firewall tunnel are closed.
          bool flag3 = !flag && !ab1[0] && !flag2;
          if (ab1[0])
          {
            this.O(false, false);
            flag3 = true;
          }
          if (flag3)
          {
            while (this.GI() || this.cgl != null && this.cgl.k())
              this.jx();
          }
        }
        while (flag1);
      }
      finally
      {
        this.currentAction = 0;
        base.j();
        this.redirectLocation = "";
        this.wwwAuthenticate = "";
        this.proxyAuthenticate = "";
        this.ResetDecompression();
        this.k();
      }
      ((HttpConnectionBase) this).M();
    }

    public string GetUrl()
    {
      return this.url;
    }

    public void SetUrl(string ab)
    {
      this.SetUrlInternal(ab, false);
    }

    /// <summary>
    /// Sets the URL; ac true marks a redirect target. An empty URL restores the default scheme and
    /// port and clears host, path and credentials. A redirect to the same URL text throws 151
    /// unless that is allowed. Redirect targets are resolved against the current scheme, host, port
    /// and path; other URLs take their default port from the scheme prefix. A changed scheme, host
    /// or port closes the connection, digest state is reset, and authorization is rebuilt.
    /// </summary>
    private void SetUrlInternal(string ab, bool ac)
    {
      int[] port = new int[1];
      string[] scheme = new string[1]{ "" };
      string[] host = new string[1]{ "" };
      string[] absPath = new string[1]{ "" };
      string[] userId = new string[1]{ "" };
      string[] userPassword = new string[1]{ "" };
      string previousServer = this.urlServer;
      int num = this.urlPort;
      if (ab.Length == 0)
      {
        this.url = "";
        this.urlScheme = this.DefaultScheme;
        this.urlServer = "";
        this.urlPort = this.defaultPort;
        this.urlPath = "";
        this.user = "";
        this.password = "";
      }
      else
      {
        if (ac)
        {
          if (!this.allowIdenticalRedirectUrl && ab.Equals(this.url))
          {
            this.O(false, false);
            throw new ErrorTextHelper(151, "Attempting to redirect to identical URL.  Aborting connection.");
          }
          scheme[0] = this.urlScheme;
          host[0] = this.urlServer;
          port[0] = this.urlPort;
          absPath[0] = this.urlPath;
        }
        else
        {
          string upper = ab.ToUpper();
          if (upper.StartsWith(this.HttpScheme + ":"))
            this.defaultPort = 80;
          else if (upper.StartsWith(this.HttpsScheme + ":"))
            this.defaultPort = 443;
          port[0] = this.defaultPort;
          scheme[0] = this.DefaultScheme;
        }
        this.url = ab;
        this.ParseUrl(ab, scheme, host, absPath, userId, userPassword, port, ac);
        this.urlPath = absPath[0];
        if (!(StringHelper.C(this.urlScheme, scheme[0]) && StringHelper.C(this.urlServer, host[0]) && this.urlPort == port[0]))
          this.O(false, false);
        if (scheme[0].Length > 0)
          this.urlScheme = scheme[0];
        if (host[0].Length > 0)
          this.urlServer = host[0];
        if (port[0] != 0)
          this.urlPort = port[0];
        this.digestAuth.E();
        this.proxyDigestAuth.E();
        this.urlScheme = scheme[0];
        this.urlServer = host[0];
        this.urlPort = port[0];
        // Credentials come from the URL when it carries them. On a redirect with FollowRedirects
        // other than 1, they are replaced even when empty.
        if (ac && this.followRedirects != 1 || userId[0].Length > 0 || userPassword[0].Length > 0)
        {
          this.user = userId[0];
          this.password = userPassword[0];
        }
        // Only a URL set by the caller, not a redirect, triggers RemoveExpiredCookies when the
        // host or port changed.
        if (!ac && (this.urlPort != num || !StringHelper.C(this.urlServer, previousServer)))
          this.RemoveExpiredCookies();
        this.BuildAuthorization(false);
        this.authAttempts = 0;
      }
    }

    private void ParseUrl(string ab, string[] ac, string[] ad, string[] ae, string[] ah, string[] ai, int[] al, bool ap)
    {
      string text1 = "";
      string text2 = (string) null;
      // A bracketed IPv6 host at the start of the authority is cut out first, so its colons are
      // not taken for a port, and is restored as the host with base.d(true).
      int index1 = ab.IndexOf("[");
      if (index1 > -1)
      {
        string text3 = StringHelper.u(ab, 0, index1).Trim();
        if (text3.EndsWith("://") || text3.Length == 0)
        {
          int index2 = ab.IndexOf("]", index1);
          text2 = StringHelper.u(ab, index1, index2 + 1);
          ab = StringHelper.u(ab, 0, index1) + StringHelper.V(ab, index2 + 1);
        }
      }
      int index3 = ab.IndexOf("?");
      if (index3 > -1)
      {
        text1 = StringHelper.V(ab, index3 + 1);
        ab = StringHelper.u(ab, 0, index3);
      }
      // A recognised scheme resets the port to its default before any explicit port is read.
      int num1 = ab.IndexOf("://");
      if (num1 > -1)
      {
        string lower = ac[0] = StringHelper.u(ab, 0, num1);
        if (StringHelper.C(lower, this.HttpScheme))
          al[0] = 80;
        else if (StringHelper.C(lower, this.HttpsScheme))
          al[0] = 443;
        ab = StringHelper.V(ab, num1 + 3);
        ae[0] = "";
      }
      if (num1 < 0 && ap)
      {
        if (ab[0] == '/')
        {
          ae[0] = ab;
        }
        else
        {
          if (ab[0] == '.' && ab[1] == '/')
            ab = StringHelper.V(ab, 2);
          // A relative name replaces the last path segment, so '/a/b.html' with 'c.html' gives
          // '/a/c.html'; a leading './' is dropped first.
          int num2;
          for (num2 = ae[0].Length; num2 > 0 && ae[0][num2 - 1] != '/'; --num2)
          {
          }
          if (num2 == 0)
            ae[0] = "/" + ab;
          else
            ae[0] = ae[0].Substring(0, num2) + ab;
        }
      }
      else
      {
        int num2 = ab.IndexOf("/");
        if (num2 > -1)
        {
          ae[0] = StringHelper.V(ab, num2);
          ab = StringHelper.u(ab, 0, num2);
        }
        // With user info present, the first ':' belongs to 'user:pass', so the port colon is the
        // next one after it.
        int num3 = ab.IndexOf(":");
        if (num3 > -1 && ab.IndexOf("@", num3) > -1)
          num3 = ab.IndexOf(":", num3 + 1);
        if (num3 > -1)
        {
          al[0] = int.Parse(StringHelper.V(ab, num3 + 1).Trim());
          ab = StringHelper.u(ab, 0, num3);
        }
        ad[0] = ab;
        int num4 = ab.IndexOf("@");
        if (num4 > -1)
        {
          ad[0] = StringHelper.V(ab, num4 + 1);
          ab = StringHelper.u(ab, 0, num4);
          int num5 = ab.IndexOf(":");
          if (num5 > -1)
          {
            ai[0] = StringHelper.V(ab, num5 + 1);
            ab = StringHelper.u(ab, 0, num5);
          }
          ah[0] = ab;
        }
      }
      if (text2 != null)
      {
        ad[0] = text2;
        base.d(true);
      }
      // The redirect or URL encoding setting applies as appropriate, to the path and, when
      // enabled, to the query; an empty path becomes '/'.
      bool flag = ap ? this.encodeRedirectLocation : this.encodeUrl;
      if (ae[0].Length == 0)
        ae[0] = "/";
      if (flag)
      {
        if (ae[0].Length > 0)
          ae[0] = this.EncodeUrlComponent(ae[0], false);
        if (text1.Length > 0 && this.encodeQueryString)
          text1 = this.EncodeUrlComponent(text1, true);
      }
      if (text1.Length <= 0)
        return;
      ae[0] = ae[0] + "?" + text1;
    }

    /// <summary>
    /// Reuses the shared encoder: ac true (query string) switches its '/' and '=' settings, then
    /// the text is encoded and returned.
    /// </summary>
    protected internal string EncodeUrlComponent(string ab, bool ac)
    {
      this.urlEncoder.q('/', !ac);
      this.urlEncoder.q('=', ac);
      this.urlEncoder.q(TextHelper.jy(ab));
      this.urlEncoder.l();
      return TextHelper.jx(this.urlEncoder.M());
    }

    public string GetUrlPath()
    {
      return this.urlPath;
    }

    public byte[] GetPostData()
    {
      return this.postData;
    }

    public void SetPostData(byte[] ab)
    {
      this.postData = TextHelper.C(ab);
    }

    public string GetReturnedContentType()
    {
      return this.returnedContentType;
    }

    public void SetUploadBuffering(bool ab)
    {
      if (ab)
        this.UploadBuffer = new ByteBuffer();
      else
        this.UploadBuffer = (ByteBuffer) null;
    }

    public string GetTransferredRequest()
    {
      if (this.UploadBuffer == null)
        return "";
      return TextHelper.jx(this.UploadBuffer.k());
    }

    public bool GetAllowCompression()
    {
      return this.allowCompression;
    }

    public void SetAllowCompression(bool ab)
    {
      this.allowCompression = ab;
    }

    public bool GetUseChunkedEncoding()
    {
      return this.useChunkedEncoding;
    }

    public void SetUseChunkedEncoding(bool ab)
    {
      this.useChunkedEncoding = ab;
    }

    /// <summary>
    /// Rebuilds the header from the current scheme and credentials before returning it, so the
    /// value reflects later changes.
    /// </summary>
    public string GetAuthorization()
    {
      this.BuildAuthorization(false);
      return this.authorization;
    }

    /// <summary>
    /// Returns one 'x' per character, hiding the content but keeping its length; used only for log
    /// output.
    /// </summary>
    private string MaskPassword(string ab)
    {
      TextBuilder hgD = new TextBuilder();
      for (int index = 0; index < ab.Length; ++index)
        hgD.Be('x');
      return hgD.ToString();
    }

    /// <summary>
    /// Fills ProxySettingsInstance.F with the Proxy-Authorization value for the proxy scheme:
    /// scheme 0 gives Basic from user and password whenever either is set, 1 gives digest only
    /// after a proxy challenge, and 4 gives an NTLM or Negotiate message when
    /// ProxyAuthenticateAfterHeader is off or a challenge arrived. Other schemes leave F untouched.
    /// Masked values are logged only when a scheme produced one.
    /// </summary>
    private void BuildProxyAuthorization()
    {
      string str = "";
      switch (this.ProxySettingsInstance.C())
      {
        case 0:
          this.ProxySettingsInstance.F = "";
          if (this.ProxySettingsInstance.H().Length != 0 || this.ProxySettingsInstance.k().Length != 0)
          {
            str = this.ProxySettingsInstance.r();
            this.LogDetail("Proxy AuthScheme: " + str, "Info");
            this.ProxySettingsInstance.F = "Basic " + TextHelper.b(1, this.ProxySettingsInstance.H() + ":" + this.ProxySettingsInstance.k());
          }
          break;
        case 1:
          this.ProxySettingsInstance.F = "";
          if ((this.ProxySettingsInstance.H().Length != 0 || this.ProxySettingsInstance.k().Length != 0) && this.proxyAuthenticate.Length > 0)
          {
            str = this.ProxySettingsInstance.r();
            this.LogDetail("Proxy AuthScheme: " + str, "Info");
            this.proxyDigestAuth.N(this.ProxySettingsInstance.H(), this.ProxySettingsInstance.k());
            this.proxyDigestAuth.F(this.requestMethod, this.GetUrlPath(), this.GetPostData());
            this.ProxySettingsInstance.F = this.proxyDigestAuth.N();
          }
          break;
        case 4:
          this.ProxySettingsInstance.F = "";
          if (!this.proxyAuthenticateAfterHeader || this.proxyAuthenticate.Length != 0)
          {
            str = this.ProxySettingsInstance.r();
            this.LogDetail("Proxy AuthScheme: " + str, "Info");
            this.ProxySettingsInstance.F = this.ntlmScheme + " " + this.U(this.ntlmScheme, this.ProxySettingsInstance.H(), this.ProxySettingsInstance.k(), this.urlServer, this.authChallenge);
            this.LogDetail(base.N(), "ProxyRequest");
          }
          break;
      }
      if (TextHelper.jQ(str))
        return;
      this.LogDetail("Proxy Authorization: " + this.MaskPassword(this.ProxySettingsInstance.F), "Info");
      string str1 = "Authenticating to Proxy: Server '" + this.ProxySettingsInstance.V() + "' on port " + (object) this.ProxySettingsInstance.T() + " with AuthScheme " + str + ". User:'" + this.ProxySettingsInstance.H() + "', Password:'" + this.MaskPassword(this.ProxySettingsInstance.k()) + "'";
      this.LogDetail(str1, "Info");
    }

    /// <summary>
    /// Rebuilds the Authorization value for the server scheme, logging as well when ab is true.
    /// Basic (0) is built whenever a user or password is set, digest (1) only after a challenge,
    /// and NTLM (4) and Negotiate (5) when AuthenticateAfterHeader is off or a challenge arrived.
    /// Other schemes, such as 2 for an explicit value, keep authorization unchanged.
    /// negotiateComplete is cleared first, and only the Negotiate branch sets it.
    /// </summary>
    private void BuildAuthorization(bool ab)
    {
      this.negotiateComplete = false;
      int num = base.v;
      // With NTLM fallback, an NTLM challenge received under Negotiate is answered with NTLM.
      if (this.allowNtlmFallback && num == 5 && this.wwwAuthenticate.ToLower().IndexOf("ntlm") > -1)
        num = 4;
      switch (num)
      {
        case 0:
          this.authorization = "";
          if (this.user.Length != 0 || this.password.Length != 0)
          {
            if (ab)
              this.LogDetail("AuthScheme: Basic", "Info");
            this.authorization = "Basic " + TextHelper.b(1, this.user + ":" + this.password);
          }
          break;
        case 1:
          this.authorization = "";
          if ((this.user.Length != 0 || this.password.Length != 0) && this.wwwAuthenticate.Length > 0)
          {
            if (ab)
              this.LogDetail("AuthScheme: Digest", "Info");
            this.digestAuth.N(this.user, this.password);
            this.digestAuth.F(this.requestMethod, this.GetUrlPath(), this.GetPostData());
            this.authorization = this.digestAuth.N();
          }
          break;
        case 4:
          this.authorization = "";
          if (!this.authenticateAfterHeader || this.wwwAuthenticate.Length > 0)
          {
            if (ab)
              this.LogDetail("AuthScheme: NTLM", "Info");
            this.authorization = this.ntlmScheme + " " + this.U(this.ntlmScheme, this.user, this.password, this.urlServer, this.authChallenge);
            if (ab)
              this.LogDetail(base.N(), "Info");
          }
          break;
        case 5:
          this.authorization = "";
          if (!this.authenticateAfterHeader || this.wwwAuthenticate.Length > 0)
          {
            if (ab)
              this.LogDetail("AuthScheme: Negotiate", "Info");
            // The service name comes from QV(), or is 'HTTP/' plus the host when that is empty.
            string str = base.QV();
            if (str == null || str.Length == 0)
              str = "HTTP/" + this.urlServer;
            this.authorization = this.U("Negotiate", this.user, this.password, str, this.authChallenge);
            if (ab)
              this.LogDetail(base.N(), "Info");
            this.negotiateComplete = NtlmAuthenticator.O(this.authorization);
            this.authorization = "Negotiate " + this.authorization;
          }
          break;
      }
      if (!ab)
        return;
      this.LogDetail("Authorization: " + this.MaskPassword(this.authorization), "Info");
    }

    /// <summary>
    /// Setting the header directly switches to scheme 2 unless the scheme is already 2 or 6, so
    /// BuildAuthorization keeps the value.
    /// </summary>
    public void SetAuthorization(string ab)
    {
      this.authorization = TextHelper.x(ab);
      if (base.v == 2 || base.v == 6)
        return;
      base.v = 2;
    }

    /// <summary>
    /// Changing the scheme discards user, password and authorization; NTLM and Negotiate make
    /// connections persistent.
    /// </summary>
    public void SetAuthScheme(int ab)
    {
      if (base.v != ab)
      {
        base.v = ab;
        this.user = this.password = this.authorization = "";
      }
      this.persistentConnection = base.v == 4 || base.v == 5;
    }

    public string GetUserAgent()
    {
      return this.userAgent;
    }

    public void SetUserAgent(string ab)
    {
      this.userAgent = ab == null ? "" : ab;
    }

    public string GetIfModifiedSince()
    {
      return this.ifModifiedSince;
    }

    public void SetIfModifiedSince(string ab)
    {
      this.ifModifiedSince = ab == null ? "" : ab;
    }

    public string GetOtherHeaders()
    {
      return this.otherHeaders;
    }

    public void SetOtherHeaders(string ab)
    {
      this.otherHeaders = HttpComponentBase.j(ab);
    }

    public string GetStatusLine()
    {
      return this.statusLine;
    }

    public bool GetUsePlatformClient()
    {
      return this.usePlatformClient;
    }

    public void SetUsePlatformClient(bool ab)
    {
      this.usePlatformClient = ab;
    }

    public string GetHttpVersion()
    {
      return this.httpVersion;
    }

    public void ValidateHttpVersion(string ab)
    {
      if (TextHelper.jQ(ab) || !"1.0".Equals(ab) && !"1.1".Equals(ab) && !"2.0".Equals(ab))
        throw new ErrorTextHelper(202, "Invalid HTTP version. Please use a supported HTTP version (1.0, 1.1, 2.0).");
    }

    /// <summary>
    /// The value is stored before it is validated; 2.0 also asks the base for the h2 ALPN
    /// extension.
    /// </summary>
    public void SetHttpVersion(string ab)
    {
      this.httpVersion = ab == null ? "" : ab;
      this.ValidateHttpVersion(ab);
      if (!this.httpVersion.Equals("2.0"))
        return;
      base.S("ALPNExtension=h2");
    }

    public int GetFollowRedirects()
    {
      return this.followRedirects;
    }

    public void SetFollowRedirects(int ab)
    {
      this.followRedirects = ab;
    }

    public HttpCookie GetCookie(int ab)
    {
      this.EnsureCookieIndex(ab);
      return (HttpCookie) this.cookies.V(ab);
    }

    /// <summary>
    /// Throws 156 for an index outside the list and fills an empty slot with a new cookie, so
    /// GetCookie does not return null.
    /// </summary>
    internal void EnsureCookieIndex(int ab)
    {
      if (ab < 0 || ab >= this.cookies.d())
        throw new ErrorTextHelper(156, "Invalid cookie index.");
      if (this.cookies.V(ab) == null)
        this.cookies.r((object) new HttpCookie(), ab);
    }

    public byte[] GetResponseBody()
    {
      return this.responseBody.k();
    }

    public string GetResponseHeaders()
    {
      return this.responseHeaderText.N();
    }

    public int GetLogLevel()
    {
      return this.logLevel;
    }

    public void SetLogLevel(int ab)
    {
      this.logLevel = ab;
    }

    /// <summary>
    /// Runs a two-step SOAP token exchange by POSTing to the current URL. The first envelope
    /// carries the first token from dwg.y, and the BinaryExchange in the reply feeds the second
    /// token, which goes out in a response envelope with the same context id str3. From the final
    /// reply it joins these with ';': the value dwg.E derives from the CipherValue, the security
    /// context token XML, its identifier, the expiry, and the whole response element. Calling it
    /// overwrites the post data and the response body.
    /// </summary>
    private string GetSpnegoSecurityData()
    {
      NtlmAuthenticator dwg = new NtlmAuthenticator(false, false, false);
      dwg.W(((HttpEventBase) this).k());
      dwg.C(true);
      XmlTokenReader ddv = new XmlTokenReader((IDisposable) null, ((HttpConnectionBase) this).o);
      ddv.E(true);
      string str1 = TextHelper.O(dwg.y("NTLM", this.user, "", this.password, "", HttpConnectionBase.v, (object) null));
      string str2 = TextHelper.O();
      string str3 = TextHelper.O();
      string s1 = "<s:Envelope xmlns:s=\"http://www.w3.org/2003/05/soap-envelope\" xmlns:a=\"http://www.w3.org/2005/08/addressing\">  <s:Header>    <a:Action s:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue</a:Action>    <a:MessageID>urn:uuid:" + str2 + "</a:MessageID>    <a:ReplyTo>      <a:Address>http://www.w3.org/2005/08/addressing/anonymous</a:Address>    </a:ReplyTo>    <a:To s:mustUnderstand=\"1\">" + this.GetUrl() + "</a:To>  </s:Header>  <s:Body>    <t:RequestSecurityToken Context=\"uuid-" + str3 + "-1\" xmlns:t=\"http://schemas.xmlsoap.org/ws/2005/02/trust\">      <t:TokenType>http://schemas.xmlsoap.org/ws/2005/02/sc/sct</t:TokenType>      <t:RequestType>http://schemas.xmlsoap.org/ws/2005/02/trust/Issue</t:RequestType>      <t:KeySize>256</t:KeySize>      <t:BinaryExchange ValueType=\"http://schemas.xmlsoap.org/ws/2005/02/trust/spnego\" EncodingType=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary\">" + str1 + "</t:BinaryExchange>    </t:RequestSecurityToken>  </s:Body></s:Envelope>";
      this.SetPostData(TextEncoding.O(s1));
      this.ExecuteAction(2);
      string s2 = TextEncoding.E(this.GetResponseBody());
      ddv.G(s2);
      ddv.MB("/Envelope/Body/RequestSecurityTokenResponse/BinaryExchange");
      byte[] bytes = TextHelper.V(ddv.sI());
      string str4 = TextHelper.O(dwg.y("NTLM", this.user, "", this.password, "", bytes, (object) null));
      string str5 = TextHelper.O();
      string s3 = "<s:Envelope xmlns:s=\"http://www.w3.org/2003/05/soap-envelope\" xmlns:a=\"http://www.w3.org/2005/08/addressing\">  <s:Header>    <a:Action s:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/02/trust/RSTR/Issue</a:Action>    <a:MessageID>urn:uuid:" + str5 + "</a:MessageID>    <a:ReplyTo>      <a:Address>http://www.w3.org/2005/08/addressing/anonymous</a:Address>    </a:ReplyTo>    <a:To s:mustUnderstand=\"1\">" + this.GetUrl() + "</a:To>  </s:Header>  <s:Body>    <t:RequestSecurityTokenResponse Context=\"uuid-" + str3 + "-1\" xmlns:t=\"http://schemas.xmlsoap.org/ws/2005/02/trust\"  xmlns:u=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd\">      <t:BinaryExchange ValueType=\"http://schemas.xmlsoap.org/ws/2005/02/trust/spnego\" EncodingType=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary\">" + str4 + "</t:BinaryExchange>    </t:RequestSecurityTokenResponse>  </s:Body></s:Envelope>";
      this.SetPostData(TextEncoding.O(s3));
      this.ExecuteAction(2);
      string s4 = TextEncoding.E(this.GetResponseBody());
      ddv.so();
      ddv.G(s4);
      bool[] flag = new bool[1]
      {
        StringHelper.C(this.urlScheme, this.HttpsScheme)
      };
      ddv.MB("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/RequestedProofToken/EncryptedKey/CipherData/CipherValue");
      byte[] ad = TextHelper.V(ddv.sI());
      string str6 = TextHelper.O(dwg.E(ad, 0, flag));
      ddv.MB("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/RequestedSecurityToken/SecurityContextToken");
      string str7 = str6 + ";" + ((XmlNode) ddv.y().O(0)).b();
      ddv.MB("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/RequestedSecurityToken/SecurityContextToken/Identifier");
      string str8 = str7 + ";" + ddv.sI();
      ddv.MB("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/Lifetime/Expires");
      string str9 = str8 + ";" + ddv.sI();
      ddv.MB("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse");
      string str10 = str9 + ";" + ((XmlNode) ddv.y().O(0)).b();
      return str10;
    }

    public void LogInfo(string ab)
    {
      this.LogSummary(ab, "Info");
    }

    public void LogSummary(string ab, string ac)
    {
      this.LogAtLevel(1, ab, ac);
    }

    private void LogVerbose(string ab, string ac)
    {
      this.LogAtLevel(3, ab, ac);
    }

    public void LogDetail(string ab, string ac)
    {
      this.LogAtLevel(2, ab, ac);
    }

    /// <summary>
    /// Drops messages above logLevel, so at level 1 only LogInfo and LogSummary messages pass.
    /// </summary>
    private void LogAtLevel(int ab, string ac, string ad)
    {
      if (ab > this.logLevel)
        return;
      this.RaiseLog(ab, ac, ad);
    }

    /// <summary>
    /// Firewall traffic is logged at level 1; formatting or event failures are swallowed so logging
    /// cannot break the tunnel exchange.
    /// </summary>
    protected override void OnFirewallResponse(byte[] ab)
    {
      base.OnFirewallResponse(ab);
      try
      {
        this.LogSummary(this.FormatBytes(ab), "FirewallResponse");
      }
      catch (Exception)
      {
      }
    }

    protected override void OnFirewallRequest(byte[] ab)
    {
      base.OnFirewallRequest(ab);
      try
      {
        this.LogSummary(this.FormatBytes(ab), "FirewallRequest");
      }
      catch (Exception)
      {
      }
    }

    /// <summary>
    /// Control bytes below 32, except CR and LF, are written as '0x' followed by TextHelper.vM's
    /// text; every other byte becomes the character with the same code.
    /// </summary>
    private string FormatBytes(byte[] ab)
    {
      TextBuilder hgD = new TextBuilder();
      for (int index = 0; index < ab.Length; ++index)
      {
        byte num = ab[index];
        if (num < 32 && !(num == 13 || num == 10))
          hgD.Be("0x" + TextHelper.vM((int) num, 1));
        else
          hgD.Be((char) num);
      }
      return hgD.ToString();
    }

    /// <summary>
    /// Reads or writes one named setting. When ab.E() is true it is a read and the value is
    /// returned; a write returns an empty string. Read-only names match only on reads, so writing
    /// one falls through to the base class. IgnoreInvalidChunkHeaders is accepted and ignored, and
    /// unknown names go to the base.
    /// </summary>
    protected internal override string GetConfiguration(ConfigReader ab)
    {
      if (ab.O("UsePlatformHTTPClient"))
      {
        if (ab.E())
          return this.GetUsePlatformClient().ToString();
        this.SetUsePlatformClient(ab.b());
      }
      else if (ab.O("HttpVersion"))
      {
        if (ab.E())
          return this.GetHttpVersion();
        this.SetHttpVersion(ab.P());
      }
      else if (ab.O("UseChunkedEncoding"))
      {
        if (ab.E())
          return this.GetUseChunkedEncoding().ToString();
        this.SetUseChunkedEncoding(ab.b());
      }
      else if (!ab.O("IgnoreInvalidChunkHeaders"))
      {
        if (ab.O("AllowHTTPCompression"))
        {
          if (ab.E())
            return this.GetAllowCompression().ToString();
          this.SetAllowCompression(ab.b());
        }
        else if (ab.O("UserAgent"))
        {
          if (ab.E())
            return this.GetUserAgent();
          this.SetUserAgent(ab.P());
        }
        else if (ab.O("Authorization"))
        {
          if (ab.E())
            return this.GetAuthorization();
          this.SetAuthorization(ab.P());
        }
        else if (ab.O("TransferredDataLimit") || ab.O("MaxTransferredData"))
        {
          // 0 removes the limit on stored response bytes.
          if (ab.E())
            return this.transferredDataLimit.ToString();
          this.transferredDataLimit = ab.Dq();
        }
        else if (ab.O("TransferredData") && ab.E())
          return TextHelper.jx(this.GetResponseBody());
        else if (ab.O("TransferredHeaders") && ab.E())
          return this.GetResponseHeaders();
        else if (ab.O("StatusLine") && ab.E())
          return this.GetStatusLine();
        else if (ab.O("TransferredRequest"))
        {
          if (ab.E())
            return this.GetTransferredRequest() ?? "";
          // Only the value 'On' enables upload buffering; any other value drops the buffer.
          this.SetUploadBuffering(TextHelper.vI(ab.N(), "On"));
        }
        else if (ab.O("SentHeaders") && ab.E())
          return this.RequestHeaderBytes == null ? "" : this.MaskSecureHeaders(TextHelper.jx(this.RequestHeaderBytes), this.secureHeaderFields);
        else if (ab.O("SecureHeaderFields"))
        {
          if (ab.E())
            return this.secureHeaderFields;
          this.secureHeaderFields = ab.N();
        }
        else if (ab.O("ReturnedContentType") && ab.E())
          return this.GetReturnedContentType();
        else if (ab.O("KeepAlive"))
        {
          if (ab.E())
            return this.GetKeepAlive().ToString();
          this.SetKeepAlive(ab.b());
        }
        else if (ab.O("ProxyAuthScheme"))
        {
          if (ab.E())
            return this.ProxySettingsInstance.C().ToString();
          this.ProxySettingsInstance.A(ab.j());
        }
        else if (ab.O("ProxyAuthorization"))
        {
          if (ab.E())
            return this.ProxySettingsInstance.N();
          this.ProxySettingsInstance.H(ab.P());
        }
        else if (ab.O("ProxyPassword"))
        {
          if (ab.E())
            return this.ProxySettingsInstance.k();
          this.ProxySettingsInstance.G(ab.P());
        }
        else if (ab.O("ProxyUser"))
        {
          if (ab.E())
            return this.ProxySettingsInstance.H();
          this.ProxySettingsInstance.M(ab.P());
        }
        else if (ab.O("ProxyServer"))
        {
          if (ab.E())
            return this.ProxySettingsInstance.V();
          this.ProxySettingsInstance.I(ab.P());
        }
        else if (ab.O("ProxyPort"))
        {
          if (ab.E())
            return this.ProxySettingsInstance.T().ToString();
          this.ProxySettingsInstance.N(ab.j());
        }
        else if (ab.O("ProxySSL"))
        {
          if (ab.E())
            return this.ProxySettingsInstance.A().ToString();
          this.ProxySettingsInstance.W(ab.j());
        }
        else if (ab.O("IfModifiedSince"))
        {
          if (ab.E())
            return this.GetIfModifiedSince();
          this.SetIfModifiedSince(ab.N());
        }
        else if (ab.O("LocalFile"))
        {
          if (ab.E())
            return this.l();
          this.l(ab.N());
        }
        else if (ab.O("MaxHTTPCookies"))
        {
          if (ab.E())
            return this.maxCookies.ToString();
          this.maxCookies = ab.j();
        }
        else if (ab.O("MaxHeaders"))
        {
          if (ab.E())
            return this.maxHeaders.ToString();
          this.maxHeaders = ab.j();
        }
        else if (ab.O("AcceptEncoding"))
        {
          if (ab.E())
            return this.acceptEncoding ?? "";
          this.acceptEncoding = ab.P();
        }
        else if (ab.O("EncodeURL"))
        {
          if (ab.E())
            return this.encodeUrl.ToString();
          this.encodeUrl = ab.b();
        }
        else if (ab.O("EncodeQueryString"))
        {
          if (ab.E())
            return this.encodeQueryString.ToString();
          this.encodeQueryString = ab.b();
        }
        else if (ab.O("EncodeRedirectLocation"))
        {
          if (ab.E())
            return this.encodeRedirectLocation.ToString();
          this.encodeRedirectLocation = ab.b();
        }
        else if (ab.O("GetOn302Redirect"))
        {
          if (ab.E())
            return this.getOn302Redirect.ToString();
          this.getOn302Redirect = ab.b();
        }
        else if (ab.O("AbsoluteURI"))
        {
          if (ab.E())
            return this.absoluteUri.ToString();
          this.absoluteUri = ab.b();
        }
        else if (ab.O("AuthenticateAfterHeader"))
        {
          if (ab.E())
            return this.authenticateAfterHeader.ToString();
          this.authenticateAfterHeader = ab.b();
        }
        else if (ab.O("Append"))
        {
          if (ab.E())
            return this.appendToLocalFile.ToString();
          this.appendToLocalFile = ab.b();
        }
        else if (ab.O("PostDataAfterNegotiate"))
        {
          if (ab.E())
            return this.postDataAfterNegotiate.ToString();
          this.postDataAfterNegotiate = ab.b();
        }
        else if (ab.O("DontClearCookiesOnUrlChange"))
        {
          if (ab.E())
            return this.keepCookiesOnUrlChange.ToString();
          this.keepCookiesOnUrlChange = ab.b();
        }
        else if (ab.O("FollowRedirects"))
        {
          if (ab.E())
            return this.GetFollowRedirects().ToString();
          this.SetFollowRedirects(ab.j());
        }
        else if (ab.O("MaxRedirectAttempts"))
        {
          if (ab.E())
            return this.maxRedirectAttempts.ToString();
          this.maxRedirectAttempts = ab.j();
        }
        else if (ab.O("HttpCookies"))
        {
          if (ab.E())
            return this.httpCookies ?? "";
          this.httpCookies = ab.P();
        }
        else if (ab.O("BytesTransferred") && ab.E())
          return this.bytesTransferred.ToString();
        else if (ab.O("ChunkSize"))
        {
          // ChunkSize sets both the HTTP/1 chunk buffer size and the HTTP/2 frame buffer.
          if (ab.E())
            return this.chunkSize.ToString();
          this.chunkSize = ab.j();
          this.http2Session.F().V(this.chunkSize);
        }
        else if (ab.O("AllowIdenticalRedirectURL"))
        {
          if (ab.E())
            return this.allowIdenticalRedirectUrl.ToString();
          this.allowIdenticalRedirectUrl = ab.b();
        }
        else if (ab.O("ProxyAuthenticateAfterHeader"))
        {
          if (ab.E())
            return this.proxyAuthenticateAfterHeader.ToString();
          this.proxyAuthenticateAfterHeader = ab.b();
        }
        else if (ab.O("SpnegoSecurityData") && ab.E())
          return this.GetSpnegoSecurityData();
        else if (ab.O("OtherHeaders"))
        {
          if (ab.E())
            return this.GetOtherHeaders() ?? "";
          this.SetOtherHeaders(ab.P());
        }
        else if (ab.O("KerberosToken") && !ab.E())
        {
          // A Kerberos token is sent as 'Negotiate <token>' under scheme 2.
          this.SetAuthScheme(2);
          this.SetAuthorization("Negotiate " + ab.N());
        }
        else if (ab.O("NegotiatedHTTPVersion") && ab.E())
          return this.negotiatedHttpVersion;
        else if (ab.O("LogLevel"))
        {
          if (ab.E())
            return this.GetLogLevel().ToString();
          this.SetLogLevel(ab.j());
        }
        else if (ab.O("AllowNTLMFallback"))
        {
          if (ab.E())
            return this.allowNtlmFallback.ToString();
          this.allowNtlmFallback = ab.b();
          // AllowNTLMFallback also sets AuthenticateAfterHeader to the same value.
          this.SetAuthenticateAfterHeader(this.allowNtlmFallback);
        }
        else if (ab.O("AllowHTTPFallback"))
        {
          if (ab.E())
            return this.allowHttpFallback.ToString();
          this.allowHttpFallback = ab.b();
        }
        else
          return base.GetConfiguration(ab);
      }
      return "";
    }

    public override void RaiseStatus(int ab, string ac)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.B(ab, ac);
    }

    public override void RaiseSsl(string ab, int ac, string ad, string ae)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.K(ab, ac, ad);
    }

    public override void RaiseResponseEvent(int ab, string ac)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.w(ab, ac);
    }

    public override void RaiseHeaderComplete(int ab)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.D(ab);
    }

    public override void RaiseTransfer(int ab, long ac, byte[] ad)
    {
      // The third argument is the value U[ab].y derives from the running count.
      this.RaiseTransferPart(ab, ac, base.U[ab].y(ac), ad);
    }

    public void RaiseTransferPart(int ab, long ac, int ad, byte[] ae)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.c(ab, ac, ad, ae);
    }

    /// <summary>
    /// Data passing here is also copied into UploadBuffer when that buffer is enabled.
    /// </summary>
    public override void RaiseData(int ab, byte[] ac)
    {
      if (this.UploadBuffer != null)
        this.UploadBuffer.E(ac, 0, ac.Length);
      base.RaiseData(ab, ac);
    }

    public override void RaiseEndTransfer(int ab)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.q(ab);
    }

    public override void RaiseTransferLine(int ab, string ac)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.i(ab, ac);
    }

    /// <summary>
    /// An empty name marks a continuation line, which is appended to the last header through G.
    /// maxHeaders -1 means no limit. At the limit new headers are dropped, though a continuation is
    /// still appended when the count equals the limit. The header event fires either way.
    /// </summary>
    public void AddHeader(string ab, string ac)
    {
      if (ab.Length == 0 && (this.maxHeaders == -1 || this.RequestHeaders.d() <= this.maxHeaders))
        ((HttpHeader) this.RequestHeaders.T()).G(ac);
      else if (this.maxHeaders == -1 || this.RequestHeaders.d() < this.maxHeaders)
        this.RequestHeaders.x((object) new HttpHeader(ab, ac));
      this.RaiseHeaderEvent(ab, ac);
    }

    public void RaiseHeaderEvent(string ab, string ac)
    {
      // No header or cookie events fire while an error is pending in base.m.
      if (this.eventSink == null || base.m != null)
        return;
      this.eventSink.L(ab, ac);
    }

    public void RaiseStatusLine(string ab, int ac, string ad)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.a(ab, ac, ad);
    }

    public void RaiseLog(int ab, string ac, string ad)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.v(ab, ac, ad);
    }

    /// <summary>
    /// A cookie equal to a stored one replaces it in place, and a new one is added only while the
    /// count is below maxCookies. The cookie event fires even when the cookie was not stored.
    /// </summary>
    public void AddCookie(HttpCookie ab)
    {
      int index = this.FindCookie(ab);
      if (index != -1)
        this.cookies.r((object) ab, index);
      else if (this.maxCookies == -1 || this.cookies.d() < this.maxCookies)
        this.cookies.x((object) ab);
      this.RaiseCookieEvent(ab.y(), ab.E(), ab.H(), ab.G(), ab.T(), ab.P());
    }

    public void RaiseCookieEvent(string ab, string ac, string ad, string ae, string ah, bool ai)
    {
      if (this.eventSink == null || base.m != null)
        return;
      this.eventSink.X(ab, ac, ad, ae, ah, ai);
    }

    /// <summary>
    /// ac[0] starts true in PrepareRedirect, and the handler may set it false to stop the redirect.
    /// Without a sink the redirect proceeds.
    /// </summary>
    public void RaiseRedirect(string ab, bool[] ac)
    {
      if (this.eventSink == null)
        return;
      this.eventSink.t(ab, ac);
    }
  }
}
