using System;
using System.Text;

namespace SharePointProvider {
    /// <summary>
    /// Client for the list views service. Callers set listName and the view properties through the
    /// accessors, then call one operation method. That method records an operation code and runs
    /// Execute. Results are read back into the same builders and, for GetViewCollection, into the
    /// parallel view lists.
    /// </summary>
    internal sealed class ListViewsClient: SharePointClient {
        /// <summary>
        /// Sent as makeViewDefault by AddView and as the DefaultView attribute by UpdateView; every
        /// operation that reads view attributes overwrites it from the response.
        /// </summary>
        private bool isDefaultView;
        /// <summary>
        /// Code set by the public operation methods and switched on in Execute: 1 AddView, 2
        /// DeleteView, 3 GetView, 4 GetViewCollection, 5 UpdateView. ResetState puts it back to 0,
        /// which matches no case.
        /// </summary>
        private int operation;
        /// <summary>
        /// Page size sent in the RowLimit element. It starts at 100 and can be set through the
        /// "RowLimit" property. GetView and UpdateView replace it with the value read from the
        /// response, or 100 when none is read.
        /// </summary>
        private int rowLimit;
        /// <summary>
        /// Set only through the "StoreViews" property and not touched by ResetState; when true,
        /// GetViewCollection clears and refills the five view lists.
        /// </summary>
        private bool storeViews;
        /// <summary>
        /// Every operation sends this as listName, and Execute refuses to run while listName.q() is
        /// zero.
        /// </summary>
        private PathBuilder listName = new PathBuilder();
        private PathBuilder viewName = new PathBuilder();
        private PathBuilder viewId = new PathBuilder();
        /// <summary>
        /// Sent only as the Url attribute by UpdateView; responses refill it through SetViewUrl.
        /// </summary>
        private PathBuilder viewUrl = new PathBuilder();
        private PathBuilder viewType = new PathBuilder();
        private PathBuilder viewFields = new PathBuilder();
        /// <summary>
        /// Passed as the query field by AddView and UpdateView, then overwritten with the Query
        /// node of the response.
        /// </summary>
        private PathBuilder query = new PathBuilder();
        /// <summary>
        /// Prefix joined in front of every relative path read from the response; BuildSoapRequest
        /// receives it on each request.
        /// </summary>
        private PathBuilder resultPath = new PathBuilder();
        /// <summary>
        /// Filled only by GetView and exposed as the "CalendarViewData" property.
        /// </summary>
        private PathBuilder viewData = new PathBuilder();
        /// <summary>
        /// Filled only by GetView through ReadNode mode 2 and exposed as the "CalendarViewStyles"
        /// property.
        /// </summary>
        private PathBuilder calendarViewStyles = new PathBuilder();
        /// <summary>
        /// Taken from ((ClientBase) this).a() in GetView and in each GetViewCollection pass, so
        /// after a collection it holds the last view's entry; exposed as "RawEntry".
        /// </summary>
        private PathBuilder rawEntry = new PathBuilder();
        /// <summary>
        /// Five parallel lists in which position i of each describes the same view, filled in one
        /// GetViewCollection loop pass; ResetState leaves them untouched.
        /// </summary>
        private StringList viewIds = new StringList();
        private StringList viewNames = new StringList();
        private StringList viewTypes = new StringList();
        private StringList viewUrls = new StringList();
        private StringList viewDefaults = new StringList();
        /// <summary>
        /// Null unless the owner passed to the constructor is a ConnectionBase; NotifyViewChanged
        /// and ReportError forward only when it is set.
        /// </summary>
        private ConnectionBase connection = null;
        public ListViewsClient(object owner, object settings): base(owner, settings) {
            if (owner is ConnectionBase) {
                connection = (ConnectionBase)owner;
            }
            // A ClientException from ResetState is swallowed so construction still completes;
            // other exception types still propagate.
            try {
                ResetState();
            } catch (ClientException) {
            }
        }
        public string GetListName() {
            return listName.e();
        }
        public string GetQuery() {
            return query.e();
        }
        /// <summary>
        /// Hides the base member of the same name; here it returns the viewName text.
        /// </summary>
        public new string GetAuthMode() {
            return viewName.e();
        }
        public string GetViewId() {
            return viewId.e();
        }
        /// <summary>
        /// Hides the base member of the same name and returns the viewType text.
        /// </summary>
        public new string GetResponse() {
            return viewType.e();
        }
        public string GetViewFields() {
            return viewFields.e();
        }
        /// <summary>
        /// Hides the base member; the value goes into listName, the list every operation requires.
        /// </summary>
        public new void SetAgentString(string value) {
            listName.e(value);
        }
        public void SetQuery(string value) {
            query.e(value);
        }
        /// <summary>
        /// Hides the base member; the value is stored in viewName, which AddView sends and which
        /// responses refill from DisplayName.
        /// </summary>
        public new void SetPassword(string value) {
            viewName.e(value);
        }
        /// <summary>
        /// Hides the base member; the value goes into viewId, which DeleteView, GetView and
        /// UpdateView send as the viewName field.
        /// </summary>
        public new void DecodeValue(string value) {
            viewId.e(value);
        }
        public void SetViewType(string value) {
            viewType.e(value);
        }
        public void SetViewFields(string value) {
            viewFields.e(value);
        }
        public void SetViewUrl(string value) {
            viewUrl.e(value);
        }
        public bool IsDefaultView() {
            return isDefaultView;
        }
        public void SetDefaultView(bool value) {
            isDefaultView = value;
        }
        /// <summary>
        /// Execute checks this before any request, so every operation, GetViewCollection included,
        /// fails with code 903 while listName.q() is zero.
        /// </summary>
        private void RequireList() {
            if (listName.q() == 0) {
                throw new ClientException(903, "List not specified.");
            }
        }
        /// <summary>
        /// Only AddView checks this, since it is the only operation that sends viewName; the error
        /// code is 901.
        /// </summary>
        private void RequireViewName() {
            if (viewName.q() == 0) {
                throw new ClientException(901, "ViewName not specified.");
            }
        }
        /// <summary>
        /// DeleteView, GetView and UpdateView identify the view by viewId and fail here with 902
        /// before any request is built.
        /// </summary>
        private void RequireViewId() {
            if (viewId.q() == 0) {
                throw new ClientException(902, "ViewId not specified.");
            }
        }
        private void RequireViewFields() {
            if (viewFields.q() == 0) {
                throw new ClientException(904, "ViewFields not specified.");
            }
        }
        /// <summary>
        /// The check is made against exactly three literals. An unset viewType matches none of
        /// them, so AddView and UpdateView throw 906 until a type is set, for example by a prior
        /// GetView that filled it.
        /// </summary>
        private void ValidateViewType() {
            bool valid = viewType.O("Calendar") || viewType.O("Grid") || viewType.O("Html");
            if (!valid) {
                throw new ClientException(906, "Invalid ViewType. ViewType must be one of the values \"Calendar\", \"Grid\" or \"Html\".");
            }
        }
        /// <summary>
        /// Returns the h() result for resultPath plus path. Any exception during the lookup yields
        /// 0, so loops that use this count run zero times instead of failing.
        /// </summary>
        private int CountNodes(string path) {
            PathBuilder fullPath = new PathBuilder();
            int count = 0;
            try {
                fullPath.e(resultPath.e());
                fullPath.a(path);
                L(fullPath.e());
                count = ((ClientBase) this).h();
            } catch (Exception) {
            }
            return count;
        }
        /// <summary>
        /// Unlike ReadNode this has no catch, so a failed lookup propagates out of the operation.
        /// The values b returns for "Name", "DisplayName", "Type" and "Url" go into viewId,
        /// viewName, viewType and viewUrl through the setters, and "DefaultView" goes into
        /// isDefaultView.
        /// </summary>
        private void ReadViewAttributes(string path) {
            PathBuilder fullPath = new PathBuilder();
            fullPath.e(resultPath.e());
            fullPath.a(path);
            L(fullPath.e());
            DecodeValue(((ClientBase) this).b("Name"));
            SetPassword(((ClientBase) this).b("DisplayName"));
            SetViewType(((ClientBase) this).b("Type"));
            SetViewUrl(((ClientBase) this).b("Url"));
            SetDefaultView(ParseBool("DefaultView"));
        }
        /// <summary>
        /// Mode picks how the node is copied into target: 1 uses a(), 0 uses G(), and 2 wraps the
        /// G() text in a CalendarViewStyles element only when its q() is positive. Any other mode
        /// copies nothing. Exceptions are swallowed, so a failing lookup leaves target as it stands
        /// after target.a().
        /// </summary>
        private void ReadNode(string path, int mode, PathBuilder target) {
            PathBuilder fullPath = new PathBuilder();
            PathBuilder styles = new PathBuilder();
            try {
                // This runs before the lookup, so it happens even when the lookup later fails.
                target.a();
                fullPath.e(resultPath.e());
                fullPath.a(path);
                L(fullPath.e());
                if (mode == 1) {
                    target.e(((ClientBase) this).a());
                } else if (mode == 0) {
                    target.e(((ClientBase) this).G());
                } else if (mode == 2) {
                    styles.e(((ClientBase) this).G());
                    // An empty styles result adds no wrapper element at all.
                    if (styles.q() > 0) {
                        target.e("<CalendarViewStyles>");
                        target.dt(styles.e());
                        target.a("</CalendarViewStyles>");
                    }
                }
            } catch (Exception) {
            }
        }
        /// <summary>
        /// Reads through ReadNode mode 0 and falls back to defaultValue when the text is empty or
        /// the lookup failed. For example, a response without RowLimit text gives GetView a
        /// rowLimit of 100.
        /// </summary>
        private int ReadInt(string path, int defaultValue) {
            PathBuilder text = new PathBuilder();
            ReadNode(path, 0, text);
            if (text.q() == 0) {
                return defaultValue;
            }
            return text.X();
        }
        /// <summary>
        /// Rebuilds viewFields from the response. Each node under /View/ViewFields is addressed by
        /// a one-based index such as "/View/ViewFields/[1]". The comma is added only once
        /// viewFields.q() is positive, so two names Title and Created give "Title,Created".
        /// </summary>
        private void ReadViewFields() {
            PathBuilder fieldPath = new PathBuilder();
            int count = CountNodes("/View/ViewFields");
            viewFields.a();
            for (int index = 0; index < count; index++) {
                fieldPath.e(resultPath.e());
                fieldPath.a("/View/ViewFields/[");
                fieldPath.I(index + 1);
                fieldPath.a("]");
                L(fieldPath.e());
                string name = ((ClientBase) this).b("Name");
                if (viewFields.q() > 0) {
                    viewFields.a(",");
                }
                viewFields.a(name);
            }
        }
        /// <summary>
        /// Splits viewFields on commas with CsvReader and emits one FieldRef per value. For
        /// example, "Title,Created" gives &lt;ViewFields&gt;&lt;FieldRef Name="Title"
        /// /&gt;&lt;FieldRef Name="Created" /&gt;&lt;/ViewFields&gt;; names are written into the
        /// attribute as they are.
        /// </summary>
        private void BuildViewFieldsXml(PathBuilder xml) {
            CsvReader reader = new CsvReader();
            // This starts with e(...) rather than a(...). Execute reuses one builder for this and
            // for the row limit, so each AddField must read the builder before the next build.
            xml.e("<ViewFields>");
            reader.L(viewFields.e(), ",");
            while (reader.P()) {
                xml.a("<FieldRef Name=\"");
                xml.a(reader.v());
                xml.a("\" />");
            }
            xml.a("</ViewFields>");
        }
        /// <summary>
        /// For rowLimit 100 this produces &lt;RowLimit Paged='TRUE'&gt;100&lt;/RowLimit&gt;.
        /// </summary>
        private void BuildRowLimitXml(PathBuilder xml) {
            xml.e("<RowLimit Paged='TRUE'>");
            xml.I(rowLimit);
            xml.a("</RowLimit>");
        }
        /// <summary>
        /// Emits nothing when h(value) is not positive; otherwise appends a single-quoted pair such
        /// as " Type='Grid'". DefaultView always passes "TRUE" or "FALSE".
        /// </summary>
        private void AppendAttribute(string name, string value, PathBuilder xml) {
            if (((IResponseReader) this).h(value) > 0) {
                xml.a(" ");
                xml.a(name);
                xml.a("='");
                xml.a(value);
                xml.a("'");
            }
        }
        /// <summary>
        /// Collects the attribute pairs in the order Name, DefaultView, Type, DisplayName, Url and
        /// hands them to M under "View"; viewId supplies Name and viewName supplies DisplayName.
        /// </summary>
        private void BuildViewPropertiesXml() {
            PathBuilder xml = new PathBuilder();
            AppendAttribute("Name", viewId.e(), xml);
            AppendAttribute("DefaultView", isDefaultView ? "TRUE" : "FALSE", xml);
            AppendAttribute("Type", viewType.e(), xml);
            AppendAttribute("DisplayName", viewName.e(), xml);
            AppendAttribute("Url", viewUrl.e(), xml);
            this.M("View", xml.e(), "");
        }
        /// <summary>
        /// Every operation shares the same preamble: ResetSession, then the list check, then the
        /// case for the stored operation code. Each case adds its request fields in a fixed order,
        /// sends them with Login on the views service path, and only then reads the response.
        /// </summary>
        private void Execute() {
            PathBuilder xml = new PathBuilder();
            PathBuilder itemPath = new PathBuilder();
            ResetSession();
            RequireList();
            switch (operation) {
            case 1:
                // AddView adds fields in the order listName, viewName, viewFields, query,
                // rowLimit, type, makeViewDefault. The viewFields and rowLimit XML goes through
                // AddField; the plain values go through AddEscapedField.
                BuildSoapRequest("AddView", resultPath);
                AddEscapedField("listName", listName.e());
                AddEscapedField("viewName", viewName.e());
                BuildViewFieldsXml(xml);
                AddField("viewFields", xml.e());
                AddField("query", query.e());
                BuildRowLimitXml(xml);
                AddField("rowLimit", xml.e());
                AddEscapedField("type", viewType.e());
                AddEscapedField("makeViewDefault", isDefaultView ? "true" : "false");
                Login(base.ViewsServicePath.e());
                // After the call, the response overwrites viewId, viewName, viewType, viewUrl,
                // isDefaultView, query and viewFields, so the client reflects the view the service
                // returned.
                ReadViewAttributes("/View");
                ReadNode("/View/Query", 1, query);
                ReadViewFields();
                break;
            case 2:
                BuildSoapRequest("DeleteView", resultPath);
                AddEscapedField("listName", listName.e());
                // The view is identified by viewId in the viewName field; nothing is read back for
                // a delete.
                AddEscapedField("viewName", viewId.e());
                Login(base.ViewsServicePath.e());
                break;
            case 3:
                BuildSoapRequest("GetView", resultPath);
                AddEscapedField("listName", listName.e());
                AddEscapedField("viewName", viewId.e());
                Login(base.ViewsServicePath.e());
                ReadViewAttributes("/View");
                rawEntry.e(((ClientBase) this).a());
                ReadNode("/View/Query", 1, query);
                ReadNode("/View/ViewData", 1, viewData);
                ReadNode("/View/CalendarViewStyles", 2, calendarViewStyles);
                ReadViewFields();
                // A failed lookup or empty RowLimit text resets rowLimit to 100 rather than
                // keeping the previous value.
                rowLimit = ReadInt("/View/RowLimit", 100);
                break;
            case 4: {
                // The lists are cleared only when storeViews is true at the start; with it false,
                // entries from an earlier stored run stay in place.
                if (storeViews) {
                    viewIds.u();
                    viewNames.u();
                    viewTypes.u();
                    viewUrls.u();
                    viewDefaults.u();
                }
                BuildSoapRequest("GetViewCollection", resultPath);
                AddEscapedField("listName", listName.e());
                Login(base.ViewsServicePath.e());
                // The count comes from CountNodes, so a failed lookup reports no views and sends
                // no notifications.
                int count = CountNodes("/Views");
                for (int index = 0; index < count; index++) {
                    itemPath.e(resultPath.e());
                    // Views are addressed one-based; for example, the first pass uses resultPath
                    // plus "/Views/[1]".
                    itemPath.a("/Views/[");
                    itemPath.I(index + 1);
                    itemPath.a("]");
                    L(itemPath.e());
                    rawEntry.e(((ClientBase) this).a());
                    string id = ((ClientBase) this).b("Name");
                    string displayName = ((ClientBase) this).b("DisplayName");
                    string type = ((ClientBase) this).b("Type");
                    string url = ((ClientBase) this).b("Url");
                    bool isDefault = ParseBool("DefaultView");
                    if (storeViews) {
                        viewIds.T(id);
                        viewNames.T(displayName);
                        viewTypes.T(type);
                        viewUrls.T(url);
                        // Stored as the strings "True" or "False", which the "ViewIsDefault"
                        // property returns as they are.
                        viewDefaults.T(isDefault ? "True" : "False");
                    }
                    // Called for every view whether or not storeViews is set; the values are read
                    // again through b and ParseBool rather than taken from the locals above.
                    NotifyViewChanged(((ClientBase) this).b("Name"), ((ClientBase) this).b("DisplayName"), ((ClientBase) this).b("Type"), ((ClientBase) this).b("Url"), ParseBool("DefaultView"));
                }
                break;
            }
            case 5:
                BuildSoapRequest("UpdateView", resultPath);
                AddEscapedField("listName", listName.e());
                AddEscapedField("viewName", viewId.e());
                // UpdateView adds listName, viewName (from viewId), the View attributes, query,
                // viewFields and rowLimit in that order. It then reads back the view attributes,
                // query, fields and row limit as GetView does, but not viewData or the calendar
                // styles.
                BuildViewPropertiesXml();
                AddField("query", query.e());
                BuildViewFieldsXml(xml);
                AddField("viewFields", xml.e());
                BuildRowLimitXml(xml);
                AddField("rowLimit", xml.e());
                Login(base.ViewsServicePath.e());
                ReadViewAttributes("/View");
                ReadNode("/View/Query", 1, query);
                ReadViewFields();
                rowLimit = ReadInt("/View/RowLimit", 100);
                break;
            }
        }
        /// <summary>
        /// Recreates any builder that is null, calls InitializeDefaults, then calls a() on each
        /// builder and resets isDefaultView, operation and rowLimit. storeViews, connection and the
        /// five view lists are left as they are.
        /// </summary>
        public void ResetState() {
            if (listName == null) {
                listName = new PathBuilder();
            }
            if (viewName == null) {
                viewName = new PathBuilder();
            }
            if (viewId == null) {
                viewId = new PathBuilder();
            }
            if (viewUrl == null) {
                viewUrl = new PathBuilder();
            }
            if (viewType == null) {
                viewType = new PathBuilder();
            }
            if (rawEntry == null) {
                rawEntry = new PathBuilder();
            }
            if (viewFields == null) {
                viewFields = new PathBuilder();
            }
            if (query == null) {
                query = new PathBuilder();
            }
            if (resultPath == null) {
                resultPath = new PathBuilder();
            }
            if (viewData == null) {
                viewData = new PathBuilder();
            }
            if (calendarViewStyles == null) {
                calendarViewStyles = new PathBuilder();
            }
            InitializeDefaults();
            listName.a();
            viewName.a();
            viewId.a();
            viewUrl.a();
            viewType.a();
            viewFields.a();
            query.a();
            rawEntry.a();
            resultPath.a();
            viewData.a();
            calendarViewStyles.a();
            isDefaultView = false;
            operation = 0;
            rowLimit = 100;
        }
        /// <summary>
        /// The operation code is set before the checks, so a failed check leaves it changed but
        /// sends nothing. The checks run in the order viewName, viewFields, view type.
        /// </summary>
        public void AddView() {
            operation = 1;
            RequireViewName();
            RequireViewFields();
            ValidateViewType();
            Execute();
        }
        public void DeleteView() {
            operation = 2;
            RequireViewId();
            Execute();
        }
        public void GetView() {
            operation = 3;
            RequireViewId();
            Execute();
        }
        public void GetViewCollection() {
            operation = 4;
            Execute();
        }
        /// <summary>
        /// Requires viewId and a valid view type, but not viewFields.
        /// </summary>
        public void UpdateView() {
            operation = 5;
            RequireViewId();
            ValidateViewType();
            Execute();
        }
        public void NotifyViewChanged(string id, string displayName, string type, string url, bool isDefault) {
            if (connection != null) {
                connection.EU(id, displayName, type, url, isDefault);
            }
        }
        /// <summary>
        /// The base handler runs first, then the error is forwarded to the owning connection when
        /// there is one.
        /// </summary>
        public override void ReportError(int code, string message) {
            base.ReportError(code, message);
            if (connection != null) {
                connection.md(code, message);
            }
        }
        /// <summary>
        /// Handles this client's property names before deferring to the base. For RowLimit and
        /// StoreViews, a true property.L() returns the current value; otherwise the new value is
        /// taken and "" is returned. Every other name here is handled only when L() is true and
        /// otherwise falls through to base.GetProperty.
        /// </summary>
        protected internal override string GetProperty(CookieHeader property) {
            if (property.n("RowLimit")) {
                if (property.L()) {
                    return rowLimit.ToString();
                }
                rowLimit = property.X();
                return "";
            }
            if (property.n("CalendarViewData") && property.L()) {
                return viewData.e();
            }
            if (property.n("CalendarViewStyles") && property.L()) {
                return calendarViewStyles.e();
            }
            if (property.n("StoreViews")) {
                if (property.L()) {
                    return storeViews.ToString();
                }
                storeViews = property.D();
                return "";
            }
            if (property.n("ViewCount") && property.L()) {
                return viewIds.D().ToString();
            }
            if (property.n("ViewId") && property.L()) {
                // The index from property.b() is compared with viewIds.D(); an index above it
                // returns "" instead of reaching q(index). The four blocks below follow the same
                // rule for their own lists.
                int index = property.b();
                if (index > viewIds.D()) {
                    return "";
                }
                return viewIds.q(index);
            }
            if (property.n("ViewName") && property.L()) {
                int index = property.b();
                if (index > viewNames.D()) {
                    return "";
                }
                return viewNames.q(index);
            }
            if (property.n("ViewType") && property.L()) {
                int index = property.b();
                if (index > viewTypes.D()) {
                    return "";
                }
                return viewTypes.q(index);
            }
            if (property.n("ViewURL") && property.L()) {
                int index = property.b();
                if (index > viewUrls.D()) {
                    return "";
                }
                return viewUrls.q(index);
            }
            if (property.n("ViewIsDefault") && property.L()) {
                int index = property.b();
                if (index > viewDefaults.D()) {
                    return "";
                }
                return viewDefaults.q(index);
            }
            if (property.n("RawEntry") && property.L()) {
                return rawEntry.e();
            }
            return base.GetProperty(property);
        }
    }
    /// <summary>
    /// A single BER element that can be decoded incrementally. DecodeFrom may be called repeatedly
    /// as more bytes arrive, first completing the header and then the content. isHeaderDone and
    /// isComplete record the progress between calls.
    /// </summary>
    internal class BerNode {
        /// <summary>
        /// The expected tag; 5 is the universal NULL tag, and subclasses set their own in the
        /// constructor.
        /// </summary>
        internal int tag = 5;
        internal byte[] content = new byte[0];
        /// <summary>
        /// When true, DecodeFrom compares the decoded tag with tag through CheckTag. BerNullValue,
        /// BerUtcTime and every child of a BerConstructed turn it off.
        /// </summary>
        internal bool isDefinite = true;
        internal bool isEncodable = true;
        /// <summary>
        /// Count of tag plus length bytes, set once a definite-length header is decoded;
        /// BerConstructed adds it to contentLength to track the bytes consumed.
        /// </summary>
        internal int headerLength = 0;
        internal int currentTag = 0;
        internal int contentLength = 0;
        internal bool isIndefinite = false;
        internal bool isHeaderDone = false;
        internal bool isComplete = false;
        public void SetTag(int value) {
            tag = value;
        }
        public void SetDefiniteLength(bool value) {
            isDefinite = value;
        }
        public void SetEncodable(bool value) {
            isEncodable = value;
        }
        public bool IsEncodable() {
            return isEncodable;
        }
        public virtual void Encode(BerWriter writer) {
            writer.h(content, tag);
        }
        /// <summary>
        /// Expects the whole element in data; if one pass does not complete it, error 447 is
        /// raised.
        /// </summary>
        public void Decode(byte[] data) {
            DecodeFrom(data, 0);
            if (!isComplete) {
                throw new ClientException(447, "No more data.");
            }
        }
        /// <summary>
        /// Returns the offset just past the bytes consumed. An incomplete header returns the
        /// starting offset, so the caller can retry with more data. An element of definite zero
        /// length, such as 05 00, completes right after its header without calling OnDecoded.
        /// </summary>
        public virtual int DecodeFrom(byte[] data, int offset) {
            if (isComplete) {
                return offset;
            }
            if (!isHeaderDone) {
                offset = DecodeHeader(data, offset);
                if (!isHeaderDone) {
                    return offset;
                }
                if (!isIndefinite && contentLength == 0) {
                    isComplete = true;
                    return offset;
                }
                if (isDefinite) {
                    CheckTag();
                }
            }
            offset = DecodeContent(data, offset);
            if (isComplete) {
                OnDecoded();
            }
            return offset;
        }
        /// <summary>
        /// Primitive elements support only definite lengths, and indefinite length throws 702. When
        /// fewer than contentLength bytes remain, the offset is returned unchanged and the element
        /// stays incomplete.
        /// </summary>
        protected internal virtual int DecodeContent(byte[] data, int offset) {
            if (isIndefinite) {
                throw new ClientException(702, "Not implemented.");
            }
            if (!isHeaderDone || offset + contentLength > data.Length) {
                return offset;
            }
            content = TextCodec.e(data, offset, contentLength);
            offset += contentLength;
            isComplete = true;
            return DecodeEndOfContents(data, offset);
        }
        protected internal virtual void OnDecoded() {
        }
        /// <summary>
        /// Needs at least two bytes, or nothing is consumed. The high-tag-number form (low five
        /// bits all set) is rejected with 305. A length byte with bit 128 set is the long form: its
        /// low bits give the number of length bytes, at most four, and 0 means indefinite length.
        /// For example, 30 82 01 00 gives contentLength 256 and headerLength 4.
        /// </summary>
        public int DecodeHeader(byte[] data, int offset) {
            if (data.Length - offset < 2) {
                return offset;
            }
            currentTag = ReadByte(data, offset++);
            int length = 1;
            if ((currentTag & 31) == 31) {
                throw new ClientException(305, "Unsupported version.");
            }
            int lengthByte = ReadByte(data, offset++);
            length++;
            // When both bytes are zero apart from bit 32, as in 00 00, the element is treated as
            // end-of-contents. It is marked complete at once without setting isHeaderDone.
            isComplete = (currentTag & -33) == 0 && (lengthByte & -33) == 0;
            if (isComplete) {
                return offset;
            }
            if ((lengthByte & 128) > 0) {
                lengthByte = (byte)(lengthByte & -129);
                isIndefinite = lengthByte == 0;
                if (isIndefinite) {
                    isHeaderDone = true;
                    return offset;
                }
                if (lengthByte > 4) {
                    throw new ClientException(446, "Error decoding.");
                }
                contentLength = 0;
                // If the long-form length bytes are not all present, the offset goes back two
                // bytes to the tag, so a later call re-reads the whole header.
                if (offset + lengthByte > data.Length) {
                    return offset - 2;
                }
                for (int index = 0; index < lengthByte; index++) {
                    contentLength = contentLength << 8 | ReadByte(data, offset++);
                    length++;
                }
            } else {
                contentLength = lengthByte;
            }
            isHeaderDone = true;
            headerLength = length;
            return offset;
        }
        /// <summary>
        /// Masks to 0..255 so bytes above 127 do not come back negative.
        /// </summary>
        protected internal int ReadByte(byte[] data, int offset) {
            return data[offset] & 255;
        }
        public byte[] GetBytes() {
            BerEncoding encoding = ToBerEncoding();
            return encoding.k;
        }
        public BerEncoding ToBerEncoding() {
            BerWriter writer = new BerWriter();
            Encode(writer);
            return writer.Dy();
        }
        /// <summary>
        /// Bit 32, the constructed flag, is ignored on both sides, so tags 0x10 and 0x30 count as
        /// the same type.
        /// </summary>
        protected internal void CheckTag() {
            int found = currentTag & -33;
            if (found != (tag & -33)) {
                throw new ClientException(222, "ASN type mismatch. Expected: " + tag + " Found: " + currentTag);
            }
        }
        public void CaptureTag() {
            tag = currentTag;
        }
        /// <summary>
        /// Only an indefinite-length element consumes a trailing 00 00 pair. Any other pair raises
        /// 446, and fewer than two remaining bytes return the offset unchanged.
        /// </summary>
        public int DecodeEndOfContents(byte[] data, int offset) {
            if (isIndefinite) {
                if (offset + 1 >= data.Length) {
                    return offset;
                }
                if (ReadByte(data, offset) != 0 || ReadByte(data, offset + 1) != 0) {
                    throw new ClientException(446, "Error decoding.");
                }
                offset += 2;
            }
            isComplete = true;
            return offset;
        }
        public BerNode() {
        }
    }
    /// <summary>
    /// Skips the tag check and adopts the decoded tag once content is read, so elements with other
    /// tags are accepted.
    /// </summary>
    internal sealed class BerNullValue: BerNode {
        public BerNullValue() {
            isDefinite = false;
        }
        protected internal override void OnDecoded() {
            CaptureTag();
        }
    }
    internal class BerEmptyValue: BerNode {
        public BerEmptyValue() {
        }
    }
    internal class BerInteger: BerNode {
        internal int intValue;
        public BerInteger() {
            tag = 2;
        }
        public override void Encode(BerWriter writer) {
            writer.R(intValue, tag);
        }
        /// <summary>
        /// Sign-extends from the first byte: a set top bit starts the value at -1. For example, FF
        /// 7F gives -1 &lt;&lt; 8 | 0xFF = -1, then -1 &lt;&lt; 8 | 0x7F = -129, while 00 80 gives
        /// 128. More than four content bytes raise 446.
        /// </summary>
        protected internal override void OnDecoded() {
            if (contentLength > 4) {
                throw new ClientException(446, "Error decoding.");
            }
            intValue = (content[0] & 128) != 0 ? -1 : 0;
            for (int index = 0; index < contentLength; index++) {
                intValue = (intValue << 8) | content[index] & 255;
            }
        }
    }
    /// <summary>
    /// Unlike BerInteger, this keeps the content bytes as they are and never converts them to an
    /// int.
    /// </summary>
    internal class BerRawInteger: BerNode {
        public BerRawInteger() {
            tag = 2;
        }
        public override void Encode(BerWriter writer) {
            writer.h(content, tag);
        }
    }
    internal class BerObjectId: BerNode {
        internal string objectIdText;
        public BerObjectId() {
            tag = 6;
        }
        public override void Encode(BerWriter writer) {
            writer.X(objectIdText, tag);
        }
        protected internal override void OnDecoded() {
            objectIdText = FormatObjectId(DecodeSubidentifiers());
        }
        /// <summary>
        /// Slot 0 is reserved so the first subidentifier can be split into two arcs, its quotient
        /// and remainder by 40. Each subidentifier is base-128, with bit 128 marking continuation.
        /// For example, 2A 86 48 gives 42, then 6 * 128 + 72 = 840, formatted as 1.2.840. At most
        /// 254 subidentifiers fit, and zero-length content raises 446.
        /// </summary>
        private int[] DecodeSubidentifiers() {
            int count = 1;
            int[] values = new int[255];
            if (contentLength == 0) {
                throw new ClientException(446, "Error decoding.");
            }
            int position = 0;
            int remaining = contentLength;
            while (remaining > 0) {
                int value = 0;
                int current;
                do {
                    current = content[position++] & 255;
                    // Checked before the shift by seven, so a value that would no longer fit in 32
                    // bits is rejected with 446.
                    if ((value & 4261412864L) != 0L) {
                        throw new ClientException(446, "Error decoding: subidentifier too loong.");
                    }
                    value = (value << 7) + (current & -129);
                    remaining--;
                } while ((current & 128) != 0);
                if (count == 255) {
                    throw new ClientException(446, "Error decoding: MaxObjID value (" + 255 + ") has been reached.");
                }
                values[count++] = value;
            }
            int[] result = new int[count];
            ArrayUtil.T(values, 0, result, 0, count);
            int first = result[1];
            result[0] = first / 40;
            result[1] = first % 40;
            return result;
        }
        /// <summary>
        /// Each arc is masked to an unsigned 32-bit value before printing, so a stored -1 prints as
        /// 4294967295; arcs are joined with dots.
        /// </summary>
        private static string FormatObjectId(int[] ids) {
            StringBuilder builder = new StringBuilder();
            int count = ids.Length;
            for (int index = 0; index < count; index++) {
                builder.Append(4294967295L & ids[index]);
                if (index < count - 1) {
                    builder.Append('.');
                }
            }
            return builder.ToString();
        }
    }
    /// <summary>
    /// Skips the tag check and adopts the decoded tag after content is read, so an element with a
    /// different tag still fills timeText.
    /// </summary>
    internal sealed class BerUtcTime: BerNode {
        internal string timeText = "";
        public BerUtcTime() {
            tag = 23;
            SetDefiniteLength(false);
        }
        public override void Encode(BerWriter writer) {
            writer.h(TextCodec.ET(timeText), tag);
        }
        protected internal override void OnDecoded() {
            timeText = TextCodec.En(content);
            tag = currentTag;
        }
    }
    internal class BerOctetString: BerNode {
        public BerOctetString() {
            tag = 4;
        }
        public BerOctetString(byte[] value) {
            tag = 4;
            content = value;
        }
        public override void Encode(BerWriter writer) {
            writer.h(content, tag);
        }
    }
    /// <summary>
    /// Reuses the octet string encoding with tag 22.
    /// </summary>
    internal sealed class BerIa5String: BerOctetString {
        public BerIa5String() {
            tag = 22;
        }
    }
    internal sealed class BerUtf8String: BerNode {
        public BerUtf8String() {
            tag = 12;
        }
        public override void Encode(BerWriter writer) {
            writer.h(content, tag);
        }
    }
    internal class BerBitString: BerNode {
        public BerBitString() {
            tag = 3;
        }
        public BerBitString(byte[] value) {
            tag = 3;
            content = value;
        }
        public override void Encode(BerWriter writer) {
            writer.I(content, tag);
        }
    }
    /// <summary>
    /// Decodes a run of child elements made by CreateChild, resuming a half-decoded last child when
    /// more data arrives.
    /// </summary>
    internal abstract class BerConstructed: BerNode {
        /// <summary>
        /// Running total of the header plus content bytes of finished children, compared with
        /// contentLength to tell when a definite-length element is done.
        /// </summary>
        private int consumedLength = 0;
        internal ListFieldCollection children = new ListFieldCollection();
        public BerConstructed() {
            tag = 49;
        }
        public abstract override void Encode(BerWriter writer);
        public void AddChild(BerNode child) {
            children.Add((object) child);
        }
        public int GetChildCount() {
            return children.C();
        }
        public BerNode GetChild(int index) {
            return (BerNode) children.L(index);
        }
        /// <summary>
        /// Loops until the element completes. It reuses the last child if that child is incomplete,
        /// otherwise it appends a new one from CreateChild. If a child cannot finish with the bytes
        /// given, the offset is returned so the next call continues it. Each finished child adopts
        /// its decoded tag and is counted by SkipChildBytes.
        /// </summary>
        protected internal override int DecodeContent(byte[] data, int offset) {
            while (!isComplete) {
                int count = children.C();
                BerNode child;
                if (count > 0 && !GetChild(count - 1).isComplete) {
                    child = GetChild(count - 1);
                } else {
                    child = CreateChild();
                    children.Add((object) child);
                }
                child.SetDefiniteLength(false);
                offset = child.DecodeFrom(data, offset);
                if (!child.isComplete) {
                    return offset;
                }
                child.CaptureTag();
                offset = SkipChildBytes(child.headerLength + child.contentLength, data, offset);
            }
            return offset;
        }
        /// <summary>
        /// A definite length completes when consumedLength reaches contentLength; for example,
        /// children of 3 and 5 bytes finish a content length of 8. An indefinite length completes
        /// only when a 00 00 pair follows, and that pair is consumed.
        /// </summary>
        protected internal int SkipChildBytes(int length, byte[] data, int offset) {
            consumedLength += length;
            if (isIndefinite) {
                if (data.Length > offset + 1 && ReadByte(data, offset) == 0 && ReadByte(data, offset + 1) == 0) {
                    isComplete = true;
                    offset += 2;
                }
            } else if (consumedLength >= contentLength) {
                isComplete = true;
            }
            return offset;
        }
        protected internal abstract BerNode CreateChild();
    }
    /// <summary>
    /// Static fields initialize in declaration order, so newLine is set before newLineBytes uses
    /// it, and carriageReturn and lineFeed are set before crLf.
    /// </summary>
    internal class RuntimeInfo {
        public static byte[] emptyBytes = new byte[0];
        public static char[] emptyChars = new char[0];
        public static string carriageReturn = "" + '\r';
        public static string lineFeed = "" + '\n';
        public static string colon = "" + ':';
        public static string crLf = carriageReturn + lineFeed;
        public static byte[] crBytes = new byte[]{(byte) 13};
        public static byte[] lfBytes = new byte[]{(byte) 10};
        public static byte[] spaceBytes = new byte[]{(byte) 32};
        public static byte[] tabBytes = new byte[]{(byte) 9};
        public static byte[] crLfBytes = new byte[]{(byte) 13, (byte) 10};
        public static byte[] doubleCrLfBytes = new byte[]{(byte) 13, (byte) 10, (byte) 13, (byte) 10};
        public static string newLine = RuntimeInfo.GetNewLine();
        public static byte[] newLineBytes = TextCodec.ET(newLine);
        public static string runtimeVersionName = RuntimeInfo.GetRuntimeVersionName();
        public static string GetNewLine() {
            return Environment.NewLine;
        }
        public static string GetRuntimeVersionName() {
            // Prefixes "DN" to the runtime's major version; for example, major version 4 gives
            // "DN4".
            return "DN" + Environment.Version.Major;
        }
        public static int GetOsMajorVersion() {
            return Environment.OSVersion.Version.Major;
        }
        /// <summary>
        /// Calls ConfigurationSettings.GetConfig once when the type is first used; any exception it
        /// raises is ignored.
        /// </summary>
        static RuntimeInfo() {
            try {
                System.Configuration.ConfigurationSettings.GetConfig("");
            } catch (Exception) {
            }
        }
    }
    internal abstract class CloneableBase: RuntimeInfo, ICloneable {
        /// <summary>
        /// MemberwiseClone makes a shallow copy, so arrays and other reference fields are shared
        /// between the original and the clone.
        /// </summary>
        public virtual object Clone() {
            return MemberwiseClone();
        }
        /// <summary>
        /// Equality and hashing keep object's reference semantics.
        /// </summary>
        public override bool Equals(object other) {
            return base.Equals(other);
        }
        public override int GetHashCode() {
            return base.GetHashCode();
        }
        /// <summary>
        /// Returns null unless a subclass overrides it; CopyFrom likewise does nothing here.
        /// </summary>
        public virtual string GetTextValue() {
            return null;
        }
        public virtual void CopyFrom(CloneableBase other) {
        }
    }
}
