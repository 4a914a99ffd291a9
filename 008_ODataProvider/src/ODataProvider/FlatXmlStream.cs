/*
 * Flattens streamed XML into rows. During parsing it builds a tree of XmlRecord objects under
 * currentRecord, with one child record per element at the output root depth. FlushRows writes the
 * top-level child records once rowCount reaches flushThreshold and no record is open, and
 * unconditionally at EndDocument. WriteRecord walks each record's nodes and, by node kind, sets
 * single values, expanded or joined containers, and repeated values joined into one column,
 * optionally also as indexed path[n] columns. Element maps are refused, and the inherited
 * value-writing hooks are emptied, so output comes only from this walk.
 */
using System;
using System.Data.Common;
using EvdeFen.Sql;
namespace ODataProvider {
 internal partial class FlatXmlStream : XmlStreamConverter {
  public override void EndDocument() {
   // Steps from a still-open record to its parent so that the forced flush writes from the level
   // above.
   if (hasRootPath&&outputBuffer.IsActive()&&currentRecord.GetParent()!=null) {
    currentRecord=currentRecord.GetParent();
   }
   FlushRows(true);
   currentRecord.Close();
   base.EndDocument();
  }
  public override StringDictionary<string, string> FlattenKeys() {
   return outputBuffer.GetValues();
  }
  public override StringDictionary<string, string> FlattenValues() {
   return flatColumns;
  }
  public override void SetPathMap(NameValueStore map) {
   throw new CompileException("XmlStreamFlatten","ElementMap is not available here.  Please use XmlStream, XmlStreamIndexed or XmlStreamAggregates");
  }
  public override void OnStartElement(string uri, string name, string qualifiedName, bool isEmpty) {
   if (Error!=null) {
    return;
   }
   // Before the output region starts, the first top-level element opens a "/" record, and the
   // records at root depth then hang under it.
   if (hasRootPath&&!outputBuffer.IsActive()&&pathBuilder.Length()==0) {
    currentRecord=currentRecord.AddChildRecord("/","");
   }
   base.OnStartElement(uri,name,qualifiedName,isEmpty);
   if (!outputBuffer.IsActive()) {
    return;
   }
   try {
    // An element at root depth starts a new child record that becomes current; deeper elements
    // become nodes of the current record.
    if (pathBuilder.Length()==outputBuffer.GetRootPath().Length) {
     currentRecord=currentRecord.AddChildRecord(pathBuilder.ToString(),localName);
    }
    else {
     currentRecord.AddNode(pathBuilder.ToString(),localName);
    }
    if (repeatAttributes) {
     int count=parser.AttributeCount();
     for (int n=0;n<count;n++) {
      currentRecord.AddAttribute(parser.AttributeName(n),parser.AttributeValue(n));
     }
    }
   }
   catch(System.Exception ex) {
    Error=ex;
   }
  }
  public override void OnEndElement(string uri, string name, string qualifiedName, bool isEmpty) {
   if (Error!=null) {
    return;
   }
   try {
    if (outputBuffer.IsActive()) {
     // A root element with text also gets its own node, named without any prefix (e.g. "ns:item"
     // gives "item"), so the text has a node to go to.
     if (valueBuilder.Length()>0&&pathBuilder.Length()==outputBuffer.GetRootPath().Length) {
      currentRecord.AddNode(pathBuilder.ToString(),name.IndexOf(':')>0?TextHelper.Substring(name,name.IndexOf(':')+1):name);
     }
     currentRecord.SetNodeValue(pathBuilder.ToString(),valueBuilder.ToString());
     // Closing a root-depth element returns to the parent record.
     if (pathBuilder.Length()==outputBuffer.GetRootPath().Length) {
      currentRecord=currentRecord.GetParent();
     }
    }
    base.OnEndElement(uri,name,qualifiedName,isEmpty);
   }
   catch(System.Exception ex) {
    Error=ex;
   }
  }
  protected internal override void FlushItems() {
   FlushRows(false);
  }
  protected internal virtual void FlushRows(bool force) {
   // Unforced flushes wait until at least flushThreshold rows have been counted and currentRecord
   // has no parent.
   if (!force&&(rowCount<flushThreshold||currentRecord.GetParent()!=null)) {
    return;
   }
   // The children are cleared after writing, so no record is written twice.
   rowCount=0;
   if (currentRecord.HasChildren()) {
    ItemCollection<XmlRecord> children=currentRecord.GetChildren();
    for (int n=0;n<children.Count();n++) {
     WriteRecord(children.Get(n));
    }
   }
   currentRecord.ClearChildren();
  }
  protected internal virtual void WriteRecord(XmlRecord record) {
   // Writes one row in this order: record attributes, each node, the joined repeated texts, then
   // child records through recursive calls that begin their own rows before this row ends. The row
   // is counted only if it produced values.
   outputBuffer.BeginRow(record.GetPath());
   StringDictionary<string,int> kinds=record.GetNodeKinds();
   // Per-path repeat counters and joined texts are shared by all nodes of the record.
   StringDictionary<string,int> counters=new StringDictionary<string,int>();
   StringDictionary<string,CamlStringBuilder> texts=new StringDictionary<string,CamlStringBuilder>();
   this.WriteAttributes(record.GetPath(),record.GetRootNode());
   for (int n=0;n<record.NodeCount();n++) {
    this.VisitNode(record.GetNode(n),kinds,counters,texts,0);
   }
   if (texts.Count()>0) {
    KeyEnumerator keys=texts.GetKeys();
    while (keys.MoveNext()) {
     string path=(string)keys.GetCurrent();
     this.SetValue(path,texts.Get(path).ToString());
    }
   }
   if (record.HasChildren()) {
    ItemCollection<XmlRecord> children=record.GetChildren();
    for (int n=0;n<children.Count();n++) {
     WriteRecord(children.Get(n));
    }
   }
   if (outputBuffer.HasValues()) {
    rowCount++;
   }
   outputBuffer.EndRow();
   base.FlushItems();
  }
  private void VisitNode(XmlNode2 node, StringDictionary<string,int> kinds, StringDictionary<string,int> counters, StringDictionary<string,CamlStringBuilder> texts, int depth) {
   this.VisitElement(node.GetPath(),node,kinds,counters,texts,depth);
  }
  protected internal virtual void VisitElement(string path, XmlNode2 node, StringDictionary<string,int> kinds, StringDictionary<string,int> counters, StringDictionary<string,CamlStringBuilder> texts, int depth) {
   int kind=kinds.ContainsKey(node.GetPath())?kinds.Get(node.GetPath()):-1;
   if (kind==XmlRecord.SingleKind) {
    // At root depth, the value is written keyed by the node's name.
    if (outputBuffer.IsActive()&&outputBuffer.GetRootPath().Length==path.Length) {
     SetKeyedValue(path,node.GetName(),node.GetText());
    }
    else {
     this.SetValue(path,node.GetText());
    }
    this.WriteAttributes(path,node);
   }
   else if (kind==XmlRecord.ContainerKind) {
    // With expandContainers, children are visited under path/childName; otherwise the container
    // becomes one flat column holding its text.
    if (expandContainers) {
     this.WriteAttributes(path,node);
     if (node.HasChildren()) {
      foreach (XmlNode2 child in node.GetChildren()) {
       this.VisitElement(path+"/"+child.GetName(),child,kinds,counters,texts,depth);
      }
     }
    }
    else {
     flatColumns.Set(path,"");
     this.SetValue(path,node.GetText());
    }
   }
   else if (kind==XmlRecord.RepeatedKind) {
    flatColumns.Set(path,"");
    // Every occurrence at the same path is joined into one column, with CRLF between occurrences
    // when separateLines is set.
    if (!texts.ContainsKey(path)) {
     texts.Set(path,new CamlStringBuilder());
    }
    CamlStringBuilder text=texts.Get(path);
    if (separateLines&&text.Length()>0) {
     text.Append("\r\n");
    }
    text.Append(node.GetText());
    // Each occurrence also gets an indexed column: the first gets [0], the next [1]. A negative
    // maxRepeatCount means no cap; with 2, the third occurrence gets no indexed column.
    if (HasRepeatLimit()&&depth<maxDepth) {
     int index=0;
     if (!counters.ContainsKey(path)) {
      counters.Set(path,index);
     }
     else {
      index=counters.Get(path)+1;
      counters.Set(path,index);
     }
     if (maxRepeatCount<0||index<maxRepeatCount) {
      path=path+"["+index+"]";
      if (!node.HasChildren()) {
       // A leaf uses only its first text.
       this.SetValue(path,node.GetTexts().Get(0));
       this.WriteAttributes(path,node);
      }
      else if (!expandContainers) {
       flatColumns.Set(path,"");
       this.SetValue(path,node.GetText());
      }
      else {
       this.WriteAttributes(path,node);
       foreach (XmlNode2 child in node.GetChildren()) {
        // depth+1 lets nested repeats count toward maxDepth.
        this.VisitElement(path+"/"+child.GetName(),child,kinds,counters,texts,depth+1);
       }
      }
     }
    }
   }
  }
  protected internal override void AddAttributePaths() {
  }
  /// <summary>
  /// These hooks do nothing, so the inherited path-based writing adds no values; all values come
  /// from WriteRecord.
  /// </summary>
  protected internal override void WriteValue(string value) {
  }
  protected internal override void StoreMapped(string path, string name, string value, bool append) {
  }
  protected internal virtual void OnAttribute(string name, string value) {
  }
  protected internal virtual void SetValue(string path, string value) {
   outputBuffer.SetValue(path,value);
  }
  protected internal virtual void SetKeyedValue(string path, string key, string value) {
   outputBuffer.WriteMapped(path,key,value);
  }
  protected internal void WriteAttributes(string path, XmlNode2 node) {
   // Each attribute becomes a path@name column, e.g. "a/b@id".
   if (repeatAttributes&&node.HasAttributes()) {
    int count=node.GetAttributeNames().Count();
    for (int n=0;n<count;n++) {
     this.SetValue(path+"@"+node.GetAttributeNames().Get(n),node.GetAttributeValues().Get(n));
    }
   }
  }
  /// <summary>
  /// A maxRepeatCount of zero turns off the indexed columns.
  /// </summary>
  private bool HasRepeatLimit() {
   return maxRepeatCount!=0;
  }
 }
}
