/*
 * Three operations build Exchange SOAP requests for creating a folder, creating an item and
 * deleting a folder, send them, and turn the XML reply into published output or an exception. Each
 * Run stores its OperationContext in the shared Context field first, because CreateRequest and the
 * XML builders read from it. It then fills a numbered format template, wraps Request in an
 * HttpExchange, and takes the reply text from HttpRequestRunner. Through an OrderedNameMap handed
 * to an XmlItemReader, the reply maps either to a thrown error or to published items. Failures
 * inside the send-and-parse block are rethrown as WrappedOperationException, and the exchange is
 * released in a finally block.
 */
using System;

namespace ceo190K {
	internal class CreateFolderOperation : EwsOperationBase, IOperation {
		public void Run( OperationContext input ) {
			Context = input;
			XmlItemReader output = new XmlItemReader( Context );
			OrderedNameMap mappings = new OrderedNameMap();
			// CreateRequest has to run before the platform check below, which configures Request,
			// and before HttpExchange wraps Request. Calling them in any other order would touch a
			// Request that has not been set up yet.
			this.CreateRequest();
			string folderName, parentFolderName, parentFolderId, parentFolderXml, serverVersion;
			HttpExchange request;
			string response, contentType;
			SimpleList < OperationItem > records;
			string folderIdPath;
			// The flag is inverted, so the block below runs only when AL.IsMacOS() returns true.
			// That block turns on the platform HTTP client setting for both the context and
			// Request.
			bool flag = !AL.IsMacOS();
			if ( !flag ) {
				AL.UsePlatformHttpClient( Context, null );
				Request.SetConfig( "UsePlatformHTTPClient=true" );
			}
			folderName = Context.GetInput( "foldername" );
			parentFolderName = Context.GetInput( "parentfoldername" );
			parentFolderId = Context.GetInput( "parentfolderid" );
			parentFolderXml = "";
			// An id takes precedence over a name. When parentfolderid is present, parentfoldername
			// is never read for the request. Either value goes through this.C together with the
			// platform input, and the flag passed along with it differs between the two cases.
			flag = AL.IsNullOrEmpty( parentFolderId );
			if ( !flag ) {
				parentFolderXml = this.C( parentFolderId, false, Context.GetInput( "platform" ) );
			} else {
				flag = AL.IsNullOrEmpty( parentFolderName );
				if ( !flag ) {
					// Only the name is lowercased before being passed on, so "Inbox" and "inbox"
					// produce the same parent XML here.
					parentFolderXml = this.C( parentFolderName.ToLower(), true, Context.GetInput( "platform" ) );
				} else {
					// This throw happens before the try block. The caller therefore gets a plain
					// OperationException rather than a WrappedOperationException, and no
					// HttpExchange exists yet that would need releasing.
					throw new OperationException( "ExchangeError", "ParentFolderName must be specified to create a new folder." );
				}
			}
			// The platform input is used as the RequestServerVersion text. For example,
			// "Exchange_Online" becomes "Exchange2013_SP1", while any other value such as
			// "Exchange2010" is passed through unchanged.
			serverVersion = Context.GetInput( "platform" ).Equals( "Exchange_Online" ) ? "Exchange2013_SP1" : Context.GetInput( "platform" );
			// The two-argument Y builds the text that fills placeholder {4} inside soap:Header,
			// ahead of the header's closing tag.
			string impersonationHeader = this.Y( Context.GetInput( "ImpersonationUser" ), Context.GetInput( "ImpersonationType" ) );
			string foldersXml = BuildFolderXml( folderName );
			request = new HttpExchange( Request );
			// Placeholders: {0} is the server version, {1} holds attributes on the CreateFolder
			// element, {2} is the parent folder XML, {3} is the folder XML, and {4} is the extra
			// header text. The CRLF line breaks and indentation are part of the sent body.
			string template = "<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"\r\n               xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"\r\n               xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\n               xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n               xmlns=\"http://schemas.microsoft.com/exchange/services/2006/messages\">\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{4}  </soap:Header>\r\n  <soap:Body>\r\n    <CreateFolder {1} >\r\n      <ParentFolderId>\r\n{2}      </ParentFolderId>\r\n      <Folders>\r\n        {3}\r\n      </Folders>\r\n    </CreateFolder>\r\n  </soap:Body>\r\n</soap:Envelope>";
			// The array order has to match the placeholder numbers. The empty string at {1} leaves
			// CreateFolder with no attributes beyond the whitespace around them.
			string[] values = new string[ 5 ] {
				serverVersion,
				"",
				parentFolderXml,
				foldersXml,
				impersonationHeader
			};
			request.SetBody( AL.Format( template, values ) );
			response = "";
			try {
				try {
					// The reply is stored in response before any check runs, so the catch block
					// can look for a SOAP fault in it. If this call itself throws, response stays
					// "" and the fault branch is skipped.
					response = new HttpRequestRunner().m( request );
					contentType = request.ResponseContentType();
					// The content-type test is a lowercase substring match. For example,
					// "text/xml; charset=utf-8" passes. A value such as "text/html" raises an
					// error with code "500", which the catch below then wraps.
					flag = !contentType.ToLower().Contains( "xml" );
					if ( !flag ) {
						output.SetContentType( contentType );
					} else {
						string code = "500";
						string message = "Invalid XML markup. Expected xml, but instead found [{0}].";
						object[] arguments = new object[ 1 ] {
							contentType
						};
						throw OperationErrors.Create( code, message, arguments );
					}
					// The reply counts as successful if "NoError" appears anywhere in its text.
					// The string is not looked up at a particular element.
					flag = response.IndexOf( "NoError" ) >= 0;
					if ( !flag ) {
						// On failure, ResponseCode and MessageText are read from the first
						// CreateFolderResponseMessage. The thrown message then looks like
						// "ExchangeError [ErrorFolderExists]", with the server text as its detail.
						// The catch below turns it into a WrappedOperationException.
						mappings.Put( "/Envelope/Body/CreateFolderResponse/ResponseMessages/CreateFolderResponseMessage/ResponseCode", "ResponseCode" );
						mappings.Put( "/Envelope/Body/CreateFolderResponse/ResponseMessages/CreateFolderResponseMessage/MessageText", "MessageText" );
						output.SetPrefix( "" );
						output.SetMappings( mappings, "/Envelope/Body/CreateFolderResponse/ResponseMessages/CreateFolderResponseMessage", false );
						output.Parse( response );
						records = output.Items();
						throw new OperationException( "ExchangeError [" + records.Get( 0 ).GetAttribute( "ResponseCode" ) + "]", records.Get( 0 ).GetAttribute( "MessageText" ) );
					}
					// Filling {0} with "Folder" gives .../Folders/Folder/FolderId. Its Id and
					// ChangeKey attributes are then published under the names FolderId and
					// ChangeKey.
					string pathTemplate = "/Envelope/Body/CreateFolderResponse/ResponseMessages/CreateFolderResponseMessage/Folders/{0}/FolderId";
					values = new string[ 1 ] {
						"Folder"
					};
					folderIdPath = AL.Format( pathTemplate, values );
					// The "@" suffix selects an attribute of the element at that path rather than
					// a child element.
					mappings.Put( folderIdPath + "@Id", "FolderId" );
					mappings.Put( folderIdPath + "@ChangeKey", "ChangeKey" );
					output.SetMappings( mappings, folderIdPath, false );
					output.Parse( response );
					output.Publish();
				} catch ( System.Exception error ) {
					// This path is taken when anything in the try block fails, including the
					// errors thrown above. If the response text contains a SOAP fault, the fault
					// code and fault string replace the original exception. Either way the error
					// is wrapped in WrappedOperationException.
					flag = AL.IsNullOrEmpty( response ) || !( response.IndexOf( "<s:Fault>" ) > -1 );
					// mappings is the same map that was filled before the failure, so the fault
					// paths are added to whatever entries it already holds. Only the literal tag
					// "<s:Fault>" triggers this branch.
					if ( !flag ) {
						mappings.Put( "/Envelope/Body/Fault/faultcode", "ResponseCode" );
						mappings.Put( "/Envelope/Body/Fault/faultstring", "MessageText" );
						output.SetPrefix( "" );
						output.SetMappings( mappings, "/Envelope/Body/Fault", false );
						output.Parse( response );
						records = output.Items();
						error = new OperationException( "ExchangeError [" + records.Get( 0 ).GetAttribute( "ResponseCode" ) + "]", records.Get( 0 ).GetAttribute( "MessageText" ) );
					}
					throw new WrappedOperationException( error );
				}
			} finally {
				// Release runs after a successful publish and also after the wrapped exception has
				// been thrown.
				request.Release();
			}
		}

		/// <summary>
		/// Turns the indexed field inputs into XML text that Run places inside the Folders element
		/// of the envelope. Index i of fieldname, fieldotherxpath, fieldotherindex and fieldvalue
		/// together describe one field, and each field adds one value, and possibly one Key
		/// attribute, to the builder.
		/// </summary>
		private string BuildFolderXml( string folderName ) {
			XmlPathBuilder xml = new XmlPathBuilder();
			xml.WriteDeclaration( false );
			string basePath = this.N( folderName );
			// The loop bound comes from the fieldname count. The other three inputs are read at
			// the same index, so they are expected to line up with fieldname.
			for ( int index = 0; index < Context.CountInput( "fieldname" ); index++ ) {
				string fieldName = Context.GetInputAt( "fieldname", index ).Replace( "_Aggregate", "" );
				string otherXPath = Context.GetInputAt( "fieldotherxpath", index );
				string otherIndex = Context.GetInputAt( "fieldotherindex", index );
				// This is a substring test against the joined text. For example, "Recurrence_Type"
				// and "Recurrence_Duration" are both skipped and never written.
				bool flag = "Recurrence_Type,Recurrence_Duration".IndexOf( fieldName ) >= 0;
				if ( !flag ) {
					string path = basePath;
					flag = fieldName.IndexOf( "_Aggregate" ) >= 0;
					if ( !flag ) {
						path = path + "/" + fieldName;
					}
					flag = AL.IsNullOrEmpty( otherXPath );
					if ( !flag ) {
						// A non-empty fieldotherxpath replaces the whole path. The path then comes
						// from this.u, built from basePath, the custom XPath and fieldotherindex,
						// and fieldName no longer matters.
						path = this.u( basePath, otherXPath, otherIndex );
					}
					flag = !StringHelpers.Substring( path, 0, path.Length - 1 ).Equals( "/" );
					if ( !flag ) {
						path = StringHelpers.Substring( path, 0, path.Length - 1 );
					}
					// Every segment gets the "t:" types prefix. For example, "Folder/DisplayName"
					// becomes "t:Folder/t:DisplayName".
					path = this.PrefixPath( "t", basePath, path );
					// The {rec_type} and {rec_dur} markers in a path are replaced with the text
					// from Y() and Q(). A path without these markers passes through unchanged.
					flag = path.IndexOf( "{rec_type}" ) <= -1;
					if ( !flag ) {
						path = path.Replace( "{rec_type}", this.Y() );
					}
					flag = path.IndexOf( "{rec_dur}" ) <= -1;
					if ( !flag ) {
						path = path.Replace( "{rec_dur}", Q() );
					}
					// The value is written at the path with {key} removed. For example,
					// "t:A/t:B{key}" becomes "t:A/t:B".
					xml.Set( path.Replace( "{key}", "" ), Context.GetInputAt( "fieldvalue", index ) );
					// With a non-empty fieldotherindex, a Key attribute is also written. For
					// example, path "t:A/t:B{key}" with index "X" sets "t:A/t:B@Key" to "X". When
					// the path has no {key} marker, the attribute goes on the full path instead.
					flag = AL.IsNullOrEmpty( otherIndex );
					if ( !flag ) {
						flag = path.IndexOf( "{key}" ) <= -1;
						if ( !flag ) {
							xml.Set( StringHelpers.Substring( path, 0, path.IndexOf( "{key}" ) ) + "@Key", otherIndex );
						} else {
							xml.Set( path + "@Key", otherIndex );
						}
					}
				}
			}
			return xml.ToString();
		}

		/// <summary>
		/// basePath is not read. The prefix and a colon are placed before the first segment and
		/// after every slash. For example, prefix "t" with "/a/b" gives "t:/t:a/t:b".
		/// </summary>
		private string PrefixPath( string prefix, string basePath, string path ) {
			return prefix + ":" + path.Replace( "/", "/" + prefix + ":" );
		}

		/// <summary>
		/// Returns the metadata text from GetInfo. Subclasses can change that text because GetInfo
		/// is virtual.
		/// </summary>
		public string Describe() {
			return this.GetInfo();
		}

		/// <summary>
		/// The text is fixed markup around the result of OperationInputInfo.SettingsInput("ews").
		/// It lists the accepted inputs and the declared outputs, and it is returned exactly as
		/// built.
		/// </summary>
		protected internal virtual string GetInfo() {
			string info = "<mirorel:info desc='Finds the specified Items on an Exchange Instance.'>" + OperationInputInfo.SettingsInput( "ews" ) + "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true /><input name=user           desc='The user to use for authenticating to the Exchange server.' required=false /><input name=password       desc='The password to use for authenticating to the Exchange server.' required=false /><input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' /><input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' /><input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' /><input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' /><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name=logfile      desc='Specifies a file where the request and response XML is logged.'/><input name=verbosity    desc='An integer describing the level of logging detail to use.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=foldername          desc='The folder to insert the item(s) into.'/><input name=fieldname#          desc='The name of the field(s) being inserted.'/><input name=fieldotherxpath#    desc='The XPath for the field(s), specific to the request/response.'/><input name=fieldvalue#         desc='The value of the field(s) being inserted.' /><output name=itemid             desc='The ID of the item.' /><output name=itemchangekey      desc='The ChangeKey of the item.' /><output name=*                    desc='Entities may be returned with many values.'/></mirorel:info>";
			return info;
		}

		public CreateFolderOperation() {
		}
	}

	/// <summary>
	/// Creates one item in a folder. It follows the same send, check and publish path as
	/// CreateFolderOperation, adds calendar time-zone and attribute handling, and numbers repeated
	/// field paths when building the item XML.
	/// </summary>
	internal class CreateItemOperation : EwsOperationBase, IOperation {
		public void Run( OperationContext input ) {
			Context = input;
			XmlItemReader output = new XmlItemReader( Context );
			OrderedNameMap mappings = new OrderedNameMap();
			this.CreateRequest();
			string folderName, folderId, folderXml, serverVersion;
			HttpExchange request;
			string response, contentType, itemIdPath;
			SimpleList < OperationItem > records;
			bool flag = !AL.IsMacOS();
			if ( !flag ) {
				AL.UsePlatformHttpClient( Context, null );
				Request.SetConfig( "UsePlatformHTTPClient=true" );
			}
			folderName = Context.GetInput( "foldername" );
			folderId = Context.GetInput( "folderid" );
			// A non-empty folderid is sent as a t:FolderId element. Otherwise foldername is used
			// as the Id of a t:DistinguishedFolderId, for example "inbox".
			if ( !AL.IsNullOrEmpty( folderId ) ) {
				string idTemplate = "<t:FolderId Id=\"{0}\"/>";
				string[] idValues = new string[ 1 ] {
					folderId
				};
				folderXml = AL.Format( idTemplate, idValues );
			} else {
				string distinguishedTemplate = "<t:DistinguishedFolderId Id=\"{0}\"/>";
				string[] idValues = new string[ 1 ] {
					folderName
				};
				folderXml = AL.Format( distinguishedTemplate, idValues );
			}
			serverVersion = Context.GetInput( "platform" ).Equals( "Exchange_Online" ) ? "Exchange2013_SP1" : Context.GetInput( "platform" );
			string impersonationHeader = this.Y( Context.GetInput( "ImpersonationUser" ), Context.GetInput( "ImpersonationType" ) );
			string sendInvitations = Context.GetInput( "sendmeetinginvitations" );
			string timeZoneHeader = "";
			// Only the Calendar folder, matched without regard to case, gets a TimeZoneContext
			// header. The header carries the standard-time name of the machine's local zone from
			// System.TimeZone.CurrentTimeZone, so the server receives the local machine's setting.
			flag = !AL.EqualsIgnoreCase( folderName, "Calendar" );
			if ( !flag ) {
				string timeZoneName = System.TimeZone.CurrentTimeZone.StandardName;
				timeZoneHeader = string.Concat(
					"    <t:TimeZoneContext>\n      <t:TimeZoneDefinition Id=\"",
					timeZoneName,
					"\">\n       </t:TimeZoneDefinition>\n    </t:TimeZoneContext>\n"
				);
			}
			// D receives the context and folder name only for Calendar or Tasks, matched without
			// regard to case. It runs before BuildItemXml reads the field inputs.
			flag = !AL.EqualsIgnoreCase( folderName, "Calendar" ) && !AL.EqualsIgnoreCase( folderName, "Tasks" );
			if ( !flag ) {
				D( Context, folderName );
			}
			string itemsXml = BuildItemXml( folderName );
			request = new HttpExchange( Request );
			// In this template, {4} (impersonation) and {5} (time zone) are placed one after the
			// other inside soap:Header. {1} takes the attribute text from GetItemAttributes, and
			// {2} is the folder element inside SavedItemFolderId.
			request.SetBody(
				AL.Format(
					"<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"\r\n               xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"\r\n               xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\n               xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n               xmlns=\"http://schemas.microsoft.com/exchange/services/2006/messages\">\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{4}{5}  </soap:Header>\r\n  <soap:Body>\r\n    <CreateItem {1} >\r\n      <SavedItemFolderId>\r\n        {2}\r\n      </SavedItemFolderId>\r\n      <Items>\r\n        {3}\r\n      </Items>\r\n    </CreateItem>\r\n  </soap:Body>\r\n</soap:Envelope>",
					new string[ 6 ] {
						serverVersion,
						this.GetItemAttributes( folderName, sendInvitations ),
						folderXml,
						itemsXml,
						impersonationHeader,
						timeZoneHeader
					}
				)
			);
			response = "";
			try {
				try {
					// As in CreateFolderOperation, response is assigned first so that the fault
					// branch of the catch can parse it.
					response = new HttpRequestRunner().m( request );
					contentType = request.ResponseContentType();
					flag = !contentType.ToLower().Contains( "xml" );
					if ( !flag ) {
						output.SetContentType( contentType );
					} else {
						string code = "500";
						string message = "Invalid XML markup. Expected xml, but instead found [{0}].";
						object[] arguments = new object[ 1 ] {
							contentType
						};
						throw OperationErrors.Create( code, message, arguments );
					}
					// Any occurrence of "NoError" in the reply text counts as success. Without it,
					// the first CreateItemResponseMessage supplies the code and text for the
					// thrown error.
					flag = response.IndexOf( "NoError" ) >= 0;
					if ( !flag ) {
						mappings.Put( "/Envelope/Body/CreateItemResponse/ResponseMessages/CreateItemResponseMessage/ResponseCode", "ResponseCode" );
						mappings.Put( "/Envelope/Body/CreateItemResponse/ResponseMessages/CreateItemResponseMessage/MessageText", "MessageText" );
						output.SetPrefix( "" );
						output.SetMappings( mappings, "/Envelope/Body/CreateItemResponse/ResponseMessages/CreateItemResponseMessage", false );
						output.Parse( response );
						records = output.Items();
						throw new OperationException( "ExchangeError [" + records.Get( 0 ).GetAttribute( "ResponseCode" ) + "]", records.Get( 0 ).GetAttribute( "MessageText" ) );
					}
					// The element between Items and ItemId is taken from N(folderName), the same
					// value BuildItemXml uses as its base path, so the published ItemId and
					// ChangeKey come from that element.
					string pathTemplate = "/Envelope/Body/CreateItemResponse/ResponseMessages/CreateItemResponseMessage/Items/{0}/ItemId";
					string[] pathValues = new string[ 1 ] {
						this.N( folderName )
					};
					itemIdPath = AL.Format( pathTemplate, pathValues );
					mappings.Put( itemIdPath + "@Id", "ItemId" );
					mappings.Put( itemIdPath + "@ChangeKey", "ChangeKey" );
					output.SetMappings( mappings, itemIdPath, false );
					output.Parse( response );
					output.Publish();
				} catch ( System.Exception error ) {
					// Only the literal "<s:Fault>" tag leads to fault parsing. For any other
					// reply, the original exception, including the "ExchangeError" thrown above,
					// is what gets wrapped.
					flag = AL.IsNullOrEmpty( response ) || !( response.IndexOf( "<s:Fault>" ) > -1 );
					if ( !flag ) {
						mappings.Put( "/Envelope/Body/Fault/faultcode", "ResponseCode" );
						mappings.Put( "/Envelope/Body/Fault/faultstring", "MessageText" );
						output.SetPrefix( "" );
						output.SetMappings( mappings, "/Envelope/Body/Fault", false );
						output.Parse( response );
						records = output.Items();
						error = new OperationException( "ExchangeError [" + records.Get( 0 ).GetAttribute( "ResponseCode" ) + "]", records.Get( 0 ).GetAttribute( "MessageText" ) );
					}
					throw new WrappedOperationException( error );
				}
			} finally {
				request.Release();
			}
		}

		/// <summary>
		/// Same field loop as BuildFolderXml, with one difference: paths already written are
		/// recorded so that repeated fields become numbered siblings instead of overwriting each
		/// other.
		/// </summary>
		private string BuildItemXml( string folderName ) {
			XmlPathBuilder xml = new XmlPathBuilder();
			// Holds every value path and every @Key path written so far. Both the duplicate check
			// and CountOccurrences read it.
			SimpleList < string > usedPaths = new SimpleList < string >();
			xml.WriteDeclaration( false );
			string basePath = this.N( folderName );
			for ( int index = 0; index < Context.CountInput( "fieldname" ); index++ ) {
				string fieldName = Context.GetInputAt( "fieldname", index ).Replace( "_Aggregate", "" );
				string otherXPath = Context.GetInputAt( "fieldotherxpath", index );
				string otherIndex = Context.GetInputAt( "fieldotherindex", index );
				bool flag = "Recurrence_Type,Recurrence_Duration".IndexOf( fieldName ) >= 0;
				if ( !flag ) {
					string path = basePath;
					flag = fieldName.IndexOf( "_Aggregate" ) >= 0;
					if ( !flag ) {
						path = path + "/" + fieldName;
					}
					flag = AL.IsNullOrEmpty( otherXPath );
					if ( !flag ) {
						path = this.u( basePath, otherXPath, otherIndex );
					}
					flag = !StringHelpers.Substring( path, 0, path.Length - 1 ).Equals( "/" );
					if ( !flag ) {
						path = StringHelpers.Substring( path, 0, path.Length - 1 );
					}
					path = this.PrefixPath( "t", basePath, path );
					flag = path.IndexOf( "{rec_type}" ) <= -1;
					if ( !flag ) {
						path = path.Replace( "{rec_type}", this.Y() );
					}
					flag = path.IndexOf( "{rec_dur}" ) <= -1;
					if ( !flag ) {
						path = path.Replace( "{rec_dur}", Q() );
					}
					// The duplicate test uses the path with {key} replaced by fieldotherindex.
					// Entries are stored with {key} left in place, so a match is found for paths
					// that have no marker. For example, three fields at "t:A/t:B" are written as
					// "t:A/t:B", "t:A/t:B[1]" and "t:A/t:B[2]".
					flag = usedPaths.IndexOf( path.Replace( "{key}", otherIndex ) ) <= -1;
					if ( !flag ) {
						object[] parts = new object[ 4 ] {
							path,
							"[",
							CountOccurrences( usedPaths, path.Replace( "{key}", otherIndex ) ),
							"]"
						};
						path = string.Concat( parts );
					}
					xml.Set( path.Replace( "{key}", "" ), Context.GetInputAt( "fieldvalue", index ) );
					// The path is stored with any "[n]" suffix added above. Later counts strip
					// that suffix again.
					usedPaths.Add( path );
					flag = AL.IsNullOrEmpty( otherIndex );
					if ( !flag ) {
						// A Key attribute is written at most once per element. It goes on the part
						// before {key} when the marker is present, or on the full path when it is
						// not. If the matching "@Key" entry is already in usedPaths, nothing more
						// is written.
						flag = path.IndexOf( "{key}" ) <= -1 || !( usedPaths.IndexOf( StringHelpers.Substring( path, 0, path.IndexOf( "{key}" ) ) + "@Key" ) < 0 );
						if ( !flag ) {
							xml.Set( StringHelpers.Substring( path, 0, path.IndexOf( "{key}" ) ) + "@Key", otherIndex );
							usedPaths.Add( StringHelpers.Substring( path, 0, path.IndexOf( "{key}" ) ) + "@Key" );
						} else {
							flag = path.IndexOf( "{key}" ) >= 0 || !( usedPaths.IndexOf( path + "@Key" ) < 0 );
							if ( !flag ) {
								xml.Set( path + "@Key", otherIndex );
								usedPaths.Add( path + "@Key" );
							}
						}
					}
				}
			}
			return xml.ToString();
		}

		private string PrefixPath( string prefix, string basePath, string path ) {
			return prefix + ":" + path.Replace( "/", "/" + prefix + ":" );
		}

		private int CountOccurrences( SimpleList < string > paths, string path ) {
			int count = 0;
			for ( int index = 0; index < paths.Size(); index++ ) {
				string entry = paths.Get( index );
				bool flag = entry.IndexOf( "[" ) <= -1;
				if ( !flag ) {
					entry = StringHelpers.Substring( entry, 0, entry.IndexOf( "[" ) );
				}
				flag = !entry.Equals( path );
				if ( !flag ) {
					count++;
				}
			}
			return count;
		}

		/// <summary>
		/// Chooses the attribute text for the CreateItem element, comparing exactly against
		/// lowercase names. "calendar" gives SendMeetingInvitations with sendmeetinginvitations, or
		/// SendToNone when that input is empty. "contacts" and "tasks" give nothing. Any other name
		/// gives MessageDisposition="SaveOnly". The returned text starts with a space.
		/// </summary>
		private string GetItemAttributes( string folderName, string sendInvitations ) {
			string result;
			bool flag = !folderName.Equals( "calendar" );
			if ( !flag ) {
				flag = !AL.IsNullOrEmpty( sendInvitations );
				if ( !flag ) {
					sendInvitations = "SendToNone";
				}
				result = " SendMeetingInvitations=\"" + sendInvitations + "\"";
			} else {
				flag = !folderName.Equals( "contacts" ) && !folderName.Equals( "tasks" );
				if ( !flag ) {
					result = "";
				} else {
					result = " MessageDisposition=\"SaveOnly\"";
				}
			}
			return result;
		}

		public string Describe() {
			return GetInfo();
		}

		protected internal virtual string GetInfo() {
			string info = "<mirorel:info desc='Finds the specified Items on an Exchange Instance.'>" + OperationInputInfo.SettingsInput( "ews" ) + "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true /><input name=user           desc='The user to use for authenticating to the Exchange server.' required=false /><input name=password       desc='The password to use for authenticating to the Exchange server.' required=false /><input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' /><input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' /><input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' /><input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' /><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name=logfile      desc='Specifies a file where the request and response XML is logged.'/><input name=verbosity    desc='An integer describing the level of logging detail to use.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=foldername          desc='The folder to insert the item(s) into.'/><input name=fieldname#          desc='The name of the field(s) being inserted.'/><input name=fieldotherxpath#    desc='The XPath for the field(s), specific to the request/response.'/><input name=fieldvalue#         desc='The value of the field(s) being inserted.' /><output name=itemid             desc='The ID of the item.' /><output name=itemchangekey      desc='The ChangeKey of the item.' /><output name=*                    desc='Entities may be returned with many values.'/></mirorel:info>";
			return info;
		}

		public CreateItemOperation() {
		}
	}

	/// <summary>
	/// Deletes one folder by id. The folder name is only checked against a fixed list of folder
	/// names, and the reply's response class and code are published.
	/// </summary>
	internal class DeleteFolderOperation : EwsOperationBase, IOperation {
		public void Run( OperationContext input ) {
			Context = input;
			XmlItemReader output = new XmlItemReader( input );
			// The "ews" prefix applies to the published success output. Both error branches set
			// the prefix to "" before they parse.
			output.SetPrefix( "ews" );
			OrderedNameMap mappings = new OrderedNameMap();
			this.CreateRequest();
			string deleteType, folderName, folderId, serverVersion, contentType;
			HttpExchange request;
			string response;
			SimpleList < OperationItem > records;
			bool flag = !AL.IsMacOS();
			if ( !flag ) {
				AL.UsePlatformHttpClient( input, null );
				Request.SetConfig( "UsePlatformHTTPClient=true" );
			}
			// When deletetype is empty, HardDelete is used, which matches the default declared in
			// GetInfo.
			deleteType = AL.DefaultIfEmpty( Context.GetInput( "deletetype" ), "HardDelete" );
			folderName = Context.GetInput( "foldername" );
			folderId = Context.GetInput( "folderid" );
			serverVersion = Context.GetInput( "platform" ).Equals( "Exchange_Online" ) ? "Exchange2013_SP1" : Context.GetInput( "platform" );
			string impersonationHeader = this.Y( Context.GetInput( "ImpersonationUser" ), Context.GetInput( "ImpersonationType" ) );
			// foldername is lowercased and looked up with Contains in the joined list, so the
			// match is on a substring. For example, "Inbox" becomes "inbox" and passes. This check
			// reads foldername, so it must be supplied even though only folderid goes into the
			// request.
			flag = "calendar,contacts,deleteditems,drafts,inbox,journal,notes,outbox,sentitems,tasks,msgfolderroot,root,junkemail,searchfolders,voicemail,recoverableitemsroot,recoverableitemsdeletions,recoverableitemsversions,recoverableitemspurges,archiveroot,archivemsgfolderroot,archivedeleteditems,archiveinbox,archiverecoverableitemsroot,archiverecoverableitemsdeletions,archiverecoverableitemsversions,archiverecoverableitemspurges,syncissues,conflicts,localfailures,serverfailures,recipientcache,quickcontacts,conversationhistory,todosearch,mycontacts,directory,imcontactlist,peopleconnect,favorites,publicfoldersroot,adminauditlogs".Contains( folderName.ToLower() );
			if ( !flag ) {
				// This error is raised before the try block and before any exchange is created.
				// Nothing is sent, and nothing needs releasing.
				throw new WrappedOperationException( "The table name [" + folderName + "] is not a valid table name." );
			}
			request = new HttpExchange( Request );
			// Unlike the other two envelopes, this one has its own XML declaration and uses the m:
			// prefix for message elements. {1} is the delete type, {2} the folder id, and {3} the
			// header text from Y.
			request.SetBody(
				AL.Format(
					"<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"               xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"               xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\">  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{3}  </soap:Header>\r\n  <soap:Body>    <m:DeleteFolder DeleteType=\"{1}\" >      <m:FolderIds>        <t:FolderId Id=\"{2}\"/>      </m:FolderIds>    </m:DeleteFolder>  </soap:Body></soap:Envelope>",
					new string[ 4 ] {
						serverVersion,
						deleteType,
						folderId,
						impersonationHeader
					}
				)
			);
			response = "";
			try {
				try {
					response = new HttpRequestRunner().m( request );
					contentType = request.ResponseContentType();
					flag = !contentType.ToLower().Contains( "xml" );
					if ( !flag ) {
						output.SetContentType( contentType );
					} else {
						string code = "500";
						string message = "Invalid XML markup. Expected xml, but instead found [{0}].";
						object[] arguments = new object[ 1 ] {
							contentType
						};
						throw OperationErrors.Create( code, message, arguments );
					}
					// When "NoError" is missing, code and text are read from the
					// DeleteFolderResponseMessage element and thrown as an "ExchangeError [code]"
					// message. The catch below wraps it.
					flag = response.IndexOf( "NoError" ) >= 0;
					if ( !flag ) {
						mappings.Put( "/Envelope/Body/DeleteFolderResponse/ResponseMessages/DeleteFolderResponseMessage/ResponseCode", "ResponseCode" );
						mappings.Put( "/Envelope/Body/DeleteFolderResponse/ResponseMessages/DeleteFolderResponseMessage/MessageText", "MessageText" );
						output.SetPrefix( "" );
						output.SetMappings( mappings, "/Envelope/Body/DeleteFolderResponse/ResponseMessages/DeleteFolderResponseMessage", false );
						output.Parse( response );
						records = output.Items();
						throw new OperationException( "ExchangeError [" + records.Get( 0 ).GetAttribute( "ResponseCode" ) + "]", records.Get( 0 ).GetAttribute( "MessageText" ) );
					}
					// On success, the ResponseClass and ResponseCode attributes of the response
					// message are mapped and published. This uses the attribute form, while the
					// error branch above reads ResponseCode as a child element.
					mappings.Put( "/Envelope/Body/DeleteFolderResponse/ResponseMessages/DeleteFolderResponseMessage@ResponseClass", "ResponseClass" );
					mappings.Put( "/Envelope/Body/DeleteFolderResponse/ResponseMessages/DeleteFolderResponseMessage@ResponseCode", "ResponseCode" );
					output.SetMappings( mappings, "/Envelope/Body/DeleteFolderResponse/ResponseMessages/DeleteFolderResponseMessage", false );
					output.Parse( response );
					output.Publish();
				} catch ( System.Exception error ) {
					// Because mappings is shared, the fault paths are added next to any
					// response-message paths put earlier in the try block, and then the first
					// parsed record supplies the code and text.
					flag = AL.IsNullOrEmpty( response ) || !( response.IndexOf( "<s:Fault>" ) > -1 );
					if ( !flag ) {
						mappings.Put( "/Envelope/Body/Fault/faultcode", "ResponseCode" );
						mappings.Put( "/Envelope/Body/Fault/faultstring", "MessageText" );
						output.SetPrefix( "" );
						output.SetMappings( mappings, "/Envelope/Body/Fault", false );
						output.Parse( response );
						records = output.Items();
						error = new OperationException( "ExchangeError [" + records.Get( 0 ).GetAttribute( "ResponseCode" ) + "]", records.Get( 0 ).GetAttribute( "MessageText" ) );
					}
					throw new WrappedOperationException( error );
				}
			} finally {
				// The exchange is released whether the delete was published or the wrapped
				// exception is propagating.
				request.Release();
			}
		}

		public string Describe() {
			return GetInfo();
		}

		/// <summary>
		/// Fixed markup around the "ews" settings inputs. It declares deletetype with default
		/// HardDelete, along with the folder and id inputs, and the string is returned unchanged by
		/// Describe.
		/// </summary>
		protected internal virtual string GetInfo() {
			string info = "<mirorel:info desc='Deletes the specified Item on an Exchange Instance.'>" + OperationInputInfo.SettingsInput( "ews" ) + "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true /><input name=user           desc='The user to use for authenticating to the Exchange server.' required=false /><input name=password       desc='The password to use for authenticating to the Exchange server.' required=false /><input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' /><input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' /><input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' /><input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' /><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name=logfile      desc='Specifies a file where the request and response XML is logged.'/><input name=verbosity    desc='An integer describing the level of logging detail to use.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=deletetype\t\t        desc='Defines the delete type for the command.' default='HardDelete'/><input name=foldername            desc='The folder containing the item.'/><input name=itemid                desc='The ID of the item.' /><output name=*                    desc='Entities may be returned with many values.'/></mirorel:info>";
			return info;
		}

		public DeleteFolderOperation() {
		}
	}
}
