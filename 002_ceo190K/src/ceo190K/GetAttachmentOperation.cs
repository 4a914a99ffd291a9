/*
 * Sends an Exchange Web Services GetAttachment request for one or more attachment ids, publishes
 * each returned file attachment's fields, and can save the decoded contents to disk. Each id
 * becomes a t:AttachmentId element, and an AttachmentShape is added only when MIME content or a
 * body type is requested. The response goes through the same content-type, NoError and SOAP fault
 * handling as FindItem. A single reader with the "ews" prefix then maps the FileAttachment fields.
 * When AttachmentFolder is set, each item's name is reduced by GetLeafName and, if Overwrite is
 * false, given a "(n)" suffix until unused, before its Base64 content is written.
 */
using System;
using System.Net.Sockets;

namespace ceo190K  {
	internal class GetAttachmentOperation : EwsOperationBase, IOperation {
		public void Run(OperationContext input) {
			Context = input;
			XmlItemReader parser = new XmlItemReader(input);
			// The "ews" prefix matters later: file saving reads the published values back as
			// "ews:name" and "ews:content".
			parser.SetPrefix("ews");
			parser.SetTrim(true);
			OrderedNameMap mappings = new OrderedNameMap();
			this.CreateRequest();

			// Declare our variables
			string serverVersion, impersonation, attachmentIds, separator;
			string[] ids;
			string idXml = "";
			string attachmentIdsXml;
			bool includeMimeContent = AL.ParseBool(Context.GetInput("IncludeMimeContent"), false);
			string bodyType = Context.GetInput("BodyType");
			string attachmentShape = "";
			string attachmentFolder = Context.GetInput("AttachmentFolder");
			// Overwrite falls back to true, so renaming happens only when it is explicitly false.
			bool overwrite = AL.ParseBool(Context.GetInput("Overwrite"), true);
			HttpExchange request;
			string response, contentType;

			// Use the platform HTTP client
			if (AL.IsMacOS()) {
				AL.UsePlatformHttpClient(input, null);
				Request.SetConfig("UsePlatformHTTPClient=true");
			}
			
			// Check for any options sent in the query
			serverVersion = Context.GetInput("platform").Equals("Exchange_Online") ? "Exchange2013_SP1" : Context.GetInput("platform");
			impersonation = this.Y(Context.GetInput("ImpersonationUser"), Context.GetInput("ImpersonationType"));
			attachmentIds = Context.GetInput("AttachmentIDs");
			// The separator is a comma whenever any comma is present, otherwise a semicolon; so
			// "a,b;c" yields "a" and "b;c".
			separator = attachmentIds.Contains(",") ? "," : ";";
			ids = AL.Split(attachmentIds, false, separator); // Split the attachment IDs into an array
			foreach (String id in ids) {
				// Each id, for example "A1" and "B2", becomes its own AttachmentId line inside the
				// AttachmentIds wrapper.
				idXml = idXml + "<t:AttachmentId Id=\"" + id + "\"/>\r\n";
			}
			attachmentIdsXml = "<AttachmentIds>\r\n" + idXml + "</AttachmentIds>\r\n";
			if (includeMimeContent || !AL.IsNullOrEmpty(bodyType)) {
				// The shape is sent when either option is set. The flag is written through string
				// concatenation as "True" or "False", and the body type comes from GetBodyType, so
				// it is "Best" when BodyType is empty.
				attachmentShape = AL.Format("<AttachmentShape>\r\n  <IncludeMimeContent>{0}</IncludeMimeContent>\r\n  <BodyType>{1}</BodyType>\r\n</AttachmentShape>\r\n", new String[] {"" + includeMimeContent, this.GetBodyType(bodyType)});
			}
			
			// Build our SOAP Request XML
			request = new HttpExchange(Request);
			// Slots are {0} version, {1} attachment ids, {2} optional shape and {3} impersonation
			// header. GetAttachment declares the messages namespace as default, so the unprefixed
			// AttachmentIds and AttachmentShape fall in it.
			request.SetBody(AL.Format("<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"\r\nxmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"\r\nxmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\nxmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\">\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{3}  </soap:Header>\r\n  <soap:Body>\r\n    <GetAttachment xmlns=\"http://schemas.microsoft.com/exchange/services/2006/messages\"\r\n    xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\">\r\n      {1}      {2}    </GetAttachment>\r\n  </soap:Body>\r\n</soap:Envelope>", new String[] {serverVersion, attachmentIdsXml, attachmentShape, impersonation}));
			
			response = "";
			try {
				response = new HttpRequestRunner().m(request);
				contentType = request.ResponseContentType();

				// Sanity check the response to make sure it is xml
				if (contentType.ToLower().Contains("xml")) {
					parser.SetContentType(contentType);
				}
				else {
					throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[] {contentType});
				}

				// Check if the call was successful or if we encountered an error
				if (response.IndexOf("NoError") < 0) {
					String responsePath = "/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage";
					mappings.Put(responsePath + "/ResponseCode", "ResponseCode");
					mappings.Put(responsePath + "/MessageText", "MessageText");
					// The prefix is cleared so ResponseCode and MessageText are read back under
					// their plain names rather than with "ews:".
					parser.SetPrefix("");
					parser.SetMappings(mappings, responsePath, false);
					parser.Parse(response);
					SimpleList<OperationItem> rows = parser.Items();
					throw new OperationException("ExchangeError [" + rows.Get(0).GetAttribute("ResponseCode") + "]", rows.Get(0).GetAttribute("MessageText"));
				}
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage@ResponseClass", "ResponseClass");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/ResponseCode", "ResponseCode");

				// Each FileAttachment element becomes one item whose values carry these names
				// under the "ews" prefix; Content holds the Base64 body.
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/AttachmentId@Id", "AttachmentId");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/Name", "Name");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/ContentType", "ContentType");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/ContentId", "ContentId");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/ContentLocation", "ContentLocation");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/Size", "Size");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/LastModifiedTime", "LastModifiedTime");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/IsInline", "IsInline");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/IsContactPhoto", "IsContactPhoto");
				mappings.Put("/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment/Content", "Content");
				parser.SetMappings(mappings, "/Envelope/Body/GetAttachmentResponse/ResponseMessages/GetAttachmentResponseMessage/Attachments/FileAttachment", false);
				parser.Parse(response);
				parser.Publish();

				
				// Save attachments to file if requested
				if (!AL.IsNullOrEmpty(attachmentFolder)) {
					string folder = attachmentFolder;
					// A trailing backslash is ensured so folder plus file name form one path.
					if (!folder.EndsWith("\\")) {
						folder += '\\';
					}
					for (int index = 0; index < parser.Items().Size(); index++) {
						// Only the last segment of the name returned by the server is used as the
						// file name.
						string fileName = GetLeafName(parser.Items().Get(index).GetAttribute("ews:name"));
						
						// Don't overwrite attachments when Overwrite false and file already exists
						if (!overwrite && AL.FileExists(folder + fileName)) {
							// Suffix example: if "report.pdf" exists, "report(1).pdf",
							// "report(2).pdf" and so on are tried until one is free. A name with
							// no dot such as "notes" becomes "notes(1)".
							int dot = fileName.LastIndexOf(".");
							if (dot < 0) {
								dot = fileName.Length;
							}
							string baseName = StringHelpers.Substring(fileName, 0, dot);
							string extension = StringHelpers.Substring(fileName, dot);
							int counter = 1;
							string candidate = baseName + "(" + counter + ")" + extension;
							while (AL.FileExists(folder + candidate) == true) {
								counter++;
								candidate = baseName + "(" + counter + ")" + extension;
							}
							fileName = candidate;
						}
						// Content is decoded from Base64 and written under the chosen name, once
						// for each published item.
						AL.WriteFile(input, AL.FromBase64(parser.Items().Get(index).GetAttribute("ews:content")), folder + fileName);
					}
				}
			}
			catch (System.Exception ex) {
				if (!AL.IsNullOrEmpty(response) && (response.IndexOf("<s:Fault>") > -1)) {
					mappings.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
					mappings.Put("/Envelope/Body/Fault/faultstring", "MessageText");
					parser.SetPrefix("");
					parser.SetMappings(mappings, "/Envelope/Body/Fault", false);
					parser.Parse(response);
					SimpleList<OperationItem> rows = parser.Items();
					ex = new OperationException("ExchangeError [" + rows.Get(0).GetAttribute("ResponseCode") + "]", rows.Get(0).GetAttribute("MessageText"));
				}
				throw new WrappedOperationException(ex);
			}
			finally {
				request.Release();
			}
		}
		
		/// <summary>
		/// Returns null unchanged. Otherwise it keeps the text after the last '\' or '/', then
		/// after the last ':', and turns "." or ".." into an empty string; for example
		/// "C:\tmp\a.txt" gives "a.txt" and "x:y" gives "y".
		/// </summary>
		private static string GetLeafName(string name) {
			if (name == null) {
				return name;
			}
			int slash = Math.Max(name.LastIndexOf('\\'), name.LastIndexOf('/'));
			string leaf = slash >= 0 ? name.Substring(slash + 1) : name;
			int colon = leaf.LastIndexOf(':');
			if (colon >= 0) {
				leaf = leaf.Substring(colon + 1);
			}
			if (leaf == "." || leaf == "..") {
				leaf = "";
			}
			return leaf;
		}
		
		/// <summary>
		/// Case-insensitive match: empty or "best" gives Best and "html" gives HTML. Any other
		/// value, including "text" or a misspelling, gives Text.
		/// </summary>
		private String GetBodyType(string value) {
			String bodyType = "";
			
			// Valid values are 'Best', 'HTML' or 'Text'. An empty value maps to 'Best'.
			if (AL.IsNullOrEmpty(value)) {
				bodyType = "Best";
			}
			else if (StringHelpers.EqualsIgnoreCase(value, "best")) {
				bodyType = "Best";
			}
			else if (StringHelpers.EqualsIgnoreCase(value, "html")) {
				bodyType = "HTML";
			}
			else {
				bodyType = "Text";
			}
			return bodyType;
		}
		
		public string Describe() {
			return "";
		}
	}
}
