/*
 * Sends an Exchange Web Services GetFolder request for one folder ID and publishes the requested
 * fields as rows. Run reads its inputs from the OperationContext and builds the SOAP envelope from
 * the server version, traversal, base shape, extra properties, folder ID and impersonation header.
 * It sends the envelope through HttpRequestRunner, then checks the reply's content type and
 * response code. On success it parses the same response once per string in FindFolderOperation.b,
 * rebuilding the field mappings from the fieldname and fieldotherxpath inputs on each pass and
 * publishing after each parse. SOAP faults become ExchangeError exceptions, and the exchange is
 * released whatever the outcome.
 */
using System;
using System.Net.Sockets;

namespace ceo190K  {
	/// <summary>
	/// Runs GetFolder on a single folder ID and maps the requested fields for each folder type the
	/// response might hold.
	/// </summary>
	internal class GetFolderOperation : EwsOperationBase, IOperation {
		/// <summary>
		/// Every response XPath in this class is rooted at this path, both for the error lookup and
		/// for the per-field mappings.
		/// </summary>
		private static string ResponsePath = "/Envelope/Body/GetFolderResponse/ResponseMessages/GetFolderResponseMessage";

		public void Run(OperationContext input) {
			// The context is stored first because every Context.GetInput call below reads from it.
			Context = input;
			XmlItemReader parser = new XmlItemReader(input);
			// The error paths below reset this prefix to an empty string before they read
			// ResponseCode and MessageText.
			parser.SetPrefix("ews");
			parser.SetTrim(true);
			OrderedNameMap mappings = new OrderedNameMap();
			this.CreateRequest();

			// Declare our variables
			string traversal, baseShape = "IdOnly";
			string folderId = Context.GetInput("folderid");
			// Exchange_Online is sent as Exchange2013_SP1; any other platform value goes into
			// RequestServerVersion unchanged.
			string serverVersion = Context.GetInput("platform").Equals("Exchange_Online") ? "Exchange2013_SP1" : Context.GetInput("platform");
			string impersonation = this.Y(Context.GetInput("ImpersonationUser"), Context.GetInput("ImpersonationType"));
			string additionalProperties = Q(input);
			HttpExchange request;
			string contentType, response;

			// Use the platform HTTP client
			if (AL.IsMacOS()) {
				AL.UsePlatformHttpClient(input, null);
				// This config is set on Request before the HttpExchange is built from it, so the
				// request that is sent carries it.
				Request.SetConfig("UsePlatformHTTPClient=true");
			}
			
			// Check for any options sent in the query
			traversal = K();

			// The AdditionalProperties element is added only when Q returns text, so an empty
			// result leaves placeholder {3} blank and the shape holds just BaseShape.
			if (!AL.IsNullOrEmpty(additionalProperties)) {
				additionalProperties = AL.Format("        <t:AdditionalProperties>\r\n{0}        </t:AdditionalProperties>\r\n", new String[] {additionalProperties});
			}
			
			// Build our SOAP Request XML
			request = new HttpExchange(Request);
			// The placeholders are {0} version, {1} traversal, {2} base shape, {3} extra
			// properties, {4} the single folder ID and {5} the impersonation text, which sits
			// inside soap:Header.
			request.SetBody(AL.Format("<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\n  xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n  xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\">\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{5}  </soap:Header>\r\n  <soap:Body>\r\n    <m:GetFolder Traversal=\"{1}\" >\r\n      <m:FolderShape>\r\n        <t:BaseShape>{2}</t:BaseShape>\r\n{3}      </m:FolderShape>\r\n      <m:FolderIds>\r\n        <t:FolderId Id=\"{4}\" />\r\n      </m:FolderIds>\r\n    </m:GetFolder>\r\n  </soap:Body>\r\n</soap:Envelope>", new String[] {serverVersion, traversal, baseShape, additionalProperties, folderId, impersonation}));
			
			// The response starts empty so the catch block can tell whether any reply arrived
			// before it looks for a SOAP fault.
			response = "";
			try {
				response = new HttpRequestRunner().m(request);
				contentType = request.ResponseContentType();

				// Sanity check the response to make sure it is xml
				if (contentType.ToLower().Contains("xml")) {
					parser.SetContentType(contentType);
				}
				else {
					// The content type is checked case-insensitively, so "text/xml; charset=utf-8"
					// passes while "text/html" stops here with a 500 error before any parsing.
					throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[] {contentType});
				}

				// Check if the call was successful or if we encountered an error
				if (response.IndexOf("NoError") < 0) {
					// A reply without the text NoError anywhere in it counts as a failure, and the
					// first response message's ResponseCode and MessageText form the
					// ExchangeError.
					mappings.Put(ResponsePath + "/ResponseCode", "ResponseCode");
					mappings.Put(ResponsePath + "/MessageText", "MessageText");
					parser.SetPrefix("");
					parser.SetMappings(mappings, ResponsePath, false);
					parser.Parse(response);
					SimpleList<OperationItem> rows = parser.Items();
					throw new OperationException("ExchangeError [" + rows.Get(0).GetAttribute("ResponseCode") + "]", rows.Get(0).GetAttribute("MessageText"));
				}
				
				// Grab all of the fields for each type of folder, if present
				string[] folderTypes = FindFolderOperation.b;
				// The same field list is mapped again for each folder type, with "/Folder/" in
				// each XPath swapped for that type, because the response element is named after
				// the folder's type.
				for (int typeIndex = 0; typeIndex < folderTypes.Length; typeIndex++) {
					// Each string here replaces "/Folder/" in every field xpath, so for a type T
					// the xpath "/Folders/Folder/Name" becomes "/Folders/T/Name".
					string folderType = folderTypes[typeIndex];
					// Mappings start fresh for each type so paths from one folder type do not
					// carry over to the next pass.
					mappings = new OrderedNameMap();
					OrderedNameMap aggregateMappings = new OrderedNameMap();
					// Fields are mapped in input order, and each output name gets the "ews:"
					// prefix explicitly.
					for (int index = 0; index < Context.CountInput("fieldname"); index++) {
						string fieldName = Context.GetInputAt("fieldname", index);
						// The {key} placeholder is removed because folder fields here are not
						// indexed.
						string xpath = Context.GetInputAt("fieldotherxpath", index).Replace("{key}", "").Replace("/Folder/", "/" + folderType + "/");
						// Check to see if this is an additional Calculated column (used to accumulate data for another query, _Aggregate)
						if (fieldName.IndexOf("_Aggregate") > -1) {
							// Only the xpath loses the "_Aggregate" marker; the output name keeps
							// it, and the field stays out of the plain mappings.
							xpath = xpath.Replace("_Aggregate", "");
							aggregateMappings.Put(ResponsePath + xpath, "ews:" + fieldName);
						}
						else {
							mappings.Put(ResponsePath + xpath, "ews:" + fieldName);
						}
					}
					// The aggregate map is handed over before SetMappings and Parse, so both maps
					// apply to the same pass, and Publish runs once per folder type.
					parser.SetXmlMappings(aggregateMappings);
					parser.SetMappings(mappings, ResponsePath, false);
					parser.Parse(response);
					parser.Publish();
				}
			}
			catch (System.Exception ex) {
				// A fault is detected only by the literal "<s:Fault>" text, and only when some
				// reply was received.
				if (!AL.IsNullOrEmpty(response) && (response.IndexOf("<s:Fault>") > -1)) {
					mappings.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
					mappings.Put("/Envelope/Body/Fault/faultstring", "MessageText");
					parser.SetPrefix("");
					// Fault code and string are read from /Envelope/Body/Fault and replace the
					// caught exception.
					parser.SetMappings(mappings, "/Envelope/Body/Fault", false);
					parser.Parse(response);
					SimpleList<OperationItem> rows = parser.Items();
					ex = new OperationException("ExchangeError [" + rows.Get(0).GetAttribute("ResponseCode") + "]", rows.Get(0).GetAttribute("MessageText"));
				}
				// Every exception leaving Run, whether rebuilt from a fault or not, is wrapped in
				// WrappedOperationException.
				throw new WrappedOperationException(ex);
			}
			finally {
				// Release runs on success, on the early error throws and after a fault alike.
				request.Release();
			}
		}
		
		public string Describe() {
			// The description is the markup returned by p.
			return p();
		}
		
		protected internal virtual string p() {
			// The markup starts with the shared "ews" settings from
			// OperationInputInfo.SettingsInput, then lists each accepted input and the outputs,
			// including a wildcard output for returned values.
			String info = "<mirorel:info desc='Gets the specified Folder on an Exchange Instance.'>" + OperationInputInfo.SettingsInput("ews") + "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true /><input name=user           desc='The user to use for authenticating to the Exchange server.' required=false /><input name=password       desc='The password to use for authenticating to the Exchange server.' required=false /><input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' /><input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' /><input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' /><input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' /><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name=logfile      desc='Specifies a file where the request and response XML is logged.'/><input name=verbosity    desc='An integer describing the level of logging detail to use.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=traversal  \t\t        desc='Defines whether the search finds items in folders or the folders' dumpsters. This attribute is required.' default='Shallow'/><input name=select                desc='The columns to be selected.'/><input name=folderid              desc='The folder to search for items.'/><input name=platform              desc='The Exchange platform to use for the request.'/><input name=fieldotherxpath#      desc='The XPath of the column for the request/response.'/><output name=folderchangekey      desc='The ChangeKey of the Folder.' /><output name=*                    desc='Entities may be returned with many values.'/></mirorel:info>";
			return info;
		}
	}
}
