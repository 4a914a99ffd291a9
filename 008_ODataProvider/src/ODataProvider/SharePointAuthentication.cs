/*
 * Starts an OAuth exchange for a connection through AzureADOAuth. OAuthRequestOperation2 runs a
 * password grant after setting callback state, and OAuthSessionOperation runs an authorization
 * grant. Both take the builder state and the connection from the arguments, build AzureADOAuth
 * with a key from ResolveClientKey, and load the encrypted client id and secret from the builder
 * unless the grant type is CLIENT. The base Run methods do nothing; the Url subclasses' Run
 * supplies an SsoAuthenticator, and their key comes from the connection's url through sA.
 */
using EvdeFen.Sql;

namespace ODataProvider{
	internal class OAuthRequestOperation2 : ConnectionCommandBase
	{
		public void ConfigureOAuth(CommandArguments a, ErrorAwareResultBuilder b)
		{
			BuilderState cdf = b.ExtractResult(a);
			IDataConnection dataConnection = (IDataConnection)a.DD("connection");
			AzureADOAuth oauth = new AzureADOAuth(this.ResolveClientKey(dataConnection, b), cdf);
			// Only an OAuthGrantType equal to CLIENT, ignoring case, skips loading the encrypted
			// id and secret from the builder's salt and key.
			bool flag = !StringHelper.GD(dataConnection.GetConnectionProperty("OAuthGrantType")) && StringHelper.EqualsIgnoreCase(dataConnection.GetConnectionProperty("OAuthGrantType"), "CLIENT");
			if (!flag)
			{
				oauth.EncryptedClientId = b.GetSecretSalt();
				oauth.EncryptedClientSecret = b.GetSecretKey();
			}

			// Callback state is applied before the password grant because the grant receives the
			// same builder state.
			OAuthRequestOperation2.ApplyCallbackState(cdf, dataConnection, oauth);
			oauth.RunPasswordGrant(a, cdf);
		}

		public virtual string ResolveClientKey(IDataConnection a, ErrorAwareResultBuilder b)
		{
			string result = b.GetCatalogName();
			return result;
		}

		private static void ApplyCallbackState(BuilderState a, IDataConnection b, AzureADOAuth c)
		{
			// State is set only when GD holds for both connection client settings and fails for
			// both encrypted values.
			bool flag = !StringHelper.GD(b.GetConnectionProperty("OAuthClientId")) || !StringHelper.GD(b.GetConnectionProperty("OAuthClientSecret")) || StringHelper.GD(c.EncryptedClientId) || StringHelper.GD(c.EncryptedClientSecret);
			if (!flag)
			{
				string value;
				// The callback address comes from the builder state first, then from the
				// connection's CallbackUrl, then from OAuthRequestBuilder.DefaultCallbackUrl. That
				// address is passed as state, while the OAuth object's CallbackUrl is always set
				// to one fixed address.
				bool flag2 = !StringHelper.GD(a.Dk("CallbackUrl"));
				if (flag2)
				{
					value = a.Dk("CallbackUrl");
				}
				else
				{
					flag2 = !StringHelper.GD(b.GetConnectionProperty("CallbackUrl"));
					if (flag2)
					{
						value = b.GetConnectionProperty("CallbackUrl");
					}
					else
					{
						value = OAuthRequestBuilder.DefaultCallbackUrl;
					}
				}

				a.AI("state", value);
				c.CallbackUrl = "https://oauth.example/oauth/";
			}
		}

		public void Run(CommandArguments a)
		{
		}

		public string GetDescriptor()
		{
			string result = "";
			return result;
		}
	}
}

namespace ODataProvider{
	internal class UrlOAuthRequestOperation : OAuthRequestOperation2, ConnectionCommandBase {
		public new string GetDescriptor()
		{
			string result = "";
			return result;
		}

		public override string ResolveClientKey(IDataConnection a, ErrorAwareResultBuilder b){
			string result = StringHelper.sA(a.GetConnectionProperty("url"), true);
			return result;
		}

		/// <summary>
		/// Declared with new, so this Run is reached only through a reference typed as this class;
		/// a call made through OAuthRequestOperation2 gets the empty base Run.
		/// </summary>
		public new void Run(CommandArguments a)
		{
    ConfigureOAuth(a, new SsoAuthenticator());
}
	}
}

namespace ODataProvider{
	internal class OAuthSessionOperation : ConnectionCommandBase
	{
		public void ExecuteOAuth(CommandArguments b, ErrorAwareResultBuilder c)
		{
			BuilderState cdf = c.ExtractResult(b);
			IDataConnection dataConnection = (IDataConnection)b.DD("connection");
			AzureADOAuth oauth = new AzureADOAuth(this.ResolveClientKey(dataConnection, c), cdf);
			bool flag = !StringHelper.GD(dataConnection.GetConnectionProperty("OAuthGrantType")) && StringHelper.EqualsIgnoreCase(dataConnection.GetConnectionProperty("OAuthGrantType"), "CLIENT");
			if (!flag)
			{
				oauth.EncryptedClientId = c.GetSecretSalt();
				oauth.EncryptedClientSecret = c.GetSecretKey();
			}

			oauth.RunAuthorizationGrant(b, cdf);
		}

		public virtual string ResolveClientKey(IDataConnection b, ErrorAwareResultBuilder c)
		{
			string result = c.GetCatalogName();
			return result;
		}

		public void Run(CommandArguments b)
		{
		}

		public string GetDescriptor()
		{
			string result = "";
			return result;
		}
	}
}

namespace ODataProvider{
	internal class UrlOAuthSessionOperation : OAuthSessionOperation, ConnectionCommandBase{
		public new string GetDescriptor()
		{
			string result = "";
			return result;
		}

		public override string ResolveClientKey(IDataConnection b, ErrorAwareResultBuilder c){
			string result = StringHelper.sA(b.GetConnectionProperty("url"), true);
			return result;
		}

		/// <summary>
		/// As with the request variant, new hides the empty base Run, so a call made through
		/// OAuthSessionOperation does nothing.
		/// </summary>
		public new void Run(CommandArguments b)
		{
    ExecuteOAuth(b, new SsoAuthenticator());
}
	}
}
