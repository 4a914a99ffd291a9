using System.Data;
using System.Linq;
using EvdeFen.Sql;
using GoogleCalendarProvider;
using Xunit;
using Statement = GoogleCalendarProvider.Statement;

namespace GoogleCalendar.Tests
{
    /// <summary>INSERT, UPDATE and DELETE on a calendar's events, run on the native connection against the local service.</summary>
    public class ChangeTests
    {
        /// <summary>
        /// Each call builds a new connection and statement from connection-string style settings
        /// that route through the local server. The result set comes back unread, so a caller that
        /// calls Next can see errors raised either at execution or at the first read.
        /// </summary>
        internal static IResultSet Run(LocalGoogleServer server, string sql)
        {
            NativeConnectionImpl connection = new NativeConnectionImpl(ProviderSettings.ProviderFrameworkName);
            ObjectDictionary settings = new ObjectDictionary();
            settings["OAuthAccessToken"] = "test-token";
            settings["ProxyServer"] = "127.0.0.1";
            settings["ProxyPort"] = server.Port.ToString();
            settings["SSLServerCert"] = server.Thumbprint;
            connection.SetProperties(settings);
            Statement statement = connection.GetPlatformServices().CreateStatement(connection, (int)CommandType.Text, sql);
            return statement.Execute(new QueryParameterCollection());
        }

        private static LocalGoogleServer Server()
        {
            // The events branch matches by prefix, so POST, PATCH and DELETE on any event path,
            // with or without a query string, all get the same Lunch event back.
            return new LocalGoogleServer(target =>
                target == "/calendar/v3/users/me/calendarList" ? "{\"items\":[{\"id\":\"work@example.com\",\"summary\":\"Work\"}]}" :
                target.StartsWith("/calendar/v3/calendars/work%40example.com/events") ? "{\"id\":\"e1\",\"summary\":\"Lunch\"}" : null);
        }

        [Fact]
        public void InsertPostsTheEventAsNestedJson()
        {
            using (LocalGoogleServer server = Server())
            {
                IResultSet result = Run(server, "INSERT INTO [Work] (Summary, StartDateTime, EndDateTime, AttendeesEmails, SendNotification) " +
                    "VALUES ('Lunch', '2019-01-05T12:00:00Z', '2019-01-05T13:00:00Z', 'a@example.com,b@example.com', true)");

                // SendNotification does not go into the body. It becomes the sendNotifications
                // query flag, and the @ in the calendar id is encoded as %40 in the path.
                Assert.Equal("POST /calendar/v3/calendars/work%40example.com/events?sendNotifications=true", server.Requests.Last());
                // Flat columns fold into nested objects. StartDateTime and EndDateTime go under
                // start and end as dateTime, with Z rewritten as +00:00, and the comma-separated
                // AttendeesEmails becomes an attendees array of email objects.
                Assert.Equal("{\"summary\":\"Lunch\",\"start\":{\"dateTime\":\"2019-01-05T12:00:00+00:00\"},\"end\":{\"dateTime\":\"2019-01-05T13:00:00+00:00\"}," +
                    "\"attendees\":[{\"email\":\"a@example.com\"},{\"email\":\"b@example.com\"}]}", server.Bodies.Last());
                Assert.Equal(1, result.GetRowsAffected());
            }
        }

        [Fact]
        public void AnAllDayEventSendsPlainDates()
        {
            using (LocalGoogleServer server = Server())
            {
                Run(server, "INSERT INTO [Work] (Summary, StartDate, EndDate) VALUES ('Trip', '2026-04-01', '2026-04-02')");
                // StartDate and EndDate values go under the date key unchanged, with no time or
                // offset added.
                Assert.Equal("{\"summary\":\"Trip\",\"start\":{\"date\":\"2026-04-01\"},\"end\":{\"date\":\"2026-04-02\"}}", server.Bodies.Last());
            }
        }

        [Fact]
        public void AnUnknownColumnInTheWhereNamesItsTable()
        {
            using (LocalGoogleServer server = Server())
            {
                System.Exception error = Assert.ThrowsAny<System.Exception>(() => Run(server, "SELECT * FROM [Work] WHERE ShowDeleted = true").Next());
                Assert.Contains("Unrecognized column [ShowDeleted] in query for table [Work].", error.Message);
            }
        }

        [Fact]
        public void UpdatePatchesAndDeleteRemovesTheEventTheIdNames()
        {
            using (LocalGoogleServer server = Server())
            {
                // UPDATE sends only the column it sets, as a PATCH body, to the event that the Id
                // filter names. Each statement reports one affected row.
                Assert.Equal(1, Run(server, "UPDATE [Work] SET Summary='Late lunch' WHERE Id='e1'").GetRowsAffected());
                Assert.Equal("PATCH /calendar/v3/calendars/work%40example.com/events/e1", server.Requests.Last());
                Assert.Equal("{\"summary\":\"Late lunch\"}", server.Bodies.Last());

                Assert.Equal(1, Run(server, "DELETE FROM [Work] WHERE Id='e1'").GetRowsAffected());
                Assert.Equal("DELETE /calendar/v3/calendars/work%40example.com/events/e1", server.Requests.Last());
            }
        }
    }
}
