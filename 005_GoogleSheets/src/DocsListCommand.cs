/*
 * Lists the documents in the user's Google Docs feed and emits one output item per entry. The feed
 * URL is built up step by step: an optional folder path, an optional document-type segment, and
 * then query parameters for paging and filters. Execute then fetches the feed page by page with
 * API version 3.0, following each page's next link. For every entry it sets the output fields and
 * pushes them as an item until the feed runs out or the maxresults count is reached. GetInfo
 * returns the XML description of the inputs and outputs that Execute reads and writes.
 */
using System;
using System.Collections.Generic;

namespace GoogleSheets{
	class DocsListCommand:DocsServiceBase,IApiMethod{
		/// <summary>
		/// Sets up the shared error context once, and stores the request context in Config before
		/// any base-class helper such as GetAuthToken or FindEntryId runs.
		/// </summary>
		public void Execute(IRequestContext context){
			if (!ErrorContext.IsInitialized()) {
				ErrorContext.Initialize(context, null);
			}
			Config = context;
			string authToken = GetAuthToken(context, DocumentKindTerm);
			string url = DefaultFeedUrl;
			string folderId = context.GetInput("folderid");
			string folderName = context.GetInput("foldername");
			// folderid takes precedence over foldername; if both are empty, the URL stays at the
			// default feed and the whole account is listed.
			if (!ErrorContext.IsNullOrEmpty(folderId)) {
				// Only the text after the last slash is kept, so a full feed link and a bare id
				// give the same path, e.g. ".../full/folder:abc" becomes "folder:abc". This id is
				// appended without URL encoding, unlike the id found by name below.
				if (folderId.Contains("/")) {
					folderId = StringHelper.SubstringFrom(folderId, folderId.LastIndexOf("/") + 1);
				}
				url = url + "/" + folderId + "/contents";
			} else if (!ErrorContext.IsNullOrEmpty(folderName)) {
				// Looks the folder up by its name through the base class and then lists that
				// folder's contents.
				string foundId = FindEntryId(context, folderName, true);
				url = url + "/" + ErrorContext.UrlEncode(foundId) + "/contents";
			}
			// The type is matched case-insensitively after ToLower. Any other value, including the
			// documented default ALL, adds no category segment, so every type is listed.
			if (!ErrorContext.IsNullOrEmpty(context.GetInput("doctype"))) {
				string docType = context.GetInput("doctype").ToLower();
				if (docType.Equals("docs")) {
					url += "/-/document";
				} else if (docType.Equals("pdfs")) {
					url += "/-/pdf";
				} else if (docType.Equals("presentations")) {
					url += "/-/presentation";
				} else if (docType.Equals("spreadsheets")) {
					url += "/-/spreadsheet";
				} else if (docType.Equals("drawing")) {
					url += "/-/drawing";
				} else if (docType.Equals("folder")) {
					url += "/-/folder";
				}
			}
			// showroot=true comes first, so each filter that follows can be added with a leading
			// "&".
			url += "?showroot=true";
			int maxResults = ErrorContext.ToInt(context.GetInput("maxresults"));
			// The page size sent to the server is capped at 100. The uncapped maxResults value
			// still limits the total below, so with maxresults 250 each request asks for 100
			// entries and the loop stops after item 250.
			if (maxResults > 100) {
				url += "&max-results=100";
			} else {
				url = url + "&max-results=" + maxResults;
			}
			string query = context.GetInput("query");
			string title = context.GetInput("title");
			string owner = context.GetInput("owner");
			string writer = context.GetInput("writer");
			string reader = context.GetInput("reader");
			string startModified = context.GetInput("startmodifieddate");
			string endModified = context.GetInput("endmodifieddate");
			if (!ErrorContext.IsNullOrEmpty(title)) {
				url = url + "&title=" + ErrorContext.UrlEncode(title);
			}
			// titleexact, showdeleted and showfolders default to false, so their parameters are
			// added only when the input parses as true.
			if (ErrorContext.ToBool(context.GetInput("titleexact"), false)) {
				url += "&title-exact=true";
			}
			if (!ErrorContext.IsNullOrEmpty(startModified)) {
				// Both date bounds go through FormatDate before being sent as edited-min and
				// edited-max; they are not URL-encoded here.
				url = url + "&edited-min=" + FormatDate(startModified);
			}
			if (!ErrorContext.IsNullOrEmpty(endModified)) {
				url = url + "&edited-max=" + FormatDate(endModified);
			}
			if (ErrorContext.ToBool(context.GetInput("showdeleted"), false)) {
				url += "&showdeleted=true";
			}
			if (ErrorContext.ToBool(context.GetInput("showfolders"), false)) {
				url += "&showfolders=true";
			}
			// owner, writer and reader are URL-encoded because they can hold email addresses, or
			// comma-separated lists of them.
			if (!ErrorContext.IsNullOrEmpty(owner)) {
				url = url + "&owner=" + ErrorContext.UrlEncode(owner);
			}
			if (!ErrorContext.IsNullOrEmpty(writer)) {
				url = url + "&writer=" + ErrorContext.UrlEncode(writer);
			}
			if (!ErrorContext.IsNullOrEmpty(reader)) {
				url = url + "&reader=" + ErrorContext.UrlEncode(reader);
			}
			if (!ErrorContext.IsNullOrEmpty(query)) {
				url = url + "&q=" + ErrorContext.UrlEncode(query);
			}
			// pageUrl starts as the built URL and is then replaced by each page's next link, so
			// every filter above applies to every page. itemNumber keeps counting across pages.
			string pageUrl = url;
			int itemNumber = 1;
			do {
				string response = "";
				// An ApiException from the request is rethrown as ParameterMissingException.
				try {
					response = SendRequestWithVersion(GetAction, "", authToken, pageUrl, "3.0");
				} catch (ApiException ex) {
					if (!ErrorContext.IsNullOrEmpty(response)) {
						throw new ParameterMissingException(response);
					}
					throw new ParameterMissingException(ex);
				}
				RssDataQuery feed = new RssDataQuery(context, response);
				// The next link is read before the entries are walked. When the last page has no
				// such link, the do-while condition ends the loop.
				pageUrl = feed.GetValue("/feed/link[@rel='next']", "@href");
				string entryPath = "/feed/entry";
				int entryCount = feed.CountPaths(entryPath);
				// XPath positions are 1-based, so entries are addressed as /feed/entry[1] through
				// /feed/entry[entryCount].
				for (int index = 1; index <= entryCount; index++) {
					string entry = entryPath + "[" + index + "]";
					context.SetOutput("title", feed.GetValue(entry + "/title", null));
					// etag is a gd:etag attribute on the entry, so it is resolved with the GData
					// namespace rather than read by a plain path.
					context.SetOutput("etag", feed.ResolveValue(entry, "gd:etag", "http://schemas.google.com/g/2005"));
					context.SetOutput("id", feed.GetValue(entry + "/id", null));
					context.SetOutput("rss:guid", feed.GetValue(entry + "/id", null));
					context.SetOutput("rss:link", feed.GetValue(entry + "/content", "@src"));
					context.SetOutput("pdflink", feed.GetValue(entry + "/content", "@src"));
					// Only published is passed through FormatDate; updated and lastviewed are
					// output as the feed gives them.
					context.SetOutput("published", FormatDate(feed.GetValue(entry + "/published", null)));
					context.SetOutput("updated", feed.GetValue(entry + "/updated", null));
					context.SetOutput("author_name", feed.GetValue(entry + "/author/name", null));
					context.SetOutput("author_email", feed.GetValue(entry + "/author/email", null));
					context.SetOutput("lastmodifiedby_name", feed.GetValue(entry + "/gd:lastModifiedBy/name", null));
					context.SetOutput("lastmodifiedby_email", feed.GetValue(entry + "/gd:lastModifiedBy/email", null));
					context.SetOutput("lastviewed", feed.GetValue(entry + "/gd:lastViewed", null));
					// Labels are read through GetValueFromResponse rather than set with
					// context.SetOutput like the other fields.
					feed.GetValueFromResponse("label", entry + "/category[@scheme='http://schemas.google.com/g/2005/labels']", "@label");
					context.SetOutput("kind", feed.GetValue(entry + "/category[@scheme='http://schemas.google.com/g/2005#kind']", "@label"));
					context.SetOutput("acllink", feed.GetValue(entry + "/gd:feedLink[@rel='http://schemas.google.com/acl/2007#accessControlList']", "@href"));
					context.SetOutput("rss:link", feed.GetValue(entry + "/link[@rel='alternate']", "@href"));
					context.SetOutput("weblink", feed.GetValue(entry + "/link[@rel='alternate']", "@href"));
					context.SetOutput("parentname", feed.GetValue(entry + "/link[@rel='http://schemas.google.com/docs/2007#parent']", "@title"));
					context.SetOutput("parentid", feed.GetValue(entry + "/link[@rel='http://schemas.google.com/docs/2007#parent']", "@href"));
					context.SetOutput("resourceid", feed.GetValue(entry + "/gd:resourceId", null));
					// Each entry's outputs are pushed under a running label: "Item #1", "Item #2",
					// and so on.
					context.Push("Item #" + itemNumber, null);
					itemNumber++;
					// With maxresults 3, items 1 to 3 are pushed; after the third, itemNumber is
					// 4, so pageUrl is cleared and the inner loop breaks. This also ends the outer
					// loop.
					if (itemNumber > maxResults) {
						pageUrl = "";
						break;
					}
				}
			} while (!ErrorContext.IsNullOrEmpty(pageUrl));
		}

		/// <summary>
		/// Builds the method's descriptor by combining the shared XML fragments from the base class
		/// with this command's own input and output elements.
		/// </summary>
		public string GetInfo(){
			TextBuilder info = new TextBuilder();
			info.AppendLine("<mirorel:info desc='Search all the entries of a particular feed for a specific string.'>");
			info.AppendLine(NamespaceDeclarationXml);
			info.AppendLine(AuthTokenInputXml);
			info.AppendLine(EmailInputXml);
			info.AppendLine(PasswordInputXml);
			info.AppendLine(IdOutputElement);
			info.AppendLine(TitleOutputElement);
			info.AppendLine(ProxyAndFirewallInputXml);
			info.AppendLine("<input  name='title'               desc='Specifies the search terms for the title of a document.' />");
			info.AppendLine("<input  name='titleexact'          desc='Specifies whether the title query should be taken as an exact string.'  />");
			info.AppendLine("<input  name='owner'               desc='Searches for documents with a specific owner. Use the email address of the owner.' />");
			info.AppendLine("<input  name='writer'              desc='Searches for documents which can be written to by specific users. Use a single email address or a comma separated list of email addresses.' />");
			info.AppendLine("<input  name='reader'              desc='Searches for documents which can be read by specific users. Use a single email address or a comma separated list of email addresses.' />");
			info.AppendLine("<input  name='doctype'             desc='The document type to retrieve.' values='ALL,DOCS,PDFS,PRESENTATIONS,SPREADSHEETS,DRAWING,FOLDER' default='ALL' />");
			info.AppendLine("<input  name='folderid'            desc='The ID of the folder to list. This can be obtained by a call to googleDocsListDocs with doctype FOLDER.' />");
			info.AppendLine("<input  name='foldername'          desc='The name of the folder to list.' />");
			info.AppendLine("<input  name='query'               desc='Query the documents. Please see the Google Documents List API for details.' />");
			info.AppendLine("<input  name='showdeleted'         desc='Whether to include deleted documents in the list.'  />");
			info.AppendLine("<input  name='showfolders'         desc='Whether to include folders in the list.'  />");
			info.AppendLine("<input  name='maxresults'          desc='The maximum number of results to return.' default='100' />");
			info.AppendLine("<input  name='startmodifieddate'   desc='The minimum date (yyyy-MM-dd hh:mm:ss) the document was last updated of the document. Used to narrow the results.' />");
			info.AppendLine("<input  name='endmodifieddate'     desc='The maximum date (yyyy-MM-dd hh:mm:ss) the document was last updated of the document. Used to narrow the results.' />");
			info.AppendLine("<output name=acllink               desc='Link to the document&apos;s ACL feed.' />");
			info.AppendLine("<output name=author_name           desc='The document author&apos;s name.' />");
			info.AppendLine("<output name=author_email          desc='The document author&apos;s email.' />");
			info.AppendLine("<output name=etag                  desc='The ETag value for the document.' />");
			info.AppendLine("<output name=id                    desc='The ID assigned to the document.' />");
			info.AppendLine("<output name=kind                  desc='The type of document (document, spreadsheet, presentation, pdf).' />");
			info.AppendLine("<output name=label#                desc='Label associated with the document (i.e. starred, etc.).' />");
			info.AppendLine("<output name=lastmodifiedby_email  desc='The email of the person who last modified the document.' />");
			info.AppendLine("<output name=lastmodifiedby_name   desc='The name of the person who last modified the document.' />");
			info.AppendLine("<output name=lastviewed            desc='The date the document was last viewed.' />");
			info.AppendLine("<output name=pdflink               desc='Link to download a PDF version of the document.' />");
			info.AppendLine("<output name=published             desc='The date and time the document was published.' />");
			info.AppendLine("<output name=title                 desc='The title for the document.' />");
			info.AppendLine("<output name=updated               desc='The date and time the document was last updated.' />");
			info.AppendLine("<output name=weblink               desc='The URL that represents a web link to this document.' />");
			info.AppendLine("<output name=parentid              desc='The id of the parent folder for the document.' />");
			info.AppendLine("<output name=parentname            desc='The name of the parent folder for the document.' />");
			info.AppendLine("<output name=resourceid            desc='The resource id for this document.' />");
			info.AppendLine("</mirorel:info>");
			return info.ToString();
		}

		public DocsListCommand(){
		}
	}
}
