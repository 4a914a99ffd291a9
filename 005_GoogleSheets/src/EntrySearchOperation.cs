/*
 * Runs a Google Data query by sending a GET to the url input with the encoded query appended after
 * "?", then turns the returned feed into outputs through WriteFeedOutputs. Send failures become
 * ParameterMissingException.
 */
using System;

namespace GoogleSheets
{
	class EntrySearchOperation : FeedEntryOperationBase, IApiMethod
	{
		public void Execute(IRequestContext context)
		{
			if (ErrorContext.s())
			{
				ErrorContext.OU(context, null);
			}
			this.agt = context;

			// The service input is used only to choose which token GetAuthToken obtains.
			string authToken = this.GetAuthToken(context, context.GetInput("service"));
			string url = context.GetInput("url");
			string response = null;
			// The query is passed through UrlEncode before being appended. With no query the URL ends in
			// a bare "?".
			string query = (ErrorContext.fY(context.GetInput("query")) ? "" : ErrorContext.UrlEncode(context.GetInput("query")));
			try
			{
				// The request body is empty; everything the search needs is carried in the URL.
				response = this.SendRequest(GoogleServiceBase.GetAction, "", authToken, url + "?" + query);
			}
			catch (ApiException ex)
			{
				if (!ErrorContext.fY(response))
				{
					throw new ParameterMissingException(response);
				}
				throw new ParameterMissingException(ex);
			}
			// For a feed response, each entry is logged in turn as "Google data search 1", "Google
			// data search 2" and so on; a single-entry response is logged once under the plain
			// title.
			this.WriteFeedOutputs(context, "Google data search", null, response);
		}

		/// <summary>
		/// The query input is passed through UrlEncode as one whole string before it is appended.
		/// </summary>
		public string GetInfo()
		{
			TextBuilder builder = new TextBuilder();
			builder.Append("<mirorel:info desc='Search all the entries of a particular feed for a specific String.'>");
			builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
			builder.Append(FeedEntryOperationBase.ServiceInput);
			builder.Append(FeedEntryOperationBase.UrlInput);
			builder.Append(GoogleServiceBase.AuthTokenInputXml);
			builder.Append(GoogleServiceBase.EmailInputXml);
			builder.Append(GoogleServiceBase.PasswordInputXml);
			builder.Append(FeedEntryOperationBase.IdOutput);
			builder.Append(FeedEntryOperationBase.TitleOutput);
			builder.Append(FeedEntryOperationBase.UpdatedOutput);
			builder.Append(FeedEntryOperationBase.EditLinkOutput);
			builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			builder.Append("<input name='query'         desc='A GData query string to search with (e.g. &apos;updated-min=2006-10-26T08:47:39&apos;, &apos;author=Liz&apos;).' />");
			builder.Append("<input name='logfile'       desc='File used to log the request and response. May be useful for debugging.'/>");
			builder.Append("<output name=id             desc='The ID assigned to this entry.' />");
			builder.Append("<output name=author_name    desc='The entry author&apos;s name.' />");
			builder.Append("<output name=author_email   desc='The entry author&apos;s email.' />");
			builder.Append("<output name=content        desc='The content for this entry.' />");
			builder.Append("<output name=title          desc='The title for this entry.' />");
			builder.Append("<output name=updated        desc='The date and time this entry was last updated.' />");
			builder.Append("<output name=*              desc='Other output is determined by the service being accessed.' />");
			builder.Append("</mirorel:info>");
			return builder.ToString();
		}
	}
}
