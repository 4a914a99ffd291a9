/*
 * Uploads a file to a SharePoint document library and can look up the new item's ID. Execute
 * builds an item location from siteurl, library and name, filling location.a through the file
 * service when it is empty. It then sends either the filecontent text or the file at the path in
 * file. When ReturnID is true, the transferred data is copied into result properties, and a second
 * lookup against the list reads the item's ID; a failed lookup only blanks ID. Any other failure
 * is logged and rethrown as ClientException.
 */
using System;

namespace ODataProvider
{
	class UploadDocument : ConnectionCommandBase, IJsonFieldWriter
	{
		/// <summary>
		/// Used both by the certificate callback and by RunRequest when the transferred data is
		/// read.
		/// </summary>
		private CommandArguments context;
		public void Execute(CommandArguments args)
		{
			context = args; var request = new DocumentBatch((IJsonFieldWriter)this);
			SharePointConnectionBuilder.WriteBaseOptions(args, request);
			if (!StringHelper.IsGoogleAppEngine())
			{
				StringHelper.ApplyCertificateFilter(args, null);
				request.JP("UsePlatformHTTPClient=true");
			}
			var file = args.GetVariable("file");
			var fileContent = args.GetVariable("filecontent");
			var location = SharePointConnectionBuilder.CreateItemLocation(args.GetVariable("siteurl"), args.GetVariable("library"), args.GetVariable("name"));
			// When location.a is empty, it is taken from fileService.QC(file). An IOException
			// there is wrapped before the main try begins, so it is not logged.
			if (StringHelper.IsNullOrEmpty(location.a))
			{
				var fileService = (FileService)args.GetService("file.service");
				try
				{
					location.a = fileService.QC(file);
				}
				catch (System.IO.IOException ex)
				{
					throw new ClientException(ex);
				}
			}
			try
			{
				request.Js(location.q);
				request.s(location.I);
				// Inline filecontent takes precedence: when it is non-empty, it is converted with
				// bC into a BinaryStream and sent, and file is used only otherwise.
				if (!StringHelper.IsNullOrEmpty(fileContent))
				{
					var content = new BinaryStream(StringHelper.bC(fileContent));
					request.sX(content);
				}
				else
				{
					request.N(file);
				}
				request.JT(location.a);
				SharePointConnectionBuilder.LogDiagnosticsBase(args, request);
				args.SetProperty("result", "true");
				// ReturnID must equal true, ignoring case; any other value skips the
				// transferred-data copy and the ID lookup.
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("ReturnID")) && StringHelper.EqualsIgnoreCase(args.GetVariable("ReturnID"), "true"))
				{
					var transferred = SharePointConnectionBuilder.RunRequest(context, request.JP("TransferredData"));
					var keys = transferred.GetNames();
					for (var index = 0; index < keys.Length; index++)
					{
						var key = keys[index];
						// document_name is copied twice, as FileRef and under its own name; every
						// other key is copied as is.
						if (StringHelper.EqualsIgnoreCase("document_name", key))
						{
							args.SetProperty("FileRef", transferred.GetValue(key));
						}
						args.SetProperty(key, transferred.GetValue(key));
					}
					try
					{
						// This lookup uses the list variable rather than library, and the name
						// input, falling back to location.a when name is empty.
						var itemLocation = SharePointConnectionBuilder.CreateItemLocation(args.GetVariable("siteurl"), args.GetVariable("list"), StringHelper.IsNullOrEmpty(args.GetVariable("name")) ? location.a : args.GetVariable("name"));
						request.s(itemLocation.I);
						request.sr(itemLocation.a);
						// The ID is the ows_ID attribute of the first row in the GetListItems SOAP
						// response.
						args.SetProperty("ID", request.sJ("/soap:Envelope/soap:Body/GetListItemsResponse/GetListItemsResult/listitems/rs:data/z:row[1]/@ows_ID"));
					}
					catch (Exception lookupError)
					{
						args.SetProperty("ID", "");
						SharePointConnectionBuilder.LogDiagnosticsBaseWithException(args, request, lookupError);
					}
					SharePointConnectionBuilder.LogDiagnosticsBase(args, request);
				}
				// The success message names the library variable even when the ID lookup used
				// list.
				args.PushResultWithMessage("Successfully uploaded the document to document library " + args.GetVariable("library"), null);
			}
			catch (Exception ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsBaseWithException(args, request, ex);
				throw new ClientException(ex);
			}
		}
		public string GetDescription()
		{
			var info = "<mirorel:info description='Uploads a document to the specified document library.' >"
			+ DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
			+ SharePointConnectionBuilder.FullInputsSchema
			+ SharePointConnectionBuilder.LibraryInputSchema
			+ "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
			+ "<input name=file           desc='The path of the file to be uploaded.'/>"
			+ "<input name=filecontent    desc='The content of the file to be uploaded.'/>"
			+ "<input name=name           desc='The name assigned to the new file.' />"
			+ "<input name=returnid       desc='TBD' />"
			+ "<output name=result        desc='Boolean value indicating whether the operation was successful.' />"
			+ "</mirorel:info>";
			return info;
		}
		public void WriteOpen(int index, string text)
		{

		}
		public void WriteClose(int index, string text)
		{

		}
		public void WriteField(string first, string second, string third, string fourth, string fifth, string sixth, string seventh, bool flag)
		{

		}
		public void WriteQuery(string first, string second, string third, long value, string fourth, string fifth)
		{

		}
		public void SetIndent(int indent)
		{

		}
		public void WriteNamed(int index, string text)
		{

		}
		/// <summary>
		/// The filter's verdict replaces accepted[0], starting from its incoming value; an
		/// exception rejects the certificate.
		/// </summary>
		public void WriteFlagged(byte[] data, string first, string second, string third, bool[] accepted)
		{
			try
			{
				accepted[0] = CertificateFilter.AcceptsCertificate(context, data, accepted[0]);
			}
			catch (Exception)
			{
				accepted[0] = false;
			}
		}

		public void WriteLabel(string text)
		{

		}
		public void WriteLevel(int level)
		{

		}
		public void WriteSized(int index, long size, int count, byte[] data)
		{

		}
	}

}
