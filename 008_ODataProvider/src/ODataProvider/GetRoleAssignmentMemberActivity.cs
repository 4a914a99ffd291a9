/*
 * Fetches the member of a role assignment on a SharePoint list or list item over the REST API and
 * emits its properties as one output row. Execute keeps the arguments in a field, builds a
 * connector around a SoapResponseParser that calls back into this object, and sends a GET. The
 * parser reports each parsed entry through IParseListener.tH, which hands it to
 * ReadMemberProperties. That method copies the entry into the same arguments and emits them. The
 * rsbevent field must therefore be set before the request runs, because the callback writes to it.
 */
using System;

namespace ODataProvider
{
	internal class GetRoleAssignmentMemberActivity : ConnectionCommandBase, IParseListener
	{
		/// <summary>
		/// Set by Execute and read by the parse callback; it carries both the inputs and the output
		/// row.
		/// </summary>
		private CommandArguments rsbevent;
		
		public void Execute(CommandArguments rsbevent)
		{
			this.rsbevent = rsbevent;
			SoapResponseParser proc = new SoapResponseParser( this, true );
			SharePointConnector wsp = new SharePointConnector( rsbevent, proc );
			wsp.Configure();
			
			// A non-empty memberdeferred value is used as the request URL as it is; listname,
			// itemid and principalId are then neither read nor checked.
			string _uri = rsbevent.get("memberdeferred");
			
			if(StringHelper.isEmpty(_uri))
			{
				String listname = rsbevent.get("listname");
				String itemid = rsbevent.get("itemid");
				String principalId = rsbevent.get("principalId");
			
				if(StringHelper.isEmpty(listname)) 
				{
					throw ErrorMessages.CreateError("SharePointException", "An list name must be specified.", new object[0]);
				}
				if(StringHelper.isEmpty(principalId)) 
				{
					throw ErrorMessages.CreateError("SharePointException", "An RoleAssignment principal id must be specified.", new object[0]);
				}
			
				// With an item id the URL targets that item's role assignments, otherwise the
				// list's own. The encoded values fill the placeholders in order: list name, then
				// item id if present, then principal id.
				if(!StringHelper.isEmpty(itemid))
				{
					_uri = StringHelper.format(wsp.GetApiUrl() +
						"/lists/getbytitle('{0}')/items('{1}')/roleassignments/getbyprincipalid({2})/member",
							wsp.EncodePlusSigns(new string[] { listname, itemid, principalId }));
				}
				else
				{
					_uri = StringHelper.format(wsp.GetApiUrl() +
						"/lists/getbytitle('{0}')/roleassignments/getbyprincipalid({1})/member",
						wsp.EncodePlusSigns(new string[] { listname, principalId }));
				}
			}
			
			wsp.ExecuteRequest(rsbevent, _uri, "GET", null);
			
			// Errors the parser recorded during the request are rethrown only after ExecuteRequest
			// returns, so a parse failure surfaces as an exception from Execute.
			if(proc.GetError() != null)
			{
				throw proc.GetError();
			}
		}
		
		public String GetDescription()
		{
			String info = "<mirorel:info desc='Get the member for the specified the RoleAssignment'>" +
										  DescriptionBuilder.build(SharePointConnectionBuilder.ProviderAlias) +
										  SharePointConnectionBuilder.FullInputsSchema +
										  "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" +
										  "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"+
										  "<input name=listname                        desc='A string that contains the name of the list.' />" +
										  "<input name=itemid                          desc='A string that contains the id of the item.' />" +
										  "<input name=principalId                     desc='' />" +

										  "<output name=loginname                      desc='' />" +
										  "<output name=title                          desc='' />" +
										  "<output name=id                             desc='' />" +
										  "<output name=type                           desc='' />" +
										  "<output name=description                    desc='' />" +
										  "</mirorel:info>";
										
			return info;
		}

		void IParseListener.tH(ParsedEntry entry) { ReadMemberProperties(entry); }

		public void ReadMemberProperties(ParsedEntry message)
		{
			// Property names and values are parallel lists read at the same index. Only id,
			// loginname, title and description are copied, matched case-insensitively; any other
			// property is dropped.
			for (int i = 0; i < message.propertyNames.size(); i++)
			{
				String name = (String)message.propertyNames.get(i);
				Object obj = message.propertyValues.get(i);

				if (StringHelper.equalsIgnoreCase("id", name))
					rsbevent.put("id", (String)obj);
				else if (StringHelper.equalsIgnoreCase("loginname", name))
					rsbevent.put("loginname", (String)obj);
				else if (StringHelper.equalsIgnoreCase("title", name))
					rsbevent.put("title", (String)obj);
				else if (StringHelper.equalsIgnoreCase("description", name))
					rsbevent.put("description", (String)obj);
			}
			// type comes from the entry itself, not from its property list. cloneandexpire then
			// emits the row, once for each entry the parser reports.
			rsbevent.put("type", message.type);
			rsbevent.cloneandexpire();
		}
	}
}
