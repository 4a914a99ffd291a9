/*
 * Drives the calendar-list operation and the request configuration directly, with no SQL statement
 * in between. The first test points an operation context at a local server and checks both the
 * requests sent and the rows produced. The second only builds a request configuration from
 * settings and reads its sensitive header names.
 */
using System.Linq;
using GoogleCalendarProvider;
using Xunit;

namespace GoogleCalendar.Tests
{
    public class CalendarOperationTests
    {
        /// <summary>The connection settings an operation's context carries: the token and the way to the local server.</summary>
        private static HttpHeaderSet Settings(LocalGoogleServer server)
        {
            // These keys are lower-case internal names such as proxy_server and sslcert, not the
            // connection-string names the statement tests use. The server's thumbprint is given as
            // the certificate value.
            HttpHeaderSet settings = new HttpHeaderSet();
            settings.setValue("OAuthAccessToken", "test-token");
            settings.setValue("proxy_server", "127.0.0.1");
            settings.setValue("proxy_port", server.Port.ToString());
            settings.setValue("sslcert", server.Thumbprint);
            return settings;
        }

        [Fact]
        public void CalendarListBecomesTablesAcrossPagesWithDuplicateNamesNumbered()
        {
            // The first page returns nextPageToken p2 and two calendars whose summaries differ
            // only in case. The p2 page returns one more calendar, and any other target gets null.
            using (LocalGoogleServer server = new LocalGoogleServer(target =>
                target == "/calendar/v3/users/me/calendarList"
                    ? "{\"kind\":\"calendar#calendarList\",\"nextPageToken\":\"p2\",\"items\":[{\"id\":\"work@example.com\",\"summary\":\"Work\"},{\"id\":\"team@example.com\",\"summary\":\"work\"}]}"
                    : target == "/calendar/v3/users/me/calendarList?pageToken=p2"
                        ? "{\"kind\":\"calendar#calendarList\",\"items\":[{\"id\":\"home@example.com\",\"summary\":\"Home\"}]}"
                        : null))
            {
                HttpClientHelper context = new HttpClientHelper(Settings(server));

                new CalendarListOperation().Execute(context);

                // Behind the proxy the server sees only CONNECT lines, so two of them mean the
                // page token was followed exactly once. HTTP/1.0 is rewritten so that either
                // protocol version passes.
                Assert.Equal(new[] { "CONNECT www.googleapis.com:443 HTTP/1.1", "CONNECT www.googleapis.com:443 HTTP/1.1" }, server.Targets.Select(t => t.Replace("HTTP/1.0", "HTTP/1.1")).ToArray());
                Assert.All(server.Authorizations, a => Assert.Equal("Bearer test-token", a));
                // Duplicate names are found without regard to case: Work stays, work becomes
                // work_1, and Home from the second page keeps its name. calendarid keeps each
                // original id.
                Assert.Equal(new[] { "Work", "work_1", "Home" }, context.getRows().Select(r => r.getValue("TableName")).ToArray());
                Assert.Equal(new[] { "work@example.com", "team@example.com", "home@example.com" }, context.getRows().Select(r => r.getValue("calendarid")).ToArray());
            }
        }

        /// <summary>A request with Basic authentication and sensitive URL parameters counts its Authorization header among the sensitive ones.</summary>
        [Fact]
        public void BasicAuthenticationMarksTheAuthorizationHeaderSensitive()
        {
            HttpHeaderSet settings = new HttpHeaderSet();
            settings.setValue("authentication", "basic");
            settings.setValue("sensitiveurlparams", "password");

            Assert.Contains("Authorization", new RequestConfig(settings).GetSensitiveHeaders());
        }
    }
}
