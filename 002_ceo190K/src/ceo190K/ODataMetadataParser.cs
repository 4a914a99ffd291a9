/*
 * Streams an OData metadata (EDMX) document through an event-driven XML reader and builds an
 * EdmModel of schemas, entity types, entity sets, associations, complex and enum types and, on
 * request, functions and annotations. Characters arrive through ReadChars, which feeds the
 * XmlEventReader; that reader calls back StartElement, Text and EndElement on this same object.
 * The callbacks track the open-element path in currentPath and attach each child element to the
 * most recently seen schema, entity type, complex type, association or function. Any exception
 * inside a callback is stored in parseError rather than thrown, and later input is then ignored.
 * CompleteMetadata must run after all input is read: it rethrows a stored error, resolves forward
 * references and key flags, sorts, and records the detected version and aggregation capabilities
 * in a static per-URL cache read by the static query methods.
 */
using System.Linq;
using System.Xml.XPath;
using System;
using ceo190K;
namespace ceo190K {
    /// <summary>
    /// One instance is both the response reader that receives raw characters and the XML event
    /// handler that receives parse callbacks; the constructor registers it with its own
    /// XmlEventReader.
    /// </summary>
    internal class ODataMetadataParser : ODataService, IResponseReader, IXmlEventHandler {
        /// <summary>
        /// When false, StartElement skips keys, properties, navigation properties, complex and enum
        /// types and entity annotations, and CompleteMetadata skips pending complex-type
        /// resolution.
        /// </summary>
        private bool includeEntityTypes;
        internal XmlEventReader XmlReader = null;
        /// <summary>
        /// Slash-joined path of open elements with namespace prefixes stripped, e.g.
        /// "/Edmx/DataServices/Schema"; some checks compare it case-insensitively as a whole,
        /// others use case-sensitive EndsWith.
        /// </summary>
        private string currentPath = "";
        /// <summary>
        /// Holds only the latest Text callback and is not cleared between elements, so EndElement
        /// sees whatever text arrived last.
        /// </summary>
        private string currentText = "";
        /// <summary>
        /// Properties whose type named a complex or enum type not yet in the current schema's table
        /// when the property was parsed; CompleteMetadata resolves them against every schema.
        /// </summary>
        private ObjectList pendingComplexTypes = new ObjectList();
        /// <summary>
        /// Once set, ReadChars stops feeding the reader and StartElement ignores elements;
        /// CompleteMetadata rethrows it.
        /// </summary>
        private System.Exception parseError = null;
        private EdmAssociation currentAssociation = null;
        private EdmEntityType currentEntityType = null;
        private EdmComplexType currentComplexType = null;
        private EdmSchema currentSchema = null;
        private EdmModel metadata = null;
        private string serviceUrl = null;
        private string contentType = "XML";
        /// <summary>
        /// Filled while parsing and stored in the static cache only if that URL has no entry yet.
        /// </summary>
        private ODataCapabilities capabilities = new ODataCapabilities();
        /// <summary>
        /// True while inside the Transformations PropertyValue of an ApplySupported annotation;
        /// EndElement then reads its String children as capability names.
        /// </summary>
        private bool inTransformations = false;
        private bool getAnnotations = false;
        private bool getFunctions = false;

        public ODataMetadataParser(OperationContext settings) {
            Context = settings;
            string url = settings.GetInput("url");
            if (!AL.IsNullOrEmpty(settings.GetInput(""))) {
                url = settings.GetInput("");
            }
            if (!url.EndsWith("/")) {
                url += "/";
            }
            // The list is static and shared; the check, lock, check sequence lets concurrent
            // constructors fill it exactly once. These lowercase names are the property attributes
            // that are not copied into a property's extra-attribute table.
            if (propertyAttributes.V() == 0) {
                lock (propertyAttributes) {
                    if (propertyAttributes.V() == 0) {
                        propertyAttributes.Add("name");
                        propertyAttributes.Add("type");
                        propertyAttributes.Add("nullable");
                        propertyAttributes.Add("unicode");
                        propertyAttributes.Add("maxlength");
                    }
                }
            }
            serviceUrl = url;
            metadata = new EdmModel();
            metadata.K = url;
            // Both flags default to false, so annotations and functions are only collected when
            // asked for.
            getAnnotations = AL.ParseBool(settings.GetInput("getannotations"), false);
            getFunctions = AL.ParseBool(settings.GetInput("getfunctions"), false);
            // Validation is off and whitespace-only text is dropped; SetCharset can add a charset
            // setting later, before feeding starts.
            XmlReader = new XmlEventReader();
            XmlReader.SetHandler(this);
            XmlReader.SetValidate(false);
            XmlReader.SetKeepWhitespace(false);
            XmlReader.SetConfig("CacheContent=false");
        }

        public void SetIncludeEntityTypes(bool value) {
            this.includeEntityTypes = value;
        }

        public void SetCharset(string charset) {
            XmlReader.SetConfig("Charset=" + charset);
        }

        public void SetProtocolVersion(string value) {
            SetODataVersion(value);
        }

        /// <summary>
        /// Always false, so the whole document is read before CompleteMetadata.
        /// </summary>
        public bool HasReadEnough() {
            return false;
        }

        public void SetAddHeaders(bool value) {
        }

        public void SetResponse(HttpExchange value) {
        }

        public void SetUrl(string value) {
        }

        /// <summary>
        /// Any type containing "xml" or "atom" is treated as XML; something like "application/json"
        /// is stored as given, and ReadChars then records an error instead of parsing.
        /// </summary>
        public void SetContentType(string type) {
            if (type.Contains("xml") || type.Contains("atom")) {
                this.contentType = "XML";
            } else {
                this.contentType = type;
            }
        }

        public override EdmModel Metadata() {
            return metadata;
        }

        public void ac(string value) {
        }

        /// <summary>
        /// Each chunk goes straight to the streaming reader, which raises the element callbacks as
        /// it parses; after an error, remaining chunks are dropped.
        /// </summary>
        public void ReadChars(char[] buffer, int offset, int count) {
            if (parseError != null) {
                return;
            }
            if (this.contentType.Equals("XML")) {
                XmlReader.Feed(buffer, offset, count);
            } else {
                parseError = OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[] { this.contentType });
            }
        }

        /// <summary>
        /// Returns "-1.0" for an empty URL, null when no CompleteMetadata call has cached that URL,
        /// otherwise the cached version string, e.g. "4".
        /// </summary>
        public static string GetODataVersion(string url) {
            if (AL.IsNullOrEmpty(url)) {
                return "-1.0";
            }
            if (!url.EndsWith("/")) {
                url += "/";
            }
            return capabilityCache.ContainsKey(url) ? capabilityCache.Get(url).ODataVersion : null;
        }

        /// <summary>
        /// This and the two methods below return false for an empty or uncached URL, otherwise the
        /// cached flag; the same trailing-slash normalization as the constructor keeps keys
        /// aligned.
        /// </summary>
        public static bool SupportsAggregate(string url) {
            if (AL.IsNullOrEmpty(url)) {
                return false;
            }
            if (!url.EndsWith("/")) {
                url += "/";
            }
            return capabilityCache.ContainsKey(url) ? capabilityCache.Get(url).SupportsAggregate : false;
        }

        public static bool SupportsGroupBy(string url) {
            if (AL.IsNullOrEmpty(url)) {
                return false;
            }
            if (!url.EndsWith("/")) {
                url += "/";
            }
            return capabilityCache.ContainsKey(url) ? capabilityCache.Get(url).SupportsGroupBy : false;
        }

        public static bool SupportsSearch(string url) {
            if (AL.IsNullOrEmpty(url)) {
                return false;
            }
            if (!url.EndsWith("/")) {
                url += "/";
            }
            return capabilityCache.ContainsKey(url) ? capabilityCache.Get(url).SupportsSearch : false;
        }

        /// <summary>
        /// Must be called after all input has been fed. An OperationException is rethrown as it is,
        /// any other stored exception is wrapped with the code "xml".
        /// </summary>
        public void CompleteMetadata() {
            if (parseError != null) {
                if (parseError is OperationException) {
                    throw (OperationException)parseError;
                }
                throw new OperationException("xml", AL.ErrorMessage(parseError));
            }
            // Stamps the version detected from the Edmx and DataServices attributes onto the
            // model.
            metadata.I = ODataVersion;
            // Column sorting, and with it the association-constraint linking below, is on unless
            // the sortcolumns input parses as false.
            bool sortColumns = AL.ParseBool(Context.GetInput("sortcolumns"), true);
            // Each queued type name was alias-resolved when queued and is looked up in every
            // schema's complex-type table; if more than one schema matches, each is applied in
            // turn and the last one stays.
            if (includeEntityTypes) {
                for (int index = 0; index < pendingComplexTypes.Size(); index++) {
                    EdmPendingComplexType pending = (EdmPendingComplexType)pendingComplexTypes.Get(index);
                    EdmProperty pendingColumn = pending.j;
                    foreach (EdmSchema schema in metadata.U) {
                        if (schema.i.ContainsKey(pending.R)) {
                            ApplyComplexType(schema.i.Get(pending.R), pendingColumn, pending.g);
                        }
                    }
                }
            }
            // Per schema: sort entity sets, mark key columns, resolve navigation targets,
            // optionally sort and link constraints, then bind entity sets to their entity types.
            foreach (EdmSchema schema in metadata.U) {
                schema.O.Sort(new EdmEntitySet());
                KeyCursor keys = schema.B.GetKeyCursor();
                while (keys.MoveNext()) {
                    EdmEntityType entityType = schema.B.Get((string)keys.Key());
                    // Key names were stored namespace-qualified, so both forms are checked: key
                    // "NS.ID" matches column "ID" through schema.I + ".ID". This catches keys
                    // listed after their properties, which StartElement cannot flag.
                    foreach (EdmProperty column in entityType.K) {
                        if (entityType.h.Contains(column.u) || entityType.h.Contains(schema.I + "." + column.u)) {
                            column.D = true;
                        }
                    }
                    // Runs before the constraint linking below, which relies on the relationship
                    // names it leaves in place.
                    ResolveNavigationTypes(entityType);
                }
                if (sortColumns) {
                    keys = schema.B.GetKeyCursor();
                    while (keys.MoveNext()) {
                        EdmEntityType entityType = schema.B.Get((string)keys.Key());
                        entityType.K.Sort(new EdmProperty());
                        entityType.U.Sort(new EdmNavigationProperty());
                        // Only version 3 style navigations with a Relationship and no constraints
                        // are linked. The association table is keyed "Namespace.Name", so "Assoc"
                        // matches via the qualified try and "NS.Assoc" via the raw try; the first
                        // schema holding it wins.
                        foreach (EdmNavigationProperty navigation in entityType.U) {
                            if (AL.IsNullOrEmpty(navigation.B) || navigation.K != null && navigation.K.V() != 0) {
                                continue;
                            }
                            foreach (EdmSchema other in metadata.U) {
                                string qualifiedName = other.I + "." + navigation.B;
                                string associationName = null;
                                if (other.dhg.ContainsKey(qualifiedName)) {
                                    associationName = qualifiedName;
                                } else if (other.dhg.ContainsKey(navigation.B)) {
                                    associationName = navigation.B;
                                }
                                if (associationName != null) {
                                    if (navigation.K == null) {
                                        navigation.K = new ODataList<EdmReferentialConstraint>();
                                    }
                                    navigation.K.Add(other.dhg.Get(associationName).Q);
                                    break;
                                }
                            }
                        }
                    }
                }
                // Entity sets with no bound type try, per schema, "Namespace.Type", the raw name,
                // then an alias-prefixed name: with alias "Self" and namespace "NS",
                // "Self.Customer" is tried as "Customer" then "NS.Customer". The first schema that
                // matches wins.
                foreach (EdmEntitySet entitySet in schema.O) {
                    if (entitySet.b != null) {
                        continue;
                    }
                    foreach (EdmSchema other in metadata.U) {
                        EdmEntityType entityType = null;
                        if (other.B.ContainsKey(other.I + "." + entitySet.H)) {
                            entityType = other.B.Get(other.I + "." + entitySet.H);
                        } else if (other.B.ContainsKey(entitySet.H)) {
                            entityType = other.B.Get(entitySet.H);
                        } else if (entitySet.H.StartsWith(other.C + ".")) {
                            string typeName = StringHelpers.Substring(entitySet.H, other.C.Length + 1);
                            if (other.B.Contains(typeName)) {
                                entityType = other.B.Get(typeName);
                            } else if (other.B.Contains(other.I + "." + typeName)) {
                                entityType = other.B.Get(other.I + "." + typeName);
                            }
                        }
                        if (entityType != null) {
                            entitySet.b = entityType;
                            break;
                        }
                    }
                }
            }
            // The lock serializes parsers sharing the static cache; the first completed parse for
            // a URL is kept and later ones do not replace it.
            lock (capabilityCache) {
                if (!capabilityCache.ContainsKey(serviceUrl)) {
                    // The numeric version becomes text, e.g. 4 becomes "4", which GetODataVersion
                    // later returns.
                    capabilities.ODataVersion = string.Concat(metadata.I);
                    capabilityCache.Put(serviceUrl, capabilities);
                }
            }
        }

        /// <summary>
        /// Version 4 types arrive on the navigation itself and only need unwrapping; version 3
        /// targets must be derived from the association named in Relationship.
        /// </summary>
        private void ResolveNavigationTypes(EdmEntityType entityType) {
            foreach (EdmNavigationProperty navigation in entityType.U) {
                if (ODataVersion >= 4d) {
                    string type = navigation.R;
                    // "Collection(" has 11 characters, so "Collection(NS.Order)" becomes
                    // "NS.Order" and the navigation is marked as a collection.
                    if (type.StartsWith("Collection(")) {
                        navigation.R = StringHelpers.Substring(type, 11, type.Length - 1);
                        navigation.C = true;
                    }
                } else {
                    // Skips schemas until one holds the Relationship association, handles it, then
                    // stops; only the end whose role equals ToRole is used.
                    foreach (EdmSchema schema in metadata.U) {
                        if (navigation.B == null || !schema.dhg.ContainsKey(navigation.B)) {
                            continue;
                        }
                        EdmAssociation association = schema.dhg.Get(navigation.B);
                        foreach (EdmAssociationEnd end in association.a) {
                            if (!end.y.Equals(navigation.n)) {
                                continue;
                            }
                            foreach (EdmSchema target in metadata.U) {
                                if (target.B.ContainsKey(end.E)) {
                                    // The target is stored as the entity type's bare Name plus its
                                    // schema namespace, trying the raw end type first, then the
                                    // namespace-qualified form.
                                    navigation.R = target.B.Get(end.E).M;
                                    navigation.Q = target.I;
                                    break;
                                }
                                if (target.B.ContainsKey(target.I + "." + end.E)) {
                                    navigation.R = target.B.Get(target.I + "." + end.E).M;
                                    navigation.Q = target.I;
                                    break;
                                }
                            }
                            // Multiplicity "0..1" or "1" means a single target; anything else,
                            // such as "*", means a collection.
                            if (end.b.Equals("0..1") || end.b.Equals("1")) {
                                navigation.C = false;
                            } else {
                                navigation.C = true;
                            }
                            break;
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Rewrites an alias-qualified name to namespace form: with namespace "NS" and alias
        /// "Self", "Self.Customer" becomes "NS.Customer". Names without that prefix, or schemas
        /// without both values, pass through unchanged. Needs a current schema.
        /// </summary>
        private string ResolveAlias(string type) {
            if (!AL.IsNullOrEmpty(type) && !AL.IsNullOrEmpty(currentSchema.I) && !AL.IsNullOrEmpty(currentSchema.C) && type.StartsWith(currentSchema.C + ".")) {
                type = currentSchema.I + "." + StringHelpers.Substring(type, currentSchema.C.Length + 1);
            }
            return type;
        }

        /// <summary>
        /// Replaces the previous value, so only the most recent text callback is kept.
        /// </summary>
        public void Text(string text) {
            currentText = text;
        }

        public void cn(string value) {
        }

        public void cl(string value) {
        }

        public void R(int code, string value) {
        }

        public void eU(string name, string[] values) {
        }

        public void a(string value) {
        }

        public void cw(string value) {
        }

        public void cd(string value) {
        }

        public void ey(string name, string value) {
        }

        public void eF(string name, string value) {
        }

        /// <summary>
        /// Appends the stripped name to currentPath before dispatch, then takes the first matching
        /// branch, so branch order matters. Branches testing qualifiedName use it as received,
        /// prefix included, while currentPath holds stripped names.
        /// </summary>
        public void StartElement(string uri, string localName, string qualifiedName, bool isEmpty) {
            try {
                if (parseError != null) {
                    return;
                }
                currentPath = currentPath + "/" + StripPrefix(qualifiedName);
                // Only an exact "4.0" Version switches detection to version 4 here.
                if (AL.EqualsIgnoreCase(currentPath, "/edmx")) {
                    string version = XmlReader.Attribute("Version");
                    if (!AL.IsNullOrEmpty(version) && version.Equals("4.0")) {
                        ODataVersion = 4d;
                        Log(8, "Set detected ODataVersion based on $metadata to: " + ODataVersion);
                    }
                } else if (AL.EqualsIgnoreCase(currentPath, "/edmx/dataservices")) {
                    double dataServiceVersion = -1d;
                    double maxDataServiceVersion = -1d;
                    string versionText = XmlReader.Attribute("DataServiceVersion");
                    string maxVersionText = XmlReader.Attribute("MaxDataServiceVersion");
                    if (!AL.IsNullOrEmpty(versionText)) {
                        dataServiceVersion = AL.ParseDouble(versionText, dataServiceVersion, System.Globalization.CultureInfo.InvariantCulture);
                    }
                    if (!AL.IsNullOrEmpty(maxVersionText)) {
                        maxDataServiceVersion = AL.ParseDouble(maxVersionText, maxDataServiceVersion, System.Globalization.CultureInfo.InvariantCulture);
                    }
                    if (dataServiceVersion > ODataVersion) {
                        ODataVersion = dataServiceVersion;
                    }
                    if (maxDataServiceVersion > ODataVersion) {
                        ODataVersion = maxDataServiceVersion;
                    }
                    Log(8, "Set detected ODataVersion based on $metadata to: " + ODataVersion);
                } else if (qualifiedName.Equals("Schema")) {
                    EdmSchema schema = new EdmSchema();
                    schema.I = XmlReader.Attribute("Namespace");
                    schema.C = XmlReader.Attribute("Alias");
                    currentSchema = schema;
                    metadata.U.Add(schema);
                } else if (qualifiedName.Equals("EntityType")) {
                    EdmEntityType entityType = new EdmEntityType();
                    entityType.T = AL.ParseBool(XmlReader.Attribute("Abstract"), false);
                    entityType.k = XmlReader.Attribute("BaseType");
                    entityType.M = XmlReader.Attribute("Name");
                    for (int index = 0; index < XmlReader.AttributeCount(); index++) {
                        entityType.dfs.Put(XmlReader.AttributeName(index), XmlReader.AttributeValue(index));
                    }
                    entityType.G = currentSchema.I;
                    currentEntityType = entityType;
                    currentSchema.B.Put(currentSchema.I + "." + entityType.M, entityType);
                } else if (qualifiedName.Equals("EntitySet")) {
                    EdmEntitySet entitySet = new EdmEntitySet();
                    entitySet.H = XmlReader.Attribute("EntityType");
                    entitySet.K = XmlReader.Attribute("Name");
                    currentSchema.O.Add(entitySet);
                    currentSchema.Y.Put(entitySet.H, entitySet);
                } else if (qualifiedName.Equals("Singleton")) {
                    EdmEntitySet singleton = new EdmEntitySet();
                    singleton.H = XmlReader.Attribute("Type");
                    singleton.K = XmlReader.Attribute("Name");
                    singleton.Q = true;
                    currentSchema.O.Add(singleton);
                } else if (qualifiedName.Equals("NavigationPropertyBinding")) {
                    EdmEntitySet entitySet = currentSchema.O.j(currentSchema.O.V() - 1);
                    entitySet.d.Put(XmlReader.Attribute("Path"), XmlReader.Attribute("Target"));
                } else if (getFunctions && qualifiedName.Equals("Function") || qualifiedName.Equals("Action")) {
                    // Parameters and return types that follow attach to the last entry in the
                    // schema's function list; W records whether the element was an Action.
                    EdmFunction function = new EdmFunction();
                    function.N = XmlReader.Attribute("Name");
                    function.F = XmlReader.Attribute("EntitySetPath");
                    function.W = qualifiedName.Equals("Action");
                    string isBound = XmlReader.Attribute("IsBound");
                    if (!AL.IsNullOrEmpty(isBound)) {
                        function.l = AL.ParseBool(isBound, function.s);
                    }
                    currentSchema.K.Add(function);
                } else if (currentPath.EndsWith("/EntityContainer/Annotation")) {
                    if ("Org.OData.Aggregation.V1.ApplySupported".Equals(XmlReader.Attribute("Term"))) {
                        capabilities.SupportsAggregate = true;
                    }
                } else if (capabilities.SupportsAggregate && currentPath.EndsWith("/EntityContainer/Annotation/Record/PropertyValue")) {
                    if ("Transformations".Equals(XmlReader.Attribute("Property"))) {
                        inTransformations = true;
                    }
                } else if (getFunctions && (qualifiedName.Equals("FunctionImport") || qualifiedName.Equals("ActionImport"))) {
                    EdmFunction function = null;
                    string name = XmlReader.Attribute("Name");
                    foreach (EdmFunction existing in currentSchema.K) {
                        if (existing.N.Equals(name) && !existing.l) {
                            function = existing;
                            break;
                        }
                    }
                    if (function == null) {
                        function = new EdmFunction();
                        function.N = XmlReader.Attribute("Name");
                        currentSchema.K.Add(function);
                    }
                    function.Q = true;
                    if (AL.IsNullOrEmpty(function.b)) {
                        function.b = XmlReader.Attribute("ReturnType");
                    }
                    if (AL.IsNullOrEmpty(function.p)) {
                        function.p = XmlReader.Attribute("EntitySet");
                    }
                    if (AL.IsNullOrEmpty(function.F)) {
                        function.F = XmlReader.Attribute("EntitySetPath");
                    }
                    string isBindable = XmlReader.Attribute("IsBindable");
                    string isComposable = XmlReader.Attribute("IsComposable");
                    string isSideEffecting = XmlReader.Attribute("IsSideEffecting");
                    if (!AL.IsNullOrEmpty(isBindable)) {
                        function.s = AL.ParseBool(isBindable, function.s);
                    }
                    if (!AL.IsNullOrEmpty(isComposable)) {
                        function.O = AL.ParseBool(isComposable, function.O);
                    }
                    if (!AL.IsNullOrEmpty(isSideEffecting)) {
                        function.W = AL.ParseBool(isSideEffecting, function.W);
                    }
                    function.Y = XmlReader.Attribute("HttpMethod");
                } else if (getFunctions && qualifiedName.Equals("ReturnType") && (currentPath.EndsWith("FunctionImport/ReturnType") || currentPath.EndsWith("ActionImport/ReturnType") || currentPath.EndsWith("Function/ReturnType") || currentPath.EndsWith("Action/ReturnType"))) {
                    EdmReturnType returnType = new EdmReturnType();
                    returnType.m = XmlReader.Attribute("EntitySet");
                    returnType.g = XmlReader.Attribute("EntitySetPath");
                    returnType.l = ResolveAlias(XmlReader.Attribute("Type"));
                    EdmFunction function = currentSchema.K.W();
                    function.b = returnType.l;
                    function.p = returnType.m;
                    function.F = returnType.g;
                } else if (getFunctions && (qualifiedName.Equals("Parameter") && currentPath.EndsWith("FunctionImport/Parameter") || currentPath.EndsWith("ActionImport/ReturnType") || currentPath.EndsWith("Function/Parameter") || currentPath.EndsWith("Action/Parameter"))) {
                    EdmFunctionParameter parameter = new EdmFunctionParameter();
                    parameter.K = XmlReader.Attribute("Type");
                    string maxLength = XmlReader.Attribute("MaxLength");
                    string nullable = XmlReader.Attribute("Nullable");
                    string precision = XmlReader.Attribute("Precision");
                    string scale = XmlReader.Attribute("Scale");
                    string srid = XmlReader.Attribute("SRID");
                    if (!AL.IsNullOrEmpty(maxLength)) {
                        parameter.y = AL.ToInt(maxLength);
                    }
                    if (!AL.IsNullOrEmpty(nullable)) {
                        parameter.dft = AL.ParseBool(nullable, parameter.dft);
                    }
                    if (!AL.IsNullOrEmpty(precision) && AL.IsDigits(precision)) {
                        parameter.T = AL.ToInt(precision);
                    }
                    if (!AL.IsNullOrEmpty(scale) && AL.IsDigits(scale)) {
                        parameter.B = AL.ToInt(scale);
                    }
                    if (!AL.IsNullOrEmpty(srid)) {
                        parameter.dfu = AL.ToInt(srid);
                    }
                    parameter.r = XmlReader.Attribute("Mode");
                    parameter.e = XmlReader.Attribute("Name");
                    EdmFunction function = currentSchema.K.W();
                    function.K.Add(parameter);
                } else if (qualifiedName.Equals("Association")) {
                    EdmAssociation association = new EdmAssociation();
                    association.n = XmlReader.Attribute("Name");
                    currentAssociation = association;
                    currentSchema.dhg.Put(currentSchema.I + "." + association.n, association);
                } else if (currentPath.EndsWith("Association/End")) {
                    // Ends are added to the current association only once the schema has at least
                    // one association.
                    if (currentSchema.dhg.Size() > 0) {
                        EdmAssociationEnd end = new EdmAssociationEnd();
                        end.b = XmlReader.Attribute("Multiplicity");
                        end.y = XmlReader.Attribute("Role");
                        end.E = ResolveAlias(XmlReader.Attribute("Type"));
                        currentAssociation.a.Add(end);
                    }
                } else if (currentPath.EndsWith("Association/ReferentialConstraint/Principal")) {
                    currentAssociation.Q.C = XmlReader.Attribute("Role");
                } else if (currentPath.EndsWith("Association/ReferentialConstraint/Dependent")) {
                    currentAssociation.Q.M = XmlReader.Attribute("Role");
                } else if (currentPath.EndsWith("Association/ReferentialConstraint/Principal/PropertyRef")) {
                    currentAssociation.Q.J = XmlReader.Attribute("Name");
                } else if (currentPath.EndsWith("Association/ReferentialConstraint/Dependent/PropertyRef")) {
                    currentAssociation.Q.u = XmlReader.Attribute("Name");
                } else if (this.includeEntityTypes) {
                    // Key names are stored namespace-qualified; a key listed before its property
                    // lets the property be flagged right away.
                    if (qualifiedName.Equals("PropertyRef") && AL.EqualsIgnoreCase(currentPath, "/edmx/dataservices/schema/entitytype/key/propertyref")) {
                        currentEntityType.h.Add(currentSchema.I + "." + XmlReader.Attribute("Name"));
                    } else if (qualifiedName.Equals("Property") && AL.EqualsIgnoreCase(currentPath, "/edmx/dataservices/schema/entitytype/property")) {
                        EdmProperty column = new EdmProperty();
                        column.u = XmlReader.Attribute("Name");
                        column.e = ODataLiterals.G(XmlReader.Attribute("Type"));
                        column.T = AL.ParseBool(XmlReader.Attribute("Nullable"), true);
                        column.w = XmlReader.Attribute("MaxLength");
                        if (!AL.IsNullOrEmpty(XmlReader.Attribute("Scale")) && AL.IsDigits(XmlReader.Attribute("Scale"))) {
                            column.x = AL.ParseInt(XmlReader.Attribute("Scale"), column.x);
                        }
                        if (!AL.IsNullOrEmpty(XmlReader.Attribute("Precision")) && AL.IsDigits(XmlReader.Attribute("Precision"))) {
                            column.U = AL.ParseInt(XmlReader.Attribute("Precision"), column.U);
                        }
                        for (int index = 0; index < XmlReader.AttributeCount(); index++) {
                            if (propertyAttributes.IndexOf(XmlReader.AttributeName(index).ToLower()) == -1) {
                                column.M.Put(XmlReader.AttributeName(index), XmlReader.AttributeValue(index));
                            }
                        }
                        // The property is listed and also indexed by name so a later
                        // ReferentialConstraint can find it.
                        if (currentEntityType.h.Contains(currentSchema.I + "." + column.u)) {
                            column.a = true;
                        } else {
                            column.a = false;
                        }
                        currentEntityType.K.Add(column);
                        currentEntityType.E.Put(column.u, column);
                        string type = column.e;
                        // "Collection(Edm.String)" becomes "Edm.String" with the collection flag
                        // set, before any complex-type lookup.
                        if (column.e.IndexOf("Collection(") == 0) {
                            type = StringHelpers.Substring(type, 11, type.Length - 1);
                            column.e = type;
                            column.P = true;
                        }
                        ResolveComplexType(column, type);
                    } else if (qualifiedName.Equals("Annotation")) {
                        if (getAnnotations) {
                            bool onProperty = AL.EqualsIgnoreCase(currentPath, "/edmx/dataservices/schema/entitytype/property/annotation");
                            bool onEntityType = AL.EqualsIgnoreCase(currentPath, "/edmx/dataservices/schema/entitytype/annotation");
                            if (onProperty || onEntityType) {
                                EdmAnnotation annotation = new EdmAnnotation();
                                for (int index = 0; index < XmlReader.AttributeCount(); index++) {
                                    annotation.x.Put(XmlReader.AttributeName(index), XmlReader.AttributeValue(index));
                                }
                                if (onProperty) {
                                    EdmProperty column = currentEntityType.K.W();
                                    if (column.E == null) {
                                        column.E = new ODataList<EdmAnnotation>();
                                    }
                                    column.E.Add(annotation);
                                } else if (onEntityType) {
                                    if (currentEntityType.l == null) {
                                        currentEntityType.l = new ODataList<EdmAnnotation>();
                                    }
                                    currentEntityType.l.Add(annotation);
                                }
                            }
                        }
                    } else if (qualifiedName.Equals("NavigationProperty")) {
                        EdmNavigationProperty navigation = new EdmNavigationProperty();
                        navigation.P = XmlReader.Attribute("Name");
                        if (ODataVersion >= 4d) {
                            if (!AL.IsNullOrEmpty(XmlReader.Attribute("containstarget"))) {
                                navigation.x = AL.ParseBool(XmlReader.Attribute("containstarget"), false);
                            }
                            navigation.H = XmlReader.Attribute("Partner");
                            navigation.R = XmlReader.Attribute("Type");
                            navigation.h = AL.ParseBool(XmlReader.Attribute("Nullable"), true);
                        } else {
                            navigation.n = XmlReader.Attribute("ToRole");
                            navigation.v = XmlReader.Attribute("FromRole");
                            navigation.B = XmlReader.Attribute("Relationship");
                        }
                        currentEntityType.U.Add(navigation);
                    } else if (qualifiedName.Equals("ReferentialConstraint")) {
                        if (ODataVersion >= 4d && currentEntityType.U.V() > 0) {
                            EdmNavigationProperty navigation = currentEntityType.U.W();
                            EdmReferentialConstraint constraint = new EdmReferentialConstraint();
                            constraint.p = XmlReader.Attribute("Property");
                            constraint.F = XmlReader.Attribute("ReferencedProperty");
                            if (navigation.K == null) {
                                navigation.K = new ODataList<EdmReferentialConstraint>();
                            }
                            navigation.K.Add(constraint);
                            if (currentEntityType.E.ContainsKey(constraint.p)) {
                                currentEntityType.E.Get(constraint.p).d = navigation;
                            }
                        }
                    } else if (qualifiedName.Equals("ComplexType")) {
                        EdmComplexType complexType = new EdmComplexType();
                        complexType.k = XmlReader.Attribute("Name");
                        complexType.b = XmlReader.Attribute("BaseType");
                        complexType.i = currentSchema.I;
                        currentComplexType = complexType;
                        currentSchema.i.Put(complexType.i + "." + complexType.k, currentComplexType);
                    } else if (qualifiedName.Equals("EnumType")) {
                        EdmEnumType enumType = new EdmEnumType();
                        enumType.k = XmlReader.Attribute("Name");
                        string isFlags = XmlReader.Attribute("IsFlags");
                        string underlyingType = XmlReader.Attribute("UnderlyingType");
                        if (!AL.IsNullOrEmpty(isFlags)) {
                            enumType.B = AL.ParseBool(isFlags, false);
                        }
                        if (!AL.IsNullOrEmpty(underlyingType)) {
                            enumType.R = underlyingType;
                        }
                        enumType.i = currentSchema.I;
                        currentComplexType = enumType;
                        currentSchema.i.Put(enumType.i + "." + enumType.k, currentComplexType);
                    } else if (qualifiedName.Equals("Property") && AL.EqualsIgnoreCase(currentPath, "/edmx/dataservices/schema/complextype/property")) {
                        EdmProperty column = new EdmProperty();
                        column.u = XmlReader.Attribute("Name");
                        column.e = XmlReader.Attribute("Type");
                        column.T = AL.ParseBool(XmlReader.Attribute("Nullable"), true);
                        column.w = XmlReader.Attribute("MaxLength");
                        column.a = false;
                        ResolveComplexType(column, column.e);
                        currentComplexType.R.Add(column);
                    }
                }
            } catch (System.Exception ex) {
                parseError = ex;
            }
        }

        /// <summary>
        /// Handles annotation text first, then pops the path, then updates the transformation
        /// state.
        /// </summary>
        public void EndElement(string uri, string localName, string qualifiedName, bool isEmpty) {
            try {
                qualifiedName = StripPrefix(qualifiedName);
                // Enum member text is appended to the last annotation of the current entity type's
                // last property.
                if (getAnnotations && qualifiedName.Equals("EnumMember") && !AL.IsNullOrEmpty(currentText) && AL.EqualsIgnoreCase(currentPath, "/edmx/dataservices/schema/entitytype/property/annotation/enummember")) {
                    EdmAnnotation annotation = currentEntityType.K.W().E.W();
                    if (annotation.K == null) {
                        annotation.K = new ODataList<string>();
                    }
                    annotation.K.Add(currentText);
                } else if (getAnnotations && qualifiedName.Equals("String") && !AL.IsNullOrEmpty(currentText)) {
                    if (AL.EqualsIgnoreCase(currentPath, "/edmx/dataservices/schema/entitytype/property/annotation/string")) {
                        EdmProperty column = currentEntityType.K.W();
                        if (column.E == null) {
                            column.E = new ODataList<EdmAnnotation>();
                        }
                        column.E.W().x.Put("String", currentText);
                    } else if (getAnnotations && AL.EqualsIgnoreCase(currentPath, "/edmx/dataservices/schema/entitytype/annotation/string")) {
                        if (currentEntityType.l == null) {
                            currentEntityType.l = new ODataList<EdmAnnotation>();
                        }
                        currentEntityType.l.W().x.Put("String", currentText);
                    }
                }
                // Pops the last segment, e.g. "/Edmx/DataServices/Schema" becomes
                // "/Edmx/DataServices"; after an error the path is left as it was.
                if (parseError == null) {
                    currentPath = StringHelpers.Substring(currentPath, 0, currentPath.LastIndexOf('/'));
                }
                // Inside Transformations, the strings "aggregate", "filter" and "groupby" set
                // their flags, and the closing PropertyValue ends the state.
                if (inTransformations) {
                    if (qualifiedName.Equals("PropertyValue")) {
                        inTransformations = false;
                    } else if (qualifiedName.Equals("String")) {
                        if (currentText.Equals("aggregate")) {
                            capabilities.SupportsAggregate = true;
                        } else if (currentText.Equals("filter")) {
                            capabilities.SupportsFilter = true;
                        } else if (currentText.Equals("groupby")) {
                            capabilities.SupportsGroupBy = true;
                        }
                    }
                }
            } catch (System.Exception ex) {
                parseError = ex;
            }
        }

        /// <summary>
        /// Primitive "Edm." types need nothing. A type already in the current schema's table under
        /// its exact name is applied now, and an enum gets ".Edm.String" appended, e.g. "NS.Color"
        /// becomes "NS.Color.Edm.String". Anything else is queued under its alias-resolved name for
        /// CompleteMetadata.
        /// </summary>
        private void ResolveComplexType(EdmProperty column, string type) {
            if (column.e.StartsWith("Edm.")) {
                return;
            }
            if (currentSchema.i.ContainsKey(column.e)) {
                ApplyComplexType(currentSchema.i.Get(column.e), column, currentEntityType);
                if (column.t is EdmEnumType) {
                    column.e += ".Edm.String";
                }
            } else {
                EdmPendingComplexType pending = new EdmPendingComplexType();
                pending.g = currentEntityType;
                pending.j = column;
                pending.R = ResolveAlias(column.e);
                pendingComplexTypes.Add(pending);
            }
        }

        /// <summary>
        /// Sets the property's type, then follows BaseType through the first schema that has it;
        /// each step overwrites the type, so with Address based on Location the property ends up
        /// pointing at Location.
        /// </summary>
        private void ApplyComplexType(EdmComplexType complexType, EdmProperty column, EdmEntityType entityType) {
            column.t = complexType;
            if (AL.IsNullOrEmpty(complexType.b)) {
                return;
            }
            EdmComplexType baseType = null;
            foreach (EdmSchema schema in metadata.U) {
                if (schema.i.ContainsKey(complexType.b)) {
                    baseType = schema.i.Get(complexType.b);
                    break;
                }
            }
            if (baseType != null) {
                ApplyComplexType(baseType, column, entityType);
            }
        }

        /// <summary>
        /// Drops a namespace prefix, e.g. "edmx:Edmx" becomes "Edmx"; names without a colon are
        /// returned as they are.
        /// </summary>
        private string StripPrefix(string name) {
            int colon = name.IndexOf(':');
            if (colon == -1) {
                return name;
            }
            return StringHelpers.Substring(name, colon + 1);
        }

        public void Finish() {
        }

        /// <summary>
        /// Shared by every instance and filled by the first constructor.
        /// </summary>
        private static ODataList<string> propertyAttributes = new ODataList<string>();
        /// <summary>
        /// Keyed by trailing-slash URL; CompleteMetadata adds entries and never replaces them, and
        /// the static query methods read them.
        /// </summary>
        private static TypedHashtable<string, ODataCapabilities> capabilityCache = new TypedHashtable<string, ODataCapabilities>();
    }

}
