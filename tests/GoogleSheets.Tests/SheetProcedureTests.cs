using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// Ranges, and the sheet procedures (AddSheet, FormatRange) against the local service reached as
	/// the proxy: each sends the batchUpdate request its inputs give.
	/// </summary>
	public class SheetProcedureTests {
		private const string Id = DriveTests.Id;

		private static string Respond(string target) {
			return target.StartsWith("/v4/spreadsheets/" + Id + ":batchUpdate") ? "{\"spreadsheetId\":\"" + Id + "\",\"replies\":[{}]}" : null;
		}

		/// <summary>Runs a sheet procedure on its inputs (name, value pairs), with the error paths the Sheets operations register, and gives the body it posted, without spaces.</summary>
		private static string Posted(LocalSheetsServer server, IApiMethod action, params string[] inputs) {
			Item settings = new Item();
			ErrorContext.R(settings, new[] { "/json/error/message", "/json/error/status" }, new[] { "/json/error/code" }, new[] { "/json/error/code" }, new[] { "429" }, "EQUALS", null, null, "json");
			settings.AddEntry("ProxyServer", "127.0.0.1");
			settings.AddEntry("ProxyPort", server.Port.ToString());
			settings.AddEntry("SSLServerCert", server.Thumbprint);
			for (int i = 0; i + 1 < inputs.Length; i += 2) settings.AddEntry(inputs[i], inputs[i + 1]);
			action.Execute(new RequestContext(settings));
			Assert.Equal("POST /v4/spreadsheets/" + Id + ":batchUpdate", Assert.Single(server.Requests));
			return server.Bodies[0].Replace(" ", "");
		}

		[Theory]
		[InlineData("R1C3:R4C5", "C1:E4")]
		[InlineData("B2", "B2")]
		public void RowColumnAndSingleCellRangesBecomeA1Notation(string range, string expected) {
			Assert.Equal(expected, new A1Range(range).ToA1Notation());
		}

		/// <summary>Index 0 puts the new sheet first.</summary>
		[Fact]
		public void AddSheetAtIndexZeroSendsIt() {
			using (LocalSheetsServer server = new LocalSheetsServer(Respond)) {
				Assert.Contains("\"index\":0", Posted(server, new AddSheetAction(), "SpreadsheetId", Id, "Title", "Front", "Index", "0"));
			}
		}

		/// <summary>51, 102 and 153 are 0.2, 0.4 and 0.6 of 255: one digit after the dot.</summary>
		[Fact]
		public void FormatRangeTakesChannelsOfOneDecimalDigit() {
			using (LocalSheetsServer server = new LocalSheetsServer(Respond)) {
				Assert.Contains("\"backgroundColor\":{\"red\":0.2,\"green\":0.4,\"blue\":0.6}", Posted(server, new FormatRangeAction(), "SpreadsheetId", Id, "SheetId", "0", "Range", "A1:B2", "BackgroundColor", "51,102,153"));
			}
		}

		/// <summary>Only bold is given, so only bold is in the field mask: the cells keep their background and other text settings.</summary>
		[Fact]
		public void FormatRangeOfBoldOnlyKeepsTheOtherFormatting() {
			using (LocalSheetsServer server = new LocalSheetsServer(Respond)) {
				Assert.Contains("\"fields\":\"userEnteredFormat.textFormat.bold\"", Posted(server, new FormatRangeAction(), "SpreadsheetId", Id, "SheetId", "0", "Range", "A1:B2", "Bold", "true"));
			}
		}
	}
}
