/*
 * Sends one HTTP request per call over a client connection taken from a shared pool, or, when the
 * request names a replay file, checks the outgoing request against a recorded entry and plays back
 * the recorded response instead. Execute calls SendRequest. In live mode, SendRequest sets up the
 * connection, then sets the URL, headers, method and body, then calls the send method that matches
 * the request method. Connection callbacks arrive through ConnectionEventForwarder, and the Handle
 * methods pass them to whichever listener is set, then update status, headers, cookies, logs and
 * pending errors. ProcessCompletion can also write each exchange into a recording as a new replay
 * entry. The statics nextDataIndex and lastReplayFile are shared by every handler in the process,
 * and Execute releases the connection in a finally block whether the send succeeds or fails.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace ODataProvider {
  internal class HttpRequestHandler  {
    /// <summary>
    /// Delimiter written between multipart parts. The same text, without the leading dashes, is
    /// repeated literally in the Content-Type strings that BuildPostBody and BuildUploadBody set,
    /// so the two must change together.
    /// </summary>
    private static byte[] MultipartBoundary = Encoding.ASCII.GetBytes("--####EvdeFen.IHttpService.Boundary.EvdeFen.IHttpService####");
    /// <summary>
    /// Source of request ids for every handler. It is read and advanced only inside the lock in
    /// NextRequestId.
    /// </summary>
    private static int requestCounter = 0;
    private static object counterLock = new object();

    // The index of the next recorded request to replay.
    private static int nextDataIndex = 0;
    /// <summary>
    /// Replay file used by the previous request in any handler. ConfigureCharset compares against
    /// it and restarts nextDataIndex when the file changes.
    /// </summary>
    private static String lastReplayFile = "";
    /// <summary>
    /// Built once, the first time any handler configures logging with a verbosity above -1, and
    /// kept for the life of the process.
    /// </summary>
    private static byte[] redactedNotice = null;

    // The pooled connection currently in use.
    private PooledConnection pooledConnection = null;
    /// <summary>
    /// Client taken from pooledConnection. A null value tells EnsureConnection to allocate and
    /// configure a new one, and ReleaseConnection sets it back to null after each Execute.
    /// </summary>
    private Connection connection = null;

    /// <summary>
    /// Text of the last failure. It is set by ProcessCompletion from the error handler, by the
    /// replay path from a non-2xx status, and by HandleFailure just before it throws.
    /// </summary>
    private string errorMessage;
    /// <summary>
    /// Encoding used to turn postData and form fields into bytes and to decode response bytes for
    /// logs and recordings. It is taken from the request during connection setup.
    /// </summary>
    private String charset = "utf-8";

    /// <summary>
    /// Single callback object for this handler. It is handed to the pooled connection, and it
    /// forwards each connection event to the matching Handle method.
    /// </summary>
    private ConnectionEventForwarder eventForwarder = null;
    /// <summary>
    /// Text body. SendRequest encodes it with charset only when postBytes is null.
    /// </summary>
    private string postData = null;
    /// <summary>
    /// Binary body. When it is not null, SendRequest sends it in place of postData.
    /// </summary>
    private byte[] postBytes = null;
    /// <summary>
    /// When true, request bytes written to the log first pass through Redact. It is set at the end
    /// of ConfigureSsl.
    /// </summary>
    private bool redactLogs = false;

    /// <summary>
    /// Raw bytes that BuildUploadBody appends after the form-field parts. The empty array means
    /// nothing is appended.
    /// </summary>
    private byte[] uploadBytes = new byte[0];
    /// <summary>
    /// Form fields keyed by name. Values are either strings or byte arrays, and the encoders branch
    /// on that type.
    /// </summary>
    private NameValueStore formFields = new NameValueStore();

    /// <summary>
    /// Names handed to Redact. The list is refreshed from the request each time logging is
    /// configured.
    /// </summary>
    private ValueList<string> redactedNames = null;
    /// <summary>
    /// Three-state flags: null means the request did not say, and only an explicit true hides the
    /// data from logs and recordings.
    /// </summary>
    private bool? hideRequestData = null;
    private bool? hideResponseData = null;
    /// <summary>
    /// Fixed for the life of the handler, so every Execute on the same instance logs under the same
    /// request id.
    /// </summary>
    private string requestId = null;
    /// <summary>
    /// Optional connection tag that prefixes log lines. It is set only when logging is enabled.
    /// </summary>
    private string connectionId = null;
    /// <summary>
    /// Created only when verbosity is 3 or more. Every use of requestLog and responseLog is behind
    /// a verbosity check, because the buffers are null below that level.
    /// </summary>
    private ResponseLogBuffer requestLog = null;
    private ResponseLogBuffer responseLog = null;
    /// <summary>
    /// Decides whether AllocateConnection insists on a pool key. It also goes to the pool lookup.
    /// </summary>
    private bool usePool = false;
    /// <summary>
    /// Set listener. Only one of headerSink and secondaryListener is set at a time, and Execute
    /// clears both when it finishes.
    /// </summary>
    private IHeaderSink headerSink = null;
    private ISecondaryListener secondaryListener = null;
    private HttpRequest request = null;
    private string statusText = "";
    private string httpVersion = "1.1";
    private int statusCode = 0;

    // The cookies received from the server.
    private NameValueStore cookies = new NameValueStore();

    // The response headers received from the server.
    private NameValueStore responseHeaders = new NameValueStore();
    /// <summary>
    /// Gates listener notification only. HandleResponseStatus turns it off during early 401 rounds,
    /// but logging, recording and error detection still run.
    /// </summary>
    private bool fireEvents = true;
    /// <summary>
    /// Last byte array received by HandleResponseStored.
    /// </summary>
    private byte[] storedBytes = null;
    private String responseContentType = "";
    private String responseText = "";
    /// <summary>
    /// True once a ResponseHandler has been built for a status of 400 or more. After that,
    /// ProcessData and ProcessCompletion consult the handler.
    /// </summary>
    private bool hasErrorHandler = false;
    /// <summary>
    /// Exception waiting to be thrown after the send returns. The first one found wins, because
    /// later sources are used only while it is still null.
    /// </summary>
    private FilterRule pendingError = null;
    /// <summary>
    /// Built in ProcessStage for error statuses. It supplies both pendingError and the final
    /// errorMessage text.
    /// </summary>
    private ResponseHandler errorHandler = null;
    /// <summary>
    /// Marks that stage-0 processing ran, so the failure path in SendRequest does not log the
    /// request line a second time.
    /// </summary>
    private bool requestLogged;
    /// <summary>
    /// Chooses how ReleaseConnection returns the connection to the pool. It is cleared at the start
    /// of each Execute and set on ConnectionRefusedException.
    /// </summary>
    private bool discardConnection;

    // The number of authentication attempts for the current request.
    private int authAttempts = 0;

    /**
     * Creates an http connection.
     */
    public HttpRequestHandler(HttpRequest httpRequest) : this(httpRequest, httpRequest.pM()) {
    }


    /**
     * Creates an http connection.
     */
    public HttpRequestHandler(HttpRequest httpRequest, bool pooled) {
      // The forwarder keeps a reference back to this handler, so every connection event received
      // later lands in this instance's state.
      eventForwarder = new ConnectionEventForwarder(this);

      request = httpRequest;
      usePool = pooled;

      // The id is drawn once, at construction. For example, the first handler in a process gets
      // "0" and the next gets "1".
      requestId = NextRequestId();
    }

    /**
     * dispose of the connection.
     */
    public void Abort() {
      // Outside an Execute call the connection is always null, because Execute releases it in its
      // finally block, so Abort only has an effect while a request is in flight.
      if (connection != null) {
              connection.C();
      }
    }

    /**
     * Executes a get.
     */
    public void ExecuteGet() {
      // Method names are matched case-insensitively in SendRequest, so "get" and "GET" take the
      // same path.
      Execute("get");
    }

    /// <summary>The request this handler sends.</summary>
    internal HttpRequest GetRequest() { return request; }

    /// <summary>
    /// Any string is accepted. SendRequest sets a method and body only for get, post, put, patch,
    /// delete and upload. "head" has its own send call, and any other name falls through to the
    /// default send call without setting a method.
    /// </summary>
    public void ExecuteMethod(string method) {
      Execute(method);
    }

    /// <summary>
    /// String values are URL-encoded in form bodies and written as-is inside multipart parts.
    /// </summary>
    public void AddFormField(string name, string value) {
      formFields.s(name, value);
    }

    /// <summary>
    /// Byte values are base64-encoded in both form bodies and multipart parts. A multipart part
    /// also gets a Content-Transfer-Encoding header.
    /// </summary>
    public void AddFormFieldBytes(string name, byte[] value) {
      formFields.s(name, value);
    }

    /**
     * Closes the connection.
     */
    public void Reset() {
      // The listeners are dropped before the release, so events raised while the connection goes
      // back to the pool are not forwarded.
      headerSink = null;
      secondaryListener = null;
      connection = null;
      ReleaseConnection();
    }

    /**
     * Gets the cookies received during the last request.
     */
    public NameValueStore GetCookies() { return cookies; }

    /**
     * Returns the response headers received from the server.
     */
    public NameValueStore GetResponseHeaders() { return responseHeaders; }

    public string GetResponseContentType() { return responseContentType; }


    public string GetResponseText() { return responseText; }

    /**
     * Gets the Content-Type response header from the last request.
     */
    public string GetContentTypeHeader() {
      // HandleHeader stores header names in lowercase, so the lookup uses the lowercase name. A
      // value that is not a string, or a missing header, returns null.
      object value = responseHeaders.r("content-type");
      if (value is string) {
        return (string)value;
      } else {
        return null;
      }
    }

    /**
     * Gets the HTTP status string from the last request.
     */
    public string GetStatusLine() {
      // Example: version "1.1", code 404 and text "Not Found" give "HTTP/1.1 404 Not Found".
      // Before any response has arrived, the result is "HTTP/1.1 0 ".
      int code = 999;
      CamlStringBuilder line = new CamlStringBuilder();
      line.vQ("HTTP/");
      line.vQ(httpVersion);
      line.vQ(" ");
      code = statusCode;
      line.vQ(code);
      line.vQ(" ");
      line.vQ(statusText);

      return line.ToString();
    }

    /**
     * Gets the HTTP response code from the last request.
     */
    public int GetStatusCode() {
      int code = statusCode;
      return code;
    }

    /**
     * Returns the data POST'ed during the last request as a string.
     */
    public string GetRequestBody() {
      string body;
      // A non-empty postData takes priority. With no form fields, postData is returned even when
      // it is null or empty. Otherwise the fields are URL-encoded, for example fields a=1 and b=2
      // give "a=1&b=2".
      if ((postData != null && !postData.Equals("")) || (formFields.e() <= 0)) {
        body = postData;
      } else {
        body = EncodeFormFields(formFields);
      }
      return body;
    }

    /**
     * SetData sets the user data that is used to send in the body of the request.
     */
    public void SetRequestBody(string data) {
      postData = data;
      if (!StringHelper.IsNullOrEmpty(data) && data.StartsWith("file://")) {
          try {
            SetRequestBodyBytes(StringHelper.V(new FileSource(TextHelper.Substring(data, "file://".Length))));
          }
          catch (Exception ex) {
              throw new ClientException(ex);
          }
          finally {
            // Runs on success and on failure, so after a file body postData is always "" and the
            // bytes, if any were loaded, are what gets sent.
            postData = "";
          }
      }
    }

    /**
     * SetBinaryData sets the user data that is used to send in the body of the request.
     */
    public void SetRequestBodyBytes(byte[] data) {
      // The array is kept by reference, and it replaces any postData when the request is built.
      postBytes = data;
    }

    /**
     * Sets the listener used to monitor and log operations in the client.
     */
    public void SetListener(IHeaderSink listener) {
      // Setting this listener clears the secondary one. Status, stage, data, completion and
      // stored-response events cast it to IBodySink, so a listener passed here needs to implement
      // both interfaces.
      headerSink = listener;
      secondaryListener = null;
    }

    /**
     * Sets the secondary listener used to monitor and log operations in the client.
     */
    public void SetSecondaryListener(ISecondaryListener listener) {
      // Setting the secondary listener clears headerSink. AllocateConnection also adds a "-en"
      // suffix to the pool key while this listener is set.
      headerSink = null;
      secondaryListener = listener;
    }

    /// <summary>
    /// Static, so resetting the index restarts replay from the first entry for every handler, not
    /// only this one.
    /// </summary>
    public static void ResetNextDataIndex() {
      nextDataIndex = 0;
    }

    /// <summary>
    /// Scheme names are matched case-insensitively: basic, digest, none, ntlm and negotiate map to
    /// 0, 1, 3, 4 and 5. An unknown or empty name leaves the connection unchanged.
    /// </summary>
    void ConfigureAuthentication(HttpRequest req)
    {
      if (!StringHelper.IsNullOrEmpty(req.O())) {
        if (StringHelper.EqualsIgnoreCase(req.O(), "basic")) {
          connection.I(0);
        }
        else if (StringHelper.EqualsIgnoreCase(req.O(), "digest")) {
          connection.I(1);
        }
        else if (StringHelper.EqualsIgnoreCase(req.O(), "none")) {
          connection.I(3);
        }
        else if (StringHelper.EqualsIgnoreCase(req.O(), "ntlm")) {
          connection.I(4);
        }
        else if (StringHelper.EqualsIgnoreCase(req.O(), "negotiate")) {
          connection.I(5);

          // The KDC and realm settings are sent only for the negotiate scheme, and they are
          // unquoted.
          if (!StringHelper.IsNullOrEmpty(req.Mx())) connection.xn("KerberosKDC=" + req.Mx());
          if (!StringHelper.IsNullOrEmpty(req.Mv())) connection.xn("KerberosRealm=" + req.Mv());
        }
      }

      // The SPN, token and keytab settings are sent whenever they are non-empty, whatever the
      // scheme, and each value is wrapped in double quotes.
      if (!StringHelper.IsNullOrEmpty(req.Mi())) connection.xn("KerberosSPN=\"" + req.Mi() + "\"");
      if (!StringHelper.IsNullOrEmpty(req.MR())) connection.xn("KerberosToken=\"" + req.MR() + "\"");
      if (!StringHelper.IsNullOrEmpty(req.MK())) connection.xn("KerberosKeytabFile=\"" + req.MK() + "\"");

      if (!StringHelper.IsNullOrEmpty(req.ez())) connection.xS(req.ez());
      if (!StringHelper.IsNullOrEmpty(req.ef())) connection.z(req.ef());
    }

    /// <summary>
    /// A verbosity of -1 or below skips everything except taking the redaction list, so no log
    /// buffers are created and connectionId stays as it was.
    /// </summary>
    void ConfigureLogging(HttpRequest req) {
        redactedNames = req.ej();

        // The connection's level is converted from the provider's level, for example verbosity 3
        // becomes 2 through ToClientLogLevel.
        if (req.GetVerbosity() > -1) {
            connectionId = req.i();
            connection.xn("LogLevel=" + ToClientLogLevel(req.GetVerbosity()));
            if (redactedNotice == null)
              redactedNotice = StringHelper.ToUtf8Bytes("Request may contain sensitive data and has been redacted.");

            hideRequestData = req.MD();
            hideResponseData = req.MS();

            // Prefixes are built once per setup. With connectionId "7" and requestId "12", the
            // request prefix is "[Connection: 7]\t[Request: 12] " and the response prefix uses
            // "[Response: 12] ".
            if (req.GetVerbosity() >= 3) {
                requestLog = new ResponseLogBuffer();
                responseLog = new ResponseLogBuffer();

                // The request log is written as hex when the request body type or its
                // Content-encoding header is gzip, compress or deflate. The response log keeps its
                // default and is always written as text.
                requestLog.ContentEncoding = IsCompressed(req.T()) || IsCompressed(req.lb("Content-encoding")) ? "BinaryHex" : null;
                var prefixBuilder = new CamlStringBuilder();
                if (!StringHelper.IsNullOrEmpty(connectionId)) {
                    prefixBuilder.vQ("[Connection: ").vQ(connectionId).vQ("]\t");
                }
                string prefix = prefixBuilder.ToString();

                var requestPrefix = new CamlStringBuilder();
                requestPrefix.vQ(prefix).vQ("[Request: ").vQ(requestId).vQ("] ");
                requestLog.Content = StringHelper.ToUtf8Bytes(requestPrefix.ToString());

                var responsePrefix = new CamlStringBuilder();
                responsePrefix.vQ(prefix).vQ("[Response: ").vQ(requestId).vQ("] ");
                responseLog.Content = StringHelper.ToUtf8Bytes(responsePrefix.ToString());
            }
        }
    }

    /// <summary>
    /// Every setting string in the list is passed to the connection in order. A setting later in
    /// the list is applied after an earlier one.
    /// </summary>
    void ApplyConnectionSettings(HttpRequest req) {
        if (req.c() != null) {
            foreach (string setting in req.c()) {
                connection.xn(setting);
            }
        }

        // When the list contains the platform-client setting, a KeepAlive=True setting is added
        // after all user settings.
        if (req.c() != null && req.c().Contains("UsePlatformHTTPClient=true")) {
            connection.xn("KeepAlive=True");
        }
    }

    /**
     * Releases the connection.
     */
    private void ReleaseConnection() {
        // Does nothing when no pooled connection is held. Otherwise discardConnection selects
        // pool.d or pool.G, and both references are then cleared so the next Execute sets up
        // afresh.
        if (pooledConnection != null) {
            ConnectionPool pool = ConnectionPool.r();
            if (discardConnection)
            {
                pool.d(pooledConnection);
            } else {
                pool.G(pooledConnection);
            }
            connection = null;
            pooledConnection = null;
        }
    }

  /// <summary>
  /// A missing auto-detect value counts as "false", and any other value is lowercased, so "TRUE"
  /// and "true" behave the same.
  /// </summary>
  void ConfigureProxy(HttpRequest req) {
      string autoDetect = req.eM();

      if (StringHelper.IsNullOrEmpty(autoDetect)) {
          autoDetect = "false";
      }
      else {
          autoDetect = autoDetect.ToLower();
      }

      // Explicit proxy settings are applied only when a server value is present and auto-detect is
      // not "true". Auto-detect wins over an explicit server.
      if (!StringHelper.IsNullOrEmpty(req.eA())      &&
          !autoDetect.Equals("true")) {
        connection.k(req.eA(), req.eb());

        // Scheme names basic, digest, proprietary, none, ntlm and negotiate map to 0 to 5. Any
        // other name leaves the scheme unset.
        if (!StringHelper.IsNullOrEmpty(req.ee()))
        {
          if (StringHelper.EqualsIgnoreCase(req.ee(), "basic")) {
            connection.xx(0);
          }
          else if (StringHelper.EqualsIgnoreCase(req.ee(), "digest")) {
            connection.xx(1);
          }
          else if (StringHelper.EqualsIgnoreCase(req.ee(), "proprietary")) {
            connection.xx(2);
          }
          else if (StringHelper.EqualsIgnoreCase(req.ee(), "none")) {
            connection.xx(3);
          }
          else if (StringHelper.EqualsIgnoreCase(req.ee(), "ntlm")) {
            connection.xx(4);
          }
          else if (StringHelper.EqualsIgnoreCase(req.ee(), "negotiate")) {
            connection.xx(5);
          }
        }

        if (!StringHelper.IsNullOrEmpty(req.eQ())) connection.xA(req.eQ());
        if (!StringHelper.IsNullOrEmpty(req.eO())) connection.xE(req.eO());

        if (!StringHelper.IsNullOrEmpty(req.ep())) connection.xn("ProxyAuthorization=" + req.ep());
        // Mode names auto, always, never and tunnel map to 0 to 3. Any other value leaves the mode
        // unchanged.
        if (StringHelper.EqualsIgnoreCase(req.ew(), "auto")) {
          connection.xL(0);
        }
        else if (StringHelper.EqualsIgnoreCase(req.ew(), "always")) {
          connection.xL(1);
        }
        else if (StringHelper.EqualsIgnoreCase(req.ew(), "never")) {
          connection.xL(2);
        }
        else if (StringHelper.EqualsIgnoreCase(req.ew(), "tunnel")) {
          connection.xL(3);
        }

        if (!StringHelper.IsNullOrEmpty(req.eG())) connection.xn("ProxyExceptionsList=" + req.eG());
      }

    // Auto-detection also turns off proxy read errors. It is checked separately, so it runs even
    // when no server value was given.
    if (autoDetect.Equals("true")) {
      connection.xn("RaiseProxyReadErrors=false");
      connection.xg(true);
    }
  }


    /// <summary>
    /// Nothing is configured unless req.Mb() is non-empty. The Mw and MG pair is applied only when
    /// Mw is non-empty.
    /// </summary>
    void ConfigureFirewall(HttpRequest req) {
        if (!StringHelper.IsNullOrEmpty(req.Mb())) {
            connection.a();
            connection.v(req.Mb());
            connection.aan(req.MO());
            if (!StringHelper.IsNullOrEmpty(req.Mw())) {
                connection.n(req.Mw());
                connection.J(req.MG());
            }
            // Type names none, tunnel, socks4 and socks5 map to 0 to 3, compared
            // case-insensitively. Any other value leaves the type untouched.
            if (StringHelper.EqualsIgnoreCase( req.MA(), "none")) {
              connection.D(0);
            }
            else if (StringHelper.EqualsIgnoreCase( req.MA(), "tunnel")) {
              connection.D(1);
            }
            else if (StringHelper.EqualsIgnoreCase( req.MA(), "socks4")) {
              connection.D(2);
            }
            else if (StringHelper.EqualsIgnoreCase( req.MA(), "socks5")) {
              connection.D(3);
            }
        }
    }

    /// <summary>
    /// Besides the charset, this tracks the replay file. Naming a different file than the previous
    /// request restarts the static replay index at 0, while the same file continues from where the
    /// last request stopped.
    /// </summary>
    void ConfigureCharset(HttpRequest req) {
        if (!StringHelper.IsNullOrEmpty(req.Mn())) {
            if (!req.Mn().Equals(lastReplayFile)) {
                ResetNextDataIndex();
            }
            lastReplayFile = req.Mn();
        }

        charset = req.h();
    }



  /// <summary>
  /// Order of work: pass MT through, install a client certificate if a store is named, then handle
  /// a server certificate value. Only a bad client certificate type throws, and the
  /// server-certificate steps log failures at level 4 and carry on.
  /// </summary>
  void ConfigureSsl(HttpRequest req) {
        if (req.MT() != null) {
            connection.y(req.MT());
        }

        if (!StringHelper.IsNullOrEmpty(req.ei())) {
            // An unrecognised type parses to -1, and that raises ClientException quoting the bad
            // value. The password defaults to "" and the subject defaults to "*".
            int certType = StringHelper.WY(req.eR());
            string certStore = req.ei();
            string certPassword = StringHelper.IsNullOrEmpty(req.ev()) ? "" : req.ev();
            string certSubject = StringHelper.IsNullOrEmpty(req.ex()) ? "*" : req.ex();
            if (certType == -1) {
                throw new ClientException("The SSLClientCertType value '" + req.eR() + "' is invalid.");
            }
            connection.n(certType, certStore, certPassword, certSubject);
        }

        // The server certificate value is tried as a file first, when StringHelper.j accepts it.
        // If that is not attempted or it fails, the value is passed through StringHelper.F with
        // type 9.
        if (!StringHelper.IsNullOrEmpty(req.ec())) {
            bool loaded = false;
            if (StringHelper.j(req.ec())) {
                try {
                    connection.xI(req.ec());
                    loaded = true;
                } catch (Exception ex) {
                    if (!StringHelper.IsNullOrEmpty(request.GetLogFile())) {
                      Logger.V(request.GetLogFile()).a(4, "SSLServerCert File: " + StringHelper.GetMessage(ex));
                    }
                }
            }

            if (!loaded) {
              try {
                  connection.E(9, StringHelper.F(req.ec(), false), "", "*");
              } catch (Exception ex) {
                  if (!StringHelper.IsNullOrEmpty(request.GetLogFile())) {
                    Logger.V(request.GetLogFile()).a(4, "SSLServerCert Encoded: " + StringHelper.GetMessage(ex));
                  }
              }
            }

            // The same converted value is always also sent as the SSLServerCACerts setting,
            // whichever loading branch succeeded.
            try {
                connection.xn("SSLServerCACerts=" +  StringHelper.F(req.ec(), false));
            }
            catch (Exception ex) {
                if (!StringHelper.IsNullOrEmpty(request.GetLogFile())) {
                    Logger.V(request.GetLogFile()).a(4, "SSLServerCACert: " + StringHelper.GetMessage(ex));
                }
            }
        }
        // Set last, so an invalid client certificate type, which throws earlier, leaves redactLogs
        // at its previous value.
        redactLogs = req.Mf();
    }

    /**
     * Allocates a connection from the HTTP client pool.
     */
    private PooledConnection AllocateConnection(HttpRequest req) {
        // The pool key combines the URL, req.K(), the certificate store and the subject through
        // ConnectionPool.q, so requests that differ in any of these get different keys.
        string poolKey = req.K();
        string certStore = req.ei();
        string certSubject = req.ex();
        string key = ConnectionPool.q(req.eY(), poolKey, certStore, certSubject);

        // Pooled use requires a non-empty req.K(). Without one, a CompileException with code "500"
        // is thrown before the pool is touched.
        if (usePool && StringHelper.IsNullOrEmpty(poolKey)) {
          throw new CompileException("500", "Unable to retrieve a connection from the pool. The connection pool key is not set.");
        }

        // The suffix gives connections used with a secondary listener a distinct key, for example
        // "abc" becomes "abc-en".
        if (usePool && secondaryListener != null) {
            key = key + "-en";
        }

        return ConnectionPool.r().G(key, usePool);
    }

    /// <summary>
    /// Runs before the SSL, authentication, logging and proxy steps, so anything they set later
    /// overrides these defaults. For example, the 60 timeout is replaced in SetupConnection and
    /// f(1) is replaced in SendRequest.
    /// </summary>
    void ApplyDefaults(HttpRequest req) {
        connection.xQ(0);
        connection.xn("FireTransferForProxyAuthErrors=true");
        connection.xn("SynchronizeEvents=false");

        connection.xn("InBufferSize=" + req.eL());

        // always include all certs in cert chain
        connection.xn("SSLIncludeCertChain=True");
        connection.xn("SeparateHTTPErrors=True");

        // When req.pf() is empty, a built-in user agent is sent. Otherwise the request's value is
        // sent unchanged.
        if (StringHelper.IsNullOrEmpty(req.pf())) {
        	connection.xn("UserAgent=EvdeFen Data Provider Engine - www.evdefen.example - Accepts: gzip");
        }
        else {
        	connection.xn("UserAgent=" + req.pf());
        }

        connection.xn("HTTPVersion=1.1");

        // RETRIEVE DATA
        connection.A(true);
        connection.f(1);

        // INITIAL CONNECT TIMEOUT
        connection.xH(60);

        // make it fall back to platform if ntlm is sent and not supported on our side
        connection.xn("AllowNTLMFallback=True");

        // need to set this so we don't buffer the full response when using lowmem
        connection.xn("ReduceMemoryAllocation=" + (secondaryListener != null));
    }

    /**
     * Allocates an http connect from the http pool and sets overridden params.
     */
    void SetupConnection(HttpRequest req) {
        // pooledConnection is assigned before any step that can fail, so Execute's finally still
        // returns it to the pool when configuration throws.
        try {
            pooledConnection = AllocateConnection(req);
            connection = pooledConnection.a(eventForwarder);

            ApplyDefaults(req);
            ConfigureSsl(req);
            ConfigureAuthentication(req);
            ConfigureLogging(req);
            ConfigureCharset(req);

            // Overrides the fixed 60 set in ApplyDefaults with the request's own value.
            connection.xH(req.eT());

            // Proxy, firewall and extra settings are applied only when pooledConnection.i() is
            // false. The other settings above are reapplied on every setup.
            if (!pooledConnection.i()) {
                ConfigureProxy(req);
                ConfigureFirewall(req);
                ApplyConnectionSettings(req);
            }

        } catch (Exception ex) {
            // Every setup failure, including ClientException from the certificate type check, is
            // rewrapped as a ClientException that carries only the message.
            throw new ClientException(StringHelper.GetMessage(ex));
        }
    }

    /**
     * Does everything to setup a new connection.
     */
    void EnsureConnection() {
        // The charset and hide flags are read before setup and written back afterwards only when
        // they are non-empty or non-null.
        if (connection == null) {
            string configuredCharset = request.h();
            bool? hideRequest = request.MD();
            bool? hideResponse = request.MS();
            SetupConnection(request);
            if (!StringHelper.IsNullOrEmpty(configuredCharset)) charset = configuredCharset;
            if (hideRequest != null) hideRequestData = hideRequest.Value;
            if (hideResponse != null) hideResponseData = hideResponse.Value;
        }
    }

    /// <summary>
    /// start and end bracket only SendRequest. A failure skips the timing log but still runs the
    /// finally block.
    /// </summary>
    void Execute(String method) {
        try
            {
                long start = ArrayHelper.CurrentTimeMillis();
                discardConnection = false; // reset indicator that we want to close the connection when returning to pool
                SendRequest(method);

                long end = ArrayHelper.CurrentTimeMillis();

                /*
                    * Log info at level 2: connection, request, and timing
                    */
                if (!StringHelper.IsNullOrEmpty(request.GetLogFile())) {
                    // Example at level 2: "[Response: 12] Request completed in 85 ms." It carries
                    // a connection prefix when connectionId is set.
                    if (!StringHelper.IsNullOrEmpty(connectionId)) {
                        Logger.V(request.GetLogFile()).a(2, "[Connection: {0}]\t[Response: {1}] Request completed in {2} ms.", connectionId, requestId, "" + (end - start));
                    }
                    else {
                        Logger.V(request.GetLogFile()).a(2, "[Response: {0}] Request completed in {1} ms.", requestId, "" + (end - start));
                    }
                }
            }
        finally
        {
            // Listeners are cleared after every call, so a caller must set them again before the
            // next Execute if it still wants events.
            headerSink = null;
            secondaryListener = null;
            ReleaseConnection();
        }
    }

    /// <summary>
    /// A non-empty replay file switches to the validation path. The live path below is used
    /// otherwise.
    /// </summary>
    void SendRequest(String method) {
        if (!StringHelper.IsNullOrEmpty(request.Mn())) {
            string replayFile = request.Mn();
            SetupConnection(request);

            // In replay mode an upload is validated as a POST, and the multipart body is stored in
            // postBytes so the body comparison sees it.
            if (TextHelper.EqualsIgnoreCase(method, "upload")) {
              method = "POST";
              SetRequestBodyBytes(BuildUploadBody());
            }
            // Cleared so a request line logged at stage 0 of this call is not logged again by the
            // failure path.
            requestLogged = false;
            ReplayRequest(method, replayFile);
            // A FilterRule chosen during replay, by status list or error handler, is thrown as it
            // is, before any generic status error.
            if (pendingError != null) {
                throw pendingError;
            }
            // With no earlier error, any positive status that is neither 2xx nor 101 becomes an
            // error. For example, 404 gives "HTTP protocol error. 404". A status of 0, when the
            // entry has no StatusCode, passes.
            if (StringHelper.IsNullOrEmpty(errorMessage)) {
              if (statusCode > 0 && statusCode / 100 != 2 && statusCode != 101) {
                  errorMessage = "HTTP protocol error. " + statusCode;
              }
            }
            if (!StringHelper.IsNullOrEmpty(errorMessage)) {
                HandleFailure(new CompileException("CoreException", errorMessage));
                return;
            }
        }
        else {
        // New stores replace the old ones rather than clearing them, so objects returned earlier
        // by GetCookies or GetResponseHeaders keep the previous response's values.
        cookies = new NameValueStore();// clear out output headers from any previous invocation
        responseHeaders = new NameValueStore();
        requestLogged = false;

        EnsureConnection();

        // The URL is parsed with System.Uri. A relative or malformed URL throws here, before
        // anything is sent, and the exception leaves Execute after the connection is released.
        SetHostAndScheme(request.eY());
        connection.xD(request.eY());

        connection.k(request.Mj());

        connection.xQ(request.eK());

        if (!StringHelper.IsNullOrEmpty(request.Mc())) connection.M(request.Mc());

        if (request.G() != null) connection.xy(request.G());

        // Replaces the f(1) set in ApplyDefaults with 1 or 0 according to req.MU().
        if (request.MU()) {
            connection.f(1);
        } else {
            connection.f(0);
        }

        if (!StringHelper.IsNullOrEmpty(request.b())) {
        	connection.C(request.b());
        }

        if (!StringHelper.IsNullOrEmpty(request.eU())) {
            connection.xC(request.eU());
        }

        if (!StringHelper.IsNullOrEmpty(request.e())) {
        	connection.L(request.e());
        }

        if (!StringHelper.IsNullOrEmpty(request.Y())) {
          connection.Q(request.Y());
        }

        /** If there are headers, send them */
        if (request.j() != null) {
            // Each header from request.j() is passed to connection.C(name, value) separately, in
            // enumeration order.
            KeyEnumerator names = request.j().b();
            while (names.Dn())
            {
                string name = (string)names.DS();
                connection.C(name, request.j().e(name));
            }
        }

        // The MQ headers are joined into one block and the final "\r\n" is cut off. For example
        // {A:1, B:""} gives "A: 1\r\nB: \"\"".
        if (request.MQ() != null && request.MQ().e() > 0) {
            string headerText = BuildHeaderText();

            connection.R(TextHelper.Substring(headerText, 0, headerText.Length - 2));
        } else {
          connection.R("");
        }

        // postBytes wins over postData. postData is encoded in charset only when there are no
        // bytes.
        byte[] body = postBytes;

        if (body == null) {
          body = StringHelper.Ug(postData, charset);
        }

        // patch, put and delete send the uppercased method name. An empty body is replaced by one
        // built from the form fields using request.T(), or "URL" when that is empty.
        if (StringHelper.EqualsIgnoreCase(method, "patch") || StringHelper.EqualsIgnoreCase(method, "put") || StringHelper.EqualsIgnoreCase(method, "delete")) {
            connection.t(method.ToUpper());
            string bodyType = StringHelper.IfEmpty(request.T(), "URL");

            if (body == null || body.Length == 0) {
                body = BuildPostBody(bodyType);
            }
            connection.xw(body);
        } else if (StringHelper.EqualsIgnoreCase(method, "get")) {
            if (!StringHelper.IsNullOrEmpty(request.ML())) connection.o(request.ML());
            connection.t("GET");
            connection.xw(body);
        } else if (TextHelper.EqualsIgnoreCase(method, "post")) {
            string bodyType = StringHelper.IfEmpty(request.T(), "URL");
            if (TextHelper.EqualsIgnoreCase(bodyType, "querystring")) {
                connection.xD(request.eY() + "?" + EncodeFormFields(formFields));
                connection.t("GET");
            } else {
                if (body == null || body.Length == 0) {
                    body = BuildPostBody(bodyType);
                }
                connection.t("POST");
                connection.xw(body);
            }
        } else if (TextHelper.EqualsIgnoreCase(method, "upload")) {
            body = BuildUploadBody();
            connection.t("POST");
            connection.xw(body);
        }

                       // make the request
                       try {
                          // The method name picks the send call: get and head have their own, put
                          // has its own, delete depends on whether there is a body, and post,
                          // patch, upload and any other name use the default call.
                          if (TextHelper.EqualsIgnoreCase(method, "get")) {
                             connection.xt(connection.f());
                          }
                          else if (TextHelper.EqualsIgnoreCase(method, "head")) {
                             connection.xk(connection.f());
                          }
                          else if (TextHelper.EqualsIgnoreCase(method, "put")) {
                             connection.xo(connection.f());
                          }
                          else if (TextHelper.EqualsIgnoreCase(method, "delete")) {
                            // If no body and no postdata then we go the GET route so we can properly retrieve the response.
                             if (body == null || body.Length == 0) {
                               connection.xf(connection.f());
                             }
                             else {
                               connection.t("DELETE");
                               connection.xM(connection.f());
                             }
                          }
                          else {
                             // The querystring form of post also ends here, even though its method
                             // was switched to GET above.
                             connection.xM(connection.f());
                          }
                       }
                       catch (Exception ex)
                       { if (ex is ConnectionRefusedException) {
                         	// A refused connection is marked so ReleaseConnection returns it with
                         	// pool.d rather than pool.G.
                         	discardConnection = true;
                         }
                         // The failed request line is logged only when stage 0 did not already log
                         // it. The URL passes through RedactUrl first.
                         if (!requestLogged && StringHelper.IsNullOrEmpty(request.GetLogFile()) == false) {
                             string url = RedactUrl(connection.f());

                             if (!StringHelper.IsNullOrEmpty(connectionId)) {
                                 Logger.V(request.GetLogFile()).a(2, "[Connection: {0}]\t[Request: {1}] {2} {3}. Error: {4}", connectionId, requestId, connection.I().ToUpper(), url, StringHelper.GetMessage(ex));
                             } else {
                                 Logger.V(request.GetLogFile()).a(2, "[Request: {0}] {1} {2}. Error: {3}", requestId, connection.I().ToUpper(), url, StringHelper.GetMessage(ex));
                             }
                         }

                         // Listeners get a completion event for the response stage even though the
                         // send failed, mirroring the normal end of a request.
                         if (headerSink != null) {
                           ((IBodySink)headerSink).OnCompleted(1);
                         } else if (secondaryListener != null) {
                           secondaryListener.Q(1);
                         }

                         // Runs the response-stage recording and log flushing, and picks up any
                         // error handler text into errorMessage before the exception is
                         // translated.
                         ProcessCompletion(1);

                         // A pending FilterRule or handler error takes priority over the exception
                         // that the send threw.
                         if (pendingError != null) {
                           throw pendingError;
                         }
                         HandleFailure(ex);
                       } //try
            } //else
    } //_request

    /// <summary>
    /// Only the host and scheme from the parsed URI are passed on. The port and path are not.
    /// </summary>
    void SetHostAndScheme(String url) {
        Uri uri = new Uri(url);
           connection.xJ(uri.Host);

           connection.xv(uri.Scheme);
    }

    /// <summary>
    /// URLs are redacted with the body flag false. Logged request bytes use true.
    /// </summary>
    String RedactUrl(string url) {
        var redacted = Redact(url, false);
        return redacted;
    }

    string Redact(string text, bool body) {
        // A new list is filled from redactedNames for each call before it is passed to
        // StringHelper.j with the connection's M() value.
        ValueList<string> names = new ValueList<string>();
        names.W(redactedNames);
        string result = StringHelper.j(names, text,  connection.M(), body);
        return result;
    }

    /**
     * Replays a recorded request from the replay file and validates the submitted request against it.
     */
    void ReplayRequest(string method, string file) {
        // Reads the whole replay file as UTF-8. An entry line holds pipe-separated options, and
        // the request and response lines it points to are addressed by 1-based line number.
        string content = StringHelper.T(file, "utf-8");

        // Defaults that apply when the entry omits an option: CRLF line breaks, XML validation,
        // case-sensitive comparison, no reordering, unencoded bodies, and -1 for every unset
        // range.
        string lineBreak = "\r\n";
        string validateType = "xml";
        int requestHeadersStart = -1;
        int requestHeadersEnd = -1;
        int requestLinesStart = -1;
        int requestLinesEnd = -1;
        int responseHeadersStart = -1;
        int responseHeadersEnd = -1;
        int responseLinesStart = -1;
        int responseLinesEnd = -1;
        string expectedStatus = "";
        string expectedUrl = "";
        string expectedMethod = "";
        bool caseSensitive = true;
        bool ignoreOrder = false; //only used to ignore order of elements
        bool encodeRequest = false;
        bool encodeResponse = false;

        // Unless request.Mh() is set, the line break is detected: CRLF if any is present,
        // otherwise LF, otherwise "". With "" no entry line is parsed, so every range stays -1.
        if (request.Mh()) {
            // don't try to detect it.  leave it the way it is.
        } else {
            //test if it's a Unix file by checking if there is '\r\n'
            if (content.IndexOf("\r\n") > -1) {
                // Working with Windows so nothing to do here.
            } else if (content.IndexOf("\n") > -1) {
                    // Working with UNIX file
                    lineBreak = "\n";
            } else {
                lineBreak = "";
            }
        }

        string[] lines = StringHelper.Split(content, false, lineBreak, false);
        try {
          if (lineBreak.Length > 0) {
              int lineIndex = 0, jumps = 0;
              string[] fields = null;
              while (true) {
                  // A NextData target past the end of the file stops the replay with a
                  // ClientException naming the line index.
                  if (lineIndex >= lines.Length) { // The value of nextdata could be outside of the bounds of the file
                      throw new ClientException("The working line: " + lineIndex + " is greater than file lines.");
                  }
                  // Options are split on "|". A literal pipe inside a value is written as %7C and
                  // restored here, and " =" becomes "=" so "StatusCode =200" still parses.
                  fields = StringHelper.sZ(lines[lineIndex], "|");

                  for (int i = 0; i < fields.Length; i++) {
                      fields[i] = StringHelper.Replace(fields[i], "%7C", "|");
                      fields[i] = StringHelper.Replace(fields[i] , " =", "=");
                  }

                  if (nextDataIndex > 0 && jumps != nextDataIndex && lines[lineIndex].ToLower().Contains("nextdata=")) {
                      foreach (String field in fields) {
                          if (field.ToLower().StartsWith("nextdata=")) {
                              // Set lines to the new location
                              lineIndex = StringHelper.ToInt(TextHelper.Substring(field, 9)) - 1;
                              // NextData values are 1-based, and the line above converts them to a
                              // 0-based index before counting the jump.
                              jumps++;
                              break;
                          }
                      }
                  } else if (jumps == nextDataIndex && lines[lineIndex].ToLower().Contains("nextdata=")) {
                    // The entry reached after the required number of jumps is used, and the shared
                    // index moves on so the next request reads the following entry.
                    nextDataIndex++;
                    break;
                  }
                  else {
                    // Any other case, such as a first request or a line without NextData, uses the
                    // current line and restarts the index at 0.
                    ResetNextDataIndex();
                    break;
                  }
              }

              for (int i = 0; i < fields.Length; i++) {
                  fields[i] = fields[i].Trim();
                  if (fields[i].ToLower().StartsWith("requestheaders=")) {
                      //RequestHeaders=230,331
                      //check to see that there is a comma
                      fields[i] = fields[i].Substring(15);
                      if (fields[i].IndexOf(",") > 0) {
                          if (fields[i].IndexOf(",") < fields[i].Length)
                          {
                              requestHeadersStart = StringHelper.ToInt(
                                  fields[i].Substring(0, (fields[i].IndexOf(","))).Trim());
                              requestHeadersEnd = StringHelper.ToInt(
                                  fields[i].Substring(fields[i].IndexOf(",") + 1).Trim());
                          }
                      }
                  }
                  else if (fields[i].ToLower().StartsWith("requestlines=")) {
                      //RequestLines=230,331
                      fields[i] = fields[i].Substring(13);
                      if (fields[i].IndexOf(",") > 0) {
                          if (fields[i].IndexOf(",") < fields[i].Length)
                          {
                              requestLinesStart = StringHelper.ToInt(
                                  fields[i].Substring(0, (fields[i].IndexOf(","))).Trim());
                              requestLinesEnd = StringHelper.ToInt(
                                  fields[i].Substring(fields[i].IndexOf(",") + 1).Trim());
                          }
                      }
                  }
                  else if (fields[i].ToLower().StartsWith("responselines=")) {
                      //ResponseLines=230,331
                      fields[i] = fields[i].Substring(14);
                      if (fields[i].IndexOf(",") > 0) {
                          if (fields[i].IndexOf(",") < fields[i].Length)
                          {
                              responseLinesStart = StringHelper.ToInt(
                                  fields[i].Substring(0, (fields[i].IndexOf(","))).Trim());
                              responseLinesEnd = StringHelper.ToInt(
                                  fields[i].Substring(fields[i].IndexOf(",") + 1).Trim());
                          }
                      }
                  }
                  else if (fields[i].ToLower().StartsWith("responseheaders=")) {
                      //ResponseHeaders=230,331
                      fields[i] = fields[i].Substring(16);
                      if (fields[i].IndexOf(",") > 0) {
                          if (fields[i].IndexOf(",") < fields[i].Length)
                          {
                              responseHeadersStart = StringHelper.ToInt(fields[i].Substring(0, (fields[i].IndexOf(",")))
                                  .Trim());
                              responseHeadersEnd = StringHelper.ToInt(
                                  fields[i].Substring(fields[i].IndexOf(",") + 1).Trim());
                          }
                      }
                  }
                  else if (fields[i].ToLower().StartsWith("validaterequest=")) {
                      // The rest of the field after "ValidateRequest=" becomes the validation
                      // type. Its value is compared in lowercase further on.
                      validateType = fields[i].Substring(16).Trim();
                  }
                  else if (fields[i].ToLower().Equals("caseinsensitive")) {
                      // Flags must match the whole trimmed field, so "CaseInsensitive" is
                      // recognised but "CaseInsensitive=true" is not.
                      caseSensitive = false;
                  }
                  else if (fields[i].ToLower().Equals("ignoreorder")) {
                      ignoreOrder = true;
                  }
                  else if (fields[i].ToLower().Equals("encoderequest")) {
                    encodeRequest = true;
                  }
                  else if (fields[i].ToLower().Equals("encoderesponse")) {
                    encodeResponse = true;
                  }
                  else if (fields[i].ToLower().StartsWith("statuscode=")) {
                      expectedStatus = fields[i].Substring(11).Trim();
                  }
                  else if (fields[i].ToLower().StartsWith("validateurl=")) {
                      expectedUrl = fields[i].Substring(12).Trim();
                  }
                  else if (fields[i].ToLower().StartsWith("validatehttpmethod=")) {
                      expectedMethod = fields[i].Substring(19).Trim();
                  }
              }
          }

          CamlStringBuilder expectedRequest, expectedResponse;
          expectedRequest = new CamlStringBuilder(); // Request
          expectedResponse = new CamlStringBuilder(); // Response

          // Set only when request lines are configured, and it decides whether the submitted body
          // is compared at all.
          bool checkRequest = false;

          // URL validation splits both URLs at the first "?", URL-decodes each parameter, requires
          // the base parts to match after decoding, requires equal parameter counts, and then
          // requires every expected parameter to be present. Order is ignored, so "?a=1&b=2"
          // matches "?b=2&a=1".
          if (!StringHelper.IsNullOrEmpty(expectedUrl)) {
              // extract parameters into tables for comparison
              ItemCollection<string> submittedParams, expectedParams;
              submittedParams = new ItemCollection<string>();
              expectedParams = new ItemCollection<string>();
              string expectedBase = expectedUrl;
              string submittedBase = request.eY();

              // A "?" at position 0 is not treated as the start of a query, so such a URL is
              // compared as a whole base.
              if ((expectedUrl.IndexOf('?') > 0) && (expectedUrl.Length > expectedUrl.IndexOf('?')))
              {
                  string query = TextHelper.Substring( expectedUrl, (expectedUrl.IndexOf('?') + 1));
                  expectedParams = StringHelper.Wf(StringHelper.sZ(query, "&"));
                  for (int i = 0; i < expectedParams.r(); i++) {
                     if (!StringHelper.IsNullOrEmpty(expectedParams.K(i))) {
                       // We need to UrlDecode the values for proper comparison.
                       expectedParams.i(StringHelper.UrlDecode((string)expectedParams[i]), i);
                     }
                     else {
                       expectedParams.q(i);
                     }
                  }
                  expectedBase = TextHelper.Substring( expectedUrl, 0, expectedUrl.IndexOf('?'));
              }

              if ((submittedBase.IndexOf('?') > 0) && (submittedBase.Length > submittedBase.IndexOf('?')))
              {
                  string query = TextHelper.Substring( submittedBase, (submittedBase.IndexOf('?') + 1));
                  submittedParams = StringHelper.Wf(StringHelper.sZ(query, "&"));
                  for (int i = 0; i < submittedParams.r(); i++) {
                     if (!StringHelper.IsNullOrEmpty(submittedParams.K(i))) {
                       // We need to UrlDecode the values for proper comparison.
                       submittedParams.i(StringHelper.UrlDecode((string)submittedParams[i]), i);
                     }
                     else {
                       submittedParams.q(i);
                     }
                  }
                  submittedBase = TextHelper.Substring( submittedBase, 0, submittedBase.IndexOf('?'));
              }
              if (!StringHelper.UrlDecode(submittedBase).Equals(StringHelper.UrlDecode(expectedBase ))) {
                  throw new ClientException("The submitted url does not match the expected url.\r\nSubmitted " +
                                     request.eY() + ".\r\nExpected " + expectedUrl + ".\r\nLines: " +
                                     requestLinesStart + "-" + responseLinesStart
                  );
              }

              // Check to make sure that the submitted elements match the
              // expected elements.
              if (submittedParams.r() != expectedParams.r()) {
                  // Failure messages quote the request and response starting lines so the entry
                  // can be found in the file.
                  throw new ClientException("The number of submitted parameters does not " +
                             "match the expected parameters." +
                             "\r\nSubmitted " + request.eY() + ".\r\nExpected " + expectedUrl +
                             ".\r\nLines: " + requestLinesStart + "-" + responseLinesStart
                  );
              }

              // Expected parameters missing from the submission are joined with "&" for the
              // message, for example "a=1&c=3".
              var missing = new CamlStringBuilder();
              for (int i = 0; i < expectedParams.r(); i++) {
                  if (!submittedParams.Contains(expectedParams.K(i))) {
                      missing.vQ((missing.X() > 0 ? "&" : "") +  expectedParams.K(i));
                  }
              }
              if (missing.X() > 0) {
                  throw new ClientException("The submitted parameters do not match the " +
                             "expected parameters." +
                             "\r\nMissing parameters include " + missing.ToString() +
                             ".\r\nLines: " + requestLinesStart + "-" + responseLinesStart
                  );
              }
          }

          // The method compared is the one after translation, so an upload replay must expect
          // POST. The comparison ignores case.
          if (!StringHelper.IsNullOrEmpty(expectedMethod)) {
              if (!TextHelper.EqualsIgnoreCase(expectedMethod, method)) {
                  throw new ClientException("The submitted method does not match the expected method. " +
                             "Submitted " + method + ". Expected " + expectedMethod + ".\r\nLines: " +
                             requestLinesStart + "-" + responseLinesStart
                  );
              }
          }
          if ((requestHeadersStart > -1) || (requestHeadersEnd > -1)) {
              // A valid range needs start at least 1, end at least start, and end within the file.
              // Anything else is reported as a problem with the test.
              if (requestHeadersEnd > requestHeadersStart - 1 && requestHeadersStart - 1 > -1 && requestHeadersEnd <= lines.Length) {
                  // Handle RequestHeader Validation
                  StringDictionary<string, string> sentHeaders = new StringDictionary<string, string>();
                  // Only the headers in request.MQ() are checked. Recorded headers the request did
                  // not send are ignored.
                  for (KeyEnumerator keys = request.MQ().i(); keys.Dn();) {
                     string key = (string)keys.DS();
                     sentHeaders.O(key, (string)request.MQ().r(key));
                  }

                  for (int i = requestHeadersStart - 1; i < requestHeadersEnd; i++) {
                      string line = lines[i];
                      // A recorded line without a colon is accepted only if it contains "HTTP",
                      // such as a request line. Any other such line fails.
                      if (line.IndexOf(':') < 0) {
                          if (!line.Contains("HTTP")) {
                              throw new ClientException("The request header (" + line + ") is not valid.");
                          }
                      }
                      else {
                          string name = TextHelper.Substring(line, 0, line.IndexOf(":"));
                          string value = TextHelper.Substring(line, (line.IndexOf(":") + 1)).Trim();
                          // The recorded value is trimmed and must equal the sent value exactly.
                          // For example "X-Id: 5" matches a sent "5".
                          if (sentHeaders.ContainsKey(name)) {
                             if (!sentHeaders.e(name).Equals(value)) {
                                 throw new ClientException("The request header (" + name +
                                             ") value does not match: " +
                                             "\r\nExpected: " + value +
                                             "\r\nActual: " + sentHeaders.e(name));
                             }
                          }
                      }
                  }
              }
              else {
                  throw new ClientException("There is a problem with the test. " +
                         "Please make sure the RequestHeaders are set properly.");
              }
          }
          // Check if custom request lines were specified
          if ((requestLinesEnd > -1) || (requestLinesStart > -1)) {
              checkRequest = true;
              if (requestLinesEnd > requestLinesStart - 1 && requestLinesStart - 1 > -1 && requestLinesEnd <= lines.Length) {
                  for (int i = requestLinesStart - 1; i < requestLinesEnd; i++) {
                      expectedRequest.vQ(lines[i]);
                      // Request lines are joined with CRLF unless Mh() is set, in which case they
                      // are concatenated with no separator.
                      if (!request.Mh()) {
                        expectedRequest.vQ("\r\n");
                      }
                  }
              }
              else {
                  throw new ClientException("There is a problem with the test. " +
                         "Please make sure the RequestLines are set properly.");
              }
          }
          // See if a status code is expected
          if (!StringHelper.IsNullOrEmpty(expectedStatus)) {
              // A StatusCode value that does not parse becomes 200. It goes through
              // HandleResponseStatus with version "1.1" and empty text, so 401 rounds can suppress
              // listener events here too.
              statusCode = StringHelper.ToInt(expectedStatus, 200);
              HandleResponseStatus("1.1", statusCode, "");
          }
          // handle ResponseHeaders
          if (responseHeadersEnd > -1 || responseHeadersStart > -1) {
              if (responseHeadersEnd > responseHeadersStart - 1 && responseHeadersStart - 1 > -1 && responseHeadersEnd <= lines.Length) {
                  for (int i = responseHeadersStart - 1; i < responseHeadersEnd; i++) {
                      string line = lines[i];
                      try {
                          // Recorded headers must be "name: value" with one space after the colon.
                          // Any exception while taking a line apart becomes a test-configuration
                          // error.
                          string name = TextHelper.Substring(line, 0, line.IndexOf(": "));
                          string value = TextHelper.Substring( line, line.IndexOf(": ") + 2);
                          // A Set-Cookie header is also passed to the connection as a cookie,
                          // using the text before its first "=" as the name.
                          if (StringHelper.EqualsIgnoreCase(name, "Set-Cookie")) {
                              int eq = value.IndexOf("=");
                              string cookieName = TextHelper.Substring(value, 0, eq);
                              connection.x(cookieName, TextHelper.Substring(value, eq + 1), null, null, null, false);
                          }
                          connection.E(name.ToLower(), value);
                      } catch (Exception) {
                        throw new ClientException("There is a problem with the test. " +
                                    "Please make sure the ResponseHeaders are specified properly.");
                      }
                  }
              }
              else {
                  throw new ClientException("There is a problem with the test. " +
                         "Please make sure the ResponseHeaders are set properly.");
              }
          }
          if (!StringHelper.IsNullOrEmpty(expectedStatus)) {
              // Error-status checks and error-handler creation run only when the entry gives a
              // StatusCode.
              ProcessStage(1);
          }
          // Check if we need to compare ResponseLines
          if (responseLinesEnd > -1 || responseLinesStart > -1) {
              if (responseLinesEnd > responseLinesStart - 1 && responseLinesStart - 1 > -1 && responseLinesEnd <= lines.Length) {
                  for (int i = responseLinesStart - 1; i < responseLinesEnd; i++) {
                      expectedResponse.vQ(lines[i]);
                      if (!request.Mh()) {
                        expectedResponse.vQ("\r\n");
                      }
                  }
              }
              else {
                  throw new ClientException("There is a problem with the test. " +
                         "Please make sure the ResponseLines are set properly.");
              }//check correct range
          }
          // When no request lines were configured, this is "" and no body comparison is made.
          string expected = expectedRequest.ToString();
          if (checkRequest) {
              // check if we have postdata
              if (StringHelper.IsNullOrEmpty(postData) && (postBytes == null)) {
                  // A body is required once request lines are configured. Neither postData nor
                  // postBytes being set fails with ClientException.
                  throw new ClientException("Component failed to submit postdata when postdata was expected.");
              }
              // Bytes are converted to text only when postData is null. An empty-string postData
              // is kept, and the byte form is then used only by the text comparison.
              if (postData == null && postBytes != null) {
                 postData = StringHelper.Wq(postBytes);
              }
              // URL validation decodes both sides after trimming, then falls through to the text
              // comparison below.
              if (validateType.ToLower().Equals("url")) {
                  expected = StringHelper.UrlDecode(expected.Trim());
                  postData = StringHelper.UrlDecode(postData.Trim());
                  validateType = "text"; // treat it as a text comparison for the rest of this function
              }
              if (validateType.ToLower().Equals("xml")) {
                  // check the XML  passed back
                  MetadataReader submittedXml = new MetadataReader();
                  // Both documents are compared as trees starting from their first root element,
                  // selected with "/[1]".
                  MetadataReader expectedXml = new MetadataReader();
                  submittedXml.ConvertValue("ResolveXPathOnSet=false");
                  expectedXml.ConvertValue("ResolveXPathOnSet=false");
                  submittedXml.SetValue(postData);
                  expectedXml.SetValue(expected);
                  submittedXml.SetStringValue("/[1]");
                  expectedXml.SetStringValue("/[1]");
                  try {
                      CompareXml(submittedXml, expectedXml, caseSensitive, ignoreOrder);
                  }
                  catch (CompileException ex) {
                      CompileException error = ex;
                      // Comparison failures are rewrapped with the entry's line numbers appended.
                      throw new CompileException("",  error.G() + " Lines: " + requestLinesStart + "-" + responseLinesStart + ".");
                  }
              }
              else if (validateType.ToLower().Equals("json")) {
                  ContentCursor submittedJson = new ContentCursor();
                  ContentCursor expectedJson = new ContentCursor();
                  submittedJson.n(postData);
                  expectedJson.n(expected);
                  // Both JSON documents are compared from their root "/".
                  submittedJson.Y("/");
                  expectedJson.Y("/");
                  try {
                      CompareJson(submittedJson, expectedJson, caseSensitive, ignoreOrder);
                  }
                  catch (CompileException ex) {
                      CompileException error = ex;
                      throw new CompileException("",  error.G() + " Lines: " + requestLinesStart + "-" + responseLinesStart + ".");
                  }
              }
              else if (validateType.ToLower().Equals("ndjson")) {
                  // NDJSON splits both sides on "\n", requires the same number of lines, and
                  // compares each pair as JSON. The failing line's index is added to the message.
                  string[] submittedLines = StringHelper.je(postData, true, "\n");
                  string[] expectedLines = StringHelper.je(expected, true, "\n");

                  if (submittedLines.Length != expectedLines.Length) {
                      throw new ClientException("Unable to validate NDJSON request.  The number of submitted lines does not match the number of lines in the file.");
                  }

                  for (int i = 0; i < submittedLines.Length; i++) {
                    ContentCursor submittedJson = new ContentCursor();
                    ContentCursor expectedJson = new ContentCursor();
                    submittedJson.n(submittedLines[i]);
                    expectedJson.n(expectedLines[i]);
                    submittedJson.Y("/");
                    expectedJson.Y("/");
                    try {
                        CompareJson(submittedJson, expectedJson, caseSensitive, ignoreOrder);
                    } catch (CompileException ex) {
                        CompileException error = ex;
                        throw new CompileException("",  error.G() + " Lines: " + requestLinesStart + "-" + responseLinesStart + "; Index: " + i + ".");
                    }
                  }

              }
              else if (validateType.ToLower().Equals("text")) {
                  // With EncodeRequest, the submission is re-encoded before comparing: postBytes
                  // as base64, or the trimmed postData through StringHelper.bu. Without it,
                  // postBytes are decoded in charset, falling back to the trimmed postData.
                  string submitted = null;
                  if (encodeRequest) {
                    // Submitted data was encoded and PostData is unencoded.
                    // We want to encode that data, and compare it to what was submitted and encoded.
                    if (postBytes != null) {
                      submitted = StringHelper.ToBase64(postBytes);
                    }
                    else {
                      submitted = StringHelper.bu(postData.Trim());
                    }
                  }
                  else {
                    // Submitted data was not encoded and PostData may/may not be.
                    // We want to decode all that data to compare with what was submitted.
                    submitted = StringHelper.UP(postBytes, charset);
                    if (StringHelper.IsNullOrEmpty(submitted)) {
                      submitted = postData.Trim();
                    }
                  }

                  // The expected text is trimmed unless Mh() is set. With CaseInsensitive the
                  // match ignores case.
                  string expectedText = expected;
                  if (!request.Mh()) {
                    expectedText = expectedText.Trim();
                  }
                  var matches = caseSensitive && expectedText.Equals(submitted) ||
                           !caseSensitive && StringHelper.EqualsIgnoreCase(expectedText, submitted);

                  if (!matches) {
                    throw new ClientException("The submitted request text does not match the expected request text." +
                               "\r\nSubmitted: " + submitted + ".\r\nExpected: " +
                               expected.Trim()

                      );
                  }
              }
              else {
                // Any other ValidateRequest value stops the replay here with a ClientException.
                throw new ClientException("Unable to validate a request of type " + validateType + ". Only XML, JSON, NDJSON, URL and TEXT are currently supported.");
              }

          } // else don't check post data

          // The response lines become bytes, through StringHelper.bC when EncodeResponse is set
          // and as UTF-8 otherwise.
          string responseString = expectedResponse.ToString();
          byte[] responseBytes;
          if (encodeResponse) {
            responseBytes = StringHelper.bC(responseString);
          }
          else {
            responseBytes = StringHelper.ToUtf8Bytes(responseString);
          }
          int start = 0;
          int offset = 0;
          while (offset < responseBytes.Length) {
            start = offset;
            // The response is fed to HandleData in chunks of at most 1024 bytes, for example 2500
            // bytes become 1024, 1024 and 452. Listeners, logs and the error handler see the same
            // event path as a live response.
            offset += (offset + 1024 < responseBytes.Length) ? 1024 : responseBytes.Length - offset;
            byte[] chunk = new byte[offset - start];
            for (int k = 0; k < chunk.Length; k++) {
                chunk[k] = responseBytes[start + k];
            }
            HandleData(1, chunk.Length, 10, chunk);
          }

          // Replay finishes with a response-stage completion, which also runs the recording and
          // log flushing.
          HandleCompleted(1);
        } catch (FilterRule rule) {
          // FilterRule passes through unchanged, so callers still see its type.
          throw rule;
        } catch (Exception ex) {
          // Any other failure restarts replay from the first entry and is rewrapped as a
          // CompileException whose code text is "Validate HTTP Request".
          ResetNextDataIndex();
          Exception cause = ex;
          throw new CompileException("Validate HTTP Request", cause.Message);
        }
    }

    /// <summary>
    /// Recursive comparison of the current element in both readers. Names and prefixes honour
    /// caseSensitive, child and attribute counts must be equal, attributes are compared by
    /// position, attribute values always compare exactly, and an expected value of "*" accepts any
    /// value.
    /// </summary>
    void CompareXml(MetadataReader submitted, MetadataReader expected, bool caseSensitive, bool ignoreOrder) {
        // Fails when caseSensitive is false and the lowercased names differ, or when caseSensitive
        // is true and the exact names differ.
        if (!(caseSensitive || expected.GetStringH().ToLower().Equals(submitted.GetStringH().ToLower())) ||
            (caseSensitive &&
            !expected.GetStringH().Equals(submitted.GetStringH())
            )) {
            throw new ClientException("Element names do not match. Expected " + expected.GetStringH() + " but found " + submitted.GetStringH() );
        }

        if (!(caseSensitive || expected.GetStringZ().ToLower().Equals(submitted.GetStringZ().ToLower() )) ||
            (caseSensitive &&
             !expected.GetStringZ().Equals(submitted.GetStringZ())
            )) {
            throw new ClientException("Prefixes do not match. For element " + expected.GetStringH() + " expected prefix " +
                         expected.GetStringZ() + " but found " + submitted.GetStringZ());
        }

        // Counts are compared before any child is visited, so a missing or extra child fails here
        // without a per-child message.
        if (expected.GetCountC() != submitted.GetCountC()) {
            throw new ClientException("Children count does not match for element " + expected.GetStringH() + ".");
        }
        if (expected.GetCountB() != submitted.GetCountB()) {
            throw new ClientException("Attribute count does not match for element " + expected.GetStringH() + ".");
        }
        for (int i = 0; i < expected.GetCountB(); i++) {
            // The name check is exact when caseSensitive is true and lowercased otherwise, so a
            // difference only in case fails only in the case-sensitive mode.
            if (!((!caseSensitive || expected.GetNameB(i).Equals(submitted.GetNameB(i))) &&
                (caseSensitive || expected.GetNameB(i).ToLower().Equals(submitted.GetNameB(i).ToLower()))))
            {
                throw new ClientException("Attributes do not match for element " + expected.GetStringH() +
                          ". Expected attribute named " + expected.GetNameB(i) +
                          " but instead found " + submitted.GetNameB(i) +
                          "."
                );
            }
            if (!((!caseSensitive || expected.GetTypeB(i).Equals(submitted.GetTypeB(i))) &&
                (caseSensitive || expected.GetTypeB(i).ToLower().Equals(submitted.GetTypeB(i).ToLower()))))
            {
                throw new ClientException("Attribute prefixes do not match for element " + expected.GetStringH() +
                          " attribute " + expected.GetNameB(i) + ". Expected prefix " + expected.GetTypeB(i) +
                          " but instead found " + submitted.GetTypeB(i) +
                          "."
                );
            }
            // Attribute values ignore caseSensitive and must match exactly.
            if (!expected.GetDescriptionB(i).Equals(submitted.GetDescriptionB(i))) {
                throw new ClientException("Attribute values do not match for element " + expected.GetStringH() +
                          " attribute " + expected.GetNameB(i) + ". Expected value " + expected.GetDescriptionB(i) +
                          " but instead found " + submitted.GetDescriptionB(i) +
                          "."
                );
            }
        }

        // "*" as the expected element value accepts any submitted value. Other values must match
        // exactly.
        if (!expected.GetStringJq().Equals("*") && !expected.GetStringJq().Equals(submitted.GetStringJq())) {
            throw new ClientException("Element values do not match. Expected element " + expected.GetStringH() +
                      " to have value " + expected.GetStringJq() + ", but instead found " + submitted.GetStringJq() +
                      "."
            );
        }

        for (int i = 0; i < expected.GetCountC(); i++) {
            string expectedPath = expected.GetStringB(), submittedPath = submitted.GetStringB();
            expected.SetStringValue(expectedPath + "/[" + (i + 1) + "]");
            // The submitted child count is read while still positioned on the parent, before
            // moving to the child, and it bounds the reorder search below.
            int childCount = submitted.GetCountC();
            submitted.SetStringValue(submittedPath + "/[" + (i + 1) + "]");
            // With IgnoreOrder, a name mismatch at the same position searches the submitted
            // siblings for the first one with that name, ignoring case. The recursion then
            // compares that sibling.
            if (ignoreOrder && !StringHelper.EqualsIgnoreCase(submitted.GetStringH() ,expected.GetStringH())) {
                bool found = false;
                for (int k = 0; k < childCount; k++) {
                    submitted.SetStringValue(submittedPath + "/[" + (k + 1) + "]");
                    if (StringHelper.EqualsIgnoreCase(submitted.GetStringH(),expected.GetStringH())) {
                        found = true;
                        break;
                    }
                }

                if (!found) {
                    throw new ClientException("Element name not found in submitted xml. Expected " + expected.GetStringH() +
                                " but could not find it.");
                }
            }

            // Both readers are moved back to the parent after each child, so the next iteration
            // builds its child path from the same base.
            CompareXml(submitted, expected, caseSensitive, ignoreOrder);
            expected.SetStringValue(expectedPath);
            submitted.SetStringValue(submittedPath);
        }
    }

    /// <summary>
    /// Recursive JSON comparison at the current cursor positions. Names honour caseSensitive, while
    /// the child count and the value from x() must match exactly. Children are visited by index, in
    /// order unless IgnoreOrder finds a mismatch.
    /// </summary>
    void CompareJson(ContentCursor submitted, ContentCursor expected, bool caseSensitive, bool ignoreOrder) {
        if (!(caseSensitive || expected.G().ToLower().Equals(submitted.G().ToLower())) ||
            (caseSensitive &&
            !expected.G().Equals(submitted.G())
            )) {
            throw new ClientException("Element names do not match. Expected " + expected.G() +
                      " but found " + submitted.G() );
        }

        // Child counts must match before the values are compared or any child is visited.
        if (expected.f() != submitted.f()) {
            throw new ClientException("Children count does not match for element " + expected.G() + ".");
        }

        if (!expected.x().Equals(submitted.x())) {
            throw new ClientException("Element values do not match. Expected element " + expected.G() +
                      " to have value " + expected.x() + ", but instead found " + submitted.x() +
                      "."
            );
        }

        for (int i = 0; i < expected.f(); i++) {
            string path = expected.E();
            expected.Y(path + "/[" + (i + 1) + "]");
            submitted.Y(path + "/[" + (i + 1) + "]");
            // Reordering is tried when the names differ by ByteEncoding.Qt, or when both names are
            // empty and the values differ ignoring case, as for unnamed items.
            if (ignoreOrder && !(ByteEncoding.Qt(submitted.G(), expected.G()) &&
                       (!submitted.G().Equals("") ||
                        !expected.G().Equals("") ||
                        StringHelper.EqualsIgnoreCase(submitted.x(), expected.x()))
                      )
               ) {
                submitted.Y(path);//go back up a level.
                // The submitted siblings are scanned for a Qt match. A match with an equal value,
                // ignoring case, ends the scan, and a match with a different value throws.
                for (int k = 0; k < submitted.f(); k++) {
                    submitted.Y(path + "/[" + (k + 1) + "]");
                    if (ByteEncoding.Qt(submitted.G(), expected.G())) {
                        if (StringHelper.EqualsIgnoreCase(submitted.x(), expected.x())) {
                          break;
                        }

                        throw new ClientException("Element values do not match. Expected element " + expected.G() +
                                    " to have value " + expected.x() + ", but instead found " + submitted.x() +
                                    ".");
                    }
                    submitted.Y(path);
                }
            }
            // Both cursors are moved back to the parent path after each child so later indexes
            // resolve from the same place.
            CompareJson(submitted, expected, caseSensitive, ignoreOrder);
            expected.Y(path);
            submitted.Y(path);
        }
    }
    // Creates the actual multipart data boundaries.
    string BuildMultipartBody(NameValueStore fields) {
        // Each field becomes one part: CRLF, a Content-Disposition line, a base64
        // transfer-encoding line for byte values, a blank line, the value, CRLF, then the
        // boundary. Field a=1 gives "\r\nContent-Disposition: form-data; name=\"a\"\r\n\r\n1\r\n"
        // plus the boundary.
        var body = new CamlStringBuilder();
        var names = fields.i();
        while (names.Dn()) {
            string name = (string)names.DS();
            object value = fields.r(name);
            body.vQ("\r\n");
            string header = "Content-Disposition: form-data; name=\"" + name +
                   "\"\r\n" + ((value is byte[]) ? "Content-Transfer-Encoding: base64\r\n" : "") +
                   "\r\n";
            body.vQ(header);
            if (value is byte[]) {
                body.vQ(StringHelper.ToBase64((byte[])value));
            } else {
                body.vQ((string)value);
            }
            body.vQ("\r\n");
            // The boundary closes every part, so the caller only needs to write the first boundary
            // and the final "--".
            body.vQ(StringHelper.UP(MultipartBoundary, charset));
        }

        string result = body.ToString();
        return result;
    }
    /**
     * Converts the form fields into the request body, either as
     * multipart form data or as url encoded data.
     */
    byte[] BuildPostBody(string bodyType) {
        // For "multipartformdata", compared case-insensitively, the body is the boundary, then the
        // parts, then "--", and the multipart Content-Type is set on the connection. Any other
        // type gives URL-encoded fields in charset.
        byte[] body = null;
        if (StringHelper.EqualsIgnoreCase(bodyType, "multipartformdata")) {
            body = new byte[0];
            int length = MultipartBoundary.Length;
            body = Resize(body, length);

            CopyInto(MultipartBoundary, body, 0);

            // With no form fields, the multipart body is just the boundary followed by "--".
            if (formFields != null && formFields.e() > 0) {
                byte[] fieldBytes = StringHelper.Ug(BuildMultipartBody(formFields), charset);
                length = body.Length;
                body = Resize(body, body.Length + fieldBytes.Length);
                CopyInto(fieldBytes, body, length);

            }
            // Two dashes are appended after the last boundary to make the closing delimiter.
            length = body.Length;
            body = Resize(body, length + 2);
            byte[] terminator = new byte[2];
            terminator[0] = (byte)'-';
            terminator[1] = (byte)'-';

            CopyInto(terminator, body, length);
            connection.Q("multipart/form-data; boundary=\"####EvdeFen.IHttpService.Boundary.EvdeFen.IHttpService####\"");
        } else {
            // Byte values are base64 and strings are URL-encoded, for example fields a=1 and b=2
            // become "a=1&b=2" in charset.
            body = StringHelper.Ug(EncodeFormFields(formFields), charset);
        }
        byte[] result = body;
        return result;
    }

    /**
     *  Builds the multipart body for an upload from the form fields
     *  and the upload data.
     */
    byte[] BuildUploadBody() {
        // The Content-Type is set before the body is built, so the connection has it whether or
        // not any fields exist.
        connection.Q("multipart/form-data; boundary=\"####EvdeFen.IHttpService.Boundary.EvdeFen.IHttpService####\"");
        byte[] body = new byte[0];
        int length = MultipartBoundary.Length;
        body = Resize(body, length);

        CopyInto(MultipartBoundary, body, 0);

        // Form-field parts come first, each closed by the boundary. The upload bytes follow after
        // the last boundary.
        if (formFields != null && formFields.e() > 0) {
            byte[] fieldBytes = StringHelper.Ug(BuildMultipartBody(formFields), charset);
            length = body.Length;
            body = Resize(body, body.Length + fieldBytes.Length);
            CopyInto(fieldBytes, body, length);
        }

        // Upload bytes are appended raw, with no part header, just before the closing "--".
        if (uploadBytes != null && uploadBytes.Length > 0) {
            length = body.Length;
            body = Resize(body, body.Length + uploadBytes.Length);
            CopyInto(uploadBytes, body, length);
        }
        length = body.Length;
        body = Resize(body, length + 2);
        byte[] terminator = new byte[2];
        terminator[0] = (byte)'-';
        terminator[1] = (byte)'-';
        CopyInto(terminator, body, length);

        byte[] result = body;
        return result;
    }

    /// <summary>
    /// Each header becomes "name: value\r\n", and an empty value is written as a pair of double
    /// quotes. SendRequest removes the final "\r\n".
    /// </summary>
    string BuildHeaderText() {
        var text = new CamlStringBuilder();
        KeyEnumerator names = request.MQ().i();

        while (names.Dn()) {
            string name = (string)names.DS();
            string value = (string)request.MQ().r(name);
            text.vQ(name);
            text.vQ(": ");
            if (StringHelper.IsNullOrEmpty(value)) {
                text.vQ("\"\"");
            } else {
                text.vQ(value);
            }
            text.vQ("\r\n");
        }
        string result = text.ToString();
        return result;
    }

    /// <summary>
    /// Shortcut that logs the whole array.
    /// </summary>
    void AppendLog(ResponseLogBuffer log, byte[] data) {
        AppendLog(log, data, 0, data.Length);
    }

    /// <summary>
    /// Buffered logging with a buffer that starts at 8192 bytes. Data that fits is copied in.
    /// Otherwise pending bytes are flushed and a new buffer of the same size starts. Example: 8000
    /// buffered and 500 arriving leaves 192 free, so 8000 are flushed and 500 copied. A chunk at
    /// least the buffer size is written directly.
    /// </summary>
    void AppendLog(ResponseLogBuffer log, byte[] data, int offset, int length) {
        int free = log.Buffer.Length - log.ByteCount;
        if (free >= length) {
            ArrayHelper.Copy(data, offset, log.Buffer, log.ByteCount, length);
            log.ByteCount += length;
        } else {
            if (log.ByteCount > 0) {
                log.Flush(request.GetVerbosity(), request.GetLogFile());
            }

            // The counter is reset here rather than in Flush, because Flush leaves it unchanged.
            log.ByteCount = 0;
            log.Buffer = new byte[log.Buffer.Length];
            // A chunk exactly the buffer's size is not buffered. It goes to WriteBytes.
            if (length < log.Buffer.Length) {
                ArrayHelper.Copy(data, offset, log.Buffer, 0, length);
                log.ByteCount += length;
            } else {
                log.WriteBytes(request.GetVerbosity(), request.GetLogFile(), data, offset, length);
            }
        }
    }

    // Logs the request or response headers and handles error status codes.
    void ProcessStage(int stage) {
        // Stage 0 is the request and stage 1 the response. Logging runs only with a log file set,
        // while the status checks for stage 1 and the requestLogged mark for stage 0 run either
        // way.
        if (!StringHelper.IsNullOrEmpty(request.GetLogFile())) {
            if (stage == 0) {
                var url = RedactUrl(connection.f());

                if (!StringHelper.IsNullOrEmpty(connectionId)) {
                    Logger.V(request.GetLogFile()).a(2, "[Connection: {0}]\t[Request: {1}] {2} {3}", connectionId, requestId, connection.I().ToUpper(), url);
                } else {
                    Logger.V(request.GetLogFile()).a(2, "[Request: {0}] {1} {2}", requestId, connection.I().ToUpper(), url);
                }
            }

            // At verbosity 3 and up, stage 0 writes a header dump with the scheme, user, password
            // and the sent headers, while stage 1 writes the status line and received headers.
            if (request.GetVerbosity() >= 3) {
                var text = new CamlStringBuilder();

                if (stage == 0) {
                    if (!StringHelper.IsNullOrEmpty(connectionId)) {
                        text.vQ("[Connection: ").vQ(connectionId).vQ("]\t");
                    }
                    text.vQ("[Request: ").vQ(requestId).vQ("]\r\n[HTTP Headers]\r\n");
                    text.vQ("HTTP Auth Scheme: ").vQ("" + connection.E());
                    text.vQ("\r\nUser: ").vQ( connection.u()) ;
                    // The password text passes through StringHelper.jn with "." and "*" before it
                    // is written.
                    text.vQ("\r\nPassword: ").vQ(StringHelper.jn(connection.aan(), ".", "*")  ).vQ("\r\n");
                    // When the scheme value is 4 and neither user nor password is set, notes about
                    // the credential cache are added, and a second note is added when the status
                    // is 401.
                    if ((connection.E() == 4) &&
                      (StringHelper.IsNullOrEmpty(connection.u()) && StringHelper.IsNullOrEmpty(connection.aan()))) {
                        text.vQ("NTLM: User and password were not specified, using credentials from the credential cache.\r\n");
                        if (statusCode == 401) {
                            text.vQ("NTLM: The server requested authentication but credentials were not specified and none were found in credential cache.\r\n");
                        }
                    }

                    if (connection.E() == 5) {
                        text.vQ("\r\nKerberos: ").vQ(connection.xn("KerberosLog")).vQ("\r\n");
                    }

                    // The sent headers pass through RedactUrl before being logged.
                    text.vQ(RedactUrl(StringHelper.bN(connection.xn("SentHeaders"))));
                    text.vQ("\r\n");
                    Logger.V(request.GetLogFile()).a(request.GetVerbosity(), text.ToString());
                } else {
                    if (!StringHelper.IsNullOrEmpty(connectionId)) {
                        text.vQ("[Connection: ").vQ(connectionId).vQ("]\t");
                    }
                    text.vQ("[Response: ").vQ(requestId).vQ("]\r\n[HTTP Headers]\r\n");
                    text.vQ(connection.t()).vQ("\r\n").vQ(connection.x());

                    Logger.V(request.GetLogFile()).a(request.GetVerbosity(), text.ToString());
                }
            }
        }

        if (stage == 1) {
            // A status listed in request.eh() makes a FilterRule carrying that code and the status
            // text.
            if (request.eh() != null && request.eh().Length > 0) {
                for (int i = 0; i < request.eh().Length; i++) {
                    if (statusCode == request.eh()[i]) {
                        pendingError = new FilterRule("" + statusCode, statusText);
                    }
                }
            }

            // Any status of 400 or more builds a ResponseHandler. Its content type comes from
            // request.Me() when set, otherwise from the Content-Type response header.
            if (statusCode >= 400) {
                try
                {
                  string contentType = null;
                  if (!StringHelper.IsNullOrEmpty(request.Me())) {
                    contentType = request.Me();
                  }
                  else {
                    contentType = GetContentTypeHeader();
                  }
                  errorHandler = new ResponseHandler(contentType, request);
                  hasErrorHandler = true;
                  // The handler's error is used only when no listed-status FilterRule was already
                  // chosen.
                  if (pendingError == null) {
                      pendingError = errorHandler.a(statusCode);
                  }
                }
                catch (CompileException ex)
                {
                  // A CompileException while building the handler is written to the response log
                  // and not rethrown, so the request carries on without an error handler.
                  if (!StringHelper.IsNullOrEmpty(request.GetLogFile())) {
                     AppendLog(responseLog, FormatError(ex));
                  }
                }
            }
        } else {
            // Stage 0 marks the request as logged, so SendRequest's failure path does not log it
            // again.
            if (stage == 0) {
                requestLogged = true;
            }
        }
    }

    /// <summary>
    /// Response-stage completion with a recording attached copies the sent and received headers and
    /// the response body into the recording, then writes a new replay entry. Log flushing follows,
    /// and any error handler text is copied into errorMessage at either stage.
    /// </summary>
    void ProcessCompletion(int stage) {
        if (request.GetRecording() != null) {
            if (stage == 1) {
                string sentHeaders = connection.xn("SentHeaders");
                string receivedHeaders = connection.x();
                // Recorded header text uses the recording's own line break. CRLF is replaced only
                // when that break differs.
                if (!request.GetRecording().afz.Equals("\r\n")) {
                    sentHeaders = StringHelper.Replace(sentHeaders, "\r\n", request.GetRecording().afz);
                    receivedHeaders = StringHelper.Replace(receivedHeaders, "\r\n", request.GetRecording().afz);
                }

                request.GetRecording().G = sentHeaders.Trim();
                request.GetRecording().b = receivedHeaders.Trim();
              try {
                // The body is stored as base64 when the recording's a flag is set, and decoded in
                // charset otherwise. A CompileException leaves the previous value.
                if (request.GetRecording().a) {
                   request.GetRecording().o = StringHelper.ToBase64(connection.R());
                }
                else {
                  request.GetRecording().o = StringHelper.UP(connection.R(), charset);
                }
               } catch (CompileException) {}

                RecordValidationEntry();
            }
        }

        if (!StringHelper.IsNullOrEmpty(request.GetLogFile())) {
            if (stage == 0) {
                // The verbosity test comes first, so requestLog is never read when it was not
                // created.
                if (request.GetVerbosity() >= 3 && requestLog.ByteCount > 0) {
                    requestLog.Flush(request.GetVerbosity(), request.GetLogFile());
                }
            } else if (stage == 1) {
                if (request.GetVerbosity() >= 3) {
                    // When no response bytes were buffered, a header summary is logged under the
                    // response id so the response still appears at this level.
                    if (responseLog.ByteCount == 0)
                    {
                      var text = new CamlStringBuilder();
                      text.vQ("[Response: ").vQ(requestId).vQ("]\r\n[HTTP Headers]\r\n");
                      text.vQ(connection.t()).vQ("\r\n").vQ(connection.x());
                      Logger.V(request.GetLogFile()).a(request.GetVerbosity(), text.ToString());
                    }

                    if (responseLog.ByteCount > 0) {
                        responseLog.Flush(request.GetVerbosity() , request.GetLogFile());
                    }
                }

                // Level-2 summary, for example "[Response: 12] HTTP/1.1 200 OK, 512 Bytes
                // Transferred", using the connection's status line and byte count.
                if (!StringHelper.IsNullOrEmpty(connectionId)) {
                    Logger.V(request.GetLogFile()).a(2, "[Connection: {0}]\t[Response: {1}] {2}, {3} Bytes Transferred", connectionId, requestId, connection.t(),  connection.xn("BytesTransferred"));
                } else {
                    Logger.V(request.GetLogFile()).a(2, "[Response: {0}] {1}, {2} Bytes Transferred", requestId, connection.t(), connection.xn("BytesTransferred"));
                }
            }
        }

        // Once an error handler exists, its text replaces errorMessage after every completion,
        // including stage 0.
        if (hasErrorHandler) {
          errorMessage = errorHandler.a();
        }
    } // _response

    // Handle the reading of the response
    void ProcessData(int direction, byte[] data, int offset, int length) {
        // Empty chunks are ignored entirely: they are not recorded, not logged and not shown to
        // the error handler.
        if (length == 0) {
            return;
        }

        // Only response bytes are recorded. A CompileException from the recording buffer is
        // ignored, so the request continues.
        if (request.GetRecording() != null && direction == 1) {
            // Record the response bytes.
            if (direction == 1) {
                try {
                    request.GetRecording().c.r(data, offset, length);
                }
                catch (CompileException)
                {}
            }
        }

        /*
         * Log HTTP protocol data if LogLevel is 3 or greater
         */
        if (StringHelper.IsNullOrEmpty(request.GetLogFile()) == false && request.GetVerbosity() >= 3) {
            // Request bytes are logged unless hideRequestData is explicitly true. Response bytes
            // follow the same rule with hideResponseData.
            if (direction == 0 && (hideRequestData == null || hideRequestData.Value == false)) {
                 // Redaction decodes the bytes to a string and re-encodes the result as UTF-8, so
                 // what is logged is the redacted text rather than the original bytes.
                 if (redactLogs) {
                   string redacted = Redact(StringHelper.jP(data, offset, length), true);
                   try {
                     AppendLog(requestLog, StringHelper.ToUtf8Bytes(redacted));
                   }
                   catch (CompileException ex) {
                     AppendLog(requestLog, FormatError(ex));
                   }
                 }
                 else {
                   AppendLog(requestLog, data, offset, length);
                 }
            } else if (direction == 1 && (hideResponseData == null || hideResponseData.Value == false)) {
                 // Response bytes are logged as received, with no redaction.
                 AppendLog(responseLog, data, offset, length);
            }
        }

        // Let the error handler inspect the response body.
        if (direction == 1 && hasErrorHandler) {
            // The error handler sees each response chunk until one call returns a pending error.
            // After that it is not consulted.
            if (pendingError == null) {
              pendingError = errorHandler.R(data, offset, length);
            }
        }
    }

    void LogRedirect(String url, bool[] follow) {
        if (StringHelper.IsNullOrEmpty(request.GetLogFile()) == false && request.GetVerbosity() >= 2) {
            // Written at level 2 in the connection-tagged format even when connectionId is empty.
            Logger.V(request.GetLogFile()).a(2, "[Connection: {0}]\t[Request: {1}] Redirecting to {2}", connectionId, requestId, url);
        }
    }

    /**
     * Records the request and response in the replay file.
     */
    void RecordValidationEntry() {
        // Builds one pipe-separated entry line plus the lines it points at, and appends both to
        // the recording's file. Each section starts two lines after the previous end, because a
        // blank line follows each section. NextData is three past the last end.
        CamlStringBuilder entry = new CamlStringBuilder();
        // Worked numbers: t=1 with 4 header lines gives RequestHeaders=3,6. A 2-line body then
        // gives RequestLines=8,9, and NextData=12 becomes the new t.
        int start = request.GetRecording().t;
        int end = start;
        var body = new CamlStringBuilder();

        if (request.GetRecording().Y) {
            entry.vQ( "ValidateHTTPMethod=" + connection.I().ToUpper());
        }

        int count = 0;
        // Request headers are recorded unless hideRequestData is explicitly true. The count is the
        // number of pieces after splitting on the recording's line break.
        if (request.GetRecording().S && !(hideRequestData != null && hideRequestData.Value == true)) {
            //requestHeaders=232,342
            start += 2;
            count = StringHelper.sZ(request.GetRecording().G, request.GetRecording().afz).Length;
            if (entry.X() > 0) {
                entry.vQ( " | ");
            }
            end = start + count - 1;
            entry.vQ( "RequestHeaders=" + start + "," +
                      end
                  );
            start = end;

            body.vQ(request.GetRecording().G).vQ(request.GetRecording().afz);
            AppendLineBreak(body);
        }

        if (request.GetRecording().n &&
            !StringHelper.IsNullOrEmpty(request.GetRecording().o) &&
            (hideRequestData == null || hideRequestData.Value == false)) {
            start += 2;
            count = StringHelper.sZ(request.GetRecording().o, request.GetRecording().afz).Length;
            if (entry.X() > 0) {
                entry.vQ( " | ");
            }
            end = start + count - 1;
            entry.vQ( "RequestLines=" + start + "," + end);
            start = end;

            // The body type is guessed from its first character after trimming: "<" gives XML, "{"
            // or "[" gives JSON, anything else gives TEXT.
            string requestType = "TEXT";
            string requestBody = request.GetRecording().o.Trim();
            if (requestBody.StartsWith("<")) {
                requestType = "XML";
            } else if (requestBody.StartsWith("{") || requestBody.StartsWith("[")) {
            	requestType = "JSON";
            }

            entry.vQ( " | ").vQ("ValidateRequest=").vQ(requestType);
            // EncodeRequest is written when the recording keeps bodies as base64, so replay
            // re-encodes the submission before comparing.
            if (request.GetRecording().a) {
                if (entry.X() > 0) {
                    entry.vQ( " | ");
                }
                entry.vQ("EncodeRequest");
            }

            body.vQ(requestBody.Trim()).vQ(request.GetRecording().afz);
            AppendLineBreak(body);
        } else {
            if (entry.X() > 1) {
                entry.vQ( " | ");
            }
            // Written when the request body is not recorded, and ReplayRequest rejects -1 ranges
            // as a test problem.
            entry.vQ( "RequestLines=-1,-1");
        }

        if (request.GetRecording().O) {
            // The status code is the second space-separated word of the status line, for example
            // "200" from "HTTP/1.1 200 OK". It is omitted when there are fewer than two words.
            string[] statusParts = StringHelper.je(connection.t(), true, " ");
            if (statusParts.Length >= 2) {
                if (entry.X() > 0) {
                    entry.vQ( " | ");
                }
                entry.vQ("StatusCode=").vQ(statusParts[1]);
            }
        }

        // Response headers are recorded unless hideResponseData is explicitly true.
        if (request.GetRecording().p &&
            !(hideResponseData != null && hideResponseData.Value == true)) {
            //response=232,342
            start += 2;
            count = StringHelper.sZ(request.GetRecording().b, request.GetRecording().afz).Length;
            if (entry.X() > 0) {
                entry.vQ( " | ");
            }
            end = start + count - 1;
            entry.vQ( "ResponseHeaders=" + start + "," +
                      end
                  );
            start = end;

            body.vQ(request.GetRecording().b).vQ(request.GetRecording().afz);
            AppendLineBreak(body);
        }

        if (request.GetRecording().W &&
            (hideResponseData == null || hideResponseData.Value == false)) {
            string responseBody = "";
            // Base64 is used when the recording's u flag is set, matching the EncodeResponse flag
            // written just below.
            if (request.GetRecording().u) {
              try {
                responseBody = StringHelper.ToBase64(request.GetRecording().c.h());
              }
              catch (CompileException) {
              }
            } else {
                responseBody = StringHelper.Wq(request.GetRecording().c.h());
            }

            if (request.GetRecording().u) {
                if (entry.X() > 0) {
                    entry.vQ( " | ");
                }
                entry.vQ("EncodeResponse");
            }

            if (StringHelper.IsNullOrEmpty(responseBody.Trim()) == false) {
                start += 2;
                // Line breaks are normalised to CRLF, so "a\nb" and "a\r\nb" both become "a\r\nb"
                // before lines are counted.
                responseBody = StringHelper.Replace(responseBody, "\r\n", "\n");
                responseBody = StringHelper.Replace(responseBody, "\n", "\r\n");
                count = StringHelper.sZ(responseBody, request.GetRecording().afz).Length;
                if (entry.X() > 0) {
                    entry.vQ( " | ");
                }
                end = start + count - 1;
                entry.vQ( "ResponseLines=" + start + "," +
                          end
                      );
                body.vQ(responseBody.Trim()).vQ (request.GetRecording().afz);
                AppendLineBreak(body);
            } else { // No response specified, nothing to validate.
                if (entry.X() > 0) {
                    entry.vQ( " | ");
                }
                entry.vQ("ResponseLines=-1,-1");
            }
        }

        if (request.GetRecording().g) {
            if (entry.X() > 0) {
                entry.vQ( " | ");
            }
            entry.vQ("IgnoreOrder");
        }

        if (request.GetRecording().D) {
            if (entry.X() > 0) {
                entry.vQ( " | ");
            }
            entry.vQ("CaseInsensitive");
        }

        if (request.GetRecording().B) {
            if (entry.X() > 0) {
                entry.vQ( " | ");
            }
            // Pipes in the URL are written as %7C, because a raw pipe would split the entry.
            // ReplayRequest turns them back.
            entry.vQ("ValidateURL=").vQ(
                StringHelper.Replace(connection.f(), "|", "%7C"));
        }
        if (entry.X() > 0) {
            entry.vQ( " | ");
        }
        // The entry always ends with NextData, even when every section was skipped, in which case
        // end is still the starting t.
        entry.vQ("NextData=").vQ((end+3));
        entry.vQ(request.GetRecording().afz);
        //Write out the info
        try {
            // Write failures are ignored, and t is then not advanced, so the next entry reuses the
            // same line numbers.
            StringHelper.i(entry.ToString(), request.GetRecording().m, true);
            StringHelper.i(body.ToString(), request.GetRecording().m, true);
            request.GetRecording().t = end+3;
        } catch (CompileException) {
        }
    }

    void AppendLineBreak(CamlStringBuilder text) {
        text.vQ(request.GetRecording().afz);
    }

    /**
     * Formats the exception that was caused when communicating with the host
     * so it can be written to the response log.
     */
    byte[] FormatError(CompileException error) {
        // Message such as "[Request: 12] Exception: timeout", prefixed with the connection when
        // connectionId is set, returned as UTF-8. An encoding failure returns an empty array.
        string message;
        if (!StringHelper.IsNullOrEmpty(connectionId)) {
            message = StringHelper.Format("[Connection: {0}] [Request: {1}] Exception: {2}", connectionId, requestId, StringHelper.GetMessage(error));
        } else {
            message = StringHelper.Format("[Request: {0}] Exception: {1}", requestId, StringHelper.GetMessage(error));
        }
        byte[] bytes = new byte[0];
        try {
            bytes = StringHelper.ToUtf8Bytes(message);
        } catch (CompileException) {
        }
        byte[] result = bytes;
        return result;
    }

    /**
     * Translates a request failure into the matching exception.
     */
    void HandleFailure(Exception error) {
        // The error handler's text is preferred over the exception's message. The result can end
        // up as a FilterRule, a CompileException "404" or a ClientException. This method always
        // throws.
        string message = null;
        if (errorHandler != null) {
            message = errorHandler.a();
        }

        if (StringHelper.IsNullOrEmpty(message)) {
            message = StringHelper.GetMessage(error);
        }

        // When request.eD() is true, these connection-loss messages, a 504 status and refused
        // connections with the listed codes are turned into FilterRule carrying the status code.
        if (request.eD()) {
            if (message.Equals("Action impossible while not connected.")) {
                throw new FilterRule("" + statusCode, StringHelper.IsNullOrEmpty(message) ? statusText : message);
            }
            if (message.StartsWith("Connection failed: A connection attempt failed because the connected party did not properly respond after a period of time, or established connection failed because connected host has failed to respond")) {
                throw new FilterRule("" + statusCode, StringHelper.IsNullOrEmpty(message) ? statusText : message);
            }
            if (message.StartsWith("Connection failed: An existing connection was forcibly closed") ||
                message.StartsWith("Connection failed: Connection reset by peer")) {
                throw new FilterRule("" + statusCode, StringHelper.IsNullOrEmpty(message) ? statusText : message);
            }
            if (message.StartsWith("Connection Closed")) {
                throw new FilterRule("" + statusCode, StringHelper.IsNullOrEmpty(message) ? statusText : message);
            }
            if (message.Contains("An established connection was aborted by the software in your host machine")) {
                throw new FilterRule("" + statusCode, StringHelper.IsNullOrEmpty(message) ? statusText : message);
            }

            if (statusCode == 504) {
                throw new FilterRule("" + statusCode, StringHelper.IsNullOrEmpty(message) ? statusText : message);
            }

            if (error != null && error is ConnectionRefusedException) {
                ConnectionRefusedException refused = (ConnectionRefusedException)error;

                // Only these refusal codes are converted. Other refusals fall through to the
                // retry-message check.
                if (refused.K() == 276 ||
                    refused.K() == 163 ||
                    refused.K() == 10035 ||
                    refused.K() == 10052 ||
                    refused.K() == 10054 ||
                    refused.K() == 10060 ||
                    refused.K() == 32000
                ) {
                    string text = message;
                    if (StringHelper.IsNullOrEmpty(text) && !StringHelper.EqualsIgnoreCase(statusText,"OK")) {
                        text = statusText;
                    }
                    if (StringHelper.IsNullOrEmpty(text)) {
                        text = StringHelper.GetMessage(error);
                    }
                    throw new FilterRule("" + statusCode, text);
                }
            }
        }

        // Any message containing one of request.en()'s strings also becomes a FilterRule, whatever
        // eD() returned.
        string[] retryMessages = request.en();
        for (int i = 0; i < retryMessages.Length; i++) {
            string retryMessage = retryMessages[i];
            if (message.Contains(retryMessage)) {
                throw new FilterRule("" + statusCode, message);
            }
        }

        // Stored before throwing, so errorMessage still holds the text after the call fails.
        errorMessage = message;

        // A 404 status is reported with code "404". Every other case becomes ClientException.
        if (statusCode == 404) {
            throw new CompileException("404", StringHelper.IsNullOrEmpty(errorMessage) ? message : errorMessage );
        }

        throw new ClientException(StringHelper.IsNullOrEmpty(errorMessage) ? message : errorMessage );
    }

    /// <summary>
    /// Builds a Set-Cookie style string, for example value "abc", path "/" and secure give "abc;
    /// path=/; secure". Empty parts are left out.
    /// </summary>
    void StoreCookie(string name, string value, string expires, string domain, string path, bool secure) {
        string cookie = value;
        if (!StringHelper.IsNullOrEmpty(expires)) {
            cookie = cookie + "; expires=" + expires;
        }
        if (!StringHelper.IsNullOrEmpty(domain)) {
            cookie = cookie + "; domain=" + domain;
        }
        if (!StringHelper.IsNullOrEmpty(path)) {
            cookie = cookie + "; path=" + path;
        }
        if (secure) {
            cookie += "; secure";
        }

        // The first value for a name is stored as a string. A second value converts the entry to
        // an EventQueue holding both, and later values are appended to that queue.
        if (cookies.ContainsKey(name)) {
            if (cookies.r(name) is EventQueue) {
              ( (EventQueue)cookies.r(name)).Add(cookie);
            } else {
                EventQueue values = new EventQueue();
                values.Add((string)cookies.r(name));
                values.Add(cookie);
                cookies.Remove(name);
                cookies.s(name, values);
            }
        } else {
            cookies.s(name, cookie);
        }
    }

    /// <summary>
    /// Joins "name=value" pairs with "&amp;". Names are not encoded, byte values are base64 and
    /// strings are URL-encoded.
    /// </summary>
    static string EncodeFormFields(NameValueStore fields) {
        var text = new CamlStringBuilder();
        KeyEnumerator names = fields.i();

        while (names.Dn()) {
            string name = (string)names.DS();
            object value = fields.r(name);
            if (text.X() > 0) {
                text.vQ( "&");
            }
            text.vQ(name);
            text.vQ("=");
            // If encoding throws ClientException, the pair stays as "name=" with no value and the
            // loop moves on.
            try {
                text.vQ(value is byte[] ? StringHelper.ToBase64((byte[])value) : StringHelper.UrlEncode((string)value));
            } catch (ClientException) {}
        }
        string result = text.ToString();
        return result;
    }

    /**
     * Resizes a byte array to the given size - will append zero bytes if greater
     * than the original size, and will truncate data if less than the
     * original size.
     */
     private static byte[] Resize(byte[] data, int size) {
         // Always returns a new array. Growing pads with zeros, for example Resize([1,2,3], 5)
         // gives [1,2,3,0,0], and shrinking drops the tail.
         var resized = new byte[size];
         int count = (size < data.Length) ? size : data.Length;
         for (int i = 0; i < count; i++) {
             resized[i] = data[i];
         }
         byte[] result = resized;
         return result;
     }

     /**
      * Directly writes one array of bytes into another array of bytes.
      */
      private static void CopyInto(byte[] source, byte[] target, int offset) {
          // Copies the smaller of the source length and the room left after offset. Bytes that
          // would run past the target's end are not copied, and an offset past the end copies
          // nothing.
          int count = target.Length - offset;
          count = (count < source.Length) ? count : source.Length;

          for (int i = 0; i < count; i++) {
              target[(offset + i)] = source[i];
          }
      }

    //maps the provider log level to the http client log level
    static int ToClientLogLevel(int level) {
        // Provider levels 0 and 1 map to 0, 2 to 1, 3 to 2, and 4 or more to 3. ToLoggerLogLevel
        // reverses this for levels 1 to 4.
        if (level <= 1) {
            return 0;
        } else if (level == 2) {
            return 1;
        } else if (level == 3) {
            return 2;
        } else {
            return 3;
        }
    }

    //maps the http client log level to the provider log level
    static int ToLoggerLogLevel(int level) {
        // Client levels 0 and below map to 1, 1 to 2, 2 to 3, and 3 or more to 4.
        if (level <= 0) {
            return 1;
        } else if (level == 1) {
            return 2;
        } else if (level == 2) {
            return 3;
        } else {
            return 4;
        }
    }

    /// <summary>
    /// Returns the counter's value before advancing it. After 32767 is handed out, the counter
    /// restarts so the next id is 1, giving 0, 1, ..., 32767, 1, 2.
    /// </summary>
    static string NextRequestId() {
        int id;
        lock (counterLock)
        {
            id = requestCounter;
            if (requestCounter >= 32767) {
              requestCounter = 0;
            }
            requestCounter++;
        }

        string result = "" + id;
        return result;
    }

    /// <summary>
    /// Case-insensitive match on the three encoding names. Any other value, including one with
    /// extra text, returns false.
    /// </summary>
    static bool IsCompressed(string encoding) {
        if (StringHelper.EqualsIgnoreCase(encoding, "gzip") ||
            StringHelper.EqualsIgnoreCase(encoding, "compress") ||
            StringHelper.EqualsIgnoreCase(encoding, "deflate")) {
            return true;
        } else {
            return false;
        }
    }

    /// <summary>
    /// Listeners are notified only when events are enabled, but the status is always recorded and
    /// the authentication round count resets.
    /// </summary>
    void HandleStatus(int code, string text) {
      if (fireEvents) {
        if (headerSink != null) {
          ((IBodySink)headerSink).OnStatus(code, text);
        }
        if (secondaryListener != null) {
          secondaryListener.v(code, text);
        }
      }
      statusCode = code;
      statusText = text;
      authAttempts = 0;
    }

    void HandleInfo(string text, int code, string detail) {
      if (fireEvents) {
        if (headerSink != null) {
          headerSink.OnInfo(text, code, detail);
        }
        if (secondaryListener != null) {
          secondaryListener.H(text, code, detail);
        }
      }
    }

    /// <summary>
    /// A warning also resets the authentication round count.
    /// </summary>
    void HandleWarning(int code, string text) {
      if (fireEvents) {
        if (headerSink != null) {
          headerSink.OnWarning(code, text);
        }
        if (secondaryListener != null) {
          secondaryListener.J(code, text);
        }
      }
      authAttempts = 0;
    }

    void HandleError(int code, string text) {
      if (fireEvents) {
        if (headerSink != null) {
          headerSink.OnErrorMessage(code, text);
        }
        if (secondaryListener != null) {
          secondaryListener.S(code, text);
        }
      }
      // The status is not overwritten when StringHelper.IsGoogleAppEngine() returns true.
      if (!StringHelper.IsGoogleAppEngine()) {
        statusCode = code;
        statusText = text;
      }
    }

    /// <summary>
    /// Headers are stored under lowercase names, and repeats are joined with ",". For example
    /// "Vary: A" then "Vary: B" store "vary" as "A,B". Set-Cookie is left to the cookie event.
    /// </summary>
    void HandleHeader(string name, string value) {
      if (fireEvents) {
        if (headerSink != null) {
          headerSink.OnHeader(name, value);
        }
        if (secondaryListener != null) {
          secondaryListener.n(name, value);
        }
      }
      if (!StringHelper.EqualsIgnoreCase(name, "Set-Cookie")) {
        if (responseHeaders.ContainsKey(name.ToLower())) {
          value = responseHeaders.r(name.ToLower()) + "," + value;
        }
        responseHeaders.s(name.ToLower(), value);
      }
    }

    void HandleRedirect(string url, bool[] follow) {
      if (fireEvents) {
        if (headerSink != null) {
          headerSink.OnRedirect(url, follow);
        }
        if (secondaryListener != null) {
          secondaryListener.f(url, follow);
        }
      }
      // When connection.Y() is 1, the redirect is followed regardless of the listeners' choice,
      // and headers and cookies gathered so far are cleared so only the final response's remain.
      if (connection.Y() == 1) {
        follow[0] = true;
        responseHeaders.Clear();
        cookies.Clear();
      }
      LogRedirect(url, follow);
    }

    void HandleCookie(string name, string value, string expires, string domain, string path, bool secure) {
      if (fireEvents) {
        if (headerSink != null) {
          headerSink.OnCookie(name, value, expires, domain, path, secure);
        }
        if (secondaryListener != null) {
          secondaryListener.g(name, value, expires, domain, path, secure);
        }
      }
      // Cookies are kept when there is no request or when the request keeps cookies.
      if (request == null || request.KeepsCookies()) StoreCookie(name, value, expires, domain, path, secure);
    }

    /// <summary>
    /// A 401 is counted as an authentication round. When connection.E() is 1, the first round is
    /// hidden from listeners; when it is 4 or 5, the first two rounds are hidden. For example, 401,
    /// 401, then 200 with E() at 4 notifies listeners only of the 200.
    /// </summary>
    void HandleResponseStatus(string version, int code, string text) {
      if (code == 401) {
        authAttempts++;
        if (connection.E() == 1) {
          if (authAttempts > 1) {
            fireEvents = true;
          } else {
            fireEvents = false;
          }
        } else if (connection.E() == 4 || connection.E() == 5) {
          if (authAttempts > 2) {
            fireEvents = true;
          } else {
            fireEvents = false;
          }
        } else {
          fireEvents = true;
        }
      } else {
        fireEvents = true;
      }
      // fireEvents stays at the value chosen here, so the header, data and stage events that
      // follow a hidden 401 are hidden too.
      if (fireEvents) {
        if (headerSink != null) {
          ((IBodySink)headerSink).OnResponseStatus(version, code, text);
        }
        if (secondaryListener != null) {
          secondaryListener.D(version, code, text);
        }
      }
      httpVersion = version;
      statusCode = code;
      statusText = text;
    }

    /// <summary>
    /// Listener notification depends on fireEvents, but ProcessStage always runs, so logging and
    /// error detection do not depend on listeners.
    /// </summary>
    void HandleRequestStage(int stage) {
      if (fireEvents) {
        if (headerSink != null) {
          ((IBodySink)headerSink).OnRequestStage(stage);
        }
        if (secondaryListener != null) {
          secondaryListener.v(stage);
        }
      }
      ProcessStage(stage);
    }

    void HandleCompleted(int stage) {
      if (fireEvents) {
        if (headerSink != null) {
          ((IBodySink)headerSink).OnCompleted(stage);
        }
        if (secondaryListener != null) {
          secondaryListener.Q(stage);
        }
      }
      // Completion processing runs whether or not listeners were notified.
      ProcessCompletion(stage);
    }

    /// <summary>
    /// For response data with a secondary listener, the length comes from connection.h(), or from
    /// total during replay when that is 0. The same length then limits what ProcessData records and
    /// logs.
    /// </summary>
    void HandleData(int direction, long total, int kind, byte[] data) {
      int length = data.Length;
      if (fireEvents) {
        if (headerSink != null) {
          ((IBodySink)headerSink).OnData(direction, total, kind, data);
        }
        if (secondaryListener != null) {
          if (direction == 1) {
            length = connection.h();
            if (length == 0 && !StringHelper.IsNullOrEmpty(request.Mn())) {
              length = (int)total;
            }
          }
          secondaryListener.U(direction, data, 0, length);
        }
      }
      ProcessData(direction, data, 0, length);
    }

    void HandleLogLine(string line) {
      if (fireEvents) {
        if (headerSink != null) {
          ((IBodySink)headerSink).OnLogLine(line);
        }
        if (secondaryListener != null) {
          secondaryListener.D(line);
        }
      }
    }

    /// <summary>
    /// When accept[0] is false, CertificateFilter is asked with request.ec(), and its exceptions
    /// are ignored. Listeners may then change accept. The data, text and content type become what
    /// GetResponseText and GetResponseContentType return.
    /// </summary>
    void HandleResponseStored(byte[] data, string text, string contentType, string extra, bool[] accept) {
      if (!accept[0]) {
        try {
          accept[0] = CertificateFilter.AcceptsCertificate(request.ec(), request.GetLogFile(), data, accept[0]);
        } catch (Exception) {
        }
      }
      if (fireEvents) {
        if (headerSink != null) {
          ((IBodySink)headerSink).OnResponseStored(data, text, contentType, extra, accept);
        }
        if (secondaryListener != null) {
          secondaryListener.U(data, text, contentType, extra, accept);
        }
      }
      storedBytes = data;
      responseContentType = contentType;
      responseText = text;
    }

    void HandleAuthentication(int level, string message, string kind) {
      if (!StringHelper.IsNullOrEmpty(request.GetLogFile())) {
        // Only messages whose kind is "Kerberos" are logged, at the level mapped by
        // ToLoggerLogLevel. Other kinds are dropped.
        if (kind != null && TextHelper.EqualsIgnoreCase(kind, "Kerberos")) {
          if (!StringHelper.IsNullOrEmpty(connectionId)) {
            Logger.V(request.GetLogFile()).a(ToLoggerLogLevel(level), "[Connection: {0}]\t{1}", connectionId, message);
          } else {
            Logger.V(request.GetLogFile()).a(ToLoggerLogLevel(level), message);
          }
        }
      }
    }

    /// <summary>
    /// Adapter given to the pooled connection. Each callback calls the same-named Handle method on
    /// its one owning handler, which is why both listener interfaces are implemented.
    /// </summary>
    internal sealed class ConnectionEventForwarder : IHeaderSink, IBodySink {
      HttpRequestHandler handler;

      public ConnectionEventForwarder(HttpRequestHandler owner) {
        handler = owner;
      }

      public void OnStatus(int code, string text)
      {
        handler.HandleStatus(code, text);
      }

      public void OnInfo(string text, int code, String detail)
      {
        handler.HandleInfo(text, code, detail);
      }

      public void OnWarning(int code, string text)
      {
        handler.HandleWarning(code, text);
      }

      public void OnErrorMessage(int code, string text)
      {
        handler.HandleError(code, text);
      }

      public void OnHeader(string name, string value)
      {
        handler.HandleHeader(name, value);
      }

      public void OnRedirect(String url, bool[] follow)
      {
        handler.HandleRedirect(url, follow);
      }

      public void OnCookie(String name, String value, String expires, String domain, String path, bool secure) {
        handler.HandleCookie(name, value, expires, domain, path, secure);
      }

      public void OnResponseStatus(string version, int code, string text)
      {
        handler.HandleResponseStatus(version, code, text);
      }

      public void OnRequestStage(int stage)
      {
        handler.HandleRequestStage(stage);
      }
      public void OnCompleted(int stage)
      {
        handler.HandleCompleted(stage);
      }

      public void OnData(int direction, long total, int kind, byte[] data)
      {
        handler.HandleData(direction, total, kind, data);
      }

      public void OnLogLine(string line)
      {
        handler.HandleLogLine(line);
      }

      public void OnResponseStored(byte[] data, String text, String contentType, String extra, bool[] accept)
      {
        handler.HandleResponseStored(data, text, contentType, extra, accept);
      }

      public void OnAuthentication(int level, String message, String kind)
      {
        handler.HandleAuthentication(level, message, kind);
      }

    }

    /// <summary>
    /// Per-direction log buffer. Content holds the prefix written before each flush, and Buffer
    /// collects bytes until AppendLog decides to flush.
    /// </summary>
    internal sealed class ResponseLogBuffer {
        public int ByteCount = 0;
        public byte[] Content = null;
        /// <summary>
        /// Starts at 8192 bytes, and AppendLog keeps this size when it starts a new buffer.
        /// </summary>
        public byte[] Buffer = new byte[8192];

        /// <summary>
        /// "BinaryHex" selects hex output. Any other value, including null, logs the bytes as text.
        /// </summary>
        public string ContentEncoding = "";

        /// <summary>
        /// Writes the prefix and the first ByteCount bytes as one log entry. ByteCount is left as
        /// it is for AppendLog to reset.
        /// </summary>
        public void Flush(int level, string logFile) {
            CamlStringBuilder text = new CamlStringBuilder();
            text.vQ(StringHelper.Wq(Content));
            if (StringHelper.EqualsIgnoreCase(ContentEncoding, "BinaryHex")) {
                text.vQ(FormatHex(Buffer, 0, ByteCount));
            } else {
                text.vQ(StringHelper.jP(Buffer, 0, ByteCount));
            }

            Logger.V(logFile).a(level, text.ToString());
        }

        /// <summary>
        /// Writes a chunk that is too large for the buffer straight to the log, behind the same
        /// prefix.
        /// </summary>
        public void WriteBytes(int level, string logFile, byte[] data, int offset, int length) {
            CamlStringBuilder text = new CamlStringBuilder();
            text.vQ(StringHelper.Wq(Content));
            if (StringHelper.EqualsIgnoreCase(ContentEncoding, "BinaryHex")) {
                text.vQ(FormatHex(data, offset, length));
            } else {
                text.vQ(StringHelper.jP(data, offset, length));
            }

            Logger.V(logFile).a(level, text.ToString());
        }

        /// <summary>
        /// Renders bytes from offset up to end, exclusive, as two uppercase hex digits and a space,
        /// 16 per row, after a leading CRLF. For example 0x0A and 0xFF give "\r\n0A FF ".
        /// </summary>
        private string FormatHex(byte[] data, int offset, int end) {
            CamlStringBuilder text = new CamlStringBuilder("\r\n");
            int index = offset;
            int column = 0;
            while (index < end) {
                if (column >= 16) {
                    text.vQ("\r\n");
                    column = 0;
                }

                text.vQ(data[index].ToString("X02")).vQ(" ");
                column++;
                index++;
            }

            string result = text.ToString();
            return result;
        }
    }
  } //end internal class
} //end namespace
