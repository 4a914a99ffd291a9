/*
 * Builds an OAuth authorization URL from the arguments and emits it as the url output. The
 * optional scope and grant_type inputs are added as the scope and response_type parameters before
 * the URL is built.
 */
namespace ODataProvider
{
	internal class OAuthAuthorizeUrlActivity : ConnectionCommandBase
	{
		public string GetDescription()
		{
			string info = "";
			return info;
		}

		public void Execute(CommandArguments rsbevent)
		{
			OAuthContext context = OAuthAuthorizeAction.BuildAuthorization(rsbevent);
			string url;

			if (!StringHelper.isEmpty(rsbevent.get("scope")))
			{
				context.GetParameters().put("scope", rsbevent.get("scope"));
			}
			if (!StringHelper.isEmpty(rsbevent.get("grant_type")))
			{
				context.GetParameters().put("response_type", rsbevent.get("grant_type"));
			}

			url = OAuthFlow.BuildRequestUrl(context, rsbevent, true);
			rsbevent.put("url", url);
			rsbevent.cloneandexpire();
		}
	}
}
