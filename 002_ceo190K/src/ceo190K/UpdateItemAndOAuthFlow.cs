/*
 * Holds three groups of code. The first sends an Exchange Web Services UpdateItem SOAP request
 * built from indexed field inputs or from an attendee list, and publishes the returned ItemId and
 * ChangeKey or turns error and fault responses into exceptions. The second is a SQL condition
 * visitor that either collects simple column criteria into a table or rewrites an IN criterion on
 * one chosen column. The third is an OAuth flow that fills fields from connection properties and
 * inputs, copies them onto an output item, checks required values and then runs an authorizer
 * operation. An Azure AD subclass of that flow works out authorization, token and refresh URLs
 * from tenant, endpoint version or ADFS server.
 */
namespace ceo190K {
    using System;
    using System.Web;
    using System.Windows.Forms;
    using System.Security.Cryptography;
    using System.Net.Security;
    using System.Security.Cryptography.X509Certificates;
    using System.Management;
    using EvdeFen.Sql;
    using System.Data.CData.Exchange;

    
    /// <summary>
    /// Run stores the operation context in Context, and BuildUpdates and BuildUpdateAttributes read
    /// their inputs from it, so both helpers rely on Run having set it first.
    /// </summary>
    class UpdateItemOperation : EwsOperationBase, IOperation {
        
        /// <summary>
        /// Builds the envelope, sends it once, and then either publishes one row with ItemId and
        /// ChangeKey or throws; every failure after the request is created leaves as
        /// WrappedOperationException.
        /// </summary>
        public void Run(OperationContext inputs) {
            Context = inputs;
            XmlItemReader outputs = new XmlItemReader(inputs);
            outputs.SetPrefix("ews");
            OrderedNameMap xpaths = new OrderedNameMap();
            CreateRequest();
            // SetConfig acts on base.Request, so this block has to follow CreateRequest.
            if (AL.IsMacOS()) {
                AL.UsePlatformHttpClient(inputs, null);
                base.Request.SetConfig("UsePlatformHTTPClient=true");
            }
            string folderName = Context.GetInput("foldername");
            string itemId = Context.GetInput("itemid");
            string changeKey = Context.GetInput("itemchangekey");
            // Exchange_Online is sent as Exchange2013_SP1 in RequestServerVersion; any other
            // platform value is used unchanged.
            string platform = (Context.GetInput("platform").Equals("Exchange_Online") ? "Exchange2013_SP1" : Context.GetInput("platform"));
            // Whatever this returns is placed in the {5} slot, inside soap:Header right after
            // RequestServerVersion.
            string impersonationHeader = Y(Context.GetInput("ImpersonationUser"), Context.GetInput("ImpersonationType"));


            // Going by the argument order of the Format call below, {0} takes the server version,
            // {1} the UpdateItem attributes, {2} the item id, {3} the change key, {4} the update
            // elements and {5} the header text.
            string envelope = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"\r\n               xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"\r\n               xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\n               xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n               xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\">\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{5}  </soap:Header>\r\n  <soap:Body>\r\n    <m:UpdateItem {1}>\r\n      <m:ItemChanges>\r\n        <t:ItemChange>\r\n          <t:ItemId Id=\"{2}\" ChangeKey=\"{3}\"/>\r\n          <t:Updates>\r\n{4}          </t:Updates>\r\n        </t:ItemChange>\r\n      </m:ItemChanges>\r\n    </m:UpdateItem>\r\n  </soap:Body>\r\n</soap:Envelope>\r\n";

            // D runs only for the Calendar and Tasks folders, and it runs before the updates are
            // built.
            if (AL.EqualsIgnoreCase(folderName, "Calendar") || AL.EqualsIgnoreCase(folderName, "Tasks")) {
                D(Context, folderName);
            }
            string updates;
            // An attendee table replaces the whole attendee collection with one SetItemField, so
            // the per-field inputs that BuildUpdates reads are not used on this path.
            if (AL.ParseBool(Context.GetInput("isAttendeesTable"), false)) {
                // This parse sits outside the try below, so a missing or non-numeric count throws
                // before any request is sent; a count of zero writes an empty attendee element.
                int attendeeCount = int.Parse(Context.GetInput("totalattendees"));
                // A table name containing "iona" selects optional attendees. For example,
                // OptionalAttendees contains it and RequiredAttendees does not.
                string attendeeField = (Context.GetInput("tablename").Contains("iona") ? "OptionalAttendees" : "RequiredAttendees");
                updates = "            <t:SetItemField>\r\n              <t:FieldURI FieldURI=\"calendar:" + attendeeField + "\" />\r\n              <t:CalendarItem>\r\n                <t:" + attendeeField + ">\r\n";
                for (int i = 0; i < attendeeCount; i++) {
                    // For i from 0 to count minus one, name# and emailaddress# are read at the
                    // same index, and SecurityElement.Escape turns XML special characters into
                    // entities.
                    updates = updates + "                  <t:Attendee>\r\n                    <t:Mailbox>\r\n                      <t:Name>" + System.Security.SecurityElement.Escape(Context.GetInputAt("name", i)) + "</t:Name>\r\n                      <t:EmailAddress>" + System.Security.SecurityElement.Escape(Context.GetInputAt("emailaddress", i)) + "</t:EmailAddress>\r\n                    </t:Mailbox>\r\n                  </t:Attendee>\r\n";
                }

                updates = updates + "                </t:" + attendeeField + ">\r\n              </t:CalendarItem>\r\n            </t:SetItemField>\r\n";
                // The whole ChangeKey attribute is swapped for a bare {3}, and changeKey is
                // emptied, so ItemId goes out with only its Id attribute.
                envelope = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"\r\n               xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"\r\n               xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\n               xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n               xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\">\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{5}  </soap:Header>\r\n  <soap:Body>\r\n    <m:UpdateItem {1}>\r\n      <m:ItemChanges>\r\n        <t:ItemChange>\r\n          <t:ItemId Id=\"{2}\" ChangeKey=\"{3}\"/>\r\n          <t:Updates>\r\n{4}          </t:Updates>\r\n        </t:ItemChange>\r\n      </m:ItemChanges>\r\n    </m:UpdateItem>\r\n  </soap:Body>\r\n</soap:Envelope>\r\n".Replace("ChangeKey=\"{3}\"", "{3}");
                changeKey = "";
            } else {
                updates = BuildUpdates(folderName);
            }

            // The folder name decides the conflict, disposition and invitation attributes that
            // fill slot {1}.
            string attributes = BuildUpdateAttributes(folderName);
            HttpExchange request = new HttpExchange(base.Request);
            request.SetBody(AL.Format(envelope, platform, attributes, itemId, changeKey, updates, impersonationHeader));
            string response = "";
            try {
                try {
                    response = new HttpRequestRunner().m(request);
                    // The content type is checked before the body; a non-XML type throws a 500
                    // error, which the catch below wraps.
                    string responseXml = request.ResponseContentType();
                    if (responseXml.ToLower().Contains("xml")) {
                        outputs.SetContentType(responseXml);
                    } else {
                        throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", responseXml);
                    }

                    // Success is decided by finding the text NoError anywhere in the response. The
                    // element under Items comes from N(folderName), the same call that names the
                    // update element in BuildUpdates.
                    if (response.IndexOf("NoError") >= 0) {
                        string itemsPath = "/Envelope/Body/UpdateItemResponse/ResponseMessages/UpdateItemResponseMessage/Items/{0}/ItemId";
                        string itemPath = AL.Format(itemsPath, N(folderName));
                        // The published row takes ItemId and ChangeKey from the attributes of the
                        // returned item's ItemId element.
                        xpaths.Put(itemPath + "@Id", "ItemId");
                        xpaths.Put(itemPath + "@ChangeKey", "ChangeKey");
                        outputs.SetMappings(xpaths, itemPath, false);
                        outputs.Parse(response);
                        outputs.Publish();
                    } else {
                        // Any response without NoError is read for its first response message's
                        // code and text.
                        xpaths.Put("/Envelope/Body/UpdateItemResponse/ResponseMessages/UpdateItemResponseMessage/ResponseCode", "ResponseCode");
                        xpaths.Put("/Envelope/Body/UpdateItemResponse/ResponseMessages/UpdateItemResponseMessage/MessageText", "MessageText");
                        // The ews prefix set at the start is cleared before the error paths are
                        // parsed.
                        outputs.SetPrefix("");
                        outputs.SetMappings(xpaths, "/Envelope/Body/UpdateItemResponse/ResponseMessages/UpdateItemResponseMessage", false);
                        outputs.Parse(response);
                        SimpleList<OperationItem> rows = outputs.Items();
                        // This throw happens inside the try, so the catch below receives it and
                        // wraps it, or replaces it if the response also holds a SOAP fault.
                        throw new OperationException("ExchangeError [" + rows.Get(0).GetAttribute("ResponseCode") + "]", rows.Get(0).GetAttribute("MessageText"));
                    }
                } catch (Exception ex) {
                    // A SOAP fault replaces whatever exception was caught with one built from
                    // faultcode and faultstring. This happens only when a response was actually
                    // received and it contains "<s:Fault>". Every failure then leaves wrapped in
                    // WrappedOperationException.
                    if (!AL.IsNullOrEmpty(response) && response.IndexOf("<s:Fault>") > -1) {
                        xpaths.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
                        xpaths.Put("/Envelope/Body/Fault/faultstring", "MessageText");
                        outputs.SetPrefix("");
                        outputs.SetMappings(xpaths, "/Envelope/Body/Fault", false);
                        outputs.Parse(response);
                        SimpleList<OperationItem> faultRows = outputs.Items();
                        ex = new OperationException("ExchangeError [" + faultRows.Get(0).GetAttribute("ResponseCode") + "]", faultRows.Get(0).GetAttribute("MessageText"));
                    }

                    throw new WrappedOperationException(ex);
                }
            } finally {
                // The request is released on success and on every exception thrown after it was
                // created.
                request.Release();
            }


        }
        

        /// <summary>
        /// Works in two phases. The loop fills map with path-to-value entries and records their
        /// order in setFields, then the write loop hands each path still present in map to the XML
        /// builder in that order. Paths use "@" for attributes and a [n] index per element.
        /// </summary>
        private string BuildUpdates(string tableName) {
            var changes = new XmlPathBuilder();
            var setFields = new SimpleList<string>();
            var map = new TypedHashtable<string, string>();
            changes.WriteDeclaration(false);
            string elementName = N(tableName);
            var paths = new SimpleList<WrittenField>();
            // The count comes from fieldname entries; the other field inputs are read at the same
            // index i.
            for (int i = 0; i < Context.CountInput("fieldname"); i++) {
                bool merged = false;
                var path = "";
                var keyPath = "";
                string fieldIndex = Context.GetInputAt("fieldotherindex", i);
                string fieldXPath = Context.GetInputAt("fieldotherxpath", i);
                string fieldUri = Context.GetInputAt("fieldotheruri", i);
                string fieldValue = Context.GetInputAt("fieldvalue", i);
                string fieldName = Context.GetInputAt("fieldname", i);
                // Each input gets its own change element index, so the third field writes under
                // t:SetItemField[2]. A later field can redirect its value into an earlier index by
                // merging.
                string changePath = "t:SetItemField[" + i + "]";
                var isDelete = false;
                // An empty value turns the change into a DeleteItemField at the same index, and
                // deletes get only the field URI, with no value element.
                if (AL.IsNullOrEmpty(fieldValue)) {
                    changePath = "t:DeleteItemField[" + i + "]";
                    isDelete = true;
                }

                // This is a substring test on the list text, so Recurrence_Type and
                // Recurrence_Duration are skipped, and so is any name found inside that text,
                // including an empty name.
                if ("Recurrence_Type,Recurrence_Duration".IndexOf(fieldName) < 0) {
                    if (AL.IsNullOrEmpty(fieldIndex)) {
                        path = changePath + "/t:FieldURI@FieldURI";
                        map.Put(path, fieldUri);
                        setFields.Add(path);
                    } else {
                        // Indexed fields write both FieldURI and FieldIndex, from the field URI and
                        // the field's index.
                        path = changePath + "/t:IndexedFieldURI@FieldURI";
                        map.Put(path, fieldUri);
                        setFields.Add(path);
                        path = changePath + "/t:IndexedFieldURI@FieldIndex";
                        map.Put(path, fieldIndex);
                        setFields.Add(path);
                    }

                    if (!isDelete) {
                        // With element name E and no xpath, the value path at index 2 is
                        // t:SetItemField[2]/E.
                        path = changePath + "/" + elementName;
                        // Aggregate fields nest the field name under the item element, for example
                        // t:SetItemField[2]/E/Total_Aggregate.
                        if (fieldName.IndexOf("_Aggregate") > -1) {
                            path = path + "/" + fieldName;
                        }

                        // A non-empty xpath replaces the path built so far, including any
                        // _Aggregate child added above.
                        if (!AL.IsNullOrEmpty(fieldXPath)) {
                            path = changePath + "/" + u(elementName, fieldXPath, fieldIndex);
                        }

                        // One trailing slash is dropped, so t:SetItemField[1]/E/ becomes
                        // t:SetItemField[1]/E.
                        if (path.Substring(path.Length - 1).Equals("/")) {
                            path = path.Substring(0, path.Length - 1);
                        }

                        // "{key}" marks where the Key attribute belongs. The text before the
                        // marker, prefixed like the value path, becomes keyPath, and the marker
                        // itself is removed from the value path.
                        if (path.IndexOf("{key}") > -1) {
                            keyPath = AddPrefix("t", elementName, path.Substring(0, path.IndexOf("{key}")));
                            path = path.Replace("{key}", "");
                        } else if (path.IndexOf("{rec_type}") > -1) {
                            path = path.Replace("{rec_type}", Y());
                        } else if (path.IndexOf("{rec_dur}") > -1) {
                            path = path.Replace("{rec_dur}", Q());
                        }

                        // Compares the new value path with every earlier unmerged field. When it
                        // shares structure and the URI with one of them, the value is written into
                        // that earlier change element instead of a new one.
                        var enumerator = paths.GetCursor();
                        try {
                            while (enumerator.MoveNext()) {
                                WrittenField existing = enumerator.get_Current();
                                SimpleList<string> commonSegments = existing.o(path);
                                // More than one shared segment and a matching field URI are both
                                // required; a single shared segment, usually the item element
                                // itself, does not trigger a merge.
                                if (commonSegments.Size() > 1 && AL.EqualsIgnoreCase(existing.C(), fieldUri)) {
                                    // Removing the plain FieldURI entry leaves this change's own
                                    // element without a FieldURI. Its path stays in setFields, but
                                    // the ContainsKey check in the write loop skips it.
                                    map.Take(changePath + "/t:FieldURI@FieldURI");
                                    var segmentEnumerator = commonSegments.GetCursor();
                                    try {
                                        while (segmentEnumerator.MoveNext()) {
                                            string segment = segmentEnumerator.get_Current();
                                            // Each shared segment is pinned to index [0]; for
                                            // example, /Addresses becomes /Addresses[0].
                                            path = AL.Replace(path, "/" + segment, "/" + segment + "[0]");
                                        }
                                    } finally {
                                        ((IDisposable)segmentEnumerator)?.Dispose();
                                    }

                                    // The change index is swapped for the earlier field's index;
                                    // for example, [3] becomes [0], which points the value at the
                                    // earlier change element.
                                    path = AL.Replace(path, "[" + i + "]", "[" + existing.u() + "]");
                                    path = AddPrefix("t", elementName, path);
                                    map.Put(path, fieldValue);
                                    setFields.Add(path);
                                    merged = true;
                                }
                            }
                        } finally {
                            ((IDisposable)enumerator)?.Dispose();
                        }

                        // An unmerged field is recorded without the t: prefixes, because later
                        // comparisons in o() run against unprefixed paths.
                        if (!merged) {
                            var item = new WrittenField(path, fieldUri, i);
                            paths.Add(item);
                            path = AddPrefix("t", elementName, path);
                            map.Put(path, fieldValue);
                            setFields.Add(path);
                            // A non-empty index also writes a Key attribute, placed on the {key}
                            // element when a marker was found and otherwise on the value element.
                            // For example, index Home gives Key="Home".
                            if (!AL.IsNullOrEmpty(fieldIndex)) {
                                if (!AL.IsNullOrEmpty(keyPath)) {
                                    map.Put(keyPath + "@Key", fieldIndex);
                                    setFields.Add(keyPath + "@Key");
                                } else {
                                    map.Put(path + "@Key", fieldIndex);
                                    setFields.Add(path + "@Key");
                                }
                            }
                        }
                    }
                }
            }

            // Only paths still in map are written, and they are written in the order they were
            // first added, which is the order of the input fields.
            var fieldEnumerator = setFields.GetCursor();
            try {
                while (fieldEnumerator.MoveNext()) {
                    string field = fieldEnumerator.get_Current();
                    if (map.ContainsKey(field)) {
                        changes.Set(field, map.Get(field));
                    }
                }
            } finally {
                ((IDisposable)fieldEnumerator)?.Dispose();
            }

            var str = changes.ToString();
            // Any SetItemField element written with no content is removed from the returned text.
            str = AL.Replace(str, "<t:SetItemField></t:SetItemField>", "");
            return str;
        }
        
        /// <summary>
        /// Every slash gains the prefix after it, so t:SetItemField[0]/E/F becomes
        /// t:SetItemField[0]/t:E/t:F; the text before the first slash is left unchanged.
        /// </summary>
        private string AddPrefix(string prefix, string elementName, string path) {
            return path.Replace("/", "/" + prefix + ":");
        }

        /// <summary>
        /// Overwrite conflict resolution is always sent. Folder "calendar" (case ignored, like the
        /// other names) and any folder name containing "attendees" add the meeting-invitation
        /// mode, which defaults to SendToNone. "contacts" and "tasks" add nothing. Every other
        /// folder adds SaveOnly.
        /// </summary>
        private string BuildUpdateAttributes(string folderName) {
            var attributes = "ConflictResolution=\"AlwaysOverwrite\"";
            string disposition = " MessageDisposition=\"SaveOnly\"";
            string invitations = (AL.IsNullOrEmpty(Context.GetInput("sendmeetinginvitations")) ? " SendMeetingInvitationsOrCancellations=\"SendToNone\"" : (" SendMeetingInvitationsOrCancellations=\"" + Context.GetInput("sendmeetinginvitations") + "\""));
            if (AL.EqualsIgnoreCase(folderName, "calendar") || folderName.ToLower().Contains("attendees")) {
                attributes += invitations;
            } else if (!AL.EqualsIgnoreCase(folderName, "contacts") && !AL.EqualsIgnoreCase(folderName, "tasks")) {
                attributes += disposition;
            }

            string result = attributes;
            
            return result;
        }


        /// <summary>
        /// Returns the text built by r() unchanged.
        /// </summary>
        public string Describe() {
            string info = r();
            
            return info;
        }

        
        /// <summary>
        /// Returns a fixed description of the operation's inputs and outputs, with the shared
        /// settings inputs for ews spliced in after the opening tag.
        /// </summary>
        protected internal virtual string r() {
            string info = "<mirorel:info desc='Updates the specified Item on an Exchange Instance.'>" + OperationInputInfo.SettingsInput("ews") + "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true /><input name=user           desc='The user to use for authenticating to the Exchange server.' required=false /><input name=password       desc='The password to use for authenticating to the Exchange server.' required=false /><input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' /><input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' /><input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' /><input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' /><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name=logfile      desc='Specifies a file where the request and response XML is logged.'/><input name=verbosity    desc='An integer describing the level of logging detail to use.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=itemid                desc='The ID of the item to be updated.' /><input name=itemchangekey         desc='The ChangeKey of the item to be updated.' /><input name=foldername            desc='The folder where the item to be updated is contained.'/><input name=platform              desc='The Exchange platform to use for the request.'/><input name=fieldname#            desc='The names of the columns to be updated.'/><input name=fieldvalue#           desc='The value of the columns to be updated.'/><input name=fieldotherxpath#      desc='The XPath of the column for the request/response.'/><input name=fieldotherindex#      desc='The index used to distinguished IndexedFields.'/><input name=fielduri#             desc='The Exchange-specific URI for the column.'/><output name=itemid               desc='The ID of the item.' /><output name=itemchangekey        desc='The ChangeKey of the item.' /><output name=*                    desc='Entities may be returned with many values.'/></mirorel:info>";
            
            return info;
        }
        
        private static string[] specialFieldUris = new string[1] { "contacts:PhysicalAddress" };
        
        /// <summary>
        /// Records a value path written without merging, together with its field URI and its input
        /// index. The merge loop in BuildUpdates reads these back through C(), u() and o().
        /// </summary>
        internal sealed class WrittenField {
            private string fullPath;

            private string parentSegment;

            private string uri;

            private int position;
            
            public WrittenField(string path, string fieldUri, int index) {
                // Backslashes are turned into slashes so that later splits only need "/".
                fullPath = AL.Replace(path, "\\", "/");
                parentSegment = GetParentSegment();
                uri = fieldUri;
                position = index;
            }

            public string C() {
                string result = uri;
                
                return result;
            }

            public int u() {
                int result = position;
                
                return result;
            }
            
            /// <summary>
            /// Takes the second-to-last segment, which needs at least two segments; the stored
            /// paths start with the change element and a child, so they meet that.
            /// </summary>
            private string GetParentSegment() {
                string[] segments = StringHelpers.Split(fullPath, "/");
                string parent = segments[segments.Length - 2];
                
                return parent;
            }

            /// <summary>
            /// Returns every segment of this path that also occurs in the other path, one entry for
            /// each matching pair, so repeated segment names can add more than one entry.
            /// </summary>
            public SimpleList<string> o(string path) {
                var common = new SimpleList<string>();
                path = AL.Replace(path, "\\", "/");
                // The other path's leading change element is cut off, so t:SetItemField[3]/E/A
                // becomes E/A and the two change indexes are never compared.
                path = StringHelpers.Substring(path, path.IndexOf("/") + 1);
                var ownSegments = StringHelpers.Split(fullPath, "/");
                var otherSegments = StringHelpers.Split(path, "/");
                string[] ownArray = ownSegments;
                foreach (var own in ownArray) {
                    string[] otherArray = otherSegments;
                    foreach (var other in otherArray) {
                        if (AL.EqualsIgnoreCase(own, other)) {
                            common.Add(own);
                        }
                    }
                }

                SimpleList<string> result = common;
                
                return result;
            }
        }
    }

    /// <summary>
    /// Holds one column criterion taken from a WHERE clause: the column name (read by Y, written by
    /// x), the value (j), the comparison (S) and a table (T and H).
    /// </summary>
    internal class ColumnCondition {
        private string columnName;
        private string value;
        private SqlTable table;
        private ComparisonType comparison = ComparisonType.NONE;

        public string Y() {
            string result = columnName;
            
            return result;
        }

        public void x(string s) {
            columnName = s;
        }

        public void S(ComparisonType c) {
            comparison = c;
        }

        public void j(string v) {
            value = v;
        }

        public SqlTable T() {
            SqlTable result = table;
            
            return result;
        }

        public void H(SqlTable t) {
            table = t;
        }
    }
    
    /// <summary>
    /// Has two modes, chosen by the constructor. One collects simple column criteria into a shared
    /// table. The other rewrites an IN criterion on one column into the given value list or a
    /// single equality.
    /// </summary>
    internal sealed class ColumnConditionModifier : SqlModifier {
        private string column;

        private string values;

        private int valueCount;

        private TypedHashtable<string, ColumnCondition> conditions;
        
        /// <summary>
        /// Collect mode: conditions is non-null, so Visit records criteria and leaves the tree to
        /// the base visitor.
        /// </summary>
        public ColumnConditionModifier(TypedHashtable<string, ColumnCondition> collected) {
            conditions = collected;
        }

        /// <summary>
        /// Rewrite mode: conditions stays null, and Visit replaces IN criteria on columnName using
        /// columnValues and count.
        /// </summary>
        public ColumnConditionModifier(string columnName, string columnValues, int count) {
            column = columnName;
            values = columnValues;
            valueCount = count;
        }
        
        /// <summary>
        /// Only SqlCriteria nodes are examined; every other node goes straight to the base visitor.
        /// </summary>
        protected override SqlConditionNode Visit(SqlConditionNode expression) {
            SqlConditionNode result;
            if (expression is SqlCriteria) {
                var sqlCriteria = (SqlCriteria)expression;
                var @operator = sqlCriteria.GetOperator();
                string columnName = null;
                string value = null;
                // Column compared with a single expression: the right side is evaluated and its
                // value kept as a string.
                if (sqlCriteria.GetLeft() is SqlGeneralColumn && !(sqlCriteria.GetRight() is SqlExpressionList)) {
                    columnName = ((SqlGeneralColumn)sqlCriteria.GetLeft()).GetColumnName();
                    SqlExpression right = sqlCriteria.GetRight();
                    value = right.Evaluate().GetValueAsString(null);
                } else if (sqlCriteria.GetRight() is SqlGeneralColumn && !(sqlCriteria.GetLeft() is SqlExpressionList)) {
                    columnName = ((SqlGeneralColumn)sqlCriteria.GetRight()).GetColumnName();
                    SqlExpression left = sqlCriteria.GetLeft();
                    value = left.Evaluate().GetValueAsString(null);
                } else if (sqlCriteria.GetLeft() is SqlGeneralColumn && sqlCriteria.GetRight() is SqlExpressionList) {
                    columnName = ((SqlGeneralColumn)sqlCriteria.GetLeft()).GetColumnName();
                    var listValues = new SimpleList<string>();
                    QueryHelpers.H(sqlCriteria, listValues, columnName, -1);
                    if (listValues.Size() == 1) {
                        value = listValues.Get(0);
                    }
                }

                if (conditions != null) {
                    if (columnName != null) {
                        var condition = new ColumnCondition();
                        condition.x(columnName);
                        condition.j(value);
                        condition.S(@operator);
                        // Keys are lower-cased column names, so a later criterion on the same
                        // column replaces an earlier one.
                        conditions.Put(columnName.ToLower(), condition);
                    }

                    result = base.Visit(expression);
                } else {
                    // Only an IN criterion on the target column is rewritten. With count 0 and
                    // values a'b it becomes [Id]='a''b', and with count 2 and values 'x','y' it
                    // becomes [Id] IN ('x','y'); the values are inserted as given.
                    result = ((@operator != ComparisonType.IN || !AL.EqualsIgnoreCase(columnName, column)) ? base.Visit(expression) : ((valueCount <= 0) ? SqlParser.Parse("select * from t where [" + column + "]='" + (values ?? "").Replace("'", "''") + "'").GetSelect().GetCriteria() : SqlParser.Parse("select * from t where [" + column + "] IN (" + values + ")").GetSelect().GetCriteria()));
                }
            } else {
                result = base.Visit(expression);
            }

            return result;
        }
    }

    /// <summary>
    /// K drives the flow: Fn fills fields from connection properties, Fl copies them to outputs and
    /// reads the client credentials, then grant-type checks and input pass-through run before the
    /// authorizer operation. Subclasses override Fn and Fl and call the base versions.
    /// </summary>
    internal class OAuthFlow
    {
        /// <summary>
        /// Fn fills Q, O, Y, m, t, X and F from connection properties, and Fl fills P and j.
        /// </summary>
        public string Q;

        public string P;

        public string j;

        public string F;

        public string O;

        public string Y;

        public string m;

        public string t;

        public string X;

        public string c;

        public string d;

        public string w;

        /// <summary>
        /// Runs the shared flow with the authorization URL operation as authorizer.
        /// </summary>
        public void r(OperationContext inputs, OperationItem outputs)
        {
            K(inputs, outputs, new OAuthAuthorizationUrlOperation());
        }

        /// <summary>
        /// Runs the shared flow with the access token operation as authorizer.
        /// </summary>
        public void L(OperationContext inputs, OperationItem outputs)
        {
            K(inputs, outputs, new OAuthAccessTokenOperation());
        }

        protected internal virtual void Fn(OperationContext inputs, OperationItem outputs)
        {
            IDataConnection connection = (IDataConnection)inputs.GetObject("connection");
            // Each property replaces the field only when it is non-empty, so values set earlier,
            // for example by a subclass, stay when a property is absent.
            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty("OAuthVersion")))
            {
                O = connection.GetConnectionProperty("OAuthVersion");
            }

            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty("OAuthAuthorizationUrl")))
            {
                Y = connection.GetConnectionProperty("OAuthAuthorizationUrl");
            }

            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty("OAuthAccessTokenUrl")))
            {
                m = connection.GetConnectionProperty("OAuthAccessTokenUrl");
            }

            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty("OAuthRequestTokenUrl")))
            {
                t = connection.GetConnectionProperty("OAuthRequestTokenUrl");
            }

            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty("OAuthRefreshTokenURL")))
            {
                X = connection.GetConnectionProperty("OAuthRefreshTokenURL");
            }

            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty("OAuthGrantType")))
            {
                F = connection.GetConnectionProperty("OAuthGrantType");
            }

            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty("CallbackUrl")))
            {
                Q = connection.GetConnectionProperty("CallbackUrl");
            }
        }

        protected internal virtual void Fl(OperationContext inputs, OperationItem outputs)
        {
            // The version goes out under both version and oauthversion.
            outputs.SetAttribute("version", O);
            outputs.SetAttribute("OAuthAuthorizationUrl", Y);
            outputs.SetAttribute("OAuthAccessTokenUrl", m);
            outputs.SetAttribute("callbackurl", Q);
            outputs.SetAttribute("oauthversion", O);
            OAuthClientCredentials.z((IDataConnection)inputs.GetObject("connection"), outputs, d, c, w);
            // The client id and secret are read back after OAuthClientCredentials.z has filled them into the outputs.
            P = outputs.GetAttribute("client_id");
            j = outputs.GetAttribute("client_secret");
        }

        /// <summary>
        /// Fn and Fl must run before the checks below, because the checks read the fields those
        /// methods fill.
        /// </summary>
        protected internal void K(OperationContext inputs, OperationItem outputs, IOperation authorizer)
        {
            Fn(inputs, outputs);
            Fl(inputs, outputs);
            // A granttype input overrides both the connection property and any value a subclass
            // set in Fl.
            if (!AL.IsNullOrEmpty(inputs.GetInput("granttype")))
            {
                F = inputs.GetInput("granttype");
            }

            outputs.SetAttribute("granttype", F);
            // An exact "1.0" version with no request token URL fails before the access token URL
            // is checked.
            if (!AL.IsNullOrEmpty(O) && O.Equals("1.0") && AL.IsNullOrEmpty(t))
            {
                throw OAuthErrors.Create("GetOAuthAccessToken", "The OAuthRequestTokenURL must be specified when using OAuth version 1.0.");
            }

            if (AL.IsNullOrEmpty(m))
            {
                throw OAuthErrors.Create("GetOAuthAccessToken", "The OAuthAccessTokenURL must be specified.");
            }

            // Only the exact uppercase text REFRESH redirects the access token URL output to the
            // refresh URL.
            if ("REFRESH".Equals(F) && !AL.IsNullOrEmpty(X))
            {
                outputs.SetAttribute("OAuthAccessTokenUrl", X);
            }

            // Client id and secret are required for every grant type except PASSWORD.
            if (!AL.EqualsIgnoreCase(F, "PASSWORD") && (AL.IsNullOrEmpty(P) || AL.IsNullOrEmpty(j)))
            {
                throw OAuthErrors.Create("GetOAuthAccessToken", "The OAuthClientId and OAuthClientSecret values must be specified.");
            }

            // Any authmode other than web in any casing, such as App or desktop, is published as
            // App.
            if (!AL.IsNullOrEmpty(inputs.GetInput("authmode")))
            {
                string authMode = inputs.GetInput("authmode");
                if (authMode.ToLower().Equals("web"))
                {
                    outputs.SetAttribute("authmode", "Web");
                }
                else
                {
                    outputs.SetAttribute("authmode", "App");
                }
            }

            // These inputs are copied to outputs only when non-empty.
            if (!AL.IsNullOrEmpty(inputs.GetInput("Verifier")))
            {
                outputs.SetAttribute("verifier", inputs.GetInput("Verifier"));
            }

            if (!AL.IsNullOrEmpty(inputs.GetInput("AuthToken")))
            {
                outputs.SetAttribute("AuthToken", inputs.GetInput("AuthToken"));
            }

            if (!AL.IsNullOrEmpty(inputs.GetInput("AuthSecret")))
            {
                outputs.SetAttribute("AuthSecret", inputs.GetInput("AuthSecret"));
            }

            if (!AL.IsNullOrEmpty(inputs.GetInput("CallbackUrl")))
            {
                outputs.SetAttribute("CallbackUrl", inputs.GetInput("CallbackUrl"));
            }

            if (!AL.IsNullOrEmpty(inputs.GetInput("State")))
            {
                outputs.SetAttribute("State", inputs.GetInput("State"));
            }

            // The authorizer runs last, with the fully prepared outputs.
            inputs.RunAndPublish(authorizer, outputs);
        }
    }

    /// <summary>
    /// Fills OAuth fields for Azure AD or an ADFS server. It builds endpoint URLs from tenant,
    /// endpoint version and server, and sets either a resource or a scope parameter on the token
    /// request.
    /// </summary>
    class AzureADOAuthFlow : OAuthFlow {
        /// <summary>
        /// The static fields are set by the static constructor. Y, m and O here hide the inherited
        /// fields of the same names, so the inherited ones are reached through base.Y, base.m and
        /// base.O.
        /// </summary>
        public static string D;

        public static string[] U;

        public static string[] Y;

        public static string[] n;

        public static string s;

        public static string e;

        public static string w;

        public static string m;

        public static string dkl;

        public static string O;

        /// <summary>
        /// Read from the oauthendpointversion output attribute; "2.0" picks the v2.0 templates and
        /// scope, and any other value picks the older templates and resource.
        /// </summary>
        private string endpointVersion;

        public string I = null;

        public string a = null;

        /// <summary>
        /// The tenant; it starts as common and is replaced by the Tenant connection property when
        /// that is set.
        /// </summary>
        public string V = "common";

        public string k = null;

        private bool adminConsent = false;

        /// <summary>
        /// The URLs are built here before any connection properties are read, so they use the
        /// common tenant until Fn rebuilds them.
        /// </summary>
        public AzureADOAuthFlow(string resource, OperationItem outputs) {
            endpointVersion = outputs.GetAttribute("oauthendpointversion");
            base.O = "2.0";
            SetEndpointUrls();
            K(outputs);
            if (AL.EqualsIgnoreCase(endpointVersion, "2.0")) {
                k = outputs.GetAttribute("scope");
            } else {
                a = resource;
            }
        }
        
        /// <summary>
        /// adminConsent is set before K runs, so SetEndpointUrls inside Fn picks the admin consent
        /// template for the authorization URL.
        /// </summary>
        public void Q(OperationContext inputs, OperationItem outputs) {
            adminConsent = true;
            F = "CODE";
            K(inputs, outputs, new OAuthAccessTokenOperation());
        }
        
        /// <summary>
        /// Points error parsing at error_description and error_codes in a JSON error body.
        /// </summary>
        public static void K(OperationItem outputs)
        {
            outputs.AddIndexed("errormessagepath", "/json/error_description");
            outputs.AddIndexed("errorcodepath", "/json/error_codes");
        }

        /// <summary>
        /// Reads resource, tenant and ADFS server first and rebuilds the URLs from them.
        /// </summary>
        protected internal override void Fn(OperationContext inputs, OperationItem outputs)
        {
            IDataConnection connection = (IDataConnection)inputs.GetObject("connection");
            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty("AzureADResource")))
            {
                a = connection.GetConnectionProperty("AzureADResource");
            }

            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty(dkl)))
            {
                V = connection.GetConnectionProperty(dkl);
            }

            if (!AL.IsNullOrEmpty(connection.GetConnectionProperty(s)))
            {
                I = AL.TrimSetting(connection.GetConnectionProperty(s), true);
            }

            if (!AL.IsNullOrEmpty(V))
            {
                SetEndpointUrls();
            }

            // The base method runs afterwards, so explicit authorization, access token or refresh
            // URL properties override the URLs computed above.
            base.Fn(inputs, outputs);
        }

        protected internal override void Fl(OperationContext inputs, OperationItem outputs)
        {
            // A resource takes precedence over a scope; only one of the two parameters is set
            // here.
            if (!AL.IsNullOrEmpty(a))
            {
                outputs.SetAttribute("oauthparam:resource", a);
            }
            else if (!AL.IsNullOrEmpty(k))
            {
                outputs.SetAttribute("oauthparam:scope", k);
            }

            base.Fl(inputs, outputs);
            outputs.SetAttribute("authscheme", "NONE");
            // Client credential grants get the Graph default scope on v2.0 endpoints, and they
            // fail when the tenant is still the exact value common.
            if (F != null && AL.EqualsIgnoreCase(F, "CLIENT"))
            {
                if (AL.EqualsIgnoreCase(endpointVersion, "2.0"))
                {
                    outputs.SetAttribute("oauthparam:scope", "https://graph.microsoft.com/.default");
                    outputs.SetAttribute("other_options", " ");
                }

                if (V.Equals("common"))
                {
                    throw new OperationException("500", "When the client credential grant type, the Tenant must be specified!");
                }
            }

            // No grant type, or admin consent, falls back to CODE; K can still change it
            // afterwards from a granttype input.
            if (F == null || adminConsent)
            {
                F = "CODE";
            }
        }

        /// <summary>
        /// Picks template index 0 for v1, 1 for v2.0, or 2 when an ADFS server is set. It fills
        /// authorization, access token and refresh URLs with either the server or the tenant.
        /// </summary>
        private void SetEndpointUrls()
        {
            int endpointIndex = (AL.EqualsIgnoreCase(endpointVersion, "2.0") ? 1 : 0);
            // An ADFS server wins over the tenant and the endpoint version. A value that starts
            // with neither http: nor https: in any casing gets an https scheme prepended.
            if (!AL.IsNullOrEmpty(I))
            {
                endpointIndex = 2;
                if (!I.ToLower().StartsWith("http:") && !I.ToLower().StartsWith("https:"))
                {
                    I = "https://" + I;
                }

                base.Y = AL.Format(U[endpointIndex], I);
                base.m = AL.Format(Y[endpointIndex], I);
                X = AL.Format(n[endpointIndex], I);
                return;
            }

            // Admin consent changes only the authorization URL; the token and refresh URLs still
            // come from the indexed templates.
            if (!adminConsent)
            {
                base.Y = AL.Format(U[endpointIndex], V);
            }
            else
            {
                base.Y = AL.Format(D, V);
            }

            base.m = AL.Format(Y[endpointIndex], V);
            X = AL.Format(n[endpointIndex], V);
        }
        
        /// <summary>
        /// Index 0 of U, Y and n is the v1 endpoint, index 1 the v2.0 endpoint, and index 2 the
        /// ADFS path. {0} takes the tenant or the server; the token and refresh templates are
        /// identical.
        /// </summary>
        static AzureADOAuthFlow() {
            D = "https://login.microsoftonline.com/{0}/adminconsent";
            U = new string[3]
            {
                "https://login.microsoftonline.com/{0}/oauth2/authorize",
                "https://login.microsoftonline.com/{0}/oauth2/v2.0/authorize",
                "{0}/adfs/oauth2/authorize"
            };
            Y = new string[3]
            {
                "https://login.microsoftonline.com/{0}/oauth2/token",
                "https://login.microsoftonline.com/{0}/oauth2/v2.0/token",
                "{0}/adfs/oauth2/token"
            };
            n = new string[3]
            {
                "https://login.microsoftonline.com/{0}/oauth2/token",
                "https://login.microsoftonline.com/{0}/oauth2/v2.0/token",
                "{0}/adfs/oauth2/token"
            };
            s = "ADFSServer";
            e = "ApiVersion";
            w = "IncludeNavigationProperties";
            m = "OrganizationUrl";
            dkl = "Tenant";
            O = "http://localhost:33333";
        }
    }
}
