/*
 * Builds the settings for a Twitter connector operation out of the connection's properties.
 * ApplyConnectionSettings copies optional settings into the execution context and picks the client
 * credentials and access tokens to use: explicit tokens, tokens persisted by an earlier call, or a
 * fresh authorization through TwitterOAuthHandler. It then writes the chosen values back to the
 * connection's _persist_ properties, and a later call reads them back as its fallback.
 * CopyDefaultSettings copies filter inputs. The three getters read search terms and tokens from a
 * ConnectionInfo, falling back to the persisted tokens.
 */
using System;
using EvdeFen.Sql;

namespace Twitter.Connector
{
	internal class ConnectionHelper
	{
		/// <summary>
		/// Expects the operation context to hold an IDataConnection under "connection". The
		/// execution-context keys it writes are lower-case or snake_case names, which differ from
		/// the connection property names.
		/// </summary>
		public static void ApplyConnectionSettings(IOperationContext operationContext, ExecutionContext2 executionContext)
		{
			IDataConnection connection = (IDataConnection)operationContext.GetObject("connection");
			ColumnResolver.CopyRequestSettings(executionContext, connection);
			// Each optional setting is copied only when non-empty, so a value the execution
			// context already holds is not overwritten by a blank property.
			bool flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("MaxRateLimitDelay"));
			if (flag)
			{
				executionContext.SetValue("maxratelimitdelay", connection.GetConnectionProperty("MaxRateLimitDelay"));
			}
			flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("RecordToFile"));
			if (flag)
			{
				executionContext.SetValue("recordtofile", connection.GetConnectionProperty("RecordToFile"));
			}
			flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthLaunchBrowserCmd"));
			if (flag)
			{
				executionContext.SetValue("launch_browser_cmd", connection.GetConnectionProperty("OAuthLaunchBrowserCmd"));
			}
			flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("CallbackUrl"));
			if (flag)
			{
				executionContext.SetValue("callbackurl", connection.GetConnectionProperty("CallbackUrl"));
			}
			flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("streampagesize"));
			if (flag)
			{
				executionContext.SetValue("streampagesize", connection.GetConnectionProperty("streampagesize"));
			}
			flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("streamtimeout"));
			if (flag)
			{
				executionContext.SetValue("streamtimeout", connection.GetConnectionProperty("streamtimeout"));
			}
			// These start as the raw explicit properties. In branches that assign nothing, they
			// pass on unchanged, even when empty, to the persist and SetValue steps at the end.
			string accessToken = connection.GetConnectionProperty("oauthaccesstoken");
			string accessTokenSecret = connection.GetConnectionProperty("oauthaccesstokensecret");
			string clientId = connection.GetConnectionProperty("oauthclientid");
			string clientSecret = connection.GetConnectionProperty("oauthclientsecret");
			// Set only when the connection has its own client id and secret but no usable tokens,
			// and both user and password are given. This triggers an interactive authorization
			// below.
			bool requiresAuthorization = false;
			string defaultClientId = null;
			string defaultClientSecret = null;
			string encryptedClientId = "ENCRYPTED_CLIENT_ID_PLACEHOLDER";
			string encryptedClientSecret = "ENCRYPTED_CLIENT_SECRET_PLACEHOLDER";
			byte[] key = new byte[]
			{
				0,
				0,
				0,
				0,
				0,
				0,
				0
			};
			try
			{
				// A decryption failure is rethrown as a ConnectorException carrying the original
				// exception's message, so later code can rely on the built-in credentials having
				// been decoded.
				defaultClientId = StringHelper.FromUtf8(AesHelper.Decrypt(StringHelper.FromUtf8(key), encryptedClientId));
				defaultClientSecret = StringHelper.FromUtf8(AesHelper.Decrypt(StringHelper.FromUtf8(key), encryptedClientSecret));
			}
			catch (Exception ex)
			{
				throw new ConnectorException("", StringHelper.GetMessage(ex));
			}
			// Explicit tokens on the connection take priority over persisted ones. Without a
			// client id and secret of its own, they are paired with the built-in client, and
			// IsEvdeFenOAuth is set.
			flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthaccesstoken")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthaccesstokensecret"));
			if (flag)
			{
				flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthclientid")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthclientsecret"));
				if (flag)
				{
					accessToken = connection.GetConnectionProperty("oauthaccesstoken");
					accessTokenSecret = connection.GetConnectionProperty("oauthaccesstokensecret");
					clientId = connection.GetConnectionProperty("oauthclientid");
					clientSecret = connection.GetConnectionProperty("oauthclientsecret");
				}
				else
				{
					clientId = defaultClientId;
					clientSecret = defaultClientSecret;
					executionContext.SetValue("IsEvdeFenOAuth", "true");
				}
			}
			else
			{
				// Persisted tokens are used only when all three persisted values exist, so a
				// half-written set is ignored.
				flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_persist_oauthaccesstoken")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_persist_oauthaccesstokensecret")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_persist_oauthclientid"));
				if (flag)
				{
					flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthclientid")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthclientsecret"));
					if (flag)
					{
						clientId = connection.GetConnectionProperty("oauthclientid");
						clientSecret = connection.GetConnectionProperty("oauthclientsecret");
						// Persisted tokens are reused only if they were issued for the same client
						// id. For example, a persisted id "A" with a configured id "B" discards
						// them.
						flag = clientId.Equals(connection.GetConnectionProperty("_persist_oauthclientid"));
						if (flag)
						{
							accessToken = connection.GetConnectionProperty("_persist_oauthaccesstoken");
							accessTokenSecret = connection.GetConnectionProperty("_persist_oauthaccesstokensecret");
						}
						else
						{
							// With a changed client id and no user and password, no tokens are
							// chosen. The initial, at least partly empty, explicit values are
							// kept.
							flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("user")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("password"));
							if (flag)
							{
								requiresAuthorization = true;
							}
						}
					}
					else
					{
						// With no own client, persisted tokens are reused only if they belong to
						// the built-in client. Otherwise the built-in client is chosen without
						// tokens, and IsEvdeFenOAuth is not set.
						flag = defaultClientId.Equals(connection.GetConnectionProperty("_persist_oauthclientid"));
						if (flag)
						{
							accessToken = connection.GetConnectionProperty("_persist_oauthaccesstoken");
							accessTokenSecret = connection.GetConnectionProperty("_persist_oauthaccesstokensecret");
							clientId = defaultClientId;
							clientSecret = defaultClientSecret;
							executionContext.SetValue("IsEvdeFenOAuth", "true");
						}
						else
						{
							clientId = defaultClientId;
							clientSecret = defaultClientSecret;
						}
					}
				}
				else
				{
					// Nothing persisted: own credentials may lead to authorization, and without
					// them the built-in client is used with no tokens.
					flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthclientid")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthclientsecret"));
					if (flag)
					{
						clientId = connection.GetConnectionProperty("oauthclientid");
						clientSecret = connection.GetConnectionProperty("oauthclientsecret");
						flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("user")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("password"));
						if (flag)
						{
							requiresAuthorization = true;
						}
					}
					else
					{
						clientId = defaultClientId;
						clientSecret = defaultClientSecret;
					}
				}
			}
			// App-only authentication is forced off for the built-in client or a pending
			// authorization. For example, useapponlyauthentication "true" with an own client and
			// existing tokens yields the parsed boolean's text. The same setting with the built-in
			// client yields "false".
			flag = defaultClientId.Equals(clientId) || requiresAuthorization;
			if (!flag)
			{
				executionContext.SetValue("use_app_only_authentication", StringHelper.ParseBoolean(connection.GetConnectionProperty("useapponlyauthentication"), false).ToString());
			}
			else
			{
				executionContext.SetValue("use_app_only_authentication", "false");
			}
			flag = requiresAuthorization;
			if (flag)
			{
				// The chosen client id and secret are placed in the context before the handler
				// receives it. The handler's AccessToken and SecretKey then replace the tokens,
				// and authmode is reset to empty.
				executionContext.SetValue("oauth_client_id", clientId);
				executionContext.SetValue("oauth_client_secret", clientSecret);
				TwitterOAuthHandler oauthHandler = new TwitterOAuthHandler();
				oauthHandler.PersistTokens(operationContext, executionContext, "Web");
				executionContext.SetValue("authmode", "");
				accessToken = oauthHandler.AccessToken;
				accessTokenSecret = oauthHandler.SecretKey;
			}
			// Each persist write is skipped for empty values, so an existing persisted value
			// survives. A failing write is ignored, and the values still reach the execution
			// context below.
			flag = !StringHelper.IsNullOrEmpty(accessToken);
			if (flag)
			{
				try
				{
					connection.SetConnectionProperty("_persist_oauthaccesstoken", accessToken);
				}
				catch (Exception)
				{
				}
			}
			flag = !StringHelper.IsNullOrEmpty(accessTokenSecret);
			if (flag)
			{
				try
				{
					connection.SetConnectionProperty("_persist_oauthaccesstokensecret", accessTokenSecret);
				}
				catch (Exception)
				{
				}
			}
			flag = !StringHelper.IsNullOrEmpty(clientId);
			if (flag)
			{
				try
				{
					connection.SetConnectionProperty("_persist_oauthclientid", clientId);
				}
				catch (Exception)
				{
				}
			}
			// These four keys are always written, even when empty, so later steps can find them on
			// every path.
			executionContext.SetValue("oauth_client_id", clientId);
			executionContext.SetValue("oauth_client_secret", clientSecret);
			executionContext.SetValue("token", accessToken);
			executionContext.SetValue("secret_key", accessTokenSecret);
			flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("searchterms"));
			if (flag)
			{
				executionContext.SetValue("searchterms", connection.GetConnectionProperty("searchterms"));
			}
			// AccountId is set from the connection only when the context has no accountid of its
			// own and the connection supplies one.
			flag = !StringHelper.IsNullOrEmpty(executionContext.GetValue("accountid")) || StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("accountid"));
			if (!flag)
			{
				executionContext.SetValue("AccountId", connection.GetConnectionProperty("accountid"));
			}
		}

		/// <summary>
		/// Copies every filter parameter named in TwitterQueryBase.FilterParameterNames that has a
		/// non-empty operation input, keeping the same key name. Empty inputs leave the context
		/// untouched.
		/// </summary>
		public static void CopyDefaultSettings(ExecutionContext2 executionContext, IOperationContext operationContext)
		{
			int index = 0;
			while (index < TwitterQueryBase.FilterParameterNames.Length)
			{
				string name = TwitterQueryBase.FilterParameterNames[index];
				bool flag = !StringHelper.IsNullOrEmpty(operationContext.GetInput(name));
				if (flag)
				{
					executionContext.SetValue(name, operationContext.GetInput(name));
				}
				index++;
			}
		}

		/// <summary>
		/// Returns the searchterms property, or an empty string when it is null or empty, so
		/// callers never receive null.
		/// </summary>
		public static string GetSearchTerms(ConnectionInfo connectionInfo)
		{
			bool flag = !StringHelper.IsNullOrEmpty(connectionInfo.GetConnectionProperty("searchterms"));
			string result;
			if (flag)
			{
				result = connectionInfo.GetConnectionProperty("searchterms");
			}
			else
			{
				result = "";
			}
			return result;
		}

		/// <summary>
		/// Prefers the explicit oauthaccesstoken, then _persist_oauthaccesstoken, and returns an
		/// empty string when neither is set.
		/// </summary>
		public static string GetAccessToken(ConnectionInfo connectionInfo)
		{
			string text = "";
			bool flag = !StringHelper.IsNullOrEmpty(connectionInfo.GetConnectionProperty("oauthaccesstoken"));
			if (flag)
			{
				text = connectionInfo.GetConnectionProperty("oauthaccesstoken");
			}
			flag = !StringHelper.IsNullOrEmpty(text) || StringHelper.IsNullOrEmpty(connectionInfo.GetConnectionProperty("_persist_oauthaccesstoken"));
			if (!flag)
			{
				text = connectionInfo.GetConnectionProperty("_persist_oauthaccesstoken");
			}
			return text;
		}

		/// <summary>
		/// Follows the same order as GetAccessToken, but for the token secret: the explicit value
		/// first, then the persisted one, then an empty string.
		/// </summary>
		public static string GetAccessTokenSecret(ConnectionInfo connectionInfo)
		{
			string text = "";
			bool flag = !StringHelper.IsNullOrEmpty(connectionInfo.GetConnectionProperty("oauthaccesstokensecret"));
			if (flag)
			{
				text = connectionInfo.GetConnectionProperty("oauthaccesstokensecret");
			}
			flag = !StringHelper.IsNullOrEmpty(text) || StringHelper.IsNullOrEmpty(connectionInfo.GetConnectionProperty("_persist_oauthaccesstokensecret"));
			if (!flag)
			{
				text = connectionInfo.GetConnectionProperty("_persist_oauthaccesstokensecret");
			}
			return text;
		}
	}
}
