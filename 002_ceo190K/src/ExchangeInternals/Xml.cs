using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Xml;

namespace ceo190K {
	/// <summary>
	/// Turns an XML response into items. SetMappings names the repeated element (an absolute path of local
	/// names, namespaces ignored) and the mappings of absolute paths ("/A/B/C", "/A/B@attr") to
	/// attribute names; with no mappings and flatten set, every element below the row becomes an
	/// attribute named "prefix:child_grandchild" in lower case (attributes as "...@name"). SetXmlMappings adds mappings whose
	/// value is the element's XML, SetMimeMappings mappings whose value is base64 MIME text. Parse parses, Items returns
	/// the items, Publish publishes them to the context. Mapped fields that the response lacks are left
	/// out of the item.
	/// </summary>
	internal class XmlItemReader {
		private readonly OperationContext context;
		private string prefix = "";
		private string contentType = "";
		private OrderedNameMap mappings;
		private OrderedNameMap aggregateMappings = new OrderedNameMap();
		private OrderedNameMap mimeMappings = new OrderedNameMap();
		private string rowPath = "";
		private string repeatPath = null;
		private bool flatten;
		private bool trim;
		private bool allOccurrences;
		private SimpleList<OperationItem> rows = new SimpleList<OperationItem>();

		public XmlItemReader(OperationContext context) {
			this.context = context;
		}

		/// <summary>Sets the prefix put before attribute names that hold none.</summary>
		public void SetPrefix(string value) { prefix = value ?? ""; }
		/// <summary>The content type of the response.</summary>
		public void SetContentType(string value) { contentType = value ?? ""; }
		/// <summary>When set, element text is read without its surrounding white space.</summary>
		public void SetTrim(bool value) { trim = value; }
		/// <summary>When set, a repeated element gives name#1..name#n besides its first value.</summary>
		public void SetAllOccurrences(bool value) { allOccurrences = value; }
		public void SetXmlMappings(OrderedNameMap value) { aggregateMappings = value ?? new OrderedNameMap(); }
		public void SetMimeMappings(OrderedNameMap value) { mimeMappings = value ?? new OrderedNameMap(); }
		/// <summary>Makes the elements at this path the rows, below the element given to SetMappings.</summary>
		public void SetRepeatPath(string path) { repeatPath = path; }

		public void SetMappings(OrderedNameMap fieldMappings, string path, bool flattenAll) {
			mappings = fieldMappings;
			rowPath = path ?? "";
			flatten = flattenAll;
		}

		public SimpleList<OperationItem> Items() {
			return rows;
		}

		/// <summary>Parses a response into items, one for each row element.</summary>
		public void Parse(string xml) {
			rows = new SimpleList<OperationItem>();
			XmlDocument document = new XmlDocument();
			document.LoadXml(xml);
			string path = AL.IsNullOrEmpty(repeatPath) ? rowPath : repeatPath;
			foreach (XmlElement row in Select(document, path)) {
				OperationItem item = new OperationItem();
				if (mappings != null) {
					Map(document, row, mappings, item, 0);
				}
				Map(document, row, aggregateMappings, item, 1);
				Map(document, row, mimeMappings, item, 2);
				if (flatten) {
					Flatten(row, "", item);
				}
				rows.Add(item);
			}
		}

		/// <summary>Publishes each item to the context.</summary>
		public void Publish() {
			foreach (OperationItem row in rows) {
				foreach (string name in row.Names()) {
					context.SetOutput(name, row.GetAttribute(name));
				}
				context.Publish();
			}
		}

		private string Name(string name) {
			if (AL.IsNullOrEmpty(prefix) || name.IndexOf(':') >= 0) {
				return name;
			}
			return prefix + ":" + name;
		}

		private void Map(XmlDocument document, XmlElement row, OrderedNameMap fields, OperationItem item, int kind) {
			foreach (DictionaryEntry entry in fields) {
				string path = (string)entry.Key;
				string name = Name(Convert.ToString(entry.Value, CultureInfo.InvariantCulture));
				List<string> values = new List<string>();
				foreach (XmlNode node in Resolve(document, row, path)) {
					if (kind == 1) {
						values.Add(node.OuterXml);
					}
					else if (kind == 2) {
						values.Add(Encoding.UTF8.GetString(AL.FromBase64(node.InnerText.Trim())));
					}
					else {
						string text = node is XmlAttribute ? node.Value : node.InnerText;
						values.Add(trim ? text.Trim() : text);
					}
				}
				Set(item, name, values);
			}
		}

		private void Set(OperationItem item, string name, List<string> values) {
			if (values.Count == 0) {
				return;
			}
			item.ReplaceAttribute(name, values[0]);
			if (allOccurrences && values.Count > 1) {
				for (int i = 0; i < values.Count; i++) {
					item.ReplaceAttribute(name + "#" + (i + 1), values[i]);
				}
			}
		}

		/// <summary>Each element below the row becomes an attribute, nested names joined by '_'.</summary>
		private void Flatten(XmlElement element, string path, OperationItem item) {
			Dictionary<string, int> seen = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
			foreach (XmlNode child in element.ChildNodes) {
				XmlElement childElement = child as XmlElement;
				if (childElement == null) {
					continue;
				}
				string local = childElement.LocalName.ToLowerInvariant();
				string childPath = path.Length == 0 ? local : path + "_" + local;
				string name = Name(childPath);
				int count;
				seen.TryGetValue(childPath, out count);
				seen[childPath] = ++count;
				foreach (XmlAttribute attribute in childElement.Attributes) {
					if (attribute.Prefix != "xmlns" && attribute.LocalName != "xmlns") {
						item.ReplaceAttribute(name + "@" + attribute.LocalName.ToLowerInvariant(), attribute.Value);
					}
				}
				bool leaf = true;
				foreach (XmlNode grandChild in childElement.ChildNodes) {
					if (grandChild is XmlElement) {
						leaf = false;
					}
				}
				if (leaf) {
					if (count == 1) {
						item.ReplaceAttribute(name, childElement.InnerText);
					}
					else if (allOccurrences) {
						if (count == 2) {
							item.ReplaceAttribute(name + "#1", item.GetAttribute(name));
						}
						item.ReplaceAttribute(name + "#" + count, childElement.InnerText);
					}
				}
				else if (count == 1) {
					Flatten(childElement, childPath, item);
				}
			}
		}

		private static string[] Steps(string path) {
			return path.Trim('/').Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
		}

		/// <summary>The elements at an absolute path of local names.</summary>
		private static List<XmlElement> Select(XmlDocument document, string path) {
			List<XmlElement> found = new List<XmlElement>();
			string[] steps = Steps(path);
			if (steps.Length == 0 || document.DocumentElement == null) {
				return found;
			}
			if (!Matches(document.DocumentElement, steps[0])) {
				return found;
			}
			found.Add(document.DocumentElement);
			for (int i = 1; i < steps.Length; i++) {
				List<XmlElement> next = new List<XmlElement>();
				foreach (XmlElement parent in found) {
					next.AddRange(Children(parent, steps[i]));
				}
				found = next;
			}
			return found;
		}

		private static bool Matches(XmlElement element, string step) {
			return string.Equals(element.LocalName, step, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>Child elements named by a step: "Name", "Name[2]" (0-based position) or "*".</summary>
		private static List<XmlElement> Children(XmlElement parent, string step) {
			int position = -1;
			int open = step.IndexOf('[');
			if (open > 0 && step.EndsWith("]")) {
				position = AL.ParseInt(step.Substring(open + 1, step.Length - open - 2), -1);
				step = step.Substring(0, open);
			}
			List<XmlElement> found = new List<XmlElement>();
			foreach (XmlNode node in parent.ChildNodes) {
				XmlElement child = node as XmlElement;
				if (child != null && (step == "*" || Matches(child, step))) {
					found.Add(child);
				}
			}
			if (position >= 0) {
				return position < found.Count ? new List<XmlElement> { found[position] } : new List<XmlElement>();
			}
			return found;
		}

		/// <summary>
		/// The nodes a mapping path names for one row: paths below the row (or below the ancestor of
		/// the row that SetMappings named) are read from there, other paths from the document root.
		/// </summary>
		private List<XmlNode> Resolve(XmlDocument document, XmlElement row, string path) {
			string attribute = null;
			int at = path.LastIndexOf('@');
			if (at >= 0 && path.IndexOf('/', at) < 0) {
				attribute = path.Substring(at + 1);
				path = path.Substring(0, at);
			}
			List<XmlElement> elements = null;
			string[] steps = Steps(path);
			string[] currentRowSteps = Steps(AL.IsNullOrEmpty(repeatPath) ? rowPath : repeatPath);
			XmlElement start = row;
			string[] baseSteps = currentRowSteps;
			if (!StartsWith(steps, baseSteps) && !AL.IsNullOrEmpty(repeatPath) && StartsWith(steps, Steps(rowPath))) {
				baseSteps = Steps(rowPath);
				start = row;
				for (int i = currentRowSteps.Length; i > baseSteps.Length && start != null; i--) {
					start = start.ParentNode as XmlElement;
				}
			}
			if (start != null && StartsWith(steps, baseSteps)) {
				elements = new List<XmlElement> { start };
				for (int i = baseSteps.Length; i < steps.Length; i++) {
					List<XmlElement> next = new List<XmlElement>();
					foreach (XmlElement parent in elements) {
						next.AddRange(Children(parent, steps[i]));
					}
					elements = next;
				}
			}
			else {
				elements = Select(document, path);
			}
			List<XmlNode> nodes = new List<XmlNode>();
			foreach (XmlElement element in elements) {
				if (attribute == null) {
					nodes.Add(element);
				}
				else {
					foreach (XmlAttribute a in element.Attributes) {
						if (string.Equals(a.LocalName, attribute, StringComparison.OrdinalIgnoreCase)) {
							nodes.Add(a);
						}
					}
				}
			}
			return nodes;
		}

		private static bool StartsWith(string[] steps, string[] head) {
			if (head.Length > steps.Length) {
				return false;
			}
			for (int i = 0; i < head.Length; i++) {
				if (!string.Equals(steps[i], head[i], StringComparison.OrdinalIgnoreCase)) {
					return false;
				}
			}
			return true;
		}
	}

	/// <summary>
	/// Builds an XML fragment from paths: Set("t:A/t:B", value) writes value into nested elements,
	/// "t:A/t:B[1]" addresses the second element of that name, "t:A/t:B@Key" an attribute.
	/// With WriteDeclaration(true) the fragment starts with an XML declaration.
	/// </summary>
	internal class XmlPathBuilder {
		private sealed class Node {
			public string Name;
			public string Text;
			public readonly List<KeyValuePair<string, string>> Attributes = new List<KeyValuePair<string, string>>();
			public readonly List<Node> Children = new List<Node>();
		}

		private readonly Node root = new Node();
		private bool declaration;

		public void WriteDeclaration(bool value) { declaration = value; }

		public void Set(string path, string value) {
			string attribute = null;
			int at = path.LastIndexOf('@');
			if (at >= 0 && path.IndexOf('/', at) < 0) {
				attribute = path.Substring(at + 1);
				path = path.Substring(0, at);
			}
			Node current = root;
			foreach (string step in path.Trim('/').Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries)) {
				string name = step;
				int position = 0;
				int open = step.IndexOf('[');
				if (open > 0 && step.EndsWith("]")) {
					position = AL.ParseInt(step.Substring(open + 1, step.Length - open - 2), 0);
					name = step.Substring(0, open);
				}
				List<Node> same = current.Children.FindAll(n => n.Name == name);
				while (same.Count <= position) {
					Node created = new Node { Name = name };
					current.Children.Add(created);
					same.Add(created);
				}
				current = same[position];
			}
			if (attribute != null) {
				current.Attributes.Add(new KeyValuePair<string, string>(attribute, value ?? ""));
			}
			else {
				current.Text = value ?? "";
			}
		}

		private static void Write(Node node, StringBuilder output) {
			output.Append('<').Append(node.Name);
			foreach (KeyValuePair<string, string> attribute in node.Attributes) {
				output.Append(' ').Append(attribute.Key).Append("=\"").Append(SecurityElementEscape(attribute.Value)).Append('"');
			}
			output.Append('>');
			if (node.Text != null) {
				output.Append(SecurityElementEscape(node.Text));
			}
			foreach (Node child in node.Children) {
				Write(child, output);
			}
			output.Append("</").Append(node.Name).Append('>');
		}

		private static string SecurityElementEscape(string value) {
			return System.Security.SecurityElement.Escape(value);
		}

		public override string ToString() {
			StringBuilder output = new StringBuilder();
			if (declaration) {
				output.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
			}
			foreach (Node child in root.Children) {
				Write(child, output);
			}
			return output.ToString();
		}
	}
}
