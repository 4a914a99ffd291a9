using System;
using System.Data;
using System.Data.CData.GoogleSheets;
using System.Linq;
using EvdeFen.Sql;
using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// The rest of a SELECT on a sheet that the values request can't carry (its WHERE on other
	/// columns, its ORDER BY, its select list) is taken by the enhanced SQL layer of the chain
	/// (SupportEnhancedSQL, on by default); with the setting off it is refused.
	/// </summary>
	public class EnhancedSqlTests {
		private const string Id = DriveTests.Id;
		private const string Values =
			"{\"range\":\"Sheet1!A1:C100\",\"majorDimension\":\"ROWS\",\"values\":[[\"Name\",\"Age\",\"City\"]," +
			"[\"Bob\",\"31\",\"Oslo\"],[\"Ann\",\"27\",\"Rome\"],[\"Cid\",\"100\",\"Oslo\"],[\"Dee\",\"9\",\"Oslo\"]]}";
		private const string People = "{\"range\":\"People!A1:B100\",\"majorDimension\":\"ROWS\",\"values\":[[\"City\",\"Country\"],[\"Oslo\",\"Norway\"],[\"Rome\",\"Italy\"]]}";
		private const string TwoSheets = "{\"spreadsheetId\":\"" + Id + "\",\"properties\":{\"title\":\"Budget\",\"locale\":\"en_US\"},\"sheets\":[" +
			"{\"properties\":{\"sheetId\":0,\"title\":\"Sheet1\",\"index\":0,\"sheetType\":\"GRID\",\"gridProperties\":{\"rowCount\":100,\"columnCount\":3}}}," +
			"{\"properties\":{\"sheetId\":1,\"title\":\"People\",\"index\":1,\"sheetType\":\"GRID\",\"gridProperties\":{\"rowCount\":100,\"columnCount\":2}}}]}";

		private static DataTable Select(string sql, string supportEnhancedSql) {
			using (LocalSheetsServer server = new LocalSheetsServer(target =>
				target.StartsWith("/v4/spreadsheets/" + Id + "/values/") ? (target.Contains("People") ? People : Values) :
				target.StartsWith("/v4/spreadsheets/" + Id + "?") ? TwoSheets : null)) {
				DataConnectionCore connection = DriveTests.Connect(server, "Spreadsheet", Id, "SupportEnhancedSQL", supportEnhancedSql);
				Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
				Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, sql);
				DataTable table = new DataTable();
				table.Load(new GoogleSheetsDataReader(statement.ExecuteResultSet(new QueryParameterCollection()), "Budget_Sheet1", 0));
				return table;
			}
		}

		[Fact]
		public void WhereOnAnotherColumnOrderByAndTheSelectListAreAppliedOrRefusedWithoutEnhancedSql() {
			const string sql = "SELECT Age, Name FROM [Budget_Sheet1] WHERE City = 'Oslo' AND Age > 20 ORDER BY Age DESC";
			DataTable table = Select(sql, null);

			Assert.Equal(new[] { "Age", "Name" }, table.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToArray(), StringComparer.OrdinalIgnoreCase);
			Assert.Equal(new[] { "Cid", "Bob" }, table.Rows.Cast<DataRow>().Select(r => Convert.ToString(r["Name"])).ToArray());
			Assert.Equal(new[] { "100", "31" }, table.Rows.Cast<DataRow>().Select(r => Convert.ToString(r["Age"])).ToArray());
			Exception refused = Assert.ThrowsAny<Exception>(() => Select(sql, "false"));
			Assert.Contains("SupportEnhancedSQL", refused.Message);
		}

		private static string[] Column(DataTable table, string name) {
			return table.Rows.Cast<DataRow>().Select(r => Convert.ToString(r[name])).ToArray();
		}

		[Fact]
		public void GroupByDistinctAndAJoinOfTwoSheetsRunInMemory() {
			DataTable grouped = Select("SELECT City, COUNT(*) AS Names, SUM(Age) AS Years FROM [Budget_Sheet1] GROUP BY City ORDER BY City", null);
			Assert.Equal(new[] { "Oslo", "Rome" }, Column(grouped, "City"));
			Assert.Equal(new[] { "3", "1" }, Column(grouped, "Names"));
			Assert.Equal(new[] { "140", "27" }, Column(grouped, "Years"));

			Assert.Equal(new[] { "Oslo", "Rome" }, Column(Select("SELECT DISTINCT City FROM [Budget_Sheet1]", null), "City"));

			DataTable joined = Select("SELECT s.Name, p.Country FROM [Budget_Sheet1] s JOIN [Budget_People] p ON s.City = p.City WHERE s.Age < 50 ORDER BY s.Name", null);
			Assert.Equal(new[] { "Ann", "Bob", "Dee" }, Column(joined, "Name"));
			Assert.Equal(new[] { "Italy", "Norway", "Norway" }, Column(joined, "Country"));
		}

		/// <summary>A sub-query in the WHERE, which the engine does not run, is refused before the WHERE reaches the sheet's request.</summary>
		[Fact]
		public void ASubQueryInTheWhereIsRefused() {
			NotSupportedException refused = Assert.Throws<NotSupportedException>(() => Select("SELECT * FROM [Budget_Sheet1] WHERE City IN (SELECT City FROM [Budget_People] WHERE Country = 'Italy')", null));
			Assert.Equal("The sub-query (SELECT [City] FROM [Budget_People] WHERE [Country] = 'Italy') is not evaluated in memory.", refused.Message);
		}

		/// <summary>A UNION is refused: the left SELECT's sheet whole is no answer to it.</summary>
		[Fact]
		public void AUnionIsRefused() {
			NotSupportedException refused = Assert.Throws<NotSupportedException>(() => Select("SELECT Name FROM [Budget_Sheet1] WHERE City = 'Rome' UNION SELECT Name FROM [Budget_Sheet1] WHERE Age > 50", null));
			Assert.Equal("The UNION is not evaluated in memory.", refused.Message);
		}

		/// <summary>DATETIME2FROMPARTS puts a fraction of fewer digits than the precision after leading zeros.</summary>
		[Fact]
		public void DateTime2FromPartsPadsAShortFractionOnTheLeft() {
			Assert.Equal("2020-01-02 03:04:05.0000005", new DateTime2FromPartsFunction().Evaluate(new[] { "2020", "1", "2", "3", "4", "5", "5", "7" }));
		}

		/// <summary>TIMEFROMPARTS puts a fraction of fewer digits than the precision after leading zeros.</summary>
		[Fact]
		public void TimeFromPartsPadsAShortFractionOnTheLeft() {
			Assert.Equal("9:5:3.005", new TimeFromPartsFunction().Evaluate(new[] { "9", "5", "3", "5", "3" }));
		}
	}
}
