/*
 * Fetches one page of the users subscribed to a list. Process maps the list identifiers and flags
 * to query parameters, always sends a cursor, performs one GET, and loads the user objects under
 * /json/users with RunJsonQuery. This class has no SetNextPage; the cursor for another page
 * arrives as the nextpagetoken input.
 */
using System;

namespace Twitter.Connector
{
	class ListSubscribersHandler : TwitterConnectorBase, ICommand
	{

		public void Execute(IOperationContext container)
		{
			// The context must be stored before Process reads inputs through Connection.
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

			string endpoint = "https://api.twitter.com/1.1/lists/subscribers.json";
			string listId = Connection.GetInput("list_id");
			ItemBag channel = new ItemBag();
			// list_id is sent only when non-empty, so a slug with an owner can identify the list
			// instead.
			if (!StringHelper.IsNullOrEmpty(listId))
				channel.Add("list_id", listId);
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("slug")))
				channel.Add("slug", Connection.GetInput("slug"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("owner_screen_name")))
				channel.Add("owner_screen_name", Connection.GetInput("owner_screen_name"));
			// owner_user_id is sent under the parameter name owner_id.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("owner_user_id")))
				channel.Add("owner_id", Connection.GetInput("owner_user_id"));
			// A cursor is always present. A nextpagetoken is passed through as it is; otherwise
			// "-1" requests the first page, which matches the Describe text saying -1 begins
			// paging.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("nextpagetoken")))
				channel.Add("cursor", Connection.GetInput("nextpagetoken"));
			else
				channel.Add("cursor", "-1");
			// These two flags are forwarded with whatever non-empty text was given, so "t" or "1"
			// reach the API unchanged. The timeline handlers, by contrast, only forward an exact
			// "true".
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("include_entities")))
				channel.Add("include_entities", Connection.GetInput("include_entities"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("skip_status")))
				channel.Add("skip_status", Connection.GetInput("skip_status"));

			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);

			string value = this.ExecuteRequest(con, channelSettings, output, "GET", endpoint, channel, null);
			// Records are read from /json/users, the array inside the response object, rather than
			// from /json.
			RunJsonQuery(value, "/json/users", con.GetResponse());
		}



		/// <summary>
		/// Builds the metadata text, in which the user fields use no prefix.
		/// </summary>
		public string Describe()
		{
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info " +
				"desc='Retrieves all the subscribers for a specified list. Returns 20 records per page.'>");
			info.Append(AuthInputs);
			info.Append("<input name='list_id' desc='The numerical id of the list. Either the list_id or slug/owner must be specified.' />");
			info.Append("<input name='slug' desc='You can identify a list by its slug instead of its numerical id. You must also specify the owner if specifying the slug.' />");
			info.Append("<input name='owner_screen_name' desc='The screen name of the user who owns the list being requested by a slug.' />");
			info.Append("<input name='owner_user_id' desc='The user ID of the user who owns the list being requested by a slug.' />");
			info.Append("<input name='nextpagetoken' desc='A universal token representing the next page of results. In this " +
				"instance we use cursor. This breaks the results into pages. A single page contains 20 lists. Provide a value of " +
				"-1 to begin paging. Provide values as returned in the response body's next_cursor and previous_cursor attributes " +
				"to page back and forth in the list.' />");
			info.Append("<input name='include_entities' desc='When set to either true, t or 1, each tweet will include a node called entities.' />");
			info.Append("<input name='skip_status' desc='When set to either true, t or 1 statuses will not be included in the returned user objects.' />");
			info.Append(CommonInputs);
			info.Append(UserSchema(""));
			info.Append("</mirorel:info>");
			return info.ToString();
		}
	}
}
