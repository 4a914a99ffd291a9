// The part's XML reader core, written from its callers (XmlReaderWrapper in XmlOperations.cs,
// XPathHelper, XmlHandles, XmlStream): XmlReaderCore loads a document (from a file or text), moves a
// current position over it by position paths ("/[1]/", "[2]", "name[1]", ".."), and reports the
// document's events to its owner. It works on System.Xml.
namespace RssDataProvider
{
    using System;
    using System.Collections;
    using System.Text;
    using System.Xml;

    /// <summary>A document that can be read at a current position (XPathHelper's view of a reader).</summary>
    internal interface XmlReaderHandle
    {
        /// <summary>The value of the current element's attribute of that name.</summary>
        string GetAttribute(string name);
        /// <summary>The current element's text.</summary>
        string GetCurrentValue();
        /// <summary>Whether a path leads to an element.</summary>
        bool HasFeature(string path);
        bool MatchesUri(string uri);
        string GetCurrentBaseUri();
        void SetCurrentBaseUri(string value);
        string GetCurrentName();
        void CloseDocument();
    }

    /// <summary>Receives the events of a read document (XmlStream).</summary>
    internal interface NativeXmlSettings
    {
        void OnCharacters(string text);
        void OnElementBegin(string ns, string nodeName, string qname, bool flatten);
        void OnElementEnd(string ns, string nodeName, string qname, bool flatten);
        void OnEntity(string ns, string value);
        void OnText(string id);
        void OnAttribute(int strSize, string str);
        void OnElementStart(string name, string[] values);
        void OnProcessingInstruction(string msg);
        void OnWhitespace(string msg);
        void OnEvdefen(string msg);
        void OnDeclaration(string name, string systemid);
        void OnComment(string cnt);
    }

    /// <summary>
    /// The base of XmlReaderWrapper: the attribute lookup XPathHelper calls, on the wrapper's own
    /// members.
    /// </summary>
    internal class XmlReaderBase
    {
        private XmlReaderWrapper Self => (XmlReaderWrapper)this;

        public string GetAttribute(string name)
        {
            for (int i = 0; i < Self.GetAttributeCount(); i++)
            {
                if (Self.GetAttributeName(i) == name) return Self.GetAttributeValue(i);
            }
            return null;
        }
    }

    /// <summary>An attribute of the current element, or a prefix declaration of an element being written: GetName() its name or prefix, GetValue() its value or namespace.</summary>
    internal class NamespaceDeclaration
    {
        private readonly string name, value;
        private bool written;
        public NamespaceDeclaration(string name, string value) { this.name = name; this.value = value; }
        public string GetName() => name;
        public string GetValue() => value;
        /// <summary>Whether the declaration is already written (the writer's use).</summary>
        public bool IsWritten() => written;
        public void SetWritten(bool value) { written = value; }
        /// <summary>Whether it declares this namespace.</summary>
        public bool HasUri(string uri) => string.Equals(value ?? "", uri ?? "");
    }

    /// <summary>A child element of the current element: GetName() name, GetText() text, GetKind() kind, GetNamespace() namespace.</summary>
    internal class NativeNode
    {
        private readonly XmlNode node;
        public NativeNode(XmlNode node) { this.node = node; }
        public string GetName() => node.Name;
        public string GetText() => node.InnerText;
        public string GetKind() => node.NodeType.ToString();
        public string GetNamespace() => node.NamespaceURI;
    }

    /// <summary>A namespace in scope: GetName() its name (xmlns:p), GetValue() its URI, GetPrefix() its prefix, GetOwnerName() the element it is declared on.</summary>
    internal class NativeElement
    {
        private readonly XmlAttribute declaration;
        public NativeElement(XmlAttribute declaration) { this.declaration = declaration; }
        public string GetName() => declaration.Name;
        public string GetValue() => declaration.Value;
        public string GetPrefix() => declaration.Name == "xmlns" ? "" : declaration.LocalName;
        public string GetOwnerName() => declaration.OwnerElement == null ? null : declaration.OwnerElement.Name;
    }

    /// <summary>The XML reader behind XmlReaderWrapper.</summary>
    internal class XmlReaderCore : IDisposable
    {
        private readonly XmlReaderWrapper events;
        private readonly StringBuilder input = new StringBuilder();
        private string file;
        private System.Xml.XmlDocument doc;
        private XmlNode current;
        private bool ignoreComments = true;
        private bool ignoreWhitespace = true;
        private bool preserveWhitespace;

        public XmlReaderCore(XmlReaderWrapper events, object owner) { this.events = events; }

        public void SetIgnoreComments(bool value) { ignoreComments = value; }
        public void gN(bool value) { }
        public void SetIgnoreWhitespace(bool value) { ignoreWhitespace = value; }

        /// <summary>The document's text is read from this file.</summary>
        public void SetInputFile(string path) { file = path; }
        /// <summary>The document's text is this text.</summary>
        public void SetInputText(string text) { input.Length = 0; input.Append(text); file = null; }
        /// <summary>More of the document's text.</summary>
        public void AppendInput(char[] chars, int offset, int count) { input.Append(chars, offset, count); }
        public void qq() { }
        public void i(bool value) { }

        /// <summary>Ends the input: loads the document, reports its events and stands at the root.</summary>
        public void EndInput()
        {
            System.Xml.XmlDocument d = new System.Xml.XmlDocument();
            d.PreserveWhitespace = preserveWhitespace;
            d.XmlResolver = null;
            XmlReaderSettings settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null, IgnoreComments = ignoreComments };
            try
            {
                using (XmlReader r = file != null
                    ? XmlReader.Create(StringUtil2.NormalizePath(file), settings)
                    : XmlReader.Create(new System.IO.StringReader(input.ToString()), settings))
                {
                    d.Load(r);
                }
            }
            catch (Exception e)
            {
                throw new XmlWriterException(e);
            }
            input.Length = 0;
            doc = d;
            current = d;
            foreach (XmlNode n in d.ChildNodes) Report(n);
        }

        private void Report(XmlNode n)
        {
            switch (n.NodeType)
            {
                case XmlNodeType.Element:
                    events.OnElementBegin(n.NamespaceURI, n.LocalName, n.Name, !n.HasChildNodes);
                    foreach (XmlNode c in n.ChildNodes) Report(c);
                    events.OnElementEnd(n.NamespaceURI, n.LocalName, n.Name, !n.HasChildNodes);
                    break;
                case XmlNodeType.Text:
                case XmlNodeType.CDATA:
                    events.OnStartDocument(n.Value);
                    break;
                case XmlNodeType.Whitespace:
                case XmlNodeType.SignificantWhitespace:
                    if (!ignoreWhitespace) events.OnWhitespace(n.Value);
                    break;
                case XmlNodeType.Comment:
                    events.OnComment(n.Value);
                    break;
                case XmlNodeType.ProcessingInstruction:
                    events.OnProcessingInstruction(n.Value);
                    break;
            }
        }

        /// <summary>Reads ("Name") or sets ("Name=Value") a setting.</summary>
        public string Config(string setting)
        {
            int eq = setting.IndexOf('=');
            string name = eq < 0 ? setting : setting.Substring(0, eq);
            string value = eq < 0 ? null : setting.Substring(eq + 1);
            if (StringUtil2.EqualsIgnoreCase(name, "PreserveWhitespace"))
            {
                if (value != null) preserveWhitespace = StringUtil2.ToBoolean(value, false);
                return StringUtil2.FromBool(preserveWhitespace);
            }
            return "";
        }

        /// <summary>Moves the current position.</summary>
        public void MoveTo(string path)
        {
            if (string.IsNullOrEmpty(path)) return;
            XmlNode n = Find(path);
            if (n == null) throw new XmlWriterException(401, "XPath does not exist: " + path);
            current = n;
        }

        /// <summary>Whether a path leads to an element.</summary>
        public bool HasElement(string path) => Find(path) != null;

        /// <summary>The current position: "/" at the root, else "/name[n]/name[n]/".</summary>
        public string GetCurrentPath()
        {
            if (current == null || current is System.Xml.XmlDocument) return "/";
            StringBuilder sb = new StringBuilder();
            for (XmlNode n = current; n != null && !(n is System.Xml.XmlDocument); n = n.ParentNode)
            {
                sb.Insert(0, n.Name + "[" + Position(n) + "]/");
            }
            return "/" + sb;
        }

        public string GetCurrentName() => current == null ? null : current.Name;
        public string GetCurrentValue() => current == null ? null : current.InnerText;
        public string GetValueText() => current == null ? null : current.InnerText;
        public string GetCurrentPrefix() => current == null ? null : current.Prefix;
        public string GetLocalName() => current == null ? null : current.LocalName;
        public string GetNamespaceUri() => current == null ? null : current.NamespaceURI;

        /// <summary>The current element's attributes (namespace declarations left out).</summary>
        public ArrayList GetAttributes()
        {
            ArrayList list = new ArrayList();
            if (current != null && current.Attributes != null)
            {
                foreach (XmlAttribute a in current.Attributes)
                {
                    if (a.Name != "xmlns" && !a.Name.StartsWith("xmlns:")) list.Add(new NamespaceDeclaration(a.Name, a.Value));
                }
            }
            return list;
        }

        /// <summary>The current element's child elements.</summary>
        public ArrayList GetChildren()
        {
            ArrayList list = new ArrayList();
            if (current != null)
            {
                foreach (XmlNode c in current.ChildNodes) if (c is XmlElement) list.Add(new NativeNode(c));
            }
            return list;
        }

        /// <summary>The namespaces declared on the current element and above it.</summary>
        public ArrayList GetNamespaces()
        {
            ArrayList list = new ArrayList();
            for (XmlNode n = current; n != null; n = n.ParentNode)
            {
                if (n.Attributes == null) continue;
                foreach (XmlAttribute a in n.Attributes)
                {
                    if (a.Name == "xmlns" || a.Name.StartsWith("xmlns:")) list.Add(new NativeElement(a));
                }
            }
            return list;
        }

        /// <summary>The namespace URI of a prefix at the current position.</summary>
        public string LookupNamespace(string prefix) => current == null ? null : current.GetNamespaceOfPrefix(prefix);

        public void Dispose() { doc = null; current = null; }

        private XmlNode Find(string path)
        {
            if (doc == null) return null;
            XmlNode n = path.StartsWith("/") ? doc : current;
            foreach (string raw in path.Split('/'))
            {
                string step = raw.Trim();
                if (step.Length == 0 || step == ".") continue;
                if (step == "..")
                {
                    n = n.ParentNode;
                }
                else
                {
                    string name = step;
                    int index = 1;
                    int open = step.IndexOf('[');
                    if (open >= 0 && step.EndsWith("]"))
                    {
                        name = step.Substring(0, open);
                        if (!int.TryParse(step.Substring(open + 1, step.Length - open - 2), out index)) return null;
                    }
                    n = Child(n, name, index);
                }
                if (n == null) return null;
            }
            return n;
        }

        private static XmlNode Child(XmlNode parent, string name, int index)
        {
            int count = 0;
            foreach (XmlNode c in parent.ChildNodes)
            {
                if (!(c is XmlElement)) continue;
                if (name.Length == 0 || name == "*" || c.Name == name)
                {
                    if (++count == index) return c;
                }
            }
            return null;
        }

        private static int Position(XmlNode n)
        {
            int count = 0;
            foreach (XmlNode c in n.ParentNode.ChildNodes)
            {
                if (c is XmlElement && c.Name == n.Name) count++;
                if (c == n) return count;
            }
            return 1;
        }
    }
}
