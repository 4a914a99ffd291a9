/*
 * Downloads a document in a chosen format. After the ErrorContext.s() check, it resolves the entry
 * id with FindEntryId and splits it at ':' into a kind and a key. The export link is built from
 * the kind: spreadsheets, documents, presentations and drawings each use their own export URL with
 * format parameters, while pdf and file entries take the pdflink input. The link is fetched with
 * the get action. The reply goes to ak, or to KL with charset when one is given, and the result is
 * handed with localfile to ErrorContext.E when that input is set.
 */
using System;
using System.Data.Common;

namespace GoogleSheets
{
	/// <summary>
	/// Export a document in a specific format.
	/// </summary>
	internal class DocumentExportOperation : DocsServiceBase, IApiMethod
	{
		public void Execute(IRequestContext l)
		{
			// for spreadsheets
			const string codesheets = "https://spreadsheets.google.com/feeds/download/spreadsheets/Export?key=";
			
			// for presentations
			const string codepresentation = "https://docs.google.com/feeds/download/presentations/Export?id=";

			// for documents
			const string codedocuments = "https://docs.google.com/feeds/download/documents/export/Export?id=";
			
			// for drawings
			const string codedrawings = "https://docs.google.com/feeds/download/drawings/Export?id=";
			
			// The other operations call OU on this condition; this one throws instead, before
			// reading any input.
			if(ErrorContext.s())
			{
				throw ApiErrorFactory.Create("DocsExportException", "This operation is not supported in the GAE platform.");
			}
			string platform;
			string id;
			string name;
			string format;
			string charset;
			string[] ids;
			string link;
			string s;
			string response;
			byte[] data;
			
			agt = l;
			// platform starts as DocumentKindTerm and changes only in the spreadsheet branch, so
			// only spreadsheet exports request their token under 'wise'.
			platform = DocsServiceBase.DocumentKindTerm;
			link = null;
			id = l.GetInput("id");
			name = l.GetInput("name");
			// format is lowercased so that 'PDF' and 'pdf' pick the same branch, while the final
			// output echoes the input as given.
			format = l.GetInput("format").ToLower();
			charset = l.GetInput("charset");
			
			if( (ErrorContext.fY(name))  &&  (ErrorContext.fY(id)) )
				throw ApiErrorFactory.Create("DocsExportException", "You must specify either name or Id.");
				
			// get doc id
			id = FindEntryId(l, name, false);
			
			// Example: 'spreadsheet:abc' splits into 'spreadsheet' and 'abc'; an id with no colon
			// or with two colons gives a length other than 2 and is rejected.
			ids = id.Split(':');
			if(ids.Length != 2)
			{
				throw ApiErrorFactory.Create("DocsExportException", "The Id specified is invalid.");
			}
			
			//////////////////////////////////////////////
			// SPREADSHEETS
			//////////////////////////////////////////////
			if(ids[0].ToLower().Equals("spreadsheet"))
			{
				// The spreadsheet key goes into the link without URL-encoding, only csv, pdf, tsv
				// and html add a gid from the sheet input, and any other format adds no
				// exportFormat at all.
				platform = "wise";
				link = codesheets + ids[1];
				if(format.Equals("xls"))
				{
					link = link + "&exportFormat=xls";
				}
				else if(format.Equals("csv"))
				{
					link = link + "&exportFormat=csv&gid=" + ErrorContext.UrlEncode(l.GetInput("sheet"));
				}
				else if(format.Equals("pdf"))
				{
					link = link + "&exportFormat=pdf&gid=" + ErrorContext.UrlEncode(l.GetInput("sheet"));
				}
				else if(format.Equals("ods"))
				{
					link = link + "&exportFormat=ods";
				}
				else if(format.Equals("tsv"))
				{
					link = link + "&exportFormat=tsv&gid=" + ErrorContext.UrlEncode(l.GetInput("sheet"));
				}
				else if(format.Equals("html"))
				{
					link = link + "&exportFormat=html&gid=" + ErrorContext.UrlEncode(l.GetInput("sheet"));
				}
			}
			//////////////////////////////////////////////
			// DOCUMENTS
			//////////////////////////////////////////////
			else if(ids[0].ToLower().Equals("document"))
			{
				// Documents carry the format twice, as exportFormat and as format, both
				// URL-encoded.
				link = codedocuments + ErrorContext.UrlEncode(ids[1]);
				link = link  +  "&exportFormat=" + ErrorContext.UrlEncode(format)  +  "&format=" + ErrorContext.UrlEncode(format);
			}
			//////////////////////////////////////////////
			// PRESENTATIONS
			//////////////////////////////////////////////
			else if(ids[0].ToLower().Equals("presentation"))
			{
				link = codepresentation + ErrorContext.UrlEncode(ids[1]);
				link = link + "&exportFormat=" + ErrorContext.UrlEncode(format);
			}
			//////////////////////////////////////////////
			// DRAWINGS
			//////////////////////////////////////////////
			else if(ids[0].ToLower().Equals("drawing"))
			{
				link = codedrawings + ErrorContext.UrlEncode(ids[1]);
				link = link + "&exportFormat=" + ErrorContext.UrlEncode(format);
			}
			//////////////////////////////////////////////
			// PDF - link from document data
			//////////////////////////////////////////////
			else if(ids[0].ToLower().Equals("pdf")  ||  ids[0].ToLower().Equals("file"))
			{
				// For pdf and file entries the key from the id is unused; s holds the pdflink
				// input here before being reused for the token.
				s = l.GetInput("pdflink");
				if(!ErrorContext.fY(s))
				{
					link = s;
				}
				else
				{
					throw ApiErrorFactory.Create("DocsExportException", "The PDF link must be specified for downloading a file.");
				}
			}
			
			s = GetAuthToken(l, platform);
			response = "";
			// This request is not wrapped in a try, so its exceptions propagate as they are rather
			// than as ParameterMissingException.
			response = SendRequestWithVersion(GoogleServiceBase.GetAction, "", s, link, "3.0");
			
			// convert to bytes
			if(ErrorContext.fY(charset))
			{
				data = ErrorContext.ak(response);
			}
			else
			{
				data = ErrorContext.KL(response, charset);
			}
			
			// An empty result ends the operation with an error before the localfile step or any
			// output is reached.
			if(data.Length  ==  0)
			{
				throw ApiErrorFactory.Create("DocsExportException", "No data was returned from the export.");
			}
			
			if(!ErrorContext.fY(l.GetInput("localfile")))
			{
				ErrorContext.E(l, data, l.GetInput("localfile"));
			}
			// size is response.Length, the character count of the reply text; format echoes the
			// raw input, not the lowercased copy.
			l.AddOutput("size", response.Length  +  "");
			l.AddOutput("format", l.GetInput("format"));
			l.AddOutput("localfile", l.GetInput("localfile"));
			l.AddOutput("success", "true");
			l.Log("Document exported", null);
		}

		/// <summary>
		/// localfile and format are both declared required, and sheet is described as a 0-based
		/// index defaulting to 0.
		/// </summary>
		public string GetDescription()
		{
			var sbXml = new TextBuilder();
			sbXml.Append("<mirorel:info desc='Export a document in a specific format.'>");
			sbXml.Append(GoogleServiceBase.NamespaceDeclarationXml);
			sbXml.Append(GoogleServiceBase.AuthTokenInputXml);
			sbXml.Append(GoogleServiceBase.EmailInputXml);
			sbXml.Append(GoogleServiceBase.PasswordInputXml);
			sbXml.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			sbXml.Append("<input name='name'          desc='The name of the document. Required if &apos;id&apos; is not specified.' />");
			sbXml.Append("<input name='id'            desc='The ID of the document to be exported. This value is returned from call to &apos;googleDocsListDocs&apos; and &apos;googleDocsUpload&apos;. Providing this instead of &apos;name&apos; saves on traffic to the Google server.' />");
			sbXml.Append("<input name='localfile'     desc='The path where the downloaded file will be stored.' required='true' />");
			sbXml.Append("<input name='format'        desc='The export format of the downloaded file.' required='true' />");
			sbXml.Append("<input name='sheet'         desc='The # of the sheet to be exported. This is required when exporting a spreadsheet in &apos;HTML&apos;, &apos;PDF&apos;, &apos;CSV&apos; or &apos;TSV&apos; format. This is a 0-based index.' default='0' />");
			sbXml.Append("<input name='pdflink'       desc='Link to download a PDF version of the document.' />");
			sbXml.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			sbXml.Append("<output name='format'       desc='The format of the downloaded file.' />");
			sbXml.Append("<output name='localfile'    desc='The path where the downloaded file is stored.' />");
			sbXml.Append("<output name='size'         desc='The size of the downloaded document.' />");
			sbXml.Append("<output name='success'      desc='Indication that the operation was successfully completed.'  />");
			sbXml.Append("</mirorel:info>");
			string sXml = sbXml.ToString();
			return sXml;
		}
	}
}
