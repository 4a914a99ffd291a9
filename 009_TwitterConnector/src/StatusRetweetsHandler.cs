/*
 * Lists the retweets of one tweet. Process configures authentication, checks id and puts it in the
 * endpoint path, then sends a GET with an optional count and trim_user, plus tweet_mode=extended.
 * It loads the array at /json with RunJsonQuery, and Execute wraps failures in ApiException.
 */
using System;

namespace Twitter.Connector
{
	class StatusRetweetsHandler : TwitterConnectorBase, ICommand
	{

		public void Execute(IOperationContext container)
		{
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
			// Authentication is set up before the id check here, the reverse of the order used in
			// the retweet and delete handlers.
			RequireAttribute("id");

			// For example, id "42" gives a path ending in retweets/42.json.
			string endpoint = "https://api.twitter.com/1.1/statuses/retweets/" + Connection.GetInput("id") + ".json";

			ItemBag channel = new ItemBag();

			// count is sent exactly as given whenever it is non-empty; otherwise the parameter is
			// left off.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("count")))
				channel.Add("count", Connection.GetInput("count"));
			// trim_user is forwarded only when the input is exactly "true".
			if (Connection.GetInput("trim_user").Equals("true"))
				channel.Add("trim_user", Connection.GetInput("trim_user"));
			channel.Add("tweet_mode", "extended");

			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);

			// Fetch
			string value = this.ExecuteRequest(con, channelSettings, output, "GET", endpoint, channel, null);

			// Load
			RunJsonQuery(value, "/json", con.GetResponse());

		}


		/// <summary>
		/// The description of this action.
		/// </summary>
		public string Describe()
		{
			// Builds the metadata text. The user fields are named with the user_ prefix.
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info desc='Shows retweets of a given status update / tweet.'>");
			info.Append(AuthInputs);
			info.Append("<input name='id' desc='Id of the tweet.' required='true' />");
			info.Append("<input name='count' desc='Specifies the number of records to retrieve. Must be less than or equal to 200.' />");
			info.Append("<input name='trim_user' desc='When set to true, each tweet returned in a timeline will include a user object including only the status authors numerical ID. Default false.' values='true,false' default='false' />");
			info.Append(CommonInputs);
			info.Append(StatusSchema(""));
			info.Append(EntitiesSchema(""));
			info.Append(UserSchema("user_"));
			info.Append("</mirorel:info>");

			return info.ToString();
		}
	}
}
