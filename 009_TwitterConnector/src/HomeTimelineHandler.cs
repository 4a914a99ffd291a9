/*
 * Fetches the authenticating user's home timeline. Execute stores the operation context in
 * Connection, and Process turns the inputs into query parameters, sends one GET request and hands
 * the body to RunPagedQuery, which reads records from the /json root. The class passes itself to
 * RunPagedQuery as the IResumable, so SetNextPage can turn each record's id into a max_id token,
 * and that token comes back as the nextpagetoken input on a later call. Any failure surfaces as an
 * ApiException.
 */
using System;

namespace Twitter.Connector
{
	class HomeTimelineHandler : TwitterConnectorBase, ICommand, IResumable
	{

		public void Execute(IOperationContext container)
		{
			// Connection must be set before Process runs, because Process and the inherited
			// helpers read every input through it.
			Connection = container;

			try
			{
				Process(Connection.GetOutput());
			}
			catch (Exception e)
			{
				// Every exception, whatever its type, is rewrapped, so callers only ever see an
				// ApiException carrying the detail text.
				throw new ApiException(StringHelper.GetErrDetail(e));
			}

		}

		private void Process(ExecutionContext2 output)
		{
			// Authenticate the call.
			ConfigureAuthentication();

			string endpoint = "https://api.twitter.com/1.1/statuses/home_timeline.json";
			ItemBag channel = new ItemBag();

			// Input names differ from the parameter names: min_id is sent as since_id.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("min_id")))
				channel.Add("since_id", Connection.GetInput("min_id"));
			// A nextpagetoken takes precedence over a user-supplied max_id, so when both are set
			// only the token is sent as max_id. This is how the value from SetNextPage steers the
			// next request.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("nextpagetoken")))
				channel.Add("max_id", Connection.GetInput("nextpagetoken"));
			else if (!StringHelper.IsNullOrEmpty(Connection.GetInput("max_id")))
				channel.Add("max_id", Connection.GetInput("max_id"));
			// trim_user is forwarded only when the input is exactly "true". "True" or "1" sends
			// nothing, which leaves the API default in place.
			if (Connection.GetInput("trim_user").Equals("true"))
				channel.Add("trim_user", Connection.GetInput("trim_user"));
			string includeEntities = Connection.GetInput("include_entities");
			if (includeEntities.Equals("true"))
				channel.Add("include_entities", includeEntities);
			string includeContributorDetails = Connection.GetInput("contributor_details");
			if (includeContributorDetails.Equals("true"))
				channel.Add("contributor_details", includeContributorDetails);
			string excludeReplies = Connection.GetInput("exclude_replies");
			if (excludeReplies.Equals("true"))
				channel.Add("exclude_replies", excludeReplies);
			// For some reason this is NOT false by default so we insert manually. Otherwise works as expected.
			if (!StringHelper.ParseBoolean(Connection.GetInput("include_retweets"), true))
				channel.Add("include_rts", Connection.GetInput("include_retweets"));
			// In the step above, include_rts is added only when include_retweets parses to false.
			// "false" sends include_rts=false, while an input that yields the fallback true sends
			// nothing.
			channel.Add("tweet_mode", "extended");
			// tweet_mode and count go out on every request whatever the inputs are, so each call
			// asks for 200 tweets.
			channel.Add("count", "200");

			// The RequestInfo/RequestBuilder pair serves this single request. con is read again
			// after the call, because RunPagedQuery needs what GetResponse returns as well as the
			// body.
			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);
			string value = this.ExecuteRequest(con, channelSettings, output, "GET", endpoint, channel, null);

			// Passing this as the resumable lets RunPagedQuery call back into SetNextPage for the
			// records it reads.
			RunPagedQuery(value, "/json", con.GetResponse(), this);
		}



		/// <summary>
		/// Builds the action's metadata as markup text. It holds the description, the shared auth
		/// inputs, this action's own inputs and the common inputs, then the status, entities and
		/// user schemas, with the user fields given the from_user_ prefix.
		/// </summary>
		public string Describe()
		{
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info " +
				"desc='Retrieves a timeline of status updates for the authenticating user and that users friends. " + 
				"Returns up to 800 results at a maximum.'>");
			info.Append(AuthInputs);
			info.Append("<input name='min_id' desc='Returns results with an ID greater than (that is, " + 
				"more recent than) the specified ID. There are limits to the number of Tweets which can be accessed " +
				"through the API.' />");
			info.Append("<input name='max_id' desc='Returns results with an ID less than (that is, older than) " +
				"or equal to the specified ID.' />");
			info.Append("<input name='nextpagetoken' desc='A universal token representing the next page of " +
				"results. In this instance we use max_id.' />");
			info.Append("<input name='trim_user' desc='When set to true, each tweet returned in a timeline " +
				"will include a user object including only the status authors numerical ID. Default false." +
				"' values='true,false' default='false' />");
			info.Append("<input name='include_entities' desc='When set to true, each tweet will include a node " +
				"called \"entities,\". This node offers a variety of metadata about the tweet in a discreet structure, " + 
				"including: user_mentions, urls, and hashtags.' values='true,false' default='false' />");
			info.Append("<input name='contributor_details' desc='The parameter enhances the contributors element " +
				"of the status response.' values='true," +
				"false' default='false' />");
			info.Append("<input name='exclude_replies' desc='This parameter will prevent replies from " + 
				"appearing in the returned timeline.' values='true,false' default='true' />");
			info.Append(CommonInputs);
			info.Append(StatusSchema(""));
			info.Append(EntitiesSchema(""));
			info.Append(UserSchema("from_user_"));
			info.Append("</mirorel:info>");
			return info.ToString();
		}

		public void SetNextPage(IOperationContext context)
		{
			// The token is the record's id minus one, so id 500 gives 499. Since max_id returns
			// tweets with IDs less than or equal to it, subtracting one stops the last tweet of
			// this page from appearing again on the next page.
			string id = context.GetRecord().GetValue("id");
			long nextPage = StringHelper.ParseInt64(id, 0L) - 1L;
			context.GetRecord().SetValue("nextpage", nextPage.ToString());
			// Next is called only after nextpage is written, so the value is already on the record
			// when the context moves on.
			context.Next();
		}

		public void OnResponse(IResultSink<ExecutionContext2> sink)
		{
			// do nothing
		}
	}
}
