/*
 * Updates a SharePoint role through a DirectoryBatch created without a listener. Execute applies
 * the connection options and calls h(). It then sets name, description, permissions and newname on
 * index 0, each only when non-empty, and calls d(). Afterwards name, description and permissions
 * are read back from index 0 into the result. Batch failures are logged and rethrown as
 * ClientException.
 */
namespace ODataProvider
{
	class UpdateRole : ConnectionCommandBase
	{
		private DirectoryBatch request;
		private CommandArguments context;
		public void Execute(CommandArguments args)
		{
			context = args; request = new DirectoryBatch();
			SharePointConnectionBuilder.WriteOptionsPrefixed(args, request);
			// Outside Google App Engine, the certificate filter is applied and the platform HTTP
			// client is requested through pv.
			if (!StringHelper.IsGoogleAppEngine())
			{
				StringHelper.ApplyCertificateFilter(args, null);
				request.pv("UsePlatformHTTPClient=true");
			}
			try
			{
				request.h();
				// Empty inputs are skipped, so only the supplied fields are set on index 0.
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("name")))
				{
					request.c(0, args.GetVariable("name"));
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("description")))
				{
					request.h(0, args.GetVariable("description"));
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("permissions")))
				{
					// permissions is parsed with ToInt before it is set.
					request.P(0, StringHelper.ToInt(args.GetVariable("permissions")));
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("newname")))
				{
					request.b(0, args.GetVariable("newname"));
				}
				request.d();
			}
			catch (BatchException ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args, request, ex);
				throw new ClientException(ex);
			}
			// Outputs come from the request after d(), not from the inputs; permissions becomes a
			// string through concatenation.
			args.SetProperty("name", request.pg(0));
			args.SetProperty("description", request.pD(0));
			args.SetProperty("permissions", "" + request.pa(0));
			args.PushResult();
			// Diagnostics are logged after the result is pushed, so they are skipped if PushResult
			// throws.
			SharePointConnectionBuilder.LogDiagnosticsPrefixed(args, request);
		}
		/// <summary>
		/// newname appears only as an input; the outputs mirror the values read back after the
		/// update.
		/// </summary>
		public string GetDescription()
		{
			var info = "<mirorel:info desc='Updates a specified role.'>"
			         + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
			         + SharePointConnectionBuilder.FullInputsSchema
			         + "<input name=name                desc='The name of the role to be updated.' required='true'/>"
			         + "<input name=newname             desc='The new name of the role if you are changing its name.'/>"
			         + "<input name=description         desc='A new description for the role.' />"
			         + "<input name=permissions         desc='A long representing the permissions for the role.' />"
			         + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
			         + "<output name=name \t            desc='The name of the role that was added.' />"
			         + "<output name=description        desc='A description for the role.' />"
			         + "<output name=permissions        desc='A long representing the permissions for the role.' />"
			         + "</mirorel:info>";
			return info;
		}

	}

}
