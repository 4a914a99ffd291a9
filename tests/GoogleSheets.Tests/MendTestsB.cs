using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// Cases of the mends of issue 47 (second half of 005's files), each failing without its mend.
	/// </summary>
	public class MendTestsB {
		/// <summary>A header naming a column like the name a later duplicate would get (Name, Name1, Name) keeps every column: the second Name becomes name2.</summary>
		[Fact]
		public void DuplicateHeaderNameSkipsANameAColumnAlreadyHas() {
			JsonWriter settings = new JsonWriter();
			settings.YT("header", "true");
			settings.YT("transform:colcount", "4");
			JsonWriter[] rows = ValuesRowsTests.Read(settings, ValuesRowsTests.ValuesRow("Name", "Name1", "Name"), ValuesRowsTests.ValuesRow("Bob", "Robert", "Bobby"));

			Assert.Equal("Bob", rows[1].Hr("name"));
			Assert.Equal("Robert", rows[1].Hr("name1"));
			Assert.Equal("Bobby", rows[1].Hr("name2"));
		}
	}
}
