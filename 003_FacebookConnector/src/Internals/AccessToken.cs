namespace FacebookConnector
{
	/// <summary>The connection's access token and the settings a request takes from the connection.</summary>
	internal static class AccessTokenHelper
	{
		/// <summary>Whether the token must be fetched first: OAuth is to be started and no token is set.</summary>
		public static bool y(ConnectionSession connection)
		{
			string initiate = connection.GetConnectionProperty("initiateoauth");
			return !Strings.vN(initiate) && !Strings.xh(initiate, "OFF") && Strings.vN(b(connection));
		}

		public static bool NeedsRefresh(ConnectionSession connection)
		{
			return y(connection);
		}

		/// <summary>Fetching a token takes the OAuth flow, which is not part of the build.</summary>
		public static void x(IRequestContext context, ConnectionSession connection, IParameterBag parameters)
		{
			throw new FilterException("OAuthException", "No OAuthAccessToken is set. Set OAuthAccessToken in the connection string.");
		}

		public static void Refresh(IRequestContext context, ConnectionSession connection, IParameterBag parameters)
		{
			x(context, connection, parameters);
		}

		/// <summary>The access token.</summary>
		public static string b(ConnectionSession connection)
		{
			return connection.GetConnectionProperty("oauthaccesstoken");
		}

		public static string GetAccessToken(ConnectionSession connection)
		{
			return b(connection);
		}

		/// <summary>Puts the access token into a request's inputs.</summary>
		public static void W(IRequestContext context, ConnectionSession connection, IParameterBag parameters)
		{
			if (Strings.vN(parameters.wf("AccessToken")) && !Strings.vN(b(connection)))
			{
				parameters.hQ("AccessToken", b(connection));
			}
		}

		/// <summary>Copies the connection settings a request needs into its inputs.</summary>
		public static void F(IRequestContext context, IParameterBag parameters)
		{
			ConnectionSession connection = context.wh("connection") as ConnectionSession;
			if (connection == null)
			{
				return;
			}
			Copy(connection, "oauthaccesstoken", parameters, "AccessToken");
			Copy(connection, "version", parameters, "Version");
			Copy(connection, "proxyserver", parameters, "proxy_server");
			Copy(connection, "proxyport", parameters, "proxy_port");
			Copy(connection, "proxyuser", parameters, "proxy_user");
			Copy(connection, "proxypassword", parameters, "proxy_password");
			Copy(connection, "timeout", parameters, "timeout");
			Copy(connection, "sslservercert", parameters, "sslcert");
			Copy(connection, "oauthclientsecret", parameters, "client_secret");
			Copy(connection, "aggregateformat", parameters, "AggregateFormat");
			Copy(connection, "supportenhancedsql", parameters, "SupportEnhancedSQL");
		}

		private static void Copy(ConnectionSession connection, string property, IParameterBag parameters, string name)
		{
			string value = connection.GetConnectionProperty(property);
			if (!Strings.vN(value) && Strings.vN(parameters.wf(name)))
			{
				parameters.hQ(name, value);
			}
		}

		/// <summary>The search terms of the query (the SearchTerms input).</summary>
		public static string P(IRequestContext context, ConnectionSession connection)
		{
			return context.wn("SearchTerms");
		}

		/// <summary>How page tokens are kept (AuthenticateAsPage).</summary>
		public static string P(EvdeFen.Sql.IDataConnection connection)
		{
			return connection.GetConnectionProperty("authenticateaspage") ?? "";
		}

		/// <summary>The target: the Target input, else the connection's Target.</summary>
		public static string G(IRequestContext context, ConnectionSession connection)
		{
			string target = context.wn("Target");
			return Strings.vN(target) ? connection.GetConnectionProperty("target") ?? "" : target;
		}
	}
}
