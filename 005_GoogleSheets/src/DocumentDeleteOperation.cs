/*
 * Deletes a document or folder chosen by name or id. After the input check, it gets an auth token
 * and resolves the entry id with FindEntryId from the name and the isfolder flag. It then sends
 * the delete action to DefaultFeedUrl, '/', the encoded id and '?delete=true', with an If-Match
 * header, at protocol version 3.0. On return it echoes the name and id inputs, with null turned
 * into an empty string, and reports success.
 */
using System.Data.Common;

namespace GoogleSheets
{
	/// <summary>
	/// Deletes the specified document from Google Docs.
	/// </summary>
	internal class DocumentDeleteOperation : DocsServiceBase, IApiMethod
	{
		public void Execute(IRequestContext l)
		{
			string id;
			string name;
			string s;
			string uri;
			bool isfolder;
			string d;
			string response;
			ObjectMap param;
			if(ErrorContext.s())
			{
				ErrorContext.OU(l, null);
			}
			agt = l;

			id = l.GetInput("id");
			name = l.GetInput("name");
			
			// The request is refused only when both name and id fail the fY test; either one alone
			// passes this check.
			if( (ErrorContext.fY(name)) && (ErrorContext.fY(id)) )
				throw ApiErrorFactory.Create("DocsDeleteException", "You must specify either name or Id.");
	
			// The token is fetched after the input check, so a request with neither name nor id
			// throws before any authentication call.
			s = GetAuthToken(l, DocsServiceBase.DocumentKindTerm);
			uri = DocsServiceBase.DefaultFeedUrl;
			
			// false is the default handed to ToBool for the isfolder input.
			isfolder = ErrorContext.ToBool(l.GetInput("isfolder"), false);

			// get document id
			d = FindEntryId(l, name, isfolder);
			
			// rfc 2616 section 10.2.5 DELETE (ON SUCCESS) we don't have an etag to match (weak 
			// validator) so we want to delete the document regardless of the version
			uri = uri + "/" + ErrorContext.UrlEncode(d) + "?delete=true";
			
			// use DELETE
			response = null;
			try
			{
				param = new ObjectMap();
				// With no etag input the header is '*', which in HTTP matches any current version;
				// a given etag is sent as is, so the delete proceeds only while the stored etag
				// still equals it.
				if(ErrorContext.fY(l.GetInput("etag")))
				{
					param.p("If-Match", "*");
				}
				else
				{
					param.p("If-Match", l.GetInput("etag"));
				}
				// The header map travels through SendRequestWithHeadersVersion with an empty
				// string as body.
				response = SendRequestWithHeadersVersion(GoogleServiceBase.DeleteAction, "", s, uri, param, "3.0");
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
			
			// The outputs echo the inputs rather than the id resolved by FindEntryId, and ?? keeps
			// null inputs from being passed to AddOutput.
			l.AddOutput("name", name  ??  "");
			l.AddOutput("id", id  ??  "");
			l.AddOutput("success", "true");
			l.Log("Document deleted", null);
		}

		/// <summary>
		/// etag and isfolder are optional here, and name and id are each described as required only
		/// when the other is absent.
		/// </summary>
		public string GetDescription()
		{
			var sbXml = new TextBuilder();
			sbXml.Append("<mirorel:info desc='Deletes the specified document from Google Docs.'>");
			sbXml.Append(GoogleServiceBase.NamespaceDeclarationXml);
			sbXml.Append(GoogleServiceBase.AuthTokenInputXml);
			sbXml.Append(GoogleServiceBase.EmailInputXml);
			sbXml.Append(GoogleServiceBase.PasswordInputXml);
			sbXml.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			sbXml.Append("<input name='name'          desc='Name of the document to be deleted. Required if &apos;id&apos; is not specified.' />");
			sbXml.Append("<input name='id'            desc='The ID of the document to be deleted. Required if &apos;name&apos; is not specified. Providing this reducing the traffic to the Google server.' />");
			sbXml.Append("<input name='etag'          desc='The etag value for the document. This prevents deleting a documented updated since the etag value was retreived.' />");
			sbXml.Append("<input name='isfolder'      desc='Set if delete a folder.' value='FALSE,TRUE' def='FALSE' />");
			sbXml.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			sbXml.Append("<output name=id             desc='The ID of the deleted document. Based on operation input.' />");
			sbXml.Append("<output name=name           desc='The name of the deleted document. Based on operation input.' />");
			sbXml.Append("<output name=success        desc='Indication that the operation was successfully completed.'  />");
			sbXml.Append("</mirorel:info>");
			string sXml = sbXml.ToString();
			return sXml;
		}
	}
}
