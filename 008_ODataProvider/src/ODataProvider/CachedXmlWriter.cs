/*
 * Caches values for mapped element paths and writes each path's values out as one joined value
 * rather than one at a time. SetPathMap and AggregateItems prepare the lookup state: the set of
 * still-pending mapped paths, the flattened aggregate path map, and aliases that drop "[0]" from
 * array paths. During parsing, StartElement registers matching paths on the writer. In aggregate
 * mode it also tracks repeated elements through pendingEntry, and EndElement moves the finished
 * text into pendingValues keyed by path. The cache is written through outputBuffer.WriteMapped
 * when the output root element closes, on FlushItems, at document end when aggregate paths exist,
 * and for pendingEntry's own path when a later element starts at a different path.
 */
using System;
using System.Data.Common;
using EvdeFen.Sql;
namespace ODataProvider {
 internal partial class CachedXmlWriter : JsonStreamIndexed {
  /// <summary>
  /// Outside aggregate mode, path tracking is switched off and the pending set is dropped, so
  /// WriteValue goes straight to the base class. If aggregate mode is not set by the time this
  /// runs, tracking set up by SetPathMap is lost.
  /// </summary>
  public override void InitializePaths(ValueList<string> paths) {
   base.InitializePaths(paths);
   if (!aggregateFlag) {
    trackingPaths=false;
    if (pendingPaths!=null) {
     pendingPaths.Clear();
    }
    pendingPaths=null;
   }
  }
  /// <summary>
  /// Cached aggregate values are written before the base class finishes the document, so nothing
  /// left in pendingValues is lost.
  /// </summary>
  public override void EndDocument() {
   if (hasAggregatePaths) {
    FlushCachedValues();
   }
   base.EndDocument();
  }
  public override void SetAggregateFlag(bool value) {
   aggregateFlag=value;
  }
  /// <summary>
  /// Copies every key of the path map into pendingPaths with an empty value. RemovePendingPaths
  /// crosses these off as values arrive and stops tracking once none remain.
  /// </summary>
  public override void SetPathMap(NameValueStore map) {
   base.SetPathMap(map);
   if (hasPathMap) {
    pendingPaths=new NameValueStore(pathMap.Count());
    KeyEnumerator keys=pathMap.GetKeys();
    while (keys.MoveNext()) {
     pendingPaths.Add((string)keys.GetCurrent(),"");
    }
    trackingPaths=true;
   }
   else {
    trackingPaths=false;
   }
  }
  /// <summary>
  /// Besides storing the flat map, this sets the flags that let StartElement skip array, alias and
  /// index lookups when no aggregate path needs them.
  /// </summary>
  public override void AggregateItems(NameValueStore map) {
   aggregatePaths=BuildFlatMap(map,lowerCaseKeys,false);
   hasAggregatePaths=aggregatePaths!=null&&aggregatePaths.Count()>0;
   if (hasAggregatePaths) {
    KeyEnumerator keys=aggregatePaths.GetKeys();
    while (keys.MoveNext()) {
     string path=(string)keys.GetCurrent();
     string attribute="";
     // An '@' after the first character splits off the attribute part, e.g. "a/b@id" gives path
     // "a/b". The attribute part is put back onto both the alias key and its value.
     int at=path.IndexOf('@');
     if (at>0) {
      attribute=TextHelper.Substring(path,at);
      path=TextHelper.Substring(path,0,at);
     }
     // Any path ending in ']' makes StartElement also try the indexed form plain[n].
     if (!hasIndexSuffix&&path.EndsWith("]")) {
      hasIndexSuffix=true;
     }
     if (path.IndexOf('[')>0) {
      hasArrayPaths=true;
      // Example: "a[0]/b[0]" has "[0]" at 1, which is below 6, so the alias "a/b" maps to "a[0]/b"
      // after the trailing "[0]" is cut. "a[0]" fails, because 1 is not below 1. Without "[0]",
      // IndexOf gives -1, which passes for paths longer than two characters, and the alias then
      // maps the path to itself.
      if (path.IndexOf("[0]")<path.Length-3) {
       hasZeroIndexPaths=true;
       string plain=StringHelper.Replace(path,"[0]","");
       if (path.EndsWith("[0]")) {
        path=TextHelper.Substring(path,0,path.Length-3);
       }
       pathAliases.Set(plain+attribute,path+attribute);
      }
     }
    }
   }
  }
  /// <summary>
  /// Once Error is set, every later callback returns at once. Exceptions are stored in Error
  /// instead of being thrown.
  /// </summary>
  public override void StartElement(string uri, string name, string qualifiedName, bool isEmpty) {
   if (Error!=null) {
    return;
   }
   // Captured before the base class handles the element, so ProcessRepeatedElement sees the value
   // from before this element.
   string previous=basePath.ToString();
   try {
    if (aggregateFlag) {
     FlushPendingEntry(uri,name,qualifiedName,isEmpty);
    }
   }
   catch(System.Exception ex) {
    Error=ex;
    return;
   }
   base.StartElement(uri,name,qualifiedName,isEmpty);
   // Elements outside the active output region are not collected.
   if (!outputBuffer.IsActive()) {
    return;
   }
   try {
    if (hasAggregatePaths) {
     string path=pathBuilder.ToString();
     if (aggregatePaths.ContainsKey(path)) {
      // The IsEmpty/Contains check keeps each path registered on the writer at most once.
      if (writer.IsEmpty()||!writer.Contains(path)) {
       writer.Add(path);
      }
     }
     if (hasArrayPaths) {
      // The plain path is tried as is or through its "[0]" alias, e.g. "a/b" becoming "a[0]/b".
      string plain=basePath.ToString();
      if (hasZeroIndexPaths) {
       if (pathAliases.ContainsKey(plain)) {
        plain=pathAliases.Get(plain);
       }
      }
      if (aggregatePaths.ContainsKey(plain)) {
       if (writer.IsEmpty()||!writer.Contains(plain)) {
        writer.Add(plain);
       }
      }
      if (hasIndexSuffix) {
       // The index comes from the current stack entry, i.e. the position of this element,
       // e.g. plain "a/b" with 2 there gives "a/b[2]".
       string indexed=plain+"["+pathStack.CurrentIndex()+"]";
       if (aggregatePaths.ContainsKey(indexed)) {
        if (writer.IsEmpty()||!writer.Contains(indexed)) {
         writer.Add(indexed);
        }
       }
      }
     }
     // Once any path is registered, the element name and, with repeatAttributes, its attributes
     // are attached to the writer's current entry.
     if (!writer.IsEmpty()) {
      writer.SetCurrentName(name);
      if (repeatAttributes) {
       int count=parser.AttributeCount();
       for (int n=0;n<count;n++) {
        writer.AddAttribute(parser.AttributeName(n),parser.AttributeValue(n));
       }
      }
     }
    }
    if (aggregateFlag) {
     ProcessRepeatedElement(previous,uri,name,qualifiedName,isEmpty);
    }
   }
   catch(System.Exception ex) {
    Error=ex;
   }
  }
  public override void EndElement(string uri, string name, string qualifiedName, bool isEmpty) {
   if (Error!=null) {
    return;
   }
   try {
    // Each writer entry appends its value to the list for its path, creating the list on first
    // use, and is then removed, so the writer is empty again for the next element.
    if (!writer.IsEmpty()) {
     writer.SetText(valueBuilder.ToString());
     writer.Reset();
     while (writer.HasCurrent()) {
      if (pendingValues.ContainsKey(writer.CurrentPath())) {
       pendingValues.Get(writer.CurrentPath()).Add(writer.CurrentValue());
      }
      else {
       ItemCollection<string> values=new ItemCollection<string>();
       values.Add(writer.CurrentValue());
       pendingValues.Set(writer.CurrentPath(),values);
      }
      writer.RemoveCurrent();
     }
    }
    // The held entry gets this element's text. Its value joins an existing list, or starts a new
    // one only when its path is an aggregate root; otherwise it is not cached here.
    if (pendingEntry!=null) {
     pendingEntry.SetText(valueBuilder.ToString());
     pendingEntry.Complete();
     if (pendingValues.ContainsKey(pendingEntry.GetPath())) {
      pendingValues.Get(pendingEntry.GetPath()).Add(pendingEntry.ToString());
     }
     else if (aggregateRoots.ContainsKey(pendingEntry.GetPath())) {
      ItemCollection<string> values=new ItemCollection<string>();
      values.Add(pendingEntry.ToString());
      pendingValues.Set(pendingEntry.GetPath(),values);
     }
    }
    // Closing the output root element flushes the cache before base.EndElement runs.
    if (outputBuffer.IsActive()&&pendingValues.Count()>0&&pathBuilder.ToString().Equals(outputBuffer.GetRootPath())) {
     FlushCachedValues();
    }
    base.EndElement(uri,name,qualifiedName,isEmpty);
   }
   catch(System.Exception ex) {
    Error=ex;
   }
  }
  protected internal override void FlushItems() {
   // Cached values are written before whatever base.FlushItems emits.
   if (outputBuffer.IsActive()&&pendingValues.Count()>0) {
    FlushCachedValues();
   }
   base.FlushItems();
  }
  protected internal override void WriteValue(string value) {
   // Each value first crosses its paths off pendingPaths. While tracking, a value at an aggregate
   // root (after alias lookup) is stored through StoreValueAt instead of being written.
   RemovePendingPaths();
   if (trackingPaths) {
    string path=basePath.ToString();
    if (pathAliases.ContainsKey(path)) {
     path=pathAliases.Get(path);
    }
    if (aggregateRoots.ContainsKey(path)) {
     base.StoreValueAt(value,true);
     return;
    }
   }
   base.WriteValue(value);
  }
  /// <summary>
  /// Concatenates each path's values with no separator and writes them under the path's mapped
  /// name, e.g. ["x","y"] at "a/b" gives "xy". The cache is then emptied.
  /// </summary>
  private void FlushCachedValues() {
   KeyEnumerator keys=pendingValues.GetKeys();
   while (keys.MoveNext()) {
    string path=(string)keys.GetCurrent();
    ItemCollection<string> values=pendingValues.Get(path);
    CamlStringBuilder text=new CamlStringBuilder();
    foreach (string value in values) {
     text.Append(value);
    }
    outputBuffer.WriteMapped(path,(string)pathMap.Get(path),text.ToString());
   }
   pendingValues.Clear();
  }
  private void RemovePendingPaths() {
   if (!trackingPaths||pendingPaths==null) {
    return;
   }
   // Crosses off the full path, then the indexed plain path when appendIndex is set, then the
   // plain path when matchPlainPath is set.
   string path=pathBuilder.ToString();
   if (pendingPaths.ContainsKey(path)) {
    pendingPaths.Remove(path);
   }
   string plain=basePath.ToString();
   if (useAliases) {
    if (pathAliases.ContainsKey(plain)) {
     plain=pathAliases.Get(plain);
    }
   }
   if (appendIndex) {
    string indexed=plain+"["+pathStack.CurrentIndex()+"]";
    if (pendingPaths.ContainsKey(indexed)) {
     pendingPaths.Remove(indexed);
    }
   }
   if (matchPlainPath) {
    if (pendingPaths.ContainsKey(plain)) {
     pendingPaths.Remove(plain);
    }
   }
   // An empty set ends tracking, so later WriteValue, StartElement and ProcessRepeatedElement
   // calls skip their tracking branches.
   if (pendingPaths.Count()==0) {
    pendingPaths=null;
    trackingPaths=false;
   }
  }
  private void FlushPendingEntry(string uri, string name, string qualifiedName, bool isEmpty) {
   if (!trackingPaths) {
    return;
   }
   // Nothing is written unless a pending entry exists and has cached values.
   if (aggregateRoots.Count()<=0||pendingEntry==null||!pendingValues.ContainsKey(pendingEntry.GetPath())) {
    return;
   }
   string childPath;
   // Example: basePath "a/b" with current index 2 and name "c" gives "a/b[2]/c". An index of 0
   // adds no bracket.
   if (basePath.Length()>0) {
    childPath=basePath.ToString()+(pathStack.CurrentIndex()>0?"["+pathStack.CurrentIndex()+"]":"")+"/"+name;
   }
   else {
    childPath=pathBuilder.ToString()+"/"+name;
   }
   // A following element at the entry's own path keeps accumulating; any other path writes the
   // entry's joined values.
   if (pendingEntry.GetPath().Equals(childPath)||!pendingValues.ContainsKey(pendingEntry.GetPath())) {
    return;
   }
   ItemCollection<string> values=pendingValues.Get(pendingEntry.GetPath());
   CamlStringBuilder text=new CamlStringBuilder();
   foreach (string value in values) {
    text.Append(value);
   }
   outputBuffer.WriteMapped(pendingEntry.GetPath(),(string)pathMap.Get(pendingEntry.GetPath()),text.ToString());
   // The cache key is dropped and the entry released, so the next entry starts fresh.
   pendingValues.RemoveKey(pendingEntry.GetPath());
   pendingEntry.Release();
   pendingEntry=null;
  }
  private void ProcessRepeatedElement(string previous, string uri, string name, string qualifiedName, bool isEmpty) {
   if (!trackingPaths) {
    return;
   }
   bool written=false;
   // Only elements deeper than the output root are matched against repeatPaths.
   if (elementPath.Length>outputBuffer.GetRootPath().Length) {
    if (repeatPaths.ContainsKey(elementPath)) {
     if (pathMap.ContainsKey(elementPath)) {
      if (writer.IsEmpty()||!writer.Contains(elementPath)) {
       writer.Add(elementPath);
       // The writer entry is named after the last path segment, e.g. "a/b/c" gives "c". It
       // receives the attributes remembered from the earlier element.
       writer.SetNameAt(TextHelper.Substring(elementPath,elementPath.LastIndexOf('/')+1),writer.Count()-1);
       for (int n=0;n<attributeNames.Count();n++) {
        writer.AddAttributeAt(attributeNames.Get(n),attributeValues.Get(n),writer.Count()-1);
       }
       // With pendingPaths null, RemovePendingPaths returns early from then on, while
       // trackingPaths stays set.
       pendingPaths=null;
       written=true;
      }
     }
     if (matchPlainPath) {
      if (useAliases) {
       if (pathAliases.ContainsKey(previous)) {
        previous=pathAliases.Get(previous);
       }
      }
      if (pathMap.ContainsKey(previous)) {
       if (writer.IsEmpty()||!writer.Contains(previous)) {
        writer.Add(previous);
        writer.SetNameAt(TextHelper.Substring(elementPath,elementPath.LastIndexOf('/')+1),writer.Count()-1);
        for (int n=0;n<attributeNames.Count();n++) {
         writer.AddAttributeAt(attributeNames.Get(n),attributeValues.Get(n),writer.Count()-1);
        }
        pendingPaths=null;
        written=true;
       }
      }
      if (appendIndex) {
       // The index comes from the stack entry one below the top, not from the current element.
       string indexed=previous+"["+pathStack.Get(pathStack.Count()-2)+"]";
       if (pathMap.ContainsKey(indexed)) {
        if (writer.IsEmpty()||!writer.Contains(indexed)) {
         writer.Add(indexed);
         writer.SetNameAt(TextHelper.Substring(elementPath,elementPath.LastIndexOf('/')+1),writer.Count()-1);
         for (int n=0;n<attributeNames.Count();n++) {
          writer.AddAttributeAt(attributeNames.Get(n),attributeValues.Get(n),writer.Count()-1);
         }
         pendingPaths=null;
         written=true;
        }
       }
      }
     }
    }
    // The current element's attributes are remembered so that a following repeated element can
    // copy them onto its writer entry.
    if (repeatAttributes) {
     attributeNames.Clear();
     attributeValues.Clear();
     int count=parser.AttributeCount();
     for (int n=0;n<count;n++) {
      attributeNames.Add(parser.AttributeName(n));
      attributeValues.Add(parser.AttributeValue(n));
     }
    }
    // An element written as a repeat replaces the held entry, which is discarded without being
    // cached.
    if (written&&pendingEntry!=null) {
     pendingEntry.Discard();
     pendingEntry=null;
    }
   }
   if (!written) {
    string path=basePath.ToString();
    if (pathAliases.ContainsKey(path)) {
     path=pathAliases.Get(path);
    }
    if (pathMap.ContainsKey(path)&&!repeatPaths.ContainsKey(pathBuilder.ToString())) {
     // An indexed occurrence (index above 0) of a mapped path promotes it to an aggregate root.
     // The old root path is saved under it, outputBuffer's root moves to this path, and the
     // earlier entry's text seeds pendingValues.
     if (pathStack.CurrentIndex()>0) {
      if (!aggregateRoots.ContainsKey(path)) {
       aggregateRoots.Set(path,outputBuffer.GetRootPath());
       outputBuffer.SetRootPath(path);
       if (pendingEntry!=null) {
        ItemCollection<string> values=new ItemCollection<string>();
        values.Add(pendingEntry.ToString());
        pendingValues.Set(pendingEntry.GetPath(),values);
        pendingEntry.Discard();
       }
       pendingPaths=null;
      }
     }
     // Each matching element starts a new held entry carrying its name and attributes.
     pendingEntry=new EntryCursor(path,entryMode);
     pendingEntry.SetName(name);
     if (repeatAttributes) {
      attributeNames.Clear();
      attributeValues.Clear();
      int count=parser.AttributeCount();
      for (int n=0;n<count;n++) {
       pendingEntry.AddAttribute(parser.AttributeName(n),parser.AttributeValue(n));
       attributeNames.Add(parser.AttributeName(n));
       attributeValues.Add(parser.AttributeValue(n));
      }
     }
    }
    else if (pathMap.ContainsKey(pathBuilder.ToString())) {
     if (repeatAttributes) {
      attributeNames.Clear();
      attributeValues.Clear();
      int count=parser.AttributeCount();
      for (int n=0;n<count;n++) {
       attributeNames.Add(parser.AttributeName(n));
       attributeValues.Add(parser.AttributeValue(n));
      }
     }
    }
   }
   if (!writer.IsEmpty()) {
    writer.SetCurrentName(name);
    if (repeatAttributes) {
     int count=parser.AttributeCount();
     for (int n=0;n<count;n++) {
      writer.AddAttribute(parser.AttributeName(n),parser.AttributeValue(n));
     }
    }
   }
  }
 }
}
