/*
 * Updates a SharePoint list view. Execute passes list, name, viewid, fields, isdefault, query and
 * type to the request setters without checking them, submits with d() and copies the view's
 * values, read back from the request, into the result. Any exception during submission or result
 * building is logged and rethrown as ClientException. Exceptions from the setters, which run
 * before the try, are not wrapped. ApplyResponseFilter passes server data to the certificate
 * filter, and the other callbacks are empty.
 */
using System;

namespace ODataProvider
{
	class UpdateView : ConnectionCommandBase, ListViewSink
	{
		private CommandArguments context;
		public void Execute(CommandArguments args)
		{
			context = args; var request = new IOptionWriterBy((ListViewSink)this);
			SharePointConnectionBuilder.WriteOptionsBy(args, request);
			if (!StringHelper.IsGoogleAppEngine())
			{
				StringHelper.ApplyCertificateFilter(args, null);
				// Outside Google App Engine, the certificate filter is applied and the platform
				// HTTP client is requested through By.
				request.By("UsePlatformHTTPClient=true");
			}
			request.Bg(args.GetVariable("list"));
			request.Bk(args.GetVariable("name"));
			request.Bf(args.GetVariable("viewid"));
			request.Bn(args.GetVariable("fields"));
			// isdefault is the only input converted here, with false as the fallback when it is
			// missing or not a boolean.
			request.Bt(StringHelper.ToBool(args.GetVariable("isdefault"), false));
			request.BM(args.GetVariable("query"));
			request.Bo(args.GetVariable("type"));
			// The setters above sit outside this try, so their failures reach the caller directly.
			try
			{
				request.d();
				// Diagnostics are logged before the outputs are read from the request.
				SharePointConnectionBuilder.LogDiagnosticsBy(args, request);
				args.SetProperty("result", "true");
				args.SetProperty("viewid", request.O());
				args.SetProperty("name", request.T());
				args.SetProperty("list", request.P());
				args.SetProperty("fields", request.l());
				// Concatenating a bool yields True or False, capitalized as .NET formats it.
				args.SetProperty("isdefault", "" + request.W());
				args.SetProperty("query", request.m());
				args.SetProperty("type", request.q());
				// Pushing the result happens inside the try, so a failure there is also logged and
				// wrapped.
				args.PushResultWithMessage("Successfully updated the view.", null);
			}
			catch (Exception ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsByWithException(args, request, ex);
				throw new ClientException(ex);
			}
		}
		public string GetDescription()
		{
			var info = "<mirorel:info description='Updates a specified view.' >"
			         + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
			         + SharePointConnectionBuilder.FullInputsSchema
			         + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
			         + "<input name=viewid           desc='The id of the view you wish to update.' required='true'/>"
			         + "<input name=name             desc='The name of the view.'/>"
			         + "<input name=list             desc='The list to add the view to.'/>"
			         + "<input name=fields           desc='Fields the view exposes.'/>"
			         + "<input name=isdefault        desc='Boolean indicating if the view is the default view.' default='false'/>"
			         + "<input name=query            desc='A query for the view.'/>"
			         + "<input name=type             desc='The type view.' values='CALENDAR, GRID, HTML' required='true' />"
			         + "<output name=result          desc='Boolean value indicating whether the operation was successful.' />"
			         + "<output name=viewid          desc='The id of the view.'/>"
			         + "<output name=name            desc='The name of the view.' required='true'/>"
			         + "<output name=list            desc='The list to add the view to.' required='true'/>"
			         + "<output name=fields          desc='Fields the view exposes.'/>"
			         + "<output name=isdefault       desc='Boolean indicating if the view is the default view.' default='false'/>"
			         + "<output name=query           desc='A query for the view.'/>"
			         + "<output name=type            desc='The type view.'/>"
			         + "</mirorel:info>";
			return info;
		}
		public void IJ(int code, string text)
		{

		}
		/// <summary>
		/// The filter's verdict replaces accepted[0], starting from its incoming value; a throwing
		/// filter rejects the certificate.
		/// </summary>
		public void ApplyResponseFilter(byte[] data, string first, string second, string third, bool[] accepted)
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

		public void OnMessage(string text)
		{

		}
		public void xR(string first, string second, string third, string fourth, bool flag)
		{

		}
	}

}
