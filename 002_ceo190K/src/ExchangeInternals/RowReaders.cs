using System;
using System.Collections.Generic;
using System.Text;

namespace ceo190K {
	/// <summary>Takes each row a reader publishes (PublishRow: the row stands as the context's current item and is published there).</summary>
	internal interface IRowSink {
		void PublishRow(OperationContext settings);
	}

	/// <summary>Takes the rows of a batch at once.</summary>
	internal interface IRowBatchSink {
		void AddRows(SimpleList<OperationItem> rows);
	}

	/// <summary>The owner of a reader: takes its rows.</summary>
	internal interface IRowReaderOwner : IRowSink, IRowBatchSink {
	}

	/// <summary>
	/// Reads rows out of a JSON document: each object at a repeat path (G) is a row; a value whose
	/// path the map (ch) names goes to that column (values outside the rows go to every row); any
	/// other value of a row goes to the column its path below the row gives, the parts joined by the
	/// separator (Y, default '.'); an array inside a row is kept as its JSON text. The text comes in
	/// chunks (N, J); x publishes the rows to the context (or to the owner set with B), positional:
	/// the column names (aik) and each row's values (ail).
	/// </summary>
	internal class JsonRowReader : IJsonReaderEvents {
		public static int aks = 1;
		protected internal OperationContext settings;
		protected internal readonly JsonEventReader parser = new JsonEventReader();
		protected internal TextBuilder aio = new TextBuilder();
		protected internal TextBuilder u = new TextBuilder();
		protected internal OrderedNameMap aik = new OrderedNameMap();
		protected internal ObjectList ail = new ObjectList();
		protected internal bool aja = true;
		protected internal IRowReaderOwner owner = null;
		protected internal OrderedNameMap map = new OrderedNameMap();
		protected internal SimpleList<string> repeats = new SimpleList<string>();
		protected internal SimpleList<string> subRepeats = new SimpleList<string>();
		protected internal char separator = '.';
		protected internal bool documentValues = true;
		private int mode = 0;
		private string rowPath = null;
		private int rowObjects = 0;
		private ObjectList row = null;
		private readonly OrderedNameMap outside = new OrderedNameMap();
		private bool hasValue = false;
		private int captureDepth = -1;
		private string capturePath = null;
		private readonly StringBuilder capture = new StringBuilder();
		private readonly List<bool> captureFirst = new List<bool>();
		private int depth = 0;

		public JsonRowReader(OperationContext settings) {
			this.settings = settings;
			parser.SetHandler(this);
		}

		public void f(int readMode) { mode = readMode; }
		public void B(IRowReaderOwner target) { owner = target; }
		public void Y(char pathSeparator) { separator = pathSeparator; }
		/// <summary>Names for the repeat elements themselves (path to column), added to the map.</summary>
		public void K(OrderedNameMap repeatNames) { Add(repeatNames); }
		public void ch(OrderedNameMap columns) { Add(columns); }
		public void G(SimpleList<string> repeatPaths) {
			foreach (string path in repeatPaths) {
				repeats.Add(Trim(path));
			}
		}
		/// <summary>Whether the values outside the rows go to the rows.</summary>
		public void V(bool value) { documentValues = value; }
		/// <summary>The content type and charset: the text comes decoded, so they change nothing here.</summary>
		public void L(string contentType) { }
		public void H(string charset) { }
		public void N(string text) {
			parser.Feed(text);
			parser.Parse();
		}
		public void J(char[] buffer, int offset, int length) {
			parser.Feed(buffer, offset, length);
			parser.Parse();
		}

		/// <summary>Reads the rest and publishes the rows.</summary>
		public void x() {
			parser.Parse(true);
			Publish(ail, documentValues ? outside : null, aik, settings, owner);
			ail = new ObjectList();
			outside.Clear();
		}

		private void Add(OrderedNameMap columns) {
			if (columns == null) return;
			foreach (string path in columns.Keys()) {
				map.Put(Trim(path), columns.Get(path));
			}
		}

		protected static string Trim(string path) {
			return path.Length > 1 && path.EndsWith("/") ? path.Substring(0, path.Length - 1) : path;
		}

		private static string Segment(string name) {
			return name.IndexOf('.') >= 0 || name.IndexOf('@') >= 0 ? "[" + name + "]" : name;
		}

		public virtual void StartMember(string name) {
			string path = aio.ToString();
			if (captureDepth >= 0) {
				Capture(name, true);
				return;
			}
			if (name == "{") {
				depth++;
				if (row == null && repeats.Contains(path)) {
					rowPath = path;
					rowObjects = depth;
					row = new ObjectList();
				}
				return;
			}
			if (name == "[") {
				if (row != null && path != rowPath && !repeats.Contains(path)) {
					captureDepth = 0;
					capturePath = path;
					capture.Length = 0;
					captureFirst.Clear();
					Capture(name, true);
				}
				return;
			}
			if (name.Length > 0) {
				aio.Append("/" + Segment(name));
			}
			u.SetLength(0);
			hasValue = false;
		}

		public virtual void Text(string text) {
			if (captureDepth >= 0) {
				Capture(text, false);
				return;
			}
			u.SetLength(0);
			u.Append(text);
			hasValue = true;
		}

		public virtual void EndMember(string name) {
			if (captureDepth >= 0) {
				if (name == "}" || name == "]") {
					Capture(name, true);
					if (captureDepth < 0) {
						Value(capturePath, capture.ToString());
					}
				}
				return;
			}
			if (name == "}") {
				if (row != null && depth == rowObjects && aio.ToString() == rowPath) {
					ail.Add(row);
					row = null;
				}
				depth--;
				return;
			}
			if (name == "]") {
				return;
			}
			string path = aio.ToString();
			if (hasValue) {
				string text = u.ToString();
				Value(path, parser.quoted || text != "null" ? AL.JsonUnescape(text, true) : null);
				hasValue = false;
			}
			if (name.Length > 0 && path.Length > 0) {
				aio.Delete(path.LastIndexOf('/'), path.Length);
			}
		}

		/// <summary>A value at a path: to its mapped column, else to the row's column of its path, else kept for the rows.</summary>
		private void Value(string path, string value) {
			string column = (string)map.Get(path);
			if (row == null) {
				if (column != null) {
					outside.Put(column, value);
				}
				return;
			}
			if (column == null) {
				if (!path.StartsWith(rowPath + "/")) {
					return;
				}
				column = path.Substring(rowPath.Length + 1).Replace("[", "").Replace("]", "").Replace('/', separator);
			}
			Set(row, column, value);
		}

		private void Set(ObjectList values, string column, string value) {
			Set(aik, values, column, value);
		}

		/// <summary>Puts a value in a row at its column's place (aik), a new column at the end.</summary>
		internal static void Set(OrderedNameMap aik, ObjectList values, string column, string value) {
			if (!aik.ContainsKey(column)) {
				aik.Put(column, aik.Size());
			}
			int place = (int)aik.Get(column);
			while (values.Size() <= place) {
				values.Add(null);
			}
			values[place] = value;
		}

		/// <summary>Publishes the rows positionally (the values outside the rows, when given, added to each) to the owner, else to the context.</summary>
		internal static void Publish(ObjectList rows, OrderedNameMap outside, OrderedNameMap aik, OperationContext settings, IRowReaderOwner owner) {
			foreach (object item in rows) {
				ObjectList values = (ObjectList)item;
				if (outside != null) {
					foreach (string name in outside.Keys()) {
						Set(aik, values, name, Convert.ToString(outside.Get(name)));
					}
				}
				while (values.Size() < aik.Size()) {
					values.Add(null);
				}
				OperationItem published = settings.Output();
				published.SetPositional(true);
				published.SetPlaces(aik);
				published.SetRow(values);
				if (owner != null) {
					owner.PublishRow(settings);
				} else {
					settings.Publish();
				}
			}
		}

		/// <summary>Writes an array inside a row back as JSON text, event by event.</summary>
		private void Capture(string token, bool structural) {
			if (!structural) {
				Comma();
				capture.Append(parser.quoted ? "\"" + token + "\"" : token);
				return;
			}
			if (token == "{" || token == "[") {
				Comma();
				capture.Append(token);
				captureFirst.Add(true);
				captureDepth++;
			} else if (token == "}" || token == "]") {
				capture.Append(token);
				captureFirst.RemoveAt(captureFirst.Count - 1);
				captureDepth--;
				if (captureDepth == 0) {
					captureDepth = -1;
				}
			} else if (token.Length > 0) {
				Comma();
				capture.Append('"').Append(token.Replace("\"", "\\\"")).Append("\":");
				captureFirst[captureFirst.Count - 1] = true;
			}
		}

		private void Comma() {
			int last = captureFirst.Count - 1;
			if (last < 0) return;
			if (!captureFirst[last] && capture.Length > 0 && capture[capture.Length - 1] != ':') {
				capture.Append(',');
			}
			captureFirst[last] = false;
		}
	}

	/// <summary>The JSON row reader of the OData response reader.</summary>
	internal class ResponseJsonRowReader : JsonRowReader {
		public ResponseJsonRowReader(OperationContext settings) : base(settings) { }
	}

	/// <summary>
	/// The JSON row reader under the names of the navigation reader (ODataJsonReader): Q sets the
	/// map and repeat paths (and the nested repeat paths), j the collection columns, I and A take
	/// text, A() publishes.
	/// </summary>
	internal class ODataJsonRowReader : JsonRowReader {
		public static int ahk = 2;
		public ODataJsonRowReader(OperationContext settings) : base(settings) { }
		/// <summary>The collection format (json or xml) of the values: the reader writes arrays as JSON.</summary>
		public void Y(string format) { }
		public void I(string text) { N(text); }
		public void A(char[] buffer, int offset, int length) { J(buffer, offset, length); }
		public void K(string charset) { H(charset); }
		/// <summary>Whether the values outside the rows go to the rows.</summary>
		public void L(bool value) { V(value); }
		public void Q(SimpleList<string> nestedRepeats) {
			foreach (string path in nestedRepeats) {
				subRepeats.Add(Trim(path));
			}
		}
		public void j(OrderedNameMap collections) { ch(collections); }
		/// <summary>Whether "}" ends are reported to EndMember.</summary>
		public void C(bool value) { aja = value; }
		/// <summary>A reading option of the stream reader (multiple documents in one text) that a single response does not need.</summary>
		public void m(bool value) { }
		/// <summary>The map and the repeat paths; the nested repeat paths, when set, are the rows.</summary>
		public void Q(OrderedNameMap columns, SimpleList<string> repeatPaths, bool replace) {
			if (replace) {
				map = new OrderedNameMap();
				repeats.Clear();
			}
			ch(columns);
			G(subRepeats.Count > 0 ? subRepeats : repeatPaths);
		}
		public void A() { x(); }

		/// <summary>Reads a whole JSON text and publishes the objects at one path as rows.</summary>
		public void D(string text, string path) {
			SimpleList<string> paths = new SimpleList<string>();
			paths.Add(path);
			G(paths);
			N(text ?? "");
			x();
		}
	}
}
