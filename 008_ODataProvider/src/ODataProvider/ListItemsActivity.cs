/*
 * Reads the items of a SharePoint list or library through the list items SOAP call and emits one
 * row per item. Execute turns the inputs into connection settings on an IOptionWriterPublic
 * request and runs listItems with ParseResponse=false. It then reads the raw SOAPResponse and
 * feeds it to an XmlItemReader. The reader's path map turns each row's ows_ attributes into sps:
 * fields and the paging attribute into itemmarker. SetItemField and ParseLookupValue map raw field
 * names and lookup values to the documented outputs.
 */
using System;
using System.Collections.Generic;

namespace ODataProvider
{
	internal class ListItemsActivity : ConnectionCommandBase, IJsonStringWriter
	{
		/// <summary>
		/// Set at the start of Execute so that WritePacked can pass it to CertificateFilter.
		/// </summary>
		private CommandArguments rsbevent;

		public void Execute(CommandArguments rsbevent)
		{
			this.rsbevent = rsbevent;
			IOptionWriterPublic request = new IOptionWriterPublic(this);
			XmlItemReader proc = new XmlItemReader( rsbevent );
			proc.SetCacheContent(true);
			SharePointConnectionBuilder.WriteOptionsPublic(rsbevent, request);
			
			if(StringHelper.usePlatformHttpClient())
			{
				StringHelper.preparePlatformHttpClient(rsbevent, null);
				request.setOptionalConnectionSetting("UsePlatformHTTPClient=true");
			}
			
			if(StringHelper.isEmpty(rsbevent.get("list")))
			{
				request.setListName(rsbevent.get("library"));
			}
			else
			{
				request.setListName(rsbevent.get("list"));
			}

			// "*" means all fields and is sent as an empty IncludedFields list; otherwise spaces
			// become underscores, so "Due Date,Title" becomes "Due_Date,Title".
			String fields = rsbevent.get("fields").Equals("*") ? "" : rsbevent.get("fields").Replace(" ", "_");

			if(!StringHelper.isEmpty(rsbevent.get("viewid"))) 
			{
				request.setOptionalConnectionSetting("ViewId="+rsbevent.get("viewid"));
			}
			if(!StringHelper.isEmpty(rsbevent.get("queryoptions"))) 
			{
				request.setOptionalConnectionSetting("QueryOptions="+rsbevent.get("queryoptions"));
			}
			if(!StringHelper.isEmpty(rsbevent.get("subfolder"))) 
			{
				request.setOptionalConnectionSetting("Subfolder="+rsbevent.get("subfolder"));
			}
			if(!StringHelper.isEmpty(rsbevent.get("expandrecurrence"))) 
			{
				request.setOptionalConnectionSetting("ExpandRecurrence="+rsbevent.get("expandrecurrence"));
			}
			if(!StringHelper.isEmpty(rsbevent.get("itemmarker"))) 
			{
				request.setItemMarker(StringHelper.toText(rsbevent.get("itemmarker")));
			}
				
			if(!StringHelper.isEmpty(rsbevent.get("filter"))) 
			{
				request.setFilter(rsbevent.get("filter"));
			}

			// maxresults is used only when no viewid is given, and -1 leaves RowLimit unset. For
			// example, maxresults 50 with no viewid sends RowLimit=50, while the same value
			// alongside a viewid is ignored.
			maxresults = -1;
			if(!StringHelper.isEmpty(rsbevent.get("maxresults")) && StringHelper.isEmpty(rsbevent.get("viewid"))) maxresults = StringHelper.toInt(rsbevent.get("maxresults"));
			if(maxresults != -1) 
			{
				request.setOptionalConnectionSetting("RowLimit=" + maxresults);
			}

			// Called with a bare name, setOptionalConnectionSetting returns that setting's current
			// value. The HttpCookies value read here is written back just before listItems runs.
			String cookies = request.setOptionalConnectionSetting("HttpCookies");
			request.setOptionalConnectionSetting("IncludedFields="+fields);
			
			// Matching is case-insensitive. filesandfolders sets no Scope, and any unrecognised
			// value also leaves Scope unset.
			if(!StringHelper.isEmpty(rsbevent.get("folderoption"))) 
			{
				String folderoption = rsbevent.get("folderoption").ToLower();
			
				if(folderoption.Equals("filesonly"))
				{
					request.setOptionalConnectionSetting("Scope=FilesOnly");
				}
				else if(folderoption.Equals("filesandfolders"))
				{
					//The default in the code is FilesAndFolders If you let it default,
					//you don't need to set it here
				}
				else if(folderoption.Equals("recursive"))
				{
					request.setOptionalConnectionSetting("Scope=Recursive");
				}
				else if(folderoption.Equals("recursiveall"))
				{
					request.setOptionalConnectionSetting("Scope=RecursiveAll");
				}
			}

			String soapResponse;			
			try
			{
				// The reply is not parsed by the request; it is read back as raw text from
				// SOAPResponse and parsed by the XmlItemReader below.
				request.setOptionalConnectionSetting("ParseResponse=false");
				if(!StringHelper.isEmpty(cookies))
				{
					request.setOptionalConnectionSetting("HttpCookies="+cookies);
				}
				request.listItems();
				SharePointConnectionBuilder.LogDiagnostics(rsbevent, request);
				soapResponse = request.setOptionalConnectionSetting("SOAPResponse");
			}
			catch (BatchException e)
			{
				// Every BatchException is logged with the request's diagnostics and then wrapped
				// in a ClientException; unlike ListAttachmentsActivity, none is treated as
				// ignorable.
				SharePointConnectionBuilder.LogDiagnosticsWithException(rsbevent, request, e);
				throw new ClientException(e);
			}

			NameValueStore tree = new NameValueStore();
			// Each internalname# entry maps the row attribute ows_Name to the field sps:Name, so
			// an internal name of Title maps row@ows_Title to sps:Title.
			int len = rsbevent.GetFieldCount("internalname");
			for(int i = 0; i < len; ++i)
			{
				String prop = "ows_" + rsbevent.GetField("internalname", i);

				tree.put("/Envelope/Body/GetListItemsResponse/GetListItemsResult/listitems/data/row@" + prop,
							prop.Replace("ows_", "sps:"));
			}
			// The ListItemCollectionPositionNext attribute on the data element is mapped to
			// itemmarker, the same name as the input that setItemMarker takes on a later call.
			tree.put("/Envelope/Body/GetListItemsResponse/GetListItemsResult/listitems/data@ListItemCollectionPositionNext",
							"itemmarker");

			// Rows are read from each data/row element. FinishRow is called only once the whole
			// response has been fed to the reader.
			proc.SetRootPath(tree, "/Envelope/Body/GetListItemsResponse/GetListItemsResult/listitems/data/row", false);
			proc.FeedString(soapResponse);
			proc.FinishRow();
		}

		public String GetDescription()
		{
			return this.GetInfoXml();
		}
        protected internal virtual String GetDefaultFields()
        {
            return "";
        }
        protected internal virtual String GetInfoXml()
        {
            String info = "<mirorel:info desc='Lists all the items in a list on a SharePoint site.'>" +
											DescriptionBuilder.build(SharePointConnectionBuilder.ProviderAlias) +
											SharePointConnectionBuilder.FullInputsSchema +
											SharePointConnectionBuilder.ListInputSchema +
											"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" +
											"<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"+
											"<input name=fields    \t\tdesc='Comma separated list of item fields that should be included in the results. Use \"*\" to list all available fields.'/>" +
											"<input name=filter        desc='The filter used to search the items. Use CAML query string.'/>" +
											"<input name=queryoptions  desc='The full QueryOptions element to submit to SharePoint.'/>" +
											"<input name=subfolder     desc='The subfolder url of the specified list. This must contain the path to the folder which will include the List value. For instance \"List1/SubFolder1\". Set to \"*\" to get all.'/>" + 
											"<input name=maxresults    desc='The maximum number of results for the service to return per request. Default -1 means get all.' default='-1' />" +
											"<input name=expandrecurrence    desc='Wheter or not to expand recurrence on calendar events. Enter either true or false.' default='False' />" +
											"<input name=nextpage      desc='The next page token of this page.' />" +
											"<input name=folderoption  desc='How to handle folders. Use either FilesOnly, FilesAndFolders, Recursive, or RecursiveAll.' default='RecursiveAll' />" +
											"<input name=viewid        desc='An optional view id to specify when retrieving data.' />" +
											"<input name=internalname# desc='The internal names of the attributes for the item.' />" +
											"<output name=title        desc='The title of the item.'/>" +
											"<output name=id           desc='The ID of the item.' />" +
											"<output name=modifiedby   desc='The person who modified the item.'/>" +
											"<output name=createdby    desc='The person who created the item.'/>" +
											"<output name=created      desc='The date when the item was created.'/>" +
											"<output name=modified     desc='The date when the item was modified.'/>" +
											"<output name=version      desc='The version of the item.'/>" +
											"<output name=contenttype  desc='The content type of the item.'/>" +
											"<output name=moderationstatus  desc='The moderation status of the item.'/>" +
											"<output name=nextpage      desc='The next page token of current result page.' />" +
											"</mirorel:info>";
			return info;
		}

		/// <summary>
		/// Names are lowered first, so matching is case-insensitive. editor and author pass through
		/// ParseLookupValue, encodedabsurl is written as absurl, and unknown names are ignored.
		/// </summary>
		protected internal virtual void SetItemField(CommandArguments e, String name, String value)
		{
			name = name.ToLower();
			if(name.Equals("id"))
			{
				e.put("id", value);
			}
			else if(name.Equals("title"))
			{
				e.put("title", value);
			}
			else if(name.Equals("editor"))
			{
				e.put("modifiedby", ParseLookupValue(value));
			}
			else if(name.Equals("author"))
			{
				e.put("createdby", ParseLookupValue(value));
			}
			else if(name.Equals("created"))
			{
				e.put("created", value);
			}
			else if(name.Equals("modified"))
			{
				e.put("modified", value);
			}
			else if(name.Equals("_uiversionstring"))
			{
				e.put("version", value);
			}
			else if(name.Equals("contenttype"))
			{
				e.put("contenttype", value);
			}
			else if(name.Equals("encodedabsurl"))
			{
				e.put("absurl", value);
			}
			else if(name.Equals("_moderationstatus"))
			{
				// Moderation codes 0, 1 and 2 become Approved, Rejected and Pending; any other
				// code writes nothing.
				if(value.Equals("0"))
				{
					e.put("moderationstatus", "Approved");
				}
				else if(value.Equals("1"))
				{
					e.put("moderationstatus", "Rejected");
				}
				else if(value.Equals("2"))
				{
					e.put("moderationstatus", "Pending");
				}
			}
		}

		public void WriteString(String text) { }

		public void WriteNumbered(int code, String text) { }

		public void WriteTriple(int code, String text, String nativecode, String nativetext) { }

		public void WritePacked(byte[] data, String widths, String heights, String density, bool[] cancelflag)
		{ 
			try {
				cancelflag[0] = CertificateFilter.displayimage(rsbevent, data, cancelflag[0]);
			} catch (System.Exception) { cancelflag[0] = false; }
		}

		public void WriteTail(String asyncid) { }

		/// <summary>
		/// Returns the text after the first ";#", so "12;#Editor" gives "Editor". Null or empty
		/// input, and input without the separator, are returned unchanged.
		/// </summary>
		internal static String ParseLookupValue(String line)
		{
			int i;
			if(StringHelper.isEmpty(line)) 
			{
				return line;
			}
			else if((i = line.IndexOf(";#")) < 0)
			{
				return line;
			}
			
			return TextHelper.substring(line, i + 2);
		}

		// Private int for max results
		private int maxresults = - 1;
	}
}
