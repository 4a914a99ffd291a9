/*
 * Lists every entry of a resource's access-control list. The id input is cut at its last slash,
 * appended with '/acl' to DefaultFeedUrl, and fetched with the get action at protocol version 3.0.
 * The returned feed is parsed with RssDataQuery, and each /feed/entry is visited in order. For
 * each entry, its edit link, updated time, title, role, scope value and scope type are added as
 * outputs, followed by a numbered log line.
 */
using System;
using System.Data;
using System.Data.Common;

namespace GoogleSheets
{
	/// <summary>
	/// Get all ACL entries of the ACL for a document, file, or collection.
	/// </summary>
	internal class AclListOperation : DocsServiceBase, IApiMethod
	{
		public void Execute(IRequestContext l)
		{
			string s;
			string uri;
			string id;
			string acl;
			RssDataQuery xpath;
			string nodePath;
			int length;
			int i;
			if(ErrorContext.s())
			{
				ErrorContext.OU(l, null);
			}
			agt = l;
			s = GetAuthToken(l, DocsServiceBase.DocumentKindTerm);
			uri = DocsServiceBase.DefaultFeedUrl;
			id = l.GetInput("id");
			if(ErrorContext.fY(id))
				throw ApiErrorFactory.Create("DocsACLListException", "The Id must be specified.");
			
			// we need just the resource id for the feed
			string parentId = StringHelper.SubstringFrom(id, id.LastIndexOf("/"));
			
			// Unlike the add operation, no query string is appended; the feed is read with a plain
			// get.
			uri = uri + parentId + "/acl";
			// use GET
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

			// parse results
			xpath = new RssDataQuery(l, acl);
			
			nodePath = "/feed/entry";
			// CountPaths gives the number of entries; with none, the loop does not run, so no
			// outputs and no log lines are produced and no error is raised.
			length = xpath.CountPaths(nodePath);
			// XPath positions start at 1, so the loop runs from 1 to length inclusive; with 3
			// entries it queries /feed/entry[1], /feed/entry[2] and /feed/entry[3].
			for(i=1; i<=length; i++)
			{
				// Each set of values is attached to entry i before Log closes that row, so all six
				// outputs must be set ahead of it.
				l.AddOutput("aclid", xpath.GetValue(nodePath + "[" + i + "]" + "/link[@rel='edit']", "href"));
				l.AddOutput("updated", xpath.GetValue(nodePath + "[" + i + "]" + "/updated", null));
				l.AddOutput("title", xpath.GetValue(nodePath + "[" + i + "]" + "/title", null));
				// Role and scope are read from the value attribute, and type from the type
				// attribute of the same gAcl:scope element.
				l.AddOutput("role", xpath.GetValue(nodePath + "[" + i + "]" + "/gAcl:role", "value"));
				l.AddOutput("scope", xpath.GetValue(nodePath + "[" + i + "]" + "/gAcl:scope", "value"));
				l.AddOutput("type", xpath.GetValue(nodePath + "[" + i + "]" + "/gAcl:scope", "type"));
				l.Log("Item #" + i, null);
			}
		}

		/// <summary>
		/// The outputs declared here are the six written per entry in the loop above; no success
		/// output is declared or set.
		/// </summary>
		public string GetDescription()
		{
			var sbXml = new TextBuilder();
			sbXml.Append("<mirorel:info desc='Get all ACL entries of the ACL for a document, file, or collection.'>");
			sbXml.Append(GoogleServiceBase.NamespaceDeclarationXml);
			sbXml.Append(GoogleServiceBase.AuthTokenInputXml);
			sbXml.Append(GoogleServiceBase.EmailInputXml);
			sbXml.Append(GoogleServiceBase.PasswordInputXml);
			sbXml.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			sbXml.Append("<input name='id'          desc='The id of the documents, folder.' required='true' />");
			sbXml.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			sbXml.Append("<output name=aclid        desc='The id of the ACL entry.' />");
			sbXml.Append("<output name=updated      desc='The updated time of the ACL entry.' />");
			sbXml.Append("<output name=title        desc='The title of the ACL entry.' />");
			sbXml.Append("<output name=role         desc='The role of the ACL entry.' />");
			sbXml.Append("<output name=scope        desc='The scope of the ACL entry.' />");
			sbXml.Append("<output name=type         desc='The scope type of the ACL entry.' />");
			sbXml.Append("</mirorel:info>");
			string sXml = sbXml.ToString();
			return sXml;
		}
	}
}
