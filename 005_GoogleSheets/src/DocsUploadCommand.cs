/*
 * Uploads a local file or inline data to Google Docs in two requests. The first opens an upload
 * session, and the second sends the content to the URL that session returns. Before that, Execute
 * picks the target folder, derives the content type and the convert flag from the type or
 * extension, and resolves the document name. The fields of the created entry are then set as
 * outputs, including a spreadsheet feed prefix when the server returns a tables link. GetInfo
 * returns the XML descriptor for these inputs and outputs.
 */
using System;

namespace GoogleSheets{
	class DocsUploadCommand:DocsServiceBase,IApiMethod{
		public void Execute(IRequestContext context){
			if (!ErrorContext.IsInitialized()) {
				ErrorContext.Initialize(context, null);
			}
			// Config has to be set before GetAuthToken, FindEntryId and the send helpers, which
			// read it from the base class.
			Config = context;
			string uploadUrl = "https://docs.google.com/feeds/upload/create-session/default/private/full";
			string authToken = GetAuthToken(context, DocumentKindTerm);
			string url = uploadUrl;
			string folderId = context.GetInput("folderid");
			string folderName = context.GetInput("foldername");
			// Folder selection works as in the list command: folderid is trimmed after its last
			// '/', and foldername is looked up by name.
			if (!ErrorContext.IsNullOrEmpty(folderId)) {
				if (folderId.Contains("/")) {
					folderId = StringHelper.SubstringFrom(folderId, folderId.LastIndexOf("/") + 1);
				}
				url = url + "/" + folderId + "/contents";
			} else if (!ErrorContext.IsNullOrEmpty(folderName)) {
				string foundId = FindEntryId(context, folderName, true);
				url = url + "/" + ErrorContext.UrlEncode(foundId) + "/contents";
			}
			string contentType = null;
			string type = context.GetInput("type");
			string localFile = context.GetInput("localfile");
			string data = context.GetInput("data");
			string name = context.GetInput("name");
			// With no type input, the extension is taken from localfile first, then from name,
			// e.g. "report.docx" gives "docx". If there is no '.', LastIndexOf returns -1 and the
			// whole name becomes the type. An unmatched type falls to text/plain.
			if (ErrorContext.IsNullOrEmpty(type)) {
				if (!ErrorContext.IsNullOrEmpty(localFile)) {
					type = StringHelper.SubstringFrom(localFile, localFile.LastIndexOf('.') + 1);
				} else if (!ErrorContext.IsNullOrEmpty(name)) {
					type = StringHelper.SubstringFrom(name, name.LastIndexOf('.') + 1);
				}
			}
			// convert starts as true and is set to false for txt, htm/html, pdf, sxw, any
			// unmatched type, and an empty type. Office, OpenDocument, rtf, csv and tsv uploads
			// keep convert=true.
			string convert = "true";
			if (!ErrorContext.IsNullOrEmpty(type)) {
				string extension = type.ToLower();
				if (extension.Equals("xls")) {
					contentType = "application/vnd.ms-excel";
				} else if (extension.Equals("xlsx")) {
					contentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet";
				} else if (extension.Equals("txt")) {
					contentType = "text/plain";
					convert = "false";
				} else if (extension.Equals("doc")) {
					contentType = "application/msword";
				} else if (extension.Equals("docx")) {
					contentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document";
				} else if (extension.Equals("htm") || extension.Equals("html")) {
					contentType = "text/html";
					convert = "false";
				} else if (extension.Equals("pdf")) {
					contentType = "application/pdf";
					convert = "false";
				} else if (extension.Equals("ppt") || extension.Equals("pps")) {
					contentType = "application/vnd.ms-powerpoint";
				} else if (extension.Equals("odt")) {
					contentType = "application/vnd.oasis.opendocument.text";
				} else if (extension.Equals("ods")) {
					contentType = "application/vnd.oasis.opendocument.spreadsheet";
				} else if (extension.Equals("rtf")) {
					contentType = "application/rtf";
				} else if (extension.Equals("csv")) {
					contentType = "text/csv";
				} else if (extension.Equals("tsv") || extension.Equals("tab")) {
					contentType = "text/tab-separated-values";
				} else if (extension.Equals("sxw")) {
					contentType = "application/vnd.sun.xml.writer";
					convert = "false";
				} else {
					convert = "false";
					contentType = "text/plain";
				}
			} else {
				convert = "false";
				contentType = "text/plain";
			}
			// The file service is used only to get a document name from localfile when no name is
			// given. Without either a name or a localfile, the upload fails before any request is
			// sent.
			IFileService fileService = (IFileService)context.GetService("file.service");
			if (ErrorContext.IsNullOrEmpty(name)) {
				if (!ErrorContext.IsNullOrEmpty(localFile)) {
					try {
						name = fileService.GetFileName(localFile);
					} catch (System.IO.IOException ex) {
						throw new ParameterMissingException(ex);
					}
				} else {
					throw ApiErrorFactory.Create("DocsUploadException", "Provide a name for the document.", new object[0]);
				}
			}
			// The convert flag is the only query parameter, added after any folder path.
			url = url + "?convert=" + convert;
			ObjectMap headers = new ObjectMap();
			// Slug carries the document name, and X-Upload-Content-Type announces the type of the
			// content to be sent in the second request. The same headers go with both requests.
			headers.Add("Slug", name);
			headers.Add("X-Upload-Content-Type", contentType);
			// This response only supplies the Location header. The outputs below are parsed from
			// the content request's response.
			string response = SendRequestFull(InsertAction, "", authToken, url, headers, "", contentType, "3.0");
			string location = "";
			// ResponseHeaders is read right after the session request, so the Location value comes
			// from that response. Without it there is no session to upload into, and an error is
			// thrown.
			if (ResponseHeaders.ContainsKey("location")) {
				location = (string)ResponseHeaders.Get("location");
			} else {
				throw ApiErrorFactory.Create("DocsUploadException", "The files could not be uploaded.", new object[0]);
			}
			// localfile is checked before data, and the data branch runs only if data is not null.
			// The second request goes to the session location, not to the create-session URL.
			if (!ErrorContext.IsNullOrEmpty(localFile)) {
				response = SendRequestFull(UpdateAction, "", authToken, location, headers, localFile, contentType, "3.0");
			} else if (data != null) {
				response = SendRequestFull(UpdateAction, data, authToken, location, headers, "", contentType, "3.0");
			} else {
				throw ApiErrorFactory.Create("DocsUploadException", "Either LocalFile or FileData must be specified.", new object[0]);
			}
			string entry = "/entry";
			RssDataQuery result = new RssDataQuery(context, response);
			context.SetOutput("title", result.GetValue(entry + "/title", null));
			context.SetOutput("id", result.GetValue(entry + "/id", null));
			context.SetOutput("rss:guid", result.GetValue(entry + "/id", null));
			// These lookups pass attribute names without the "@" prefix that the other commands
			// use.
			context.SetOutput("pdflink", result.GetValue(entry + "/content", "src"));
			result.GetValueFromResponse("label", entry + "/category[@scheme='http://schemas.google.com/g/2005/labels']", "@label");
			context.SetOutput("kind", result.GetValue(entry + "/category[@scheme='http://schemas.google.com/g/2005#kind']", "label"));
			context.SetOutput("acllink", result.GetValue(entry + "/gd:feedLink[@rel='http://schemas.google.com/acl/2007#accessControlList']", "href"));
			context.SetOutput("weblink", result.GetValue(entry + "/link[@rel='alternate']", "href"));
			context.SetOutput("rss:link", result.GetValue(entry + "/link[@rel='alternate']", "href"));
			string spreadsheetId = result.GetValue(entry + "/link[@rel='http://schemas.google.com/spreadsheets/2006#tablesfeed']", "href");
			if (!ErrorContext.IsNullOrEmpty(spreadsheetId)) {
				// The tables feed href is cut just before "/tables", e.g. ".../feeds/key1/tables"
				// becomes ".../feeds/key1". spreadsheetid is set only when that link is present.
				spreadsheetId = StringHelper.Substring(spreadsheetId, 0, spreadsheetId.IndexOf("/tables"));
				context.SetOutput("spreadsheetid", spreadsheetId);
			}
			context.SetOutput("success", "true");
			context.Push("Document uploaded", null);
		}

		/// <summary>
		/// Builds the method's descriptor, including the share-token fragment that the list and
		/// rename commands do not add.
		/// </summary>
		public string GetInfo(){
			TextBuilder info = new TextBuilder();
			info.AppendLine("<mirorel:info desc='Uploads a document to Google Docs.'>");
			info.AppendLine(NamespaceDeclarationXml);
			info.AppendLine(AuthTokenInputXml);
			info.AppendLine(EmailInputXml);
			info.AppendLine(PasswordInputXml);
			info.AppendLine(IdOutputElement);
			info.AppendLine(TitleOutputElement);
			info.AppendLine(ProxyAndFirewallInputXml);
			info.AppendLine("<input name='localfile'     desc='Path to the local file to upload.' />");
			info.AppendLine("<input name='data'          desc='The data to upload, overrides localfile.' />");
			info.AppendLine("<input name='name'          desc='Name assigned to the new document on Google. If not specified the name of the local file will be used.' />");
			info.AppendLine("<input name='type'          desc='Type of document. If not specified the file extension is used.' values='CSV,DOC,DOCX,HTM,HTML,ODS,ODT,PDF,PPS,PPT,RTF,SXW,TAB,TSV,TXT,XLS,XLSX' />");
			info.AppendLine("<input name='folderid'      desc='The ID of the folder where the document is to be located. This can be obtained by a call to googleDocsListDocs with showfolders true. This should appear as folder:XXXXXXX and not the entire http:// url. You may also have to replace %3A with a : ' />");
			info.AppendLine("<input name='foldername'    desc='Name of the folder where the document is to be located.' />");
			info.AppendLine(ShareAuthTokenInputXml);
			info.AppendLine("<output name=acllink        desc='Link to the document&apos;s ACL feed.' />");
			info.AppendLine("<output name=id             desc='The ID assigned to the document.' />");
			info.AppendLine("<output name=kind           desc='The type of document (document, spreadsheet, presentation, pdf).' />");
			info.AppendLine("<output name=label#         desc='Label associated with the document (i.e. starred, etc.).' />");
			info.AppendLine("<output name=pdflink        desc='Link to the PDF version of the file.' />");
			info.AppendLine("<output name=success        desc='Indication that the operation was successfully completed.'  />");
			info.AppendLine("<output name=title          desc='The title for the document.' />");
			info.AppendLine("<output name=weblink        desc='The URL that represents a web link to this document.' />");
			info.AppendLine("</mirorel:info>");
			return info.ToString();
		}

		public DocsUploadCommand(){
		}
	}
}
