/*
 * Turns OData HTTP response bodies, in JSON or in XML/Atom form, into published rows. The
 * constructor reads the operation inputs and builds path maps. A paging JSON reader is used when a
 * navigation property is set, and a plain JSON row reader otherwise. An XML reader is always
 * built, and each reader is handed this object. The caller sets the URL, content type and charset,
 * then streams text through ReadText or ReadChars, which route by Format, and calls Finish, which
 * may publish a meta:keeppaging output. ODataJsonReader gathers next-page links, and PublishRow
 * attaches response headers and cookies to the first row only.
 */
using System;

using EvdeFen.Sql;

namespace ceo190K {
    internal partial class ODataColumn {
        public string Name = "";
        public string Size = "";
        /// <summary>
        /// Both ordinals start at -1. Neither constructor assigns them, so they keep -1 until other
        /// code sets them, and CopyTo carries them over as they are.
        /// </summary>
        public int ColumnOrdinal = -1;
        public int KeyOrdinal = -1;
        /// <summary>
        /// Starts at -99. The ColumnInfo constructor replaces it with column.GetDataType(), so -99
        /// only remains on columns built with the empty constructor.
        /// </summary>
        public int DataType = -99;
        public string InternalDataType = "";
        /// <summary>
        /// Unlike the other text fields, this defaults to null rather than "", so code reading it
        /// must allow for null on columns built with the empty constructor.
        /// </summary>
        public string Description = null;
        public string EntityName = "";
        public string DisplayName = "";
        public string InternalColumnName = "";
        public string NavigationIsCollection = "";
        public string NavigationEntitySet = "";
        public string NavigationRefTable = "";
        public string DefaultValue = "";
        public string ComplexTypeName = "";
        public string BaseTypeName = "";
        public string ParentEntitySet = "";
        public string Reference = "";
        public string SchemaNamespace = "";
        public string TableName = "";
        public string Label = "";
        /// <summary>
        /// Stays null unless set elsewhere. The ColumnInfo constructor does not fill it, but CopyTo
        /// passes it on.
        /// </summary>
        public ODataList<EdmAnnotation> EnumValues = null;
        public bool IsInternalKey = false;
        public bool IsReadOnly = false;
        public bool IsKey = false;
        public bool IsCollection = false;
        public bool IsEnumeration = false;
        /// <summary>
        /// This is the only flag that defaults to true. The ColumnInfo constructor overwrites it
        /// with column.GetIsNullable().
        /// </summary>
        public bool IsNullable = true;
        public bool IsNavigation = false;
        public bool IsRequired = false;
        public bool IsPseudoColumn = false;
        public bool IsComplex = false;
        public TypedHashtable<string, string> Properties = null;
        public TypedHashtable<string, ODataColumn> ChildColumns = null;
        public ODataColumn() {
        }
        /// <summary>
        /// Copies metadata out of a ColumnInfo. Most text values come from "other:*" extra-info
        /// keys, while name, size, type, description, reference, table, key, nullability and
        /// read-only state come from direct getters. ComplexTypeName, BaseTypeName, Label,
        /// DefaultValue, DisplayName, EnumValues, IsComplex and the ordinals are not set here and
        /// keep their field defaults.
        /// </summary>
        public ODataColumn(ColumnInfo column) {
            this.Name = column.GetColumnName();
            // The size is stored as text by string concatenation. For example, a size of 255
            // becomes "255".
            this.Size = "" + column.GetColumnSize();
            this.EntityName = column.GetExtraInfo("other:entityname");
            this.DataType = column.GetDataType();
            this.InternalDataType = column.GetExtraInfo("other:internaldatatype");
            this.Description = column.GetDescription();
            this.InternalColumnName = column.GetExtraInfo("other:internalcolumnname");
            this.NavigationEntitySet = column.GetExtraInfo("other:navigationentityset");
            this.NavigationRefTable = column.GetExtraInfo("other:navgationreftable");
            this.NavigationIsCollection = column.GetExtraInfo("other:naviscollection");
            this.ParentEntitySet = column.GetExtraInfo("other:parententityset");
            this.Reference = column.GetReference();
            this.SchemaNamespace = column.GetExtraInfo("other:schemanamespace");
            this.TableName = column.GetTableName();
            // The boolean flags go through AL.ParseBool with false as the fallback, so each flag is false
            // unless the stored value converts to true.
            this.IsEnumeration = AL.ParseBool(column.GetExtraInfo("other:isenumeration"), false);
            // Key, nullability and read-only state come from typed getters, so they skip the
            // ParseBool fallback that the extra-info flags use.
            this.IsKey = column.GetIsKey();
            this.IsNullable = column.GetIsNullable();
            this.IsInternalKey = AL.ParseBool(column.GetExtraInfo("other:internalkey"), false);
            this.IsReadOnly = column.GetIsReadonly();
            this.IsNavigation = AL.ParseBool(column.GetExtraInfo("other:isnavigation"), false);
            this.IsCollection = AL.ParseBool(column.GetExtraInfo("other:iscollection"), false);
            // These two keys have no "other:" prefix, unlike the rest of the extra-info lookups in
            // this constructor.
            this.IsRequired = AL.ParseBool(column.GetExtraInfo("required"), false);
            this.IsPseudoColumn = AL.ParseBool(column.GetExtraInfo("ispseudocolumn"), false);
        }
        /// <summary>
        /// Overwrites target's metadata with this column's values field by field. DisplayName,
        /// IsComplex, Properties and ChildColumns are not assigned, so target keeps its own values
        /// for those four.
        /// </summary>
        public void CopyTo(ODataColumn target) {
            target.Name = this.Name;
            target.Size = this.Size;
            target.KeyOrdinal = this.KeyOrdinal;
            target.ColumnOrdinal = this.ColumnOrdinal;
            target.EntityName = this.EntityName;
            target.DataType = this.DataType;
            target.InternalDataType = this.InternalDataType;
            target.Description = this.Description;
            target.InternalColumnName = this.InternalColumnName;
            target.NavigationEntitySet = this.NavigationEntitySet;
            target.NavigationRefTable = this.NavigationRefTable;
            target.NavigationIsCollection = this.NavigationIsCollection;
            target.ComplexTypeName = this.ComplexTypeName;
            target.BaseTypeName = this.BaseTypeName;
            target.ParentEntitySet = this.ParentEntitySet;
            target.Reference = this.Reference;
            target.SchemaNamespace = this.SchemaNamespace;
            target.TableName = this.TableName;
            target.Label = this.Label;
            target.IsEnumeration = this.IsEnumeration;
            target.EnumValues = this.EnumValues;
            target.IsKey = this.IsKey;
            target.IsNullable = this.IsNullable;
            target.IsInternalKey = this.IsInternalKey;
            target.IsReadOnly = this.IsReadOnly;
            target.IsNavigation = this.IsNavigation;
            target.IsCollection = this.IsCollection;
            target.IsRequired = this.IsRequired;
            target.IsPseudoColumn = this.IsPseudoColumn;
            target.DefaultValue = this.DefaultValue;
        }
    }
    internal partial class ODataErrorPaths {
        /// <summary>
        /// Candidate locations of an error message text in an error body. Paths under /json address
        /// JSON bodies, using the same /json root that ConfigureJson uses; the others address XML
        /// or Atom bodies.
        /// </summary>
        public static string[] MessagePaths = new string[] { "/json/odata.error/message/value", "/json/odata.error/innererror/value", "/json/odata.error/innererror/message", "/json/error/message", "/json/error/innererror/value", "/json/error/innererror/message", "/json/error/message/value", "/error/message", "/error/innererror/message", "/entry/content/properties/error/message", "/entry/content/properties/error/innererror/message", "/feed/error/message", "/feed/error/innererror/message" };
        /// <summary>
        /// Candidate locations of an error code, built with the same /json and XML root convention
        /// as MessagePaths.
        /// </summary>
        public static string[] CodePaths = new string[] { "/json/odata.error/code", "/json/error/code", "/json/error/error_code", "/error/code", "/error/innererror/code", "/error/error_code" };
        public ODataErrorPaths() {
        }
    }
    internal partial class ODataResponseReader : ODataService, IResponseReader, IRowSink, IRowReaderOwner, IRowBatchSink {
        /// <summary>
        /// Set through SetUrl. PublishRow writes it into a "fullurl" column when headers are
        /// captured.
        /// </summary>
        private string fullUrl;
        /// <summary>
        /// Holds the first failure from ReadText or ReadChars. While it is non-null, later reads
        /// are skipped, so the first error is kept.
        /// </summary>
        private Exception error = null;
        private bool useIdUrl = false;
        /// <summary>
        /// Filled in the constructor from every "parentid:*" input, keyed by the name after the
        /// prefix.
        /// </summary>
        private TypedHashtable<string, string> parentIds = new TypedHashtable<string, string>();
        public bool Enabled = true;
        public bool Handled = false;
        public string CollectionFormat = "";
        public string NavigationProperty = "";
        /// <summary>
        /// Defaults to "EntitySet". It can be overridden by the parentType input, and ConfigureJson
        /// may rewrite it before ConfigureXml reads it.
        /// </summary>
        private string parentType = "EntitySet";
        /// <summary>
        /// Defaults to "Collection". Any other value takes the single-entity navigation paths in
        /// both Configure methods.
        /// </summary>
        private string navigationType = "Collection";
        /// <summary>
        /// Set through SetAddHeaders. PublishRow clears it after its first use, so headers and
        /// cookies are captured once per response.
        /// </summary>
        private bool captureHeaders = false;
        /// <summary>
        /// Built only when a navigation property is set. While non-null, it takes JSON input in
        /// place of jsonReader.
        /// </summary>
        private ODataJsonReader pagingReader = null;
        private ResponseJsonRowReader jsonReader = null;
        private ResponseXmlRowReader xmlReader = null;
        private HttpExchange connection = null;
        /// <summary>
        /// The field order matters. Version, parentIds, Format, CollectionFormat,
        /// NavigationProperty, parentType and navigationType must all be set before ConfigureJson
        /// and ConfigureXml read them.
        /// </summary>
        public ODataResponseReader(OperationContext settings) {
            Context = settings;
            // The OData version is applied first, since ConfigureJson picks paths by version
            // through ODataVersion.
            SetODataVersion(settings.GetInput("odataversion"));
            this.useIdUrl = AL.ParseBool(Context.GetInput("useidurl"), useIdUrl);
            // Each key is cut after its first nine characters, the length of "parentid:". For
            // example, "parentid:CustomerID" is stored under "CustomerID" with that input's value.
            string[] parentIdKeys = settings.Input().NamesMatching("parentid:*");
            string key;
            foreach (string entry in parentIdKeys) {
                key = entry;
                parentIds.Put(StringHelpers.Substring(key, 9), settings.GetInput(key));
            }
            // Format is upper-cased so it matches the "JSON" and "XML" tests in ReadText.
            // SetContentType can still replace it later.
            if (!AL.IsNullOrEmpty(Context.GetInput("format"))) {
                Format = Context.GetInput("format").ToUpper();
            }
            if (!AL.IsNullOrEmpty(Context.GetInput("collectionformat"))) {
                CollectionFormat = Context.GetInput("collectionformat").ToLower();
            }
            if (!AL.IsNullOrEmpty(Context.GetInput("pushOnNavigation"))) {
                this.NavigationProperty = Context.GetInput("pushOnNavigation");
            }
            if (!AL.IsNullOrEmpty(Context.GetInput("parentType"))) {
                parentType = Context.GetInput("parentType");
            }
            if (!AL.IsNullOrEmpty(Context.GetInput("navigationType"))) {
                navigationType = Context.GetInput("navigationType");
            }
            // ConfigureJson runs first and may turn parentType "NavigationCollection" into
            // "EntitySet" or "NavigationEntity" into "Singleton". ConfigureXml then sees the
            // rewritten value.
            this.ConfigureJson(settings);
            this.ConfigureXml(settings);
        }
        public void SetUrl(string url) {
            this.fullUrl = url;
        }
        public void SetAddHeaders(bool capture) {
            this.captureHeaders = capture;
        }
        public void SetResponse(HttpExchange source) {
            this.connection = source;
        }
        /// <summary>
        /// Only the JSON side is rebuilt for the new version. Without navigation, a fresh
        /// jsonReader replaces the old one; with navigation, the existing pagingReader is reused
        /// and configured again. The XML reader is left as it was.
        /// </summary>
        public void SetProtocolVersion(string version) {
            this.SetODataVersion(version);
            this.ConfigureJson(this.Context);
        }
        /// <summary>
        /// The charset goes to the XML reader, which the constructor always creates. It goes to
        /// each JSON reader only if that reader exists.
        /// </summary>
        public void SetCharset(string value) {
            this.xmlReader.W(value);
            if (this.pagingReader != null) {
                this.pagingReader.K(value);
            }
            if (this.jsonReader != null) {
                this.jsonReader.H(value);
            }
        }
        /// <summary>
        /// The JSON test lower-cases the content type, so "Application/JSON" counts, but the
        /// xml/atom test is case-sensitive. For example, "application/atom+xml" selects XML, and
        /// "xml" or "json" become the default CollectionFormat only when none was configured.
        /// </summary>
        public void SetContentType(string contentType) {
            if (!AL.IsNullOrEmpty(contentType) && contentType.ToLower().Contains("json")) {
                this.Format = "JSON";
                if (this.CollectionFormat.Equals("")) {
                    this.CollectionFormat = "json";
                }
            } else {
                if (!AL.IsNullOrEmpty(contentType) && (contentType.Contains("xml") || contentType.Contains("atom"))) {
                    this.Format = "XML";
                    if (this.CollectionFormat.Equals("")) {
                        this.CollectionFormat = "xml";
                    }
                } else {
                    // Any other type, such as "text/html", is stored as is. The next read then
                    // records the invalid-markup error; if contentType is null, Format.Equals
                    // throws inside the try and that exception becomes the error.
                    this.Format = contentType;
                }
            }
        }
        /// <summary>
        /// With a pagingReader (navigation mode) JSON goes to it, otherwise to jsonReader. The
        /// collection format is pushed again on each call because SetContentType may have changed it after
        /// configuration.
        /// </summary>
        public void ReadText(string text) {
            if (this.error == null) {
                try {
                    if (this.Format.Equals("JSON")) {
                        if (this.pagingReader != null) {
                            this.pagingReader.Y(this.CollectionFormat);
                            this.pagingReader.I(text);
                        } else {
                            this.jsonReader.N(text);
                        }
                    } else {
                        if (this.Format.Equals("XML")) {
                            this.xmlReader.T(this.CollectionFormat);
                            this.xmlReader.m(text);
                        } else {
                            // Only "JSON" and "XML" are accepted. The raw format is placed into
                            // the message so the caller sees what came back.
                            this.error = OperationErrors.Create("500", "Invalid markup. Expected xml or json, but instead found [{0}].", new object[] { this.Format });
                        }
                    }
                } catch (Exception ex) {
                    // Any exception from the readers is stored rather than thrown, which stops all
                    // later reads for this response.
                    this.error = ex;
                }
            }
        }
        /// <summary>
        /// Chunked variant of ReadText with the same routing and error rules. It must be called only
        /// after SetContentType has set the format, or Format may not be "JSON" or "XML".
        /// </summary>
        public void ReadChars(char[] buffer, int offset, int length) {
            if (this.error == null) {
                try {
                    if (this.Format.Equals("JSON")) {
                        if (this.pagingReader != null) {
                            this.pagingReader.Y(this.CollectionFormat);
                            this.pagingReader.A(buffer, offset, length);
                        } else {
                            this.jsonReader.J(buffer, offset, length);
                        }
                    } else {
                        if (this.Format.Equals("XML")) {
                            this.xmlReader.T(this.CollectionFormat);
                            this.xmlReader.Q(buffer, offset, length);
                        } else {
                            // Same rejection as in ReadText, which keeps both entry points
                            // consistent for an unknown format.
                            this.error = OperationErrors.Create("500", "Invalid markup. Expected xml or json, but instead found [{0}].", new object[] { this.Format });
                        }
                    }
                } catch (Exception ex) {
                    this.error = ex;
                }
            }
        }
        /// <summary>
        /// Closes each reader that exists and decides whether paging continues by publishing
        /// meta:keeppaging. Since xmlReader is always built, its finish step runs even for JSON
        /// responses.
        /// </summary>
        public void Finish() {
            if (this.pagingReader != null) {
                this.pagingReader.FinishPage();
                // Paging is only signalled from a page that produced no rows. FinishPage has just
                // set RowCount from the buffered rows.
                if (this.pagingReader.RowCount == 0) {
                    if (AL.IsNullOrEmpty(this.pagingReader.NextLink)) {
                        // An empty page with no next link keeps paging, marked with "cdataoffset",
                        // only when an object end was seen and a "top" input is present.
                        if (this.pagingReader.HasReachedObjectEnd() && !AL.IsNullOrEmpty(this.Context.GetInput("top"))) {
                            this.Context.SetOutput("meta:keeppaging", "cdataoffset");
                            this.Context.Publish();
                        }
                    } else {
                        // An empty page that still carried a top-level next link passes that link
                        // on, so the caller can request the following page.
                        this.Context.SetOutput("meta:keeppaging", this.pagingReader.NextLink);
                        this.Context.Publish();
                    }
                }
            }
            if (this.jsonReader != null) {
                this.jsonReader.x();
            }
            if (this.xmlReader != null) {
                this.xmlReader.Q();
                // The XML side publishes its o value as meta:keeppaging under the same rule: the
                // reader's B must be 0 and o must be non-empty.
                if (this.xmlReader.B == 0 && !AL.IsNullOrEmpty(this.xmlReader.o)) {
                    this.Context.SetOutput("meta:keeppaging", this.xmlReader.o);
                    this.Context.Publish();
                }
            }
        }
        /// <summary>
        /// Always false, so this reader never asks to stop early; the whole body is read.
        /// </summary>
        public bool HasReadEnough() {
            return false;
        }
        /// <summary>
        /// Simply delegates to Finish.
        /// </summary>
        public void gM() {
            this.Finish();
        }
        private void AddIdPaths(OrderedNameMap map, string path) {
            map.Put(path + "/__metadata/uri", "id");
            map.Put(path + "/__metadata/id", "id");
            map.Put(path + "/[@odata.id]", "id");
        }
        private void AddEtagPaths(OrderedNameMap map, string path) {
            map.Put(path + "/__metadata/etag", "entry:entry_etag");
            map.Put(path + "/[@odata.etag]", "entry:entry_etag");
        }
        /// <summary>
        /// Adds etag, optional id and collection mappings under each entry path. When any sub-paths
        /// exist they are used instead of repeatPaths, so navigation children get the mappings
        /// rather than their parents. For example, path "/json/value" with collection "Tags" puts
        /// "/json/value/Tags" → "Tags" into collectionMap.
        /// </summary>
        private void AddEntryPaths(OrderedNameMap map, SimpleList<string> repeatPaths, SimpleList<string> subPaths, OrderedNameMap collectionMap, string[] collections) {
            SimpleList<string> paths = subPaths.Size() > 0 ? subPaths : repeatPaths;
            string path;
            string name;
            ICursor<string> enumerator = paths.GetCursor();
            try {
                while (enumerator.MoveNext()) {
                    path = enumerator.Current;
                    this.AddEtagPaths(map, path);
                    if (this.useIdUrl) {
                        this.AddIdPaths(map, path);
                    }
                    // A null collections array, meaning no "collections" input, just skips the
                    // collection mappings.
                    if (collections != null) {
                        foreach (string collection in collections) {
                            name = collection;
                            collectionMap.Put(path + "/" + name, name);
                        }
                    }
                }
            } finally {
                // The cursor is disposed in finally, so it is released even if a Put throws.
                if (enumerator != null) {
                    ((IDisposable)enumerator).Dispose();
                }
            }
        }
        /// <summary>
        /// XML counterpart of the collection part of AddEntryPaths. Atom entries keep their values
        /// under content/properties, so path "/feed/entry" and collection "Tags" give
        /// "/feed/entry/content/properties/Tags" → "Tags".
        /// </summary>
        private void AddXmlCollectionPaths(SimpleList<string> repeatPaths, SimpleList<string> subPaths, OrderedNameMap collectionMap, string[] collections) {
            SimpleList<string> paths = subPaths.Size() > 0 ? subPaths : repeatPaths;
            string path, name;
            ICursor<string> enumerator = paths.GetCursor();
            try {
                while (enumerator.MoveNext()) {
                    path = enumerator.Current;
                    if (collections != null) {
                        foreach (string collection in collections) {
                            name = collection;
                            collectionMap.Put(path + "/content/properties/" + name, name);
                        }
                    }
                }
            } finally {
                if (enumerator != null) {
                    ((IDisposable)enumerator).Dispose();
                }
            }
        }
        /// <summary>
        /// Builds the repeat paths, sub-paths and element-name map for JSON. It configures
        /// pagingReader when a navigation property is set, and otherwise creates a new jsonReader.
        /// The path shapes depend on ODataVersion, parentType and navigationType.
        /// </summary>
        private void ConfigureJson(OperationContext settings) {
            string[] collections = null;
            if (!AL.IsNullOrEmpty(settings.GetInput("collections"))) {
                // Splits the comma-separated "collections" input into names. It stays null when
                // the input is empty.
                collections = AL.SplitCommaList(settings.GetInput("collections"), true);
            }
            OrderedNameMap map = new OrderedNameMap();
            OrderedNameMap collectionMap = new OrderedNameMap();
            SimpleList<string> repeatPaths = new SimpleList<string>();
            SimpleList<string> subPaths = new SimpleList<string>();
            // The navigation parent types are mapped onto their plain forms for JSON. This changes
            // the shared field, so ConfigureXml and any later call see the plain value.
            if (this.parentType.Equals("NavigationCollection")) {
                this.parentType = "EntitySet";
            } else {
                if (this.parentType.Equals("NavigationEntity")) {
                    this.parentType = "Singleton";
                }
            }
            // Version 1 bodies hold entries directly under d, so "/json/d/" is used; later
            // versions use "/json/d/results/". The test is an exact comparison with 1.
            string resultsPath = "/json/d/results/";
            if (this.ODataVersion == 1d) {
                resultsPath = "/json/d/";
            }
            string entityName = "";
            if (!AL.IsNullOrEmpty(settings.GetInput("xpathentityname"))) {
                entityName = settings.GetInput("xpathentityname");
            }
            // Extra sub-paths from the "subrepeatXPaths" inputs are added first. Because
            // AddEntryPaths prefers sub-paths, supplying any changes which paths receive etag and
            // id mappings.
            int subRepeatCount = Context.CountInput("subrepeatXPaths");
            for (int index = 0; index < subRepeatCount; index++) {
                subPaths.Add(Context.GetInputAt("subrepeatXPaths", index));
            }
            // A pagingReader is only created if one does not exist yet, so SetProtocolVersion
            // reconfigures the same instance.
            if (!AL.IsNullOrEmpty(this.NavigationProperty)) {
                if (this.pagingReader == null) {
                    this.pagingReader = new ODataJsonReader(settings);
                }
                this.pagingReader.f(ODataJsonRowReader.ahk);
                this.pagingReader.Y(!AL.IsNullOrEmpty(CollectionFormat) ? CollectionFormat : "json");
                this.pagingReader.L(false);
                this.pagingReader.B((IRowReaderOwner)this);
                if (AL.IsNullOrEmpty(this.NavigationProperty)) {
                    if (this.parentType.Equals("EntitySet")) {
                        repeatPaths.Add(StringHelpers.Substring(resultsPath, 0, resultsPath.Length - 1));
                        repeatPaths.Add("/json/value" + entityName);
                    } else {
                        repeatPaths.Add(StringHelpers.Substring(resultsPath, 0, resultsPath.Length - 1));
                        repeatPaths.Add("/json" + entityName);
                    }
                    this.AddEntryPaths(map, repeatPaths, subPaths, collectionMap, collections);
                } else {
                    // From version 4 on, entries sit under "/json/value" for an entity set or
                    // directly under "/json" otherwise. The navigation property is a child of
                    // those. For example, "Orders" under an entity set gives sub-path
                    // "/json/value/Orders".
                    if (this.ODataVersion >= 4d) {
                        if (this.parentType.Equals("EntitySet")) {
                            repeatPaths.Add("/json/value");
                            subPaths.Add("/json/value/" + this.NavigationProperty);
                        } else {
                            repeatPaths.Add("/json");
                            subPaths.Add("/json/" + this.NavigationProperty);
                        }
                        if (this.useIdUrl) {
                            this.AddEntryPaths(map, repeatPaths, subPaths, collectionMap, collections);
                        }
                        this.AddEntryPaths(map, repeatPaths, subPaths, collectionMap, collections);
                    } else {
                        // Before version 4, a collection navigation adds "/results" beneath the
                        // property. For example, version 2 with "Orders" gives repeat
                        // "/json/d/results/" and sub "/json/d/results/Orders/results".
                        // "/json/value/" is added as well.
                        if (this.parentType.Equals("EntitySet")) {
                            if (this.navigationType.Equals("Collection")) {
                                repeatPaths.Add(resultsPath);
                                subPaths.Add(resultsPath + this.NavigationProperty + "/results");
                            } else {
                                repeatPaths.Add(resultsPath);
                                subPaths.Add(resultsPath + this.NavigationProperty);
                            }
                            repeatPaths.Add("/json/value/");
                            subPaths.Add("/json/value/" + this.NavigationProperty);
                        } else {
                            // For a single parent, the property itself is the repeat path, and
                            // elementmap inputs are mapped under "/json/". The "/json/d/" shapes
                            // are added after the first AddEntryPaths call, and they get their own
                            // mappings from the later call.
                            repeatPaths.Add("/json/" + this.NavigationProperty);
                            for (int index = 0; index < settings.CountInput("elementmap:path"); index++) {
                                map.Put("/json/" + settings.GetInputAt("elementmap:path", index), settings.GetInputAt("elementmap:name", index));
                            }
                            this.AddEntryPaths(map, repeatPaths, subPaths, collectionMap, collections);
                            if (this.navigationType.Equals("Collection")) {
                                repeatPaths.Add("/json/d/");
                                subPaths.Add("/json/d/" + this.NavigationProperty + "/results");
                            } else {
                                repeatPaths.Add("/json/d/");
                                subPaths.Add("/json/d/" + this.NavigationProperty);
                            }
                        }
                        this.AddEntryPaths(map, repeatPaths, subPaths, collectionMap, collections);
                    }
                }
                // The next-page and count mappings cover the verbose __next/__count forms and both
                // annotation spellings, with and without "@". This lets any of them feed
                // meta:nextpage or odata:count.
                map.Put("/json/d/[@odata.etag]", "entry_etag");
                map.Put("/json/d/__next", "meta:nextpage");
                map.Put("/json/[odata.nextLink]", "meta:nextpage");
                map.Put("/json/[@odata.nextLink]", "meta:nextpage");
                map.Put("/json/d/__count", "odata:count");
                map.Put("/json/[odata.count]", "odata:count");
                map.Put("/json/[@odata.count]", "odata:count");
                // The sub-paths and collection map are handed over before the final call that
                // receives map and repeatPaths.
                this.pagingReader.Q(subPaths);
                this.pagingReader.j(collectionMap);
                this.pagingReader.C(true);
                this.pagingReader.m(false);
                this.pagingReader.Q(map, repeatPaths, true);
            } else {
                // Without navigation, a new plain JSON row reader replaces any earlier one on
                // every call.
                this.jsonReader = new ResponseJsonRowReader(settings);
                this.jsonReader.f(JsonRowReader.aks);
                ((JsonRowReader)this.jsonReader).B(this);
                this.jsonReader.Y('_');
                // Any "setcustompaths" inputs replace the default entry paths completely. In that
                // case no rename paths are added.
                if (settings.CountInput("setcustompaths") > 0) {
                    for (int index = 0; index < settings.CountInput("setcustompaths"); index++) {
                        repeatPaths.Add(settings.GetInputAt("setcustompaths", index));
                    }
                } else {
                    // Entity-set results use "/json/d/results" and "/json/value". A single entity,
                    // or any URL whose urltype is "id", uses "/json/d" and "/json". For example,
                    // with entityName "" and EntitySet, the repeat paths are "/json/d/results" and
                    // "/json/value".
                    if (this.parentType.Equals("EntitySet") && !"id".Equals(settings.GetInput("urltype"))) {
                        repeatPaths.Add("/json/d/results" + entityName);
                        repeatPaths.Add("/json/value" + entityName);
                        AddRenamePaths(settings, "/json/d/results/", map);
                        AddRenamePaths(settings, "/json/value/", map);
                    } else {
                        repeatPaths.Add("/json/d" + entityName);
                        repeatPaths.Add("/json" + entityName);
                        AddRenamePaths(settings, "/json/d/", map);
                        AddRenamePaths(settings, "/json/", map);
                    }
                }
                this.AddEntryPaths(map, repeatPaths, subPaths, collectionMap, collections);
                map.Put("/json/d/[@odata.etag]", "entry_etag");
                map.Put("/json/d/__next", "meta:nextpage");
                map.Put("/json/[odata.nextLink]", "meta:nextpage");
                map.Put("/json/[@odata.nextLink]", "meta:nextpage");
                map.Put("/json/d/__count", "odata:count");
                map.Put("/json/[odata.count]", "odata:count");
                map.Put("/json/[@odata.count]", "odata:count");
                // Unlike the paging branch, collection mappings are merged straight into the main
                // map here.
                KeyCursor iterator = collectionMap.GetKeyCursor();
                while (iterator.MoveNext()) {
                    string path = (string)iterator.Key();
                    map.Put(path, collectionMap.Get(path));
                }
                // Each elementmap path is paired by index with the elementmap name at the same
                // position and mapped under "/json/".
                for (int index = 0; index < settings.CountInput("elementmap:path"); index++) {
                    map.Put("/json/" + settings.GetInputAt("elementmap:path", index), settings.GetInputAt("elementmap:name", index));
                }
                // A separate repeat-name map is built and passed on only when
                // setrepeatnameelementmap parses as true.
                if (AL.ParseBool(Context.GetInput("setrepeatnameelementmap"), false)) {
                    OrderedNameMap repeatNameMap = new OrderedNameMap();
                    for (int index = 0; index < settings.CountInput("repeatnameelementmap:path"); index++) {
                        repeatNameMap.Put("/json/" + settings.GetInputAt("repeatnameelementmap:path", index), settings.GetInputAt("repeatnameelementmap:name", index));
                    }
                    this.jsonReader.K(repeatNameMap);
                }
                this.jsonReader.ch(map);
                this.jsonReader.G(repeatPaths);
            }
        }
        /// <summary>
        /// Maps each "renamepath" input under the given prefix to the "rename" input at the same
        /// index. For example, prefix "/json/value/" and renamepath "Name" with rename "FullName"
        /// gives "/json/value/Name" → "FullName".
        /// </summary>
        private static void AddRenamePaths(OperationContext settings, string prefix, OrderedNameMap map) {
            if (settings.CountInput("renamepath") > 0) {
                for (int index = 0; index < settings.CountInput("renamepath"); index++) {
                    map.Put(prefix + settings.GetInputAt("renamepath", index), settings.GetInputAt("rename", index));
                }
            }
        }
        /// <summary>
        /// Builds the XML reader and its path maps. It runs on every construction regardless of
        /// Format, so a later content type of XML can still be read.
        /// </summary>
        private void ConfigureXml(OperationContext settings) {
            this.xmlReader = new ResponseXmlRowReader(settings);
            this.xmlReader.T(!AL.IsNullOrEmpty(CollectionFormat) ? CollectionFormat : "xml");
            this.xmlReader.A(true);
            this.xmlReader.K(false);
            this.xmlReader.Z(this);
            this.xmlReader.I(false);
            string[] collections = null;
            if (!AL.IsNullOrEmpty(settings.GetInput("collections"))) {
                collections = AL.SplitCommaList(settings.GetInput("collections"), true);
            }
            OrderedNameMap map = new OrderedNameMap();
            OrderedNameMap collectionMap = new OrderedNameMap();
            SimpleList<string> repeatPaths = new SimpleList<string>();
            SimpleList<string> subPaths = new SimpleList<string>();
            // Link rel and href attributes of the feed are always mapped, whatever the parent
            // type.
            map.Put("/feed/link@rel", "link_rel");
            map.Put("/feed/link@href", "link_href");
            // A "repeatpath" input overrides every computed entry path and leaves the sub-paths
            // empty.
            if (!AL.IsNullOrEmpty(settings.GetInput("repeatpath"))) {
                repeatPaths.Add(settings.GetInput("repeatpath"));
            } else {
                // With navigation, the child entries are nested under link/inline, inside a
                // further feed when navigationType is "Collection". For example, EntitySet with
                // Collection gives repeat "/feed/entry" and sub
                // "/feed/entry/link/inline/feed/entry".
                if (!AL.IsNullOrEmpty(this.NavigationProperty)) {
                    if (this.parentType.Equals("EntitySet")) {
                        if (this.navigationType.Equals("Collection")) {
                            subPaths.Add("/feed/entry/link/inline/feed/entry");
                        } else {
                            subPaths.Add("/feed/entry/link/inline/entry");
                        }
                        repeatPaths.Add("/feed/entry");
                    } else {
                        if (this.parentType.Equals("Singleton")) {
                            if (this.navigationType.Equals("Collection")) {
                                subPaths.Add("/entry/link/inline/feed/entry");
                            } else {
                                subPaths.Add("/entry/link/inline/entry");
                            }
                            repeatPaths.Add("/entry");
                        } else {
                            if (this.parentType.Equals("NavigationCollection")) {
                                if (this.navigationType.Equals("Collection")) {
                                    subPaths.Add("/inline/feed/entry/link/inline/feed/entry");
                                } else {
                                    subPaths.Add("/inline/feed/entry/link/inline/entry");
                                }
                                repeatPaths.Add("/inline/feed/entry");
                            } else {
                                if (this.parentType.Equals("NavigationEntity")) {
                                    if (this.navigationType.Equals("Collection")) {
                                        subPaths.Add("/inline/entry/link/inline/feed/entry");
                                    } else {
                                        subPaths.Add("/inline/entry/link/inline/entry");
                                    }
                                    repeatPaths.Add("/inline/entry");
                                }
                            }
                        }
                    }
                } else {
                    // Without navigation, both feed and single-entry roots are listed for an
                    // entity set or a singleton. This lets one configuration read either body
                    // shape.
                    if (this.parentType.Equals("EntitySet") || this.parentType.Equals("Singleton")) {
                        repeatPaths.Add("/feed/entry");
                        repeatPaths.Add("/entry");
                    } else {
                        if (this.parentType.Equals("NavigationCollection")) {
                            repeatPaths.Add("/inline/feed/entry");
                        } else {
                            if (this.parentType.Equals("NavigationEntity")) {
                                repeatPaths.Add("/inline/entry");
                            }
                        }
                    }
                }
            }
            this.AddXmlCollectionPaths(repeatPaths, subPaths, collectionMap, collections);
            // Count elements are mapped at each root the XML paths can start from.
            map.Put("/feed/count", "odata:count");
            map.Put("/inline/count", "odata:count");
            map.Put("/inline/feed/count", "odata:count");
            map.Put("/count", "odata:count");
            this.xmlReader.S(collectionMap);
            this.xmlReader.G(subPaths);
            this.xmlReader.R(map, repeatPaths, true);
        }
        /// <summary>
        /// Publishes the current output row. On the first call after SetAddHeaders(true), it also
        /// adds a fullurl column and indexed header name and value pairs, with cookies as one extra
        /// pair. Later rows are published without them.
        /// </summary>
        public void PublishRow(OperationContext settings) {
            OrderedNameMap headers = null;
            OrderedNameMap cookies = null;
            int index;
            if (this.captureHeaders) {
                headers = this.connection.ResponseHeaders();
                cookies = this.connection.Cookies();
                // Clearing the flag here confines the headers and cookies to the first published
                // row of the response.
                this.captureHeaders = false;
            }
            index = 0;
            if (headers != null) {
                OrderedNameMap columns = (OrderedNameMap)settings.Output().Places();
                ObjectList values = (ObjectList)settings.Output().Row();
                // The column is placed at the next ordinal and the row is padded with nulls up to
                // it. For example, with 3 columns, fullurl gets ordinal 3, the row is padded to 3
                // values, and the URL lands at index 3.
                if (!columns.ContainsKey("fullurl")) {
                    columns.Put("fullurl", columns.Size());
                    while (values.Size() < columns.Size() - 1) {
                        values.Add(null);
                    }
                    values.Add(fullUrl);
                }
                KeyCursor iterator = headers.GetKeyCursor();
                while (iterator.MoveNext()) {
                    // Header indexes start at 1, because index is incremented before each
                    // SetIndexed call.
                    index++;
                    string name = (string)iterator.Key();
                    settings.Output().SetIndexed("odata:header_name", name, index);
                    settings.Output().SetIndexed("odata:header_value", (string)headers.Get(name), index);
                }
            }
            if (cookies != null) {
                TextBuilder builder = new TextBuilder();
                KeyCursor iterator = cookies.GetKeyCursor();
                while (iterator.MoveNext()) {
                    string name = (string)iterator.Key();
                    // Cookies are joined as "name=value" pairs separated by "; ". For example, two
                    // cookies give "a=1; b=2".
                    builder.Append((builder.Length() > 0 ? "; " : "")).Append(name).Append("=").Append(cookies.Get(name));
                }
                // The cookie pair takes the index after the last header. If no headers were
                // written it takes index 1.
                index++;
                settings.Output().SetIndexed("odata:header_name", "cookies", index);
                settings.Output().SetIndexed("odata:header_value", builder.ToString(), index);
            }
            settings.Publish();
        }
        public void AddRows(SimpleList<OperationItem> rows) {
        }
    }
    /// <summary>
    /// Message table that maps English error texts to Japanese translations, keyed by the exact
    /// English text.
    /// </summary>
    internal class ODataResources : IMessageTable {
        /// <summary>
        /// Keys must match the message text character for character, including placeholders such as
        /// {0}, for a translation to be found.
        /// </summary>
        private TypedHashtable<string, string> translations = null;
        protected internal ODataResources() {
            translations = new TypedHashtable<string, string>();
            translations.Put("Invalid parameter. Use the syntax paramname=value.", "無効なパラメーターです。構文paramname=valueを使用してください。");
            translations.Put("An error occurred while reading the metadata. There is a mismatch in the number of ReferentialConstraint properties for the table.", "メタデータの読み取り中にエラーが発生しました。テーブルのReferentialConstraintプロパティの数に不一致があります。");
            translations.Put("Unable to find the table {0}.", "テーブル{0}が見つかりません。");
            translations.Put("The Complex Type is invalid.", "複合型は無効です。");
            translations.Put("The type {0} is not a recognized type. Available types are listed on http://docs.oasis-open.org/odata/odata/v4.0/errata02/os/complete/part3-csdl/odata-v4.0-errata02-os-part3-csdl-complete.html#_Toc406397943", "型{0}は、認められた型ではありません。使用できる型は、http://msdn.microsoft.com/en-us/library/gg309461.aspxにリストされています。");
            translations.Put("Unable to determine the name of the temporary table used to perform the bulk operation.", "一括操作の実行に使用する一時テーブルの名前を特定できません。");
            translations.Put("Unable to find a table that matches {0}.", "{0}と一致するテーブルが見つかりません。");
            translations.Put("The Id specified in the NavigateFromUrl was invalid. This value must match the Id of an entity in the OData source.", "NavigateFromUrlに指定されたIDは無効でした。この値は、ODataソースにあるエンティティのIDと一致している必要があります。");
            translations.Put("Unable to find a relationship between the {0} table and the supplied data URL. Select data from a related table or remove the data URL from the connection.", "{0}テーブルと提供されたデータURLとの関係が見つかりません。関連するテーブルからデータを選択するか、接続からデータURLを削除してください。");
            translations.Put("{0} cannot be joined to {1}. There is no navigation property in the OData structure that navigates from {0} to {1}.", "{0}を{1}に結合できません。{0}から{1}に移動するOData構造体にNavigationプロパティがありません。");
            translations.Put("Unable to perform the requested join. There are too many child tables of {0} with a one-to-many relationship.", "要求された結合を実行できません。1対多の関係を持つ{0}の子テーブルが多すぎます。");
            translations.Put("The function {0} has too many inputs. Input a maximum of {1} inputs.", "関数{0}の入力が多すぎます。入力は最大{1}個です。");
            translations.Put("The function {0} is not a recognized OData function.", "関数{0}は、認められたOData関数ではありません。");
            translations.Put("The format of the name '{0}' is incorrect. Column references in join queries should be of the form [Schema].(Table|Alias).ColumnName.", "名前'{0}'の形式が正しくありません。Joinクエリーの列参照は、[Schema].(Table|Alias).ColumnNameの形式でなければなりません。");
            translations.Put("Unrecognized response from the server.", "サーバーから認識できない応答がありました。");
            translations.Put("The server did not return any tables.", "サーバーはテーブルを返しませんでした。");
            translations.Put("The OAuthRequestTokenURL must be specified when using OAuth version 1.0.", "OAuthバージョン1.0を使用する場合は、OAuthRequestTokenURLを指定する必要があります。");
            translations.Put("The OAuthAccessTokenURL must be specified.", "OAuthAccessTokenURLを指定する必要があります。");
            translations.Put("The OAuthClientId and OAuthClientSecret values must be specified.", "OAuthClientIdとOAuthClientSecretの値を指定する必要があります。");
        }
        /// <summary>
        /// A message is translated only for the MessageLanguage.asi language and only when a translation exists.
        /// Otherwise the original text is returned.
        /// </summary>
        public string v(string language, string message) {
            string text = message;
            // Equals is called on language, so the language must not be null.
            if (language.Equals(MessageLanguage.asi)) {
                string translated = this.translations.Get(message);
                if (!AL.IsNullOrEmpty(translated)) {
                    text = translated;
                }
            }
            return text;
        }
        /// <summary>
        /// Builds an error through MessageLanguage.B using this class's translations.
        /// </summary>
        public static OperationException CreateError(string code, string message, params object[] args) {
            return MessageLanguage.B(Instance, code, message, args);
        }
        /// <summary>
        /// Shared instance that CreateError passes to MessageLanguage.B.
        /// </summary>
        public static ODataResources Instance = new ODataResources();
    }
    /// <summary>
    /// Paging JSON reader used in navigation mode. It separates the top-level next link from nested
    /// ones, adds them to the last buffered row as "meta:nextpage", and reports the row count and
    /// whether an object end was seen.
    /// </summary>
    internal class ODataJsonReader : ODataJsonRowReader, IJsonReaderEvents {
        /// <summary>
        /// Collects nested next links as "rabbithole=" followed by links separated by "|".
        /// </summary>
        private TextBuilder nextPageBuilder = new TextBuilder();
        /// <summary>
        /// Only the top-level next link, as matched in EndMember, is stored here.
        /// </summary>
        public string NextLink = null;
        /// <summary>
        /// Set by FinishPage from the number of buffered rows.
        /// </summary>
        public int RowCount = 0;
        private bool reachedObjectEnd = false;
        public ODataJsonReader(OperationContext settings) : base(settings) {
        }
        public void FinishPage() {
            // The next-page value is written only when some link was seen and at least one row is
            // buffered. An empty page gets no meta:nextpage column.
            if (((nextPageBuilder.Length() > 0 || NextLink != null) && ail.Size() > 0)) {
                // The top-level link is appended after any nested ones. For example, nested "x"
                // and top "y" give "rabbithole=x|y", while a top link alone gives just "y".
                nextPageBuilder.Append((nextPageBuilder.Length() > 0 && NextLink != null ? "|" + NextLink : NextLink != null ? NextLink : ""));
                int count = ((ObjectList)ail.Last()).Size();
                // The last row is padded with nulls up to the current column count, so the new
                // value sits at the ordinal that is registered next.
                while (count < aik.Size()) {
                    ((ObjectList)ail.Last()).Add(null);
                    count++;
                }
                // The column is registered at the next free ordinal, which equals the padded row's
                // length.
                aik.Put("meta:nextpage", aik.Size());
                ((ObjectList)ail.Last()).Add(nextPageBuilder.ToString());
            }
            // The row count is taken before the base reader is finished, so Finish can tell whether
            // the page was empty.
            RowCount = ail.Size();
            this.A();
        }
        public void EndMember(string name) {
            if ((name.Equals("__next") || name.Equals("odata.nextLink") || name.Equals("@odata.nextLink"))) {
                string path = aio.ToString();
                // Only the three top-level paths set NextLink. The same member names deeper in the
                // body, such as inside a navigation property, are collected in nextPageBuilder.
                if ((path.Equals("/json/d/__next") || path.Equals("/json/odata.nextLink") || path.Equals("/json/@odata.nextLink"))) {
                    this.NextLink = base.u.ToString();
                } else {
                    // The first nested link starts the "rabbithole=" prefix and later ones are
                    // added after "|". For example, links "a" then "b" give "rabbithole=a|b".
                    nextPageBuilder.Append((nextPageBuilder.Length() > 0 ? "|" : "rabbithole=")).Append(base.u.ToString());
                }
            }
            // Records that the end of an object was seen. Finish uses this to decide whether empty
            // pages keep paging.
            if ((aja && ("}").Equals(name))) {
                reachedObjectEnd = true;
            }
            // The base reader handles the member only after the link has been captured from the
            // current value.
            base.EndMember(name);
        }
        public bool HasReachedObjectEnd() {
            return reachedObjectEnd;
        }
    }
}
