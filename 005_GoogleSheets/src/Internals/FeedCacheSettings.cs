using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Xml;

namespace GoogleSheets {
	/// <summary>
	/// An XML document walked through a current element (the feed readers: RssDataQuery, the contact
	/// and group operations). A path is absolute ("/feed/entry[2]/title", "/" the root element) or
	/// relative to the current element ("./gd:name", ".."); a step is a name (its prefix, if any,
	/// must name the element's namespace: the document's own prefixes or a CustomNamespace setting),
	/// "*" (or nothing), with an optional 1-based index or [@attr='value']; a prefix no namespace
	/// is known for matches by the local name. The current element gives its name,
	/// text and attributes and those of its child elements, under the readers' names.
	/// </summary>
	internal class FeedCacheSettings {
		private XmlDocument document;
		protected internal XmlElement current;
		private string currentPath = "/";
		private readonly Dictionary<string, string> namespaces = new Dictionary<string, string>();
		/// <summary>Keeps the whole document (always kept).</summary>
		public void oc(bool value) { }

		/// <summary>A setting: CustomNamespace=prefix:uri adds a prefix; HasXPath=path answers whether the path names an element (true/false).</summary>
		public string ow(string setting) {
			int eq = setting == null ? -1 : setting.IndexOf('=');
			if (eq < 0) return "";
			string name = setting.Substring(0, eq).Trim(), value = setting.Substring(eq + 1);
			if (ErrorContext.EqualsIC(name, "HasXPath")) return ErrorContext.fx(Resolve(value) != null);
			if (ErrorContext.EqualsIC(name, "CustomNamespace")) {
				int colon = value.IndexOf(':');
				if (colon > 0) namespaces[value.Substring(0, colon)] = value.Substring(colon + 1);
			}
			return "";
		}

		/// <summary>Reads the document; the current element is the root.</summary>
		public void oT(string text) {
			XmlDocument loaded = new XmlDocument();
			loaded.XmlResolver = null;
			loaded.LoadXml(text);
			Load(loaded);
		}

		/// <summary>Takes a document read elsewhere; the current element is the root.</summary>
		protected internal void Load(XmlDocument loaded) {
			document = loaded;
			current = document.DocumentElement;
			currentPath = "/";
		}

		/// <summary>Whether the path names an element.</summary>
		protected internal bool Exists(string path) { return Resolve(path) != null; }

		/// <summary>Forgets the document and the custom prefixes.</summary>
		public void qb() { document = null; current = null; currentPath = "/"; namespaces.Clear(); }

		/// <summary>Makes the element at the path the current one; throws when there is none.</summary>
		public void ob(string path) {
			XmlElement element = Resolve(path);
			if (element == null) throw new ApiException("XPath", "The XPath '" + path + "' does not name an element.");
			current = element;
			currentPath = PathOf(element);
		}
		public void Select(string path) { ob(path); }

		public string L() { return currentPath; }
		public string GetCurrentPath() { return currentPath; }

		/// <summary>The current element: its local name (v), prefix (n), namespace (s), qualified name (F), text (j) and markup (m).</summary>
		public string v() { return current.LocalName; }
		public string n() { return current.Prefix; }
		public string s() { return current.NamespaceURI; }
		public string F() { return current.Name; }
		public string j() { return current.InnerText; }
		public string GetText() { return current.InnerText; }
		public string m() { return current.OuterXml; }
		public string GetInnerXml() { return current.InnerXml; }

		/// <summary>The child elements of the current element: count (E), local name, prefix, namespace and text by index.</summary>
		public int E() { return Children().Count; }
		public int ChildCount() { return E(); }
		public string oi(int index) { return Children()[index].LocalName; }
		public string GetChildName(int index) { return Children()[index].LocalName; }
		public string oN(int index) { return Children()[index].Prefix; }
		public string ol(int index) { return Children()[index].NamespaceURI; }
		public string oH(int index) { return Children()[index].InnerText; }
		public string GetChildText(int index) { return Children()[index].InnerText; }
		public string oU(int index) { return Children()[index].Name; }
		public string ox(int index) { return Children()[index].OuterXml; }
		/// <summary>How many elements of the current element's name its parent holds.</summary>
		public int q() {
			int count = 0;
			foreach (XmlNode node in current.ParentNode.ChildNodes) if (node is XmlElement && node.Name == current.Name) count++;
			return count;
		}

		/// <summary>The attributes of the current element (namespace declarations left out): count (C), local name (of), prefix (oY), value (oV), and a value by name.</summary>
		public int C() { return Attributes().Count; }
		public int AttributeCount() { return C(); }
		public string of(int index) { return Attributes()[index].LocalName; }
		public string GetAttributeName(int index) { return Attributes()[index].LocalName; }
		public string oY(int index) { return Attributes()[index].Prefix; }
		public string oa(int index) { return Attributes()[index].NamespaceURI; }
		public string oV(int index) { return Attributes()[index].Value; }
		public string GetAttributeValue(int index) { return Attributes()[index].Value; }
		/// <summary>The value of an attribute by name; "" when the element has none of that name.</summary>
		public string GetAttribute(string name) {
			foreach (XmlAttribute attribute in Attributes()) if (attribute.Name == name || attribute.LocalName == name) return attribute.Value;
			return "";
		}

		private List<XmlElement> Children() {
			List<XmlElement> children = new List<XmlElement>();
			foreach (XmlNode node in current.ChildNodes) if (node is XmlElement) children.Add((XmlElement)node);
			return children;
		}

		private List<XmlAttribute> Attributes() {
			List<XmlAttribute> attributes = new List<XmlAttribute>();
			foreach (XmlAttribute attribute in current.Attributes) if (attribute.Prefix != "xmlns" && attribute.Name != "xmlns") attributes.Add(attribute);
			return attributes;
		}

		private XmlElement Resolve(string path) {
			if (document == null || document.DocumentElement == null || path == null) return null;
			path = path.Trim();
			if (path == "/" || path == "//" || path == "") return document.DocumentElement;
			XmlNode node = path.StartsWith("/") ? (XmlNode)document : current;
			foreach (string step in path.Split('/')) {
				if (step.Length == 0 || step == ".") continue;
				if (step == "..") {
					node = node.ParentNode is XmlElement ? node.ParentNode : node;
					continue;
				}
				node = Step(node, step);
				if (node == null) return null;
			}
			return node as XmlElement;
		}

		private XmlElement Step(XmlNode parent, string step) {
			string name = step, predicate = null;
			int open = step.IndexOf('[');
			if (open >= 0 && step.EndsWith("]")) {
				name = step.Substring(0, open);
				predicate = step.Substring(open + 1, step.Length - open - 2).Trim();
			}
			int index = 1;
			string attribute = null, attributeValue = null;
			if (predicate != null) {
				if (predicate.StartsWith("@")) {
					int eq = predicate.IndexOf('=');
					attribute = (eq < 0 ? predicate.Substring(1) : predicate.Substring(1, eq - 1)).Trim();
					if (eq >= 0) attributeValue = predicate.Substring(eq + 1).Trim().Trim('\'', '"');
				} else if (!int.TryParse(predicate, NumberStyles.Integer, CultureInfo.InvariantCulture, out index)) {
					return null;
				}
			}
			if (name.Length == 0) name = "*";
			string prefix = null, local = name;
			int colon = name.IndexOf(':');
			if (colon > 0) { prefix = name.Substring(0, colon); local = name.Substring(colon + 1); }
			int seen = 0;
			foreach (XmlNode node in parent.ChildNodes) {
				XmlElement element = node as XmlElement;
				if (element == null || (local != "*" && element.LocalName != local)) continue;
				if (prefix != null && element.Prefix != prefix && !string.IsNullOrEmpty(NamespaceOf(prefix)) && element.NamespaceURI != NamespaceOf(prefix)) continue;
				if (attribute != null) {
					string value = element.GetAttribute(attribute);
					if (!element.HasAttribute(attribute) || (attributeValue != null && value != attributeValue)) continue;
					return element;
				}
				if (++seen == index) return element;
			}
			return null;
		}

		private string NamespaceOf(string prefix) {
			string uri;
			if (namespaces.TryGetValue(prefix, out uri)) return uri;
			return document.DocumentElement.GetNamespaceOfPrefix(prefix);
		}

		/// <summary>The absolute path of an element, each step with its index among its like-named siblings.</summary>
		private static string PathOf(XmlElement element) {
			StringBuilder path = new StringBuilder();
			for (XmlNode node = element; node is XmlElement; node = node.ParentNode) {
				int index = 1;
				for (XmlNode sibling = node.PreviousSibling; sibling != null; sibling = sibling.PreviousSibling) if (sibling is XmlElement && sibling.Name == node.Name) index++;
				path.Insert(0, "/" + node.Name + "[" + index + "]");
			}
			return path.ToString();
		}
	}
}
