/*
 * Runs SQL through a connection whose schema is MSGraph against LocalGraph, a local endpoint. The
 * endpoint's lambda chooses each reply from the request text, and the endpoint records every
 * request in Requests and every request body in Bodies. The first request is always GET $metadata,
 * which supplies the table columns; after it come the Graph calls that the statements turn into.
 * The tests check those request lines, the rows read back from the JSON replies, the JSON bodies
 * sent by writes and by SendMail, and how a Graph error reaches the caller.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ceo190K;
using EvdeFen.Sql;
using Xunit;

namespace Exchange.Tests {
	/// <summary>
	/// Schema=MSGraph, behind the licence check on the data connection as the other tests: the
	/// Graph tables' columns come from the service's $metadata, a SELECT becomes the Graph request
	/// the query translator builds and the JSON answer becomes rows.
	/// </summary>
	public class GraphTests {
		/// <summary>
		/// A reduced $metadata document that declares the event entity with a complex start
		/// property, a string collection and an attendee collection, and exposes it as the events
		/// set.
		/// </summary>
		internal const string Metadata = "<?xml version=\"1.0\" encoding=\"utf-8\"?><edmx:Edmx Version=\"4.0\" xmlns:edmx=\"http://docs.oasis-open.org/odata/ns/edmx\"><edmx:DataServices>" +
			"<Schema Namespace=\"microsoft.graph\" xmlns=\"http://docs.oasis-open.org/odata/ns/edm\">" +
			"<ComplexType Name=\"dateTimeTimeZone\"><Property Name=\"dateTime\" Type=\"Edm.String\" /><Property Name=\"timeZone\" Type=\"Edm.String\" /></ComplexType>" +
			"<EntityType Name=\"event\"><Key><PropertyRef Name=\"id\" /></Key><Property Name=\"id\" Type=\"Edm.String\" Nullable=\"false\" /><Property Name=\"subject\" Type=\"Edm.String\" />" +
			"<Property Name=\"start\" Type=\"microsoft.graph.dateTimeTimeZone\" /><Property Name=\"isAllDay\" Type=\"Edm.Boolean\" /><Property Name=\"categories\" Type=\"Collection(Edm.String)\" /><Property Name=\"attendees\" Type=\"Collection(microsoft.graph.attendee)\" /></EntityType>" +
			"<ComplexType Name=\"attendee\"><Property Name=\"type\" Type=\"Edm.String\" /></ComplexType>" +
			"<EntityContainer Name=\"GraphService\"><EntitySet Name=\"events\" EntityType=\"microsoft.graph.event\" /></EntityContainer></Schema></edmx:DataServices></edmx:Edmx>";

		/// <summary>
		/// The first page of events; the {0} in its nextLink is replaced by the endpoint's URL so
		/// that the client asks for the second page.
		/// </summary>
		internal const string Events = "{\"@odata.context\":\"$metadata#events\",\"value\":[{\"id\":\"E1\",\"subject\":\"Launch\",\"isAllDay\":false,\"categories\":[\"Red\",\"Blue\"],\"attendees\":[{\"type\":\"required\",\"emailAddress\":{\"address\":\"ann@example.test\"}}],\"start\":{\"dateTime\":\"2024-03-01T09:00:00.0000000\",\"timeZone\":\"UTC\"}}],\"@odata.nextLink\":\"{0}me/events?$skiptoken=2\"}";
		/// <summary>
		/// The second and last page, which has no nextLink.
		/// </summary>
		internal const string NextEvents = "{\"value\":[{\"id\":\"E2\",\"subject\":\"Launch\",\"start\":{\"dateTime\":\"2024-03-08T09:00:00.0000000\",\"timeZone\":\"UTC\"}}]}";

		/// <summary>
		/// Opens a connection configured for the MSGraph schema, the given server, no
		/// authentication and a fixed access token.
		/// </summary>
		internal static Connection Open(string url) {
			ExchangeDataConnection data = new ExchangeDataConnection();
			data.SetConnectionProperty("schema", "MSGraph");
			data.SetConnectionProperty("server", url);
			data.SetConnectionProperty("authscheme", "NONE");
			data.SetConnectionProperty("oauthaccesstoken", "TOKEN");
			Connection connection = new Connection(data, ExchangeProviderConfig.m(data, DataAccessOptions.EnhancedQuery), TimeZoneOption.Default);
			connection.Open();
			return connection;
		}

		/// <summary>
		/// Runs a SELECT or EXEC as a text command and returns its result rows as converted by
		/// MetadataTests.Rows.
		/// </summary>
		internal static List<Dictionary<string, object>> Rows(Connection connection, string sql) {
			return MetadataTests.Rows(connection.GetStatementFactory().CreateStatement(connection, (int)CommandType.Text, sql).ExecuteResultSet(new QueryParameterCollection()));
		}

		[Fact]
		public void ASelectOnEventsSendsTheGraphRequestOfTheTranslatorAndReadsTheJsonRowsOfEachPage() {
			// The lambda captures root by reference, so it reads the URL assigned after the
			// endpoint starts.
			string root = null;
			using (LocalGraph graph = new LocalGraph(request => request.Contains("$metadata") ? new[] { "application/xml", Metadata }
				: new[] { "application/json", request.Contains("skiptoken") ? NextEvents : Events.Replace("{0}", root) })) {
				root = graph.Url;
				List<Dictionary<string, object>> rows = Rows(Open(graph.Url), "SELECT id, subject, start_dateTime, categories, attendees FROM Events WHERE subject = 'Launch' ORDER BY subject");

				// The SELECT list becomes $select, using the parent property start for
				// start_dateTime; = becomes eq in $filter, ORDER BY becomes $orderby, and the
				// nextLink causes a third request.
				Assert.Equal(new[] { "GET $metadata", "GET me/events?$select=id,subject,start,categories,attendees&$filter=subject eq 'Launch'&$orderby=subject", "GET me/events?$skiptoken=2" }, graph.Requests);
				Assert.Equal(2, rows.Count);
				Assert.Equal("E1", rows[0]["id"]);
				Assert.Equal("Launch", rows[0]["subject"]);
				// A property of a complex value is read through a column named parent_child.
				Assert.Equal("2024-03-01T09:00:00.0000000", rows[0]["start_dateTime"]);
				// Collection properties are returned as their raw JSON text.
				Assert.Equal("[\"Red\",\"Blue\"]", rows[0]["categories"]);
				Assert.Equal("[{\"type\":\"required\",\"emailAddress\":{\"address\":\"ann@example.test\"}}]", rows[0]["attendees"]);
				Assert.Equal("E2", rows[1]["id"]);
			}
		}

		[Fact]
		public void ALikeWithAnApostropheSendsTheQuoteDoubled() {
			using (LocalGraph graph = new LocalGraph(request => request.Contains("$metadata") ? new[] { "application/xml", Metadata } : new[] { "application/json", NextEvents })) {
				Rows(Open(graph.Url), "SELECT id, subject FROM Events WHERE subject LIKE 'O''Neil%'");

				// A LIKE whose pattern ends in % becomes startswith, and the apostrophe in the
				// literal is doubled inside the OData string.
				Assert.Equal("GET me/events?$select=id,subject&$filter=startswith(subject, 'O''Neil')", graph.Requests[1]);
			}
		}

		[Fact]
		public void GroupByDistinctAndAJoinOfEventsAndCalendarsRunInMemory() {
			// Adds an Int32 and a calendarId property to event, in place of isAllDay, and adds a
			// calendar entity so that the join has a second table.
			string metadata = Metadata.Replace("<Property Name=\"isAllDay\" Type=\"Edm.Boolean\" />", "<Property Name=\"reminderMinutesBeforeStart\" Type=\"Edm.Int32\" /><Property Name=\"calendarId\" Type=\"Edm.String\" />")
				.Replace("<EntityContainer", "<EntityType Name=\"calendar\"><Key><PropertyRef Name=\"id\" /></Key><Property Name=\"id\" Type=\"Edm.String\" Nullable=\"false\" /><Property Name=\"name\" Type=\"Edm.String\" /></EntityType><EntityContainer");
			string events = "{\"value\":[{\"id\":\"E1\",\"subject\":\"Launch\",\"reminderMinutesBeforeStart\":15,\"calendarId\":\"C1\"},{\"id\":\"E2\",\"subject\":\"Launch\",\"reminderMinutesBeforeStart\":30,\"calendarId\":\"C1\"},"
				+ "{\"id\":\"E3\",\"subject\":\"Review\",\"calendarId\":\"C2\"}]}";
			string calendars = "{\"value\":[{\"id\":\"C1\",\"name\":\"Work\"},{\"id\":\"C2\",\"name\":\"Home\"}]}";
			using (LocalGraph graph = new LocalGraph(request => request.Contains("$metadata") ? new[] { "application/xml", metadata }
				: new[] { "application/json", request.Contains("me/calendars") ? calendars : events })) {
				Connection connection = Open(graph.Url);
				List<Dictionary<string, object>> rows = Rows(connection, "SELECT subject, COUNT(*) AS n, SUM(reminderMinutesBeforeStart) AS minutes FROM Events GROUP BY subject ORDER BY subject");
				// Launch has reminders of 15 and 30, so its SUM is 45 as a decimal; Review has no
				// reminder value, so its SUM is null.
				Assert.Equal(new object[] { "Launch", 2, 45m, "Review", 1, null }, new[] { rows[0]["subject"], rows[0]["n"], rows[0]["minutes"], rows[1]["subject"], rows[1]["n"], rows[1]["minutes"] });
				Assert.Equal(new object[] { "Launch", "Review" }, Rows(connection, "SELECT DISTINCT subject FROM Events").ConvertAll(r => r["subject"]));
				// E1 and E2 have calendarId C1 (Work) and E3 has C2 (Home), so ordering by e.id
				// gives Work, Work, Home.
				rows = Rows(connection, "SELECT e.id, c.name FROM Events e JOIN Calendars c ON e.calendarId = c.id ORDER BY e.id");
				Assert.Equal(new object[] { "Work", "Work", "Home" }, rows.ConvertAll(r => r["name"]));
			}
		}

		[Fact]
		public void InsertUpdateAndDeleteOnEventsSendTheEntityAsJsonToItsGraphUrl() {
			List<string> bodies = new List<string>();
			using (LocalGraph graph = new LocalGraph(request => request.Contains("$metadata") ? new[] { "application/xml", Metadata }
				: request.StartsWith("POST") ? new[] { "application/json", "{\"id\":\"E2\",\"subject\":\"Review\"}" } : new[] { "application/json", "" })) {
				// Collects the body of each request, in the same order as Requests, so index 1 is
				// the POST and index 2 is the PATCH.
				graph.Bodies = bodies;
				Connection connection = Open(graph.Url);
				// Each write reports one affected row.
				Assert.Equal(1, Exec(connection, "INSERT INTO Events (subject, start_dateTime, start_timeZone) VALUES ('Review', '2024-03-02T10:00:00', 'UTC')"));
				Assert.Equal(1, Exec(connection, "UPDATE Events SET subject = 'Moved' WHERE id = 'E2'"));
				Assert.Equal(1, Exec(connection, "DELETE FROM Events WHERE id = 'E2'"));

				// The row to update or delete is named by the id in the WHERE clause, and that id
				// becomes the last segment of the URL.
				Assert.Equal(new[] { "GET $metadata", "POST me/events", "PATCH me/events/E2", "DELETE me/events/E2" }, graph.Requests);
				Assert.Contains("\"subject\": \"Review\"", bodies[1]);
				// The start_dateTime and start_timeZone columns are sent together as one nested
				// start object.
				Assert.Contains("\"start\": {", bodies[1]);
				Assert.Contains("\"timeZone\": \"UTC\"", bodies[1]);
				Assert.Contains("\"subject\": \"Moved\"", bodies[2]);
			}
		}

		/// <summary>
		/// Runs a write statement and returns the number of rows its result reports as affected.
		/// </summary>
		private static int Exec(Connection connection, string sql) {
			return connection.GetStatementFactory().CreateStatement(connection, (int)CommandType.Text, sql).ExecuteResultSet(new QueryParameterCollection()).GetRowsAffected();
		}

		[Fact]
		public void SendMailPostsTheRecipientsAsAJsonArray() {
			List<string> bodies = new List<string>();
			using (LocalGraph graph = new LocalGraph(request => request.Contains("$metadata") ? new[] { "application/xml", Metadata } : new[] { "application/json", "" })) {
				graph.Bodies = bodies;
				// The recipient list is a single string with addresses separated by semicolons.
				Rows(Open(graph.Url), "EXEC SendMail @Subject = 'Hi', @Content = 'Hello', @ToRecipients = 'kim@example.test;lee@example.test'");

				Assert.Equal("POST me/sendMail", graph.Requests[graph.Requests.Count - 1]);
				string body = bodies[bodies.Count - 1];
				// Each address becomes its own emailAddress object in a JSON array.
				Assert.Contains("\"ToRecipients\": [{ \"emailAddress\": { \"address\" : \"kim@example.test\" } },{ \"emailAddress\": { \"address\" : \"lee@example.test\" } }]", body);
				// No comma is left after the last recipient.
				Assert.DoesNotContain(",]", body);
			}
		}

		[Fact]
		public void TheMessageOfAGraphErrorIsTheErrorOfTheQuery() {
			using (LocalGraph graph = new LocalGraph(request => request.Contains("$metadata") ? new[] { "application/xml", Metadata }
				: new[] { "application/json", "{\"error\":{\"code\":\"BadRequest\",\"message\":\"Invalid filter clause\"}}", "400" })) {
				Exception error = Assert.ThrowsAny<Exception>(() => Rows(Open(graph.Url), "SELECT id FROM Events WHERE subject = 'Launch'"));
				// The Graph error's code and message, joined by ": ", appear in the exception that
				// the query throws.
				Assert.Contains("BadRequest: Invalid filter clause", error.Message);
			}
		}

		[Fact]
		public void TheAdminAuthorizationUrlProcedureIsMappedUnderTheGraphOperations() {
			// The upper-case dotted procedure name resolves to the Graph admin authorization URL
			// procedure.
			Assert.IsType<GraphGetAdminOAuthAuthorizationUrlProcedure>(ProcedureDataAccess.Procedure("MELMETRO.OUTLOOKADOOPS.GETADMINOAUTHAUTHORIZATIONURL"));
		}
}
}
