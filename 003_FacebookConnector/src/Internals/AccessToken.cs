namespace FacebookConnector
{
	/// <summary>
	/// The name the operations call OAuthSettingsBuilder by (y, x, b, F, P, G, W are its members under
	/// the callers' names).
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

		/// <summary>Copies the connection settings a request needs into its inputs, the embedded client's first.</summary>
		public static void F(IRequestContext context, IParameterBag parameters)
		{
			OAuthSettingsBuilder.ApplyConnectionProperties(context, parameters);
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
