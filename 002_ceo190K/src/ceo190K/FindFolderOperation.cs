/*
 * Runs an EWS FindFolder SOAP query and publishes paging totals, followed by one set of rows per
 * folder element type. Run gathers traversal, parent folder ids, restriction, sort order, extra
 * properties and an indexed paging view, fills one template and sends it. Once the NoError check
 * passes, it parses the same response several times. The first parse reads the RootFolder paging
 * attributes; each name in b then gets its own parse, with field mappings built from the indexed
 * fieldname and fieldotherxpath inputs. Failures become ExchangeError exceptions where the body
 * allows, always leave Run wrapped in WrappedOperationException, and the request is released
 * either way.
 */
namespace ceo190K {
    internal class FindFolderOperation : EwsOperationBase, IOperation {
        public void Run(OperationContext context) {
            Context = context;
            XmlItemReader parser = new XmlItemReader(context);
            // The ews prefix applies to the first reader only. The error branch clears it, and the
            // per-type readers created in the loop never get SetPrefix.
            parser.SetPrefix("ews");
            OrderedNameMap mappings = new OrderedNameMap();
            this.CreateRequest();
            if (AL.IsMacOS()) {
                AL.UsePlatformHttpClient(context, null);
                Request.SetConfig("UsePlatformHTTPClient=true");
            }
            string traversal = K();
            string baseShape = "IdOnly";
            string parentFolderName = Context.GetInput("parentfoldername");
            string parentFolderId = Context.GetInput("parentfolderid");
            string parentFolderIds = "";
            // Parent folder selection has a fixed precedence: parentfolderid wins, then
            // parentfoldername in lower case, and with neither the value "*" is passed. The
            // boolean argument is false only in the id case.
            if (!AL.IsNullOrEmpty(parentFolderId)) {
                parentFolderIds = this.C(parentFolderId, false, Context.GetInput("platform"));
            } else if (!AL.IsNullOrEmpty(parentFolderName)) {
                parentFolderIds = this.C(parentFolderName.ToLower(), true, Context.GetInput("platform"));
            } else {
                parentFolderIds = this.C("*", true, Context.GetInput("platform"));
            }
            // Exchange_Online is sent as the version string Exchange2013_SP1; any other platform
            // value is used as given.
            string platform = Context.GetInput("platform").Equals("Exchange_Online") ? "Exchange2013_SP1" : Context.GetInput("platform");
            string filter = Context.GetInput("filter");
            string restriction = "";
            // sortorder is inserted into the body as raw markup, placed between the restriction
            // and ParentFolderIds, and it is empty by default.
            string sortOrder = AL.DefaultIfEmpty(Context.GetInput("sortorder"), "");
            string impersonationHeader = this.Y(Context.GetInput("ImpersonationUser"), Context.GetInput("ImpersonationType"));
            // pagesize falls back to -1 and nextpage to 0. BuildPagingView only limits the count
            // when the size is above zero.
            int pageSize = AL.ParseInt(Context.GetInput("pagesize"), -1);
            int offset = AL.ParseInt(Context.GetInput("nextpage"), 0);
            string additionalProperties = Q(Context);
            // Extra properties and the filter are wrapped in their parent elements only when
            // present. An absent input leaves its template slot empty, so that element is omitted.
            // The filter goes in unescaped, as restriction markup.
            if (!AL.IsNullOrEmpty(additionalProperties)) {
                additionalProperties = AL.Format("        <t:AdditionalProperties>\r\n{0}        </t:AdditionalProperties>\r\n", new string[] { additionalProperties });
            }
            if (!AL.IsNullOrEmpty(filter)) {
                restriction = AL.Format("      <m:Restriction>{0}</m:Restriction>\r\n", new string[] { filter });
            }
            string pagingView = this.BuildPagingView(offset, pageSize);
            HttpExchange request = new HttpExchange(Request);
            // Slots: {0} version, {1} traversal, {2} base shape, {3} additional properties, {4}
            // paging view, {5} restriction, {6} sort order, {7} parent folder ids, {8}
            // impersonation header. The array below follows this order.
            string requestTemplate = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\n  xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n  xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\">\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{8}  </soap:Header>\r\n  <soap:Body>\r\n    <m:FindFolder Traversal=\"{1}\" >\r\n      <m:FolderShape>\r\n        <t:BaseShape>{2}</t:BaseShape>\r\n{3}      </m:FolderShape>\r\n{4}{5}{6}      <m:ParentFolderIds>\r\n{7}      </m:ParentFolderIds>\r\n    </m:FindFolder>\r\n  </soap:Body>\r\n</soap:Envelope>";
            request.SetBody(AL.Format(requestTemplate, new string[] { platform, traversal, baseShape, additionalProperties, pagingView, restriction, sortOrder, parentFolderIds, impersonationHeader }));
            string response = "";
            try {
                try {
                    response = new HttpRequestRunner().m(request);
                    string contentType = request.ResponseContentType();
                    if (contentType.ToLower().Contains("xml")) {
                        parser.SetContentType(contentType);
                    } else {
                        throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[] { contentType });
                    }
                    // A body without the text NoError anywhere is a failure. The first response
                    // message's ResponseCode and MessageText become an OperationException, which
                    // the catch below wraps.
                    if (response.IndexOf("NoError") < 0) {
                        mappings.Put(ResponseMessagePath + "/ResponseCode", "ResponseCode");
                        mappings.Put(ResponseMessagePath + "/MessageText", "MessageText");
                        parser.SetPrefix("");
                        parser.SetMappings(mappings, ResponseMessagePath, false);
                        parser.Parse(response);
                        SimpleList<OperationItem> errors = parser.Items();
                        throw new OperationException("ExchangeError [" + errors.Get(0).GetAttribute("ResponseCode") + "]", errors.Get(0).GetAttribute("MessageText"));
                    }
                    // The first successful parse publishes three RootFolder attributes,
                    // TotalItemsInView, IncludesLastItemInRange and IndexedPagingOffset, as a
                    // single row ahead of the per-type rows.
                    mappings.Put(RootFolderPath + "@TotalItemsInView", "TotalItemsInView");
                    mappings.Put(RootFolderPath + "@IncludesLastItemInRange", "IncludesLastItemInRange");
                    mappings.Put(RootFolderPath + "@IndexedPagingOffset", "IndexedPagingOffset");
                    parser.SetMappings(mappings, RootFolderPath, false);
                    parser.Parse(response);
                    parser.Publish();
                    // fieldotherxpath is read at the same index as fieldname, so the two indexed
                    // inputs must line up position by position.
                    int fieldCount = Context.CountInput("fieldname");
                    // Each entry of b gets a fresh reader and fresh maps, and the whole response
                    // is parsed again with rows rooted at RootFolder/Folders/<type>. Output
                    // therefore comes grouped by type, in b's order.
                    foreach (string folderType in b) {
                        parser = new XmlItemReader(Context);
                        mappings = new OrderedNameMap();
                        OrderedNameMap aggregateMappings = new OrderedNameMap();
                        string folderPath = RootFolderPath + "/Folders/" + folderType;
                        for (int index = 0; index < fieldCount; index++) {
                            string fieldName = Context.GetInputAt("fieldname", index);
                            // Example: fieldotherxpath /Folders/Folder/DisplayName with folderType
                            // CalendarFolder becomes /Folders/CalendarFolder/DisplayName, which is
                            // then mapped from RootFolderPath plus that path. {key} is removed
                            // before the swap.
                            string fieldXPath = Context.GetInputAt("fieldotherxpath", index).Replace("{key}", "").Replace("/Folder/", "/" + folderType + "/");
                            // A fieldname containing _Aggregate goes into aggregateMappings, which
                            // is passed to SetXmlMappings. _Aggregate is stripped from its path
                            // while the published name keeps it. For example, Foo_Aggregate at
                            // /Folders/Folder/Foo_Aggregate maps /Folders/TasksFolder/Foo to
                            // ews:Foo_Aggregate when the type is TasksFolder.
                            if (fieldName.IndexOf("_Aggregate") > -1) {
                                fieldXPath = fieldXPath.Replace("_Aggregate", "");
                                aggregateMappings.Put(RootFolderPath + fieldXPath, "ews:" + fieldName);
                            } else {
                                mappings.Put(RootFolderPath + fieldXPath, "ews:" + fieldName);
                            }
                        }
                        parser.SetXmlMappings(aggregateMappings);
                        parser.SetMappings(mappings, folderPath, false);
                        parser.Parse(response);
                        parser.Publish();
                    }
                } catch (System.Exception ex) {
                    // parser and mappings are whichever instances were current when the failure
                    // happened, possibly a per-type pair from the loop. The fault paths are added
                    // to that map before the fault is parsed with an empty prefix.
                    if (!AL.IsNullOrEmpty(response) && response.IndexOf("<s:Fault>") > -1) {
                        mappings.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
                        mappings.Put("/Envelope/Body/Fault/faultstring", "MessageText");
                        parser.SetPrefix("");
                        parser.SetMappings(mappings, "/Envelope/Body/Fault", false);
                        parser.Parse(response);
                        SimpleList<OperationItem> faults = parser.Items();
                        ex = new OperationException("ExchangeError [" + faults.Get(0).GetAttribute("ResponseCode") + "]", faults.Get(0).GetAttribute("MessageText"));
                    }
                    // The exception is wrapped whether or not a fault was found, so callers see
                    // only WrappedOperationException from this block.
                    throw new WrappedOperationException(ex);
                }
            } finally {
                // Release runs on success and on every failure path.
                request.Release();
            }
        }
        /// <summary>
        /// Example: offset 20 and pageSize 10 give &lt;m:IndexedPageFolderView
        /// MaxEntriesReturned="10" BasePoint="Beginning" Offset="20"/&gt; followed by CRLF.
        /// pageSize -1 gives the same element without MaxEntriesReturned. The offset is
        /// concatenated into the template directly; only the optional attribute fills {0}.
        /// </summary>
        private string BuildPagingView(int offset, int pageSize) {
            string maxEntries = "";
            if (pageSize > 0) {
                maxEntries = "MaxEntriesReturned=\"" + pageSize + "\" ";
            }
            string viewTemplate = "      <m:IndexedPageFolderView {0}BasePoint=\"Beginning\" Offset=\"" + offset + "\"/>\r\n";
            return AL.Format(viewTemplate, new string[] { maxEntries });
        }
        /// <summary>
        /// Describe returns GetInfo's metadata string, and GetInfo is virtual, so a subclass can
        /// change it.
        /// </summary>
        public string Describe() {
            return this.GetInfo();
        }
        protected internal virtual string GetInfo() {
            // Lists the ews settings plus the FindFolder inputs. Names ending in # (fieldname#,
            // fieldotherxpath# and the rest) describe the indexed inputs that Run's per-type loop
            // reads by position.
            return "<mirorel:info desc='Finds the specified Items on an Exchange Instance.'>" + OperationInputInfo.SettingsInput("ews") + "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true /><input name=user           desc='The user to use for authenticating to the Exchange server.' required=false /><input name=password       desc='The password to use for authenticating to the Exchange server.' required=false /><input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' /><input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' /><input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' /><input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' /><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name=logfile      desc='Specifies a file where the request and response XML is logged.'/><input name=verbosity    desc='An integer describing the level of logging detail to use.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=traversal  \t\t        desc='Defines whether the search finds items in folders or the folders' dumpsters. This attribute is required.' default='Shallow'/><input name=select                desc='The columns to be selected.'/><input name=foldername            desc='The folder to search for items.'/><input name=platform              desc='The Exchange platform to use for the request.'/><input name=limit                 desc='The maximum number of results for the service to return per request. Default -1 means get all.' default='-1' /><input name=filter                desc='The filter to send with the request. Used to limit the results to specific conditions.'/><input name=fieldname#            desc='The names of the columns to be returned.'/><input name=fieldotherxpath#      desc='The XPath of the column for the request/response.'/><input name=fieldotherindex#      desc='The index used to distinguished IndexedFields.'/><input name=fielduri#             desc='The Exchange-specific URI for the column.'/><output name=itemid               desc='The ID of the item.' /><output name=itemchangekey        desc='The ChangeKey of the item.' /><output name=nextpage             desc='The next page token of current result page.' /><output name=*                    desc='Entities may be returned with many values.'/></mirorel:info>";
        }
        public FindFolderOperation() {
        }
        /// <summary>
        /// ResponseMessagePath must stay declared above RootFolderPath. Static field initializers
        /// run in textual order, and if they were swapped, Concat would see null and RootFolderPath
        /// would be just "/RootFolder".
        /// </summary>
        private static string ResponseMessagePath = "/Envelope/Body/FindFolderResponse/ResponseMessages/FindFolderResponseMessage";
        private static string RootFolderPath = string.Concat(ResponseMessagePath, "/RootFolder");
        /// <summary>
        /// b holds the folder element names that replace /Folder/ in field paths. Its order fixes
        /// the order in which per-type rows are published, and as a public static array it is
        /// shared by every instance.
        /// </summary>
        public static string[] b = new string[]{"Folder", "ContactsFolder", "CalendarFolder", "SearchFolder", "TasksFolder"};
    }
}
