/*
 * Fetches an ad creative's preview. Execute sends a RelationSearch for the creative's previews
 * relation and the requested ad format, using itself as the response sink, and then calls
 * Run(true). CollectResult pulls the iframe source out of the response body and emits it as the
 * url output.
 */
using System;

namespace FacebookConnector
{
    internal class AdPreviewRequest : ReportRequestBase, IRequestHandler, IResponseSink
    {
		public String GetDescription()
		{
			String token = "";
			return token;
		}

		public void Execute(IRequestContext context)
		{
			Begin(context);
			RequestParams.Set("RelationType", "previews");
			RequestParams.Set("Target", Context.GetInput("AdCreativeId"));
			String extraParameters = "ad_format=" + Context.GetInput("adformat");
			RequestParams.Set("ExtraUrlParameters", extraParameters);
			try
			{
				RunRequest(new RelationSearch(), RequestParams, this);
			}
			catch (ConnectorException ex)
			{
				throw new ConnectorException(ex);
			}

			Run(true);
		}

		public void CollectResult(IParameterBag response)
		{
			String body = response.GetValue("body");
			if (!Strings.IsNullOrEmpty(body) && (body.IndexOf("<iframe src=") > -1))
			{
				String url;
				// 13 is the length of the `<iframe src="` marker including its quote, so
				// extraction starts at the URL's first character.
				url = StringHelper.V(body, body.IndexOf("<iframe src=\"") + 13);
				url = StringHelper.u(url, 0, url.IndexOf('"'));
				Context.SetOutput("url", Strings.wD(url));
				Context.iU();
			}

		}
	}
}
