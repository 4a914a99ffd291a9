using System.Data;
using System.Data.CData.GoogleSheets;
using System.Linq;
using EvdeFen.Sql;
using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// Column names from a header row with repeated names, and LIMIT when the records are a sheet's columns.
	/// </summary>
	public class HeaderAndOrientationTests {
		private const string Id = DriveTests.Id;

		/// <summary>A header naming a column like the name a later duplicate would get (Name, Name1, Name) keeps every column: the second Name becomes name2.</summary>
		[Fact]
		public void DuplicateHeaderNameSkipsANameAColumnAlreadyHas() {
			Item settings = new Item();
			settings.AddEntry("header", "true");
			settings.AddEntry("transform:colcount", "4");
			Item[] rows = ValuesRowsTests.Read(settings, ValuesRowsTests.ValuesRow("Name", "Name1", "Name"), ValuesRowsTests.ValuesRow("Bob", "Robert", "Bobby"));

			Assert.Equal("Bob", rows[1].GetEntry("name"));
			Assert.Equal("Robert", rows[1].GetEntry("name1"));
			Assert.Equal("Bobby", rows[1].GetEntry("name2"));
		}

		/// <summary>In COLUMNS orientation a sheet's records are its columns: LIMIT 2 reads the header column and two more, A to C, as ROWS reads rows 1 to 3.</summary>
		[Fact]
		public void LimitInColumnsOrientationReadsTheHeaderAndThatManyColumns() {
			const string spreadsheet =
				"{\"spreadsheetId\":\"" + Id + "\",\"properties\":{\"title\":\"Budget\",\"locale\":\"en_US\"},\"sheets\":[" +
				"{\"properties\":{\"sheetId\":0,\"title\":\"Sheet1\",\"index\":0,\"sheetType\":\"GRID\",\"gridProperties\":{\"rowCount\":2,\"columnCount\":100}}}]}";
			const string values = "{\"range\":\"Sheet1!A1:C2\",\"majorDimension\":\"COLUMNS\",\"values\":[[\"Name\",\"Bob\",\"Ann\"],[\"Age\",\"31\",\"27\"]]}";
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/v4/spreadsheets/" + Id + "/values/") ? values :
				target.StartsWith("/v4/spreadsheets/" + Id + "?") ? spreadsheet : null)) {
				DataConnectionCore connection = DriveTests.Connect(server, "Spreadsheet", Id, "Orientation", "COLUMNS", "ShowEmptyRows", "true", "SupportEnhancedSQL", "false");
				Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
				Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, "SELECT * FROM [Budget_Sheet1] LIMIT 2");
				new DataTable().Load(new GoogleSheetsDataReader(statement.ExecuteResultSet(new QueryParameterCollection()), "Budget_Sheet1", 0));

				Assert.Contains(server.Requests, r => r.StartsWith("GET /v4/spreadsheets/" + Id + "/values/'Sheet1'!A1:C?"));
			}
		}
	}
}
