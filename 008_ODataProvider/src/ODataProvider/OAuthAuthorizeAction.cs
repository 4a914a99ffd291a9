/*
 * Obtains SharePoint OAuth 2.0 tokens and publishes them as result properties. Execute builds an
 * OAuthContext from the settings and the site URL. It takes the host from siteURL and finds the
 * realm by probing the site with a Bearer request and reading its WWW-Authenticate header. Host
 * and realm must both be non-empty, or a CompileException is thrown before any token request.
 * Otherwise the access token URL and the extra client_id and resource parameters are set,
 * OAuthFlow.DispatchTokenRequest runs, and SaveTokens pushes one result.
 */
using System;

namespace ODataProvider
{
    internal class OAuthAuthorizeAction : ConnectionCommandBase
    {
        /// <summary>
        /// Placeholder {0} is filled with the realm found by ExtractRealm.
        /// </summary>
        protected internal static string AuthorizeUrlTemplate = "https://accounts.accesscontrol.windows.net/{0}/tokens/OAuth/2";
        protected internal static string SharePointResourceId = "00000003-0000-0ff1-ce00-000000000000";

        /// <summary>
        /// The authorize URL is the siteurl variable followed by "/_layouts/oauthauthorize.aspx".
        /// The callback URL and request token URL come straight from the variables.
        /// </summary>
        public static OAuthContext BuildAuthorization(CommandArguments args)
        {
            var oauth = OAuthContext.CreateFromSettings(args);
            oauth.SetVersion("2.0");
            oauth.SetAuthorizeUrl(args.GetVariable("siteurl") + "/_layouts/oauthauthorize.aspx");
            oauth.SetCallbackUrl(args.GetVariable("CallbackUrl"));
            oauth.SetSuccessMessage("SharePoint Authorization Successful!");
            oauth.SetFailureMessage("SharePoint Authorization Failed!");
            oauth.SetRequestTokenUrl(args.GetVariable("access_token_url"));
            var result = oauth;
            return result;
        }

        public static void SaveTokens(CommandArguments args, OAuthContext oauth)
        {
            args.SetProperty("OAuthAccessToken", oauth.GetToken());
            // The refresh token and expiry are looked up by name in the context's parameters and
            // cast to string.
            args.SetProperty("OAuthRefreshToken", (string)oauth.GetParameters().r(
                    "refresh_token"));
            args.SetProperty("ExpiresIn", (string)oauth.GetParameters().r("expires_in"));

            args.PushResult();
        }

        public string GetDefinition()
        {
            string str = "";
            return str;
        }

        public void Execute(CommandArguments args)
        {
            OAuthContext oauth = BuildAuthorization(args);

            string host = ExtractHost(args.GetVariable("siteURL"));
            // ExtractRealm performs a network request even when the host turns out to be empty,
            // because both values are computed before either check.
            string realm = ExtractRealm(args, args.GetVariable("siteURL"));

            if (StringHelper.IsNullOrEmpty(host))
            {
                throw new CompileException("SharePoint Exception",
                        "Retrieving SharePoint host name failed.");
            }
            if (StringHelper.IsNullOrEmpty(realm))
            {
                throw new CompileException("SharePoint Exception",
                        "Retrieving SharePoint realm failed.");
            }

            oauth.SetAccessTokenUrl(StringHelper.Format(AuthorizeUrlTemplate, new string[] { realm }));

            var parameters = new NameValueStore();
            // For example, client "abc", host "h1" and realm "r1" give client_id "abc@r1" and a
            // resource ending in "/h1@r1".
            parameters.s("client_id", args.GetVariable("client_id") + "@" + realm);
            parameters.s("resource", SharePointResourceId + "/" + host + "@" + realm);
            oauth.SetExtraParameters(parameters);
            OAuthFlow.DispatchTokenRequest(oauth, args, true, 1);

            SaveTokens(args, oauth);
        }

        protected internal static string ExtractHost(string url)
        {
            int schemeEnd = url.IndexOf("//");
            if (schemeEnd != -1)
            {
                int colon = url.IndexOf(':', schemeEnd + 2);
                int slash = url.IndexOf('/', schemeEnd + 2);
                if (colon == -1)
                {
                    return slash == -1
                            ? TextHelper.Substring(url, schemeEnd + 2)
                            : TextHelper.Substring(url, schemeEnd + 2, slash);
                }
                else
                {
                    return TextHelper.Substring(url, schemeEnd + 2, slash != -1 && slash < colon ? slash : colon);
                }
            }

            return null;
        }

        protected internal static string ExtractRealm(CommandArguments args, string siteUrl)
        {
            // The probe request is built from a new item filled from the command variables through
            // StringHelper.jL, so it uses the same connection settings as the command.
            BuilderState state = args.CreateItem();
            StringHelper.jL(args.GetVariables(), state, false);
            HttpRequest request = new HttpRequest(state);
            HttpRequestHandler handler = new HttpRequestHandler(request);

            // Exceptions from the probe are ignored, so the response headers are read whatever the
            // outcome of the GET.
            try
            {
                request.lR("Bearer");
                request.iO(siteUrl);
                handler.ExecuteGet();
            }
            catch (Exception)
            {
            }

            NameValueStore headers = handler.GetResponseHeaders();
            KeyEnumerator keys = headers.i();

            string authenticateHeader = null, realm = null;

            while (keys.Dn())
            {
                String key = (String)keys.DS();
                // Header names are matched through StringHelper.EqualsIgnoreCase; if the header appears more
                // than once, the last one wins.
                if (StringHelper.EqualsIgnoreCase("www-authenticate", key))
                {
                    authenticateHeader = (string)headers.r(key);
                }
            }

            // For example, the header Bearer realm="r1",client_id="x" splits at "," and the first
            // part yields "r1". When no part starts with "Bearer realm=", the result stays null
            // and Execute throws.
            if (!StringHelper.IsNullOrEmpty(authenticateHeader))
            {
                string[] parts = TextHelper.Split(authenticateHeader, ",");

                if (parts != null && parts.Length > 0)
                {
                    for (int i = 0; i < parts.Length; i++)
                    {
                        string part = parts[i];
                        if (part.StartsWith("Bearer realm="))
                        {
                            realm = TextHelper.Substring(part, 13);
                            if (realm.StartsWith("\""))
                            {
                                // A leading quote causes both the first and the last character to
                                // be dropped, which removes the closing quote as well.
                                realm = TextHelper.Substring(realm, 1, realm.Length - 1);
                            }
                        }
                    }
                }
            }

            return realm;
        }
    }
}
