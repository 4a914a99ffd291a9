using System;
using System.Data;
using System.Data.CData.GoogleSheets;
using System.Linq;
using EvdeFen.Sql;
using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// The metadata tables the connector has no script for are answered by the metadata layer at
	/// the bottom of the connection's data-access chain, from the connection's own lists; a name
	/// in the WHERE clause narrows the listing.
	/// </summary>
	public class MetadataTests {
		private static DataTable Query(string sql, string table) {
			DataConnectionCore connection = new DataConnectionCore("net48");
			System.Collections.Hashtable settings = new System.Collections.Hashtable();
			settings[ErrorContext.SpacelessNormalize("OAuthAccessToken")] = "test-token";
			connection.SetConnectionPropertyProvider(settings);
			Connection engine = new Connection(connection, connection.GetDataAccess(), TimeZoneOption.Default);
			Statement statement = engine.GetStatementFactory().CreateStatement(engine, (int)CommandType.Text, sql);
			DataTable result = new DataTable();
			result.Load(new GoogleSheetsDataReader(statement.ExecuteResultSet(new QueryParameterCollection()), table, 0));
			return result;
		}

		[Fact]
		public void SysProceduresListsTheProcedureOfTheName() {
			DataTable table = Query("SELECT * FROM sys_procedures WHERE ProcedureName = 'CreateSpreadsheet'", "sys_procedures");
			Assert.Equal(new[] { "CreateSpreadsheet" }, table.Rows.Cast<DataRow>().Select(r => (string)r["ProcedureName"]).ToArray());
		}

		[Fact]
		public void SysSchemasListsTheConnectionsCatalogAndSchema() {
			DataTable table = Query("SELECT * FROM sys_schemas", "sys_schemas");
			Assert.Equal(1, table.Rows.Count);
			Assert.Equal("EvdeFen", table.Rows[0]["CatalogName"]);
			Assert.Equal("GoogleSheets", table.Rows[0]["SchemaName"]);
		}
	}
}
