/*
 * Stops following a user. Execute stores the context and calls Unfollow, which needs a user_id or
 * a screen_name. Unfollow sends them in a POST and queries the JSON response at the builder's
 * result path. Errors from any step are rethrown as ApiException.
 */
using System;

namespace Twitter.Connector
{
	internal class UserUnfollow : TwitterConnectorBase, ICommand
	{
		public void Execute(IOperationContext context)
		{
			Connection = context;
			try
			{
				Unfollow(Connection.GetExecutionContext());
			}
			catch (Exception ex)
			{
				throw new ApiException(StringHelper.GetMessage(ex));
			}
		}

		private void Unfollow(ExecutionContext2 info)
		{
			ConfigureAuthentication();
			// Inputs are read once into locals and reused for both the check and the parameters.
			string userId = Connection.GetInput("user_id");
			string screenName = Connection.GetInput("screen_name");
			string url = "https://api.twitter.com/1.1/friendships/destroy.json";
			if (StringHelper.IsEmpty(userId) && StringHelper.IsEmpty(screenName))
			{
				throw ErrorMessages.CreateException("User Unfollow", "The user_id or screen_name must be specified.", new object[0]);
			}
			ItemBag parameters = new ItemBag();
			if (!StringHelper.IsEmpty(userId))
			{
				parameters.Add("user_id", userId);
			}
			if (!StringHelper.IsEmpty(screenName))
			{
				parameters.Add("screen_name", screenName);
			}
			RequestInfo request = new RequestInfo(info);
			RequestBuilder builder = new RequestBuilder(request);
			// Uses POST, unlike the show and search operations, because per Describe this request
			// changes who the account follows.
			string source = ExecuteRequest(builder, request, info, "POST", url, parameters, null);
			RunJsonQuery(source, "/json", builder.GetResultPath());
		}

		public string Describe()
		{
			TextBuilder textBuilder = new TextBuilder();
			textBuilder.AppendLine("<mirorel:info desc='Stop following the specified screen name or id.'>");
			textBuilder.AppendLine(AuthInputs);
			textBuilder.AppendLine("<input name='user_id' desc='The ID of the user to return results for. Helpful for distinguishing when a valid user ID is also a valid screen name.' />");
			textBuilder.AppendLine("<input name='screen_name' desc='The screen name of the user to return results for. Helpful for distinguishing when a valid screen name is also a user ID.' />");
			textBuilder.AppendLine(CommonInputs);
			// Reuses the user schema, so the response is described as a user record.
			textBuilder.AppendLine(UserSchema(""));
			textBuilder.AppendLine("</mirorel:info>");
			return textBuilder.ToString();
		}
	}
}
