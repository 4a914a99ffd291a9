/*
 * Drives OAuth 1.0 and 2.0 token acquisition through OAuthClient. Results are kept on an
 * OAuthContext and, unless metadataMode is set, are also written into CommandArguments values.
 * DispatchTokenRequest chooses between the password grant, the interactive browser path and a
 * direct exchange. The interactive path starts a local callback listener, fixes the callback URL,
 * calls BuildRequestUrl in metadata mode, opens a browser, polls the listener and then calls
 * ExchangeAccessToken. For OAuth 1.0 the order matters: BuildRequestUrl stores the request token
 * and secret on the context, and ExchangeAccessToken reads them back.
 */
using System;
using System.Net;
using System.Diagnostics;
using System.IO;
using System.Collections;
using System.Windows.Forms;
using System.Net.Security;

namespace ODataProvider {
	/// <summary>
	/// Every method is static and builds its own OAuthClient, so no client state is shared between
	/// calls. Data passes between methods only through the OAuthContext and the handler values.
	/// </summary>
	internal class OAuthFlow {

		/* Builds the authorization URL. For OAuth 1.0 a request token is obtained first. */
		public static string BuildRequestUrl(OAuthContext auth, CommandArguments handler, bool metadataMode) {
			// For OAuth 1.0 this makes a network call for a request token before the URL is built.
			// For 2.0 it only prepares parameters, and the URL comes from BuildAuthorizationUrl in
			// both cases.
			OAuthClient oauthManager = new OAuthClient(handler);
			bool compatibilityModePhase2 = false;
			// An empty version becomes "1.0". A version other than "1.0" or "2.0" skips both
			// branches below and goes straight to building the URL.
			string ver = StringHelper.IfEmpty(auth.GetVersion(), "1.0");
			oauthManager.OAuthVersion(ver);

			// A non-empty pending state is sent as the callback in place of the configured
			// callback URL.
			if (!StringHelper.IsNullOrEmpty(auth.GetPendingState()))
				oauthManager.CallbackUrl(auth.GetPendingState());
			else
				oauthManager.CallbackUrl(auth.GetCallbackUrl());

			oauthManager.ClientId(auth.GetClientId());
			oauthManager.ClientSecret(auth.GetClientSecret());
			oauthManager.SetPendingHeader(auth.GetOtherOptions());
			oauthManager.SetLogFile(auth.GetLogFile());
			oauthManager.SetVerbosity(auth.GetVerbosity());
			// The same four context-to-client mappings are repeated in ExchangeAccessToken just
			// before its token request. A missing nonce is passed as an empty string rather than
			// null.
			oauthManager.PendingSignatureName(auth.GetClientCertificate());
			oauthManager.PendingSignatureValue(!StringHelper.IsNullOrEmpty(auth.GetNonce()) ? auth.GetNonce() : "");
			oauthManager.PendingSignatureKey(auth.GetStateValue());
			oauthManager.SignedParameterNames(auth.GetSessionId());
			// Copies the firewall, proxy, SSL certificate and recording settings, so the request
			// token call goes through the same network path as later calls.
			OAuthFlow.ApplyConnectionSettings(oauthManager, auth);

			if (ver.Equals("1.0")) {
				oauthManager.SignatureMethod(auth.GetSignMethodCode());

				OAuthFlow.ApplyParameters(auth, oauthManager);
				
				try {
					// Set to true before the request and back to false only after it returns. If
					// RequestRequestToken throws, the flag stays true, and the finally block uses
					// it to mark the handler status as ERROR.
					compatibilityModePhase2 = true;
					oauthManager.RequestRequestToken(auth.GetRequestTokenUrl());
					compatibilityModePhase2 = false;
					
					/* Set token global in Handler */
					if(!metadataMode && handler != null) {
						// Only interactive (non-metadata) runs publish the request token to the
						// handler. The context copy below is always stored, because
						// ExchangeAccessToken reads it back for the 1.0 exchange.
						handler.SetValue("token", oauthManager.AccessToken());
						handler.SetValue("token_secret", oauthManager.TokenSecret());
					}

					auth.SetToken(oauthManager.AccessToken());
					auth.SetTokenSecret(oauthManager.TokenSecret());
				} finally {
					// Runs even when the request failed, so the raw last response and request body
					// are kept on the context for diagnosis. The exception still propagates after
					// this block.
					auth.SetAuthorizationHeader(oauthManager.LastResponse());
					auth.SetDescription(oauthManager.LastRequestBody());

					if (handler != null) {
						// Copies every response parameter except oauth_token and
						// oauth_token_secret, compared case-insensitively, under a "param:"
						// prefix. In metadata mode the parameters go into a fresh store that
						// replaces the context's parameters. Otherwise they become handler values.
						NameValueStore optional_params = new NameValueStore();
						for (int i = 0; i < oauthManager.GetParameterCount(); i++) {
							string temp = oauthManager.GetParameterName(i).ToLower();
							if (!temp.Equals("oauth_token") && !temp.Equals("oauth_token_secret"))
								if(!metadataMode) {
									handler.SetValue("param:" + oauthManager.GetParameterName(i), oauthManager.GetParameterValue(i));
								} else {
									optional_params.Set("param:" + oauthManager.GetParameterName(i), oauthManager.GetParameterValue(i));
								}
						}
						if(metadataMode) {
							auth.SetParameters(optional_params);
						} else {
							// True here only when RequestRequestToken threw. In that case the
							// status is set to ERROR before the exception leaves the method.
							if(compatibilityModePhase2)
								handler.SetStatus("ERROR", "");
						}
					}
				}
			} else if (ver.Equals("2.0")) {
				// The 2.0 branch makes no network call. An unset grant type is sent as an empty
				// string.
				oauthManager.SetGrantType(StringHelper.IfEmpty(auth.GetGrantType(), ""));
				OAuthFlow.ApplyParameters(auth, oauthManager);
			}

			/* Set URL global in Handler */
			string url = oauthManager.BuildAuthorizationUrl(auth.GetAuthorizeUrl(), auth.GetResponseParameters());
			// The URL is published and the handler flushed only outside metadata mode.
			// WaitForBrowserAuthorization calls this in metadata mode and only uses the return
			// value.
			if(!metadataMode && handler!=null) {
				handler.SetValue("url", url);
				handler.Flush();
			}

			return url;
		}

		public static void ExchangeAccessToken(OAuthContext auth, CommandArguments handler, bool metadataMode) {
			// Exchanges the verifier, refresh token or assertion for an access token. The results
			// are stored on the context, and outside metadata mode they are also written to the
			// handler and flushed.
			OAuthClient oauthManager = new OAuthClient(handler);
			bool compatibilityModePhase2 = false;
			string ver = StringHelper.IfEmpty(auth.GetVersion(), "1.0");
			oauthManager.OAuthVersion(ver);

			/* this code is a little weird. when signing, we want the host used to be the redirect_url
			 * rather than the base_string_url.
			 */
			oauthManager.CallbackUrl(auth.GetCallbackUrl());
			oauthManager.ClientId(auth.GetClientId());
			oauthManager.ClientSecret(auth.GetClientSecret());
			// Whether client credentials go in a header is taken from auth.IsTokenValid().
			oauthManager.SetCredentialsInHeader(auth.IsTokenValid());
			oauthManager.SetAssertionName(auth.GetAssertionType());
			oauthManager.SetPendingHeader(auth.GetOtherOptions());
			oauthManager.SetLogFile(auth.GetLogFile());
			oauthManager.SetVerbosity(auth.GetVerbosity());
			oauthManager.SetHideRequestFromLog(auth.GetHideRequestFromLogFile());
			OAuthFlow.ApplyConnectionSettings(oauthManager,auth);

			// For 1.0 the request token and secret stored earlier by BuildRequestUrl are loaded
			// back into the client, so that call has to come first.
			if (ver.Equals("1.0")) {
				oauthManager.AccessToken(auth.GetToken());
				oauthManager.TokenSecret(auth.GetTokenSecret());
				oauthManager.SignatureMethod(auth.GetSignMethodCode());
			} else if (ver.Equals("2.0")) {
				string toSign = null;
				oauthManager.UseJwtGrant(auth.GetUseJwt());

				// With JWT enabled, the assertion built by JwtBuilder from the context is sent and
				// no grant type is set. Otherwise the grant type is used, defaulting to empty.
				if (auth.GetUseJwt()) {
					toSign = JwtBuilder.Create(auth);
					oauthManager.AssertionValue(toSign);
				} else {
					oauthManager.SetGrantType(StringHelper.IfEmpty(auth.GetGrantType(), ""));
				}
			}

			// The context's extra parameters are applied for every version, after the
			// version-specific setup.
			OAuthFlow.ApplyParameters(auth, oauthManager);

			// A custom post body is sent only when non-empty, and it is always labelled as
			// form-urlencoded.
			string body = auth.GetPostData();
			if (!StringHelper.IsNullOrEmpty(body)) {
				oauthManager.SetPostBody(body);
				oauthManager.SetContentType("application/x-www-form-urlencoded");
			}

			// We need the postData set in both cases.
			try {
				// Same failure marker as in BuildRequestUrl: it stays true if RequestAccessToken
				// throws, and the finally block then sets the ERROR status.
				compatibilityModePhase2 = true;
				// The three flag values are matched against the whole options string, while
				// "notIncludeCredentials" is matched as a substring. So "useBasicAuthToGetToken"
				// turns basic auth on. "notIncludeCredentials,shouldEncryptSecret" only clears
				// addCredentialsToData, because no exact match succeeds. "sendAuthViaPostData"
				// leaves basic auth off, which is already the default.
				string encMethod = auth.GetOtherOptions();
				bool shouldEncryptSecret = false;
				bool useBasicAuthToGetToken = false;
				bool addCredentialsToData = true;

				// Initialize the credential handling flags from the other options.
				// This is to ensure backwards compatibility.
				if (!StringHelper.IsNullOrEmpty(encMethod)) {
					if (encMethod.Equals("shouldEncryptSecret"))
						shouldEncryptSecret = true;
					if (encMethod.Equals("useBasicAuthToGetToken"))
						useBasicAuthToGetToken = true;
					if (encMethod.Equals("sendAuthViaPostData"))
						useBasicAuthToGetToken = false;
					if(StringHelper.Contains(encMethod,"notIncludeCredentials"))
						addCredentialsToData = false;
				}

				oauthManager.PendingSignatureName(auth.GetClientCertificate());
				oauthManager.PendingSignatureValue(!StringHelper.IsNullOrEmpty(auth.GetNonce()) ? auth.GetNonce() : "");
				oauthManager.PendingSignatureKey(auth.GetStateValue());
				oauthManager.SignedParameterNames(auth.GetSessionId());
				// A single call sends the verifier, refresh token, credential flags, custom
				// headers and both parameter sets. The client's parameters afterwards hold the
				// response fields read in the finally block.
				oauthManager.RequestAccessToken(auth.GetAccessTokenUrl(), auth.GetVerifier(), auth.GetRefreshToken(),
						shouldEncryptSecret, useBasicAuthToGetToken, addCredentialsToData, auth.GetCustomHeaders(),
						auth.GetParameters(), auth.GetExtraParameters());
				compatibilityModePhase2 = false;

				// The new token replaces the one on the context. For 1.0 this swaps the request
				// token for the access token.
				auth.SetToken(oauthManager.AccessToken());
				auth.SetTokenSecret(oauthManager.TokenSecret());

				if(!metadataMode && handler != null) {
					handler.SetValue("token", oauthManager.AccessToken());
					handler.SetValue("token_secret", oauthManager.TokenSecret());
				}
			} finally {
				// The last request body is stored through SetLocalRedirect here, whereas
				// BuildRequestUrl stores it through SetDescription.
				auth.SetAuthorizationHeader(oauthManager.LastResponse());
				auth.SetLocalRedirect(oauthManager.LastRequestBody());

				if (handler != null) {
					// Scans the response parameters case-insensitively. expires_in is parsed to an
					// int, with -1 if it is not numeric, and refresh_token updates the context.
					// Both are still copied on, because only oauth_token, oauth_token_secret and
					// access_token are skipped. These updates happen only when a handler is
					// supplied.
					for (int i = 0; i < oauthManager.GetParameterCount(); i++) {
						string temp = oauthManager.GetParameterName(i).ToLower();
						if (temp.Equals("expires_in"))
							auth.SetTokenExpiresIn(StringHelper.ToInt(oauthManager.GetParameterValue(i), -1));
						else if (temp.Equals("refresh_token"))
							auth.SetRefreshToken(oauthManager.GetParameterValue(i));
						if (temp.Equals("oauth_token") || temp.Equals("oauth_token_secret") || temp.Equals("access_token"))
							continue;
						if (!metadataMode) {
							handler.SetValue("param:" + oauthManager.GetParameterName(i), oauthManager.GetParameterValue(i));
						} else {
							// In metadata mode the remaining response fields are added to the
							// context's existing parameters without the "param:" prefix, unlike
							// the handler values.
							auth.GetParameters().Set(oauthManager.GetParameterName(i), oauthManager.GetParameterValue(i));
						}
					}

					// Equivalent to compatibilityModePhase2 && !metadataMode, so ERROR is set only
					// for a failed request outside metadata mode.
					if (!(!compatibilityModePhase2 || metadataMode)) {
						handler.SetStatus("ERROR", "");
					}
				}
			}

			if(!metadataMode && handler!=null)
				handler.Flush();
		}

		public static string BuildSignedUrl(OAuthContext auth,string oAuthURL,string ingoingParameters) {
			// Unlike the other flows, the client is built from the context's settings rather than
			// a handler. It signs an existing request instead of fetching a token.
			OAuthClient oauthManager = new OAuthClient(auth.GetSettings());
			oauthManager.ClientId(auth.GetClientId());
			oauthManager.ClientSecret(auth.GetClientSecret());
			oauthManager.SignatureMethod(auth.GetSignMethodCode());
			oauthManager.CallbackUrl(auth.GetCallbackUrl());
			// The content type is read from the same context field that BuildRequestUrl fills from
			// the last request body.
			oauthManager.SetContentType(auth.GetDescription());
			// The version is passed as stored, with no default of "1.0" as in the token methods.
			oauthManager.OAuthVersion(auth.GetVersion());

			oauthManager.SetPendingHeader(auth.GetOtherOptions());
			oauthManager.SetLogFile(auth.GetLogFile());
			oauthManager.SetVerbosity(auth.GetVerbosity());

			oauthManager.RsaKey(auth.GetCertificateData());
			oauthManager.PendingSignatureName(auth.GetClientCertificate());
			oauthManager.PendingSignatureKey(auth.GetStateValue());
			oauthManager.PendingSignatureValue(oauthManager.PendingSignatureValue());
			oauthManager.SignedParameterNames(oauthManager.SignedParameterNames());
			OAuthFlow.ApplyConnectionSettings(oauthManager,auth);

			// Any failure while setting the post body is rethrown as a ClientException that wraps
			// the original exception.
			try {
				oauthManager.SetPostBody(auth.GetPostData());
			} catch (Exception x) {
				throw new ClientException(x);
			}

			// The access token and secret from the earlier exchange are loaded just before
			// signing.
			oauthManager.AccessToken(auth.GetToken());
			oauthManager.TokenSecret(auth.GetTokenSecret());

			// Returns whatever AppendAuthentication produces for the given URL and parameters.
			String response = oauthManager.AppendAuthentication(oAuthURL, ingoingParameters);
			return response;
		}
        
		public static void DispatchTokenRequest(OAuthContext auth, CommandArguments handler, bool metadataMode, int oauthType) {
			// The password grant is checked first and case-insensitively, so "Password" with
			// oauthType 1 still takes the password path rather than the browser.
			if(auth.GetGrantType().ToLower().Equals("password")) {
				OAuthFlow.RequestPasswordToken(auth, handler, metadataMode);
			} else if(oauthType == 1) {
				// oauthType 1 means interactive authorization. Any other value goes to
				// RefreshAccessToken, which exchanges without opening a browser.
				OAuthFlow.AuthorizeAndExchange(auth, handler, metadataMode);
			} else {
				OAuthFlow.RefreshAccessToken(auth, handler, metadataMode);
			}
		}

		public static void LoadOAuthSettings(BuilderState connection) {
			// Copies connection properties into the lower-case keys used elsewhere, for example
			// OAuthClientId to client_id.
			StringHelper.SetProperty(connection, "token", connection.GetProperty("OAuthAccessToken"));
			StringHelper.SetProperty(connection, "token_secret", connection.GetProperty("OAuthAccessTokenSecret"));
			StringHelper.SetProperty(connection, "authorize_url", connection.GetProperty("OAuthAuthorizationUrl")); // for legacy support.
			StringHelper.SetProperty(connection, "access_token_url", connection.GetProperty("OAuthAccessTokenUrl")); 
			StringHelper.SetProperty(connection, "callback_url", connection.GetProperty("CallbackUrl"));
			StringHelper.SetProperty(connection, "client_id", connection.GetProperty("OAuthClientId"));
			StringHelper.SetProperty(connection, "client_secret", connection.GetProperty("OAuthClientSecret"));
			// grant_type is written from ResponseType and then from GrantType, so the GrantType
			// call is applied last.
			StringHelper.SetProperty(connection, "grant_type", connection.GetProperty("ResponseType"));
			StringHelper.SetProperty(connection, "grant_type", connection.GetProperty("GrantType"));
			StringHelper.SetProperty(connection, "other_options", connection.GetProperty("OtherOptions"));
			StringHelper.SetProperty(connection, "post_data", connection.GetProperty("PostData"));
			StringHelper.SetProperty(connection, "refresh_token", connection.GetProperty("OAuthRefreshToken"));
			StringHelper.SetProperty(connection, "request_token_url", connection.GetProperty("OAuthRequestTokenUrl"));
			StringHelper.SetProperty(connection, "sign_method", connection.GetProperty("SignMethod"));
			StringHelper.SetProperty(connection, "version", connection.GetProperty("OAuthVersion"));

			// Every "OAuthParam:" property is re-keyed by dropping its 11-character prefix, so
			// "OAuthParam:scope" becomes "param:scope".
			string[] policy_params = connection.GetPropertyNames("OAuthParam:*");
			foreach (string temp in policy_params) {
				StringHelper.SetProperty(connection, "param:" + TextHelper.Substring(temp, 11), connection.GetProperty(temp));
			}
		}

		/* Helper method to set basic properties for the Token */
		private static void ApplyConnectionSettings(OAuthClient doToken, OAuthContext source) {
			// Used by the request-token, access-token, signing and password flows, so all of their
			// requests share one firewall, proxy and SSL configuration.
			doToken.SetSetting("SSLCert", source.GetSslCert());
			doToken.SetSetting("firewall_server", source.GetFirewallServer());
			doToken.SetSetting("firewall_type", source.GetFirewallType());
			doToken.SetSetting("firewall_user", source.GetFirewallUser());
			doToken.SetSetting("firewall_password", source.GetFirewallPassword());
			doToken.SetSetting("firewall_port", source.GetFirewallPort());
			doToken.SetSetting("proxy_auto", source.GetProxyAuto());
			doToken.SetSetting("proxy_authscheme", source.GetProxySetting());
			doToken.SetSetting("proxy_ssltype", source.GetProxySslType());
			doToken.SetSetting("proxy_server", source.GetProxyServer());
			doToken.SetSetting("proxy_user", source.GetProxyUser());
			doToken.SetSetting("proxy_password", source.GetProxyPassword());
			doToken.SetSetting("proxy_port", source.GetProxyPort());
			doToken.SetSetting("recordtofile", source.GetRecordToFile());
		}

		/* Retrieve/refresh an access token for OAuth 2.0. */
		private static void RefreshAccessToken(OAuthContext auth, CommandArguments handler, bool metadataMode) {
			// Replaces the context's parameters with the handler values whose names match
			// "param:*" before the exchange.
			auth.SetParameters(StringHelper.FilterByPattern(handler.GetValues(), "param:*"));
			OAuthFlow.ExchangeAccessToken(auth, handler, metadataMode);
		}

		/* Authorizes through the browser when no verifier is set, then exchanges it for a token */
		private static void AuthorizeAndExchange(OAuthContext auth, CommandArguments handler, bool metadataMode) {
			// Defaults to true, so a verifier that is already set skips the browser entirely and
			// goes straight to the exchange.
			bool retrieveNew = true;

			if(StringHelper.IsNullOrEmpty(auth.GetVerifier()))
				retrieveNew = OAuthFlow.WaitForBrowserAuthorization(auth, handler);
			// Parameters captured from the handler replace the context's parameters before any
			// exchange.
			if(retrieveNew) {
				auth.SetParameters(StringHelper.FilterByPattern(handler.GetValues(), "param:*"));
				// No token exchange is made for OAuth 2.0 with the implicit or "unknown" grant
				// type.
				if(!(auth.GetVersion().Equals("2.0") && (auth.GetGrantType().Equals("implicit") || auth.GetGrantType().Equals("unknown")))) {
					OAuthFlow.ExchangeAccessToken(auth, handler, metadataMode);
				}
			} else {
				// Reached when the browser flow reports no result without throwing, for example
				// when the listener stopped without receiving a callback.
				throw OAuthMessages.CreateException("OAuthException", "Failed to retrieve OAuth token information.");
			}
		}

		/* Obtain an authorized Token */
		public static bool WaitForBrowserAuthorization(OAuthContext auth, CommandArguments handler) {
			// Returns the listener's HasResult after polling. Timeouts, bad callback URLs and a
			// listener that is not running raise exceptions instead of returning false.
			bool success = false;
			// selects the branded status pages
			bool isEvdeFenOAuth = StringHelper.ToBool(handler.GetValue("IsEvdeFenOAuth"), false); 

			// setup listener
			OAuthCallbackListener server = new OAuthCallbackListener(auth);

			// A success page supplied through the handler replaces the generated status page,
			// after StringHelper.Normalize is applied to it.
			if(!StringHelper.IsNullOrEmpty(handler.GetValue("OEMOAuthSuccess"))) 
				server.SetSuccessPage(StringHelper.Normalize(handler.GetValue("OEMOAuthSuccess")));
			else 
				server.SetSuccessPage(OAuthFlow.BuildStatusPage(auth.GetSuccessMessage(), isEvdeFenOAuth, "You may now close this window."));			

			// The same override rule applies to the failure page. The generated failure page
			// carries a longer footer that includes markup.
			if(!StringHelper.IsNullOrEmpty(handler.GetValue("OEMOAuthFailure")))
				server.SetFailurePage(StringHelper.Normalize(handler.GetValue("OEMOAuthFailure")));
			else 
				server.SetFailurePage(OAuthFlow.BuildStatusPage(auth.GetFailureMessage(), isEvdeFenOAuth, "Please check your user and connection details and try again.<br>If issues persist, please contact support@vendor.example.<br><br>You may now close this window."));

			// remember the current setting so that it can be restored afterwards
			bool rememberMe = StringHelper.ToBool(server.GetPageContent("UsePlatformSecurityAPI"), true);
			// The setting read above is switched off for the whole flow through GetPageContent
			// with a "name=value" string. The finally block passes the remembered value back the
			// same way.
			try { 
				server.GetPageContent("UsePlatformSecurityAPI=false");
				// Set to true when the callback is the fixed relay address, so the context's
				// callback URL is not overwritten later, because ValidateCallbackState manages it
				// in that case.
				bool setlocal = false;

				String callbackLoc = auth.GetCallbackUrl();
				if (StringHelper.IsNullOrEmpty(callbackLoc)) {
					if (!server.IsRunning()) {
						server.StartListening();
					}

					callbackLoc = "http://127.0.0.1:" + server.GetTimeout() + "/";
				} else {
					// For the fixed relay address, the real local callback is taken from the
					// "state" parameter, validated, and then parsed like any other callback below.
					if (callbackLoc.Equals("https://oauth.vendor.example/oauth/")) {
						setlocal = true;
						callbackLoc = (String) auth.GetParameters().Get("state");
						OAuthFlow.ValidateCallbackState(auth, callbackLoc);
					}
					// An https callback makes the listener use a single thread and the context's
					// SSL certificate.
					if (callbackLoc.StartsWith("https://"))
					{
						server.SetThreadCount(1);
						server.SendEncryptedPayload(auth.GetSslCert());
					}

					int protocolEnds = callbackLoc.IndexOf("://");
					int portStart = callbackLoc.IndexOf(":", (protocolEnds == -1) ? 0 : (protocolEnds + 3));
					int portEnds = callbackLoc.IndexOf("/", (protocolEnds == -1) ? 0 : (protocolEnds + 3));

					// A callback with no "://" is rejected before any prefix or port is used.
					if (protocolEnds == -1) {
						throw OAuthMessages.CreateException("OAuthException", "Invalid CallbackURL '{0}'. Protocol scheme must be specified.", callbackLoc );
					}
					else if (portStart == -1) {
						if (portEnds == -1) {
							server.SetPrefix(TextHelper.Substring(callbackLoc, protocolEnds + 3));
						} else {
							server.SetPrefix(TextHelper.Substring(callbackLoc, protocolEnds + 3, portEnds));
						}
					} else {
						server.SetPrefix(TextHelper.Substring(callbackLoc, protocolEnds + 3, portStart));
					}

					// A port that is not numeric, or is 0, parses to 0 and leaves the listener's
					// own port unchanged. The callback string keeps the port text as written.
					if (portStart != -1) {
						// If we have the port specified in the CallbackUrl property:
						int port = StringHelper.ToInt(TextHelper.Substring(callbackLoc, portStart + 1, (portEnds == -1) ? callbackLoc.Length : portEnds), 0);
						if (port != 0) {
							// set the desired port to listen on
							server.SetTimeout(port);
						}
						if (!server.IsRunning()) {
							server.StartListening();
						}
					} else {
						if (!server.IsRunning()) {
							server.StartListening();
						}

						if (portEnds == -1) {
							callbackLoc = callbackLoc + ":" + server.GetTimeout() + "/";
						} else {
							String host = TextHelper.Substring(callbackLoc, 0, portEnds);
							String path = TextHelper.Substring(callbackLoc, portEnds);

							callbackLoc = host + ":" + server.GetTimeout() + path;
						}
					}
				}

				if (!StringHelper.IsNullOrEmpty(auth.GetLogFile())) {
					Logger.GetLogger(auth.GetLogFile()).Log(3, "[OAuth] Listening on: " + server.GetListenAddress() + ":" + server.GetTimeout());
				}
				// The final callback, including any inserted port, is stored so the authorization
				// URL built next points at this listener.
				if(!setlocal)
					auth.SetCallbackUrl(callbackLoc);
				
				// Metadata mode keeps handler values and the flush untouched. For 1.0 this call
				// also fetches and stores the request token.
				String authorizationUrl = OAuthFlow.BuildRequestUrl(auth, handler, true);
				OAuthFlow.LaunchBrowser(auth, authorizationUrl);
				
				// Polls while the listener is busy, calling Reset on each pass, until the deadline
				// of now plus GetWebServerTimeout() seconds has passed. The listener is stopped
				// before the result is read, and the timeout exception is thrown only after that.
				if (server.IsRunning()) {
					DateTime reminder = StringHelper.AddSeconds(StringHelper.Now(), auth.GetWebServerTimeout());
					bool timedOut = false;
					while (server.IsBusy() && !timedOut) {
						server.Reset();
						timedOut = StringHelper.Compare(StringHelper.Now(), reminder) == 1;
					}
					server.StopListening();

					success = server.HasResult();
					if (timedOut)
						throw OAuthMessages.CreateException("OAuthException", "Timeout. Please try again.");
				} else {
					// Reached only if no branch above left the listener running.
					throw OAuthMessages.CreateException("OAuthException", "The verifier property must be set before calling this method.");
				}				
			}
			finally {
				// Runs on every exit, including exceptions, so the platform security setting is
				// always restored.
				server.GetPageContent("UsePlatformSecurityAPI=" + rememberMe);
			}

			return success;
		}

		public static void ValidateCallbackState(OAuthContext auth, String state) 
		{
			if (StringHelper.IsNullOrEmpty(state) || !(state.ToLower().StartsWith("http://localhost") || state.ToLower().StartsWith("http://127.0.0.1")))
			{
				throw OAuthMessages.CreateException("OAuthException", "Invalid URL. When using oauth.vendor.example, the state parameter must be specified as the actual callback and must be a localhost address.");
			}

			// When enabled, the URL-encoded state stays a request parameter. Otherwise it is moved
			// into the query of the relay callback URL and removed from the parameters, so it is
			// not sent twice.
			if (auth.IsEnabled())
			{
				auth.GetParameters().Set("state", StringHelper.UrlEncode(state));
			}
			else
			{
				auth.SetCallbackUrl("https://oauth.vendor.example/oauth/" + "?" + "state" + "=" + StringHelper.UrlEncode(state));
				auth.GetParameters().Remove("state");
			}
		}

		/* Starts the browser for the user to undergo OAuth Authorization */
		private static void LaunchBrowser(OAuthContext a, String destLoc) {
			String command = "";

			// A configured browser command takes priority over the platform default.
			if(!StringHelper.IsNullOrEmpty(a.GetLaunchBrowserCmd())) {
				command = a.GetLaunchBrowserCmd();
			} else {
				command = OAuthFlow.GetDefaultBrowserCommand();
			}

			// An empty command launches nothing, but the command and URL are still logged when a
			// log file is set.
			if(!StringHelper.IsNullOrEmpty(command)){
				OAuthFlow.StartProcess(command,destLoc);
			}
			
			if(!StringHelper.IsNullOrEmpty(a.GetLogFile())) {
				Logger.GetLogger(a.GetLogFile()).Log(3, "[OAuth] Browser Command: " + command);
				Logger.GetLogger(a.GetLogFile()).Log(3, "[OAuth] Browser URL: " + destLoc);
			}			
		}

		/* Generates Access Token for the OAuth 2.0 password grant */
		private static void RequestPasswordToken(OAuthContext a, CommandArguments b, bool c) {
			// Both the user and the password must be non-empty before any request is made.
			if(StringHelper.IsNullOrEmpty(a.GetUser()) || StringHelper.IsNullOrEmpty(a.GetPassword()))
				throw new ClientException("The User and Password are required for the Password grant type.");

			OAuthClient token = new OAuthClient(b);
			token.OAuthVersion("2.0");
			token.SetHideRequestFromLog(a.GetHideRequestFromLogFile());
			OAuthFlow.ApplyConnectionSettings(token, a);

			// Only an options string exactly equal to "useBasicAuthToGetToken" turns basic auth
			// on. The other flags handled in ExchangeAccessToken are not read here.
			string encMethod = a.GetOtherOptions();
			bool useBasicAuthToGetToken = false;
			if(!StringHelper.IsNullOrEmpty(encMethod) && encMethod.Equals("useBasicAuthToGetToken"))
				useBasicAuthToGetToken = true;

			token.ClientId(a.GetClientId());
			token.ClientSecret(a.GetClientSecret());

			// The user, password, scope and context parameters are sent in one request. The raw
			// response is kept on the context.
			token.RequestTokenByPassword(a.GetAccessTokenUrl(), a.GetUser(), a.GetPassword(), a.GetScope(),a.GetParameters(), useBasicAuthToGetToken);
			a.SetAuthorizationHeader(token.LastResponse());

			// Each returned TokenPair is copied into a fresh store, with GetToken as the name and
			// GetSecret as the value. That store then replaces the context's parameters.
			NameValueStore parameters = new NameValueStore();
			IEnumerator iter = token.GetParameters().GetEnumerator();
			while(iter.MoveNext()) {
				TokenPair p = (TokenPair) iter.Current;
				parameters.Set(p.GetToken(), p.GetSecret());
			}
			a.SetParameters(parameters);
			a.SetToken(token.AccessToken());
			a.SetTokenSecret(token.TokenSecret());

			// expires_in falls back to -1 when it is not numeric. The refresh token is updated
			// only when the response contains one.
			if(parameters.ContainsKey("expires_in"))
				a.SetTokenExpiresIn(StringHelper.ToInt((string)parameters.Get("expires_in"), -1));
			if(parameters.ContainsKey("refresh_token"))
				a.SetRefreshToken((string) parameters.Get("refresh_token"));
		}

		/* Returns the command that starts the OS's default web browser */
		private static String GetDefaultBrowserCommand() {
			// Matches on the lower-cased PlatformID name, so Win32NT ("win32nt") gives "cmd.exe /C
			// start". Names containing "mac" give "open", and every other name gives "xdg-open".
			String osName = "win";
			osName = Environment.OSVersion.Platform.ToString().ToLower();
			if (osName.IndexOf("win") >= 0) {
				return "cmd.exe /C start";
			} else if (osName.IndexOf("mac") >= 0) {
				return "open";
			} else {
				// Assume linux and try to use xdg
				return "xdg-open";
			}
		}

		/* Prepare/Opens the browser with a fully formed URL */
		private static void StartProcess(String appToLaunch,String commandLoc) {
			String os = "win";
			os = Environment.OSVersion.Platform.ToString().ToLower();
			try {
				// On Windows the cmd metacharacters ^ & | < > are caret-escaped, with ^ done first
				// so the carets added afterwards are not doubled.
				if(os.IndexOf("win") >= 0)
				    commandLoc = commandLoc.Replace("^","^^").Replace("&","^&").Replace("|","^|").Replace("<","^<").Replace(">","^>");
			    // The command is joined with the URL and split at the first space, so "cmd.exe /C
			    // start" runs "cmd.exe" with arguments " /C start <url>". Because a space is
			    // always added, the split always finds one.
			    appToLaunch = appToLaunch + " " + commandLoc;
				commandLoc = appToLaunch.Substring(appToLaunch.IndexOf(' '));
				appToLaunch = appToLaunch.Substring(0,appToLaunch.IndexOf(' '));
				Process.Start(appToLaunch , commandLoc);
			} catch (Exception e) {
				// Any launch failure is rethrown as a CompileException that carries the original
				// message and the command line.
				throw new CompileException("", ((e.Message + " - ") + appToLaunch), e);
			}
		}
	
		/* sets extra parameters to the OAuth Authorization Request */
		private static void ApplyParameters(OAuthContext auth, OAuthClient data) {
			// A null or empty parameter store adds nothing. Otherwise each key and value is
			// copied, with values cast to string.
			NameValueStore result = auth.GetParameters();
			if(result != null && result.Count() > 0) {
				KeyEnumerator enu = result.GetKeys();
				while(enu.HasMoreElements()) {
					String name = (String)enu.NextElement();
					Object value = result.Get(name);
					data.SetParameter(name, (String)value);
				}
			}
		}
		
		private static string BuildStatusPage(string oauthMsg, bool isDefault, string oauthFooter) {
			CamlStringBuilder html = new CamlStringBuilder();

			/*** Header ***/
			html.Append("");
			html.Append("<head>\n");
			html.Append("\t<title>OAuth status</title>\n");
			html.Append("</head>\n");
			html.Append("\n");
			html.Append("<body style='margin: 0px; padding: 0px;'>\n");
			html.Append("  <table style=\n");
			html.Append("  'background-image: background-repeat: repeat-x; height:100%;' bgcolor=\"whitesmoke\"  width=\"100%\" summary=''>\n");
			html.Append("    <tr>\n");
			html.Append("      <td align='center' valign=top>\n");
			html.Append("");
			html.Append("        <table width='700' border='0' cellpadding='0' cellspacing='0' style=\n");
			html.Append("        'border:1px solid gainsboro;' summary=''>\n");
			html.Append("          <tr>\n");
			html.Append("            <td valign='top' align='center' colspan=\"3\" bgcolor=\"white\">\n");
			html.Append("              <table width='100%' border='0' cellspacing='0' cellpadding='0' summary='' style='height:62px;'>\n");
			html.Append("                <tr>\n");
			html.Append("                  <td align='left' valign='middle' bgcolor='#FFFFFF' style=\n");
			html.Append("                  'color: #e3e3e3; font-family: Helvetica, sans-serif; font-size: 12px; letter-spacing: 0px; padding-left: 20px;'>\n");
			html.Append("");
			html.Append("\n");
			html.Append("                  <td align='right' valign='middle' bgcolor='#FFFFFF' style=\n");
			// The branded inline logo markup is emitted only for the default branding.
			if(isDefault) { /*** IsDefault ***/
				html.Append("                  \"color: #00A0FF; font-family: 'Segoe UI', Helvetica, Verdana, sans-serif!important; \n");
				html.Append("\t\t\t\t  height:62px;\">\n");
				html.Append("                  <a href='http://www.vendor.example' style='color: #3185c4;text-decoration: none;' target=\n");
				html.Append("                  \"_blank\">\n");
				html.Append("\t\t\t\t  \n");
				html.Append("\t\t\t\t  <svg  version=\"1.0\" id=\"Layer_1\" xmlns=\"&ns_svg;\" xmlns:xlink=\"&ns_xlink;\" width=\"99\" height=\"22\" viewBox=\"0 0 1669 388\"\n");
				html.Append("\t\t\t\t\t\t overflow=\"visible\" enable-background=\"new 0 0 1669 388\" xml:space=\"preserve\">\n");
				html.Append("\t\t<linearGradient id=\"SVGID_1_\" gradientUnits=\"userSpaceOnUse\" x1=\"95.4209\" y1=\"343.4927\" x2=\"332.0853\" y2=\"343.4927\">\n");
				html.Append("\t\t\t<stop  offset=\"0\" style=\"stop-color:#0079BE\"/>\n");
				html.Append("\t\t\t<stop  offset=\"0.1472\" style=\"stop-color:#008DCE\"/>\n");
				html.Append("\t\t\t<stop  offset=\"0.8113\" style=\"stop-color:#00A5EA\"/>\n");
				html.Append("\t\t\t<stop  offset=\"1\" style=\"stop-color:#00AAF1\"/>\n");
				html.Append("\t\t</linearGradient>\n");
				html.Append("\t\t<path fill=\"url(#SVGID_1_)\" d=\"M326.591,386.66H95.421V300.5c0-53.385,43.278-96.663,96.664-96.663h41.738c53.386,0,96.664,43.278,96.664,96.663\n");
				html.Append("\t\t\tV386.66z\"/>\n");
				html.Append("\t\t<linearGradient id=\"SVGID_2_\" gradientUnits=\"userSpaceOnUse\" x1=\"95.4209\" y1=\"44.2256\" x2=\"332.0853\" y2=\"44.2256\">\n");
				html.Append("\t\t\t<stop  offset=\"0\" style=\"stop-color:#0079BE\"/>\n");
				html.Append("\t\t\t<stop  offset=\"0.1472\" style=\"stop-color:#008DCE\"/>\n");
				html.Append("\t\t\t<stop  offset=\"0.8113\" style=\"stop-color:#00A5EA\"/>\n");
				html.Append("\t\t\t<stop  offset=\"1\" style=\"stop-color:#00AAF1\"/>\n");
				html.Append("\t\t</linearGradient>\n");
				html.Append("\t\t<path fill=\"url(#SVGID_2_)\" d=\"M326.591,87.457H95.421V1L326.591,87.457z\"/>\n");
				html.Append("\t\t<linearGradient id=\"SVGID_3_\" gradientUnits=\"userSpaceOnUse\" x1=\"305.3379\" y1=\"48.6304\" x2=\"332.0853\" y2=\"48.6304\">\n");
				html.Append("\t\t\t<stop  offset=\"0\" style=\"stop-color:#0079BE\"/>\n");
				html.Append("\t\t\t<stop  offset=\"0.1472\" style=\"stop-color:#008DCE\"/>\n");
				html.Append("\t\t\t<stop  offset=\"0.8113\" style=\"stop-color:#00A5EA\"/>\n");
				html.Append("\t\t\t<stop  offset=\"1\" style=\"stop-color:#00AAF1\"/>\n");
				html.Append("\t\t</linearGradient>\n");
				html.Append("\t\t<path fill=\"url(#SVGID_3_)\" d=\"M305.338,34.929h-69.899l90.648,54.16c0.878-6.458,1.278-12.862,1.278-19.168\n");
				html.Append("\t\t\tC327.367,69.658,319.992,50.266,305.338,34.929z\"/>\n");
				html.Append("\t\t<line fill=\"none\" stroke=\"#00A0FF\" stroke-width=\"2\" stroke-linejoin=\"round\" stroke-miterlimit=\"10\" x1=\"330.161\" y1=\"2\" x2=\"3.334\" y2=\"2\"/>\n");
				html.Append("\t\t<line fill=\"none\" stroke=\"#00A0FF\" stroke-width=\"0.9722\" stroke-miterlimit=\"10\" x1=\"330.161\" y1=\"102.799\" x2=\"3.334\" y2=\"102.799\"/>\n");
				html.Append("\t\t<line fill=\"none\" stroke=\"#00A0FF\" stroke-width=\"0.9722\" stroke-miterlimit=\"10\" x1=\"330.161\" y1=\"202.232\" x2=\"3.334\" y2=\"202.232\"/>\n");
				html.Append("\t\t<path fill=\"#00A0FF\" d=\"M154.562,186.052c-2.723-14.473-8.575-26.484-17.56-36.027c-1.183-1.26-2.406-2.443-3.66-3.58\n");
				html.Append("\t\t\tc0.575-0.372,1.147-0.75,1.72-1.142l8.311-5.652c1.429,2.572,3.127,4.977,5.1,7.167c3.642,4.042,7.26,6.062,10.852,6.062\n");
				html.Append("\t\t\tc3.176,0,5.522-1.153,7.038-3.461c0.822-1.259,1.233-2.858,1.233-4.799c0-1.945-0.413-3.472-1.233-4.587\n");
				html.Append("\t\t\tc-0.825-1.111-2.401-3.235-4.741-6.357c-2.735-3.604-4.529-6.512-5.385-8.719c-0.854-2.208-1.284-4.619-1.284-7.227\n");
				html.Append("\t\t\tc0-4.87,1.716-9.028,5.147-12.472c3.431-3.44,7.791-5.164,13.078-5.164c8.15,0,16.212,6.63,24.181,19.891l-8.666,5.94\n");
				html.Append("\t\t\tl-8.153,5.477c-1.615-2.301-3.231-4.269-4.854-5.896c-3.367-3.557-6.823-5.339-10.371-5.339c-3.044,0-5.188,1.22-6.447,3.654\n");
				html.Append("\t\t\tc-0.654,1.269-0.981,2.803-0.981,4.609c0,1.264,0.24,2.442,0.711,3.529c0.477,1.086,1.798,2.916,3.957,5.49\n");
				html.Append("\t\t\tc2.134,2.444,3.975,4.951,5.527,7.515c1.547,2.566,2.594,5.258,3.145,8.076c0.545,2.807,0.819,6.175,0.819,10.083\n");
				html.Append("\t\t\tc0,4.737-1.613,8.958-4.848,12.606c-3.23,3.649-7.87,5.476-13.906,5.476c-5.396,0-10.821-1.862-16.277-5.76\n");
				html.Append("\t\t\tc-3.867-2.751-7.115-6.337-9.754-10.808l8.233-5.542c0.115,0.154,0.229,0.294,0.333,0.431c0.111-0.137,0.229-0.277,0.338-0.431\n");
				html.Append("\t\t\tL154.562,186.052z\"/>\n");
				html.Append("\t\t<path fill=\"#00A0FF\" d=\"M330.161,302.097c-4.414-56.325-51.752-100.662-109.391-100.662h-41.738\n");
				html.Append("\t\t\tc-57.636,0-104.977,44.338-109.391,100.662h12.871H195.29c0.473,0,0.944,0.033,1.408,0.068h0.014\n");
				html.Append("\t\t\tc3.925-0.011,7.227-2.934,7.709-6.773c1.152-9.209,5.565-15.777,12.989-20.016c-0.028,0.484-0.063,0.954-0.063,1.432\n");
				html.Append("\t\t\tc0.047,6.885,2.284,13.27,6.048,18.517c0-0.006,0-0.006,0-0.017c-0.344,0.959-0.724,1.928-1.151,2.92\n");
				html.Append("\t\t\tc-0.41,0.952,0.032,2.05,0.973,2.469c0.953,0.423,2.061-0.014,2.489-0.975c0.036-0.081,0.067-0.159,0.09-0.239\n");
				html.Append("\t\t\tc1.25,0.466,2.516,0.903,3.804,1.317c0.943,0.297,1.979-0.248,2.284-1.195c0.294-0.942-0.229-1.97-1.17-2.283\n");
				html.Append("\t\t\tc-1.227-0.394-2.443-0.819-3.634-1.267c0.831-2.027,1.051-4.259,0.619-6.592c-0.142-0.764-0.261-1.607-0.387-2.682\n");
				html.Append("\t\t\tc-0.26-2.238-0.444-5.798,1.018-8.584v38.57c-0.586,3.763-0.407,7.591,0.492,11.265h-11.287c-0.099,0-0.192,0.059-0.285,0.058\n");
				html.Append("\t\t\tH85.711L85.711,302.097L85.711,302.097z\"/>\n");
				html.Append("\t\t<path fill=\"#00A0FF\" d=\"M196.728,307.357c0.263-0.01,0.514-0.071,0.75-0.159\n");
				html.Append("\t\t\tc3.642,9.209,14.27,20.85,26.206,23.452c0.286,0.062,0.556,0.092,0.832,0.144c7.485,1.441,18.563,0.396,25.175-2.418\n");
				html.Append("\t\t\tc9.713-4.121,18.505-12.601,23.202-21.938c1.079-2.179,2.034-4.456,2.785-6.864c0.482-1.547,0.937-3.099,1.284-4.688h12.151\n");
				html.Append("\t\t\tH196.728L196.728,307.357z\"/>\n");
				html.Append("\t\t<path fill=\"#00A0FF\" d=\"M162.797,366.667h18.781h18.778v-7.321h-18.778h-18.781v-12.336h-7.321v12.336h-18.781v7.321h18.781\n");
				html.Append("\t\t\tH162.797L162.797,366.667z\"/>\n");
				html.Append("\t\t<path fill=\"#00A0FF\" d=\"M242.681,302.097h-12.852c1.117,3.203,2.458,6.289,4.022,9.213h-69.173v7.321h50.751\n");
				html.Append("\t\t\tc-6.325,8.234-16.363,13.231-26.505,13.848c-1.432,0.087-2.872,0.095-4.312,0.075c-3.79-0.049-7.31,2.596-7.986,6.329\n");
				html.Append("\t\t\tc-0.796,4.424,2.637,8.248,6.94,8.509c1.503,0.086,3.012,0.081,4.516,0c14.514-0.797,28.882-8.368,37.959-19.743h50.74v-7.321\n");
				html.Append("\t\t\th-60.841C240.777,311.919,242.065,307.055,242.681,302.119C242.681,302.119,242.467,302.097,242.681,302.097z\"/>\n");
				html.Append("\t\t<linearGradient id=\"SVGID_4_\" gradientUnits=\"userSpaceOnUse\" x1=\"1538.9546\" y1=\"325.1455\" x2=\"1142.9048\" y2=\"-78.1069\">\n");
				html.Append("\t\t\t<stop  offset=\"0\" style=\"stop-color:#009DCD\"/>\n");
				html.Append("\t\t\t<stop  offset=\"0.3621\" style=\"stop-color:#00A5EA\"/>\n");
				html.Append("\t\t\t<stop  offset=\"0.9916\" style=\"stop-color:#00DCFF\"/>\n");
				html.Append("\t\t</linearGradient>\n");
				html.Append("\t\t<path fill=\"url(#SVGID_4_)\" d=\"M389.557,184.635c-9.264-16.672-22.4-30.102-39.406-40.293\n");
				html.Append("\t\t\tc-17.006-10.186-36.947-15.282-59.828-15.282c-22.881,0-42.824,5.096-59.83,15.282c-17.005,10.191-30.045,23.621-39.117,40.293\n");
				html.Append("\t\t\tc-9.07,16.677-13.604,34.682-13.604,54.022c0,19.74,4.727,38.032,14.181,54.887c9.455,16.863,22.541,30.102,39.262,39.76\n");
				html.Append("\t\t\tc16.721,9.653,35.688,14.472,56.892,14.472c29.143,0,53.17-8.757,72.091-26.255c18.914-17.489,28.373-40.334,28.373-68.531\n");
				html.Append("\t\t\tc0-16.485-4.631-32.304-13.893-48.967l-41.12,22.978c4.443,9.154,6.663,18.503,6.663,28.047c0,15.606-5.525,28.898-16.574,39.859\n");
				html.Append("\t\t\tc-11.051,10.965-24.522,16.449-40.431,16.449c-16.108,0-29.531-5.483-40.291-16.449c-10.764-10.961-16.14-24.25-16.14-39.859\n");
				html.Append("\t\t\tc0-9.544,2.224-18.893,6.669-28.047c4.441-9.15,10.908-16.206,19.402-21.177c15.137-9.061,31.236-8.387,47.3,2.005l-13.747,24.276\n");
				html.Append("\t\t\tl78.187-1.824l-1.535-77.116L389.557,184.635z\"/>\n");
				html.Append("\t\t<path fill=\"#FFFFFF\" d=\"M811.167,244.183l26.538,62.251h-40.134l-17.824-46.574l-17.924,46.574H741.9l26.535-62.251L728.977,181.2\n");
				html.Append("\t\t\th39.837l19.007,50.823l19.443-50.823h39.836L811.167,244.183z\"/>\n");
				html.Append("\t\t<path fill=\"#FFFFFF\" d=\"M1044.723,306.434h-34.313v-12.772c-2.068,3.039-4.582,5.717-7.559,8.04\n");
				html.Append("\t\t\tc-2.959,2.337-6.31,4.188-10.025,5.576c-3.737,1.372-7.785,2.054-12.136,2.054c-9.105,0-16.803-3.279-23.069-9.841\n");
				html.Append("\t\t\tc-6.18-6.316-9.272-14.108-9.272-23.385v-60.325h34.314v46.544c0,5.994,1.962,10.893,5.888,14.683\n");
				html.Append("\t\t\tc3.773,3.868,8.372,5.799,13.789,5.799c2.868,0,5.554-0.615,8.057-1.813c5.107-2.498,8.388-6.316,9.84-11.52\n");
				html.Append("\t\t\tc0.35-1.286,0.584-2.672,0.713-4.151c0.066-1.401,0.138-2.811,0.138-4.188v-46.296h34.317v125.237L1044.723,306.434L1044.723,306.434\n");
				html.Append("\t\t\tz\"/>\n");
				html.Append("\t\t<path fill=\"#FFFFFF\" d=\"M1156.567,241.193h-53.953c0.42,4.634,1.73,8.553,3.907,11.77\n");
				html.Append("\t\t\tc3.82,5.666,9.784,8.485,17.902,8.485c3.124,0,6.171-0.529,9.189-1.62c3.001-1.038,5.078-2.254,6.221-3.631h31.477\n");
				html.Append("\t\t\tc-2.324,7.244-5.271,13.111-8.863,17.562c-2.288,2.953-5.753,5.876-10.456,8.835c-4.758,2.875-9.863,4.935-15.346,6.2\n");
				html.Append("\t\t\tc-5.481,1.259-10.929,1.893-16.254,1.893c-13.455,0-24.448-4.553-32.969-13.678c-8.618-8.966-12.982-20.654-12.982-35.14\n");
				html.Append("\t\t\tc0-14.032,4.511-25.511,13.5-34.432c8.921-9.115,19.868-13.629,32.867-13.629c10.801,0,20.178,2.637,28.107,7.897\n");
				html.Append("\t\t\tc7.647,4.929,13.41,12.617,17.325,23.053c2.642,7.173,3.965,16.399,3.965,27.751h2.074v13.891\n");
				html.Append("\t\t\tC1156.913,240.283,1156.798,241.193,1156.567,241.193z M1098.939,222.652h34.009v-0.048c-0.197-3.975-0.87-7.692-2.477-10.969\n");
				html.Append("\t\t\tc-0.76-1.694-1.831-3.182-3.091-4.606c-1.278-1.409-2.727-2.638-4.396-3.639c-3.427-2.141-7.225-3.203-11.444-3.203\n");
				html.Append("\t\t\tc-5.089,0-9.375,1.69-12.893,5.007C1101.398,211.179,1099.152,216.042,1098.939,222.652z\"/>\n");
				html.Append("\t\t<path fill=\"#FFFFFF\" d=\"M1218.326,246.725c0-8.612,1.76-16.285,5.373-23.099c1.254-2.453,2.719-4.711,4.438-6.747\n");
				html.Append("\t\t\tc15.708-19.016,45.525-20.256,62.473-0.246c0.509,0.586,1.038,1.242,1.396,1.664c4.097,5.661,6.613,12.023,7.402,19.082\n");
				html.Append("\t\t\tc0.277,2.488,0.459,5.002,0.459,7.584c0,8.575-1.744,16.417-5.162,23.472c-0.916,1.882-1.909,3.711-3.052,5.464\n");
				html.Append("\t\t\tc-10.096,15.549-25.87,21.983-44.315,20.393c-11.322-0.967-21.8-5.607-29.812-14.062c-4.596-4.718-7.896-10.23-9.825-16.453\n");
				html.Append("\t\t\tC1219.295,260.496,1218.326,253.854,1218.326,246.725z M1252.802,245.756c-0.022,2.488,0.089,4.877,0.715,7.202\n");
				html.Append("\t\t\tc0.179,0.275,0.318,0.549,0.429,0.801c1.872,9.696,8.182,15.333,16.876,16.983c9.587,1.8,16.837-2.104,21.348-10.681\n");
				html.Append("\t\t\tc0.177-0.313,0.383-0.614,0.549-0.917c1.345-2.313,2.364-4.732,2.897-7.38c0.259-1.362,0.397-2.699,0.444-4.108\n");
				html.Append("\t\t\tc0-2.559-0.222-5.153-0.935-7.585c-0.096-0.331-0.181-0.607-0.285-0.938l-0.178-0.56l-0.087-0.189\n");
				html.Append("\t\t\tc-4.157-10.287-14.41-15.767-25.164-13.603C1258.501,224.139,1252.78,233.696,1252.802,245.756z\"/>\n");
				html.Append("\t\t<path fill=\"#FFFFFF\" d=\"M1410.496,293.764c-1.769,3.182-3.891,6.014-6.537,8.499c-10.249,9.628-22.321,14.381-36.204,14.261\n");
				html.Append("\t\t\tc-15.659-0.118-27.188-6.819-34.582-20.114c-5.13-9.23-7.992-20.616-7.992-34.148v-1.086v-41.753h-25.623V181.2h27.441h6.82h31.641\n");
				html.Append("\t\t\tv32.014h38.823v28.604h-38.823c0.006,5.206,0.641,9.63,1.888,13.242c2.944,8.54,8.103,12.917,15.458,13.118\n");
				html.Append("\t\t\tc7.504,0.198,12.552-3.76,15.188-11.924c0.453-1.427,0.795-2.921,1.026-4.474h30.254\n");
				html.Append("\t\t\tC1418.155,279.973,1415.361,287.297,1410.496,293.764z\"/>\n");
				html.Append("\t\t\t\t  \n");
				html.Append("");
				html.Append("\t\t\t\t  \n");
			}
			html.Append("                  </td>\n");
			html.Append("                </tr>\n");
			html.Append("              </table>\n");
			html.Append("");
			html.Append(""); /*** Header Ends Here ***/
			html.Append("\n");
			html.Append("          <tr>\n");
			html.Append("            <td valign='top' align='center' style=\n");
			html.Append("            'border-top:1px solid gainsboro; padding:0px;' bgcolor=\"white\">\n");
			html.Append("\n");
			/*** Body ***/
			html.Append("\n");
			html.Append("\n");
			html.Append("<table style='background-color:#00A0FF; border-top: solid 1px gainsboro; border-bottom: solid 1px gainsboro; width:100%;'>\n");
			html.Append("<tr>\n");
			html.Append("\t<td width=10%></td>\n");
			html.Append("\t<td width=80%>\n");
			html.Append("\t<center>\n");
			html.Append("");
			html.Append("\t<p style=\"padding: 0px; margin: 0px; color:white; font-size: 28px; letter-spacing: -0px; font-family: 'Segoe UI', Helvetica, Verdana, sans-serif!important; \">\n");
			// The message and footer are inserted as given with no escaping, so they can carry
			// markup such as the <br> in the failure footer.
			html.Append("       " + oauthMsg + "\n");
			html.Append("\t</p>\n");
			html.Append("\t<div style='border-bottom:1px solid black;margin:10px 0;'></div>\n");
			html.Append("\t<br>\n");
			html.Append("\t<p style=\"font-size: 16px; line-height:1.5em; margin-bottom:1em; font-family: 'Segoe UI', Helvetica, Verdana, sans-serif!important; color:white;\">\n");
			html.Append("\t\t" + oauthFooter + "\n");
			html.Append("\t</p>\n");
			html.Append("\t<br>\t\t\t\n");
			html.Append("\t</center>\n");
			html.Append("");
			html.Append(""); /*** Blue bar logos ***/
			html.Append("\t<td width=10%></td>\n");
			html.Append("");
			html.Append("</table>\n");
			html.Append("");
			html.Append(""); /*** End body ***/
			html.Append("        </table>\n");
			html.Append("\n");
			html.Append("        <table width=\"670\" border=\"0\" cellspacing=\"0\" cellpadding=\"0\" summary=''>\n");
			html.Append("          <tr>\n");
			html.Append("            <td width=\"615\" height=\"5\" style='padding-top:10px;'><span style=\n");
			html.Append("            \"font-family: 'Segoe UI', Arial, Verdana, Tahoma; font-size: 16px; color: black; line-height: 18px; font-size: 7pt;\">\n");
			if(isDefault) {
				html.Append("            Copyright &copy; 2017 Example Vendor Ltd.</span><br />\n");
			}
			html.Append("");
			html.Append("");
			html.Append("");
			html.Append("");
			html.Append("");
			html.Append("");
			html.Append("");
			html.Append("");
			html.Append("");
			html.Append("        </table>\n");
			html.Append("");
			html.Append(""); /*** Body Ends Here ***/
			html.Append("  </table>\n");
			html.Append("</body>\n");
			html.Append("");

			return html.ToString();
		}

	}
}
