/*
 * Updates properties of a SharePoint list from command variables. Execute creates a request that
 * calls back into this class and applies the connection options. For each of twelve settings, from
 * allowmultiresponses through title, that has a non-empty value, it calls request.m with the list
 * name, the property name and the value. Of the callbacks, only WriteBulkFlagged does any work; it
 * passes the server data to CertificateFilter.AcceptsCertificate. Any failure is logged with
 * diagnostics and rethrown as ClientException; on success the result property is set to success.
 */
using System;

namespace ODataProvider
{
	class UpdateList : ConnectionCommandBase, IJsonBulkWriter
	{
		/// <summary>
		/// Kept so the certificate callback, which gets no arguments object, can pass it to
		/// CertificateFilter.AcceptsCertificate.
		/// </summary>
		private CommandArguments context;
		public void Execute(CommandArguments args)
		{
			context = args; var request = new IOptionWriterGc((IJsonBulkWriter)this);
			SharePointConnectionBuilder.WriteOptionsGc(args, request);
			// Outside Google App Engine, the certificate filter is applied and
			// UsePlatformHTTPClient=true is passed to Gc.
			if (!StringHelper.IsGoogleAppEngine())
			{
				StringHelper.ApplyCertificateFilter(args, null);
				request.Gc("UsePlatformHTTPClient=true");
			}
			var list = args.GetVariable("list");
			try
			{
				// Unset or empty variables are skipped, so m is called only for the properties
				// supplied, and diagnostics are logged after each one.
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("allowmultiresponses")))
				{
					request.m(list, "AllowMultiResponses", args.GetVariable("allowmultiresponses"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("description")))
				{
					request.m(list, "Description", args.GetVariable("description"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("direction")))
				{
					request.m(list, "Direction", args.GetVariable("direction"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("enableassignedtoemail")))
				{
					request.m(list, "EnableAssignedToEmail", args.GetVariable("enableassignedtoemail"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("enableattachments")))
				{
					request.m(list, "EnableAttachments", args.GetVariable("enableattachments"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("enablemoderation")))
				{
					request.m(list, "EnableModeration", args.GetVariable("enablemoderation"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("enableversioning")))
				{
					request.m(list, "EnableVersioning", args.GetVariable("enableversioning"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("hidden")))
				{
					request.m(list, "Hidden", args.GetVariable("hidden"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("multipledatalist")))
				{
					request.m(list, "MultipleDataList", args.GetVariable("multipledatalist"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("ordered")))
				{
					request.m(list, "Ordered", args.GetVariable("ordered"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("showuser")))
				{
					request.m(list, "ShowUser", args.GetVariable("showuser"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("title")))
				{
					request.m(list, "Title", args.GetVariable("title"));
				}
				// Runs after the title step whether or not title was supplied, so diagnostics are
				// logged even when no property was set.
				SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
			}
			catch (Exception ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsGcWithException(args, request, ex);
				throw new ClientException(ex);
			}
			// This command reports success as the word success rather than true.
			args.SetProperty("result", "success");
			args.PushResult();
		}
		public string GetDescription()
		{
			return "";
		}
		public void WriteRowBulk(string first, string second, string third, bool flag, string fourth)
		{

		}
		public void WriteRowSet(string first, string second, string third, string fourth, string fifth)
		{

		}
		public void WriteRowCounted(string first, string second, string third, string fourth, int count)
		{

		}
		public void WriteNumberedBulk(int index, string text)
		{

		}
		public void WriteBulk(string name, int first, int second, string title, string text1, string text2, string text3, int third, string text4)
		{

		}
		public void WriteBulkPair(string first, string second)
		{

		}
		public void WriteBulkQuad(string first, string second, string third, string fourth)
		{

		}
		/// <summary>
		/// The filter's verdict replaces accepted[0], starting from the incoming value; if the
		/// filter throws, the certificate is rejected.
		/// </summary>
		public void WriteBulkFlagged(byte[] data, string first, string second, string third, bool[] accepted)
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

		public void WriteBulkLabel(string text)
		{

		}
	}

}
