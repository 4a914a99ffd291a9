/*
 * Turns named settings read from an HttpHeaderSet into one request configuration object, and
 * supplies the helpers that hold test expectations, a reusable native connection and server
 * certificate checks. RequestConfig.Configure is the single entry point: it runs a fixed series of
 * Apply methods, and each one reads its own keys and stores the results in fields that callers
 * later read through Get methods. Extra options that have no field of their own are added to
 * configLines as "Name=value" strings. SessionHandle wraps a NativeConnection that is opened,
 * reset and closed across requests, and CertificateVerifier decides whether a server certificate
 * is accepted from the sslcert setting.
 */
using System;
using System.Collections.Generic;
using System.IO.Compression;
using System.IO;
using System.Net;
using System.Runtime.CompilerServices;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.Security.Policy;
using System.Transactions;

namespace GoogleCalendarProvider
{
    /// <summary>
    /// Holds every option for one HTTP request; the field initializers are the values used when
    /// Configure finds nothing for a key, or when the parameterless constructor is used and
    /// Configure is never called.
    /// </summary>
    class RequestConfig
    {
        /// <summary>
        /// Lines such as "PreAuthenticate=true" built by ApplyInternalConfig; each Configure call
        /// appends to this list and never clears it.
        /// </summary>
        IList<String> configLines = new SimpleList<String>();
        /// <summary>
        /// Replaced as a whole by SetSensitiveParams, so anything added before that call is lost;
        /// ApplyLoggingSettings adds "Authorization" only after the replacement.
        /// </summary>
        SimpleList<String> sensitiveHeaders = new SimpleList<String>();
        ContentStream bodyStream = null;
        ObjectDictionary extraValues = new ObjectDictionary();
        KeyedRows<String, String> formFields = new KeyedRows<String, String>();
        String acceptHeader = null;
        String authType = null;
        String userDomain = null;
        String charset = "utf-8";
        String contentEncoding = null;
        String connectionPoolKey = null;
        String connectionId = null;
        String contentType = "application/x-www-form-urlencoded";
        String httpVersion = null;
        String ifModifiedSince = null;
        String kerberosSpn = null;
        String kerberosRealm = null;
        String kerberosKdc = null;
        String kerberosToken = null;
        String kerberosKeytabFile = null;
        String localHost = null;
        String localFile = null;
        String password = null;
        String referer = null;
        String sslCert = null;
        String sslClientCert = null;
        String sslClientCertPassword = null;
        String sslClientCertSubject = null;
        String sslClientCertType = null;
        /// <summary>
        /// Configure fills this from the "url" key only while it is still null, so a URL set
        /// earlier through SetTargetUrl takes precedence.
        /// </summary>
        protected internal String targetUrl = null;
        String user = null;
        String userAgent = null;
        bool followRedirects = true;
        bool persistConnection = true;
        int timeout = 60;
        int transferDataLimit = 102400;
        int httpInBufferSize = 262144;
        bool encodeSensitivePostData = false;
        bool hideRequest = false;
        bool hideResponse = false;
        String logFile = null;
        int verbosity = -1;
        String postData = null;
        bool isByteData = false;
        ExpectedResponse expectations = null;
        String errorMessageEncoding = null;
        RecordList<String> errorCodePaths = new RecordList<String>();
        RecordList<String> errorMessagePaths = new RecordList<String>();
        RecordList<RetryRule> retryRules = new RecordList<RetryRule>();
        String[] platformErrors = new String[0];
        bool retryOnCommonError = true;
        int[] retryStatusCodes = new int[0];
        String proxyServer = null;
        String proxyAuto = "false";
        int proxyPort = -1;
        String proxyUser = null;
        String proxyPassword = null;
        String proxyDomain = null;
        String proxyAuthToken = null;
        String proxySslType = "auto";
        String proxyExceptions = null;
        String firewallPassword = null;
        int firewallPort = 0;
        String firewallServer = null;
        String firewallType = null;
        String firewallUser = null;
        /// <summary>
        /// Builds the configuration and applies the settings at once; any failure reaches the
        /// caller as an HttpTestException.
        /// </summary>
        public RequestConfig(HttpHeaderSet b)
        {
            this.Configure(b);
        }
        /// <summary>
        /// Leaves every field at its initializer; callers set values through the Set methods or
        /// call Configure later.
        /// </summary>
        public RequestConfig()
        {
        }
        /// <summary>
        /// Applies all settings in a fixed order, and the order matters: ApplyAuthSettings must run
        /// before ApplyLoggingSettings, because the logging step reads authType to decide whether
        /// the Authorization header is sensitive. Retry settings are read inside ApplyBodySettings.
        /// </summary>
        public void Configure(HttpHeaderSet b) {
            try
            {
                {
                    // Keep-alive is read first and uses true as its ParseBool default, so
                    // connections persist unless the key turns it off.
                    persistConnection = GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("usehttpkeepalive"), true);
                    String urlValue;
                    String currentUrl = targetUrl;
                    // GetUrl may throw for a URL without an http or https scheme; an empty or
                    // missing value leaves targetUrl unchanged.
                    if (currentUrl == null) {
                        if (!String.IsNullOrEmpty(urlValue = GetUrl(b))) {
                            SetTargetUrl(urlValue);
                        }
                    }
                    connectionPoolKey = b.getValue("connectionpoolkey");
                    SetUserAgent(b.getValue("useragent"));
                    ApplyHeadersAndCookies(b);
                    ApplyTransferSettings(b);
                    ApplyAuthSettings(b);
                    ApplyLoggingSettings(b);
                    ApplyBodySettings(b);
                    // The current timeout is passed as the second argument, so the field
                    // initializer takes part when the key is absent.
                    SetTimeout(GoogleCalendarProvider.ConnectionStringUtil.WM(b.getValue("timeout"), timeout));
                    ApplyProxySettings(b);
                    ApplyFirewallSettings(b);
                    ApplyInternalConfig(b);
                }
            }
            catch (Exception e)
            {
                // Every exception from the Apply steps, including HttpTestException from
                // SetHttpVersion, is rewrapped, so callers only need to catch one exception type.
                throw new HttpTestException(GoogleCalendarProvider.ConnectionStringUtil.On(e));
            }
        }
        /// <summary>
        /// Copies the indexed header name and value pairs into extraValues, and the indexed cookie
        /// pairs into formFields.
        /// </summary>
        void ApplyHeadersAndCookies(HttpHeaderSet b)
        {
            int i2;
            if (b.getValueCount("header:name") > 0)
            {
                int nameCt = b.getValueCount("header:name");
                int valueCt = b.getValueCount("header:value");
                // Only complete pairs are used: with 3 names and 2 values, hdrCnt is 2 and the
                // third name is ignored.
                int hdrCnt = (nameCt < valueCt ? nameCt : valueCt);
				
                for (int i = 0; i < hdrCnt; i++)
                {
                    SetExtraValue(b.getValue("header:name", i), b.getValue("header:value", i));
                }
            }
			
            i2 = b.getValueCount("cookiename");
            i2 = (i2 < b.getValueCount("cookievalue") ? b.getValueCount("cookievalue") : i2);
            for (int i = 0; i < i2; i++)
            {
                AddFormField(b.getValue("cookiename", i), b.getValue("cookievalue", i));
            }
        }
        /// <summary>
        /// Reads the SSL, transfer and request header options; most keys are stored unchanged, even
        /// when missing.
        /// </summary>
        void ApplyTransferSettings(HttpHeaderSet b)
        {
            SetSslCert(b.getValue("sslcert"));
            SetLocalHost(b.getValue("localhost"));
            SetSslClientCert(b.getValue("SSLClientCert"));
            SetSslClientCertPassword(b.getValue("SSLClientCertPassword"));
            // A missing or empty SSLClientCertSubject is stored as "*" rather than left null.
            SetSslClientCertSubject(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("SSLClientCertSubject")) ? "*" : b.getValue("SSLClientCertSubject"));
            SetSslClientCertType(b.getValue("SSLClientCertType"));
            // The content type is replaced only when the key has a value, so the form-urlencoded
            // initializer stays otherwise.
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("contenttype"))))
                SetContentType(b.getValue("contenttype"));
            SetHttpVersion(b.getValue(""));
            SetTransferDataLimit(b.getValue("TransferDataLimit"));
            SetIfModifiedSince(b.getValue("ifmodifiedsince"));
            // The current followRedirects value, true by default, is the ParseBool default, so an
            // absent key keeps redirects on.
            SetFollowRedirects(GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("followredirects"), followRedirects));
            SetAcceptHeader(b.getValue("accept"));
            SetReferer(b.getValue("referer"));
            SetLocalFile(b.getValue("localfile"));
            SetContentEncoding(b.getValue("contentencoding"));
            SetHttpInBufferSize(GoogleCalendarProvider.ConnectionStringUtil.WM(b.getValue("HttpInBufferSize"), httpInBufferSize));
        }
        /// <summary>
        /// Stores credentials and Kerberos options unchanged; missing keys set the fields back to
        /// whatever getValue returns for them.
        /// </summary>
        void ApplyAuthSettings(HttpHeaderSet b)
        {
            SetUser(b.getValue("user"));
            SetPassword(b.getValue("password"));
            SetUserDomain(b.getValue(""));
            SetAuthType(b.getValue("authentication"));
            SetKerberosSpn(b.getValue("kerberosspn"));
            SetKerberosRealm(b.getValue("kerberosrealm"));
            SetKerberosKdc(b.getValue("kerberoskdc"));
            SetKerberosToken(b.getValue("kerberostoken"));
            SetKerberosKeytabFile(b.getValue("kerberosKeytabFile"));
        }
        /// <summary>
        /// Reads the logging and masking options; sensitive URL parameters and the Basic-auth
        /// Authorization header are recorded in sensitiveHeaders.
        /// </summary>
        void ApplyLoggingSettings(HttpHeaderSet b)
        {
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty("verbosity")))
            {
                SetLogFile(b.getValue("logfile"));
                SetVerbosity(b.getValue("verbosity"));
                SetHideRequest(GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("hidingrequest"), false));
                SetHideResponse(GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("hidingreponse"), false));
                this.SetConnectionId(b.getValue("connectionid"));
                String sensitiveParams;
                // The Authorization header is added only when sensitiveurlparams has a value and
                // the authentication type equals "basic", compared without regard to case.
                if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(sensitiveParams = b.getValue("sensitiveurlparams")))) {
                    SetSensitiveParams(sensitiveParams);
                    if (this.authType != null && GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(this.authType, "basic")) {
                        sensitiveHeaders.Add("Authorization");
                    }
                }
            }
        }
        /// <summary>
        /// Reads the body source, charset, retry and error options, plus the flags for the raw body
        /// and the test expectations.
        /// </summary>
        void ApplyBodySettings(HttpHeaderSet b)
        {
            // SetBodyFile wraps any failure to open the file in an HttpTestException with a fixed
            // message.
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("attachfile"))))
                SetBodyFile(b.getValue("attachfile"));
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("charset"))))
                this.SetCharset(b.getValue("charset"));
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("retryoncommonerror"))))
                SetRetryOnCommonError(GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("retryoncommonerror"), true));
            // The pieces returned by II are copied one by one into a new array, which replaces the
            // empty default.
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("platformerrors"))))
            {
                String[] strs = GoogleCalendarProvider.ConnectionStringUtil.II(b.getValue("platformerrors"), true);
                platformErrors = new String[strs.Length];
                for (int i = 0; i < platformErrors.Length; i++)
                {
                    platformErrors[i] = strs[i];
                }
            }
            ApplyRetrySettings(b);
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("encodingsensitivepostdata"))))
                SetEncodeSensitivePostData(GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("encodingsensitivepostdata"), false));
            this.postData = b.getValue("");
            // isByteData is its own ParseBool default, so a repeated Configure without the key
            // keeps the earlier value.
            isByteData = GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("__httpTestFileIsByteData"), isByteData);
            {
                String testFile;
                String testRules;
                if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(testFile = b.getValue(""))))
                    expectations = ParseExpectations(testFile, testRules = b.getValue(""));
            }
        }
        /// <summary>
        /// Builds an ExpectedResponse from a test file value and a rules string; only when
        /// ContentDetector reports the file does it read the file text, which sets the line
        /// separator and the expected line count.
        /// </summary>
        static ExpectedResponse ParseExpectations(String str, String str2)
        {
            String trText = null;
            ExpectedResponse testRules = new ExpectedResponse();
            bool isTrFile = new ContentDetector(str).L();
            if (isTrFile)
            {
                trText = GoogleCalendarProvider.ConnectionStringUtil.H(str, "utf-8");
            }
            testRules.lineSeparator = "\r\n";
            // CRLF stays the separator unless the text has no CRLF but at least one LF; text
            // containing both keeps CRLF.
            if (isTrFile && trText.IndexOf("\r\n") <= -1 && trText.IndexOf("\n") > -1)
            {
                testRules.lineSeparator = "\n";
            }
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(trText)))
            {
                // The expected line count is the number of pieces Ip returns for the separator,
                // plus 3; empty or unread text gives 1.
                testRules.expectedLineCount = GoogleCalendarProvider.ConnectionStringUtil.Ip(trText, testRules.lineSeparator).Length + 3;
            }
            else
                testRules.expectedLineCount = 1;
            testRules.testFile = str;
            // Without a rules string, request and response lines are compared by default and every
            // other flag stays false.
            if (GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(str2))
            {
                testRules.hasRequestLines = testRules.hasResponseLines = true;
                return testRules;
            }
            String[] strings = GoogleCalendarProvider.ConnectionStringUtil.Ip(str2, ",");
            // Each recognised token, matched without regard to case, turns on one flag; unknown
            // tokens are skipped and repeats have no further effect.
            for (int i = 0; i < strings.Length; i++)
            {
                if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "statuscode"))
                    testRules.hasStatusCode = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "requestheaders"))
                    testRules.hasRequestHeaders = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "responseheaders"))
                    testRules.hasResponseHeaders = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "requestlines"))
                    testRules.hasRequestLines = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "responselines"))
                    testRules.hasResponseLines = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "validateurl"))
                    testRules.validateUrl = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "validatehttpmethod"))
                    testRules.validateHttpMethod = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "ignoreorder"))
                    testRules.ignoreOrder = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "caseinsensitive"))
                    testRules.caseSensitive = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "encoderequest"))
                    testRules.encodeRequest = true;
                else if (GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(strings[i], "encoderesponse"))
                    testRules.encodeResponse = true;
            }
            return testRules;
        }
        /// <summary>
        /// Stores the proxy options; proxy_ssltype replaces the "auto" default only when the key
        /// returns a non-null value.
        /// </summary>
        void ApplyProxySettings(HttpHeaderSet b)
        {
            proxyServer = b.getValue("proxy_server");
            proxyAuto = b.getValue("proxy_auto");
            // 0 is passed here, not the -1 field initializer.
            proxyPort = GoogleCalendarProvider.ConnectionStringUtil.WM(b.getValue("proxy_port"), 0);
            proxyUser = b.getValue("proxy_user");
            proxyPassword = b.getValue("proxy_password");
            String sslType = b.getValue("proxy_ssltype");
            if (sslType != null)
            {
                proxySslType = b.getValue("proxy_ssltype");
            }
            proxyAuthToken = b.getValue("proxy_authtoken");
            proxyDomain = b.getValue("");
            proxyExceptions = b.getValue("proxy_exceptions");
        }
        /// <summary>
        /// Stores the firewall options as read, with 0 passed as the second argument for the port
        /// and "" for the type.
        /// </summary>
        void ApplyFirewallSettings(HttpHeaderSet b)
        {
            firewallServer = b.getValue("firewall_server");
            firewallPort = GoogleCalendarProvider.ConnectionStringUtil.WM(b.getValue("firewall_port"), 0);
            firewallUser = b.getValue("firewall_user");
            firewallPassword = b.getValue("firewall_password");
            firewallType = GoogleCalendarProvider.ConnectionStringUtil.Wu(b.getValue("firewall_type"), "");
        }
        /// <summary>
        /// Turns boolean and free-form keys into configLines entries for the connection layer.
        /// </summary>
        void ApplyInternalConfig(HttpHeaderSet b)
        {
            {
                {
                    if (b.getValueCount("internalconfig") > 0)
                    {
                        int strCt;
                        if ((strCt = b.getValueCount("internalconfig")) > 0)
                        {
                            for (int i = 0; i < strCt; i++)
                            {
                                this.AddConfigLine(b.getValue("internalconfig", i));
                            }
                        }
                    }
                    {
                        String recFile = b.getValue("recordtofile");
                        if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(recFile)))
                        {
                            // The file name is wrapped in double quotes, so a value of out.txt
                            // becomes RecordToFile="out.txt".
                            this.AddConfigLine("RecordToFile=\"" + recFile + "\"");
                        }
                    }
                    // The two security API options exclude each other: when both are true, only
                    // UseInternalSecurityAPI is added.
                    if (GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("UseInternalSecurityAPI"), false))
                    {
                        this.AddConfigLine("UseInternalSecurityAPI=true");
                    }
                    else if (GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("UseManagedSecurityAPI"), false))
                    {
                        this.AddConfigLine("UseManagedSecurityAPI=true");
                    }
                    if (GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("UsePlatformHTTP"), false))
                    {
                        this.AddConfigLine("UsePlatformHTTPClient=true");
                    }
                    if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("SSLEnabledProtocols"))))
                    {
                        this.AddConfigLine("SSLEnabledProtocols=" + b.getValue("SSLEnabledProtocols"));
                    }
                    if (GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("PreAuthenticate"), false))
                    {
                        this.AddConfigLine("PreAuthenticate=true");
                    }
                    // This line is added only when the key is present, and then as the parsed
                    // value, for example "PostDataAfterNegotiate=False".
                    if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("PostDataAfterNegotiate"))))
                    {
                        this.AddConfigLine("PostDataAfterNegotiate=" + GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("PostDataAfterNegotiate"), true));
                    }
                    // Unlike the other entries, this one is added on every call, with true as the
                    // ParseBool default when the key is missing.
                    this.AddConfigLine("AlwaysFireStartTransfer=" + GoogleCalendarProvider.ConnectionStringUtil.ParseBool(b.getValue("AlwaysFireStartTransfer"), true));
                }
            }
        }
        public String GetAcceptHeader()
        {
            return acceptHeader;
        }
        public void SetAcceptHeader(String str)
        {
            acceptHeader = str;
        }
        public ContentStream GetBodyStream()
        {
            return bodyStream;
        }
        /// <summary>
        /// Opens the file as the request body; any open failure becomes an HttpTestException and
        /// the original exception is dropped.
        /// </summary>
        public void SetBodyFile(String filename)
        {
            try
            {
                SetBodyStream(new FileContentStream(filename));
            }
            catch (Exception e)
            {
                throw new HttpTestException("Unable to open the file.");
            }
        }
        /// <summary>
        /// A null stream leaves the current body in place; a stream that is not a ContentStream
        /// makes the cast throw InvalidCastException.
        /// </summary>
        public void SetBodyStream(Stream stream)
        {
            if (stream != null)
            {
                bodyStream = (ContentStream)stream;
            }
        }
        public String GetUserDomain()
        {
            return userDomain;
        }
        public void SetUserDomain(String s)
        {
            userDomain = s;
        }
        public String GetAuthType()
        {
            return authType;
        }
        public void SetAuthType(String s)
        {
            authType = s;
        }
        public String GetCharset()
        {
            return charset;
        }
        public void SetCharset(String s)
        {
            charset = s;
        }
        public KeyedRows<String, String> GetFormFields()
        {
            return formFields;
        }
        /// <summary>
        /// Cookie pairs read from the settings are stored here through this method.
        /// </summary>
        public void AddFormField(String str, String str2)
        {
            formFields.Put(str, str2);
        }
        public IList<String> GetConfigLines()
        {
            return configLines;
        }
        public void AddConfigLine(String str)
        {
            configLines.Add(str);
        }
        public String GetConnectionId()
        {
            return connectionId;
        }
        public void SetConnectionId(String s)
        {
            connectionId = s;
        }
        public String GetConnectionPoolKey()
        {
            return connectionPoolKey;
        }
        public String GetContentEncoding()
        {
            return contentEncoding;
        }
        public void SetContentEncoding(String s)
        {
            contentEncoding = s;
        }
        public String GetContentType()
        {
            return contentType;
        }
        public void SetContentType(String s)
        {
            contentType = s;
        }
        public bool GetEncodeSensitivePostData()
        {
            return encodeSensitivePostData;
        }
        public void SetEncodeSensitivePostData(bool b)
        {
            encodeSensitivePostData = b;
        }
        /// <summary>
        /// Reads the retry status codes, the error message encoding and the error paths; each path
        /// entry is added to the existing lists rather than replacing them.
        /// </summary>
        public void ApplyRetrySettings(HttpHeaderSet b)
        {
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("retrystatuscodes"))))
            {
                // The status codes array is rebuilt with one mf result per piece that II returns.
                String[] vals = GoogleCalendarProvider.ConnectionStringUtil.II(b.getValue("retrystatuscodes"), true);
                retryStatusCodes = new int[vals.Length];
                for (int i = 0; i < vals.Length; i++)
                {
                    retryStatusCodes[i] = GoogleCalendarProvider.ConnectionStringUtil.mf(vals[i]);
                }
            }
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("errormessageencoding"))))
                SetErrorMessageEncoding(b.getValue("errormessageencoding"));
            int vals2;
            if ((vals2 = b.getValueCount("errorcodepath")) > 0)
            {
                for (int i = 0; i < vals2; i++)
                {
                    errorCodePaths.Add(b.getValue("errorcodepath", i));
                }
            }
            if ((vals2 = b.getValueCount("errormessagepath")) > 0)
            {
                for (int i = 0; i < vals2; i++)
                {
                    errorMessagePaths.Add(b.getValue("errormessagepath", i));
                }
            }
            if ((vals2 = b.getValueCount("errorretrypath")) > 0)
            {
                // One match mode applies to every rule in this call: EQUALS unless retrymatch is
                // "CONTAINS", compared without regard to case.
                String retryMatcht = "EQUALS";
                if (!GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(b.getValue("retrymatch")) && GoogleCalendarProvider.ConnectionStringUtil.EqualsIgnoreCase(b.getValue("retrymatch"), "CONTAINS"))
                {
                    retryMatcht = "CONTAINS";
                }
                // The i-th errorretrypath and errorretryvalue entries build rule i; max retries
                // and wait time are passed only when at least i+1 values exist for those keys, so
                // with 3 paths and 1 wait time only the first rule receives one.
                for (int i = 0; i < vals2; i++)
                {
                    RetryRule retryort = new RetryRule("");
                    retryort.M(b.getValue("errorretrypath", i));
                    retryort.I(b.getValue("errorretryvalue", i));
                    if (b.getValueCount("errormaxreqretries") > i)
                    {
                        retryort.B(GoogleCalendarProvider.ConnectionStringUtil.WM(b.getValue("errormaxreqretries", i), -1));
                    }
                    if (b.getValueCount("errorretrywaittime") > i)
                    {
                        retryort.Q(GoogleCalendarProvider.ConnectionStringUtil.WM(b.getValue("errorretrywaittime", i), -1));
                    }
                    retryort.S(retryMatcht);
                    retryRules.Add(retryort);
                }
            }
        }
        public RecordList<String> GetErrorCodePaths()
        {
            return errorCodePaths;
        }
        public String GetErrorMessageEncoding()
        {
            return errorMessageEncoding;
        }
        public void SetErrorMessageEncoding(String s)
        {
            errorMessageEncoding = s;
        }
        public RecordList<String> GetErrorMessagePaths()
        {
            return errorMessagePaths;
        }
        public String GetFirewallPassword()
        {
            return firewallPassword;
        }
        public int GetFirewallPort()
        {
            return firewallPort;
        }
        public String GetFirewallServer()
        {
            return firewallServer;
        }
        public String GetFirewallType()
        {
            return firewallType;
        }
        public String GetFirewallUser()
        {
            return firewallUser;
        }
        public ObjectDictionary GetExtraValues()
        {
            return extraValues;
        }
        /// <summary>
        /// Returns null when the key is absent instead of throwing; a value that is not a String
        /// makes the cast throw.
        /// </summary>
        public String GetExtraValue(String str)
        {
            if (extraValues.ContainsKey(str))
            {
                return (String)extraValues.M(str);
            }
            return null;
        }
        public void SetExtraValue(String str, String str2)
        {
            extraValues.H(str, str2);
        }
        public bool GetFollowRedirects()
        {
            return followRedirects;
        }
        public void SetFollowRedirects(bool b)
        {
            followRedirects = b;
        }
        public bool GetHideRequest()
        {
            return hideRequest;
        }
        public void SetHideRequest(bool b)
        {
            hideRequest = b;
        }
        public bool GetHideResponse()
        {
            return hideResponse;
        }
        public void SetHideResponse(bool b)
        {
            hideResponse = b;
        }
        public String GetPostData()
        {
            return postData;
        }
        public bool GetIsByteData()
        {
            return isByteData;
        }
        public String GetHttpVersion()
        {
            return httpVersion;
        }
        /// <summary>
        /// Normalises the version: "1" and "1.0" become "1.0", "1.1" and "2.0" stay as they are, an
        /// empty or null value gives "1.1", and anything else, such as "2", throws
        /// HttpTestException.
        /// </summary>
        public void SetHttpVersion(String s)
        {
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(s)))
            {
                String sv;
                if ((sv = s).Equals("1.0") || sv.Equals("1"))
                {
                    httpVersion = "1.0";
                }
                else if (sv.Equals("1.1"))
                {
                    httpVersion = "1.1";
                }
                else if (sv.Equals("2.0"))
                {
                    httpVersion = "2.0";
                }
                else
                    throw new HttpTestException("Unknown HTTP Protocol version: " + s);
            }
            else
                httpVersion = "1.1";
        }
        public String GetIfModifiedSince()
        {
            return ifModifiedSince;
        }
        public void SetIfModifiedSince(String s)
        {
            ifModifiedSince = s;
        }
        public String GetKerberosSpn()
        {
            return kerberosSpn;
        }
        public void SetKerberosSpn(String s)
        {
            kerberosSpn = s;
        }
        public String GetKerberosRealm()
        {
            return kerberosRealm;
        }
        public void SetKerberosRealm(String s)
        {
            kerberosRealm = s;
        }
        public String GetKerberosKdc()
        {
            return kerberosKdc;
        }
        public void SetKerberosKdc(String s)
        {
            kerberosKdc = s;
        }
        public String GetKerberosToken()
        {
            return kerberosToken;
        }
        public void SetKerberosToken(String s)
        {
            kerberosToken = s;
        }
        public String GetKerberosKeytabFile()
        {
            return kerberosKeytabFile;
        }
        public void SetKerberosKeytabFile(String s)
        {
            kerberosKeytabFile = s;
        }
        public String GetLocalFile()
        {
            return localFile;
        }
        public void SetLocalFile(String s)
        {
            localFile = s;
        }
        public String GetLocalHost()
        {
            return localHost;
        }
        public void SetLocalHost(String s)
        {
            localHost = s;
        }
        public String GetLogFile()
        {
            return logFile;
        }
        public void SetLogFile(String s)
        {
            logFile = s;
        }
        public ExpectedResponse GetExpectations()
        {
            return expectations;
        }
        public String GetPassword()
        {
            return password;
        }
        public void SetPassword(String s)
        {
            password = s;
        }
        public String GetProxyAuto()
        {
            return proxyAuto;
        }
        public String GetProxyDomain()
        {
            return proxyDomain;
        }
        public String GetProxyAuthToken()
        {
            return proxyAuthToken;
        }
        public String GetProxyExceptions()
        {
            return proxyExceptions;
        }
        public String GetProxyPassword()
        {
            return proxyPassword;
        }
        public int GetProxyPort()
        {
            return proxyPort;
        }
        public String GetProxyServer()
        {
            return proxyServer;
        }
        public String GetProxySslType()
        {
            return proxySslType;
        }
        public String GetProxyUser()
        {
            return proxyUser;
        }
        public String GetReferer()
        {
            return referer;
        }
        public void SetReferer(String s)
        {
            referer = s;
        }
        public bool GetRetryOnCommonError()
        {
            return retryOnCommonError;
        }
        public void SetRetryOnCommonError(bool b)
        {
            retryOnCommonError = b;
        }
        public RecordList<RetryRule> GetRetryRules()
        {
            return retryRules;
        }
        public String[] GetPlatformErrors()
        {
            return platformErrors;
        }
        public int[] GetRetryStatusCodes()
        {
            return retryStatusCodes;
        }
        /// <summary>
        /// Replaces sensitiveHeaders completely with the list built from the pieces of s.
        /// </summary>
        public void SetSensitiveParams(String s)
        {
            sensitiveHeaders = GoogleCalendarProvider.ConnectionStringUtil.Om(GoogleCalendarProvider.ConnectionStringUtil.II(s, true));
        }
        public SimpleList<String> GetSensitiveHeaders()
        {
            return sensitiveHeaders;
        }
        public String GetSslCert()
        {
            return sslCert;
        }
        public void SetSslCert(String s)
        {
            sslCert = s;
        }
        public String GetSslClientCert()
        {
            return sslClientCert;
        }
        public void SetSslClientCert(String s)
        {
            sslClientCert = s;
        }
        public String GetSslClientCertPassword()
        {
            return sslClientCertPassword;
        }
        public void SetSslClientCertPassword(String s)
        {
            sslClientCertPassword = s;
        }
        public String GetSslClientCertSubject()
        {
            return sslClientCertSubject;
        }
        public void SetSslClientCertSubject(String s)
        {
            sslClientCertSubject = s;
        }
        public String GetSslClientCertType()
        {
            return sslClientCertType;
        }
        public void SetSslClientCertType(String s)
        {
            sslClientCertType = s;
        }
        public int GetTransferDataLimit()
        {
            return transferDataLimit;
        }
        /// <summary>
        /// The current limit, 102400 by default, is passed as the second argument to WM.
        /// </summary>
        public void SetTransferDataLimit(String s)
        {
            SetTransferDataLimitValue(GoogleCalendarProvider.ConnectionStringUtil.WM(s, transferDataLimit));
        }
        public void SetTransferDataLimitValue(int i)
        {
            transferDataLimit = i;
        }
        public int GetHttpInBufferSize()
        {
            return httpInBufferSize;
        }
        public void SetHttpInBufferSize(int i)
        {
            httpInBufferSize = i;
        }
        public int GetTimeout()
        {
            return timeout;
        }
        public void SetTimeout(int i)
        {
            timeout = i;
        }
        public String GetTargetUrl()
        {
            return targetUrl;
        }
        public void SetTargetUrl(String s)
        {
            targetUrl = s;
        }
        public String GetUser()
        {
            return user;
        }
        public void SetUser(String s)
        {
            user = s;
        }
        public String GetUserAgent()
        {
            return userAgent;
        }
        public void SetUserAgent(String s)
        {
            userAgent = s;
        }
        public bool GetPersistConnection()
        {
            return persistConnection;
        }
        public int GetVerbosity()
        {
            return verbosity;
        }
        /// <summary>
        /// 1 is passed as the second argument here, not the -1 field initializer.
        /// </summary>
        public void SetVerbosity(String s)
        {
            verbosity = GoogleCalendarProvider.ConnectionStringUtil.WM(s, 1);
        }
        String GetUrl(HttpHeaderSet b)
        {
            {
                {
                    String url = b.getValue("url");
                    if ((url != null) && !(url.ToLower().StartsWith("http://") || url.ToLower().StartsWith("https://")))
                    {
                        throw ErrorFactory.F("HttpException", "The url must begin with http:// or https://", new object[0]);
                    }
                    return url;
                }
            }
        }
    }
    /// <summary>
    /// Flags and data that ParseExpectations fills in, describing which parts of an exchange to
    /// compare against the test file.
    /// </summary>
    internal class ExpectedResponse
    {
        public bool hasStatusCode = false;
        public bool hasResponseHeaders = false;
        public bool hasRequestHeaders = false;
        public bool hasResponseLines = false;
        public bool hasRequestLines = false;
        public bool validateUrl = false;
        public bool validateHttpMethod = false;
        public bool caseSensitive = false;
        public bool ignoreOrder = false;
        public bool encodeRequest = false;
        public bool encodeResponse = false;
        public String lineSeparator = null;
        /// <summary>
        /// Set by ParseExpectations to 1 or to the piece count plus 3.
        /// </summary>
        public int expectedLineCount;
        public String testFile = null;
        public OptionSet options = new OptionSet();
        public String headerFilter = null;
        public String bodyFilter = null;
        public String urlFilter = null;
        /// <summary>
        /// Writes the set flags as comma-separated names in a fixed order, followed by the line
        /// separator and the test file when present; with only hasStatusCode and ignoreOrder set,
        /// the result is "StatusCode,IgnoreOrder".
        /// </summary>
        public override String ToString()
        {
            TextBuffer a = new TextBuffer();
            if (hasStatusCode)
            {
                a.Append("StatusCode");
            }
            if (hasRequestHeaders)
            {
                AppendSeparator(a);
                a.Append("RequestHeaders");
            }
            if (hasResponseHeaders)
            {
                AppendSeparator(a);
                a.Append("ResponseHeaders");
            }
            if (hasRequestLines)
            {
                AppendSeparator(a);
                a.Append("RequestLines");
            }
            if (hasResponseLines)
            {
                AppendSeparator(a);
                a.Append("ResponseLines");
            }
            if (validateUrl)
            {
                AppendSeparator(a);
                a.Append("ValidateUrl");
            }
            if (validateHttpMethod)
            {
                AppendSeparator(a);
                a.Append("ValidateHttpMethod");
            }
            if (ignoreOrder)
            {
                AppendSeparator(a);
                a.Append("IgnoreOrder");
            }
            if (caseSensitive)
            {
                AppendSeparator(a);
                a.Append("CaseSensitive");
            }
            if (encodeRequest)
            {
                AppendSeparator(a);
                a.Append("EncoderRequest");
            }
            if (encodeResponse)
            {
                AppendSeparator(a);
                a.Append("EncoderResponse");
            }
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(lineSeparator)))
            {
                AppendSeparator(a);
                a.Append("LineSeparator=").Append(lineSeparator);
            }
            if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(testFile)))
            {
                AppendSeparator(a);
                a.Append("HttpTestFile=").Append(testFile);
            }
            return a.ToString();
        }
        /// <summary>
        /// Adds a comma only when a.J() is positive, so the first name written has none in front of
        /// it.
        /// </summary>
        void AppendSeparator(TextBuffer a)
        {
            if (a.J() > 0)
            {
                a.Append(",");
            }
        }
    }
    /// <summary>
    /// Owns one NativeConnection for its whole life; Open sets the target, Reset prepares it for
    /// the next request, and Close disposes it.
    /// </summary>
    internal class SessionHandle
    {
        String keepAliveKey;
        long transferredBytes = 0;
        int timeout;
        private NativeConnection connection = null;
        public SessionHandle(String keepAliveKey, int timeout)
        {
            this.keepAliveKey = keepAliveKey;
            connection = new NativeConnection(null);
            this.timeout = timeout;
            // Keep-alive lines are sent only for a non-null, non-empty key; null or "" leaves the
            // connection at its defaults.
            if (this.keepAliveKey != null)
            {
                if (this.keepAliveKey.Length> 0)
                {
                    connection.YD("KeepAlive=True");
                    connection.YD("PreserveConnection=true");
                }
            }
        }
        /// <summary>
        /// Returns the keep-alive key given to the constructor, not the host parsed from a URL.
        /// </summary>
        internal String GetHost()
        {
            return keepAliveKey;
        }
        internal long GetTransferredBytes()
        {
            return transferredBytes;
        }
        /// <summary>
        /// Connected only when both i() and B() on the connection return true.
        /// </summary>
        internal bool IsConnected()
        {
            bool flag;
            if (connection.i() && connection.B())
            {
                flag = true;
            }
            else
            {
                flag = false;
            }
            return flag;
        }
        internal String GetServerInfo()
        {
            return connection.J();
        }
        /// <summary>
        /// The host and scheme must be applied before Yo receives the URL; a relative or malformed
        /// URL makes System.Uri throw UriFormatException before anything is sent.
        /// </summary>
        public void Open(String url)
        {
            ApplyUrl(url);
            connection.Yo(url);
        }
        public NativeConnection AttachAuth(AuthScheme response)
        {
            connection.w(response);
            return connection;
        }
        /// <summary>
        /// A negative l keeps the current byte count, while 0 or more replaces it. The
        /// Persistent-Auth entry is read before G() and K() run, and if it was "true",
        /// PostDataAfterNegotiate=false is added afterwards.
        /// </summary>
        public void Reset(long l)
        {
            if (l >= 0)
            {
                transferredBytes = l;
            }
            connection.w(null);
            connection.YD("ResetTransferredData");
            bool postNegotiate_orig_val = false;
            for (
				int i = 0;

				i < connection.x() ;
				++i)
				{
                // Every entry is checked, so when several are named Persistent-Auth the last one
                // decides.
                if (connection.E(i).Equals("Persistent-Auth"))
                {
                    postNegotiate_orig_val = StringHelper2.EqualsIgnoreCase(connection.k(i), "true");
                }
            }
            connection.G();
            connection.K();
            if (postNegotiate_orig_val)
            {
                connection.YD("PostDataAfterNegotiate=false");
            }
        }
        /// <summary>
        /// Passing 0 sets the counter to zero and runs the full Reset sequence.
        /// </summary>
        internal void ClearTransferred()
        {
            Reset(0);
        }
        /// <summary>
        /// Clears the auth object first, then calls f(false), then disposes; the handle must not be
        /// used after this.
        /// </summary>
        internal void Close()
        {
            connection.w(null);
            connection.f(false);
            connection.Dispose();
        }
        void ApplyUrl(String url)
        {
            Uri uri = new Uri(url);
            connection.YX(uri.Host);
            connection.YT(uri.Scheme);
        }
    }
    /// <summary>
    /// Decides whether a server certificate chain is accepted, based on the sslcert setting, and
    /// writes the outcome to a log file.
    /// </summary>
    internal class CertificateVerifier
    {
        protected internal CallbackList pendingCallbacks = new CallbackList();
        protected internal HttpClientHelper verifySettings = null;
        protected internal byte[] certificateData = null;
        protected internal CallbackList trustedCallbacks = new CallbackList();
        protected internal bool isEnabled = true;
        /// <summary>
        /// Writes a success line only when a log path is given and TraceLogger.ForPath returns a
        /// logger; every exception is swallowed, so logging never changes the verification result.
        /// </summary>
        public static void LogCertificateResult(String str, String str2, byte[] bArr, bool z)
        {
            try
            {
                TraceLogger log;
                if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(str)) && ((log = TraceLogger.ForPath(str)) != null))
                {
                    log.WriteFormat(4, "Certificate verification succeeded! User Authorized SSL Cert: [{0}] Server Cert: [{1}] Accepted: {2}",
                            new String[] { str2, GoogleCalendarProvider.ConnectionStringUtil.Qx(bArr), GoogleCalendarProvider.ConnectionStringUtil.mh(z) });
                }
            }
            catch (Exception unused)
            {//ignore all exceptions
            }
        }
        /// <summary>
        /// Writes each certificate in the list as "Server Cert0: [...]" or "Client Cert0: [...]",
        /// depending on z, with the index starting at 0; exceptions are swallowed as in
        /// LogCertificateResult.
        /// </summary>
        public static void LogCertificateChain(String str, SimpleList<byte[]> arrayList, bool z)
        {
            try
            {
                TraceLogger log;
                if (!(GoogleCalendarProvider.ConnectionStringUtil.IsNullOrEmpty(str)) && (log = TraceLogger.ForPath(str)) != null && arrayList != null)
                {
                    TextBuffer stringBuffer = new TextBuffer();
                    if (z)
                    {
                        stringBuffer.Append("Server Certs:\r\n");
                    }
                    else
                    {
                        stringBuffer.Append("Client Certs:\r\n");
                    }
                    for (int i = 0; i < arrayList.K(); i++)
                    {
                        if (z)
                        {
                            stringBuffer.Append("Server Cert");
                        }
                        else
                        {
                            stringBuffer.Append("Client Cert");
                        }
                        stringBuffer.Append(GoogleCalendarProvider.ConnectionStringUtil.IE("{0}: [{1}]\r\n", new String[]{ i.ToString(), GoogleCalendarProvider.ConnectionStringUtil.Qx(arrayList.yO(i))}));
                    }
                    log.WriteLine(5, stringBuffer.ToString());
                }
            }
            catch (Exception unused)
            {//ignore all exceptions
            }
        }
        /// <summary>
        /// With no settings object, the caller's own accept decision z is returned unchanged.
        /// </summary>
        public static bool VerifyFromSettings(HttpClientHelper vkz, byte[] bArr, bool z)
        {
            if (vkz == null)
            {
                return z;
            }
            String sslCertSetting = vkz.getValue("sslcert");
            String logFileSetting = vkz.getValue("logfile");
            return VerifyCertificate(sslCertSetting, logFileSetting, bArr, z);
        }
        /// <summary>
        /// Checks the sslcert value in order: null, empty or "trusted" (any case) returns the
        /// caller's decision; "*" accepts any certificate; otherwise the chain is matched against
        /// fingerprints, then against a PEM public key. If nothing matches, or any exception
        /// occurs, the result is false and the collected chain is logged.
        /// </summary>
        public static bool VerifyCertificate(String sslCert, String logFile, byte[] serverCert, bool accepted)
        {
            bool result = false;
            SimpleList<byte[]> serverCerts = null;
            try
            {
                if (!(sslCert != null && sslCert.Length > 0 && !sslCert.ToLower().Equals("trusted")))
                {
                    LogCertificateResult(logFile, sslCert, serverCert, accepted);
                    return accepted;
                }
                if (sslCert.Equals("*"))
                {
                    LogCertificateResult(logFile, sslCert, serverCert, true);
                    return true;
                }
                // The collector receives each certificate parsed from serverCert; if none arrives,
                // its list stays null, the loop below throws, and the catch returns false.
                CertificateCollector collector = new CertificateCollector();
                ChainValidator parser = new ChainValidator(collector);
                parser.S(9);
                parser.b(serverCert);
                parser.Q();
                serverCerts = collector.GetCollectedCerts();
                // Spaces and colons are removed before splitting on semicolons, so "AB:CD EF;12
                // 34" gives the entries "ABCDEF" and "1234".
                String fingerprints = sslCert.Replace(" ", "").Replace(":", "");
                ChainValidator validator = new ChainValidator();
                String[] entries;
                if (fingerprints.IndexOf(";") > -1)
                {
                    entries = StringHelper2.Split(fingerprints, ";");
                }
                else
                {
                    entries = new String[] { fingerprints };
                }
                foreach (String entry in entries)
                {
                    for (int i = 0; i < serverCerts.K(); i++)
                    {
                        validator.P();
                        validator.v(serverCerts.yO(i));
                        // An entry matches when it equals either of the two values the validator
                        // gives for the certificate, compared without regard to case.
                        if (StringHelper2.EqualsIgnoreCase(entry, validator.F()) || StringHelper2.EqualsIgnoreCase(entry, validator.E()))
                        {
                            LogCertificateResult(logFile, sslCert, serverCert, true);
                            return true;
                        }
                    }
                }
                // The PEM check uses the original sslCert, not the stripped copy, because PEM text
                // needs its spaces and line layout.
                if (sslCert.StartsWith("-----BEGIN RSA PUBLIC KEY-----"))
                {
                    CertificateCollector keyCollector = new CertificateCollector();
                    validator.P();
                    validator.o(keyCollector);
                    validator.S(9);
                    validator.zi(sslCert);
                    validator.Q();
                    SimpleList<byte[]> keys = keyCollector.GetCollectedCerts();
                    for (int i = 0; i < serverCerts.K(); i++)
                    {
                        for (int j = 0; j < keys.K(); j++)
                        {
                            if (GoogleCalendarProvider.ConnectionStringUtil.MM(serverCerts.yO(i), keys.yO(j)))
                            {
                                LogCertificateResult(logFile, sslCert, serverCert, true);
                                return true;
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                result = false;
            }
            if (serverCerts != null)
            {
                LogCertificateChain(logFile, serverCerts, true);
            }
            return result;
        }
        /// <summary>
        /// Does nothing here; it is virtual so a derived class can add its own checks.
        /// </summary>
        protected virtual void OnVerifying(HttpClientHelper vkz)
        {
            return;
        }
        /// <summary>
        /// Keeps the raw bytes of every certificate reported to OnCertificate, in order, and
        /// ignores the other callbacks.
        /// </summary>
        private sealed class CertificateCollector : CertificateSinkBase
        {
            /// <summary>
            /// Stays null until the first certificate arrives, so callers may receive null from
            /// GetCollectedCerts.
            /// </summary>
            private SimpleList<byte[]> collectedCerts;
            public SimpleList<byte[]> GetCollectedCerts()
            {
                return collectedCerts;
            }
            public void OnChunk(byte[] data, String subject, String issuer, String fingerprint, int offset, int length)
            {
            }
            public void OnCertificate(byte[] certData, String subject, String issuer, String fingerprint, bool trusted)
            {
                if (collectedCerts == null)
                {
                    collectedCerts = new SimpleList<byte[]>();
                }
                collectedCerts.Add(certData);
            }
            public void OnStatus(int code, String description)
            {
            }
            public void OnError(String message, int code, String detail, int severity)
            {
            }
            public void OnMessage(String message)
            {
            }
        }
    }
}
