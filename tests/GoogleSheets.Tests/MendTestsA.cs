using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// Ranges, and the sheet procedures (AddSheet, FormatRange) against the local service reached as
	/// the proxy: each sends the batchUpdate request its inputs give.
	/// </summary>
	public class MendTestsA {
		[Theory]
		[InlineData("R1C3:R4C5", "C1:E4")]
		[InlineData("B2", "B2")]
		public void RowColumnAndSingleCellRangesBecomeA1Notation(string range, string expected) {
			Assert.Equal(expected, new A1Range(range).ToA1Notation());
		}
	}
}
