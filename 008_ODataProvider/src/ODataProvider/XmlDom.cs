using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

namespace ODataProvider
{
	/// <summary>
	/// One element of the document XmlTextParser builds: its name parts, attributes, namespace
	/// declarations, text, children and the offsets of its tags in the parsed text.
	/// </summary>
	internal sealed class XmlNode
	{
		private XmlNode parent;
		private ElementTag tag;
		private ObjectList2 children = new ObjectList2();

		/// <summary>The attributes of the element.</summary>
		public ObjectList2 l;

		/// <summary>The namespace declarations in scope at the element.</summary>
		public ObjectList2 Q;

		/// <summary>The element's own text.</summary>
		public string eyk = "";

		/// <summary>Offset of the start tag.</summary>
		public int o;

		/// <summary>Offset where the content starts (after the start tag).</summary>
		public int eym;

		/// <summary>Offset where the content ends (the start of the end tag).</summary>
		public int eyn;

		/// <summary>Offset after the end tag.</summary>
		public int eyl;

		public XmlNode(XmlNode parent, ElementTag tag, ObjectList2 attributes, ObjectList2 namespaces, int start, int contentStart)
		{
			this.parent = parent;
			this.tag = tag;
			this.l = attributes ?? new ObjectList2();
			this.Q = namespaces ?? new ObjectList2();
			this.o = start;
			this.eym = contentStart;
			this.eyn = contentStart;
			this.eyl = contentStart;
		}

		/// <summary>The parent element, or null at the root.</summary>
		public XmlNode h() { return this.parent; }

		/// <summary>Adds a child element.</summary>
		public void K(XmlNode child) { this.children.Add(child); }

		/// <summary>Removes a child element.</summary>
		public void i(XmlNode child) { this.children.Remove(child); }

		/// <summary>Removes all child elements.</summary>
		public void G() { this.children.Clear(); }

		/// <summary>The child elements.</summary>
		public ObjectList2 W() { return this.children; }

		/// <summary>The number of child elements.</summary>
		public int u() { return this.children.Count; }

		/// <summary>The local name.</summary>
		public string a() { return this.tag.eyq; }

		/// <summary>The namespace URI.</summary>
		public string Y() { return this.tag.U; }

		/// <summary>The prefix.</summary>
		public string V() { return this.tag.i; }

		/// <summary>The text.</summary>
		public string na() { return this.eyk; }

		/// <summary>Sets the text.</summary>
		public void Z(string text) { this.eyk = text ?? ""; }

		/// <summary>The absolute path of the element, each step with its position among the
		/// parent's children of that name ("/Envelope[1]/Body[1]/...").</summary>
		public string q()
		{
			if (this.parent == null) return "/" + this.a();
			int position = 0;
			foreach (XmlNode sibling in this.parent.children)
			{
				if (sibling.a() == this.a()) position++;
				if (sibling == this) break;
			}
			return this.parent.q() + "/" + this.a() + "[" + position + "]";
		}

		/// <summary>
		/// Resolves the rest of a path from this element. An absolute path's first step names this
		/// (the root) element. Steps: a name (local name, a prefix is ignored), name[n], [n] (the
		/// n-th child), [last()], *, . and ..; null when a step matches nothing.
		/// </summary>
		public XmlNode c(PathSplitter splitter, bool absolute)
		{
			XmlNode node = this;
			bool first = absolute;
			while (splitter.s())
			{
				string step = splitter.Next();
				if (step.Length == 0 || step == ".") { first = false; continue; }
				if (first)
				{
					first = false;
					string name;
					int index;
					ParseStep(step, out name, out index);
					if ((name != null && name != "*" && name != node.a()) || index > 1) return null;
					continue;
				}
				if (step == "..") { node = node.parent; if (node == null) return null; continue; }
				node = node.Child(step);
				if (node == null) return null;
			}
			return node;
		}

		private XmlNode Child(string step)
		{
			string name;
			int index;
			ParseStep(step, out name, out index);
			List<XmlNode> matches = new List<XmlNode>();
			foreach (XmlNode child in this.children)
			{
				if (name == null || name == "*" || name == child.a()) matches.Add(child);
			}
			if (index == -1) index = matches.Count;
			if (index < 1 || index > matches.Count) return null;
			return matches[index - 1];
		}

		private static void ParseStep(string step, out string name, out int index)
		{
			index = 1;
			name = step;
			int open = step.IndexOf('[');
			if (open >= 0 && step.EndsWith("]"))
			{
				string position = step.Substring(open + 1, step.Length - open - 2);
				name = open == 0 ? null : step.Substring(0, open);
				if (position == "last()") index = -1;
				else if (!int.TryParse(position, out index)) index = 0;
			}
			if (name != null)
			{
				int colon = name.IndexOf(':');
				if (colon >= 0) name = name.Substring(colon + 1);
			}
		}
	}

	/// <summary>The parts of an element or attribute name.</summary>
	internal sealed class ElementTag
	{
		/// <summary>The prefix.</summary>
		public string i = "";

		/// <summary>The local name.</summary>
		public string eyq = "";

		/// <summary>The namespace URI.</summary>
		public string U = "";

		/// <summary>The name as written.</summary>
		public string J = "";

		public ElementTag(string localName)
		{
			this.eyq = localName ?? "";
			this.J = this.eyq;
		}

		public ElementTag(string prefix, string localName, string namespaceUri, string qualifiedName)
		{
			this.i = prefix ?? "";
			this.eyq = localName ?? "";
			this.U = namespaceUri ?? "";
			this.J = qualifiedName ?? "";
		}
	}

	/// <summary>A namespace declaration: a prefix bound to a URI.</summary>
	internal sealed class NamespaceEntry
	{
		private string uri;
		private string prefix;

		public NamespaceEntry(string uri, string prefix)
		{
			this.uri = uri ?? "";
			this.prefix = prefix ?? "";
		}

		/// <summary>The URI.</summary>
		public string O() { return this.uri; }

		/// <summary>The prefix.</summary>
		public string W() { return this.prefix; }

		/// <summary>Whether the URI is the given one.</summary>
		public bool j(string uri) { return this.uri == uri; }
	}

	/// <summary>The namespace scopes of the open elements.</summary>
	internal sealed class NamespaceManager
	{
		private List<List<NamespaceEntry>> scopes = new List<List<NamespaceEntry>>();

		public NamespaceManager() { this.s(); }

		/// <summary>Starts over with the built-in declarations (xml, and no default namespace).</summary>
		public void s()
		{
			this.scopes.Clear();
			this.scopes.Add(new List<NamespaceEntry> {
				new NamespaceEntry("http://www.w3.org/XML/1998/namespace", "xml"),
				new NamespaceEntry("", "") });
		}

		/// <summary>Opens a scope for an element.</summary>
		public void X() { this.scopes.Add(new List<NamespaceEntry>()); }

		/// <summary>Declares a namespace in the innermost scope.</summary>
		public void a(NamespaceEntry entry) { this.scopes[this.scopes.Count - 1].Add(entry); }

		/// <summary>The declarations of the innermost scope.</summary>
		public List<NamespaceEntry> r() { return this.scopes.Count > 1 ? this.scopes[this.scopes.Count - 1] : null; }

		/// <summary>Closes the innermost scope.</summary>
		public void b() { if (this.scopes.Count > 1) this.scopes.RemoveAt(this.scopes.Count - 1); }

		/// <summary>The declaration in scope for the prefix, or null.</summary>
		public NamespaceEntry Y(string prefix)
		{
			for (int i = this.scopes.Count - 1; i >= 0; i--)
			{
				List<NamespaceEntry> scope = this.scopes[i];
				for (int j = scope.Count - 1; j >= 0; j--)
				{
					if (scope[j].W() == prefix) return scope[j];
				}
			}
			return null;
		}
	}

	/// <summary>Shares the name strings the parser reads.</summary>
	internal sealed class NameTable
	{
		private Dictionary<string, string> names = new Dictionary<string, string>();

		/// <summary>The text from start up to end, one string per distinct name.</summary>
		public string K(StringBuilder text, int start, int end)
		{
			string name = text.ToString(start, end - start);
			string shared;
			if (this.names.TryGetValue(name, out shared)) return shared;
			this.names[name] = name;
			return name;
		}
	}

	/// <summary>An attribute of an element.</summary>
	internal sealed class AttributeEntry
	{
		private string localName;
		private string namespaceUri;
		private string prefix;
		private string value;

		public AttributeEntry(string localName, string namespaceUri, string prefix, string value)
		{
			this.localName = localName ?? "";
			this.namespaceUri = namespaceUri ?? "";
			this.prefix = prefix ?? "";
			this.value = value ?? "";
		}

		/// <summary>The name.</summary>
		public string X() { return this.localName; }

		/// <summary>The value.</summary>
		public string d() { return this.value; }

		/// <summary>The prefix.</summary>
		public string a() { return this.prefix; }

		/// <summary>The namespace URI.</summary>
		public string b() { return this.namespaceUri; }

		/// <summary>Sets the namespace URI.</summary>
		public void O(string uri) { this.namespaceUri = uri ?? ""; }
	}

	/// <summary>Splits a path at its separator.</summary>
	internal sealed class PathSplitter
	{
		private string[] steps;
		private int next;

		public PathSplitter(string path, string separator)
		{
			this.steps = (path ?? "").Length == 0 ? new string[0] : path.Split(new string[] { separator }, StringSplitOptions.None);
		}

		/// <summary>Whether a step is left.</summary>
		public bool s() { return this.next < this.steps.Length; }

		/// <summary>The next step.</summary>
		public string Next() { return this.steps[this.next++]; }
	}

	/// <summary>A compiled pattern.</summary>
	internal sealed class RegexHelper
	{
		private Regex regex;

		public RegexHelper(string pattern) { this.regex = new Regex(pattern); }

		/// <summary>The text with every match of the pattern replaced.</summary>
		public static string l(string text, string pattern, string replacement) { return Regex.Replace(text ?? "", pattern, replacement); }

		/// <summary>Matches the text.</summary>
		public PatternMatch q(string text) { return new PatternMatch(this.regex.Match(text)); }
	}

	/// <summary>The current match of a pattern; s() moves to the next one.</summary>
	internal sealed class PatternMatch
	{
		private Match match;

		public PatternMatch(Match match) { this.match = match; }

		/// <summary>Whether there is a match.</summary>
		public bool r() { return this.match.Success; }

		/// <summary>The group's text.</summary>
		public string G(int group) { return this.match.Groups[group].Value; }

		/// <summary>Moves to the next match; whether there is one.</summary>
		public bool s()
		{
			this.match = this.match.NextMatch();
			return this.match.Success;
		}
	}
}
