/*
 * Adds one entry to the access-control list of a Docs resource. It reads id, scope, type, role and
 * sendemails from the request context and turns role, scope and type into an entry body with
 * BuildAclEntryXml. That body is posted with the insert action and protocol version 3.0 to the
 * resource's /acl address under DefaultFeedUrl. The reply is parsed with RssDataQuery. Only when
 * its current content is an entry are the entry's edit link, updated time, title, role, scope
 * value and scope type copied to outputs, along with success.
 */
using System;
using System.Data;
using System.Data.Common;

namespace GoogleSheets
{
	/// <summary>
	/// Add an entry to the ACL of Google Docs.
	/// </summary>
	internal class AclAddOperation : DocsServiceBase, IApiMethod
	{
		public void Execute(IRequestContext l)
		{
			string s;
			string uri;
			string id;
			string scope;
			string type;
			string role;
			bool sendemails;
			string scopetype;
			RssDataQuery xpath;
			
			if(ErrorContext.s())
			{
				ErrorContext.OU(l, null);
			}
			agt = l;
			// The auth token is fetched before the inputs are checked, so a missing id or scope is
			// reported only after GetAuthToken has already run.
			s = GetAuthToken(l, DocsServiceBase.DocumentKindTerm);
			uri = DocsServiceBase.DefaultFeedUrl;
			id = l.GetInput("id");
			scope = l.GetInput("scope");
			type = l.GetInput("type");
			role = l.GetInput("role");
			// The true passed to ToBool is the default for sendemails, which fits with the
			// notification query below being added only when the flag ends up false.
			sendemails = ErrorContext.ToBool(l.GetInput("sendemails"), true);
			if( (ErrorContext.fY(id))  ||  (ErrorContext.fY(scope)) )
				throw ApiErrorFactory.Create("DocsACLAddException", "The Id and scope must be specified.");
			
			// Role and type are lowercased before the entry XML is built, so 'Writer' and 'USER'
			// are sent as 'writer' and 'user'; scope is passed exactly as given.
			scopetype = BuildAclEntryXml(ErrorContext.YI(role, "").ToLower(), scope, ErrorContext.YI(type, "").ToLower());
			// The id is cut at its last slash; for an input with no slash, LastIndexOf returns -1
			// and the result depends on how StringHelper.SubstringFrom handles that.
			string parentid = StringHelper.SubstringFrom(id, id.LastIndexOf("/"));
			// The ACL address is the base feed URL, then whatever the cut leaves of id, then
			// '/acl', with no separator added here.
			uri = uri + parentid + "/acl";
			// Only a false sendemails changes the request; otherwise the plain /acl address is
			// used.
			if(!sendemails)
				uri = uri + "?send-notification-emails=false";
				
			string acl = "";
			try
			{
				// The entry body goes out with the insert action at protocol version 3.0, and the
				// raw reply text is kept for parsing below.
				acl = SendRequestWithVersion(GoogleServiceBase.InsertAction, scopetype, s, uri, "3.0");
			}
			catch (ApiException ex)
			{
				if(!ErrorContext.fY(acl))
				{
					throw new ParameterMissingException(acl);
				}
				else
				{
					throw new ParameterMissingException(ex);					
				}
			}

			// parse the document we got in response
			xpath = new RssDataQuery(l, acl);
			
			// now we parse the information we just added and store it to be returned as output
			if(xpath.GetCurrentContent().Equals("entry"))
			{
				// These outputs are set only when the parsed reply is an entry; any other reply
				// leaves no outputs, no success flag and no log line, and raises no exception.
				l.AddOutput("aclid", xpath.GetValue("/entry/link[@rel='edit']", "href"));
				l.AddOutput("updated", xpath.GetValue("/entry/updated", null));
				l.AddOutput("title", xpath.GetValue("/entry/title", null));
				l.AddOutput("role", xpath.GetValue("/entry/gAcl:role", "value"));
				l.AddOutput("scope", xpath.GetValue("/entry/gAcl:scope", "value"));
				l.AddOutput("type", xpath.GetValue("/entry/gAcl:scope", "type"));
				
				l.AddOutput("success", "True");
				l.Log(scope + " added success", null);
			}
		}

		/// <summary>
		/// Builds the self-description in a fixed order: the opening info element, the shared
		/// namespace, auth, email, password and proxy inputs, this operation's own inputs, the
		/// shared-token input, the outputs, and the closing tag.
		/// </summary>
		public string GetDescription()
		{
			var sbXml = new TextBuilder();
			sbXml.Append("<mirorel:info desc='Add an entry to the ACL of Google Docs.'>");
			sbXml.Append(GoogleServiceBase.NamespaceDeclarationXml);
			sbXml.Append(GoogleServiceBase.AuthTokenInputXml);
			sbXml.Append(GoogleServiceBase.EmailInputXml);
			sbXml.Append(GoogleServiceBase.PasswordInputXml);
			sbXml.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			sbXml.Append("<input name='id'          desc='The id of the documents, folder.' required='true' />");
			sbXml.Append("<input name='scope'       desc='The scope name to be added. It should be a user, group or an entire domain.' required='true' />");
			sbXml.Append("<input name='type'        desc='The scope type of the ACL entry.' values='user,group,domain,default' def='user' />");
			sbXml.Append("<input name='role'        desc='The role of the ACL entry.' values='owner,writer,reader' def='reader' />");
			sbXml.Append("<input name='sendemails'  desc='True to send notification emails to these users who added to this ACL.' />");
			sbXml.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			sbXml.Append("<output name=aclid        desc='The id of the ACL entry.' />");
			sbXml.Append("<output name=updated      desc='The updated time of the ACL entry.' />");
			sbXml.Append("<output name=title        desc='The title of the ACL entry.' />");
			sbXml.Append("<output name=role         desc='The role of the ACL entry.' />");
			sbXml.Append("<output name=scope        desc='The scope of the ACL entry.' />");
			sbXml.Append("<output name=success      desc='Indication that the operation was successfully completed.' />");
			sbXml.Append("</mirorel:info>");
			string sXml = sbXml.ToString();
			return sXml;
		}
	}
}
