using System;
using System.Collections;
using System.Collections.Generic;

namespace GoogleSheets {
	/// <summary>
	/// The context an operation runs in: its input item, the output row it fills and pushes, the
	/// rows pushed so far (or handed to a listener that takes rows), the objects shared by the
	/// whole run and the log. Running another operation on an item gives it a context of its own
	/// that shares the objects and the log.
	/// </summary>
	internal class RequestContext : IRequestContext {
		private readonly Item input;
		private readonly Hashtable objects;
		private readonly List<KeyValuePair<string, object>> log;
		private readonly object listener;
		private readonly List<Item> rows = new List<Item>();
		private Item current = new Item();

		public RequestContext(Item input) : this(input, new Hashtable(StringComparer.OrdinalIgnoreCase), new List<KeyValuePair<string, object>>(), null) { }

		private RequestContext(Item input, Hashtable objects, List<KeyValuePair<string, object>> log, object listener) {
			this.input = input ?? new Item();
			this.objects = objects;
			this.log = log;
			this.listener = listener;
		}

		public string GetInput(string name) { return input.GetEntry(name); }
		public string GetInput(string name, int index) { return input.GetEntry(name, index); }
		/// <summary>How many values an input has.</summary>
		public int GetInputCount(string name) { return input.GetValueCount(name); }
		public void AddOutput(string name, string value) { current.AddEntry(name, value); }
		public Item GetInputItem() { return input; }
		public Item GetOutputItem() { return current; }
		public Item NewItem() { return new Item(); }
		public object GetObject(string name) { return objects[name]; }
		public void SetObject(string name, object value) { objects[name] = value; }
		public void Log(string title, object details) { log.Add(new KeyValuePair<string, object>(title, details)); }

		/// <summary>Pushes the output row: a listener that takes rows gets it, otherwise it is kept.</summary>
		public void PushOutput() {
			Item row = current;
			current = new Item();
			IRowSource sink = listener as IRowSource;
			if (sink != null) sink.ProcessRow(row);
			else rows.Add(row);
		}

		/// <summary>The rows pushed so far.</summary>
		public Item[] GetRows() { return rows.ToArray(); }

		/// <summary>The log entries written so far (title and details).</summary>
		public IList<KeyValuePair<string, object>> GetLog() { return log; }

		private RequestContext Run(IApiMethod operation, Item item, object rowListener) {
			RequestContext child = new RequestContext(item, objects, log, rowListener);
			operation.Execute(child);
			return child;
		}

		public void RunWithListener(IApiMethod operation, Item item, object listener) { Run(operation, item, listener); }
		/// <summary>Runs an operation on an item, its rows to the listener (as RunWithListener with no options; no caller gives options).</summary>
		public void RunWithListener(IApiMethod operation, Item item, object listener, object options) { Run(operation, item, listener); }
		public Item[] RunForRows(IApiMethod operation, Item item) { return Run(operation, item, null).GetRows(); }
		public void Run(IApiMethod operation, Item item) { Run(operation, item, null); }
		public Item[] RunForRows(IApiMethod operation, Item item, object listener) { return Run(operation, item, listener).GetRows(); }
		public RowIterator RunAsIterator(IApiMethod operation, Item item) { return new RowIterator(delegate(object rowListener) { Run(operation, item, rowListener); }); }
	}
}
