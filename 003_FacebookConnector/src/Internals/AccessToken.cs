namespace FacebookConnector
{
	/// <summary>
	/// The name the operations call OAuthSettingsBuilder by (y, x, b, P, G, W are its members under
	/// the callers' names). F is the one step that does not hand on: ApplyConnectionProperties first
	/// decrypts the embedded client secret, hidden data that is not decoded here, and so fails on every
	/// call; F copies the same connection settings into the request without that step.
	/// </summary>
	internal static class AccessTokenHelper
	{
		/// <summary>Whether the connection authenticates as a page (AuthenticateAsPage is set).</summary>
		public static bool y(ConnectionSession connection)
		{
			return OAuthSettingsBuilder.IsPageAuthentication(connection);
		}

		public static bool NeedsRefresh(ConnectionSession connection)
		{
			return y(connection);
		}

		/// <summary>Puts the access token of the page named by AuthenticateAsPage into the request.</summary>
		public static void x(IRequestContext context, ConnectionSession connection, IParameterBag parameters)
		{
			OAuthSettingsBuilder.ApplyPageAccessToken(context, connection, parameters);
		}

		public static void Refresh(IRequestContext context, ConnectionSession connection, IParameterBag parameters)
		{
			x(context, connection, parameters);
		}

		/// <summary>The access token: OAuthAccessToken, else the persisted one.</summary>
		public static string b(ConnectionSession connection)
		{
			return OAuthSettingsBuilder.GetAccessToken(connection);
		}

		public static string GetAccessToken(ConnectionSession connection)
		{
			return b(connection);
		}

		/// <summary>Puts the token of the account's page the request targets into its inputs.</summary>
		public static void W(IRequestContext context, ConnectionSession connection, IParameterBag parameters)
		{
			OAuthSettingsBuilder.ApplyHttpTestFile(context, connection, parameters);
		}

		/// <summary>Copies the connection settings a request needs into its inputs (ApplyConnectionProperties without the embedded client).</summary>
		public static void F(IRequestContext context, IParameterBag parameters)
		{
			ConnectionSession connection = context.wh("connection") as ConnectionSession;
			if (connection == null)
			{
				return;
			}
			DataTypeConverter.CopyConnectionProperties(parameters, connection);
			parameters.Set("sensitiveurlparams", "access_token");
			Copy(connection, "oauthaccesstoken", parameters, "AccessToken");
			Copy(connection, "usemanagedsecurityapi", parameters, "UseManagedSecurityAPI");
			Copy(connection, "version", parameters, "Version");
			Copy(connection, "useappsecretproof", parameters, "UseAppsecretProof");
			Copy(connection, "oauthclientid", parameters, "client_id");
			Copy(connection, "oauthclientsecret", parameters, "client_secret");
			Copy(connection, "target", parameters, "Target");
			Copy(connection, "searchterms", parameters, "SearchTerms");
		}

		private static void Copy(ConnectionSession connection, string property, IParameterBag parameters, string name)
		{
			string value = connection.GetConnectionProperty(property);
			if (!Strings.vN(value))
			{
				parameters.hQ(name, value);
			}
		}

		/// <summary>The search terms: the SearchTerms input, else the connection's.</summary>
		public static string P(IRequestContext context, ConnectionSession connection)
		{
			return OAuthSettingsBuilder.GetSearchTerms(context, connection);
		}

		/// <summary>Whether the stored page token is still good ("new") or must be fetched again ("old").</summary>
		public static string P(EvdeFen.Sql.IDataConnection connection)
		{
			return OAuthSettingsBuilder.GetTokenExpiryText(connection);
		}

		/// <summary>The target: the Target input, else the connection's Target.</summary>
		public static string G(IRequestContext context, ConnectionSession connection)
		{
			return OAuthSettingsBuilder.GetTarget(context, connection);
		}
	}
}
