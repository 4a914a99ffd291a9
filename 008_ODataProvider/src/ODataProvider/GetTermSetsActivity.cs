/*
 * Calls the SharePoint taxonomy SOAP web service to read either term sets or the child terms of
 * one term, and emits one output row per record in the reply. Execute builds the service URL from
 * siteurl. IsTermSetsRequest picks the operation by whether termid is empty, and Execute sends the
 * SOAP 1.2 envelope built by the matching request builder. The result elements in the reply carry
 * XML as text, so Execute parses that text again with a second DocumentMapper. handleElementArray
 * then copies each record's fields onto the shared arguments and emits them.
 */
using System;
using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>
	/// Holds no fields; all state flows through the CommandArguments passed to Execute.
	/// </summary>
	internal class GetTermSetsActivity : ConnectionCommandBase
	{
		public string GetDescription()
		{
			string info = "<mirorel:info desc='Get Term sets from a specified term.'>" +
										  DescriptionBuilder.build(SharePointConnectionBuilder.ProviderAlias) +
										  SharePointConnectionBuilder.FullInputsSchema +
										  "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" +
										  "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"+
										  "<input name=termsetid              desc='The termSetId of the specified term.' required='true'/>" +
										  "<input name=termstoreid            desc='TermStore IDs that TermSets belong to.' required='true'/>" +
										  "<input name=termid                 desc='Term ID in this termSet, this input is required if you want to get child terms in a specified term.'/>" +
										  "<input name=lcid                   desc='Locale ID.' default='1033'/>" +
										  "<input name=datetime               desc='The last edit time of TermSets stored on the client (Format:YYYY-MM-DDThh:mm:ss).' default='1900-01-01T00:00:00'/>" +
										  "<input name=version                desc='The version of the server that each TermSet was downloaded from (always 1 unless the client doesn't have the TermSet, then it is 0).' default='1'/>" +
										  "<output name=id                    desc='Identifier of term.' />" +
										  "<output name=description           desc='Term set description.' />" +
										  "<output name=nameinrequestedlang   desc='Term set name in the language requested by the client.' />" +
										  "<output name=isopen                desc='Boolean describing if the term set is open.' />" +
										  "<output name=deprecated            desc='Boolean describing if the term is deprecated.' />" +
										  "<output name=internalid            desc='Internal identifier for term.' />" +
										  "<output name=termsetcontact        desc='Term set contact.' />" +
										  "<output name=containerdesc         desc='Container node for description.' />" +
										  "<output name=singletermlabeldesc   desc='This fully describes a single term label.' />" +
										  "<output name=isdefaultlabel        desc='Boolean describing if the term label is the default term label.' />" +
										  "<output name=termlabelvalue        desc='Term label value. ' />" +
										  "<output name=belongsto             desc='This item describes a term set to which a term belongs.' />" +
										  "<output name=istaggingavailable    desc='Boolean describing if the term set is available for tagging.' />" +
										  "<output name=termsetid             desc='Identifier of term set.' />" +
										  "<output name=pertainingtoterm      desc='Identifier of term that this term set information is pertaining to.' />" +
										  "<output name=termpath              desc='Term path of term with term labels.' />" +
										  "<output name=termpathoftermwithIds desc='Term path of term with identifiers.' />" +
										  "<output name=childterms            desc='A string value that indicates a custom sort order for the child terms of the term identified by pertainingToTerm.' />" +
										  "<output name=haschildterms         desc='Be true if the term has child terms.' />" +
										  "<output name=wssidlist             desc='List of WssIds.' />" +
										  "</mirorel:info>";

			return info;
		}

		public void Execute(CommandArguments rsbevent)
		{
	
			// Build the url of the taxonomy web service.
			string url = rsbevent.get("siteurl");

			// A slash is added only when missing, so a siteurl ending in sites/a or in sites/a/
			// both become sites/a/_vti_bin/taxonomyclientservice.asmx.
			if (!url.EndsWith("/"))
				url += "/";
			url += "_vti_bin/taxonomyclientservice.asmx";

			string termSetId = rsbevent.get("termSetId");
			string termStoreId = rsbevent.get("termStoreId");
			string lcid = rsbevent.get("lcid");
			string dateTime = rsbevent.get("dateTime");
			string version = rsbevent.get("version");
			string termId = rsbevent.get("termid");

			String cookies = rsbevent.get("cookies");
	
			HttpRequest request = new HttpRequest(rsbevent);
	
			request.setUrl(url);
    
			// Only one cookie is handled: the string is split at its first '=' into a name and a
			// value, so session=abc gives the name session and the value abc.
			if(!StringHelper.isEmpty(cookies))
			{
				NameValueStore httpcookies = new NameValueStore();
				Object name = TextHelper.substring(cookies, 0, cookies.IndexOf("="));
				Object value = TextHelper.substring(cookies, cookies.IndexOf("=") + 1);
				httpcookies.put(name, value);
				request.setCookies(httpcookies);
			}

			request.setContentType("application/soap+xml");
			// An empty termid selects GetTermSets; any non-empty termid selects
			// GetChildTermsInTerm, which does not use the dateTime or version inputs.
			if(!IsTermSetsRequest(rsbevent))
			{
				request.invoke(GetChildTermsInTermSoapRequest(termStoreId, termSetId, lcid, termId));
			}
			else
			{
				request.invoke(GetTermSetsSoapRequest(termStoreId, termSetId, lcid, dateTime, version));
			}

			// If close throws after a response body was received, that body becomes the
			// ClientException message so the server's fault text is kept; otherwise the original
			// exception is wrapped.
			try
			{
				request.close();
			}
			catch (System.Exception e)
			{
				if (!StringHelper.isEmpty(request.getSoapResponse()))
					throw new ClientException(request.getSoapResponse());
				throw new ClientException(e);
			}
	
			// Nothing to parse without a response.
			if (StringHelper.isEmpty(request.getSoapResponse()))
				return;
	
			/* Parse the response to extract all the term sets from the store based on the IDs.*/
			DocumentMapper tree = new DocumentMapper(rsbevent, request.getSoapResponse());
		
			// Each result element holds XML as text, so it is loaded into a new DocumentMapper
			// over that text, with DefaultOutputAll=true set before records are read.
			if(IsTermSetsRequest(rsbevent))
			{
				String result = StringHelper.toText(tree.GetCombinedText("/soap:Envelope/soap:Body/GetTermSetsResponse/GetTermSetsResult"));
				// Term set records and server timestamp nodes both go through handleElementArray,
				// so the rows from the T elements come first and the rows from the Node elements
				// follow in the same output.
				String serverTimeStamp = StringHelper.toText(tree.GetCombinedText("/soap:Envelope/soap:Body/GetTermSetsResponse/serverTermSetTimeStampXml"));
				if(!StringHelper.isEmpty(result))
				{
					tree = new DocumentMapper(rsbevent, result);
					tree.SetConfig("DefaultOutputAll=true");
					// Each T element under /Container/TermStore becomes one record; the
					// child-terms reply below is read at /TermStore/T, with no Container wrapper.
					EventQueue nodes = tree.ReadRecords("/Container/TermStore/T");
					handleElementArray(rsbevent, nodes);
				}
				if(!StringHelper.isEmpty(serverTimeStamp))
				{
					tree = new DocumentMapper(rsbevent, serverTimeStamp);
					tree.SetConfig("DefaultOutputAll=true");
					EventQueue nodes = tree.ReadRecords("/Container/Node");
					handleElementArray(rsbevent, nodes);
				}
			}
			else
			{
				String childTerms = StringHelper.toText(tree.GetCombinedText("/soap:Envelope/soap:Body/GetChildTermsInTermResponse/GetChildTermsInTermResult"));
				if(!StringHelper.isEmpty(childTerms))
				{
					tree = new DocumentMapper(rsbevent, childTerms);
					tree.SetConfig("DefaultOutputAll=true");
					EventQueue nodes = tree.ReadRecords("/TermStore/T");
					handleElementArray(rsbevent, nodes);
				}
			}
		}
	
		/// <summary>
		/// Execute calls this both when building the request and when reading the reply, so the
		/// operation sent and the response path read always agree.
		/// </summary>
		private bool IsTermSetsRequest(CommandArguments rsbevent)
		{
			return StringHelper.isEmpty(rsbevent.get("termid"));
		}
	
		/// <summary>
		/// sharedServiceId receives the termStoreId input. Each list-valued parameter is an XML
		/// fragment passed through escapeXml, so the service gets, for example,
		/// &lt;sspIds&gt;&lt;sspId&gt;X&lt;/sspId&gt;&lt;/sspIds&gt; as the escaped text content of
		/// sharedServiceIds. An empty input still leaves its element present but empty.
		/// </summary>
		private String GetTermSetsSoapRequest(String sharedServiceId, String termSetId, String lcid, String dateTime, String version)
		{
			CamlStringBuilder buf = new CamlStringBuilder();
			buf.append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
			buf.append("<soap12:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:soap12=\"http://www.w3.org/2003/05/soap-envelope\">");
			buf.append("<soap12:Body>");
			buf.append("<GetTermSets xmlns=\"http://schemas.microsoft.com/sharepoint/taxonomy/soap/\">");
			
			buf.append("<sharedServiceIds>");
			if(!StringHelper.isEmpty(sharedServiceId)) 
			{
				buf.append(StringHelper.escapeXml("<sspIds><sspId>" + sharedServiceId + "</sspId></sspIds>"));
			}
			buf.append("</sharedServiceIds>");
			
			buf.append("<termSetIds>");
			if(!StringHelper.isEmpty(termSetId)) 
			{
				buf.append(StringHelper.escapeXml("<termSetIds><termSetId>" + termSetId + "</termSetId></termSetIds>"));
			}
			buf.append("</termSetIds>");
						
			// lcid is a single plain value rather than a wrapped fragment, so it is written into
			// its element without escaping.
			buf.append("<lcid>");
			if(!StringHelper.isEmpty(lcid))
			{
				buf.append(lcid);
			}
			buf.append("</lcid>");
			
			buf.append("<clientTimeStamps>");
			if(!StringHelper.isEmpty(dateTime)) 
			{
				buf.append(StringHelper.escapeXml("<dateTimes><dateTime>" + dateTime + "</dateTime></dateTimes>"));
			}
			buf.append("</clientTimeStamps>");
			
			buf.append("<clientVersions>");
			if(!StringHelper.isEmpty(version)) 
			{
				buf.append(StringHelper.escapeXml("<versions><version>" + version + "</version></versions>"));
			}
			buf.append("</clientVersions>");
		
			buf.append("</GetTermSets></soap12:Body></soap12:Envelope>");
			
			return buf.ToString();
		}
	

		/// <summary>
		/// Builds the GetChildTermsInTerm envelope. termSetId, lcid and termId are written as raw
		/// element text without escapeXml, and an empty value leaves its element empty.
		/// </summary>
		private String GetChildTermsInTermSoapRequest(String sharedServiceId, String termSetId, String lcid, String termId)
		{
			CamlStringBuilder buf = new CamlStringBuilder();
			buf.append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
			buf.append("<soap12:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:soap12=\"http://www.w3.org/2003/05/soap-envelope\">");
			buf.append("<soap12:Body>");
			buf.append("<GetChildTermsInTerm xmlns=\"http://schemas.microsoft.com/sharepoint/taxonomy/soap/\">");
			buf.append("");
			if(!StringHelper.isEmpty(sharedServiceId))
			{
				buf.append(sharedServiceId);
			}
			buf.append("");
			buf.append("<termSetId>");
			if(!StringHelper.isEmpty(termSetId))
			{
				buf.append(termSetId);
			}
			buf.append("</termSetId>");
			buf.append("<lcid>");
			if(!StringHelper.isEmpty(lcid))
			{
				buf.append(lcid);
			}
			buf.append("</lcid>");	
			buf.append("<termId>");
			if(!StringHelper.isEmpty(termId))
			{
				buf.append(termId);
			}
			buf.append("</termId>");		   
			buf.append("</GetChildTermsInTerm></soap12:Body></soap12:Envelope>");
			
			return buf.ToString();
		}

		// Loop through the element array.
		private void handleElementArray(CommandArguments rsbevent, EventQueue nodes)
		{
			for(int i=0; i<nodes.size(); ++i)
			{
				// Each record is a NameValueStore of field names to values. A record with no
				// entries adds nothing and is not emitted.
				NameValueStore props = (NameValueStore)nodes.get(i);
				KeyEnumerator enu = props.keys();
				while(enu.hasNext())
				{	
					Object keyobj = enu.next();
					String key = keyobj.ToString();
					Object value = props.get(keyobj);
					
					// Recognised keys are matched case-insensitively and written under their
					// lowercase output name, so TermSetId becomes termsetid. Any other key is
					// written exactly as it arrived.
					if(TextHelper.equalsIgnoreCase(key, "id"))
						rsbevent.put("id", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "description"))
						rsbevent.put("description", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "nameinrequestedlang"))
						rsbevent.put("nameinrequestedlang", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "isopen"))
						rsbevent.put("isopen", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "istaggingavailable"))
						rsbevent.put("istaggingavailable", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "deprecated"))
						rsbevent.put("deprecated", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "internalid"))
						rsbevent.put("internalid", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "termsetcontact"))
						rsbevent.put("termsetcontact", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "wssidlist"))
						rsbevent.put("wssidlist", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "containerdesc"))
						rsbevent.put("containerdesc", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "singletermlabeldesc"))
						rsbevent.put("singletermlabeldesc", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "isdefaultlabel"))
						rsbevent.put("isdefaultlabel", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "termlabelvalue"))
						rsbevent.put("termlabelvalue", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "belongsto"))
						rsbevent.put("belongsto", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "nameinrequestedlang"))
						rsbevent.put("nameinrequestedlang", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "istaggingavailable"))
						rsbevent.put("istaggingavailable", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "termsetid"))
						rsbevent.put("termsetid", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "pertainingtoterm"))
						rsbevent.put("pertainingtoterm", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "termpath"))
						rsbevent.put("termpath", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "termpathoftermwithids"))
						rsbevent.put("termpathoftermwithids", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "childterms"))
						rsbevent.put("childterms", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "haschildterms"))
						rsbevent.put("haschildterms", value.ToString());
					else if(TextHelper.equalsIgnoreCase(key, "termsetid"))
						rsbevent.put("termsetid", value.ToString());
					else
						rsbevent.put(key, value.ToString());
				}
				
				// post the block
				if(props.size() != 0)
					rsbevent.cloneandexpire();
			}
		}
	}
}
