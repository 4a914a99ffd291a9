using System;
using System.Text;
using System.Web.Script.Serialization;
using System.Collections.Generic;

namespace FacebookConnector
{
	/// <summary>
	/// The settings of an OAuth 2.0 authorization (OAuthConnector, AuthorizationUrl): the client id
	/// and secret, the callback, the authorization and token URLs, the extra parameters (rc) and,
	/// after the exchange, the response (rk) and the access token (rr).
	/// </summary>
	internal sealed class OAuthRequest
	{
		private readonly NameValueTable parameters = new NameValueTable();
		internal string ClientId, ClientSecret, Callback, AuthorizationUrl, TokenUrl, Version, SuccessMessage, FailureMessage, Response, AccessToken;

		public static OAuthRequest yx(IRequestContext context)
		{
			OAuthRequest request = new OAuthRequest();
			request.ClientId = context.GetInput("client_id");
			request.ClientSecret = context.GetInput("client_secret");
			request.Callback = context.GetInput("callback_url");
			return request;
		}

		public void V(string version) { Version = version; }
		public void F(string url) { TokenUrl = url; }
		public void l(string url) { AuthorizationUrl = url; }
		public void Fu(string message) { SuccessMessage = message; }
		public void Fn(string message) { FailureMessage = message; }
		public void C(string callback) { Callback = callback; }
		public NameValueTable rc() { return parameters; }
		public string rk() { return Response; }
		public string rr() { return AccessToken; }
		public string S() { return ClientId; }
		public string H() { return ClientSecret; }
		public string rn() { return Callback; }
	}

	/// <summary>
	/// The OAuth 2.0 code flow: A writes the authorization URL the user opens; u exchanges the code
	/// the callback got (input verifier) for the access token at the token URL.
	/// </summary>
	internal static class AuthFlow
	{
		public static string A(OAuthRequest request, IRequestContext context, bool withClient)
		{
			StringBuilder url = new StringBuilder(request.AuthorizationUrl);
			url.Append(request.AuthorizationUrl.IndexOf('?') < 0 ? '?' : '&');
			url.Append("client_id=").Append(Uri.EscapeDataString(request.ClientId ?? ""));
			url.Append("&redirect_uri=").Append(Uri.EscapeDataString(request.Callback ?? ""));
			url.Append("&response_type=code");
			foreach (KeyValuePair<string, object> pair in request.rc())
			{
				url.Append('&').Append(Uri.EscapeDataString(pair.Key)).Append('=').Append(Uri.EscapeDataString(Convert.ToString(pair.Value)));
			}
			return url.ToString();
		}

		/// <summary>mode 0 exchanges the verifier given; mode 1 would wait for the browser's callback, which needs a browser on this machine.</summary>
		public static void u(OAuthRequest request, IRequestContext context, bool output, int mode)
		{
			string code = context.GetInput("verifier") ?? context.GetInput("code");
			if (Strings.IsNullOrEmpty(code))
			{
				throw new ConnectorException("OAuthException", mode == 1
					? "The authorization needs the user to sign in with a browser; open the authorization URL (GetUserAuthorizationURL) and pass the code it returns as Verifier."
					: "The Verifier input is required to get an access token.");
			}
			HttpRequest http = new HttpRequest(context.iK());
			http.Pn("application/x-www-form-urlencoded");
			http.GT(request.TokenUrl);
			HttpRequestWrapper wrapper = new HttpRequestWrapper(http);
			wrapper.A("code=" + Uri.EscapeDataString(code) + "&client_id=" + Uri.EscapeDataString(request.ClientId ?? "") + "&client_secret=" + Uri.EscapeDataString(request.ClientSecret ?? "") + "&redirect_uri=" + Uri.EscapeDataString(request.Callback ?? "") + "&grant_type=authorization_code");
			request.Response = new FormEncoder().c(wrapper);
			Dictionary<string, object> json = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(request.Response);
			object token;
			if (json == null || !json.TryGetValue("access_token", out token))
			{
				throw new ConnectorException("OAuthException", request.FailureMessage + " " + request.Response);
			}
			request.AccessToken = Convert.ToString(token);
			foreach (KeyValuePair<string, object> pair in json)
			{
				request.rc().O(pair.Key == "expires_in" ? "expires" : pair.Key, Convert.ToString(pair.Value, System.Globalization.CultureInfo.InvariantCulture));
			}
			if (output)
			{
				context.SetOutput("OAuthAccessToken", request.AccessToken);
			}
		}
	}

	/// <summary>The error of a failed request as text (e): the message under the error paths of the response, or the exception's.</summary>
	internal static class ErrorFormatter
	{
		public static string e(string response, string format, string root, string message, string messagePaths, string codePaths, object extra)
		{
			if (!Strings.IsNullOrEmpty(response))
			{
				try
				{
					Dictionary<string, object> json = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(response);
					object error;
					if (json != null && json.TryGetValue("error", out error) && error is Dictionary<string, object>)
					{
						object text;
						if (((Dictionary<string, object>)error).TryGetValue("message", out text))
						{
							return Convert.ToString(text);
						}
					}
				}
				catch (Exception)
				{
				}
			}
			return message;
		}
	}
}

namespace FacebookConnector
{
	internal static partial class Strings
	{
		/// <summary>The values joined by commas (Lv).</summary>
		public static string Lv(string[] values)
		{
			return values == null ? null : string.Join(",", values);
		}
	}
}
