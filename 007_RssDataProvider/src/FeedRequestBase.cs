/*
 * Fetches XML or feed content from an HTTP URL, a cloud transfer URL, a local file or inline text,
 * and pushes the resulting text into the Handler. ExecuteRequest picks the source. When
 * decodeContent is on, it streams the content, and for HTTP this object registers itself as the
 * connection's listener: ApplyHeader picks the charset, OnDataChunk feeds bytes to a
 * CharsetDecoder, and the decoder returns characters through OnChars to WriteChars. When
 * decodeContent is off, the whole body is read first, decoded by encodingMode and written once.
 * Output ends with FlushWriter, which closes the Handler. Handler failures are stored in LastError
 * rather than thrown, and Cancel sets the shared stopped flag that halts reading.
 */
namespace RssDataProvider
{
    using System;
    using System.IO;
    using System.Text;

    internal class FeedRequestBase : IContentSink, IByteSink, IXmlEvents, IContentHandler
    {
        #region Resolvers

        /// <summary>
        /// Public metadata fragments; the input strings describe the filelocation, uri, text and
        /// charset inputs that ExecuteRequest reads.
        /// </summary>
        public static string SchemaName = "pxml";

        public static string NamespaceDeclaration = "<ns name=http://www.xmlops.example/ns?XmlOps/v2/>";

        public static string FileLocationInput = "<input name=filelocation desc='The absolute path of the XML resource.  Used when URI is set to a relative path.'/>";

        public static string UriInput = "<input name=uri desc='The URI of the XML resource to retrieve and parse.'/>";

        public static string TextInput = "<input name=text desc='XML text.'/>";

        public static string CharsetInput = "<input name=charset desc='The charset to use when reading the data.'/>";

        public static string PathSeparator = "/";

        #endregion

        #region Metadata Handlers

        /// <summary>
        /// Describes the connection, proxy, firewall and header inputs; ExecuteRequest reads none
        /// of these by name and instead passes the whole settings set to HttpRequestOptions or the
        /// cloud transfer.
        /// </summary>
        public static string ConnectionInputs = "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name=header:name#            desc='The name for each custom header to pass with the request.' /><input name=header:value#           desc='The value for each custom header to pass with the request.' /><input name='logfile'           desc='The file where exchanged/transferred data is logged.'/><input name=internalconfig#     desc='Sets an internal configuration setting.'/><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/>";

        /// <summary>
        /// Describes the OAuth inputs; in ExecuteRequest, version 1.0 or 2.0 turns on request
        /// signing, and 1.0 also switches parameter encoding to EncodeOAuth.
        /// </summary>
        public static string OAuthInputs = "<input name='version' values='Disabled,1.0,2.0' default='Disabled' desc='The OAuth version. Use OAuth to authorize requests.'/><input name='token' desc='The access token for OAuth.'/><input name='token_secret' desc='The access token secret. OAuth 1.0 only.'/><input name='sign_method' values='HMAC-SHA1,PLAINTEXT' default='HMAC-SHA1' desc='The signature method used to calculate the signature for OAuth 1.0.' /><input name='client_id' desc='The client Id. OAuth 1.0 only.'/><input name='client_secret' desc='The client secret. OAuth 1.0 only.'/><input name='other_options' desc='Other options to control the behavior of OAuth.'/>";

        #endregion

        #region Fields

        /// <summary>
        /// Receives all written text and the Content-Type value; when it is null, WriteText,
        /// WriteChars and FlushWriter drop output without error.
        /// </summary>
        internal DataPusher Handler;

        /// <summary>
        /// Set once per HTTP request; Cleanup closes it but keeps the reference, and Cancel aborts
        /// it if it is still set.
        /// </summary>
        protected internal ChannelHost HttpConnection = null;

        /// <summary>
        /// Set only for cloud URLs; Cleanup closes it and resets it to null.
        /// </summary>
        protected internal CloudSource cloudSource = null;

        /// <summary>
        /// Charset decoder for streamed HTTP bodies. ApplyHeader builds it from the Content-Type
        /// charset, or OnDataChunk creates a UTF-8 one lazily, and it hands its characters back
        /// through OnChars.
        /// </summary>
        private CharsetDecoder decoder = null;

        /// <summary>
        /// Holds the last failure from the Handler or the decoder; these methods record failures
        /// here instead of throwing, so callers must inspect this field after the request.
        /// </summary>
        protected internal CacheException LastError = null;

        /// <summary>
        /// Set by Cancel and never cleared. It ends the file read loop, makes OnDataChunk ignore
        /// data and makes ExecuteRequest swallow exceptions from the aborted request.
        /// </summary>
        private bool stopped = false;

        /// <summary>
        /// When decodeContent is true the content is streamed; when false the whole body is read
        /// before writing. encodingMode is compared with BASE64, HTML and XML, and any other value
        /// leaves text unchanged. ignoreContentType makes ApplyHeader skip the Content-Type header
        /// entirely.
        /// </summary>
        protected internal bool decodeContent = true;
        protected internal string encodingMode = "NONE";
        protected internal bool ignoreContentType = false;

        #endregion

        /// <summary>
        /// Chooses the source, with uri taking precedence over text, and writes its content to the
        /// Handler. method is upper-cased so that get and GET match, and encodepostdata defaults to
        /// true.
        /// </summary>
        protected internal void ExecuteRequest(ConfigSource p0)
        {
            string filelocation = p0.Get("filelocation");
            string url = p0.Get("uri");
            string text = p0.Get("text");
            string charset = p0.Get("charset");
            string method = p0.Get("method");

            bool encodepostdata = StringUtil2.ToBoolean(p0.Get("encodepostdata"), true);

            if (!StringUtil2.IsNullOrEmpty(method))
            {
                method = method.ToUpper();
            }

            string version = p0.Get("version");
            this.ignoreContentType = StringUtil2.ToBoolean(p0.Get("ignorecontenttype"), false);

            // At least one of uri and text must be non-empty; otherwise nothing is fetched.
            if (StringUtil2.IsNullOrEmpty(url) && StringUtil2.IsNullOrEmpty(text))
            {
                throw new RequestException("The uri or text attribute must be specified.");
            }
            else
            {
                string contents = null;
                TextBuilder customurlparams = null;
                string contentType = p0.Get("contenttype");

                if (!StringUtil2.IsNullOrEmpty(url))
                {
                    string urllower = url.ToLower();
                    bool httpprotocol = false;
                    bool cloudprotocol = false;
                    bool fileprotocol = false;
                    // Only the http and https checks ignore case; the cloud schemes below must be
                    // lower case, and anything else, such as a bare relative path, is read as a
                    // file.
                    if (urllower.StartsWith("http://") || urllower.StartsWith("https://"))
                    {
                        /*****************************************************
						 * 'http'
						 *****************************************************/
                        StringUtil2.CheckHttpProtocol(url);
                        httpprotocol = true;
                    }
                    else if (url.StartsWith("ftp://") || url.StartsWith("ftps://") || url.StartsWith("gdrive://") ||
                        url.StartsWith("box://") || url.StartsWith("sp://") || url.StartsWith("s3://") || url.StartsWith("dropbox://"))
                    {
                        /*****************************************************
						 * cloud resource name
						 *****************************************************/
                        cloudprotocol = true;
                    }
                    else
                    {
                        /*****************************************************
						 * 'file' or alphanum text
						 *****************************************************/
                        fileprotocol = true;
                    }

                    // Rejects a cloud URL when decodeContent is off, before any file or network
                    // work starts.
                    CheckCloudProtocol(cloudprotocol, this.decodeContent);
                    if (fileprotocol)
                    {
                        // A relative path is normalised and then resolved against filelocation.
                        url = StringUtil2.CombinePath(filelocation, StringUtil2.NormalizePath(url));
                        ResponseStream resultsStream = null;
                        StringBuilder resultsText;
                        try
                        {
                            // Reads the file in 10240-byte chunks and writes each chunk's text as
                            // soon as it is decoded.
                            if (this.decodeContent)
                            {
                                StreamOpener c0 = StringUtil2.GetStreamOpener(p0);
                                resultsStream = (ResponseStream)c0.OpenLocation(url, "r", false);
                                byte[] buffer = new byte[10240];
                                int bytesRead = 0;
                                System.Text.Decoder chunkDecoder = null;
                                string pendingBase64 = "";

                                while (!this.stopped && (bytesRead = resultsStream.Read(buffer, 0, 10240)) > 0)
                                {
                                    // The charset is detected from the first chunk only: a byte
                                    // order mark comes first, then an XML declaration, otherwise
                                    // UTF-8. Once set, it is not rechecked.
                                    if (StringUtil2.IsNullOrEmpty(charset))
                                    {
                                        charset = this.DetectBom(buffer);
                                        if (StringUtil2.IsNullOrEmpty(charset))
                                        {
                                            charset = DetectXmlEncoding(buffer);
                                        }
                                    }
                                    // One decoder is kept for the whole stream, so a multi-byte
                                    // character split across two chunks is completed on the next
                                    // read instead of being broken.
                                    if (chunkDecoder == null)
                                    {
                                        chunkDecoder = Encoding.GetEncoding(charset).GetDecoder();
                                    }
                                    char[] chunkChars = new char[chunkDecoder.GetCharCount(buffer, 0, bytesRead)];
                                    int charCount = chunkDecoder.GetChars(buffer, 0, bytesRead, chunkChars, 0);
                                    resultsText = new StringBuilder(new string(chunkChars, 0, charCount));
                                    // In streaming mode only BASE64 is decoded, in whole groups of
                                    // four characters carried across chunks.
                                    if (this.encodingMode.Equals("BASE64"))
                                    {
                                        // Example: pending QU plus chunk text Jj ZA gives QUJjZA
                                        // of length 6, so whole is 4; QUJj is decoded now and ZA
                                        // waits for the next chunk.
                                        StringBuilder b64 = new StringBuilder(pendingBase64);
                                        foreach (char ch in resultsText.ToString())
                                        {
                                            if (!char.IsWhiteSpace(ch))
                                            {
                                                b64.Append(ch);
                                            }
                                        }
                                        int whole = b64.Length - (b64.Length % 4);
                                        pendingBase64 = b64.ToString(whole, b64.Length - whole);
                                        resultsText = new StringBuilder(StringUtil2.DecodeBase64(b64.ToString(0, whole)));
                                    }
                                    WriteText(resultsText.ToString());
                                }
                                // Decodes the one to three leftover characters that never formed a
                                // whole group of four.
                                if (pendingBase64.Length > 0)
                                {
                                    WriteText(StringUtil2.DecodeBase64(pendingBase64));
                                }
                                // Closes the Handler even when Cancel stopped the loop early.
                                FlushWriter();
                            }
                            else
                            {
                                // In this mode the whole file is read into memory, then decoded
                                // once by charset and once by encodingMode.
                                byte[] data = StringUtil2.ReadAllBytes(p0, url);
                                if (StringUtil2.IsNullOrEmpty(charset))
                                {
                                    charset = this.DetectBom(data);
                                    if (StringUtil2.IsNullOrEmpty(charset))
                                    {
                                        charset = DetectXmlEncoding(data);
                                    }
                                }
                                resultsText = new StringBuilder(Encoding.GetEncoding(charset).GetString(data, 0, data.Length));
                                if (this.encodingMode.Equals("BASE64"))
                                {
                                    resultsText = new StringBuilder(StringUtil2.DecodeBase64(resultsText.ToString()));
                                }
                                else if (this.encodingMode.Equals("HTML"))
                                {
                                    resultsText = new StringBuilder(StringUtil2.DecodeHtml(resultsText.ToString()));
                                }
                                else if (this.encodingMode.Equals("XML"))
                                {
                                    resultsText = new StringBuilder(StringUtil2.DecodeXml(resultsText.ToString()));
                                }

                                WriteText(resultsText.ToString());
                                FlushWriter();
                            }
                        }
                        catch (IOException e)
                        {
                            // Only IOException is turned into a CacheException; other exceptions
                            // propagate unchanged.
                            throw new CacheException("getXMLData", e.Message);
                        }
                        finally
                        {
                            // Errors while closing the stream are ignored, so they cannot replace
                            // the exception already in flight.
                            try
                            {
                                if (resultsStream != null)
                                {
                                    resultsStream.Close();
                                }
                            }
                            catch (Exception) { }
                        }
                    }
                    else
                    {
                        /*****************************************************
						 * OK we have to do a http or cloud request...
						 *****************************************************/
                        HttpRequestOptions crequest = null;
                        string response = null;
                        // A cloud URL is handed to a transfer object, which receives this instance
                        // when it is created; all the HTTP options below apply only to the
                        // non-cloud branch.
                        if (cloudprotocol)
                        {
                            /*****************************************************
							 * 'cloud protocol'
							 *****************************************************/
                            this.cloudSource = TransferFactory.CreateTransfer(url, p0.GetSettings(), this);
                        }
                        else
                        {
                            /*****************************************************
							 * 'http'
							 *****************************************************/
                            crequest = new HttpRequestOptions(p0.GetSettings());
                            crequest.SetUrl(url);
                            // A verbosity setting of 3 or more passes 0; any lower or missing
                            // value passes 102400.
                            crequest.SetMinLogVerbosity(StringUtil2.ToInt(p0.GetSettings().Get("verbosity"), 0) >= 3 ? 0 : 102400);
                            crequest.SetHTTPAccept(StringUtil2.IfEmpty(p0.Get("accept"), ""));
                            crequest.SetHTTPReadResultSet(true);
                            crequest.SetHTTPErrorMsgPath(p0.GetAt("errormsgxpath", 0));
                            contentType = p0.Get("contenttype");
                            contents = p0.Get("data");
                            customurlparams = new TextBuilder();
                            // customurlparams, paramname and paramvalue are collected only when
                            // the data input is non-empty.
                            if (!StringUtil2.IsNullOrEmpty(contents))
                            {
                                if (!StringUtil2.IsNullOrEmpty(p0.Get("customurlparams")))
                                {
                                    customurlparams.Append(p0.Get("customurlparams"));
                                }

                                // Add in the parameters.
                                if (p0.Count("paramname") > 0)
                                {
                                    int paramCount = p0.Count("paramname");
                                    int paramValueCount = p0.Count("paramvalue");

                                    // Names and values pair up by index, so their counts must
                                    // match; for example, two names with one value throws.
                                    if (paramCount != paramValueCount)
                                    {
                                        throw new RequestException("Mismatch between paramname and paramvalue parameters.");
                                    }

                                    for (int paramIndex = 0; paramIndex < paramCount; paramIndex++)
                                    {
                                        string paramname = p0.GetAt("paramname", paramIndex);
                                        string paramvalue = p0.GetAt("paramvalue", paramIndex);
                                        // Pairs are joined with &, as in a=1&b=2. Each value is
                                        // encoded with EncodeOAuth under OAuth 1.0 and with
                                        // UrlEncode otherwise, while names are appended unencoded.
                                        if (paramIndex > 0)
                                        {
                                            customurlparams.Append("&");
                                        }
                                        customurlparams.Append(paramname + "=");

                                        if (!StringUtil2.IsNullOrEmpty(version) && version.Equals("1.0"))
                                        {
                                            customurlparams.Append(StringUtil2.EncodeOAuth(paramvalue));
                                        }
                                        else
                                        {
                                            customurlparams.Append(StringUtil2.UrlEncode(paramvalue));
                                        }
                                    }
                                }
                            }

                            // GET and DELETE put the collected parameters into the query string.
                            // Methods other than the five listed keep the URL as set and send no
                            // body.
                            if (method.Equals("GET") || method.Equals("DELETE"))
                            {
                                if (customurlparams.Length() > 0)
                                {
                                    // A ? after the first character means a query already exists,
                                    // so f?a=1 plus b=2 becomes f?a=1&b=2, while f plus b=2
                                    // becomes f?b=2.
                                    if (url.IndexOf('?') > 0)
                                    {
                                        url = url + "&" + customurlparams.ToString();
                                    }
                                    else
                                    {
                                        url = url + "?" + customurlparams.ToString();
                                    }
                                }
                                crequest.SetUrl(url);
                            }
                            else if (method.Equals("POST") || method.Equals("PUT") || method.Equals("PATCH"))
                            {
                                // Body methods default to form encoding. Data is encoded only when
                                // encodepostdata is on and the content type is exactly
                                // application/x-www-form-urlencoded, and it is appended after any
                                // collected parameters.
                                if (StringUtil2.IsNullOrEmpty(contentType))
                                {
                                    contentType = "application/x-www-form-urlencoded";
                                }
                                if (!StringUtil2.IsNullOrEmpty(contents))
                                {
                                    if ((encodepostdata) && (contentType.Equals("application/x-www-form-urlencoded")))
                                    {
                                        if (!StringUtil2.IsNullOrEmpty(version) && version.Equals("1.0"))
                                        {
                                            customurlparams.Append(StringUtil2.EncodeOAuth(contents));
                                        }
                                        else
                                        {
                                            customurlparams.Append(StringUtil2.UrlEncode(contents));
                                        }
                                    }
                                    else
                                    {
                                        customurlparams.Append(contents);
                                    }
                                }
                                // response carries the request body; it stays null for GET and
                                // DELETE, so SetInputData is skipped for them.
                                response = customurlparams.ToString();
                            }
                            crequest.SetHTTPContentType(contentType);
                        }
                        AttachedSink httpResponse = null;
                        bool opex = false;
                        try
                        {
                            /*****************************************************
							 * If OAuth 1.0/1.0a and 2.0 then prepare the OAuth
							 * headers
							 *****************************************************/
                            if ((crequest != null) && (!StringUtil2.IsNullOrEmpty(version) && (version.Equals("1.0") || version.Equals("2.0"))))
                            {
                                OAuthContext oac = OAuthContext.CreateFromSettings(p0);
                                oac.SetLegacyOption(contentType);
                                // The body is passed for signing only when parameters or data were
                                // collected.
                                if (customurlparams.Length() > 0)
                                {
                                    oac.SetPostData(response);
                                }
                                crequest.AddHeader("Authorization", OAuthSigner.Sign(oac, method, crequest.GetUrl()));
                            }

                            if (!cloudprotocol)
                            {
                                this.HttpConnection = new ChannelHost(crequest);
                                // In decoding mode this object receives headers and body chunks
                                // directly; otherwise an AttachedSink collects the whole response
                                // text for decoding afterwards.
                                if (this.decodeContent)
                                {
                                    this.HttpConnection.AddLowLevelHttpEventListener(this);
                                }
                                else
                                {
                                    httpResponse = new AttachedSink();
                                    this.HttpConnection.AddLowLevelHttpEventListener(httpResponse);
                                }
                                if (response != null)
                                {
                                    this.HttpConnection.SetInputData(response);
                                }
                                this.HttpConnection.Get(method);
                                // In buffered mode the collected text is written only after the
                                // request finishes, decoded according to encodingMode.
                                if (!this.decodeContent)
                                {
                                    if (this.encodingMode.Equals("BASE64"))
                                    {
                                        contents = StringUtil2.DecodeBase64(httpResponse.GetText());
                                    }
                                    else if (this.encodingMode.Equals("HTML"))
                                    {
                                        contents = StringUtil2.DecodeHtml(httpResponse.GetText());
                                    }
                                    else if (this.encodingMode.Equals("XML"))
                                    {
                                        contents = StringUtil2.DecodeXml(httpResponse.GetText());
                                    }
                                    else
                                    {
                                        contents = httpResponse.GetText();
                                    }
                                    WriteText(contents);
                                    FlushWriter();
                                }
                            }
                            else
                            {
                                // DoRequest runs the transfer that was given this instance when it
                                // was created.
                                if (cloudprotocol)
                                {
                                    this.cloudSource.DoRequest();
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            opex = true;
                            // After Cancel, any exception from the aborted request is swallowed.
                            // Otherwise an HTTP error body collected by the AttachedSink becomes
                            // the error message, or the original exception is wrapped.
                            if (this.stopped)
                            {
                                opex = false;
                            }
                            else if (httpprotocol && httpResponse != null && httpResponse.GetText() != null && !httpResponse.GetText().Equals(""))
                            {
                                throw new RequestException(httpResponse.GetText());
                            }
                            else
                            {
                                throw new RequestException(e);
                            }
                        }
                        finally
                        {
                            // In buffered HTTP mode, a request that returned no text and raised no
                            // exception is reported as a failure that names the method and the
                            // uri.
                            if (httpprotocol && this.HttpConnection != null && !opex && httpResponse != null && httpResponse.GetText() == null)
                            {
                                throw new RequestException("Unable to do a " + method + " on " + p0.Get("uri"));
                            }

                            this.Cleanup();
                        }
                    }
                }
                else
                {
                    // The inline text is decoded according to encodingMode and written whole.
                    if (this.encodingMode.Equals("BASE64"))
                    {
                        text = StringUtil2.DecodeBase64(text);
                    }
                    else if (this.encodingMode.Equals("HTML"))
                    {
                        text = StringUtil2.DecodeHtml(text);
                    }
                    else if (this.encodingMode.Equals("XML"))
                    {
                        text = StringUtil2.DecodeXml(text);
                    }

                    WriteText(text);
                    FlushWriter();
                }
            }
        }

        /// <summary>
        /// p0 marks a cloud URL and p1 is decodeContent; only a cloud URL with decoding off is
        /// rejected.
        /// </summary>
        private static void CheckCloudProtocol(bool p0, bool p1)
        {
            if (p0 && !p1)
            {
                throw new RequestException("Cloud sources that do not use UTF-8 encoding are not supported at this time.");
            }
        }

        /// <summary>
        /// Closes whichever connection exists. It is called from ExecuteRequest's finally block and
        /// from Cancel, so it can run twice for one request.
        /// </summary>
        private void Cleanup()
        {
            if (this.HttpConnection != null)
            {
                this.HttpConnection.Close();
            }
            if (this.cloudSource != null)
            {
                this.cloudSource.Close();
                this.cloudSource = null;
            }
        }

        /// <summary>
        /// Returns at once if already cancelled. stopped is set before flushing and aborting, so
        /// the read loop and ExecuteRequest's exception handler treat the abort as a stop and not a
        /// failure; errors during the abort are ignored.
        /// </summary>
        public void Cancel()
        {
            if (this.stopped)
            {
                return;
            }
            else
            {
                try
                {
                    this.stopped = true;
                    this.FlushWriter();
                    if (this.HttpConnection != null)
                    {
                        this.HttpConnection.Abort();
                        this.HttpConnection.Close();
                    }
                }
                catch (Exception) { }
                this.Cleanup();

            }
        }

        /// <summary>
        /// A CacheException from the Handler is kept in LastError, so a failing consumer does not
        /// end the read.
        /// </summary>
        public void WriteText(string p0)
        {
            try
            {
                if (Handler != null)
                {
                    Handler.Push(p0);
                }
            }
            catch (CacheException e)
            {
                this.LastError = e;
            }
        }

        public void WriteChars(char[] p0, int p1, int p2)
        {
            try
            {
                if (Handler != null)
                {
                    Handler.Push(p0, p1, p2);
                }
            }
            catch (CacheException e)
            {
                this.LastError = e;
            }
        }

        /// <summary>
        /// Flushes the decoder before closing the Handler, so text it still holds can reach the
        /// Handler first. Errors other than CacheException are wrapped as a RequestException in
        /// LastError.
        /// </summary>
        public void FlushWriter()
        {
            try
            {
                if (this.decoder != null)
                {
                    this.decoder.Flush();
                }
                if (Handler != null)
                {
                    Handler.Close();
                }
            }
            catch (CacheException e)
            {
                this.LastError = e;
            }
            catch (Exception e)
            {
                this.LastError = new RequestException(e);
            }
        }

        /// <summary>
        /// This callback and the other empty ones do nothing; only headers, data chunks, decoded
        /// characters and the setup signal affect output.
        /// </summary>
        public void OnElementStart(string p0, bool p1, long p2, string p3)
        {
        }

        public void OnAttribute(string p0, string p1, bool p2, long p3, string p4)
        {
        }

        public void OnEntityRef(int p0, string p1)
        {
        }

        public void OnProcessingInstruction(int p0, string p1)
        {
        }

        public void OnNotation(string p0, int p1, string p2)
        {
        }

        public void OnRawData(int p0, string p1)
        {
        }

        /// <summary>
        /// Code 1 with decoding on ends a streamed response by flushing the decoder and closing the
        /// Handler; other codes are ignored.
        /// </summary>
        public void OnSetupDone(int p0)
        {
            if (p0 == 1 && decodeContent)
            {
                FlushWriter();
            }
        }

        public void OnStatus(int p0, string p1)
        {
        }

        /// <summary>
        /// Only a header named exactly Content-Type is read, and only when ignoreContentType is
        /// off. Example: for text/xml; charset=utf-8, charset= is found at 10 and the value starts
        /// at 18. No ; or space follows, so the trimmed rest, utf-8, becomes the decoder charset.
        /// </summary>
        public void ApplyHeader(string p0, string p1)
        {
            try
            {
                /** Parse out the encoding for presets **/
                if (p0.Equals("Content-Type") && !ignoreContentType)
                {
                    int charPos = p1.IndexOf("charset=");

                    // A charset= at position 0 is not accepted, and the value ends at whichever of
                    // the next ; or the next space comes first.
                    if (charPos > 0)
                    {
                        charPos += 8;
                        int endCharPos = p1.IndexOf(';', charPos);
                        int endCharPos2 = p1.IndexOf(' ', charPos);
                        string encoding;

                        if (endCharPos > 0 && (endCharPos2 < 0 || endCharPos < endCharPos2))
                        {
                            encoding = StringUtil.Substring(p1, charPos, endCharPos);
                        }
                        else if (endCharPos2 > 0)
                        {
                            encoding = StringUtil.Substring(p1, charPos, endCharPos2);
                        }
                        else
                        {
                            encoding = StringUtil.Substring(p1, charPos).Trim();
                        }
                        this.decoder = new CharsetDecoder(encoding, this);
                    }

                    // The full header value is passed to the Handler whether or not it carried a
                    // charset.
                    if (Handler != null)
                    {
                        Handler.SetContentType(p1);
                    }
                }
            }
            catch (Exception)
            {
                // Any failure, such as an unknown charset name, drops the decoder, so OnDataChunk
                // falls back to UTF-8.
                this.decoder = null;
            }
        }

        public void OnFlags(string p0, bool[] p1)
        {
        }

        public void OnBinaryBlock(byte[] p0, string p1, string p2, string p3, bool[] p4)
        {
        }

        public void OnBegin(string p0)
        {
        }

        public void OnStream(string p0, string p1, string p2, string p3, string p4, bool p5)
        {
        }

        public void OnCompleted(int p0)
        {
        }

        public void OnQueryAttribute(string p0, int p1, string p2)
        {
        }

        public void OnDigest(int p0, string p1, string p2)
        {
        }

        /// <summary>
        /// Only chunks of kind 1 are decoded, and only while not stopped and in decoding mode.
        /// Without a Content-Type charset, the first chunk creates a UTF-8 decoder. Decode errors
        /// go to LastError and reading continues.
        /// </summary>
        public void OnDataChunk(int p0, long p1, int p2, byte[] p3)
        {
            if (!stopped && decodeContent && p0 == 1)
            {
                if (decoder == null)
                {
                    decoder = new CharsetDecoder("utf-8", this);
                }
                try
                {
                    decoder.Decode(p3, 0, p3.Length);
                }
                catch (Exception e)
                {
                    this.LastError = new RequestException(e);
                }
            }
        }

        /// <summary>
        /// Characters decoded by the CharsetDecoder arrive here and go straight to the Handler.
        /// </summary>
        public void OnChars(char[] p0, int p1, int p2)
        {
            WriteChars(p0, p1, p2);
        }

        /// <summary>
        /// Returns the charset named by a leading byte order mark, or an empty string. Buffers
        /// shorter than three bytes are not examined, even for the two-byte UTF-16 marks.
        /// </summary>
        private string DetectBom(byte[] p0)
        {

            byte[] UTF8 = { 0xEF, 0xBB, 0xBF };
            byte[] UTF16 = { 0xFF, 0xFE };
            byte[] UTF16BE = { 0xFE, 0xFF };
            if (p0.Length >= 3)
            {
                if (p0[0] == UTF8[0] && p0[1] == UTF8[1] && p0[2] == UTF8[2])
                {
                    return "utf-8";
                }
                else if (p0[0] == UTF16[0] && p0[1] == UTF16[1])
                {
                    return "utf-16le";
                }
                else if (p0[0] == UTF16BE[0] && p0[1] == UTF16BE[1])
                {
                    return "utf-16be";
                }
            }
            return "";
        }

        /// <summary>
        /// Reads the encoding attribute of an XML declaration in the first 100 bytes, decoded as
        /// UTF-8, and returns utf-8 when there is no declaration or no quoted value. Example:
        /// encoding='ISO-8859-1' yields ISO-8859-1, the text between the quote right after
        /// encoding= and its matching quote before ?&gt;.
        /// </summary>
        private string DetectXmlEncoding(byte[] p0)
        {
            try
            {
                string encoding = "utf-8";
                string tmpStr = Encoding.GetEncoding("utf-8").GetString(p0, 0, Math.Min(p0.Length, 100));

                // The declaration must be the very first text; leading whitespace means the
                // default applies.
                if (tmpStr.StartsWith("<?xml"))
                {
                    int encodingLoc = tmpStr.IndexOf("encoding=");
                    int endEncoding = tmpStr.IndexOf("?>");

                    if (encodingLoc < endEncoding)
                    {
                        int startEncoding = encodingLoc + 10;
                        char quote = tmpStr[encodingLoc + 9];
                        int end = tmpStr.IndexOf(quote, startEncoding);
                        if ((quote == '\'' || quote == '"') && end != -1 && end < endEncoding)
                        {
                            encoding = StringUtil.Substring(tmpStr, startEncoding, end);
                        }
                    }
                }
                return encoding;
            }
            catch (Exception e)
            {
                throw new CacheException("getXMLData", e.Message);
            }
        }
    }
}
