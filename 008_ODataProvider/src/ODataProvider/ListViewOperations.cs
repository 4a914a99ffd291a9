/*
 * Runs list-view operations against a SOAP views service. Each of five public entry points sets an
 * operation code, checks its own inputs and calls ExecuteOperation: code 1 runs AddView, 2
 * DeleteView, 3 GetView, 4 GetViewCollection and 5 UpdateView. ExecuteOperation restores the
 * session, checks the list name and sends the request built from the shared buffers. It then reads
 * response nodes under resultPath back into those same buffers, so after a call they hold the
 * server's values rather than the caller's. ResolveAttribute exposes rowLimit, storeViews and the
 * per-view lists, and an owner that is a ListViewSink receives per-view and string callbacks.
 */
using System;
namespace ODataProvider
{
    internal sealed class ListViewOperations : SharePointSoapClient
    {
        private bool isDefaultView;
        private int operation;
        private int rowLimit;
        private bool storeViews;
        private ByteBuffer listName = new ByteBuffer();
        private ByteBuffer viewName = new ByteBuffer();
        private ByteBuffer viewId = new ByteBuffer();
        private ByteBuffer viewUrl = new ByteBuffer();
        private ByteBuffer viewType = new ByteBuffer();
        private ByteBuffer viewFields = new ByteBuffer();
        private ByteBuffer query = new ByteBuffer();
        private ByteBuffer resultPath = new ByteBuffer();
        private ByteBuffer viewData = new ByteBuffer();
        private ByteBuffer calendarViewStyles = new ByteBuffer();
        private ByteBuffer rawEntry = new ByteBuffer();
        /// <summary>
        /// The five lists below are filled side by side, one entry per view, by GetViewCollection
        /// when storeViews is set; Reset does not touch them or storeViews.
        /// </summary>
        private StringList viewIds = new StringList();
        private StringList viewNames = new StringList();
        private StringList viewTypes = new StringList();
        private StringList viewUrls = new StringList();
        private StringList viewDefaults = new StringList();
        private ListViewSink sink = null;
        public ListViewOperations(object owner, object context) : base(owner, context)
        {
            // When the owner is not a ListViewSink, sink stays null and NotifyViewLoaded and
            // OnStringValue do nothing.
            bool notSink = !(owner is ListViewSink);
            if (!notSink)
            {
                sink = (ListViewSink)owner;
            }
            // Any DirectoryException raised during Reset is discarded so construction still
            // completes.
            try
            {
                Reset();
            }
            catch (DirectoryException)
            {
            }
        }
        /// <summary>
        /// The accessors below pair up on fields: GetResponseText and GetAttributeValue(string) use
        /// listName, SendMessage and SetQuery use query, GetSoapVersion and SetViewName use
        /// viewName, GetCurrentPath and SetViewId use viewId, GetCurrentNodeName and SetSoapAction
        /// use viewType, and GetParameterList and SetViewFields use viewFields.
        /// </summary>
        public string GetResponseText()
        {
            return listName.l();
        }
        public string SendMessage()
        {
            return query.l();
        }
        public string GetSoapVersion()
        {
            return viewName.l();
        }
        public string GetCurrentPath()
        {
            return viewId.l();
        }
        public string GetCurrentNodeName()
        {
            return viewType.l();
        }
        public string GetParameterList()
        {
            return viewFields.l();
        }
        public void GetAttributeValue(string value)
        {
            listName.O(value);
        }
        public void SetQuery(string value)
        {
            query.O(value);
        }
        public void SetViewName(string value)
        {
            viewName.O(value);
        }
        public void SetViewId(string value)
        {
            viewId.O(value);
        }
        public void SetSoapAction(string value)
        {
            viewType.O(value);
        }
        public void SetViewFields(string value)
        {
            viewFields.O(value);
        }
        public void SetViewUrl(string value)
        {
            viewUrl.O(value);
        }
        /// <summary>
        /// GetRequestText and SetFormBasedAuth read and write isDefaultView, which becomes
        /// makeViewDefault on add and the DefaultView attribute on update.
        /// </summary>
        public bool GetRequestText()
        {
            return isDefaultView;
        }
        public void SetFormBasedAuth(bool value)
        {
            isDefaultView = value;
        }
        /// <summary>
        /// Each Validate method throws a DirectoryException with its own code (901 to 906). The
        /// list check runs inside ExecuteOperation for every operation, and the others run in the
        /// entry points before it.
        /// </summary>
        private void ValidateListName()
        {
            bool specified = !(listName.b() == 0);
            if (!specified)
            {
                throw new DirectoryException(903, "List not specified.");
            }
        }
        private void ValidateViewName()
        {
            bool specified = !(viewName.b() == 0);
            if (!specified)
            {
                throw new DirectoryException(901, "ViewName not specified.");
            }
        }
        private void ValidateViewId()
        {
            bool specified = !(viewId.b() == 0);
            if (!specified)
            {
                throw new DirectoryException(902, "ViewId not specified.");
            }
        }
        private void ValidateViewFields()
        {
            bool specified = !(viewFields.b() == 0);
            if (!specified)
            {
                throw new DirectoryException(904, "ViewFields not specified.");
            }
        }
        private void ValidateViewType()
        {
            // Accepts only the three literal type names as matched by e(), so add and update fail
            // with 906 when viewType holds anything else.
            bool valid = viewType.e("Calendar") || viewType.e("Grid") || viewType.e("Html");
            if (!valid)
            {
                throw new DirectoryException(906, "Invalid ViewType. ViewType must be one of the values \"Calendar\", \"Grid\" or \"Html\".");
            }
        }
        /// <summary>
        /// Counts the items at resultPath plus path. Any exception yields 0, so a missing node
        /// makes the loops that use this count run zero times instead of failing.
        /// </summary>
        private int GetNodeCountAt(string path)
        {
            ByteBuffer fullPath = new ByteBuffer();
            int count = 0;
            try
            {
                fullPath.O(resultPath.l());
                fullPath.K(path);
                ((SoapClientMessage)this).SelectNode(fullPath.l());
                count = ((SoapClientMessage)this).GetItemCount();
            }
            catch (Exception)
            {
            }
            return count;
        }
        /// <summary>
        /// Unlike GetNodeCountAt, this has no catch, so a failed selection propagates to the
        /// caller. The setters overwrite the request fields with the view's attributes from the
        /// response.
        /// </summary>
        private void LoadViewProperties(string path)
        {
            ByteBuffer fullPath = new ByteBuffer();
            fullPath.O(resultPath.l());
            fullPath.K(path);
            ((SoapClientMessage)this).SelectNode(fullPath.l());
            SetViewId(base.GetAttributeValue("Name"));
            SetViewName(base.GetAttributeValue("DisplayName"));
            SetSoapAction(base.GetAttributeValue("Type"));
            SetViewUrl(base.GetAttributeValue("Url"));
            // DefaultView is read through GetBooleanResult on the node selected above, so this
            // must stay after SelectNode.
            SetFormBasedAuth(GetBooleanResult("DefaultView"));
        }
        /// <summary>
        /// Mode 1 stores GetCurrentPath, mode 0 stores GetResultValue, and mode 2 wraps a non-empty
        /// result in a CalendarViewStyles element. Any other mode, or an exception, leaves target
        /// as it was after its first step.
        /// </summary>
        private void ReadNodeContent(string path, int mode, ByteBuffer target)
        {
            ByteBuffer fullPath = new ByteBuffer();
            ByteBuffer content = new ByteBuffer();
            try
            {
                target.X();
                fullPath.O(resultPath.l());
                fullPath.K(path);
                ((SoapClientMessage)this).SelectNode(fullPath.l());
                bool otherMode = !(mode == 1);
                if (!otherMode)
                {
                    target.O(base.GetCurrentPath());
                }
                else
                {
                    otherMode = !(mode == 0);
                    if (!otherMode)
                    {
                        target.O(base.GetResultValue());
                    }
                    else
                    {
                        otherMode = !(mode == 2);
                        if (!otherMode)
                        {
                            content.O(base.GetResultValue());
                            // An empty styles value leaves target without the wrapper element.
                            otherMode = content.b() <= 0;
                            if (!otherMode)
                            {
                                target.O("<CalendarViewStyles>");
                                target.Ky(content.l());
                                target.K("</CalendarViewStyles>");
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Reads a node through mode 0 and falls back to defaultValue when nothing came back. For
        /// example, a response without RowLimit gives 100 for both get and update.
        /// </summary>
        private int ReadIntValue(string path, int defaultValue)
        {
            ByteBuffer content = new ByteBuffer();
            ReadNodeContent(path, 0, content);
            int result;
            bool hasValue = !(content.b() == 0);
            if (!hasValue)
            {
                result = defaultValue;
            }
            else
            {
                result = content.F();
            }
            return result;
        }
        /// <summary>
        /// Rebuilds viewFields as a comma-joined list of the Name attributes of the response's
        /// field nodes. For example, fields Title and ID produce "Title,ID", which is the same form
        /// BuildViewFieldsXml later splits.
        /// </summary>
        private void LoadViewFields()
        {
            ByteBuffer fieldPath = new ByteBuffer();
            int fieldCount = GetNodeCountAt("/View/ViewFields");
            viewFields.X();
            int index = 0;
            while (index < fieldCount)
            {
                fieldPath.O(resultPath.l());
                fieldPath.K("/View/ViewFields/[");
                // Child nodes are addressed from 1, so index 0 selects "[1]".
                fieldPath.P(index + 1);
                fieldPath.K("]");
                ((SoapClientMessage)this).SelectNode(fieldPath.l());
                string fieldName = base.GetAttributeValue("Name");
                // A comma is added before every name except the first, while viewFields is still
                // empty.
                bool isFirst = viewFields.b() <= 0;
                if (!isFirst)
                {
                    viewFields.K(",");
                }
                viewFields.K(fieldName);
                index++;
            }
        }
        /// <summary>
        /// Turns the comma-separated viewFields into FieldRef elements. For example, "Title,ID"
        /// becomes &lt;ViewFields&gt;&lt;FieldRef Name="Title" /&gt;&lt;FieldRef Name="ID"
        /// /&gt;&lt;/ViewFields&gt;.
        /// </summary>
        private void BuildViewFieldsXml(ByteBuffer target)
        {
            StringTokenizer tokenizer = new StringTokenizer();
            target.O("<ViewFields>");
            tokenizer.q(viewFields.l(), ",");
            while (tokenizer.yp())
            {
                target.K("<FieldRef Name=\"");
                target.K(tokenizer.yz());
                target.K("\" />");
            }
            target.K("</ViewFields>");
        }
        /// <summary>
        /// For example, rowLimit 100 gives &lt;RowLimit Paged='TRUE'&gt;100&lt;/RowLimit&gt;.
        /// </summary>
        private void BuildRowLimitXml(ByteBuffer target)
        {
            target.O("<RowLimit Paged='TRUE'>");
            target.P(rowLimit);
            target.K("</RowLimit>");
        }
        /// <summary>
        /// Writes name='value' with a leading space, and omits the attribute entirely when r
        /// reports a non-positive result for value.
        /// </summary>
        private void AppendAttribute(string name, string value, ByteBuffer target)
        {
            bool isEmpty = ((MimeContext)this).r(value) <= 0;
            if (!isEmpty)
            {
                target.K(" ");
                target.K(name);
                target.K("='");
                target.K(value);
                target.K("'");
            }
        }
        /// <summary>
        /// Used only by UpdateView. It sends a View parameter whose attributes come from viewId,
        /// isDefaultView, viewType, viewName and viewUrl, with no inner content.
        /// </summary>
        private void BuildViewElement()
        {
            ByteBuffer attributes = new ByteBuffer();
            AppendAttribute("Name", viewId.l(), attributes);
            AppendAttribute("DefaultView", isDefaultView ? "TRUE" : "FALSE", attributes);
            AppendAttribute("Type", viewType.l(), attributes);
            AppendAttribute("DisplayName", viewName.l(), attributes);
            AppendAttribute("Url", viewUrl.l(), attributes);
            AddNamedParameter("View", attributes.l(), "");
        }
        /// <summary>
        /// Operation 0, the value after Reset, matches no case, so only the session restore and
        /// list check run.
        /// </summary>
        private void ExecuteOperation()
        {
            ByteBuffer buffer = new ByteBuffer();
            ByteBuffer itemPath = new ByteBuffer();
            int viewCount = 0;
            // Session restore and the list check come before any parameter is added, so a missing
            // list name fails before a request is built.
            RestoreSession();
            ValidateListName();
            int index;
            string id, name, type, url;
            bool isDefault;
            int currentOperation = operation;
            switch (currentOperation)
            {
                case 1:
                    // AddView sends viewName, while delete, get and update send viewId under the
                    // same viewName parameter.
                    BuildSoapResultPath("AddView", resultPath);
                    AddEscapedParameter("listName", listName.l());
                    AddEscapedParameter("viewName", viewName.l());
                    // The shared buffer holds the viewFields XML until AddParameter2 takes it, and
                    // is then reused for the row limit.
                    BuildViewFieldsXml(buffer);
                    AddParameter2("viewFields", buffer.l());
                    AddParameter2("query", query.l());
                    BuildRowLimitXml(buffer);
                    AddParameter2("rowLimit", buffer.l());
                    AddEscapedParameter("type", viewType.l());
                    AddEscapedParameter("makeViewDefault", isDefaultView ? "true" : "false");
                    ExecuteMethod(ViewsService.l());
                    // Reading the response overwrites the caller's id, name, type, URL, default
                    // flag, query and field list with the created view's values.
                    LoadViewProperties("/View");
                    ReadNodeContent("/View/Query", 1, query);
                    LoadViewFields();
                    break;
                case 2:
                    BuildSoapResultPath("DeleteView", resultPath);
                    AddEscapedParameter("listName", listName.l());
                    AddEscapedParameter("viewName", viewId.l());
                    ExecuteMethod(ViewsService.l());
                    break;
                case 3:
                    BuildSoapResultPath("GetView", resultPath);
                    AddEscapedParameter("listName", listName.l());
                    AddEscapedParameter("viewName", viewId.l());
                    ExecuteMethod(ViewsService.l());
                    LoadViewProperties("/View");
                    // rawEntry takes the current path value of the selected View node, which
                    // ResolveAttribute exposes as RawEntry.
                    rawEntry.O(base.GetCurrentPath());
                    ReadNodeContent("/View/Query", 1, query);
                    ReadNodeContent("/View/ViewData", 1, viewData);
                    // Mode 2 is needed here so the styles arrive wrapped in their own element.
                    ReadNodeContent("/View/CalendarViewStyles", 2, calendarViewStyles);
                    LoadViewFields();
                    rowLimit = ReadIntValue("/View/RowLimit", 100);
                    break;
                case 4:
                    // When storeViews is set, b() runs on all five lists before the request, and
                    // each view is later added to them with d().
                    bool skipStore = !storeViews;
                    if (!skipStore)
                    {
                        viewIds.b();
                        viewNames.b();
                        viewTypes.b();
                        viewUrls.b();
                        viewDefaults.b();
                    }
                    BuildSoapResultPath("GetViewCollection", resultPath);
                    AddEscapedParameter("listName", listName.l());
                    ExecuteMethod(ViewsService.l());
                    // Views are counted under resultPath/Views and visited by 1-based position.
                    // For example, a count of 3 selects [1], [2] and [3].
                    viewCount = GetNodeCountAt("/Views");
                    index = 0;
                    while (index < viewCount)
                    {
                        itemPath.O(resultPath.l());
                        itemPath.K("/Views/[");
                        itemPath.P(index + 1);
                        itemPath.K("]");
                        ((SoapClientMessage)this).SelectNode(itemPath.l());
                        // rawEntry is rewritten for each view, so after the loop it holds the last
                        // view's entry.
                        rawEntry.O(base.GetCurrentPath());
                        id = base.GetAttributeValue("Name");
                        name = base.GetAttributeValue("DisplayName");
                        type = base.GetAttributeValue("Type");
                        url = base.GetAttributeValue("Url");
                        isDefault = GetBooleanResult("DefaultView");
                        skipStore = !storeViews;
                        if (!skipStore)
                        {
                            viewIds.d(id);
                            viewNames.d(name);
                            viewTypes.d(type);
                            viewUrls.d(url);
                            // The default flag is stored as the text "True" or "False", which is
                            // what ViewIsDefault returns.
                            viewDefaults.d(isDefault ? "True" : "False");
                        }
                        // The sink receives the attributes re-read from the same selected node,
                        // whether or not storeViews is set.
                        NotifyViewLoaded(base.GetAttributeValue("Name"), base.GetAttributeValue("DisplayName"), base.GetAttributeValue("Type"), base.GetAttributeValue("Url"), GetBooleanResult("DefaultView"));
                        index++;
                    }
                    break;
                case 5:
                    // UpdateView sends the view element, query, fields and row limit. The response
                    // then refreshes the same fields as GetView, apart from raw entry, view data
                    // and calendar styles.
                    BuildSoapResultPath("UpdateView", resultPath);
                    AddEscapedParameter("listName", listName.l());
                    AddEscapedParameter("viewName", viewId.l());
                    BuildViewElement();
                    AddParameter2("query", query.l());
                    BuildViewFieldsXml(buffer);
                    AddParameter2("viewFields", buffer.l());
                    BuildRowLimitXml(buffer);
                    AddParameter2("rowLimit", buffer.l());
                    ExecuteMethod(ViewsService.l());
                    LoadViewProperties("/View");
                    ReadNodeContent("/View/Query", 1, query);
                    LoadViewFields();
                    rowLimit = ReadIntValue("/View/RowLimit", 100);
                    break;
            }
        }
        /// <summary>
        /// Recreates any null buffer first so the calls that follow cannot hit null, then runs
        /// base.Reset. After that it calls X on every buffer and restores the defaults: not default
        /// view, operation 0 and rowLimit 100.
        /// </summary>
        public override void Reset()
        {
            bool exists = !(listName == null);
            if (!exists)
            {
                listName = new ByteBuffer();
            }
            exists = !(viewName == null);
            if (!exists)
            {
                viewName = new ByteBuffer();
            }
            exists = !(viewId == null);
            if (!exists)
            {
                viewId = new ByteBuffer();
            }
            exists = !(viewUrl == null);
            if (!exists)
            {
                viewUrl = new ByteBuffer();
            }
            exists = !(viewType == null);
            if (!exists)
            {
                viewType = new ByteBuffer();
            }
            exists = !(rawEntry == null);
            if (!exists)
            {
                rawEntry = new ByteBuffer();
            }
            exists = !(viewFields == null);
            if (!exists)
            {
                viewFields = new ByteBuffer();
            }
            exists = !(query == null);
            if (!exists)
            {
                query = new ByteBuffer();
            }
            exists = !(resultPath == null);
            if (!exists)
            {
                resultPath = new ByteBuffer();
            }
            exists = !(viewData == null);
            if (!exists)
            {
                viewData = new ByteBuffer();
            }
            exists = !(calendarViewStyles == null);
            if (!exists)
            {
                calendarViewStyles = new ByteBuffer();
            }
            base.Reset();
            listName.X();
            viewName.X();
            viewId.X();
            viewUrl.X();
            viewType.X();
            viewFields.X();
            query.X();
            rawEntry.X();
            resultPath.X();
            viewData.X();
            calendarViewStyles.X();
            isDefaultView = false;
            operation = 0;
            rowLimit = 100;
        }
        /// <summary>
        /// Adds a view. It needs a view name, a field list and one of the three view types, and the
        /// list name is checked later inside ExecuteOperation.
        /// </summary>
        public void LoadRequestDocument()
        {
            operation = 1;
            ValidateViewName();
            ValidateViewFields();
            ValidateViewType();
            ExecuteOperation();
        }
        /// <summary>
        /// Deletes the view identified by viewId.
        /// </summary>
        public void ReadResponse()
        {
            operation = 2;
            ValidateViewId();
            ExecuteOperation();
        }
        /// <summary>
        /// Fetches one view by viewId and loads all its details into the fields.
        /// </summary>
        public void GetFaultCode()
        {
            operation = 3;
            ValidateViewId();
            ExecuteOperation();
        }
        /// <summary>
        /// Lists every view of the list, with no check beyond the list name.
        /// </summary>
        public void GetFaultString()
        {
            operation = 4;
            ExecuteOperation();
        }
        /// <summary>
        /// Updates the view identified by viewId and needs a valid view type.
        /// </summary>
        public void GetFaultDetailCode()
        {
            operation = 5;
            ValidateViewId();
            ValidateViewType();
            ExecuteOperation();
        }
        public void NotifyViewLoaded(string id, string name, string type, string url, bool isDefault)
        {
            bool noSink = sink == null;
            if (!noSink)
            {
                sink.xR(id, name, type, url, isDefault);
            }
        }
        /// <summary>
        /// Passes the code and text to the sink when there is one, and otherwise ignores them.
        /// </summary>
        public override void OnStringValue(int code, string text)
        {
            bool noSink = sink == null;
            if (!noSink)
            {
                sink.IJ(code, text);
            }
        }
        /// <summary>
        /// Maps attribute names onto this class's state, with m() picking the branch that returns a
        /// value. RowLimit and StoreViews also accept a value through c() and s() and return an
        /// empty string. The other names are only answered when m() holds, and otherwise fall
        /// through to the base class.
        /// </summary>
        protected internal override string ResolveAttribute(IParameterSource parameter)
        {
            int index;
            if (parameter.r("RowLimit"))
            {
                if (parameter.m())
                {
                    return rowLimit.ToString();
                }
                rowLimit = parameter.c();
                return "";
            }
            if (parameter.r("CalendarViewData") && parameter.m())
            {
                return viewData.l();
            }
            if (parameter.r("CalendarViewStyles") && parameter.m())
            {
                return calendarViewStyles.l();
            }
            if (parameter.r("StoreViews"))
            {
                if (parameter.m())
                {
                    return storeViews.ToString();
                }
                storeViews = parameter.s();
                return "";
            }
            if (parameter.r("ViewCount") && parameter.m())
            {
                // ViewCount comes from viewIds alone, so it reflects only collections fetched with
                // storeViews set.
                return viewIds.G().ToString();
            }
            if (parameter.r("ViewId") && parameter.m())
            {
                // Indexes larger than the list's G() value return an empty string instead of
                // reaching K.
                index = parameter.l();
                if (index > viewIds.G())
                {
                    return "";
                }
                return viewIds.K(index);
            }
            if (parameter.r("ViewName") && parameter.m())
            {
                index = parameter.l();
                if (index > viewNames.G())
                {
                    return "";
                }
                return viewNames.K(index);
            }
            if (parameter.r("ViewType") && parameter.m())
            {
                index = parameter.l();
                if (index > viewTypes.G())
                {
                    return "";
                }
                return viewTypes.K(index);
            }
            if (parameter.r("ViewURL") && parameter.m())
            {
                index = parameter.l();
                if (index > viewUrls.G())
                {
                    return "";
                }
                return viewUrls.K(index);
            }
            if (parameter.r("ViewIsDefault") && parameter.m())
            {
                index = parameter.l();
                if (index > viewDefaults.G())
                {
                    return "";
                }
                return viewDefaults.K(index);
            }
            if (parameter.r("RawEntry") && parameter.m())
            {
                return rawEntry.l();
            }
            // Names not handled here are resolved by the base class.
            return base.ResolveAttribute(parameter);
        }
    }
}
