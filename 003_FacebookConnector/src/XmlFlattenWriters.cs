/*
 * Two event-driven writers that turn XML element events into flattened path/value output.
 * KeyPathWriter checks each start and end event against path tables (keyPaths, Paths, PathMap) and
 * collects element text per path in siblingLinks. It hands that text to Writer when a path closes,
 * a flush happens or the document ends. ElementFlattenWriter builds a tree of ElementNode objects
 * while parsing, and on flush walks it recursively, writing values, attributes and indexed repeats
 * ("path[n]"). In both writers, the first exception is stored in Error, and every later event is
 * skipped once Error is set.
 */
using System;
using System.Collections.Generic;
using System.Resources;
using System.Data.Common;
using System.Data.SqlTypes;
using FacebookConnector;

namespace FacebookConnector {
  /// <summary> Creates a searialized flattened string to ram or file </summary>
  internal class KeyPathWriter : XmlRepeatFlattener {

    /// <summary>
    /// Set only through BeginAggregate. When true, start events close and open attribute links, and
    /// InitializeWriter keeps pendingPaths alive.
    /// </summary>
    private System.Boolean linkToLastChild = false;

    private System.Boolean cursorOption = false;

    /// <summary>
    /// True only when EndAggregate built a non-empty keyPaths table. It gates key matching in
    /// WriteStartElement and the final flush in FinishDocument.
    /// </summary>
    private System.Boolean hasKeyPaths = false;

    private NameValueTable keyPaths = null;

    /// <summary>
    /// Set when any key path has '[' after its first character. It enables repeat-path lookups on
    /// start elements.
    /// </summary>
    protected internal System.Boolean isIndexed = false;

    /// <summary>
    /// Set alongside PathMap entries in EndAggregate. When true, repeat paths are translated
    /// through PathMap before matching.
    /// </summary>
    protected internal System.Boolean hasZeroIndex = false;

    /// <summary>
    /// Set once any key path, stripped of its attribute part, ends with ']'. It enables the
    /// sibling-count candidate in WriteStartElement.
    /// </summary>
    protected internal System.Boolean isArray = false;

    private PathStack pathStack = null;

    /// <summary>
    /// Text fragments grouped by path key. Fragments are appended in event order and concatenated
    /// when written, then removed.
    /// </summary>
    private CountingMap<string, ValueList<string>> siblingLinks = null;

    /// <summary>
    /// Starts as a copy of every Paths key with empty values. RemoveTrackedPaths deletes keys as
    /// they are met, and tracking stops when none remain.
    /// </summary>
    private NameValueTable pendingPaths = null;

    private System.Boolean trackingPaths = false;

    /// <summary>
    /// Maps a repeated key path to the Writer.G() value recorded when it was first linked. Only the
    /// first occurrence is stored.
    /// </summary>
    private CountingMap<string, string> linkedPaths = null;

    private PathCursor cursor = null;

    /// <summary>
    /// Parallel to attributeValues: entry i of each list belongs to the same attribute. They are
    /// refilled from TextParser of the last linked element.
    /// </summary>
    private ValueList<string> attributeNames = null;

    private ValueList<string> attributeValues = null;

    /// <summary> Reset </summary>
    public override void InitializeWriter(ItemList<string> f) {
      // The base reset runs first, so local state is cleared on top of a freshly reset base.
      base.InitializeWriter(f);
      // In last-child mode, pending paths and tracking survive re-initialization so links can span
      // it.
      if (!linkToLastChild) {
        this.trackingPaths = false;
        if (pendingPaths != null) {
          pendingPaths.Clear();
        }
        pendingPaths = null;
      }
    }

    /// <summary> End </summary>
    public override void FinishDocument() {
      // Sibling text is only collected when key paths exist. It is written before the base
      // completes the document so no fragments are left behind.
      if (hasKeyPaths) {
        ResolveSiblingLinks();
      }
      base.FinishDocument();
    }
    /// <summary> Enables linkage of attributes to the last child element, rather than parent element </summary>
    public override void BeginAggregate(System.Boolean f) {
      linkToLastChild = f;
    }
    /// <summary> Sets the element map used for parent attribute linkage. </summary>
    public override void ReadFlattened(NameValueTable f) {
      base.ReadFlattened(f);
      if (HasPaths) {
        // Every key of Paths becomes a pending entry with an empty value. The table is later
        // consumed by RemoveTrackedPaths.
        pendingPaths = new NameValueTable(Paths.G());
        KeyCursor q = Paths.y();
        while (q.wD()) {
          pendingPaths.O((System.String)q.wf(), "");
        }
        this.trackingPaths = true;
      }
      else {
        this.trackingPaths = false;
      }
    }

    public override void EndAggregate(NameValueTable f) {
      // The flags below are derived once here and read on every element event, so this must run
      // before elements are written.
      keyPaths = BuildNodeTable(f, PreserveWhitespace, false);
      hasKeyPaths = keyPaths != null && keyPaths.G() > 0;
      if (hasKeyPaths) {
        KeyCursor q = keyPaths.y();
        while (q.wD()) {
          System.String z = (System.String)q.wf();
          System.String ab = "";
          // The attribute part is split off only when '@' follows at least one character; a
          // leading '@' leaves z whole.
          System.Int32 ac = z.IndexOf('@');
          if (ac > 0) {
            ab = StringHelper.V(z, ac);
            z = StringHelper.u(z, 0, ac);
          }
          if (!isArray && z.EndsWith("]")) {
            isArray = true;
          }
          if (z.IndexOf('[') > 0) {
            isIndexed = true;
            // With IndexOf returning -1 when "[0]" is absent, this holds for any path longer than
            // two characters. It fails only when "[0]" is found as the final three characters,
            // e.g. "a[0]": 1 < 1 is false, while "a[0]/b": 1 < 3 is true.
            if (z.IndexOf("[0]") < (z.Length - 3)) {
              hasZeroIndex = true;
              System.String ad = Strings.Dg(z, "[0]", "");
              // A trailing "[0]" is cut from the value side only, so both the indexed and
              // unindexed spellings meet under one PathMap entry.
              if (z.EndsWith("[0]")) {
                z = StringHelper.u(z, 0, z.Length - 3);
              }
              this.PathMap.k(ad + ab, z + ab);
            }
          }
        }
      }
    }
    /// <summary> Process and element </summary>
    public override void WriteStartElement(System.String f, System.String q, System.String z, System.Boolean ab) {
      if (Error == null) {
        // Captured before the base call so LinkParentAttributes receives the repeat path as it
        // stood before this element.
        System.String ac = RepeatPathBuffer.ToString();
        try {
          // The previous element's link must be closed before the base moves the path buffers to
          // the new element.
          if (linkToLastChild) {
            CloseAttributeLink(f, q, z, ab);
          }
        }
        catch (System.Exception ad) {
          // Storing the exception and returning stops this event. The Error check at the top then
          // skips all later events.
          Error = ad;
          return;
        }
        base.WriteStartElement(f, q, z, ab);
        if (Writer.d()) {
          try {
            if (hasKeyPaths) {
              // Up to three candidates are tried in turn: the plain path, the repeat path
              // (translated through PathMap), and the repeat path with a sibling index. Each uses
              // the same guard before pushing onto pathStack.
              System.String ae = PathBuffer.ToString();
              if (keyPaths.ContainsKey(ae)) {
                if (pathStack.b() || !pathStack.j(ae)) {
                  pathStack.x(ae);
                }
              }
              if (isIndexed) {
                System.String ah = RepeatPathBuffer.ToString();
                if (hasZeroIndex) {
                  if (this.PathMap.ContainsKey(ah)) {
                    ah = this.PathMap.H(ah);
                  }
                }
                if (keyPaths.ContainsKey(ah)) {
                  if (pathStack.b() || !pathStack.j(ah)) {
                    pathStack.x(ah);
                  }
                }
                if (isArray) {
                  // The index comes from the count at the second-from-top ElementStack entry. For
                  // ah "r/item" with a count of 2, the candidate is "r/item[2]".
                  System.String ai = ah + "[" + ElementStack.GetCount(ElementStack.Size() - 2) + "]";
                  if (keyPaths.ContainsKey(ai)) {
                    if (pathStack.b() || !pathStack.j(ai)) {
                      pathStack.x(ai);
                    }
                  }
                }
              }
              if (!pathStack.b()) {
                // Only reached when one of the candidates above made pathStack active. The element
                // name and, when NeedsRepeatFlush, each attribute pair are then added.
                pathStack.C(q);
                if (this.NeedsRepeatFlush) {
                  System.Int32 al = TextParser.u();
                  for (System.Int32 ap = 0; ap < al; ap++) {
                    pathStack.x(TextParser.M(ap), TextParser.j(ap));
                  }
                }
              }
            }
            if (linkToLastChild) {
              LinkParentAttributes(ac, f, q, z, ab);
            }
          }
          catch (System.Exception ad) {
            Error = ad;
          }
        }
      }
    }

    /// <summary> Process end element </summary>
    public override void WriteEndElement(System.String f, System.String q, System.String z, System.Boolean ab) {
      if (Error == null) {
        try {
          if (pathStack.b() == false) {
            // The element's text is handed to pathStack, and the loop then moves each resulting
            // entry into siblingLinks. The loop creates a new list the first time a key is seen
            // and appends afterwards.
            pathStack.y(this.TextBuffer.ToString());
            pathStack.E();
            while (pathStack.F()) {
              if (this.siblingLinks.ContainsKey(pathStack.M())) {
                this.siblingLinks.H(pathStack.M()).Add((System.String)pathStack.S());
              }
              else {
                ValueList<string> ac = new ValueList<string>();
                ac.Add((System.String)pathStack.S());
                this.siblingLinks.k(pathStack.M(), ac);
              }
              pathStack.V();
            }
          }
          if (cursor != null) {
            cursor.I(this.TextBuffer.ToString());
            cursor.V();
            // The cursor's text joins an existing list for its key. It starts a new list only when
            // the key is in linkedPaths; otherwise it is not stored.
            if (this.siblingLinks.ContainsKey(cursor.F())) {
              this.siblingLinks.H(cursor.F()).Add(cursor.ToString());
            }
            else if (linkedPaths.ContainsKey(cursor.F())) {
              ValueList<string> ac = new ValueList<string>();
              ac.Add(cursor.ToString());
              this.siblingLinks.k(cursor.F(), ac);
            }
          }
          // Pending sibling text is flushed when the closing path equals Writer.G(), so each group
          // is written once its enclosing element ends.
          if (Writer.d() && this.siblingLinks.C() > 0 && PathBuffer.ToString().Equals(Writer.G())) {
            ResolveSiblingLinks();
          }
          // The base call comes last so PathBuffer and TextBuffer still describe the closing
          // element during collection.
          base.WriteEndElement(f, q, z, ab);
        }
        catch (System.Exception ad) {
          Error = ad;
        }
        finally { }
      }
    }

    protected internal override void FlushPages() {
      // resolves linkage to any unclosed element (like a self closed element), and closes the element sibling linkage
      if (Writer.d() && this.siblingLinks.C() > 0) {
        ResolveSiblingLinks();
      }
      base.FlushPages();
    }

    protected internal override void WriteElementValue(System.String f) {
      // Pruning first lets tracking switch off before the lookup below when the last pending path
      // is consumed.
      RemoveTrackedPaths();
      if (this.trackingPaths) {
        System.String q = RepeatPathBuffer.ToString();
        if (this.PathMap.ContainsKey(q)) {
          q = this.PathMap.H(q);
        }
        // Values of linked repeat paths go through WriteValue with true, and the base
        // WriteElementValue is skipped for them.
        if (linkedPaths.ContainsKey(q)) {
          base.WriteValue(f, true);
          return;
        }
      }
      base.WriteElementValue(f);
    }

    /// <summary> Resolves the parent linkage for the sibling elements of the same nodepath </summary>
    private void ResolveSiblingLinks() {
      // For each key, the fragments are concatenated in the order they were added and passed to
      // Writer.M together with that key's Paths entry.
      KeyCursor f = this.siblingLinks.M();
      while (f.wD()) {
        System.String q = (System.String)f.wf();
        ValueList<string> z = this.siblingLinks.H(q);
        TextBuilder ab = new TextBuilder();
        foreach (System.String ac in z) {
          ab.Append(ac);
        }
        Writer.M(q, (System.String)Paths.M(q), ab.ToString());
      }
      // Cleared afterwards so no fragment can be written twice by a later flush.
      this.siblingLinks.Clear();
    }

    /// <summary> Removes any empty memory stack of tracked elementpaths and attribute storage </summary>
    private void RemoveTrackedPaths() {
      if (this.trackingPaths && pendingPaths != null) {
        // Three forms of the current position are removed: the plain path, the repeat path with
        // the current count suffix, and the bare repeat path. The last two depend on the
        // HasTrailingRepeat and HasRepeatedPaths flags.
        System.String f = PathBuffer.ToString();
        if (pendingPaths.ContainsKey(f)) {
          pendingPaths.Remove(f);
        }
        System.String q = RepeatPathBuffer.ToString();
        if (HasIndexedRoot) {
          if (this.PathMap.ContainsKey(q)) {
            q = this.PathMap.H(q);
          }
        }
        if (HasTrailingRepeat) {
          // For q "r/item" and a top count of 3, the key removed is "r/item[3]".
          System.String z = q + "[" + ElementStack.PeekCount() + "]";
          if (pendingPaths.ContainsKey(z)) {
            pendingPaths.Remove(z);
          }
        }
        if (HasRepeatedPaths) {
          if (pendingPaths.ContainsKey(q)) {
            pendingPaths.Remove(q);
          }
        }
        // Once every pending path is consumed, tracking turns off. WriteElementValue and
        // LinkParentAttributes then skip their lookups.
        if (pendingPaths.G() == 0) {
          pendingPaths = null;
          this.trackingPaths = false;
        }
      }
    }

    /// <summary> Closes attribute map linkage for previous element </summary>
    private void CloseAttributeLink(System.String f, System.String q, System.String z, System.Boolean ab) {
      // Acts only while a cursor is open and its key still holds fragments in siblingLinks.
      if (this.trackingPaths && linkedPaths.C() > 0 && cursor != null && this.siblingLinks.ContainsKey(cursor.F())) {
        if (RepeatPathBuffer.W() > 0) {
          // The incoming f argument is replaced by the child's full path. With repeat path
          // "r/item", a top count of 2 and q "name", it becomes "r/item[2]/name"; a zero count
          // drops the "[n]" part.
          f = RepeatPathBuffer.ToString() + (ElementStack.PeekCount() > 0 ? "[" + ElementStack.PeekCount() + "]" : "") + "/" + q;
        }
        else {
          f = this.PathBuffer.ToString() + "/" + q;
        }
        // When the new child belongs to a different path than the open cursor, that cursor's
        // fragments are written and its entry removed. The cursor is then released so a new one
        // can start.
        if (!cursor.F().Equals(f) && this.siblingLinks.ContainsKey(cursor.F())) {
          ValueList<string> ac = this.siblingLinks.H(cursor.F());
          TextBuilder ad = new TextBuilder();
          foreach (System.String ae in ac) {
            ad.Append(ae);
          }
          Writer.M(cursor.F(), (System.String)Paths.M(cursor.F()), ad.ToString());
          this.siblingLinks.E(cursor.F());
          cursor.r();
          cursor = null;
        }
      }
    }

    /// <summary> Processed element attribute linkage to preceding parent element </summary>
    private void LinkParentAttributes(System.String f, System.String q, System.String z, System.String ab, System.Boolean ac) {
      if (this.trackingPaths) {
        System.Boolean ad = false;
        // Linking is attempted only for elements deeper than the Writer.G() path, and only for
        // parents already in EmittedPaths.
        if (ParentPath.Length > Writer.G().Length) {
          if (EmittedPaths.ContainsKey(ParentPath)) {
            if (Paths.ContainsKey(ParentPath)) {
              if (pathStack.b() || !pathStack.j(ParentPath)) {
                pathStack.x(ParentPath);
                // The same sequence repeats for ParentPath, for the mapped repeat path f, and for
                // f with a sibling index. The sequence adds the parent's last path segment, then
                // the saved attributes of the previous element. Each success clears pendingPaths
                // and sets ad.
                pathStack.u(StringHelper.V(ParentPath, ParentPath.LastIndexOf('/') + 1), pathStack.O() - 1);
                if (attributeNames.q() > 0) {
                  for (System.Int32 ae = 0; ae < attributeNames.q(); ae++) {
                    pathStack.x(attributeNames.E(ae), attributeValues.E(ae), pathStack.O() - 1);
                  }
                }
                pendingPaths = null;
                ad = true;
              }
            }
            if (HasRepeatedPaths) {
              if (HasIndexedRoot) {
                // f is the repeat path captured in WriteStartElement before the base call,
                // translated through PathMap when the root is indexed.
                if (this.PathMap.ContainsKey(f)) {
                  f = this.PathMap.H(f);
                }
              }
              if (Paths.ContainsKey(f)) {
                if (pathStack.b() || !pathStack.j(f)) {
                  pathStack.x(f);
                  pathStack.u(StringHelper.V(ParentPath, ParentPath.LastIndexOf('/') + 1), pathStack.O() - 1);
                  if (attributeNames.q() > 0) {
                    for (System.Int32 ae = 0; ae < attributeNames.q(); ae++) {
                      pathStack.x(attributeNames.E(ae), attributeValues.E(ae), pathStack.O() - 1);
                    }
                  }
                  pendingPaths = null;
                  ad = true;
                }
              }
              if (HasTrailingRepeat) {
                // For f "r/item" and a count of 1 at the second-from-top ElementStack entry, the
                // candidate is "r/item[1]".
                System.String ah = f + "[" + ElementStack.GetCount(ElementStack.Size() - 2) + "]";
                if (Paths.ContainsKey(ah)) {
                  if (pathStack.b() || !pathStack.j(ah)) {
                    pathStack.x(ah);
                    pathStack.u(StringHelper.V(ParentPath, ParentPath.LastIndexOf('/') + 1), pathStack.O() - 1);
                    if (attributeNames.q() > 0) {
                      for (System.Int32 ae = 0; ae < attributeNames.q(); ae++) {
                        pathStack.x(attributeNames.E(ae), attributeValues.E(ae), pathStack.O() - 1);
                      }
                    }
                    pendingPaths = null;
                    ad = true;
                  }
                }
              }
            }
          }
          // This element's attributes are saved so the next child can link them to this element as
          // its parent.
          if (this.NeedsRepeatFlush) {
            attributeNames.Clear();
            attributeValues.Clear();
            System.Int32 ai = TextParser.u();
            for (System.Int32 ae = 0; ae < ai; ae++) {
              attributeNames.Add(TextParser.M(ae));
              attributeValues.Add(TextParser.j(ae));
            }
          }
          // After a parent link succeeds, the open cursor is no longer needed and is dropped.
          if (ad == true && cursor != null) {
            cursor.l();
            cursor = null;
          }
        }
        // Fallback when no parent link was made: a cursor is opened for the current repeat path if
        // it is a Paths key not yet emitted.
        if (ad == false) {
          System.String al = RepeatPathBuffer.ToString();
          if (this.PathMap.ContainsKey(al)) {
            al = this.PathMap.H(al);
          }
          if (Paths.ContainsKey(al) && !EmittedPaths.ContainsKey(this.PathBuffer.ToString())) {
            // On the first repeated occurrence (count above zero), the key is recorded in
            // linkedPaths with the current Writer.G() value. Any text of the previous cursor is
            // moved into siblingLinks first.
            if (ElementStack.PeekCount() > 0) {
              if (!linkedPaths.ContainsKey(al)) {
                linkedPaths.k(al, Writer.G());
                Writer.k(al);
                if (cursor != null) {
                  ValueList<string> ap = new ValueList<string>();
                  ap.Add(cursor.ToString());
                  this.siblingLinks.k(cursor.F(), ap);
                  cursor.l();
                }
                pendingPaths = null;
              }
            }
            // A fresh cursor is opened for every such element, even when the key was already
            // linked. It receives the element's attributes directly and keeps copies for the next
            // element.
            cursor = new PathCursor(al, cursorOption);
            cursor.M(z);
            if (this.NeedsRepeatFlush) {
              attributeNames.Clear();
              attributeValues.Clear();
              System.Int32 ai = TextParser.u();
              for (System.Int32 ae = 0; ae < ai; ae++) {
                cursor.u(TextParser.M(ae), TextParser.j(ae));
                attributeNames.Add(TextParser.M(ae));
                attributeValues.Add(TextParser.j(ae));
              }
            }
          }
          else if (Paths.ContainsKey(this.PathBuffer.ToString()) && this.NeedsRepeatFlush) {
            attributeNames.Clear();
            attributeValues.Clear();
            System.Int32 ai = TextParser.u();
            for (System.Int32 ae = 0; ae < ai; ae++) {
              attributeNames.Add(TextParser.M(ae));
              attributeValues.Add(TextParser.j(ae));
            }
          }
        }
        // As in WriteStartElement, the name and attributes are recorded only while pathStack is
        // active.
        if (pathStack.b() == false) {
          pathStack.C(z);
          if (this.NeedsRepeatFlush) {
            System.Int32 ai = TextParser.u();
            for (System.Int32 ae = 0; ae < ai; ae++) {
              pathStack.x(TextParser.M(ae), TextParser.j(ae));
            }
          }
        }
      }
    }

  }

  /// <summary> Serializes the flatten output to a file or memory depending on the transformer type.  (Memory mode is the fastest) </summary>
  internal class ElementFlattenWriter : XmlFlattener {

    /// <summary>
    /// In RepeatsEnabled and EmitValue, a negative value means unlimited indexed repeats and zero
    /// disables them. Otherwise, indexes below this value are written.
    /// </summary>
    protected internal System.Int32 limit = -1;

    /// <summary>
    /// EmitValue writes indexed repeats only while the recursion depth is below this value.
    /// </summary>
    private System.Int32 maxDepth = 0;

    protected internal System.Boolean flattenLists = false;

    /// <summary>
    /// Threshold compared with recordCount in AdvanceNode to decide when a non-forced flush
    /// happens.
    /// </summary>
    protected internal System.Int32 rowCount = ElementNode.X;

    private System.Boolean separateLines = false;

    protected internal ElementNode currentNode = null;

    /// <summary>
    /// Records every path written as a linked or concatenated value, with empty values. It is
    /// exposed through ReadFlatPairs.
    /// </summary>
    private CountingMap<string, string> linkMap = new CountingMap<string, string>();

    protected internal System.Int32 recordCount = 0;
    /// <summary> While loading will clear all caches </summary>
    public override void FinishDocument() {
      // With a repeat pending, the writer first moves to currentNode.F() when one exists, so the
      // forced flush starts from that node.
      if (PendingRepeat && this.Writer.d() && currentNode.F() != null) {
        currentNode = currentNode.F();
      }
      // Passing true forces output regardless of recordCount, so everything still buffered is
      // written before the base completes.
      AdvanceNode(true);
      currentNode.k();
      base.FinishDocument();
    }
    /// <summary> Retrieves the element map. </summary>
    public override CountingMap<string, string> ReadFlatNodes() {
      CountingMap<string, string> f = this.Writer.M();
      return f;
    }
    /// <summary> Retrieves the parent linkage map </summary>
    public override CountingMap<string, string> ReadFlatPairs() {
      CountingMap<string, string> f = this.linkMap;
      return f;
    }
    /// <summary> Not available </summary>
    public override void ReadFlattened(NameValueTable f) {
      // This writer keeps no element map, so the call always fails with FilterException.
      throw new FilterException("XmlStreamFlatten", "ElementMap is not available here.  Please use XmlStream, XmlStreamIndexed or XmlStreamAggregates");
    }

    public override void WriteStartElement(System.String f, System.String q, System.String z, System.Boolean ab) {
      if (this.Error == null) {
        // With a repeat pending, a "/" node is created at the top level, before any path exists.
        if (PendingRepeat && this.Writer.d() == false && PathBuffer.W() == 0) {
          currentNode = currentNode.y("/", "");
        }
        base.WriteStartElement(f, q, z, ab);
        if (this.Writer.d()) {
          try {
            // An element whose path length matches the Writer.G() path starts a new node, which
            // becomes current. Deeper elements are added onto the current node.
            if (PathBuffer.W() == this.Writer.G().Length) {
              currentNode = currentNode.y(PathBuffer.ToString(), ElementName);
            }
            else {
              currentNode.q(PathBuffer.ToString(), ElementName);
            }
            if (this.NeedsRepeatFlush) {
              System.Int32 ac = TextParser.u();
              for (System.Int32 ad = 0; ad < ac; ad++) {
                currentNode.P(TextParser.M(ad), TextParser.j(ad));
              }
            }
          }
          catch (System.Exception ae) {
            this.Error = ae;
          }
        }
      }
    }

    /// <summary> Process end element </summary>
    public override void WriteEndElement(System.String f, System.String q, System.String z, System.Boolean ab) {
      if (this.Error == null) {
        try {
          if (this.Writer.d()) {
            // At the node's own depth, text-bearing elements are added again with the namespace
            // prefix dropped from q.
            if (TextBuffer.W() > 0 && PathBuffer.W() == this.Writer.G().Length) {
              currentNode.q(PathBuffer.ToString(), q.IndexOf(':') > 0 ? StringHelper.V(q, q.IndexOf(':') + 1) : q);
            }
            currentNode.N(PathBuffer.ToString(), TextBuffer.ToString());
            // Closing the element that opened the node returns currentNode to F(), mirroring the
            // switch made in WriteStartElement.
            if (PathBuffer.W() == this.Writer.G().Length) {
              currentNode = currentNode.F();
            }
          }
          base.WriteEndElement(f, q, z, ab);
        }
        catch (System.Exception ad) {
          this.Error = ad;
        }
        finally { }
      }
    }

    protected internal override void FlushPages() {
      AdvanceNode(false);
    }
    /// <summary> Serializes the memory to the output stream / file / memory </summary>
    protected internal virtual void AdvanceNode(System.Boolean f) {
      // A flush happens when forced, or when recordCount has reached rowCount and currentNode.F()
      // is null. recordCount restarts at zero in either case.
      if (f || (recordCount >= rowCount && currentNode.F() == null)) {
        recordCount = 0;
        // Commit flush elements
        if (currentNode.y()) {
          ValueList<ElementNode> q = currentNode.l();
          for (System.Int32 z = 0; z < q.q(); z++) {
            EmitNode(q.E(z));
          }
        }
        currentNode.I();
      }
    }
    /// <summary> Serializes the memory to the output stream / file / memory </summary>
    protected internal virtual void EmitNode(ElementNode f) {
      this.Writer.Begin(f.r());
      // q holds per-path counts taken from the node, z counts indexed repeats per path, and ab
      // accumulates concatenated repeat text. All three are shared across the recursive EmitValue
      // calls for this node.
      CountingMap<string, System.Int32> q = f.V();
      CountingMap<string, System.Int32> z = new CountingMap<string, System.Int32>();
      CountingMap<string, TextBuilder> ab = new CountingMap<string, TextBuilder>();
      EmitAttributes(f.r(), f.P());
      for (System.Int32 ac = 0; ac < f.A(); ac++) {
        NavigateNode(f.N(ac), q, z, ab, 0);
      }
      // Concatenated repeat text is written once per path, only after all children have been
      // visited.
      if (ab.C() > 0) {
        // write contents into flatten stream
        KeyCursor ad = ab.M();
        while (ad.wD()) {
          System.String ae = (System.String)ad.wf();
          SetValue(ae, ab.H(ae).ToString());
        }
      }
      // Child nodes are emitted recursively inside this node's Begin/End pair, so their output
      // nests within it.
      if (f.y()) {
        ValueList<ElementNode> ah = f.l();
        for (System.Int32 ac = 0; ac < ah.q(); ac++) {
          EmitNode(ah.E(ac));
        }
      }
      if (this.Writer.q()) {
        // recordCount grows per emitted node only when Writer.q() holds, feeding the rowCount
        // check in AdvanceNode.
        recordCount++;
      }
      this.Writer.End();
      base.FlushPages();
    }

    /// <summary> Navigates to separate sibling nodepaths and elements </summary>
    private void NavigateNode(NodeInfo f, CountingMap<string, System.Int32> q, CountingMap<string, System.Int32> z, CountingMap<string, TextBuilder> ab, System.Int32 ac) {
      // write to flatten stream
      EmitValue(f.W(), f, q, z, ab, ac);
    }

    /// <summary> Extracts the page of data and writes to flatten stream </summary>
    protected internal virtual void EmitValue(System.String f, NodeInfo q, CountingMap<string, System.Int32> z, CountingMap<string, System.Int32> ab, CountingMap<string, TextBuilder> ac, System.Int32 ad) {
      // The node's count entry selects one of three ElementNode constants. A missing entry yields
      // -1, which matches no case, and the node is skipped.
      System.Int32 ae = z.ContainsKey(q.W()) ? z.H(q.W()) : -1;
      if (ae == ElementNode.X) {
        if (this.Writer.d() && this.Writer.G().Length == f.Length) {
          AddMapping(f, q.A(), q.I());
        }
        else {
          SetValue(f, q.I());
        }
        EmitAttributes(f, q);
      }
      else if (ae == ElementNode.U) {
        // With flattenLists, each child is written under its own path f + "/" + name at the same
        // depth. Without it, the node's text is written as a single value and its path is recorded
        // in linkMap.
        if (flattenLists) {
          EmitAttributes(f, q);
          if (q.T()) {
            ValueList<NodeInfo> ah = q.q();
            foreach (NodeInfo ai in ah) {
              EmitValue(f + "/" + ai.A(), ai, z, ab, ac, ad);
            }
          }
        }
        else {
          linkMap.k(f, "");
          SetValue(f, q.I());
        }
      }
      else if (ae == ElementNode.n) {
        linkMap.k(f, "");
        if (ac.ContainsKey(f) == false) {
          ac.k(f, new TextBuilder());
        }
        TextBuilder al = ac.H(f);
        // With separateLines, successive values for one path are joined by CRLF; otherwise they
        // run together.
        if (separateLines && al.W() > 0) {
          al.Append("\r\n");
        }
        al.Append(q.I());
        if (RepeatsEnabled() && ad < maxDepth) {
          // The per-path counter starts at 0 and rises with each occurrence. The first "r/item"
          // becomes "r/item[0]", the next "r/item[1]"; with limit 2, the third (ap 2) gets no
          // indexed copy.
          System.Int32 ap = 0;
          if (ab.ContainsKey(f) == false) {
            ab.k(f, ap);
          }
          else {
            ap = ab.H(f) + 1;
            ab.k(f, ap);
          }
          if (this.limit < 0 || ap < this.limit) {
            f = f + "[" + ap + "]";
            // A node without children writes its first value under the indexed path. Nested nodes
            // either write their text or, with flattenLists, recurse one level deeper.
            if (!q.T()) {
              SetValue(f, q.u().RK(0));
              EmitAttributes(f, q);
            }
            else if (!flattenLists) {
              linkMap.k(f, "");
              SetValue(f, q.I());
            }
            else {
              EmitAttributes(f, q);
              foreach (NodeInfo ai in q.q()) {
                EmitValue(f + "/" + ai.A(), ai, z, ab, ac, ad + 1);
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Left empty: this writer produces output only from the node tree in EmitNode.
    /// </summary>
    protected internal override void WriteRepeatPaths() {
    }

    protected internal override void WriteElementValue(System.String f) {
    }

    protected internal override void WriteLeafOrAttribute(System.String f, System.String q, System.String z, System.Boolean ab) {
    }

    protected internal virtual void SkipValue(System.String f, System.String q) {
    }
    /// <summary> Called to serialize a value to the flatten stream / memory </summary>
    protected internal virtual void SetValue(System.String f, System.String q) {
      this.Writer.P(f, q);
    }
    /// <summary> Called to serialize a value with an attribute nodepath to the flattened stream/memory  </summary>
    protected internal virtual void AddMapping(System.String f, System.String q, System.String z) {
      this.Writer.M(f, q, z);
    }
    /// <summary> Flatten attributes to stream / memory </summary>
    protected internal void EmitAttributes(System.String f, NodeInfo q) {
      if (this.NeedsRepeatFlush && q.E()) {
        // Each attribute is written as "path@name". For f "r/item[0]" and attribute id, the key is
        // "r/item[0]@id".
        System.Int32 z = q.G().H();
        for (System.Int32 ab = 0; ab < z; ab++) {
          SetValue(f + "@" + q.G().RK(ab), q.M().RK(ab));
        }
      }
    }

    private System.Boolean RepeatsEnabled() {
      // Only zero disables repeats, so the default of -1 keeps them on with no cap.
      return this.limit != 0;
    }
  }
}
