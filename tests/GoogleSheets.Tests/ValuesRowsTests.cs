using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// Rows of a values response (/json/values: one list of cells a row) through the pipeline steps
	/// that SheetsConnection puts in front of a SELECT: the column writer numbers and pads each row,
	/// the keyed writer takes the first row as the header that names the columns.
	/// </summary>
	public class ValuesRowsTests {
		internal static Item ValuesRow(params string[] cells) {
			Item row = new Item();
			foreach (string cell in cells) row.AddEntry("values#", cell);
			return row;
		}

		internal static Item[] Read(Item settings, params Item[] rows) {
			RequestContext context = new RequestContext(settings);
			ColumnWriter columns = new ColumnWriter();
			KeyedRowWriter keyed = new KeyedRowWriter(new KeyIndexMap<string, string>());
			columns.Initialize(context);
			keyed.Initialize(context);
			foreach (Item row in rows) {
				columns.ProcessRow(row);
				keyed.ProcessRow(row);
			}
			return rows;
		}

		[Fact]
		public void HeaderRowNamesTheColumnsOfTheRowsAfterIt() {
			Item settings = new Item();
			settings.AddEntry("header", "true");
			settings.AddEntry("NullValueMode", "ReadAsNull");
			// The column set of the sheet: Id and the three columns.
			settings.AddEntry("transform:colcount", "4");
			Item[] rows = Read(settings, ValuesRow("Name", "Age", "Name"), ValuesRow("Bob", "31", "Robert"), ValuesRow("Ann"));

			Item bob = rows[1];
			Assert.Equal("2", bob.GetEntry("id"));
			Assert.Equal("Bob", bob.GetEntry("name"));
			Assert.Equal("31", bob.GetEntry("Age"));
			Assert.Equal("Robert", bob.GetEntry("name1"));

			// A short row is padded to the column count with nulls (NullValueMode ReadAsNull).
			Item ann = rows[2];
			Assert.Equal("3", ann.GetEntry("id"));
			Assert.Equal("Ann", ann.GetEntry("name"));
			Assert.Null(ann.GetEntry("age"));
			Assert.Equal(new[] { "rows@next", "id", "name", "age", "name1" }, ann.GetNames());
		}

		[Fact]
		public void EmptyCellsReadAsEmptyTextWhenAskedTo() {
			Item settings = new Item();
			settings.AddEntry("header", "true");
			settings.AddEntry("NullValueMode", "ReadAsEmpty");
			settings.AddEntry("transform:colcount", "4");
			Item[] rows = Read(settings, ValuesRow("A", "B", "C"), ValuesRow("", "x"));
			Assert.Equal("", rows[1].GetEntry("a"));
			Assert.Equal("x", rows[1].GetEntry("b"));
			Assert.Equal("", rows[1].GetEntry("c"));
		}
	}
}
