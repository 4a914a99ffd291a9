using System;
using System.Diagnostics;
using System.Globalization;
using System.Net;
using System.Text;

namespace Twitter.Connector
{
    /// <summary>
    /// The OAuth exchanges with the service. OAuth 1.0a: a request token (with the callback
    /// location), the user's authorization in a browser, then the access token for the request
    /// token and its verifier; the access token and secret end up in Callback and Source.
    /// OAuth 2.0 (OAuthVersion "2.0"): the client-credentials grant at the token URL held in
    /// ConsumerKey, with the client id and secret as basic credentials; the bearer token ends up
    /// in Callback and the grant type in LastError.
    /// </summary>
    internal static class OAuthFlow
    {
        internal static string RequestTokenUrl = "https://api.twitter.com/oauth/request_token";
        internal static string AuthorizeUrl = "https://api.twitter.com/oauth/authorize";
        internal static string AccessTokenUrl = "https://api.twitter.com/oauth/access_token";

        /// <summary>
        /// Gets an access token for the user and password of the context (xAuth) and keeps it on
        /// the settings, which then sign the following requests.
        /// </summary>
        public static void GetXAuthToken(OAuthSettings settings, IOperationContext context, bool sign)
        {
            TwitterConnector connector = (TwitterConnector)settings;
            connector.Callback("");
            connector.Source("");
            ItemBag parameters = new ItemBag();
            parameters.Add("x_auth_mode", "client_auth");
            parameters.Add("x_auth_username", context.GetInput("user"));
            parameters.Add("x_auth_password", context.GetInput("password"));
            ReadTokens(connector, Post(connector, context, AccessTokenUrl, parameters));
        }

        /// <summary>
        /// Runs an OAuth exchange. mode 1: the whole 1.0a flow, with the browser and a listener at
        /// the callback location. mode 0: the access token for the request token in Callback and
        /// the verifier of the context (or, without a request token, for user and password); with
        /// OAuthVersion "2.0", the client-credentials grant.
        /// </summary>
        public static void RunExchange(OAuthSettings settings, IOperationContext context, bool sign, int mode)
        {
            TwitterConnector connector = (TwitterConnector)settings;
            try
            {
                if (settings.OAuthVersion() == "2.0")
                {
                    ClientCredentials(connector, context);
                    return;
                }
                if (mode == 1)
                {
                    string url = GetUserAuthorizationURL(connector, context, sign);
                    string verifier = WaitForVerifier(connector, context, url);
                    Exchange(connector, context, verifier);
                    return;
                }
                if (StringHelper.IsNullOrEmpty(connector.Callback()))
                {
                    GetXAuthToken(settings, context, sign);
                    return;
                }
                connector.Source(StringHelper.IfEmpty(context.GetInput("authkey"), context.GetInput("secret_key")));
                Exchange(connector, context, StringHelper.IfEmpty(context.GetInput("verifier"), context.GetInput("oauth_verifier")));
            }
            finally
            {
                connector.ExtraParameters().Remove("oauth_callback");
                connector.ExtraParameters().Remove("oauth_verifier");
            }
        }

        /// <summary>
        /// Gets a request token for the callback location and returns the URL at which the user
        /// authorizes it; the request token and its secret are left in Callback and Source.
        /// </summary>
        public static string GetUserAuthorizationURL(OAuthSettings settings, IOperationContext context, bool sign)
        {
            TwitterConnector connector = (TwitterConnector)settings;
            connector.Callback("");
            connector.Source("");
            connector.ExtraParameters().Add("oauth_callback", StringHelper.IfEmpty(connector.Location(), "oob"));
            string response = Post(connector, context, RequestTokenUrl, new ItemBag());
            connector.ExtraParameters().Remove("oauth_callback");
            ReadTokens(connector, response);
            return AuthorizeUrl + "?oauth_token=" + TwitterConnectorBase.UrlEncode(connector.Callback());
        }

        private static void Exchange(TwitterConnector connector, IOperationContext context, string verifier)
        {
            if (!StringHelper.IsNullOrEmpty(verifier))
                connector.ExtraParameters().Add("oauth_verifier", verifier);
            string response = Post(connector, context, AccessTokenUrl, new ItemBag());
            connector.ExtraParameters().Remove("oauth_verifier");
            ReadTokens(connector, response);
        }

        /// <summary>
        /// Opens the authorization URL in the browser (launch_browser_cmd when given) and waits at
        /// the callback location for the service's redirect with oauth_verifier.
        /// </summary>
        private static string WaitForVerifier(TwitterConnector connector, IOperationContext context, string url)
        {
            string location = connector.Location();
            using (HttpListener listener = new HttpListener())
            {
                Uri callback = new Uri(location);
                listener.Prefixes.Add(callback.GetLeftPart(UriPartial.Path).TrimEnd('/') + "/");
                listener.Start();
                string command = context.GetInput("launch_browser_cmd");
                if (StringHelper.IsNullOrEmpty(command))
                    Process.Start(url);
                else
                    Process.Start(command, url);
                HttpListenerContext request = listener.GetContext();
                string verifier = request.Request.QueryString["oauth_verifier"];
                string message = StringHelper.IsNullOrEmpty(verifier) ? connector.FailureMessage() : connector.SuccessMessage();
                byte[] page = Encoding.UTF8.GetBytes("<html><body>" + WebUtility.HtmlEncode(message) + "</body></html>");
                request.Response.ContentType = "text/html; charset=utf-8";
                request.Response.OutputStream.Write(page, 0, page.Length);
                request.Response.Close();
                if (StringHelper.IsNullOrEmpty(verifier))
                    throw new ConnectorException("401", message);
                return verifier;
            }
        }

        private static void ClientCredentials(TwitterConnector connector, IOperationContext context)
        {
            string tokenUrl = connector.ConsumerKey();
            string basic = Convert.ToBase64String(Encoding.UTF8.GetBytes(
                TwitterConnectorBase.UrlEncode(context.GetInput("oauth_client_id")) + ":" + TwitterConnectorBase.UrlEncode(context.GetInput("oauth_client_secret"))));
            ExecutionContext2 settings = context.NewRecord();
            StringHelper.CopyValues(context.GetExecutionContext(), settings, true);
            settings.SetValue("authorization", "Basic " + basic);
            RequestInfo info = new RequestInfo(settings);
            RequestBuilder builder = new RequestBuilder(info);
            string response;
            try
            {
                response = connector.ExecuteRequest(builder, info, settings, "POST", tokenUrl, connector.ExtraParameters(), context, false, null, true);
            }
            catch (ConnectorException)
            {
                connector.Status(connector.LastResponse());
                throw;
            }
            object root = JsonReader.Parse(response);
            connector.Callback(JsonReader.ValueAt(root, "/json/access_token"));
            connector.LastError(Convert.ToString(connector.ExtraParameters().Get("grant_type"), CultureInfo.InvariantCulture));
        }

        private static string Post(TwitterConnector connector, IOperationContext context, string url, ItemBag parameters)
        {
            ExecutionContext2 settings = context.NewRecord();
            StringHelper.CopyValues(context.GetExecutionContext(), settings, true);
            RequestInfo info = new RequestInfo(settings);
            RequestBuilder builder = new RequestBuilder(info);
            try
            {
                return connector.ExecuteRequest(builder, info, settings, "POST", url, parameters, context, false, null, true);
            }
            catch (ConnectorException)
            {
                connector.Status(connector.LastResponse());
                throw;
            }
        }

        /// <summary>oauth_token and oauth_token_secret of a form-encoded answer into Callback and Source.</summary>
        private static void ReadTokens(TwitterConnector connector, string response)
        {
            foreach (string pair in (response ?? "").Trim().Split('&'))
            {
                int eq = pair.IndexOf('=');
                if (eq < 0) continue;
                string key = Uri.UnescapeDataString(pair.Substring(0, eq));
                string value = Uri.UnescapeDataString(pair.Substring(eq + 1));
                if (key == "oauth_token") connector.Callback(value);
                else if (key == "oauth_token_secret") connector.Source(value);
            }
            if (StringHelper.IsNullOrEmpty(connector.Callback()))
            {
                connector.Status(response);
                throw new ConnectorException("401", "No OAuth token in the response of the service.");
            }
        }
    }
}
