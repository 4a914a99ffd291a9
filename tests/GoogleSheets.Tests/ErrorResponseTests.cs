using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// A Sheets error response ({"error":{"code","message","status"}}) read with the error paths the
	/// Sheets operations register (message and status as messages, code as the code, 429 retried).
	/// </summary>
	public class ErrorResponseTests {
		private static ApiException Read(params string[] pathsAndValues) {
			Item settings = new Item();
			ErrorContext.R(settings, new[] { "/json/error/message", "/json/error/status" }, new[] { "/json/error/code" }, new[] { "/json/error/code" }, new[] { "429" }, "EQUALS", null, null, "json");
			ErrorResponseParser parser = new ErrorResponseParser(new RequestContext(settings));
			// The response reader marks the element the error paths share (/json/error) as it
			// opens, then hands over each value with its path.
			parser.MarkMatched(new TextBuilder("/json/error"));
			for (int i = 0; i < pathsAndValues.Length; i += 2) parser.ProcessResponse(new TextBuilder(pathsAndValues[i]), pathsAndValues[i + 1]);
			return parser.BuildResult();
		}

		[Fact]
		public void ErrorCodeAndMessagesMakeTheError() {
			ApiException error = Read("/json/error/code", "404", "/json/error/message", "Requested entity was not found.", "/json/error/status", "NOT_FOUND");
			Assert.IsNotType<NotFoundError>(error);
			Assert.Equal("404", error.GetCode());
			Assert.StartsWith("[404] Requested entity was not found. ", error.Message);
			Assert.Contains("NOT_FOUND.", error.Message);
		}

		/// <summary>A response with more codes than messages gives each message with its code.</summary>
		[Fact]
		public void MoreCodesThanMessagesGiveTheMessages() {
			ApiException error = Read("/json/error/code", "400", "/json/error/message", "Bad range", "/json/error/code", "400");
			Assert.Equal("[400] Bad range. ", error.Message);
		}

		[Fact]
		public void RateLimitIsTheErrorThatIsRetried() {
			ApiException error = Read("/json/error/code", "429", "/json/error/message", "Quota exceeded", "/json/error/status", "RESOURCE_EXHAUSTED");
			Assert.IsType<NotFoundError>(error);
		}

		[Fact]
		public void ResponseWithoutErrorMessagesGivesNoError() {
			Assert.Null(Read("/json/error/details", "none"));
		}

		/// <summary>Error settings with message paths but no code path read the message under the default code.</summary>
		[Fact]
		public void MessagePathsWithoutACodePathGiveTheMessage() {
			Item settings = new Item();
			ErrorContext.R(settings, new[] { "/json/error/message" }, null, null, null, null, null, null, "json");
			ErrorResponseParser parser = new ErrorResponseParser(new RequestContext(settings));
			parser.MarkMatched(new TextBuilder("/json/error/message"));
			parser.ProcessResponse(new TextBuilder("/json/error/message"), "Bad request");
			ApiException error = parser.BuildResult();
			Assert.Equal("500", error.GetCode());
			Assert.Equal("Bad request. ", error.Message);
		}
	}
}
