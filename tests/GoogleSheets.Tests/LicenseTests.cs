using System;
using System.Data.CData.GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	public class LicenseTests {
		/// <summary>No licence validator is to be had, so the public connection refuses to open and no query runs.</summary>
		[Fact]
		public void TheConnectionRefusesToOpenWithoutAValidLicense() {
			Exception e = Assert.ThrowsAny<Exception>(() => {
				using (GoogleSheetsConnection connection = new GoogleSheetsConnection("OAuth Access Token=abc;Spreadsheet=x;ProxyServer=127.0.0.1;ProxyPort=9")) {
					connection.RuntimeLicense = "placeholder-key";
					connection.Open();
					GoogleSheetsCommand command = connection.CreateCommand();
					command.CommandText = "SELECT * FROM [Budget_Sheet1]";
					command.ExecuteReader();
				}
			});
			Assert.Contains("licen", e.Message, StringComparison.OrdinalIgnoreCase);
		}
	}
}
