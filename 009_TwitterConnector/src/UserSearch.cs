/*
 * Runs a paged user search. Execute stores the operation context and calls Search, which checks
 * the inputs, sends one GET for a page of 20 results and passes the response to RunPagedQuery with
 * this object as the resumable callback. The nextPage field is the state shared between the steps.
 * Search reads it from the nextpagetoken input and advances it before the request. SetNextPage
 * later writes it to the output so the caller can ask for the following page.
 */
using System;

namespace Twitter.Connector
{
	internal class UserSearch : TwitterConnectorBase, ICommand, IResumable
	{
		private string nextPage = "1";

		public void Execute(IOperationContext context)
		{
			Connection = context;
			try
			{
				Search(Connection.GetExecutionContext());
			}
			catch (Exception ex)
			{
				throw new ApiException(StringHelper.GetMessage(ex));
			}
		}

		private void Search(ExecutionContext2 info)
		{
			ConfigureAuthentication();
			string url = "https://api.twitter.com/1.1/users/search.json";
			nextPage = Connection.GetInput("nextpagetoken");
			int page = -1;
			string searchTerms = Connection.GetInput("searchterms");
			if (StringHelper.IsEmpty(searchTerms))
			{
				throw ErrorMessages.CreateException("User Search", "SearchTerms must be specified.", new object[0]);
			}
			ItemBag parameters = new ItemBag();
			if (!StringHelper.IsEmpty(Connection.GetInput("searchterms")))
			{
				parameters.Add("q", Connection.GetInput("searchterms"));
			}
			if (!StringHelper.IsEmpty(Connection.GetInput("include_entities")))
			{
				parameters.Add("include_entities", Connection.GetInput("include_entities"));
			}
			// A nextpagetoken takes priority over the page input. When neither is given, page
			// stays -1.
			if (!StringHelper.IsEmpty(nextPage))
			{
				parameters.Add("page", nextPage);
				page = StringHelper.ToInt(nextPage, page);
			}
			else if (!StringHelper.IsEmpty(Connection.GetInput("page")))
			{
				parameters.Add("page", Connection.GetInput("page"));
				page = StringHelper.ToInt(Connection.GetInput("page"), page);
			}
			parameters.Add("per_page", "20");
			// No request is sent after page 50, which matches the 1000-result limit in Describe
			// (50 pages of 20). Traces: token "3" makes nextPage "4"; page input "5" with no token
			// makes it "6"; no page at all makes it Max(-1, 1) + 1 = "2".
			if (page <= 50)
			{
				if (!StringHelper.IsEmpty(nextPage))
				{
					// A non-numeric token throws here, and Execute rethrows it as an ApiException.
					nextPage = (int.Parse(nextPage) + 1).ToString();
				}
				else
				{
					nextPage = (Math.Max(page, 1) + 1).ToString();
				}
				RequestInfo request = new RequestInfo(info);
				RequestBuilder builder = new RequestBuilder(request);
				string source = ExecuteRequest(builder, request, info, "GET", url, parameters, null);
				RunPagedQuery(source, "/json", builder.GetResultPath(), this);
			}
		}

		public string Describe()
		{
			TextBuilder textBuilder = new TextBuilder();
			textBuilder.AppendLine("<mirorel:info desc='Searches user accounts with a given query. Returns up to 1000 results, 20 results per page.'>");
			textBuilder.AppendLine(AuthInputs);
			textBuilder.AppendLine("<input name='searchterms' desc='The query to use when searching.' required='true' />");
			textBuilder.AppendLine("<input name='page' desc='Specifies the page of results to retrieve. For instance, 3.' />");
			textBuilder.AppendLine("<input name='nextpagetoken' desc='A universal token representing the next page of results. In this instance we use page.' />");
			textBuilder.AppendLine("<input name='include_entities' desc='When set to true, each tweet will include a node called \"entities,\". This node offers a variety of metadata about the tweet in a discreet structure, including: user_mentions, urls, and hashtags.' values='true,false' default='false' />");
			textBuilder.AppendLine(CommonInputs);
			textBuilder.AppendLine(UserSchema(""));
			textBuilder.AppendLine("</mirorel:info>");
			return textBuilder.ToString();
		}

		/// <summary>
		/// Reports the value Search already advanced, which names the page after the one just
		/// fetched. When no request was sent, it is the token exactly as read.
		/// </summary>
		public void SetNextPage(IOperationContext context)
		{
			context.GetOutput().SetValue("nextpage", nextPage);
			context.Flush();
		}

		public void OnResponse(IResultSink<ExecutionContext2> sink)
		{
		}
	}
}
