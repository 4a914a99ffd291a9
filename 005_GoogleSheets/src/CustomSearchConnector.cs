using System;
namespace GoogleSheets
{
	/// <summary>
	/// Runs a custom search against a caller-supplied URL and pages through results by rewriting
	/// the "start" query parameter.
	/// </summary>
	class CustomSearchConnector : IApiMethod, IPagingHandler, IDescribed
	{
		//Global Vars
		private HttpRequest httpRequest;
		private HttpClientSettings settings;
		private HttpExecutor executor;
		private ResultWriter writer;

		//Send the request and return the response body.
		private string Call()
		{
			try
			{
				// The flag is reset on every call, so an error from an earlier page does not mark
				// a later successful page as an error.
				ClosedMetadataError = false;
				httpRequest.R();
			}
			catch (ApiException)
			{
				// On an API error the response body is still read below and later parsed from the
				// error path instead of the results path.
				ClosedMetadataError = true;
				writer.L(this);
			}
			string response = executor.p();
			return response;
		}

		//Prepare the request for the next page of results.
		public void AdvancePage(IRequestContext context)
		{
			this.pageCount++;
			Item row = context.GetOutputItem();
			// After an error page, a "message" field in the row is rethrown as a 500 with that
			// message. Without a message, a generic 500 is thrown instead.
			bool flag = !ClosedMetadataError || ErrorContext.fY(row.GetEntry("message", 0));
			if (!flag)
			{
				throw new ApiException("500", context.GetOutputItem().GetEntry("message", 0));
			}
			flag = !ClosedMetadataError || !ErrorContext.fY(row.GetEntry("message", 0));
			if (!flag)
			{
				throw new ApiException("500", "An Unspecified error has occured.");
			}
			// The next-page link is only computed when the writer's count matches this page count.
			flag = writer.s().d() == pageCount;
			if (flag)
			{
				flag = requestUrl.Contains("start=");
				if (flag)
				{
					//Check to see if the query contains a "start" variable.
					//If it does, we want to modify it, aswell as pass the
					//variable to the next iteration.
					long start = (Int64.Parse(GetQueryParam(requestUrl, "start")));
					// The new start is resultsSoFar plus pageCount. For example, resultsSoFar 10
					// after the first page gives start=11.
					requestUrl = ErrorContext.aS(requestUrl, "start=" + start, "start=" + (resultsSoFar + pageCount));
				}
				requestUrl = SetQueryParam(requestUrl, "start", Convert.ToString(resultsSoFar + pageCount));
				// No next link is offered when totalResults is missing, when every result has been
				// reached, or when the next start would be 100 or more.
				flag = ErrorContext.fY(context.GetOutputItem().GetEntry("totalResults", 0)) || (pageCount + resultsSoFar) >= Int64.Parse(context.GetOutputItem().GetEntry("totalResults", 0)) || !((pageCount + resultsSoFar) < 100);
				if (!flag)
				{
					// The next link carries the URL and the new offset joined by "|".
					context.AddOutput("rows@next", requestUrl + "|" + (pageCount + resultsSoFar));
				}
			}
			context.PushOutput();
		}

		//Execute: This will handle the inputs and outputs of the operation.
		public void Execute(IRequestContext context)
		{
			requestUrl = context.GetInput("url");
			// Both the search id and the API key must be present in the connection string before
			// any request is sent.
			bool flag = !ErrorContext.fY(context.GetInputItem().GetEntry("CustomSearchId")) && !ErrorContext.fY(context.GetInputItem().GetEntry("ApiKey"));
			if (!flag)
			{
				throw new ApiException("403", "You have not entered all the required fields in the connection string, please refer to documentation to see which fields are required.");
			}
			requestUrl = SetQueryParam(requestUrl, "cx", context.GetInputItem().GetEntry("CustomSearchId"));
			requestUrl = SetQueryParam(requestUrl, "key", context.GetInputItem().GetEntry("ApiKey"));
			try
			{
				settings = new HttpClientSettings(context.GetInputItem());
				//Set the content type of the connection.
				settings.p(JsonContentType);
				settings.SetUrl(requestUrl);
				executor = new HttpExecutor();
				httpRequest = new HttpRequest(settings);
				httpRequest.B(executor);
				string requestType = context.GetInput("requesttype");
				string response = "";
				writer = new ResultWriter(context);
				flag = requestType.Equals("GET");
				if (flag)
				{
					flag = ErrorContext.fY(context.GetInput("limit"));
					if (!flag)
					{
						limitVar = Int64.Parse(context.GetInput("limit"));
					}
					flag = ErrorContext.fY(context.GetInput("resultsSoFar"));
					if (!flag)
					{
						resultsSoFar = Int64.Parse(context.GetInput("resultsSoFar"));
					}
					response = Call();
					// An empty body is left as is. A body whose first non-blank character is "{"
					// is wrapped in an array so the writer always receives a JSON array.
					flag = ErrorContext.fY(response) || !(response.Trim()[0] == '{');
					if (!flag)
					{
						//Wrap a single object in an array.
						response = "[" + response + "]";
					}
					//Configure the writer.
					writer.L(this);
					writer.u(true);
					writer.F(false);
					writer.dc("json");
					ObjectMap aggregates = new ObjectMap();
					for (int i = 0; i < context.GetInputCount("aggregatexpaths"); i++)
					{
						aggregates.p(context.GetInput("aggregatexpaths", i).ToLower(), context.GetInput("aggregatenames", i).ToLower());
					}
					writer.t(aggregates);
				}
				string contentType = httpRequest.N();
				// A missing content type is accepted, but any other type without "json" is
				// rejected.
				flag = contentType == null || contentType.Contains("json");
				if (!flag)
				{
					throw ApiErrorFactory.Create("500", "Invalid JSON markup. Expected json, but instead found [{0}].", new object[] { contentType });
				}
				if (ClosedMetadataError)
				{
					writer.A(response, "/json/error/errors");
				}
				else
				{
					// When isbyid is "true", the single xpathbyid path is used. Otherwise
					// every numbered XPaths input is written, starting at 1 and stopping at the
					// first empty one.
					flag = !ErrorContext.EqualsIC(context.GetInput("isbyid"), "true");
					if (!flag)
					{
						writer.u(response,
								getXPathBasedOnElementMappings(context, context.GetInput("xpathbyid")),
								context.GetInput("xpathbyid"),
								true);
					}
					else
					{
						for (int count = 1;
							!ErrorContext.fY(context.GetInput("XPaths" + count));
							count++)
						{
							writer.u(response,
									getXPathBasedOnElementMappings(context, context.GetInput("xpaths" + count)),
									context.GetInput("xpaths" + count),
									true);
						}
					}
				}
			}
			finally
			{
				httpRequest.t(); //Disconnect the http request.
			}
		}

		private ObjectMap getXPathBasedOnElementMappings(IRequestContext context, string basePath)
		{
			ObjectMap map = new ObjectMap();
			for (int i = 0; i < context.GetInputCount("elementmap:path"); i++)
			{
				map.p(basePath + "/" + context.GetInput("elementmap:path", i),
						context.GetInput("elementmap:name", i));
			}
			// totalResults is always mapped so paging can read it from each row.
			map.p("/json/queries/nextPage/totalResults", "totalResults");
			return map;
		}

		public static string SetQueryParam(string url, string name,
			string value)
		{
			return SetQueryParamWithQuoting(url, name, value, 0);
		}

		//Replaces the value for the URL's query variable.
		public static string SetQueryParamWithQuoting(string url, string name,
			string value, int intTypeToUse)
		{
			//If we want to replace a string, surround the
			//value with single quotes.
			if (intTypeToUse == 1)
			{
				value = "'" + value + "'";
			}

			//If we are replacing an object, we need to surround it with double quotes.
			if (intTypeToUse == 2)
			{
				value = "\"" + value + "\"";
			}

			//Check to see if the value
			//we are after exists.
			if (url.Contains(name + "="))
			{
				//Get the beginning of the value we want to change.
				int intLocationOfStart = url.IndexOf(name + "=") + name.Length + 1;
				int intLocationOfEnd = 0;
				int i = intLocationOfStart;

				//Loop through each character of the query string.
				while (i < url.Length)
				{
					//Check to see if we are at the end of the value.
					//Ending can be either through the end of the query string
					//or the beginning of another query variable.
					if (url[i] == '&')
					{
						//If we are at the end of the value,
						//mark it.
						intLocationOfEnd = i;
						break;
					}
					i++;
				}

				// An end position of 0 can only mean that no "&" was found after a value that
				// starts later in the string, so the value runs to the end of the URL.
				if (intLocationOfEnd == 0)
				{
					intLocationOfEnd = url.Length;
				}

				// Don't need the final '&'.
				string prevVal = StringHelper.Substring(url, intLocationOfStart, intLocationOfEnd);
				// Replaces the first "name=old" text with the new encoded value.
				url = ErrorContext.aS(url, name + "=" + prevVal,
					name + "=" + ErrorContext.UrlEncode(value));
			}
			else
			{
				if (url.Contains("?"))
				{
					url = url + "&" + name + "=" + ErrorContext.UrlEncode(value);
				}
				else
				{
					//We want to make sure it begins with a "?" in the url.
					url = url + "?" + name + "=" + ErrorContext.UrlEncode(value);
				}
			}

			//Return the new URL.
			return url;
		}

		//Gets the value requested of the query variable.
		public static string GetQueryParam(string url, string name)
		{
			string strRetval = "";

			//Check to see if there is a query given.
			if (!url.Contains("?"))
			{
				return "";
			}

			//Get the Query string and split it by variables.
			string[] strVariable = ErrorContext.KY(ErrorContext.KY(url, "?")[1], "&");

			//Look through the list of strVariable to find the one we are after.
			foreach (string variable in strVariable)
			{
				string[] strValue = ErrorContext.KY(variable, "=");

				//Check if this is the one we are after.
				if (ErrorContext.EqualsIC(name, strValue[0]))
				{
					strRetval = strValue[1];
					break;
				}
			}

			return strRetval;
		}

		//Describe this operation.
		public string GetDescription()
		{
			TextBuilder builder = new TextBuilder();
			builder.Append("<mirorel:info                     desc='Executes a request against Googlesearch.'>");
			builder.Append("<input name='*'               desc='Inputs may vary depending on the request being executed.' />");
			builder.Append("<output name='*'              desc='Outputs may vary depending on the request being executed.' />");
			builder.Append("</mirorel:info>");
			string description = builder.ToString();
			return description;
		}

		public void OnResponseReceived(Item row) { }

		public void OnResultsQueued(ExpressionList<Item> results) { }

		//Needed Attributes for Paging.
		private long limitVar = -1;
		private int pageCount = 0;
		private long resultsSoFar = 0;
		private string requestUrl = "";
		private bool ClosedMetadataError = false;

		public static readonly string JsonContentType = "application/json";
	}
}
