using System;
using System.Collections.Generic;
using System.Text;

namespace FacebookConnector
{
	/// <summary>XML text of a fragment being written: start tags stay open for attributes until content follows.</summary>
	internal sealed class XmlFragment
	{
		private readonly StringBuilder text = new StringBuilder();
		private readonly List<string> open = new List<string>();
		private bool tagOpen;
		private bool started;
		private readonly bool rawText;

		public XmlFragment(bool rawText) { this.rawText = rawText; }

		public int Depth { get { return open.Count; } }
		public bool Complete { get { return started && open.Count == 0; } }

		public void Start(string name)
		{
			CloseTag();
			text.Append('<').Append(name);
			open.Add(name);
			tagOpen = true;
			started = true;
		}

		public void Attribute(string name, string value)
		{
			if (!tagOpen) return;
			text.Append(' ').Append(name).Append("=\"").Append(Escape(value, true)).Append('"');
		}

		public void Text(string value)
		{
			if (string.IsNullOrEmpty(value) || open.Count == 0) return;
			CloseTag();
			text.Append(rawText ? value : Escape(value, false));
		}

		public void End()
		{
			if (open.Count == 0) return;
			string name = open[open.Count - 1];
			open.RemoveAt(open.Count - 1);
			if (tagOpen)
			{
				text.Append("/>");
				tagOpen = false;
			}
			else
			{
				text.Append("</").Append(name).Append('>');
			}
		}

		private void CloseTag()
		{
			if (!tagOpen) return;
			text.Append('>');
			tagOpen = false;
		}

		private static string Escape(string value, bool attribute)
		{
			if (value == null) return "";
			string escaped = value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;");
			return attribute ? escaped.Replace("\"", "&quot;") : escaped;
		}

		public override string ToString() { return text.ToString(); }
	}

	/// <summary>
	/// The element the key path writer follows below a mapped path (the cursor): M starts an element,
	/// u gives it an attribute, I its text, V ends the innermost one; F is the mapped path, ToString
	/// the XML written; r and l end it. With rawText the text is written as read, else escaped.
	/// </summary>
	internal sealed class PathCursor
	{
		private readonly string path;
		private readonly XmlFragment fragment;

		public PathCursor(string path, bool rawText)
		{
			this.path = path;
			fragment = new XmlFragment(rawText);
		}

		public string F() { return path; }
		public void M(string name) { fragment.Start(name); }
		public void u(string name, string value) { fragment.Attribute(name, value); }
		public void I(string text) { fragment.Text(text); }
		public void V() { fragment.End(); }

		/// <summary>Ends every element still open.</summary>
		public void r() { while (fragment.Depth > 0) fragment.End(); }

		/// <summary>Ends the cursor as it stands.</summary>
		public void l() { r(); }

		public override string ToString() { return fragment.ToString(); }
	}

	internal partial class XmlReaderBase
	{
		/// <summary>
		/// Besides the element names and their repeat counts (XmlReaderBase.cs): the key paths the key path
		/// writer follows. x(path) pushes a key path, whose element is written as XML from then on:
		/// C starts a child element in every open key path, x(name, value) gives it an attribute, y
		/// writes text, E ends an element; u(name, i) starts the element of the key path at i and
		/// x(name, value, i) gives it an attribute. b: none is open, j: a path is open, O counts
		/// them; F: the newest one's element has ended, M its path, S its XML, V drops it.
		/// </summary>
		public sealed partial class PathStack
		{
			private readonly List<KeyValuePair<string, XmlFragment>> keyPaths = new List<KeyValuePair<string, XmlFragment>>();

			public bool b() { return keyPaths.Count == 0; }
			public int O() { return keyPaths.Count; }

			public bool j(string path)
			{
				foreach (KeyValuePair<string, XmlFragment> keyPath in keyPaths) if (keyPath.Key == path) return true;
				return false;
			}

			public void x(string path) { keyPaths.Add(new KeyValuePair<string, XmlFragment>(path, new XmlFragment(false))); }

			public void x(string name, string value) { foreach (KeyValuePair<string, XmlFragment> keyPath in keyPaths) keyPath.Value.Attribute(name, value); }

			public void x(string name, string value, int index) { keyPaths[index].Value.Attribute(name, value); }

			public void u(string name, int index) { keyPaths[index].Value.Start(name); }

			public void C(string name) { foreach (KeyValuePair<string, XmlFragment> keyPath in keyPaths) keyPath.Value.Start(name); }

			public void y(string text) { foreach (KeyValuePair<string, XmlFragment> keyPath in keyPaths) keyPath.Value.Text(text); }

			public void E() { foreach (KeyValuePair<string, XmlFragment> keyPath in keyPaths) keyPath.Value.End(); }

			public bool F() { return keyPaths.Count > 0 && keyPaths[keyPaths.Count - 1].Value.Complete; }

			public string M() { return keyPaths[keyPaths.Count - 1].Key; }

			public string S() { return keyPaths[keyPaths.Count - 1].Value.ToString(); }

			public void V() { keyPaths.RemoveAt(keyPaths.Count - 1); }
		}
	}

	/// <summary>
	/// An element below a record of the flattening writer: its path (W), name (A), text (I, and u
	/// every text it was given), attributes (E: any, G names, M values) and child elements (T: any,
	/// q them).
	/// </summary>
	internal sealed class NodeInfo
	{
		private readonly string path, name;
		private readonly ItemList<string> texts = new ItemList<string>();
		private readonly ItemList<string> attributeNames = new ItemList<string>();
		private readonly ItemList<string> attributeValues = new ItemList<string>();
		private readonly ValueList<NodeInfo> children = new ValueList<NodeInfo>();

		public NodeInfo(string path, string name)
		{
			this.path = path;
			this.name = name;
		}

		public string W() { return path; }
		public string A() { return name; }
		public string I() { return texts.Count == 0 ? "" : string.Concat(texts); }
		public ItemList<string> u() { return texts; }
		public bool E() { return attributeNames.Count > 0; }
		public ItemList<string> G() { return attributeNames; }
		public ItemList<string> M() { return attributeValues; }
		public bool T() { return children.Count > 0; }
		public ValueList<NodeInfo> q() { return children; }

		internal void AddText(string text) { texts.Add(text); }
		internal void AddAttribute(string attributeName, string value) { attributeNames.Add(attributeName); attributeValues.Add(value); }
		internal void AddChild(NodeInfo child) { children.Add(child); }
	}

	/// <summary>
	/// A record of the flattening writer kept in memory until its page is written: y(path, name)
	/// starts a child record and gives it (F gives the parent back; y() any children, l them, I drops
	/// them, k drops everything); q(path, name) starts an element in it and N(path, text) ends it with
	/// its text; P(name, value) gives the element now open an attribute. r is the record's path, P()
	/// its own element, A and N(i) its top elements, V the kind of each element path: X a single
	/// value, U an element with elements below, n a path that repeats.
	/// </summary>
	internal sealed class ElementNode
	{
		public static readonly int X = 0;
		public static readonly int U = 1;
		public static readonly int n = 2;

		private readonly ElementNode parent;
		private readonly string path;
		private readonly NodeInfo self;
		private readonly ValueList<ElementNode> children = new ValueList<ElementNode>();
		private readonly List<NodeInfo> top = new List<NodeInfo>();
		private readonly List<NodeInfo> open = new List<NodeInfo>();
		private readonly CountingMap<string, int> kinds = new CountingMap<string, int>();
		private readonly Dictionary<NodeInfo, HashSet<string>> seen = new Dictionary<NodeInfo, HashSet<string>>();

		public ElementNode(ElementNode parent, string path, string name)
		{
			this.parent = parent;
			this.path = path;
			self = new NodeInfo(path, name);
		}

		public ElementNode y(string childPath, string name)
		{
			ElementNode child = new ElementNode(this, childPath, name);
			children.Add(child);
			return child;
		}

		public ElementNode F() { return parent; }
		public bool y() { return children.Count > 0; }
		public ValueList<ElementNode> l() { return children; }
		public void I() { children.Clear(); }

		public void k()
		{
			children.Clear();
			top.Clear();
			open.Clear();
			kinds.Clear();
			seen.Clear();
		}

		public string r() { return path; }
		public NodeInfo P() { return self; }
		public int A() { return top.Count; }
		public NodeInfo N(int index) { return top[index]; }
		public CountingMap<string, int> V() { return kinds; }

		public void q(string elementPath, string name)
		{
			NodeInfo element = new NodeInfo(elementPath, name);
			NodeInfo owner = open.Count == 0 ? self : open[open.Count - 1];
			HashSet<string> paths;
			if (!seen.TryGetValue(owner, out paths))
			{
				paths = new HashSet<string>();
				seen[owner] = paths;
			}
			if (!paths.Add(elementPath) || (kinds.ContainsKey(elementPath) && kinds.H(elementPath) == n))
			{
				kinds.k(elementPath, n);
			}
			else if (!kinds.ContainsKey(elementPath))
			{
				kinds.k(elementPath, X);
			}
			if (owner == self)
			{
				top.Add(element);
			}
			else
			{
				owner.AddChild(element);
				if (kinds.H(owner.W()) == X) kinds.k(owner.W(), U);
			}
			open.Add(element);
		}

		public void P(string name, string value)
		{
			(open.Count == 0 ? self : open[open.Count - 1]).AddAttribute(name, value);
		}

		public void N(string elementPath, string text)
		{
			if (open.Count > 0 && open[open.Count - 1].W() == elementPath)
			{
				if (!string.IsNullOrEmpty(text) || !open[open.Count - 1].T()) open[open.Count - 1].AddText(text ?? "");
				open.RemoveAt(open.Count - 1);
			}
			else if (elementPath == path && !string.IsNullOrEmpty(text))
			{
				self.AddText(text);
			}
		}
	}
}
