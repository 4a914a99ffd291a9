/*
 * INSERT, UPDATE and DELETE SQL runs against a local server whose replies Respond picks by request
 * path, and each test then checks the method, path and JSON body of the write the statement sent.
 * The spreadsheet has one sheet with sheetId 7 and a header row Name, Age over three data rows.
 * The cell addresses and row indexes in the assertions come from that layout. The last test runs
 * AddRow directly over two XML feed replies instead.
 */
using System;
using System.Data;
using System.Data.CData.GoogleSheets;
using System.Linq;
using EvdeFen.Sql;
using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// INSERT, UPDATE and DELETE on a sheet through the engine statement over the connection's
	/// data-access chain (as the public command runs them behind its licence check), against the
	/// local service reached as the proxy: each becomes the write request the operation builds.
	/// </summary>
	public class WriteTests {
		private const string Id = DriveTests.Id;
		/// <summary>
		/// The sheet's id is 7, and every deleteDimension range below must carry that value.
		/// </summary>
		private const string Spreadsheet =
			"{\"spreadsheetId\":\"" + Id + "\",\"properties\":{\"title\":\"Budget\",\"locale\":\"en_US\"},\"sheets\":[" +
			"{\"properties\":{\"sheetId\":7,\"title\":\"Sheet1\",\"index\":0,\"sheetType\":\"GRID\",\"gridProperties\":{\"rowCount\":100,\"columnCount\":3}}}]}";
		/// <summary>
		/// Header in row 1, then Bob in row 2, Ann in row 3 and Cy in row 4; Bob and Cy share Age
		/// 31, which the WHERE Age = 31 test relies on.
		/// </summary>
		private const string Values =
			"{\"range\":\"Sheet1!A1:C100\",\"majorDimension\":\"ROWS\",\"values\":[[\"Name\",\"Age\"],[\"Bob\",\"31\"],[\"Ann\",\"27\"],[\"Cy\",\"31\"]]}";

		/// <summary>
		/// The checks run in order: the :append test comes before the general values/ prefix, which
		/// would otherwise answer an append with the read reply. The values:batchUpdate path has a
		/// colon, not a slash, after values, so it does not match values/. Any other target gets
		/// null.
		/// </summary>
		private static string Respond(string target) {
			if (target.StartsWith("/v4/spreadsheets/" + Id + "?")) return Spreadsheet;
			if (target.StartsWith("/v4/spreadsheets/" + Id + "/values/") && target.Contains(":append"))
				return "{\"spreadsheetId\":\"" + Id + "\",\"updates\":{\"updatedRange\":\"Sheet1!A4:B4\",\"updatedRows\":1}}";
			if (target.StartsWith("/v4/spreadsheets/" + Id + "/values/")) return Values;
			if (target.StartsWith("/v4/spreadsheets/" + Id + "/values:batchUpdate")) return "{\"spreadsheetId\":\"" + Id + "\",\"totalUpdatedCells\":1,\"responses\":[{\"updatedRange\":\"Sheet1!B2\"}]}";
			if (target.StartsWith("/v4/spreadsheets/" + Id + ":batchUpdate")) return "{\"spreadsheetId\":\"" + Id + "\",\"replies\":[{}]}";
			return null;
		}

		/// <summary>
		/// Each call builds a fresh connection and statement. The GoogleSheetsParameter values pass
		/// through a command's parameter collection to become query parameters, and the call
		/// returns the affected-row count the result set reports.
		/// </summary>
		private static int Run(LocalSheetsServer server, string sql, params GoogleSheetsParameter[] parameters) {
			DataConnectionCore connection = DriveTests.Connect(server, "Spreadsheet", Id);
			Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
			Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, sql);
			GoogleSheetsCommand command = new GoogleSheetsCommand();
			command.Parameters.AddRange(parameters);
			IResultSet result = statement.ExecuteResultSet(command.Parameters.ToQueryParameters());
			return result.GetRowsAffected();
		}

		/// <summary>
		/// Requests and Bodies share one index, so the body returned is the one sent with the first
		/// request line that starts with the prefix.
		/// </summary>
		private static string Posted(LocalSheetsServer server, string prefix) {
			int i = server.Requests.FindIndex(r => r.StartsWith(prefix));
			Assert.True(i >= 0, "no request " + prefix + " among " + string.Join(", ", server.Requests));
			return server.Bodies[i];
		}

		[Fact]
		public void InsertAppendsTheRowInTheColumnsPlaces() {
			using (LocalSheetsServer server = new LocalSheetsServer(Respond)) {
				// The columns are listed as Age, Name, but the appended row follows the header
				// order Name, Age, giving ["Cy","40"].
				Run(server, "INSERT INTO [Budget_Sheet1] (Age, Name) VALUES ('40', 'Cy')");
				string body = Posted(server, "POST /v4/spreadsheets/" + Id + "/values/");
				Assert.Contains(":append", server.Requests.First(r => r.StartsWith("POST")));
				Assert.Contains("\"values\":[[\"Cy\",\"40\"]]", body.Replace(" ", ""));
			}
		}

		[Fact]
		public void UpdateWritesEachValueToItsCell() {
			using (LocalSheetsServer server = new LocalSheetsServer(Respond)) {
				// Id 2 is the sheet row number, so Bob's Age, column B of row 2, is written to the
				// single range 'Sheet1'!B2.
				Run(server, "UPDATE [Budget_Sheet1] SET Age = '32' WHERE Id = 2");
				string body = Posted(server, "POST /v4/spreadsheets/" + Id + "/values:batchUpdate").Replace(" ", "");
				Assert.Contains("\"range\":\"'Sheet1'!B2\"", body);
				Assert.Contains("\"values\":[[\"32\"]]", body);
			}
		}

		/// <summary>The parameters take their values before the request: the cell of the row given is written, and the UPDATE answers the row it wrote.</summary>
		[Fact]
		public void ParameterisedUpdateWritesTheRowGivenAndCountsIt() {
			using (LocalSheetsServer server = new LocalSheetsServer(Respond)) {
				// @k = 3 picks Ann's row 3, so the value goes to B3, and the count returned is 1.
				Assert.Equal(1, Run(server, "UPDATE [Budget_Sheet1] SET Age = @x WHERE Id = @k", new GoogleSheetsParameter("@x", "26"), new GoogleSheetsParameter("@k", 3)));
				string body = Posted(server, "POST /v4/spreadsheets/" + Id + "/values:batchUpdate").Replace(" ", "");
				Assert.Contains("\"data\":[{\"range\":\"'Sheet1'!B3\",\"majorDimension\":\"ROWS\",\"values\":[[\"26\"]]}]", body);
			}
		}

		/// <summary>A WHERE other than Id = value takes the rows a SELECT with it gives: rows 2 and 4 are written, then deleted (the lower first), and each statement answers 2.</summary>
		[Fact]
		public void UpdateAndDeleteByAnotherColumnChangeTheRowsItSelects() {
			using (LocalSheetsServer server = new LocalSheetsServer(Respond)) {
				// Age = 31 matches Bob in row 2 and Cy in row 4, and Name is column A, so the data
				// list holds A2 and then A4.
				Assert.Equal(2, Run(server, "UPDATE [Budget_Sheet1] SET Name = 'Di' WHERE Age = 31"));
				string body = Posted(server, "POST /v4/spreadsheets/" + Id + "/values:batchUpdate").Replace(" ", "");
				Assert.Contains("\"data\":[{\"range\":\"'Sheet1'!A2\",\"majorDimension\":\"ROWS\",\"values\":[[\"Di\"]]},{\"range\":\"'Sheet1'!A4\",\"majorDimension\":\"ROWS\",\"values\":[[\"Di\"]]}]", body);
				// The ranges are zero-based and end-exclusive: row 4 is startIndex 3, endIndex 4,
				// and row 2 is 1 to 2. The body lists row 4 first, and deleting the higher row
				// first leaves the lower row's index unchanged.
				Assert.Equal(2, Run(server, "DELETE FROM [Budget_Sheet1] WHERE Age = 31"));
				body = Posted(server, "POST /v4/spreadsheets/" + Id + ":batchUpdate").Replace(" ", "");
				Assert.Contains("\"requests\":[{\"deleteDimension\":{\"range\":{\"sheetId\":7,\"dimension\":\"ROWS\",\"startIndex\":3,\"endIndex\":4}}},{\"deleteDimension\":{\"range\":{\"sheetId\":7,\"dimension\":\"ROWS\",\"startIndex\":1,\"endIndex\":2}}}]", body);
			}
		}

		[Fact]
		public void DeleteRemovesTheRowOfTheId() {
			using (LocalSheetsServer server = new LocalSheetsServer(Respond)) {
				// Id 3 is sheet row 3, so the deleteDimension range on sheetId 7 runs from
				// startIndex 2 to endIndex 3.
				Run(server, "DELETE FROM [Budget_Sheet1] WHERE Id = 3");
				string body = Posted(server, "POST /v4/spreadsheets/" + Id + ":batchUpdate").Replace(" ", "");
				Assert.Contains("\"deleteDimension\"", body);
				Assert.Contains("\"sheetId\":7", body);
				Assert.Contains("\"startIndex\":2", body);
				Assert.Contains("\"endIndex\":3", body);
			}
		}

		/// <summary>AddRow of the feed version, given a sheet name and the feed link of its spreadsheet, finds the sheet's list feed and posts the row there, each request with the authtoken input.</summary>
		[Fact]
		public void AddRowFindsTheListFeedOfTheSheetNameAndSendsTheAuthToken() {
			// url can only be set once the server has a port. The responder reads it when a
			// request arrives, so the replies carry absolute links to this server.
			string url = null;
			// A target containing /worksheets/ gets a feed whose Sheet1 entry points at a list
			// feed. Every other request gets an entry whose edit link becomes the row link.
			using (LocalSheetsServer server = new LocalSheetsServer(target => target.Contains("/worksheets/")
					? "<?xml version='1.0'?><feed><entry><title>Sheet1</title><content src='" + url + "feeds/list/k/od6/private/full'/></entry></feed>"
					: "<?xml version='1.0'?><entry><link rel='edit' href='" + url + "row1'/></entry>")) {
				url = "http://127.0.0.1:" + server.Port + "/";
				Item input = new Item();
				foreach (string[] p in new[] { new[] { "authtoken", "test-token" }, new[] { "sheetname", "Sheet1" }, new[] { "feedlink", url + "feeds/worksheets/k/private/full" }, new[] { "map:age", "Age" }, new[] { "age", "31" } })
					input.AddEntry(p[0], p[1]);
				RequestContext context = new RequestContext(input);
				new AddRow().Execute(context);

				// Exactly two requests are made: a GET of the worksheets feed, then a POST of the
				// row to the list feed that the Sheet1 entry names.
				Assert.Equal(new[] { "GET /feeds/worksheets/k/private/full", "POST /feeds/list/k/od6/private/full" }, server.Requests);
				Assert.Equal(new[] { "Bearer test-token", "Bearer test-token" }, server.Authorizations);
				// rowlink is the edit link of the entry returned by the POST.
				Assert.Equal(url + "row1", context.GetOutputItem().GetEntry("rowlink"));
			}
		}
	}
}
