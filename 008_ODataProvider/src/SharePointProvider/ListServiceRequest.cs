/*
 * Builds and sends SOAP requests to a SharePoint Lists service and reads its answers, buffering
 * list rows in between. ListServiceRequest holds the request options and a list of RowBuffer rows.
 * GetListItems fills that list from the answer, page by page. CreateList, UpdateList and
 * ResetSession turn the same list into one UpdateListItems batch of New, Update or Delete methods
 * and, by default, refill it from the rows the server returns. Each row read goes to the owner's
 * callback, and its XML can be read through the RawEntry property meanwhile; ViewSettings and
 * ConnectionSettings are plain value holders.
 */
namespace SharePointProvider {
    using System;
    
    /// <summary>
    /// Holds the settings of one view request as text values plus a page index; each setting has an
    /// overload pair, where the one without arguments reads it and the one with a value replaces
    /// it.
    /// </summary>
    internal sealed class ViewSettings {
        
        private int pageIndex;
        
        private PathBuilder queryText = new PathBuilder();
        
        private PathBuilder viewFields = new PathBuilder();
        
        private PathBuilder folderPath = new PathBuilder();
        
        private PathBuilder listName = new PathBuilder();
        
        private PathBuilder itemId = new PathBuilder();
        
        private PathBuilder scope = new PathBuilder();
        
        /// <summary>
        /// Pages count from 0 until PageIndex(int) sets another value.
        /// </summary>
        public ViewSettings() {
            pageIndex = 0;
        }
        
        public string QueryText() {
            string result = queryText.GetValue();
            return result;
        }
        
        public string ViewFields() {
            string result = viewFields.GetValue();
            return result;
        }
        
        public string ListName() {
            string result = listName.GetValue();
            return result;
        }
        
        public string ItemId() {
            string result = itemId.GetValue();
            return result;
        }
        
        public string Scope() {
            string result = scope.GetValue();
            return result;
        }
        
        public int PageIndex() {
            int result = pageIndex;
            return result;
        }
        
        public void QueryText(string value) {
            queryText.SetValue(value);
        }
        
        public void ViewFields(string value) {
            viewFields.SetValue(value);
        }
        
        public void FolderPath(string value) {
            folderPath.SetValue(value);
        }
        
        public void ListName(string value) {
            listName.SetValue(value);
        }
        
        public void ItemId(string value) {
            itemId.SetValue(value);
        }
        
        public void Scope(string value) {
            scope.SetValue(value);
        }
        
        public void PageIndex(int value) {
            pageIndex = value;
        }
    }
    
    /// <summary>
    /// One list item as three parallel lists (field names, field values and lookup markup) read and
    /// written through a shared cursor. Callers move the cursor with SetIndex or AppendRow and then
    /// use the Current and Set methods, which all act on the slot at the cursor.
    /// </summary>
    internal sealed class RowBuffer : ICloneable {
        
        private StringList names = new StringList();
        
        private StringList values = new StringList();
        
        private StringList lookups = new StringList();
        
        /// <summary>
        /// The slot the Current and Set methods act on; nothing here checks it against Count, so
        /// callers keep it within 0 to Count minus 1 before using them.
        /// </summary>
        private int index;
        
        public RowBuffer() {
            index = 0;
        }
        
        /// <summary>
        /// Only the names list is counted; the three lists stay the same length because
        /// EnsureCapacity, which resizes them together, is the only place here that changes their
        /// size.
        /// </summary>
        public int Count() {
            int result = names.Count();
            return result;
        }
        
        public string CurrentName() {
            string result = names.Get(index);
            return result;
        }
        
        public string CurrentValue() {
            string result = this.values.Get(index);
            return result;
        }
        
        public string CurrentLookup() {
            string result = this.lookups.Get(index);
            return result;
        }
        
        /// <summary>
        /// Resizing all three lists together keeps a name, its value and its lookup at the same
        /// position.
        /// </summary>
        public void EnsureCapacity(int size) {
            names.Resize(size);
            this.values.Resize(size);
            this.lookups.Resize(size);
        }
        
        public void SetIndex(int value) {
            index = value;
        }
        
        public void SetName(string value) {
            names.Set(index, value);
        }
        
        public void SetValue(string value) {
            this.values.Set(index, value);
        }
        
        /// <summary>
        /// Grows the row by one slot and puts the cursor on it, so the next SetName and SetValue
        /// fill the new field: with 2 fields the lists grow to 3 and the cursor goes to 2. The
        /// lookup slot of the new field is left as the resize makes it.
        /// </summary>
        public void AppendRow() {
            EnsureCapacity((Count() + 1));
            index = (Count() - 1);
        }
        
        /// <summary>
        /// MemberwiseClone copies the field references, so the clone shares its three lists with
        /// this row; only the cursor is its own.
        /// </summary>
        public object Clone() {
            object result = MemberwiseClone();
            return result;
        }
    }
    
    /// <summary>
    /// Sends list requests for one list and keeps their rows. Options come from Reset and from
    /// GetProperty, and the rows in items are both what GetListItems fills and what the batch
    /// methods send.
    /// </summary>
    internal sealed class ListServiceRequest : SharePointClient {
        
        /// <summary>
        /// The rows as RowBuffer objects: filled by GetListItems and by the results of a batch,
        /// sent by ExecuteBatch, searched by FindRowValue, and handed out as they are by IsLogging.
        /// </summary>
        private ListFieldCollection items = new ListFieldCollection();
        
        /// <summary>
        /// Set only when the owner passed to the constructor is a ListCallback; while it is null,
        /// Log and AddRow do nothing and ReportError reports only to the base class.
        /// </summary>
        private ListCallback callback = null;
        
        private bool returnItems;
        
        private bool moderate;
        
        private bool expandRecurrence;
        
        private bool includeUnspecifiedFields;
        
        private bool includeFieldsWithViewId;
        
        private bool continueOnError;
        
        private bool escapeXml;
        
        private bool useRawTagNames;
        
        private bool allowLocalFile;
        
        private bool dateInUtc;
        
        private PathBuilder listName = new PathBuilder();
        
        private PathBuilder query = new PathBuilder();
        
        private PathBuilder pagingToken = new PathBuilder();
        
        private PathBuilder scope = new PathBuilder();
        
        /// <summary>
        /// The XML of the row being handed to the callback, set just before AddRow and cleared
        /// after it, so a callback that reads the RawEntry property gets the current row.
        /// </summary>
        private PathBuilder rawEntry = new PathBuilder();
        
        private PathBuilder rowLimit = new PathBuilder();
        
        private PathBuilder subfolder = new PathBuilder();
        
        private PathBuilder queryOptions = new PathBuilder();
        
        /// <summary>
        /// Read and written through GetSiteUrl and SetSiteUrl. AddAttachment reads a file from this
        /// path when AllowLocalFile is on, and Upload needs it to be non-empty when there is no
        /// UploadStream.
        /// </summary>
        private ValueMap2 localFile = new ValueMap2();
        
        private PathBuilder viewId = new PathBuilder();
        
        /// <summary>
        /// Content AddAttachment sends in preference to any file; Reset sets it back to null.
        /// </summary>
        private InputStream attachmentStream = null;
        
        public ListServiceRequest(object owner, object context) : 
                base(owner, context) {
            // Only a ListCallback owner receives rows, attachment URLs and errors.
            bool notCallback = !(owner is ListCallback);
            if ((notCallback == false)) {
                callback = ((ListCallback)(owner));
            }
            // A ClientException from Reset, which ends by calling InitializeDefaults, is swallowed
            // so the object is still built; other exceptions pass through.
            try {
                this.Reset();
            }
            catch (ClientException) {
            }
        }
        
        public string GetSiteUrl() {
            string result = localFile.GetValue();
            return result;
        }
        
        public void SetSiteUrl(string value) {
            localFile.SetValue(value);
        }
        
        /// <summary>
        /// Puts every option back to its default: text options empty, rows dropped, ReturnItems,
        /// IncludeUnspecifiedFields, ContinueOnError and UseRawTagNames on, and the other flags
        /// off. InitializeDefaults runs last, after these fields are set.
        /// </summary>
        public void Reset() {
            localFile.SetValue("");
            listName.SetValue("");
            this.query.SetValue("");
            pagingToken.SetValue("");
            scope.SetValue("");
            rawEntry.SetValue("");
            rowLimit.SetValue("");
            subfolder.SetValue("");
            queryOptions.SetValue("");
            items.Clear();
            viewId.SetValue("");
            this.returnItems = true;
            moderate = false;
            this.expandRecurrence = false;
            includeUnspecifiedFields = true;
            includeFieldsWithViewId = false;
            continueOnError = true;
            escapeXml = false;
            useRawTagNames = true;
            this.allowLocalFile = false;
            dateInUtc = false;
            attachmentStream = null;
            this.InitializeDefaults();
        }
        
        /// <summary>
        /// Sends one file as an attachment of the item. The content comes from attachmentStream if
        /// set, otherwise from the stored local file when AllowLocalFile is on and that path is not
        /// empty, otherwise from the file named fileName.
        /// </summary>
        public void AddAttachment(string itemId, string fileName) {
            PathBuilder response = new PathBuilder();
            PathBuilder shortName = new PathBuilder();
            OutputStream content = new OutputStream();
            // The base reset, not this class's ResetSession, which would also send a Delete batch
            // of the buffered rows.
            base.ResetSession();
            this.EnsureListName();
            bool check = (attachmentStream == null);
            if ((check == false)) {
                this.CopyStream(attachmentStream, content);
            }
            else {
                check = ((this.allowLocalFile == false) 
                            || !(localFile.Length() > 0));
                if ((check == false)) {
                    this.ReadFileToStream(localFile.GetValue(), content);
                }
                else {
                    this.ReadFileToStream(fileName, content);
                }
            }
            shortName.SetValue(fileName);
            // Only the text after the last '/' is sent as the name: "docs/2/report.txt" becomes
            // "report.txt", and a name with no slash is sent as it is.
            check = (shortName.LastIndexOf('/') >= 0);
            if (check) {
                shortName.KeepFrom((shortName.LastIndexOf('/') + 1));
            }
            this.BuildSoapRequest("AddAttachment", response);
            this.AddEscapedField("listName", listName.GetValue());
            this.AddEscapedField("listItemID", itemId);
            this.AddEscapedField("fileName", shortName.GetValue());
            this.AddBinaryField("attachment", content.GetBuffer(), content.GetLength());
            content = null;
            // Sends the request through Authenticate with true, where the other SOAP methods here
            // go through Login.
            Authenticate(ListsServicePath.GetValue(), true);
        }
        
        /// <summary>
        /// Sends every buffered row as a New method of one UpdateListItems batch, or as Moderate
        /// when that option is on; a list name must have been set.
        /// </summary>
        public void CreateList() {
            base.ResetSession();
            this.EnsureListName();
            this.ExecuteBatch("New");
        }
        
        /// <summary>
        /// Asks the service to delete the attachment at url from the item; nothing is read from the
        /// answer.
        /// </summary>
        public void DeleteAttachment(string itemId, string url) {
            PathBuilder response = new PathBuilder();
            base.ResetSession();
            this.EnsureListName();
            this.BuildSoapRequest("DeleteAttachment", response);
            this.AddEscapedField("listName", listName.GetValue());
            this.AddEscapedField("listItemID", itemId);
            this.AddEscapedField("url", url);
            this.Login(ListsServicePath.GetValue());
        }
        
        /// <summary>
        /// Unlike base.ResetSession, which the other request methods call, this goes on after the
        /// base reset to send every buffered row as a Delete method of an UpdateListItems batch.
        /// </summary>
        public void ResetSession() {
            base.ResetSession();
            this.EnsureListName();
            this.ExecuteBatch("Delete");
        }
        
        /// <summary>
        /// Lists the attachments of an item: it sends GetAttachmentCollection, then hands each
        /// attachment URL, with its last segment encoded by SplitPath, to the callback's
        /// OnAttachment. It is a different method from base.DecodeValue, which GetListItems calls
        /// to read a named value.
        /// </summary>
        public void DecodeValue(string itemId) {
            PathBuilder response = new PathBuilder();
            PathBuilder attachmentsPath = new PathBuilder();
            base.ResetSession();
            this.EnsureListName();
            this.BuildSoapRequest("GetAttachmentCollection", response);
            this.AddEscapedField("listName", listName.GetValue());
            this.AddEscapedField("listItemID", itemId);
            this.Login(ListsServicePath.GetValue());
            attachmentsPath.SetValue(response.GetValue());
            attachmentsPath.Append("/Attachments");
            this.SetXPath(attachmentsPath.GetValue());
            int count = ((ClientBase)this).GetElementCount();
            // The XPath positions count from 1: for three attachments the loop reads
            // ".../Attachments/[1]" through ".../Attachments/[3]".
            for (int i = 0; i < count; i++) {
                PathBuilder itemPath = new PathBuilder();
                PathBuilder url = new PathBuilder();
                itemPath.SetValue(attachmentsPath.GetValue());
                itemPath.Append("/[");
                itemPath.AppendNumber((i + 1));
                itemPath.Append("]");
                this.SetXPath(itemPath.GetValue());
                this.SplitPath(((ClientBase)this).GetElementText(), url);
                this.Log(url.GetValue());
            }
            ((IResponseReader)this).EndResponse();
        }
        
        /// <summary>
        /// Reads items of the list into items and hands each to the callback. The request carries
        /// the view id, the query, the view fields, the row limit and QueryOptions. The answer's
        /// next-page token is kept, so calling again fetches the next page and adds its rows to
        /// those already held.
        /// </summary>
        public void GetListItems() {
            PathBuilder response = new PathBuilder();
            PathBuilder rowPath = new PathBuilder();
            PathBuilder fields = new PathBuilder();
            base.ResetSession();
            this.EnsureListName();
            this.BuildSoapRequest("GetListItems", response);
            this.AddEscapedField("listName", listName.GetValue());
            this.AddEscapedField("viewName", viewId.GetValue());
            this.AddField("query", this.query.GetValue());
            // Rows are dropped only on a first-page call. This test comes before the options are
            // built because building them clears the token.
            bool check = (pagingToken.Length() == 0);
            if (check) {
                items.Clear();
            }
            this.AppendViewFields(fields, this.useRawTagNames);
            // The view fields go along with a view id only when IncludeFieldsWithViewId is on;
            // with a view id and that option off, an empty viewFields is sent.
            this.AddField("viewFields", this.includeFieldsWithViewId ? fields.GetValue() : (viewId.Length() > 0) ? "" : fields.GetValue());
            this.AddEscapedField("rowLimit", rowLimit.GetValue());
            PathBuilder options = new PathBuilder();
            options.SetValue("<QueryOptions>");
            // A non-empty QueryOptions property is sent verbatim and replaces all the options
            // below: no folder, recurrence, paging, scope or DateInUtc element is added to it.
            check = (queryOptions.Length() > 0);
            if (check) {
                options.Append(queryOptions.GetValue());
            }
            else {
                check = (subfolder.Length() > 0);
                if (check) {
                    options.Append("<Folder>");
                    options.Append(subfolder.GetValue());
                    options.Append("</Folder>");
                }
                check = (this.expandRecurrence == true);
                if (check) {
                    options.Append("<ExpandRecurrence>TRUE</ExpandRecurrence>");
                }
                // The token is escaped into the attribute and then cleared, so it is sent only
                // once; the answer's next token replaces it after the request.
                check = (pagingToken.Length() > 0);
                if (check) {
                    options.Append("<Paging ListItemCollectionPositionNext=\"");
                    options.AppendEscaped(pagingToken.GetValue());
                    options.Append("\" />");
                    pagingToken.Clear();
                }
                // Scope goes into the attribute without escaping, unlike the paging token.
                check = (scope.Length() > 0);
                if (check) {
                    options.Append("<ViewAttributes Scope=\"");
                    options.Append(scope.GetValue());
                    options.Append("\" />");
                }
                // DateInUtc is always sent in generated options, as TRUE or FALSE.
                options.Append("<DateInUtc>");
                options.Append((this.dateInUtc == true) ? "TRUE" : "FALSE");
                options.Append("</DateInUtc>");
            }
            options.Append("</QueryOptions>");
            this.AddField("queryOptions", options.GetValue());
            this.AddEscapedField("webID", "");
            // Login sends the request; the answer is read only if the base reports one.
            this.Login(ListsServicePath.GetValue());
            check = base.HasResponse;
            if (check) {
                rowPath.SetValue(response.GetValue());
                // The rows are the children of rs:data under listitems in the answer.
                rowPath.Append("/listitems/rs:data/");
                this.SetXPath(rowPath.GetValue());
                // The next-page token read from the answer; while it is empty, the next call is a
                // first-page call that drops the held rows.
                pagingToken.SetValue(base.DecodeValue("ListItemCollectionPositionNext"));
                int count = ((ClientBase)this).GetElementCount();
                for (int itemIndex = 0; itemIndex < count; itemIndex++) {
                    rowPath.SetValue(response.GetValue());
                    rowPath.Append("/listitems/rs:data/[");
                    rowPath.AppendNumber((itemIndex + 1));
                    rowPath.Append("]");
                    this.SetXPath(rowPath.GetValue());
                    RowBuffer newRow = new RowBuffer();
                    items.Add(newRow);
                    // The row just added, read back from the end of the list.
                    RowBuffer row = ((RowBuffer)(items.Last()));
                    for (int attribute = 0; attribute < this.GetAttributeCount(); attribute++) {
                        string fieldName = this.GetAttributeName(attribute);
                        PathBuilder decoded = new PathBuilder();
                        // With UseRawTagNames off, DecodeFieldName turns the attribute name into a
                        // field name before it is filtered and stored; with it on, the attribute
                        // name is kept as the answer gives it.
                        check = useRawTagNames;
                        if ((check == false)) {
                            PathBuilder rawName = new PathBuilder();
                            rawName.SetValue(fieldName);
                            this.DecodeFieldName(rawName, decoded);
                            fieldName = decoded.GetValue();
                        }
                        // IsFieldIncluded decides from the name and IncludeUnspecifiedFields
                        // whether the field is kept; a field left out takes no slot in the row.
                        check = this.IsFieldIncluded(fieldName, this.includeUnspecifiedFields);
                        if (check) {
                            row.AppendRow();
                            row.SetName(fieldName);
                            row.SetValue(this.GetAttributeValue(attribute));
                        }
                    }
                    // The row's XML can be read through the RawEntry property only while the
                    // callback's OnRow runs for it.
                    rawEntry.SetValue(((ClientBase)this).GetCurrentXml());
                    // The callback gets the item's position on this page, from 0, which on a later
                    // page is not its position in items, and the values DecodeValue reads for
                    // ows_ID, ows_Title and ows_Created.
                    this.AddRow(itemIndex, base.DecodeValue("ows_ID"), base.DecodeValue("ows_Title"), base.DecodeValue("ows_Created"));
                    rawEntry.Clear();
                }
            }
            ((IResponseReader)this).EndResponse();
        }
        
        /// <summary>
        /// Finds the value of the named field in the row at rowIndex by a linear search using
        /// CompareNames. It returns "" when the row has no such field, which can't be told from an
        /// empty value. The search moves the row's cursor, leaving it on the match or, with no
        /// match, on the last field.
        /// </summary>
        public string FindRowValue(int rowIndex, string fieldName) {
            RowBuffer row = ((RowBuffer)(items.Get(rowIndex)));
            for (int i = 0; i < row.Count(); i++) {
                row.SetIndex(i);
                bool found = (((IResponseReader)this).CompareNames(row.CurrentName(), fieldName) == 0);
                if (found) {
                    return row.CurrentValue();
                }
            }
            return "";
        }
        
        /// <summary>
        /// Sends every buffered row as an Update method, or as Moderate when that option is on, in
        /// one UpdateListItems batch.
        /// </summary>
        public void UpdateList() {
            base.ResetSession();
            this.EnsureListName();
            this.ExecuteBatch("Update");
        }
        
        /// <summary>
        /// Uploads UploadStream, or without it the stored local file, to remoteName through the
        /// base transfer. Both checks come before any setup, so a refused call changes nothing; a
        /// null remoteName throws a NullReferenceException at its Length.
        /// </summary>
        public void Upload(string remoteName) {
            bool noSource = ((UploadStream == null) 
                        && (localFile.Length() == 0));
            if (noSource) {
                throw new ClientException(908, "The local filename you provided is invalid.");
            }
            noSource = (remoteName.Length == 0);
            if (noSource) {
                throw new ClientException(908, "The remote filename you provided is invalid.");
            }
            base.GetUserName();
            this.SetTransferMode(1);
            this.SetAgentString(this.GetUserName());
            this.SetHeader(this.GetPassword());
            this.EnsureFormBasedCookies();
            this.EnsureSpOnlineCookies();
            noSource = (UploadStream == null);
            // The stored path, read through GetSiteUrl, is the source only when there is no
            // UploadStream.
            if (noSource) {
                ((HeaderUtility)this).SetLocalFile(this.GetSiteUrl());
            }
            base.SetRequestUrl(remoteName);
            this.RunTransfer(1);
        }
        
        /// <summary>
        /// Puts the path into result with the part up to its last slash unchanged and its last
        /// segment encoded by AppendEncoded: "/Lists/Docs/Attachments/1/my file.txt" keeps
        /// "/Lists/Docs/Attachments/1/" and encodes "my file.txt". If LastIndexOf gives -1 for a
        /// path without a slash, the kept part is empty and the whole path is encoded.
        /// </summary>
        private void SplitPath(string path, PathBuilder result) {
            PathBuilder lastSegment = new PathBuilder();
            lastSegment.SetValue(path);
            result.SetValue(path);
            int slash = lastSegment.LastIndexOf("/");
            lastSegment.KeepFrom((slash + 1));
            result.KeepRange(0, (slash + 1));
            result.AppendEncoded(lastSegment.GetValue());
        }
        
        /// <summary>
        /// Each SOAP request method here calls this before building its request, so a missing list
        /// name fails with code 903 before anything is sent.
        /// </summary>
        private void EnsureListName() {
            bool missing = (listName.Length() == 0);
            if (missing) {
                throw new ClientException(903, "No ListName has been specified.");
            }
        }
        
        /// <summary>
        /// Builds one UpdateListItems batch from items and sends it. With ReturnItems on, items are
        /// then replaced by the rows the server returns; with it off they keep the rows just sent,
        /// so another call sends them again. One row with Title "A", command Update and the
        /// defaults gives &lt;Batch OnError="Continue"&gt;&lt;Method ID="0"
        /// Cmd="Update"&gt;&lt;Field Name="…"&gt;A&lt;/Field&gt;&lt;/Method&gt;&lt;/Batch&gt;,
        /// where Name holds what EncodeFieldName makes of Title.
        /// </summary>
        private void ExecuteBatch(string command) {
            PathBuilder batch = new PathBuilder();
            PathBuilder rawName = new PathBuilder();
            PathBuilder encodedName = new PathBuilder();
            PathBuilder response = new PathBuilder();
            PathBuilder resultPath = new PathBuilder();
            // ContinueOnError picks the OnError value the server applies to failing methods:
            // Continue when on, Return when off.
            bool check = (continueOnError == true);
            if (check) {
                batch.SetValue("<Batch OnError=\"Continue\"");
            }
            else {
                batch.SetValue("<Batch OnError=\"Return\"");
            }
            // The subfolder goes into RootFolder without escaping.
            check = (subfolder.Length() > 0);
            if (check) {
                batch.Append(" RootFolder=\"");
                batch.Append(subfolder.GetValue());
                batch.Append("\"");
            }
            // Unlike GetListItems, the batch carries DateInUtc only when it is on.
            check = (dateInUtc == true);
            if (check) {
                batch.Append(" DateInUtc=\"True\"");
            }
            batch.Append(">");
            RowBuffer row;
            // Method IDs count rows from 0, while the result XPaths below count from 1.
            for (int rowIndex = 0; rowIndex < items.Count(); rowIndex++) {
                batch.Append("<Method ID=\"");
                batch.AppendNumber(rowIndex);
                batch.Append("\" Cmd=\"");
                // With Moderate on, every method is Moderate whatever command was asked for.
                check = (this.moderate == true);
                if (check) {
                    batch.Append("Moderate");
                }
                else {
                    batch.Append(command);
                }
                batch.Append("\">");
                row = ((RowBuffer)(items.Get(rowIndex)));
                for (int field = 0; field < row.Count(); field++) {
                    row.SetIndex(field);
                    // A field whose lookup slot has zero length is written as a Field element with
                    // its encoded name; otherwise the lookup text is appended as it is, in place
                    // of a Field element.
                    check = (((IResponseReader)this).GetLength(row.CurrentLookup()) == 0);
                    if (check) {
                        rawName.SetValue(row.CurrentName());
                        this.EncodeFieldName(rawName, encodedName);
                        batch.Append("<Field Name=\"");
                        batch.Append(encodedName.GetValue());
                        batch.Append("\">");
                        // Values are escaped only with EscapeXML on; otherwise they go into the
                        // batch as markup.
                        check = (escapeXml == true);
                        if (check) {
                            batch.AppendEscaped(row.CurrentValue());
                        }
                        else {
                            batch.Append(row.CurrentValue());
                        }
                        batch.Append("</Field>");
                    }
                    else {
                        batch.Append(row.CurrentLookup());
                    }
                }
                batch.Append("</Method>");
            }
            batch.Append("</Batch>");
            this.BuildSoapRequest("UpdateListItems", response);
            this.AddEscapedField("listName", listName.GetValue());
            // The batch is added with AddField, not AddEscapedField, so it reaches the request as
            // XML.
            this.AddField("updates", batch.GetValue());
            this.Login(ListsServicePath.GetValue());
            // A SOAP fault in the answer is checked before any result is read.
            this.CheckSoapFault("UpdateListItems", "");
            check = (returnItems == true);
            if (check) {
                resultPath.SetValue(response.GetValue());
                resultPath.Append("/Results/");
                this.SetXPath(resultPath.GetValue());
                // The rows are dropped only here, when results are read, so the rows sent are
                // replaced by those returned.
                items.Clear();
                int count = ((ClientBase)this).GetElementCount();
                for (int resultIndex = 0; resultIndex < count; resultIndex++) {
                    resultPath.SetValue(response.GetValue());
                    resultPath.Append("/Results/[");
                    resultPath.AppendNumber((resultIndex + 1));
                    resultPath.Append("]/z:row");
                    // Results without a z:row are skipped, but resultIndex still counts them, so
                    // the index passed to OnRow is the result's position, not the row's in items.
                    check = base.XPathExists(resultPath.GetValue());
                    if (check) {
                        this.SetXPath(resultPath.GetValue());
                        RowBuffer newRow = new RowBuffer();
                        items.Add(newRow);
                        row = ((RowBuffer)(items.Last()));
                        // Unlike GetListItems, every attribute is kept under its raw name: there
                        // is no decoding and no IsFieldIncluded filter.
                        for (int attribute = 0; attribute < this.GetAttributeCount(); attribute++) {
                            row.AppendRow();
                            row.SetName(this.GetAttributeName(attribute));
                            row.SetValue(this.GetAttributeValue(attribute));
                        }
                        rawEntry.SetValue(((ClientBase)this).GetCurrentXml());
                        this.AddRow(resultIndex, base.DecodeValue("ows_ID"), base.DecodeValue("ows_Title"), base.DecodeValue("ows_Created"));
                        rawEntry.Clear();
                    }
                }
            }
            ((IResponseReader)this).EndResponse();
        }
        
        /// <summary>
        /// Returns the buffered rows themselves, not a copy: rows added or changed through it are
        /// what the next batch sends.
        /// </summary>
        public ListFieldCollection IsLogging() {
            ListFieldCollection result = items;
            return result;
        }
        
        public void SetListName(string value) {
            listName.SetValue(value);
        }
        
        /// <summary>
        /// Sets the paging token GetListItems sends next; a non-empty token also keeps that call
        /// from dropping the rows already held.
        /// </summary>
        public void SetRequestUrl(string value) {
            pagingToken.SetValue(value);
        }
        
        /// <summary>
        /// The query is added to the request with AddField, unescaped, so it has to be query XML
        /// already.
        /// </summary>
        public void SetQuery(string value) {
            this.query.SetValue(value);
        }
        
        /// <summary>
        /// Forwards an attachment URL to the callback's OnAttachment; nothing happens without a
        /// callback.
        /// </summary>
        public void Log(string value) {
            bool noCallback = (callback == null);
            if ((noCallback == false)) {
                callback.OnAttachment(value);
            }
        }
        
        /// <summary>
        /// Forwards one row to the callback's OnRow; RawEntry holds the row's XML during this call.
        /// </summary>
        public void AddRow(int index, string id, string title, string created) {
            bool noCallback = (callback == null);
            if ((noCallback == false)) {
                callback.OnRow(index, id, title, created);
            }
        }
        
        /// <summary>
        /// The base class handles the error first; then the callback's OnError gets the same code
        /// and message.
        /// </summary>
        public override void ReportError(int code, string message) {
            base.ReportError(code, message);
            bool noCallback = (callback == null);
            if ((noCallback == false)) {
                callback.OnError(code, message);
            }
        }
        
        /// <summary>
        /// Gets or sets one of this class's options by name. A get returns the value, with flags as
        /// bool.ToString() text ("True" or "False"). A set stores the property's string or bool,
        /// and the method then returns "". Names this class doesn't know go to the base class.
        /// </summary>
        protected internal override string GetProperty(CookieHeader property) {
            string result;
            // RowLimit is sent escaped as the rowLimit field of GetListItems.
            bool matches = property.Is("RowLimit");
            if (matches) {
                matches = property.IsGet();
                if (matches) {
                    result = rowLimit.GetValue();
                    return result;
                }
                rowLimit.SetValue(property.GetString());
            }
            else {
                // RawEntry is set around each AddRow and cleared after it, so between rows it
                // reads "" unless set through here.
                matches = property.Is("RawEntry");
                if (matches) {
                    matches = property.IsGet();
                    if (matches) {
                        result = rawEntry.GetValue();
                        return result;
                    }
                    rawEntry.SetValue(property.GetString());
                }
                else {
                    // Subfolder is used twice: as the Folder query option of GetListItems and as
                    // the RootFolder of a batch.
                    matches = property.Is("Subfolder");
                    if (matches) {
                        matches = property.IsGet();
                        if (matches) {
                            result = subfolder.GetValue();
                            return result;
                        }
                        subfolder.SetValue(property.GetString());
                    }
                    else {
                        matches = property.Is("ExpandRecurrence");
                        if (matches) {
                            matches = property.IsGet();
                            if (matches) {
                                result = this.expandRecurrence.ToString();
                                return result;
                            }
                            this.expandRecurrence = property.GetBool();
                        }
                        else {
                            // Passed to IsFieldIncluded for each field GetListItems reads.
                            matches = property.Is("IncludeUnspecifiedFields");
                            if (matches) {
                                matches = property.IsGet();
                                if (matches) {
                                    result = this.includeUnspecifiedFields.ToString();
                                    return result;
                                }
                                this.includeUnspecifiedFields = property.GetBool();
                            }
                            else {
                                matches = property.Is("Scope");
                                if (matches) {
                                    matches = property.IsGet();
                                    if (matches) {
                                        result = scope.GetValue();
                                        return result;
                                    }
                                    scope.SetValue(property.GetString());
                                }
                                else {
                                    // A non-empty QueryOptions value replaces every generated
                                    // query option of GetListItems.
                                    matches = property.Is("QueryOptions");
                                    if (matches) {
                                        matches = property.IsGet();
                                        if (matches) {
                                            result = queryOptions.GetValue();
                                            return result;
                                        }
                                        queryOptions.SetValue(property.GetString());
                                    }
                                    else {
                                        // With a ViewId set, GetListItems sends an empty
                                        // viewFields unless IncludeFieldsWithViewId is on.
                                        matches = property.Is("ViewId");
                                        if (matches) {
                                            matches = property.IsGet();
                                            if (matches) {
                                                result = viewId.GetValue();
                                                return result;
                                            }
                                            viewId.SetValue(property.GetString());
                                        }
                                        else {
                                            // ReturnItems decides whether a batch refills items
                                            // from the server's results.
                                            matches = property.Is("ReturnItems");
                                            if (matches) {
                                                matches = property.IsGet();
                                                if (matches) {
                                                    result = this.returnItems.ToString();
                                                    return result;
                                                }
                                                this.returnItems = property.GetBool();
                                            }
                                            else {
                                                // Moderate turns every method of a batch into
                                                // Cmd="Moderate".
                                                matches = property.Is("Moderate");
                                                if (matches) {
                                                    matches = property.IsGet();
                                                    if (matches) {
                                                        result = this.moderate.ToString();
                                                        return result;
                                                    }
                                                    this.moderate = property.GetBool();
                                                }
                                                else {
                                                    matches = property.Is("IncludeFieldsWithViewId");
                                                    if (matches) {
                                                        matches = property.IsGet();
                                                        if (matches) {
                                                            result = this.includeFieldsWithViewId.ToString();
                                                            return result;
                                                        }
                                                        this.includeFieldsWithViewId = property.GetBool();
                                                    }
                                                    else {
                                                        matches = property.Is("ContinueOnError");
                                                        if (matches) {
                                                            matches = property.IsGet();
                                                            if (matches) {
                                                                result = this.continueOnError.ToString();
                                                                return result;
                                                            }
                                                            this.continueOnError = property.GetBool();
                                                        }
                                                        else {
                                                            // EscapeXML only affects batch field values; it
                                                            // leaves the GetListItems request alone.
                                                            matches = property.Is("EscapeXML");
                                                            if (matches) {
                                                                matches = property.IsGet();
                                                                if (matches) {
                                                                    result = this.escapeXml.ToString();
                                                                    return result;
                                                                }
                                                                this.escapeXml = property.GetBool();
                                                            }
                                                            else {
                                                                // With UseRawTagNames on, attribute names are kept
                                                                // as read; with it off, they pass through
                                                                // DecodeFieldName. The flag also goes to
                                                                // AppendViewFields when the view fields are built.
                                                                matches = property.Is("UseRawTagNames");
                                                                if (matches) {
                                                                    matches = property.IsGet();
                                                                    if (matches) {
                                                                        result = this.useRawTagNames.ToString();
                                                                        return result;
                                                                    }
                                                                    this.useRawTagNames = property.GetBool();
                                                                }
                                                                else {
                                                                    // AllowLocalFile lets AddAttachment read the stored
                                                                    // local file instead of the file named by its
                                                                    // caller.
                                                                    matches = property.Is("AllowLocalFile");
                                                                    if (matches) {
                                                                        matches = property.IsGet();
                                                                        if (matches) {
                                                                            result = this.allowLocalFile.ToString();
                                                                            return result;
                                                                        }
                                                                        this.allowLocalFile = property.GetBool();
                                                                    }
                                                                    else {
                                                                        // DateInUtc is sent as a query option of
                                                                        // GetListItems and, when on, as an attribute of a
                                                                        // batch.
                                                                        matches = property.Is("DateInUtc");
                                                                        if (matches) {
                                                                            matches = property.IsGet();
                                                                            if (matches) {
                                                                                result = this.dateInUtc.ToString();
                                                                                return result;
                                                                            }
                                                                            this.dateInUtc = property.GetBool();
                                                                        }
                                                                        else {
                                                                            // Names not handled here are left to the base class,
                                                                            // whose answer is returned as it is.
                                                                            result = base.GetProperty(property);
                                                                            return result;
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Every set of a known option ends here, returning "".
            result = "";
            return result;
        }
    }
    
    /// <summary>
    /// Holds the parts of a connection as values: host, url, user, password, domain, a position and
    /// a completed flag. As in ViewSettings, the overload without arguments reads a value and the
    /// one with an argument replaces it.
    /// </summary>
    internal sealed class ConnectionSettings {
        
        private PathBuilder host = new PathBuilder();
        
        private PathBuilder url = new PathBuilder();
        
        private PathBuilder user = new PathBuilder();
        
        private PathBuilder password = new PathBuilder();
        
        private PathBuilder domain = new PathBuilder();
        
        /// <summary>
        /// Starts at 0 and changes only through Position(long).
        /// </summary>
        private long position;
        
        /// <summary>
        /// False until IsComplete(true) is called.
        /// </summary>
        private bool complete;
        
        public ConnectionSettings() {
            position = 0;
            complete = false;
        }
        
        public string Host() {
            string result = host.GetValue();
            return result;
        }
        
        public string Url() {
            string result = url.GetValue();
            return result;
        }
        
        public string User() {
            string result = user.GetValue();
            return result;
        }
        
        public string Domain() {
            string result = domain.GetValue();
            return result;
        }
        
        public string Password() {
            string result = password.GetValue();
            return result;
        }
        
        public long Position() {
            long result = position;
            return result;
        }
        
        public bool IsComplete() {
            bool result = complete;
            return result;
        }
        
        public void Host(string value) {
            host.SetValue(value);
        }
        
        public void Url(string value) {
            url.SetValue(value);
        }
        
        public void User(string value) {
            user.SetValue(value);
        }
        
        public void Password(string value) {
            password.SetValue(value);
        }
        
        public void Domain(string value) {
            domain.SetValue(value);
        }
        
        public void Position(long value) {
            position = value;
        }
        
        public void IsComplete(bool value) {
            complete = value;
        }
    }
}
