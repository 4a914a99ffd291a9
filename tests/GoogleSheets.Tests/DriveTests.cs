/*
 * Exercises the Drive side of the Sheets connection against LocalSheetsServer, reached as the
 * proxy through the settings Connect writes. Each test gives the server a route function from
 * request target to body, where null means no answer. It then lists tables or runs a SELECT or an
 * EXEC through a Connection engine and a GoogleSheetsDataReader. Finally it checks the recorded
 * requests, bodies and authorizations together with the rows. The last tests call the Drive file
 * client, a request parameter and the SSL status holder directly.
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
	/// The Drive side of the connection, against the local service reached as the proxy: with no
	/// Spreadsheet setting the tables come from the Drive listing of spreadsheets, and the Drive
	/// procedures send their Drive request.
	/// </summary>
	public class DriveTests {
		/// <summary>
		/// The spreadsheet id that the routes match in paths; Spreadsheet and Files both carry it,
		/// so the listing and the metadata point to the same file.
		/// </summary>
		internal const string Id = "1Budgetxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx";
		/// <summary>
		/// Spreadsheet metadata with one grid sheet, Sheet1, in a spreadsheet titled Budget; the
		/// tests expect that sheet as the table Budget_Sheet1.
		/// </summary>
		internal const string Spreadsheet =
			"{\"spreadsheetId\":\"" + Id + "\",\"properties\":{\"title\":\"Budget\",\"locale\":\"en_US\"},\"sheets\":[" +
			"{\"properties\":{\"sheetId\":0,\"title\":\"Sheet1\",\"index\":0,\"sheetType\":\"GRID\",\"gridProperties\":{\"rowCount\":100,\"columnCount\":3}}}]}";
		/// <summary>
		/// A Drive listing that holds that one spreadsheet file.
		/// </summary>
		private const string Files =
			"{\"files\":[{\"id\":\"" + Id + "\",\"name\":\"Budget\",\"mimeType\":\"application/vnd.google-apps.spreadsheet\",\"parents\":[\"root\"]}]}";

		/// <summary>A connection to the local service reached as the proxy, with more settings as name, value pairs (a null value is left out).</summary>
		internal static DataConnectionCore Connect(LocalSheetsServer server, params string[] more) {
			// The names go through SpacelessNormalize, the same form in which the connection looks
			// keys up.
			DataConnectionCore connection = new DataConnectionCore("net48");
			System.Collections.Hashtable settings = new System.Collections.Hashtable();
			settings[ErrorContext.SpacelessNormalize("OAuthAccessToken")] = "test-token";
			settings[ErrorContext.SpacelessNormalize("ProxyServer")] = "127.0.0.1";
			settings[ErrorContext.SpacelessNormalize("ProxyPort")] = server.Port.ToString();
			settings[ErrorContext.SpacelessNormalize("SSLServerCert")] = server.Thumbprint;
			// Pairs are read two at a time, and a trailing name without a value is skipped. A
			// later pair overrides a default, while a null value keeps the default, so
			// Connect(server, "APIKey", null) is the same as Connect(server).
			for (int i = 0; i + 1 < more.Length; i += 2) if (more[i + 1] != null) settings[ErrorContext.SpacelessNormalize(more[i])] = more[i + 1];
			connection.SetConnectionPropertyProvider(settings);
			return connection;
		}

		[Fact]
		public void TablesComeFromTheDriveListingOfSpreadsheets() {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/drive/v3/files?") ? Files :
				target.StartsWith("/v4/spreadsheets/" + Id + "?") ? Spreadsheet : null)) {
				// Null filters ask for every table.
				TableInfo[] tables = Connect(server).GetTables(null, null, null);

				string listing = server.Requests.First(r => r.StartsWith("GET /drive/v3/files?"));
				// The listing asks only for spreadsheets that are not in the trash; the test
				// escapes the filter the same way the request's query text carries it.
				Assert.Contains("q=" + Uri.EscapeDataString("trashed=false and mimeType='application/vnd.google-apps.spreadsheet'"), listing);
				Assert.Contains("Budget_Sheet1", tables.Select(t => t.GetTableName()));
				// Every request has to carry the bearer token set as OAuthAccessToken.
				Assert.All(server.Authorizations, a => Assert.Equal("Bearer test-token", a));
			}
		}

		/// <summary>With an API key, the spreadsheet ids given in the SpreadsheetId property list the tables of those spreadsheets.</summary>
		[Fact]
		public void TablesOfTheSpreadsheetIdPropertyAreListedWithAnApiKey() {
			// No Drive route is given here, so any Drive request gets a 404 and the tables have to
			// come from the spreadsheet request.
			using (LocalSheetsServer server = new LocalSheetsServer(target => target.StartsWith("/v4/spreadsheets/" + Id + "?") ? Spreadsheet : null)) {
				TableInfo[] tables = Connect(server, "APIKey", "test-key", "SpreadsheetId", Id).GetTables(null, null, null);

				Assert.Contains("Budget_Sheet1", tables.Select(t => t.GetTableName()));
			}
		}

		/// <summary>Connections of the same settings share the metadata cache: the second lists its tables without asking the service again.</summary>
		[Fact]
		public void ASecondConnectionOfTheSameSettingsListsTablesFromTheMetadataCache() {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/drive/v3/files?") ? Files :
				target.StartsWith("/v4/spreadsheets/" + Id + "?") ? Spreadsheet : null)) {
				TableInfo[] first = Connect(server).GetTables(null, null, null);
				// Requests are counted after the first listing; an unchanged count after the
				// second listing shows the new connection read the shared cache.
				int requests = server.Requests.Count;
				TableInfo[] second = Connect(server).GetTables(null, null, null);

				Assert.Equal(first.Select(t => t.GetTableName()), second.Select(t => t.GetTableName()));
				Assert.Contains("Budget_Sheet1", second.Select(t => t.GetTableName()));
				Assert.Equal(requests, server.Requests.Count);
			}
		}

		/// <summary>DownloadDocument exports a spreadsheet in the procedure's default format and gives the file as base64, its default encoding.</summary>
		[Fact]
		public void DownloadDocumentExportsTheSpreadsheet() {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/drive/v3/files/" + Id + "/export?") ? "PK-xlsx-bytes" :
				target.StartsWith("/drive/v3/files/" + Id + "?") ? "{\"id\":\"" + Id + "\",\"mimeType\":\"application/vnd.google-apps.spreadsheet\"}" : null)) {
				DataConnectionCore connection = Connect(server);
				// The engine wraps the core connection and its data access, and statements come
				// from its factory.
				Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
				Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, "EXEC DownloadDocument @Id = '" + Id + "'");
				DataTable table = new DataTable();
				table.Load(new GoogleSheetsDataReader(statement.ExecuteResultSet(new QueryParameterCollection()), "DownloadDocument", 0));

				string export = server.Requests.Single(r => r.Contains("/export?"));
				// No format was given, so the export asks for the xlsx MIME type.
				Assert.Contains("mimeType=" + Uri.EscapeDataString("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"), export);
				// FileData is the base64 of the exported bytes, here the UTF-8 bytes of the served
				// text.
				Assert.Equal(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("PK-xlsx-bytes")), table.Rows[0]["FileData"]);
				Assert.Equal("TRUE", table.Rows[0]["Success"]);
			}
		}

		[Fact]
		public void TheSpreadsheetsTableListsTheDriveFilesOfTheSpreadsheetType() {
			using (LocalSheetsServer server = new LocalSheetsServer(target => target.StartsWith("/drive/v3/files?") ? Files : null)) {
				DataConnectionCore connection = Connect(server);
				Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
				Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, "SELECT * FROM Spreadsheets");
				DataTable table = new DataTable();
				table.Load(new GoogleSheetsDataReader(statement.ExecuteResultSet(new QueryParameterCollection()), "Spreadsheets", 0));

				// Single holds because the table needs only the Drive listing, whose filter
				// carries the spreadsheet MIME type.
				Assert.Contains("q=" + Uri.EscapeDataString("mimeType='application/vnd.google-apps.spreadsheet'"), server.Requests.Single());
				Assert.Equal(Id, table.Rows[0]["Id"]);
				Assert.Equal("Budget", table.Rows[0]["Name"]);
			}
		}

		/// <summary>SYS_CLEARMETADATACACHE forgets the shared metadata: the next connection of the same settings lists its tables from the service again.</summary>
		[Fact]
		public void ClearingTheMetadataCacheListsTablesFromTheServiceAgain() {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/drive/v3/files?") ? Files :
				target.StartsWith("/v4/spreadsheets/" + Id + "?") ? Spreadsheet : null)) {
				DataConnectionCore connection = Connect(server);
				connection.GetTables(null, null, null);
				// Listings so far; clearing the cache and then connecting again has to add exactly
				// one more.
				int listings = server.Requests.Count(r => r.StartsWith("GET /drive/v3/files?"));
				Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
				// The result set is never read; running the procedure is enough for the next
				// connection to list again.
				engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, "EXEC SYS_CLEARMETADATACACHE").ExecuteResultSet(new QueryParameterCollection());
				Connect(server).GetTables(null, null, null);

				Assert.Equal(listings + 1, server.Requests.Count(r => r.StartsWith("GET /drive/v3/files?")));
			}
		}

		private static DataTable Query(LocalSheetsServer server, string sql) {
			DataConnectionCore connection = Connect(server);
			Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
			DataTable table = new DataTable();
			// An empty table name is passed to the reader for every query here.
			table.Load(new GoogleSheetsDataReader(engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, sql).ExecuteResultSet(new QueryParameterCollection()), "", 0));
			return table;
		}

		[Fact]
		public void SysTablesAndSysTableColumnsListTheSheetsAndTheirColumns() {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/drive/v3/files?") ? Files :
				target.StartsWith("/v4/spreadsheets/" + Id + "/values/") ? "{\"values\":[[\"Name\",\"Age\"],[\"Bob\",\"31\"]]}" :
				target.StartsWith("/v4/spreadsheets/" + Id + "?") ? Spreadsheet : null)) {
				Assert.Contains("Budget_Sheet1", Query(server, "SELECT * FROM sys_tables").Rows.Cast<DataRow>().Select(r => (string)r["TableName"]));
				// The key column id comes first, then the header names Name and Age lower-cased.
				Assert.Equal(new[] { "id", "name", "age" }, Query(server, "SELECT * FROM sys_tablecolumns WHERE TableName = 'Budget_Sheet1'").Rows.Cast<DataRow>().Select(r => (string)r["ColumnName"]));
			}
		}

		[Fact]
		public void AnUnknownColumnInTheWhereNamesItsTable() {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/drive/v3/files?") ? Files :
				target.StartsWith("/v4/spreadsheets/" + Id + "/values/") ? "{\"values\":[[\"Name\",\"Age\"],[\"Bob\",\"31\"]]}" :
				target.StartsWith("/v4/spreadsheets/" + Id + "?") ? Spreadsheet : null)) {
				// ShowDeleted is not a column of this sheet; any exception type is accepted, and
				// only the message is checked.
				Exception error = Assert.ThrowsAny<Exception>(() => Query(server, "SELECT * FROM [Budget_Sheet1] WHERE ShowDeleted = true"));
				Assert.Contains("Unrecognized column [ShowDeleted] in query for table [Budget_Sheet1].", error.Message);
			}
		}

		/// <summary>UploadDocument starts a resumable upload with the file's metadata and puts the local file's content at the session's address.</summary>
		[Fact]
		public void UploadDocumentUploadsALocalFileAndGivesItsId() {
			// A temporary local file with CSV text for the upload to read; it is deleted after the
			// server is disposed.
			string file = System.IO.Path.GetTempFileName();
			System.IO.File.WriteAllText(file, "Name,Age\nBob,31\n");
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/upload/drive/v3/files?") ? "" : target.StartsWith("/upload/session?") ? "{\"id\":\"1Upxxxxx\",\"name\":\"plan.csv\"}" : null)) {
				// Location gives the session address returned for the session start. Though it
				// names the service host, the PUT reaches this server through the proxy, as the
				// second recorded request shows.
				server.Location = target => target.StartsWith("/upload/drive/v3/files?") ? "https://www.googleapis.com/upload/session?upload_id=u1" : null;
				DataTable table = Query(server, "EXEC UploadDocument @Name = 'plan.csv', @LocalFile = '" + file + "', @ParentIds = 'folder1'");

				// Exactly two requests in this order: the resumable session start, then the
				// content PUT.
				Assert.Equal(new[] { "POST /upload/drive/v3/files?supportsTeamDrives=true&uploadType=resumable", "PUT /upload/session?upload_id=u1" }, server.Requests);
				// Spaces are removed so the JSON checks do not depend on formatting.
				string metadata = server.Bodies[0].Replace(" ", "");
				Assert.Contains("\"name\":\"plan.csv\"", metadata);
				Assert.Contains("\"mimeType\":\"application/vnd.google-apps.spreadsheet\"", metadata);
				Assert.Contains("\"parents\":[\"folder1\"]", metadata);
				// The PUT body is the file's text unchanged.
				Assert.Equal("Name,Age\nBob,31\n", server.Bodies[1]);
				Assert.Equal("1Upxxxxx", table.Rows[0]["Id"]);
				Assert.Equal("TRUE", table.Rows[0]["Success"]);
			}
			System.IO.File.Delete(file);
		}

		/// <summary>With an Id, UploadDocument updates that file: the session starts with a PATCH of its metadata and the FileData (base64) is its content.</summary>
		[Fact]
		public void UploadDocumentWithAnIdUpdatesThatFile() {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/upload/drive/v3/files/" + Id + "?") ? "" : target.StartsWith("/upload/session?") ? "{\"id\":\"" + Id + "\"}" : null)) {
				// Here the Location route matches the PATCH path under /upload/drive/v3/files/.
				server.Location = target => target.StartsWith("/upload/drive/v3/files/") ? "https://www.googleapis.com/upload/session?upload_id=u2" : null;
				// FileData is the base64 of "a,b", and the server has to receive the decoded text.
				DataTable table = Query(server, "EXEC UploadDocument @Id = '" + Id + "', @FileData = '" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("a,b")) + "'");

				Assert.Equal(new[] { "PATCH /upload/drive/v3/files/" + Id + "?supportsTeamDrives=true&uploadType=resumable", "PUT /upload/session?upload_id=u2" }, server.Requests);
				Assert.Equal("a,b", server.Bodies[1]);
				Assert.Equal(Id, table.Rows[0]["Id"]);
			}
		}

		[Fact]
		public void CreateSpreadsheetCreatesTheDriveFile() {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/drive/v3/files?") ? "{\"id\":\"1Newxxxxx\",\"name\":\"Plan\"}" : null)) {
				DataConnectionCore connection = Connect(server);
				Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
				Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, "EXEC CreateSpreadsheet @Title = 'Plan', @Starred = 'true'");
				IResultSet result = statement.ExecuteResultSet(new QueryParameterCollection());
				DataTable table = new DataTable();
				table.Load(new GoogleSheetsDataReader(result, "CreateSpreadsheet", 0));

				Assert.Equal("POST /drive/v3/files?supportsTeamDrives=true", server.Requests.Single());
				string body = server.Bodies.Single().Replace(" ", "");
				Assert.Contains("\"name\":\"Plan\"", body);
				Assert.Contains("\"mimeType\":\"application/vnd.google-apps.spreadsheet\"", body);
				// The string 'true' given for @Starred is sent as a JSON boolean.
				Assert.Contains("\"starred\":true", body);
				Assert.Equal("1Newxxxxx", table.Rows[0]["Id"]);
				Assert.Equal("TRUE", table.Rows[0]["Success"]);
			}
		}

		/// <summary>A request parameter of the Drive client (its name and value) cloned keeps its text when the original's is set anew.</summary>
		[Fact]
		public void AClonedDraftStateKeepsItsTextWhenTheOriginalChanges() {
			DraftState original = new DraftState();
			original.SetPrimaryText("q");
			original.SetSecondaryText("trashed=false");
			// The copy is taken before the original's texts are set anew.
			DraftState copy = (DraftState)original.Clone();
			original.SetPrimaryText("fields");
			original.SetSecondaryText("*");

			Assert.Equal("q", copy.GetPrimaryText());
			Assert.Equal("trashed=false", copy.GetSecondaryText());
		}

		/// <summary>The Drive client of the other version writes a download into the stream set as its download stream.</summary>
		[Fact]
		public void TheDriveClientDownloadsIntoTheDownloadStream() {
			const string File = "{\"id\":\"f1\",\"name\":\"a.txt\",\"mimeType\":\"text/plain\"}";
			// Every target gets the same JSON, so whatever the client downloads is that text.
			using (LocalSheetsServer server = new LocalSheetsServer(target => File)) {
				DriveFileClient client = new DriveFileClient(null, null);
				// HostName points the client straight at the local port over http, not through a
				// proxy.
				client.Config("HostName=http://127.0.0.1:" + server.Port);
				MemoryOutputSink sink = new MemoryOutputSink();
				client.SetDownloadStream(sink);
				client.DownloadFile("f1", "");

				Assert.Equal(File, System.Text.Encoding.UTF8.GetString(sink.q()));
			}
		}

		/// <summary>The SSL status holder (the Drive connection's base) keeps a status when its log file cannot be opened, and leaves the log out.</summary>
		[Fact]
		public void AnSslStatusIsKeptWhenTheLogFileCannotBeOpened() {
			Item settings = new Item();
			// The log path lies in a new directory named by a fresh GUID that is never created, so
			// opening the log file fails.
			settings.AddEntry("logfile", System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "ssl.log"));
			SslValidator validator = new SslValidator();
			validator.Config = new RequestContext(settings);
			validator.AddStatus("OK");

			Assert.Equal(1, validator.StatusCodes.R());
		}

		/// <summary>A drawing downloaded with the svg export format is exported as image/svg+xml.</summary>
		[Fact]
		public void TheDriveClientExportsADrawingAsSvg() {
			const string Drawing = "{\"id\":\"d1\",\"name\":\"d\",\"mimeType\":\"application/vnd.google-apps.drawing\"}";
			// Only the export path gets the SVG text; every other target gets the drawing's
			// metadata.
			using (LocalSheetsServer server = new LocalSheetsServer(target => target.StartsWith("/drive/v3/files/d1/export?") ? "<svg/>" : Drawing)) {
				DriveFileClient client = new DriveFileClient(null, null);
				client.Config("HostName=http://127.0.0.1:" + server.Port);
				client.Config("DrawingsExportFormat=svg");
				client.SetDownloadStream(new MemoryOutputSink());
				client.DownloadFile("d1", "");

				// The export MIME type image/svg+xml appears escaped in the query.
				Assert.Contains(server.Requests, r => r.StartsWith("GET /drive/v3/files/d1/export?") && r.Contains("image%2Fsvg%2Bxml"));
			}
		}
	}
}
