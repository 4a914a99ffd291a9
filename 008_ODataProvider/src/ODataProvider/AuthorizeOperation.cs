/*
 * Implements an OAuth token command. Describe returns fixed markup listing the command's inputs
 * and outputs. Execute builds an OAuthContext from the command arguments and hands it to
 * OAuthFlow.DispatchTokenRequest, with the authmode variable choosing the last argument: APP
 * passes 1 and every other value passes 0. Before the APP path runs, HasHttpContext uses
 * reflection to check whether a System.Web request context is current. If one is, the command
 * stops with a CompileException.
 */
using System;
using System.Data;
using System.IO;

namespace ODataProvider
{
    internal class AuthorizeOperation : ConnectionCommandBase
    {

		/// <summary>
		/// Passes each fragment of the descriptor markup to the builder in the order shown and
		/// returns the builder's ToString result, so every call yields the same text. Execute does
		/// not read this text and applies its own default for authmode.
		/// </summary>
		public String Describe()
		{

			CamlStringBuilder builder = new CamlStringBuilder();
			builder.vQ("<mirorel:info desc='For OAuth 1.0, exchange a request token for an access token. For OAuth 2.0, get an access token or get a new access token with the refresh token.'>");
			builder.vQ("<ns prefix=oauth name=http://www.melmetro.com/ns?OauthOps/v1/>");
			builder.vQ("<input name='authmode' desc='The OAuth authentication flow. OAuth 2.0 only. If you choose the App mode, this operation will launch your browser and prompt you to authenticate with your account credentials. Set this parameter to Web to authenticate a Web app.' def='App'/>");
			builder.vQ("<input name='access_token_url' required='true' desc='The URL to get the access token.'/>");
			builder.vQ("<input name='verifier' desc='The verifier code.'/>");
			builder.vQ("<input name='version' values='1.0,2.0' default='1.0' desc='The OAuth version.'/>");
			builder.vQ("<input name='client_id' desc='The client Id.'/>");
			builder.vQ("<input name='client_secret' desc='The client secret.'/>");
			builder.vQ("<input name='callback_url' desc='The callback URL.' />");
			builder.vQ("<input name='other_options' desc='Other options to control the behavior of OAuth.'/>");
			builder.vQ("<input name='authorize_url' desc='The URL to allow user authorization.'/>");
			builder.vQ("<input name='token' desc='The request token. OAuth 1.0 only.'/>");
			builder.vQ("<input name='token_secret' desc='The request token secret. OAuth 1.0 only.'/>");
			builder.vQ("<input name='sign_method' values='HMAC-SHA1,PLAINTEXT' default='HMAC-SHA1' desc='The signature method used to calculate the signature for OAuth 1.0.' />");
			builder.vQ("<input name='request_token_url' desc='The request URL. Required for OAuth 1.0. OAuth 1.0 only.'/>");
			builder.vQ("<input name='cert' desc='Path for the PFX personal certificate file. OAuth 1.0 only.' />");
			builder.vQ("<input name='cert_password' desc='Personal certificate password. OAuth 1.0 only.' />");
			builder.vQ("<input name='grant_type' values='Code,Password,Client,Refresh' default='Code' desc='Authorization grant type. OAuth 2.0 only.'/>");
			builder.vQ("<input name='post_data' desc='The HTTP POST data.'/>");
			builder.vQ("<input name='param:*' desc='Other parameters.'/>");
			builder.vQ("<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
			builder.vQ("<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
			builder.vQ("<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
			builder.vQ("<input name=logfile desc='Specifies a file where the request and response XML are logged.'/>");
			builder.vQ("<output name='token' desc='The access token.'/>");
			builder.vQ("<output name='token_secret' desc='The access token secret.'/>");
			builder.vQ("<output name='param:*' desc='Other parameters sent from the server.'/>");
			builder.vQ("</mirorel:info>");
			return builder.ToString();

		}

        public void Execute(CommandArguments args)
        {
            OAuthContext oauth = OAuthContext.CreateFromSettings(args);
            // A missing or empty authmode counts as Web, and the value is upper-cased, so app, App
            // and APP all take the APP branch.
            string authmode = StringHelper.IfEmpty(args.GetVariable("authmode"), "Web").ToUpper();
            if (authmode.Equals("APP"))
            {
                // App mode refuses to run while an ASP.NET request context is current; the check
                // comes before the token request is dispatched.
                if (HasHttpContext())
                {
                    throw new CompileException("OAuth", "HTTP context should be null when App mode is set.");
                }
                OAuthFlow.DispatchTokenRequest(oauth, args, false, 1);
            }
            else
            {
                OAuthFlow.DispatchTokenRequest(oauth, args, false, 0);
            }
        }

        /// <summary>
        /// Looks up System.Web.HttpContext through reflection, so no compile-time reference to
        /// System.Web is used, and reports whether its static Current property is non-null. Any
        /// failure on the way lands in the catch and yields false: System.Web not loading, the type
        /// name not resolving, or the property being absent.
        /// </summary>
        private static Boolean HasHttpContext()
        {
            try
            {
                System.Reflection.Assembly assembly = System.Reflection.Assembly.LoadWithPartialName("System.Web");
                byte[] publicKeyToken = assembly.GetName().GetPublicKeyToken();

                System.Text.StringBuilder keyToken = new System.Text.StringBuilder();
                // Renders each token byte as two lowercase hex digits, so an 8-byte token becomes
                // a 16-character string, the form an assembly-qualified name uses.
                for (int i = 0; i < publicKeyToken.Length; i++)
                {
                    keyToken.Append(publicKeyToken[i].ToString("x2"));
                }

                // The version comes from the running runtime's major and minor numbers with .0.0
                // appended; a runtime reporting 4.0.30319 gives Version=4.0.0.0.
                string name = "System.Web.HttpContext, System.Web, Version=" +
                System.Environment.Version.Major + "." + System.Environment.Version.Minor + ".0.0, Culture=neutral, PublicKeyToken=" + keyToken.ToString();
                // Type.GetType returns null when the name does not resolve; the next line then
                // throws, and the catch turns that into false.
                Type contextType = Type.GetType(name);
                var currentProperty = contextType.GetProperty("Current");
                Object current = currentProperty.GetValue(null, null);
                return current != null;
            }
            catch
            {
                return false;
            }
        }

    }
}
