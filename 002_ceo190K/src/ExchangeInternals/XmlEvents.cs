using System;
using System.Collections.Generic;
using System.Net;
using System.Text;

namespace ceo190K {
	/// <summary>
	/// The events of the XML reader (XmlEventReader): StartElement starts an element (namespace, prefix, qualified name,
	/// whether it is empty), EndElement ends it, Text gives a text run (entities decoded).
	/// </summary>
	internal interface IXmlEventHandler {
		void StartElement(string uri, string prefix, string qualifiedName, bool isEmpty);
		void EndElement(string uri, string prefix, string qualifiedName, bool isEmpty);
		void Text(string text);
	}

	/// <summary>
	/// An XML reader that takes its text in chunks (Feed) and reports each complete tag and text run to
	/// its handler (SetHandler); while a start tag is reported its attributes are read with AttributeCount,
	/// AttributeName and AttributeValue (by place) and Attribute (by name). LoadDocument reads a whole document,
	/// HasPath asks whether a path (/a/b) is in it, Select selects a path and SelectedText gives the selected element's text.
	/// </summary>
	internal class XmlEventReader {
		private IXmlEventHandler handler;
		private readonly StringBuilder pending = new StringBuilder();
		private readonly List<KeyValuePair<string, string>> attributes = new List<KeyValuePair<string, string>>();
		private readonly List<string> open = new List<string>();
		private readonly Dictionary<string, string> namespaces = new Dictionary<string, string>();
		private Dictionary<string, string> document = null;
		private Dictionary<string, List<string>> children = null;
		private string selected = "";
		private string selectedPath = "";

		public void SetHandler(IXmlEventHandler target) { handler = target; }
		/// <summary>Whether to validate, whether to keep whitespace: the reader does neither.</summary>
		public void SetValidate(bool validate) { }
		public void SetKeepWhitespace(bool keepWhitespace) { }
		/// <summary>A "Name=Value" setting (Charset, CacheContent): the text comes decoded, so they change nothing here.</summary>
		public void SetConfig(string setting) { }
		public void Reset() {
			pending.Length = 0;
			open.Clear();
			attributes.Clear();
		}

		public int AttributeCount() { return attributes.Count; }
		public string AttributeName(int index) { return attributes[index].Key; }
		public string AttributeValue(int index) { return attributes[index].Value; }
		public string Attribute(string name) {
			foreach (KeyValuePair<string, string> attribute in attributes) {
				if (attribute.Key == name) {
					return attribute.Value;
				}
			}
			foreach (KeyValuePair<string, string> attribute in attributes) {
				int colon = attribute.Key.IndexOf(':');
				if (colon > 0 && attribute.Key.Substring(colon + 1) == name) {
					return attribute.Value;
				}
			}
			return null;
		}

		/// <summary>Takes a chunk and reports what is complete.</summary>
		public void Feed(char[] buffer, int offset, int count) {
			pending.Append(buffer, offset, count);
			Read();
		}

		/// <summary>Reads a whole document into its paths and texts (for HasPath, Select and SelectedText).</summary>
		public void LoadDocument(string text) {
			Dictionary<string, string> texts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			children = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
			IXmlEventHandler keep = handler;
			Collector collector = new Collector(texts, children);
			handler = collector;
			Reset();
			pending.Append(text ?? "");
			Read();
			handler = keep;
			document = texts;
		}
		public bool HasPath(string path) { return document != null && document.ContainsKey(path); }
		public void Select(string path) {
			string text;
			selectedPath = path == "/" ? "" : path;
			selected = document != null && document.TryGetValue(path, out text) ? text : "";
		}
		public string SelectedText() { return selected; }
		/// <summary>The count, names and texts of the selected element's children.</summary>
		public int ChildCount() {
			List<string> names;
			return children != null && children.TryGetValue(selectedPath, out names) ? names.Count : 0;
		}
		public string ChildName(int index) { return children[selectedPath][index]; }
		public string ChildText(int index) {
			string text;
			return document.TryGetValue(selectedPath + "/" + ChildName(index), out text) ? text : "";
		}

		private sealed class Collector : IXmlEventHandler {
			private readonly Dictionary<string, string> texts;
			private readonly Dictionary<string, List<string>> children;
			private string path = "";
			public Collector(Dictionary<string, string> texts, Dictionary<string, List<string>> children) { this.texts = texts; this.children = children; }
			public void StartElement(string uri, string prefix, string qualifiedName, bool isEmpty) {
				int colon = qualifiedName.IndexOf(':');
				string name = colon >= 0 ? qualifiedName.Substring(colon + 1) : qualifiedName;
				List<string> names;
				if (!children.TryGetValue(path, out names)) {
					children[path] = names = new List<string>();
				}
				names.Add(name);
				path += "/" + name;
				if (!texts.ContainsKey(path)) {
					texts[path] = "";
				}
			}
			public void EndElement(string uri, string prefix, string qualifiedName, bool isEmpty) {
				path = path.Substring(0, path.LastIndexOf('/'));
			}
			public void Text(string text) {
				if (path.Length > 0) {
					texts[path] = texts[path] + text;
				}
			}
		}

		private void Read() {
			string text = pending.ToString();
			int i = 0;
			while (i < text.Length) {
				if (text[i] != '<') {
					int next = text.IndexOf('<', i);
					if (next < 0) {
						break;
					}
					string run = text.Substring(i, next - i);
					if (open.Count > 0 && run.Length > 0) {
						handler.Text(WebUtility.HtmlDecode(run));
					}
					i = next;
					continue;
				}
				if (string.CompareOrdinal(text, i, "<!--", 0, 4) == 0) {
					int close = text.IndexOf("-->", i, StringComparison.Ordinal);
					if (close < 0) break;
					i = close + 3;
					continue;
				}
				if (string.CompareOrdinal(text, i, "<![CDATA[", 0, 9) == 0) {
					int close = text.IndexOf("]]>", i, StringComparison.Ordinal);
					if (close < 0) break;
					handler.Text(text.Substring(i + 9, close - i - 9));
					i = close + 3;
					continue;
				}
				int end = TagEnd(text, i);
				if (end < 0) {
					break;
				}
				string tag = text.Substring(i + 1, end - i - 1);
				i = end + 1;
				if (tag.StartsWith("?") || tag.StartsWith("!")) {
					continue;
				}
				if (tag.StartsWith("/")) {
					string name = tag.Substring(1).Trim();
					if (open.Count > 0) {
						open.RemoveAt(open.Count - 1);
					}
					handler.EndElement(Uri(name), Prefix(name), name, false);
					continue;
				}
				bool empty = tag.EndsWith("/");
				if (empty) {
					tag = tag.Substring(0, tag.Length - 1);
				}
				string element = Attributes(tag);
				handler.StartElement(Uri(element), Prefix(element), element, empty);
				if (empty) {
					handler.EndElement(Uri(element), Prefix(element), element, true);
				} else {
					open.Add(element);
				}
			}
			pending.Remove(0, i);
		}

		private static int TagEnd(string text, int start) {
			char quote = '\0';
			for (int i = start + 1; i < text.Length; i++) {
				char c = text[i];
				if (quote != '\0') {
					if (c == quote) quote = '\0';
				} else if (c == '"' || c == '\'') {
					quote = c;
				} else if (c == '>') {
					return i;
				}
			}
			return -1;
		}

		/// <summary>Reads the attributes of a start tag (and the namespaces it declares); returns the element name.</summary>
		private string Attributes(string tag) {
			attributes.Clear();
			int i = 0;
			while (i < tag.Length && !char.IsWhiteSpace(tag[i])) i++;
			string name = tag.Substring(0, i);
			while (i < tag.Length) {
				while (i < tag.Length && char.IsWhiteSpace(tag[i])) i++;
				int eq = tag.IndexOf('=', i);
				if (eq < 0) break;
				string key = tag.Substring(i, eq - i).Trim();
				int q1 = eq + 1;
				while (q1 < tag.Length && char.IsWhiteSpace(tag[q1])) q1++;
				if (q1 >= tag.Length) break;
				char quote = tag[q1];
				int q2 = tag.IndexOf(quote, q1 + 1);
				if (q2 < 0) break;
				string value = WebUtility.HtmlDecode(tag.Substring(q1 + 1, q2 - q1 - 1));
				attributes.Add(new KeyValuePair<string, string>(key, value));
				if (key == "xmlns") namespaces[""] = value;
				else if (key.StartsWith("xmlns:")) namespaces[key.Substring(6)] = value;
				i = q2 + 1;
			}
			return name;
		}

		private static string Prefix(string name) {
			int colon = name.IndexOf(':');
			return colon > 0 ? name.Substring(0, colon) : "";
		}

		private string Uri(string name) {
			string uri;
			return namespaces.TryGetValue(Prefix(name), out uri) ? uri : "";
		}
	}
}
