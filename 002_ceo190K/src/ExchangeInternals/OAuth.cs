/*
 * Talks to an OAuth token service for a connection. OAuthClientCredentials copies the client id,
 * secret and callback URL into an operation's outputs. OAuthAuthorizationUrlOperation turns those
 * values into the URL the user is sent to. OAuthAccessTokenOperation posts a form-encoded grant to
 * the token URL and publishes the tokens from the JSON answer. Both operations use the same
 * Append, so the query string and the POST body are encoded the same way and both skip empty
 * values.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web.Script.Serialization;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>The OAuth errors: E builds a coded error, D formats a message.</summary>
	internal static class OAuthErrors {
		internal static OperationException Create(string code, string message, params object[] args) {
			return new OperationException(code, Format(message, args));
		}
		internal static string Format(string message, params object[] args) {
			// With no arguments the message is returned untouched, so text holding braces, such as
			// a raw server response, never goes through string.Format and cannot raise a
			// FormatException.
			return args == null || args.Length == 0 ? message : string.Format(System.Globalization.CultureInfo.InvariantCulture, message, args);
		}
	}

	/// <summary>The OAuth client credentials of a connection.</summary>
	internal static class OAuthClientCredentials {
		/// <summary>
		/// Puts client_id and client_secret into the outputs: the connection's OAuthClientId and
		/// OAuthClientSecret, else the given defaults; a default callback URL fills an empty one.
		/// </summary>
		internal static void z(IDataConnection connection, OperationItem outputs, string defaultClientId, string defaultClientSecret, string defaultCallbackUrl) {
			// The connection's own setting wins, and the default fills in only when that setting
			// is empty; a null default becomes an empty string.
			outputs.ReplaceAttribute("client_id", AL.DefaultIfEmpty(connection.GetConnectionProperty("OAuthClientId"), defaultClientId ?? ""));
			outputs.ReplaceAttribute("client_secret", AL.DefaultIfEmpty(connection.GetConnectionProperty("OAuthClientSecret"), defaultClientSecret ?? ""));
			// An existing callback URL is kept; the default is written only when the outputs have
			// none and the default itself is not empty.
			if (AL.IsNullOrEmpty(outputs.GetAttribute("callbackurl")) && !AL.IsNullOrEmpty(defaultCallbackUrl)) {
				outputs.ReplaceAttribute("callbackurl", defaultCallbackUrl);
			}
		}
	}

	/// <summary>
	/// Builds the OAuth authorization URL from its inputs (OAuthAuthorizationUrl, client_id,
	/// callbackurl, oauthparam:* such as scope or resource, State) and publishes it as URL.
	/// </summary>
	internal class OAuthAuthorizationUrlOperation : IOperation {
		public void Run(OperationContext context) {
			OperationItem input = context.Input();
			string url = input.GetAttribute("OAuthAuthorizationUrl");
			if (AL.IsNullOrEmpty(url)) {
				throw OAuthErrors.Create("GetOAuthAuthorizationURL", "The OAuthAuthorizationUrl must be specified.");
			}
			// Pairs go in a fixed order: client_id, redirect_uri, response_type=code, each
			// oauthparam:* attribute, then state.
			StringBuilder query = new StringBuilder();
			Append(query, "client_id", input.GetAttribute("client_id"));
			Append(query, "redirect_uri", input.GetAttribute("callbackurl"));
			Append(query, "response_type", "code");
			foreach (string name in input.NamesMatching("oauthparam:*")) {
				// The prefix is cut off, so the attribute oauthparam:scope becomes the query name
				// scope.
				Append(query, name.Substring("oauthparam:".Length), input.GetAttribute(name));
			}
			Append(query, "state", input.GetAttribute("State"));
			context.SetOutput("URL", url + (url.IndexOf('?') < 0 ? "?" : "&") + query);
			context.Publish();
		}

		internal static void Append(StringBuilder query, string name, string value) {
			// Null or empty values add nothing, so an absent input never produces a bare name=
			// pair.
			if (AL.IsNullOrEmpty(value)) {
				return;
			}
			if (query.Length > 0) {
				query.Append('&');
			}
			// Both name and value are escaped, so a value of a b becomes a%20b, and a & or =
			// inside a value cannot split the pairs.
			query.Append(Uri.EscapeDataString(name)).Append('=').Append(Uri.EscapeDataString(value));
		}

		public string Describe() {
			return "<mirorel:info desc='Builds the OAuth authorization URL.'><output name='URL' desc='The URL to send the user to.' /></mirorel:info>";
		}
	}

	/// <summary>
	/// Gets an OAuth access token: posts the grant (CODE with the verifier, REFRESH, CLIENT or
	/// PASSWORD) to OAuthAccessTokenUrl and publishes OAuthAccessToken, OAuthRefreshToken and
	/// ExpiresIn from the JSON answer.
	/// </summary>
	internal class OAuthAccessTokenOperation : IOperation {
		public void Run(OperationContext context) {
			OperationItem input = context.Input();
			// The grant name is matched upper-cased, so refresh works like REFRESH; an empty name
			// means CODE, and any unknown name also falls to the authorization-code branch.
			string grant = AL.DefaultIfEmpty(input.GetAttribute("granttype"), "CODE").ToUpperInvariant();
			StringBuilder body = new StringBuilder();
			switch (grant) {
				case "REFRESH":
					OAuthAuthorizationUrlOperation.Append(body, "grant_type", "refresh_token");
					// The refresh token falls back to AuthToken when OAuthRefreshToken is empty.
					OAuthAuthorizationUrlOperation.Append(body, "refresh_token", AL.DefaultIfEmpty(input.GetAttribute("OAuthRefreshToken"), input.GetAttribute("AuthToken")));
					break;
				case "CLIENT":
					OAuthAuthorizationUrlOperation.Append(body, "grant_type", "client_credentials");
					break;
				case "PASSWORD":
					OAuthAuthorizationUrlOperation.Append(body, "grant_type", "password");
					OAuthAuthorizationUrlOperation.Append(body, "username", input.GetAttribute("user"));
					OAuthAuthorizationUrlOperation.Append(body, "password", input.GetAttribute("password"));
					break;
				default:
					OAuthAuthorizationUrlOperation.Append(body, "grant_type", "authorization_code");
					OAuthAuthorizationUrlOperation.Append(body, "code", input.GetAttribute("verifier"));
					OAuthAuthorizationUrlOperation.Append(body, "redirect_uri", input.GetAttribute("callbackurl"));
					break;
			}
			OAuthAuthorizationUrlOperation.Append(body, "client_id", input.GetAttribute("client_id"));
			OAuthAuthorizationUrlOperation.Append(body, "client_secret", input.GetAttribute("client_secret"));
			foreach (string name in input.NamesMatching("oauthparam:*")) {
				OAuthAuthorizationUrlOperation.Append(body, name.Substring("oauthparam:".Length), input.GetAttribute(name));
			}

			HttpRequestSettings settings = new HttpRequestSettings(input);
			settings.SetUrl(input.GetAttribute("OAuthAccessTokenUrl"));
			settings.SetContentType("application/x-www-form-urlencoded");
			settings.SetAccept("application/json");
			HttpExchange request = new HttpExchange(settings);
			request.SetBody(body.ToString());
			string response;
			try {
				// Release runs in finally, so the exchange is released whether the request
				// succeeds or throws.
				response = new HttpRequestRunner().m(request);
			}
			finally {
				request.Release();
			}
			Dictionary<string, object> token = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(response);
			object value;
			// A reply without access_token is an error; its error_description is reported when
			// present, otherwise the whole response text.
			if (token == null || !token.TryGetValue("access_token", out value)) {
				object error;
				string message = token != null && token.TryGetValue("error_description", out error) ? Convert.ToString(error) : response;
				throw OAuthErrors.Create("GetOAuthAccessToken", message);
			}
			context.SetOutput("OAuthAccessToken", Convert.ToString(value));
			// The refresh token and expiry are set only when the reply has them; numbers are
			// turned into text by Convert.ToString.
			if (token.TryGetValue("refresh_token", out value)) {
				context.SetOutput("OAuthRefreshToken", Convert.ToString(value));
			}
			if (token.TryGetValue("expires_in", out value)) {
				context.SetOutput("ExpiresIn", Convert.ToString(value));
			}
			context.Publish();
		}

		public string Describe() {
			return "<mirorel:info desc='Gets an OAuth access token.'><output name='OAuthAccessToken' desc='The access token.' /></mirorel:info>";
		}
	}
}
