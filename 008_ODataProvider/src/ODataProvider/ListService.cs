/*
 * Wraps list and web SOAP methods such as AddList, DeleteList, GetList, GetListCollection,
 * GetWebCollection, GetListTemplates and UpdateList. Each public operation calls RestoreSession,
 * names the method with BuildSoapResultPath, adds parameters and runs ExecuteMethod against
 * ListsService or WebsService. Where it reads the reply, it walks it by building node paths from
 * the result path and selecting them. Rows found in replies go to the owner when it implements
 * IJsonBulkWriter, and some results are kept in fields that ResolveAttribute exposes by name,
 * along with settings it accepts. The GetList handler fills the fields collection, which the
 * UpdateList field builder later writes back as New, Update and Delete blocks.
 */
using System;

namespace ODataProvider {
    /// <summary>
    /// Keeps the state of the last GetList and GetListCollection replies between calls, so call
    /// order matters: the GetList handler must run before the field-update call or the ListFields
    /// attributes have any fields to work with.
    /// </summary>
    internal sealed class ListService: SharePointSoapClient {
        public ListService(object owner, object context): base(owner, context) {
            // Only an owner that implements IJsonBulkWriter becomes the callback; otherwise
            // callback stays null and every Forward method and OnStringValue does nothing.
            bool notCallback = !(owner is IJsonBulkWriter);
            if (!notCallback) {
                this.callback = (IJsonBulkWriter)owner;
            }
            // A DirectoryException from the reset is swallowed so construction still completes;
            // any other exception type propagates to the caller.
            try {
                this.ResetList();
            } catch(DirectoryException) {
            }
        }
        /// <summary>
        /// Returns 0 on every path, and the constructor ignores it. Both store flags are turned off
        /// here, so a caller must set StoreListsList again after a reset to keep list details.
        /// </summary>
        private int ResetList() {
            this.Reset();
            // IncludeHidden goes back to false, so the list-collection handler filters hidden
            // lists again until it is set.
            this.includeHidden = false;
            this.itemCount = 0;
            this.regionalLanguage = 0;
            this.regionalLocale = 0;
            this.regionalCalendarType = 0;
            this.regionalTimeZone = 0;
            this.regionalSortOrder = 0;
            this.rawEntry.O("");
            this.fields.Clear();
            this.storeListsList = false;
            this.listIds.b();
            this.listTypes.b();
            this.listBaseTypes.b();
            this.listTitles.b();
            this.listDescriptions.b();
            this.listCreated.b();
            this.listModified.b();
            this.listItemCounts.b();
            this.listViewUrls.b();
            this.storeLibraryList = false;
            this.libraryTitles.b();
            this.libraryDescriptions.b();
            this.libraryCreated.b();
            this.libraryModified.b();
            this.libraryItemCounts.b();
            return 0;
        }
        /// <summary>
        /// Sends AddList with the list name, description and template number; templateId is turned
        /// into text through templateText before being added as the templateID parameter. The reply
        /// content is not read and nothing is forwarded.
        /// </summary>
        public void CreateList(string listName, string description, int templateId)
        {
            ByteBuffer resultPath = new ByteBuffer();
            ByteBuffer templateText = new ByteBuffer();
            this.RestoreSession();
            templateText.P(templateId);
            this.BuildSoapResultPath("AddList", resultPath);
            this.AddEscapedParameter("listName", listName);
            this.AddEscapedParameter("description", description);
            this.AddEscapedParameter("templateID", templateText.l());
            this.ExecuteMethod(this.ListsService.l());
        }
        /// <summary>
        /// Sends DeleteList for listName and does not read the reply content.
        /// </summary>
        public void SetSoapAction(string listName) {
            ByteBuffer resultPath = new ByteBuffer();
            this.RestoreSession();
            this.BuildSoapResultPath("DeleteList", resultPath);
            this.AddEscapedParameter("listName", listName);
            this.ExecuteMethod(this.ListsService.l());
        }
        /// <summary>
        /// Sends GetList for listName, then reads the item count, every field definition and any
        /// regional settings from the reply into this object's state, forwarding each field to the
        /// callback.
        /// </summary>
        public void SetMethodName(string listName)
        {
            ByteBuffer resultPath = new ByteBuffer();
            ByteBuffer path = new ByteBuffer();
            // Counters and regional values are zeroed before the call, so if ExecuteMethod throws
            // or a setting node is absent the attributes report 0 rather than a previous list's
            // value.
            this.itemCount = 0;
            this.regionalLanguage = 0;
            this.regionalLocale = 0;
            this.regionalCalendarType = 0;
            this.regionalTimeZone = 0;
            this.regionalSortOrder = 0;
            this.RestoreSession();
            this.BuildSoapResultPath("GetList", resultPath);
            this.AddEscapedParameter("listName", listName);
            this.ExecuteMethod(this.ListsService.l());
            path.O(resultPath.l());
            path.K("/List");
            ((SoapClientMessage)this).SelectNode(path.l());
            // ItemCount is read while /List is selected, so it comes from the List node itself.
            this.itemCount = this.GetIntResult("ItemCount");
            path.K("/Fields");
            ((SoapClientMessage)this).SelectNode(path.l());
            // Fields are cleared before filling, so the collection reflects only the latest
            // GetList reply.
            this.fields.Clear();
            int count = ((SoapClientMessage)this).GetItemCount();
            // Children are addressed one-based: with three fields the selectors end in [1], [2]
            // and [3].
            for(int index = 0; index < count; index = index+1) {
                QueryOptions field = new QueryOptions();
                path.O(resultPath.l());
                path.K("/List/Fields/[");
                path.P(index + 1);
                path.K("]");
                ((SoapClientMessage)this).SelectNode(path.l());
                // Each setter receives the reply value named in its call: Title holds Type, Label
                // holds Name, Key holds DisplayName, IsVisible holds Required, IsLocked holds
                // ReadOnly, IsReadOnly holds Hidden and IsActive holds PrimaryKey. BuildFieldsXml
                // and ForwardListField read them back with the same mapping.
                field.SetName(this.GetResultString("ColName"));
                field.SetTitle(this.GetResultString("Type"));
                field.SetLabel(this.GetResultString("Name"));
                field.SetKey(this.GetResultString("DisplayName"));
                field.SetIsVisible(this.GetBooleanResult("Required"));
                field.SetAllowEdits(this.GetBooleanResult("FromBaseType"));
                field.SetIsLocked(this.GetBooleanResult("ReadOnly"));
                field.SetIsReadOnly(this.GetBooleanResult("Hidden"));
                field.SetIsActive(this.GetBooleanResult("PrimaryKey"));
                field.SetSortOrder(this.GetIntResult("MaxLength"));
                field.SetDescription(this.GetResultString("Filterable"));
                // PageSize 2 marks a field that came from this reply; BuildFieldsXml emits such a
                // field only in the block paired with update, while 0 goes with new and 1 with
                // delete.
                field.SetPageSize(2);
                // Email keeps the value of base.GetCurrentPath() for this field node;
                // BuildFieldsXml writes it out when the field is not dirty, and
                // GetCustomizationProperty parses it as XML under /Field/Customization.
                field.SetEmail(base.GetCurrentPath());
                // The Default child is optional and Owner is set only when it exists. Path now
                // carries the /Default suffix, which is why each iteration starts path again from
                // resultPath.
                path.K("/Default");
                if (((SoapClientMessage)this).HasNode(path.l())) {
                    ((SoapClientMessage)this).SelectNode(path.l());
                    field.SetOwner(((SoapClientMessage)this).GetCurrentNodeName());
                }
                this.fields.Add(field);
                // Arguments reach the callback as type=Title, name=Label, displayName=Key,
                // required=IsVisible and columnName=Name.
                this.ForwardListField(field.Title(), field.Label(), field.Key(), field.IsVisible(), field.Name());
            }
            // resultPath itself gains the RegionalSettings suffix here, so every path built from
            // it after this point starts under /List/RegionalSettings.
            resultPath.K("/List/RegionalSettings");
            if (((SoapClientMessage)this).HasNode(resultPath.l())) {
                // Each setting is looked up on its own; a missing child leaves its value at the 0
                // set at the start.
                path.O(resultPath.l());
                path.K("/Language");
                if (((SoapClientMessage)this).HasNode(path.l())) {
                    ((SoapClientMessage)this).SelectNode(path.l());
                    // The Language value goes through m on MimeContext to become the stored int;
                    // the other four settings follow the same pattern.
                    this.regionalLanguage = ((MimeContext)this).m(this.GetResultValue());
                }
                path.O(resultPath.l());
                path.K("/Locale");
                if (((SoapClientMessage)this).HasNode(path.l())) {
                    ((SoapClientMessage)this).SelectNode(path.l());
                    this.regionalLocale = ((MimeContext)this).m(this.GetResultValue());
                }
                path.O(resultPath.l());
                path.K("/CalendarType");
                if (((SoapClientMessage)this).HasNode(path.l())) {
                    ((SoapClientMessage)this).SelectNode(path.l());
                    this.regionalCalendarType = ((MimeContext)this).m(this.GetResultValue());
                }
                path.O(resultPath.l());
                path.K("/TimeZone");
                if (((SoapClientMessage)this).HasNode(path.l())) {
                    ((SoapClientMessage)this).SelectNode(path.l());
                    this.regionalTimeZone = ((MimeContext)this).m(this.GetResultValue());
                }
                path.O(resultPath.l());
                path.K("/SortOrder");
                if (((SoapClientMessage)this).HasNode(path.l())) {
                    ((SoapClientMessage)this).SelectNode(path.l());
                    this.regionalSortOrder = ((MimeContext)this).m(this.GetResultValue());
                }
            }
            this.qq();
        }
        /// <summary>
        /// Sends GetListCollection and walks every returned list, forwarding the ones that pass the
        /// hidden filter and, when StoreListsList is on, keeping their details for the Lists
        /// attributes.
        /// </summary>
        public void SendMessage() {
            ByteBuffer resultPath = new ByteBuffer();
            ByteBuffer path = new ByteBuffer();
            ByteBuffer hidden = new ByteBuffer();
            this.RestoreSession();
            this.BuildSoapResultPath("GetListCollection", resultPath);
            this.ExecuteMethod(this.ListsService.l());
            path.O(resultPath.l());
            path.K("/Lists");
            ((SoapClientMessage)this).SelectNode(path.l());
            int count = ((SoapClientMessage)this).GetItemCount();
            // The nine stored lists get b() only when storing is on, so with it off whatever they
            // held from an earlier run is left untouched.
            if(this.storeListsList) {
                this.listIds.b();
                this.listTypes.b();
                this.listBaseTypes.b();
                this.listTitles.b();
                this.listDescriptions.b();
                this.listCreated.b();
                this.listModified.b();
                this.listItemCounts.b();
                this.listViewUrls.b();
            }
            for(int index = 0; index < count; index = index+1) {
                path.O(resultPath.l());
                path.K("/Lists/[");
                path.P(index + 1);
                path.K("]");
                ((SoapClientMessage)this).SelectNode(path.l());
                hidden.O(this.GetResultString("Hidden"));
                // A list is kept when IncludeHidden is on; otherwise its Hidden text must satisfy
                // the e check against "false".
                if(this.includeHidden || hidden.e("false")) {
                    string id = this.GetResultString("ID");
                    int serverTemplate = this.GetIntResult("ServerTemplate");
                    int baseType = this.GetIntResult("BaseType");
                    string title = this.GetResultString("Title");
                    string description = this.GetResultString("Description");
                    string created = this.GetResultString("Created");
                    string modified = this.GetResultString("Modified");
                    int listItemCount = this.GetIntResult("ItemCount");
                    string defaultViewUrl = this.GetResultString("DefaultViewUrl");
                    // rawEntry takes the entry's current path before ForwardList, so a callback
                    // that asks for RawEntry through ResolveAttribute during the call gets this
                    // list's node.
                    this.rawEntry.O(base.GetCurrentPath());
                    this.ForwardList(id, serverTemplate, baseType, title, description, created, modified, listItemCount, defaultViewUrl);
                    this.rawEntry.X();
                    // The nine lists are updated together for each kept entry, which keeps one
                    // index pointing at the same list in all of them; ListsCount reads only
                    // listIds.
                    if(this.storeListsList) {
                        this.listIds.d(id);
                        this.listTypes.e(serverTemplate);
                        this.listBaseTypes.e(baseType);
                        this.listTitles.d(title);
                        this.listDescriptions.d(description);
                        this.listCreated.d(created);
                        this.listModified.d(modified);
                        this.listItemCounts.e(listItemCount);
                        this.listViewUrls.d(defaultViewUrl);
                    }
                }
            }
            this.qq();
        }
        /// <summary>
        /// Sends GetWebCollection to the Webs service and forwards each web's Title and Url in that
        /// order; nothing is stored.
        /// </summary>
        public void GetSoapVersion() {
            ByteBuffer resultPath = new ByteBuffer();
            ByteBuffer path = new ByteBuffer();
            this.RestoreSession();
            this.BuildSoapResultPath("GetWebCollection", resultPath);
            this.ExecuteMethod(this.WebsService.l());
            path.O(resultPath.l());
            path.K("/Webs");
            ((SoapClientMessage)this).SelectNode(path.l());
            int count = ((SoapClientMessage)this).GetItemCount();
            for(int index = 0; index < count; index = index+1) {
                path.O(resultPath.l());
                path.K("/Webs/[");
                path.P(index + 1);
                path.K("]");
                ((SoapClientMessage)this).SelectNode(path.l());
                this.ForwardWeb(this.GetResultString("Title"), this.GetResultString("Url"));
            }
            this.qq();
        }
        /// <summary>
        /// Sends GetListTemplates to the Webs service and forwards each template's Name,
        /// DisplayName, Type and Description in that order; nothing is stored.
        /// </summary>
        public void GetCurrentPath() {
            ByteBuffer resultPath = new ByteBuffer();
            ByteBuffer path = new ByteBuffer();
            this.RestoreSession();
            this.BuildSoapResultPath("GetListTemplates", resultPath);
            this.ExecuteMethod(this.WebsService.l());
            path.O(resultPath.l());
            path.K("/ListTemplates");
            ((SoapClientMessage)this).SelectNode(path.l());
            int count = ((SoapClientMessage)this).GetItemCount();
            for(int index = 0; index < count; index = index+1) {
                path.O(resultPath.l());
                path.K("/ListTemplates/[");
                path.P(index + 1);
                path.K("]");
                ((SoapClientMessage)this).SelectNode(path.l());
                this.ForwardListTemplate(this.GetResultString("Name"), this.GetResultString("DisplayName"), this.GetResultString("Type"), this.GetResultString("Description"));
            }
            this.qq();
        }
        /// <summary>
        /// Sends UpdateList for listName with the three field blocks built from the current fields
        /// collection, so GetList and any field edits must come first. listProperties and
        /// listVersion are sent as empty values.
        /// </summary>
        public void SetMethodNamespace(string listName) {
            ByteBuffer resultPath = new ByteBuffer();
            ByteBuffer fieldsXml = new ByteBuffer();
            this.RestoreSession();
            this.BuildSoapResultPath("UpdateList", resultPath);
            this.AddEscapedParameter("listName", listName);
            this.AddEscapedParameter("listProperties", "");
            // A dirty Lookup field throws DirectoryException 909 inside this build, before
            // anything is sent.
            this.BuildFieldsXml("New", fieldsXml);
            // The field blocks use AddParameter2 while plain values use AddEscapedParameter; keep
            // that split when adding parameters.
            this.AddParameter2("newFields", fieldsXml.l());
            fieldsXml.X();
            this.BuildFieldsXml("Update", fieldsXml);
            this.AddParameter2("updateFields", fieldsXml.l());
            fieldsXml.X();
            this.BuildFieldsXml("Delete", fieldsXml);
            this.AddParameter2("deleteFields", fieldsXml.l());
            this.AddEscapedParameter("listVersion", "");
            this.ExecuteMethod(this.ListsService.l());
            this.AddParameter("UpdateList", "NewFields");
            this.AddParameter("UpdateList", "UpdateFields");
            this.AddParameter("UpdateList", "DeleteFields");
            this.qq();
        }
        /// <summary>
        /// Sends UpdateList that changes one list property and leaves all three field blocks empty.
        /// propertyName is written straight into the element as an attribute name, while
        /// propertyValue goes through KT; with propertyName Title the listProperties value takes
        /// the form &lt;List Title="..." /&gt;.
        /// </summary>
        public void UpdateListProperties(string listName, string propertyName, string propertyValue) {
            ByteBuffer resultPath = new ByteBuffer();
            ByteBuffer properties = new ByteBuffer();
            this.RestoreSession();
            this.BuildSoapResultPath("UpdateList", resultPath);
            this.AddEscapedParameter("listName", listName);
            properties.K("<List ");
            properties.K(propertyName);
            properties.K("=\"");
            properties.KT(propertyValue);
            properties.K("\" />");
            this.AddParameter2("listProperties", properties.l());
            this.AddEscapedParameter("newFields", "");
            this.AddEscapedParameter("updateFields", "");
            this.AddEscapedParameter("deleteFields", "");
            this.AddEscapedParameter("listVersion", "");
            this.ExecuteMethod(this.ListsService.l());
        }
        /// <summary>
        /// Writes one Fields element holding a Method per field selected for the action. The Method
        /// ID is the field's one-based position in the whole fields collection, so the third field
        /// gets ID 3 even when earlier ones were skipped.
        /// </summary>
        private void BuildFieldsXml(string action, ByteBuffer output) {
            output.O("<Fields>");
            for(int index = 0; index < this.fields.a(); index = index+1) {
                QueryOptions field = (QueryOptions)this.fields.O(index);
                // The three checks pair each action with one PageSize: 0 for "new", 2 for
                // "update", 1 for "delete". A field loaded by the GetList handler has PageSize 2,
                // so only the check paired with "update" lets it through.
                if(((MimeContext)this).Y(action, "new") == 0 && field.PageSize() != 0) {
                    continue;
                }
                if(((MimeContext)this).Y(action, "update") == 0 && field.PageSize() != 2) {
                    continue;
                }
                if(((MimeContext)this).Y(action, "delete") == 0 && field.PageSize() != 1) {
                    continue;
                }
                output.K("<Method ID=\"");
                output.P(index + 1);
                output.K("\" Cmd=\"");
                output.K(action);
                output.K("\">");
                // A field that is not dirty is written back as its stored Email text; only dirty
                // fields get a Field element built from their properties.
                if(!field.IsDirty()) {
                    output.K(field.Email());
                }
                else {
                    output.K("<Field ");
                    output.K("Name=\"");
                    output.K(field.Label());
                    output.K("\" ");
                    // ReadOnly comes from IsLocked, which the GetList handler filled from the
                    // ReadOnly reply value.
                    output.K(field.IsLocked() ? "ReadOnly=\"TRUE\" " : "");
                    // When Title passes the r check it becomes the Type attribute; otherwise the
                    // field is sent with Type Text.
                    if(((MimeContext)this).r(field.Title()) > 0) {
                        output.K("Type=\"");
                        output.K(field.Title());
                        output.K("\" ");
                        // The Lookup check throws after the Type attribute was already written
                        // into output, so output is left partly built if the exception is caught.
                        if(((MimeContext)this).Y(field.Title(), "Lookup") == 0) {
                            string message = "Lookup types must contain \"List\" and \"ShowField\" params.  Please use the RawXML property to specify this type.";
                            throw new DirectoryException(909, message);
                        }
                    }
                    else {
                        output.K("Type=\"Text\" ");
                    }
                    if(field.IsActive()) {
                        output.K("PrimaryKey=\"TRUE\" ");
                    }
                    if(((MimeContext)this).r(field.Key()) > 0) {
                        output.K("DisplayName=\"");
                        output.K(field.Key());
                        output.K("\" ");
                    }
                    if(field.AllowEdits()) {
                        output.K("FromBaseType=\"TRUE\" ");
                    }
                    // Hidden TRUE follows IsReadOnly; when that is false, Hidden FALSE is written
                    // only if IsOverridden is set, which the ColumnHidden setter controls.
                    if(field.IsReadOnly()) {
                        output.K("Hidden=\"TRUE\" ");
                    }
                    else {
                        output.K(field.IsOverridden() ? "Hidden=\"FALSE\" " : "");
                    }
                    output.K("/>");
                }
                output.K("</Method>");
            }
            output.K("</Fields>");
        }
        /// <summary>
        /// Looks up propertyName in the field's Email XML under
        /// /Field/Customization/ArrayOfProperty and puts the matching Property's Value into output.
        /// </summary>
        private void GetCustomizationProperty(QueryOptions field, string propertyName, ByteBuffer output) {
            XmlTextParser parser = new XmlTextParser(null, this);
            ByteBuffer path = new ByteBuffer();
            path.O("/Field/Customization/ArrayOfProperty");
            parser.SetBuildDom(true);
            parser.AppendString(field.Email());
            // Without the ArrayOfProperty node output gets X(); when the node exists but no Name
            // matches, output is not touched at all, which is why callers pass a fresh buffer.
            if(!parser.ExistsNode(path.l())) {
                output.X();
            }
            else {
                parser.ValidateXPath(path.l());
                int count = parser.GetNodeOffset();
                path.K("/Property");
                // baseLength is taken after /Property is added and handed to KO at the start of
                // each pass, so each selector is built from that same prefix, for example
                // .../ArrayOfProperty/Property[2]/Name.
                int baseLength = path.b();
                int index;
                // The search is one-based and stops at the first Name for which the a check gives
                // 0; index ends above count only when nothing matched.
                for(index = 1; index <= count; index = index+1) {
                    path.KO(baseLength);
                    path.K("[");
                    path.P(index);
                    path.K("]");
                    path.K("/Name");
                    parser.ValidateXPath(path.l());
                    if(((MimeContext)this).a(parser.GetNodeContent(), propertyName) == 0) {
                        break;
                    }
                }
                // The Value is read from the same position as the matched Name: a match at 2 reads
                // .../Property[2]/Value.
                if(index <= count) {
                    path.KO(baseLength);
                    path.K("[");
                    path.P(index);
                    path.K("]");
                    path.K("/Value");
                    parser.ValidateXPath(path.l());
                    output.O(parser.GetNodeContent());
                }
            }
        }
        /// <summary>
        /// Returns the fields collection object itself, so changes a caller makes to it show up in
        /// the next BuildFieldsXml.
        /// </summary>
        public ObjectList2 GetCurrentNodeName() {
            return this.fields;
        }
        /// <summary>
        /// The Forward methods hand their arguments unchanged to the matching IJsonBulkWriter
        /// method and do nothing without a callback.
        /// </summary>
        public void ForwardListField(string type, string name, string displayName, bool required, string columnName) {
            if(this.callback != null) {
                this.callback.WriteRowBulk(type, name, displayName, required, columnName);
            }
        }
        public void ForwardList(string id, int serverTemplate, int baseType, string title, string description, string created, string modified, int itemCount, string defaultViewUrl) {
            if(this.callback != null) {
                this.callback.WriteBulk(id, serverTemplate, baseType, title, description, created, modified, itemCount, defaultViewUrl);
            }
        }
        public void ForwardListTemplate(string name, string displayName, string type, string description) {
            if(this.callback != null) {
                this.callback.WriteBulkQuad(name, displayName, type, description);
            }
        }
        public void ForwardWeb(string title, string url) {
            if(this.callback != null) {
                this.callback.WriteBulkPair(title, url);
            }
        }
        /// <summary>
        /// Overrides the base hook to pass the code and message to WriteNumberedBulk when a
        /// callback exists.
        /// </summary>
        public override void OnStringValue(int code, string message) {
            if(this.callback != null) {
                this.callback.WriteNumberedBulk(code, message);
            }
        }
        /// <summary>
        /// Gets or sets a named attribute: in each branch, when m() is true a value is returned as
        /// text; otherwise the branch stores the value from j() or s(), or does nothing for
        /// read-only names. A branch that does not return ends at the final empty return, and names
        /// not listed go to the base class.
        /// </summary>
        protected internal override string ResolveAttribute(IParameterSource parameter) {
            if(parameter.r("LibraryName")) {
                if(parameter.m()) {
                    return this.libraryName.l();
                }
                this.libraryName.O(parameter.j());
            }
            else if(parameter.r("RawEntry")) {
                if(parameter.m()) {
                    return this.rawEntry.l();
                }
                this.rawEntry.O(parameter.j());
            }
            else if(parameter.r("IncludeHidden")) {
                if(parameter.m()) {
                    // Booleans and ints become text through string.Concat, so they take their
                    // default ToString form, such as True or 42.
                    return string.Concat(this.includeHidden);
                }
                this.includeHidden = parameter.s();
            }
            else if(parameter.r("ColumnHidden")) {
                // ColumnHidden is the only indexed attribute that throws: an index outside 0 to
                // the field count minus one gives DirectoryException 912 when setting and an empty
                // value when getting.
                int index = parameter.l();
                if(index < 0 || index >= this.fields.a()) {
                    if(parameter.m()) {
                        return "";
                    }
                    throw new DirectoryException(912, "Index out of bounds.");
                }
                QueryOptions field = (QueryOptions)this.fields.O(index);
                // Reading reports IsReadOnly, which holds the reply's Hidden value, while writing
                // goes to Overridden; a written value therefore shows up only in BuildFieldsXml,
                // not in a later read.
                if(parameter.m()) {
                    return string.Concat(field.IsReadOnly());
                }
                field.SetOverridden(parameter.s());
                return "";
            }
            else if(parameter.r("ListFields.SspId")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.fields.a()) {
                        return "";
                    }
                    QueryOptions field = (QueryOptions)this.fields.O(index);
                    ByteBuffer value = new ByteBuffer();
                    this.GetCustomizationProperty(field, "SspId", value);
                    return value.l();
                }
            }
            else if(parameter.r("ListFields.TermSetId")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.fields.a()) {
                        return "";
                    }
                    QueryOptions field = (QueryOptions)this.fields.O(index);
                    ByteBuffer value = new ByteBuffer();
                    this.GetCustomizationProperty(field, "TermSetId", value);
                    return value.l();
                }
            }
            else if(parameter.r("ListFields.AnchorId")) {
                // AnchorId does its lookup without the m() check, so a set request also returns
                // the looked-up value and stores nothing.
                int index = parameter.l();
                if(index < 0 || index >= this.fields.a()) {
                    return "";
                }
                QueryOptions field = (QueryOptions)this.fields.O(index);
                ByteBuffer value = new ByteBuffer();
                this.GetCustomizationProperty(field, "AnchorId", value);
                return value.l();
            }
            else if(parameter.r("ListItemCount")) {
                if(parameter.m()) {
                    return string.Concat(this.itemCount);
                }
            }
            else if(parameter.r("ListRegionalLanguage")) {
                if(parameter.m()) {
                    return string.Concat(this.regionalLanguage);
                }
            }
            else if(parameter.r("ListRegionalLocale")) {
                if(parameter.m()) {
                    return string.Concat(this.regionalLocale);
                }
            }
            else if(parameter.r("ListRegionalCalendarType")) {
                if(parameter.m()) {
                    return string.Concat(this.regionalCalendarType);
                }
            }
            else if(parameter.r("ListRegionalTimeZone")) {
                if(parameter.m()) {
                    return string.Concat(this.regionalTimeZone);
                }
            }
            else if(parameter.r("ListRegionalSortOrder")) {
                if(parameter.m()) {
                    return string.Concat(this.regionalSortOrder);
                }
            }
            else if(parameter.r("StoreListsList")) {
                if(parameter.m()) {
                    return string.Concat(this.storeListsList);
                }
                this.storeListsList = parameter.s();
            }
            else if(parameter.r("ListsCount")) {
                // The count comes from listIds only; each other Lists getter bound-checks against
                // its own list.
                if(parameter.m()) {
                    return string.Concat(this.listIds.G());
                }
            }
            else if(parameter.r("ListsId")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.listIds.G()) {
                        return "";
                    }
                    return this.listIds.K(index);
                }
            }
            else if(parameter.r("ListsListType")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.listTypes.G()) {
                        return "";
                    }
                    return string.Concat(this.listTypes.P(index));
                }
            }
            else if(parameter.r("ListsListBaseType")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.listBaseTypes.G()) {
                        return "";
                    }
                    return string.Concat(this.listBaseTypes.P(index));
                }
            }
            else if(parameter.r("ListsTitle")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.listTitles.G()) {
                        return "";
                    }
                    return this.listTitles.K(index);
                }
            }
            else if(parameter.r("ListsDescription")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.listDescriptions.G()) {
                        return "";
                    }
                    return this.listDescriptions.K(index);
                }
            }
            else if(parameter.r("ListsCreated")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.listCreated.G()) {
                        return "";
                    }
                    return this.listCreated.K(index);
                }
            }
            else if(parameter.r("ListsModified")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.listModified.G()) {
                        return "";
                    }
                    return this.listModified.K(index);
                }
            }
            else if(parameter.r("ListsItemCount")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.listItemCounts.G()) {
                        return "";
                    }
                    return string.Concat(this.listItemCounts.P(index));
                }
            }
            else if(parameter.r("ListsViewURL")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.listViewUrls.G()) {
                        return "";
                    }
                    return this.listViewUrls.K(index);
                }
            }
            else if(parameter.r("StoreLibraryList")) {
                // StoreLibraryList only records a flag here; the Library getters read their own
                // lists with the same bound check as the Lists ones.
                if(parameter.m()) {
                    return string.Concat(this.storeLibraryList);
                }
                this.storeLibraryList = parameter.s();
            }
            else if(parameter.r("LibraryCount")) {
                if(parameter.m()) {
                    return string.Concat(this.libraryTitles.G());
                }
            }
            else if(parameter.r("LibraryTitle")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.libraryTitles.G()) {
                        return "";
                    }
                    return this.libraryTitles.K(index);
                }
            }
            else if(parameter.r("LibraryDescription")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.libraryDescriptions.G()) {
                        return "";
                    }
                    return this.libraryDescriptions.K(index);
                }
            }
            else if(parameter.r("LibraryCreated")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.libraryCreated.G()) {
                        return "";
                    }
                    return this.libraryCreated.K(index);
                }
            }
            else if(parameter.r("LibraryModified")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.libraryModified.G()) {
                        return "";
                    }
                    return this.libraryModified.K(index);
                }
            }
            else if(parameter.r("LibraryItemCount")) {
                if(parameter.m()) {
                    int index = parameter.l();
                    if(index < 0 || index >= this.libraryItemCounts.G()) {
                        return "";
                    }
                    return string.Concat(this.libraryItemCounts.P(index));
                }
            }
            else {
                return base.ResolveAttribute(parameter);
            }
            return "";
        }
        /// <summary>
        /// Read by the list-collection handler to decide whether lists whose Hidden text fails the
        /// check are still forwarded.
        /// </summary>
        private bool includeHidden;
        /// <summary>
        /// itemCount and the five regional values hold the last GetList reply; each is 0 until read
        /// or when its node is missing.
        /// </summary>
        private int itemCount;
        private int regionalLanguage;
        private int regionalLocale;
        private int regionalCalendarType;
        private int regionalTimeZone;
        private int regionalSortOrder;
        /// <summary>
        /// Holds the current list entry's path while ForwardList runs and can also be set through
        /// the RawEntry attribute.
        /// </summary>
        private ByteBuffer rawEntry = new ByteBuffer();
        private ByteBuffer libraryName = new ByteBuffer();
        /// <summary>
        /// QueryOptions entries from the last GetList reply in reply order; their zero-based
        /// positions are the indexes used by ColumnHidden and ListFields attributes, and one more
        /// than each is the Method ID in BuildFieldsXml.
        /// </summary>
        private ObjectList2 fields = new ObjectList2();
        /// <summary>
        /// When true, GetListCollection results are kept in the nine list collections below.
        /// </summary>
        private bool storeListsList;
        private StringList listIds = new StringList();
        private StringList listTypes = new StringList();
        private StringList listBaseTypes = new StringList();
        private StringList listTitles = new StringList();
        private StringList listDescriptions = new StringList();
        private StringList listCreated = new StringList();
        private StringList listModified = new StringList();
        private StringList listItemCounts = new StringList();
        private StringList listViewUrls = new StringList();
        private bool storeLibraryList;
        private StringList libraryTitles = new StringList();
        private StringList libraryDescriptions = new StringList();
        private StringList libraryCreated = new StringList();
        private StringList libraryModified = new StringList();
        private StringList libraryItemCounts = new StringList();
        /// <summary>
        /// Null unless the owner passed to the constructor implements IJsonBulkWriter.
        /// </summary>
        private IJsonBulkWriter callback = null;
    }
    /// <summary>
    /// Holds six text properties in separate buffers plus two flags that the constructor starts as
    /// false.
    /// </summary>
    internal sealed class ListFieldInfo {
        public ListFieldInfo() {
            this.flagged = false;
            this.enabled = false;
        }
        public string GetName() {
            return this.name.l();
        }
        /// <summary>
        /// This method hides object.GetType without the new modifier, so a call through an
        /// object-typed reference returns the runtime type instead of the stored type text.
        /// </summary>
        public string GetType() {
            return this.type.l();
        }
        public string GetGroup() {
            return this.group.l();
        }
        public string GetDescription() {
            return this.description.l();
        }
        public string GetDefaultValue() {
            return this.defaultValue.l();
        }
        public string GetValue() {
            return this.value.l();
        }
        public bool IsFlagged() {
            return this.flagged;
        }
        public bool IsEnabled() {
            return this.enabled;
        }
        public void SetName(string value) {
            this.name.O(value);
        }
        public void SetType(string value) {
            this.type.O(value);
        }
        public void SetGroup(string value) {
            this.group.O(value);
        }
        public void SetDescription(string value) {
            this.description.O(value);
        }
        public void SetDefaultValue(string value) {
            this.defaultValue.O(value);
        }
        public void SetValue(string value) {
            this.value.O(value);
        }
        public void SetFlagged(bool value) {
            this.flagged = value;
        }
        public void SetEnabled(bool value) {
            this.enabled = value;
        }
        private ByteBuffer name = new ByteBuffer();
        private ByteBuffer type = new ByteBuffer();
        private ByteBuffer group = new ByteBuffer();
        private ByteBuffer description = new ByteBuffer();
        private ByteBuffer defaultValue = new ByteBuffer();
        private ByteBuffer value = new ByteBuffer();
        private bool flagged;
        private bool enabled;
    }
    /// <summary>
    /// Holds five text properties in separate buffers and a count that the constructor starts at 0.
    /// </summary>
    internal sealed class ListMetadata {
        public ListMetadata() {
            this.count = 0;
        }
        public string GetName() {
            return this.name.l();
        }
        public string GetPath() {
            return this.path.l();
        }
        public string GetLabel() {
            return this.label.l();
        }
        public string GetCategory() {
            return this.category.l();
        }
        public string GetNotes() {
            return this.notes.l();
        }
        public int GetCount() {
            return this.count;
        }
        public void SetName(string value) {
            this.name.O(value);
        }
        public void SetPath(string value) {
            this.path.O(value);
        }
        public void SetLabel(string value) {
            this.label.O(value);
        }
        public void SetCategory(string value) {
            this.category.O(value);
        }
        public void SetNotes(string value) {
            this.notes.O(value);
        }
        public void SetCount(int value) {
            this.count = value;
        }
        private ByteBuffer name = new ByteBuffer();
        private ByteBuffer path = new ByteBuffer();
        private ByteBuffer label = new ByteBuffer();
        private ByteBuffer category = new ByteBuffer();
        private ByteBuffer notes = new ByteBuffer();
        private int count;
    }
}
