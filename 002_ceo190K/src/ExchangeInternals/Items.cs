using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace ceo190K {
	/// <summary>
	/// One item: ordered name/value attributes, names compared without case. A name ending in '#'
	/// adds the next indexed value (name#1, name#2, ...).
	/// </summary>
	internal class OperationItem {
		private readonly List<string> names = new List<string>();
		private readonly Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		private bool positional = false;
		private OrderedNameMap index = null;
		private ObjectList row = null;

		/// <summary>The value of an attribute, or "" when it is not there (in a positional item, the value at the name's place).</summary>
		public string GetAttribute(string name) {
			string value;
			if (name != null && values.TryGetValue(name, out value)) {
				return value;
			}
			if (positional && index != null && row != null && name != null && index.ContainsKey(name)) {
				int place = Convert.ToInt32(index.Get(name));
				return place < row.Count ? Convert.ToString(row[place]) ?? "" : "";
			}
			return "";
		}

		/// <summary>Whether the item holds a positional row (column places Places, values Row), as the row readers publish.</summary>
		public void SetPositional(bool value) { positional = value; }
		public bool IsPositional() { return positional; }
		public void SetPlaces(OrderedNameMap places) { index = places; }
		public OrderedNameMap Places() { return index; }
		public void SetRow(ObjectList values) { row = values; }
		public ObjectList Row() { return row; }
		/// <summary>Sets the value of a name at an index (0 is name#1).</summary>
		public void SetIndexed(string name, string value, int at) {
			ReplaceAttribute(name + "#" + (at + 1), value);
		}

		public bool Has(string name) {
			return name != null && (values.ContainsKey(name) || (positional && index != null && index.ContainsKey(name)));
		}

		/// <summary>Sets an attribute; a name ending in '#' appends an indexed value.</summary>
		public void SetAttribute(string name, string value) {
			if (name.EndsWith("#")) {
				string baseName = name.Substring(0, name.Length - 1);
				ReplaceAttribute(baseName + "#" + (CountIndexed(baseName) + 1), value);
				return;
			}
			ReplaceAttribute(name, value);
		}

		/// <summary>Sets an attribute, replacing any value it had.</summary>
		public void ReplaceAttribute(string name, string value) {
			if (!values.ContainsKey(name)) {
				names.Add(name);
			}
			values[name] = value ?? "";
		}

		/// <summary>Adds one more indexed value under name.</summary>
		public void AddIndexed(string name, string value) {
			SetAttribute(name + "#", value);
		}

		/// <summary>The count of indexed values name#1..name#n.</summary>
		public int CountIndexed(string name) {
			int count = 0;
			while (values.ContainsKey(name + "#" + (count + 1))) {
				count++;
			}
			return count;
		}

		/// <summary>Copies every attribute of another item (replacing those of the same name).</summary>
		public void CopyFrom(OperationItem other) {
			foreach (string name in other.Names()) {
				ReplaceAttribute(name, other.GetAttribute(name));
			}
		}

		/// <summary>Removes an attribute.</summary>
		public void nP(string name) {
			Remove(name);
		}

		public void Remove(string name) {
			if (values.Remove(name)) {
				names.RemoveAll(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
			}
		}

		/// <summary>All attribute names in the order they were set.</summary>
		public string[] Names() {
			return names.ToArray();
		}

		/// <summary>The attribute names that match a pattern where '*' stands for any text.</summary>
		public string[] NamesMatching(string pattern) {
			Regex regex = Wildcard(pattern);
			List<string> found = new List<string>();
			foreach (string name in names) {
				if (regex.IsMatch(name)) {
					found.Add(name);
				}
			}
			return found.ToArray();
		}

		internal static Regex Wildcard(string pattern) {
			return new Regex("^" + Regex.Escape(pattern).Replace("\\*", ".*") + "$", RegexOptions.IgnoreCase);
		}
	}

	/// <summary>An operation: Run runs it on a context, Describe describes its inputs and outputs.</summary>
	internal interface IOperation {
		void Run(OperationContext context);
		string Describe();
	}

	/// <summary>Receives each item an operation publishes.</summary>
	internal interface IItemSink {
		void Receive(OperationItem item);
	}

	/// <summary>
	/// The context an operation runs in: its input item (GetInput, CountInput, GetInputAt read it) and the items it
	/// publishes (SetOutput sets a value on the current output item, Publish publishes it). Published items go
	/// to the sink given to Run, or are collected for RunAndCollect.
	/// </summary>
	internal class OperationContext {
		private readonly OperationItem input;
		private readonly IItemSink sink;
		private readonly List<OperationItem> published = new List<OperationItem>();
		private readonly Dictionary<string, object> objects = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
		private OperationItem current;

		public OperationContext(OperationItem input) : this(input, null) { }

		public OperationContext(OperationItem input, IItemSink sink) {
			this.input = input ?? new OperationItem();
			this.sink = sink;
			this.current = new PublishedItem();
		}

		public string GetInput(string name) {
			return input.GetAttribute(name);
		}
		public int CountInput(string name) {
			return input.CountIndexed(name);
		}
		/// <summary>An object the caller put into the context, such as "connection" or "query".</summary>
		public object GetObject(string name) {
			object value;
			return objects.TryGetValue(name, out value) ? value : null;
		}
		public void Put(string name, object value) {
			objects[name] = value;
		}
		public string GetInputAt(string name, int index) {
			return input.GetAttribute(name + "#" + (index + 1));
		}
		public OperationItem Input() {
			return input;
		}
		/// <summary>The output item being filled (Publish publishes it).</summary>
		public OperationItem Output() {
			return current;
		}
		public OperationItem NewItem() {
			return new OperationItem();
		}
		public void SetOutput(string name, string value) {
			current.SetAttribute(name, value);
		}
		/// <summary>A path an operation names, with its environment variables expanded, as a full path.</summary>
		public string FullPath(string path) {
			return System.IO.Path.GetFullPath(Environment.ExpandEnvironmentVariables(path));
		}
		/// <summary>Logs a transfer (its title and the length of its content) to the connection's log.</summary>
		public void LogTransfer(string title, string content) {
			ExchangeDataConnection connection = GetObject("connection") as ExchangeDataConnection;
			if (connection != null) {
				connection.Log(title + " (" + (content ?? "").Length + " characters)");
			}
		}
		/// <summary>Sets an indexed value (0 is name#1) of the output item.</summary>
		public void SetOutputAt(string name, string value, int index) {
			current.SetIndexed(name, value, index);
		}
		public void Publish() {
			OperationItem item = current;
			current = new PublishedItem();
			if (sink != null) {
				sink.Receive(item);
			}
			else {
				published.Add(item);
			}
		}
		/// <summary>A context for a nested operation; it sees the same objects.</summary>
		private OperationContext Child(OperationItem operationInput, IItemSink operationSink) {
			OperationContext child = new OperationContext(operationInput, operationSink);
			foreach (KeyValuePair<string, object> entry in objects) {
				child.objects[entry.Key] = entry.Value;
			}
			return child;
		}
		/// <summary>The items published so far when there is no sink.</summary>
		public OperationItem[] Published() {
			return published.ToArray();
		}
		public void Run(IOperation operation, OperationItem operationInput, IItemSink operationSink) {
			operation.Run(Child(operationInput, operationSink));
		}
		/// <summary>Runs an operation on the given input; the items it publishes are published here.</summary>
		public void RunAndPublish(IOperation operation, OperationItem operationInput) {
			foreach (OperationItem item in RunAndCollect(operation, operationInput)) {
				foreach (string name in item.Names()) {
					SetOutput(name, item.GetAttribute(name));
				}
				Publish();
			}
		}
		public OperationItem[] RunAndCollect(IOperation operation, OperationItem operationInput) {
			OperationContext child = Child(operationInput, null);
			operation.Run(child);
			return child.Published();
		}
	}

	/// <summary>A published item; View gives its response view.</summary>
	internal class PublishedItem : OperationItem {
		public PublishedItem() { }

		/// <summary>An item holding the values a view shows (readOnly is kept by the caller's contract).</summary>
		public PublishedItem(ItemView view, bool readOnly) {
			foreach (string name in view.Item.Names()) {
				ReplaceAttribute(name, view.Item.GetAttribute(name));
			}
		}

		public ItemView View() {
			return new ItemView(this);
		}
	}

	/// <summary>
	/// The response view of an item: GetAttribute reads a value, ReplaceAttribute sets one, Count counts the values of a name
	/// (name or name#1..n), Values lists the names that match a '*' pattern or else the values of a name.
	/// </summary>
	internal class ItemView {
		private readonly OperationItem item;

		public ItemView(OperationItem item) {
			this.item = item;
		}
		/// <summary>A view of a positional row: each column of its index, under the prefix, with the value at its place.</summary>
		public ItemView(string prefix, PositionalRow row) {
			item = new OperationItem();
			foreach (string name in row.Index.Keys()) {
				int place = Convert.ToInt32(row.Index.Get(name));
				object value = place < row.Values.Count ? row.Values[place] : null;
				item.ReplaceAttribute(prefix + name, value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
			}
		}
		internal OperationItem Item {
			get { return item; }
		}
		public string GetAttribute(string name) {
			return item.GetAttribute(name);
		}
		public void ReplaceAttribute(string name, string value) {
			item.ReplaceAttribute(name, value);
		}
		public int Count(string name) {
			int count = item.CountIndexed(name);
			return count > 0 ? count : (item.Has(name) ? 1 : 0);
		}
		public ObjectList Values(string pattern) {
			ObjectList found = new ObjectList();
			if (pattern.IndexOf('*') >= 0) {
				foreach (string name in item.NamesMatching(pattern)) {
					if (name.IndexOf('#') < 0) {
						found.Add(name);
					}
				}
				return found;
			}
			int count = item.CountIndexed(pattern);
			if (count == 0 && item.Has(pattern)) {
				found.Add(item.GetAttribute(pattern));
			}
			for (int i = 1; i <= count; i++) {
				found.Add(item.GetAttribute(pattern + "#" + i));
			}
			return found;
		}
	}
}
