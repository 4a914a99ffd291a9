namespace ODataProvider
{
    using System;
    using System.Text;
    using System.Runtime.InteropServices;

    /// <summary>
    /// SOAP client for SharePoint web services, with form-based and SharePoint Online authentication.
    /// </summary>
    internal class SharePointSoapClient: SoapClientMessage
    {
        /// <summary>
        /// Whether header messages are passed on to the base class.
        /// </summary>
        protected internal bool UseBaseHandling;
        /// <summary>
        /// Whether form-based authentication is used.
        /// </summary>
        protected internal bool FormBasedAuth;
        /// <summary>
        /// Whether SharePoint Online authentication is used.
        /// </summary>
        protected internal bool SpOnlineAuth;
        /// <summary>
        /// True if use Federated Active Directory authentication for SharePoint Online.
        /// </summary>
        protected internal bool SpOnlineSso;
        /// <summary>
        /// If Log SharePoint Online is enabled.
        /// </summary>
        protected internal bool LogEnabled;
        /// <summary>
        /// SharePoint Online ADFS authentication scheme.
        /// </summary>
        protected internal int AdfsAuthScheme;
        /// <summary>
        /// Logged requests of SharePoint Online.
        /// </summary>
        protected internal ByteBuffer RequestBuffer = new ByteBuffer();
        /// <summary>
        /// Logged responses of SharePoint Online.
        /// </summary>
        protected internal ByteBuffer ResponseBuffer = new ByteBuffer();
        /// <summary>
        /// Security token service endpoint for SharePoint Online.
        /// </summary>
        protected internal ByteBuffer StsEndpoint = new ByteBuffer();
        /// <summary>
        /// Domain used to look up the single sign-on realm.
        /// </summary>
        protected internal ByteBuffer SsoDomain = new ByteBuffer();
        /// <summary>
        /// Accumulated record text.
        /// </summary>
        protected internal ByteBuffer RecordBuffer = new ByteBuffer();
        /// <summary>
        /// Comma-separated list of fields to include.
        /// </summary>
        protected internal ByteBuffer IncludedFields = new ByteBuffer();
        /// <summary>
        /// The location of the Lists.asmx web service file.
        /// </summary>
        protected internal ByteBuffer ListsService = new ByteBuffer();
        /// <summary>
        /// The location of the Views.asmx web service file.
        /// </summary>
        protected internal ByteBuffer ViewsService = new ByteBuffer();
        /// <summary>
        /// The location of the Webs.asmx web service file.
        /// </summary>
        protected internal ByteBuffer WebsService = new ByteBuffer();
        /// <summary>
        /// The location of the UserGroup.asmx web service file.
        /// </summary>
        protected internal ByteBuffer UserGroupService = new ByteBuffer();
        /// <summary>
        /// The location of the Admin.asmx web service file.
        /// </summary>
        protected internal ByteBuffer AdminService = new ByteBuffer();
        /// <summary>
        /// The location of the Workflow.asmx web service file.
        /// </summary>
        protected internal ByteBuffer WorkflowService = new ByteBuffer();
        /// <summary>
        /// The location of the spsearch.asmx web service file.
        /// </summary>
        protected internal ByteBuffer SpSearchService = new ByteBuffer();
        /// <summary>
        /// The location of the search.asmx web service file.
        /// </summary>
        protected internal ByteBuffer SearchService = new ByteBuffer();
        /// <summary>
        /// The location of the copy.asmx web service file.
        /// </summary>
        protected internal ByteBuffer CopyService = new ByteBuffer();
        /// <summary>
        /// The location of the versions.asmx web service file.
        /// </summary>
        protected internal ByteBuffer VersionsService = new ByteBuffer();
        /// <summary>
        /// The location of the permissions.asmx web service file.
        /// </summary>
        protected internal ByteBuffer PermissionsService = new ByteBuffer();
        /// <summary>
        /// The location of the authentication.asmx web service file.
        /// </summary>
        protected internal ByteBuffer AuthenticationService = new ByteBuffer();
        /// <summary>
        /// The user name.
        /// </summary>
        protected internal ByteBuffer MethodNamespacePrefix = new ByteBuffer();
        /// <summary>
        /// The password.
        /// </summary>
        protected internal ByteBuffer MethodNamespace = new ByteBuffer();
        /// <summary>
        /// The authorization value sent with requests.
        /// </summary>
        protected internal ByteBuffer AuthorizationHeader = new ByteBuffer();
        /// <summary>
        /// Base URL of the SharePoint site.
        /// </summary>
        protected internal ByteBuffer SiteUrl = new ByteBuffer();
        /// <summary>
        /// Full service URL that replaces the site URL when given.
        /// </summary>
        protected internal ByteBuffer SiteAddress = new ByteBuffer();
        /// <summary>
        /// SharePoint Online security cookies.
        /// </summary>
        protected internal ByteBuffer SpOnlineCookies = new ByteBuffer();
        // Expiry of the SharePoint Online security token.
        protected internal ByteBuffer SpOnlineExpires = new ByteBuffer();
        /// <summary>
        /// Holds one name=value pair captured by LoginFormBased from the cookie the Login reply
        /// names; EnsureFormCookies and OnBoolArray send it as an HttpCookies setting while
        /// FormBasedAuth is on, and SetFormBasedAuth(false) and Reset clear it.
        /// </summary>
        protected internal ByteBuffer FormCookies = new ByteBuffer();
        /// <summary>
        /// Whether custom responses are parsed.
        /// </summary>
        private bool ParseCustomResponse;
        /// <summary>
        /// Parser used for XPath queries.
        /// </summary>
        private XmlTextParser XPathParser;
        /// <summary>
        /// Lifetime of the generated token timestamps.
        /// </summary>
        private int TokenLifetime;
        /// <summary>
        /// Limit of the transferred data.
        /// </summary>
        private long transferredDataLimit;
        /// <summary>
        /// Imports the Win32 CredReadW function; on success it returns true and hands back a
        /// pointer to a native credential block that must be released with CredFree, which
        /// ReadStoredCredentialUser does after copying out the user name. SetLastError keeps the
        /// failure code available through Marshal.GetLastWin32Error.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("advapi32.dll", EntryPoint = "CredReadW", CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall, SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
            private static extern bool CredRead(string targetName, SharePointSoapClient.CredentialType type, int flags, out IntPtr credential);
        /// <summary>
        /// Imports CredFree, the release call that pairs with each successful CredRead; the pointer
        /// must not be read after this call.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("advapi32.dll", EntryPoint = "CredFree", CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall, SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
            private static extern void CredFree(IntPtr buffer);
        /// <summary>
        /// Imports GetUserNameEx from secur32.dll; it writes the signed-in Windows account into
        /// nameBuffer in the format given by nameFormat, with size carrying the buffer capacity in
        /// and the written length out, and a zero return signals failure.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("secur32.dll", EntryPoint = "GetUserNameEx", CallingConvention = System.Runtime.InteropServices.CallingConvention.Winapi, CharSet = System.Runtime.InteropServices.CharSet.Auto)] internal static extern int GetUserNameEx(System.Int32 nameFormat,System.Text.StringBuilder nameBuffer,ref System.Int32 size);
        /// <summary>
        /// Owning component, when one is given.
        /// </summary>
        private ComponentOwner Owner = null;
        /// <summary>
        /// Creates the client with default settings.
        /// </summary>
        public SharePointSoapClient(System.Object owner, System.Object context) : base(owner, context)
        {
            // Only a ComponentOwner is kept in Owner; any other owner object, null included,
            // leaves Owner null but is still passed to the base constructor above.
            bool notOwner = !(owner is ComponentOwner);
            if (!notOwner)
            {
                Owner = (ComponentOwner)owner;
            }
            // WebsService and ListsService get fresh buffers here; Reset, called next, writes
            // their default .asmx paths into them.
            WebsService = new ByteBuffer();
            ListsService = new ByteBuffer();
            // A DirectoryException raised while the defaults below are applied is swallowed, so
            // construction still completes, possibly with only part of the defaults in place.
            try
            {
                // Reset runs first so its defaults, including the base reset done by
                // RestoreSession, are in place before the settings below. SetState(4) then takes
                // its fallback path, because 4 is neither 6 nor 7: both authentication flags and
                // their cookies are cleared and 4 is finally passed to be.
                Reset();
                SetState(4);
                // AdfsAuthScheme starts at 4 and is only read and written through the
                // SPOnlineADFSAuthScheme setting in ResolveAttribute.
                AdfsAuthScheme = 4;
                ParseCustomResponse = false;
                LogEnabled = false;
                FormBasedAuth = false;
                // XPathParser is the parser the XPath and X* settings in ResolveAttribute work on;
                // it gets no owner and the same context object the base class received.
                this.XPathParser = new XmlTextParser(null, context);
                // Default token-service endpoint used by the non-SSO request and the second SSO
                // stage in AcquireSpOnlineCookies; the SPOnlineSTS setting can replace it.
                StsEndpoint.O("https://login.microsoftonline.com/rst2.srf");
                // TokenLifetime is the amount GetTokenTimes adds to the current time to form the
                // Expires timestamp of each token request.
                TokenLifetime = 5;
                // The limit starts at zero; SetTransferredDataLimit later changes both this field
                // and the value passed to bs.
                transferredDataLimit = 0L;
            }
            catch (DirectoryException)
            {
            }
        }
        /// <summary>
        /// This method resets the client to default settings.
        /// </summary>
        public override void Reset()
        {
            // Header writing through the base class is switched back on. Both authentication flags
            // are cleared by direct assignment rather than through SetState, so no be call happens
            // here for them.
            this.UseBaseHandling = true;
            SpOnlineAuth = false;
            SpOnlineSso = false;
            this.FormBasedAuth = false;
            // Default comma list used by IsFieldInView and AppendViewFields; with these three
            // names a query asks only for Title, ID and Created unless the IncludedFields setting
            // changes it.
            IncludedFields.O("Title,ID,Created");
            // Service paths are relative to SiteUrl, which SetSiteUrl always ends with a slash, so
            // they carry no leading slash; Admin.asmx is the only one under _vti_adm rather than
            // _vti_bin. LoginFormBased uses AuthenticationService, ExecuteMethodCore takes the
            // path as its method argument.
            WebsService.O("_vti_bin/Webs.asmx");
            ListsService.O("_vti_bin/Lists.asmx");
            ViewsService.O("_vti_bin/Views.asmx");
            UserGroupService.O("_vti_bin/UserGroup.asmx");
            AdminService.O("_vti_adm/Admin.asmx");
            WorkflowService.O("_vti_bin/Workflow.asmx");
            this.SpSearchService.O("_vti_bin/spsearch.asmx");
            SearchService.O("_vti_bin/search.asmx");
            CopyService.O("_vti_bin/copy.asmx");
            VersionsService.O("_vti_bin/versions.asmx");
            PermissionsService.O("_vti_bin/permissions.asmx");
            AuthenticationService.O("_vti_bin/authentication.asmx");
            // bt is the same call the OtherHeaders setting makes when it is set; here it receives
            // an empty value.
            bt("");
            // Cached SharePoint Online cookies, their expiry and the form cookies are dropped, so
            // the next request that needs authentication fetches them again through
            // EnsureFormCookies or EnsureSpOnlineCookies.
            SpOnlineCookies.X();
            SpOnlineExpires.X();
            FormCookies.X();
            // RestoreSession resets the base class while carrying over the call context, the
            // credentials and the Authorization value; it runs after the cookie buffers have been
            // emptied.
            RestoreSession();
            bw("nsoftware IPWorks HTTPS Component - www.nsoftware.com");
            // RecordBuffer, which OnNamedValue adds to and the RecordToString setting reads,
            // starts empty again.
            RecordBuffer.X();
            bj(0);
        }
        /// <summary>
        /// Resets the base state while keeping the call context and the credentials.
        /// </summary>
        public void RestoreSession()
        {
            // Both CallContext values are read before base.Reset and written back after it, so a
            // base reset does not lose them.
            string savedFirst = CallContext.G();
            string savedSecond = CallContext.q();
            base.Reset();
            // bs is the same call SetTransferredDataLimit makes; here it receives 0, while the
            // transferredDataLimit field keeps whatever value it already had, so
            // GetTransferredDataLimit still returns that value.
            bs(0L);
            // The stored MethodNamespacePrefix and MethodNamespace values are pushed again through
            // ApplyNamespacePrefix (ba) and HasNode (bR), the same pair BuildSoapRequest applies
            // before each call.
            ApplyNamespacePrefix(MethodNamespacePrefix.l());
            HasNode(MethodNamespace.l());
            CallContext.G(savedFirst);
            CallContext.q(savedSecond);
            // An AuthorizationHeader value set through the Authorization setting is passed to bf
            // after the base reset; when the buffer is empty no bf call is made.
            bool noAuthorization = AuthorizationHeader.b() <= 0;
            if (!noAuthorization)
            {
                bf(AuthorizationHeader.l());
            }
        }
        /// <summary>
        /// Passes headers on to the base class when enabled.
        /// </summary>
        protected internal override void WriteHeaders(TextBuffer headers)
        {
            // With UseBaseHandling false nothing is written to headers at all; Reset sets the flag
            // back to true.
            bool skip = !UseBaseHandling;
            if (!skip)
            {
                base.WriteHeaders(headers);
            }
        }
        /// <summary>
        /// Adds the authentication cookies when requested.
        /// </summary>
        public override void OnBoolArray(string name, bool[] values)
        {
            IParameterSource setting;
            // Only values[0] is read, so the array needs at least one element; when that element
            // is false the method does nothing.
            bool skip = !values[0];
            if (!skip)
            {
                bool noFormCookies;
                // Form cookies are added only when FormBasedAuth is on and FormCookies is not
                // empty.
                if (this.FormBasedAuth)
                {
                    noFormCookies = FormCookies.b() <= 0;
                }
                else
                {
                    noFormCookies = true;
                }
                skip = noFormCookies;
                if (!skip)
                {
                    // The cookies go through ResolveAttribute as an HttpCookies setting; this
                    // class does not handle that name, so it reaches base.ResolveAttribute at the
                    // end of the chain.
                    setting = new IParameterSource("HttpCookies=" + FormCookies.l());
                    ResolveAttribute(setting);
                }
                bool noOnlineCookies;
                // This check is independent of the form-based one, so if both flags were set
                // through the FormBasedAuth and SPOnlineAuth settings, two HttpCookies settings
                // are passed, the form cookies first.
                if (SpOnlineAuth)
                {
                    noOnlineCookies = SpOnlineCookies.b() <= 0;
                }
                else
                {
                    noOnlineCookies = true;
                }
                skip = noOnlineCookies;
                if (!skip)
                {
                    setting = new IParameterSource("HttpCookies=" + SpOnlineCookies.l());
                    ResolveAttribute(setting);
                }
            }
        }
        /// <summary>
        /// Appends the value as a line to the record.
        /// </summary>
        public override void OnNamedValue(int index, string line, string extra)
        {
            // Only line is used; index and extra are ignored. Each call adds the line and a CRLF,
            // so calls with A, B and C leave A, B and C on separate lines for the RecordToString
            // setting.
            RecordBuffer.K(line);
            RecordBuffer.K("\r\n");
        }
        /// <summary>
        /// Gets the transferred data limit.
        /// </summary>
        public long GetTransferredDataLimit()
        {
            // Returns the field SetTransferredDataLimit wrote; reading the TransferredDataLimit
            // setting in ResolveAttribute returns hy() instead.
            long limit = transferredDataLimit;
            return limit;
        }
        /// <summary>
        /// Stores the limit in the field and passes it to bs; setting TransferredDataLimit in
        /// ResolveAttribute calls this with the setting's G value.
        /// </summary>
        public void SetTransferredDataLimit(long limit)
        {
            transferredDataLimit = limit;
            bs(limit);
        }
        /// <summary>
        /// Sets the user name.
        /// </summary>
        public void SetMethodName(string value)
        {
            // The value stored here is what GetItemCount returns: LoginFormBased writes it as the
            // username, AcquireSpOnlineCookies as the token user name, and BuildSoapRequest and
            // RestoreSession pass it to ApplyNamespacePrefix.
            MethodNamespacePrefix.O(value);
        }
        /// <summary>
        /// Sets the password.
        /// </summary>
        public void SetMethodNamespace(string value)
        {
            // The value stored here is what GetCurrentNodeName returns; LoginFormBased and
            // AcquireSpOnlineCookies write it into their password elements, and BuildSoapRequest
            // and RestoreSession pass it to HasNode.
            MethodNamespace.O(value);
        }
        /// <summary>
        /// Sets the site URL, ending it with a slash.
        /// </summary>
        public void SetSiteUrl(string url)
        {
            // For example server/site becomes server/site/, so ExecuteMethodCore can append a
            // service path such as _vti_bin/Lists.asmx without adding a separator.
            SiteUrl.O(url);
            bool endsWithSlash = SiteUrl.i("/");
            if (!endsWithSlash)
            {
                SiteUrl.K("/");
            }
        }
        /// <summary>
        /// Sets the authentication mode; 6 is form-based, 7 is SharePoint Online.
        /// </summary>
        public void SetState(int mode)
        {
            // Order matters: each setter ends with a be call, 0 when enabling and 4 when
            // disabling, so the flag being turned off is handled first and the enabling call's
            // be(0) is the last one for modes 6 and 7.
            bool skip = !(mode == 6);
            if (!skip)
            {
                SetSpOnlineAuth(false);
                SetFormBasedAuth(true);
            }
            else
            {
                skip = !(mode == 7);
                if (!skip)
                {
                    SetFormBasedAuth(false);
                    SetSpOnlineAuth(true);
                }
                else
                {
                    // Any other mode turns both flags off, which calls be(4) twice, and then hands
                    // the mode itself to be; the constructor's SetState(4) takes this path.
                    SetFormBasedAuth(false);
                    SetSpOnlineAuth(false);
                    be(mode);
                }
            }
        }
        /// <summary>
        /// Forwards the value to ba; RestoreSession and BuildSoapRequest pass the
        /// MethodNamespacePrefix value through it.
        /// </summary>
        protected internal void ApplyNamespacePrefix(string value)
        {
            ba(value);
        }
        /// <summary>
        /// Forwards the value to bR. This overload hides the base HasNode(string) that tests
        /// XPaths, so XPath checks in this class call base.HasNode explicitly, as AddParameter
        /// does.
        /// </summary>
        protected internal void HasNode(string value)
        {
            bR(value);
        }
        /// <summary>
        /// Forwards the URL to Gp; ExecuteMethodCore sets the request address through it, while
        /// selecting an XPath node goes to base.SelectNode.
        /// </summary>
        protected internal void SelectNode(string url)
        {
            Gp(url);
        }
        /// <summary>
        /// Switches SharePoint Online authentication on or off; off clears its cookies.
        /// </summary>
        protected internal void SetSpOnlineAuth(bool enabled)
        {
            // Turning on only sets the flag and calls be(0); cookies are fetched later by
            // EnsureSpOnlineCookies. Turning off also empties SpOnlineCookies and SpOnlineExpires,
            // so switching back on later starts a fresh token exchange.
            bool skip = !enabled;
            if (!skip)
            {
                SpOnlineAuth = true;
                be(0);
            }
            else
            {
                SpOnlineAuth = false;
                SpOnlineCookies.X();
                SpOnlineExpires.X();
                be(4);
            }
        }
        /// <summary>
        /// Switches form-based authentication on or off; off clears its cookies.
        /// </summary>
        protected internal void SetFormBasedAuth(bool enabled)
        {
            // Same pattern as SetSpOnlineAuth: enabling keeps any FormCookies already present,
            // disabling empties them and calls be(4).
            bool skip = !enabled;
            if (!skip)
            {
                this.FormBasedAuth = true;
                be(0);
            }
            else
            {
                this.FormBasedAuth = false;
                FormCookies.X();
                be(4);
            }
        }
        /// <summary>
        /// Gets the user name.
        /// </summary>
        public string GetItemCount()
        {
            // Returns the MethodNamespacePrefix text; callers use it as the user name, and
            // AcquireSpOnlineCookies falls back to the Windows account when r of this value is 0.
            string value = MethodNamespacePrefix.l();
            return value;
        }
        /// <summary>
        /// Gets the password.
        /// </summary>
        public string GetCurrentNodeName()
        {
            // Returns the MethodNamespace text that the token and login requests write as the
            // password.
            string value = MethodNamespace.l();
            return value;
        }
        /// <summary>
        /// Gets the site URL.
        /// </summary>
        public string GetSiteUrl()
        {
            string url = SiteUrl.l();
            return url;
        }
        /// <summary>
        /// Gets the authentication mode.
        /// </summary>
        public int GetAuthenticationMode()
        {
            int mode;
            // FormBasedAuth is checked before SpOnlineAuth, so if both flags are set the result is
            // 6; with neither set, the value of ha() is returned.
            bool skip = !this.FormBasedAuth;
            if (!skip)
            {
                mode = 6;
            }
            else
            {
                skip = !SpOnlineAuth;
                if (!skip)
                {
                    mode = 7;
                }
                else
                {
                    mode = ha();
                }
            }
            return mode;
        }
        /// <summary>
        /// Enables or disables logging of SharePoint Online traffic; enabling clears the logs.
        /// </summary>
        public void SetLogEnabled(bool enabled)
        {
            // Turning logging on empties both log buffers, so each enable starts a fresh log;
            // turning it off keeps what was logged. AcquireSpOnlineCookies reads the flag through
            // IsLogEnabled to decide whether its HTTP helper gets GU(true).
            LogEnabled = enabled;
            bool skip = !LogEnabled;
            if (!skip)
            {
                RequestBuffer.X();
                ResponseBuffer.X();
            }
        }
        public bool IsLogEnabled()
        {
            bool enabled = LogEnabled;
            return enabled;
        }
        public void AppendRequest(string text)
        {
            // Appends to RequestBuffer with no separator; the SPOnlineRequest setting returns the
            // whole accumulated text.
            RequestBuffer.K(text);
        }
        public void AppendResponseBytes(byte[] data, int length)
        {
            // Converts data with ByteUtils.ToText and appends it to ResponseBuffer, which the
            // SPOnlineResponse setting returns.
            ResponseBuffer.K(ByteUtils.ToText(data));
        }
        public string GetRequest()
        {
            string text = RequestBuffer.l();
            return text;
        }
        public int GetRequestLength()
        {
            // Reports b() of RequestBuffer, which drops back when SetLogEnabled(true) runs.
            int length = RequestBuffer.b();
            return length;
        }
        public string GetResponse()
        {
            string text = ResponseBuffer.l();
            return text;
        }
        public int GetResponseLength()
        {
            int length = ResponseBuffer.b();
            return length;
        }
        /// <summary>
        /// Splits a string at a delimiter into trimmed, non-empty values.
        /// </summary>
        public void ParseDelimitedValues(string text, string delimiter, StringList values)
        {
            // One buffer is reused for every token, and a token with nothing left after s is
            // dropped, so with a comma delimiter the text a,,b yields two entries.
            // AcquireSpOnlineCookies uses this twice: first to split the www-authenticate header
            // at commas, then each part at '='.
            ByteBuffer item = new ByteBuffer();
            StringTokenizer tokenizer = new StringTokenizer();
            values.b();
            tokenizer.q(text, delimiter);
            while (tokenizer.yp())
            {
                item.O(tokenizer.yz());
                item.s();
                bool empty = item.b() <= 0;
                if (!empty)
                {
                    values.d(item.l());
                }
            }
        }
        public void SendHttpRequest(string text, ByteBuffer output)
        {
            // The text becomes bytes through ByteUtils.ToBytes and is written into a new
            // PartWriter, whose MimeContext gets ISO-8859-1 before a is called.
            byte[] data = ByteUtils.ToBytes(text);
            PartWriter writer = new PartWriter(null, new object());
            writer.P(false);
            writer.s(data, 0, data.Length);
            writer.W(9);
            ((MimeContext)writer).v.Y("ISO-8859-1");
            // If a throws a DirectoryException the method returns quietly and output is left as it
            // was; only after success is writer.F() passed to output.
            try
            {
                writer.a();
            }
            catch (DirectoryException)
            {
                return;
            }
            output.a(writer.F());
        }
        /// <summary>
        /// Checks that a URL for the SharePoint server is given.
        /// </summary>
        protected internal void ValidateSiteUrl()
        {
            // Either buffer is enough: SiteAddress, set through the SiteURL setting, takes
            // priority in ExecuteMethodCore, and SiteUrl comes from SetSiteUrl. With both empty,
            // error 905 is raised before any request is built.
            bool hasUrl = SiteUrl.b() != 0 || SiteAddress.b() != 0;
            if (!hasUrl)
            {
                throw new DirectoryException(905, "Please provide a URL for the SharePoint server.");
            }
        }
        /// <summary>
        /// Throws when any result of the method contains an error text.
        /// </summary>
        protected internal void AddParameter(string method, string resultName)
        {
            // This overload adds no parameter: it scans the parsed response for item ErrorText
            // nodes. Real parameters are added in this class through base.AddParameter, named
            // explicitly because of this overload.
            ByteBuffer name = new ByteBuffer();
            name.O(resultName);
            ByteBuffer path = new ByteBuffer();
            // For method UpdateListItems and resultName Result the base path is
            // /soap:Envelope/soap:Body/UpdateListItemsResponse/UpdateListItemsResult/Results/Result/;
            // with an empty resultName it stops at Results/.
            path.O("/soap:Envelope/soap:Body/");
            path.K(method);
            path.K("Response/");
            path.K(method);
            path.K("Result/Results/");
            ByteBuffer itemPath;
            int count, index;
            bool skip = name.b() == 0;
            if (!skip)
            {
                path.K(resultName);
                path.K("/");
            }
            // When the base path is absent from the response there is nothing to check and the
            // method returns without error.
            skip = !base.HasNode(path.l());
            if (!skip)
            {
                itemPath = new ByteBuffer();
                base.SelectNode(path.l());
                // base.GetItemCount, not this class's GetItemCount that returns the user name, is
                // called after selecting the path, and its result bounds the loop; indexes run
                // from 1 to count as XPath positions do.
                count = base.GetItemCount();
                index = 1;
                while (index <= count)
                {
                    // For item 2 the tested path is the base path followed by [2]/ErrorText.
                    itemPath.O(path.l());
                    itemPath.K("[");
                    itemPath.P(index);
                    itemPath.K("]/ErrorText");
                    skip = !base.HasNode(itemPath.l());
                    if (!skip)
                    {
                        // The first item with an ErrorText node ends the scan: it is selected and
                        // its GetResultValue text becomes the message of error 909, and later
                        // items are not inspected.
                        base.SelectNode(itemPath.l());
                        throw new DirectoryException(909, GetResultValue());
                    }
                    index++;
                }
            }
        }
        /// <summary>
        /// Replace special escape sequences by their string representation.
        /// </summary>
        protected internal void DecodeEscapeSequence(ByteBuffer sequence, ByteBuffer result)
        {
            // Six sequences are recognized through e: _x0020_ gives a space, _x0026_ an ampersand,
            // _x0027_ an apostrophe, _x002d_ a hyphen, and _x007b_ and _x007d_ the braces. Any
            // other sequence, such as _x0041_, is passed on unchanged.
            bool noMatch = !sequence.e("_x0020_");
            if (!noMatch)
            {
                result.O(" ");
            }
            else
            {
                noMatch = !sequence.e("_x0026_");
                if (!noMatch)
                {
                    result.O("&");
                }
                else
                {
                    noMatch = !sequence.e("_x0027_");
                    if (!noMatch)
                    {
                        result.O("'");
                    }
                    else
                    {
                        noMatch = !sequence.e("_x002d_");
                        if (!noMatch)
                        {
                            result.O("-");
                        }
                        else
                        {
                            noMatch = !sequence.e("_x007b_");
                            if (!noMatch)
                            {
                                result.O("{");
                            }
                            else
                            {
                                noMatch = !sequence.e("_x007d_");
                                if (!noMatch)
                                {
                                    result.O("}");
                                }
                                else
                                {
                                    result.O(sequence.l());
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Decodes the escape sequences of a field name and removes the ows_ prefix.
        /// </summary>
        protected internal void DecodeFieldName(ByteBuffer source, ByteBuffer result)
        {
            result.X();
            ByteBuffer pending = new ByteBuffer();
            // state tracks progress through a possible _xHHHH_ sequence: 0 outside one, 1 after
            // '_', 2 after '_x', 3 inside the hex digits and 4 at the closing '_'; pending holds
            // the characters seen since the '_'.
            int state = 0;
            int index = 0;
            while (index < source.b())
            {
                char current = source.KB(index);
                bool broken = false;
                ByteBuffer decoded;
                switch (state)
                {
                    case 0:
                        // Outside a sequence every character other than '_' is copied to result as
                        // it stands.
                        if (current == '_')
                        {
                            pending.T(current);
                            state = 1;
                        }
                        else
                        {
                            result.T(current);
                        }
                        break;
                    case 1:
                        // A '_' not followed by 'x' is no escape; the broken branch below writes
                        // the held '_' and then the current character.
                        if (current == 'x')
                        {
                            pending.T(current);
                            state = 2;
                        }
                        else
                        {
                            broken = true;
                        }
                        break;
                    case 2:
                        // At least one hex digit of either case must follow _x, so a plain _x_ is
                        // kept literally.
                        if ((current >= '0' && current <= '9') || (current >= 'a' && current <= 'f')
                            || (current >= 'A' && current <= 'F'))
                        {
                            pending.T(current);
                            state = 3;
                        }
                        else
                        {
                            broken = true;
                        }
                        break;
                    case 3:
                        // Any number of further hex digits is accepted until a '_' closes the
                        // sequence, so _x20_ also reaches DecodeEscapeSequence, which returns it
                        // unchanged because it matches none of the six.
                        if ((current >= '0' && current <= '9') || (current >= 'a' && current <= 'f')
                            || (current >= 'A' && current <= 'F'))
                        {
                            pending.T(current);
                        }
                        else if (current == '_')
                        {
                            pending.T(current);
                            state = 4;
                        }
                        else
                        {
                            broken = true;
                        }
                        break;
                }
                // On a break the held text and the breaking character go to result and scanning
                // restarts in state 0. A breaking '_' is written literally and does not start a
                // new sequence, so __x0020_ comes out as __x0020_.
                if (broken)
                {
                    result.K(pending.l());
                    pending.X();
                    result.T(current);
                    state = 0;
                }
                // A complete sequence is decoded and its text appended, so Due_x0020_Date becomes
                // Due Date.
                if (state == 4)
                {
                    decoded = new ByteBuffer();
                    DecodeEscapeSequence(pending, decoded);
                    pending.X();
                    result.K(decoded.l());
                    state = 0;
                }
                // If the input ends while a sequence is still open, the held characters are
                // flushed as they are, so a trailing _x00 is kept literally.
                if (index == source.b() - 1 && state != 0)
                {
                    result.K(pending.l());
                    pending.X();
                    state = 0;
                }
                index++;
            }
            // A leading ows_ is removed after decoding, so ows_Due_x0020_Date yields Due Date.
            if (result.s("ows_"))
            {
                result.q(4);
            }
        }
        /// <summary>
        /// Encodes the special characters of a field name as escape sequences.
        /// </summary>
        protected internal void EncodeFieldName(ByteBuffer source, ByteBuffer result)
        {
            // Each of the six characters DecodeEscapeSequence knows is written as its sequence and
            // every other character is copied, so Due Date becomes Due_x0020_Date and decoding
            // gives the name back. A name that already holds a literal _x0026_ is copied as is and
            // would decode to an ampersand; no ows_ prefix is added.
            result.X();
            int index = 0;
            while (index < source.b())
            {
                bool noMatch = !(source.KB(index) == ' ');
                if (!noMatch)
                {
                    result.K("_x0020_");
                }
                else
                {
                    noMatch = !(source.KB(index) == '&');
                    if (!noMatch)
                    {
                        result.K("_x0026_");
                    }
                    else
                    {
                        noMatch = !(source.KB(index) == '\'');
                        if (!noMatch)
                        {
                            result.K("_x0027_");
                        }
                        else
                        {
                            noMatch = !(source.KB(index) == '-');
                            if (!noMatch)
                            {
                                result.K("_x002d_");
                            }
                            else
                            {
                                noMatch = !(source.KB(index) == '{');
                                if (!noMatch)
                                {
                                    result.K("_x007b_");
                                }
                                else
                                {
                                    noMatch = !(source.KB(index) == '}');
                                    if (!noMatch)
                                    {
                                        result.K("_x007d_");
                                    }
                                    else
                                    {
                                        result.T(source.KB(index));
                                    }
                                }
                            }
                        }
                    }
                }
                index++;
            }
        }
        /// <summary>
        /// Set all the basic SOAP properties.
        /// </summary>
        protected internal void BuildSoapResultPath(string method, ByteBuffer resultPath)
        {
            // Shortcut for BuildSoapRequest with an empty service, so namespace and SOAP action
            // use the bare SharePoint SOAP namespace.
            BuildSoapRequest(method, "", resultPath);
        }
        /// <summary>
        /// Set all the basic SOAP properties based on namespace.
        /// </summary>
        protected internal void BuildSoapRequest(string method, string service, ByteBuffer resultPath)
        {
            ByteBuffer methodNamespace = new ByteBuffer();
            ByteBuffer soapAction = new ByteBuffer();
            K("MethodNamespacePrefix=");
            // base.SetMethodName is named explicitly: this class's SetMethodName would instead
            // overwrite the stored user name.
            base.SetMethodName(method);
            // The method namespace is the SharePoint SOAP namespace followed by service, and the
            // SOAP action adds the method after that, so an empty service and method GetList give
            // an action ending in soap/GetList.
            methodNamespace.O("http://schemas.microsoft.com/sharepoint/soap/");
            methodNamespace.K(service);
            // The stored MethodNamespace and MethodNamespacePrefix values are applied again
            // through HasNode and ApplyNamespacePrefix before the method namespace is set.
            HasNode(GetCurrentNodeName());
            ApplyNamespacePrefix(GetItemCount());
            soapAction.O("http://schemas.microsoft.com/sharepoint/soap/");
            soapAction.K(service);
            soapAction.K(method);
            // base.SetMethodNamespace is named for the same reason as base.SetMethodName: this
            // class's SetMethodNamespace stores the value used as the password.
            base.SetMethodNamespace(methodNamespace.l());
            SetSoapAction(soapAction.l());
            // resultPath receives the XPath of the result element, for example
            // /soap:Envelope/soap:Body/GetListResponse/GetListResult for GetList, for callers to
            // read values under.
            resultPath.O("/soap:Envelope/soap:Body/");
            resultPath.K(method);
            resultPath.K("Response/");
            resultPath.K(method);
            resultPath.K("Result");
        }
        /// <summary>
        /// Get token and add cookies to request headers for SharePoint Online.
        /// </summary>
        protected internal void EnsureSpOnlineCookies()
        {
            IParameterSource setting;
            // Does nothing unless SpOnlineAuth is on. Cookies already in SpOnlineCookies are
            // reused without a new token exchange, whatever SpOnlineExpires holds; only an empty
            // buffer triggers AcquireSpOnlineCookies.
            bool skip = !SpOnlineAuth;
            if (!skip)
            {
                skip = !(SpOnlineCookies.b() == 0);
                if (!skip)
                {
                    AcquireSpOnlineCookies();
                }
                // A fetch that ends with no cookies, for example when the site sets none, becomes
                // error 909 here, so no request is sent without them.
                skip = !(SpOnlineCookies.b() == 0);
                if (!skip)
                {
                    throw new DirectoryException(909, "Failed to get security cookies of SPOnline.");
                }
                // The cookies are applied as an HttpCookies setting, which ResolveAttribute hands
                // on to the base class.
                setting = new IParameterSource("HttpCookies=" + SpOnlineCookies.l());
                ResolveAttribute(setting);
            }
        }
        /// <summary>
        /// Gets the form-based cookies if needed and adds them to the request headers.
        /// </summary>
        protected internal void EnsureFormCookies()
        {
            IParameterSource setting;
            // Same shape as EnsureSpOnlineCookies for form-based sites: LoginFormBased runs only
            // while FormCookies is empty, and an empty buffer after it gives error 909.
            bool skip = !FormBasedAuth;
            if (!skip)
            {
                skip = !(FormCookies.b() == 0);
                if (!skip)
                {
                    LoginFormBased();
                }
                skip = !(FormCookies.b() == 0);
                if (!skip)
                {
                    throw new DirectoryException(909, "Failed to get Form-based cookies.");
                }
                setting = new IParameterSource("HttpCookies=" + FormCookies.l());
                ResolveAttribute(setting);
            }
        }
        /// <summary>
        /// Copies an upload stream into the output buffer.
        /// </summary>
        protected internal void CopyStreamToOutput(ByteStream input, MemoryBuffer output)
        {
            // Reads up to 30720 bytes at a time and copies only the first read bytes of each
            // chunk; the loop runs while gC's result is positive.
            byte[] chunk = new byte[30720];
            try
            {
                int read = input.gC(chunk, 0, chunk.Length);
                while (read > 0)
                {
                    output.a(ByteUtils.CopyRange(chunk, 0, read));
                    chunk = new byte[30720];
                    read = input.gC(chunk, 0, chunk.Length);
                }
            }
            catch (System.IO.IOException)
            {
                // An IOException while reading becomes error 901; other exception types pass
                // through unchanged.
                throw new DirectoryException(901, "Could not read data from upload stream.");
            }
        }
        /// <summary>
        /// Reads the content of a file into the output buffer.
        /// </summary>
        protected internal void CopyFileToOutput(string fileName, MemoryBuffer output)
        {
            // FileNotFoundException must be caught before IOException because it derives from it;
            // C# rejects the reverse order, and the two cases carry different 901 messages.
            try
            {
                FileProbe file = new FileProbe(fileName);
                FileReadStream stream = new FileReadStream(file);
                // remaining starts at file.q() and falls by the chunk size each pass, with chunks
                // of at most 30720 bytes; when q() gives 70000 the file is read as 30720, 30720
                // and 8560 bytes.
                long remaining = file.q();
                byte[] chunk = null;
                while (remaining > 0L)
                {
                    int size = (int)(remaining > 30720L ? 30720L : remaining);
                    chunk = new byte[size];
                    stream.gC(chunk, 0, size);
                    remaining -= size;
                    output.a(ByteUtils.CopyRange(chunk, 0, size));
                }
                // ME is called on the stream only when the loop finishes without an exception.
                stream.ME();
            }
            catch (System.IO.FileNotFoundException)
            {
                throw new DirectoryException(901, "The file " + fileName + " could not be found.");
            }
            catch (System.IO.IOException)
            {
                throw new DirectoryException(901, "The file " + fileName + " could not be opened.");
            }

        }
        /// <summary>
        /// Set properties and send SOAP request to SharePoint.
        /// </summary>
        protected internal void ExecuteMethod(string method)
        {
            // Sends without an explicit empty body; ExecuteMethodCore with true is the variant
            // that passes MimeContext.EmptyBytes to GN.
            ExecuteMethodCore(method, false);
        }
        /// <summary>
        /// Create SOAP request, send request to SharePoint server, check response status code.
        /// </summary>
        protected internal void ExecuteMethodCore(string method, bool setBody)
        {
            ByteBuffer url = new ByteBuffer();
            ByteBuffer response = new ByteBuffer();
            ByteBuffer message = new ByteBuffer();
            DirectoryException error;
            bool skip;
            try
            {
                // Fails with error 905 before any network work when neither SiteUrl nor
                // SiteAddress is set.
                ValidateSiteUrl();
                // A SiteAddress from the SiteURL setting is used as the whole target and method is
                // ignored; otherwise method is appended to SiteUrl, so server/site/ and
                // _vti_bin/Lists.asmx target server/site/_vti_bin/Lists.asmx.
                skip = SiteAddress.b() <= 0;
                if (!skip)
                {
                    SelectNode(SiteAddress.l());
                }
                else
                {
                    url.O(SiteUrl.l());
                    url.K(method);
                    this.SelectNode(url.l());
                }
                // Cookies are ensured after the URL is set and before the message is sent, and
                // either call may first run a full login; only the call whose flag is on does
                // anything.
                EnsureFormCookies();
                EnsureSpOnlineCookies();
                SetResultFormat(1);
                SendMessage();
                skip = !setBody;
                // With setBody true, GN receives MimeContext.EmptyBytes after SendMessage and
                // before Ai(false) runs.
                if (!skip)
                {
                    GN(MimeContext.EmptyBytes);
                }
                try
                {
                    Ai(false);
                }
                catch (DirectoryException inner)
                {
                    error = inner;
                }
            }
            catch (DirectoryException outer)
            {
                error = outer; // Get SOAP error, mainly about why the request is failed.
                // The raw text from ht() is only parsed as a SOAP fault when it contains xml;
                // otherwise the method goes on to the checks after the fault block.
                response.O(this.ht());
                skip = response.d("xml") <= -1;
                if (!skip)
                {
                    // The message starts with the fault detail string, and when r reports a
                    // positive value for the detail code that code follows in parentheses.
                    message.O(GetFaultDetailString());
                    skip = ((MimeContext)this).r(GetFaultDetailCode()) <= 0;
                    if (!skip)
                    {
                        message.K(" (");
                        message.K(GetFaultDetailCode());
                        message.K(")");
                    }
                    else
                    {
                        // Without a detail code, a detail matching the GUID format message gets a
                        // hint appended asking to check the list name.
                        skip = !message.X("Guid should contain 32 digits with 4 dashes " +
                                  "(xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx).");
                        if (!skip)
                        {
                            message.K("  Please check the list name.");
                        }
                        else
                        {
                            // Only when r of the detail message is 0 and both fault code and fault
                            // string are present is the message rebuilt as the fault code followed
                            // by the fault string in parentheses.
                            skip = ((MimeContext)this).r(message.l()) != 0
                                 || ((MimeContext)this).r(GetFaultCode()) <= 0
                                 || !(((MimeContext)this).r(GetFaultString()) > 0);
                            if (!skip)
                            {
                                message.O(GetFaultCode());
                                message.K(" (");
                                message.K(GetFaultString());
                                message.K(")");
                            }
                        }
                    }
                    // Any failed response containing xml ends here as error 909 with the assembled
                    // message, even if that message is empty.
                    throw new DirectoryException(909, message.l());
                }
                // Without an XML fault, error code 201 together with a non-empty Im() becomes
                // error 910 about invalid XML; any other error is rethrown as caught.
                skip = Im().Length <= 0 || !(error.O() == 201);
                if (!skip)
                {
                    throw new DirectoryException(910, "The response did not contain valid XML.");
                }
                throw error;
            }
        }
        /// <summary>
        /// Gets a value from the response.
        /// </summary>
        /// <returns>Parsed value</returns>
        protected internal string GetResultString(string path)
        {
            // Reads the value at path through GetAttributeValue; GetBooleanResult and GetIntResult
            // build on it, and ExtractSoapValue uses it for attribute names.
            string value = this.GetAttributeValue(path);
            string result = value;
            return result;
        }
        /// <summary>
        /// Gets a boolean value from the response.
        /// </summary>
        /// <returns>Parsed value</returns>
        protected internal bool GetBooleanResult(string path)
        {
            string value = GetResultString(path);
            bool result;
            // Only 1 and TRUE, as compared by Y, count as true; an empty value, 0 and any other
            // text give false.
            bool skip = !(((MimeContext)this).Y(value, "") == 0);
            if (!skip)
            {
                result = false;
            }
            else
            {
                skip = !(((MimeContext)this).Y(value, "1") == 0);
                if (!skip)
                {
                    result = true;
                }
                else
                {
                    skip = !(((MimeContext)this).Y(value, "TRUE") == 0);
                    if (!skip)
                    {
                        result = true;
                    }
                    else
                    {
                        result = false;
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Gets an integer value from the response.
        /// </summary>
        /// <returns>Parsed value</returns>
        protected internal int GetIntResult(string path)
        {
            string value = GetResultString(path);
            // Conversion is left entirely to m; this method adds no checks of its own.
            int result = ((MimeContext)this).m(value);
            return result;
        }
        /// <summary>
        /// Escapes the XML special characters of the text, keeping entities that are already present.
        /// </summary>
        protected internal void EscapeXmlText(ByteBuffer text)
        {
            // Builds an escaped copy and then hands it back into text through Ka, so the caller's
            // buffer carries the result.
            ByteBuffer escaped = new ByteBuffer();
            int index = 0;
            while (index < text.b())
            {
                // An ampersand that already begins &amp;, &apos;, &quot;, &lt; or &gt; is copied
                // as that entity and skipped, so text escaped once is not escaped again: A&B gives
                // A&amp;B while A&amp;B stays as it is.
                bool skip = !(text.KB(index) == '&');
                if (!skip)
                {
                    // The bounds tests make sure the whole entity fits: for &amp; index must be at
                    // most the length minus 5, so index plus 4, the semicolon, is still inside the
                    // text.
                    skip = index >= text.b() - 4 || text.KB(index + 1) != 'a'
                         || text.KB(index + 2) != 'm' || text.KB(index + 3) != 'p' || !(text.KB(index + 4) == ';');
                    if (!skip)
                    {
                        escaped.K("&amp;");
                        // Adding 4 here, 5 for &apos; and &quot; and 3 for &lt; and &gt;, together
                        // with the index++ at the end of the loop, moves past the entity's
                        // semicolon.
                        index += 4;
                    }
                    else
                    {
                        skip = index >= text.b() - 5 || text.KB(index + 1) != 'a' || text.KB(index + 2) != 'p'
                             || text.KB(index + 3) != 'o' || text.KB(index + 4) != 's' || !(text.KB(index + 5) == ';');
                        if (!skip)
                        {
                            escaped.K("&apos;");
                            index += 5;
                        }
                        else
                        {
                            skip = index >= text.b() - 5 || text.KB(index + 1) != 'q' || text.KB(index + 2) != 'u'
                                 || text.KB(index + 3) != 'o' || text.KB(index + 4) != 't' || !(text.KB(index + 5) == ';');
                            if (!skip)
                            {
                                escaped.K("&quot;");
                                index += 5;
                            }
                            else
                            {
                                skip = index >= text.b() - 3 || text.KB(index + 1) != 'l'
                                     || text.KB(index + 2) != 't' || !(text.KB(index + 3) == ';');
                                if (!skip)
                                {
                                    escaped.K("&lt;");
                                    index += 3;
                                }
                                else
                                {
                                    skip = index >= text.b() - 3 || text.KB(index + 1) != 'g'
                                         || text.KB(index + 2) != 't' || !(text.KB(index + 3) == ';');
                                    if (!skip)
                                    {
                                        escaped.K("&gt;");
                                        index += 3;
                                    }
                                    else
                                    {
                                        // A lone ampersand, or one starting another entity such as
                                        // &nbsp;, is escaped, so &nbsp; becomes &amp;nbsp;.
                                        escaped.K("&amp;");
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Apostrophe, double quote and the angle brackets are always replaced by their
                    // entities; all other characters are copied unchanged.
                    skip = !(text.KB(index) == '\'');
                    if (!skip)
                    {
                        escaped.K("&apos;");
                    }
                    else
                    {
                        skip = !(text.KB(index) == '"');
                        if (!skip)
                        {
                            escaped.K("&quot;");
                        }
                        else
                        {
                            skip = !(text.KB(index) == '<');
                            if (!skip)
                            {
                                escaped.K("&lt;");
                            }
                            else
                            {
                                skip = !(text.KB(index) == '>');
                                if (!skip)
                                {
                                    escaped.K("&gt;");
                                }
                                else
                                {
                                    escaped.T(text.KB(index));
                                }
                            }
                        }
                    }
                }
                index++;
            }
            text.Ka(escaped);
        }
        /// <summary>
        /// Adds a parameter with its value XML-escaped.
        /// </summary>
        protected internal void AddEscapedParameter(string name, string value)
        {
            // The value is escaped before base.AddParameter is called; base is named because this
            // class's AddParameter(string, string) checks responses for errors rather than adding
            // a parameter.
            ByteBuffer escaped = new ByteBuffer();
            escaped.O(value);
            EscapeXmlText(escaped);
            base.AddParameter(name, escaped.l());
        }
        /// <summary>
        /// Adds a binary parameter.
        /// </summary>
        protected internal void AddBinaryParameter2(string name, byte[] data, int length)
        {
            // Passes the name, data and length straight to AddBinaryParameter with no escaping.
            AddBinaryParameter(name, data, length);
        }
        /// <summary>
        /// Adds a parameter with its value as it is.
        /// </summary>
        protected internal void AddParameter2(string name, string value)
        {
            // Same base call as AddEscapedParameter but without escaping, under a name that avoids
            // this class's response-checking AddParameter.
            base.AddParameter(name, value);
        }
        /// <summary>
        /// Checks whether a field is among the included fields, ignoring the ows_ prefix.
        /// </summary>
        /// <returns>True when the field is included, all fields are taken or no fields are listed, otherwise false</returns>
        protected internal bool IsFieldInView(string field, bool matchAll)
        {
            ByteBuffer name;
            StringTokenizer tokenizer;
            ByteBuffer item;
            bool result;
            // matchAll true returns true at once, and so does an empty IncludedFields, so an empty
            // list means every field is in view.
            bool skip = !matchAll;
            if (!skip)
            {
                result = true;
            }
            else
            {
                skip = !(IncludedFields.b() == 0);
                if (!skip)
                {
                    result = true;
                }
                else
                {
                    // Both the field and each listed name go through G and lose a leading ows_, so
                    // ows_Title matches Title in the default list Title,ID,Created.
                    name = new ByteBuffer();
                    name.O(field);
                    name.G();
                    skip = !name.s("ows_");
                    if (!skip)
                    {
                        name.q(4);
                    }
                    tokenizer = new StringTokenizer();
                    tokenizer.q(IncludedFields.l(), ",");
                    result = false;
                    while (tokenizer.yp())
                    {
                        item = new ByteBuffer();
                        item.O(tokenizer.yz());
                        item.G();
                        skip = !item.s("ows_");
                        if (!skip)
                        {
                            item.q(4);
                        }
                        // The comparison counts a result of 0 from a as a match; the loop stops at
                        // the first match, and result stays false when none is found.
                        skip = !(((MimeContext)this).a(item.l(), name.l()) == 0);
                        if (!skip)
                        {
                            result = true;
                            break;
                        }
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Appends a ViewFields element for the included fields, encoding the names unless raw names are asked for.
        /// </summary>
        protected internal void AppendViewFields(ByteBuffer xml, bool rawNames)
        {
            StringTokenizer tokenizer = new StringTokenizer();
            // Each comma-separated name becomes one FieldRef element, so the default list yields a
            // ViewFields element holding FieldRef entries for Title, ID and Created.
            xml.K("<ViewFields>");
            tokenizer.q(IncludedFields.l(), ",");
            while (tokenizer.yp())
            {
                string field = tokenizer.yz();
                ByteBuffer encoded = new ByteBuffer();
                ByteBuffer source;
                // Unless rawNames is set, each name is escaped with EncodeFieldName, so Due Date
                // is written as Due_x0020_Date; with rawNames the name goes in exactly as listed.
                bool skip = rawNames;
                if (!skip)
                {
                    source = new ByteBuffer();
                    source.O(field);
                    EncodeFieldName(source, encoded);
                    field = encoded.l();
                }
                xml.K("<FieldRef Name=\"");
                xml.K(field);
                xml.K("\" />");
            }
            xml.K("</ViewFields>");
        }
        /// <summary>
        /// Get created time and expired time of SAML token.
        /// </summary>
        private void GetTokenTimes(ByteBuffer created, ByteBuffer expires)
        {
            // Created is the current time and Expires is the time after a adds TokenLifetime (5 by
            // default); both are formatted with a literal T and a trailing Z for the WS-Security
            // timestamp.
            DateFormatter now = new DateFormatter();
            DateFormatter expiry = new DateFormatter().a(TokenLifetime);
            string format = "yyyy-MM-dd'T'HH:mm:ss'Z'";
            created.O(now.N(format));
            expires.O(expiry.N(format));
        }
        /// <summary>
        /// Get security cookies of SharePoint Online.
        /// </summary>
        protected internal void AcquireSpOnlineCookies()
        {
            XmlTextParser parser = new XmlTextParser(null, new object());
            DirectoryLogForwarder http = new DirectoryLogForwarder(this, new object());
            string realmUrl = "https://login.microsoftonline.com/GetUserRealm.srf";
            ByteBuffer siteBase = new ByteBuffer();
            ByteBuffer cookieUrl = new ByteBuffer();
            ByteBuffer body = new ByteBuffer();
            ByteBuffer idcrlType = new ByteBuffer();
            ByteBuffer servicePolicy = new ByteBuffer();
            ByteBuffer serviceTarget = new ByteBuffer();
            ByteBuffer endpoint = new ByteBuffer();
            bool found = true;
            string authHeader;
            StringList parts;
            int index;
            StringList pair;
            ByteBuffer value, key, message;
            int position;
            ByteBuffer created, expires, userName, windowsUser, stsUrl, credentialTarget, storedUser;
            bool otherUser;
            bool[] sameUser;
            ByteBuffer token;
            int cookieCount;
            string cookieName, cookieValue;
            // The token exchange runs on a separate DirectoryLogForwarder helper built with this
            // client; it gets GU(true) only when logging is enabled.
            bool skip = !IsLogEnabled();
            if (!skip)
            {
                http.GU(true);
            }
            // The helper takes m from this client, starts at SiteUrl and gets bV(1) before the
            // probe.
            http.kt(((MimeEntity)this).m());
            http.Gp(SiteUrl.l());
            http.bV(1);
            siteBase.O(SiteUrl.l());
            parser.SetBuildDom(true);
            try
            {
                // The probe sends an X-IDCRL_ACCEPTED header to the site; any exception from it is
                // ignored, since only the www-authenticate header read next is used.
                http.bt("X-IDCRL_ACCEPTED: t");
                http.MA(SiteUrl.l());
            }
            catch (System.Exception)
            {
            }
            // The www-authenticate header is split at commas and each part at '='; a part must
            // give exactly two pieces, so a value that itself contains '=' is skipped.
            authHeader = FileTransferBase.a(http.IN(), "www-authenticate");
            parts = new StringList();
            ParseDelimitedValues(authHeader, ",", parts);
            skip = parts.G() <= 0;
            if (!skip)
            {
                index = 0;
                while (index < parts.G())
                {
                    pair = new StringList();
                    ParseDelimitedValues(parts.K(index), "=", pair);
                    skip = !(pair.G() == 2);
                    if (!skip)
                    {
                        value = new ByteBuffer();
                        key = new ByteBuffer();
                        value.O(pair.K(1));
                        value.KH('"');
                        key.O(pair.K(0));
                        // Four keys are collected through e: IDCRL TYPE, ENDPOINT, ROOTDOMAIN into
                        // serviceTarget and POLICY into servicePolicy; other keys are ignored.
                        skip = !key.e("IDCRL TYPE");
                        if (!skip)
                        {
                            idcrlType.K(value.l());
                        }
                        else
                        {
                            skip = !key.e("ENDPOINT");
                            if (!skip)
                            {
                                endpoint.K(value.l());
                            }
                            else
                            {
                                skip = !key.e("ROOTDOMAIN");
                                if (!skip)
                                {
                                    serviceTarget.K(value.l());
                                }
                                else
                                {
                                    skip = !key.e("POLICY");
                                    if (!skip)
                                    {
                                        servicePolicy.K(value.l());
                                    }
                                }
                            }
                        }
                    }
                    index = index + 1;
                }
            }
            // All four values are required: the type must match BPOSIDCRL and the other three be
            // non-empty; otherwise error 913 lists the header and each extracted value so the
            // absent one can be seen.
            skip = idcrlType.e("BPOSIDCRL") && endpoint.b() != 0 && serviceTarget.b() != 0 && servicePolicy.b() != 0;
            if (!skip)
            {
                message = new ByteBuffer();
                message.O("Cannot extract required information from IDCRL header. Header=");
                message.K(authHeader);
                message.K(", IdcrlType=");
                message.K(idcrlType.l());
                message.K(", ServicePolicy=");
                message.K(servicePolicy.l());
                message.K(", ServiceTarget=");
                message.K(serviceTarget.l());
                message.K(", Endpoint=");
                message.K(endpoint.l());
                throw new DirectoryException(913, message.l());
            }
            // When hI() gives something other than an empty value or a single slash, siteBase is
            // cut at the position where that value starts in it; a trailing slash is then removed
            // and the header's endpoint appended to form cookieUrl.
            skip = ((MimeContext)this).r(http.hI()) <= 0 || ((MimeContext)this).a(http.hI(), "/") == 0;
            if (!skip)
            {
                position = siteBase.d(http.hI());
                skip = position == -1;
                if (!skip)
                {
                    siteBase.q(0, position);
                }
            }
            skip = !siteBase.i("/");
            if (!skip)
            {
                siteBase.KH('/');
            }
            cookieUrl.O(siteBase.l());
            cookieUrl.K(endpoint.l());
            // The helper URL is cleared and the old cookies and expiry are dropped before any
            // token request, so a failed exchange leaves no earlier cookies behind.
            http.Gp("");
            SpOnlineCookies.X();
            SpOnlineExpires.X();
            // Without SpOnlineSso the user name and password go to StsEndpoint in one request;
            // with it, a realm lookup and a request to the federated token service come first.
            skip = SpOnlineSso;
            if (!skip)
            {
                created = new ByteBuffer();
                expires = new ByteBuffer();
                // Fresh Created and Expires timestamps are taken for every exchange.
                GetTokenTimes(created, expires);
                body.K("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
                body.K("\r\n<S:Envelope xmlns:S=\"http://www.w3.org/2003/05/soap-envelope\" ");
                body.K("\r\n    xmlns:wsse=\"");
                body.K("http://docs.oasis-open.org/wss/2004/01/oasis-200401");
                body.K("-wss-wssecurity-secext-1.0.xsd\" ");
                body.K("\r\n    xmlns:wsp=\"http://schemas.xmlsoap.org/ws/2004/09/policy\" ");
                body.K("\r\n    xmlns:wsu=\"");
                body.K("http://docs.oasis-open.org/wss/2004/01/oasis-200401");
                body.K("-wss-wssecurity-utility-1.0.xsd\" ");
                body.K("\r\n    xmlns:wsa=\"http://www.w3.org/2005/08/addressing\" ");
                body.K("\r\n    xmlns:wst=\"http://schemas.xmlsoap.org/ws/2005/02/trust\">");
                body.K("\r\n  <S:Header>");
                body.K("\r\n    <wsa:Action S:mustUnderstand=\"1\">");
                body.K("http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue");
                body.K("</wsa:Action>");
                // Words such as PARAM_STSENDPOINT are placeholders that kB replaces once the
                // envelope text is complete.
                body.K("\r\n    <wsa:To S:mustUnderstand=\"1\">PARAM_STSENDPOINT</wsa:To>");
                body.K("\r\n    <ps:AuthInfo xmlns:ps=\"");
                body.K("http://schemas.microsoft.com/LiveID/SoapServices/v1");
                body.K("\" Id=\"PPAuthInfo\">");
                body.K("\r\n      <ps:BinaryVersion>5</ps:BinaryVersion>");
                body.K("\r\n      <ps:HostingApp>Managed IDCRL</ps:HostingApp>");
                body.K("\r\n    </ps:AuthInfo>");
                body.K("\r\n    <wsse:Security>");
                body.K("\r\n      <wsse:UsernameToken wsu:Id=\"user\">");
                body.K("\r\n         <wsse:Username>PARAM_USERNAME</wsse:Username>");
                body.K("\r\n         <wsse:Password>");
                // The password from GetCurrentNodeName is written with KT while the envelope is
                // built rather than through a placeholder.
                body.KT(GetCurrentNodeName());
                body.K("</wsse:Password>");
                body.K("\r\n      </wsse:UsernameToken>");
                body.K("\r\n      <wsu:Timestamp Id=\"Timestamp\">");
                body.K("\r\n        <wsu:Created>PARAM_CREATEDTIME</wsu:Created>");
                body.K("\r\n        <wsu:Expires>PARAM_EXPIREDTIME</wsu:Expires>");
                body.K("\r\n      </wsu:Timestamp>");
                body.K("\r\n    </wsse:Security>");
                body.K("\r\n  </S:Header>");
                body.K("\r\n  <S:Body>");
                body.K("\r\n    <wst:RequestSecurityToken xmlns:wst=\"");
                body.K("http://schemas.xmlsoap.org/ws/2005/02/trust");
                body.K("\" Id=\"RST0\">");
                body.K("\r\n      <wst:RequestType>");
                body.K("http://schemas.xmlsoap.org/ws/2005/02/trust/Issue");
                body.K("</wst:RequestType>");
                body.K("\r\n      <wsp:AppliesTo>");
                body.K("\r\n        <wsa:EndpointReference>");
                body.K("\r\n          <wsa:Address>PARAM_IDCRL_SERVICE_TARGET</wsa:Address>");
                body.K("\r\n        </wsa:EndpointReference>");
                body.K("\r\n      </wsp:AppliesTo>");
                body.K("\r\n      <wsp:PolicyReference URI=\"PARAM_IDCRL_POLICY\"></wsp:PolicyReference>");
                body.K("\r\n    </wst:RequestSecurityToken>");
                body.K("\r\n  </S:Body>");
                body.K("\r\n</S:Envelope>");
                // The placeholders receive the STS endpoint, the two timestamps, the GetItemCount
                // user name, and the ROOTDOMAIN and POLICY values taken from the header.
                body.kB("PARAM_STSENDPOINT", StsEndpoint.l());
                body.kB("PARAM_CREATEDTIME", created.l());
                body.kB("PARAM_EXPIREDTIME", expires.l());
                body.kB("PARAM_USERNAME", GetItemCount());
                body.kB("PARAM_IDCRL_SERVICE_TARGET", serviceTarget.l());
                body.kB("PARAM_IDCRL_POLICY", servicePolicy.l());
                // The request goes to StsEndpoint with a SOAP 1.2 content type through GK(2); its
                // response is parsed after this branch, where both paths meet.
                http.be(0);
                http.GI("application/soap+xml; charset=utf-8");
                http.GN(ByteUtils.ToBytes(body.l()));
                http.Gp(StsEndpoint.l());
                http.GK(2);
            }
            else
            {
                userName = new ByteBuffer();
                // When r of GetItemCount is 0 the Windows account from GetUserNameEx is used
                // instead; if that is empty too, error 913 asks for credentials.
                skip = ((MimeContext)this).r(GetItemCount()) != 0;
                if (!skip)
                {
                    windowsUser = new ByteBuffer();
                    GetWindowsUserName(windowsUser);
                    skip = !(windowsUser.b() == 0);
                    if (!skip)
                    {
                        throw new DirectoryException(913, "Username is empty, please check your credentials.");
                    }
                    userName.Ka(windowsUser);
                }
                else
                {
                    userName.O(GetItemCount());
                }
                body.X();
                // The realm lookup body is login= followed by the user name, or by dummy@ and
                // SsoDomain when SsoDomain is set, so a fixed local part is paired with the
                // configured domain.
                body.K("login=");
                skip = ((MimeContext)this).r(SsoDomain.l()) != 0;
                if (!skip)
                {
                    body.KT(userName.l());
                }
                else
                {
                    body.KT("dummy@");
                    body.KT(SsoDomain.l());
                }
                body.K("&");
                http.GI("application/x-www-form-urlencoded");
                http.GN(ByteUtils.ToBytes(body.l()));
                // The lookup is posted to the realm endpoint; its reply must contain
                // /RealmInfo/STSAuthURL/, whose text is the federated token service URL used next,
                // or error 913 is raised.
                http.V(realmUrl);
                parser.Flush();
                parser.AppendString(ByteUtils.ToText(http.Im()));
                found = parser.HasNode("/RealmInfo/STSAuthURL/");
                skip = found;
                if (!skip)
                {
                    throw new DirectoryException(913, "Unrecognized response when getting SharePoint online SSO authentication URL, please check your credentials.");
                }
                parser.ValidateXPath("/RealmInfo/STSAuthURL/");
                stsUrl = new ByteBuffer();
                stsUrl.O(parser.GetNodeText());
                bool skipCredentialCheck;
                // The Credential Manager check runs only when a user name is given and the
                // password is empty; an empty user name or a given password skips it.
                if (((MimeContext)this).r(GetItemCount()) != 0)
                {
                    skipCredentialCheck = ((MimeContext)this).r(GetCurrentNodeName()) != 0;
                }
                else
                {
                    skipCredentialCheck = true;
                }
                skip = skipCredentialCheck;
                if (!skip)
                {
                    credentialTarget = new ByteBuffer();
                    storedUser = new ByteBuffer();
                    otherUser = false;
                    // The helper URL is set to the STS URL, and hh() read after that supplies the
                    // target name looked up in Credential Manager.
                    http.Gp(stsUrl.l());
                    credentialTarget.O(http.hh());
                    ReadStoredCredentialUser(credentialTarget.l(), storedUser);
                    // No stored credential leaves storedUser empty and the check passes; a stored
                    // user that CompareUserNames finds different from the given one gives error
                    // 913.
                    skip = storedUser.b() == 0;
                    if (!skip)
                    {
                        // sameUser is a one-element array so CompareUserNames can hand its verdict
                        // back to this method.
                        sameUser = new bool[1];
                        sameUser[0] = false;
                        CompareUserNames(userName.l(), storedUser.l(), sameUser);
                        skip = sameUser[0];
                        if (!skip)
                        {
                            otherUser = true;
                        }
                    }
                    skip = !otherUser;
                    if (!skip)
                    {
                        throw new DirectoryException(913, "Found another user in credential manager, please check your credentials.");
                    }
                }
                http.GI("application/soap+xml");
                // dya and dyb are copied from this client to the helper before the federated
                // request is sent.
                http.dya = dya;
                http.dyb = dyb;
                created = new ByteBuffer();
                expires = new ByteBuffer();
                GetTokenTimes(created, expires);
                body.X();
                body.K("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
                body.K("\r\n<s:Envelope xmlns:s=\"http://www.w3.org/2003/05/soap-envelope\" xmlns:a=\"http://www.w3.org/2005/08/addressing\" ");
                body.K("xmlns:u=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd\">");
                body.K("\r\n  <s:Header>");
                body.K("\r\n    <a:Action s:mustUnderstand=\"1\">");
                body.K("http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue");
                body.K("</a:Action>");
                body.K("\r\n    <a:ReplyTo>");
                body.K("\r\n      <a:Address>http://www.w3.org/2005/08/addressing/anonymous</a:Address>");
                body.K("\r\n    </a:ReplyTo>");
                body.K("\r\n    <a:To s:mustUnderstand=\"1\">TOURL</a:To>");
                // Each federated request carries a new GUID as its message ID.
                body.K("\r\n    <a:MessageID>urn:uuid:" + Guid.NewGuid().ToString() + "</a:MessageID>");
                body.K("\r\n    <o:Security s:mustUnderstand=\"1\" ");
                body.K("xmlns:o=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd\">");
                body.K("\r\n      <u:Timestamp Id=\"Timestamp\">");
                body.K("\r\n        <u:Created>PARAM_CREATEDTIME</u:Created>");
                body.K("\r\n        <u:Expires>PARAM_EXPIREDTIME</u:Expires>");
                body.K("\r\n      </u:Timestamp>");
                body.K("\r\n      <o:UsernameToken>");
                // USERNAME and TOURL are placeholders too, filled below with the resolved user
                // name and the STS URL from the realm lookup.
                body.K("\r\n        <o:Username>USERNAME</o:Username>");
                body.K("\r\n        <o:Password>");
                body.KT(GetCurrentNodeName());
                body.K("</o:Password>");
                body.K("\r\n      </o:UsernameToken>");
                body.K("\r\n    </o:Security>");
                body.K("\r\n  </s:Header>");
                body.K("\r\n  <s:Body>");
                body.K("\r\n    <t:RequestSecurityToken xmlns:t=\"");
                body.K("http://schemas.xmlsoap.org/ws/2005/02/trust");
                body.K("\">");
                body.K("\r\n      <wsp:AppliesTo xmlns:wsp=\"");
                body.K("http://schemas.xmlsoap.org/ws/2004/09/policy");
                body.K("\">");
                body.K("\r\n        <a:EndpointReference>");
                body.K("\r\n          <a:Address>");
                body.K("urn:federation:MicrosoftOnline");
                body.K("</a:Address>");
                body.K("\r\n        </a:EndpointReference>");
                body.K("\r\n      </wsp:AppliesTo>");
                body.K("\r\n      <t:KeyType>");
                body.K("http://schemas.xmlsoap.org/ws/2005/05/identity/NoProofKey");
                body.K("</t:KeyType>");
                body.K("\r\n      <t:RequestType>");
                body.K("http://schemas.xmlsoap.org/ws/2005/02/trust/Issue");
                body.K("</t:RequestType>");
                body.K("\r\n    </t:RequestSecurityToken>");
                body.K("\r\n  </s:Body>");
                body.K("\r\n</s:Envelope>");
                body.kB("USERNAME", userName.l());
                body.kB("TOURL", stsUrl.l());
                body.kB("PARAM_CREATEDTIME", created.l());
                body.kB("PARAM_EXPIREDTIME", expires.l());
                http.GN(ByteUtils.ToBytes(body.l()));
                http.V(stsUrl.l());
                parser.Flush();
                parser.AppendString(ByteUtils.ToText(http.Im()));
                // The federated service must answer with a SAML Assertion element; without one
                // error 913 is raised.
                found = parser.ExistsNode("/Envelope/Body/RequestSecurityTokenResponse/RequestedSecurityToken/Assertion");
                skip = found;
                if (!skip)
                {
                    throw new DirectoryException(913, "0 Unrecognized response when getting Federated Active Directory authentication, please check your credentials.");
                }
                parser.ValidateXPath("/Envelope/Body/RequestSecurityTokenResponse/RequestedSecurityToken/Assertion");
                body.X();
                body.K("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
                body.K("\r\n<S:Envelope xmlns:S=\"http://www.w3.org/2003/05/soap-envelope\" ");
                body.K("\r\n    xmlns:wsse=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd\" ");
                body.K("\r\n    xmlns:wsp=\"http://schemas.xmlsoap.org/ws/2004/09/policy\" ");
                body.K("\r\n    xmlns:wsu=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd\" ");
                body.K("\r\n    xmlns:wsa=\"http://www.w3.org/2005/08/addressing\" ");
                body.K("\r\n    xmlns:wst=\"http://schemas.xmlsoap.org/ws/2005/02/trust\">");
                body.K("\r\n  <S:Header>");
                body.K("\r\n    <wsa:Action S:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue</wsa:Action>");
                body.K("\r\n    <wsa:To S:mustUnderstand=\"1\">PARAM_STSENDPOINT</wsa:To>");
                body.K("\r\n    <ps:AuthInfo xmlns:ps=\"http://schemas.microsoft.com/LiveID/SoapServices/v1\" Id=\"PPAuthInfo\">");
                body.K("\r\n      <ps:BinaryVersion>5</ps:BinaryVersion>");
                body.K("\r\n      <ps:HostingApp>Managed IDCRL</ps:HostingApp>");
                body.K("\r\n    </ps:AuthInfo>");
                // The assertion from GetNodeName, the same call the XSubTree setting reads, is
                // placed into the Security header through PARAM_ASSERTION.
                body.K("\r\n    <wsse:Security>PARAM_ASSERTION</wsse:Security>");
                body.K("\r\n  </S:Header>");
                body.K("\r\n  <S:Body>");
                body.K("\r\n    <wst:RequestSecurityToken xmlns:wst=\"http://schemas.xmlsoap.org/ws/2005/02/trust\" Id=\"RST0\">");
                body.K("\r\n      <wst:RequestType>http://schemas.xmlsoap.org/ws/2005/02/trust/Issue</wst:RequestType>");
                body.K("\r\n      <wsp:AppliesTo>");
                body.K("\r\n        <wsa:EndpointReference>");
                body.K("\r\n          <wsa:Address>PARAM_IDCRL_SERVICE_TARGET</wsa:Address>");
                body.K("\r\n        </wsa:EndpointReference>");
                body.K("\r\n      </wsp:AppliesTo>");
                body.K("\r\n      <wsp:PolicyReference URI=\"PARAM_IDCRL_POLICY\"></wsp:PolicyReference>");
                body.K("\r\n      <wst:KeyType>http://schemas.xmlsoap.org/ws/2005/05/identity/NoProofKey</wst:KeyType>\r\n");
                body.K("\r\n      <wst:TokenType>urn:oasis:names:tc:SAML:1.0:assertion</wst:TokenType>\r\n");
                body.K("\r\n    </wst:RequestSecurityToken>");
                body.K("\r\n  </S:Body>");
                body.K("\r\n</S:Envelope>");
                body.kB("PARAM_STSENDPOINT", StsEndpoint.l());
                body.kB("PARAM_ASSERTION", parser.GetNodeName());
                body.kB("PARAM_IDCRL_SERVICE_TARGET", serviceTarget.l());
                body.kB("PARAM_IDCRL_POLICY", servicePolicy.l());
                // The second stage sends the assertion to StsEndpoint the same way the non-SSO
                // request is sent, so both paths share the response handling below.
                http.be(0);
                http.GI("application/soap+xml; charset=utf-8");
                http.GN(ByteUtils.ToBytes(body.l()));
                http.Gp(StsEndpoint.l());
                http.GK(2);
            }
            parser.Flush();
            parser.AppendString(ByteUtils.ToText(http.Im()));
            // The last token response must hold a BinarySecurityToken, or error 913 is raised; its
            // content, after BPOSIDCRL and a space, is what the cookie request sends through bf.
            found = parser.HasNode("/Envelope/Body/RequestSecurityTokenResponse/RequestedSecurityToken/BinarySecurityToken/");
            skip = found;
            if (!skip)
            {
                throw new DirectoryException(913, "Unrecognized response when getting SharePoint online security cookies, please check your credentials.");
            }
            parser.ValidateXPath("/Envelope/Body/RequestSecurityTokenResponse/RequestedSecurityToken/BinarySecurityToken/");
            token = new ByteBuffer();
            token.K("BPOSIDCRL ");
            token.K(parser.GetNodeContent());
            // Lifetime/Expires is optional; when present its text goes into SpOnlineExpires,
            // readable through the SPOnlineSecurityExpires setting.
            found = parser.HasNode("/Envelope/Body/RequestSecurityTokenResponse/Lifetime/Expires/");
            skip = !found;
            if (!skip)
            {
                parser.ValidateXPath("/Envelope/Body/RequestSecurityTokenResponse/Lifetime/Expires/");
                SpOnlineExpires.K(parser.GetNodeContent());
            }
            // For the cookie request the helper drops the content type, gets the token through bf,
            // targets cookieUrl and takes bV from this client's hd(); exceptions from GK(1) are
            // ignored, and the cookies are read from the helper afterwards.
            http.GK(4);
            http.GI("");
            http.bf(token.l());
            http.Gp(cookieUrl.l());
            http.bV(hd());
            try
            {
                http.GK(1);
            }
            catch (System.Exception)
            {
            }
            // Every cookie the helper reports is joined as name=value with ';' between entries,
            // e.g. a=1;b=2; with none, SpOnlineCookies stays empty.
            cookieCount = http.hz();
            index = 0;
            while (index < cookieCount)
            {
                cookieName = http.bK(index).X();
                cookieValue = http.bK(index).b();
                skip = SpOnlineCookies.b() <= 0;
                if (!skip)
                {
                    SpOnlineCookies.K(";");
                }
                SpOnlineCookies.K(cookieName);
                SpOnlineCookies.K("=");
                SpOnlineCookies.K(cookieValue);
                index = index + 1;
            }
        }
        // Compare username of SharePoint and username in Credential Manager.
        private void CompareUserNames(string first, string second, bool[] same)
        {
            // Both names are split into user and domain parts; the users must match through a,
            // then both domains pass through c and d must find the second domain within the first.
            // Either mismatch stores false in same[0].
            ByteBuffer firstUser = new ByteBuffer();
            ByteBuffer firstDomain = new ByteBuffer();
            ByteBuffer secondUser = new ByteBuffer();
            ByteBuffer secondDomain = new ByteBuffer();
            SplitUserName(first, firstDomain, firstUser);
            SplitUserName(second, secondDomain, secondUser);
            bool usersMatch = ((MimeContext)this).a(firstUser.l(), secondUser.l()) == 0;
            if (!usersMatch)
            {
                same[0] = false;
            }
            else
            {
                firstDomain.c();
                secondDomain.c();
                usersMatch = !(firstDomain.d(secondDomain.l()) == -1);
                if (!usersMatch)
                {
                    same[0] = false;
                }
                else
                {
                    same[0] = true;
                }
            }
        }
        // Get username and domain name.
        private void SplitUserName(string name, ByteBuffer domain, ByteBuffer user)
        {
            ByteBuffer full = new ByteBuffer();
            full.O(name);
            int position;
            // With neither '@' nor '\\' the whole name is the user and domain is left as it was.
            // '@' is checked before '\\', so alice@corp gives user alice and domain corp, while
            // CORP\\alice gives domain CORP and user alice.
            bool hasSeparator = full.d("@") != -1 || !(full.d("\\") == -1);
            if (!hasSeparator)
            {
                user.Ka(full);
            }
            else
            {
                hasSeparator = full.d("@") == -1;
                if (!hasSeparator)
                {
                    position = full.d("@");
                    domain.Ka(full);
                    user.Ka(full);
                    // Both buffers start as the full name and are then cut at position, one
                    // keeping the part before the separator and the other the part after it.
                    user.q(0, position);
                    domain.q(position + 1);
                }
                else
                {
                    position = full.d("\\");
                    domain.Ka(full);
                    user.Ka(full);
                    domain.q(0, position);
                    user.q(position + 1);
                }
            }
        }
        /// <summary>
        /// Credential types passed to CredRead; ReadStoredCredentialUser asks for DomainPassword.
        /// </summary>
        private enum CredentialType
        {
            Generic = 1,
            DomainPassword = 2
        }
        /// <summary>
        /// Managed mirror of the native CREDENTIALW record: the fields must keep this order,
        /// sequential layout and Unicode strings, because Marshal.PtrToStructure copies the native
        /// block by position.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct CredentialInfo
        {
            public int Flags;
            public int Type;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string TargetName;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string Comment;
            public FILETIME LastWritten;
            public int CredentialBlobSize;
            public IntPtr CredentialBlob;
            public int Persist;
            public int AttributeCount;
            public IntPtr Attributes;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string TargetAlias;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string UserName;
        }
        private void ReadStoredCredentialUser(string target, ByteBuffer userName)
        {
            // Looks up target in Credential Manager as a domain-password credential; when CredRead
            // fails, userName is left as the caller passed it, which AcquireSpOnlineCookies reads
            // as no stored user.
            SharePointSoapClient.CredentialInfo credential;
            IntPtr handle;
            // Read user credential from Credential Manager.
            bool read = CredRead(target, SharePointSoapClient.CredentialType.DomainPassword, 0, out handle);
            bool skip = !read;
            if (!skip)
            {
                // The native block is copied into CredentialInfo and its UserName taken before
                // CredFree releases the memory.
                credential = (SharePointSoapClient.CredentialInfo)Marshal.PtrToStructure(handle, typeof(SharePointSoapClient.CredentialInfo));
                userName.O(credential.UserName);
                skip = handle.Equals(IntPtr.Zero);
                if (!skip)
                {
                    CredFree(handle);
                }
            }
        }
        // Read username of current logged in windows.
        private void GetWindowsUserName(ByteBuffer userName)
        {
            // Buffer capacity and size are both 512 characters and nameFormat 8 is passed; on a
            // zero return userName is left as it was, so AcquireSpOnlineCookies then reports an
            // empty user name.
            StringBuilder buffer = new StringBuilder(512);
            int size = 512;
            bool failed = 0 == GetUserNameEx(8, buffer, ref size);
            if (!failed)
            {
                userName.O(buffer.ToString());
            }
        }
        /// <summary>
        /// Get cookie of Form-based authentication site.
        /// </summary>
        protected internal void LoginFormBased()
        {
            // A separate DirectoryLogForwarder helper that takes m from this client sends the
            // Login request.
            DirectoryLogForwarder http = new DirectoryLogForwarder(this, new object());
            ByteBuffer url = new ByteBuffer();
            ByteBuffer body = new ByteBuffer();
            ByteBuffer response = new ByteBuffer();
            http.kt(((MimeEntity)this).m());
            url.K(GetSiteUrl());
            // The Login envelope carries GetItemCount as username and GetCurrentNodeName as
            // password, both written through KT.
            body.K("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
            body.K("<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\">");
            body.K("<soap:Body><Login xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\">");
            body.K("<username>");
            body.KT(GetItemCount());
            body.K("</username>");
            body.K("<password>");
            body.KT(GetCurrentNodeName());
            body.K("</password>");
            body.K("</Login></soap:Body></soap:Envelope>");
            int start, end, count, index;
            string name, value;
            // The site URL gets a slash if it lacks one, then AuthenticationService is appended,
            // giving server/site/_vti_bin/authentication.asmx with the defaults.
            bool flag = url.i("/");
            if (!flag)
            {
                url.K("/");
            }
            url.K(AuthenticationService.l());
            http.Gp(url.l());
            http.GI("text/xml; charset='UTF-8'");
            // The SOAPAction header names the Login operation that the body calls.
            http.bt("SOAPAction: \"http://schemas.microsoft.com/sharepoint/soap/Login\"");
            http.GN(body.m());
            http.V(url.l());
            response.O(ByteUtils.ToText(http.Im()));
            // The reply names the session cookie inside a CookieName element; if the start or end
            // tag cannot be found, error 909 is raised.
            start = response.d("<CookieName>");
            flag = start != -1;
            if (!flag)
            {
                throw new DirectoryException(909, "Failed to get Form-based cookies.");
            }
            end = response.kC("</CookieName>", start);
            flag = end != -1;
            if (!flag)
            {
                throw new DirectoryException(909, "Failed to get Form-based cookies.");
            }
            // response is cut to the text between the tags, using the length of the start tag as
            // the offset past it.
            response.q(start + ((MimeContext)this).r("<CookieName>"), end);
            count = http.hz();
            index = 0;
            // Only the first helper cookie whose name matches through e is kept, replacing earlier
            // form cookies with one name=value pair; with no match FormCookies keeps its prior
            // contents, and EnsureFormCookies raises 909 if that is empty.
            while (index < count)
            {
                name = http.bK(index).X();
                flag = !response.e(name);
                if (!flag)
                {
                    value = http.bK(index).b();
                    FormCookies.X();
                    FormCookies.K(name);
                    FormCookies.K("=");
                    FormCookies.K(value);
                    break;
                }
                index++;
            }
        }
        /// <summary>
        /// Gets the value at an XPath of the SOAP response, or of an attribute named after '@'.
        /// </summary>
        public string ExtractSoapValue(string xpath)
        {
            ByteBuffer response = new ByteBuffer();
            ByteBuffer attribute = new ByteBuffer();
            ByteBuffer path = new ByteBuffer();
            string value = "";
            // The source text comes from K("SoapResponse"); when it is empty the method returns an
            // empty string without selecting anything.
            response.O(K("SoapResponse"));
            int position;
            string result;
            bool skip = response.b() <= 0;
            if (!skip)
            {
                path.O(xpath);
                // An xpath such as /a/b@id is split at the '@' found by Kv into the node path /a/b
                // and the attribute name id; without '@' the whole text is the path.
                position = path.Kv("@");
                skip = position == -1;
                if (!skip)
                {
                    attribute.O(path.l());
                    attribute.q(position + 1);
                    path.q(0, position);
                }
                // base.SelectNode is named because this class's SelectNode sets the request URL
                // instead.
                base.SelectNode(path.l());
                // With an attribute name the value comes from GetResultString with that name,
                // otherwise from GetResultValue of the selected node.
                skip = attribute.X("");
                if (!skip)
                {
                    value = GetResultString(attribute.l());
                }
                else
                {
                    value = GetResultValue();
                }
            }
            result = value;
            return result;
        }
        /// <summary>
        /// Gets or sets a configuration setting by name.
        /// </summary>
        protected internal override string ResolveAttribute(IParameterSource setting)
        {
            int index;
            // Every name follows one pattern: setting.r tests the name, and when setting.m is true
            // the current value is returned, otherwise the value from setting is stored and the
            // method ends with an empty string. Names not listed here go to base.ResolveAttribute.
            bool skip = !setting.r("SoapResponse");
            if (!skip)
            {
                // The SoapResponse name returns GetRequestText(); it has no set branch, so setting
                // it returns an empty string.
                skip = !setting.m();
                if (!skip)
                {
                    return GetRequestText();
                }
            }
            else
            {
                skip = !setting.r("SoapRequest");
                if (!skip)
                {
                    // The SoapRequest name returns GetResponseText(); it too has no set branch.
                    skip = !setting.m();
                    if (!skip)
                    {
                        return GetResponseText();
                    }
                }
                else
                {
                    skip = !setting.r("TransferredHeaders");
                    if (!skip)
                    {
                        skip = !setting.m();
                        if (!skip)
                        {
                            // TransferredHeaders is read-only and returns IN().
                            return IN();
                        }
                    }
                    else
                    {
                        skip = !setting.r("SiteURL");
                        if (!skip)
                        {
                            skip = !setting.m();
                            if (!skip)
                            {
                                // SiteURL maps to SiteAddress, the full-address override
                                // ExecuteMethodCore prefers, not to SiteUrl from SetSiteUrl.
                                return SiteAddress.l();
                            }
                            SiteAddress.O(setting.j());
                        }
                        else
                        {
                            skip = !setting.r("IncludedFields");
                            if (!skip)
                            {
                                skip = !setting.m();
                                if (!skip)
                                {
                                    return IncludedFields.l();
                                }
                                // Setting IncludedFields replaces the comma list used by
                                // IsFieldInView and AppendViewFields; an empty value makes every
                                // field count as in view.
                                IncludedFields.O(setting.j());
                            }
                            else
                            {
                                // FullRequest and FullResponse are matched only for reads; setting
                                // either one, like setting FormBasedCookies below, falls through
                                // the remaining tests to base.ResolveAttribute.
                                skip = !setting.r("FullRequest") || !setting.m();
                                if (!skip)
                                {
                                    // FullRequest needs hO() to be true; otherwise error 909 tells
                                    // the caller to set TransferredRequest to On first.
                                    skip = hO();
                                    if (!skip)
                                    {
                                        throw new DirectoryException(909, "You must set TransferredRequest to On first.");
                                    }
                                    // The full request is the text of ech followed by the text of
                                    // eci's bytes.
                                    return ByteUtils.ToText(ech) + ByteUtils.ToText(eci.ToArray());
                                }
                                skip = !setting.r("FullResponse") || !setting.m();
                                if (!skip)
                                {
                                    // The full response joins hb(), IN() and the text of Im() with
                                    // CRLF between them.
                                    return hb() + "\r\n" + IN() + "\r\n" + ByteUtils.ToText(Im());
                                }
                                skip = !setting.r("SPOnlineSecurityCookies");
                                if (!skip)
                                {
                                    skip = !setting.m();
                                    if (!skip)
                                    {
                                        // Reading SPOnlineSecurityCookies runs a full
                                        // AcquireSpOnlineCookies exchange on every read, unlike
                                        // EnsureSpOnlineCookies, which reuses cached cookies;
                                        // setting it stores cookies that EnsureSpOnlineCookies
                                        // will reuse.
                                        AcquireSpOnlineCookies();
                                        return SpOnlineCookies.l();
                                    }
                                    SpOnlineCookies.O(setting.b());
                                }
                                else
                                {
                                    skip = !setting.r("SPOnlineSecurityExpires");
                                    if (!skip)
                                    {
                                        skip = !setting.m();
                                        if (!skip)
                                        {
                                            return SpOnlineExpires.l();
                                        }
                                        // SPOnlineSecurityExpires can be set by hand; the value is
                                        // only stored and returned.
                                        SpOnlineExpires.O(setting.b());
                                    }
                                    else
                                    {
                                        skip = !setting.r("OtherHeaders");
                                        if (!skip)
                                        {
                                            skip = !setting.m();
                                            if (!skip)
                                            {
                                                return hu();
                                            }
                                            // OtherHeaders reads hu() and sets through bt, the
                                            // call Reset makes with an empty value.
                                            bt(setting.j());
                                        }
                                        else
                                        {
                                            skip = !setting.r("SPOnlineAuth");
                                            if (!skip)
                                            {
                                                skip = !setting.m();
                                                if (!skip)
                                                {
                                                    // Boolean settings come back as True or False
                                                    // through string.Concat.
                                                    return string.Concat(SpOnlineAuth);
                                                }
                                                // Setting SPOnlineAuth goes through SetSpOnlineAuth,
                                                // so switching it off clears the cookies and expiry,
                                                // and it does not touch FormBasedAuth; SPOnlineSSO
                                                // below is stored directly.
                                                SetSpOnlineAuth(setting.s());
                                            }
                                            else
                                            {
                                                skip = !setting.r("SPOnlineSSO");
                                                if (!skip)
                                                {
                                                    skip = !setting.m();
                                                    if (!skip)
                                                    {
                                                        return string.Concat(SpOnlineSso);
                                                    }
                                                    SpOnlineSso = setting.s();
                                                }
                                                else
                                                {
                                                    skip = !setting.r("SPOnlineADFSAuthScheme");
                                                    if (!skip)
                                                    {
                                                        skip = !setting.m();
                                                        if (!skip)
                                                        {
                                                            return string.Concat(AdfsAuthScheme);
                                                        }
                                                        // SPOnlineADFSAuthScheme is only stored and
                                                        // returned; none of the requests built in this class
                                                        // reads it.
                                                        AdfsAuthScheme = setting.c();
                                                    }
                                                    else
                                                    {
                                                        skip = !setting.r("LogSPOnline");
                                                        if (!skip)
                                                        {
                                                            skip = !setting.m();
                                                            if (!skip)
                                                            {
                                                                return string.Concat(IsLogEnabled());
                                                            }
                                                            // LogSPOnline goes through SetLogEnabled, so
                                                            // switching it on empties both logs.
                                                            SetLogEnabled(setting.s());
                                                        }
                                                        else
                                                        {
                                                            skip = !setting.r("SPOnlineRequest");
                                                            if (!skip)
                                                            {
                                                                skip = !setting.m();
                                                                if (!skip)
                                                                {
                                                                    // SPOnlineRequest and SPOnlineResponse below are
                                                                    // read-only views of the two log buffers.
                                                                    return GetRequest();
                                                                }
                                                            }
                                                            else
                                                            {
                                                                skip = !setting.r("SPOnlineResponse");
                                                                if (!skip)
                                                                {
                                                                    skip = !setting.m();
                                                                    if (!skip)
                                                                    {
                                                                        return GetResponse();
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    skip = !setting.r("ParseCustomResponse");
                                                                    if (!skip)
                                                                    {
                                                                        skip = !setting.m();
                                                                        if (!skip)
                                                                        {
                                                                            return string.Concat(ParseCustomResponse);
                                                                        }
                                                                        // ParseCustomResponse is only stored and returned
                                                                        // here.
                                                                        ParseCustomResponse = setting.s();
                                                                    }
                                                                    else
                                                                    {
                                                                        skip = !setting.r("XPath");
                                                                        if (!skip)
                                                                        {
                                                                            skip = !setting.m();
                                                                            if (!skip)
                                                                            {
                                                                                return XPathParser.GetLastXPathValue();
                                                                            }
                                                                            // Setting XPath moves XPathParser to the given path
                                                                            // through ValidateXPath, and the X* reads below
                                                                            // report on the node it selects; reading XPath
                                                                            // returns GetLastXPathValue().
                                                                            XPathParser.ValidateXPath(setting.j());
                                                                        }
                                                                        else
                                                                        {
                                                                            skip = !setting.r("XText");
                                                                            if (!skip)
                                                                            {
                                                                                skip = !setting.m();
                                                                                if (!skip)
                                                                                {
                                                                                    // XText, XElement, XNamespace, XParent, XPrefix and
                                                                                    // XSubTree are read-only views of the current
                                                                                    // XPathParser node; setting any of them returns an
                                                                                    // empty string.
                                                                                    return XPathParser.GetNodeText();
                                                                                }
                                                                            }
                                                                            else
                                                                            {
                                                                                skip = !setting.r("XElement");
                                                                                if (!skip)
                                                                                {
                                                                                    skip = !setting.m();
                                                                                    if (!skip)
                                                                                    {
                                                                                        return XPathParser.GetNodeLocalName();
                                                                                    }
                                                                                }
                                                                                else
                                                                                {
                                                                                    skip = !setting.r("XNamespace");
                                                                                    if (!skip)
                                                                                    {
                                                                                        skip = !setting.m();
                                                                                        if (!skip)
                                                                                        {
                                                                                            return XPathParser.GetNodeNamespace();
                                                                                        }
                                                                                    }
                                                                                    else
                                                                                    {
                                                                                        skip = !setting.r("XParent");
                                                                                        if (!skip)
                                                                                        {
                                                                                            skip = !setting.m();
                                                                                            if (!skip)
                                                                                            {
                                                                                                return XPathParser.GetParentName();
                                                                                            }
                                                                                        }
                                                                                        else
                                                                                        {
                                                                                            skip = !setting.r("XPrefix");
                                                                                            if (!skip)
                                                                                            {
                                                                                                skip = !setting.m();
                                                                                                if (!skip)
                                                                                                {
                                                                                                    return XPathParser.GetNodePrefix();
                                                                                                }
                                                                                            }
                                                                                            else
                                                                                            {
                                                                                                skip = !setting.r("XSubTree");
                                                                                                if (!skip)
                                                                                                {
                                                                                                    skip = !setting.m();
                                                                                                    if (!skip)
                                                                                                    {
                                                                                                        return XPathParser.GetNodeName();
                                                                                                    }
                                                                                                }
                                                                                                else
                                                                                                {
                                                                                                    skip = !setting.r("XAttributesCount");
                                                                                                    if (!skip)
                                                                                                    {
                                                                                                        skip = !setting.m();
                                                                                                        if (!skip)
                                                                                                        {
                                                                                                            // XAttributesCount reports a() of the current
                                                                                                            // attribute list; the XAttributes names below take
                                                                                                            // their position from setting.l().
                                                                                                            return string.Concat(XPathParser.GetCurrentAttributes().a());
                                                                                                        }
                                                                                                    }
                                                                                                    else
                                                                                                    {
                                                                                                        skip = !setting.r("XAttributesName");
                                                                                                        if (!skip)
                                                                                                        {
                                                                                                            skip = !setting.m();
                                                                                                            if (!skip)
                                                                                                            {
                                                                                                                index = setting.l();
                                                                                                                return XPathParser.GetAttributeName(index);
                                                                                                            }
                                                                                                        }
                                                                                                        else
                                                                                                        {
                                                                                                            skip = !setting.r("XAttributesValue");
                                                                                                            if (!skip)
                                                                                                            {
                                                                                                                skip = !setting.m();
                                                                                                                if (!skip)
                                                                                                                {
                                                                                                                    index = setting.l();
                                                                                                                    return XPathParser.GetAttributeValue(index);
                                                                                                                }
                                                                                                            }
                                                                                                            else
                                                                                                            {
                                                                                                                skip = !setting.r("XAttributesNamespace");
                                                                                                                if (!skip)
                                                                                                                {
                                                                                                                    skip = !setting.m();
                                                                                                                    if (!skip)
                                                                                                                    {
                                                                                                                        index = setting.l();
                                                                                                                        // XAttributesNamespace and XAttributesPrefix read
                                                                                                                        // the AttributeEntry at the given position of
                                                                                                                        // GetCurrentAttributes().
                                                                                                                        return ((AttributeEntry)XPathParser.GetCurrentAttributes().O(index)).b();
                                                                                                                    }
                                                                                                                }
                                                                                                                else
                                                                                                                {
                                                                                                                    skip = !setting.r("XAttributesPrefix");
                                                                                                                    if (!skip)
                                                                                                                    {
                                                                                                                        skip = !setting.m();
                                                                                                                        if (!skip)
                                                                                                                        {
                                                                                                                            index = setting.l();
                                                                                                                            return ((AttributeEntry)XPathParser.GetCurrentAttributes().O(index)).a();
                                                                                                                        }
                                                                                                                    }
                                                                                                                    else
                                                                                                                    {
                                                                                                                        skip = !setting.r("XChildrenCount");
                                                                                                                        if (!skip)
                                                                                                                        {
                                                                                                                            skip = !setting.m();
                                                                                                                            if (!skip)
                                                                                                                            {
                                                                                                                                // XChildrenCount reports GetNodeOffset(); the
                                                                                                                                // XChildren names below index into GetChildNodes()
                                                                                                                                // with setting.l().
                                                                                                                                return string.Concat(XPathParser.GetNodeOffset());
                                                                                                                            }
                                                                                                                        }
                                                                                                                        else
                                                                                                                        {
                                                                                                                            skip = !setting.r("XChildrenName");
                                                                                                                            if (!skip)
                                                                                                                            {
                                                                                                                                skip = !setting.m();
                                                                                                                                if (!skip)
                                                                                                                                {
                                                                                                                                    index = setting.l();
                                                                                                                                    return ((XmlNode)XPathParser.GetChildNodes().O(index)).a();
                                                                                                                                }
                                                                                                                            }
                                                                                                                            else
                                                                                                                            {
                                                                                                                                skip = !setting.r("XChildrenXText");
                                                                                                                                if (!skip)
                                                                                                                                {
                                                                                                                                    skip = !setting.m();
                                                                                                                                    if (!skip)
                                                                                                                                    {
                                                                                                                                        index = setting.l();
                                                                                                                                        return ((XmlNode)XPathParser.GetChildNodes().O(index)).na();
                                                                                                                                    }
                                                                                                                                }
                                                                                                                                else
                                                                                                                                {
                                                                                                                                    skip = !setting.r("XChildrenNamespace");
                                                                                                                                    if (!skip)
                                                                                                                                    {
                                                                                                                                        skip = !setting.m();
                                                                                                                                        if (!skip)
                                                                                                                                        {
                                                                                                                                            index = setting.l();
                                                                                                                                            return ((XmlNode)XPathParser.GetChildNodes().O(index)).Y();
                                                                                                                                        }
                                                                                                                                    }
                                                                                                                                    else
                                                                                                                                    {
                                                                                                                                        skip = !setting.r("XChildrenPrefix");
                                                                                                                                        if (!skip)
                                                                                                                                        {
                                                                                                                                            skip = !setting.m();
                                                                                                                                            if (!skip)
                                                                                                                                            {
                                                                                                                                                index = setting.l();
                                                                                                                                                return ((XmlNode)XPathParser.GetChildNodes().O(index)).V();
                                                                                                                                            }
                                                                                                                                        }
                                                                                                                                        else
                                                                                                                                        {
                                                                                                                                            skip = !setting.r("SPOnlineSTS");
                                                                                                                                            if (!skip)
                                                                                                                                            {
                                                                                                                                                skip = !setting.m();
                                                                                                                                                if (!skip)
                                                                                                                                                {
                                                                                                                                                    // SPOnlineSTS replaces StsEndpoint, the target of
                                                                                                                                                    // the non-SSO request and of the second SSO stage.
                                                                                                                                                    return StsEndpoint.l();
                                                                                                                                                }
                                                                                                                                                StsEndpoint.O(setting.b());
                                                                                                                                            }
                                                                                                                                            else
                                                                                                                                            {
                                                                                                                                                skip = !setting.r("FormBasedAuth");
                                                                                                                                                if (!skip)
                                                                                                                                                {
                                                                                                                                                    skip = !setting.m();
                                                                                                                                                    if (!skip)
                                                                                                                                                    {
                                                                                                                                                        return string.Concat(FormBasedAuth);
                                                                                                                                                    }
                                                                                                                                                    // FormBasedAuth is set through SetFormBasedAuth and
                                                                                                                                                    // leaves SpOnlineAuth alone, unlike SetState(6), so
                                                                                                                                                    // both flags can end up on.
                                                                                                                                                    SetFormBasedAuth(setting.s());
                                                                                                                                                }
                                                                                                                                                else
                                                                                                                                                {
                                                                                                                                                    skip = !setting.r("FormBasedCookies") || !setting.m();
                                                                                                                                                    if (!skip)
                                                                                                                                                    {
                                                                                                                                                        // Reading FormBasedCookies performs a new login each
                                                                                                                                                        // time and returns the resulting cookie pair.
                                                                                                                                                        LoginFormBased();
                                                                                                                                                        return FormCookies.l();
                                                                                                                                                    }
                                                                                                                                                    skip = !setting.r("Authorization");
                                                                                                                                                    if (!skip)
                                                                                                                                                    {
                                                                                                                                                        skip = !setting.m();
                                                                                                                                                        if (!skip)
                                                                                                                                                        {
                                                                                                                                                            return AuthorizationHeader.l();
                                                                                                                                                        }
                                                                                                                                                        // Authorization is stored in AuthorizationHeader and
                                                                                                                                                        // reaches bf when RestoreSession runs, for example
                                                                                                                                                        // during Reset.
                                                                                                                                                        AuthorizationHeader.O(setting.b());
                                                                                                                                                    }
                                                                                                                                                    else
                                                                                                                                                    {
                                                                                                                                                        skip = !setting.r("SSODomain");
                                                                                                                                                        if (!skip)
                                                                                                                                                        {
                                                                                                                                                            skip = !setting.m();
                                                                                                                                                            if (!skip)
                                                                                                                                                            {
                                                                                                                                                                return SsoDomain.l();
                                                                                                                                                            }
                                                                                                                                                            // SSODomain, when set, replaces the user name in the
                                                                                                                                                            // realm lookup with dummy@ and the domain.
                                                                                                                                                            SsoDomain.O(setting.b());
                                                                                                                                                        }
                                                                                                                                                        else
                                                                                                                                                        {
                                                                                                                                                            skip = !setting.r("RecordToString");
                                                                                                                                                            if (!skip)
                                                                                                                                                            {
                                                                                                                                                                skip = !setting.m();
                                                                                                                                                                if (!skip)
                                                                                                                                                                {
                                                                                                                                                                    // RecordToString returns the lines OnNamedValue
                                                                                                                                                                    // gathered; setting it replaces them.
                                                                                                                                                                    return RecordBuffer.ToString();
                                                                                                                                                                }
                                                                                                                                                                RecordBuffer.O(setting.b());
                                                                                                                                                            }
                                                                                                                                                            else
                                                                                                                                                            {
                                                                                                                                                                skip = !setting.r("TransferredDataLimit");
                                                                                                                                                                if (!skip)
                                                                                                                                                                {
                                                                                                                                                                    skip = !setting.m();
                                                                                                                                                                    if (!skip)
                                                                                                                                                                    {
                                                                                                                                                                        // TransferredDataLimit reads hy() but sets through
                                                                                                                                                                        // SetTransferredDataLimit with setting.G().
                                                                                                                                                                        return string.Concat(hy());
                                                                                                                                                                    }
                                                                                                                                                                    SetTransferredDataLimit(setting.G());
                                                                                                                                                                }
                                                                                                                                                                else
                                                                                                                                                                {
                                                                                                                                                                    // Any other name, including the HttpCookies settings
                                                                                                                                                                    // made by the cookie helpers, is handled by the base
                                                                                                                                                                    // class.
                                                                                                                                                                    return base.ResolveAttribute(setting);
                                                                                                                                                                }
                                                                                                                                                            }
                                                                                                                                                        }
                                                                                                                                                    }
                                                                                                                                                }
                                                                                                                                            }
                                                                                                                                        }
                                                                                                                                    }
                                                                                                                                }
                                                                                                                            }
                                                                                                                        }
                                                                                                                    }
                                                                                                                }
                                                                                                            }
                                                                                                        }
                                                                                                    }
                                                                                                }
                                                                                            }
                                                                                        }
                                                                                    }
                                                                                }
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Each handled set, and each set of a read-only name that has no set branch, ends here
            // with an empty string.
            return "";
        }
    }
}
