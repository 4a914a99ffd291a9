// The part's OAuth steps, written from their callers (FeedRequestBase, GetAccessTokenOperation in
// XPathHelper.cs): the Authorization header of a request (OAuth 1.0 signature or OAuth 2.0 bearer
// token), the mapping of the operation's inputs onto the context's settings, and the token request.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Net;
    using System.Security.Cryptography;
    using System.Text;

    /// <summary>
    /// Holds no state: every value comes from, or goes into, the OAuthContext passed in. Sign reads
    /// the token that i stores, and i's OAuth 1.0 path signs with the token pair already in the
    /// context before it replaces that pair.
    /// </summary>
    internal static class OAuthSigner
    {
        /// <summary>The Authorization header value for a request.</summary>
        public static string Sign(OAuthContext c, string method, string url)
        {
            // Only the exact text 2.0 selects a bearer token. Any other version, including an
            // empty one, falls through to an OAuth 1.0 signature.
            if ("2.0".Equals(c.GetVersion()))
            {
                // An empty token throws before any header is built, so no request leaves with a
                // bare Bearer prefix.
                if (StringUtil2.IsNullOrEmpty(c.GetToken()))
                {
                    throw OAuthMessages.CreateOAuthException("OAuth", "No token specified in Token property.");
                }
                return "Bearer " + c.GetToken();
            }
            // An empty method is signed as GET. No verifier is passed here, so oauth_verifier
            // enters a signature only in the token request that i makes.
            return "OAuth " + Signature10(c, StringUtil2.IfEmpty(method, "GET"), url, c.GetToken(), c.GetTokenSecret(), null);
        }

        /// <summary>The operation's inputs (OAuthClientId, OAuthAccessTokenUrl, ...) under the context's names (client_id, access_token_url, ...).</summary>
        public static void a(ConfigReader d)
        {
            // Each pair holds an input name and the context name its value is copied to.
            string[][] names =
            {
                new[] { "OAuthVersion", "version" }, new[] { "OAuthClientId", "client_id" },
                new[] { "OAuthClientSecret", "client_secret" }, new[] { "OAuthAccessToken", "token" },
                new[] { "OAuthAccessTokenSecret", "token_secret" }, new[] { "OAuthRefreshToken", "refresh_token" },
                new[] { "OAuthAccessTokenUrl", "access_token_url" }, new[] { "OAuthAuthorizationUrl", "authorize_url" },
                new[] { "OAuthRequestTokenUrl", "request_token_url" }, new[] { "CallbackUrl", "callback_url" },
                new[] { "GrantType", "grant_type" }, new[] { "SignMethod", "sign_method" }, new[] { "Verifier", "verifier" },
                new[] { "OtherOptions", "other_options" }, new[] { "PostData", "post_data" }, new[] { "Scope", "scope" },
            };
            foreach (string[] n in names)
            {
                // A value is copied only when the input has one and the context name is still
                // empty, so a value already under the context name wins. For example,
                // OAuthClientId=abc with client_id empty pushes client_id=abc, but with
                // client_id=xyz nothing changes.
                if (!StringUtil2.IsNullOrEmpty(d.Get(n[0])) && StringUtil2.IsNullOrEmpty(d.Get(n[1])))
                {
                    d.Push(n[1], d.Get(n[0]));
                }
            }
            // Every input whose name starts with OAuthParam:, in any letter case, becomes a param:
            // entry. Substring(11) strips those eleven characters, so OAuthParam:foo gives
            // param:foo.
            foreach (string name in d.GetNames())
            {
                if (name.StartsWith("OAuthParam:", StringComparison.OrdinalIgnoreCase))
                {
                    d.Push("param:" + name.Substring(11), d.Get(name));
                }
            }
        }

        /// <summary>
        /// Asks the access-token URL for a token and keeps it, with the other values the server
        /// sends, in the context. Mode 1 (App) would open a browser for the user's consent, which
        /// this build has no browser for: there the verifier must be given.
        /// </summary>
        public static void i(OAuthContext c, ConfigSource source, bool getToken, int mode)
        {
            // Both versions post to this URL, so it is checked before the version picks the flow.
            if (StringUtil2.IsNullOrEmpty(c.GetAccessTokenUrl()))
            {
                throw OAuthMessages.CreateOAuthException("OAuth", "No access token URL specified.");
            }
            // The OAuth 1.0 reply is read as form-encoded pairs, not JSON.
            if ("1.0".Equals(c.GetVersion()))
            {
                if (StringUtil2.IsNullOrEmpty(c.GetVerifier()))
                {
                    throw OAuthMessages.CreateOAuthException("OAuth", "The verifier property must be set before calling this method.");
                }
                // Signed with the request token and secret still in the context, plus the
                // verifier. The posted body is empty.
                string header = "OAuth " + Signature10(c, "POST", c.GetAccessTokenUrl(), c.GetToken(), c.GetTokenSecret(), c.GetVerifier());
                string body = Post(c.GetAccessTokenUrl(), "", header);
                // Each pair is unescaped. oauth_token and oauth_token_secret replace the context's
                // token pair, so a later Sign uses them; any other pair goes into the context's
                // parameters.
                foreach (string pair in body.Split('&'))
                {
                    int eq = pair.IndexOf('=');
                    // Pairs with no '=' or with an empty name are skipped.
                    if (eq <= 0) continue;
                    string name = Uri.UnescapeDataString(pair.Substring(0, eq));
                    string value = Uri.UnescapeDataString(pair.Substring(eq + 1));
                    if (name == "oauth_token") c.SetToken(value);
                    else if (name == "oauth_token_secret") c.SetTokenSecret(value);
                    else c.GetParameters().Put(name, value);
                }
                return;
            }
            // An empty grant type means CODE. Upper-casing makes the match ignore case, so refresh
            // selects REFRESH.
            string grant = StringUtil2.IfEmpty(c.GetGrantType(), "CODE").ToUpperInvariant();
            StringBuilder form = new StringBuilder();
            switch (grant)
            {
                case "CODE":
                    // In OAuth 2.0 the verifier property carries the authorization code.
                    if (StringUtil2.IsNullOrEmpty(c.GetVerifier()))
                    {
                        throw OAuthMessages.CreateOAuthException("OAuth", "No AuthorizationCode specified.");
                    }
                    Field(form, "grant_type", "authorization_code");
                    Field(form, "code", c.GetVerifier());
                    // Field drops empty values, so redirect_uri is sent only when a callback URL
                    // is set.
                    Field(form, "redirect_uri", c.GetCallbackUrl());
                    break;
                case "PASSWORD":
                    Field(form, "grant_type", "password");
                    Field(form, "username", c.GetUser());
                    Field(form, "password", c.GetPassword());
                    break;
                case "CLIENT":
                    Field(form, "grant_type", "client_credentials");
                    break;
                case "REFRESH":
                    // Unlike the other grants, a refresh without a refresh token throws instead of
                    // posting.
                    if (StringUtil2.IsNullOrEmpty(c.GetRefreshToken()))
                    {
                        throw OAuthMessages.CreateOAuthException("OAuth", "RefreshToken is required to refresh the access token.");
                    }
                    Field(form, "grant_type", "refresh_token");
                    Field(form, "refresh_token", c.GetRefreshToken());
                    break;
                default:
                    throw OAuthMessages.CreateOAuthException("OAuth", "Invalid authorization grant type.");
            }
            // Scope is added for every grant type and left out when empty.
            Field(form, "scope", c.GetScope());
            string authorization = null;
            // Only this exact option puts the client id and secret into a Basic header, as base64
            // of id:secret (id a and secret b encode a:b). Otherwise both travel in the form body.
            if ("useBasicAuthToGetToken".Equals(c.GetOtherOptions()))
            {
                authorization = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(c.GetClientId() + ":" + c.GetClientSecret()));
            }
            else
            {
                Field(form, "client_id", c.GetClientId());
                Field(form, "client_secret", c.GetClientSecret());
            }
            // Every entry of the context's parameters becomes an extra form field. After an
            // earlier call of i, these are the values that call's response left behind.
            DictionaryCursor extra = c.GetParameters().GetCursor();
            while (extra.MoveNext())
            {
                Field(form, (string)extra.GetCurrent(), (string)c.GetParameters().Get(extra.GetCurrent()));
            }
            JsonNavigator json = new JsonNavigator();
            json.B(Post(c.GetAccessTokenUrl(), form.ToString(), authorization));
            // The response fields go into a fresh map that replaces the context's parameters, so
            // nothing from earlier calls survives it.
            global::ColumnMap parameters = new global::ColumnMap();
            json.N("/json");
            for (int n = 1; n <= json.R(); n++)
            {
                json.N("/json/[" + n + "]");
                parameters.Put(json.GetName(), json.p());
                json.N("/json");
            }
            // access_token moves into the token, so Sign uses it. Every other field of the
            // response stays in the parameters.
            c.SetToken((string)parameters.Get("access_token"));
            // Without this removal the token would stay in the parameters and be posted as a form
            // field by the next call's loop over them.
            parameters.Remove("access_token");
            c.SetParameters(parameters);
        }

        private static void Field(StringBuilder form, string name, string value)
        {
            // A null or empty value adds nothing, not even its name. Names and values are escaped
            // with Uri.EscapeDataString, so a b becomes a%20b.
            if (StringUtil2.IsNullOrEmpty(value)) return;
            if (form.Length > 0) form.Append('&');
            form.Append(Uri.EscapeDataString(name)).Append('=').Append(Uri.EscapeDataString(value));
        }

        /// <summary>
        /// Posts the form as UTF-8 and returns the response body as text. A null authorization
        /// sends no Authorization header.
        /// </summary>
        private static string Post(string url, string form, string authorization)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = "application/x-www-form-urlencoded";
            request.Accept = "application/json";
            if (authorization != null) request.Headers[HttpRequestHeader.Authorization] = authorization;
            byte[] body = Encoding.UTF8.GetBytes(form);
            // The body is written before GetResponse is called. An empty form writes zero bytes.
            using (Stream s = request.GetRequestStream()) s.Write(body, 0, body.Length);
            try
            {
                using (WebResponse response = request.GetResponse())
                using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                {
                    return reader.ReadToEnd();
                }
            }
            catch (WebException e)
            {
                // An HTTP error status raises WebException. Its response body, when there is one,
                // replaces the exception message, so the server's error text reaches the
                // CacheException.
                string text = e.Message;
                if (e.Response != null)
                {
                    using (StreamReader reader = new StreamReader(e.Response.GetResponseStream())) text = reader.ReadToEnd();
                }
                throw new CacheException("OAuth", text);
            }
        }

        /// <summary>The OAuth 1.0 header parameters of a request, with their signature.</summary>
        private static string Signature10(OAuthContext c, string method, string url, string token, string tokenSecret, string verifier)
        {
            // Ordinal order sorts parameters by character code, which the base string needs. The
            // header is written in the same order.
            SortedDictionary<string, string> p = new SortedDictionary<string, string>(StringComparer.Ordinal);
            p["oauth_consumer_key"] = c.GetClientId();
            // A fresh nonce and the current Unix time in whole seconds enter every signature, so
            // two signatures of the same request differ.
            p["oauth_nonce"] = Guid.NewGuid().ToString("N");
            p["oauth_timestamp"] = ((long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds).ToString();
            p["oauth_version"] = "1.0";
            // Code 2 gives PLAINTEXT and 3 gives HMAC-SHA256. Code 1 throws on the next line, and
            // any other code gives HMAC-SHA1.
            string signMethod = c.GetSignMethodCode() == 2 ? "PLAINTEXT" : c.GetSignMethodCode() == 3 ? "HMAC-SHA256" : "HMAC-SHA1";
            if (c.GetSignMethodCode() == 1) throw OAuthMessages.CreateOAuthException("OAuth", "Unknown signature method.");
            p["oauth_signature_method"] = signMethod;
            if (!StringUtil2.IsNullOrEmpty(token)) p["oauth_token"] = token;
            if (!StringUtil2.IsNullOrEmpty(verifier)) p["oauth_verifier"] = verifier;
            // oauth_callback is signed only while no token is given. Once a token is present it is
            // left out.
            if (!StringUtil2.IsNullOrEmpty(c.GetCallbackUrl()) && StringUtil2.IsNullOrEmpty(token)) p["oauth_callback"] = c.GetCallbackUrl();

            // The query and any form data are signed with the oauth parameters.
            SortedDictionary<string, string> all = new SortedDictionary<string, string>(p, StringComparer.Ordinal);
            // The URL must be absolute, since new Uri throws on a relative one.
            Uri uri = new Uri(url);
            // Query pairs join the signed set. A query name equal to an oauth name overwrites it
            // in all but not in p, because all is a copy.
            AddPairs(all, uri.Query.TrimStart('?'));
            // Post data held in the context is signed alongside the query, parsed the same way.
            if (!StringUtil2.IsNullOrEmpty(c.GetPostData())) AddPairs(all, c.GetPostData());
            StringBuilder normalized = new StringBuilder();
            foreach (KeyValuePair<string, string> e in all)
            {
                if (normalized.Length > 0) normalized.Append('&');
                normalized.Append(StringUtil2.EncodeOAuth(e.Key)).Append('=').Append(StringUtil2.EncodeOAuth(e.Value));
            }
            // The base URL keeps scheme, authority and path but drops the query, which is signed
            // as pairs instead.
            string baseUrl = uri.GetLeftPart(UriPartial.Path);
            // The upper-cased method, encoded base URL and encoded pair list are joined by '&'.
            string baseString = method.ToUpperInvariant() + "&" + StringUtil2.EncodeOAuth(baseUrl) + "&" + StringUtil2.EncodeOAuth(normalized.ToString());
            // The key joins the encoded client secret and the encoded token secret with '&'.
            string key = StringUtil2.EncodeOAuth(c.GetClientSecret()) + "&" + StringUtil2.EncodeOAuth(tokenSecret);
            string signature;
            if (signMethod == "PLAINTEXT")
            {
                // PLAINTEXT sends the key itself as the signature; the base string built above
                // goes unused.
                signature = key;
            }
            else
            {
                // Key and base string are read as ASCII bytes, and the digest is base64-encoded.
                using (HMAC hmac = signMethod == "HMAC-SHA256" ? (HMAC)new HMACSHA256(Encoding.ASCII.GetBytes(key)) : new HMACSHA1(Encoding.ASCII.GetBytes(key)))
                {
                    signature = Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(baseString)));
                }
            }
            // The signature is added to p only after signing, so it never enters its own base
            // string. Query and form pairs live only in all and never reach the header.
            p["oauth_signature"] = signature;
            StringBuilder header = new StringBuilder();
            foreach (KeyValuePair<string, string> e in p)
            {
                // Each parameter is written as name="value", joined by a comma and space; Sign
                // puts OAuth before the result.
                if (header.Length > 0) header.Append(", ");
                header.Append(StringUtil2.EncodeOAuth(e.Key)).Append("=\"").Append(StringUtil2.EncodeOAuth(e.Value)).Append('"');
            }
            return header.ToString();
        }

        private static void AddPairs(SortedDictionary<string, string> target, string pairs)
        {
            // Empty pieces, such as one after a trailing '&', are skipped. '+' turns into a space
            // before unescaping, so a+b%2Bc reads as a b+c. A piece with no '=' gets an empty
            // value, and a later duplicate name replaces an earlier one.
            foreach (string pair in pairs.Split('&'))
            {
                if (pair.Length == 0) continue;
                int eq = pair.IndexOf('=');
                string name = Uri.UnescapeDataString((eq < 0 ? pair : pair.Substring(0, eq)).Replace('+', ' '));
                string value = eq < 0 ? "" : Uri.UnescapeDataString(pair.Substring(eq + 1).Replace('+', ' '));
                target[name] = value;
            }
        }
    }
}
