using System.Collections.Generic;
using System.Data;
using System.Data.CData.GoogleCalendar;
using System.Linq;
using EvdeFen.Sql;
using GoogleCalendarProvider;
using Statement = GoogleCalendarProvider.Statement;
using Xunit;

namespace GoogleCalendar.Tests
{
    public class QueryTests
    {
        private const string CalendarList =
            "{\"items\":[{\"id\":\"work@example.com\",\"summary\":\"Work\"}]}";

        private const string Events =
            "{\"kind\":\"calendar#events\",\"items\":[" +
            "{\"id\":\"e1\",\"summary\":\"Planning\",\"start\":{\"dateTime\":\"2019-01-02T09:00:00Z\"},\"end\":{\"dateTime\":\"2019-01-02T10:00:00Z\"}," +
            "\"attendees\":[{\"email\":\"a@example.com\"},{\"email\":\"b@example.com\"}]}," +
            "{\"id\":\"e2\",\"summary\":\"Holiday\",\"start\":{\"date\":\"2019-01-03\"},\"end\":{\"date\":\"2019-01-04\"}}]}";

        /// <summary>Runs the query on a native connection to the local service (ChangeTests.Run) and reads its rows as the add-in's data adapter does.</summary>
        private static DataTable Read(LocalGoogleServer server, string sql)
        {
            DataTable table = new DataTable();
            table.Load(new GoogleCalendarDataReader(ChangeTests.Run(server, sql), "Work", 0));
            return table;
        }

        private static LocalGoogleServer Server(string events)
        {
            return new LocalGoogleServer(target =>
                target.StartsWith("/calendar/v3/users/me/calendarList") ? CalendarList :
                target.StartsWith("/calendar/v3/calendars/work%40example.com/events") ? events : null);
        }

        /// <summary>
        /// A query the way the add-in reads a calendar, run on the provider's native connection
        /// and statement (the public command first runs the licence check, which accepts no key
        /// here), against the local service reached as the proxy.
        /// </summary>
        [Fact]
        public void SelectFromACalendarBecomesTheEventsRequestAndItsRows()
        {
            using (LocalGoogleServer server = Server(Events))
            {
                DataTable table = Read(server, "SELECT * FROM [Work] WHERE singleevents=true");

                string events = server.Requests.Last();
                Assert.StartsWith("GET /calendar/v3/calendars/work%40example.com/events?", events);
                Assert.Contains("singleEvents=true", events);
                Assert.Equal(new[] { "Planning", "Holiday" }, table.Rows.Cast<DataRow>().Select(r => (string)r["Summary"]).ToArray());
                Assert.Equal(new System.DateTime(2019, 1, 2, 9, 0, 0, System.DateTimeKind.Utc).ToLocalTime(), (System.DateTime)table.Rows[0]["StartDateTime"]);
                Assert.Equal("a@example.com,b@example.com", table.Rows[0]["AttendeesEmails"]);
                Assert.Equal(new System.DateTime(2019, 1, 3), (System.DateTime)table.Rows[1]["StartDate"]);
                Assert.Equal(new[] { false, true }, table.Rows.Cast<DataRow>().Select(r => (bool)r["AllDayEvent"]).ToArray());
                Assert.Equal(new[] { "work@example.com", "work@example.com" }, table.Rows.Cast<DataRow>().Select(r => (string)r["CalendarId"]).ToArray());
            }
        }

        /// <summary>Under SupportEnhancedSQL (on by default) GROUP BY, DISTINCT and a join of a calendar with Calendars run in memory.</summary>
        [Fact]
        public void GroupByDistinctAndAJoinWithCalendarsRunInMemory()
        {
            string events = Events.Replace("\"summary\":\"Planning\",", "\"summary\":\"Planning\",\"sequence\":2,").Replace("\"summary\":\"Holiday\",", "\"summary\":\"Holiday\",\"sequence\":1,")
                .Replace("]}", ",{\"id\":\"e3\",\"summary\":\"Planning\",\"sequence\":3,\"start\":{\"dateTime\":\"2019-01-05T09:00:00Z\"},\"end\":{\"dateTime\":\"2019-01-05T10:00:00Z\"}}]}");
            using (LocalGoogleServer server = Server(events))
            {
                DataTable grouped = Read(server, "SELECT Summary, COUNT(*) AS Events, SUM(Sequence) AS Sequences FROM [Work] GROUP BY Summary ORDER BY Summary");
                Assert.Equal(new[] { "Holiday 1 1", "Planning 2 5" }, grouped.Rows.Cast<DataRow>().Select(r => r["Summary"] + " " + r["Events"] + " " + r["Sequences"]).ToArray());
                Assert.Equal(new[] { "Planning", "Holiday" }, Read(server, "SELECT DISTINCT Summary FROM [Work]").Rows.Cast<DataRow>().Select(r => (string)r["Summary"]).ToArray());
                DataTable joined = Read(server, "SELECT e.Id, c.Summary AS Calendar FROM [Work] e JOIN [Calendars] c ON e.CalendarId = c.Id ORDER BY e.Id");
                Assert.Equal(new[] { "e1 Work", "e2 Work", "e3 Work" }, joined.Rows.Cast<DataRow>().Select(r => r["Id"] + " " + r["Calendar"]).ToArray());
            }
        }

        /// <summary>In memory, the WHERE's SingleEvents and SearchTerms (pseudo columns: inputs of the request, of no value in the rows) are the request's; the rest of it applies to the rows.</summary>
        [Fact]
        public void AQueryInMemoryLeavesThePseudoColumnsOfItsWhereToTheRequest()
        {
            using (LocalGoogleServer server = Server(Events))
            {
                DataTable grouped = Read(server, "SELECT Summary, COUNT(*) AS Events FROM [Work] WHERE SingleEvents = true AND SearchTerms = 'Plan' AND Summary <> 'Holiday' GROUP BY Summary");
                Assert.EndsWith("/events?singleEvents=true&q=Plan", server.Requests.Last());
                Assert.Equal("Planning 1", Assert.Single(grouped.Rows.Cast<DataRow>().Select(r => r["Summary"] + " " + r["Events"])));
            }
        }

        /// <summary>A time compared to a column is the column compared to the time: a time after the start is timeMax.</summary>
        [Fact]
        public void AValueComparedToAColumnTurnsTheComparisonAround()
        {
            using (LocalGoogleServer server = Server(Events))
            {
                Read(server, "SELECT * FROM [Work] WHERE '2019-02-01T00:00:00Z' > StartDateTime");
                Assert.EndsWith("/events?timeMax=2019-01-31T23%3A59%3A59%2B00%3A00", server.Requests.Last());
            }
        }

        /// <summary>Under SupportEnhancedSQL the WHERE of a plain SELECT, of which the request takes only its inputs, applies to the rows too.</summary>
        [Fact]
        public void APlainSelectAppliesTheRestOfItsWhereToTheRows()
        {
            using (LocalGoogleServer server = Server(Events))
            {
                DataTable table = Read(server, "SELECT Id, Summary FROM [Work] WHERE Summary = 'Holiday'");
                Assert.Equal("e2 Holiday", Assert.Single(table.Rows.Cast<DataRow>().Select(r => r["Id"] + " " + r["Summary"])));
            }
        }

        /// <summary>A UNION is refused: the left SELECT's calendar whole is no answer to it.</summary>
        [Fact]
        public void AUnionIsRefused()
        {
            using (LocalGoogleServer server = Server(Events))
            {
                System.NotSupportedException refused = Assert.Throws<System.NotSupportedException>(() => Read(server, "SELECT Id FROM [Work] WHERE Summary = 'Planning' UNION SELECT Id FROM [Work] WHERE Summary = 'Holiday'"));
                Assert.Equal("The UNION is not evaluated in memory.", refused.Message);
            }
        }

        /// <summary>
        /// The RefreshOAuthAccessToken procedure, run as the add-in would through EXEC: its script
        /// sets grant_type REFRESH and calls the OAuth operation, which posts the refresh token with
        /// the client settings and returns the new access token.
        /// </summary>
        [Fact]
        public void RefreshOAuthAccessTokenProcedurePostsTheRefreshTokenAndReturnsTheNewToken()
        {
            using (LocalGoogleServer server = new LocalGoogleServer(target =>
                target == "/o/oauth2/token" ? "{\"access_token\":\"new-token\",\"expires_in\":3599,\"token_type\":\"Bearer\"}" : null))
            {
                NativeConnectionImpl connection = new NativeConnectionImpl(ProviderSettings.ProviderFrameworkName);
                ObjectDictionary settings = new ObjectDictionary();
                settings["OAuthClientId"] = "client-1";
                settings["OAuthClientSecret"] = "secret-1";
                settings["ProxyServer"] = "127.0.0.1";
                settings["ProxyPort"] = server.Port.ToString();
                settings["SSLServerCert"] = server.Thumbprint;
                connection.SetProperties(settings);
                Statement statement = connection.GetPlatformServices().CreateStatement(connection, (int)CommandType.Text,
                    "EXEC RefreshOAuthAccessToken OAuthRefreshToken='refresh-1'");

                DataTable table = new DataTable();
                table.Load(new GoogleCalendarDataReader(statement.Execute(new QueryParameterCollection()), "RefreshOAuthAccessToken", 0));

                Assert.Equal(new[] { "POST /o/oauth2/token" }, server.Requests.ToArray());
                Assert.Equal("refresh_token=refresh-1&grant_type=refresh_token&client_id=client-1&client_secret=secret-1", server.Bodies[0]);
                DataRow row = Assert.Single(table.Rows.Cast<DataRow>());
                Assert.Equal("new-token", row["OAuthAccessToken"]);
                Assert.Equal("3599", row["ExpiresIn"]);
            }
        }

        /// <summary>The tables job: sys_tables lists the tables of the schema scripts and one table a calendar.</summary>
        [Fact]
        public void SysTablesListsTheScriptTablesAndTheCalendars()
        {
            using (LocalGoogleServer server = new LocalGoogleServer(target =>
                target == "/calendar/v3/users/me/calendarList" ? CalendarList : null))
            {
                NativeConnectionImpl connection = new NativeConnectionImpl(ProviderSettings.ProviderFrameworkName);
                ObjectDictionary settings = new ObjectDictionary();
                settings["OAuthAccessToken"] = "test-token";
                settings["ProxyServer"] = "127.0.0.1";
                settings["ProxyPort"] = server.Port.ToString();
                settings["SSLServerCert"] = server.Thumbprint;
                connection.SetProperties(settings);
                Statement statement = connection.GetPlatformServices().CreateStatement(connection, (int)CommandType.Text, "SELECT TableName FROM sys_tables");

                DataTable table = new DataTable();
                table.Load(new GoogleCalendarDataReader(statement.Execute(new QueryParameterCollection()), "sys_tables", 0));

                Assert.Equal(new[] { "Calendars", "Colors", "EventInstances", "Work" }, table.Rows.Cast<DataRow>().Select(r => (string)r["TableName"]).ToArray());
            }
        }

        /// <summary>A SELECT reads every page of events: the next page is asked for with the page token of the one before.</summary>
        [Fact]
        public void SelectReadsEveryPageOfEvents()
        {
            using (LocalGoogleServer server = new LocalGoogleServer(target =>
                target == "/calendar/v3/users/me/calendarList" ? CalendarList :
                target == "/calendar/v3/calendars/work%40example.com/events" ? "{\"nextPageToken\":\"p2\",\"items\":[{\"id\":\"e1\",\"summary\":\"One\"},{\"id\":\"e2\",\"summary\":\"Two\"}]}" :
                target == "/calendar/v3/calendars/work%40example.com/events?pageToken=p2" ? "{\"items\":[{\"id\":\"e3\",\"summary\":\"Three\"}]}" : null))
            {
                NativeConnectionImpl connection = new NativeConnectionImpl(ProviderSettings.ProviderFrameworkName);
                ObjectDictionary settings = new ObjectDictionary();
                settings["OAuthAccessToken"] = "test-token";
                settings["ProxyServer"] = "127.0.0.1";
                settings["ProxyPort"] = server.Port.ToString();
                settings["SSLServerCert"] = server.Thumbprint;
                connection.SetProperties(settings);
                Statement statement = connection.GetPlatformServices().CreateStatement(connection, (int)CommandType.Text, "SELECT Id, Summary FROM [Work]");

                DataTable table = new DataTable();
                table.Load(new GoogleCalendarDataReader(statement.Execute(new QueryParameterCollection()), "Work", 0));

                Assert.Equal(new[] { "One", "Two", "Three" }, table.Rows.Cast<DataRow>().Select(r => (string)r["Summary"]).ToArray());
            }
        }

        /// <summary>
        /// The conditions the service can apply become request parameters: SearchTerms q, a start
        /// before a time timeMax (one second earlier for "&lt;"), an end from a time timeMin, Updated
        /// updatedMin, ORDER BY Updated orderBy, LIMIT maxResults (without SupportEnhancedSQL, which
        /// applies a WHERE to the rows too, so it reads them all).
        /// </summary>
        [Fact]
        public void ConditionsOrderAndLimitBecomeTheEventsRequestParameters()
        {
            using (LocalGoogleServer server = new LocalGoogleServer(target =>
                target == "/calendar/v3/users/me/calendarList" ? CalendarList :
                target.StartsWith("/calendar/v3/calendars/work%40example.com/events?") ? "{\"items\":[]}" : null))
            {
                NativeConnectionImpl connection = new NativeConnectionImpl(ProviderSettings.ProviderFrameworkName);
                ObjectDictionary settings = new ObjectDictionary();
                settings["OAuthAccessToken"] = "test-token";
                settings["ProxyServer"] = "127.0.0.1";
                settings["ProxyPort"] = server.Port.ToString();
                settings["SSLServerCert"] = server.Thumbprint;
                settings["SupportEnhancedSQL"] = "false";
                connection.SetProperties(settings);
                Statement statement = connection.GetPlatformServices().CreateStatement(connection, (int)CommandType.Text,
                    "SELECT * FROM [Work] WHERE SearchTerms = 'lunch' AND StartDateTime < '2019-02-01T00:00:00Z' AND EndDateTime >= '2019-01-01T00:00:00Z' AND Updated >= '2019-01-01T00:00:00Z' ORDER BY Updated LIMIT 5");

                statement.Execute(new QueryParameterCollection()).Close();

                Assert.Equal("GET /calendar/v3/calendars/work%40example.com/events?q=lunch&timeMax=2019-01-31T23%3A59%3A59%2B00%3A00" +
                    "&timeMin=2019-01-01T00%3A00%3A00%2B00%3A00&updatedMin=2019-01-01T00%3A00%3A00%2B00%3A00&maxResults=5&orderBy=updated", server.Requests.Last());
            }
        }
    }
}
