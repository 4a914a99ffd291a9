/*
 * Deletes one list item through a single batched request: Execute copies the connection options
 * into a request that is built with this object as its callback, rejects a missing itemid, and
 * then writes the list, an ID entry and an optional FileRef entry before sending. On success it
 * logs diagnostics and reports result "true" with one affected row. On a BatchException it logs
 * first and then throws a ClientException instead. WritePacked reads the arguments that Execute
 * stores, so Execute must set them before any callback runs.
 */
using System;

namespace ODataProvider
{
	/// <summary>
	/// Command that deletes one item of a list by its ID (and, in a document library, its FileRef):
	/// one UpdateListItems batch with a Delete method.
	/// </summary>
	internal class DeleteItemCall : ConnectionCommandBase, IJsonStringWriter
	{
		private CommandArguments context;

		public void Execute(CommandArguments args)
		{
			// Stored so the WritePacked callback can reach the operation's inputs.
			context = args;
			IOptionWriterPublic request = new IOptionWriterPublic(this);
			SharePointConnectionBuilder.WriteOptionsPublic(args, request);
			if (StringHelper.IsGoogleAppEngine())
			{
				StringHelper.ApplyCertificateFilter(args, null);
				request.Pe("UsePlatformHTTPClient=true");
			}
			// Checked before the try block, so a missing ID throws before anything is written.
			if (StringHelper.IsNullOrEmpty(args.GetVariable("itemid")))
			{
				throw ErrorMessages.CreateError("SharePoint Exception", "The ID of the item to delete must be specified.", new object[0]);
			}
			try
			{
				request.X(args.GetVariable("list"));
				request.V();
				bool hasFileRef = !StringHelper.IsNullOrEmpty(args.GetVariable("fileref"));
				// With a fileref the count is 2, covering the entries at m(0,0) and m(0,1);
				// without one only the ID entry is written.
				request.c(0, hasFileRef ? 2 : 1);
				request.m(0, 0);
				request.e(0, "ID");
				request.i(0, args.GetVariable("itemid"));
				if (hasFileRef)
				{
					request.m(0, 1);
					request.e(0, "FileRef");
					request.i(0, args.GetVariable("fileref"));
				}
				request.M();
			}
			catch (BatchException ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsWithException(args, request, ex);
				throw new ClientException(ex);
			}
			SharePointConnectionBuilder.LogDiagnostics(args, request);
			args.SetProperty("result", "true");
			// The row count is always reported as 1 and is not read from any response.
			args.SetProperty("@affectedrows", "1");
			args.PushResultWithMessage("Successfully deleted the item from " + args.GetVariable("list"), null);
		}

		public string GetDescription()
		{
			return "<mirorel:info desc='Deletes an item from a list on a SharePoint site.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.ListInputSchema + "<input name=itemid desc='The ID of the item to delete.' required=true /><input name=fileref desc='A reference to the file to delete if deleting items from a document library.' /><output name=result desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
		}

		/// <summary>
		/// Only the certificate callback does any work; the other writer callbacks are ignored.
		/// </summary>
		public void WriteString(string text) { }
		public void WriteNumbered(int index, string text) { }
		public void WriteTriple(int index, string first, string second, string third) { }

		/// <summary>The server certificate is taken as the operation's sslcert input says.</summary>
		public void WritePacked(byte[] data, string first, string second, string third, bool[] accepted)
		{
			try
			{
				accepted[0] = CertificateFilter.AcceptsCertificate(context, data, accepted[0]);
			}
			catch (Exception)
			{
				// Any exception while checking the certificate counts as a rejection.
				accepted[0] = false;
			}
		}

		public void WriteTail(string text) { }
	}
}
