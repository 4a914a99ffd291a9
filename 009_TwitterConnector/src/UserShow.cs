/*
 * Fetches extended details of one user. Execute stores the context and calls Show, which needs a
 * user_id or a screen_name. Show sends a GET with whichever of them are present and passes the
 * single JSON response to RunJsonQuery at the builder's result path. Describe returns the
 * operation's inputs and user schema as markup.
 */
using System;

namespace Twitter.Connector
{
	internal class UserShow : TwitterConnectorBase, ICommand
	{
		public void Execute(IOperationContext context)
		{
			Connection = context;
			try
			{
				Show(Connection.GetExecutionContext());
			}
			catch (Exception ex)
			{
				// Every failure inside Show, including the validation exception, leaves as an
				// ApiException carrying the text from StringHelper.GetMessage.
				throw new ApiException(StringHelper.GetMessage(ex));
			}
		}

		private void Show(ExecutionContext2 info)
		{
			ConfigureAuthentication();
			string url = "https://api.twitter.com/1.1/users/show.json";
			string userId = Connection.GetInput("user_id");
			string screenName = Connection.GetInput("screen_name");
			// One identifier is enough. When both are given, both are added to the request.
			if (StringHelper.IsEmpty(userId) && StringHelper.IsEmpty(screenName))
			{
				throw ErrorMessages.CreateException("User Show", "The user_id or screen_name must be specified.", new object[0]);
			}
			ItemBag parameters = new ItemBag();
			if (!StringHelper.IsEmpty(Connection.GetInput("user_id")))
			{
				parameters.Add("user_id", Connection.GetInput("user_id"));
			}
			if (!StringHelper.IsEmpty(Connection.GetInput("screen_name")))
			{
				parameters.Add("screen_name", Connection.GetInput("screen_name"));
			}
			// A new RequestInfo and RequestBuilder are made for each call. The builder also
			// supplies the result path used to query the response.
			RequestInfo request = new RequestInfo(info);
			RequestBuilder builder = new RequestBuilder(request);
			string source = ExecuteRequest(builder, request, info, "GET", url, parameters, null);
			RunJsonQuery(source, "/json", builder.GetResultPath());
		}

		public string Describe()
		{
			TextBuilder textBuilder = new TextBuilder();
			textBuilder.AppendLine("<mirorel:info desc='Shows extended information of the specified screen name or id.'>");
			textBuilder.AppendLine(AuthInputs);
			textBuilder.AppendLine("<input name='user_id' desc='The ID of the user to return results for. Helpful for distinguishing when a valid user ID is also a valid screen name.' />");
			textBuilder.AppendLine("<input name='screen_name' desc='The screen name of the user to return results for. Helpful for distinguishing when a valid screen name is also a user ID.' />");
			textBuilder.AppendLine(CommonInputs);
			textBuilder.AppendLine(UserSchema(""));
			textBuilder.AppendLine("</mirorel:info>");
			return textBuilder.ToString();
		}
	}
}
