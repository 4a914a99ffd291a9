/*
 * Checks how the column definitions of a sheet are built. Rows are read through the
 * ValuesRowsTests helpers and fed to a SchemaRowProcessor, and the column items it leaves in the
 * request context are compared by name, order, key flag and type. The settings give a header row,
 * the key column and the table name; the second test adds simple names and turns type detection
 * off.
 */
using System.Collections.Generic;
using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// The columns of a sheet: the scanned rows (named by the header row) give one column
	/// definition each, typed from the cells, the configured key first.
	/// </summary>
	public class ColumnsTests {
		/// <summary>
		/// Rows from index 1 on are fed, each to OnRow and then ProcessRow, and only then does
		/// OnStart put the columns into the context; rows[0] is not passed. Columns are keyed by
		/// ColumnName, so a repeated name keeps the last item.
		/// </summary>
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
			foreach (Item column in context.GetRows()) result[column.GetEntry("ColumnName")] = column;
			return result;
		}

		private static Item Settings() {
			Item settings = new Item();
			settings.AddEntry("header", "true");
			settings.AddEntry("transform:colcount", "4");
			settings.AddEntry("PrimaryKey", "id");
			settings.AddEntry("TableName", "Budget_Sheet1");
			return settings;
		}

		[Fact]
		public void ScannedRowsGiveTypedColumnsWithTheKeyFirst() {
			Item[] rows = ValuesRowsTests.Read(Settings(), ValuesRowsTests.ValuesRow("First Name", "Age", "Joined"),
				ValuesRowsTests.ValuesRow("Bob", "31", "2020-01-31"), ValuesRowsTests.ValuesRow("Ann", "27", "2021-06-01"));
			Dictionary<string, Item> columns = Columns(Settings(), rows);

			// Names come lower-cased, with the configured key id first at ordinal 1, then the
			// header columns in sheet order.
			Assert.Equal(new[] { "id", "first name", "age", "joined" }, new List<string>(columns.Keys).ToArray());
			Assert.Equal("true", columns["id"].GetEntry("IsKey"));
			Assert.Equal("1", columns["id"].GetEntry("Ordinal"));
			Assert.Equal("string", columns["first name"].GetEntry("DataTypeName"));
			Assert.Equal("integer", columns["age"].GetEntry("DataTypeName"));
			Assert.Equal("date", columns["joined"].GetEntry("DataTypeName"));
			Assert.Equal("Budget_Sheet1", columns["age"].GetEntry("TableName"));
		}

		[Fact]
		public void SimpleNamesAndNoTypeDetection() {
			Item settings = Settings();
			settings.AddEntry("UseSimpleNames", "true");
			settings.AddEntry("TypeDetectionScheme", "None");
			// The rows are read with the plain settings and only the column building sees simple
			// names and no type detection. So "31" stays a string, and "first name" becomes
			// "first_name" with the header text kept as its internal name.
			Item[] rows = ValuesRowsTests.Read(Settings(), ValuesRowsTests.ValuesRow("First Name", "Age"), ValuesRowsTests.ValuesRow("Bob", "31"));
			Dictionary<string, Item> columns = Columns(settings, rows);

			Assert.True(columns.ContainsKey("first_name"));
			Assert.Equal("first name", columns["first_name"].GetEntry("other:internalname"));
			Assert.Equal("string", columns["age"].GetEntry("DataTypeName"));
		}
	}
}
