/*
 * Lists the attachment URLs of one SharePoint list item and emits one row per URL. Execute
 * configures an IOptionWriterPublic request from the arguments and runs listAttachments for
 * itemid. The request reports each URL back through the IJsonStringWriter callbacks, where
 * WriteString queues it in mResults. The queued URLs are emitted only after the call returns.
 * WritePacked leaves it to CertificateFilter to set the cancel flag for the data it receives.
 */
using System;

namespace ODataProvider
{
	internal class ListAttachmentsActivity : ConnectionCommandBase, IJsonStringWriter
	{
		private CommandArguments rsbevent;
		/// <summary>
		/// Filled by WriteString while listAttachments runs, and read by Execute afterwards.
		/// </summary>
		private EventQueue mResults = new EventQueue();

		public void Execute(CommandArguments rsbevent)
		{
			this.rsbevent = rsbevent;
			IOptionWriterPublic request = new IOptionWriterPublic(this);
			SharePointConnectionBuilder.WriteOptionsPublic(rsbevent, request);
			if(StringHelper.IsGoogleAppEngine())
			{
				StringHelper.ApplyCertificateFilter(rsbevent, null);
				request.Pe("UsePlatformHTTPClient=true");
			}
			// The list input is used when set; library is used only when list is empty.
			if(StringHelper.IsNullOrEmpty(rsbevent.GetVariable("list")))
			{
				request.X(rsbevent.GetVariable("library"));
			}
			else
			{
				request.X(rsbevent.GetVariable("list"));
			}

			String cookieValue = request.Pe("HttpCookies");
			if (!StringHelper.IsNullOrEmpty(cookieValue))
			{
				request.Pe("HttpCookies="+cookieValue);
			}

			// A BatchException is logged and then passed to ThrowUnlessIgnorable. When that does
			// not throw, any URLs already queued are still emitted below.
			try
			{
				request.listAttachments(rsbevent.GetVariable("itemid"));
			}
			catch (BatchException e)
			{
				SharePointConnectionBuilder.LogDiagnosticsWithException(rsbevent, request, e);
				SharePointConnectionBuilder.ThrowUnlessIgnorable(e);
			}
			SharePointConnectionBuilder.LogDiagnostics(rsbevent, request);

			// Each queued entry is cast to a string and written to the url property, then
			// PushResult emits it as a row.
			for(int i = 0; i < mResults.F(); ++i)
			{
				rsbevent.SetProperty("url", (String)mResults.vJ(i));
				rsbevent.PushResult();
			}
		}

		public String GetDescription()
		{
			return GetInfoXml();
		}

		protected internal virtual String GetInfoXml()
		{
			String info = "<mirorel:info desc='Lists all the items in a list on a SharePoint site.'>" +
													  DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) +
													  SharePointConnectionBuilder.FullInputsSchema +
													  SharePointConnectionBuilder.ListInputSchema +
													  "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" +
													  "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"+
													  "<input name=fields    \t\tdesc='Comma separated list of item fields that should be included in the results. Use \"*\" to list all available fields.'/>" +
													  "<input name=itemid        desc='The id of the item in the list to list attachments for.' required='true' />" +
														"<output name=url          desc='The url of the attachment.'/>"+
													  "</mirorel:info>";
			return info;
		}

		protected internal virtual String GetListPrefix()
		{
			return "";
		}

		public void WriteString(String url)
		{
			mResults.Add(url);
		}

		public void WriteNumbered(int code, String text) { }

		public void WriteTriple(int code, String text, String nativecode, String nativetext) { }

		/// <summary>
		/// The cancel flag travels in and out through its first element; any exception from the
		/// filter sets it to false.
		/// </summary>
		public void WritePacked(byte[] data, String widths, String heights, String density, bool[] cancelflag)
		{ 
            try {
                cancelflag[0] = CertificateFilter.AcceptsCertificate(rsbevent, data, cancelflag[0]);
            } catch (System.Exception) {
                cancelflag[0] = false;
            }
        }

		public void WriteTail(String asyncid) { }
	}
}
