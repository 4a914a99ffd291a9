using System;
using System.Data;
using System.Data.CData.GoogleSheets;
using System.Linq;
using EvdeFen.Sql;
using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	public class SelectTests {
		private const string Spreadsheet =
			"{\"spreadsheetId\":\"1Budgetxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx\",\"properties\":{\"title\":\"Budget\",\"locale\":\"en_US\"},\"sheets\":[" +
			"{\"properties\":{\"sheetId\":0,\"title\":\"Sheet1\",\"index\":0,\"sheetType\":\"GRID\",\"gridProperties\":{\"rowCount\":100,\"columnCount\":3}}}]}";

		private const string Values =
			"{\"range\":\"Sheet1!A1:C100\",\"majorDimension\":\"ROWS\",\"values\":[[\"Name\",\"Age\"],[\"Bob\",\"31\"],[\"Ann\",\"27\"]]}";

		/// <summary>
		/// SELECT * from a sheet the way the public command runs it (the engine statement over the
		/// connection's data-access chain; the command itself first runs the licence check, which
		/// accepts no key here), against the local service reached as the proxy: the sheet is found
		/// in the spreadsheet named by the Spreadsheet setting, its columns come from its header row
		/// and the values request gives the rows.
		/// </summary>
		[Fact]
		public void SelectFromASheetBecomesTheValuesRequestAndItsRows() {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/v4/spreadsheets/1Budgetxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx/values/") ? Values :
				target.StartsWith("/v4/spreadsheets/1Budgetxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx?") ? Spreadsheet : null)) {
				DataConnectionCore connection = new DataConnectionCore("net48");
				System.Collections.Hashtable settings = new System.Collections.Hashtable();
				settings[ErrorContext.SpacelessNormalize("OAuthAccessToken")] = "test-token";
				settings[ErrorContext.SpacelessNormalize("Spreadsheet")] = "1Budgetxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx";
				settings[ErrorContext.SpacelessNormalize("ProxyServer")] = "127.0.0.1";
				settings[ErrorContext.SpacelessNormalize("ProxyPort")] = server.Port.ToString();
				settings[ErrorContext.SpacelessNormalize("SSLServerCert")] = server.Thumbprint;
				connection.SetConnectionPropertyProvider(settings);
				Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
				Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, "SELECT * FROM [Budget_Sheet1]");

				DataTable table = new DataTable();
				table.Load(new GoogleSheetsDataReader(statement.ExecuteResultSet(new QueryParameterCollection()), "Budget_Sheet1", 0));

				Assert.Contains(server.Requests, r => r.StartsWith("GET /v4/spreadsheets/1Budgetxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx/values/"));
				Assert.Equal(new[] { "Bob", "Ann" }, table.Rows.Cast<DataRow>().Select(r => Convert.ToString(r["Name"])).ToArray());
				Assert.Equal(new[] { "31", "27" }, table.Rows.Cast<DataRow>().Select(r => Convert.ToString(r["Age"])).ToArray());
				Assert.All(server.Authorizations, a => Assert.Equal("Bearer test-token", a));
			}
		}

		/// <summary>A blank row between filled rows (a [] in the values read) is left out, and the rows after it keep their sheet row numbers as Ids.</summary>
		[Fact]
		public void BlankRowIsLeftOutAndTheRowsAfterItKeepTheirIds() {
			string values = "{\"range\":\"Sheet1!A1:C100\",\"majorDimension\":\"ROWS\",\"values\":[[\"Name\",\"Age\"],[\"Bob\",\"31\"],[],[\"Ann\"],[\"Cy\",\"27\"]]}";
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/v4/spreadsheets/" + DriveTests.Id + "/values/") ? values :
				target.StartsWith("/v4/spreadsheets/" + DriveTests.Id + "?") ? Spreadsheet : null)) {
				DataConnectionCore connection = DriveTests.Connect(server, "Spreadsheet", DriveTests.Id, "NullValueMode", "ReadAsNull");
				Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
				Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, "SELECT * FROM [Budget_Sheet1]");
				DataTable table = new DataTable();
				table.Load(new GoogleSheetsDataReader(statement.ExecuteResultSet(new QueryParameterCollection()), "Budget_Sheet1", 0));
				Assert.Equal(new[] { "2 Bob", "4 Ann", "5 Cy" }, table.Rows.Cast<DataRow>().Select(r => r["Id"] + " " + r["Name"]).ToArray());
			}
		}

		/// <summary>
		/// The Sheets table runs its script: the LISTSHEETS operation reads the spreadsheet named by
		/// the Spreadsheet setting and gives a row a sheet, with the spreadsheet's id and name.
		/// </summary>
		[Fact]
		public void SelectFromTheSheetsTableListsTheSheetsOfTheSpreadsheet() {
			using (LocalSheetsServer server = new LocalSheetsServer(target => target.StartsWith("/v4/spreadsheets/1Budgetxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx?") ? Spreadsheet : null)) {
				DataConnectionCore connection = new DataConnectionCore("net48");
				System.Collections.Hashtable settings = new System.Collections.Hashtable();
				settings[ErrorContext.SpacelessNormalize("OAuthAccessToken")] = "test-token";
				settings[ErrorContext.SpacelessNormalize("Spreadsheet")] = "1Budgetxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx";
				settings[ErrorContext.SpacelessNormalize("ProxyServer")] = "127.0.0.1";
				settings[ErrorContext.SpacelessNormalize("ProxyPort")] = server.Port.ToString();
				settings[ErrorContext.SpacelessNormalize("SSLServerCert")] = server.Thumbprint;
				connection.SetConnectionPropertyProvider(settings);
				Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
				Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, "SELECT * FROM [Sheets]");

				DataTable table = new DataTable();
				table.Load(new GoogleSheetsDataReader(statement.ExecuteResultSet(new QueryParameterCollection()), "Sheets", 0));

				Assert.Equal(1, table.Rows.Count);
				Assert.Equal("Budget", table.Rows[0]["SpreadsheetName"]);
				Assert.Equal("Sheet1", table.Rows[0]["SheetName"]);
				Assert.Equal(100, Convert.ToInt32(table.Rows[0]["RowCount"]));
			}
		}
	}
}
