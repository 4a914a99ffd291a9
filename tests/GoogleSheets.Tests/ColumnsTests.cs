using System.Collections.Generic;
using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// The columns of a sheet: the scanned rows (named by the header row) give one column
	/// definition each, typed from the cells, the configured key first.
	/// </summary>
	public class ColumnsTests {
		private static Dictionary<string, Item> Columns(Item settings, Item[] rows) {
			RequestContext context = new RequestContext(settings);
			SchemaRowProcessor schema = new SchemaRowProcessor();
			schema.Initialize(context);
			for (int i = 1; i < rows.Length; i++) {
				schema.OnRow(rows[i]);
				schema.ProcessRow(rows[i]);
			}
			schema.OnStart(context);
			Dictionary<string, Item> result = new Dictionary<string, Item>();
			foreach (Item column in context.GetRows()) result[column.Hr("ColumnName")] = column;
			return result;
		}

		private static Item Settings() {
			Item settings = new Item();
			settings.YT("header", "true");
			settings.YT("transform:colcount", "4");
			settings.YT("PrimaryKey", "id");
			settings.YT("TableName", "Budget_Sheet1");
			return settings;
		}

		[Fact]
		public void ScannedRowsGiveTypedColumnsWithTheKeyFirst() {
			Item[] rows = ValuesRowsTests.Read(Settings(), ValuesRowsTests.ValuesRow("First Name", "Age", "Joined"),
				ValuesRowsTests.ValuesRow("Bob", "31", "2020-01-31"), ValuesRowsTests.ValuesRow("Ann", "27", "2021-06-01"));
			Dictionary<string, Item> columns = Columns(Settings(), rows);

			Assert.Equal(new[] { "id", "first name", "age", "joined" }, new List<string>(columns.Keys).ToArray());
			Assert.Equal("true", columns["id"].Hr("IsKey"));
			Assert.Equal("1", columns["id"].Hr("Ordinal"));
			Assert.Equal("string", columns["first name"].Hr("DataTypeName"));
			Assert.Equal("integer", columns["age"].Hr("DataTypeName"));
			Assert.Equal("date", columns["joined"].Hr("DataTypeName"));
			Assert.Equal("Budget_Sheet1", columns["age"].Hr("TableName"));
		}

		[Fact]
		public void SimpleNamesAndNoTypeDetection() {
			Item settings = Settings();
			settings.YT("UseSimpleNames", "true");
			settings.YT("TypeDetectionScheme", "None");
			Item[] rows = ValuesRowsTests.Read(Settings(), ValuesRowsTests.ValuesRow("First Name", "Age"), ValuesRowsTests.ValuesRow("Bob", "31"));
			Dictionary<string, Item> columns = Columns(settings, rows);

			Assert.True(columns.ContainsKey("first_name"));
			Assert.Equal("first name", columns["first_name"].Hr("other:internalname"));
			Assert.Equal("string", columns["age"].Hr("DataTypeName"));
		}
	}
}
