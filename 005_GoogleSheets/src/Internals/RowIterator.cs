using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Threading;

namespace GoogleSheets {
	/// <summary>
	/// The rows of an operation read one at a time while it runs (IRequestContext.RunAsIterator): SetTimeout sets how
	/// many seconds to wait for a row, SetCapacity how many rows may wait in the buffer, SetThreads how many
	/// background threads run the operation (0 runs it at once, in the caller's thread). MoveNext starts
	/// the run on its first call and tells whether another row came; PushRow pushes that row as the
	/// output row of a context. A failure of the operation is thrown by MoveNext.
	/// </summary>
	internal sealed class RowIterator : IRowSource {
		private readonly Action<object> run;
		private int timeout = 300;
		private int capacity = 1000;
		private int threads = 1;
		private BlockingCollection<Item> buffer;
		private Exception failure;
		private Item row;

		public RowIterator(Action<object> run) { this.run = run; }

		public void SetTimeout(int seconds) { timeout = seconds; }
		public void SetCapacity(int rows) { capacity = rows; }
		public void SetThreads(int count) { threads = count; }

		public void ProcessRow(Item row) { buffer.Add(row); }

		public bool MoveNext() {
			if (buffer == null) Start();
			if (buffer.TryTake(out row, timeout * 1000)) return true;
			if (failure != null) throw failure;
			if (!buffer.IsCompleted) throw new ApiException("Timeout", "No row came within " + timeout + " seconds.");
			return false;
		}

		public void PushRow(IRequestContext context) {
			ConnectionHelpers.CopyParameters(row, context.GetOutputItem());
			context.PushOutput();
		}

		private void Start() {
			buffer = threads > 0 ? new BlockingCollection<Item>(Math.Max(capacity, 1)) : new BlockingCollection<Item>();
			if (threads <= 0) {
				Produce();
				return;
			}
			Thread worker = new Thread(Produce);
			worker.IsBackground = true;
			worker.Start();
		}

		private void Produce() {
			try {
				run(this);
			} catch (Exception e) {
				failure = e;
			} finally {
				buffer.CompleteAdding();
			}
		}
	}

	/// <summary>A read that goes on over several calls: the rows of its operation (Rows).</summary>
	internal sealed class IteratorState {
		public RowIterator Rows;
	}

	/// <summary>What a connection keeps between calls, by name (the run's object "StateStore"): Get reads, Set stores.</summary>
	internal sealed class StateStore {
		private readonly Hashtable values = Hashtable.Synchronized(new Hashtable(StringComparer.OrdinalIgnoreCase));

		public object Get(string name) { return values[name]; }
		public void Set(string name, object value) { values[name] = value; }
	}
}
