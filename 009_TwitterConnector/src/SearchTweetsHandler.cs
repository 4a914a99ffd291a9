/*
 * Runs a tweet search in one of two modes, chosen by the DevEnvironment input. When it is set, the
 * request goes to a premium endpoint built from EnvType and DevEnvironment, and results are read
 * from /json/results. Otherwise the standard search endpoint is used and results are read from
 * /json/statuses. In both modes one GET is sent and RunPagedQuery loads the results, calling back
 * SetNextPage on this instance to derive an id-based token.
 */
using System;

namespace Twitter.Connector
{
	/// <summary>
	/// A class to handle the Api search action we defined in the Describe method.
	/// </summary>
	class SearchTweetsHandler : TwitterConnectorBase, ICommand, IResumable
	{

		public void Execute(IOperationContext container)
		{
			// Process reads every input through Connection, so it must be assigned first.
			Connection = container;

			try
			{
				Process(Connection.GetOutput());
			}
			catch (Exception e)
			{
				throw new ApiException(StringHelper.GetErrDetail(e));
			}

		}

		private void Process(ExecutionContext2 output)
		{
			// The searchterms check runs first, ahead of authentication setup.
			RequireAttribute("searchterms");


			// Authenticate the call.
			ConfigureAuthentication();

			// Get any URL/query string parameters
			string searchTerms = Connection.GetInput("searchterms");
			// All inputs are read up front. The standard branch forwards most of them, while the
			// premium branch uses only searchterms, nextpagetoken and the page size.
			string includeEntities = Connection.GetInput("include_entities");
			string since = Connection.GetInput("min_id");
			string max = Connection.GetInput("max_id");
			string until = Connection.GetInput("until");
			string geocode = Connection.GetInput("geocode");
			string showUser = Connection.GetInput("show_user");
			string resultType = Connection.GetInput("result_type");
			string locale = Connection.GetInput("locale");
			string lang = Connection.GetInput("lang");
			string envType = Connection.GetInput("EnvType");
			string devEnv = Connection.GetInput("DevEnvironment");

			ItemBag channel = new ItemBag();

			string endpoint;
			string rootElement;
			// A non-empty DevEnvironment selects premium mode. For example, EnvType "a" and
			// DevEnvironment "b" give a path ending in search/a/b.json.
			if (!StringHelper.IsNullOrEmpty(devEnv))
			{
				endpoint = StringHelper.Format("https://api.twitter.com/1.1/tweets/search/{0}/{1}.json", new string[] { envType, devEnv });
				if (!StringHelper.IsNullOrEmpty(searchTerms))
					channel.Add("query", searchTerms);
				
				// maxResults is sent only when ispremiumtwitter equals "true" ignoring case, and
				// it carries StreamPageSize exactly as given.
				if (StringHelper.EqualsIgnoreCase(Connection.GetInput("ispremiumtwitter"), "true"))
				{
					channel.Add("maxResults", Connection.GetInput("StreamPageSize"));
				}
				// In premium mode, nextpagetoken is passed as next rather than as max_id.
				if (!StringHelper.IsNullOrEmpty(Connection.GetInput("nextpagetoken")))
					channel.Add("next", Connection.GetInput("nextpagetoken"));
				// The premium response keeps its tweets under results, which is why the root
				// element differs from standard mode.
				rootElement = "/json/results";
			}
			else
			{
				// In standard mode the query goes out as q, and each optional input is forwarded
				// only when non-empty.
				endpoint = "https://api.twitter.com/1.1/search/tweets.json";
				rootElement = "/json/statuses";
				if (!StringHelper.IsNullOrEmpty(searchTerms))
					channel.Add("q", searchTerms);
				if (!StringHelper.IsNullOrEmpty(includeEntities))
					channel.Add("include_entities", includeEntities);
				if (!StringHelper.IsNullOrEmpty(since))
					channel.Add("since_id", since);
				// A nextpagetoken takes precedence over max_id, and min_id has already been sent
				// as since_id.
				if (!StringHelper.IsNullOrEmpty(Connection.GetInput("nextpagetoken")))
					channel.Add("max_id", Connection.GetInput("nextpagetoken"));
				else if (!StringHelper.IsNullOrEmpty(max))
					channel.Add("max_id", max);
				if (!StringHelper.IsNullOrEmpty(until))
					channel.Add("until", until);
				if (!StringHelper.IsNullOrEmpty(geocode))
					channel.Add("geocode", geocode);
				if (!StringHelper.IsNullOrEmpty(showUser))
					channel.Add("show_user", showUser);
				if (!StringHelper.IsNullOrEmpty(resultType))
					channel.Add("result_type", resultType);
				if (!StringHelper.IsNullOrEmpty(locale))
					channel.Add("locale", locale);
				if (!StringHelper.IsNullOrEmpty(lang))
					channel.Add("lang", lang);
				// Standard mode always asks for extended text and 100 tweets per request.
				channel.Add("tweet_mode", "extended");
				channel.Add("count", "100");
			}
			
			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);
			string value = this.ExecuteRequest(con, channelSettings, output, "GET", endpoint, channel, null);

			// The rootElement chosen above tells RunPagedQuery where the tweets sit in the body.
			RunPagedQuery(value, rootElement, con.GetResponse(), this);

		}


		/// <summary>
		/// The description of this action.
		/// </summary>
		public string Describe()
		{
			// Builds the metadata text. The user fields carry the from_user_ prefix, and
			// AuthOutputs is appended after the schemas.
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info desc='Searches for status messages.'>");
			info.Append(AuthInputs);
			info.Append("<input name='searchterms' desc='The query you need to search.' required='true' />");
			info.Append("<input name='include_entities' desc='Whether or not to include entries.' values='true,false'/>");
			info.Append("<input name='max_id' desc='Returns results with an ID less than (that is, older than) the specified ID.' />");
			info.Append("<input name='nextpagetoken' desc='A universal token representing the next page of results. In this instance we use max_id.' />");
			info.Append("<input name='min_id' desc='Returns results with an ID greater than (that is, more recent than) the specified ID.' />");
			info.Append("<input name='geocode' desc='Returns tweets by users located within a given radius of the given latitude/longitude. The location is preferentially taking from the Geotagging API, but will fall back to their Twitter profile. The parameter value is specified by \"latitude,longitude,radius\", where radius units must be specified as either \"mi\" (miles) or \"km\" (kilometers). E.g. 37.781157,-122.398720,1mi' />");
			info.Append("<input name='result_type' desc='Specifies what type of search results you would prefer to receive. The current default is \"mixed.\" Valid values include:    * mixed: Include both popular and real time results in the response.  *recent: return only the most recent results in the response  * popular: return only the most popular results in the response.' default='mixed' values='mixed,recent,popular' />");
			info.Append("<input name='show_user' desc='When true, prepends : to the beginning of the tweet. This is useful for readers that do not display Atom's author field. The default is false.' default='false' values='true,false' />");
			info.Append("<input name='until' desc='Returns tweets generated before the given date. Date should be formatted as YYYY-MM-DD.' />");
			info.Append("<input name='locale' desc='Specify the language of the query you are sending (only ja is currently effective). This is intended for language-specific clients and the default should work in the majority of cases.' />");
			info.Append("<input name='lang' desc='Specify the iso language code of the intended results. For example: en, fr, sp.' />");
			info.Append(CommonInputs);
			info.Append(StatusSchema(""));
			info.Append(EntitiesSchema(""));
			info.Append(UserSchema("from_user_"));
			info.Append(AuthOutputs);
			info.Append("</mirorel:info>");

			return info.ToString();
		}

		public void SetNextPage(IOperationContext context)
		{
			string id = context.GetRecord().GetValue("id");
			// The token is id minus one, so 100 gives 99, which suits the inclusive max_id of
			// standard mode. The token is built this way whichever mode ran.
			long nextPage = StringHelper.ParseInt64(id, 0L) - 1L;
			context.GetRecord().SetValue("nextpage", nextPage.ToString());
			context.Next();
		}

		public void OnResponse(IResultSink<ExecutionContext2> sink)
		{
			// do nothing
		}


	}
}
