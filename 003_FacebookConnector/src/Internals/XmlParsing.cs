using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace FacebookConnector
{
	/// <summary>
	/// The events of the XML parser (XmlParserEngine) as its listeners take them: mi text, e and v
	/// an element's start and end (namespace, qualified name, local name, empty element), tR a
	/// section's text (CDATA), mw a comment, ma a processing instruction, mf whitespace outside the
	/// text, mD the XML declaration, te a parse error (line, message), th an entity reference, tJ and
	/// mB a namespace prefix coming into and going out of scope.
	/// </summary>
	internal interface IXmlParserListener
	{
		void mi(string text);
		void mw(string text);
		void v(string namespaceUri, string name, string localName, bool isEmpty);
		void mB(string text);
		void te(int code, string text);
		void th(string name, string[] values);
		void mf(string text);
		void mD(string text);
		void ma(string text);
		void tR(string name, string text);
		void e(string namespaceUri, string name, string localName, bool isEmpty);
		void tJ(string name, string text);
	}

	/// <summary>A reader that takes the parser's events: the XML flattener and the XML-to-JSON writer.</summary>
	internal interface WriterBase : IXmlParserListener
	{
	}

	/// <summary>What the parser's wrapper stands on.</summary>
	internal class XmlParserBase
	{
	}

	/// <summary>A failure of the parser as the wrapper reports it.</summary>
	internal class FileException : ConnectorException
	{
		public FileException(EngineException error) : base(error.u().ToString(), error.x(), error)
		{
		}
	}

	/// <summary>A namespace in scope: its prefix (A) and URI (H).</summary>
	internal sealed class XmlNamespaceItem
	{
		private readonly string prefix, uri;
		public XmlNamespaceItem(string prefix, string uri) { this.prefix = prefix; this.uri = uri; }
		public string A() { return prefix; }
		public string H() { return uri; }
	}

	/// <summary>An attribute of the current element: name (V), namespace (d), prefix (S), value (j).</summary>
	internal sealed class ArchiveItem
	{
		private readonly string name, namespaceUri, prefix, value;
		public ArchiveItem(string name, string namespaceUri, string prefix, string value) { this.name = name; this.namespaceUri = namespaceUri; this.prefix = prefix; this.value = value; }
		public string V() { return name; }
		public string d() { return namespaceUri; }
		public string S() { return prefix; }
		public string j() { return value; }
	}

	/// <summary>An open element: name (N), namespace (O), prefix (P), path (M).</summary>
	internal sealed class XmlElementItem
	{
		private readonly string name, namespaceUri, prefix, path;
		public XmlElementItem(string name, string namespaceUri, string prefix, string path) { this.name = name; this.namespaceUri = namespaceUri; this.prefix = prefix; this.path = path; }
		public string N() { return name; }
		public string O() { return namespaceUri; }
		public string P() { return prefix; }
		public string M() { return path; }
	}

	/// <summary>
	/// The XML parser under XmlParserWrapper. T parses a text and hands each event to the wrapper
	/// (OnCreate text, OnTransfer and OnMove an element's start and end, ...), which passes it to its
	/// listener; while an element starts, oE gives the namespaces in scope, oI its attributes and oG
	/// the open elements. O takes a setting "name=value" (PreserveWhitespace keeps whitespace as
	/// text) and gives its value; bO checks the document as it is read (a failure stops the parse),
	/// bH keeps the document, which q reads by XPath and bm tests; bW reports namespace prefixes
	/// coming into and going out of scope; bd and oz set and give the XPath q and bm start from.
	/// oF forgets the document and the settings' state.
	/// </summary>
	internal sealed class XmlParserEngine : IDisposable
	{
		private readonly XmlParserWrapper owner;
		private readonly object context;
		private readonly Dictionary<string, string> settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private readonly ArrayList namespaces = new ArrayList();
		private readonly ArrayList attributes = new ArrayList();
		private readonly ArrayList elements = new ArrayList();
		private bool validate, reportPrefixes, keepDocument;
		private string xpath = "";
		private XmlDocument document;

		public XmlParserEngine(XmlParserWrapper owner, object context)
		{
			this.owner = owner;
			this.context = context;
		}

		public void bO(bool value) { validate = value; }
		public void bW(bool value) { reportPrefixes = value; }
		public void bH(bool value) { keepDocument = value; }
		public void bd(string value) { xpath = value ?? ""; }
		public string oz() { return xpath; }

		public ArrayList oE() { return namespaces; }
		public ArrayList oI() { return attributes; }
		public ArrayList oG() { return elements; }

		private XmlElementItem Current { get { return elements.Count == 0 ? null : (XmlElementItem)elements[elements.Count - 1]; } }

		/// <summary>The current element's name, text under the XPath, its parent's path, namespace, prefix, local name.</summary>
		public string FU() { return Current == null ? "" : Current.N(); }
		public string Fo() { XmlNode node = Select(xpath); return node == null ? "" : node.InnerText; }
		public string FI() { return elements.Count < 2 ? "" : ((XmlElementItem)elements[elements.Count - 2]).M(); }
		public string FF() { return Current == null ? "" : Current.O(); }
		public string oN() { return Current == null ? "" : Current.P(); }
		public string Fl() { string name = FU(); int colon = name.IndexOf(':'); return colon < 0 ? name : name.Substring(colon + 1); }

		/// <summary>The text of the node at an XPath (relative to bd's) of the kept document.</summary>
		public string q(string path) { XmlNode node = Select(path); return node == null ? "" : node.InnerText; }

		/// <summary>Whether an XPath names a node of the kept document.</summary>
		public bool bm(string path) { return Select(path) != null; }

		/// <summary>A setting "name=value"; gives the value set.</summary>
		public string O(string setting)
		{
			int equals = setting.IndexOf('=');
			if (equals < 0) return settings.TryGetValue(setting.Trim(), out string value) ? value : "";
			settings[setting.Substring(0, equals).Trim()] = setting.Substring(equals + 1).Trim();
			return setting.Substring(equals + 1).Trim();
		}

		public void oF()
		{
			document = null;
			namespaces.Clear();
			attributes.Clear();
			elements.Clear();
			xpath = "";
		}

		private XmlNode Select(string path)
		{
			if (document == null || string.IsNullOrEmpty(path)) return null;
			XmlNode start = string.IsNullOrEmpty(xpath) || path.StartsWith("/") ? (XmlNode)document : document.SelectSingleNode(xpath);
			return start == null ? null : start.SelectSingleNode(path);
		}

		/// <summary>Parses a text, handing each event to the wrapper.</summary>
		public void T(string text)
		{
			bool preserve = settings.TryGetValue("PreserveWhitespace", out string keep) && keep.Equals("true", StringComparison.OrdinalIgnoreCase);
			XmlReaderSettings readerSettings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, CheckCharacters = validate };
			namespaces.Clear();
			elements.Clear();
			try
			{
				using (XmlReader reader = XmlReader.Create(new StringReader(text), readerSettings))
				{
					while (reader.Read()) Handle(reader, preserve);
				}
				if (keepDocument)
				{
					document = new XmlDocument();
					document.LoadXml(text);
				}
			}
			catch (XmlException error)
			{
				owner.OnStatus(error.LineNumber, error.Message);
				if (validate) throw new EngineException(error.LineNumber, error.Message);
			}
		}

		private void Handle(XmlReader reader, bool preserve)
		{
			switch (reader.NodeType)
			{
				case XmlNodeType.Element:
					bool empty = reader.IsEmptyElement;
					string name = reader.Name, uri = reader.NamespaceURI, local = reader.LocalName, prefix = reader.Prefix;
					List<string> declared = new List<string>();
					attributes.Clear();
					if (reader.MoveToFirstAttribute())
					{
						do
						{
							if (reader.Prefix == "xmlns" || reader.Name == "xmlns")
							{
								string declaredPrefix = reader.Prefix == "xmlns" ? reader.LocalName : "";
								namespaces.Add(new XmlNamespaceItem(declaredPrefix, reader.Value));
								declared.Add(declaredPrefix);
								if (reportPrefixes) owner.OnAttach(declaredPrefix, reader.Value);
								continue;
							}
							attributes.Add(new ArchiveItem(reader.Name, reader.NamespaceURI, reader.Prefix, reader.Value));
						}
						while (reader.MoveToNextAttribute());
						reader.MoveToElement();
					}
					string parent = Current == null ? "" : Current.M();
					elements.Add(new XmlElementItem(name, uri, prefix, parent + "/" + name));
					owner.OnTransfer(uri, name, local, empty);
					if (empty) EndElement(uri, name, local, true, declared);
					else scopes.Add(declared);
					return;
				case XmlNodeType.EndElement:
					List<string> scope = scopes[scopes.Count - 1];
					scopes.RemoveAt(scopes.Count - 1);
					EndElement(reader.NamespaceURI, reader.Name, reader.LocalName, false, scope);
					return;
				case XmlNodeType.Text:
					owner.OnCreate(reader.Value);
					return;
				case XmlNodeType.CDATA:
					owner.OnRename("CDATA", reader.Value);
					return;
				case XmlNodeType.Whitespace:
				case XmlNodeType.SignificantWhitespace:
					if (preserve && elements.Count > 0) owner.OnCreate(reader.Value);
					else owner.OnLink(reader.Value);
					return;
				case XmlNodeType.Comment:
					owner.OnDelete(reader.Value);
					return;
				case XmlNodeType.ProcessingInstruction:
					owner.OnTouch(reader.Name + " " + reader.Value);
					return;
				case XmlNodeType.XmlDeclaration:
					owner.OnUnlink(reader.Value);
					return;
				case XmlNodeType.EntityReference:
					owner.OnList(reader.Name, new string[] { "" });
					return;
			}
		}

		private readonly List<List<string>> scopes = new List<List<string>>();

		private void EndElement(string uri, string name, string local, bool empty, List<string> declared)
		{
			owner.OnMove(uri, name, local, empty);
			elements.RemoveAt(elements.Count - 1);
			foreach (string prefix in declared)
			{
				for (int i = namespaces.Count - 1; i >= 0; i--)
				{
					if (((XmlNamespaceItem)namespaces[i]).A() == prefix) { namespaces.RemoveAt(i); break; }
				}
				if (reportPrefixes) owner.OnCopy(prefix);
			}
		}

		public void Dispose()
		{
			oF();
		}
	}

	/// <summary>The page the XML reader names after a document's value (PAGEPROVIDER in the context): ei sets it.</summary>
	internal interface PageLoader
	{
		void ei(string name);
	}
}

namespace FacebookConnector
{
	/// <summary>The attributes of the element that starts as the key path and flattening writers read them: u counts them, M gives a name, j a value.</summary>
	internal static class XmlParserWrapperAttributes
	{
		public static int u(this XmlParserWrapper parser) { return parser.GetSecondCount(); }
		public static string M(this XmlParserWrapper parser, int index) { return parser.GetSecondNameAt(index); }
		public static string j(this XmlParserWrapper parser, int index) { return parser.GetSecondPathAt(index); }
	}
}
