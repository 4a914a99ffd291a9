using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace GoogleSheets {
	/// <summary>
	/// The streaming JSON reader behind the response writers (SimpleDataHandler, AggregateDataHandler,
	/// ExtendedDataHandler): q(char[],int,int) takes the body as it arrives and turns it into element
	/// events, q() ends it. The document is read as elements, the root one named "json", a member
	/// named by its key and an array item without a name, so a path (V) reads like /json/values.
	/// For each element that opens an object (akz) or an array (aky), or holds a named value,
	/// WriteStart gets its name; SetName gets a value's text (E); WriteEnd gets "}" or "]" when a
	/// container closes, else the name of the value's element ("" for an array item), and hands the
	/// value to Emit while a row is open. A row is each object at a repeat path (akq) or each item of
	/// the array there; its values go under their mapped column (akn, the element map) or, when no
	/// map is loaded (ako), under their path, a repeated name gathering its values into a list. Each
	/// finished row is put in the context's output row and pushed, or handed to the listener (t).
	/// Every value and object start is shown to the error reader too; the first failure is kept in
	/// b and thrown when the stream ends.
	/// </summary>
	internal class JsonStreamBase {
		/// <summary>The first failure; later events are ignored by the streams.</summary>
		protected internal Exception b;
		/// <summary>The rows being built.</summary>
		protected internal JsonRowBuilder o = new JsonRowBuilder();
		/// <summary>The open containers.</summary>
		protected internal JsonContainerStack N = new JsonContainerStack();
		/// <summary>The path of the current element.</summary>
		protected internal TextBuilder V = new TextBuilder();
		/// <summary>The path normaliser.</summary>
		protected internal JsonPathNormalizer O = new JsonPathNormalizer();
		/// <summary>The text of the current value.</summary>
		protected internal string E;
		/// <summary>The element map: path to column name.</summary>
		protected internal ObjectMap akn = new ObjectMap();
		/// <summary>The repeat paths: where rows are.</summary>
		protected internal ExpressionList<string> akq = new ExpressionList<string>();
		/// <summary>The element just started opens an object (akz) or an array (aky).</summary>
		protected internal bool akz, aky;
		/// <summary>An element map is loaded.</summary>
		protected internal bool L;
		/// <summary>Values that no map names are kept under their path.</summary>
		protected internal bool ako = true;
		/// <summary>An object at a repeat path is the row itself (the streams test it; nothing here sets it).</summary>
		protected internal bool J;
		/// <summary>Set by the aggregate streams while a gathered array is open.</summary>
		protected internal bool akw;
		/// <summary>The first value at path M has been kept in f.</summary>
		protected internal bool akx;
		protected internal string M;
		protected internal string f;
		/// <summary>The context whose output row takes each row, and the listener that then gets it.</summary>
		protected internal IRequestContext h;
		protected internal IWarningListener t;

		private ErrorResponseParser errors;
		private readonly List<int> pathMarks = new List<int>();
		private readonly List<string> headers = new List<string>();
		private int rowDepth = -1;
		private int rows;
		private readonly JsonTokenizer tokens;

		public JsonStreamBase(IRequestContext e) {
			h = e;
			tokens = new JsonTokenizer(this);
		}

		/// <summary>The columns the stream writes: the element map.</summary>
		public virtual KeyIndexMap<string, string> GetElementMap() {
			KeyIndexMap<string, string> map = new KeyIndexMap<string, string>();
			foreach (DictionaryEntry entry in akn) map.R((string)entry.Key, (string)entry.Value);
			return map;
		}

		/// <summary>
		/// Loads element paths (path to column name) into the map; the values of a row that it
		/// does not name are still kept under their own names, as the operations that map only the
		/// document's fields read the row's (ListTablesOperation: sheetId, title).
		/// </summary>
		public virtual void Initialize(ObjectMap e) {
			foreach (DictionaryEntry entry in e) akn.p(O.y((string)entry.Key), entry.Value);
			L = akn.A() > 0;
		}

		/// <summary>Loads a map of element paths.</summary>
		public void xl(ObjectMap e) { Initialize(e); }

		/// <summary>The repeat paths.</summary>
		public void F(ExpressionList<string> e) {
			akq = new ExpressionList<string>();
			for (int i = 0; i < e.GetCount(); i++) akq.Add(O.y(e.ItemAt(i)));
		}

		/// <summary>The reader of error responses.</summary>
		public void m(ErrorHandlerBase e) { errors = e as ErrorResponseParser; }

		/// <summary>The listener each row is handed to.</summary>
		public void R(IWarningListener e) { t = e; }

		/// <summary>A response header.</summary>
		public void y(string e) { headers.Add(e); }

		/// <summary>Text of the body.</summary>
		public void q(char[] e, int offset, int count) {
			if (b != null) return;
			try {
				for (int i = offset; i < offset + count; i++) tokens.Take(e[i]);
			} catch (Exception error) {
				if (b == null) b = error;
			}
		}

		/// <summary>The end of the body: the last rows go out, a kept failure is thrown.</summary>
		public void q() {
			if (b == null) {
				try {
					tokens.End();
				} catch (Exception error) {
					b = error;
				}
			}
			if (b != null) throw b;
			Flush();
		}

		/// <summary>The value text of the element now read.</summary>
		public virtual void SetName(string e) { E = e; }

		/// <summary>An element starts: the path grows by its name, a container is pushed, a row may begin.</summary>
		public virtual void WriteStart(string e) {
			pathMarks.Add(V.K());
			if (!ErrorContext.fY(e)) V.Append('/').Append(e);
			if (akz || aky) N.Push(akz ? "{" : "[");
			if (errors != null) errors.MarkMatched(V);
			if ((akz || aky) && !o.X() && akq.Contains(O.y(V)) && (akz || JsonStreamContext.B(N, N.M() - 1))) {
				rowDepth = N.M();
				o.Begin(O.y(V));
			}
		}

		/// <summary>An element ends: a container is popped, a value goes to Emit, a row may end.</summary>
		public virtual void WriteEnd(string e) {
			if (tokens.ClosesContainer) {
				if (errors != null) errors.ProcessResponse(V, "");
				bool rowEnds = o.X() && N.M() == rowDepth;
				N.Pop();
				PopPath();
				if (rowEnds) {
					o.End();
					rowDepth = -1;
					Flush();
				}
				return;
			}
			if (errors != null) errors.ProcessResponse(V, E ?? "");
			if (o.X()) {
				Emit(e);
			} else if (akq.Contains(O.y(V))) {
				// A single value at a repeat path is a row of its own.
				o.Begin(O.y(V));
				Emit(e);
				o.End();
				Flush();
			} else {
				UH(e, true);
			}
			if (!ErrorContext.fY(e)) PopPath();
		}

		private void PopPath() {
			if (pathMarks.Count == 0) return;
			V.t(pathMarks[pathMarks.Count - 1]);
			pathMarks.RemoveAt(pathMarks.Count - 1);
		}

		/// <summary>A value of an open row: under its mapped column, or under its path when no map names it.</summary>
		protected internal virtual void Emit(string e) {
			string path = O.y(V);
			UH(e, true);
			if (ako && !akn.ContainsKey(path)) o.u(RowRelative(path), E);
		}

		/// <summary>
		/// The name of an unmapped value of a row: its path below the row's path, the steps joined
		/// by '.' (gridProperties.rowCount), as the operations read them; a value at the row's own
		/// path keeps its path.
		/// </summary>
		protected internal string RowRelative(string path) {
			string row = o.d();
			if (row.Length == 0 || !path.StartsWith(row + "/")) return path;
			return path.Substring(row.Length + 1).Replace('/', '.');
		}

		/// <summary>
		/// The value at the current path goes under its mapped column, when the map names the path
		/// and mapping is asked for; the first value at path M is kept in f.
		/// </summary>
		protected internal void UH(string e, bool mapped) {
			string path = O.y(V);
			if (mapped && akn.ContainsKey(path)) o.q(path, (string)akn.O(path), E);
			if (!akx && !ErrorContext.fY(M) && M.Equals(path)) {
				f = E;
				akx = true;
			}
		}

		/// <summary>Counts the rows written.</summary>
		protected internal void m() { rows++; }

		/// <summary>The number of rows written.</summary>
		public int GetRowCount() { return rows; }

		/// <summary>Writes each finished row into the context's output row and pushes it, or hands it to the listener.</summary>
		protected internal virtual void Flush() {
			while (o.q()) {
				m();
				Item row = h.GetOutputItem();
				row.SetIndexed(true);
				row.SetValues(o.F());
				row.SetNameMap(o.u());
				if (t == null) h.PushOutput();
				else t.xV(h);
			}
		}

		/// <summary>Turns characters into the element events of the stream.</summary>
		private sealed class JsonTokenizer {
			private const int Value = 0, Name = 1, Colon = 2, Next = 3, Done = 4;
			private readonly JsonStreamBase stream;
			private readonly StringBuilder text = new StringBuilder();
			private readonly List<string> names = new List<string>();
			private int state = Value;
			private bool inString, escaped, isName, inLiteral;
			private int unicode = -1;
			private string pendingName;
			public bool ClosesContainer;

			public JsonTokenizer(JsonStreamBase stream) { this.stream = stream; }

			public void Take(char c) {
				if (inString) { TakeString(c); return; }
				if (inLiteral) {
					if (char.IsLetterOrDigit(c) || c == '+' || c == '-' || c == '.') { text.Append(c); return; }
					EndLiteral();
				}
				if (char.IsWhiteSpace(c)) return;
				switch (c) {
					case '"':
						if (state != Value && state != Name) throw Unexpected(c);
						inString = true;
						isName = state == Name;
						text.Length = 0;
						return;
					case ':':
						if (state != Colon) throw Unexpected(c);
						state = Value;
						return;
					case ',':
						if (state != Next || stream.N.M() == 0) throw Unexpected(c);
						state = stream.N.S(stream.N.M() - 1) == "{" ? Name : Value;
						return;
					case '{':
					case '[':
						if (state != Value) throw Unexpected(c);
						string name = ElementName();
						stream.N.Q(c == '{' ? 0 : 1);
						stream.akz = c == '{';
						stream.aky = c == '[';
						stream.WriteStart(name);
						names.Add(name);
						state = c == '{' ? Name : Value;
						return;
					case '}':
					case ']':
						if (stream.N.M() == 0 || stream.N.S(stream.N.M() - 1) != (c == '}' ? "{" : "[")) throw Unexpected(c);
						if (state != Next && !(c == '}' && state == Name) && !(c == ']' && state == Value)) throw Unexpected(c);
						ClosesContainer = true;
						try {
							stream.WriteEnd(c.ToString());
						} finally {
							ClosesContainer = false;
						}
						names.RemoveAt(names.Count - 1);
						state = stream.N.M() == 0 ? Done : Next;
						return;
					default:
						if (state != Value || !(char.IsLetterOrDigit(c) || c == '-')) throw Unexpected(c);
						inLiteral = true;
						text.Length = 0;
						text.Append(c);
						return;
				}
			}

			public void End() {
				if (inLiteral) EndLiteral();
				if (inString || stream.N.M() > 0) throw new ApiException("JSON", "The JSON response ended before it was complete.");
			}

			private void TakeString(char c) {
				if (unicode >= 0) {
					unicode = unicode * 16 + Convert.ToInt32(c.ToString(), 16);
					if (++unicodeDigits == 4) { text.Append((char)unicode); unicode = -1; }
					return;
				}
				if (escaped) {
					escaped = false;
					switch (c) {
						case 'b': text.Append('\b'); break;
						case 'f': text.Append('\f'); break;
						case 'n': text.Append('\n'); break;
						case 'r': text.Append('\r'); break;
						case 't': text.Append('\t'); break;
						case 'u': unicode = 0; unicodeDigits = 0; break;
						default: text.Append(c); break;
					}
					return;
				}
				if (c == '\\') { escaped = true; return; }
				if (c != '"') { text.Append(c); return; }
				inString = false;
				if (isName) {
					pendingName = text.ToString();
					state = Colon;
				} else {
					Scalar(text.ToString(), 2);
				}
			}
			private int unicodeDigits;

			private void EndLiteral() {
				inLiteral = false;
				string literal = text.ToString();
				if (literal == "null") Scalar("", 5);
				else if (literal == "true" || literal == "false") Scalar(literal, 4);
				else {
					double number;
					if (!double.TryParse(literal, NumberStyles.Float, CultureInfo.InvariantCulture, out number)) throw new ApiException("JSON", "Unexpected text in the JSON response: " + literal);
					Scalar(literal, 3);
				}
			}

			/// <summary>The name of the element a value begins: its key in an object, none in an array, "json" at the root.</summary>
			private string ElementName() {
				if (stream.N.M() == 0) {
					if (state == Done) throw new ApiException("JSON", "Unexpected text after the JSON response.");
					return "json";
				}
				stream.N.Next();
				if (stream.N.S(stream.N.M() - 1) == "{") return pendingName;
				return "";
			}

			private void Scalar(string value, int kind) {
				if (state != Value) throw Unexpected('"');
				string name = ElementName();
				stream.N.Q(kind);
				stream.akz = stream.aky = false;
				if (!ErrorContext.fY(name)) stream.WriteStart(name);
				stream.SetName(value);
				stream.WriteEnd(name);
				state = stream.N.M() == 0 ? Done : Next;
			}

			private static ApiException Unexpected(char c) {
				return new ApiException("JSON", "Unexpected character in the JSON response: '" + c + "'.");
			}
		}
	}

	/// <summary>
	/// The open containers of a JSON stream: S gives "{" or "[" of the one at a depth, u the place of
	/// its current item, M the depth, Q the kind of the value last read (0 object, 1 array, 2 string,
	/// 3 number, 4 true or false, 5 null).
	/// </summary>
	internal sealed class JsonContainerStack {
		private readonly List<string> kinds = new List<string>();
		private readonly List<int> places = new List<int>();
		private readonly List<bool> items = new List<bool>();
		private int kind;

		public int M() { return kinds.Count; }
		public string S(int depth) { return depth >= 0 && depth < kinds.Count ? kinds[depth] : ""; }
		public int u(int depth) { return depth >= 0 && depth < places.Count ? places[depth] : -1; }
		public int Q() { return kind; }
		public void Q(int value) { kind = value; }
		/// <summary>The container at a depth is an item of an array.</summary>
		public bool IsItem(int depth) { return depth >= 0 && depth < items.Count && items[depth]; }

		public void Push(string bracket) {
			items.Add(kinds.Count > 0 && kinds[kinds.Count - 1] == "[");
			kinds.Add(bracket);
			places.Add(-1);
		}

		public void Pop() {
			int last = kinds.Count - 1;
			kinds.RemoveAt(last);
			places.RemoveAt(last);
			items.RemoveAt(last);
		}

		/// <summary>The innermost container moves to its next item.</summary>
		public void Next() { places[places.Count - 1]++; }
	}

	/// <summary>
	/// Tests on the containers of a stream: m, a container that is an array inside an array (it
	/// names no level of its own); B, a container that is an item of an array. akl is the name an
	/// element map gives to each item of such an array.
	/// </summary>
	internal static class JsonStreamContext {
		public static readonly string akl = "[]";

		public static bool m(JsonContainerStack e, int depth) { return e.S(depth) == "[" && e.IsItem(depth); }

		public static bool B(JsonContainerStack e, int depth) { return e.IsItem(depth); }
	}

	/// <summary>Paths compare without a trailing '/': y gives the path in that form.</summary>
	internal sealed class JsonPathNormalizer {
		public string y(TextBuilder e) { return y(e.ToString()); }

		public string y(string e) {
			if (e == null) return "";
			if (e.Length > 0 && e[0] != '/') e = "/" + e;
			return e.Length > 1 && e.EndsWith("/") ? e.Substring(0, e.Length - 1) : e;
		}
	}

	/// <summary>
	/// The rows a JSON stream builds: Begin opens a row at a repeat path (d gives it, X tells one is
	/// open), q(path, column, value) sets a mapped column, u(path, value) a column named by its path
	/// (a name set twice gathers a list), End queues the row; q() takes the next queued row, whose
	/// values F and name positions u give. With d(true) the path of each column is kept (p).
	/// </summary>
	internal sealed class JsonRowBuilder {
		private readonly Queue<KeyValuePair<ArrayList, ObjectMap>> done = new Queue<KeyValuePair<ArrayList, ObjectMap>>();
		private ArrayList values;
		private ObjectMap names;
		private ArrayList currentValues = new ArrayList();
		private ObjectMap currentNames = new ObjectMap();
		private string path = "";
		private bool open;
		private bool keepPaths;
		private readonly KeyIndexMap<string, string> paths = new KeyIndexMap<string, string>();

		public void d(bool e) { keepPaths = e; }
		public KeyIndexMap<string, string> p() { return paths; }
		public bool X() { return open; }
		public string d() { return path; }

		public void Begin(string rowPath) {
			path = rowPath;
			values = new ArrayList();
			names = new ObjectMap();
			open = true;
			foreach (KeyValuePair<string, string> outer in outerValues) Set(outer.Key, outer.Value);
		}

		/// <summary>Mapped values read outside any row (the document's own fields), given to every row that follows.</summary>
		private readonly List<KeyValuePair<string, string>> outerValues = new List<KeyValuePair<string, string>>();

		public void End() {
			if (!open) return;
			open = false;
			// A row without values (a blank sheet row, []) has one null value, as the column writer reads an empty row.
			if (values.Count == 0) values.Add(null);
			done.Enqueue(new KeyValuePair<ArrayList, ObjectMap>(values, names));
		}

		public void q(string e, string column, string value) {
			if (keepPaths) paths.R(e, column);
			if (!open && column != null) outerValues.Add(new KeyValuePair<string, string>(column, value));
			Set(column, value);
		}

		public void u(string e, string value) {
			if (keepPaths) paths.R(e, e);
			Set(e, value);
		}

		private void Set(string name, string value) {
			if (!open || name == null) return;
			object at = names.O(name);
			if (at == null) {
				names.p(name, values.Count);
				values.Add(value);
				return;
			}
			int position = (int)at;
			ObjectList list = values[position] as ObjectList;
			if (list == null) {
				list = new ObjectList();
				list.Add(values[position]);
				values[position] = list;
			}
			list.Add(value);
		}

		public bool q() {
			if (done.Count == 0) return false;
			KeyValuePair<ArrayList, ObjectMap> row = done.Dequeue();
			currentValues = row.Key;
			currentNames = row.Value;
			return true;
		}

		public ArrayList F() { return currentValues; }
		public ObjectMap u() { return currentNames; }
	}

	/// <summary>Names made from a row path for the id columns of the indexed stream.</summary>
	internal static class PathUtility {
		/// <summary>The last named step of a path, without its array places when plain is set.</summary>
		public static string J(string path, string separator, bool plain) {
			string[] steps = Steps(path, plain);
			return steps.Length == 0 ? "" : steps[steps.Length - 1];
		}

		/// <summary>The named steps of a path joined by the separator: all of them, or the last two.</summary>
		public static string w(string path, string separator, bool plain, bool all) {
			string[] steps = Steps(path, plain);
			int from = all || steps.Length < 2 ? 0 : steps.Length - 2;
			return string.Join(separator, steps, from, steps.Length - from);
		}

		private static string[] Steps(string path, bool plain) {
			List<string> steps = new List<string>();
			foreach (string step in (path ?? "").Split('/')) {
				string name = step;
				if (plain) {
					int bracket = name.IndexOf('[');
					if (bracket >= 0) name = name.Substring(0, bracket);
				}
				if (name.Length > 0) steps.Add(name);
			}
			return steps.ToArray();
		}
	}
}
