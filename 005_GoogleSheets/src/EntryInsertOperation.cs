/*
 * Creates a new entry by posting Atom XML to the url input, then hands the server's response to
 * WriteFeedOutputs to produce outputs. The XML is either the raw entry input, used as given, or an
 * entry that BuildEntryXml assembles from the title, subtitle, author and content inputs. Failures
 * from the send are rethrown as ParameterMissingException.
 */
using System;

namespace GoogleSheets
{
	class EntryInsertOperation : FeedEntryOperationBase, IApiMethod
	{
		public void Execute(IRequestContext context)
		{
			if (ErrorContext.s())
			{
				ErrorContext.OU(context, null);
			}
			this.agt = context;

			string authToken = this.GetAuthToken(context, context.GetInput("service"));
			string url = context.GetInput("url");
			string entry = "";
			// A raw entry input takes precedence, and the individual field inputs are then ignored
			// entirely, as the GetInfo description states.
			if (!ErrorContext.fY(context.GetInput("entry")))
			{
				entry = context.GetInput("entry");
			}
			else
			{
				entry = this.BuildEntryXml(context);
			}
			string response = null;
			try
			{
				// The body goes to the url input with the insert action, and the response text is
				// passed on unparsed to WriteFeedOutputs.
				response = this.SendRequest(GoogleServiceBase.InsertAction, entry, authToken, url);
			}
			catch (ApiException ex)
			{
				if (!ErrorContext.fY(response))
				{
					throw new ParameterMissingException(response);
				}
				throw new ParameterMissingException(ex);
			}
			// success is added before the response is walked for outputs, and "New entry inserted"
			// is the title that gets logged.
			context.AddOutput("success", "true");
			this.WriteFeedOutputs(context, "New entry inserted", null, response);
		}

		/// <summary>
		/// Builds a minimal Atom entry, leaving out every element whose input is empty. Text values
		/// go through EscapeXml before being placed in the markup.
		/// </summary>
		public string BuildEntryXml(IRequestContext context)
		{
			TextBuilder builder = new TextBuilder();
			string title = context.GetInput("title");
			string subtitle = context.GetInput("subtitle");
			string content = context.GetInput("content");
			string contentType = context.GetInput("contenttype");
			string authorName = context.GetInput("authorname");
			string authorEmail = context.GetInput("authoremail");
			builder.Append("<?xml version='1.0' encoding='utf-8'?>");
			// The Atom namespace is declared on the root, so the unprefixed child elements below
			// belong to Atom.
			builder.Append("<entry xmlns='http://www.w3.org/2005/Atom'>");
			if (!ErrorContext.fY(title))
			{
				builder.Append("<title>" + ErrorContext.EscapeXml(title) + "</title>");
			}
			if (!ErrorContext.fY(subtitle))
			{
				builder.Append("<subtitle>" + ErrorContext.EscapeXml(subtitle) + "</subtitle>");
			}
			// The author element is written when either the name or the email is present, and it
			// contains only the ones present; an email alone gives an author element holding just
			// an email child.
			if (!ErrorContext.fY(authorName) || !ErrorContext.fY(authorEmail))
			{
				builder.Append("<author>");
				if (!ErrorContext.fY(authorName))
				{
					builder.Append("<name>" + ErrorContext.EscapeXml(authorName) + "</name>");
				}
				if (!ErrorContext.fY(authorEmail))
				{
					builder.Append("<email>" + ErrorContext.EscapeXml(authorEmail) + "</email>");
				}
				builder.Append("</author>");
			}
			if (!ErrorContext.fY(content))
			{
				// Only the content input triggers this element; its type attribute is the
				// lowercased contenttype, so "HTML" becomes type='html', the form Atom uses for
				// text, html and xhtml.
				builder.Append("<content type='" + ErrorContext.EscapeXml(contentType.ToLower()) + "'>" + ErrorContext.EscapeXml(content) + "</content>");
			}
			builder.Append("</entry>");
			return builder.ToString();
		}

		/// <summary>
		/// Several listed outputs, such as author_name, come from WriteFeedOutputs joining a child
		/// element's name to its parent's name.
		/// </summary>
		public string GetInfo()
		{
			TextBuilder builder = new TextBuilder();
			builder.Append("<mirorel:info desc='Insert a new entry.'>");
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
			builder.Append("<input  name=authorname     desc='The name of the author of the entry. Note that not all Google services support this.' />");
			builder.Append("<input  name=authoremail    desc='The author&apos;s email address. Note that not all Google services support this.' />");
			builder.Append("<input  name=title          desc='The title of the entry.' required='true' />");
			builder.Append("<input  name=content        desc='The content of the entry.' required='true' />");
			builder.Append("<input  name=contenttype    desc='The type of the content (TEXT, HTML, or XHTML).' values='TEXT,HTML,XHTML' default='TEXT' />");
			builder.Append("<input  name=subtitle       desc='The subtitle of the entry.'  />");
			builder.Append("<input  name=entry          desc='The atom entry to insert. If this is provided the other entry elements are ignored.' />");
			builder.Append("<output name=author_name    desc='The entry author&apos;s name.' />");
			builder.Append("<output name=author_email   desc='The entry author&apos;s email.' />");
			builder.Append("<output name=content        desc='The content for this entry.' />");
			builder.Append("<output name=title          desc='The title for this entry.' />");
			builder.Append("<output name=success        desc='Boolean indication of successful insert.' />");
			builder.Append("<output name=updated        desc='The date and time this entry was last updated.' />");
			builder.Append("<output name=*              desc='Other output is determined by the service being accessed.' />");
			builder.Append("</mirorel:info>");
			return builder.ToString();
		}
	}
}
