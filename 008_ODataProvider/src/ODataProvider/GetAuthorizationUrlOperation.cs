/*
 * Builds the user authorization URL for an OAuth flow and returns it together with any request
 * token data. Execute gathers settings the same way as the access-token command and requires an
 * authorization URL and a client id. It then builds an OAuthContext, merges OAuthParam:* values
 * with its parameters, and calls OAuthFlow.BuildRequestUrl. The URL, token, secret and, for OAuth
 * 1.0, each parameter are set on args before PushResult.
 */
using System;
using System.IO;


namespace ODataProvider
{
    internal class GetAuthorizationUrlOperation : ConnectionCommandBase 
    {

		/// <summary>
		/// Returns fixed descriptor text unchanged on every call; Execute does not read it.
		/// </summary>
		public String Describe()
		{
            String a = "<mirorel:info desc='Generates the user authorization URL. OAuth 2.0 will not access the network in this operation.'><ns name=http://www.melmetro.com/ns?OauthOps/v2/><input name='OAuthAuthorizationUrl'  desc='The URL where the user logs into the service and grants permissions to the application. In OAuth 1.0, if permissions are granted the request token is authorized.' /><input name='OAuthClientId'          desc='The client Id obtained when you register an app. Also called a consumer key.' /><input name='OAuthVersion'           desc='The OAuth version.' values='1.0,2.0' /><input name='CallbackUrl'            desc='The URL to be used as a trusted redirect URL, where the user will return with the token that verifies that they have granted your app access. This value must match the callback URL you specify when you register an app. Note that your data source may additionally require the port.' default='http://127.0.0.1/' /><input name='OAuthClientSecret'      desc='The client secret obtained when you register an app. Also called a consumer secret.'/><input name='OtherOptions'           desc='Other options to control the behavior of OAuth.'/><input name='OAuthParam:*'           desc='Other parameters. OAuth 1.0 only.'/><input name='OAuthRequestTokenUrl'   desc='The URL where the request for the request token is made. OAuth 1.0 only. Required for OAuth 1.0.'/><input name='SignMethod'             desc='The signature method used to calculate the signature for OAuth 1.0.' values='HMAC-SHA1,RSA-SHA1,PLAINTEXT' default='HMAC-SHA1' /><input name='Cert'                   desc='Path for the personal certificate PFX file. OAuth 1.0 only.' /><input name='CertPassword'           desc='Personal certificate password. OAuth 1.0 only.' /><input name='ResponseType'           desc='The desired authorization grant type. OAuth 2.0 only.' values='CODE,IMPLICIT' default='CODE' /><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name=logfile                  desc='Specifies a file where the request and response XML are logged.'/><output name='Url'                   desc='The URL used to authorize the user.'/><output name='OAuthAccessToken'      desc='The request token. OAuth 1.0 only.'/><output name='OAuthTokenSecret'      desc='The request token secret. OAuth 1.0 only.'/><output name='OAuthParam:*'          desc='Other parameters sent from the server. OAuth 1.0 only.'/></mirorel:info>";
			return a;
		}

        public void Execute(CommandArguments args)
        {
            BuilderState settings = args.CreateItem();
            settings.CopyFrom(args.GetVariables());
            OAuthSettingsCopier.CopySettings(args, settings);
            OAuthFlow.LoadOAuthSettings(settings);
            // Both checks run after the connection copy and LoadOAuthSettings, so values supplied
            // only on the connection satisfy them.
            if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthAuthorizationUrl")))
            {
                throw new CompileException("OAuthOps", "The attribute OAuthAuthorizationUrl is required by GetUserAuthorizationURL.");
            }
            
           // Either OAuthClientId or client_id is enough; the command fails only when both are
           // empty.
           if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthClientId")) && StringHelper.IsNullOrEmpty(settings.GetValue("client_id")))
            {
                throw new CompileException("OAuthOps", "The attribute OAuthClientId is required by GetUserAuthorizationURL.");
            }

            OAuthContext oauth = OAuthContext.CreateFromParameters(settings);
            oauth.SetSettings(args);
            NameValueStore parameters = oauth.GetParameters();
            NameValueStore extraParameters = StringHelper.UZ(settings, "OAuthParam:*");
            // Same merge as in the access-token command: keys already present from OAuthParam:*
            // are kept, and extraParameters is created on first need.
            KeyEnumerator keys = parameters.i();
            while (keys.Dn())
            {
                if (extraParameters == null)
                {
                    extraParameters = new NameValueStore();
                }
                Object key = keys.DS();
                if (!(extraParameters.ContainsKey(key)))
                {
                    extraParameters.s(key, parameters.r(key));
                }
            }
            oauth.SetParameters(extraParameters);
            // The returned URL is published under the url property whatever the OAuth version.
            String url = OAuthFlow.BuildRequestUrl(oauth, args, true);
            args.SetProperty("url", url);
            // Token and secret are set only when non-empty; the secret goes to OAuthTokenSecret
            // here, not OAuthAccessTokenSecret.
            if (!StringHelper.IsNullOrEmpty(oauth.GetToken()))
            {
                args.SetProperty("OAuthAccessToken", oauth.GetToken());
            }
            if (!StringHelper.IsNullOrEmpty(oauth.GetTokenSecret()))
            {
                args.SetProperty("OAuthTokenSecret", oauth.GetTokenSecret());
            }
            // Parameters are echoed only when OAuthVersion is exactly 1.0; the comparison is
            // case-sensitive, and 2.0 skips the block.
            if (settings.GetValue("OAuthVersion").Equals("1.0"))
            {
                KeyEnumerator keySet = oauth.GetParameters().i();
                while (keySet.Dn())
                {
                    String key = (String)keySet.DS();
                    // A key such as OAuthParam:scope is cut after its first colon to scope, and
                    // the value is then read with the shortened key. A key whose only colon sits
                    // at index 0 keeps its full name.
                    if (key.IndexOf(':') > 0)
                    {
                        key = TextHelper.Substring(key, key.IndexOf(':') + 1);
                    }
                    args.SetProperty("OAuthParam:" + key, (String)oauth.GetParameters().r(key));
                }
            }
            args.PushResult();
        }

    }
}
