using System;

namespace ODataProvider
{
	/// <summary>
	/// Command that sets list properties; only inputs that are non-empty are sent, each as its own
	/// request.
	/// </summary>
	class UpdateList : ConnectionCommandBase, IJsonBulkWriter
	{
		private CommandArguments context;
		public void Execute(CommandArguments args)
		{
			context = args; var request = new IOptionWriterGc((IJsonBulkWriter)this);
			SharePointConnectionBuilder.WriteOptionsGc(args, request);
			if (!StringHelper.IsGoogleAppEngine())
			{
				StringHelper.ApplyCertificateFilter(args, null);
				request.Gc("UsePlatformHTTPClient=true");
			}
			var list = args.DL("list");
			try
			{
				if (!StringHelper.GD(args.DL("allowmultiresponses")))
				{
					// Each property is written and logged separately, so a failure on one leaves
					// earlier properties already changed.
					request.m(list, "AllowMultiResponses", args.DL("allowmultiresponses"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("description")))
				{
					request.m(list, "Description", args.DL("description"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("direction")))
				{
					request.m(list, "Direction", args.DL("direction"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("enableassignedtoemail")))
				{
					request.m(list, "EnableAssignedToEmail", args.DL("enableassignedtoemail"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("enableattachments")))
				{
					request.m(list, "EnableAttachments", args.DL("enableattachments"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("enablemoderation")))
				{
					request.m(list, "EnableModeration", args.DL("enablemoderation"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("enableversioning")))
				{
					request.m(list, "EnableVersioning", args.DL("enableversioning"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("hidden")))
				{
					request.m(list, "Hidden", args.DL("hidden"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("multipledatalist")))
				{
					request.m(list, "MultipleDataList", args.DL("multipledatalist"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("ordered")))
				{
					request.m(list, "Ordered", args.DL("ordered"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				if (!StringHelper.GD(args.DL("showuser")))
				{
					request.m(list, "ShowUser", args.DL("showuser"));
					SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
				}
				// Title is set last, so the other properties are still addressed by the list's
				// name before any rename.
				if (!StringHelper.GD(args.DL("title")))
				{
					request.m(list, "Title", args.DL("title"));
				}
				// This log runs whether or not a title was given, covering the title request when
				// there is one.
				SharePointConnectionBuilder.LogDiagnosticsGc(args, request);
			}
			catch (Exception ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsGcWithException(args, request, ex);
				// Any exception, not only BatchException, is logged and wrapped as a
				// ClientException.
				throw new ClientException(ex);
			}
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
