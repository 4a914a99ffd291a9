/*
 * Implements XML operations that read their inputs from a ConfigSource and emit rows with PushRow:
 * opening a document for a handle, looping or searching over XPath matches, and fetching a
 * document over a request to turn repeated elements into rows. The loop and search operations
 * share a reader through the source's "_xml" object. They reuse that reader when MatchesUri
 * accepts the requested uri or text, publish their own reader while pushing rows, and restore the
 * previous object afterwards. XmlReaderWrapper adapts the parser, and XmlSegmentStreamer overrides
 * its element events to emit matches while parsing.
 */
using System;
using System.IO;
using System.Resources;
using System.Runtime.InteropServices;
using System.Security;
namespace RssDataProvider
{
internal class XmlLoopOperation:IOperation
{
public string GetDescription()
{
// The description is an XML fragment listing the inputs and outputs; xpath is the only input
// marked required.
string info="<mirorel:info desc='Loop from an XML document.'>";
info+="<input name='uri' desc='An XML file URI. ' />";
info+="<input name='handle' desc='The handle of the specified XML reader.' />";
info+="<input name='xpath' desc='The XPath of the specified segment.' required='true'/>";
info+="<output name='xpath' desc='The XPaths that match the specified input.' />";
info+="<output name='xname' desc='The Name of the current element.' />";
info+="</mirorel:info>";
return info;
}
public void Execute(ConfigSource source)
{
bool recurse=StringUtil2.ToBoolean(source.Get("recursenodes"),false);
string xpath=source.Get("xpath");
// The xpath is trimmed when present; a missing or empty xpath is passed on unchanged.
if(!StringUtil2.IsNullOrEmpty(xpath))xpath=xpath.Trim();
string handle=source.Get("handle");
// When a handle is given, the reader registered under it is used directly and one row per match is
// pushed with only the xpath output. That handle is not closed here.
if(!StringUtil2.IsNullOrEmpty(handle))
{
StringList<string> paths=XPathHelper.SelectNodes(XmlHandles.GetReader(source,handle),xpath,recurse);
for(var i=0;i<paths.Size();i++)
{
source.Add("xpath",paths.Get(i));
source.PushRow();
}
}
else
{
// A reader left in "_xml" by an enclosing loop or search is reused, unless a uri or text names a
// different document.
object previous=source.GetObject("_xml");
XmlReaderHandle reader=(XmlReaderHandle)(previous);
string uri=source.Get("uri");
string text=source.Get("text");
if(!StringUtil2.IsNullOrEmpty(uri))
{
if(reader==null || !reader.MatchesUri(uri))
{
// Mode 1 is the mode XmlOpenOperation uses for a uri opened with READ.
handle=XmlHandles.RegisterHandle(1,uri,source.Get("schemafile"),source);
reader=XmlHandles.GetReader(source,handle);
}
}
else if(!StringUtil2.IsNullOrEmpty(text))
{
if(reader==null || !reader.MatchesUri(text))
{
// Inline text is registered with mode 3, the same mode XmlOpenOperation uses for text.
handle=XmlHandles.RegisterHandle(3,text,source.Get("schemafile"),source);
reader=XmlHandles.GetReader(source,handle);
}
}
else if(reader==null)
throw new CacheException("DOMSearch","Unable to find XML object, make sure the file has been loaded.");
try
{
// When an existing reader is reused, its current position is saved so it can be restored later. A
// freshly registered reader returns to the root "/" instead.
string basePath=handle==null?reader.GetCurrentBaseUri():"/";
StringList<string> paths=XPathHelper.SelectNodes(reader,xpath,recurse);
// While rows are pushed, this reader is published as "_xml", so operations nested in the row body
// work against the current match.
source.SetObject("_xml",reader);
try
{
for(int i=0;i<paths.Size();i++)
{
// Moving to each match before PushRow makes xname, and any relative XPath evaluated in the row
// body, refer to that element. The position is reset afterwards, before the next match.
reader.SetCurrentBaseUri(paths.Get(i));
source.Add("xpath",paths.Get(i));
source.Add("xname",reader.GetCurrentName());
source.PushRow();
if(basePath!=null)
reader.SetCurrentBaseUri(basePath);
}
}
finally
{
// Restoring the position and the previous "_xml" in finally keeps an outer loop consistent even
// when pushing a row throws.
if(basePath!=null)
reader.SetCurrentBaseUri(basePath);
source.SetObject("_xml",previous);
}
}
finally
{
// Closes the handle whenever it is non-null, as it is after a registration above, once all rows
// are done.
if(handle!=null)
XmlHandles.CloseHandle(handle);
}
}
 }
}
/// <summary>
/// Fetches a document through FeedRequestBase and turns its repeated elements into rows, using the
/// DataPusher configured in Execute. The fields hold the request and the limit and aggregate
/// settings that PushRows reads.
/// </summary>
internal class XmlGetRowsOperation:FeedRequestBase,IOperation,IConfigurable
{
internal ConfigSource Request=null;
internal bool PushRowsNext=false;
internal bool PushResponseHeaders=false;
/// <summary>
/// A Limit of 0 or less means no limit. RowCount counts items across all batches, including the
/// item that goes past the limit.
/// </summary>
internal int Limit=0;
internal int RowCount=0;
internal ColumnMap AggregateMap=null;
/// <summary>
/// Maps each split-aggregate path to its output name; only the first name given for a path is kept.
/// </summary>
internal TypeMap<string,string> SplitAggregates=null;
public string GetDescription()
{
string info="";
info+="<mirorel:info desc='Get, put, or post an XML file using the specified URI.'> ";
info+=FeedRequestBase.NamespaceDeclaration;
info+=FeedRequestBase.ConnectionInputs;
info+=FeedRequestBase.OAuthInputs;
info+=FeedRequestBase.FileLocationInput;
info+=FeedRequestBase.UriInput;
info+=FeedRequestBase.TextInput;
info+=FeedRequestBase.CharsetInput;
info+="<input name=user ";
info+="                      desc='The username used for authentication.' />";
info+="<input name=password ";
info+="                  desc='The password used for authentication.' />";
info+="<input name=kerberostoken ";
info+="             desc='The Kerberos token used for authentication.' />";
info+="<input name=paramname#";
info+="                 desc='The name for each parameter to pass with the request.'/>";
info+="<input name=paramvalue#";
info+="                desc='The value for each parameter to pass with the request.'/>";
info+="<input name=cookie:*";
info+="                   desc='Any cookies that should be added to the request.' />";
info+="<input name=method";
info+="                     desc='The HTTP method to use.' values='GET, POST, PUT, PATCH, DELETE, MERGE' default='GET'/>";
info+="<input name=data";
info+="                       desc='Data to include in the PUT or the POST. To post a file use a file:// URI.' default='' />";
info+="<input name=contenttype";
info+="                desc='The content type of the POST. Relevant only if data is specified.' default='' />";
info+="<input name=repeatelement#";
info+="             desc='The XPath to an element that is repeated in the document (for example, /rss/channel/item).' default='/' />";
info+="<input name=subrepeatelement#";
info+="          desc='The XPath of the sub-repeat element.'/>";
info+="<input name=indexparentnodes";
info+="           desc='Multiple occurrences of the same element will be indexed if this is set to true.  If set to false, multiple occurrences will be combined into an array.' default='TRUE' values='TRUE, FALSE'/>";
info+="<input name=getallrepeatelementtags";
info+="    desc='Whether to get all elements under repeatelement regardless of whether or not they are specified in the elementmap or elementarraymap.' default='TRUE' values='TRUE, FALSE'/>";
info+="<input name=elementmappath#";
info+="            desc='The XPath to the subelement that you want to specify as columns within your chosen row. This can be relative to the item (for example, title) or absolute (for example, /rss/@version).'  default='' />";
info+="<input name=elementmapname#";
info+="            desc='The name of the chosen elementmappath. The elementmapname input can be used to give a name to the XPath chosen in elementmappath.'  default='' />";
info+="<input name=elementarraymappath#";
info+="       desc='The XPath to the element that you want to specify as an array.'/>";
info+="<input name=elementarraymapname#";
info+="       desc='The name of the chosen elementarraymappath.  The elementarraymapname input can be used to give a name to the XPath chosen in elementarraymappath.'/>";
info+="<input name=aggregateformat";
info+="            desc='The format to use with aggregate values.' values='json, xml' default='xml'/>";
info+="<input name=aggregatepath#";
info+="             desc='The XPath to the element that you want to return as an aggregate.'/>";
info+="<input name=aggregatename#";
info+="             desc='The name of the chosen aggregate.  The aggregatename input can be used to give a name to the aggregate XPath chosen in aggregatepath.'/>";
info+="<input name=splitaggregatepath#";
info+="        desc='The XPath of the chosen aggregate used to split multiple aggregate values into single attrs using # notation.'/>";
info+="<input name=splitaggregatename#";
info+="        desc='The name of the chosen aggregate used to split multiple aggregate values into single attrs using # notation.  The splitaggregatename input can be used to give a name to the aggregate XPath chosen in splitaggregatepath.'/>";
info+="<input name=delimitedpath#";
info+="             desc='The XPath to the element that you want to return as a delimited list.'/>";
info+="<input name=delimitedname#";
info+="             desc='The name of the chosen delimited list.  The delimitedname input can be used to give a name to the delimited list XPath chosen in delimitedpath.'/>";
info+="<input name=fielddelimiter";
info+="             desc='The field delimiter to use when creating a delimited list.' default=','/>";
info+="<input name=pushprefix";
info+="                 desc='The prefix to be prepended to each item attr that is pushed.'  default=''/>";
info+="<input name=outputprefix";
info+="               desc='Whether the prefix should be output with each pushed attribute of an item.' default='FALSE' values='TRUE, FALSE'/>";
info+="<input name=resultcodexpath";
info+="            desc='The XPath of the result code element in the response.'/>";
info+="<input name=resultsuccesscode";
info+="          desc='The success code of the value located at resultcodexpath that is used to verify and identify the request as being successful.'/>";
info+="<input name=errormsgxpath";
info+="              desc='The XPath of the error message returned in the response.'/>";
info+="<input name=usevectoritems";
info+="             desc='Whether to use vector items instead of hash items.'  default='FALSE' values='TRUE, FALSE'/>";
info+="<input name=pushrepeatelementorder";
info+="     desc='Specifies whether to push the repeat element order.'  default='FALSE' values='TRUE, FALSE'/>";
info+="<input name=decoding                   desc='Specifies how to decode the response data.  This is useful if response data is decoded.'  default='NONE' values='NONE,BASE64,HTML,XML'/>";
info+="<input name=parsedata                  desc='Specifies whether to parse the response data.  This is useful when performing a test connection.'  default='TRUE' values='TRUE, FALSE'/>";
info+="<input name=pagesize                   desc='Specifies the number of items to queue before pushing.' />";
info+="<input name=limit                      desc='Specifies the maximum total number of items to push.  A value greater than or = 0 will push all results.' />";
info+="<input name=pushrowsnext               desc='Specifies whether rows@next will be pushed in the output using the push count.' />";
info+="<input name=pushrowifmissingsubrepeat  desc='Specifies whether to push a repeat element if subrepeat elements were specified but not found.' />";
info+="<input name=pushresponseheader#        desc='The name of the Response header to push to output.' />";
info+="<output name='*'                     desc='The elements and the attributes found within each item element.' />";
info+="</mirorel:info>";
return info;
}
public void Execute(ConfigSource source)
{
Request=source;
// With parsedata false, the request is still sent, but no paths are mapped and no result code is
// checked, as when testing a connection.
if(StringUtil2.ToBoolean(source.Get("parsedata"),true))
{
PushResponseHeaders=source.Count("pushresponseheader")>0;
PushRowsNext=StringUtil2.ToBoolean(source.Get("pushrowsnext"),false);
this.Limit=StringUtil2.ToInt(source.Get("Limit"),0);
// The page size defaults to 1000 and is lowered to a positive limit below it. For example, Limit
// 50 gives pages of 50, while Limit 0 keeps 1000.
int i=StringUtil2.ToInt(source.Get("PageSize"),1000);
if(this.Limit>0 && this.Limit<i)
i=this.Limit;
// decodeContent is true only when decoding is NONE or missing; any other mode turns it off.
encodingMode=StringUtil2.IfEmpty(source.Get("decoding"),"NONE").ToUpper();
if(StringUtil.EqualsIgnoreCase(encodingMode,"NONE"))
decodeContent=true;
else
decodeContent=false;
Handler=new DataPusher(source);
Handler.SetReceiver(this);
Handler.SetPageSize(i);
Handler.SetVectorItems(StringUtil2.ToBoolean(source.Get("usevectoritems"),false));
Handler.SetPushPrefix(StringUtil2.IfEmpty(source.Get("pushprefix"),""));
Handler.SetOutputPrefix(StringUtil2.ToBoolean(source.Get("outputprefix"),false));
Handler.SetRepeatOrder(StringUtil2.ToBoolean(source.Get("pushrepeatelementorder"),false));
Handler.SetRowIfMissingSubRepeat(StringUtil2.ToBoolean(source.Get("pushrowifmissingsubrepeat"),true));
ColumnMap elementMap=new ColumnMap();
// Each map is built by pairing path and name entries by index, so the two counts must be equal.
// Otherwise the operation fails before any request is sent.
if(source.Count("elementmappath")!=source.Count("elementmapname"))
throw new CacheException("XMLGetOps","You must specify an elementmappath for each elementmapname, and vice versa.");
for(i=0;i<source.GetSettings().Count("elementmappath");i++)
elementMap.Put(source.GetAt("elementmappath",i),source.GetAt("elementmapname",i));
ColumnMap arrayMap=new ColumnMap();
if(source.Count("elementarraymappath")!=source.Count("elementarraymapname"))
throw new CacheException("XMLGetOps","You must specify an elementarraymappath for each elementarraymapname, and vice versa.");
for(i=0;i<source.Count("elementarraymappath");i++)
arrayMap.Put(source.GetAt("elementarraymappath",i),source.GetAt("elementarraymapname",i));
Handler.SetArrayMap(arrayMap);
AggregateMap=new ColumnMap();
if(source.Count("aggregatepath")!=source.Count("aggregatename"))
throw new CacheException("XMLGetOps","You must specify an aggregatepath for each aggregatename, and vice versa.");
for(i=0;i<source.Count("aggregatepath");i++)
AggregateMap.Put(source.GetAt("aggregatepath",i),source.GetAt("aggregatename",i));
Handler.SetAggregateMap(AggregateMap);
Handler.SetAggregateFormat(StringUtil2.IfEmpty(source.Get("aggregateformat"),DataPusher.DefaultAggregateFormat));
ColumnMap delimitedMap=new ColumnMap();
if(source.Count("delimitedpath")!=source.Count("delimitedname"))
throw new CacheException("XMLGetOps","You must specify a delimitedpath for each delimitedname, and vice versa.");
for(i=0;i<source.Count("delimitedpath");i++)
delimitedMap.Put(source.GetAt("delimitedpath",i),source.GetAt("delimitedname",i));
Handler.SetDelimitedMap(delimitedMap);
Handler.SetFieldDelimiter(StringUtil2.IfEmpty(source.Get("fielddelimiter"),","));
SplitAggregates=new TypeMap<string,string>();
if(source.Count("splitaggregatepath")!=source.Count("splitaggregatename"))
throw new CacheException("XMLGetOps","You must specify a splitaggregatepath for each splitaggregatename, and vice versa.");
for(i=0;i<source.Count("splitaggregatepath");i++)
{
// When a split path is repeated, the first name given for it wins.
if(!SplitAggregates.ContainsKey(source.GetAt("splitaggregatepath",i)))
SplitAggregates.Put(source.GetAt("splitaggregatepath",i),source.GetAt("splitaggregatename",i));
}
// The result-code and error-message paths are added to the element map under fixed keys. This
// makes their values collected during parsing, so they can be checked after the request.
if(!StringUtil2.IsNullOrEmpty(source.Get("resultcodexpath")))
elementMap.Put(source.Get("resultcodexpath"),"resultcodexpath");
if(!StringUtil2.IsNullOrEmpty(source.Get("resultsuccesscode")))
elementMap.Put(source.Get("resultsuccesscode"),"resultsuccesscode");
if(!StringUtil2.IsNullOrEmpty(source.Get("errormsgxpath")))
elementMap.Put(source.Get("errormsgxpath"),"errormsgxpath");
ItemList<string> repeatElements=new ItemList<string>();
for(i=0;i<source.GetSettings().Count("repeatelement");i++)
repeatElements.Add(source.GetAt("repeatelement",i));
Handler.SetIndexParents(StringUtil2.ToBoolean(source.Get("indexparentnodes"),true));
ItemList<string> subRepeatElements=new ItemList<string>();
for(i=0;i<source.GetSettings().Count("subrepeatelement");i++)
subRepeatElements.Add(source.GetAt("subrepeatelement",i));
Handler.SetSubRepeatPaths(subRepeatElements);

// getallrepeatelementtags defaults to true, so every element under a repeat element is returned,
// not only the mapped ones.
Handler.SetPaths(elementMap,repeatElements,StringUtil2.ToBoolean(source.Get("getallrepeatelementtags"),true));
ExecuteRequest(source);
// An error recorded while the request ran is rethrown here, before the result code is examined.
if(LastError!=null)
throw LastError;
// When a result code was found, it must equal resultsuccesscode ignoring case; otherwise the first
// errormsgxpath value becomes the error message. When there is no result code, any errormsgxpath
// value that was found is itself treated as an error.
if(Handler.GetElementMapValues().ContainsKey("resultcodexpath"))
{
if(!Handler.GetElementMapValues().Get("resultcodexpath").Get(0).ToLower().Equals(source.Get("resultsuccesscode").ToLower()))
throw new CacheException("XMLGetOps",Handler.GetElementMapValues().Get("errormsgxpath").Get(0));
}
else if(Handler.GetElementMapValues().ContainsKey("errormsgxpath"))
throw new CacheException("XMLGetOps",Handler.GetElementMapValues().Get("errormsgxpath").Get(0));
}
else
this.ExecuteRequest(source);
}
public void Finish(ConfigSource source)
{}
/// <summary>
/// Copies each item into the source's output row and pushes it, adding rows@next, response headers
/// and split aggregates. For example, with Limit 3 the fourth item makes RowCount 4, so Cancel is
/// called and the rest of that batch is dropped.
/// </summary>
public void PushRows(ItemList<ConfigReader> items)
{
foreach(ConfigReader item in items)
{
this.RowCount++;
if(this.Limit>0 && RowCount>this.Limit)
{
Cancel();
return;
}
bool useVector=StringUtil2.ToBoolean(Request.Get("usevectoritems"),false);
if(PushRowsNext)
item.Push("rows@next",StringUtil2.FromInt(RowCount));
// The same output row is reused for every item, so its previous values are removed before the item
// is copied in.
ConfigReader row=Request.GetOutput();
row.SetVectorItems(useVector);
row.Remove("*");
row.CopyFrom(item);
if(base.HttpConnection!=null && PushResponseHeaders)
{
for(int i=0;i<Request.Count("pushresponseheader");i++)
{
// Header names are lower-cased both for the lookup and for the pushed "header:" attribute name.
string header=Request.GetAt("pushresponseheader",i).ToLower();
row.Push("header:"+header,(string)base.HttpConnection.GetResponseHeaders().Get(header));
}
}
// For each aggregate name, the row's values under it are joined with CRLF. A split key is the
// lower-cased name plus an index. For example, with aggregatename Links holding values a and b,
// and splitaggregatepath links[1] named link2, link2 receives b. A split path equal to the bare
// name receives the whole joined text.
int aggregateCount=Request.Count("aggregatename");
for(int i=0;i<aggregateCount;i++)
{
string name=StringUtil2.IfEmpty(Request.GetAt("aggregatename",i),"").ToLower();
bool found=false;
int index=-1;
// With vector items the attribute is located once by index and read by position; otherwise its
// values are read by name.
if(useVector)
{
index=row.IndexOf(name);
if(index>=0)
found=true;
}
else if(row.Count(name)>0)
found=true;
if(!found)
continue;
string aggregateName=Request.GetAt("aggregatename",i).ToLower();
TextBuilder builder=new TextBuilder();
int valueCount=useVector?row.Count(index):row.Count(name);
for(int j=0;j<valueCount;j++)
{
if(builder.Length()>0)
builder.Append("\r\n");
if(useVector)
builder.Append(row.GetAt(index,j));
else
builder.Append(row.GetAt(name,j));
string key=aggregateName+"["+j+"]";
if(SplitAggregates.ContainsKey(key))
{
if(useVector)
row.Push(SplitAggregates.Get(key),row.GetAt(index,j));
else
row.Push(SplitAggregates.Get(key),row.GetAt(name,j));
}
}
if(SplitAggregates.ContainsKey(aggregateName))
row.Push(SplitAggregates.Get(aggregateName),builder.ToString());
}
Request.PushRow();
}
}
}
/// <summary>
/// Registers a reader or writer for a uri or for text and pushes a single row carrying the handle.
/// </summary>
internal class XmlOpenOperation:IOperation
{
public string GetDescription()
{
string info="<mirorel:info desc='Begin reading or writing an XML document. '>";
info+=" <input name='uri' desc='An XML file URI. ' />";
info+="<input name='text' desc='XML text. ' />";
info+="<input name='mode' desc='Indicates whether the file can be read or written.' values='READ,WRITE' default='READ' required='true' />";
info+="<output name='handle' desc='The handle of the specified XML reader or writer.' />";
info+="<output name='warning#' desc='The warnings of the specified XML reader or writer.' />";
info+="</mirorel:info>";
return info;
}
public void Execute(ConfigSource source)
{
string uri=source.Get("uri");
string text=source.Get("text");
string handle=null;
if(StringUtil2.IsNullOrEmpty(uri) && StringUtil2.IsNullOrEmpty(text))
throw new CacheException("Open","URI or Text must be supplied.");
if(!StringUtil2.IsNullOrEmpty(uri))
{
// Only the exact value READ gives mode 1; any other mode, lower-case read included, gives mode 2.
int mode=source.Get("mode").Equals("READ")?1:2;
handle=XmlHandles.RegisterHandle(mode,source.Get("uri"),source.Get("schemafile"),source);
}
else if(!StringUtil2.IsNullOrEmpty(text))
handle=XmlHandles.RegisterHandle(3,text,source.Get("schemafile"),source);
source.Add("handle",handle);
source.PushRow();
}
}
/// <summary>
/// Works like XmlLoopOperation without the handle input, but a new document addressed by a plain
/// absolute XPath is streamed with XmlSegmentStreamer instead of being registered under a handle.
/// </summary>
internal class XmlDomSearchOperation:IOperation
{
public string GetDescription()
{
string info="<mirorel:info desc='Loop from an XML document.'>";
info+="<input name='uri' desc='An XML file URI. ' />";
info+="<input name='handle' desc='The handle of the specified XML reader.' />";
info+="<input name='xpath' desc='The XPath of the specified segment.' required='true'/>";
info+="<output name='xpath' desc='The XPaths that match the specified input.' />";
info+="<output name='xname' desc='The Name of the current element.' />";
info+="</mirorel:info>";
return info;
}
public void Execute(ConfigSource source)
{
string handle=null;
bool recurse=StringUtil2.ToBoolean(source.Get("recursenodes"),false);
object previous=source.GetObject("_xml");
XmlReaderHandle reader=(XmlReaderHandle)(previous);
string uri=source.Get("uri");
string text=source.Get("text");
if(!StringUtil2.IsNullOrEmpty(uri))
{
// Streaming applies only when the document differs from the one already in "_xml". In that case
// the streamer pushes all rows itself and the method returns.
if(reader==null || !reader.MatchesUri(uri))
{
XmlSegmentStreamer streamer=CreateStreamer(source,uri);
if(streamer!=null)
{
streamer.Stream(source,previous,recurse,true);
return;
}
else
{
handle=XmlHandles.RegisterHandle(1,uri,source.Get("schemafile"),source);
reader=XmlHandles.GetReader(source,handle);
}
}
}
else if(!StringUtil2.IsNullOrEmpty(text))
{
if(reader==null || !reader.MatchesUri(text))
{
XmlSegmentStreamer streamer=CreateStreamer(source,text);
if(streamer!=null)
{
streamer.Stream(source,previous,recurse,false);
return;
}
else
{
handle=XmlHandles.RegisterHandle(3,text,source.Get("schemafile"),source);
reader=XmlHandles.GetReader(source,handle);
}
}
}
else if(reader==null)
throw new CacheException("DOMSearch","Unable to find XML object, make sure the file has been loaded.");
try
{
string basePath=handle==null?reader.GetCurrentBaseUri():"/";
StringList<string> paths=XPathHelper.SelectNodes(reader,source.Get("xpath"),recurse);
source.SetObject("_xml",reader);
try
{
for(int i=0;i<paths.Size();i++)
{
reader.SetCurrentBaseUri(paths.Get(i));
source.Add("xpath",paths.Get(i));
source.Add("xname",reader.GetCurrentName());
source.PushRow();
if(basePath!=null)
reader.SetCurrentBaseUri(basePath);
}
}
finally
{
if(basePath!=null)
reader.SetCurrentBaseUri(basePath);
source.SetObject("_xml",previous);
}
}
finally
{
if(handle!=null)
XmlHandles.CloseHandle(handle);
}
}
static XmlSegmentStreamer CreateStreamer(ConfigSource source,string uri)
{
string xpath=source.Get("xpath");
if(!StringUtil2.IsNullOrEmpty(xpath) && xpath[0]=='/' && xpath.LastIndexOf('/')>1 && xpath.IndexOf('[')<0 && xpath.IndexOf('@')<0)
{
// The leading '/' is dropped before the path is split on '/'.
string[] parts=StringUtil2.Split(StringUtil.Substring(xpath,1),true,'/');
if(parts!=null && parts.Length>1)
return new XmlSegmentStreamer(uri,StringUtil2.ToBoolean(source.Get("preservewhitespace"),false),parts);
}
return null;
}
}
/// <summary>
/// Wraps XmlReaderCore, exposing its attributes, children, node entries and current position, and
/// forwarding its events to an optional NativeXmlSettings listener. Most calls into the parser turn
/// XmlWriterException into XmlOperationException.
/// </summary>
internal class XmlReaderWrapper:XmlReaderBase,IDisposable
{
public XmlReaderWrapper():this(null)
{}
public XmlReaderWrapper(NativeXmlSettings listener):this(listener,null)
{}
private XmlReaderCore parser=null;
NativeXmlSettings listener=null;
public XmlReaderWrapper(NativeXmlSettings listener,object owner)
{
this.listener=listener;
// An XmlWriterException thrown during setup is caught and not rethrown, so construction still
// completes.
try
{
// The parser receives this wrapper, plus the owner, or this wrapper again when no owner is given.
parser=new XmlReaderCore(this,owner==null?this:owner);
parser.SetIgnoreComments(true);
parser.gN(true);
parser.SetIgnoreWhitespace(true);
parser.MoveTo("");
}
catch(XmlWriterException)
{}
}
public void Dispose()
{
// Dispose can be called more than once: the parser is released on the first call and the field is
// then cleared.
if(parser!=null)
{
parser.Dispose();
parser=null;
}
}
public void SetIgnoreComments(bool value)
{
try
{
parser.SetIgnoreComments(value);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public int GetAttributeCount()
{
// The attribute, child and node getters index the parser's lists directly and cast each entry to
// the type that method reads. An index outside a list fails in that list.
int count=parser.GetAttributes().Count;
return count;
}
public string GetAttributeName(int index)
{
string value=((NamespaceDeclaration)parser.GetAttributes()[index]).GetName();
return value;
}
public string GetAttributeValue(int index)
{
string value=((NamespaceDeclaration)parser.GetAttributes()[index]).GetValue();
return value;
}
public void SetIgnoreWhitespace(bool value)
{
try
{
parser.SetIgnoreWhitespace(value);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public int GetChildCount()
{
int count=parser.GetChildren().Count;
return count;
}
public string GetChildName(int index)
{
string value=((NativeNode)parser.GetChildren()[index]).GetName();
return value;
}
public string GetChildValue(int index)
{
string value=((NativeNode)parser.GetChildren()[index]).GetText();
return value;
}
public string GetChildKind(int index)
{
string value=((NativeNode)parser.GetChildren()[index]).GetKind();
return value;
}
public string GetChildNamespace(int index)
{
string value=((NativeNode)parser.GetChildren()[index]).GetNamespace();
return value;
}
public int GetNodeCount()
{
int count=parser.GetNamespaces().Count;
return count;
}
public string GetNodeName(int index)
{
// The node getters read the entries of parser.GetNamespaces(), cast to NativeElement;
// GetNodeBaseUri returns each entry's owner name.
string value=((NativeElement)parser.GetNamespaces()[index]).GetName();
return value;
}
public string GetNodeValue(int index)
{
string value=((NativeElement)parser.GetNamespaces()[index]).GetValue();
return value;
}
public string GetNodePrefix(int index)
{
string value=((NativeElement)parser.GetNamespaces()[index]).GetPrefix();
return value;
}
public string GetNodeBaseUri(int index)
{
string value=((NativeElement)parser.GetNamespaces()[index]).GetOwnerName();
return value;
}
public string GetCurrentName()
{
string value=parser.GetCurrentName();
return value;
}
public string GetCurrentValue()
{
string value=parser.GetCurrentValue();
return value;
}
public string GetCurrentPrefix()
{
string value=parser.GetCurrentPrefix();
return value;
}
/// <summary>
/// The parser's current path is exposed as the base URI. GetCurrentBaseUri and SetCurrentBaseUri
/// read and move that position, which the loop and search operations save and restore around each
/// row.
/// </summary>
public string GetCurrentBaseUri()
{
string value=parser.GetCurrentPath();
return value;
}
public void SetCurrentBaseUri(string value)
{
try
{
parser.MoveTo(value);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public string GetLocalName()
{
string value=parser.GetLocalName();
return value;
}
public string GetNamespaceUri()
{
string value=parser.GetNamespaceUri();
return value;
}
public string GetValueText()
{
string value=parser.GetValueText();
return value;
}
public void WriteChars(char[] buffer,int offset,int count)
{
try
{
parser.AppendInput(buffer,offset,count);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public string ResolveNamespace(string value)
{
try
{
return parser.LookupNamespace(value);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public string ReadSetting(string value)
{
try
{
return parser.Config(value);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public void CloseDocument()
{
try
{
parser.EndInput();
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public bool HasFeature(string value)
{
try
{
return parser.HasElement(value);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
/// <summary>
/// StartElement passes its value to the parser's SetInputText, and EndElement passes its value to
/// SetInputFile. XmlSegmentStreamer uses them to parse inline text or a file.
/// </summary>
public void StartElement(string value)
{
try
{
parser.SetInputText(value);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public void EndElement(string value)
{
try
{
parser.SetInputFile(value);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public void SetEmptyElement(bool value)
{
try
{
parser.i(value);
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public void FlushWriter()
{
try
{
parser.qq();
}
catch(XmlWriterException ex)
{
throw new XmlOperationException(ex);
}
}
public virtual void OnStartDocument(string value)
{
// Each event is forwarded to the listener when one was given and ignored otherwise;
// OnStartDocument forwards to the listener's OnCharacters. Subclasses override these methods to
// react while the document is parsed.
if(listener!=null)
listener.OnCharacters(value);
}
public virtual void OnComment(string value)
{
if(listener!=null)
listener.OnComment(value);
}
public virtual void OnElementEnd(string namespaceUri,string prefix,string name,bool flag)
{
if(listener!=null)
listener.OnElementEnd(namespaceUri,prefix,name,flag);
}
public virtual void OnText(string value)
{
if(listener!=null)
listener.OnText(value);
}
public virtual void OnAttribute(int index,string value)
{
if(listener!=null)
listener.OnAttribute(index,value);
}
public virtual void OnElementStart(string value,string[] attributes)
{
if(listener!=null)
listener.OnElementStart(value,attributes);
}
public virtual void OnProcessingInstruction(string value)
{
if(listener!=null)
listener.OnProcessingInstruction(value);
}
public virtual void OnWhitespace(string value)
{
if(listener!=null)
listener.OnWhitespace(value);
}
public virtual void OnEvdefen(string value)
{
if(listener!=null)
listener.OnEvdefen(value);
}
public virtual void OnEntity(string name,string value)
{
if(listener!=null)
listener.OnEntity(name,value);
}
public virtual void OnElementBegin(string namespaceUri,string prefix,string name,bool flag)
{
if(listener!=null)
listener.OnElementBegin(namespaceUri,prefix,name,flag);
}
public virtual void OnDeclaration(string name,string value)
{
if(listener!=null)
listener.OnDeclaration(name,value);
}
}
/// <summary>
/// Adds the document's uri or text, which the operations compare through MatchesUri to decide
/// whether a reader can be reused.
/// </summary>
internal class XmlDocument:XmlReaderWrapper,XmlReaderHandle
{
protected internal string DocumentUri=null;
public XmlDocument(string uri,bool preserveWhitespace)
{
DocumentUri=uri;
SetIgnoreComments(true);
// Parser settings are passed to ReadSetting as name=value strings.
this.ReadSetting("ResolveXPathOnSet=False");
this.ReadSetting("PreserveWhitespace="+StringUtil2.FromBool(preserveWhitespace));
}
/// <summary>
/// Returns the namespace of the first child whose name matches ignoring case. The result is null
/// for an empty name or when no child matches.
/// </summary>
public string FindChildByName(string name)
{
if(!StringUtil2.IsNullOrEmpty(name))
{
int count=this.GetChildCount();
for(int index=0;index<count;index++)
{
if(StringUtil.EqualsIgnoreCase(name,this.GetChildName(index)))
return GetChildNamespace(index);
}
}
return null;
}
public bool MatchesUri(string uri)
{
// The comparison is exact and case-sensitive, and a document without a uri matches nothing.
return DocumentUri!=null && DocumentUri.Equals(uri);
}
}

/// <summary>
/// Emits a row for each element found at the last path step while the document is parsed. It tracks
/// element names and sibling positions per level instead of selecting nodes after loading.
/// </summary>
internal sealed class XmlSegmentStreamer:XmlDocument
{
private ConfigSource source=null;
string[] pathParts=null;
string[] currentNames=null;
/// <summary>
/// positions has one slot more than the path, so beginning an element at the last tracked level can
/// reset the next slot.
/// </summary>
int[] positions=null;
/// <summary>
/// Counts, per level, the elements whose name matched that step; it is updated only when recurse is
/// false.
/// </summary>
int[] matchCounts=null;
TextBuilder pathBuilder=new TextBuilder();
bool recurse=false;
int depth=0;
public XmlSegmentStreamer(string uri,bool preserveWhitespace,string[] parts):base(uri,preserveWhitespace)
{
pathParts=parts;
}
public void Stream(ConfigSource target,object previous,bool recurseNodes,bool fromUri)
{
// Stream publishes itself as "_xml" for the length of the parse so nested operations can use it.
// It then parses the file or text and restores the previous object, even on failure.
source=target;
recurse=recurseNodes;
currentNames=new string[pathParts.Length];
positions=new int[pathParts.Length+1];
this.matchCounts=new int[pathParts.Length];
positions[0]=this.matchCounts[0]=0;
depth=0;
try
{
target.SetObject("_xml",this);
// fromUri selects EndElement, which passes the value to SetInputFile, for a uri, and StartElement,
// which passes it to SetInputText, for inline text.
if(fromUri)
EndElement(DocumentUri);
else
StartElement(DocumentUri);
CloseDocument();
}
finally
{
target.SetObject("_xml",previous);
}
}
public override void OnElementBegin(string namespaceUri,string prefix,string name,bool flag)
{
// Only the first pathParts.Length levels are tracked; deeper elements change only the depth.
if(depth<pathParts.Length)
{
currentNames[depth]=name;
// Counting siblings at this level and resetting the child counter gives 1-based positions, and
// siblings of any name count. For example, an item preceded by a title and another item, under the
// first channel of the first rss, gets positions 1, 1, 3.
positions[depth]++;
positions[depth+1]=0;
if(!recurse && name.Equals(pathParts[depth]))
this.matchCounts[depth]++;
}
depth++;
}
public override void OnElementEnd(string namespaceUri,string prefix,string name,bool flag)
{
// A row is pushed when the ending element sits at the last path level and every level's name
// matches. The path is built from positions only, so the example above gives /[1]/[1]/[3]/.
if(IsTargetPath())
{
pathBuilder.SetLength(0);
pathBuilder.Append('/');
for(int i=0;i<pathParts.Length;i++)
pathBuilder.Append('[').Append(positions[i]).Append("]/");
string path=pathBuilder.ToString();
SetCurrentBaseUri(path);
try
{
source.Add("xpath",path);
source.Add("xname",name);
source.PushRow();
}
catch(System.Exception ex)
{
// Exceptions from the row body are rethrown as a plain Exception carrying the message from
// StringUtil2.GetMessage.
throw new System.Exception(StringUtil2.GetMessage(ex));
}
finally
{
SetCurrentBaseUri(path);
}
this.SetEmptyElement(false);
}
depth--;
}
private bool IsTargetPath()
{
// True only when the depth equals the path length and each tracked name equals its step, compared
// case-sensitively. Without recurse, a step before the last that has matched more than once
// rejects the target. For example, once a second /rss/channel has begun, its items are not pushed.
if(depth!=pathParts.Length)
return false;
for(int i=0;i<pathParts.Length;i++)
{
if(!pathParts[i].Equals(currentNames[i]))
return false;
if(!recurse && i<pathParts.Length-1 && this.matchCounts[i]>1)
return false;
}
return true;
}
}
}
