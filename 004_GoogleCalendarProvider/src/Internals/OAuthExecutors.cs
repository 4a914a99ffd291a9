/*
 * Builds the two OAuth 2.0 steps of the connection. One operation makes the authorization server's
 * consent URL from the client id and the request inputs. The other posts a form to the token
 * endpoint and turns the JSON reply into a row. Both read their settings from the context's input
 * record, write one row into context.getTableRow() and hand it on with next(). The token operation
 * is its own HTTP callback: body pieces gather in a buffer while executeRequest runs, and that
 * text is decoded only after the transfer closes.
 */
using System;
using System.Text;

namespace GoogleCalendarProvider {
	/// <summary>
	/// GetOAuthAccessToken and RefreshOAuthAccessToken: exchanges the verifier code (grant_type
	/// CODE) or the refresh token (grant_type REFRESH) for an access token at the authorization
	/// server's token endpoint, with the OAuthClientId and OAuthClientSecret settings, and hands on
	/// one row with authtoken, refresh_token and expires_in.
	/// </summary>
	internal class GetOAuthAccessTokenOperation : Document, IRequestCallback {
		internal const string TokenUrl = "https://accounts.google.com/o/oauth2/token";
		private readonly OptionSet response = new OptionSet();

		public string GetRootElement() { return ""; }

		public void Execute(HttpClientHelper context) {
			HttpHeaderSet settings = context.getUri();
			StringBuilder form = new StringBuilder();
			// The grant type is compared without regard to case; any other value, including none,
			// takes the authorization-code path.
			if (ConnectionStringUtil.EqualsIgnoreCase(settings.getValue("grant_type"), "REFRESH")) {
				Add(form, "refresh_token", Required(settings, "refreshToken", "OAuthRefreshToken"));
				Add(form, "grant_type", "refresh_token");
			} else {
				Add(form, "code", Required(settings, "code", "OAuthVerifier"));
				Add(form, "redirect_uri", settings.getValue("redirect_uri") ?? "urn:ietf:wg:oauth:2.0:oob");
				Add(form, "grant_type", "authorization_code");
			}
			Add(form, "client_id", Required(settings, "OAuthClientId", "OAuthClientId"));
			Add(form, "client_secret", Required(settings, "OAuthClientSecret", "OAuthClientSecret"));

			// A copy is used so that setting url and contenttype here leaves the context's input
			// unchanged, while the connection's other settings still reach the request.
			HttpHeaderSet request = settings.copy();
			request.setValue("url", TokenUrl);
			request.setValue("contenttype", "application/x-www-form-urlencoded");
			HttpTransfer http = new HttpTransfer(new RequestConfig(request));
			http.setContents(form.ToString());
			http.setCallback(this);
			// The transfer is closed in finally, so it is released even when executeRequest
			// throws.
			try {
				http.executeRequest("POST");
			} finally {
				http.close();
			}
			JsonRowDecoder decoder = new JsonRowDecoder(context);
			decoder.decodeText(response.getText(), "/json");
			// An empty decode throws here, so the get(0) below always has a row.
			if (decoder.getDecodedRows().size() == 0)
				throw new KeywordException("OAuthException", "The token response could not be read.");
			HttpHeaderSet token = decoder.getDecodedRows().get(0);
			HttpHeaderSet row = context.getTableRow();
			row.setValue("authtoken", token.getValue("access_token"));
			// refresh_token and expires_in are set only when the reply carries them, so a reply
			// without a new refresh token leaves that column unset.
			if (token.getValue("refresh_token") != null) row.setValue("refresh_token", token.getValue("refresh_token"));
			if (token.getValue("expires_in") != null) row.setValue("expires_in", token.getValue("expires_in"));
			context.next();
		}

		/// <summary>
		/// An empty value counts as missing too; for example, a missing code throws "The
		/// OAuthVerifier must be specified."
		/// </summary>
		private static string Required(HttpHeaderSet settings, string name, string setting) {
			string value = settings.getValue(name);
			if (ConnectionStringUtil.IsNullOrEmpty(value))
				throw new KeywordException("OAuthException", "The " + setting + " must be specified.");
			return value;
		}

		/// <summary>
		/// Used for both the form body and the query string: a null value is skipped, pairs are
		/// joined with '&amp;', and only the value is escaped, so Add on an empty builder with
		/// scope and "a b" gives "scope=a%20b".
		/// </summary>
		internal static void Add(StringBuilder form, string name, string value) {
			if (value == null) return;
			if (form.Length > 0) form.Append('&');
			form.Append(name).Append('=').Append(Uri.EscapeDataString(value));
		}

		public void header(string name, string data) { }
		/// <summary>
		/// Each body piece is appended in arrival order; the code argument is not looked at.
		/// </summary>
		public void body(int code, long length, int bufferSize, byte[] buffer) { response.append(buffer); }
	}

	/// <summary>
	/// GetOAuthAuthorizationURL: the authorization server's URL at which the user grants access,
	/// made from the OAuthClientId setting and the scope, callback URL, approval prompt, access
	/// type and state inputs; hands on one row with url.
	/// </summary>
	internal class GetOAuthAuthorizationUrlOperation : Document {
		internal const string AuthorizationUrl = "https://accounts.google.com/o/oauth2/auth";

		public string GetRootElement() { return ""; }

		public void Execute(HttpClientHelper context) {
			HttpHeaderSet settings = context.getUri();
			string clientId = settings.getValue("OAuthClientId");
			if (ConnectionStringUtil.IsNullOrEmpty(clientId))
				throw new KeywordException("OAuthException", "The OAuthClientId must be specified.");
			StringBuilder query = new StringBuilder();
			GetOAuthAccessTokenOperation.Add(query, "scope", settings.getValue("scope") ?? "https://www.googleapis.com/auth/calendar");
			GetOAuthAccessTokenOperation.Add(query, "redirect_uri", settings.getValue("redirect_uri") ?? "urn:ietf:wg:oauth:2.0:oob");
			// The response_type, access_type and approval_prompt inputs go through mJ, with
			// upper-case defaults when they are not given.
			GetOAuthAccessTokenOperation.Add(query, "response_type", ConnectionStringUtil.mJ(settings.getValue("response_type") ?? "CODE"));
			GetOAuthAccessTokenOperation.Add(query, "client_id", clientId);
			GetOAuthAccessTokenOperation.Add(query, "access_type", ConnectionStringUtil.mJ(settings.getValue("access_type") ?? "OFFLINE"));
			GetOAuthAccessTokenOperation.Add(query, "approval_prompt", ConnectionStringUtil.mJ(settings.getValue("approval_prompt") ?? "AUTO"));
			// When no State input is given, Add skips it, so the URL has no state pair.
			GetOAuthAccessTokenOperation.Add(query, "state", settings.getValue("State"));
			// The query built above has no leading '?', so it is added between the endpoint and
			// the pairs.
			context.getTableRow().setValue("url", AuthorizationUrl + "?" + query);
			context.next();
		}
	}
}
