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
                connection.TestConnection();

                Assert.Equal(new[] { "GET /calendar/v3/colors" }, server.Requests.ToArray());
                Assert.Equal(new[] { "Bearer test-token" }, server.Authorizations.ToArray());
            }
        }
    }
}
