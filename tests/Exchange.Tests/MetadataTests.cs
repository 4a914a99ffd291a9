/*
 * Checks the sys_ metadata tables through the statement path PublicClassTests.Execute runs,
 * turning each result set into rows keyed by column name. The tests cover the table and column
 * lists, the procedure list, and the refusal of an unknown column; the first test's endpoint also
 * shows that no request body reached it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using EvdeFen.Sql;
using Xunit;

namespace Exchange.Tests {
	/// <summary>
	/// The metadata tables (sys_...) that the chain hands to the metadata access (MetadataDataAccess), run behind the
	/// licence check on the data connection as PublicClassTests does: the tables the part ships and
	/// their columns, read without a request to the server.
	/// </summary>
	public class MetadataTests {
		/// <summary>
		/// Reads the column list once, then for each row fills a dictionary keyed by column name
		/// with the value at that column's position. The keys ignore case, and a result with no
		/// rows gives an empty list.
		/// </summary>
		internal static List<Dictionary<string, object>> Rows(IResultSet result) {
			List<Dictionary<string, object>> rows = new List<Dictionary<string, object>>();
			ColumnInfo[] columns = result.GetMetadata();
			while (result.Next()) {
				Dictionary<string, object> row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
				for (int i = 0; i < columns.Length; i++) {
					row[columns[i].GetColumnName()] = result.GetValue(i);
				}
				rows.Add(row);
			}
			return rows;
		}

		[Fact]
		public void SysTablesListsTheShippedTablesAndSysTableColumnsTheirColumns() {
			// This endpoint answers every request with an empty body, so LastRequest still being
			// empty at the end means no SOAP request body reached it.
			using (LocalEws ews = new LocalEws(request => "")) {
				List<Dictionary<string, object>> tables = Rows(PublicClassTests.Execute(ews.Url, "SELECT TableName, TableType FROM sys_tables WHERE TableName LIKE 'Cal%'"));
				Dictionary<string, object> calendar = Assert.Single(tables, t => (string)t["TableName"] == "Calendar");
				Assert.Equal("TABLE", calendar["TableType"]);
				Assert.All(tables, t => Assert.StartsWith("Cal", (string)t["TableName"]));

				List<Dictionary<string, object>> columns = Rows(PublicClassTests.Execute(ews.Url, "SELECT ColumnName, IsKey FROM sys_tablecolumns WHERE TableName = 'Calendar'"));
				Assert.Contains(columns, c => (string)c["ColumnName"] == "Subject");
				// IsKey must equal a boxed true, so a string "True" or a 1 would fail.
				Assert.Equal(true, Assert.Single(columns, c => (string)c["ColumnName"] == "ItemId")["IsKey"]);
				Assert.Equal("", ews.LastRequest);
			}
		}

		[Fact]
		public void SysProceduresListsTheProceduresExecRuns() {
			// No test endpoint is started for the procedure and column queries below.
			List<Dictionary<string, object>> procedures = Rows(PublicClassTests.Execute("http://127.0.0.1:9/", "SELECT * FROM sys_procedures"));
			Assert.Contains(procedures, p => (string)p["ProcedureName"] == "SENDMAIL");
			Assert.Single(procedures, p => (string)p["ProcedureName"] == "TESTCONNECTION");
			Assert.Single(Rows(PublicClassTests.Execute("http://127.0.0.1:9/", "SELECT * FROM sys_procedures WHERE ProcedureName = 'MoveMail'")));
		}

		[Fact]
		public void AnUnknownColumnOfAMetadataTableIsRefused() {
			Assert.Contains("NoSuchColumn", Assert.ThrowsAny<Exception>(() => PublicClassTests.Execute("http://127.0.0.1:9/", "SELECT NoSuchColumn FROM sys_tables")).Message);
		}
	}
}
