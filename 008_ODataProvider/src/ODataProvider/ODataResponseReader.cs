/*
 * Turns the body of an OData response, in JSON or Atom XML, into rows pushed through the command
 * context, with paging and header details. The constructor reads variables such as odataversion,
 * format, collectionformat, pushOnNavigation, parentType and navigationType. It then builds a JSON
 * parser (JsonPagingHandler when pushOnNavigation is set, otherwise PathedJsonXmlWriter) and an
 * AtomFeedReader, each given the repeat paths that mark a row and name maps that rename elements.
 * Callers set the URL, context, charset, format and version, feed chunks, then call Finish.
 * OnEvent receives each item from the parsers and pushes it.
 */
using System;
using System.Data.Common;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Security.Permissions;
using System.Net.Mail;
using System.Net.NetworkInformation;
using System.Transactions;
using System.Windows.Forms;



namespace ODataProvider {
internal class ODataResponseReader : ODataService, IMetadataContentSink, IJsonReaderEvents, IRequestEvents, IJsonEventSink {
  private String requestUrl;
  /// <summary>
  /// Holds the first failure from parsing or from an unknown format. Once it is set, ProcessText
  /// and ProcessChars drop all further input instead of parsing from a broken state.
  /// </summary>
  private System.Exception error = null;
  private bool useIdUrl = false;
  /// <summary>
  /// Filled from parentid:* variables with the 9-character prefix cut off. For example,
  /// 'parentid:Orders' becomes the key 'Orders'.
  /// </summary>
  private StringDictionary<String, String> parentIds = new StringDictionary<String, String>();
  public bool Enabled = true;
  public bool IsStreaming = false;
  public String CollectionFormat = "";
  /// <summary>
  /// Names the navigation property whose inline entries become sub-rows. When it is non-empty, the
  /// JSON side uses JsonPagingHandler and both JSON and Atom add sub-repeat paths.
  /// </summary>
  public String PushOnNavigation = "";
  /// <summary>
  /// The code tests for EntitySet, Singleton, NavigationCollection and NavigationEntity. Any other
  /// value adds no Atom repeat paths, and on the JSON side it is handled like a singleton.
  /// </summary>
  private String parentType = "EntitySet";
  /// <summary>
  /// 'Collection' means the navigation entries sit under a nested feed or results element; any
  /// other value means they sit directly under the property.
  /// </summary>
  private String navigationType = "Collection";
  /// <summary>
  /// OnEvent adds headers and cookies only while this is true, and clears it at once, so they land
  /// on a single item.
  /// </summary>
  private bool useContext = false;
  private JsonPagingHandler jsonPagingHandler = null;
  private PathedJsonXmlWriter jsonWriter = null;
  private AtomFeedReader atomReader = null;
  private HttpRequestHandler responseContext = null;

  public ODataResponseReader(CommandArguments args) {
    // Context is assigned first because every variable read below goes through it.
    base.Context = args;
    SetODataVersion(base.Context.GetVariable("odataversion"));
    useIdUrl = StringHelper.ToBool(base.Context.GetVariable("useidurl"), useIdUrl);
    // Each matching variable name is kept with its value.
    String [] parentIdNames = args.GetVariables().GetValues("parentid:*");
    foreach (String name in parentIdNames) {
      parentIds.O(TextHelper.Substring(name, 9), args.GetVariable(name));
    }
    if (!StringHelper.IsNullOrEmpty(base.Context.GetVariable("format"))) {
      // Upper-cased so that ProcessText and ProcessChars can compare it with JSON and XML.
      // SetFormat later replaces it from the response content type.
      PayloadFormat = base.Context.GetVariable("format").ToUpper();
    }
    if (!StringHelper.IsNullOrEmpty(base.Context.GetVariable("collectionformat"))) {
      CollectionFormat = base.Context.GetVariable("collectionformat").ToLower();
    }
    if (!StringHelper.IsNullOrEmpty(base.Context.GetVariable("pushOnNavigation"))) {
      PushOnNavigation = base.Context.GetVariable("pushOnNavigation");
    }
    if (!StringHelper.IsNullOrEmpty(base.Context.GetVariable("parentType"))) {
      parentType = base.Context.GetVariable("parentType");
    }
    if (!StringHelper.IsNullOrEmpty(base.Context.GetVariable("navigationType"))) {
      navigationType = base.Context.GetVariable("navigationType");
    }
    // Both configure steps read CollectionFormat, PushOnNavigation, parentType and navigationType,
    // so they run only after all of those are loaded above.
    ConfigureJson(args);
    ConfigureAtom(args);
  }

  public void SetRequestUrl(String url) {
    requestUrl = url;
  }

  public void SetUseContext(bool value) {
    useContext = value;
  }

  /// <summary>
  /// Must be set before an item arrives while useContext is true, because OnEvent reads headers and
  /// cookies from it without a null check.
  /// </summary>
  public void SetResponseContext(HttpRequestHandler context) {
    responseContext = context;
  }

  public void SetVersion(String version) {
    // The JSON side is reconfigured because its results path and version-4 navigation paths depend
    // on the version. An existing JsonPagingHandler is reused, a new PathedJsonXmlWriter replaces
    // the old one, and the Atom reader is left as it is.
    SetODataVersion(version);
    ConfigureJson(base.Context);
  }

  public void SetCharset(String charset) {
    // The Atom reader always exists after construction. The JSON parsers are checked because the
    // constructor builds only one of them.
    atomReader.SetCharset(charset);
    if (jsonPagingHandler != null) {
      jsonPagingHandler.T(charset);
    }
    if (jsonWriter != null) {
      jsonWriter.r(charset);
    }
  }

  public void SetFormat(String format) {
    // For example, 'application/json;odata=verbose' gives JSON and 'application/atom+xml' gives
    // XML. Any other value, including null or empty, is stored as is, and the next chunk then
    // records an error. The json test ignores case but the xml and atom test does not. An existing
    // CollectionFormat is kept; only an empty one takes the payload type as its default.
    if (!StringHelper.IsNullOrEmpty(format) && format.ToLower().Contains("json")) {
      PayloadFormat = "JSON";
      if (CollectionFormat.Equals("")) {
        CollectionFormat = "json";
      }
    } else if (!StringHelper.IsNullOrEmpty(format) && (format.Contains("xml") || format.Contains("atom"))) {
      PayloadFormat = "XML";
      if (CollectionFormat.Equals("")) {
        CollectionFormat = "xml";
      }
    } else {
      PayloadFormat = format;
    }
  }

  public void ProcessText(String text) {
    // Errors are sticky: after the first failure, later chunks are ignored.
    if (error == null) {
      try {
        if (PayloadFormat.Equals("JSON")) {
          if (jsonPagingHandler != null) {
            // The collection format is applied again on every chunk, so a value that SetFormat
            // filled in after construction still takes effect.
            jsonPagingHandler.mm(CollectionFormat);
            jsonPagingHandler.G(text);
          } else {
            jsonWriter.ParseString(text);
          }
        } else if (PayloadFormat.Equals("XML")) {
          atomReader.SetNameCase(CollectionFormat);
          atomReader.FeedString(text);
        } else {
          error = ErrorFactory2.Create("500", "Invalid markup. Expected xml or json, but instead found [{0}].", PayloadFormat);
        }
      } catch (System.Exception ex) {
        error = ex;
      }
    }
  }

  /// <summary>
  /// Routes a slice of a char buffer, count characters from offset, exactly as ProcessText routes a
  /// whole string, with the same sticky error handling.
  /// </summary>
  public void ProcessChars(char[] buffer, int offset, int count) {
    if (error == null) {
      try {
        if (PayloadFormat.Equals("JSON")) {
          if (jsonPagingHandler != null) {
            jsonPagingHandler.mm(CollectionFormat);
            jsonPagingHandler.h(buffer, offset, count);
          } else {
            jsonWriter.ParseChars(buffer, offset, count);
          }
        } else if (PayloadFormat.Equals("XML")) {
          atomReader.SetNameCase(CollectionFormat);
          atomReader.FeedChars(buffer, offset, count);
        } else {
          error = ErrorFactory2.Create("500", "Invalid markup. Expected xml or json, but instead found [{0}].", PayloadFormat);
        }
      } catch (System.Exception ex) {
        error = ex;
      }
    }
  }

  public void Finish() {
    if (jsonPagingHandler != null) {
      // Paging info is written first, because Position is read only after this call.
      jsonPagingHandler.WritePagingInfo();
      // A zero Position leads to one extra result that carries meta:keeppaging. With a next link
      // that result holds the link. Without one, it holds the literal cdataoffset, but only if the
      // page ended and a top variable is set.
      if (jsonPagingHandler.Position == 0) {
        if (!StringHelper.IsNullOrEmpty(jsonPagingHandler.NextPageLink)) {
          base.Context.SetProperty("meta:keeppaging", jsonPagingHandler.NextPageLink);
          base.Context.PushResult();
        } else {
          if (jsonPagingHandler.IsPageEnd() && !StringHelper.IsNullOrEmpty(base.Context.GetVariable("top"))) {
            base.Context.SetProperty("meta:keeppaging", "cdataoffset");
            base.Context.PushResult();
          }
        }
      }
    }
    // The plain writer is flushed so that any buffered output is emitted before the reader is
    // done.
    if (jsonWriter != null) {
      ((JsonToXmlWriter) jsonWriter).Flush();
    }
    if (atomReader != null) {
      // Atom works the same way: when SavedCount is zero but a next link was found, that link
      // becomes meta:keeppaging on an extra pushed result.
      atomReader.WriteNextLink();
      if (atomReader.SavedCount == 0 && !StringHelper.IsNullOrEmpty(atomReader.NextLink)) {
        base.Context.SetProperty("meta:keeppaging", atomReader.NextLink);
        base.Context.PushResult();
      }
    }
  }

  /// <summary>
  /// Always false; all data arrives through the chunk methods and is completed by Finish.
  /// </summary>
  public bool HasMore() {
    return false;
  }

  /// <summary>
  /// Close behaves exactly like Finish.
  /// </summary>
  public void Close() {
    Finish();
  }

  private void AddIdPaths(NameValueStore map, String path) {
    map.s(path + "/__metadata/uri", "id");
    map.s(path + "/__metadata/id", "id");
    map.s(path + "/[@odata.id]", "id");
  }

  private void AddEtagPaths(NameValueStore map, String path) {
    map.s(path + "/__metadata/etag", "entry:entry_etag");
    map.s(path + "/[@odata.etag]", "entry:entry_etag");
  }

  /// <summary>
  /// If any sub-repeat paths exist, only they get mappings; otherwise the repeat paths do. Each
  /// path gets etag mappings, id mappings when useIdUrl is set, and one collection mapping per
  /// name. For example, /json/value with Tags maps /json/value/Tags to Tags.
  /// </summary>
  private void MapRepeatPaths(NameValueStore nameMap, ValueList<String> repeatPaths, ValueList<String> subRepeatPaths, NameValueStore collectionMap, String[] collections) {
    ValueList<String> paths = subRepeatPaths.G() > 0 ? subRepeatPaths : repeatPaths;
    using (ColumnEnumerator<String> pathEnumerator = paths.b()) {
      while (pathEnumerator.MoveNext()) {
        String path = pathEnumerator.Current;
        AddEtagPaths(nameMap, path);
        if (useIdUrl) {
          AddIdPaths(nameMap, path);
        }
        if (collections != null) {
          foreach (String collection in collections) {
            collectionMap.s(path + "/" + collection, collection);
          }
        }
      }
    }
  }

  /// <summary>
  /// Atom collections sit under content/properties. For example, /feed/entry with Tags maps
  /// /feed/entry/content/properties/Tags to Tags. No etag or id paths are added here.
  /// </summary>
  private void MapAtomCollections(ValueList<String> repeatPaths, ValueList<String> subRepeatPaths, NameValueStore collectionMap, String[] collections) {
    ValueList<String> paths = subRepeatPaths.G() > 0 ? subRepeatPaths : repeatPaths;
    using (ColumnEnumerator<String> pathEnumerator = paths.b()) {
      while (pathEnumerator.MoveNext()) {
        String path = pathEnumerator.Current;
        if (collections != null) {
          foreach (String collection in collections) {
            collectionMap.s(path + "/content/properties/" + collection, collection);
          }
        }
      }
    }
  }

  private void ConfigureJson(CommandArguments args) {
    String[] collections = null;
    if (!StringHelper.IsNullOrEmpty(args.GetVariable("collections"))) {
      collections = StringHelper.Us(args.GetVariable("collections"), true);
    }
    NameValueStore nameMap = new NameValueStore();
    NameValueStore collectionMap = new NameValueStore();
    ValueList<String> repeatPaths = new ValueList<String>();
    ValueList<String> subRepeatPaths = new ValueList<String>();
    // Navigation parent types are changed to their top-level matches here for the JSON paths only;
    // ConfigureAtom still sees the original parent type.
    String parentType = this.parentType;
    if (parentType.Equals("NavigationCollection")) {
      parentType = "EntitySet";
    } else if (parentType.Equals("NavigationEntity")) {
      parentType = "Singleton";
    }
    // Rows sit under d/results, except with ODataVersion 1, where the d object holds them
    // directly.
    String resultsPath = "/json/d/results/";
    if (ODataVersion == 1) {
      resultsPath = "/json/d/";
    }
    String entityName = "";
    if (!StringHelper.IsNullOrEmpty(args.GetVariable("xpathentityname"))) {
      entityName = args.GetVariable("xpathentityname");
    }
    // Preloaded subrepeatXPaths variables count as sub-repeat paths, which MapRepeatPaths then
    // prefers over the repeat paths.
    int subRepeatCount = base.Context.GetVariableIndex("subrepeatXPaths");
    for (int i = 0; i < subRepeatCount; i++) {
      subRepeatPaths.Add(base.Context.GetVariableAt("subrepeatXPaths", i));
    }
    if (!StringHelper.IsNullOrEmpty(PushOnNavigation)) {
      // The handler is created once and reused when SetVersion reconfigures, so only its settings
      // and paths are applied again.
      if (jsonPagingHandler == null) {
        jsonPagingHandler = new JsonPagingHandler(args);
      }
      jsonPagingHandler.K(BatchWriter.X);
      jsonPagingHandler.mm(!StringHelper.IsNullOrEmpty(CollectionFormat) ? CollectionFormat : "json");
      jsonPagingHandler.mo(false);
      jsonPagingHandler.Z(this);
      if (StringHelper.IsNullOrEmpty(PushOnNavigation)) {
        if (parentType.Equals("EntitySet")) {
          repeatPaths.Add(TextHelper.Substring(resultsPath, 0, resultsPath.Length - 1));
          repeatPaths.Add("/json/value" + entityName);
        } else {
          repeatPaths.Add(TextHelper.Substring(resultsPath, 0, resultsPath.Length - 1));
          repeatPaths.Add("/json" + entityName);
        }
        MapRepeatPaths(nameMap, repeatPaths, subRepeatPaths, collectionMap, collections);
      } else {
        // For example, an EntitySet with PushOnNavigation set to Orders repeats /json/value and
        // sub-repeats /json/value/Orders; a singleton uses /json and /json/Orders.
        if (ODataVersion >= 4) {
          if (parentType.Equals("EntitySet")) {
            repeatPaths.Add("/json/value");
            subRepeatPaths.Add("/json/value/" + PushOnNavigation);
          } else {
            repeatPaths.Add("/json");
            subRepeatPaths.Add("/json/" + PushOnNavigation);
          }
          if (useIdUrl) {
            MapRepeatPaths(nameMap, repeatPaths, subRepeatPaths, collectionMap, collections);
          }
          MapRepeatPaths(nameMap, repeatPaths, subRepeatPaths, collectionMap, collections);
        }
        else {
          // For example, version 2, EntitySet, Collection and Orders give /json/d/results/ with
          // the sub-path /json/d/results/Orders/results. /json/value/ and /json/value/Orders are
          // added as well.
          if (parentType.Equals("EntitySet")) {
            if (navigationType.Equals("Collection")) {
              repeatPaths.Add(resultsPath);
              subRepeatPaths.Add(resultsPath + PushOnNavigation + "/results");
            } else {
              repeatPaths.Add(resultsPath);
              subRepeatPaths.Add(resultsPath + PushOnNavigation);
            }
            repeatPaths.Add("/json/value/");
            subRepeatPaths.Add("/json/value/" + PushOnNavigation);
          } else {
            repeatPaths.Add("/json/" + PushOnNavigation);
            // elementmap:path and elementmap:name variables are paired by index, and each path is
            // placed under /json/.
            for (int i = 0; i < args.GetVariableIndex("elementmap:path"); i++) {
              nameMap.s("/json/" + args.GetVariableAt("elementmap:path", i), args.GetVariableAt("elementmap:name", i));
            }
            MapRepeatPaths(nameMap, repeatPaths, subRepeatPaths, collectionMap, collections);
            if (navigationType.Equals("Collection")) {
              repeatPaths.Add("/json/d/");
              subRepeatPaths.Add("/json/d/" + PushOnNavigation + "/results");
            } else {
              repeatPaths.Add("/json/d/");
              subRepeatPaths.Add("/json/d/" + PushOnNavigation);
            }
          }
          MapRepeatPaths(nameMap, repeatPaths, subRepeatPaths, collectionMap, collections);
        }
      }
      // These mappings are made in both JSON setups, so the next link lands in meta:nextpage and
      // the count in odata:count whichever payload form the server uses.
      nameMap.s("/json/d/[@odata.etag]", "entry_etag");
      nameMap.s("/json/d/__next", "meta:nextpage");
      nameMap.s("/json/[odata.nextLink]", "meta:nextpage");
      nameMap.s("/json/[@odata.nextLink]", "meta:nextpage");
      nameMap.s("/json/d/__count", "odata:count");
      nameMap.s("/json/[odata.count]", "odata:count");
      nameMap.s("/json/[@odata.count]", "odata:count");
      jsonPagingHandler.W(subRepeatPaths);
      jsonPagingHandler.mS(collectionMap);
      jsonPagingHandler.b(true);
      jsonPagingHandler.mG(false);
      jsonPagingHandler.e(nameMap, repeatPaths, true);
    } else {
      jsonWriter = new PathedJsonXmlWriter(args);
      jsonWriter.WriteInt(JsonToXmlWriter.DefaultIndent);
      jsonWriter.SetResultHandler(this);
      jsonWriter.WriteChar('_');
      // Custom paths from setcustompaths replace the default repeat paths entirely, and in that
      // case no rename paths are added.
      if (args.GetVariableIndex("setcustompaths") > 0) {
        for (int i = 0; i < args.GetVariableIndex("setcustompaths"); i++) {
          repeatPaths.Add(args.GetVariableAt("setcustompaths", i));
        }
      } else {
        // A urltype of id is handled like a singleton: rows come from /json/d or /json themselves
        // rather than from a results array.
        if (parentType.Equals("EntitySet") && !"id".Equals(args.GetVariable("urltype"))) {
          repeatPaths.Add("/json/d/results" + entityName);
          repeatPaths.Add("/json/value" + entityName);
          AddRenamePaths(args, "/json/d/results/", nameMap);
          AddRenamePaths(args, "/json/value/", nameMap);
        } else {
          repeatPaths.Add("/json/d" + entityName);
          repeatPaths.Add("/json" + entityName);
          AddRenamePaths(args, "/json/d/", nameMap);
          AddRenamePaths(args, "/json/", nameMap);
        }
      }
      MapRepeatPaths(nameMap, repeatPaths, subRepeatPaths, collectionMap, collections);
      // Same fixed etag, next-link and count mappings as in the navigation branch.
      nameMap.s("/json/d/[@odata.etag]", "entry_etag");
      nameMap.s("/json/d/__next", "meta:nextpage");
      nameMap.s("/json/[odata.nextLink]", "meta:nextpage");
      nameMap.s("/json/[@odata.nextLink]", "meta:nextpage");
      nameMap.s("/json/d/__count", "odata:count");
      nameMap.s("/json/[odata.count]", "odata:count");
      nameMap.s("/json/[@odata.count]", "odata:count");
      // The plain writer gets no separate collection map, so the collection mappings are copied
      // into the name map.
      KeyEnumerator names = collectionMap.i();
      while (names.Dn()) {
        String name = (String) names.DS();
        nameMap.s(name, collectionMap.r(name));
      }
      for (int i = 0; i < args.GetVariableIndex("elementmap:path"); i++) {
        nameMap.s("/json/" + args.GetVariableAt("elementmap:path", i), args.GetVariableAt("elementmap:name", i));
      }
      // The extra element-name map is built and set only when setrepeatnameelementmap is true.
      if (StringHelper.ToBool(base.Context.GetVariable("setrepeatnameelementmap"), false)) {
        NameValueStore repeatNameMap = new NameValueStore();
        for (int i = 0; i < args.GetVariableIndex("repeatnameelementmap:path"); i++) {
          repeatNameMap.s("/json/" + args.GetVariableAt("repeatnameelementmap:path", i), args.GetVariableAt("repeatnameelementmap:name", i));
        }
        jsonWriter.SetElementNameMap(repeatNameMap);
      }
      jsonWriter.SetNameMap(nameMap);
      jsonWriter.SetPaths(repeatPaths);
    }
  }

  /// <summary>
  /// Maps prefix plus renamepath[i] to rename[i], with the pairs matched by index. For example, the
  /// prefix /json/value/ with renamepath Name and rename FullName maps /json/value/Name to
  /// FullName. Nothing is added when no renamepath variable exists.
  /// </summary>
  private static void AddRenamePaths(CommandArguments args, String prefix, NameValueStore map) {
    if (args.GetVariableIndex("renamepath") > 0) {
      for (int i = 0; i < args.GetVariableIndex("renamepath"); i++) {
        map.s(prefix + args.GetVariableAt("renamepath", i), args.GetVariableAt("rename", i));
      }
    }
  }
  private void ConfigureAtom(CommandArguments args) {
    atomReader = new AtomFeedReader(args);
    atomReader.SetNameCase(!StringHelper.IsNullOrEmpty(CollectionFormat) ? CollectionFormat : "xml");
    atomReader.SetCacheContent(true);
    atomReader.SetSkipEmptyRepeats(false);
    // Rows read from Atom come back through this reader's own callbacks, just as JSON rows do.
    atomReader.SetItemSink((IJsonReaderEvents) this);
    atomReader.SetIndexedPath(false);
    String[] collections = null;
    if (!StringHelper.IsNullOrEmpty(args.GetVariable("collections"))) {
      collections = StringHelper.Us(args.GetVariable("collections"), true);
    }
    NameValueStore nameMap = new NameValueStore();
    NameValueStore collectionMap = new NameValueStore();
    ValueList<String> repeatPaths = new ValueList<String>();
    ValueList<String> subRepeatPaths = new ValueList<String>();
    // The feed's link rel and href attributes always get columns, so a next link can be picked out
    // of them.
    nameMap.s("/feed/link@rel", "link_rel");
    nameMap.s("/feed/link@href", "link_href");
    // An explicit repeatpath variable overrides every path chosen from parentType and
    // navigationType.
    if (!StringHelper.IsNullOrEmpty(args.GetVariable("repeatpath"))) {
      repeatPaths.Add(args.GetVariable("repeatpath"));
    } else {
      if (!StringHelper.IsNullOrEmpty(PushOnNavigation)) {
        // For example, an EntitySet with Collection takes rows at /feed/entry and sub-rows at
        // /feed/entry/link/inline/feed/entry.
        if (parentType.Equals("EntitySet")) {
          if (navigationType.Equals("Collection")) {
            subRepeatPaths.Add("/feed/entry/link/inline/feed/entry");
          } else {
            subRepeatPaths.Add("/feed/entry/link/inline/entry");
          }
          repeatPaths.Add("/feed/entry");
        } else if (parentType.Equals("Singleton")) {
          if (navigationType.Equals("Collection")) {
            subRepeatPaths.Add("/entry/link/inline/feed/entry");
          } else {
            subRepeatPaths.Add("/entry/link/inline/entry");
          }
          repeatPaths.Add("/entry");
        } else if (parentType.Equals("NavigationCollection")) {
          if (navigationType.Equals("Collection")) {
            subRepeatPaths.Add("/inline/feed/entry/link/inline/feed/entry");
          } else {
            subRepeatPaths.Add("/inline/feed/entry/link/inline/entry");
          }
          repeatPaths.Add("/inline/feed/entry");
        } else if (parentType.Equals("NavigationEntity")) {
          if (navigationType.Equals("Collection")) {
            subRepeatPaths.Add("/inline/entry/link/inline/feed/entry");
          } else {
            subRepeatPaths.Add("/inline/entry/link/inline/entry");
          }
          repeatPaths.Add("/inline/entry");
        }
      } else {
        // Without a navigation push, EntitySet and Singleton both accept either a feed of entries
        // or a single entry.
        if (parentType.Equals("EntitySet") || parentType.Equals("Singleton")) {
          repeatPaths.Add("/feed/entry");
          repeatPaths.Add("/entry");
        } else if (parentType.Equals("NavigationCollection")) {
          repeatPaths.Add("/inline/feed/entry");
        } else if (parentType.Equals("NavigationEntity")) {
          repeatPaths.Add("/inline/entry");
        }
      }
    }
    MapAtomCollections(repeatPaths, subRepeatPaths, collectionMap, collections);
    // Counts are mapped to odata:count at the top level and inside inline content.
    nameMap.s("/feed/count", "odata:count");
    nameMap.s("/inline/count", "odata:count");
    nameMap.s("/inline/feed/count", "odata:count");
    nameMap.s("/count", "odata:count");
    atomReader.SetWrapperNames(collectionMap);
    atomReader.AddExcludedPaths(subRepeatPaths);
    atomReader.StartDocument(nameMap, repeatPaths, true);
  }

  public void OnEvent(CommandArguments args) {
    NameValueStore headers = null;
    NameValueStore cookies = null;
    // Headers and cookies go only on the first item after SetUseContext(true), because the flag is
    // cleared here.
    if (useContext) {
      headers = responseContext.GetResponseHeaders();
      cookies = responseContext.GetCookies();
      useContext = false;
    }
    int index = 0;
    if (headers != null) {
      NameValueStore columns = (NameValueStore) args.GetWorkItem().GetColumnMap();
      EventQueue values = (EventQueue) args.GetWorkItem().GetEntries();
      // The fullurl column is added only if it is missing. The entry list is padded with nulls
      // before the request URL is appended, so the URL lines up with that column.
      if (!columns.ContainsKey("fullurl")) {
        columns.s("fullurl", columns.e());
        while (values.F() < columns.e() - 1) {
          values.Add(null);
        }
        values.Add(requestUrl);
      }
      KeyEnumerator names = headers.i();
      while (names.Dn()) {
        // The index is raised before it is used, so header pairs start at 1 and the cookie entry
        // follows the last header.
        index++;
        String name = (String) names.DS();
        args.GetWorkItem().SetValueAt("odata:header_name", name, index);
        args.GetWorkItem().SetValueAt("odata:header_value", (String) headers.r(name), index);
      }
    }
    if (cookies != null) {
      // All cookies are joined into one value. For example, a=1 and b=2 give 'a=1; b=2', which is
      // stored under the header name cookies.
      CamlStringBuilder cookieText = new CamlStringBuilder();
      KeyEnumerator names = cookies.i();
      while (names.Dn()) {
        String name = (String) names.DS();
        cookieText.vQ(cookieText.X() > 0 ? "; " : "").vQ(name).vQ("=").vQ(cookies.r(name));
      }
      index++;
      args.GetWorkItem().SetValueAt("odata:header_name", "cookies", index);
      args.GetWorkItem().SetValueAt("odata:header_value", cookieText.ToString(), index);
    }
    // Every item is pushed, whether or not headers were added.
    args.PushResult();
  }

  public void OnCollection(ValueList<BuilderState> items) {
  }

		// The content sink the REST response handler feeds (IMetadataContentSink), under this reader's names.
		void IMetadataContentSink.tD(string url) { SetRequestUrl(url); }
		void IMetadataContentSink.tv(bool value) { SetUseContext(value); }
		void IMetadataContentSink.tJ(HttpRequestHandler handler) { SetResponseContext(handler); }
		void IMetadataContentSink.tn(string charset) { SetCharset(charset); }
		void IMetadataContentSink.tf(string contentType) { SetFormat(contentType); }
		void IMetadataContentSink.tt(string version) { SetVersion(version); }
		void IMetadataContentSink.gx(char[] buffer, int offset, int count) { ProcessChars(buffer, offset, count); }
		/// <summary>
		/// Reports HasMore, which is always false; fo completes the read through Finish.
		/// </summary>
		bool IMetadataContentSink.fy() { return HasMore(); }
		void IMetadataContentSink.fo() { Finish(); }
}
}
