using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>The A1 range that a SELECT on a sheet puts into the values request ('Sheet'!A1:Z).</summary>
	public class RangeTests {
		[Theory]
		[InlineData("a1:c4", "A1:C4")]
		[InlineData("B:D", "B:D")]
		[InlineData("A2:AB10", "A2:AB10")]
		public void RangeTextBecomesA1Notation(string range, string expected) {
			Assert.Equal(expected, new A1Range(range).ToA1Notation());
		}

		[Fact]
		public void ColumnLettersAndNumbersAreBase26WithoutZero() {
			Assert.Equal("A", A1Range.ToColumnLetters(0));
			Assert.Equal("Z", A1Range.ToColumnLetters(25));
			Assert.Equal("AA", A1Range.ToColumnLetters(26));
			Assert.Equal(27, A1Range.ToColumnNumber("AA"));
			Assert.Equal(28, new A1Range("AB1:AC2").GetStartColumnIndex());
		}
	}
}
