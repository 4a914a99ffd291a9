/*
 * Obtains a Facebook OAuth 2.0 access token and can exchange it for a longer-lived one. Execute
 * sets up an OAuthRequest with the Graph API token endpoint for the requested version and runs the
 * AuthFlow, first building an authorization URL in App mode. When the returned expiry is short and
 * extension is requested with a client id and secret, it posts an fb_exchange_token request
 * through GraphApiClient, which is given this handler. The ExpiresIn output is then written from
 * the response, and CollectOutput copies the returned access_token into the token outputs. Execute
 * must run first because CollectOutput relies on the requestContext field it stores.
 */
using System;
using System.Security.Cryptography;
using Microsoft.VisualBasic;
namespace FacebookConnector {
    class OAuthConnector : OperationBase, IRequestHandler, IOAuthProvider {
      /// <summary>
      /// Returns the descriptor of the OAuth inputs (scope, auth mode, grant type, client
      /// credentials, callback, network settings) and of the OAuthAccessToken and ExpiresIn
      /// outputs.
      /// </summary>
      public string GetDescription() {
          TextBuilder builder = new TextBuilder();
          builder.Append("<mirorel:info desc='Get access token or get new access token by refresh token.'>");
            builder.Append("<input name='Scope' desc='The specific permissions request from the user.'/>");
            builder.Append("<input name='Extend_Access_Token' desc='Boolean indicating whether or not to automatically extend the access token. A client_id and client_secret must also be specified for this to work. Only available for OAUTH.' default='true'/>");
            builder.Append("<input name='AuthMode' desc='The mode to get auth request. If you choose the App mode. It will launch your browser and auth your account. Only available for OAUTH.' values='App,Web' def='Web'/>");
            builder.Append("<input name='Auth_Type' desc='An optional parameter to pass Facebook. Set the value to rerequest to request the same permissions again if the user declined some of them.'/>");
            builder.Append("<input name='verifier' desc='The verifier code.'/>");
            builder.Append("<input name='client_id' desc='The client id.'/>");
            builder.Append("<input name='client_secret' desc='The client secret'/>");
            builder.Append("<input name='callback_url' desc='The callback URL.'/>");
            builder.Append("<input name='grant_type' values='Code,Password,Client,Refresh' default='Code' desc='Authorization grant type.'/>");
            builder.Append($"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
            builder.Append("<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
            builder.Append("<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
            builder.Append("<input name='logfile'           desc='The file where exchanged/transferred data is logged.'/>");
            builder.Append("<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>");
            builder.Append("<input name=internalconfig#     desc='Sets an internal configuration setting.'/>");
            builder.Append("<output name='OAuthAccessToken' desc='The access token.'/>");
            builder.Append("<output name='ExpiresIn' desc='The remaining lifetime on the access token.'/>");
            builder.Append("</mirorel:info>");
          return builder.ToString();
      }
      
      
      public void Execute(IRequestContext pLstInputs) {
            this.requestContext = pLstInputs;
            var oauthUtils = OAuthRequest.yx(pLstInputs);
            oauthUtils.V("2.0");
            string version = !Strings.IsNullOrEmpty(pLstInputs.GetInput("version")) ? pLstInputs.GetInput("version") : "2.2";
            oauthUtils.F(string.Format("https://graph.facebook.com/v{0}/oauth/access_token", version));
            oauthUtils.Fu("Facebook Authorization Successful!");
            oauthUtils.Fn("Facebook Authorization Failed!");
            // AuthMode defaults to "Web" and is upper-cased, so "app", "App" and "APP" all select
            // the App branch.
            string authmode = Strings.xU(pLstInputs.GetInput("AuthMode"), "Web").ToUpper();
            String oauthtokenstring = "";
            // A non-empty state input is placed into the OAuth request's parameter table before
            // the flow runs.
            if(!Strings.IsNullOrEmpty(pLstInputs.GetInput("state"))){
              oauthUtils.rc().O("state", pLstInputs.GetInput("state"));
            }
            try {
              if(authmode.Equals("APP")){
                AuthorizationUrl.BuildAuthorizationUrl(oauthUtils, pLstInputs);
                if(Strings.IsNullOrEmpty(pLstInputs.GetInput("callback_url"))){
                  oauthUtils.C("http://localhost:33333/");
                }
                AuthFlow.u(oauthUtils, pLstInputs, true, 1);
              }else {
                AuthFlow.u(oauthUtils, pLstInputs, true, 0);
              }
            }catch (Exception e) {
              // Any failure in the flow is formatted as JSON together with the ApiConstants error
              // message and code paths and rethrown as ConnectorException, so the steps below run
              // only after a successful flow.
              String responseSchema = ErrorFormatter.e(oauthUtils.rk(), "json", "", Strings.LT(e), Strings.Lv(ApiConstants.ErrorMessagePaths), Strings.Lv(ApiConstants.ErrorCodePaths), null);
              throw new ConnectorException(responseSchema);
            }
            // Stays 0 when the response has no "expires" key, which counts as a short lifetime
            // below; a non-numeric value makes int.Parse throw.
            int expires = 0;
            if(oauthUtils.rc().ContainsKey("expires")){
              expires = int.Parse(((string)oauthUtils.rc().M("expires")));
            }
            // 3600 * 24 is 86400 seconds, one day. A lifetime of, for example, 7200 seconds
            // qualifies for extension, while 90000 does not.
            if(!Strings.IsNullOrEmpty(pLstInputs.GetInput("Extend_Access_Token")) && expires < 3600 * 24){  // Need to extend access token
              string extend_access_token = pLstInputs.GetInput("Extend_Access_Token").ToLower();
              // Extension is requested by "true", "t" or "1" in any letter case, and it also needs
              // non-empty client_id and client_secret inputs.
              if((extend_access_token.Equals("true") || extend_access_token.Equals("t") || extend_access_token.Equals("1")) 
                    && !Strings.IsNullOrEmpty(pLstInputs.GetInput("client_id")) && !Strings.IsNullOrEmpty(pLstInputs.GetInput("client_secret"))){
                var request = new HttpRequest(pLstInputs.iK());
                request.Pn("application/x-www-form-urlencoded");
                request.GT(string.Format("https://graph.facebook.com/v{0}/oauth/access_token", version));
                var wrapper = new HttpRequestWrapper(request);
                // The form body carries fb_exchange_token, grant_type=fb_exchange_token,
                // client_id, client_secret and redirect_uri, each value escaped through Strings.vR
                // and taken from the OAuth request object.
                wrapper.A(string.Format("fb_exchange_token={0}&grant_type=fb_exchange_token&client_id={1}&client_secret={2}&redirect_uri={3}", 
                        Strings.vR(oauthUtils.rr()), Strings.vR(oauthUtils.S()), Strings.vR(oauthUtils.H()), Strings.vR(oauthUtils.rn())));
                var encoder = new FormEncoder();
                oauthtokenstring = encoder.c(wrapper);

                // The client is given this handler, so the exchanged token's response reaches
                // CollectOutput.
                var client = new GraphApiClient(pLstInputs);
                client.V(this);
                client.F(oauthtokenstring, new NameValueTable(), "/json", true);
                // Reports 3600 * 24 * 30 = 2592000 seconds, or 30 days. This is a fixed figure,
                // not a value read from the exchange response.
                requestContext.SetOutput("ExpiresIn", "" + 3600 *24 * 30); // 30 days
              }
            }
            // If the first flow's response holds an "expires" key, its value overwrites ExpiresIn,
            // including the 30-day figure set above.
            NameValueTable response = oauthUtils.rc();
            if(response!=null && response.G()>0){
              KeyCursor cursor = response.y();
              while(cursor.wD()) {
                string key = (string)cursor.wf();
                if(key.Equals("expires")){
                  pLstInputs.SetOutput("ExpiresIn", ((string)response.M(key)));
                }
              }
            }  
            requestContext.iU();
      }
      /// <summary>
      /// Uses the requestContext field stored by Execute as the target, and pLstInputs as the
      /// source of the response values.
      /// </summary>
      public void CollectOutput(IRequestContext pLstInputs) {
            requestContext.SetOutput("OAuthAccessToken", pLstInputs.iL().GetValue("access_token"));
            // The refresh token output is filled from the same access_token value as
            // OAuthAccessToken.
            requestContext.SetOutput("oauthrefreshtoken", pLstInputs.iL().GetValue("access_token"));
      }
    }
}
