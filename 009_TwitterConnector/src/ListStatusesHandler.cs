/*
 * Reads the tweets of one list, which is identified either by list_id or by a slug plus an owner.
 * Execute stores the context and wraps errors, and Process builds the query from the inputs, sends
 * one GET and gives the body to RunPagedQuery at /json, with this instance as the IResumable.
 * SetNextPage then derives a max_id token from each record's id, and that token comes back as the
 * nextpagetoken input to fetch the next, older page.
 */
using System;

namespace Twitter.Connector
{
	class ListStatusesHandler : TwitterConnectorBase, ICommand, IResumable
	{

		public void Execute(IOperationContext container)
		{
			// Process reads all of its inputs through Connection, so the context has to be stored
			// first.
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

			string endpoint = "https://api.twitter.com/1.1/lists/statuses.json";
			ItemBag channel = new ItemBag();
			// List identifiers are forwarded only when non-empty, and owner_user_id is renamed to
			// owner_id.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("list_id")))
				channel.Add("list_id", Connection.GetInput("list_id"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("slug")))
				channel.Add("slug", Connection.GetInput("slug"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("owner_user_id")))
				channel.Add("owner_id", Connection.GetInput("owner_user_id"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("owner_screen_name")))
				channel.Add("owner_screen_name", Connection.GetInput("owner_screen_name"));
			// min_id goes out as since_id. A nextpagetoken overrides max_id, so a resumed run
			// always pages from the token.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("min_id")))
				channel.Add("since_id", Connection.GetInput("min_id"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("nextpagetoken")))
				channel.Add("max_id", Connection.GetInput("nextpagetoken"));
			else if (!StringHelper.IsNullOrEmpty(Connection.GetInput("max_id")))
				channel.Add("max_id", Connection.GetInput("max_id"));
			// trim_user, and include_entities below, are sent only when the input is exactly
			// "true"; any other text leaves the parameter off.
			if (Connection.GetInput("trim_user").Equals("true"))
				channel.Add("trim_user", Connection.GetInput("trim_user"));
			// For some reason this is NOT false by default so we insert manually. Otherwise works as expected.
			if (!StringHelper.ParseBoolean(Connection.GetInput("include_retweets"), true))
				channel.Add("include_rts", Connection.GetInput("include_retweets"));
			// In the step above, include_rts is added only when include_retweets parses to false.
			// "false" sends include_rts=false, while an input that yields the fallback true sends
			// nothing.
			string includeEntities = Connection.GetInput("include_entities");
			if (includeEntities.Equals("true"))
				channel.Add("include_entities", includeEntities);
			// tweet_mode=extended and a count of 400 are sent on every request, regardless of the
			// inputs.
			channel.Add("tweet_mode", "extended");
			channel.Add("count", "400");

			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);
			string value = this.ExecuteRequest(con, channelSettings, output, "GET", endpoint, channel, null);

			// this is passed so that RunPagedQuery can call SetNextPage for the records read from
			// /json.
			RunPagedQuery(value, "/json", con.GetResponse(), this);
		}



		/// <summary>
		/// Builds the metadata text. It lists the identifier, paging and flag inputs that Process
		/// reads, followed by the status schema only.
		/// </summary>
		public string Describe()
		{
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info " + 
				"desc='Shows mentions of a user in status updates / tweets.'>");
			info.Append(AuthInputs);
			info.Append("<input name='list_id' desc='The numerical id of the list.'/>");
			info.Append("<input name='slug' desc='An alternative to the id when specifying a list. " + 
				"If using the slug, either the owner_id or owner_screen_name must also be input.' />");
			info.Append("<input name='owner_user_id' desc='An alternative to the id when specifying a list. " + 
				"Must be used with a slug.' />");
			info.Append("<input name='owner_screen_name' desc='An alternative to the id when specifying a list. " + 
				"Must be used with a slug.' />");
			info.Append("<input name='min_id' desc='Returns results with an ID greater than (that is, more " + 
				"recent than) the specified ID. There are limits to the number of Tweets which can be accessed " +
				"through the API.' />");
			info.Append("<input name='max_id' desc='Returns results with an ID less than (that is, older than) " +
				"or equal to the specified ID.' />");
			info.Append("<input name='trim_user' desc='When set to true, each tweet returned in a timeline " + 
				"will include a user object including only the status authors numerical ID. Default false." + 
				"' values='true,false' default='false' />");
			info.Append("<input name='include_retweets' desc='When set to true, the timeline will contain " + 
				"native retweets (if they exist) in addition to the standard stream of tweets. The output " +
				"format of retweeted tweets is identical to the representation you see in home_timeline. " + 
				"Default false." +
				"' values='true,false' default='false' />");
			info.Append("<input name='include_entities' desc='When set to true, each tweet will include a node " + 
				"called \"entities,\". This node offers a variety of metadata about the tweet in a discreet structure, " + 
				"including: user_mentions, urls, and hashtags.' values='true," +
				"false' default='false' />");
			info.Append(CommonInputs);
			info.Append(StatusSchema(""));
			info.Append("</mirorel:info>");
			
			return info.ToString();
		}

		public void SetNextPage(IOperationContext context)
		{
			// The token is the record's id minus one, so 1001 becomes 1000. max_id includes its
			// own ID, so the last tweet already returned is not fetched again.
			string setMeta1 = context.GetRecord().GetValue("id");
			long nextPage = StringHelper.ParseInt64(setMeta1, 0L) - 1L;
			context.GetRecord().SetValue("nextpage", nextPage.ToString());
			// Next follows SetValue, so the record carries nextpage when the context moves on.
			context.Next();
		}

		public void OnResponse(IResultSink<ExecutionContext2> sink)
		{
			// do nothing
		}

	}
}
