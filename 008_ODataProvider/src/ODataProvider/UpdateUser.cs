/*
 * Updates a SharePoint user through a DirectoryBatch that calls back into this class. Execute
 * applies the connection options and calls m(). It then sets name, loginname, email and notes on
 * index 0, each only when non-empty, and calls oW(). The updated values are read back from index 0
 * into the result. groupname is not sent but is echoed from the input. Among the callbacks, only
 * ApplyResponseFilter acts.
 */
using System;

namespace ODataProvider
{
	class UpdateUser : ConnectionCommandBase, IDirectoryListener
	{
		private DirectoryBatch request;
		/// <summary>
		/// Kept so ApplyResponseFilter can pass the command's arguments to
		/// CertificateFilter.AcceptsCertificate.
		/// </summary>
		private CommandArguments context;
		public void Execute(CommandArguments args)
		{
			context = args; request = new DirectoryBatch((IDirectoryListener)this);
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
				request.m();
				// Empty inputs are skipped, so only the supplied fields are set on index 0.
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("name")))
				{
					request.Y(0, args.GetVariable("name"));
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("loginname")))
				{
					request.X(0, args.GetVariable("loginname"));
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("email")))
				{
					request.j(0, args.GetVariable("email"));
				}
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("notes")))
				{
					request.m(0, args.GetVariable("notes"));
				}
				request.oW();
			}
			catch (BatchException ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args, request, ex);
				throw new ClientException(ex);
			}
			args.SetProperty("name", request.pE(0));
			args.SetProperty("loginname", request.pk(0));
			// email and notes become empty strings when the request returns null, while name and
			// loginname are passed through as returned.
			args.SetProperty("email", request.pH(0) ?? "");
			args.SetProperty("notes", request.pt(0) ?? "");
			// groupname is echoed from the input and defaults to an empty string.
			args.SetProperty("groupname", args.GetVariable("groupname") ?? "");
			args.PushResult();
			// Logged after the push, so a failing push skips this step.
			SharePointConnectionBuilder.LogDiagnosticsPrefixed(args, request);
		}
		public string GetDescription()
		{
			var info = "<mirorel:info desc='Updates a specified role.'>"
			         + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
			         + SharePointConnectionBuilder.FullInputsSchema
			         + "<input name=loginname          desc='The login name of the user.' required='false' />"
			         + "<input name=name               desc='The name of the role to be added.'/>"
			         + "<input name=email              desc='The email address of the user.' />"
			         + "<input name=notes              desc='Optional notes concerning the user.' />"
			         + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
			         + "<output name=name              desc='The name of the role to be added.'/>"
			         + "<output name=loginname         desc='The login name of the user.' />"
			         + "<output name=email             desc='The email address of the user.' />"
			         + "<output name=notes             desc='Optional notes concerning the user.' />"
			         + "</mirorel:info>";
			return info;
		}
		public void IL(int code, string text)
		{

		}
		public void xt(string first, string second, string third, string fourth, string fifth)
		{

		}
		public void J(string name, bool flag, string first, string second, long value, string third)
		{

		}
		/// <summary>
		/// Certificate check callback; a failing filter rejects the certificate.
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
		public void U(string first, string second, bool flag1, bool flag2, string third, string fourth, string fifth, string sixth)
		{

		}
	}

}
