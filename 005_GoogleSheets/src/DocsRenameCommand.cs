/*
 * Renames a Google Docs entry by sending an update with an If-Match etag header, then copies the
 * fields of the returned entry to the outputs. ExtractId reduces either a bare id or an https feed
 * link to the id used in the entry URL. GetInfo returns the XML descriptor for the newname, id and
 * etag inputs.
 */
using System;

namespace GoogleSheets{
	class DocsRenameCommand:DocsServiceBase,IApiMethod{
		public string GetInfo(){
			TextBuilder info = new TextBuilder();
			info.AppendLine("<mirorel:info desc='Search all the entries of a particular feed for a specific string.'>");
			info.AppendLine(NamespaceDeclarationXml);
			info.AppendLine(AuthTokenInputXml);
			info.AppendLine(EmailInputXml);
			info.AppendLine(PasswordInputXml);
			info.AppendLine(ProxyAndFirewallInputXml);
			info.AppendLine("<input  name='newname'  desc='The new name to rename the document to.' required=true />");
			info.AppendLine("<input  name='id'       desc='The ID of the document to be deleted. Required if &apos;name&apos; is not specified. Providing this reducing the traffic to the Google server.' required=true />");
			info.AppendLine("<input  name='etag'     desc='The etag value for the document. This prevents deleting a documented updated since the etag value was retreived.' required=true />");
			info.AppendLine("<output name='success'  desc='Returns true if successful, false if not.' />");
			info.AppendLine("</mirorel:info>");
			return info.ToString();
		}

		/// <summary>
		/// Initializes the error context and Config before GetAuthToken, in the same way as the
		/// other commands.
		/// </summary>
		public void Execute(IRequestContext context){
			if (!ErrorContext.IsInitialized()) {
				ErrorContext.Initialize(context, null);
			}
			Config = context;
			string authToken = GetAuthToken(context, DocumentKindTerm);
			string url = DefaultFeedUrl;
			// The id is normalized by ExtractId and then URL-encoded, so an id such as
			// "document:abc" becomes "document%3Aabc" in the path.
			string id = ExtractId(context.GetInput("id"));
			url = url + "/" + ErrorContext.UrlEncode(id);
			string newName = context.GetInput("newname");
			string etag = context.GetInput("etag");
			string response = null;
			try {
				ObjectMap headers = new ObjectMap();
				// The etag is sent both as the If-Match header and inside the XML body, making the
				// update conditional on that version.
				headers.Add("If-Match", etag);
				response = SendRequestWithHeadersVersion(UpdateAction, BuildEntryWithEtagXml(etag, newName), authToken, url, headers, "3.0");
			} catch (ApiException ex) {
				if (!ErrorContext.IsNullOrEmpty(response)) {
					throw new ParameterMissingException(response);
				}
				throw new ParameterMissingException(ex);
			}
			// The response is a single entry rather than a feed, so the paths are rooted at
			// /entry.
			RssDataQuery result = new RssDataQuery(context, response);
			string entry = "/entry";
			context.SetOutput("title", result.GetValue(entry + "/title", null));
			context.SetOutput("etag", result.ResolveValue(entry, "gd:etag", "http://schemas.google.com/g/2005"));
			context.SetOutput("id", result.GetValue(entry + "/id", null));
			context.SetOutput("rss:guid", result.GetValue(entry + "/id", null));
			context.SetOutput("rss:link", result.GetValue(entry + "/content", "@src"));
			context.SetOutput("pdflink", result.GetValue(entry + "/content", "@src"));
			context.SetOutput("published", FormatDate(result.GetValue(entry + "/published", null)));
			context.SetOutput("updated", result.GetValue(entry + "/updated", null));
			context.SetOutput("author_name", result.GetValue(entry + "/author/name", null));
			context.SetOutput("author_email", result.GetValue(entry + "/author/email", null));
			context.SetOutput("lastmodifiedby_name", result.GetValue(entry + "/gd:lastModifiedBy/name", null));
			context.SetOutput("lastmodifiedby_email", result.GetValue(entry + "/gd:lastModifiedBy/email", null));
			context.SetOutput("lastviewed", result.GetValue(entry + "/gd:lastViewed", null));
			result.GetValueFromResponse("label", entry + "/category[@scheme='http://schemas.google.com/g/2005/labels']", "@label");
			context.SetOutput("kind", result.GetValue(entry + "/category[@scheme='http://schemas.google.com/g/2005#kind']", "@label"));
			context.SetOutput("acllink", result.GetValue(entry + "/gd:feedLink[@rel='http://schemas.google.com/acl/2007#accessControlList']", "@href"));
			context.SetOutput("rss:link", result.GetValue(entry + "/link[@rel='alternate']", "@href"));
			context.SetOutput("weblink", result.GetValue(entry + "/link[@rel='alternate']", "@href"));
			context.SetOutput("parentname", result.GetValue(entry + "/link[@rel='http://schemas.google.com/docs/2007#parent']", "@title"));
			context.SetOutput("parentid", result.GetValue(entry + "/link[@rel='http://schemas.google.com/docs/2007#parent']", "@href"));
			context.SetOutput("resourceid", result.GetValue(entry + "/gd:resourceId", null));
			context.SetOutput("Success", "true");
			// Flush ends the call, where the list command uses Push.
			context.Flush();
		}

		private static string ExtractId(string value){
			string id;
			if (value == null) {
				id = null;
			} else if (value.StartsWith("https://")) {
				string decoded = ErrorContext.UrlDecode(value);
				string[] parts = decoded.Split(new char[] { '/' });
				string last = parts[parts.Length - 1];
				if (last.Contains(":") || last.Contains(".")) {
					id = StringHelper.SubstringFrom(decoded, decoded.LastIndexOf('/') + 1);
				} else {
					// When the last segment holds neither ':' nor '.', it is removed from the
					// undecoded value and the method recurses. For example,
					// ".../document%3Aabc/revisions" is retried as ".../document%3Aabc".
					id = ExtractId(StringHelper.Substring(value, 0, value.LastIndexOf('/')));
				}
			} else {
				id = value;
			}
			return id;
		}

		public DocsRenameCommand(){
		}
	}
}
