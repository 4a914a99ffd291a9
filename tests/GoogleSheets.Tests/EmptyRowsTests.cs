using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// The response steps of a SELECT (ResultStep) on a sheet row without cells: the field checker
	/// keeps it back, unless empty rows are to be shown.
	/// </summary>
	public class EmptyRowsTests {
		private static int Pushed(bool showEmptyRows, params Item[] rows) {
			Item settings = new Item();
			settings.AddEntry("transform:colcount", "2");
			settings.AddEntry("showEmptyRows", showEmptyRows ? "true" : "false");
			RequestContext context = new RequestContext(settings);
			ResultStep step = new ResultStep();
			ColumnWriter columns = new ColumnWriter();
			TwoFieldChecker checker = new TwoFieldChecker();
			columns.Initialize(context);
			checker.Initialize(context);
			step.L(columns);
			step.L(checker);
			foreach (Item row in rows) {
				ConnectionHelpers.CopyParameters(row, context.GetOutputItem());
				step.xV(context);
			}
			return context.GetRows().Length;
		}

		[Fact]
		public void RowWithoutCellsIsKeptBack() {
			Item empty = new Item();
			empty.AddEntry("values", null);
			Assert.Equal(1, Pushed(false, ValuesRowsTests.ValuesRow("a", "b"), empty));
			Assert.Equal(2, Pushed(true, ValuesRowsTests.ValuesRow("a", "b"), empty));
		}
	}
}
