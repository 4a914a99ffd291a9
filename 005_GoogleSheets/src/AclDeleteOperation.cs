/*
 * Deletes one ACL entry. The aclid input is used unchanged as the request URI and sent with the
 * delete action at protocol version 3.0. Success is output and logged only after that call
 * returns. The part of aclid after its last slash is used only to make the log text.
 */
using System;
using System.Data.Common;

namespace GoogleSheets
{
	/// <summary>
	/// Delete an entry from the ACL of Google Docs.
	/// </summary>
	internal class AclDeleteOperation : DocsServiceBase, IApiMethod
	{
		public void Execute(IRequestContext l)
		{
			string s;
			string aclid;
			string titleValue;
			string uri;
			string acl;
			if(ErrorContext.s())
			{
				ErrorContext.OU(l, null);
			}
			agt = l;
			s = GetAuthToken(l, DocsServiceBase.DocumentKindTerm);
			aclid = l.GetInput("aclid");
			if(ErrorContext.fY(aclid))
				throw ApiErrorFactory.Create("DocsACLDeleteException", "The ACL Id must be specified.");
				
			// The +1 moves the start of the cut past the last slash itself; with no slash,
			// LastIndexOf gives -1 and the start becomes 0, the whole aclid.
			titleValue = ErrorContext.fi(StringHelper.SubstringFrom(aclid, aclid.LastIndexOf("/") + 1));
			
			// there should be no need to urlencode the aclid
			uri = aclid;
			
			// use DELETE
			acl = "";
			try
			{
				acl = SendRequestWithVersion(GoogleServiceBase.DeleteAction, null, s, uri, "3.0");
				// The output and the log line sit inside the try, so they happen only if the
				// delete call returns without throwing.
				l.AddOutput("success", "true");
				l.Log("Delete " + titleValue, null);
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
		}

		/// <summary>
		/// aclid is the only input this operation declares beyond the shared ones, and success is
		/// its only output.
		/// </summary>
		public string GetDescription()
		{
			var sbXml = new TextBuilder();
			sbXml.Append("<mirorel:info desc='Delete an entry from the ACL of Google Docs.'>");
			sbXml.Append(GoogleServiceBase.NamespaceDeclarationXml);
			sbXml.Append(GoogleServiceBase.AuthTokenInputXml);
			sbXml.Append(GoogleServiceBase.EmailInputXml);
			sbXml.Append(GoogleServiceBase.PasswordInputXml);
			sbXml.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			sbXml.Append("<input name='aclid'       desc='The id of the ACL entry.' required='true' />");
			sbXml.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			sbXml.Append("<output name=success      desc='Indication that the operation was successfully completed.'  />");
			sbXml.Append("</mirorel:info>");
			string sXml = sbXml.ToString();
			return sXml;
		}
	}
}
