using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace FacebookConnector
{
	/// <summary>
	/// What every streaming reader holds: the first failure (r), later events being ignored by the
	/// streams, and the tests on the open containers: M, a container that is an array inside an
	/// array (it names no level of its own); A, a container that is an item of an array. L is the
	/// name an element map gives to each item of such an array.
	/// </summary>
	internal class StreamBase
	{
		protected internal Exception r;
		public static readonly string L = "[]";

		public static bool M(JsonContainers e, int depth) { return e.N(depth) == "[" && e.IsItem(depth); }

		public static bool A(JsonContainers e, int depth) { return e.IsItem(depth); }
	}

	/// <summary>
	/// The streaming JSON reader under JsonStreamFlatten, JsonStreamIndexed and JsonStreamAggregates:
	/// Write takes the text as it arrives and turns it into element events, End ends it. The
	/// document is read as elements, the root one named "json", a member named by its key and an
	/// array item without a name, so a path (akf) reads like /json/data. For each element that opens
	/// an object (akp) or an array (ako), or holds a named value, ProcessKey gets its name;
	/// AppendText gets a value's text (h); EndToken gets "}" or "]" when a container closes, else
	/// the name of the value's element ("" for an array item), and hands the value to ProcessValue
	/// while a row is open. A row is each object at a repeat path (aka) or each item of the array
	/// there; its values go under their mapped column (ajz, the element map) or, when m is set,
	/// under their path. Each finished row is written into the context's output row and pushed
	/// (akm), or handed to the listener (M). The first failure is kept and thrown at the end.
	/// </summary>
	internal class JsonStream : StreamBase
	{
		/// <summary>The rows being built.</summary>
		protected internal WriteFlags Y = new WriteFlags();
		/// <summary>The open containers.</summary>
		protected internal JsonContainers akn = new JsonContainers();
		/// <summary>The path of the current element.</summary>
		protected internal TextBuilder akf = new TextBuilder();
		/// <summary>The path normaliser.</summary>
		protected internal JsonPaths V = new JsonPaths();
		/// <summary>The text of the current value.</summary>
		protected internal string h;
		/// <summary>The name of the element last started.</summary>
		protected internal string Key;
		/// <summary>The element map (path to column name), loaded (akh).</summary>
		protected internal NameValueTable ajz = new NameValueTable();
		protected internal bool akh;
		/// <summary>The repeat paths: where rows are.</summary>
		protected internal ItemList<string> aka = new ItemList<string>();
		/// <summary>The element just started opens an object (akp) or an array (ako).</summary>
		protected internal bool akp, ako;
		/// <summary>Values that no map names are kept under their path.</summary>
		protected internal bool m = true;
		/// <summary>An object at a repeat path is the row itself.</summary>
		protected internal bool R;
		/// <summary>Set by the aggregate streams while a gathered array is open.</summary>
		protected internal bool y;
		/// <summary>The first value at path ake is kept in akk (akl once it is).</summary>
		protected internal string ake;
		protected internal bool akl;
		protected internal string akk;
		/// <summary>The context whose output row takes each row, and the listener that then gets it.</summary>
		protected internal IRequestContext akm;
		protected internal OutputSink M;

		private readonly List<int> pathMarks = new List<int>();
		private int rowDepth = -1;
		private int rows;
		private JsonTokenizer tokens;

		/// <summary>The columns the stream writes: the element map.</summary>
		public virtual CountingMap<string, string> GetMap()
		{
			CountingMap<string, string> map = new CountingMap<string, string>();
			foreach (KeyValuePair<string, object> entry in ajz) map.k(entry.Key, (string)entry.Value);
			return map;
		}

		/// <summary>Loads element paths (path to column name) into the map.</summary>
		public virtual void LoadTokens(NameValueTable e)
		{
			ajz = new NameValueTable();
			foreach (KeyValuePair<string, object> entry in e) ajz.O(V.d(entry.Key), entry.Value);
			akh = ajz.G() > 0;
		}

		/// <summary>Text of the body.</summary>
		public void Write(string text)
		{
			if (r != null) return;
			if (tokens == null) tokens = new JsonTokenizer(this);
			try
			{
				foreach (char c in text) tokens.Take(c);
			}
			catch (Exception error)
			{
				r = error;
			}
		}

		/// <summary>The end of the body: the last rows go out, a kept failure is thrown.</summary>
		public void End()
		{
			if (r == null && tokens != null)
			{
				try
				{
					tokens.End();
				}
				catch (Exception error)
				{
					r = error;
				}
			}
			if (r != null) throw r;
			FlushPending();
		}

		/// <summary>The value text of the element now read.</summary>
		public virtual void AppendText(string e) { h = e; }

		/// <summary>An element starts: the path grows by its name, a container is pushed, a row may begin.</summary>
		public virtual void ProcessKey(string e)
		{
			Key = e;
			pathMarks.Add(akf.W());
			if (!Strings.IsNullOrEmpty(e)) akf.Append('/').Append(e);
			if (akp || ako) akn.Push(akp ? "{" : "[");
			if ((akp || ako) && !Y.d() && aka.Contains(V.d(akf)) && (akp || A(akn, akn.G() - 1)))
			{
				rowDepth = akn.G();
				Y.Begin(V.d(akf));
			}
		}

		/// <summary>An element ends: a container is popped, a value goes to ProcessValue, a row may end.</summary>
		public virtual void EndToken(string e)
		{
			if (tokens != null && tokens.ClosesContainer)
			{
				bool rowEnds = Y.d() && akn.G() == rowDepth;
				akn.Pop();
				PopPath();
				if (rowEnds)
				{
					Y.End();
					rowDepth = -1;
					FlushPending();
				}
				return;
			}
			if (Y.d())
			{
				ProcessValue(e);
			}
			else if (aka.Contains(V.d(akf)))
			{
				// A single value at a repeat path is a row of its own.
				Y.Begin(V.d(akf));
				ProcessValue(e);
				Y.End();
				FlushPending();
			}
			else
			{
				tv(e, true);
			}
			if (!Strings.IsNullOrEmpty(e)) PopPath();
		}

		private void PopPath()
		{
			if (pathMarks.Count == 0) return;
			akf.C(pathMarks[pathMarks.Count - 1]);
			pathMarks.RemoveAt(pathMarks.Count - 1);
		}

		/// <summary>A value of an open row: under its mapped column, or under its path when no map names it.</summary>
		protected internal virtual void ProcessValue(string e)
		{
			string path = V.d(akf);
			tv(e, true);
			if (m && !ajz.ContainsKey(path)) Y.P(path, h);
		}

		/// <summary>
		/// The value at the current path goes under its mapped column, when the map names the path
		/// and mapping is asked for; the first value at path ake is kept in akk.
		/// </summary>
		protected internal void tv(string e, bool mapped)
		{
			string path = V.d(akf);
			if (mapped && ajz.ContainsKey(path)) Y.M(path, (string)ajz.M(path), h);
			if (!akl && !Strings.IsNullOrEmpty(ake) && ake.Equals(path))
			{
				akk = h;
				akl = true;
			}
		}

		/// <summary>Counts the rows written.</summary>
		protected internal void l() { rows++; }

		/// <summary>Writes each finished row into the context's output row and pushes it, or hands it to the listener.</summary>
		protected internal virtual void FlushPending()
		{
			while (Y.q())
			{
				l();
				IParameterBag row = akm.iL();
				row.wg(true);
				row.wU(Y.C());
				row.wX(Y.y());
				if (M == null) akm.iU();
				else M.h(akm);
			}
		}

		/// <summary>Turns characters into the element events of the stream.</summary>
		private sealed class JsonTokenizer
		{
			private const int Value = 0, Name = 1, Colon = 2, Next = 3, Done = 4;
			private readonly JsonStream stream;
			private readonly StringBuilder text = new StringBuilder();
			private int state = Value;
			private bool inString, escaped, isName, inLiteral;
			private int unicode = -1, unicodeDigits;
			private string pendingName;
			public bool ClosesContainer;

			public JsonTokenizer(JsonStream stream) { this.stream = stream; }

			public void Take(char c)
			{
				if (inString) { TakeString(c); return; }
				if (inLiteral)
				{
					if (char.IsLetterOrDigit(c) || c == '+' || c == '-' || c == '.') { text.Append(c); return; }
					EndLiteral();
				}
				if (char.IsWhiteSpace(c)) return;
				JsonContainers open = stream.akn;
				switch (c)
				{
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
						if (state != Next || open.G() == 0) throw Unexpected(c);
						state = open.N(open.G() - 1) == "{" ? Name : Value;
						return;
					case '{':
					case '[':
						if (state != Value) throw Unexpected(c);
						string name = ElementName();
						open.F(c == '{' ? 0 : 1);
						stream.akp = c == '{';
						stream.ako = c == '[';
						stream.ProcessKey(name);
						state = c == '{' ? Name : Value;
						return;
					case '}':
					case ']':
						if (open.G() == 0 || open.N(open.G() - 1) != (c == '}' ? "{" : "[")) throw Unexpected(c);
						if (state != Next && !(c == '}' && state == Name) && !(c == ']' && state == Value)) throw Unexpected(c);
						ClosesContainer = true;
						try
						{
							stream.EndToken(c.ToString());
						}
						finally
						{
							ClosesContainer = false;
						}
						state = open.G() == 0 ? Done : Next;
						return;
					default:
						if (state != Value || !(char.IsLetterOrDigit(c) || c == '-')) throw Unexpected(c);
						inLiteral = true;
						text.Length = 0;
						text.Append(c);
						return;
				}
			}

			public void End()
			{
				if (inLiteral) EndLiteral();
				if (inString || stream.akn.G() > 0) throw new FilterException("JSON", "The JSON text ended before it was complete.");
			}

			private void TakeString(char c)
			{
				if (unicode >= 0)
				{
					unicode = unicode * 16 + Convert.ToInt32(c.ToString(), 16);
					if (++unicodeDigits == 4) { text.Append((char)unicode); unicode = -1; }
					return;
				}
				if (escaped)
				{
					escaped = false;
					switch (c)
					{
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
				if (isName)
				{
					pendingName = text.ToString();
					state = Colon;
				}
				else
				{
					Scalar(text.ToString(), 2);
				}
			}

			private void EndLiteral()
			{
				inLiteral = false;
				string literal = text.ToString();
				double number;
				if (literal == "null") Scalar("", 5);
				else if (literal == "true" || literal == "false") Scalar(literal, 4);
				else if (double.TryParse(literal, NumberStyles.Float, CultureInfo.InvariantCulture, out number)) Scalar(literal, 3);
				else throw new FilterException("JSON", "Unexpected text in the JSON text: " + literal);
			}

			/// <summary>The name of the element a value begins: its key in an object, none in an array, "json" at the root.</summary>
			private string ElementName()
			{
				JsonContainers open = stream.akn;
				if (open.G() == 0)
				{
					if (state == Done) throw new FilterException("JSON", "Unexpected text after the JSON text.");
					return "json";
				}
				open.Next();
				return open.N(open.G() - 1) == "{" ? pendingName : "";
			}

			private void Scalar(string value, int kind)
			{
				if (state != Value) throw Unexpected('"');
				string name = ElementName();
				stream.akn.F(kind);
				stream.akp = stream.ako = false;
				if (!Strings.IsNullOrEmpty(name)) stream.ProcessKey(name);
				stream.AppendText(value);
				stream.EndToken(name);
				state = stream.akn.G() == 0 ? Done : Next;
			}

			private static Exception Unexpected(char c)
			{
				return new FilterException("JSON", "Unexpected character in the JSON text: '" + c + "'.");
			}
		}
	}

	/// <summary>Gets each row a JSON stream has written into its context's output row.</summary>
	internal interface OutputSink
	{
		void h(IRequestContext e);
	}

	/// <summary>
	/// The open containers of a JSON stream: N gives "{" or "[" of the one at a depth, O the place of
	/// its current item, G the depth, F the kind of the value last read (0 object, 1 array, 2 string,
	/// 3 number, 4 true or false, 5 null).
	/// </summary>
	internal sealed class JsonContainers
	{
		private readonly List<string> kinds = new List<string>();
		private readonly List<int> places = new List<int>();
		private readonly List<bool> items = new List<bool>();
		private int kind;

		public int G() { return kinds.Count; }
		public string N(int depth) { return depth >= 0 && depth < kinds.Count ? kinds[depth] : ""; }
		public int O(int depth) { return depth >= 0 && depth < places.Count ? places[depth] : -1; }
		public int F() { return kind; }
		public void F(int value) { kind = value; }
		public bool IsItem(int depth) { return depth >= 0 && depth < items.Count && items[depth]; }

		public void Push(string bracket)
		{
			items.Add(kinds.Count > 0 && kinds[kinds.Count - 1] == "[");
			kinds.Add(bracket);
			places.Add(-1);
		}

		public void Pop()
		{
			int last = kinds.Count - 1;
			kinds.RemoveAt(last);
			places.RemoveAt(last);
			items.RemoveAt(last);
		}

		/// <summary>The innermost container moves to its next item.</summary>
		public void Next() { places[places.Count - 1]++; }
	}

	/// <summary>Paths compare without a trailing '/': d gives the path in that form.</summary>
	internal sealed class JsonPaths
	{
		public string d(TextBuilder e) { return d(e.ToString()); }

		public string d(string e)
		{
			if (e == null) return "";
			if (e.Length > 0 && e[0] != '/') e = "/" + e;
			return e.Length > 1 && e.EndsWith("/") ? e.Substring(0, e.Length - 1) : e;
		}
	}

	/// <summary>
	/// The rows a JSON or XML stream builds: Begin(path) opens a row at a repeat path (G gives
	/// it, d tells one is open), M(path, column, value) sets a mapped column, P(path, value) a column
	/// named by its path (a name set twice gathers a list), k(path) names a column before its value,
	/// End queues the row; q() takes the next queued row, whose values C and name positions y
	/// give; M() the column of each path set; I() drops every row. all and X are the writer flag
	/// sets the XML readers name as defaults (every flag, none).
	/// </summary>
	internal sealed class WriteFlags
	{
		public static int all = ~0;
		public static int X = 0;

		public void I()
		{
			done.Clear();
			open = false;
			path = "";
		}

		public void k(string e)
		{
			if (open && names.M(e) == null)
			{
				names.O(e, values.Count);
				values.Add(null);
			}
		}

		private readonly Queue<KeyValuePair<ArrayList, NameValueTable>> done = new Queue<KeyValuePair<ArrayList, NameValueTable>>();
		private readonly CountingMap<string, string> paths = new CountingMap<string, string>();
		private ArrayList values;
		private NameValueTable names;
		private ArrayList currentValues = new ArrayList();
		private NameValueTable currentNames = new NameValueTable();
		private string path = "";
		private bool open;

		public CountingMap<string, string> M() { return paths; }
		public bool d() { return open; }
		public string G() { return path; }

		public void Begin(string rowPath)
		{
			path = rowPath;
			values = new ArrayList();
			names = new NameValueTable();
			open = true;
		}

		public void End()
		{
			if (!open) return;
			open = false;
			done.Enqueue(new KeyValuePair<ArrayList, NameValueTable>(values, names));
		}

		public void M(string e, string column, string value)
		{
			paths.k(e, column);
			Set(column, value);
		}

		public void P(string e, string value)
		{
			paths.k(e, e);
			Set(e, value);
		}

		private void Set(string name, string value)
		{
			if (!open || name == null) return;
			object at = names.M(name);
			if (at == null)
			{
				names.O(name, values.Count);
				values.Add(value);
				return;
			}
			int position = (int)at;
			ObjectList list = values[position] as ObjectList;
			if (list == null)
			{
				list = new ObjectList();
				list.Add(values[position]);
				values[position] = list;
			}
			list.Add(value);
		}

		public bool q()
		{
			if (done.Count == 0) return false;
			KeyValuePair<ArrayList, NameValueTable> row = done.Dequeue();
			currentValues = row.Key;
			currentNames = row.Value;
			return true;
		}

		public ArrayList C() { return currentValues; }
		public NameValueTable y() { return currentNames; }
	}

	/// <summary>
	/// The nested values the aggregate streams gather as JSON text, one scope per gathered path (E
	/// opens one, A closes the top one, x names it, F gives its text, l counts them, G: none open).
	/// Each element inside goes to every open scope: M an object, q an array, T(name, value) a value,
	/// j a closed object, u a closed array; d: the top scope's outermost container is closed.
	/// </summary>
	internal sealed class AggregateState
	{
		private readonly List<Scope> scopes = new List<Scope>();
		private readonly JsonStream stream;

		public AggregateState(JsonStream stream) { this.stream = stream; }

		public bool G() { return scopes.Count == 0; }
		public int l() { return scopes.Count; }
		public void E(string path) { scopes.Add(new Scope(path)); }
		public void A() { scopes.RemoveAt(scopes.Count - 1); }
		public string x() { return scopes[scopes.Count - 1].Path; }
		public string F() { return scopes[scopes.Count - 1].Text.ToString(); }
		public bool d() { Scope top = scopes[scopes.Count - 1]; return top.Started && top.Open.Count == 0; }

		public void M(string parent) { foreach (Scope s in scopes) s.Start('{', stream.Key); }
		public void q(string parent) { foreach (Scope s in scopes) s.Start('[', stream.Key); }
		public void j() { foreach (Scope s in scopes) s.Close('}'); }
		public void u() { foreach (Scope s in scopes) s.Close(']'); }
		public void T(string name, string value) { foreach (Scope s in scopes) s.Value(name, value); }

		private sealed class Scope
		{
			public readonly string Path;
			public readonly StringBuilder Text = new StringBuilder();
			public readonly List<bool> Open = new List<bool>();
			public bool Started;

			public Scope(string path) { Path = path; }

			private void Member(string name)
			{
				if (Open.Count == 0) return;
				int top = Open.Count - 1;
				if (Open[top]) Text.Append(',');
				Open[top] = true;
				if (InObject && !Strings.IsNullOrEmpty(name)) Text.Append(XmlEmitter.Quote(name)).Append(':');
			}

			private bool InObject { get { return kinds.Count > 0 && kinds[kinds.Count - 1] == '{'; } }
			private readonly List<char> kinds = new List<char>();

			public void Start(char bracket, string name)
			{
				Member(name);
				Text.Append(bracket);
				Open.Add(false);
				kinds.Add(bracket);
				Started = true;
			}

			public void Close(char bracket)
			{
				if (Open.Count == 0) return;
				Text.Append(bracket);
				Open.RemoveAt(Open.Count - 1);
				kinds.RemoveAt(kinds.Count - 1);
			}

			public void Value(string name, string value)
			{
				Member(name);
				Text.Append(value == null ? "null" : XmlEmitter.Quote(value));
				if (!Started) Started = true;
			}
		}
	}

	/// <summary>Names made from a row path for the counter columns of the indexed stream.</summary>
	internal static class KeyBuilder
	{
		/// <summary>The last named step of a path, without its array places when plain is set.</summary>
		public static string X(string path, string separator, bool plain)
		{
			string[] steps = Steps(path, plain);
			return steps.Length == 0 ? "" : steps[steps.Length - 1];
		}

		/// <summary>The named steps of a path joined by the separator: all of them, or the last two.</summary>
		public static string w(string path, string separator, bool plain, bool all)
		{
			string[] steps = Steps(path, plain);
			int from = all || steps.Length < 2 ? 0 : steps.Length - 2;
			return string.Join(separator, steps, from, steps.Length - from);
		}

		private static string[] Steps(string path, bool plain)
		{
			List<string> steps = new List<string>();
			foreach (string step in (path ?? "").Split('/'))
			{
				string name = step;
				if (plain)
				{
					int bracket = name.IndexOf('[');
					if (bracket >= 0) name = name.Substring(0, bracket);
				}
				if (name.Length > 0 && name != StreamBase.L) steps.Add(name);
			}
			return steps.ToArray();
		}
	}

	/// <summary>A finished row of a stream written into an output row: wg clears it, wU takes the values, wX their names by place; wf(int) the value at a place.</summary>
	internal static class RowWriting
	{
		private static readonly System.Runtime.CompilerServices.ConditionalWeakTable<IParameterBag, IList> pending = new System.Runtime.CompilerServices.ConditionalWeakTable<IParameterBag, IList>();

		public static void wg(this IParameterBag row, bool clear)
		{
			if (!clear) return;
			foreach (string name in row.iZ()) row.wK(name);
		}

		public static void wU(this IParameterBag row, IList values)
		{
			pending.Remove(row);
			pending.Add(row, values);
		}

		public static void wX(this IParameterBag row, NameValueTable names)
		{
			IList values;
			if (!pending.TryGetValue(row, out values)) return;
			pending.Remove(row);
			foreach (KeyValuePair<string, object> entry in names)
			{
				object value = values[(int)entry.Value];
				ObjectList list = value as ObjectList;
				if (list == null)
				{
					row.Set(entry.Key, (string)value);
					continue;
				}
				for (int i = 0; i < list.Count; i++) row.mQ(entry.Key, (string)list[i], i);
			}
		}

		/// <summary>Every value of a name (hw), replacing those it held.</summary>
		public static void hw(this IParameterBag row, string name, IList values)
		{
			row.wK(name);
			for (int i = 0; i < values.Count; i++) row.mQ(name, (string)values[i], i);
		}

		/// <summary>The names and values of another set written into this one (wL).</summary>
		public static void wL(this IParameterBag row, IParameterBag other)
		{
			if (ReferenceEquals(row, other)) return;
			foreach (string name in other.iZ())
			{
				row.wK(name);
				for (int i = 0; i < other.GetValueCount(name); i++) row.mQ(name, other.hJ(name, i), i);
			}
		}

		public static string wf(this IParameterBag row, int index)
		{
			string[] names = row.iZ();
			return index >= 0 && index < names.Length ? row.GetValue(names[index]) : null;
		}
	}
}
