/*
 * Tests the streamed JSON reader. Feed builds a RequestContext from repeat paths and fixed error
 * paths, sets up a SimpleDataHandler and writes the body in chunks of a given size. Run then calls
 * Finish, after which the rows are read from the context. The error test stops before Finish and
 * takes the error from the writer's Reader. The aggregate test sets up an AggregateDataHandler the
 * same way, using element and aggregate paths.
 */
using System.Collections;
using System.Collections.Generic;
using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// The JSON response reader behind the writers of the operations: a values response read at
	/// its repeat path gives one row a list of cells, and an error body reaches the error reader.
	/// </summary>
	public class JsonStreamTests {
		private static RequestContext Run(string json, int chunk, params string[] repeatPaths) {
			RequestContext context;
			Feed(json, chunk, repeatPaths, out context).Finish();
			return context;
		}

		private static SimpleDataHandler Feed(string json, int chunk, string[] repeatPaths, out RequestContext context) {
			Item settings = new Item();
			// Every repeat path is added under the same key, so a caller may pass several, and
			// each array or object found at one becomes a row.
			foreach (string path in repeatPaths) settings.AddEntry("repeatelementxpath#", path);
			// These are the error paths the Sheets operations use, so an error body in the stream
			// goes to the error reader, as the error test below shows.
			ErrorContext.R(settings, new[] { "/json/error/message", "/json/error/status" }, new[] { "/json/error/code" }, new[] { "/json/error/code" }, new[] { "429" }, "EQUALS", null, null, "json");
			context = new RequestContext(settings);
			SimpleDataHandler writer = new SimpleDataHandler(context);
			// The tests prepare the writer in this order before writing any characters: Initialize
			// with the context, Attach with no target, PostInitialize, then CreateReader.
			writer.Initialize(context);
			writer.Attach(null);
			writer.PostInitialize();
			writer.CreateReader();
			char[] text = json.ToCharArray();
			// Writes the text in pieces of chunk characters, the last one shorter: 10 characters
			// with chunk 3 are written as 3, 3, 3 and 1.
			for (int at = 0; at < text.Length; at += chunk) writer.WriteChars(text, at, System.Math.Min(chunk, text.Length - at));
			return writer;
		}

		private static List<string> Cells(Item row) {
			List<string> cells = new List<string>();
			// A row's first value is a lone string when its array had one cell, as in the third
			// row of the values test, and a list otherwise; both become a list of strings.
			object value = row.GetValues()[0];
			if (value is string) cells.Add((string)value);
			else foreach (object cell in (IList)value) cells.Add((string)cell);
			return cells;
		}

		[Fact]
		public void ValuesResponseGivesOneRowOfCellsPerArray() {
			string json = "{\"range\": \"'Sheet 1'!A1:Z1000\", \"majorDimension\": \"ROWS\",\n \"values\": [[\"Name\", \"Age\"], [\"Bob\", \"31\"], [\"Ann \\\"A\\\" \\u00e9\"]]}";
			// Fed three characters at a time, as a body may arrive in pieces.
			Item[] rows = Run(json, 3, "/json/values").GetRows();
			Assert.Equal(3, rows.Length);
			Assert.Equal(new[] { "Name", "Age" }, Cells(rows[0]));
			Assert.Equal(new[] { "Bob", "31" }, Cells(rows[1]));
			Assert.Equal(new[] { "Ann \"A\" \u00e9" }, Cells(rows[2]));
		}

		[Fact]
		public void ObjectsAtTheRepeatPathAreRowsOfTheirValues() {
			string json = "{\"files\": [{\"id\": \"a1\", \"name\": \"Budget\", \"owners\": {\"me\": true}}, {\"id\": \"b2\", \"size\": 10}], \"nextPageToken\": \"t\"}";
			// Nested objects are flattened under dotted names, so owners.me reads as the text
			// true, and a field an object lacks is null on its row.
			Item[] rows = Run(json, 1000, "/json/files/").GetRows();
			Assert.Equal(2, rows.Length);
			Assert.Equal("a1", rows[0].GetEntry("id"));
			Assert.Equal("Budget", rows[0].GetEntry("name"));
			Assert.Equal("true", rows[0].GetEntry("owners.me"));
			Assert.Equal("10", rows[1].GetEntry("size"));
			Assert.Null(rows[1].GetEntry("name"));
		}

		[Fact]
		public void ErrorBodyReachesTheErrorReaderBeforeTheEnd() {
			RequestContext context;
			SimpleDataHandler writer = Feed("{\"error\": {\"code\": 404, \"message\": \"Requested entity was not found.\", \"status\": \"NOT_FOUND\"}}", 7, new[] { "/json/values" }, out context);
			// Finish is not called; once the chunks are written, the writer's Reader is already an
			// ErrorResponseParser holding the code and message.
			ApiException error = ((ErrorResponseParser)writer.Reader).BuildResult();
			Assert.Equal("404", error.GetCode());
			Assert.StartsWith("[404] Requested entity was not found.", error.Message);
		}

		[Fact]
		public void AggregateStreamGathersNestedValuesUnderTheirColumn() {
			Item settings = new Item();
			settings.AddEntry("repeatelementxpath#", "/json/files");
			settings.AddEntry("elementpath#", "/json/files/id");
			settings.AddEntry("elementname#", "id");
			settings.AddEntry("aggregatepath#", "/json/files/tags");
			settings.AddEntry("aggregatename#", "tags");
			settings.AddEntry("aggregatepath#", "/json/files/owner");
			settings.AddEntry("aggregatename#", "owner");
			ErrorContext.R(settings, new[] { "/json/error/message" }, new[] { "/json/error/code" }, new[] { "/json/error/code" }, new[] { "429" }, "EQUALS", null, null, "json");
			RequestContext context = new RequestContext(settings);
			AggregateDataHandler writer = new AggregateDataHandler(context);
			writer.Initialize(context);
			writer.Attach(null);
			writer.PostInitialize();
			writer.CreateReader();
			string json = "{\"files\":[{\"id\":\"1\",\"tags\":[\"a\",\"b\"],\"owner\":{\"name\":\"x\"}},{\"id\":\"2\"}]}";
			writer.WriteChars(json.ToCharArray(), 0, json.Length);
			writer.Finish();

			Item[] rows = context.GetRows();
			Assert.Equal(2, rows.Length);
			Assert.Equal("1", rows[0].GetEntry("id"));
			// Aggregate paths keep the nested array and object as raw JSON text under their names,
			// and the second file, which has neither, holds only its id.
			Assert.Equal("[\"a\",\"b\"]", rows[0].GetEntry("tags"));
			Assert.Equal("{\"name\":\"x\"}", rows[0].GetEntry("owner"));
			Assert.Equal(new[] { "id" }, rows[1].GetNames());
		}

		[Fact]
		public void BrokenJsonIsAnErrorWhenTheBodyEnds() {
			// An unclosed array and a missing colon both make Run throw ApiException.
			Assert.Throws<ApiException>(() => Run("{\"values\": [[\"a\"]", 100, "/json/values"));
			Assert.Throws<ApiException>(() => Run("{\"values\" [1]}", 100, "/json/values"));
		}
	}
}
