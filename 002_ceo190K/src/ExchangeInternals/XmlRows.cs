using System;
using System.Collections.Generic;

namespace ceo190K {
	/// <summary>
	/// Reads rows out of an XML document (an Atom feed): each element at a repeat path (cM) is a row;
	/// a value whose path the map (cg) names goes to that column ("path@attribute" for an attribute;
	/// values outside the rows go to every row); any other element text of a row goes to the column
	/// its path below the row gives (without content/properties and prefixes, the parts joined by
	/// '_'). The text comes whole (I) or in chunks (Q); ev publishes the rows positionally, as the
	/// JSON reader does. The feed's link rel="next" is kept as the next page (o), the count of rows
	/// as B.
	/// </summary>
	internal class XmlRowReader : IXmlEventHandler {
		protected internal OperationContext settings;
		protected internal readonly XmlEventReader parser = new XmlEventReader();
		private OrderedNameMap map = new OrderedNameMap();
		private readonly SimpleList<string> repeats = new SimpleList<string>();
		private readonly SimpleList<string> subRepeats = new SimpleList<string>();
		private readonly OrderedNameMap aik = new OrderedNameMap();
		private readonly ObjectList rows = new ObjectList();
		private readonly OrderedNameMap outside = new OrderedNameMap();
		private IRowReaderOwner owner = null;
		private bool documentValues = true;
		private string path = "";
		private string rowPath = null;
		private ObjectList row = null;
		private string text = "";
		public string o = "";
		public int B = 0;

		public XmlRowReader(OperationContext settings) {
			this.settings = settings;
			parser.SetHandler(this);
		}

		/// <summary>Whether the values outside the rows go to the rows.</summary>
		public void C(bool value) { documentValues = value; }
		public void cg(OrderedNameMap columns) {
			foreach (string key in columns.Keys()) {
				map.Put(key, columns.Get(key));
			}
		}
		/// <summary>The content type: the text comes decoded, so it changes nothing here.</summary>
		public void V(string contentType) { }
		public void cM(SimpleList<string> repeatPaths) {
			foreach (string p in repeatPaths) {
				repeats.Add(p.TrimEnd('/'));
			}
		}
		public void I(string document) {
			char[] chars = (document ?? "").ToCharArray();
			parser.Feed(chars, 0, chars.Length);
		}
		public void Q(char[] buffer, int offset, int length) { parser.Feed(buffer, offset, length); }

		/// <summary>Publishes the rows read.</summary>
		public void ev() {
			B = rows.Size();
			JsonRowReader.Publish(rows, documentValues ? outside : null, aik, settings, owner);
			rows.Clear();
		}

		protected void Owner(IRowReaderOwner target) { owner = target; }
		protected void Nested(SimpleList<string> paths) {
			foreach (string p in paths) {
				subRepeats.Add(p.TrimEnd('/'));
			}
		}
		protected void Replace(OrderedNameMap columns, SimpleList<string> repeatPaths) {
			map = new OrderedNameMap();
			repeats.Clear();
			cg(columns);
			cM(subRepeats.Count > 0 ? subRepeats : repeatPaths);
		}

		private static string Local(string name) {
			int colon = name.IndexOf(':');
			return colon >= 0 ? name.Substring(colon + 1) : name;
		}

		public void StartElement(string uri, string prefix, string qualifiedName, bool isEmpty) {
			path += "/" + Local(qualifiedName);
			text = "";
			if (row == null && repeats.Contains(path)) {
				rowPath = path;
				row = new ObjectList();
			}
			for (int i = 0; i < parser.AttributeCount(); i++) {
				string attribute = Local(parser.AttributeName(i));
				Value(path + "@" + attribute, parser.AttributeValue(i), false);
			}
			if (Local(qualifiedName) == "link" && parser.Attribute("rel") == "next" && (row == null)) {
				o = parser.Attribute("href") ?? "";
			}
		}

		public void EndElement(string uri, string prefix, string qualifiedName, bool isEmpty) {
			if (row != null && path == rowPath) {
				rows.Add(row);
				row = null;
			} else if (text.Trim().Length > 0 || isEmpty) {
				Value(path, text, true);
			}
			text = "";
			path = path.Substring(0, path.LastIndexOf('/'));
		}

		public void Text(string value) { text += value; }

		private void Value(string at, string value, bool element) {
			string column = (string)map.Get(at);
			if (row == null) {
				if (column != null) {
					outside.Put(column, value);
				}
				return;
			}
			if (column == null) {
				if (!element || !at.StartsWith(rowPath + "/")) {
					return;
				}
				column = at.Substring(rowPath.Length + 1);
				if (column.StartsWith("content/properties/")) {
					column = column.Substring("content/properties/".Length);
				}
				column = column.Replace('/', '_');
			}
			Set(row, column, value);
		}

		private void Set(ObjectList values, string column, string value) {
			JsonRowReader.Set(aik, values, column, value);
		}
	}

	/// <summary>The XML row reader under the names of the OData response reader.</summary>
	internal class ResponseXmlRowReader : XmlRowReader {
		public ResponseXmlRowReader(OperationContext settings) : base(settings) { }
		/// <summary>The collection format of the values and the charset: the reader keeps element text as it is.</summary>
		public void T(string format) { }
		public void W(string charset) { }
		/// <summary>Whether the values outside the rows go to the rows.</summary>
		public void A(bool value) { C(value); }
		/// <summary>Reading options of the stream reader (validation, whitespace) that the event reader does not need.</summary>
		public void K(bool value) { }
		public void I(bool value) { }
		public void Z(IRowReaderOwner target) { Owner(target); }
		public void S(OrderedNameMap collections) { cg(collections); }
		public void G(SimpleList<string> nestedRepeats) { Nested(nestedRepeats); }
		public void R(OrderedNameMap columns, SimpleList<string> repeatPaths, bool replace) { Replace(columns, repeatPaths); }
		public void m(string document) { I(document); }
		public void Q() { ev(); }
	}
}
