/*
 * Lists the authenticating user's tweets that others have retweeted. Process maps the paging and
 * flag inputs to query parameters, sends one GET asking for 100 tweets, and loads the /json array
 * with RunJsonQuery. SetNextPage turns a record's id into a max_id token one lower, for use as the
 * nextpagetoken input. Execute wraps every failure in ApiException.
 */
using System;

namespace Twitter.Connector
{
	class RetweetsOfMeHandler : TwitterConnectorBase, ICommand, IResumable
	{

		public void Execute(IOperationContext container)
		{
			// Process reads its inputs through Connection, so the context must be stored first.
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
			// Authenticate the call.
			ConfigureAuthentication();

			string endpoint = "https://api.twitter.com/1.1/statuses/retweets_of_me.json";
			ItemBag channel = new ItemBag();

			// min_id is sent as since_id, and a nextpagetoken overrides max_id.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("min_id")))
				channel.Add("since_id", Connection.GetInput("min_id"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("nextpagetoken")))
				channel.Add("max_id", Connection.GetInput("nextpagetoken"));
			else if (!StringHelper.IsNullOrEmpty(Connection.GetInput("max_id")))
				channel.Add("max_id", Connection.GetInput("max_id"));
			// trim_user and include_entities are sent only when the input is exactly "true".
			if (Connection.GetInput("trim_user").Equals("true"))
				channel.Add("trim_user", Connection.GetInput("trim_user"));
			string includeEntities = Connection.GetInput("include_entities");
			if (includeEntities.Equals("true"))
				channel.Add("include_entities", includeEntities);
			// tweet_mode=extended and a count of 100 go out on every request.
			channel.Add("tweet_mode", "extended");
			channel.Add("count", "100");

			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);
			string value = this.ExecuteRequest(con, channelSettings, output, "GET", endpoint, channel, null);

			// This Process passes no resumable, so the body is read from /json in a single pass.
			RunJsonQuery(value, "/json", con.GetResponse());


		}

		/// <summary>
		/// The description of this action.
		/// </summary>
		public string Describe()
		{
			// Builds the metadata text from the inputs, followed by the status, entities and
			// user_-prefixed user schemas.
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info desc='Shows retweets of the users status updates.'>");
			info.Append(AuthInputs);
			info.Append("<input name='min_id' desc='Returns results with an ID greater than (that is, more " +
				"recent than) the specified ID. There are limits to the number of Tweets which can be accessed " +
				"through the API.' />");
			info.Append("<input name='max_id' desc='Returns results with an ID less than (that is, older than) " +
				"or equal to the specified ID.' />");
			info.Append("<input name='nextpagetoken' desc='A universal token representing the next page of " +
				"results. In this instance we use max_id.' />");
			info.Append("<input name='page' desc='Specifies the page of results to retrieve.' />");
			info.Append("<input name='trim_user' desc='When set to true, each tweet returned in a timeline " +
				"will include a user object including only the status authors numerical ID. Default false." + 
				"' values='true,false' default='false' />");
			info.Append("<input name='include_entities' desc='When set to true, each tweet will include a node " +
				"called \"entities,\". This node offers a variety of metadata about the tweet in a discreet structure, " + 
				"including: user_mentions, urls, and hashtags.' values='true,false' default='false' />");
			info.Append(CommonInputs);
			info.Append(StatusSchema(""));
			info.Append(EntitiesSchema(""));
			info.Append(UserSchema("user_"));
			info.Append("</mirorel:info>");

			return info.ToString();
		}

		public void SetNextPage(IOperationContext context)
		{
			// The token is id minus one, so 2000 gives 1999. max_id includes its own ID, so
			// subtracting one stops that tweet from repeating.
			string id = context.GetRecord().GetValue("id");
			long nextPage = StringHelper.ParseInt64(id, 0L) - 1L;
			context.GetRecord().SetValue("nextpage", nextPage.ToString());
			// Next follows SetValue, so nextpage is on the record when the context advances.
			context.Next();
		}

		public void OnResponse(IResultSink<ExecutionContext2> sink)
		{
			// do nothing
		}
	}
}
