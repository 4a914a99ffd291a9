using System;
using System.Data;
namespace GoogleSheets
{
	class WebSearchConnector : GoogleServiceBase, IApiMethod
	{
		/// <summary>
		/// Set in Execute and read by GetValue, so GetValue only works after Execute has loaded a
		/// response into it.
		/// </summary>
		private JsonReader reader;

		public void Execute(IRequestContext context)
		{
			bool flag = !ErrorContext.s();
			if (!flag)
			{
				ErrorContext.OU(context, null);
			}
			agt = context;
			HttpClientSettings settings = new HttpClientSettings(context.GetInputItem());

			//Get the referrer if any.
			string referer = context.GetInput("referer");
			// A null or empty referer leaves the settings without one; any other value is passed
			// to Fn unchanged.
			flag = referer == null || referer.Equals("");
			if (!flag)
			{
				settings.Fn(referer);
			}
			//Build the query string for the web service to search.
			TextBuilder url = new TextBuilder();
			url.Append("http://ajax.googleapis.com/ajax/services/search/web?");
			url.Append("v=1.0&q=" + ErrorContext.UrlEncode(context.GetInput("search")));
			// results must not be null, since ToLower is called on it directly, and it is appended
			// unencoded, so LARGE becomes rsz=large.
			url.Append("&rsz=" + context.GetInput("results").ToLower());
			string start = context.GetInput("start");
			flag = ErrorContext.fY(start);
			if (!flag)
			{
				// start is URL-encoded, while safesearch below is only lower-cased, so ACTIVE
				// becomes safe=active.
				url.Append("&start=" + ErrorContext.UrlEncode(start));
			}
			string safeSearch = context.GetInput("safesearch");
			flag = ErrorContext.fY(safeSearch);
			if (!flag)
			{
				url.Append("&safe=" + safeSearch.ToLower());
			}
			string apiKey = context.GetInput("apikey");
			flag = ErrorContext.fY(context.GetInput("apikey"));
			if (!flag)
			{
				url.Append("&key=" + ErrorContext.UrlEncode(apiKey));
			}
			settings.SetUrl(url.ToString());
			HttpRequest request = new HttpRequest(settings);
			string response = new HttpExecutor().R(request, "GET");
			//Read the response.
			reader = new JsonReader();
			reader.m(true);
			reader.F("CacheContent=true");
			reader.m(response);
			// GetValue appends the field name straight onto the path, so every path passed to it
			// ends with '/'.
			string estimatedResultCount = this.GetValue("/json/responseData/cursor/",
						"estimatedResultCount");
			string currentPageIndex = this.GetValue("/json/responseData/cursor/",
					"currentPageIndex");
			string moreResultsUrl = this.GetValue("/json/responseData/cursor/",
					"moreResultsUrl");
			string resultsPath = "/json/responseData/results";
			int resultCount = 0;
				//Get the number of results.
			try
			{
				// If either call throws, the exception is swallowed and resultCount stays 0, so no
				// rows are written.
				reader.J(resultsPath);
				resultCount = reader.k();
			}
			catch (System.Exception)
			{
			}
			for (int i = 0; i < resultCount; i++)
			{
				// Results are one-based in the path: i = 0 gives /json/responseData/results/[1]/.
				string resultPath = resultsPath + "/[" + (i + 1) + "]/";
				flag = this.GetValue(resultPath,
						"GsearchResultClass").ToLower(
						).Equals(("GwebSearch").ToLower());
				// Only results whose GsearchResultClass equals GwebSearch, ignoring case, produce
				// a row; any other class, or an empty value from a failed read, is skipped.
				if (flag)
				{
					string resultUrl = this.GetValue(resultPath, "url");
					string titleNoFormatting = this.GetValue(resultPath,
							"titleNoFormatting");
					//Add a parameters to this result.
					context.AddOutput(
						"unescapedurl",
						this.GetValue(resultPath, "unescapedUrl")
					);
					context.AddOutput("url", resultUrl);
					context.AddOutput("visibleurl",
						this.GetValue(resultPath, "visibleUrl"));
					context.AddOutput("cacheurl",
						this.GetValue(resultPath, "cacheUrl"));
					context.AddOutput("title",
						this.GetValue(resultPath, "title"));
					context.AddOutput("titlenoformatting", titleNoFormatting);
					context.AddOutput("content",
						this.GetValue(resultPath, "content"));
					context.AddOutput("estimatedresultcount", estimatedResultCount);
					context.AddOutput("currentpageindex", currentPageIndex);
					context.AddOutput("moreresultsurl", moreResultsUrl);
					// rss:guid repeats the value written to url.
					context.AddOutput("rss:guid", resultUrl);
					context.Log("SearchWeb result " + (1 + i),
						titleNoFormatting);
				}
			}
		}

		/// <summary>
		/// Exceptions are swallowed; when the lookup itself throws, the empty string set first is
		/// returned, so that field's output is empty.
		/// </summary>
		private string GetValue(string path, string name)
		{
			string value = "";
			try
			{
				reader.J(path + name);
				value = reader.E();
				// Values of two characters or fewer are kept whole; longer ones keep only the
				// characters between the first and the last, so a quoted "abc" becomes abc.
				bool flag = value.Length > 2;
				if (flag)
				{
					//Strip off surrounding quotes.
					value = StringHelper.Substring(value, 1, value.Length - 1);
				}
				value = DecodeUnicodeEscapes(value);
			}
			catch (System.Exception)
			{
			}
			return value;
		}

		private string DecodeUnicodeEscapes(string text)
		{
			TextBuilder builder = new TextBuilder();
			//Change all '\' chars to '%'.
			text = text.Replace('\\', '%');
			//Go through the characters, decoding all %u sequences.
			for (int i = 0; i < text.Length; i++)
			{
				// Both bounds keep index i + 5 inside the text before the digits are read: with
				// length 6, i = 0 passes 0 < 4 and 0 < 1 and reads indexes 2 to 5.
				if (text[i] == '%' && i < text.Length - 2)
				{
					if (text[i + 1] == 'u' && i < text.Length - 5)
					{
						//This is a unicode literal in the source
						int d1 = HexDigitValue(text[i + 2]);
						int d2 = HexDigitValue(text[i + 3]);
						int d3 = HexDigitValue(text[i + 4]);
						int d4 = HexDigitValue(text[i + 5]);
						if (d1 >= 0 && d2 >= 0 && d3 >= 0 && d4 >= 0)
						{
							// Each digit fills four bits, highest first: %u00e9 gives 0, 0, 14 and
							// 9, so (14 << 4) | 9 = 233, which is é; i += 5 plus the loop's i++
							// skips all six characters.
							builder.Append((char)((d1 << 12) | (d2 << 8) | (d3 << 4) | d4));
							i += 5;
							continue;
						}
					}
				}
				// Reached for ordinary characters and for any '%' that does not start a full,
				// valid %u sequence, which is copied as it is.
				builder.Append(text[i]);
			}
			string result = builder.ToString();
			return result;
		}

		/// <summary>
		/// Returns a hex digit's value in either case, so 'C' gives 12; any other character gives
		/// -1, which makes the caller copy the sequence unchanged.
		/// </summary>
		private int HexDigitValue(char c)
		{
			int digit;
			if (c >= '0' && c <= '9')
			{
				digit = c - '0';
			}
			else
			{
				if (c >= 'a' && c <= 'f')
				{
					digit = c - 'a' + 10;
				}
				else
				{
					if (c >= 'A' && c <= 'F')
					{
						digit = c - 'A' + 10;
					}
					else
					{
						digit = -1;
					}
				}
			}
			return digit;
		}

		public string GetDescription()
		{
			TextBuilder builder = new TextBuilder();
			builder.Append("<mirorel:info desc='Search using the Google web search.'>");
			builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
			builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			builder.Append("<input name=search                  desc='The search terms.' required=true />");
			builder.Append("<input name=results                 desc='The size of the results returned.  SMALL contains 4 results, LARGE contains 8 results.' required=true values='LARGE,SMALL' default='LARGE' />");
			builder.Append("<input name=start                   desc='The start index of the search results to return.' />");
			builder.Append("<input name=safesearch              desc='Restrict search results based on Google&apos;s safe search.' default='ACTIVE' values='ACTIVE,MOMDERATE,OFF' />");
			builder.Append("<input name=apikey                  desc='The API key affiliated with your search requests.' />");
			builder.Append("<input name=referer                 desc='The referer URL associated with your API key.' />");
			builder.Append("<output name=cacheurl               desc='The cached URL of the search result.' />");
			builder.Append("<output name=content                desc='The content of the search result.' />");
			builder.Append("<output name=title                  desc='The formatted title of the search result.' />");
			builder.Append("<output name=titlenoformatting      desc='The unformatted title of the search result.' />");
			builder.Append("<output name=unescapedurl           desc='The unescaped URL of the search result.' />");
			builder.Append("<output name=url                    desc='The URL of the search result with the query string properly URL escaped.' />");
			builder.Append("<output name=visibleurl             desc='The URL of the search result displayed to the user.' />");
			builder.Append("<output name=estimatedresultcount   desc='The estimated count of the results returned.' />");
			builder.Append("<output name=currentpageindex       desc='The current page index.' />");
			builder.Append("<output name=moreresultsurl         desc='The url to get more results.' />");
			builder.Append("</mirorel:info>");
			string description = builder.ToString();
			return description;
		}
	}
}
