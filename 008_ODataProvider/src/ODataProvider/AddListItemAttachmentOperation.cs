/*
 * Adds a local file as an attachment to a list item and reports the new attachment's URL. Run
 * loads the connection options into the enclosure, reads the list, itemid and file inputs, then
 * calls X with the list before u with the item id and file path. The SOAP response is read at the
 * AddAttachmentResult node, and the result is appended to siteurl to form the url output, with
 * success and result set to True. The enclosure is built with this object as its writer, so
 * WritePacked decides certificate acceptance through CertificateFilter using the arguments stored
 * at the start of Run.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider{
	internal class AddListItemAttachmentOperation : ConnectionCommandBase, IJsonStringWriter {
		/// <summary>
		/// Set at the start of Run so that WritePacked can pass the same arguments to
		/// CertificateFilter.
		/// </summary>
		private CommandArguments context = null;
		public void Run(CommandArguments a)
		{
			this.context = a;
			IOptionWriterPublic enclosure = new IOptionWriterPublic(this);
			SharePointConnectionBuilder.WriteOptionsPublic(a, enclosure);
			// On Google App Engine the certificate filter is applied first, and the platform HTTP
			// client setting is passed to the enclosure.
			bool flag = StringHelper.IsGoogleAppEngine();
			if (flag)
			{
				StringHelper.ApplyCertificateFilter(a, null);
				enclosure.Pe("UsePlatformHTTPClient=true");
			}

			string text = enclosure.Pe("HttpCookies");
			flag = !StringHelper.IsNullOrEmpty(text);
			if (flag)
			{
				enclosure.Pe("HttpCookies=" + text);
			}

			// Missing inputs become empty strings, and backslashes in the file path become forward
			// slashes, so C:\docs\a.txt is sent as C:/docs/a.txt.
			string text2 = (a.GetVariable("list") == null) ? "" : a.GetVariable("list");
			string text3 = (a.GetVariable("itemid") == null) ? "" : a.GetVariable("itemid");
			string text4 = (a.GetVariable("file") == null) ? "" : a.GetVariable("file").Replace("\\", "/");
			// A BatchException from either call is logged with diagnostics and rethrown as
			// ClientException; other exception types pass through without that logging.
			try
			{
				enclosure.X(text2);
				enclosure.u(text3, text4);
			}
			catch (BatchException ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsWithException(a, enclosure, ex);
				throw new ClientException(ex);
			}

			// Diagnostics are logged once the request has succeeded and before the response is
			// parsed.
			SharePointConnectionBuilder.LogDiagnostics(a, enclosure);
			try
			{
				MetadataReader stateEnumeratorEnclosure = new MetadataReader();
				stateEnumeratorEnclosure.SetValue(enclosure.Pe("SOAPResponse"));
				stateEnumeratorEnclosure.SetStringValue("/soap:Envelope/soap:Body/AddAttachmentResponse/AddAttachmentResult/");
				string text5 = a.GetVariable("siteurl");
				flag = !StringHelper.IsNullOrEmpty(text5);
				if (flag)
				{
					// siteurl gets a trailing slash if it lacks one, so .../site and .../site/
					// both become .../site/ followed by the parsed result.
					text5 = (text5.EndsWith("/") ? text5 : (text5 + "/"));
					this.context.SetProperty("url", text5 + stateEnumeratorEnclosure.GetStringJq());
					this.context.SetProperty("success", "True");
					this.context.SetProperty("result", "True");
					this.context.PushResult();
					return;
				}

				// This error is thrown inside the try, so the catch below logs it and rewraps it
				// with the could-not-be-retrieved message.
				throw ErrorMessages.CreateError("SharePoint Exception", "URL is null or empty.", new object[0]);
			}
			catch (Exception ex2)
			{
				SharePointConnectionBuilder.LogDiagnosticsWithException(a, enclosure, ex2);
				throw ErrorMessages.CreateError("SharePoint Exception", "The new attachment URL could not be retrieved: {0}", new object[]
				{
					ex2.Message
				});
			}
		}

		public string GetDescriptor()
		{
			return this.BuildDescriptorXml();
		}

		protected internal virtual String BuildDescriptorXml()
		{
   // Descriptor XML lists the common and SharePoint inputs plus timeout, sslcert, file and itemid,
   // and declares the url and result outputs.
   string result = "<mirorel:info desc='Add an attachment to a SharePoint list item.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.ListInputSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=file          desc='The path of the local file to be added.'/><input name=itemid        desc='The id of the item in the list to list attachments for.' required='true' /><output name=url          desc='The url of the attachment.'/><output name=result       desc='Whether or not the request succeeded.'/></mirorel:info>";
   return result;
  }

		protected internal virtual String GetDefaultSuffix()
		{
			string text = "";
			return text;
		}

		/// <summary>
		/// The other writer callbacks have no effect for this operation.
		/// </summary>
		public void WriteString(string a)
		{
		}

		public void WriteNumbered(int a, string b)
		{
		}

		public void WriteTriple(int a, string b, string c, string d)
		{
		}

		/// <summary>
		/// e[0] carries the current accept decision in and the filter's verdict out; any exception
		/// from the filter rejects the certificate.
		/// </summary>
		public void WritePacked(byte[] a, string b, string c, string d, bool[] e)
		{
			try
			{
				e[0] = CertificateFilter.AcceptsCertificate(context, a, e[0]);
			}
			catch (Exception)
			{
				e[0] = false;
			}
		}

		public void WriteTail(string a)
		{
		}
	}
}
