/*
 * Retweets one tweet. Process checks id and puts it into the endpoint path, then POSTs trim_user
 * when it is set, plus tweet_mode=extended, and loads the resulting tweet from /json via
 * RunJsonQuery. Errors surface as ApiException from Execute.
 */
using System;

namespace Twitter.Connector
{
	class StatusRetweetHandler : TwitterConnectorBase, ICommand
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
			// id is checked before it is used in the path. With id "42" the path ends in
			// retweet/42.json.
			RequireAttribute("id");

			string endpoint = "https://api.twitter.com/1.1/statuses/retweet/" + Connection.GetInput("id") + ".json";

			// Authenticate the call.
			ConfigureAuthentication();

			// The id travels only in the path; it is not repeated in the parameters.
			ItemBag channel = new ItemBag();
			string trimUser = Connection.GetInput("trim_user");
			// trim_user is sent only when the input is exactly "true".
			if (trimUser.Equals("true"))
				channel.Add("trim_user", trimUser);
			channel.Add("tweet_mode", "extended");

			// Network setup
			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);

			// Fetch
			string value = this.ExecuteRequest(con, channelSettings, output, "POST", endpoint, channel, null);

			// Load
			RunJsonQuery(value, "/json", con.GetResponse());


		}

		/// <summary>
		/// The description of this action.
		/// </summary>
		public string Describe()
		{
			TextBuilder info = new TextBuilder();
			// Builds the metadata text, in which id is marked required.
			info.Append("<mirorel:info desc='Updates an authors status. Authentication required.'>");
			info.Append(AuthInputs);
			info.Append("<input name='id' desc='The id of the status to retweet.' required='true'/>");
			info.Append("<input name='trim_user' desc='When set to true, each tweet returned in a timeline will include a user object including only the status authors numerical ID.' values='true,false' default='false' />");
			info.Append(CommonInputs);
			info.Append(StatusSchema(""));
			info.Append("</mirorel:info>");

			return info.ToString();
		}
	}
}
