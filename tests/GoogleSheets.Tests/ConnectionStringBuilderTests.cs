/*
 * Checks that the connection string builder matches keys regardless of case and spaces and fills
 * unset settings with defaults. An unlisted OEMKey is kept among its undocumented properties under
 * a lower-case name, the values survive a round trip through ConnectionString, and an unknown
 * keyword is refused with ArgumentException.
 */
using System;
using System.Data.CData.GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>The settings the connection takes from its connection string.</summary>
	public class ConnectionStringBuilderTests {
		[Fact]
		public void KeysMatchInAnySpellingAndKeepTheirDefaults() {
			GoogleSheetsConnectionStringBuilder builder = new GoogleSheetsConnectionStringBuilder("spreadsheet=Budget;HEADER=false;Value Render Option=UnformattedValue;OEMKey=abc");
			Assert.Equal("Budget", builder.Spreadsheet);
			Assert.False(builder.Header);
			Assert.Equal("UnformattedValue", builder.ValueRenderOption);
			Assert.Equal("SerialNumber", builder.DateTimeRenderOption);
			Assert.Equal("1000", builder.PageSize);
			Assert.Equal("abc", builder.UndocumentedProperties["oemkey"]);

			// Rebuilding from the generated string has to give back the same values.
			GoogleSheetsConnectionStringBuilder again = new GoogleSheetsConnectionStringBuilder(builder.ConnectionString);
			Assert.Equal("Budget", again.Spreadsheet);
			Assert.False(again.Header);
			Assert.Equal("abc", again.UndocumentedProperties["oemkey"]);
		}

		[Fact]
		public void UnknownKeywordIsRefused() {
			Assert.Throws<ArgumentException>(() => new GoogleSheetsConnectionStringBuilder("Spreadsheet=a;NoSuchSetting=1"));
		}
	}
}
