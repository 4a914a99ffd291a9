/*
 * Produces the authorization dialog URL for Facebook OAuth. Execute builds OAuthSettings from the
 * request context and passes them to BuildAuthorizationUrl, then hands the result to request.Ba
 * under 'url' before calling request.Fl. BuildAuthorizationUrl calls Version and authorizeUrl2 on
 * the settings and adds optional scope and auth_type parameters. It then leaves assembly of the
 * URL to OAuthExchange.s.
 */
namespace FacebookConnector {
	internal class AuthorizationUrlGenerator : IOperation {
		public string GetDescription() { return GetInputDescription(); }
		public string GetInputDescription() {
			var sb = new StringAppender();
			sb.Append("<mirorel:info desc='Generate user authorization url.'>");
			sb.Append("<input name='Scope' desc='The specific permissions request from the user.'/>");
			sb.Append("<input name='Auth_Type' desc='An optional parameter to pass Facebook. Set the value to rerequest to request the same permissions again if the user declined some of them.'/>");
			sb.Append("<input name='client_id' required='true' desc='The client id.'/>");
			sb.Append("<input name='callback_url' desc='The callback URL.'/>");
			sb.Append("<input name='grant_type' values='Code,Implicit' default='Code' desc='Authorization grant type. Only available for OAUTH v2.0.'/>");
			sb.Append("<output name='url' desc='The URL used to be user authorization.'/>");
			sb.Append("</mirorel:info>");
			return sb.ToString();
		}

		public void Execute(ActionContext request) {
			OAuthSettings settings = OAuthSettings.FromContext(request);
			request.Ba("url", BuildAuthorizationUrl(settings, request));
			request.Fl();
		}

		public static string BuildAuthorizationUrl(OAuthSettings settings, ActionContext request) {
			settings.Version("2.0");
			settings.authorizeUrl2("https://www.facebook.com/v2.2/dialog/oauth");
			// Scope and Auth_Type go into settings.Params() only when StringHelper.Df is false for
			// them, and always before OAuthExchange.s runs.
			if (!(StringHelper.Df(request.Bm("Scope"))))
				settings.Params().y("scope", request.Bm("Scope"));
			if (!(StringHelper.Df(request.Bm("Auth_Type"))))
				settings.Params().y("auth_type", request.Bm("Auth_Type"));
			string ti = OAuthExchange.s(settings, request, true);
			return ti;
		}
	}
}
