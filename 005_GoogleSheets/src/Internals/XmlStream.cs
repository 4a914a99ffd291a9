using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

namespace GoogleSheets {
	/// <summary>
	/// The streaming XML reader behind the XML response writers (XmlDataHandler, CsvDataHandler):
	/// F (or q(char[],int,int)) takes the body as it arrives, xU ends it. Each element start goes
	/// to WriteElement and each end to CloseElement; the value of an element without child
	/// elements to WriteValue. A row is each element at a repeat path (l; with none, b: the root
	/// element); its values go under their mapped column (N, the element map: plain paths such as
	/// /feed/entry/title, indexed names such as /feed/entry/link[1], an attribute as path@name),
	/// or, when no map is loaded, under their own path. Each finished row is put in the context's
	/// output row and pushed, or handed to the listener (g). The first failure is kept in Q and
	/// thrown when the stream ends.
	/// Paths: m the plain path of the current element, r the same with the place of each step
	/// among its same-named siblings when above 0 (/a/b[2]/c), D the plain path of its parent,
	/// aqb the places by depth, aqc its text, X its attributes, aqk its name as written.
	/// </summary>
	internal class IndexedStreamBase {
		protected internal Exception Q;
		protected internal TextBuilder m = new TextBuilder();
		protected internal TextBuilder r = new TextBuilder();
		protected internal string D = "";
		protected internal ElementIndexStack aqb = new ElementIndexStack();
		protected internal TextBuilder aqc = new TextBuilder();
		protected internal XmlAttributeList X = new XmlAttributeList();
		protected internal string aqk = "";
		/// <summary>The rows being built.</summary>
		protected internal XmlRowBuilder j = new XmlRowBuilder();
		/// <summary>The element map (path to column name) and whether one is loaded.</summary>
		protected internal ObjectMap N = new ObjectMap();
		protected internal bool aqd;
		/// <summary>The element map names indexed steps (U), a trailing index (t), and steps whose [0] may be left out (aql), aliased in aqm.</summary>
		protected internal bool U, t, aql;
		protected internal KeyIndexMap<string, string> aqm = new KeyIndexMap<string, string>();
		/// <summary>The repeat paths; b: none given, the root element is the row.</summary>
		protected internal ObjectMap l = new ObjectMap();
		protected internal bool b = true;
		/// <summary>Attributes are read as values (path@name).</summary>
		protected internal bool apy = true;
		/// <summary>Paths keep their namespace prefixes.</summary>
		protected internal bool c = true;
		protected internal IRequestContext h;
		protected internal IWarningListener listener;

		private readonly XmlPushTokenizer tokens = new XmlPushTokenizer();
		private readonly List<int> pathMarks = new List<int>();
		private readonly List<int> nameMarks = new List<int>();
		private readonly List<TextBuilder> texts = new List<TextBuilder>();
		private readonly List<Dictionary<string, int>> siblings = new List<Dictionary<string, int>>();
		private readonly List<bool> hasChildren = new List<bool>();
		private readonly List<string> headers = new List<string>();
		private int rows;

		public IndexedStreamBase(IRequestContext context) {
			h = context;
			siblings.Add(new Dictionary<string, int>());
		}

		/// <summary>A response header.</summary>
		public void q(string header) { headers.Add(header); }

		/// <summary>The listener each row is handed to.</summary>
		public void g(IWarningListener e) { listener = e; }

		/// <summary>The repeat paths (the list form).</summary>
		public void xS(ExpressionList<string> paths) { ResetValueMap(paths); }

		/// <summary>One repeat path.</summary>
		public void L(string path) {
			ExpressionList<string> paths = new ExpressionList<string>();
			paths.Add(path);
			ResetValueMap(paths);
		}

		/// <summary>The element map, when it has entries.</summary>
		public void xr(ObjectMap map) {
			if (map != null && map.A() > 0) LoadValueMap(map);
		}

		/// <summary>Text of the body.</summary>
		public void q(char[] text, int offset, int count) { F(new string(text, offset, count)); }

		public void F(string text) {
			if (Q != null) return;
			tokens.Feed(text);
			Read(false);
		}

		/// <summary>The end of the body: the last rows go out, a kept failure is thrown.</summary>
		public void xU() {
			if (Q == null) Read(true);
			if (Q == null && pathMarks.Count > 0) Q = new ApiException("XML", "The XML response ended before it was complete.");
			if (Q != null) throw Q;
			FlushPending();
		}

		public virtual void ResetValueMap(ExpressionList<string> columns) {
			l = new ObjectMap();
			for (int i = 0; i < columns.GetCount(); i++) l.p(Normalize(columns.ItemAt(i), c), "");
			b = l.A() == 0;
		}

		/// <summary>Loads the element map (path to column name) and the index flags its paths need.</summary>
		public virtual void LoadValueMap(ObjectMap map) {
			N = o(map, c, false);
			aqd = N.A() > 0;
			KeyEnumerator keys = N.F();
			while (keys.HasMoreElements()) {
				string path = (string)keys.NextElement();
				string attribute = "";
				int at = path.IndexOf('@');
				if (at > 0) {
					attribute = path.Substring(at);
					path = path.Substring(0, at);
				}
				if (path.EndsWith("]")) t = true;
				if (path.IndexOf('[') > 0) {
					U = true;
					if (path.IndexOf("[0]") >= 0) {
						aql = true;
						aqm.R(path.Replace("[0]", "") + attribute, (path.EndsWith("[0]") ? path.Substring(0, path.Length - 3) : path) + attribute);
					}
				}
			}
		}

		/// <summary>Paths whose repeated values the indexed streams gather; the plain stream keeps none.</summary>
		public virtual void IndexPaths(ObjectMap map) { }

		/// <summary>A continuation of an earlier read; the plain stream keeps nothing across reads.</summary>
		public virtual void SetActive(bool value) { }

		/// <summary>The document has ended: an open row is closed and the rows go out.</summary>
		public virtual void FlushPending() {
			if (j.X()) j.s();
			FlushIfPending();
		}

		/// <summary>An element starts: the paths grow by its name and place, a row may begin, its attributes are read.</summary>
		public virtual void WriteElement(string uri, string qName, string localName, bool isEmpty) {
			D = m.ToString();
			if (hasChildren.Count > 0) hasChildren[hasChildren.Count - 1] = true;
			Dictionary<string, int> named = siblings[siblings.Count - 1];
			int place;
			named.TryGetValue(qName, out place);
			named[qName] = place + 1;
			siblings.Add(new Dictionary<string, int>());
			hasChildren.Add(false);
			aqb.Push(place);
			pathMarks.Add(m.K());
			nameMarks.Add(r.K());
			string step = c ? qName : localName;
			m.Append('/').Append(step);
			r.Append('/').Append(step);
			if (place > 0) r.Append('[').Append(place).Append(']');
			texts.Add(aqc = new TextBuilder());
			string path = m.ToString();
			if (!j.X() && (l.ContainsKey(path) || (b && pathMarks.Count == 1))) j.u(path);
			WriteElementAttributes(uri, qName, localName, isEmpty);
		}

		/// <summary>The attributes of the element now started, each a value at path@name.</summary>
		protected internal virtual void WriteElementAttributes(string uri, string qName, string localName, bool isEmpty) {
			if (!apy || !j.X()) return;
			for (int i = 0; i < X.C(); i++) {
				string path = m + "@" + X.of(i);
				string name = r + "@" + X.of(i);
				if (aql && aqm.ContainsKey(name)) name = aqm.m(name);
				string key = N.ContainsKey(name) ? name : N.ContainsKey(path) ? path : null;
				if (key != null) j.q(key, (string)N.O(key), X.oV(i));
				else if (!aqd) j.u(path, X.oV(i));
			}
		}

		/// <summary>An element ends: the value of a leaf goes to WriteValue, a row may end, the paths shrink.</summary>
		public virtual void CloseElement(string uri, string qName, string localName, bool isEmpty) {
			if (!hasChildren[hasChildren.Count - 1]) WriteValue(aqc.ToString());
			if (j.X() && m.ToString().Equals(j.d())) {
				j.s();
				FlushIfPending();
			}
			int last = pathMarks.Count - 1;
			m.t(pathMarks[last]);
			r.t(nameMarks[last]);
			pathMarks.RemoveAt(last);
			nameMarks.RemoveAt(last);
			texts.RemoveAt(last);
			siblings.RemoveAt(siblings.Count - 1);
			hasChildren.RemoveAt(last);
			aqb.Pop();
			aqc = texts.Count > 0 ? texts[texts.Count - 1] : new TextBuilder();
		}

		/// <summary>The value of a leaf element, under its mapped column.</summary>
		protected internal virtual void WriteValue(string value) { UT(value, false); }

		/// <summary>
		/// The value at the current element goes under the column the map gives its indexed name,
		/// its name with its place, or its plain path; gathered into a list when asked, else set.
		/// With no map loaded it goes under its path.
		/// </summary>
		protected internal void UT(string value, bool gather) {
			if (!j.X()) return;
			string path = m.ToString();
			string name = r.ToString();
			if (aql && aqm.ContainsKey(name)) name = aqm.m(name);
			string key = null;
			if (N.ContainsKey(name)) key = name;
			else if (t && N.ContainsKey(name + "[" + aqb.C() + "]")) key = name + "[" + aqb.C() + "]";
			else if (N.ContainsKey(path)) key = path;
			if (key != null) {
				if (gather) j.Add(key, (string)N.O(key), value);
				else j.q(key, (string)N.O(key), value);
			} else if (!aqd) {
				j.u(path, value);
			}
		}

		/// <summary>Writes each finished row into the context's output row and pushes it, or hands it to the listener.</summary>
		protected internal virtual void FlushIfPending() {
			ArrayList values;
			ObjectMap names;
			while (j.Take(out values, out names)) {
				rows++;
				Item row = h.GetOutputItem();
				row.SetIndexed(true);
				row.SetValues(values);
				row.SetNameMap(names);
				if (listener == null) h.PushOutput();
				else listener.xV(h);
			}
		}

		/// <summary>A map with its paths in the stream's form (leading '/', no trailing '/', prefixes kept or dropped); inverted when asked.</summary>
		protected internal static ObjectMap o(ObjectMap map, bool keepPrefixes, bool invert) {
			ObjectMap result = new ObjectMap();
			if (map == null) return result;
			foreach (DictionaryEntry entry in map) {
				if (invert) result.p(entry.Value, Normalize((string)entry.Key, keepPrefixes));
				else result.p(Normalize((string)entry.Key, keepPrefixes), entry.Value);
			}
			return result;
		}

		private static string Normalize(string path, bool keepPrefixes) {
			if (path == null) return "";
			if (path.Length > 0 && path[0] != '/') path = "/" + path;
			if (path.Length > 1 && path.EndsWith("/")) path = path.Substring(0, path.Length - 1);
			if (keepPrefixes) return path;
			string[] steps = path.Split('/');
			for (int i = 0; i < steps.Length; i++) {
				int colon = steps[i].IndexOf(':');
				if (colon >= 0) steps[i] = steps[i].Substring(colon + 1);
			}
			return string.Join("/", steps);
		}

		private void Read(bool final) {
			try {
				XmlToken token;
				while ((token = tokens.Next(final)) != null) {
					switch (token.Kind) {
						case XmlToken.Start: {
							string qName = token.Name;
							int colon = qName.IndexOf(':');
							string localName = colon >= 0 ? qName.Substring(colon + 1) : qName;
							X.Clear();
							foreach (KeyValuePair<string, string> attribute in token.Attributes) {
								if (attribute.Key == "xmlns" || attribute.Key.StartsWith("xmlns:")) continue;
								X.Add(attribute.Key, XmlReaders.Decode(attribute.Value));
							}
							aqk = qName;
							WriteElement("", qName, localName, token.Empty);
							if (Q != null) return;
							if (token.Empty) CloseElement("", qName, localName, true);
							break;
						}
						case XmlToken.End: {
							if (pathMarks.Count == 0) throw new ApiException("XML", "Unexpected end tag in the XML response: " + token.Name);
							string qName = token.Name;
							int colon = qName.IndexOf(':');
							CloseElement("", qName, colon >= 0 ? qName.Substring(colon + 1) : qName, false);
							break;
						}
						case XmlToken.Text:
							if (texts.Count > 0) aqc.Append(XmlReaders.Decode(token.Raw));
							break;
						case XmlToken.CharacterData:
							if (texts.Count > 0) aqc.Append(token.Raw.Substring(9, token.Raw.Length - 12));
							break;
					}
					if (Q != null) return;
				}
			} catch (Exception error) {
				Q = error;
			}
		}
	}

	/// <summary>
	/// The plain XML stream under the names the flattening stream (XmlStreamFlatten) overrides:
	/// an element start goes to OpenFlattenElement, its end to CloseFlattenElement, a value to
	/// SkipValue, the attributes to SkipAttribute, a finished row to FlushFlatten and the end of
	/// the document to CloseFlatten; an element map to RejectElementMap, new repeat paths to
	/// ResetFlatten. Each does what the plain stream does unless overridden.
	/// </summary>
	internal class FlattenStreamBase : IndexedStreamBase {
		public FlattenStreamBase(IRequestContext context) : base(context) { }

		public override void WriteElement(string uri, string qName, string localName, bool isEmpty) { OpenFlattenElement(uri, qName, localName, isEmpty); }
		public virtual void OpenFlattenElement(string uri, string qName, string localName, bool isEmpty) { base.WriteElement(uri, qName, localName, isEmpty); }

		public override void CloseElement(string uri, string qName, string localName, bool isEmpty) { CloseFlattenElement(uri, qName, localName, isEmpty); }
		public virtual void CloseFlattenElement(string uri, string qName, string localName, bool isEmpty) { base.CloseElement(uri, qName, localName, isEmpty); }

		protected internal override void WriteValue(string value) { SkipValue(value); }
		protected internal virtual void SkipValue(string value) { base.WriteValue(value); }

		protected internal override void WriteElementAttributes(string uri, string qName, string localName, bool isEmpty) { SkipAttribute(uri, qName, localName, isEmpty); }
		protected internal virtual void SkipAttribute(string uri, string qName, string localName, bool isEmpty) { base.WriteElementAttributes(uri, qName, localName, isEmpty); }

		protected internal override void FlushIfPending() { FlushFlatten(); }
		protected internal virtual void FlushFlatten() { base.FlushIfPending(); }

		public override void FlushPending() { CloseFlatten(); }
		public virtual void CloseFlatten() { base.FlushPending(); }

		public override void LoadValueMap(ObjectMap map) { RejectElementMap(map); }
		public virtual void RejectElementMap(ObjectMap map) { base.LoadValueMap(map); }

		public override void ResetValueMap(ExpressionList<string> columns) {
			base.ResetValueMap(columns);
			ResetFlatten();
		}
		protected internal virtual void ResetFlatten() { }

		/// <summary>The columns written with their paths (path to column).</summary>
		public virtual KeyIndexMap<string, string> GetIndexedValues() { return j.p(); }

		/// <summary>The paths written flattened (joined or numbered); the plain stream flattens none.</summary>
		public virtual KeyIndexMap<string, string> GetFlattenedValues() { return new KeyIndexMap<string, string>(); }
	}

	/// <summary>The places of the open elements among their same-named siblings: p by depth, E the depth, C the innermost.</summary>
	internal sealed class ElementIndexStack {
		private readonly List<int> places = new List<int>();
		public void Push(int place) { places.Add(place); }
		public void Pop() { places.RemoveAt(places.Count - 1); }
		public int p(int depth) { return depth >= 0 && depth < places.Count ? places[depth] : 0; }
		public int E() { return places.Count; }
		public int C() { return places.Count == 0 ? 0 : places[places.Count - 1]; }
	}

	/// <summary>The attributes of the element now read: count (C), name (of), value (oV).</summary>
	internal sealed class XmlAttributeList {
		private readonly List<KeyValuePair<string, string>> items = new List<KeyValuePair<string, string>>();
		public void Clear() { items.Clear(); }
		public void Add(string name, string value) { items.Add(new KeyValuePair<string, string>(name, value)); }
		public int C() { return items.Count; }
		public string of(int index) { return items[index].Key; }
		public string oV(int index) { return items[index].Value; }
	}

	/// <summary>
	/// The rows an XML stream builds: u(path) opens a row at a path (d gives it, X tells one is
	/// open), q(path, column, value) sets a column, Add gathers a list under it, u(path, value) sets
	/// a column named by its path, s(path) drops what a path set; q() tells the open row has values,
	/// s() ends it (queued when it has values) and Take gives the queued rows. With d(true) the path
	/// of each column is kept (p).
	/// </summary>
	internal sealed class XmlRowBuilder {
		private readonly Queue<KeyValuePair<ArrayList, ObjectMap>> done = new Queue<KeyValuePair<ArrayList, ObjectMap>>();
		private List<string> columns = new List<string>();
		private Dictionary<string, object> values = new Dictionary<string, object>();
		private readonly Dictionary<string, string> columnOfPath = new Dictionary<string, string>();
		private readonly KeyIndexMap<string, string> paths = new KeyIndexMap<string, string>();
		private string path = "";
		private bool open, keepPaths;

		public void d(bool e) { keepPaths = e; }
		public KeyIndexMap<string, string> p() { return paths; }
		public bool X() { return open; }
		public string d() { return path; }
		public bool q() { return open && columns.Count > 0; }

		public void u(string rowPath) {
			if (open) return;
			open = true;
			path = rowPath;
			columns = new List<string>();
			values = new Dictionary<string, object>();
			columnOfPath.Clear();
		}

		public void s() {
			if (!open) return;
			open = false;
			if (columns.Count == 0) return;
			ArrayList row = new ArrayList();
			ObjectMap names = new ObjectMap();
			foreach (string column in columns) {
				names.p(column, row.Count);
				row.Add(values[column]);
			}
			done.Enqueue(new KeyValuePair<ArrayList, ObjectMap>(row, names));
		}

		public void q(string e, string column, string value) { Set(e, column, value, false); }
		public void Add(string e, string column, string value) { Set(e, column, value, true); }
		public void u(string e, string value) { Set(e, e, value, true); }

		public void s(string e) {
			string column;
			if (!columnOfPath.TryGetValue(e, out column)) return;
			columns.Remove(column);
			values.Remove(column);
		}

		private void Set(string e, string column, string value, bool gather) {
			if (!open || column == null) return;
			if (keepPaths) paths.R(e, column);
			columnOfPath[e] = column;
			object at;
			if (!values.TryGetValue(column, out at)) {
				columns.Add(column);
				values[column] = value;
				return;
			}
			if (!gather) {
				values[column] = value;
				return;
			}
			ObjectList list = at as ObjectList;
			if (list == null) {
				list = new ObjectList();
				list.Add(at);
				values[column] = list;
			}
			list.Add(value);
		}

		public bool Take(out ArrayList row, out ObjectMap names) {
			row = null;
			names = null;
			if (done.Count == 0) return false;
			KeyValuePair<ArrayList, ObjectMap> next = done.Dequeue();
			row = next.Key;
			names = next.Value;
			return true;
		}
	}
}
