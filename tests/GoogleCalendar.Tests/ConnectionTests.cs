/*
 * Calls the public connection's TestConnection against a local fake service reached through the
 * proxy settings. It then checks which requests were made and which bearer token each one carried.
 * The cases are a plain access token, a connection string replaced after being read, and
 * InitiateOAuth=REFRESH, where a token exchange must come before the first service call.
 */
using System.Data.CData.GoogleCalendar;
using System.Linq;
using Xunit;

namespace GoogleCalendar.Tests
{
    public class ConnectionTests
    {
        /// <summary>The connection test of the public connection asks the service for its colours with the access token.</summary>
        [Fact]
        public void TestConnectionRequestsTheColorsWithTheAccessToken()
        {
            using (LocalGoogleServer server = new LocalGoogleServer(target =>
                target == "/calendar/v3/colors" ? "{\"kind\":\"calendar#colors\",\"calendar\":{},\"event\":{}}" : null))
            using (GoogleCalendarConnection connection = new GoogleCalendarConnection(
                "OAuth Access Token=test-token;Proxy Server=127.0.0.1;Proxy Port=" + server.Port + ";SSL Server Cert=" + server.Thumbprint))
            {
                // Requests hold method and path, and exactly one is expected, so any extra call
                // made by the check fails the test.
                connection.TestConnection();

                Assert.Equal(new[] { "GET /calendar/v3/colors" }, server.Requests.ToArray());
                Assert.Equal(new[] { "Bearer test-token" }, server.Authorizations.ToArray());
            }
        }

        /// <summary>A connection string read once and then replaced: the connection test takes the new string's token.</summary>
        [Fact]
        public void ANewConnectionStringReplacesTheOneReadBefore()
        {
            using (LocalGoogleServer server = new LocalGoogleServer(target =>
                target == "/calendar/v3/colors" ? "{\"kind\":\"calendar#colors\",\"calendar\":{},\"event\":{}}" : null))
            using (GoogleCalendarConnection connection = new GoogleCalendarConnection("OAuth Access Token=old-token"))
            {
                // The old string has been read before it is replaced. Only the new string carries
                // the settings to the local server, so a recorded request already shows that the
                // new settings were used.
                Assert.Contains("old-token", connection.ConnectionString);
                connection.ConnectionString =
                    "OAuth Access Token=new-token;Proxy Server=127.0.0.1;Proxy Port=" + server.Port + ";SSL Server Cert=" + server.Thumbprint;
                connection.TestConnection();

                Assert.Equal(new[] { "Bearer new-token" }, server.Authorizations.ToArray());
            }
        }

        /// <summary>
        /// With InitiateOAuth=REFRESH and no access token, the connection exchanges its refresh token
        /// for one before it asks the service, and keeps both at OAuthSettingsLocation.
        /// </summary>
        [Fact]
        public void InitiateOAuthRefreshGetsAnAccessTokenBeforeTheFirstRequest()
        {
            // The token path answers with a new access token and its lifetime, and the colours
            // request is then expected to carry that token.
            using (LocalGoogleServer server = new LocalGoogleServer(target =>
                target == "/o/oauth2/token" ? "{\"access_token\":\"fresh-token\",\"expires_in\":3599}" :
                target == "/calendar/v3/colors" ? "{\"kind\":\"calendar#colors\",\"calendar\":{},\"event\":{}}" : null))
            using (GoogleCalendarConnection connection = new GoogleCalendarConnection(
                "Initiate OAuth=REFRESH;OAuth Refresh Token=refresh-1;OAuth Client Id=client-1;OAuth Client Secret=secret-1;" +
                "OAuth Settings Location=memory://initiate-test;Proxy Server=127.0.0.1;Proxy Port=" + server.Port + ";SSL Server Cert=" + server.Thumbprint))
            {
                connection.TestConnection();

                // The order is asserted: the token POST comes first. Authorizations holds a single
                // entry for two requests, so the exchange is expected to go without a bearer
                // header.
                Assert.Equal(new[] { "POST /o/oauth2/token", "GET /calendar/v3/colors" }, server.Requests.ToArray());
                Assert.Equal(new[] { "Bearer fresh-token" }, server.Authorizations.ToArray());
            }
        }
    }
}
