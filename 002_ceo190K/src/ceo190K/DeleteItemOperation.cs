/*
 * Deletes one Exchange item through an EWS DeleteItem SOAP call and publishes the response class
 * and code. Run reads the inputs and asks BuildDeleteAttributes for the attributes that depend on
 * the folder. It then rejects folder names not found in its list of well-known folders, fills a
 * fixed SOAP template and sends it. One XmlItemReader and one OrderedNameMap serve the whole call:
 * the success path maps response attributes, while the error and fault paths clear the prefix and
 * map element text into an exception. Every failure leaves Run as a WrappedOperationException, and
 * the request is released in every case.
 */
namespace ceo190K {
    internal class DeleteItemOperation : EwsOperationBase, IOperation {
        public void Run(OperationContext context) {
            // Context must be assigned first, because BuildDeleteAttributes and every input read
            // below go through it rather than through the parameter.
            Context = context;
            XmlItemReader parser = new XmlItemReader(context);
            // The ews prefix stays in force for the success parse; the error and fault branches
            // set it to empty before they parse.
            parser.SetPrefix("ews");
            OrderedNameMap mappings = new OrderedNameMap();
            this.CreateRequest();
            // On macOS, besides the AL call, the request config string gets
            // UsePlatformHTTPClient=true; other platforms skip both steps.
            if (AL.IsMacOS()) {
                AL.UsePlatformHttpClient(context, null);
                Request.SetConfig("UsePlatformHTTPClient=true");
            }
            // The fallback value HardDelete matches the deletetype default that GetInfo
            // advertises; the value is escaped later, inside BuildDeleteAttributes.
            string deleteType = AL.DefaultIfEmpty(Context.GetInput("deletetype"), "HardDelete");
            string folderName = Context.GetInput("foldername");
            // The id and change key are escaped with SecurityElement.Escape because the template
            // places them inside double-quoted XML attributes, where quotes, ampersands and angle
            // brackets would otherwise break the markup.
            string itemId = System.Security.SecurityElement.Escape(Context.GetInput("itemid"));
            string itemChangeKey = System.Security.SecurityElement.Escape(Context.GetInput("itemchangekey"));
            // The platform input Exchange_Online is sent as the version string Exchange2013_SP1;
            // any other platform value goes into RequestServerVersion unchanged.
            string platform = Context.GetInput("platform").Equals("Exchange_Online") ? "Exchange2013_SP1" : Context.GetInput("platform");
            // The attributes depend on the folder name, so this runs before the folder name
            // is validated.
            string deleteAttributes = BuildDeleteAttributes(folderName, deleteType);
            string impersonationHeader = this.Y(Context.GetInput("ImpersonationUser"), Context.GetInput("ImpersonationType"));
            // The check is a substring search of the lower-cased name within one comma-joined
            // string, not a match against separate entries. A miss throws
            // WrappedOperationException before any request is built or sent.
            if (!"calendar,contacts,deleteditems,drafts,inbox,journal,notes,outbox,sentitems,tasks,msgfolderroot,root,junkemail,searchfolders,voicemail,recoverableitemsroot,recoverableitemsdeletions,recoverableitemsversions,recoverableitemspurges,archiveroot,archivemsgfolderroot,archivedeleteditems,archiveinbox,archiverecoverableitemsroot,archiverecoverableitemsdeletions,archiverecoverableitemsversions,archiverecoverableitemspurges,syncissues,conflicts,localfailures,serverfailures,recipientcache,quickcontacts,conversationhistory,todosearch,mycontacts,directory,imcontactlist,peopleconnect,favorites,publicfoldersroot,adminauditlogs".Contains(folderName.ToLower())) {
                throw new WrappedOperationException("The table name [" + folderName + "] is not a valid table name.");
            }
            HttpExchange request = new HttpExchange(Request);
            // Slots: {0} server version, {1} DeleteItem attributes, {2} item id, {3} change key,
            // {4} impersonation header lines inside soap:Header. The array passed below follows
            // this order, so adding a slot means changing both the template and the array. The
            // single ItemId element means each Run names one item.
            string requestTemplate = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"               xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"               xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\">  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{4}  </soap:Header>\r\n  <soap:Body>    <m:DeleteItem {1}>      <m:ItemIds>        <t:ItemId Id=\"{2}\" ChangeKey=\"{3}\" />      </m:ItemIds>    </m:DeleteItem>  </soap:Body></soap:Envelope>";
            request.SetBody(AL.Format(requestTemplate, new string[] { platform, deleteAttributes, itemId, itemChangeKey, impersonationHeader }));
            string response = "";
            try {
                try {
                    response = new HttpRequestRunner().m(request);
                    string contentType = request.ResponseContentType();
                    // A response whose content type lacks "xml", compared in lower case, is
                    // refused with a 500 error before the body is inspected.
                    if (contentType.ToLower().Contains("xml")) {
                        parser.SetContentType(contentType);
                    } else {
                        throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[] { contentType });
                    }
                    // Any body that lacks the text NoError anywhere counts as a failure. The first
                    // DeleteItemResponseMessage's ResponseCode and MessageText elements become an
                    // OperationException, which the catch below then wraps.
                    if (response.IndexOf("NoError") < 0) {
                        mappings.Put("/Envelope/Body/DeleteItemResponse/ResponseMessages/DeleteItemResponseMessage/ResponseCode", "ResponseCode");
                        mappings.Put("/Envelope/Body/DeleteItemResponse/ResponseMessages/DeleteItemResponseMessage/MessageText", "MessageText");
                        parser.SetPrefix("");
                        parser.SetMappings(mappings, "/Envelope/Body/DeleteItemResponse/ResponseMessages/DeleteItemResponseMessage", false);
                        parser.Parse(response);
                        SimpleList<OperationItem> errors = parser.Items();
                        throw new OperationException("ExchangeError [" + errors.Get(0).GetAttribute("ResponseCode") + "]", errors.Get(0).GetAttribute("MessageText"));
                    }
                    // On success the ResponseClass and ResponseCode attributes of each
                    // DeleteItemResponseMessage are mapped and published under those names, parsed
                    // with the ews prefix still set.
                    mappings.Put("/Envelope/Body/DeleteItemResponse/ResponseMessages/DeleteItemResponseMessage@ResponseClass", "ResponseClass");
                    mappings.Put("/Envelope/Body/DeleteItemResponse/ResponseMessages/DeleteItemResponseMessage@ResponseCode", "ResponseCode");
                    parser.SetMappings(mappings, "/Envelope/Body/DeleteItemResponse/ResponseMessages/DeleteItemResponseMessage", false);
                    parser.Parse(response);
                    parser.Publish();
                } catch (System.Exception ex) {
                    // Any failure, including the OperationException thrown just above, lands here. When the body
                    // holds a SOAP fault, the fault code and string replace the original
                    // exception, and the result is always wrapped in WrappedOperationException.
                    if (!AL.IsNullOrEmpty(response) && response.IndexOf("<s:Fault>") > -1) {
                        // The fault test looks only for the literal <s:Fault> tag. The same
                        // mappings map is reused, so the fault paths are added alongside any paths
                        // already put there before the failure.
                        mappings.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
                        mappings.Put("/Envelope/Body/Fault/faultstring", "MessageText");
                        parser.SetPrefix("");
                        parser.SetMappings(mappings, "/Envelope/Body/Fault", false);
                        parser.Parse(response);
                        SimpleList<OperationItem> faults = parser.Items();
                        // Reassigning ex makes the parsed fault replace the caught exception, so
                        // the wrapper carries the server's fault code and text.
                        ex = new OperationException("ExchangeError [" + faults.Get(0).GetAttribute("ResponseCode") + "]", faults.Get(0).GetAttribute("MessageText"));
                    }
                    throw new WrappedOperationException(ex);
                }
            } finally {
                // Release runs after success, after the NoError throw and after the fault throw
                // alike.
                request.Release();
            }
        }
        /// <summary>
        /// Builds the DeleteItem attributes: DeleteType always, SendMeetingCancellations only for
        /// "calendar", and AffectedTaskOccurrences only for "tasks". The comparisons ignore
        /// case, so "Calendar" is treated like "calendar".
        /// </summary>
        private string BuildDeleteAttributes(string folderName, string deleteType) {
            // Example: deletetype HardDelete, foldername Calendar and no SendCancellationsMode
            // give DeleteType="HardDelete" SendMeetingCancellations="SendToNone". Foldername tasks
            // gives DeleteType="HardDelete" AffectedTaskOccurrences="SpecifiedOccurenceOnly", and
            // any other folder gives DeleteType alone. Each added fragment starts with a space, so
            // the concatenation stays well-formed.
            string attributes = "DeleteType=\"" + System.Security.SecurityElement.Escape(deleteType) + "\"";
            // When SendCancellationsMode is not given, SendToNone is used. A supplied value is
            // escaped because it lands inside double quotes.
            string cancellations = AL.IsNullOrEmpty(Context.GetInput("SendCancellationsMode")) ? " SendMeetingCancellations=\"SendToNone\"" : " SendMeetingCancellations=\"" + System.Security.SecurityElement.Escape(Context.GetInput("SendCancellationsMode")) + "\"";
            string taskOccurrences = " AffectedTaskOccurrences=\"SpecifiedOccurenceOnly\"";
            if (AL.EqualsIgnoreCase(folderName, "calendar")) {
                attributes += cancellations;
            } else if (AL.EqualsIgnoreCase(folderName, "tasks")) {
                attributes += taskOccurrences;
            }
            return attributes;
        }
        /// <summary>
        /// Describe returns the metadata string from GetInfo. Because GetInfo is virtual, a
        /// subclass can change what Describe reports.
        /// </summary>
        public string Describe() {
            return this.GetInfo();
        }
        protected internal virtual string GetInfo() {
            // The string combines the shared ews settings from OperationInputInfo.SettingsInput
            // with the connection, authentication, firewall, proxy, logging and delete inputs. The
            // deletetype default listed here is the same fallback Run uses.
            return "<mirorel:info desc='Deletes the specified Item on an Exchange Instance.'>" + OperationInputInfo.SettingsInput("ews") + "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true /><input name=user           desc='The user to use for authenticating to the Exchange server.' required=false /><input name=password       desc='The password to use for authenticating to the Exchange server.' required=false /><input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' /><input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' /><input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' /><input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' /><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name=logfile      desc='Specifies a file where the request and response XML is logged.'/><input name=verbosity    desc='An integer describing the level of logging detail to use.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=deletetype\t\t        desc='Defines the delete type for the command.' default='HardDelete'/><input name=foldername            desc='The folder containing the item.'/><input name=itemid                desc='The ID of the item.' /><output name=*                    desc='Entities may be returned with many values.'/></mirorel:info>";
        }
        public DeleteItemOperation() {
        }
    }
}
