// The part's XML-to-rows reader (written from its callers, XmlGetOperation and XmlGetRowsOperation):
// the request pushes the document's text into it; on Close it reads the document and hands rows
// to the operation, one row per repeat element (or per sub-repeat element inside it), named by
// the element and attribute paths below the repeat element.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using System.Xml;

    /// <summary>
    /// Is used in this order: the settings first, then the Push calls, then a single Close, which
    /// parses the text and walks it, delivering rows in pages.
    /// </summary>
    internal class DataPusher
    {
        /// <summary>The default format of aggregate values: the element's XML.</summary>
        public const string DefaultAggregateFormat = "XML";

        private readonly ConfigSource context;
        private readonly StringBuilder text = new StringBuilder();
        /// <summary>
        /// Collects values across the whole document, keyed by name with case ignored. It is never
        /// reset between rows, and Emit copies these values into rows that lack them.
        /// </summary>
        private readonly TypeMap<string, StringList<string>> found = new TypeMap<string, StringList<string>>(StringComparer.OrdinalIgnoreCase);
        private IConfigurable receiver;
        /// <summary>
        /// The number of rows held before they are handed on as one page.
        /// </summary>
        private int pageSize = 1000;
        private char delimiter = '/';
        private string prefix = "";
        private bool usePrefix = true;
        private bool vectorItems;
        private bool repeatOrder;
        private bool rowIfMissingSubRepeat = true;
        private bool indexParents = true;
        private bool allTags = true;
        private bool skipEmpty;
        private bool trimValues;
        private bool attributes = true;
        private global::ColumnMap elementMap = new global::ColumnMap();
        private global::ColumnMap arrayMap = new global::ColumnMap();
        private global::ColumnMap aggregateMap = new global::ColumnMap();
        private global::ColumnMap delimitedMap = new global::ColumnMap();
        private string aggregateFormat = DefaultAggregateFormat;
        private string fieldDelimiter = ",";
        private List<string> repeatPaths = new List<string>();
        private List<string> subRepeatPaths = new List<string>();
        private ItemList<ConfigReader> page = new ItemList<ConfigReader>();
        private bool closed;
        /// <summary>
        /// Is true only while Close is walking the document. A Close that arrives during that time
        /// sets stopped instead of starting again.
        /// </summary>
        private bool running;
        private bool stopped;
        /// <summary>
        /// Counts repeat elements across the whole document, so the first row gets 1.
        /// </summary>
        private int repeatIndex;
        private string contentType;

        public DataPusher(ConfigSource context) { this.context = context; }

        // --- settings ---
        public void SetReceiver(IConfigurable rows) { receiver = rows; }
        /// <summary>
        /// A size of zero or less falls back to 1000.
        /// </summary>
        public void SetPageSize(int size) { pageSize = size > 0 ? size : 1000; }
        public void SetVectorItems(bool value) { vectorItems = value; }
        public void SetSkipEmpty(bool value) { skipEmpty = value; }
        public void SetRepeatOrder(bool value) { repeatOrder = value; }
        public void SetTrimValues(bool value) { trimValues = value; }
        public void SetPathDelimiter(char value) { delimiter = value; }
        public void SetReadAttributes(bool value) { attributes = value; }
        public void SetIndexParents(bool value) { indexParents = value; }
        public void SetPushPrefix(string value) { prefix = value ?? ""; }
        /// <summary>
        /// This reads prefix as it is at call time, so call it after SetPushPrefix. A non-empty
        /// prefix turns usePrefix on whatever value is passed.
        /// </summary>
        public void SetOutputPrefix(bool value) { usePrefix = value || prefix.Length > 0; }
        public void SetRowIfMissingSubRepeat(bool value) { rowIfMissingSubRepeat = value; }
        public void SetArrayMap(global::ColumnMap map) { arrayMap = map; }
        public void SetAggregateMap(global::ColumnMap map) { aggregateMap = map; }
        public void SetAggregateFormat(string format) { aggregateFormat = format; }
        public void SetDelimitedMap(global::ColumnMap map) { delimitedMap = map; }
        public void SetFieldDelimiter(string value) { fieldDelimiter = value; }
        public void SetSubRepeatPaths(ItemList<string> paths) { subRepeatPaths = Normalize(paths); }

        /// <summary>Sets the absolute paths whose values are kept by name, the repeat paths, and whether every row carries every tag of its page.</summary>
        public void SetPaths(global::ColumnMap elements, ItemList<string> repeats, bool allRepeatElementTags)
        {
            elementMap = elements;
            repeatPaths = Normalize(repeats);
            // With no repeat paths, "/" matches only the document element (see IsRepeat), so the
            // whole document becomes a single row.
            if (repeatPaths.Count == 0) repeatPaths.Add("/");
            allTags = allRepeatElementTags;
        }

        /// <summary>The values found at the element-map paths, by their names.</summary>
        public TypeMap<string, StringList<string>> GetElementMapValues() => found;

        public void SetContentType(string value) { contentType = value; }

        /// <summary>
        /// Text pushed after Close is ignored.
        /// </summary>
        public void Push(string value) { if (!closed) text.Append(value); }

        public void Push(char[] chars, int offset, int count) { if (!closed) text.Append(chars, offset, count); }

        /// <summary>
        /// Reads the pushed document and hands its rows on. A second Close, also one from the
        /// receiver while rows are handed on (the receiver cancels), stops the reading.
        /// </summary>
        public void Close()
        {
            // The caller here is re-entering, for example a receiver inside PushRows. Setting
            // stopped makes Walk and Flush unwind.
            if (running) { stopped = true; return; }
            if (closed) return;
            closed = true;
            // A byte-order mark decoded into the text is not part of the document.
            string xml = text.ToString().TrimStart('\uFEFF');
            text.Length = 0;
            // Whitespace-only input produces no rows, and the receiver is never called.
            if (xml.Trim().Length == 0) return;
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            doc.XmlResolver = null;
            try
            {
                // DTDs are ignored, and no resolver is given, so external resources are not
                // fetched while loading.
                XmlReaderSettings settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null };
                using (XmlReader reader = XmlReader.Create(new System.IO.StringReader(xml), settings))
                {
                    doc.Load(reader);
                }
            }
            catch (XmlException e)
            {
                // Parse errors are rethrown as CacheException, carrying the parser's message.
                throw new CacheException("XMLGetOps", "Invalid XML: " + e.Message);
            }
            running = true;
            try
            {
                // The walk starts with an empty parent path, so the document element's path is "/"
                // plus its name.
                Walk(doc.DocumentElement, "", null, null, null);
                // Delivers the last page, which is usually not full.
                Flush();
            }
            finally
            {
                // Sits in finally, so running is cleared even when the receiver throws.
                running = false;
            }
        }

        /// <summary>
        /// Walks an element. record is the row being filled for the enclosing repeat element,
        /// recordPath its path; sub is the row of the enclosing sub-repeat element.
        /// </summary>
        private void Walk(XmlElement element, string parentPath, ConfigReader record, string recordPath, ConfigReader sub)
        {
            if (stopped) return;
            // The path is the absolute chain of element names, for example "/feed/entry/title".
            string path = parentPath + "/" + element.Name;
            string value = OwnText(element);

            // Runs for every element, whether or not it is inside a row, using its absolute path.
            KeepMapped(path, value);

            // Only the outermost repeat element starts a row. A repeat path nested inside a record
            // is read as an ordinary field because record is already set.
            if (record == null && IsRepeat(path))
            {
                ConfigReader row = new ConfigReader();
                repeatIndex++;
                if (repeatOrder) row.Add("repeatelementorder", StringUtil2.FromInt(repeatIndex));
                // The repeat element's own path is the record path, so its relative path is empty:
                // only its attributes are added, named "@attr".
                AddValues(element, row, path, path, value);
                bool hadSub = false;
                foreach (XmlNode child in element.ChildNodes)
                {
                    XmlElement e = child as XmlElement;
                    if (e == null) continue;
                    // Only direct children of the repeat element are checked against the
                    // sub-repeat paths.
                    if (subRepeatPaths.Contains(path + "/" + e.Name))
                    {
                        hadSub = true;
                        ConfigReader subRow = new ConfigReader();
                        AddValues(e, subRow, path, path + "/" + e.Name, OwnText(e));
                        foreach (XmlNode g in e.ChildNodes)
                        {
                            if (g is XmlElement) Walk((XmlElement)g, path + "/" + e.Name, row, path, subRow);
                        }
                        // Each sub row is a copy of the parent row at this moment, so it carries
                        // the attributes and earlier siblings but not later ones, plus the sub
                        // element's own values.
                        ConfigReader full = new ConfigReader(row);
                        full.CopyFrom(subRow);
                        Emit(full);
                    }
                    else
                    {
                        Walk(e, path, row, path, null);
                    }
                    // Stops after the current child once a re-entrant Close has set stopped.
                    if (stopped) return;
                }
                // Without sub-repeat paths, each repeat element gives one row. With them, the
                // repeat element's own row is emitted only when it had no sub-repeat child and
                // rowIfMissingSubRepeat is set.
                if (subRepeatPaths.Count == 0 || (!hadSub && rowIfMissingSubRepeat)) Emit(row);
                return;
            }

            if (record != null)
            {
                // Inside a sub-repeat element, values go to the sub row rather than the record.
                AddValues(element, sub ?? record, recordPath, path, value);
            }
            foreach (XmlNode child in element.ChildNodes)
            {
                if (child is XmlElement) Walk((XmlElement)child, path, record, recordPath, sub);
            }
        }

        /// <summary>Adds an element's text and attributes to a row, named by their path below the record.</summary>
        private void AddValues(XmlElement element, ConfigReader row, string recordPath, string path, string value)
        {
            // The name comes from the path below the record. For example, with record path
            // "/feed/entry" and path "/feed/entry/author/name", it is "author/name".
            string relative = path.Length > recordPath.Length ? path.Substring(recordPath.Length + 1) : "";
            string name = Name(relative);
            if (relative.Length > 0)
            {
                bool leaf = !HasElements(element);
                // An element with child elements and no own text adds nothing under its own name.
                // A leaf without text adds "", unless skipEmpty is set.
                if (value != null || leaf)
                {
                    if (!(skipEmpty && string.IsNullOrEmpty(value)))
                    {
                        AddValue(row, name, value ?? "");
                    }
                }
                // The aggregate map is keyed by relative path, and its value is the element's full
                // outer XML.
                object aggregate = aggregateMap.Get(relative);
                if (aggregate != null) AddValue(row, (string)aggregate, element.OuterXml);
                object delimited = delimitedMap.Get(relative);
                // Repeated occurrences are joined with fieldDelimiter. For example, two <tag>
                // elements holding a and b give "a,b". These values do not go through AddValue, so
                // they are not trimmed.
                if (delimited != null && value != null)
                {
                    string prev = row.Get((string)delimited);
                    row.Push((string)delimited, prev == null ? value : prev + fieldDelimiter + value);
                }
            }
            if (!attributes) return;
            foreach (XmlAttribute a in element.Attributes)
            {
                // Namespace declarations are not data.
                if (a.Name == "xmlns" || a.Name.StartsWith("xmlns:")) continue;
                // Attributes are named below the element's relative path, for example
                // "author/@id", or "@id" on the record element itself.
                string attr = relative.Length > 0 ? relative + "/@" + a.Name : "@" + a.Name;
                AddValue(row, Name(attr), a.Value);
            }
        }

        private void AddValue(ConfigReader row, string name, string value)
        {
            // Trimming applies to text, attributes and aggregate XML alike, because they all pass
            // through here.
            if (trimValues && value != null) value = value.Trim();
            // A repeated element adds one more value to the same name (an array).
            row.Add(name, value);
        }

        /// <summary>Keeps the values at the element-map and array-map paths by their names.</summary>
        private void KeepMapped(string path, string value)
        {
            // The element map is checked before the array map. Lookups use absolute paths, and
            // only elements with their own text are kept.
            object name = elementMap.Get(path) ?? arrayMap.Get(path);
            if (name == null || value == null) return;
            StringList<string> list = found.Get((string)name);
            if (list == null)
            {
                list = new StringList<string>();
                found.Put((string)name, list);
            }
            // Values are appended in document order, so index 0 is the first occurrence.
            list.Add(value);
        }

        private void Emit(ConfigReader row)
        {
            // A row that lacks a mapped name gets the document-level values found so far.
            // Array-map names get every value; other names get only the first.
            foreach (KeyValuePair<string, StringList<string>> f in found)
            {
                if (row.Count(f.Key) == 0)
                {
                    if (arrayMap.ContainsKey(PathOf(arrayMap, f.Key))) foreach (string v in f.Value) row.Add(f.Key, v);
                    else row.Add(f.Key, f.Value[0]);
                }
            }
            page.Add(row);
            // A full page is handed on during the walk, not only at the end.
            if (page.Count >= pageSize) Flush();
        }

        private static object PathOf(global::ColumnMap map, string name)
        {
            // Finds the path by looking up a name in reverse. "" means the name was not found.
            foreach (KeyValuePair<object, object> e in map) if (string.Equals((string)e.Value, name, StringComparison.OrdinalIgnoreCase)) return e.Key;
            return "";
        }

        /// <summary>Hands the rows held so far to the receiver.</summary>
        private void Flush()
        {
            // After a stop, the rows still held are never delivered.
            if (page.Count == 0 || stopped) return;
            ItemList<ConfigReader> rows = page;
            // The page is replaced before PushRows, so anything the receiver triggers starts from
            // an empty page.
            page = new ItemList<ConfigReader>();
            if (allTags)
            {
                List<string> names = new List<string>();
                foreach (ConfigReader r in rows) foreach (string n in r.GetNames()) if (!names.Contains(n)) names.Add(n);
                // Missing names are filled with "" within this page only, so different pages can
                // carry different sets of names.
                foreach (ConfigReader r in rows) foreach (string n in names) if (r.Count(n) == 0) r.Add(n, "");
            }
            if (receiver != null) receiver.PushRows(rows);
        }

        private string Name(string relative)
        {
            // For example, a delimiter of '_' turns "author/name" into "author_name". The '@' of
            // attribute names stays.
            string name = delimiter == '/' ? relative : relative.Replace('/', delimiter);
            return usePrefix ? prefix + name : name;
        }

        private bool IsRepeat(string path) => repeatPaths.Contains(path) || (repeatPaths.Contains("/") && path.LastIndexOf('/') == 0);

        private static bool HasElements(XmlElement e)
        {
            foreach (XmlNode n in e.ChildNodes) if (n is XmlElement) return true;
            return false;
        }

        /// <summary>The element's own text (not its children's), or null when it has none.</summary>
        private static string OwnText(XmlElement e)
        {
            StringBuilder sb = null;
            foreach (XmlNode n in e.ChildNodes)
            {
                if (n.NodeType == XmlNodeType.Text || n.NodeType == XmlNodeType.CDATA || n.NodeType == XmlNodeType.SignificantWhitespace)
                {
                    (sb = sb ?? new StringBuilder()).Append(n.Value);
                }
            }
            if (sb == null) return null;
            string s = sb.ToString();
            // Whitespace-only text next to child elements counts as none, which treats it as
            // indentation. On a leaf, such whitespace is kept.
            return s.Trim().Length == 0 && HasElements(e) ? null : s;
        }

        private static List<string> Normalize(ItemList<string> paths)
        {
            List<string> list = new List<string>();
            if (paths == null) return list;
            foreach (string p in paths)
            {
                if (string.IsNullOrEmpty(p)) continue;
                string q = p.Trim();
                // For example, "feed/entry/" becomes "/feed/entry". A path that is only whitespace
                // becomes "/".
                if (q != "/") q = "/" + q.Trim('/');
                list.Add(q);
            }
            return list;
        }
    }
}
