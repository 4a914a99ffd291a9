/*
 * Builds an Exchange Web Services FindItem SOAP request from the operation inputs, sends it, and
 * publishes the parsed results. Run chooses the folder to search, preferring a parent folder id,
 * then a folder name, then all folders. It builds optional XML fragments for extra properties, a
 * restriction, and either a paging view or a calendar view, and fills them into a fixed envelope
 * template. The response must be XML and contain NoError; it is then parsed twice, once for the
 * root folder's paging attributes and once, with a fresh reader, for every item under the folder
 * path. Any failure is wrapped in WrappedOperationException, using the SOAP fault code and string
 * when the body holds a fault, and the HttpExchange is released on every path.
 */
using System;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;

namespace ceo190K  {
	internal class FindItemOperation : EwsOperationBase, IOperation {
		public void Run(OperationContext input) {
			// Context is set before anything else, because the reader built next receives it and
			// every input below is read through it.
			Context = input;
			XmlItemReader parser = new XmlItemReader(Context);
			OrderedNameMap mappings = new OrderedNameMap();
			// CreateRequest is called before Request is configured for the platform client and
			// wrapped in the HttpExchange further down.
			this.CreateRequest();

			// Declare our variables
			string traversal, baseShape = "IdOnly";
			string folderName, parentFolderId, folderIds = "";
			string serverVersion, filter = "";
			string sortOrder = "";
			string additionalProperties = "";
			string restriction = "";
			string sortOrderXml = "";
			string pagingView = "";
			string impersonation = "";
			int pageSize, limit, nextPage;
			HttpExchange request;
			string response, contentType;

			// Use the platform HTTP client
			if (AL.IsMacOS()) {
				AL.UsePlatformHttpClient(Context, null);
				Request.SetConfig("UsePlatformHTTPClient=true");
			}
			
			// Check for any options sent in the query
			traversal = K();
			folderName = Context.GetInput("foldername");
			parentFolderId = Context.GetInput("parentfolderid");
			folderIds = "";
			// Exchange_Online is sent as the Exchange2013_SP1 schema version; any other platform
			// value is passed through as the RequestServerVersion text.
			serverVersion = Context.GetInput("platform").Equals("Exchange_Online") ? "Exchange2013_SP1" : Context.GetInput("platform");
			filter = Context.GetInput("filter");
			sortOrder = Context.GetInput("sortorder");
			additionalProperties = "";
			restriction = "";
			// The sort order input is inserted as it is, into template slot {6} directly after the
			// restriction.
			sortOrderXml = AL.DefaultIfEmpty(Context.GetInput("sortorder"), "");
			pagingView = "";
			
			// ParentFolderId is more specific than FolderName, so we should prefer ParentFolderId if specified
			if (!AL.IsNullOrEmpty(parentFolderId)) {
				folderIds = this.C(parentFolderId, false, Context.GetInput("platform"));
			}
			// If ParentFolderId was not specified, we will try to use FolderName
			else if (!AL.IsNullOrEmpty(folderName)) {
				folderIds = this.C(folderName, true, Context.GetInput("platform"));
			}
			// If ParentFolderId is not specified and FolderName is not specified we will search all
			else {
				folderIds = this.C("*", true, Context.GetInput("platform"));
			}

			impersonation = this.Y(Context.GetInput("ImpersonationUser"), Context.GetInput("ImpersonationType"));
			// -1 is the fallback for page size and limit. With a non-positive value
			// BuildPagingView writes no MaxEntriesReturned, while BuildCalendarView substitutes
			// 100. The nextpage fallback of 0 starts paging at the first item.
			pageSize = AL.ParseInt(Context.GetInput("pagesize"), -1);
			limit = AL.ParseInt(Context.GetInput("limit"), -1);
			nextPage = AL.ParseInt(Context.GetInput("nextpage"), 0);
			additionalProperties = Q(Context);
			if (!AL.IsNullOrEmpty(additionalProperties)) {
				// The AdditionalProperties wrapper is added only when there are properties, so
				// slot {3} inside ItemShape stays blank otherwise.
				additionalProperties = AL.Format("        <t:AdditionalProperties>\r\n{0}        </t:AdditionalProperties>\r\n", new String[] {additionalProperties});
			}
			if (!AL.IsNullOrEmpty(filter)) {
				// The filter text goes inside m:Restriction verbatim and fills slot {5}.
				restriction = AL.Format("      <m:Restriction>{0}</m:Restriction>\r\n", new String[] {filter});
			}
			// The calendar view is used only when the folder name is "calendar" in any letter case
			// and UseCalendarView parses as true. Here the limit input, not pagesize, becomes
			// MaxEntriesReturned, and nextpage is ignored.
			if (folderName.ToLower().Equals("calendar") && AL.ParseBool(Context.GetInput("UseCalendarView"), false)) {
				pagingView = BuildCalendarView(limit, Context.GetInput("CalendarStartValue"), Context.GetInput("CalendarEndValue"));

				// Calendar Items do not allow Restriction
				restriction = "";
				// The sort order fragment is cleared as well, so the CalendarView element is the
				// only fragment left between ItemShape and ParentFolderIds.
				sortOrderXml = "";
			}
			else {
				// nextPage becomes the Offset and pageSize becomes MaxEntriesReturned; for
				// example, nextpage 50 with pagesize 25 asks for 25 items starting at index 50.
				pagingView = this.BuildPagingView(nextPage, pageSize);
			}
			
			// Build our SOAP Request XML
			request = new HttpExchange(Request);
			// Slots are {0} version, {1} traversal, {2} base shape (always IdOnly here), {3}
			// additional properties, {4} paging or calendar view, {5} restriction, {6} sort order,
			// {7} folder ids and {8} impersonation header. An empty fragment leaves no element in
			// the body.
			request.SetBody(AL.Format("<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\n               xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n               xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\"\r\n               xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\">\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{8}  </soap:Header>\r\n  <soap:Body>\r\n    <m:FindItem Traversal=\"{1}\">\r\n      <m:ItemShape>\r\n        <t:BaseShape>{2}</t:BaseShape>\r\n{3}      </m:ItemShape>\r\n{4}{5}{6}      <m:ParentFolderIds>\r\n{7}      </m:ParentFolderIds>\r\n    </m:FindItem>\r\n  </soap:Body>\r\n</soap:Envelope>", new String[] {serverVersion, traversal, baseShape, additionalProperties, pagingView, restriction, sortOrderXml, folderIds, impersonation}));

			// response starts as an empty string so the catch block can test it even when the call
			// throws before a body arrives.
			response = "";
			try {
				response = new HttpRequestRunner().m(request);
				contentType = request.ResponseContentType();
				
				// Sanity check the response to make sure it is xml
				if (contentType.ToLower().Contains("xml")) {
					parser.SetContentType(contentType);
				}
				else {
					throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[] {contentType});
				}

				// Check if the call was successful or if we encountered an error
				if (response.IndexOf("NoError") < 0) {
					String responsePath = "/Envelope/Body/FindItemResponse/ResponseMessages/FindItemResponseMessage";
					mappings.Put(responsePath + "/ResponseCode", "ResponseCode");
					mappings.Put(responsePath + "/MessageText", "MessageText");
					parser.SetPrefix("");
					parser.SetMappings(mappings, responsePath, false);
					parser.Parse(response);
					SimpleList<OperationItem> rows = parser.Items();
					throw new OperationException("ExchangeError [" + rows.Get(0).GetAttribute("ResponseCode") + "]", rows.Get(0).GetAttribute("MessageText"));
				}
				// The map is still empty at this point, because the error branch above always
				// throws, so only these three RootFolder attributes are published in this first
				// pass.
				mappings.Put("/Envelope/Body/FindItemResponse/ResponseMessages/FindItemResponseMessage/RootFolder@TotalItemsInView", "TotalItemsInView");
				mappings.Put("/Envelope/Body/FindItemResponse/ResponseMessages/FindItemResponseMessage/RootFolder@IncludesLastItemInRange", "IncludesLastItemInRange");
				mappings.Put("/Envelope/Body/FindItemResponse/ResponseMessages/FindItemResponseMessage/RootFolder@IndexedPagingOffset", "IndexedPagingOffset");
				parser.SetMappings(mappings, "/Envelope/Body/FindItemResponse/ResponseMessages/FindItemResponseMessage/RootFolder", false);
				parser.Parse(response);
				parser.Publish();

				// A new reader is used so the item pass starts without the root-folder mappings.
				// It reads all occurrences under the folder-specific path, and its prefix is that
				// same path fragment with '/' replaced by '_'.
				parser = new XmlItemReader(Context);
				parser.SetAllOccurrences(true);
				parser.SetPrefix(this.A(folderName).Replace("/", "_"));
				parser.SetMappings(null, "/Envelope/Body/FindItemResponse/ResponseMessages/FindItemResponseMessage/RootFolder" + this.A(folderName), true);
				parser.Parse(response);
				parser.Publish();
			}
			catch (System.Exception ex) {
				// The non-XML and ExchangeError exceptions thrown above also land here. They are
				// wrapped unchanged unless the body contains the literal "<s:Fault>", in which
				// case faultcode and faultstring replace them.
				if (!AL.IsNullOrEmpty(response) && (response.IndexOf("<s:Fault>") > -1)) {
					mappings.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
					mappings.Put("/Envelope/Body/Fault/faultstring", "MessageText");
					parser.SetPrefix("");
					parser.SetMappings(mappings, "/Envelope/Body/Fault", false);
					parser.Parse(response);
					SimpleList<OperationItem> rows = parser.Items();
					ex = new OperationException("ExchangeError [" + rows.Get(0).GetAttribute("ResponseCode") + "]", rows.Get(0).GetAttribute("MessageText"));
				}
				throw new WrappedOperationException(ex);
			}
			finally {
				// Release runs on success and on every failure, including when no response was
				// received.
				request.Release();
			}
		}
		
		/// <summary>
		/// Builds the CalendarView element: a non-positive maxEntries becomes 100. A missing start
		/// is parsed from the end value with AddDays(-1) applied, and a missing end is parsed from
		/// the start value with AddDays(1) applied. Both dates are written back through
		/// ServiceDateTime.ToString, and any exception during parsing becomes "Error parsing date
		/// values.".
		/// </summary>
		private String BuildCalendarView(int maxEntries, string startValue, string endValue) {
			string view = "";
			string maxEntriesAttribute = "";
			string format = "      <m:CalendarView {0}StartDate=\"{1}\" EndDate=\"{2}\" />\r\n";
			maxEntries = maxEntries > 0 ? maxEntries : 100;

			if (maxEntries > 0) {
				maxEntriesAttribute = "MaxEntriesReturned=\"" + maxEntries + "\" ";
			}
			
			// CalendarView requires both dates; derive a missing one from the other
			try {
				ServiceDateTime endDate;
				ServiceDateTime startDate;
				if (AL.IsNullOrEmpty(startValue)) {
					endDate = ServiceDateTime.Parse(endValue);
					startDate = ServiceDateTime.Parse(endValue);
					startDate.AddDays(-1);
				}
				else if (AL.IsNullOrEmpty(endValue)) {
					startDate = ServiceDateTime.Parse(startValue);
					endDate = ServiceDateTime.Parse(startValue);
					endDate.AddDays(1);
				}
				else {
					startDate = ServiceDateTime.Parse(startValue);
					endDate = ServiceDateTime.Parse(endValue);
				}

				endValue = endDate.ToString();
				startValue = startDate.ToString();
			}
			catch (System.Exception) {
				throw new OperationException("", "Error parsing date values.");
			}
			view = AL.Format(format, new String[] {maxEntriesAttribute, startValue, endValue});
			return view;
		}
		
		/// <summary>
		/// Builds an IndexedPageItemView counted from the beginning of the folder. For example,
		/// offset 0 and maxEntries -1 give `&lt;m:IndexedPageItemView Offset="0"
		/// BasePoint="Beginning"/&gt;` with no MaxEntriesReturned attribute.
		/// </summary>
		private String BuildPagingView(int offset, int maxEntries) {
			string view = "";
			string maxEntriesAttribute = "";
			string format, result;
			if (maxEntries > 0) {
				maxEntriesAttribute = "MaxEntriesReturned=\"" + maxEntries + "\" ";
			}
			
			format = "      <m:IndexedPageItemView {0}Offset=\"" + offset + "\" BasePoint=\"Beginning\"/>\r\n";
			view = AL.Format(format, new String[] {maxEntriesAttribute});
			result = view;
			return result;
		}
		
		public string Describe() {
			return B();
		}
		
		/// <summary>
		/// Returns a fixed info block that lists the accepted inputs and the itemid, itemchangekey,
		/// nextpage and wildcard outputs. It is protected internal virtual so a derived class can
		/// replace what Describe reports.
		/// </summary>
		protected internal virtual string B() {
			String info = "<mirorel:info desc='Finds the specified Items on an Exchange Instance.'>" + OperationInputInfo.SettingsInput("ews") + "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true /><input name=user           desc='The user to use for authenticating to the Exchange server.' required=false /><input name=password       desc='The password to use for authenticating to the Exchange server.' required=false /><input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' /><input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' /><input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' /><input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' /><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name=logfile      desc='Specifies a file where the request and response XML is logged.'/><input name=verbosity    desc='An integer describing the level of logging detail to use.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=traversal  \t\t        desc='Defines whether the search finds items in folders or the folders' dumpsters. This attribute is required.' default='Shallow'/><input name=select                desc='The columns to be selected.'/><input name=foldername            desc='The folder to search for items.'/><input name=platform              desc='The Exchange platform to use for the request.'/><input name=limit                 desc='The maximum number of results for the service to return per request. Default -1 means get all.' default='-1' /><input name=filter                desc='The filter to send with the request. Used to limit the results to specific conditions.'/><input name=fieldname#            desc='The names of the columns to be returned.'/><input name=fieldotherxpath#      desc='The XPath of the column for the request/response.'/><input name=fieldotherindex#      desc='The index used to distinguished IndexedFields.'/><input name=fielduri#             desc='The Exchange-specific URI for the column.'/><output name=itemid               desc='The ID of the item.' /><output name=itemchangekey        desc='The ChangeKey of the item.' /><output name=nextpage             desc='The next page token of current result page.' /><output name=*                    desc='Entities may be returned with many values.'/></mirorel:info>";
			return info;
		}
	}
}
