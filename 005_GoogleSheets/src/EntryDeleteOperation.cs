/*
 * Deletes one Google Data entry by sending a delete request to the editlink input, using a token
 * obtained for the service input. Success is reported only for status code 200; any other outcome
 * is raised as a ParameterMissingException.
 */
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
				// A supplied etag makes the delete conditional, while "*" deletes whatever version
				// is current.
				ObjectMap headers = new ObjectMap();
				if (!ErrorContext.fY(context.GetInput("etag")))
				{
					headers.p("If-Match", context.GetInput("etag"));
				}
				else
				{
					headers.p("If-Match", "*");
				}
				response = this.SendRequestWithHeaders(GoogleServiceBase.DeleteAction, "", authToken, context.GetInput("editlink"), headers);
			}
			catch (ApiException ex)
			{
				// Send failures are rethrown as ParameterMissingException, built from the response
				// text when one is held and from the caught exception otherwise.
				if (!ErrorContext.fY(response))
				{
					throw new ParameterMissingException(response);
				}
				throw new ParameterMissingException(ex);
			}
			// A completed request with any other status, for example 404, is treated as a failure
			// and raises an exception carrying ResponseText.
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
			builder.Append("<mirorel:info desc='Delete an existing entry.'>");
			builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
			builder.Append(FeedEntryOperationBase.ServiceInput);
			builder.Append(GoogleServiceBase.AuthTokenInputXml);
			builder.Append(GoogleServiceBase.EmailInputXml);
			builder.Append(GoogleServiceBase.PasswordInputXml);
			builder.Append(FeedEntryOperationBase.IdOutput);
			builder.Append(FeedEntryOperationBase.TitleOutput);
			builder.Append(FeedEntryOperationBase.UpdatedOutput);
			builder.Append(FeedEntryOperationBase.EditLinkOutput);
			builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			builder.Append("<input  name='editlink'     desc='The edit link of the entry to delete. This can be obtained by a call to the googleDataSearch operation.' required='true' />");
			builder.Append("<output name='success'      desc='Boolean indication of successful delete.' />");
			builder.Append("</mirorel:info>");
			return builder.ToString();
		}
	}
}
