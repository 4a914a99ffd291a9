/*
 * Deletes one tweet by id. Process checks that id is present, builds the endpoint with the id in
 * its path, sends a POST carrying id and an optional trim_user, and loads the returned tweet from
 * /json with RunJsonQuery. Failures surface as ApiException from Execute.
 */
using System;

namespace Twitter.Connector
{
	class StatusDestroyHandler : TwitterConnectorBase, ICommand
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
			// id is checked before it is concatenated into the path. With id "123" the path ends
			// in destroy/123.json.
			RequireAttribute("id");

			string endpoint = "https://api.twitter.com/1.1/statuses/destroy/" + Connection.GetInput("id") + ".json";

			// Authenticate the call.
			ConfigureAuthentication();

			ItemBag channel = new ItemBag();
			// The id is sent in the parameters as well as in the path.
			channel.Add("id", Connection.GetInput("id"));
			string trimUser = Connection.GetInput("trim_user");
			// trim_user is forwarded only when the input is exactly "true".
			if (trimUser.Equals("true"))
				channel.Add("trim_user", trimUser);

			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);

			string value = this.ExecuteRequest(con, channelSettings, output, "POST", endpoint, channel, null);

			RunJsonQuery(value, "/json", con.GetResponse());
		}

		/// <summary>
		/// The description of this action.
		/// </summary>
		public string Describe()
		{
			TextBuilder info = new TextBuilder();
			// Builds the metadata text, in which id is marked required.
			info.Append("<mirorel:info desc='Deletes a status/tweet.'>");
			info.Append(AuthInputs);
			info.Append("<input name='id' desc='The numerical ID of the desired status to delete.' required='true'/>");
			info.Append("<input name='trim_user' desc='When set to true, each tweet returned in a timeline will include a user object including only the status authors numerical ID.' values='true,false' default='false' />");
			info.Append(CommonInputs);
			info.Append(StatusSchema(""));
			info.Append("</mirorel:info>");

			return info.ToString();
		}
	}
}
