/*
 * Tests OAuthClient and the OAuth helpers around it. The first test sends a code-grant token
 * request to a local server and checks the authorization header and form body. The second signs
 * two requests in a row on one client and compares the signature values. The last two cover
 * dropping the port when taking the host from a URL, and the proxy inputs read by both
 * OAuthContext factories. Each test builds its own client or context, so the tests share no state.
 */
using System;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// The OAuth client the token operations use (OAuthClient): the token request of a code grant
    /// against a server on 127.0.0.1, and the OAuth 1.0 header of requests signed one after another;
    /// the host the SharePoint token request names as its resource.
    /// </summary>
    public class OAuthClientTests
    {
        [Fact]
        public void ACodeExchangedWithBasicClientAuthenticationIsSentAsAnAuthorizationCodeGrant()
        {
            using (LocalSharePointServer server = new LocalSharePointServer())
            {
                OAuthClient client = new OAuthClient(new CommandArguments());
                client.OAuthVersion("2.0");
                client.ClientId("app");
                client.ClientSecret("secret");
                client.SetGrantType("code");
                // Only the URL and the code "abc" are checked afterwards; the remaining positional
                // arguments are passed as they stand.
                client.RequestAccessToken(server.Url + "_api/", "abc", null, false, true, true, null, null, new NameValueStore());

                LocalSharePointServer.Request request = server.Requests.Last();
                // The expected value is "Basic " plus the Base64 of id and secret joined by a
                // colon, "app:secret".
                Assert.Equal("Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("app:secret")), request.Authorization);
                Assert.Contains("code=abc", request.Body);
                Assert.Contains("grant_type=authorization_code", request.Body);
                // With the secret carried in the header, the body must not repeat it as a form
                // field.
                Assert.DoesNotContain("client_secret", request.Body);
            }
        }

        [Fact]
        public void EachSignedRequestGetsASignatureOfItsOwn()
        {
            OAuthClient client = new OAuthClient(new CommandArguments());
            client.ClientId("app");
            client.ClientSecret("secret");
            client.AccessToken("tok");
            client.TokenSecret("tokensecret");
            // Both calls sign on the same client, so any parameter left over from the first
            // signing would show up in the second.
            string first = client.AppendAuthentication("GET", "http://127.0.0.1/sites/test/_api/lists");
            string second = client.AppendAuthentication("GET", "http://127.0.0.1/sites/test/_api/web");

            // Exactly one oauth_signature must appear, so signing again must not stack a second
            // signature onto the header.
            Assert.Single(Regex.Matches(second, "oauth_signature=").Cast<Match>());
            // The quoted signature values are compared; two different URLs must not yield the same
            // signature.
            Assert.NotEqual(Regex.Match(first, "oauth_signature=\"([^\"]*)\"").Groups[1].Value, Regex.Match(second, "oauth_signature=\"([^\"]*)\"").Groups[1].Value);
        }

        [Fact]
        public void ASiteUrlWithAPortGivesTheHostWithoutIt()
        {
            // The ":8443" port is dropped and only the host name is returned.
            Assert.Equal("contoso.example", OAuthAuthorizeAction.ExtractHost("https://contoso.example:8443"));
        }

        [Fact]
        public void TheProxyAuthenticationSchemeInputIsTaken()
        {
            // The same two inputs feed both factories: directly, and wrapped in CommandArguments.
            BuilderState inputs = new BuilderState();
            inputs.PutValue("proxy_authscheme", "NTLM");
            inputs.PutValue("proxy_ssltype", "TUNNEL");
            OAuthContext fromParameters = OAuthContext.CreateFromParameters(inputs);
            OAuthContext fromSettings = OAuthContext.CreateFromSettings(new CommandArguments(inputs));

            Assert.Equal("TUNNEL", fromParameters.GetProxySslType());
            Assert.Equal("NTLM", fromParameters.GetProxySetting());
            Assert.Equal("NTLM", fromSettings.GetProxySetting());
        }
    }
}
