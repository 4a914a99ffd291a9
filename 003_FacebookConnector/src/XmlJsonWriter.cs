/*
 * Turns a stream of element start, text and end events into rows of values, where each row is
 * indexed by column address. StartElement first records the current length of each path buffer and
 * then extends it. It then decides whether the element opens an array row, a nested array or a
 * nested serialization, and routes the element's attributes. EndElement picks a column for the
 * collected text, writes it, closes rows when the array owner ends, and cuts the buffers back.
 * Rows collect in RootLevels and FlushRows hands them to the node builder or sink, in batches when
 * batchSize is positive. After the first exception is stored in writeError, the handlers return
 * early.
 */
using System;

namespace FacebookConnector {
  // Translates hierarchical element events into flat rows of named values.
  internal partial class XmlJsonWriter : WriterBase {
    private NameValueTable aliasMap;
    private NameValueTable renameMap;
    /// <summary>
    /// Values collected outside any array context, grouped by target column name.
    /// ApplyPendingValues later copies them into every row, so one document-level value repeats on
    /// each output row.
    /// </summary>
    protected internal SqlParserCache<string, ValueList<string>> PendingArrayValues;
    private ObjectList arrayPaths;
    private ObjectList nestedArrayPaths;
    private ObjectList wildcardPaths;
    private NameValueTable concatMap;
    private string concatSeparator;
    private NameValueTable nestedSerializeMap;
    private int nestedFormat;
    private bool attributeMode;
    private bool autoNaming;
    private bool indexPaths;
    private char pathSeparator;
    private string columnPrefix;
    private bool repeatElementOrder;
    private bool includeElementName;
    private string elementNameColumn;
    private bool lowerCaseNames;
    private int batchSize;
    private bool keepBrackets;
    private bool keepRowsWithoutArrays;
    private bool leafOnly;
    private bool keepFirstValue;
    protected internal NameValueTable NameIndexes;
    protected internal ObjectList RootLevels;
    /// <summary>
    /// Rows finished by nested arrays inside the current array element. When the owner element
    /// closes, each of them is merged with CurrentRow.
    /// </summary>
    protected internal ObjectList CompletedRows;
    /// <summary>
    /// Row being filled for the current array element. WriteNamedValue sends values here while no
    /// nested array is pending.
    /// </summary>
    protected internal ObjectList CurrentRow;
    /// <summary>
    /// Row for the nested array that is currently open. WriteNamedValue routes values here while
    /// HasPendingArray is set, and the row moves to CompletedRows when that nested element ends.
    /// </summary>
    protected internal ObjectList ArrayRow;
    protected internal TextBuilder ValueBuilder;
    protected internal bool ValueIsNull;
    protected internal TextBuilder PrimaryPathBuilder;
    protected internal TextBuilder PathBuilder;
    protected internal TextBuilder SecondaryPathBuilder;
    /// <summary>
    /// Per-depth saved lengths of the matching path builders, taken before each element appends its
    /// segment. EndElement uses them to cut each builder back to the parent path.
    /// </summary>
    protected internal int[] PrimaryPathLengths;
    protected internal int[] PathLengths;
    protected internal int[] SecondaryPathLengths;
    private int depth;
    private NameValueTable concatExclusions;
    protected internal string CurrentPrefix;
    private string concatPath;
    protected internal string ArrayOwnerPath;
    protected internal string PendingPath;
    protected internal string WildcardPath;
    protected internal bool InArrayContext;
    protected internal bool HasPendingArray;
    internal SqlParserCache<string, TextBuilder> DefaultValueBuilders;
    internal SqlParserCache<string, TextBuilder> NestedValueBuilders;
    internal SqlParserCache<string, TextBuilder> PendingValueBuilders;
    private string attributePredicate;
    private bool serializingNested;
    private JsonEmitter primaryEmitter;
    private XmlEmitter secondaryEmitter;
    private TextBuilder nestedPath;
    protected internal ValueList<int> ArrayPathStarts;
    protected internal ResultList<NameValueTable> LevelNameCounts;
    protected internal int NestingLevel;
    protected internal int ItemCount;
    protected internal int OccurrenceIndex;
    protected internal bool PrefixEnabled;
    private string arrayElementName;
    private NameValueTable parentPaths;
    private bool nestedArraysEnabled;
    private bool wildcardEnabled;
    private bool aliasEnabled;
    private bool renameEnabled;
    private bool nestedSerializeEnabled;
    private bool concatEnabled;
    private bool attributePredicatesEnabled;
    private bool arrayValuesApplied;
    private NameValueTable columnIndexes;
    protected internal IRequestContext NodeBuilder;
    internal XmlParserWrapper PathIndex;
    protected internal NodeSink OutputSink;
    /// <summary>
    /// First exception raised while handling an event. Once it is set, the event handlers ignore
    /// further input.
    /// </summary>
    protected internal Exception writeError;
    internal ResultList<IParameterBag> BufferedNodes;
    /// <summary>
    /// Addresses whose cell received a null value. A later value at the same address becomes a list
    /// that starts with that null instead of replacing it.
    /// </summary>
    internal ValueList<int> PendingIndexes;
    internal bool hasPendingIndex;

    public static String XmlName = "xml";
    public static String JsonName = "json";
    /// <summary>
    /// Compared with nestedFormat to choose which emitter a nested serialization uses.
    /// </summary>
    private static int TYPE_XML = 0;
    private static int TYPE_JSON = 1;

    public bool IsAttributeMode() {
      bool enabled = attributeMode;
      return enabled;
    }

    /// <summary>
    /// Maps every known name to an output column and keeps the name's address. The mappings are
    /// tried in order: alias, then rename, then nested serialize, then concat, and otherwise the
    /// raw name is used. columnIndexes is a field, so entries build up across batches, and when two
    /// names map to the same column the first address seen is kept.
    /// </summary>
    private NameValueTable BuildColumnIndexes() {
      KeyCursor cursor = NameIndexes.y();
      while (cursor.wD()) {
        string name = (string)cursor.wf();
        int index = (int)NameIndexes.M(name);
        string column;
        if (aliasEnabled && aliasMap.ContainsKey(name)) {
          column = (string)aliasMap.M(name);
        } else if (renameEnabled && renameMap.ContainsKey(name)) {
          column = (string)renameMap.M(name);
        } else if (nestedSerializeEnabled && nestedSerializeMap.ContainsKey(name)) {
          column = (string)nestedSerializeMap.M(name);
        } else if (concatEnabled && concatMap.ContainsKey(name)) {
          column = (string)concatMap.M(name);
        } else {
          column = name;
        }
        // Outside attribute mode, each '@'-separated part is passed through Strings.wC separately.
        // Because the test is IndexOf('@') > 0, a leading '@' does not count as a separator.
        if (!IsAttributeMode()) {
          if (column.IndexOf('@') > 0) {
            string[] parts = Strings.Lp(column, "@");
            TextBuilder joined = new TextBuilder();
            for (int part = 0; part < parts.Length; part++) {
              joined.Append(Strings.wC(parts[part]));
              if (part < parts.Length - 1) joined.Append("@");
            }
            column = joined.ToString();
          } else {
            column = Strings.wC(column);
          }
        }
        // The prefix is only added to names that do not already contain a colon. Lower-casing
        // happens after this, and only in attribute mode.
        if (!Strings.IsNullOrEmpty(columnPrefix) && column.IndexOf(':') < 0) {
          column = columnPrefix + ":" + column;
        }
        if (lowerCaseNames && IsAttributeMode()) {
          column = column.ToLower();
        }
        if (!columnIndexes.ContainsKey(column)) {
          columnIndexes.O(column, index);
        }
      }
      return columnIndexes;
    }

    /// <summary>
    /// Copies every pending value, and every default concat value when concat is enabled, into each
    /// row of RootLevels. The arrayValuesApplied flag stops a second call from duplicating values
    /// in the same batch. FlushRows clears the flag once a batch has been sent.
    /// </summary>
    private void ApplyPendingValues() {
      if (arrayValuesApplied) return;
      for (int row = 0; row < RootLevels.d(); row++) {
        KeyCursor cursor = PendingArrayValues.M();
        while (cursor.wD()) {
          string name = (string)cursor.wf();
          foreach (string value in PendingArrayValues.H(name)) {
            PutValue((ObjectList)RootLevels.O(row), name, value);
          }
        }
        if (concatEnabled) {
          cursor = DefaultValueBuilders.M();
          while (cursor.wD()) {
            string name = (string)cursor.wf();
            PutValue((ObjectList)RootLevels.O(row), name, DefaultValueBuilders.H(name).ToString());
          }
        }
      }
      arrayValuesApplied = true;
    }

    /// <summary>
    /// Turns the rows in RootLevels into nodes. When keepLast is true, the final row stays behind
    /// because it may still be filled. Output is buffered into BufferedNodes only when a sink
    /// exists and batchSize is positive. Otherwise each node goes to the sink one by one, or to
    /// NodeBuilder.iU when there is no sink.
    /// </summary>
    private void FlushRows(bool keepLast) {
      bool buffered = OutputSink != null && batchSize > 0;
      object last = null;
      int total = RootLevels.d();
      // With no rows there is nothing to hold back, so keepLast is turned off. Its later use when
      // RootLevels is refilled then sees false as well.
      if (total == 0) keepLast = false;
      if (keepLast) {
        last = RootLevels.O(RootLevels.d() - 1);
        total--;
        // The held-back row receives pending values with the next batch, not this one.
        RootLevels.RemoveAt(total);
      }
      ApplyPendingValues();
      NameValueTable indexes = BuildColumnIndexes();
      if (buffered) {
        BufferedNodes = new ResultList<IParameterBag>();
      }
      for (int row = 0; row < total; row++) {
        IParameterBag node;
        if (buffered) {
          node = NodeBuilder.iX();
        } else {
          node = NodeBuilder.iL();
        }
        // In attribute mode the raw row and the column table are handed over together. Otherwise a
        // property bag is built column by column.
        if (IsAttributeMode()) {
          node.wg(true);
          node.wU((ObjectList)RootLevels.O(row));
          node.wX(indexes);
        } else {
          node.wK("*");
          IParameterBag property = NodeBuilder.iX();
          KeyCursor cursor = indexes.y();
          ObjectList values = (ObjectList)RootLevels.O(row);
          int count = values.d();
          while (cursor.wD()) {
            string name = (string)cursor.wf();
            int offset = (int)indexes.M(name);
            // A row can be shorter than the column table when columns were added after it was
            // filled. Offsets past its end are skipped.
            if (offset < count) {
              // A cell that has gathered several values is an ObjectList and is passed on as a
              // list. Every other cell is set as a single string.
              if (values.O(offset) is ObjectList) {
                property.hw(name, (ObjectList)values.O(offset));
              } else {
                property.Set(name, (string)values.O(offset));
              }
            }
          }
          node.wL(property);
        }
        if (OutputSink == null) {
          NodeBuilder.iU();
        } else if (!buffered) {
          OutputSink.T(NodeBuilder);
        } else {
          BufferedNodes.Add(node);
        }
      }

      if (buffered) {
        OutputSink.n(BufferedNodes);
      }

      // Entries from the column table whose index is not below NameIndexes.G() are copied back
      // into NameIndexes.
      if (indexes.G() > NameIndexes.G()) {
        KeyCursor cursor = indexes.y();
        while (cursor.wD()) {
          string key = (string)cursor.wf();
          if (indexes.M(key) != null) {
            int value = (int)indexes.M(key);
            if (value >= NameIndexes.G())
              NameIndexes.O(key, value);
          }
        }
      }

      // Rows are only discarded in batch mode. The held-back row then becomes the first row of the
      // next batch.
      if (batchSize > 0) {
        RootLevels.Clear();
        arrayValuesApplied = false;
        if (keepLast) RootLevels.Add(last);
      }
    }

    /// <summary>
    /// Counts repeated sibling names at each nesting level to produce OccurrenceIndex. The first
    /// occurrence gets 0, and later ones get 1, 2 and so on. Only indexes of 1 or more are added to
    /// the paths, so three sibling item elements give /item, /item[1] and /item[2].
    /// </summary>
    private void TrackOccurrence(string name) {
      NestingLevel++;
      int levels = LevelNameCounts.H();
      // A new count table is added when nesting goes deeper than before. When it is shallower, the
      // tables of deeper levels are cleared so children of the next sibling start counting again.
      if (levels < NestingLevel) {
        LevelNameCounts.Add(new NameValueTable());
      } else if (NestingLevel < levels) {
        for (int level = NestingLevel; level < levels; level++) {
          LevelNameCounts.RK(level).Clear();
        }
      }
      string current = indexPaths ? PrimaryPathBuilder.ToString() : PathBuilder.ToString();
      // The array owner and nested array elements start their own rows, so their index is set to 0
      // instead of being counted.
      if (current.Equals(ArrayOwnerPath) || nestedArrayPaths.Contains(current)) {
        OccurrenceIndex = 0;
      } else {
        if (PrefixEnabled) {
          name = CurrentPrefix + ":" + name;
        }
        int seen = 0;
        NameValueTable counts = LevelNameCounts.RK(NestingLevel - 1);
        if (counts.ContainsKey(name)) {
          seen = (int)counts.M(name);
          seen++;
          counts.O(name, seen);
        } else {
          counts.O(name, seen);
        }
        OccurrenceIndex = seen;
        if (OccurrenceIndex >= 1) {
          if (indexPaths) {
            PrimaryPathBuilder.Append("[").Append(OccurrenceIndex).Append("]");
          }
          if (serializingNested) {
            nestedPath.Append("[").Append(OccurrenceIndex).Append("]");
          }
        }
      }
    }

    /// <summary>
    /// Produces a column name from the path. Inside a pending nested array or an array context, the
    /// name is replaced with text from the path builders, starting just after the owner path. Then
    /// '/' becomes pathSeparator, '[' also becomes pathSeparator unless keepBrackets is set, '.' is
    /// dropped, and ']' is dropped unless keepBrackets is set. For example, with separator '_' and
    /// no kept brackets, "/a/b[2].c" becomes "_a_b_2c".
    /// </summary>
    private string BuildColumnName(string name) {
      if (HasPendingArray) {
        if (PendingPath.Length <= PathBuilder.W()) {
          name = StringHelper.W(PathBuilder, ArrayOwnerPath.Length + 1);
        }
      } else if (InArrayContext) {
        int ownerLength = ArrayOwnerPath.Length;
        // When the owner is the root "/", no separator follows it, so text is taken from the owner
        // length itself instead of one past it.
        if (ownerLength == 1 && ArrayOwnerPath.Equals("/")) {
          name = indexPaths ? StringHelper.W(PrimaryPathBuilder, ownerLength) : StringHelper.W(PathBuilder, ownerLength);
        } else if (ownerLength < (indexPaths ? PrimaryPathBuilder.W() : PathBuilder.W())) {
          name = indexPaths ? StringHelper.W(PrimaryPathBuilder, ownerLength + 1) : StringHelper.W(PathBuilder, ownerLength + 1);
        }
      }
      char[] chars = new char[name.Length];
      int length = 0;
      for (int i = 0; i < name.Length; i++) {
        char c = name[i];
        if (c == '/' || (c == '[' && !keepBrackets)) {
          chars[length] = pathSeparator;
          length++;
        } else if (!(c == '.' || (c == ']' && !keepBrackets))) {
          chars[length] = c;
          length++;
        }
      }
      return new string(chars, 0, length);
    }

    /// <summary>
    /// Text may arrive in several pieces and is joined in ValueBuilder. StartElement and EndElement
    /// clear it, so it only holds text since the last element boundary.
    /// </summary>
    public void WriteCharacters(String data) {
      if (writeError != null) return;
      try {
        ValueBuilder.Append(data);
      } catch (Exception e) { writeError = e; }
    }

    /// <summary>
    /// Extends the path buffers for the new element, then checks, in order, for wildcard or array
    /// entry, nested array entry and nested serialization start. After that it routes each
    /// attribute. ValueBuilder is cleared even after an exception, so the element's own text starts
    /// empty.
    /// </summary>
    public void StartElement(string uri, string localName, string qName, bool isNull) {
      if (writeError != null) return;
      ValueIsNull = isNull;
      // depth is increased before PathLengths[depth] is written. Growing when depth reaches Length
      // - 1 keeps that write in range; for example, a length of 8 at depth 7 grows to 16 before
      // slot 8 is used.
      if (depth == PrimaryPathLengths.Length - 1) { // Is this array going to be big enough?
        increaseArrays();
      }

      if (PrefixEnabled) {
        int colon = qName.IndexOf(':');
        if (colon > 0) {
          CurrentPrefix = StringHelper.u(qName, 0, colon);
        }
      }

      // Only the part after the first colon is used in paths. A colon at position 0 leaves the
      // name unchanged.
      int index = localName.IndexOf(':');
      if (index > 0) {
        localName = StringHelper.V(localName, index + 1);
      }

      try {
        // Records the parent path, so EndElement can skip elements that turned out to have
        // children when only leaves are wanted.
        if (leafOnly && autoNaming) {
          string parent = indexPaths ? PrimaryPathBuilder.ToString() : PathBuilder.ToString();
          if (!parentPaths.Contains(parent)) {
            parentPaths.O(parent, "");
          }
        }

        // The wildcard key is built from the parent path before this element is added. A match
        // therefore means this element is any child of a configured parent.
        string wildcard = "";
        if (wildcardEnabled) {
          wildcard = (indexPaths ? PrimaryPathBuilder.ToString() : PathBuilder.ToString()) + "/*";
        }

        // The previous lengths are saved before each append, and EndElement cuts back to exactly
        // these values.
        depth++;
        ItemCount = PathIndex.GetSecondCount();
        PathLengths[depth] = PathBuilder.W();
        PathBuilder.Append("/").Append(localName);
        if (indexPaths) {
          PrimaryPathLengths[depth] = PrimaryPathBuilder.W();
          PrimaryPathBuilder.Append("/").Append(localName);
        }
        if (wildcardEnabled) {
          SecondaryPathLengths[depth] = SecondaryPathBuilder.W();
          SecondaryPathBuilder.Append("/").Append(localName);
        }
        if (serializingNested) {
          ArrayPathStarts.Add(nestedPath.W());
          nestedPath.Append("/").Append(PrefixEnabled ? CurrentPrefix + ":" : "").Append(localName);
        }
        if (concatEnabled) {
          concatPath = indexPaths ? PrimaryPathBuilder.ToString() : PathBuilder.ToString();
        }
        if (indexPaths || serializingNested) {
          TrackOccurrence(localName);
        }

        string path = PathBuilder.ToString();

        // Array entry is only checked when no array is already open. Array contexts do not nest;
        // nested arrays use HasPendingArray instead.
        if (!InArrayContext) {
          if (wildcardEnabled && wildcardPaths.Contains(wildcard)) {
            WildcardPath = wildcard;
            // The wildcard buffer is reset to the wildcard text, and its saved lengths are copied
            // from the primary lengths up to the current depth.
            SecondaryPathBuilder.C(0);
            SecondaryPathLengths = new int[PrimaryPathLengths.Length];
            for (int level = 0; level <= depth; level++) {
              SecondaryPathLengths[level] = PrimaryPathLengths[level];
            }
            SecondaryPathBuilder.Append(wildcard);
            ArrayOwnerPath = path;
            OccurrenceIndex = 0;
            InArrayContext = true;
            arrayElementName = localName;
          } else if (arrayPaths.Contains(path) || (indexPaths && arrayPaths.Contains(PrimaryPathBuilder.ToString()))) {
            InArrayContext = true;
            arrayElementName = localName;
            ArrayOwnerPath = path;
            // With indexed paths, the primary path restarts as the plain path, so occurrence
            // indexes inside the array are counted from its owner.
            PrimaryPathBuilder.C(0);
            PrimaryPathBuilder.Append(path);
            OccurrenceIndex = 0;
          }
        }

        if (nestedArraysEnabled && nestedArrayPaths.Contains(path)) {
          HasPendingArray = true;
          PendingPath = path;
          OccurrenceIndex = 0;
        }

        // A nested serialization starts only inside an array context and never inside one that is
        // already running. The emitter matching nestedFormat is created the first time and reset
        // when reused.
        if (nestedSerializeEnabled && !serializingNested && InArrayContext) {
          if (nestedSerializeMap.ContainsKey(path) || nestedSerializeMap.ContainsKey(SecondaryPathBuilder.ToString())) {
            serializingNested = true;
            nestedPath.C(0);
            ArrayPathStarts.Clear();
            ArrayPathStarts.Add(nestedPath.W());
            nestedPath.Append("/").Append(PrefixEnabled ? CurrentPrefix + ":" : "").Append(localName);
            if (!indexPaths) TrackOccurrence(localName);
            if (nestedFormat == TYPE_XML) {
              if (primaryEmitter == null) {
                primaryEmitter = new JsonEmitter();
              } else {
                primaryEmitter.x();
              }
              primaryEmitter.q(false);
            } else if (nestedFormat == TYPE_JSON) {
              if (secondaryEmitter == null) {
                secondaryEmitter = new XmlEmitter();
              } else {
                secondaryEmitter.j();
              }
              secondaryEmitter.M(true);
            }
          }
        }

        // Attribute routing follows this order. An alias outside an array is queued for all rows.
        // An alias inside an array becomes a column. Concat values are appended to the builder for
        // the context: a pending nested array first, then the array, then the default. Otherwise,
        // with auto naming or a nested serialization in an array, a name built from the path is
        // used.
        for (int item = 0; item < ItemCount; item++) {
          string target = null;
          string indexedName = (indexPaths ? PrimaryPathBuilder.ToString() : path) + "@" + PathIndex.GetSecondNameAt(item);
          string plainName = path + "@" + PathIndex.GetSecondNameAt(item);
          string concatName = concatEnabled ? concatPath + "@" + PathIndex.GetSecondNameAt(item) : "";
          if (aliasEnabled && aliasMap.ContainsKey(indexedName)) {
            if (!InArrayContext) {
              target = (string)aliasMap.M(indexedName);
              if (!PendingArrayValues.ContainsKey(target)) {
                PendingArrayValues.k(target, new ValueList<string>());
              }
              PendingArrayValues.H(target).Add(PathIndex.GetSecondPathAt(item));
              target = null;
            } else {
              target = indexedName;
            }
          } else if (aliasEnabled && HasPendingArray && aliasMap.ContainsKey(path)) {
            target = plainName;
          } else if (concatEnabled && (concatMap.ContainsKey(concatName) || (concatMap.ContainsKey(plainName) && !concatExclusions.ContainsKey(plainName)))) {
            target = concatName;
            // When the concat map entry is empty, the plain path is used as the key instead of the
            // indexed one.
            if (Strings.IsNullOrEmpty((string)concatMap.M(concatName))) {
              target = plainName;
            }
            string text = PathIndex.GetSecondPathAt(item);
            // Joined text grows with concatSeparator between pieces, so values "a" and "b" with
            // separator "," give "a,b".
            if (HasPendingArray) {
              if (PendingValueBuilders.ContainsKey(target)) {
                PendingValueBuilders.H(target).Append(concatSeparator).Append(text);
              } else {
                PendingValueBuilders.k(target, new TextBuilder(text));
              }
            } else if (InArrayContext) {
              if (NestedValueBuilders.ContainsKey(target)) {
                NestedValueBuilders.H(target).Append(concatSeparator).Append(text);
              } else {
                NestedValueBuilders.k(target, new TextBuilder(text));
              }
            } else {
              if (DefaultValueBuilders.ContainsKey(target)) {
                DefaultValueBuilders.H(target).Append(concatSeparator).Append(text);
              } else {
                DefaultValueBuilders.k(target, new TextBuilder(text));
              }
            }
            target = null;
          } else if ((autoNaming || serializingNested) && InArrayContext) {
            target = BuildColumnName("/") + "@" + PathIndex.GetSecondNameAt(item);
            if (PrefixEnabled && !Strings.IsNullOrEmpty(CurrentPrefix)) {
              target = CurrentPrefix + ":" + target;
            }
          }

          if (target != null) {
            if (serializingNested) {
              if (nestedFormat == TYPE_XML) {
                WriteNestedValue(nestedPath.ToString() + "@" + PathIndex.GetSecondNameAt(item), PathIndex.GetSecondPathAt(item));
              }
            } else {
              WriteNamedValue(target, PathIndex.GetSecondPathAt(item));
            }
          }

          // An attribute predicate such as "[@type=x]" is remembered when an alias uses it.
          // EndElement then looks for the element's path plus this predicate.
          if (attributePredicatesEnabled) {
            string predicate = "[@" + PathIndex.GetSecondNameAt(item) + "=" + PathIndex.GetSecondPathAt(item) + "]";
            indexedName = (indexPaths ? PrimaryPathBuilder.ToString() : path) + predicate;
            plainName = path + predicate;
            if (aliasMap.ContainsKey(indexedName) || aliasMap.ContainsKey(plainName)) {
              attributePredicate = predicate;
            }
          }
        }
      } catch (Exception e) { writeError = e; }
      ValueBuilder.C(0);
    }

    /// <summary>
    /// Chooses a column for the element's text, using the same kind of priority as StartElement. It
    /// writes the value, then closes the array row or nested array row when their owner ends.
    /// Finally it checks that the closing name matches and cuts all path buffers back to the
    /// parent.
    /// </summary>
    public void EndElement(string uri, string localName, string qName, bool isNull) {
      if (writeError != null) return;
      // Mirrors the increment made in TrackOccurrence, so the level count stays balanced.
      if (indexPaths || serializingNested) {
        NestingLevel--;
      }
      if (localName.IndexOf(':') > 0) {
        localName = StringHelper.V(localName, localName.IndexOf(':') + 1);
      }

      string contextPath = PathBuilder.ToString();
      string virtualContextPath = indexPaths ? PrimaryPathBuilder.ToString() : contextPath;
      string attributeName = "";
      try {
        string path = null;
        if (aliasEnabled && aliasMap.ContainsKey(virtualContextPath)) {
          path = ResolveMapped(aliasMap, virtualContextPath);
          if (repeatElementOrder) attributeName = (string)aliasMap.M(virtualContextPath);
        } else if (renameEnabled && renameMap.ContainsKey(contextPath)) {
          path = ResolveMapped(renameMap, contextPath);
          if (repeatElementOrder) attributeName = (string)renameMap.M(contextPath);
        } else if (concatEnabled && (concatMap.ContainsKey(concatPath) || (concatMap.ContainsKey(contextPath) && !concatExclusions.ContainsKey(contextPath)))) {
          path = concatPath;
          if (Strings.IsNullOrEmpty((string)concatMap.M(concatPath))) {
            path = contextPath;
          }
          // Null elements add the literal "[null]" to a concat value instead of empty text.
          string text = ValueIsNull ? "[null]" : ValueBuilder.ToString();
          if (HasPendingArray) {
            if (PendingValueBuilders.ContainsKey(path)) {
              PendingValueBuilders.H(path).Append(concatSeparator).Append(text);
            } else {
              PendingValueBuilders.k(path, new TextBuilder(text));
            }
          } else if (InArrayContext) {
            if (NestedValueBuilders.ContainsKey(path)) {
              NestedValueBuilders.H(path).Append(concatSeparator).Append(text);
            } else {
              NestedValueBuilders.k(path, new TextBuilder(text));
            }
          } else {
            if (DefaultValueBuilders.ContainsKey(path)) {
              DefaultValueBuilders.H(path).Append(concatSeparator).Append(text);
            } else {
              DefaultValueBuilders.k(path, new TextBuilder(text));
            }
          }
          path = null;
        } else if (aliasEnabled && HasPendingArray && aliasMap.ContainsKey(contextPath)) {
          path = contextPath;
          if (repeatElementOrder) attributeName = (string)aliasMap.M(contextPath);
        } else if (aliasEnabled && InArrayContext && !Strings.IsNullOrEmpty(WildcardPath) && aliasMap.ContainsKey(SecondaryPathBuilder.ToString())) {
          path = SecondaryPathBuilder.ToString();
          if (repeatElementOrder) attributeName = (string)aliasMap.M(SecondaryPathBuilder.ToString());
        } else if (attributePredicatesEnabled && (aliasMap.ContainsKey(virtualContextPath + attributePredicate) || aliasMap.ContainsKey(contextPath + attributePredicate))) {
          if (aliasMap.ContainsKey(virtualContextPath + attributePredicate)) {
            path = ResolveMapped(aliasMap, virtualContextPath + attributePredicate);
            if (repeatElementOrder) attributeName = (string)aliasMap.M(virtualContextPath + attributePredicate);
          } else {
            path = ResolveMapped(aliasMap, contextPath + attributePredicate);
            if (repeatElementOrder) attributeName = (string)aliasMap.M(contextPath + attributePredicate);
          }
        } else if (autoNaming && InArrayContext) {
          // With leafOnly set, elements recorded as parents are given no column.
          if (!(leafOnly && parentPaths.ContainsKey(virtualContextPath))) {
            path = BuildColumnName("/");
            // When the element had text and its occurrence index is above 0, a trailing
            // underscore-and-index suffix built from Strings.vO is removed from the name.
            if (ValueBuilder.W() > 0) {
              string suffix = "_" + Strings.vO(OccurrenceIndex);
              if (OccurrenceIndex > 0 && path.EndsWith(suffix)) {
                path = StringHelper.u(path, 0, path.Length - suffix.Length);
              }
            }
            if (PrefixEnabled && !Strings.IsNullOrEmpty(CurrentPrefix)) {
              path = CurrentPrefix + ":" + path;
            }
            if (repeatElementOrder) attributeName = path;
          }
        }

        if (serializingNested) {
          WriteNestedValue(nestedPath.ToString(), ValueIsNull ? null : ValueBuilder.ToString());
        } else if (path != null) {
          WriteNamedValue(path, ValueIsNull ? null : ValueBuilder.ToString());
          // The row also receives the chosen name under "xml:repeatElementOrder", so the order of
          // repeated elements can be seen in the output.
          if (repeatElementOrder) {
            WriteNamedValue("xml:repeatElementOrder", attributeName);
          }
        }

        // Closing the array owner first flushes the concat values gathered inside the array into
        // CurrentRow. This must happen while HasPendingArray is still false, so they land in the
        // owner row.
        if (InArrayContext && contextPath.Equals(ArrayOwnerPath)) {
          KeyCursor elementIter = NestedValueBuilders.M();
          while (elementIter.wD()) {
            string currElement = (string)elementIter.wf();
            WriteNamedValue(currElement, NestedValueBuilders.H(currElement).ToString());
          }
          NestedValueBuilders.Clear();
          InArrayContext = false;

          // Each nested array row is merged with a copy of the owner row to give one output row.
          // An empty cell takes the nested value. When both sides have a value the cell becomes a
          // list, so an owner value "p" and a nested value "n" give ["p","n"].
          if (CompletedRows.d() > 0) {
            CurrentRow.k(NameIndexes.G());
            if (includeElementName) {
              WriteNamedValue(elementNameColumn, arrayElementName);
            }
            for (int order = 0; order < CompletedRows.d(); order++) {
              ObjectList merged = new ObjectList();
              ObjectList nested = (ObjectList)CompletedRows.O(order);
              merged.S(CurrentRow);
              int size = nested.d();
              if (size > CurrentRow.d()) {
                merged.k(size);
              }
              for (int i = 0; i < size; i++) {
                if (merged.O(i) == null) {
                  merged.r(nested.O(i), i);
                } else if (nested.O(i) != null) {
                  object existing = merged.O(i);
                  // An existing list is copied before it is extended. Without the copy, every
                  // merged row built from the same owner row would share and grow one list.
                  if (existing is ObjectList) {
                    ObjectList copy = new ObjectList();
                    copy.S((ObjectList)existing);
                    merged.r(copy, i);
                    existing = copy;
                    if (nested.O(i) is ObjectList) {
                      ((ObjectList)existing).S((ObjectList)nested.O(i));
                    } else {
                      ((ObjectList)existing).Add((string)nested.O(i));
                    }
                  } else {
                    ObjectList values = new ObjectList();
                    values.Add((string)existing);
                    if (nested.O(i) is ObjectList) {
                      values.S((ObjectList)nested.O(i));
                    } else {
                      values.Add((string)nested.O(i));
                    }
                    merged.r(values, i);
                  }
                }
              }
              RootLevels.Add(merged);
            }
            CompletedRows = new ObjectList();
          } else if (keepRowsWithoutArrays || !nestedArraysEnabled) {
            if (Strings.IsNullOrEmpty(WildcardPath) || !(ArrayOwnerPath + "/*").Equals(WildcardPath)) {
              CurrentRow.k(NameIndexes.G());
              if (includeElementName) {
                WriteNamedValue(elementNameColumn, arrayElementName);
              }
              RootLevels.Add(CurrentRow);
            }
          }

          // When RootLevels goes over batchSize, it is flushed but the newest row is held back.
          if (batchSize > 0 && RootLevels.d() > batchSize) {
            FlushRows(true);
          }
          CurrentRow = new ObjectList();
          PendingIndexes.Clear();
          hasPendingIndex = false;
          // After a wildcard array, the owner path is taken from WildcardPath with the last two
          // characters removed, so that the next matching child opens a new row.
          if (!Strings.IsNullOrEmpty(WildcardPath)) {
            ArrayOwnerPath = StringHelper.u(WildcardPath, 0, WildcardPath.Length - 2);
          }
        } else if (HasPendingArray && contextPath.Equals(PendingPath)) {
          KeyCursor elementIter = PendingValueBuilders.M();
          while (elementIter.wD()) {
            string currElement = (string)elementIter.wf();
            WriteNamedValue(currElement, PendingValueBuilders.H(currElement).ToString());
          }
          PendingValueBuilders.Clear();
          HasPendingArray = false;
          PendingPath = "";
          CompletedRows.Add(ArrayRow);
          ArrayRow = new ObjectList();
          PendingIndexes.Clear();
          hasPendingIndex = false;
        }
      } catch (Exception e) { writeError = e; }

      // The last path segment has to equal the closing name. The check runs outside the try, so it
      // also applies when an earlier step failed.
      if (!StringHelper.W(PathBuilder, PathLengths[depth] + 1).Equals(localName)) {
        writeError = new FilterException("MIRORELXmlBaseFireEndElement",
          "Unbalanced element tag: " + StringHelper.W(PathBuilder, PathLengths[depth] + 1));
      }

      PathBuilder.C(PathLengths[depth]);
      if (indexPaths) {
        PrimaryPathBuilder.C(PrimaryPathLengths[depth]);
      }
      if (wildcardEnabled) {
        SecondaryPathBuilder.C(SecondaryPathLengths[depth]);
      }
      depth--;

      // Drops the segment that this element added to the nested path, using the start position
      // saved in StartElement.
      if (serializingNested) {
        int last = ArrayPathStarts.q() - 1;
        if (last >= 0) {
          nestedPath.C(ArrayPathStarts.E(last));
          ArrayPathStarts.C(last);
        }
      }

      // concatPath goes back to the parent path, so that the parent's own text is matched against
      // the right key.
      if (concatEnabled) {
        concatPath = indexPaths ? PrimaryPathBuilder.ToString() : PathBuilder.ToString();
      }

      CurrentPrefix = "";
      ValueIsNull = false;
      ValueBuilder.C(0);
    }

    /// <summary>
    /// Attribute value text is added to the same buffer as element text.
    /// </summary>
    public void AppendAttributeValue(string uri, string data) {
      if (writeError != null) return;
      ValueBuilder.Append(data);
    }

    /// <summary>
    /// These events do not affect rows and are ignored.
    /// </summary>
    public void WriteComment(String name) { }
    public void WriteEntityReference(int index, string name) { }
    public void WriteDocType(string name, string[] data) { }
    public void WriteProcessingInstruction(String name) { }
    public void WriteEvdeFen(String name) { }
    public void WriteWhitespace(String target) { }
    public void WriteRawMarkup(string target, string data) { }
    public void WriteNotation(String data) { }

    /// <summary>
    /// Outside an array context, the value is queued under the mapped name for every row, and null
    /// is returned so the caller writes no cell now. Inside an array context, the key itself is
    /// returned as the cell name, and BuildColumnIndexes maps it to the output column later.
    /// </summary>
    private string ResolveMapped(NameValueTable map, string key) {
      if (!InArrayContext) {
        string name = (string)map.M(key);
        if (!PendingArrayValues.ContainsKey(name)) {
          PendingArrayValues.k(name, new ValueList<string>());
        }
        PendingArrayValues.H(name).Add(ValueIsNull ? null : ValueBuilder.ToString());
        return null;
      }
      return key;
    }

    /// <summary>
    /// Sends values to the open nested array row when there is one, and to the current array row
    /// otherwise.
    /// </summary>
    protected internal virtual void WriteNamedValue(string name, string value) {
      if (HasPendingArray) PutValue(ArrayRow, name, value);
      else PutValue(CurrentRow, name, value);
    }

    /// <summary>
    /// A name seen for the first time gets the next address, and the row is made long enough to
    /// hold it. An empty cell takes the value. A list cell has the value added. A single value is
    /// turned into a two-item list unless keepFirstValue is set, in which case the new value is
    /// dropped. For example, "a" then "b" gives ["a","b"].
    /// </summary>
    private void PutValue(ObjectList element, String key, String value) {
      int addr;
      object addressMapObj = NameIndexes.M(key);
      if (addressMapObj == null) {
        addr = NameIndexes.G();
        NameIndexes.O(key, addr);
      } else {
        addr = (int)addressMapObj;
      }
      if (addr >= element.d()) {
        element.k(addr + 1);
      }
      object staticContent = element.O(addr);
      if (staticContent == null) {
        // A null that was written earlier is kept as the first item, so null then "x" gives
        // [null,"x"]. Once no null addresses remain, the pending flag is cleared.
        int index = hasPendingIndex ? PendingIndexes.IndexOf(addr) : -1;
        if (index >= 0) {
          ObjectList ary = new ObjectList();
          ary.Add(null);
          ary.Add(value);
          element.r(ary, addr);
          PendingIndexes.C(index);
          if (PendingIndexes.q() == 0) {
            hasPendingIndex = false;
          }
        } else {
          element.r(value, addr);
          if (value == null) {
            PendingIndexes.Add(addr);
            hasPendingIndex = true;
          }
        }
      } else if (staticContent is ObjectList) {
        ((ObjectList)staticContent).Add(value);
      } else if (!keepFirstValue) {
        ObjectList ary = new ObjectList();
        ary.Add((string)staticContent);
        ary.Add(value);
        element.r(ary, addr);
      }
    }

    private void WriteNestedValue(String absolutePath, String value) {
      int bracket = absolutePath.IndexOf('[', 1);
      int forwardSlash = absolutePath.IndexOf('/', 1);
      int atSign = absolutePath.IndexOf('@', 1);
      if (bracket > 0 && (forwardSlash < 0 || bracket < forwardSlash)) {
        if (atSign > 0 && forwardSlash < 0) {
          absolutePath = StringHelper.u(absolutePath, 0, bracket) + StringHelper.V(absolutePath, atSign);
        } else {
          absolutePath = StringHelper.u(absolutePath, 0, bracket) + (forwardSlash > 0 ? StringHelper.V(absolutePath, forwardSlash) : "");
        }
      }
      if (nestedFormat == TYPE_XML) {
        primaryEmitter.b(absolutePath, value);
      } else if (nestedFormat == TYPE_JSON) {
        secondaryEmitter.c(absolutePath, value, TypeDefaults<SerializerKind>.ajt);
      }

      String contextPath = PathBuilder.ToString(), wildcardContextPath = SecondaryPathBuilder.ToString();
      if (InArrayContext && (nestedSerializeMap.ContainsKey(contextPath) || nestedSerializeMap.ContainsKey(wildcardContextPath)) && atSign < 0) {
        if (nestedFormat == TYPE_XML) {
          if (nestedSerializeMap.ContainsKey(contextPath)) {
            WriteNamedValue((String)nestedSerializeMap.M(contextPath), primaryEmitter.ToString());
          } else {
            WriteNamedValue((String)nestedSerializeMap.M(wildcardContextPath), primaryEmitter.ToString());
          }
          // The emitter is reset after its text is written, so the next array element's
          // serialization starts empty.
          primaryEmitter.x();
        } else if (nestedFormat == TYPE_JSON) {
          if (nestedSerializeMap.ContainsKey(contextPath)) {
            WriteNamedValue((String)nestedSerializeMap.M(contextPath), secondaryEmitter.ToString());
          } else {
            WriteNamedValue((String)nestedSerializeMap.M(wildcardContextPath), secondaryEmitter.ToString());
          }
          secondaryEmitter.j();
        }
        serializingNested = false;
      }
    }

    //Adjust array size so element tracking array doesn't overflow
    private void increaseArrays() {
      // Doubles all three depth arrays together and copies entries up to the current depth. Calls
      // from StartElement at depth Length - 1 therefore keep the following slot in range.
      int size = PrimaryPathLengths.Length * 2;
      int[] newElementOffset = new int[size];
      int[] newAddressPush = new int[size];
      int[] newRepeatOffsetPush = new int[size];

      for (int i = 0; i <= depth; i++) {
        newElementOffset[i] = PrimaryPathLengths[i];
        newAddressPush[i] = PathLengths[i];
        newRepeatOffsetPush[i] = SecondaryPathLengths[i];
      }

      PrimaryPathLengths = newElementOffset;
      PathLengths = newAddressPush;
      SecondaryPathLengths = newRepeatOffsetPush;
    }
  }
}
