/*
 * Listens to an HttpRequestHandler it registers itself with and passes response data on to an
 * IMetadataContentSink. Content-Type headers supply the charset used to decode the body, and
 * version headers are passed to the sink. Body bytes go through a lazily created TextDecoder,
 * whose characters come back through OnCharacters to the sink. Exceptions from the sink calls are
 * kept in LastError rather than thrown, and once LastError is set, OnData and OnCompleted skip
 * their sink calls. An optional "Name: value" requirement turns body data that arrives before a
 * matching header into an error.
 */
using System;

namespace ODataProvider {
    class HttpResponseHandler : IHeaderSink, IBodySink, ITextSink
    {
        IMetadataContentSink contentSink = null;
        HttpRequestHandler request = null;
        /// <summary>
        /// Default until a Content-Type charset or SetEncoding replaces it.
        /// </summary>
        String charset = "utf-8";

        String requiredHeader = null;
        String requiredValue = null;
        /// <summary>
        /// Starts true so that with no requirement the check in OnData never fails.
        /// </summary>
        bool headerFound = true;

        public CompileException LastError = null;

        TextDecoder decoder = null;
        internal HttpResponseHandler(IMetadataContentSink contentSink, HttpRequestHandler request, String requiredAttribute)
        {
            this.contentSink = contentSink;
            this.request = request;
            request.SetListener(this);
            // For example, "X-Mode: full" gives requiredHeader "X-Mode" and requiredValue "full",
            // since Trim drops the space after the colon.
            if (!StringHelper.IsNullOrEmpty(requiredAttribute))
            {
                requiredHeader = TextHelper.Substring(requiredAttribute, 0, requiredAttribute.IndexOf(':'));
                requiredValue = TextHelper.Substring(requiredAttribute, requiredAttribute.IndexOf(':') + 1).Trim();
                headerFound = false;
            }
        }

        /// <summary>
        /// Only takes effect if called before the first data chunk, because the decoder is created
        /// once with the charset current at that time.
        /// </summary>
        public void SetEncoding(String charset) { this.charset = charset; }
        public void OnStatus(int pos, String msg) { }
        public void OnInfo(String msg, int code, String id) { }
        public void OnErrorMessage(int pos, String msg) { }
        public void OnCompleted(int len) 
        {
            if (LastError == null)
            {
                try
                {
                    // The sink's fo is called only when len is 1.
                    if (len == 1) contentSink.fo();
                }
                catch (CompileException IDsErrs)
                {
                    LastError = IDsErrs;
                }
            }
        }
        public void OnWarning(int pos, String msg) { }
        public void OnAuthentication(int pos, String msg, String id) { }

        public void OnHeader(String key, String value)
        {
            if (TextHelper.EqualsIgnoreCase(key, "Content-Type"))
            {
                // The lowercased value is also what tf receives.
                value = value.ToLower();
                // For "application/json; charset=UTF-8; x=y" the rest is "utf-8; x=y", then the
                // space cut gives "utf-8;" and the semicolon cut gives "utf-8"; a "charset=" at
                // index 0 is not taken.
                if (value.IndexOf("charset=") > 0)
                {
                    charset = TextHelper.Substring(value, value.IndexOf("charset=") + 8);
                    if (charset.IndexOf(' ') > 0)
                    {
                        charset = TextHelper.Substring(charset, 0, charset.IndexOf(' '));
                    }
                    if (charset.IndexOf(';') > 0)
                    {
                        charset = TextHelper.Substring(charset, 0, charset.IndexOf(';'));
                    }
                }
                // Runs even without a charset parameter, passing the default or a previously set
                // charset.
                contentSink.tn(charset);
                contentSink.tf(value);
            }
            else if (TextHelper.EqualsIgnoreCase(key, "OData-Version") ||
                TextHelper.EqualsIgnoreCase(key, "DataServiceVersion"))
            {
                try
                {
                    contentSink.tt(value);
                }
                catch (CompileException ex) { LastError = ex; };
            }
            // Unlike the other header checks, the name and value must match exactly, case
            // included.
            if (!(StringHelper.IsNullOrEmpty(requiredHeader) || !key.Equals(requiredHeader) || !requiredValue.Equals(value)))
            {
                headerFound = true;
            }
        }

        public void OnRedirect(String it, bool[] more) { }
        public void OnResponseStored(byte[] bytes, String name, String type, String origin, bool[] more) { }
        public void OnLogLine(String it) { }
        public void OnCookie(String it, String type, String prefix, String origin, String charsetName, bool isLast) { }
        public void OnRequestStage(int ws_ptr) { }
        public void OnResponseStatus(String data, int ws_ptr, String id) { }
        public void OnData(int pos, long size, int se, byte[] buf)
        {
            // Checked on every chunk, so a matching header that has not yet arrived when data
            // starts leads to this error.
            if (!(headerFound || (LastError != null)))
            {
                LastError = new ClientException("Could not find the required [" + requiredHeader + ": " + requiredValue + "]");
            }
            if (LastError == null && pos == 1)
            {
                try
                {
                    // Created on the first processed chunk so the charset from the headers is
                    // used.
                    if (decoder == null) decoder = new TextDecoder(charset, this);
                    decoder.s(buf, 0, buf.Length);
                    // When fy returns true, the request is aborted.
                    if (contentSink.fy()) request.Abort();
                }
                catch (CompileException ix)
                {
                    LastError = ix;
                }
                catch (Exception e) { LastError = new ClientException(e); }
            }
        }
        public void OnCharacters(char[] value, int start, int length) { contentSink.gx(value, start, length); }
    }
}
