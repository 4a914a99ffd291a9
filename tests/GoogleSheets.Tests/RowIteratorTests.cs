/*
 * A small in-process operation writes numbered rows and can fail after them, and the tests read
 * those rows back through a RowIterator that runs it on one background thread with a one-row
 * buffer.
 */
using GoogleSheets;
using Xunit;

namespace GoogleSheets.Tests {
	/// <summary>
	/// Rows of an operation read one at a time while it runs in the background (the iterator a
	/// stored SELECT reads through), through a buffer smaller than the result.
	/// </summary>
	public class RowIteratorTests {
		/// <summary>
		/// Pushes one output row for each value from 1 to count, each with n set to that value, and
		/// throws only after the last push when the fail input is present, so the error follows
		/// every row.
		/// </summary>
		private sealed class Numbers : IApiMethod {
			public void Execute(IRequestContext context) {
				int count = int.Parse(context.GetInput("count"));
				for (int i = 1; i <= count; i++) {
					context.AddOutput("n", i.ToString());
					context.PushOutput();
				}
				if (context.GetInput("fail") != null) throw new ApiException("500", "broken");
			}
		}

		/// <summary>
		/// A capacity of 1 is smaller than the four rows of the first test, so reading them all
		/// needs the operation to keep feeding the buffer as rows are taken out.
		/// </summary>
		private static RowIterator Start(RequestContext context, string count, bool fail) {
			Item item = new Item();
			item.AddEntry("count", count);
			if (fail) item.AddEntry("fail", "true");
			RowIterator rows = context.RunAsIterator(new Numbers(), item);
			rows.SetTimeout(5);
			rows.SetCapacity(1);
			rows.SetThreads(1);
			return rows;
		}

		[Fact]
		public void RowsComeInOrderThroughASmallBuffer() {
			RequestContext context = new RequestContext(new Item());
			RowIterator rows = Start(context, "4", false);
			while (rows.MoveNext()) rows.PushRow(context);
			// PushRow added each current row to the context, so GetRows holds all four in the
			// order pushed, 1 first and 4 last.
			Item[] read = context.GetRows();
			Assert.Equal(4, read.Length);
			Assert.Equal("1", read[0].GetEntry("n"));
			Assert.Equal("4", read[3].GetEntry("n"));
		}

		[Fact]
		public void FailureOfTheOperationIsThrownAfterItsRows() {
			RequestContext context = new RequestContext(new Item());
			RowIterator rows = Start(context, "1", true);
			// The one row arrives first, and the exception thrown by the operation comes out of
			// the following MoveNext with its code kept.
			Assert.True(rows.MoveNext());
			ApiException error = Assert.Throws<ApiException>(() => rows.MoveNext());
			Assert.Equal("500", error.GetCode());
		}
	}
}
