/*
 * Changes the role of an existing ACL entry in two round trips. It first fetches the feed
 * addressed by aclid with its last path segment removed. It then scans that feed for the entry
 * whose edit link equals aclid and takes that entry's role, scope and scope type. A role input,
 * when given, replaces the found role, and the rebuilt entry is sent with the update action to
 * aclid itself. The reply is parsed, and only when it is an entry are its fields returned as
 * outputs together with success.
 */
using System;
using System.Data;
using System.Data.Common;

namespace GoogleSheets
{
	/// <summary>
	/// Update the ACL of Google Docs.
	/// </summary>
	internal class AclUpdateOperation : DocsServiceBase, IApiMethod
	{
		public void Execute(IRequestContext l)
		{
			string s;
			string aclid;
			string uri;
			string acl;
			string role;
			string scope;
			string type;
			string scopeType;
			RssDataQuery xpath;
			int length;
			string nodePath;
			int i;
			if(ErrorContext.s())
			{
				ErrorContext.OU(l, null);
			}
			agt = l;
			s = GetAuthToken(l, DocsServiceBase.DocumentKindTerm);
			aclid = l.GetInput("aclid");
			if(ErrorContext.fY(aclid))
				throw ApiErrorFactory.Create("DocsACLUpdateException", "The ACL Id must be specified.");
				
			// The substring from 0 up to the last slash drops the entry's own segment; for an
			// aclid ending in '/acl/user:a' the result ends in '/acl', the feed that holds the
			// entry.
			uri = StringHelper.Substring(aclid, 0, aclid.LastIndexOf("/"));
			
			// i need to get the scope and type of the one to insert
			// we're going to get all acl entries for the ID
			acl = "";
			try
			{
				acl = SendRequestWithVersion(GoogleServiceBase.GetAction, null, s, uri, "3.0");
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
			
			// These start empty so that a failed lookup can be detected after the loop.
			role = "";
			scope = "";
			type = "";
			xpath = new RssDataQuery(l, acl);
			
			nodePath = "/feed/entry";
			length = xpath.CountPaths(nodePath);
			// The match is an exact, case-sensitive comparison against each entry's edit href, and
			// the loop stops at the first match; with no match, role, scope and type keep their
			// empty values.
			for(i=1; i<=length; i++)
			{
				if(aclid.Equals(xpath.GetValue(nodePath + "[" + i + "]" + "/link[@rel='edit']", "href")))
				{
					role = xpath.GetValue(nodePath + "[" + i + "]" + "/gAcl:role", "value");
					scope = xpath.GetValue(nodePath + "[" + i + "]" + "/gAcl:scope", "value");
					type = xpath.GetValue(nodePath + "[" + i + "]" + "/gAcl:scope", "type");
					break;
				}
			}
			
			// Whether the entry was found is decided on type alone, after the loop has finished.
			if(ErrorContext.fY(type))
				throw ApiErrorFactory.Create("DocsACLUpdateException", "The specified Id of the ACL entry cannot be found.");
			
			// Scope and type are never taken from the input, so only the role can change; when the
			// role input fails the fY test, the role read from the feed is sent back unchanged.
			if(!ErrorContext.fY(l.GetInput("role")))
				role = l.GetInput("role");
				
			scopeType = BuildAclEntryXml(role.ToLower(), scope, type.ToLower());	
			
			// do a PUT on the returned uri here to update
			uri = aclid;
			acl = "";
			try
			{
				acl = SendRequestWithVersion(GoogleServiceBase.UpdateAction, scopeType, s, uri, "3.0");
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
			
			xpath = new RssDataQuery(l, acl);
			
			// now we parse the information we just added and store it to be returned as output
			if(xpath.GetCurrentContent().Equals("entry"))
			{
				// As in the add operation, outputs, success and the log line appear only when the
				// reply is an entry; otherwise the method returns with no outputs.
				l.AddOutput("aclid", xpath.GetValue("/entry/link[@rel='edit']", "href"));
				l.AddOutput("updated", xpath.GetValue("/entry/updated", null));
				l.AddOutput("title", xpath.GetValue("/entry/title", null));
				l.AddOutput("role", xpath.GetValue("/entry/gAcl:role", "value"));
				l.AddOutput("scope", xpath.GetValue("/entry/gAcl:scope", "value"));
				l.AddOutput("type", xpath.GetValue("/entry/gAcl:scope", "type"));
				
				l.AddOutput("success", "True");
				// The log text uses the scope read from the feed, since the input never supplies a
				// scope here.
				l.Log(scope + " updated success", null);
			}
		}

		/// <summary>
		/// role is the only optional input, and it is the only field of the entry this operation
		/// can change.
		/// </summary>
		public string GetDescription()
		{
			var sbXml = new TextBuilder();
			sbXml.Append("<mirorel:info desc='Update the ACL of Google Docs.'>");
			sbXml.Append(GoogleServiceBase.NamespaceDeclarationXml);
			sbXml.Append(GoogleServiceBase.AuthTokenInputXml);
			sbXml.Append(GoogleServiceBase.EmailInputXml);
			sbXml.Append(GoogleServiceBase.PasswordInputXml);
			sbXml.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			sbXml.Append("<input name='aclid'       desc='The id of the ACL entry.' required='true' />");
			sbXml.Append("<input name='role'        desc='The role of the ACL entry.' values='owner,writer,reader' def='reader' />");
			sbXml.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			sbXml.Append("<output name=acl          desc='The id of the ACL entry.' />");
			sbXml.Append("<output name=updated      desc='The updated time of the ACL entry.' />");
			sbXml.Append("<output name=title        desc='The title of the ACL entry.' />");
			sbXml.Append("<output name=role         desc='The role of the ACL entry.' />");
			sbXml.Append("<output name=scope        desc='The scope of the ACL entry.' />");
			sbXml.Append("<output name=success      desc='Indication that the operation was successfully completed.'  />");
			sbXml.Append("</mirorel:info>");
			string sXml = sbXml.ToString();
			return sXml;
		}
	}
}
