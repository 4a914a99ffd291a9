using System;

namespace ODataProvider {
	/// <summary>
	/// Parses XML into rows of items by mapping element and attribute xpaths to output columns.
	/// Receives the parser events and collects the values for each repeating element.
	/// </summary>	
	internal class XmlItemReader : IXmlEventHandler {

		/// <summary>
		/// Keys are xpaths; values are the mapped output column names.
		/// </summary>
		private NameValueStore columnMap;

		/// <summary>
		/// Keys are xpaths without indexes; values are the mapped output column names.
		/// </summary>
		private NameValueStore plainColumnMap;

		/// <summary>
		/// Keys are xpaths whose values are joined into one column; values are the column names.
		/// </summary>
		private NameValueStore joinedColumnMap;

		/// <summary>
		/// Keys are xpaths; values are the columns that receive the nested fragment.
		/// </summary>
		private NameValueStore wrapperNames;

		/// <summary>
		/// The xpath of the current repeating element. 
		/// </summary>
		protected internal string currentPath;

		/// <summary>
		/// The xpath of the current value group. Set in OnStartElement and cleared in OnEndElement. 
		/// </summary>
		protected internal string valueGroupPath;

		/// <summary>
		/// Wildcard xpath of the repeating element when the root path ends with "/*".
		/// </summary>
		protected internal string repeatXPath;

		private JsonObjectBuilder jsonObject;

		private JsonArrayBuilder jsonArray;

		/// <summary>
		/// Context used to create new items (records).
		/// </summary>
		protected internal CommandArguments itemContext;

		/// <summary>
		/// The underlying XML parser.
		/// </summary>
		internal MetadataReader xmlReader;

		/// <summary>
		/// Receives the items as they are created. May be null.
		/// </summary>
		protected internal IJsonReaderEvents itemSink;

		/// <summary>
		/// Exception caught while parsing; thrown on the next call.
		/// </summary>
		protected internal System.Exception parseError;

		private string expectedRoot = null;

		private string charset = "utf-8";

		protected internal StringDictionary<string, ItemCollection<string>> pendingValues = new StringDictionary<string, ItemCollection<string>>();

		private ObjectList2 rootPaths = new ObjectList2();

		private ObjectList2 excludedPaths = new ObjectList2();

		private ObjectList2 wildcardRootPaths = new ObjectList2();

		private string valueSeparator = ",";

		private int outputFormat = XmlOutput;

		private bool cacheContent = false;

		private bool includeUnmapped = true;

		private bool useIndexedPath = true;

		private char pathSeparator = '_';

		private string namePrefix = null;

		private bool includeElementOrder = false;

		private bool includeElementName = false;

		private string elementNameColumn = "xml:repeatElementName";

		private bool lowerCaseNames = true;

		private int batchSize = -1;

		private bool keepBrackets = false;

		private bool skipEmptyRepeats = true;

		private bool trackParents = false;

		private bool preserveWhitespace = true;

		private bool keepFirstValue = false;

		protected internal NameValueStore elementIndexes = new NameValueStore();

		protected internal EventQueue resultRows = new EventQueue();

		protected internal EventQueue pendingRows = new EventQueue();

		protected internal EventQueue currentRow = new EventQueue();

		protected internal EventQueue currentValueRow = new EventQueue();

		protected internal CamlStringBuilder currentValueText = new CamlStringBuilder();

		protected internal bool isNullValue = false;

		protected internal CamlStringBuilder indexedPath = new CamlStringBuilder(1024);

		protected internal CamlStringBuilder plainPath = new CamlStringBuilder(1024);

		protected internal CamlStringBuilder wildcardPath = new CamlStringBuilder(1024);

		protected internal int[] indexedPathMarks = new int[64];

		protected internal int[] plainPathMarks = new int[64];

		protected internal int[] wildcardPathMarks = new int[64];

		private int depth = -1;

		private NameValueStore ignoredPaths = new NameValueStore();

		protected internal string currentPrefix = "";

		private string joinPath = "";

		protected internal bool inRepeatGroup = false;

		protected internal bool inValueGroup = false;

		internal StringDictionary<string, CamlStringBuilder> deferredValues = new StringDictionary<string, CamlStringBuilder>();

		internal StringDictionary<string, CamlStringBuilder> repeatValues = new StringDictionary<string, CamlStringBuilder>();

		internal StringDictionary<string, CamlStringBuilder> groupedValues = new StringDictionary<string, CamlStringBuilder>();

		private string attributePredicate = "";

		private bool inWrapper = false;

		private CamlStringBuilder wrapperPath = new CamlStringBuilder(1024);

		protected internal ItemCollection<int> attributeMarks = new ItemCollection<int>();

		protected internal ValueList<NameValueStore> levelMaps = new ValueList<NameValueStore>();

		protected internal int levelDepth = 0;

		protected internal int childCount = 0;

		protected internal int occurrenceIndex = 0;

		protected internal bool useNamespacePrefix = false;

		private string repeatElementName = "";

		private NameValueStore parentPaths = new NameValueStore();

		private bool hasExcludedPaths = false;

		private bool hasWildcardRoots = false;

		private bool hasColumnMap = false;

		private bool hasPlainColumnMap = false;

		private bool hasWrapperNames = false;

		private bool hasJoinedColumns = false;

		private bool hasAttributePredicates = false;

		private bool pendingApplied = false;

		protected internal NameValueStore columnIndexes = new NameValueStore();

		internal ValueList<BuilderState> pendingItems = null;

		internal ItemCollection<int> openNullIndexes = new ItemCollection<int>();

		internal bool hasOpenNull = false;

		/// <summary>
		/// Initializes the parser.
		/// </summary>
		/// <param name="context">Context used to create new items (records).</param>
		public XmlItemReader(CommandArguments context) {
			// Items are created through the context, so parsing cannot proceed without it.
			if (context == null) {
				throw new CompileException("MIRORELXmlBase", "The context must be specified for MIRORELXmlBase to create items.");
			}
			itemContext = context;
		}

		/// <summary>
		/// Parses the XML using a single repeating element path.
		/// </summary>
		/// <param name="xml">The XML text.</param>
		/// <param name="rootPath">The xpath of the repeating element.</param>
		public void ReadXml(string xml, string rootPath) {
			ReadXmlPath(xml, (NameValueStore) null, rootPath, true);
		}

		/// <summary>
		/// Parses the XML using a single repeating element path and a column map.
		/// </summary>
		/// <param name="xml">The XML text.</param>
		/// <param name="columns">Maps xpaths to output columns. May be null.</param>
		/// <param name="rootPath">The xpath of the repeating element.</param>
		/// <param name="includeAll">True if unmapped elements are output too.</param>
		public void ReadXmlPath(string xml, NameValueStore columns, string rootPath, bool includeAll) {
			ValueList<string> roots = new ValueList<string>();
			roots.Add(rootPath);
			ReadXmlDocument(xml, columns, roots, includeAll);
		}

		/// <summary>
		/// Parses the XML using a list of repeating element paths and a column map. 
		/// </summary>
		/// <param name="xml">The XML text.</param>
		/// <param name="columns">Maps xpaths to output columns. May be null.</param>
		/// <param name="roots">The xpaths of the repeating elements.</param>
		/// <param name="includeAll">True if unmapped elements are output too.</param>
		public void ReadXmlDocument(string xml, NameValueStore columns, ValueList<string> roots, bool includeAll) {
			StartDocument(columns, roots, includeAll);
			FeedString(xml);
			FinishRow();
		}

		/// <summary>
		/// Prepares the parser with a column map and an optional repeating element path. 
		/// </summary>
		public void SetRootPath(NameValueStore columns, string rootPath, bool includeAll) {
			ValueList<string> roots = new ValueList<string>();
			if (rootPath.Length > 0) roots.Add(rootPath);
			StartDocument(columns, roots, includeAll);
		}

		/// <summary>
		/// Called before the XML is fed in to load up the maps and create the parser.
		/// </summary>
		/// <param name="columns">Maps xpaths to output columns. May be null.</param>
		/// <param name="roots">The xpaths of the repeating elements. Empty or "/" means the document root.</param>
		/// <param name="includeAll">True if unmapped elements are output too.</param>
		public void StartDocument(NameValueStore columns, ValueList<string> roots, bool includeAll) {
			xmlReader = new MetadataReader(this);
			xmlReader.SetFlag(false);
			xmlReader.SetOptionA(false);
			xmlReader.ConvertValue("CacheContent=False");
			xmlReader.ConvertValue("Charset=" + charset);
			xmlReader.ConvertValue("StringProcessingOptions=1");
			xmlReader.ConvertValue("DisableEvalEntityEvent=True");
			xmlReader.ConvertValue("PreserveWhitespace=" + preserveWhitespace);
			includeUnmapped = includeAll;
			columnMap = BuildNameMap(columns, null, true);
			// With no root, or with "/", the whole document is one repeating element and is
			// already open.
			if (roots.G() == 0 || roots.Cy(0).Equals("/")) {
				rootPaths.Add("/");
				currentPath = "/";
				inRepeatGroup = true;
			} else {
				ColumnEnumerator<string> rootEnumerator = roots.b();
				try {
					while (rootEnumerator.MoveNext()) {
						string root = rootEnumerator.Current;
						if (root.EndsWith("/*")) {
							wildcardRootPaths.Add(root);
						} else { 
							rootPaths.Add(NormalizePath(root));
						}
					}
				} finally {
					if (rootEnumerator != null) {
						((IDisposable) rootEnumerator).Dispose();
					}
				}
			}
			resultRows.Clear();
			pendingRows.Clear();
			pendingItems = null;
			pendingApplied = false;
			// These flags are computed once per document, so that element events can skip lookups
			// in empty maps.
			hasExcludedPaths = excludedPaths.h() > 0;
			hasWildcardRoots = wildcardRootPaths.h() > 0;
			hasColumnMap = columnMap != null && columnMap.e() > 0;
			hasPlainColumnMap = plainColumnMap != null && plainColumnMap.e() > 0;
			hasWrapperNames = wrapperNames != null && wrapperNames.e() > 0;
			hasJoinedColumns = joinedColumnMap != null && joinedColumnMap.e() > 0;
		}

		/// <summary>
		/// Feeds a block of characters to the parser.
		/// </summary>
		public void FeedChars(char[] buffer, int offset, int count) {
			ThrowParseError();

			// A markup type that has been set but does not contain "xml" is rejected before any
			// parsing.
			if (expectedRoot != null && !expectedRoot.Contains("xml")) {
				throw ErrorFactory2.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[] { expectedRoot });
			}
			try {
				xmlReader.WriteChars(buffer, offset, count);
			}
			catch (Exception ex) {
				// Parser errors that mention invalid XML are rephrased for the caller. Other
				// errors are wrapped with the same code.
				if (StringHelper.GetMessage(ex).Contains("Invalid XML")) {
					throw ErrorFactory2.Create("500", "{0} Expected xml, but could not parse the response.", new object[] { StringHelper.GetMessage(ex) });
				}
				else {
					throw new CompileException("500", StringHelper.GetMessage(ex));
				}
			}
		}

		/// <summary>
		/// Feeds an XML string to the parser.
		/// </summary>
		/// <param name="xml">The XML text.</param>
		public void FeedString(string xml) {
			ThrowParseError();

			if (expectedRoot != null && !expectedRoot.Contains("xml")) {
				throw ErrorFactory2.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[] { expectedRoot });
			}
			try {
				xmlReader.SetValue(xml);
			}
			catch (Exception ex) {
				if (StringHelper.GetMessage(ex).Contains("Invalid XML")) {
					throw ErrorFactory2.Create("500", "{0} Expected xml, but could not parse the response.", new object[] { StringHelper.GetMessage(ex) });
				}
				else {
					throw new CompileException("500", StringHelper.GetMessage(ex));
				}
			}
		}

		/// <summary>
		/// Adds the row that is still open and outputs all collected rows.
		/// </summary>
		public void FinishRow() {
			ThrowParseError();
			
			// A row still open when the document ends is copied into the results, so that its
			// values are not lost.
			if (currentRow.F() > 0) {
				EventQueue row = new EventQueue();
				row.vv(currentRow);
				resultRows.Add(row);
				currentRow.Clear();
			}
			FlushRows(false);
		}

		/// <summary>
		/// Sets whether the rows are passed to the items as they are, with the column indexes.
		/// </summary>
		public void SetCacheContent(bool value) {
			cacheContent = value;
		}

		/// <summary>
		/// Returns whether the rows are passed to the items as they are.
		/// </summary>
		public bool IsCacheContent() {
			return cacheContent;
		}

		/// <summary>
		/// Sets the expected markup type; it must contain "xml" if set.
		/// </summary>
		public void SetExpectedRoot(string value) {
			expectedRoot = value;
		}

		/// <summary>
		/// Sets whether xpaths include the occurrence indexes of repeated elements.
		/// </summary>
		public void SetIndexedPath(bool value) {
			useIndexedPath = value;
		}

		/// <summary>
		/// Adds xpaths whose elements are collected as a value group.
		/// </summary>
		public void AddExcludedPaths(ValueList<string> paths) {
			ColumnEnumerator<string> pathEnumerator = paths.b();
			try {
				while (pathEnumerator.MoveNext()) {
					excludedPaths.Add(NormalizePath(pathEnumerator.Current));
				}
			} finally {
				if (pathEnumerator != null) {
					((IDisposable) pathEnumerator).Dispose();
				}
			}
		}

		/// <summary>
		/// Sets the map from xpaths to the columns that receive the whole nested fragment.
		/// </summary>
		public void SetWrapperNames(NameValueStore names) {
			wrapperNames = names;
		}

		/// <summary>
		/// Sets the output format of nested fragments ("xml" or "json").
		/// </summary>
		public void SetNameCase(string format) {
			format = format.ToLower();
			if (format.Equals(XmlFormat)) {
				outputFormat = XmlOutput;
			} else if (format.Equals(JsonFormat)) {
				outputFormat = JsonOutput;
			}
		}

		/// <summary>
		/// Sets whether the xml:repeatElementOrder column is added for each value.
		/// </summary>
		public void SetIncludeElementOrder(bool value) {
			includeElementOrder = value;
		}

		/// <summary>
		/// Sets whether repeating elements without values are still output.
		/// </summary>
		public void SetSkipEmptyRepeats(bool value) {
			skipEmptyRepeats = value;
		}

		/// <summary>
		/// Sets the character encoding passed to the parser.
		/// </summary>
		/// <param name="value">The encoding. By default, the value is UTF-8.</param>
		public void SetCharset(string value) {
			charset = value;
		}

		/// <summary>
		/// Sets the receiver of the created items.
		/// </summary>
		public void SetItemSink(IJsonReaderEvents sink) {
			itemSink = sink;
		}

		/// <summary>
		/// Makes an xpath uniform: slashes instead of backslashes, a leading slash, no trailing slash,
		/// no namespace prefixes, and no whitespace or &quot; in the last predicate.
		/// </summary>
		/// <param name="path">XPath to normalize.</param>
		/// <returns>Normalized xpath.</returns>
		public string NormalizePath(string path) {
			if (path.Length <= 0) {
				return "";
			}
			path = path.Replace("\\", "/");
			if (!path.StartsWith("/")) {
				path = "/" + path;
			}
			if (path.EndsWith("/")) {
				path = TextHelper.Substring(path, 0, path.Length-1);
			}
			// "[0]" is the first occurrence, which has no index in the tracked paths, so it is
			// removed to match them.
			path = path.Replace("[0]", "");
			string[] segments = StringHelper.sZ(path, "/");

			path = "";
			for (int index = 0; index < segments.Length; index++) {
				if (!StringHelper.IsNullOrEmpty(segments[index])) {
					int colon = segments[index].IndexOf(':');
					string segment = segments[index];
					// Only the last segment can carry a predicate. Whitespace and &quot; are
					// removed from it so that it compares equal to the predicate built from
					// attributes.
					if (index == segments.Length - 1 && segments[index].IndexOf('[') > 0) {
						int bracket = segments[index].IndexOf('[');
						colon = segment.IndexOf(':', 0, bracket);
						path = path + "/" + TextHelper.Substring(segment, colon+1, bracket);
						string predicate = StringHelper.jn(TextHelper.Substring(segment, bracket), "\\s+|&quot;", "");
						path += predicate;
					}
					else {
						path = path + "/" + TextHelper.Substring(segment, colon+1, segment.Length);
					}
				}
			}
			return path;
		}

		/// <summary>
		/// Builds a map with normalized xpaths as keys. Keys that held "[0]" are recorded in the
		/// second map with their original form.
		/// </summary>
		public NameValueStore BuildNameMap(NameValueStore source, NameValueStore qualifiedPaths, bool checkPredicates) {
			NameValueStore result = new NameValueStore();
			if (source == null) {
				return result;
			}
			KeyEnumerator keys = source.i();
			while (keys.Dn()) {
				string key = (string) keys.DS();
				string value = (string) source.r(key);
				string path = NormalizePath(key);

				result.s(path, value);
				if (qualifiedPaths != null && key.IndexOf("[0]") > 0) {
					qualifiedPaths.s(path, key);
				}
				// Predicate detection looks only at the last segment, matching where NormalizePath
				// keeps predicates.
				if (checkPredicates && !hasAttributePredicates && TextHelper.Substring(path, path.LastIndexOf('/')).Contains("[@")) {
					hasAttributePredicates = true;
				}
			}
			return result;
		}

		/// <summary>
		/// Throws the exception that was caught while parsing, if any.
		/// </summary>
		private void ThrowParseError() {
			if (parseError != null) {
				// Errors caught during parsing are rethrown on the next public call, because the
				// parser callbacks cannot throw through to the caller.
				if (parseError is CompileException) {
					throw (CompileException) parseError;
				}
				throw new CompileException("XML parsing error.", StringHelper.GetMessage(parseError));
			}
		}

		/// <summary>
		/// Maps the output column names to their cell indexes in the rows.
		/// </summary>	
		private NameValueStore GetColumnIndexes() {
			KeyEnumerator paths = elementIndexes.i();
			while (paths.Dn()) {
				string path = (string) paths.DS();
				int index = (int) elementIndexes.r(path);
				string column;

				if (hasColumnMap && columnMap.ContainsKey(path)) {
					column = (string) columnMap.r(path);
				} else if (hasPlainColumnMap && plainColumnMap.ContainsKey(path)) {
					column = (string) plainColumnMap.r(path);
				} else if (hasWrapperNames && wrapperNames.ContainsKey(path)) {
					column = (string) wrapperNames.r(path);
				} else if (hasJoinedColumns && joinedColumnMap.ContainsKey(path)) {
					column = (string) joinedColumnMap.r(path);
				} else {
					column = path;
				}
				// Unless the rows are passed as they are, each part of the name around "@" is
				// converted separately, so the attribute marker survives.
				if (!IsCacheContent()) {
					if (column.IndexOf('@') > 0) {
						string[] parts = StringHelper.sZ(column, "@");
						CamlStringBuilder builder = new CamlStringBuilder();
						for (int part = 0; part < parts.Length; part++) {
							builder.vQ(StringHelper.DecodeXmlName(parts[part]));
							if (part < parts.Length - 1) {
								builder.vQ("@");
							}
						}
						column = builder.ToString();
					}
					else {
						column = StringHelper.DecodeXmlName(column);
					}
				}
				// The prefix is added only to names without a namespace colon.
				if (!StringHelper.IsNullOrEmpty(namePrefix) && column.IndexOf(':') < 0) {
					column = namePrefix + ":" + column;
				}
				if (lowerCaseNames && IsCacheContent()) {
					column = column.ToLower();
				}
				// The first path to produce a column name keeps the index. Later paths that map to
				// the same name are ignored.
				if (!columnIndexes.ContainsKey(column)) {
					columnIndexes.s(column, index);
				}
			}
			return columnIndexes;
		}

		/// <summary>
		/// Adds the values found outside the repeating elements to every collected row.
		/// </summary>
		private void ApplyPendingValues() {
			// Pending values are applied to the rows once per batch. Applying them twice would
			// duplicate them as lists.
			if (pendingApplied) {
				return;
			}
			for (int row = 0; row < resultRows.F(); row++) {
				KeyEnumerator columns = pendingValues.b();
				while (columns.Dn()) {
					string column = (string) columns.DS();
					foreach (string value in pendingValues.e(column)) {
						AddCell((EventQueue) resultRows.vS(row), column, value);
					}
				}
				if (hasJoinedColumns) {
					columns = deferredValues.b();
					while (columns.Dn()) {
						string column = (string) columns.DS();
						AddCell((EventQueue) resultRows.vS(row), column, deferredValues.e(column).ToString());
					}
				}
			}
			pendingApplied = true;
		}

		/// <summary>Creates items for the collected rows and passes them on.</summary>
		/// <param name="keepLast">True if the last row stays collected for the next call.</param>
		private void FlushRows(bool keepLast) {
			// Batching needs both a sink and a positive batch size. Otherwise each item is sent on
			// its own or created directly.
			bool batched = itemSink != null && batchSize > 0;
			object lastRow = null;
			int rowCount = resultRows.F();
			// With no rows, there is nothing to keep back.
			if (rowCount == 0) {
				keepLast = false;
			}
			if (keepLast) {
				lastRow = resultRows.vS(resultRows.F() - 1);
				rowCount--;
				// The held-back row receives the pending values with the next batch, not this one.
				resultRows.vf(rowCount);
			}
			ApplyPendingValues();
			NameValueStore indexes = GetColumnIndexes();

			if (batched) {
				pendingItems = new ValueList<BuilderState>();
			}

			for (int row = 0; row < rowCount; row++) {
				BuilderState item;
				if (batched) {
					item = itemContext.CreateItem();
				} else {
					item = itemContext.GetWorkItem();
				}
				if (IsCacheContent()) {
					item.SetReadOnly(true);
					item.SetRow((EventQueue) resultRows.vS(row));
					item.SetColumnMap(indexes);
				} else {
					item.Remove("*");
					BuilderState values = itemContext.CreateItem();
					KeyEnumerator columns = indexes.i();
					EventQueue cells = (EventQueue) resultRows.vS(row);
					int cellCount = cells.F();
					while (columns.Dn()) {
						string column = (string) columns.DS();
						int index = (int) indexes.r(column);
						// A column first seen in later rows has an index past the end of shorter
						// rows, so it is skipped for those rows.
						if (index >= cellCount) {
							continue;
						}
						if (cells.vS(index) is EventQueue) {
							values.SetValues(column, (EventQueue) cells.vS(index));
						} else {
							values.PutValue(column, (string) cells.vS(index));
						}
					}
					item.CopyFrom(values);
				}
				if (itemSink == null) {
					itemContext.PushResult();
				} else {
					if (!batched) {
						itemSink.OnEvent(itemContext);
					} else {
						pendingItems.Add(item);
					}
				}
			}
			if (batched) {
				itemSink.OnCollection(pendingItems);
			}
			// Column names that received new indexes are added to elementIndexes, so later rows
			// keep the same positions.
			if (indexes.e() > elementIndexes.e()) {
				KeyEnumerator names = indexes.i();
				while (names.Dn()) {
					string name = (string) names.DS();
					if (indexes.r(name) != null) {
						int index = (int) indexes.r(name);
						if (index >= elementIndexes.e()) {
							elementIndexes.s(name, index);
						}
					}
				}
			}
			// Only batched parsing clears the flushed rows. The pending values are then applied
			// again to the next batch.
			if (batchSize > 0) {
				resultRows.Clear();
				pendingApplied = false;
				if (keepLast) {
					resultRows.Add(lastRow);
				}
			}
		}

		/// <summary>
		/// Returns the pending batch of items, or builds items for all rows collected so far.
		/// </summary>
		public ValueList<BuilderState> GetItems() {
			// A batch built by FlushRows takes precedence. Otherwise the rows collected so far are
			// turned into items here.
			if (pendingItems != null && pendingItems.G() > 0) {
				return pendingItems;
			}
			ThrowParseError();
			
			if (currentRow.F() > 0) {
				EventQueue row = new EventQueue();
				row.vv(currentRow);
				resultRows.Add(row);
				currentRow.Clear();
			}
			ApplyPendingValues();
			NameValueStore indexes = GetColumnIndexes();
			pendingItems = new ValueList<BuilderState>();

			for (int rowIndex = 0; rowIndex < resultRows.F(); rowIndex++) {
				BuilderState item = itemContext.CreateItem();
				if (IsCacheContent()) {
					item.SetReadOnly(true);
					item.SetRow((EventQueue) resultRows.vS(rowIndex));
					item.SetColumnMap(indexes);
				} else {
					KeyEnumerator columns = indexes.i();
					EventQueue cells = (EventQueue) resultRows.vS(rowIndex);
					int cellCount = cells.F();
					while (columns.Dn()) {
						string column = (string) columns.DS();
						int index = (int) indexes.r(column);
						if (index >= cellCount) {
							continue;
						}
						if (cells.vS(index) is EventQueue) {
							item.SetValues(column, (EventQueue) cells.vS(index));
						} else {
							item.PutValue(column, (string) cells.vS(index));
						}
					}
				}
				pendingItems.Add(item);
			}
			return pendingItems;
		}

		/// <summary>Counts how often an element name occurs at the current level and appends the
		/// occurrence index to the indexed and wrapper paths.</summary>
		/// <param name="name">The element name.</param>
		private void TrackOccurrence(string name) {
			levelDepth++;
			int levelCount = levelMaps.G();
			// Levels deeper than the current one belong to elements that have closed, so their
			// counts are cleared and indexes restart under the new parent.
			if (levelCount < levelDepth) {
				levelMaps.Add(new NameValueStore());
			} else {
				if (levelDepth < levelCount) {
					for (int level = levelDepth; level < levelCount; level++) {
						levelMaps.Cy(level).Clear();
					}
				}
			}
			string path = useIndexedPath ? indexedPath.ToString() : plainPath.ToString();
			// The repeating element and value group paths get no index, so that every row and
			// group uses the same relative paths.
			if (path.Equals(currentPath) || excludedPaths.Contains(path)) {
				occurrenceIndex = 0;
				return;
			}
			if (useNamespacePrefix) {
				name = currentPrefix + ":" + name;
			}
			int occurrence = 0;
			NameValueStore counts = levelMaps.Cy(levelDepth-1);
			// The first occurrence is 0 and adds no suffix. Later ones append "[1]", "[2]" and so
			// on. For example, a second <b> under /a gives "/a/b[1]".
			if (counts.ContainsKey(name)) {
				occurrence = (int) counts.r(name);
				occurrence += 1;
				counts.s(name, occurrence);
			} else {
				counts.s(name, occurrence);
			}
			occurrenceIndex = occurrence;
			if (occurrenceIndex >= 1) {
				if (useIndexedPath) {
					indexedPath.vQ("[").vQ(occurrenceIndex).vQ("]");
				}
				if (inWrapper) {
					wrapperPath.vQ("[").vQ(occurrenceIndex).vQ("]");
				}
			}
		}

		/// <summary>
		/// Builds a column name from the current path relative to the repeating element or value group,
		/// replacing slashes and brackets with the path separator.
		/// </summary>
		private string GetRawColumnName(string name) {
			// The column name is the path relative to the repeating element or value group. For
			// example, with root "/r", "/r/a[1]/b" becomes "a_1_b", and dots are dropped.
			if (inValueGroup) { 
				if (valueGroupPath.Length <= plainPath.X()) {
					name = TextHelper.Substring(plainPath, currentPath.Length+1);
				}
			} else if (inRepeatGroup) { 
				int rootLength = currentPath.Length;
				// With the document root as the repeating element, only the leading slash is
				// removed.
				if (rootLength == 1 && currentPath.Equals("/")) {
					name = useIndexedPath ? TextHelper.Substring(indexedPath, rootLength) : TextHelper.Substring(plainPath, rootLength);
				} else if (rootLength < (useIndexedPath ? indexedPath.X() : plainPath.X())) {
					name = useIndexedPath ? TextHelper.Substring(indexedPath, rootLength+1) : TextHelper.Substring(plainPath, rootLength+1);
				}
			}

			char[] chars = new char[name.Length];
			int length = 0;
			for (int index = 0; index < name.Length; index++) {
				char current = name[index];
				if (current == '/' || (current == '[' && !keepBrackets)) {
					chars[length] = pathSeparator;
					length++;
				} else if (current != '.' && !(current == ']' && !keepBrackets)) {
					chars[length] = current;
					length++;
				}
			}
			return new string(chars, 0, length);
		}

		/// <summary>Appends text to the value of the current element.</summary>
		/// <param name="text">The text.</param>
		public void OnCharacters(string text) {
			// After the first error, further events are ignored so that the first error is the one
			// reported.
			if (parseError != null) {
				return; // Will get thrown in the consumer.
			}
			try {
				currentValueText.vQ(text);
			} catch (Exception ex) {
				parseError = ex;
			}
		}

		/// <summary>
		/// Called when an element starts. Extends the current paths, detects repeating elements,
		/// value groups and wrapped fragments, and adds the element's attributes.
		/// </summary>
		/// <param name="name">The tag name.</param>
		/// <param name="localName">The tag name; any prefix is removed.</param>
		/// <param name="qualifiedName">The tag name with the prefix.</param>
		/// <param name="isEmpty">True if this is a self-closing (empty) element tag.</param>
		public void OnStartElement(string name, string localName, string qualifiedName, bool isEmpty) {
			if (parseError != null) {
				return; // Will get thrown in the consumer.
			}
			isNullValue = isEmpty;
			// The mark arrays are doubled before depth is incremented, so that the new level
			// always has a slot.
			if (depth == indexedPathMarks.Length-1) {
				GrowDepthArrays();
			}
			if (useNamespacePrefix) {
				int prefixEnd = qualifiedName.IndexOf(':');
				if (prefixEnd > 0) {
					currentPrefix = TextHelper.Substring(qualifiedName, 0, prefixEnd);
				}
			}
			int colon = localName.IndexOf(':');
			if (colon > 0) {
				localName = TextHelper.Substring(localName, colon+1);
			}
			try {
				if (trackParents && includeUnmapped) {
					string parentPath = useIndexedPath ? indexedPath.ToString() : plainPath.ToString();
					if (!parentPaths.Contains(parentPath)) {
						parentPaths.s(parentPath, "");
					}
				}
				string wildcardRoot = "";
				if (hasWildcardRoots) {
					wildcardRoot = (useIndexedPath ? indexedPath.ToString() : plainPath.ToString()) + "/*";
				}
				// The path lengths are recorded before appending this element's segment, so the
				// end handler can truncate back to them.
				depth++;
				childCount = xmlReader.GetCountB();
				plainPathMarks[depth] = plainPath.X();
				plainPath.vQ("/").vQ(localName);
				if (useIndexedPath) {
					indexedPathMarks[depth] = indexedPath.X();
					indexedPath.vQ("/").vQ(localName);
				}
				if (hasWildcardRoots) {
					wildcardPathMarks[depth] = wildcardPath.X();
					wildcardPath.vQ("/").vQ(localName);
				}
				if (inWrapper) {
					attributeMarks.Add(wrapperPath.X());
					wrapperPath.vQ("/").vQ(useNamespacePrefix ? currentPrefix + ":" : "").vQ(localName);
				}
				if (hasJoinedColumns) {
					joinPath = useIndexedPath ? indexedPath.ToString() : plainPath.ToString();
				}
				// The occurrence index must be appended to the indexed path before the root and
				// column lookups below. Otherwise repeated siblings would collide on one path.
				if (useIndexedPath || inWrapper) {
					TrackOccurrence(localName);
				}
				string path = plainPath.ToString();
				if (!inRepeatGroup) {
					if (hasWildcardRoots && wildcardRootPaths.Contains(wildcardRoot)) {
						repeatXPath = wildcardRoot;
						// On entering a wildcard repeating element, the wildcard path is reset to
						// the root pattern and its marks are copied from the indexed marks.
						// Truncation at the end then returns to consistent lengths.
						wildcardPath.V(0);
						wildcardPathMarks = new int[indexedPathMarks.Length];
						for (int level = 0; level <= depth; level++) {
							wildcardPathMarks[level] = indexedPathMarks[level];
						}
						wildcardPath.vQ(wildcardRoot);
						currentPath = path;
						occurrenceIndex = 0;
						inRepeatGroup = true;
						repeatElementName = localName;
					} else if (rootPaths.Contains(path) || (useIndexedPath && rootPaths.Contains(indexedPath.ToString()))) {
						inRepeatGroup = true;
						repeatElementName = localName;
						currentPath = path;
						indexedPath.V(0);
						indexedPath.vQ(path);
						occurrenceIndex = 0;
					}
				}
				// A value group begins here. Its values go to a separate row that is merged into
				// the repeating row when the group ends.
				if (hasExcludedPaths && excludedPaths.Contains(path)) {
					inValueGroup = true;
					valueGroupPath = path;
					occurrenceIndex = 0;
				}
				// Only one fragment is wrapped at a time. Nested matches inside an open wrapper
				// are written into the fragment rather than starting a new one.
				if (hasWrapperNames && !inWrapper && inRepeatGroup) {
					if (wrapperNames.ContainsKey(path) || wrapperNames.ContainsKey(wildcardPath.ToString())) {
						inWrapper = true;
						wrapperPath.V(0);
						attributeMarks.Clear();
						attributeMarks.Add(wrapperPath.X());
						wrapperPath.vQ("/").vQ(useNamespacePrefix ? currentPrefix + ":" : "").vQ(localName);
						if (!useIndexedPath) TrackOccurrence(localName);
						if(outputFormat == XmlOutput) {
							if(jsonObject == null) {
								jsonObject = new JsonObjectBuilder();
							} else {
								jsonObject.N();
							}
							jsonObject.Y(false);
						} else if(outputFormat == JsonOutput) {
						    if(jsonArray == null) {
								jsonArray = new JsonArrayBuilder();
							} else {
								jsonArray.m();
							}
							jsonArray.s(true);
						}
					}
				}
				for (int index = 0; index < childCount; index++) {
					string column = null;
					string indexedAttribute = (useIndexedPath ? indexedPath.ToString() : path) + "@" + xmlReader.GetNameB(index);
					string plainAttribute = path + "@" + xmlReader.GetNameB(index);
					string joinAttribute = hasJoinedColumns ? joinPath + "@" + xmlReader.GetNameB(index) : "";

					// A mapped attribute outside any repeating element is kept in pendingValues.
					// It is added to every row later, so column is cleared to avoid adding it now.
					if (hasColumnMap && columnMap.ContainsKey(indexedAttribute)) {
						if (!inRepeatGroup) {
							column = (string) columnMap.r(indexedAttribute);
							if (!pendingValues.ContainsKey(column)) {
								pendingValues.O(column, new ItemCollection<string>());
							}
							pendingValues.e(column).Add(xmlReader.GetDescriptionB(index));
							column = null;
						} else {
							column = indexedAttribute;
						}
					} else if (hasColumnMap && inValueGroup && columnMap.ContainsKey(path)) {
						column = plainAttribute;
					} else if (hasJoinedColumns && (joinedColumnMap.ContainsKey(joinAttribute) || (joinedColumnMap.ContainsKey(plainAttribute) && !ignoredPaths.ContainsKey(plainAttribute)))) {
						column = joinAttribute;
						if (StringHelper.IsNullOrEmpty((string) joinedColumnMap.r(joinAttribute))) {
							column = plainAttribute;
						}
						if (inValueGroup) {
							if (groupedValues.ContainsKey(column)) {
								groupedValues.e(column).vQ(valueSeparator).vQ(xmlReader.GetDescriptionB(index));
							} else {
								groupedValues.O(column, new CamlStringBuilder(xmlReader.GetDescriptionB(index)));
							}
						} else if (inRepeatGroup) {
							if (repeatValues.ContainsKey(column)) {
								repeatValues.e(column).vQ(valueSeparator).vQ(xmlReader.GetDescriptionB(index));
							} else {
								repeatValues.O(column, new CamlStringBuilder(xmlReader.GetDescriptionB(index)));
							}
						} else {
							if (deferredValues.ContainsKey(column)) {
								deferredValues.e(column).vQ(valueSeparator).vQ(xmlReader.GetDescriptionB(index));
							} else {
								deferredValues.O(column, new CamlStringBuilder(xmlReader.GetDescriptionB(index)));
							}
						}
						column = null;
					} else {
						if ((includeUnmapped || inWrapper) && inRepeatGroup) {
							column = GetRawColumnName("/") + "@" + xmlReader.GetNameB(index);
							if (useNamespacePrefix && !StringHelper.IsNullOrEmpty(currentPrefix)) {
								column = currentPrefix + ":" + column;
							}
						}
					}
					if (column != null) {
						if (!inWrapper) {
							AddValue(column, xmlReader.GetDescriptionB(index));
						} else if (outputFormat == XmlOutput) {
							AddWrapperValue(wrapperPath.ToString() + "@" + xmlReader.GetNameB(index), xmlReader.GetDescriptionB(index));
						}
					}
					// A matching attribute predicate such as "[@type=x]" is remembered, so the end
					// handler can look up the element's value under the path with the predicate.
					if (hasAttributePredicates) {
						string predicate = "[@" + xmlReader.GetNameB(index) + "=" + xmlReader.GetDescriptionB(index) + "]";
						indexedAttribute = (useIndexedPath ? indexedPath.ToString() : path) + predicate;
						plainAttribute = path + predicate;
						if (columnMap.ContainsKey(indexedAttribute) || columnMap.ContainsKey(plainAttribute)) {
							attributePredicate = predicate;
						}
					}
				}
          	} catch (Exception ex) {
				parseError = ex;
			}
			// Text collected before this tag belongs to the parent and is discarded, so that the
			// element's value starts empty.
			currentValueText.V(0);
		}

		/// <summary>Called when an element ends. Adds the element's value and closes the row
		/// or value group when its element ends.</summary>
		/// <param name="name">The tag name.</param>
		/// <param name="localName">The tag name; any prefix is removed.</param>
		/// <param name="qualifiedName">The tag name with the prefix.</param>
		/// <param name="isEmpty">True if this is a self-closing (empty) element tag.</param>
		public void OnEndElement(string name, string localName, string qualifiedName, bool isEmpty) {
			if (parseError != null) {
				return; // Will get thrown in the consumer.
			}
			// This mirrors the levelDepth increment in TrackOccurrence, which runs under the same
			// condition.
			if (useIndexedPath || inWrapper) {
				levelDepth--;
			}
			if (localName.IndexOf(':') > 0) {
				localName = TextHelper.Substring(localName, localName.IndexOf(':')+1);
			}
			string path = plainPath.ToString();
			string lookupPath = useIndexedPath ? indexedPath.ToString() : path;
			string orderValue = "";
			try {
				string column = null;
				if (hasColumnMap && columnMap.ContainsKey(lookupPath)) {
					column = ResolveMappedPath(columnMap, lookupPath);
					if (includeElementOrder) {
						orderValue = (string) columnMap.r(lookupPath);
					}
				} else if (hasPlainColumnMap && plainColumnMap.ContainsKey(path)) {
					column = ResolveMappedPath(plainColumnMap, path);
					if (includeElementOrder) {
						orderValue = (string) plainColumnMap.r(path);
					}
				} else if (hasJoinedColumns && (joinedColumnMap.ContainsKey(joinPath) || (joinedColumnMap.ContainsKey(path) && !ignoredPaths.ContainsKey(path)))) {
					column = joinPath;
					if (StringHelper.IsNullOrEmpty((string) joinedColumnMap.r(joinPath))) {
						column = path;
					}
					if (inValueGroup) {
						if (groupedValues.ContainsKey(column)) {
							groupedValues.e(column).vQ(valueSeparator).vQ(isNullValue ? "[null]" : currentValueText.ToString());
						} else {
							groupedValues.O(column, new CamlStringBuilder(isNullValue ? "[null]" : currentValueText.ToString()));
						}
					} else if (inRepeatGroup) {
						if (repeatValues.ContainsKey(column)) {
							repeatValues.e(column).vQ(valueSeparator).vQ(isNullValue ? "[null]" : currentValueText.ToString());
						} else {
							repeatValues.O(column, new CamlStringBuilder(isNullValue ? "[null]" : currentValueText.ToString()));
						}
					} else {
						if (deferredValues.ContainsKey(column)) {
							deferredValues.e(column).vQ(valueSeparator).vQ(isNullValue ? "[null]" : currentValueText.ToString());
						} else {
							deferredValues.O(column, new CamlStringBuilder(isNullValue ? "[null]" : currentValueText.ToString()));
						}
					}
					column = null;
				} else if (hasColumnMap && inValueGroup && columnMap.ContainsKey(path))  {
					column = path;
					if (includeElementOrder) {
						orderValue = (string) columnMap.r(path);
					}
				} else if (hasColumnMap && inRepeatGroup && !StringHelper.IsNullOrEmpty(repeatXPath) && columnMap.ContainsKey(wildcardPath.ToString())) {
					column = wildcardPath.ToString();
					if (includeElementOrder) {
						orderValue = (string) columnMap.r(wildcardPath.ToString());
					}
				} else if (hasAttributePredicates && (columnMap.ContainsKey(lookupPath + attributePredicate) || columnMap.ContainsKey(path + attributePredicate))) {
					if (columnMap.ContainsKey(lookupPath + attributePredicate)) {
						column = ResolveMappedPath(columnMap, lookupPath + attributePredicate);
						if (includeElementOrder) {
							orderValue = (string) columnMap.r(lookupPath + attributePredicate);
						}
					} else {
						column = ResolveMappedPath(columnMap, path + attributePredicate);
						if (includeElementOrder) {
							orderValue = (string) columnMap.r(path + attributePredicate);
						}
					}
				} else if (includeUnmapped && inRepeatGroup) {
					if (!trackParents || !parentPaths.ContainsKey(lookupPath)) {
						column = GetRawColumnName("/"); // Raw path.
						// Strips the occurrence suffix so that repeated values share one column.
						if (currentValueText.X() > 0) {
							string suffix = "_" + StringHelper.Gj(occurrenceIndex);
							if (occurrenceIndex > 0 && column.EndsWith(suffix)) {
								column = TextHelper.Substring(column, 0, column.Length-suffix.Length);   
							}
						}
						if(useNamespacePrefix && !StringHelper.IsNullOrEmpty(currentPrefix)) {
							column = currentPrefix + ":" + column;
						}
						if (includeElementOrder) {
							orderValue = column;
						}
					}
				}
				// Inside a wrapper, values go into the fragment instead of the row. The fragment
				// itself becomes the cell when the wrapper closes.
				if (inWrapper) {
					AddWrapperValue(wrapperPath.ToString(), isNullValue ? null : currentValueText.ToString());
				} else if (column != null) {
					AddValue(column, isNullValue ? null : currentValueText.ToString());
					if (includeElementOrder) {
						AddValue("xml:repeatElementOrder", orderValue);
					}
				}

				// At the end of the repeating element, the collected row is completed.
				if (inRepeatGroup && path.Equals(currentPath)) {
					KeyEnumerator repeatColumns = repeatValues.b();
					while (repeatColumns.Dn()) {
						string repeatColumn = (string) repeatColumns.DS();
						AddValue(repeatColumn, repeatValues.e(repeatColumn).ToString());
					}
					repeatValues.Clear();
					inRepeatGroup = false;
					// Value groups were collected inside this repeating element. Each group
					// becomes its own row, which starts as a copy of the shared row with the
					// group's cells merged in.
					if (pendingRows.F() > 0) {
						// This pads the shared row to the current column count, so that cells
						// added later do not shift existing indexes.
						currentRow.vQ(elementIndexes.e());
						if (includeElementName) {
							AddValue(elementNameColumn, repeatElementName);
						}
						for (int rowIndex = 0; rowIndex < pendingRows.F(); rowIndex++) {
							EventQueue row = new EventQueue();
							EventQueue pending = (EventQueue) pendingRows.vS(rowIndex);
							row.vv(currentRow);
							int cellCount = pending.F();
							// A group row can have more cells than the shared row when the group
							// added columns. The copy is extended to that length before merging.
							if (cellCount > currentRow.F()) {
								row.vQ(cellCount);
							}
							for (int cell = 0; cell < cellCount; cell++) {
								// When both rows hold a value for a cell, they are combined into a
								// list. For example, "a" plus "b" becomes ["a","b"], and a list
								// plus "c" gets "c" appended.
								if (row.vS(cell) == null) {
									row.h(pending.vS(cell), cell);
								} else {
									if (pending.vS(cell) != null) {
										object existing = row.vS(cell);
										if (existing is EventQueue) {
											EventQueue copy = new EventQueue();
											copy.vv((EventQueue) existing);
											row.h(copy, cell);
											existing = copy;
											if (pending.vS(cell) is EventQueue) {
												((EventQueue) existing).vv((EventQueue) pending.vS(cell));
											} else {
												((EventQueue) existing).Add((string) pending.vS(cell));
											}
										} else {
											EventQueue values = new EventQueue();
											values.Add((string) existing);
											if (pending.vS(cell) is EventQueue) {
												values.vv((EventQueue) pending.vS(cell));
											} else {
												values.Add((string) pending.vS(cell));
											}
											row.h(values, cell);
										}
									}
								}
							}
							resultRows.Add(row);
						}
						// A fresh queue is assigned rather than cleared, because the group rows
						// already added to the results keep their own copies.
						pendingRows = new EventQueue();
					} else {
						// The row is output unless it is the empty parent of a wildcard repeating element.
						if((skipEmptyRepeats || !hasExcludedPaths) && (StringHelper.IsNullOrEmpty(repeatXPath) || !(currentPath + "/*").Equals(repeatXPath))) {
							currentRow.vQ(elementIndexes.e());
							if (includeElementName) {
								AddValue(elementNameColumn, repeatElementName);
							}
							resultRows.Add(currentRow);
						}
					}
					// When batching, rows are flushed once the count exceeds the batch size. The
					// last row is kept back so that values applied later still reach it.
					if (batchSize > 0 && resultRows.F() > batchSize) {
						FlushRows(true);
					}
					// The row object is replaced rather than cleared, because resultRows may now
					// hold a reference to the old one.
					currentRow = new EventQueue();
					openNullIndexes.Clear();
					hasOpenNull = false;
					if (!StringHelper.IsNullOrEmpty(repeatXPath)) {
						currentPath = TextHelper.Substring(repeatXPath, 0, repeatXPath.Length-2);
					}
				} else {
					// A value group closes only on the element that opened it. Its joined values
					// go into the group row, and the row waits in pendingRows until the repeating
					// element ends.
					if (inValueGroup && path.Equals(valueGroupPath)) {
						KeyEnumerator groupColumns = groupedValues.b();
						while (groupColumns.Dn()) {
							string groupColumn = (string) groupColumns.DS();
							AddValue(groupColumn, groupedValues.e(groupColumn).ToString());
						}
						groupedValues.Clear();
						inValueGroup = false;
						valueGroupPath = "";
						pendingRows.Add(currentValueRow);
						currentValueRow = new EventQueue();
						openNullIndexes.Clear();
						hasOpenNull = false;
					}
				}
			} catch (Exception ex) {
				parseError = ex;
			}
			// The closing tag must match the last segment appended by the start handler; otherwise
			// the paths no longer line up with the nesting and parsing stops with an error on the
			// next call.
			if (!TextHelper.Substring(plainPath, plainPathMarks[depth]+1).Equals(localName)) {
				parseError = new CompileException("MIRORELXmlBaseFireEndElement", "Unbalanced element tag: " + TextHelper.Substring(plainPath, plainPathMarks[depth]+1));
			}
			// Each path is truncated back to the length recorded when this element started, so the
			// marks at this depth must be read before depth is decremented.
			plainPath.V(plainPathMarks[depth]);
			if (useIndexedPath) {
				indexedPath.V(indexedPathMarks[depth]);
			}
			if (hasWildcardRoots) {
				wildcardPath.V(wildcardPathMarks[depth]);
			}
			depth--;
			if (inWrapper) {
				int last = attributeMarks.r()-1;
				if (last >= 0) {
					wrapperPath.V(attributeMarks.K(last));
					attributeMarks.q(last);
				}
			}
			if(hasJoinedColumns) {
				joinPath = useIndexedPath ? indexedPath.ToString() : plainPath.ToString();
			}
			currentPrefix = "";
			isNullValue = false;
			currentValueText.V(0);
		}

		/// <summary>Appends character data to the value of the current element.</summary>
		/// <param name="buffer">Buffer</param>
		/// <param name="text">The character data.</param>
		public void OnSpecialSection(string buffer, string text) {
			if (parseError != null) {
				return; // Will get thrown in the consumer.
			}
			currentValueText.vQ(text);
		}

		/// <summary>Ignored.</summary>
		public void OnComment(string text) {}

		/// <summary>Ignored.</summary>
		public void OnError(int length, string text) {}

		/// <summary>Ignored.</summary>
		public void OnEvalEntity(string name, string[] values) {}

		/// <summary>Ignored.</summary>
		public void OnIgnorableWhitespace(string text) {}

		/// <summary>Ignored.</summary>
		public void OnProcessingInstruction(string text) {}

		/// <summary>Ignored.</summary>
		public void OnMeta(string text) {}

		/// <summary>Ignored.</summary>
		public void OnStartPrefixMapping(string name, string value) {}

		/// <summary>Ignored.</summary>
		public void OnEndPrefixMapping(string text) {}	

		/// <summary>
		/// Outside a repeating element, keeps the current value for the mapped column so it is added to
		/// every row later, and returns null. Inside a repeating element, returns the xpath.
		/// </summary>
		private string ResolveMappedPath(NameValueStore map, string path) {
			// Outside a repeating element, the value is kept and added to every row later, and
			// null is returned so that it is not added to a row now.
			if (!inRepeatGroup) {
				string column = (string) map.r(path);
				if (!pendingValues.ContainsKey(column)) {
					pendingValues.O(column, new ItemCollection<string>());
				}
				pendingValues.e(column).Add(isNullValue ? null : currentValueText.ToString());
				return null;
			} else {
				return path;
			}
		}

		/// <summary>
		/// Adds a value to the current row, or to the current value group's row.
		/// </summary>
		protected internal virtual void AddValue(string column, string value) {
			if (inValueGroup) {
				AddCell(currentValueRow, column, value);
			} else {
				AddCell(currentRow, column, value);
			}
		}

    /// <summary>
    /// Adds a value to the column's cell; a cell with several values holds a list.
    /// </summary>
    private void AddCell(EventQueue row, string column, string value) {
      object existingIndex = elementIndexes.r(column);
      int index;
      if (existingIndex == null) {
        // A new column gets the next free index. Indexes are shared by all rows, so a column keeps
        // the same cell position in every row.
        index = elementIndexes.e();
        elementIndexes.s(column, index);
      } else {
        index = (int) existingIndex;
      }
      // The row is padded up to the column's index so that the cell can be set by position.
      if (index >= row.F()) {
        row.vQ(index+1);
      }
      object cell = row.vS(index);
      if (cell == null) {
        // The cell was set to null earlier, for an empty element. A second value turns it into
        // [null, value], so the first occurrence is not lost.
        int openIndex = hasOpenNull ? openNullIndexes.IndexOf(index) : -1;
        if (openIndex >= 0) {
          EventQueue values = new EventQueue();
          values.Add(null);
          values.Add(value);
          row.h(values, index);
          openNullIndexes.q(openIndex);
          if (openNullIndexes.r() == 0) {
            hasOpenNull = false;
          }
        } else {
          row.h(value, index);
          // A null value is recorded as open. A later value for the same column is then stored as
          // a list instead of overwriting the null.
          if (value == null) {
            openNullIndexes.Add(index);
            hasOpenNull = true;
          }
        }
      } else {
        if (cell is EventQueue) {
          ((EventQueue) cell).Add(value);
        } else {
          // With keepFirstValue, a second value for a single-valued cell is dropped. Cells that
          // are already lists still grow.
          if (keepFirstValue) {
            return;
          }
          EventQueue values = new EventQueue();
          values.Add((string) cell);
          values.Add(value);
          row.h(values, index);
        }
      }
    }

    /// <summary>
    /// Adds a value to the nested fragment being built, and adds the fragment as a column value
    /// when its element ends.
    /// </summary>
    private void AddWrapperValue(string path, string value) {
      // A bracket in the first segment is an occurrence index. It is removed so that all
      // occurrences share one key. For example, "/x[2]/y" becomes "/x/y", and "/x[2]@id" becomes
      // "/x@id".
      int bracket = path.IndexOf('[', 1);
      int slash = path.IndexOf('/', 1);
      int at = path.IndexOf('@', 1);
      if (bracket > 0 && (slash < 0 || bracket < slash)) {
        if (at > 0 && slash < 0) {
          path = TextHelper.Substring(path, 0, bracket) + TextHelper.Substring(path, at);
        } else {
          path = TextHelper.Substring(path, 0, bracket) + (slash > 0 ? TextHelper.Substring(path, slash) : "");
        }
      }
      if(outputFormat == XmlOutput) {
        jsonObject.e(path, value);
      } else if(outputFormat == JsonOutput) {
        jsonArray.i(path, value, OptionSet<OutputMode>.ajl);
      }
      string plain = plainPath.ToString();
      string wildcard = wildcardPath.ToString();
      // The fragment is finished when its wrapped element closes, which is when the current path
      // is the wrapper key and no attribute is involved. It is then added as a cell and the
      // builder is reset.
      if (inRepeatGroup && (wrapperNames.ContainsKey(plain) || wrapperNames.ContainsKey(wildcard)) && at < 0) {
        if (outputFormat == XmlOutput) {
          if (wrapperNames.ContainsKey(plain)) {
            AddValue((string) wrapperNames.r(plain), jsonObject.ToString());
          } else {
            AddValue((string) wrapperNames.r(wildcard), jsonObject.ToString());
          }
          jsonObject.N();
        } else if (outputFormat == JsonOutput) {
          if (wrapperNames.ContainsKey(plain)) {
            AddValue((string) wrapperNames.r(plain), jsonArray.ToString());
          } else {
            AddValue((string) wrapperNames.r(wildcard), jsonArray.ToString());
          }
          jsonArray.m();
        }
        inWrapper = false;
      }
    }

    /// <summary>
    /// Doubles the size of the path mark arrays.
    /// </summary>
    private void GrowDepthArrays() {
      int size = indexedPathMarks.Length * 2;
      int[] indexedMarks = new int[size];
      int[] plainMarks = new int[size];
      int[] wildcardMarks = new int[size];
      for (int level = 0; level <= depth; level++) {
        indexedMarks[level] = indexedPathMarks[level];
        plainMarks[level] = plainPathMarks[level];
        wildcardMarks[level] = wildcardPathMarks[level];
      }
      indexedPathMarks = indexedMarks;
      plainPathMarks = plainMarks;
      wildcardPathMarks = wildcardMarks;
    }

    /// <summary>
    /// Decodes a value with the XML parser.
    /// </summary>
    protected internal string ReadXmlValue(string text) {
      return xmlReader.ParseValue(text);
    }

    /// <summary>
    /// Output XML constant.
    /// </summary>
    public static string XmlFormat = "xml";

    /// <summary>
    /// Output JSON constant.
    /// </summary>
    public static string JsonFormat = "json";

    /// <summary>
    /// Output XML constant.
    /// </summary>
    private static int XmlOutput = 0;

    /// <summary>
    /// Output JSON constant.
    /// </summary>
    private static int JsonOutput = 1;
	}
}
