using System;

namespace GoogleSheets
{
	class EntryDeleteOperation : FeedEntryOperationBase, IApiMethod
	{
		public void Execute(IRequestContext context)
		{
			if (ErrorContext.s())
			{
				ErrorContext.OU(context, null);
			}
			this.agt = context;

			string authToken = this.GetAuthToken(context, context.GetInput("service"));
			string response = null;
			try
			{
				ObjectMap headers = new ObjectMap();
				if (!ErrorContext.fY(context.GetInput("etag")))
				{
					headers.p("If-Match", context.GetInput("etag"));
				}
				else
				{
					headers.p("If-Match", "*");
				}
				// Without an etag the header "*" deletes whatever version is stored.
				response = this.SendRequestWithHeaders(GoogleServiceBase.DeleteAction, "", authToken, context.GetInput("editlink"), headers);
			}
			catch (ApiException ex)
			{
				// When the call fails, the response body is raised if there is one, and the
				// exception is raised otherwise.
				if (!ErrorContext.fY(response))
				{
					throw new ParameterMissingException(response);
				}
				throw new ParameterMissingException(ex);
			}
			// Only status 200 counts as success. Any other status is raised with the response
			// text.
			if (this.StatusCode == 200)
			{
				context.AddOutput("success", "true");
			}
			else
			{
				throw new ParameterMissingException(this.ResponseText);
			}
			context.Log("Entry deleted", null);
		}

		public string GetInfo()
		{
			TextBuilder builder = new TextBuilder();
			builder.bH("<mirorel:info desc='Delete an existing entry.'>");
			builder.bH(GoogleServiceBase.NamespaceDeclarationXml);
			builder.bH(FeedEntryOperationBase.ServiceInput);
			builder.bH(GoogleServiceBase.AuthTokenInputXml);
			builder.bH(GoogleServiceBase.EmailInputXml);
			builder.bH(GoogleServiceBase.PasswordInputXml);
			builder.bH(FeedEntryOperationBase.IdOutput);
			builder.bH(FeedEntryOperationBase.TitleOutput);
			builder.bH(FeedEntryOperationBase.UpdatedOutput);
			builder.bH(FeedEntryOperationBase.EditLinkOutput);
			builder.bH(GoogleServiceBase.ProxyAndFirewallInputXml);
			builder.bH("<input  name='editlink'     desc='The edit link of the entry to delete. This can be obtained by a call to the googleDataSearch operation.' required='true' />");
			builder.bH("<output name='success'      desc='Boolean indication of successful delete.' />");
			builder.bH("</mirorel:info>");
			return builder.ToString();
		}
	}
}
