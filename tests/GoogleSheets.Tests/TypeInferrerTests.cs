using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// The column types the RowScan type detection gives a sheet's columns from the cells it scans:
	/// the narrowest type every cell fits, "string" when none does, "unknown" for empty columns.
	/// </summary>
	public class TypeInferrerTests {
		private static string Infer(params string[] cells) {
			TypeInferrer column = new TypeInferrer("c");
			string type = null;
			foreach (string cell in cells) type = column.InferType(cell);
			return type ?? column.GetTypeName();
		}

		[Theory]
		[InlineData("integer", "1", "42", "-7")]
		[InlineData("long", "1", "12345678901")]
		[InlineData("double", "1", "2.5")]
		[InlineData("boolean", "true", "FALSE")]
		[InlineData("date", "2020-01-31", "2021-12-01")]
		[InlineData("datetime", "2020-01-31", "2020-02-01 10:30:00")]
		[InlineData("string", "1", "abc")]
		[InlineData("string", "-")]
		public void CellsGiveTheNarrowestType(string expected, params string[] cells) {
			Assert.Equal(expected, Infer(cells));
		}

		[Fact]
		public void EmptyCellsLeaveTheTypeUnknown() {
			Assert.Equal("unknown", Infer("", null, ""));
			Assert.Equal("integer", Infer("", "3", null));
		}

		[Fact]
		public void DateFormatsDecideWhatReadsAsADate() {
			TypeInferrer column = new TypeInferrer("d");
			column.SetFormats(new[] { "dd.MM.yyyy", "dd.MM.yyyy HH:mm" });
			Assert.Equal("date", column.InferType("31.01.2020"));
			Assert.Equal("datetime", column.InferType("01.02.2020 08:15"));
			Assert.Equal("string", column.InferType("2020-01-31"));
		}
	}
}
