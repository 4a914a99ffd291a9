/*
 * Parses JSON text into a small model (objects as ordered key/value pair lists, arrays as lists,
 * strings as strings, numbers and keywords as JsonLiteral) and turns the elements at a repeat path
 * into RecordAdapter rows. Read is the single path for all entry points: it parses once, reads the
 * paging values, collects the row elements, then flattens each one and adds element-map and
 * aggregate columns. Rows accumulate in a shared sink; when emitting, each row is copied to the
 * context's output and advanced either by the registered resumable or by context.Next. SendResult
 * wraps a streamed chunk of comma-joined objects into an array before reading. XmlReader does the
 * same job for XML through an XPath query, reading only the direct child elements and their
 * attributes.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Xml;

namespace Twitter.Connector
{
    /// <summary>
    /// Turns a JSON response into rows. The document's root is named "json"; the rows are the
    /// elements at the repeat path (each element of an array, or the one object there). A row
    /// holds the row element's values flattened with '_' (user/screen_name gives
    /// user_screen_name; arrays give one value per element under one name), the element-map
    /// values (path -> column), the aggregates (path -> column, the element's JSON or XML text)
    /// and the paging values (path from the root -> name). Each row is written to the context's
    /// output row and emitted, or handed to the resumable operation, which emits it.
    /// </summary>
    internal class JsonReader
    {
        /// <summary>Reads the response as JSON.</summary>
        public static readonly int JSON = 0;
        /// <summary>Reads the response as XML.</summary>
        public static readonly int XML = 1;

        /// <summary>
        /// May be null; Read then still stores rows but never emits them.
        /// </summary>
        private readonly IOperationContext context;
        private string source = "";
        /// <summary>
        /// Maps an absolute path such as "/json/statuses/user/name" to a column name; Read resolves
        /// it relative to each row element.
        /// </summary>
        private ItemBag aggregates = new ItemBag();
        private ItemBag elementMap = new ItemBag();
        /// <summary>
        /// Compared with "XML" without regard to case; any other value, including null, makes
        /// aggregates JSON text.
        /// </summary>
        private string aggregateFormat = "JSON";
        private int mode = JSON;
        private IResumable resumable;
        /// <summary>
        /// Grows across ReadRows calls; only SendResult starts a new sink.
        /// </summary>
        private IResultSink<ExecutionContext2> rows = new IResultSink<ExecutionContext2>();

        public JsonReader(IOperationContext context)
        {
            this.context = context;
        }

        /// <summary>The source the response came from.</summary>
        public void SetSourceUrl(string value) { source = value; }
        /// <summary>
        /// A null map becomes an empty one, so Read can loop over its keys without a null check.
        /// </summary>
        public void SetElementMap(ItemBag value) { elementMap = value ?? new ItemBag(); }
        /// <summary>How aggregates are written: "XML" or "JSON".</summary>
        public void SetAggregateFormat(string value) { aggregateFormat = value; }
        public void SetMode(int value) { mode = value; }
        public void V(bool value) { }
        public void G(bool value) { }
        public void l(bool value) { }

        /// <summary>The rows read so far.</summary>
        public IResultSink<ExecutionContext2> GetRows() { return rows; }

        public int RowCount() { return rows.Count(); }

        /// <summary>Reads the rows at path without emitting them.</summary>
        public void ReadRows(string text, string path)
        {
            Read(text, new ItemBag(), path, false);
        }

        /// <summary>Reads the rows at path and, with emit, writes each to the context.</summary>
        public void ReadRows(string text, ItemBag paging, string path, bool emit)
        {
            // A null paging map is treated as empty, so no paging values are added.
            Read(text, paging ?? new ItemBag(), path, emit);
        }

        private void Read(string text, ItemBag paging, string path, bool emit)
        {
            // Blank or whitespace-only text adds no rows, emits nothing and does not call the
            // resumable's OnResponse.
            if (StringHelper.IsNullOrEmpty(text) || StringHelper.IsNullOrEmpty(text.Trim()))
                return;
            // Parse throws ConnectorException on malformed text before any row is stored.
            object root = Parse(text);

            // Paging values are read once per response from absolute paths; a missing path or a
            // JSON null adds nothing, and every row gets the same values.
            ExecutionContext2 pagingValues = new RecordAdapter();
            foreach (string p in paging.Keys)
            {
                string v = ValueAt(root, p);
                if (v != null)
                    pagingValues.SetValue((string)paging.Get(p), v);
            }

            List<object> elements = new List<object>();
            // Index 1 skips the "json" root segment: for "/json/statuses", collection starts at
            // "statuses" under the root. The default "/json" gives the root itself, or each of its
            // elements when it is an array.
            Collect(root, Segments(path), 1, elements);
            foreach (object element in elements)
            {
                RecordAdapter row = new RecordAdapter();
                // Object elements are flattened with an empty prefix so their keys become column
                // names; other elements take the last path segment as their name. For "/json/ids"
                // over [1,2], each element becomes a row with "ids#" set to its own value.
                if (element is List<KeyValuePair<string, object>>)
                    Flatten(element, "", row);
                else if (element != null)
                    Flatten(element, Last(path), row);
                foreach (string p in elementMap.Keys)
                {
                    // Resolution starts past the repeat path's segments: with repeat path
                    // "/json/statuses" (two segments), "/json/statuses/user/name" looks up user,
                    // then name, under the element. A missing node leaves the column unset.
                    object node = Find(element, Segments(p), Segments(path).Length);
                    if (node != null)
                        row.SetValue((string)elementMap.Get(p), ValueText(node));
                }
                foreach (string p in aggregates.Keys)
                {
                    // An aggregate keeps the whole subtree as text; in XML form its element is
                    // named after the last segment of the aggregate's path.
                    object node = Find(element, Segments(p), Segments(path).Length);
                    if (node != null)
                        row.SetValue((string)aggregates.Get(p), "XML".Equals(aggregateFormat, StringComparison.OrdinalIgnoreCase) ? ToXml(Last(p), node) : ToJson(node));
                }
                row.SetAttributes(pagingValues.GetAttributes());
                // Rows are stored even without emit, so GetRows and RowCount see every row read.
                rows.Add(row);
                if (emit && context != null)
                {
                    // The row's attributes are copied to the shared output row before each
                    // advance, so only one row is current at a time.
                    context.GetOutput().SetAttributes(row.GetAttributes());
                    if (resumable != null)
                        resumable.SetNextPage(context);
                    else
                        context.Next();
                }
            }
            // Runs once after all rows, handing over the whole sink, which may also hold rows from
            // earlier ReadRows calls.
            if (emit && resumable != null)
                resumable.OnResponse(rows);
        }

        /// <summary>Releases the reader's input.</summary>
        public void CloseConnection() { }

        // The streaming operation's names for the settings above.
        private string repeatPath = "/json";
        public void SetNeedFlush(bool value) { }
        public void SetStreamingMode(bool value) { }
        public void SetStreamPageSize(int value) { }
        public void SetSource(int value) { }
        public void SetContentType(string value) { }
        public void SetAggregationList(ItemBag value) { aggregates = value ?? new ItemBag(); }
        /// <summary>
        /// Records the repeat path that the one-argument SendResult uses.
        /// </summary>
        public void SetElementMap(ItemBag value, string path, bool relative) { SetElementMap(value); repeatPath = path; }
        /// <summary>
        /// Once registered, emitted rows are advanced through the resumable rather than
        /// context.Next.
        /// </summary>
        public void Register(IResumable value) { resumable = value; }

        /// <summary>
        /// Reads the records received so far from a stream: objects joined by commas, the whole
        /// possibly opened with '[' and ended with ','. Each record is written to the context.
        /// </summary>
        public void SendResult(string content)
        {
            SendResult(content, repeatPath);
        }

        public void SendResult(string content, string path)
        {
            // Example chunk `[{"a":1},{"a":2},`: the '[' is dropped, the trailing comma is
            // trimmed, and `[{"a":1},{"a":2}]` is read. Because ']' is trimmed too, a complete
            // array also works.
            string text = (content ?? "").Trim();
            if (text.StartsWith("["))
                text = text.Substring(1);
            text = text.TrimEnd(',', ' ', '\r', '\n', ']');
            if (text.Length == 0)
                return;
            // A fresh sink per chunk means emitted rows and OnResponse cover only this chunk.
            rows = new IResultSink<ExecutionContext2>();
            Read("[" + text + "]", new ItemBag(), path, true);
        }

        // ---- JSON model: objects are lists of pairs (order kept), arrays lists, numbers and
        // literals JsonLiteral (text as written), strings strings.

        internal sealed class JsonLiteral
        {
            /// <summary>
            /// Text as written, so "1.50" stays "1.50"; true, false and null are stored the same
            /// way.
            /// </summary>
            public readonly string Raw;
            public JsonLiteral(string raw) { Raw = raw; }
        }

        private static string[] Segments(string path)
        {
            // Empty entries are dropped, so leading, trailing or doubled slashes have no effect; a
            // null path gives no segments.
            return (path ?? "").Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
        }

        private static string Last(string path)
        {
            string[] s = Segments(path);
            return s.Length == 0 ? "" : s[s.Length - 1];
        }

        /// <summary>The elements at segments[index..], every array on the way giving all its elements.</summary>
        private static void Collect(object node, string[] segments, int index, List<object> into)
        {
            // At the end of the path, an array contributes its elements and any other non-null
            // node contributes itself.
            if (index >= segments.Length)
            {
                if (node is List<object>)
                    into.AddRange((List<object>)node);
                else if (node != null)
                    into.Add(node);
                return;
            }
            // Arrays on the way fan out: "/json/a/b" over {"a":[{"b":1},{"b":2}]} collects both 1
            // and 2.
            if (node is List<object>)
            {
                foreach (object item in (List<object>)node)
                    Collect(item, segments, index, into);
                return;
            }
            object child = Child(node, segments[index]);
            if (child != null)
                Collect(child, segments, index + 1, into);
        }

        /// <summary>The node at segments[index..] under node; "[n]" picks the n-th (1-based) element.</summary>
        private static object Find(object node, string[] segments, int index)
        {
            // Stops at the first missing step and returns null.
            for (int i = index; i < segments.Length && node != null; i++)
                node = Child(node, segments[i]);
            return node;
        }

        private static object Child(object node, string segment)
        {
            // "[1]" gives the first element; a non-number, 0, or an index past the end gives null.
            if (segment.StartsWith("[") && segment.EndsWith("]"))
            {
                List<object> list = node as List<object>;
                int n;
                if (list == null || !int.TryParse(segment.Substring(1, segment.Length - 2), out n) || n < 1 || n > list.Count)
                    return null;
                return list[n - 1];
            }
            // A name step on an array looks only in its first element, whereas Collect visits
            // every element.
            if (node is List<object>)
            {
                List<object> list = (List<object>)node;
                return list.Count == 0 ? null : Child(list[0], segment);
            }
            List<KeyValuePair<string, object>> obj = node as List<KeyValuePair<string, object>>;
            if (obj == null)
                return null;
            // Key matching is case-sensitive, and with duplicate keys the first pair wins.
            foreach (KeyValuePair<string, object> p in obj)
                if (p.Key == segment)
                    return p.Value;
            return null;
        }

        /// <summary>The text at an absolute path ("/json/errors/[1]/code"), or null.</summary>
        internal static string ValueAt(object root, string path)
        {
            string[] s = Segments(path);
            // The path must begin with the "json" segment; otherwise it resolves to nothing.
            if (s.Length == 0 || s[0] != "json")
                return null;
            object node = Find(root, s, 1);
            return node == null ? null : ValueText(node);
        }

        /// <summary>
        /// Strings come back as they are, a JSON null literal as C# null, other literals as
        /// written, and objects or arrays as compact JSON.
        /// </summary>
        private static string ValueText(object node)
        {
            if (node is string)
                return (string)node;
            JsonLiteral literal = node as JsonLiteral;
            if (literal != null)
                return literal.Raw == "null" ? null : literal.Raw;
            return ToJson(node);
        }

        /// <summary>
        /// Object keys are joined with '_' and arrays reuse the same name. Scalars go under name +
        /// "#": {"user":{"screen_name":"x"}} gives "user_screen_name#" = "x", and ["a","b"] calls
        /// SetValue twice under one name.
        /// </summary>
        private static void Flatten(object node, string name, ExecutionContext2 row)
        {
            List<KeyValuePair<string, object>> obj = node as List<KeyValuePair<string, object>>;
            if (obj != null)
            {
                foreach (KeyValuePair<string, object> p in obj)
                    Flatten(p.Value, name.Length == 0 ? p.Key : name + "_" + p.Key, row);
                return;
            }
            List<object> list = node as List<object>;
            if (list != null)
            {
                foreach (object item in list)
                    Flatten(item, name, row);
                return;
            }
            string text = ValueText(node);
            // JSON nulls and unnamed scalars set nothing.
            if (text != null && name.Length > 0)
                row.SetValue(name + "#", text);
        }

        internal static string ToJson(object node)
        {
            StringBuilder sb = new StringBuilder();
            WriteJson(node, sb);
            return sb.ToString();
        }

        private static void WriteJson(object node, StringBuilder sb)
        {
            if (node is string)
            {
                Quote((string)node, sb);
            }
            else if (node is JsonLiteral)
            {
                // Literals are written back unchanged, so numbers keep the form they were read in.
                sb.Append(((JsonLiteral)node).Raw);
            }
            else if (node is List<object>)
            {
                sb.Append('[');
                bool first = true;
                foreach (object item in (List<object>)node)
                {
                    // Output is compact, with no whitespace between items.
                    if (!first) sb.Append(',');
                    WriteJson(item, sb);
                    first = false;
                }
                sb.Append(']');
            }
            else
            {
                sb.Append('{');
                bool first = true;
                foreach (KeyValuePair<string, object> p in (List<KeyValuePair<string, object>>)node)
                {
                    if (!first) sb.Append(',');
                    Quote(p.Key, sb);
                    sb.Append(':');
                    WriteJson(p.Value, sb);
                    first = false;
                }
                sb.Append('}');
            }
        }

        internal static void Quote(string s, StringBuilder sb)
        {
            sb.Append('"');
            foreach (char c in s)
            {
                switch (c)
                {
                    case '"': sb.Append("\\\""); break;
                    case '\\': sb.Append("\\\\"); break;
                    case '\n': sb.Append("\\n"); break;
                    case '\r': sb.Append("\\r"); break;
                    case '\t': sb.Append("\\t"); break;
                    default:
                        if (c < ' ') sb.Append("\\u").Append(((int)c).ToString("x4", CultureInfo.InvariantCulture));
                        else sb.Append(c);
                        break;
                }
            }
            sb.Append('"');
        }

        /// <summary>An element as XML: objects become child elements, arrays repeat the element.</summary>
        internal static string ToXml(string name, object node)
        {
            StringBuilder sb = new StringBuilder();
            // Written as a fragment with no XML declaration; an empty name becomes "json", and
            // EncodeLocalName escapes characters not allowed in XML names.
            using (XmlWriter writer = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true, ConformanceLevel = ConformanceLevel.Fragment }))
                WriteXml(writer, XmlConvert.EncodeLocalName(name.Length == 0 ? "json" : name), node);
            return sb.ToString();
        }

        /// <summary>
        /// An array repeats the element: "tags":["a","b"] gives
        /// &lt;tags&gt;a&lt;/tags&gt;&lt;tags&gt;b&lt;/tags&gt;, and an empty array writes nothing.
        /// A JSON null gives an empty element.
        /// </summary>
        private static void WriteXml(XmlWriter writer, string name, object node)
        {
            List<object> list = node as List<object>;
            if (list != null)
            {
                foreach (object item in list)
                    WriteXml(writer, name, item);
                return;
            }
            writer.WriteStartElement(name);
            List<KeyValuePair<string, object>> obj = node as List<KeyValuePair<string, object>>;
            if (obj != null)
            {
                foreach (KeyValuePair<string, object> p in obj)
                    WriteXml(writer, XmlConvert.EncodeLocalName(p.Key), p.Value);
            }
            else
            {
                string text = ValueText(node);
                if (text != null)
                    writer.WriteString(text);
            }
            writer.WriteEndElement();
        }

        /// <summary>Parses JSON text.</summary>
        internal static object Parse(string text)
        {
            int pos = 0;
            object value = ParseValue(text, ref pos);
            SkipSpace(text, ref pos);
            // Only whitespace may follow the first value; anything else throws with its position.
            if (pos != text.Length)
                throw new ConnectorException("", "Invalid JSON at position " + pos + ".");
            return value;
        }

        private static void SkipSpace(string t, ref int pos)
        {
            while (pos < t.Length && char.IsWhiteSpace(t[pos])) pos++;
        }

        private static object ParseValue(string t, ref int pos)
        {
            SkipSpace(t, ref pos);
            if (pos >= t.Length)
                throw new ConnectorException("", "Unexpected end of JSON.");
            char c = t[pos];
            if (c == '{')
            {
                List<KeyValuePair<string, object>> obj = new List<KeyValuePair<string, object>>();
                pos++;
                SkipSpace(t, ref pos);
                // An empty object is handled before the loop, because the loop always expects a
                // quoted key.
                if (pos < t.Length && t[pos] == '}') { pos++; return obj; }
                while (true)
                {
                    SkipSpace(t, ref pos);
                    string key = ParseString(t, ref pos);
                    SkipSpace(t, ref pos);
                    Expect(t, ref pos, ':');
                    obj.Add(new KeyValuePair<string, object>(key, ParseValue(t, ref pos)));
                    SkipSpace(t, ref pos);
                    // A comma continues the loop, otherwise '}' is required; a trailing comma
                    // before '}' fails at ParseString because it expects '"'.
                    if (pos < t.Length && t[pos] == ',') { pos++; continue; }
                    Expect(t, ref pos, '}');
                    return obj;
                }
            }
            if (c == '[')
            {
                List<object> list = new List<object>();
                pos++;
                SkipSpace(t, ref pos);
                if (pos < t.Length && t[pos] == ']') { pos++; return list; }
                while (true)
                {
                    list.Add(ParseValue(t, ref pos));
                    SkipSpace(t, ref pos);
                    if (pos < t.Length && t[pos] == ',') { pos++; continue; }
                    Expect(t, ref pos, ']');
                    return list;
                }
            }
            if (c == '"')
                return ParseString(t, ref pos);
            // A literal is the run of characters up to the next structural character or
            // whitespace, kept without further checking as the Raw text.
            int start = pos;
            while (pos < t.Length && "{}[],: \t\r\n".IndexOf(t[pos]) < 0) pos++;
            string raw = t.Substring(start, pos - start);
            // An empty run, such as a stray ':' where a value belongs, is rejected.
            if (raw.Length == 0)
                throw new ConnectorException("", "Invalid JSON at position " + start + ".");
            return new JsonLiteral(raw);
        }

        private static void Expect(string t, ref int pos, char c)
        {
            if (pos >= t.Length || t[pos] != c)
                throw new ConnectorException("", "Invalid JSON: '" + c + "' expected at position " + pos + ".");
            pos++;
        }

        private static string ParseString(string t, ref int pos)
        {
            Expect(t, ref pos, '"');
            StringBuilder sb = new StringBuilder();
            while (pos < t.Length && t[pos] != '"')
            {
                char c = t[pos++];
                if (c != '\\') { sb.Append(c); continue; }
                char e = t[pos++];
                switch (e)
                {
                    case 'n': sb.Append('\n'); break;
                    case 'r': sb.Append('\r'); break;
                    case 't': sb.Append('\t'); break;
                    case 'b': sb.Append('\b'); break;
                    case 'f': sb.Append('\f'); break;
                    case 'u': sb.Append((char)int.Parse(t.Substring(pos, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture)); pos += 4; break;
                    default: sb.Append(e); break;
                }
            }
            // The closing quote is required, so an unterminated string throws here.
            Expect(t, ref pos, '"');
            return sb.ToString();
        }
    }

    /// <summary>
    /// Turns an XML response into rows: the children of the elements at the path become values
    /// (an attribute as element@attribute).
    /// </summary>
    internal class XmlReader
    {
        private readonly IOperationContext context;
        private readonly IResultSink<ExecutionContext2> rows = new IResultSink<ExecutionContext2>();

        public XmlReader(IOperationContext context)
        {
            this.context = context;
        }

        public IResultSink<ExecutionContext2> GetRows() { return rows; }

        public void ReadRows(string text, string path)
        {
            // LoadXml throws on malformed text; no rows are added in that case.
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(text);
            // The path is an XPath evaluated from the document node.
            XmlNodeList nodes = doc.SelectNodes(path);
            if (nodes == null)
                return;
            foreach (XmlNode node in nodes)
            {
                RecordAdapter row = new RecordAdapter();
                // Only direct child elements are read: each gives child# with its InnerText (the
                // text of nested elements joined together) plus child@attribute# for each
                // attribute. Attributes of the selected node itself are not read.
                foreach (XmlNode child in node.ChildNodes)
                {
                    if (child.NodeType != XmlNodeType.Element)
                        continue;
                    row.SetValue(child.Name + "#", child.InnerText);
                    foreach (XmlAttribute a in child.Attributes)
                        row.SetValue(child.Name + "@" + a.Name + "#", a.Value);
                }
                // Rows accumulate across calls; nothing is emitted to the context.
                rows.Add(row);
            }
        }
    }
}
