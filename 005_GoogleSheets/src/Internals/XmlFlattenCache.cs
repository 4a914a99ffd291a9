using System.Collections.Generic;
using System.Text;

namespace GoogleSheets {
	/// <summary>
	/// An element and what it holds written back as XML, as the indexed stream gathers a repeated
	/// child into one value: m opens a tag, d gives the open tag an attribute, q adds text, p
	/// closes the innermost tag. y is the path (key) it is gathered under. Without nesting, tags
	/// inside the first one are left out and only their text is kept. B ends it, W throws it away.
	/// </summary>
	internal class OpenElement {
		private readonly string key;
		private readonly bool allowNested;
		private readonly StringBuilder text = new StringBuilder();
		private readonly List<string> open = new List<string>();
		private bool tagPending, started, discarded;

		public OpenElement(string key, bool allowNested) {
			this.key = key;
			this.allowNested = allowNested;
		}

		public string y() { return key; }

		/// <summary>The first tag has been opened and every tag since closed.</summary>
		public bool IsComplete() { return started && open.Count == 0; }

		public void m(string name) {
			if (discarded) return;
			if (started && open.Count == 0) return;
			EndTag();
			if (allowNested || open.Count == 0) {
				text.Append('<').Append(name);
				tagPending = true;
			}
			open.Add(name);
			started = true;
		}

		public void d(string name, string value) {
			if (tagPending) text.Append(' ').Append(name).Append("=\"").Append(Escape(value, true)).Append('"');
		}

		public void q(string value) {
			if (discarded || open.Count == 0 || string.IsNullOrEmpty(value)) return;
			EndTag();
			text.Append(Escape(value, false));
		}

		public void p() {
			if (discarded || open.Count == 0) return;
			string name = open[open.Count - 1];
			open.RemoveAt(open.Count - 1);
			if (!allowNested && open.Count > 0) return;
			if (tagPending) {
				text.Append("/>");
				tagPending = false;
			} else {
				text.Append("</").Append(name).Append('>');
			}
		}

		public void B() {
			while (open.Count > 0) p();
		}

		public void W() {
			discarded = true;
			open.Clear();
			text.Length = 0;
		}

		public override string ToString() { return text.ToString(); }

		private void EndTag() {
			if (!tagPending) return;
			text.Append('>');
			tagPending = false;
		}

		private static string Escape(string value, bool attribute) {
			if (value == null) return "";
			value = value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;");
			return attribute ? value.Replace("\"", "&quot;") : value;
		}
	}

	/// <summary>
	/// The sequences the indexed stream keeps open, each an OpenElement under a path: I opens one,
	/// p gives it an outer tag, s an attribute of that tag; t, q(name, value), q(text) and C open a
	/// tag, add an attribute, add text and close a tag in every open one. g finds one that is
	/// complete, O and m give its path and XML, v removes it. s() tells none is open, d whether one
	/// is open under a path, h how many there are.
	/// </summary>
	internal class PathStack {
		private readonly List<OpenElement> items = new List<OpenElement>();
		private OpenElement found;

		public bool s() { return items.Count == 0; }
		public int h() { return items.Count; }

		public bool d(string path) {
			foreach (OpenElement item in items) if (item.y() == path && !item.IsComplete()) return true;
			return false;
		}

		public void I(string path) { items.Add(new OpenElement(path, true)); }
		public void p(string name, int index) { items[index].m(name); }
		public void s(string name, string value, int index) { items[index].d(name, value); }

		public void t(string name) { foreach (OpenElement item in items) if (!item.IsComplete()) item.m(name); }
		public void q(string name, string value) { foreach (OpenElement item in items) if (!item.IsComplete()) item.d(name, value); }
		public void q(string text) { foreach (OpenElement item in items) if (!item.IsComplete()) item.q(text); }
		public void C() { foreach (OpenElement item in items) if (!item.IsComplete()) item.p(); }

		public bool g() {
			found = null;
			foreach (OpenElement item in items) {
				if (item.IsComplete()) {
					found = item;
					break;
				}
			}
			return found != null;
		}

		public string O() { return found.y(); }
		public string m() { return found.ToString(); }

		public void v() {
			items.Remove(found);
			found = null;
		}
	}

	/// <summary>Text values by place: VJ gives one, d the count.</summary>
	internal class TextList : List<string> {
		public string VJ(int index) { return index >= 0 && index < Count ? this[index] : ""; }
		public int d() { return Count; }
	}

	/// <summary>
	/// An element kept by the flattening stream: F its path, d its name, j its text (v its values),
	/// K whether it holds elements and dF those, R whether it has attributes, I and h their names
	/// and values.
	/// </summary>
	internal interface IElement {
		string F();
		string d();
		string j();
		TextList v();
		bool K();
		GrowableList<IElement> dF();
		bool R();
		TextList I();
		TextList h();
	}

	/// <summary>An element kept in a PathNode.</summary>
	internal sealed class CachedElement : IElement {
		internal readonly string Path;
		internal string Name;
		internal readonly TextList Values = new TextList();
		internal readonly TextList Names = new TextList();
		internal readonly TextList AttributeValues = new TextList();
		internal readonly GrowableList<IElement> Children = new GrowableList<IElement>();
		internal bool Closed;

		public CachedElement(string path, string name) {
			Path = path;
			Name = name;
		}

		public string F() { return Path; }
		public string d() { return Name; }
		public string j() { return Values.VJ(0); }
		public TextList v() { return Values; }
		public bool K() { return Children.Count > 0; }
		public GrowableList<IElement> dF() { return Children; }
		public bool R() { return Names.Count > 0; }
		public TextList I() { return Names; }
		public TextList h() { return AttributeValues; }
	}

	/// <summary>
	/// The cache of the flattening stream: a node is one element at the row root (C its path, R
	/// the element itself) holding the elements read inside it (j, p) and the nodes of the row
	/// elements read inside it (t, m; h adds one, F gives the node above). F(path, name) opens an
	/// element (or renames the one open at that path), n gives the element now open an attribute,
	/// A closes the element at a path with its text. K tells each path's kind: s one value, e an
	/// element holding others, X repeated. v drops the inner nodes, L everything.
	/// </summary>
	internal class PathNode {
		public static readonly int s = 0, e = 1, X = 2;

		private readonly PathNode parent;
		private readonly CachedElement self;
		private readonly GrowableList<IElement> elements = new GrowableList<IElement>();
		private readonly List<CachedElement> open = new List<CachedElement>();
		private readonly GrowableList<PathNode> nodes = new GrowableList<PathNode>();

		public PathNode(bool top) : this(null, "", "") { }

		private PathNode(PathNode parent, string path, string name) {
			this.parent = parent;
			self = new CachedElement(path, name);
		}

		public string C() { return self.Path; }
		public IElement R() { return self; }
		public PathNode F() { return parent; }
		public int j() { return elements.Count; }
		public IElement p(int index) { return elements[index]; }
		public bool m() { return nodes.Count > 0; }
		public GrowableList<PathNode> t() { return nodes; }

		public PathNode h(string path, string name) {
			PathNode node = new PathNode(this, path, name);
			nodes.Add(node);
			return node;
		}

		public void F(string path, string name) {
			if (path == self.Path) {
				self.Name = name;
				return;
			}
			CachedElement last = open.Count > 0 ? open[open.Count - 1] : null;
			if (last != null && last.Path == path) {
				last.Name = name;
				return;
			}
			CachedElement element = new CachedElement(path, name);
			if (last != null) last.Children.Add(element);
			else elements.Add(element);
			open.Add(element);
		}

		public void n(string name, string value) {
			CachedElement element = open.Count > 0 ? open[open.Count - 1] : self;
			element.Names.Add(name);
			element.AttributeValues.Add(value);
		}

		public void A(string path, string text) {
			if (path == self.Path) {
				self.Values.Add(text);
				return;
			}
			for (int i = open.Count - 1; i >= 0; i--) {
				if (open[i].Path != path) continue;
				if (!open[i].K()) open[i].Values.Add(text);
				open[i].Closed = true;
				open.RemoveRange(i, open.Count - i);
				return;
			}
		}

		public KeyIndexMap<string, int> K() {
			KeyIndexMap<string, int> kinds = new KeyIndexMap<string, int>();
			Kinds(elements, kinds);
			return kinds;
		}

		private static void Kinds(GrowableList<IElement> list, KeyIndexMap<string, int> kinds) {
			Dictionary<string, int> counts = new Dictionary<string, int>();
			foreach (IElement element in list) {
				int count;
				counts.TryGetValue(element.F(), out count);
				counts[element.F()] = count + 1;
			}
			foreach (IElement element in list) {
				int kind = counts[element.F()] > 1 ? X : element.K() ? e : s;
				if (!kinds.ContainsKey(element.F()) || kind == X) kinds.R(element.F(), kind);
				if (element.K()) Kinds(element.dF(), kinds);
			}
		}

		public void v() { nodes.Clear(); }

		public void L() {
			nodes.Clear();
			elements.Clear();
			open.Clear();
			self.Values.Clear();
			self.Names.Clear();
			self.AttributeValues.Clear();
		}
	}
}
