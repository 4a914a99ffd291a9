/*
 * Looks up a single list. Execute stores the context in Connection and wraps failures in
 * ApiException, while Process maps the inputs to query parameters, sends one GET and loads the
 * body from the /json root through RunJsonQuery, without paging.
 */
using System;

namespace Twitter.Connector
{
	class ListShowHandler : TwitterConnectorBase, ICommand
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

			string endpoint = "https://api.twitter.com/1.1/lists/show.json";
			ItemBag channel = new ItemBag();

			// Each identifier is sent only when non-empty, and the code enforces no particular
			// combination. id becomes list_id and owner_user_id becomes owner_id, while slug and
			// owner_screen_name keep their names.
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("id")))
				channel.Add("list_id", Connection.GetInput("id"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("slug")))
				channel.Add("slug", Connection.GetInput("slug"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("owner_user_id")))
				channel.Add("owner_id", Connection.GetInput("owner_user_id"));
			if (!StringHelper.IsNullOrEmpty(Connection.GetInput("owner_screen_name")))
				channel.Add("owner_screen_name", Connection.GetInput("owner_screen_name"));
			
			RequestInfo channelSettings = new RequestInfo(output);
			RequestBuilder con = new RequestBuilder(channelSettings);

			string value = this.ExecuteRequest(con, channelSettings, output, "GET", endpoint, channel, null);
			// RunJsonQuery receives the body together with whatever con.GetResponse returns after
			// the request.
			RunJsonQuery(value, "/json", con.GetResponse());

		}



		/// <summary>
		/// Builds the metadata text. The list fields come from ListSchema with no prefix, and the
		/// owner's user fields are named with the owner_ prefix.
		/// </summary>
		public string Describe()
		{
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info " +
				"desc='Retrieves a list specified by the list id or slug/full_name.'>");
			info.Append(AuthInputs);
			info.Append("<input name='id' desc='The ID of the list.' />");
			info.Append("<input name='slug' desc='An alternative to the id when specifying a list. " +
					"If using the slug, either the owner_id or owner_screen_name must also be input.' />");
			info.Append("<input name='owner_user_id' desc='An alternative to the id when specifying a list. Must be used with a slug.' />");
			info.Append("<input name='owner_screen_name' desc='An alternative to the id when specifying a list. Must be used with a slug.' />");
			info.Append(CommonInputs);
			info.Append(ListSchema(""));
			info.Append(UserSchema("owner_"));
			info.Append("</mirorel:info>");
			return info.ToString();
		}
	}
}
