/*
 * Obtains or refreshes OAuth credentials and returns them as command results. Execute puts the
 * command variables into a new BuilderState, fills gaps from the connection through
 * OAuthSettingsCopier, runs OAuthFlow.LoadOAuthSettings, and requires OAuthAccessTokenUrl. It then
 * builds an OAuthContext, merges OAuthParam:* values with the context's parameters, and chooses
 * App or Web dispatch for OAuthFlow.DispatchTokenRequest. Afterwards it copies the token, secret,
 * expiry, refresh token and remaining parameters onto args before PushResult.
 */
using System;
using System.Data;
using System.IO;


namespace ODataProvider
{
    internal class GetAccessTokenOperation : ConnectionCommandBase 
    {

		/// <summary>
		/// Returns fixed descriptor text unchanged on every call; Execute does not read it and
		/// applies its own defaults.
		/// </summary>
		public String Describe()
		{
            String a = "<mirorel:info desc='For OAuth 1.0, exchange a request token for an access token. For OAuth 2.0, get an access token or get a new access token with the refresh token.'><ns name=http://www.melmetro.com/ns?OauthOps/v2/><input name='AuthMode'                 desc='The OAuth authentication flow. If you choose the App mode, this operation will launch your browser and prompt you to authenticate with your account credentials. Set this parameter to Web to authenticate a Web app.' def='APP'/><input name='OAuthAccessTokenUrl'      desc='The URL where the request for the access token is made. In OAuth 1.0, the authorized request token is exchanged for the access token.' /><input name='Verifier'                 desc=' The verifier code obtained when the user grants permissions to your app. In the OAuth 2.0 code grant type, the verifier code is located in the code query string parameter of the callback URL. In OAuth 1.0, the verifier is located in the oauth_verifier query string parameter of the callback URL.'/><input name='OAuthVersion'             desc='The OAuth version.'  values='1.0,2.0'/><input name='OAuthClientId'            desc='The client Id obtained when you register an application. Also called a consumer key.'/><input name='OAuthClientSecret'        desc='The client secret obtained when you register an application. Also called a consumer secret.'/><input name='OAuthRefreshToken'        desc='A token that may be used to obtain a new access token.'/><input name='CallbackUrl'              desc='The URL to be used as a trusted redirect URL, where the user will return with the token that verifies that they have granted your app access. This value must match the callback URL you specify when you register an app. Note that your data source may additionally require the port.' /><input name='OtherOptions'             desc='Other options to control the behavior of OAuth.'/><input name='OAuthParam:*'             desc='Other parameters.'/><input name='OAuthAuthorizationUrl'    desc='The URL where the user logs into the service and grants permissions to the application. In OAuth 1.0, if permissions are granted the request token is authorized.'/><input name='OAuthAccessToken'         desc='The request token. OAuth 1.0 only.'/><input name='OAuthAccessTokenSecret'   desc='The request token secret. OAuth 1.0 only.'/><input name='SignMethod'               desc='The signature method used to calculate the signature for OAuth 1.0.' values='HMAC-SHA1,PLAINTEXT' default='HMAC-SHA1' /><input name='OAuthRequestTokenUrl'     desc='The URL where the request for the request token is made. OAuth 1.0 only. Required for OAuth 1.0. '/><input name='Cert'                     desc='Path for the PFX personal certificate file. OAuth 1.0 only.' /><input name='CertPassword'             desc='Personal certificate password. OAuth 1.0 only.' /><input name='GrantType'                desc='Authorization grant type. OAuth 2.0 only.' values='CODE,PASSWORD,CLIENT,REFRESH' /><input name='PostData'                 desc='The HTTP POST data.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name=logfile                   desc='Specifies a file where the request and response XML are logged.'/><output name='OAuthAccessToken'        desc='The access token.'/><output name='OAuthAccessTokenSecret'  desc='The access token secret.'/><output name='OAuthRefreshToken'       desc='A token that may be used to obtain a new access token.'/><output name='ExpiresIn'               desc='The remaining lifetime on the access token.'/><output name='OAuthParam:*'            desc='Other parameters sent from the server.'/></mirorel:info>";
			return a;
		}

        public void Execute(CommandArguments args)
        {
            // From here on, settings rather than args is read for the OAuth values; args is used
            // again only for AuthMode, SetSettings, dispatch and the outputs.
            BuilderState settings = args.CreateItem();
            settings.CopyFrom(args.GetVariables());
            OAuthSettingsCopier.CopySettings(args, settings);
            // A missing grant type becomes CODE before the OAuth settings are loaded, so
            // LoadOAuthSettings and the context are given a grant type.
            if (StringHelper.IsNullOrEmpty(settings.GetValue("granttype")))
            {
                settings.PutValue("granttype", "CODE");
            }
            OAuthFlow.LoadOAuthSettings(settings);
            // Checked after the connection copy and LoadOAuthSettings, so the URL may come from
            // either the variables or the connection. If neither supplies one, the command stops
            // here before the context is built.
            if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthAccessTokenUrl")))
            {
               throw new CompileException("OAuthOps", "The attribute OAuthAccessTokenUrl is required by GetAccessToken.");
            }

            OAuthContext oauth = OAuthContext.CreateFromParameters(settings);
            oauth.SetSettings(args);
            NameValueStore parameters = oauth.GetParameters();
            // OAuthParam:* values from settings form the starting set, and the loop below adds the
            // context's own parameters to it.
            NameValueStore extraParameters = StringHelper.UZ(settings, "OAuthParam:*");
            KeyEnumerator keys = parameters.i();
            while (keys.Dn())
            {
                // extraParameters is created on first need. When no OAuthParam:* values were found
                // and the context has no keys either, it is still null when passed to
                // SetParameters.
                if (extraParameters == null)
                {
                    extraParameters = new NameValueStore();
                }
                Object key = keys.DS();
                // A key already present from OAuthParam:* is not passed to s, so an explicitly
                // given parameter keeps its value over the context's entry of the same name.
                if (!(extraParameters.ContainsKey(key)))
                {
                    extraParameters.s(key, parameters.r(key));
                }
            }
            oauth.SetParameters(extraParameters);
            string style = oauth.GetGrantType();
            // The client grant, matched case-insensitively, gets useBasicAuthToGetToken only when
            // there is no user and no other options; a caller-supplied user or OtherOptions leaves
            // the options unchanged.
            if (TextHelper.EqualsIgnoreCase(style, "client") && StringHelper.IsNullOrEmpty(oauth.GetUser()) && StringHelper.IsNullOrEmpty(oauth.GetOtherOptions()))
            {
                oauth.SetOtherOptions("useBasicAuthToGetToken");
            }

            string authmode = StringHelper.IfEmpty(args.GetVariable("AuthMode"), "Web").ToUpper();

            // The client grant never takes the App path: AuthMode APP with GrantType CLIENT still
            // dispatches with 0. Only APP with another grant type checks for an HTTP context and
            // dispatches with 1.
            if (authmode.Equals("APP") && !(TextHelper.EqualsIgnoreCase(style, "client")))
            {
                if (HasHttpContext())
                {
                    throw new CompileException("OAuth", "HTTP context should be null when App mode is set.");
                }
                OAuthFlow.DispatchTokenRequest(oauth, args, true, 1);
            }
            else
            {
                OAuthFlow.DispatchTokenRequest(oauth, args, true, 0);
            }

            // Token and secret are set only when non-empty, so a flow that yields no secret leaves
            // OAuthAccessTokenSecret unset rather than empty.
            if (!StringHelper.IsNullOrEmpty(oauth.GetToken()))
            {
                args.SetProperty("OAuthAccessToken", oauth.GetToken());
            }
            if (!StringHelper.IsNullOrEmpty(oauth.GetTokenSecret()))
            {
                args.SetProperty("OAuthAccessTokenSecret", oauth.GetTokenSecret());
            }

            // Each parameter on the context after dispatch is mapped by case-insensitive name:
            // expires_in goes to ExpiresIn, refresh_token to OAuthRefreshToken, and anything else
            // to OAuthParam: plus its name, so scope becomes OAuthParam:scope.
            KeyEnumerator resultKeys = oauth.GetParameters().i();
            while (resultKeys.Dn())
            {
                string name = (string)resultKeys.DS();                
                if (TextHelper.EqualsIgnoreCase(name, "expires_in"))
                {
                    args.SetProperty("ExpiresIn",(string)oauth.GetParameters().r(name));
                }
                else if (TextHelper.EqualsIgnoreCase(name, "refresh_token"))
                {
                    args.SetProperty("OAuthRefreshToken", (string)oauth.GetParameters().r(name));
                }
                else
                {
                    args.SetProperty("OAuthParam:" + name, (string)oauth.GetParameters().r(name));
                }
            }
            // Runs after every property above has been set on args.
            args.PushResult();
        }

        /// <summary>
        /// Same reflection check as the authorize command: true only when
        /// System.Web.HttpContext.Current is non-null, false on any exception.
        /// </summary>
        private static Boolean HasHttpContext()
        {
            try
            {
                System.Reflection.Assembly assembly = System.Reflection.Assembly.LoadWithPartialName("System.Web");
                byte[] publicKeyToken = assembly.GetName().GetPublicKeyToken();

                System.Text.StringBuilder keyToken = new System.Text.StringBuilder();
                for (int i = 0; i < publicKeyToken.Length; i++)
                {
                    keyToken.Append(publicKeyToken[i].ToString("x2"));
                }
                
                string name = "System.Web.HttpContext, System.Web, Version=" +
                System.Environment.Version.Major + "." + System.Environment.Version.Minor + ".0.0, Culture=neutral, PublicKeyToken=" + keyToken.ToString();
                Type contextType = Type.GetType(name);
                var currentProperty  = contextType.GetProperty("Current");
                Object current  = currentProperty.GetValue(null, null);
                return current != null;
            }
            catch
            {
                return false;
            }
        }

    }
}
