/*
 * Creates a new Docs item of a given kind, optionally inside a folder. The target is
 * DefaultFeedUrl, or the '/contents' collection of a folder chosen by folderid or, failing that,
 * by foldername resolved through FindEntryId. The lowercased type input is appended to the docs
 * kind scheme and wrapped together with the name into an entry by BuildEntryXml. That entry is
 * posted with the insert action at protocol version 3.0. Fields of the returned /entry become
 * outputs, with id and the web link also written under rss:guid and rss:link.
 */
using System;
using System.Data;
using System.Data.Common;

namespace GoogleSheets
{
	/// <summary>
	/// Create a document to Google Docs.
	/// </summary>
	internal class DocumentCreateOperation : DocsServiceBase, IApiMethod
	{
		public void Execute(IRequestContext l)
		{
			string s;
			string uri;
			string folderid;
			string foldername;
			string name;
			string type;
			string kind;
			string atom;
			string parent;
			string response;
			RssDataQuery xpath;
			if(ErrorContext.s())
			{
				ErrorContext.OU(l, null);
			}
			agt = l;
			s = GetAuthToken(l, DocsServiceBase.DocumentKindTerm);
			uri = DocsServiceBase.DefaultFeedUrl;
			
			folderid = l.GetInput("folderid");
			foldername = l.GetInput("foldername");
			// folderid is checked first, so foldername is looked up only in the else branch; when
			// both tests fail, uri stays DefaultFeedUrl.
			if(!ErrorContext.fY(folderid))
			{
				// An id containing a slash is cut at its last slash, while one without a slash is
				// used whole.
				folderid = folderid.Contains("/")  ?  StringHelper.SubstringFrom(folderid, folderid.LastIndexOf("/"))  :  folderid;
				uri = uri + "/" + folderid + "/contents";
			}
			else if(!ErrorContext.fY(foldername))
			{
				// FindEntryId gets true as its third argument, the same slot the delete operation
				// fills from its isfolder input.
				string id = FindEntryId(l, foldername, true);
				uri = uri + "/" + ErrorContext.UrlEncode(id) + "/contents";
			}
			
			name = l.GetInput("name");
			type = l.GetInput("type");
			if( (ErrorContext.fY(name))  ||  (ErrorContext.fY(type)) )
				throw ApiErrorFactory.Create("DocsCreateException", "The name and the type of document must be specified.");
			
			kind = "http://schemas.google.com/docs/2007#" + type.ToLower();
			
			// converting kind to ATOM entity
			atom = BuildEntryXml(kind, name);
			
			
			response = "";
			// use post to create new document
			try
			{
				response = SendRequestWithVersion(GoogleServiceBase.InsertAction, atom, s, uri, "3.0");
			}
			catch (ApiException ex)
			{
				if(!ErrorContext.fY(response))
				{
					throw new ParameterMissingException(response);
				}
				else
				{
					throw new ParameterMissingException(ex);					
				}
			}
			
			parent = "/entry";
			// parse the document we got in response
			xpath = new RssDataQuery(l, response);
			// Every value is read relative to the single /entry element of the create reply.
			l.AddOutput("title", xpath.GetValue(parent + "/title", null));
			l.AddOutput("id", xpath.GetValue(parent + "/id", null));
			// The id is written twice, once as id and once as rss:guid.
			l.AddOutput("rss:guid", xpath.GetValue(parent + "/id", null));
			l.AddOutput("pdflink", xpath.GetValue(parent + "/content", "src"));
			
			// Labels go through GetValueFromResponse under the name 'label' instead of AddOutput,
			// taking the label attribute from categories in the labels scheme.
			xpath.GetValueFromResponse("label", parent + "/category[@scheme='http://schemas.google.com/g/2005/labels']", "@label");
			
			
			// kind is read back from the reply's kind category rather than copied from the type
			// input.
			l.AddOutput("kind", xpath.GetValue(parent + "/category[@scheme='http://schemas.google.com/g/2005#kind']", "label"));
			l.AddOutput("acllink", xpath.GetValue(parent + "/gd:feedLink[@rel='http://schemas.google.com/acl/2007#accessControlList']", "href"));
			l.AddOutput("weblink", xpath.GetValue(parent + "/link[@rel='alternate']", "href"));
			// The alternate link is written a second time as rss:link, mirroring weblink.
			l.AddOutput("rss:link", xpath.GetValue(parent + "/link[@rel='alternate']", "href"));
			
			l.AddOutput("success", "true");
			l.Log("Document created", null);
		}

		/// <summary>
		/// name and type are checked in Execute, but only name is marked required here; type
		/// carries a default of Document in the description.
		/// </summary>
		public string GetDescription()
		{
			var sbXml = new TextBuilder();
			sbXml.Append("<mirorel:info desc='Create a document to Google Docs.'>");
			sbXml.Append(GoogleServiceBase.NamespaceDeclarationXml);
			sbXml.Append(GoogleServiceBase.AuthTokenInputXml);
			sbXml.Append(GoogleServiceBase.EmailInputXml);
			sbXml.Append(GoogleServiceBase.PasswordInputXml);
			sbXml.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			sbXml.Append("<input name='name'          desc='Name assigned to the new document on Google.' required='true' />");
			sbXml.Append("<input name='type'          desc='The type of document (document, spreadsheet, presentation...). Possible values are: Document,Presentation,Spreadsheet,Drawing,Folder' default='Document' />");
			sbXml.Append("<input name='folderid'      desc='The ID of the folder where the document is to be located. This can be obtained by a call to googleDocsListDocs with showfolders true. This should appear as folder:XXXXXXX and not the entire http:// url. You may also have to replace %3A with a : ' />");
			sbXml.Append("<input name='foldername'    desc='Name of the folder where the document is to be located.' />");
			sbXml.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			sbXml.Append("<output name=acllink        desc='Link to the document&apos;s ACL feed.' />");
			sbXml.Append("<output name=id             desc='The ID assigned to the document.' />");
			sbXml.Append("<output name=kind           desc='The type of document (document, spreadsheet, presentation, pdf).' />");
			sbXml.Append("<output name=label#         desc='Label associated with the document (i.e. starred, etc.).' />");
			sbXml.Append("<output name=pdflink        desc='Link to the PDF version of the file.' />");
			sbXml.Append("<output name=success        desc='Indication that the operation was successfully completed.'  />");
			sbXml.Append("<output name=title          desc='The title for the document.' />");
			sbXml.Append("<output name=weblink        desc='The URL that represents a web link to this document.' />");
			sbXml.Append("</mirorel:info>");
			string sXml = sbXml.ToString();
			return sXml;
		}
	}
}
