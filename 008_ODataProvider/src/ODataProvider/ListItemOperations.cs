/*
 * Runs SharePoint list work from SQL-style commands: deleting and inserting list items,
 * dispatching named operations, and sending selects either to a version query or to a list query.
 * Each operation starts from the command arguments. It looks up the table in the connection's
 * table metadata to get the internal list name, fills RequestData with the values the called
 * activity reads, and invokes that activity. Results come back through CollectResult, which
 * appends each one to PendingErrors. The caller then treats them as update responses or pushes
 * them to the context as rows.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Collections.Generic;


using System.Data.CData.SharePoint;

using EvdeFen.Sql;

namespace ODataProvider {
  /// <summary>
  /// Deletes one list item, identified by the value the caller gives for the table's key column.
  /// </summary>
  class DeleteListItemOperation: BatchOperation, ConnectionCommandBase, ScriptSource {
    /// <summary>
    /// Initialize must run first, because the steps below read Connection, RequestData and
    /// PendingErrors from it.
    /// </summary>
    public void Execute(CommandArguments args) {
      Initialize(args);
      const string operationName = "spsDelete";
      string itemId = "";
      string table = args.GetVariable("table");
      bool handled;
      string listName, baseTemplate;
      TableInfoList tables;
      Exception error;
      EvdeFen.Sql.ColumnInfo[] columns;
      EvdeFen.Sql.ColumnInfo column;
      string columnName;
      if (itemId == null || table == null) {
        throw ErrorMessages.CreateError("Delete", "The list must be specified.");
      }
      handled = false;
      // ExecuteBatch gets the first chance at the command. When it reports the command as handled,
      // no single delete request is built here.
      handled = ExecuteBatch(operationName, this);
      if (!handled) {
        listName = null;
        baseTemplate = "";
        try {
          tables = new TableInfoList(Connection.GetTables(null,
                                                          null,
                                                          null));
          // When the table is not in the metadata, listName stays null and is still sent as "list"
          // below.
          if (tables.Contains(table)) {
            listName = tables.GetExtraInfo6(table, "internaltablename");
            baseTemplate = tables.GetExtraInfo6(table, "basetemplate");
          }
        }
        catch (Exception ex) {
          error = ex;
          throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(error));
        }
        // Any exception in this block is caught below and rethrown as a "SharePoint Exception"
        // with a formatted message. That includes the missing-key error thrown inside the loop.
        try {
          columns = ColumnProvider.GetColumns(Connection,
                                              table);
          foreach (EvdeFen.Sql.ColumnInfo columnItem in columns) {
            column = columnItem;
            columnName = column.GetColumnName();
            // The first key column found decides the item id. If that column has no argument
            // value, the delete stops with an error instead of trying a later key column.
            if (column.GetIsKey()) {
              if (args.GetVariable(columnName) != null) {
                itemId = args.GetVariable(columnName);
                break;
              }
              else {
                throw ErrorMessages.CreateError("SharePoint Exception", string.Format("Specify the {0} to delete data from {1}.",
                                                                                      columnName, table));
              }
            }
          }
        }
        catch (Exception ex) {
          error = ex;
          throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(error));
        }
        // itemid is only set here. Its initial empty value is sent only if no column is marked as
        // a key.
        RequestData.SetValue("itemid", itemId);
        // fileref is optional and is passed on only when it is non-empty, so document-library
        // items can be addressed by file reference.
        if (!StringHelper.IsNullOrEmpty(args.GetVariable("fileref"))) {
          RequestData.SetValue("fileref", args.GetVariable("fileref"));
        }
        RequestData.SetValue("list", listName);
        args.CallWithInput(new DeleteItemCall(),
                           RequestData);
      }
      else {
        // In the batch path, the results that CollectResult gathered while ExecuteBatch ran are
        // handed over as update responses.
        ProcessUpdateResponse(PendingErrors);
      }
    }
    
    /// <summary>
    /// Builds the metadata text that describes this operation's inputs and outputs.
    /// </summary>
    public string BuildDescription() {
      CamlStringBuilder builder = new CamlStringBuilder();
      builder.Append("<mirorel:info                     desc='Deletes am item from the SharePoint list.'>");
      builder.Append("<input name='Id'              desc='The Id of the list item to be deleted.' />");
      builder.Append("<input name='FileRef'         desc='A reference to the file to delete if deleting items from a document library.' />");
      builder.Append("<output name='*'              desc='The results from the delete operation.' />");
      builder.Append("</mirorel:info>");
      return builder.ToString();
    }
    
    /// <summary>
    /// Called once per result produced by the invoked activity or batch. Each result is queued in
    /// PendingErrors for later processing.
    /// </summary>
    public void CollectResult(BuilderState state) {
      PropertyBag result = state.GetResult();
      PendingErrors.Add(result);
    }
  }
}

namespace ODataProvider {
  /// <summary>
  /// Inserts a list item, built from every writable column the caller supplies a value for.
  /// </summary>
  class InsertListItemOperation: BatchOperation, ConnectionCommandBase, ScriptSource {
    public void Execute(CommandArguments args) {
      Initialize(args);
      const string operationName = "spsInsert";
      // The id argument is optional and is forwarded as-is, including null.
      string itemId = args.GetVariable("id");
      string table = args.GetVariable("table");
      bool handled;
      string listName;
      TableInfoList tables;
      Exception error;
      EvdeFen.Sql.ColumnInfo[] columns;
      EvdeFen.Sql.ColumnInfo column;
      string columnName;
      // Only the table is required. Columns are checked one by one below.
      if (table == null) {
        throw ErrorMessages.CreateError("Insert", "The list in which the item is to be inserted must be specified.");
      }
      handled = false;
      // A batch that takes the command skips the single insert request built below.
      handled = ExecuteBatch(operationName, this);
      if (!handled) {
        listName = null;
        try {
          tables = new TableInfoList(Connection.GetTables(null,
                                                          null,
                                                          null));
          if (tables.Contains(table)) {
            listName = tables.GetExtraInfo6(table, "internaltablename");
          }
        }
        catch (Exception ex) {
          error = ex;
          throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(error));
        }
        RequestData.SetValue("id", itemId);
        RequestData.SetValue("list", listName);
        try {
          // Removes the name, value and format entries left over from earlier use of RequestData,
          // so that only this insert's columns follow.
          RequestData.Remove("name");
          RequestData.Remove("value");
          RequestData.Remove("format");
          columns = ColumnProvider.GetColumns(Connection,
                                              table);
          foreach (EvdeFen.Sql.ColumnInfo columnItem in columns) {
            column = columnItem;
            columnName = column.GetColumnName();
            // Read-only columns and columns without an argument are skipped. An insert with no
            // usable column still calls the activity, with only id and list set.
            if (!column.GetIsReadonly() && args.GetVariable(columnName) != null) {
              // Each kept column adds a name#, value# and format# entry, using its internal column
              // name, the given value and its data type as text.
              RequestData.SetValue("name#", column.GetExtraInfo("internalcolumnname"));
              RequestData.SetValue("value#", args.GetVariable(columnName));
              RequestData.SetValue("format#", column.GetDataType() + "");
            }
          }
        }
        catch (Exception ex) {
          error = ex;
          throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(error));
        }
        // The activity reads the list, id and the column entries set above.
        args.CallWithInput(new AddListItemActivity(),
                           RequestData);
      }
      else {
        ProcessUpdateResponse(PendingErrors);
      }
    }
    
    public string BuildDescription() {
      CamlStringBuilder builder = new CamlStringBuilder();
      builder.Append("<mirorel:info                     desc='Insert an item in the SharePoint list.'>");
      builder.Append("<input name='*'               desc='The columns to be updated.' />");
      builder.Append("<output name='*'              desc='The Id and other results from the insert.' />");
      builder.Append("</mirorel:info>");
      return builder.ToString();
    }
    
    /// <summary>
    /// Queues each result the activity returns for ProcessUpdateResponse in the batch path.
    /// </summary>
    public void CollectResult(BuilderState state) {
      PropertyBag result = state.GetResult();
      PendingErrors.Add(result);
    }
  }
}

namespace ODataProvider {
  /// <summary>
  /// Runs a named operation ("operationname"). It first resolves library and list arguments to
  /// SharePoint names, then pushes each returned result as a row, stopping at the query's LIMIT
  /// page.
  /// </summary>
  class OperationExecutor: BatchOperation, ConnectionCommandBase, ScriptSource {
    /// <summary>
    /// Maps an operation name to a new instance of the command that carries it out. Matching is
    /// exact and case-sensitive. A null name throws NullReferenceException from name.Equals.
    /// </summary>
    public static ConnectionCommandBase CreateOperation(string name) {
      ConnectionCommandBase operation = null;
      if (name.Equals("spsListDocuments")) {
        operation = new ListDocumentsActivity();
      }
      else if (name.Equals("spsListItems")) {
        operation = new ListItemsActivity();
      }
      else if (name.Equals("spsAddFolder")) {
        operation = new AddFolderOperation();
      }
      else if (name.Equals("spsDescribeList")) {
        operation = new ListColumnsAction();
      }
      else if (name.Equals("spsListLists")) {
        operation = new ListSiteListsActivity();
      }
      else if (name.Equals("spsListRoles")) {
        operation = new ListRoles();
      }
      else if (name.Equals("spsAddRoles")) {
        operation = new ListDomainsActivity();
      }
      else if (name.Equals("spsUpdateRole")) {
        operation = new UpdateRole();
      }
      else if (name.Equals("spsDeleteRole")) {
        operation = new DeleteRoleCall();
      }
      else if (name.Equals("spsUpdateItem")) {
        operation = new UpdateListItem();
      }
      else if (name.Equals("spsUploadDocument")) {
        operation = new UploadDocument();
      }
      else if (name.Equals("spsDownloadDocument")) {
        operation = new DownloadLibraryDocumentAction();
      }
      else if (name.Equals("spsCheckInDocument")) {
        operation = new CheckInDocumentActivity();
      }
      else if (name.Equals("spsCheckOutDocument")) {
        operation = new CheckOutDocument();
      }
      else if (name.Equals("spsCopyDocument")) {
        operation = new CopyDocument();
      }
      else if (name.Equals("spsDeleteDocument")) {
        operation = new DeleteDocumentCall();
      }
      else if (name.Equals("spsListUsers")) {
        operation = new ListUsers();
      }
      else if (name.Equals("spsAddUsersToGroup")) {
        operation = new AddUsersToGroupActivity();
      }
      else if (name.Equals("spsAddUsersToRole")) {
        operation = new AddUsersToRoleActivity();
      }
      else if (name.Equals("spsUpdateUser")) {
        operation = new UpdateUser();
      }
      else if (name.Equals("spsDeleteUser")) {
        operation = new DeleteUserCall();
      }
      else if (name.Equals("spsDeleteUserFromGroup")) {
        operation = new DeleteUserFromGroupCall();
      }
      else if (name.Equals("spsDeleteUserFromRole")) {
        operation = new DeleteUserFromRoleCall();
      }
      else if (name.Equals("spsAddAttachment")) {
        operation = new AddListItemAttachmentOperation();
      }
      else if (name.Equals("spsListAttachments")) {
        operation = new ListAttachmentsActivity();
      }
      else if (name.Equals("spsDeleteAttachment")) {
        operation = new DeleteAttachmentCall();
      }
      else if (name.Equals("spsDiscardCheckOutDocument")) {
        operation = new DiscardCheckoutAction();
      }
      else if (name.Equals("spsListVersions")) {
        operation = new ListFileVersions();
      }
      else if (name.Equals("spsGetOnlineCookie")) {
        operation = new SharePointCookieActivity();
      }
      else if (name.Equals("spsListGroups")) {
        operation = new ListGroupsActivity();
      }
      else if (name.Equals("spsAddGroups")) {
        operation = new AddGroupActivity();
      }
      else if (name.Equals("spsUpdateGroup")) {
        operation = new UpdateGroup();
      }
      else if (name.Equals("spsDeleteGroup")) {
        operation = new DeleteGroupCall();
      }
      else if (name.Equals("spsDownloadAttachment")) {
        operation = new DownloadItemAction();
      }
      else if (name.Equals("spsListSubSites")) {
        operation = new GetSubsite();
      }
      else if (name.Equals("spsAddList")) {
        operation = new CreateListActivity();
      }
      else if (name.Equals("spsAddListColumn")) {
        operation = new AddListColumnActivity();
      }
      else if (name.Equals("spsUpdateList")) {
        operation = new UpdateList();
      }
      else if (name.Equals("spsUpdateListColumn")) {
        operation = new UpdateListColumn();
      }
      else if (name.Equals("spsDeleteList")) {
        operation = new DeleteListCall();
      }
      else if (name.Equals("spsDeleteListColumn")) {
        operation = new DeleteListColumnCall();
      }
      else if (name.Equals("spsListPermissions")) {
        operation = new ObjectPermissionsActivity();
      }
      else {
        // Any name not listed above is rejected with a CompileException carrying the code
        // "operation".
        throw new CompileException("operation", "The operation [" + name + "] has not been mapped.");
      }
      return operation;
    }
    
    /// <summary>
    /// Library and list arguments are resolved before the operation runs. RequestData values set
    /// here are what the created operation receives.
    /// </summary>
    public void Execute(CommandArguments args) {
      Initialize(args);
      // A missing library becomes empty, so the library lookup below is skipped.
      string library = args.GetVariable("library") == null ? "" : args.GetVariable("library");
      string folder = "";
      // Splits at the first slash only when it is neither the first nor the last character.
      // "Docs/Reports/Q1" gives library "Docs" and folder "Reports/Q1". "/Docs" and "Docs/" stay
      // whole, with no folder.
      if (library.IndexOf("/") > 0 && library.IndexOf("/") < library.Length - 1) {
        folder = TextHelper.Substring(library, library.IndexOf("/") + 1);
        library = TextHelper.Substring(library, 0, library.IndexOf("/"));
      }
      if (!StringHelper.IsNullOrEmpty(library)) {
        try {
          TableInfoList tables = new TableInfoList(Connection.GetTables(null,
                                                                        null,
                                                                        null));
          // Only document libraries with a default view URL are rewritten. Any other table leaves
          // the library argument as given, without a RequestData entry.
          if (tables.Contains(library.ToLower())) {
            if ("DocumentLibrary".Equals(tables.GetExtraInfo6(library, "basetemplate")) && !StringHelper.IsNullOrEmpty(tables.GetExtraInfo6(library, "defaultviewurl"))) {
              string defaultViewUrl = tables.GetExtraInfo6(library, "defaultviewurl");
              // The library's URL name is taken from the default view URL: the text before
              // "/Forms", reduced to its last path segment unless it ends in a slash.
              if (defaultViewUrl.IndexOf("/Forms/") > 0) {
                library = TextHelper.Substring(defaultViewUrl, 1, defaultViewUrl.IndexOf("/Forms"));
                if (library.IndexOf("/") > -1 && !library.EndsWith("/")) {
                  library = TextHelper.Substring(library, library.LastIndexOf("/") + 1);
                }
                // A folder split off above is appended again after the resolved library name.
                if (folder.Length > 0) {
                  library = library + "/" + folder;
                }
                RequestData.SetValue("library", library);
              }
            }
          }
        }
        catch (Exception ex) {
          Exception error = ex;
          throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(error));
        }
      }
      // For a list argument, RequestData gets the table as given under "table", and its internal
      // name under "list" when the metadata knows it.
      string list = args.GetVariable("list");
      if (!StringHelper.IsNullOrEmpty(list)) {
        RequestData.SetValue("table", list);
        try {
          TableInfoList tables = new TableInfoList(Connection.GetTables(null,
                                                                        null,
                                                                        null));
          if (tables.Contains(list.ToLower())) {
            RequestData.SetValue("list", tables.GetExtraInfo6(list.ToLower(), "internaltablename"));
          }
        }
        catch (Exception ex) {
          Exception error = ex;
          throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(error));
        }
      }
      // UPDATE, DELETE or INSERT statements that carry a SELECT are refused before the operation
      // runs.
      if (HasSubSelect()) {
        string tableName = Query.GetStatement().GetTableName();
        throw ErrorMessages.CreateError("SharePoint Exception", ErrorMessages.FormatMessage("The batch operation is not supported for the '{0}' table.", tableName));
      }
      string operationName = args.GetVariable("operationname");
      // Any paging token from the previous call (rows@next) is passed on as nextpage, so the
      // operation can continue from that page.
      RequestData.SetValue("nextpage", RequestData.GetValue("rows@next"));
      // PendingErrors is cleared so that only this call's results are turned into rows.
      PendingErrors.Clear();
      // The created operation reports each result through CollectResult on this instance.
      args.CallWithCallback(OperationExecutor.CreateOperation(operationName),
                            RequestData,
                            this);
      // limit keeps its initial -1 unless the query has a LIMIT expression. With -1, no page
      // number stops ApplyPaging early.
      if (Query != null && Query.GetSelect() != null && Query.GetSelect().GetLimitExpr() != null) {
        limit = Query.GetSelect().GetLimit();
      }
      // Rows are pushed only after the operation has finished and every result has been collected.
      ApplyPaging();
    }
    
    /// <summary>
    /// Pushes each collected result to the context as a row. The result's nextpage value is stored
    /// in rows@next, which a later Execute sends back as nextpage.
    /// </summary>
    public void ApplyPaging() {
      int index = 0;
      while (index < PendingErrors.Size()) {
        PropertyBag source = (PropertyBag)PendingErrors.ItemAt(index);
        // The result's properties are copied onto the context's current work item before each
        // push.
        PropertyBag target = Context.GetWorkItem().GetResult();
        target.CopyFrom(source.GetProperties());
        // A nextpage value with two newline-separated parts carries a page number in its second
        // part. For example, "token\n5" with a LIMIT of 5 pushes this row and ends the loop
        // without setting rows@next.
        if (!StringHelper.IsNullOrEmpty(source.Get("nextpage"))) {
          string[] parts = StringHelper.Split(source.Get("nextpage"), "\n");
          if (parts.Length == 2) {
            int page = StringHelper.ToInt(parts[1]);
            if (page == limit) {
              Context.PushResult();
              break;
            }
          }
        }
        // Rows that do not reach the limit record their nextpage as rows@next. An empty value is
        // stored too.
        Context.SetProperty("rows@next", source.Get("nextpage"));
        Context.PushResult();
        ++index;
      }
    }
    
    /// <summary>
    /// Builds the metadata text that declares operationname as the only required input.
    /// </summary>
    public string BuildDescription() {
      CamlStringBuilder builder = new CamlStringBuilder();
      builder.Append("<mirorel:info                     desc='Executes a stored procedure.'>");
      builder.Append("<input name='operationname'   desc='The name of the operation being executed.' required='true' />");
      builder.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
      builder.Append("<output name='id'             desc='Id of the returned entity.' />");
      builder.Append("<output name='*'              desc='Entities may be returned with many values.' />");
      builder.Append("</mirorel:info>");
      return builder.ToString();
    }
    
    /// <summary>
    /// Collects each result of the dispatched operation for ApplyPaging.
    /// </summary>
    public void CollectResult(BuilderState state) {
      PropertyBag result = state.GetResult();
      PendingErrors.Add(result);
    }
    
    /// <summary>
    /// Tells whether the parsed query is an update, delete or insert whose statement includes a
    /// SELECT. With no query, or any other statement kind, it returns false.
    /// </summary>
    private bool HasSubSelect() {
      bool hasSelect;
      if (Query != null) {
        if (Query.GetUpdate() != null) {
          hasSelect = (Query.GetUpdate().GetSelect() != null);
        }
        else if (Query.GetDelete() != null) {
          hasSelect = (Query.GetDelete().GetSelect() != null);
        }
        else if (Query.GetInsert() != null) {
          hasSelect = (Query.GetInsert().GetSelect() != null);
        }
        else {
          hasSelect = false;
        }
      }
      else {
        hasSelect = false;
      }
      return hasSelect;
    }
    
    /// <summary>
    /// Holds the LIMIT of the current query, or -1 when there is none.
    /// </summary>
    private int limit = -1;
  }
}

namespace ODataProvider {
  /// <summary>
  /// Chooses the select path: tables whose metadata marks them as version views go to
  /// RestSelectOperation, and all others go to ListQueryOperation.
  /// </summary>
  class SelectRouter: ConnectionCommandBase {
    public void Execute(CommandArguments args) {
      EvdeFen.Sql.SqlParser parser = (EvdeFen.Sql.SqlParser)args.GetContextProperty("query");
      EvdeFen.Sql.SqlTable sqlTable = parser.GetStatement().GetTable();
      SharePointConnection2 connection = (SharePointConnection2)args.GetContextProperty("connection");
      string table = args.GetVariable("table");
      TableInfoList tables = connection.ListTablesAndViews(sqlTable.GetCatalog(),
                                                           sqlTable.GetSchema(),
                                                           table,
                                                           true);
      // A missing or unparseable isversionview value counts as false, so such tables take the list
      // query path.
      bool isVersionView = tables.Contains(table) && StringHelper.ToBool(tables.GetExtraInfo6(table, "isversionview"), false);
      if (isVersionView) {
        args.InvokeOperation(new RestSelectOperation());
      }
      else {
        args.InvokeOperation(new ListQueryOperation());
      }
    }
    
    public string BuildDescription() {
      CamlStringBuilder builder = new CamlStringBuilder();
      builder.Append("<mirorel:info                     desc='Executes a stored procedure.'>");
      builder.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
      builder.Append("<output name='*'              desc='Entities may be returned with many values.' />");
      builder.Append("</mirorel:info>");
      return builder.ToString();
    }
  }
}

namespace ODataProvider {
  /// <summary>
  /// Selects version rows of a version-view table. It does this one item at a time, either for the
  /// id given or for every item id in the underlying list.
  /// </summary>
  class RestSelectOperation: BatchOperation, ConnectionCommandBase, ScriptSource {
    public void Execute(CommandArguments args) {
      Initialize(args);
      EvdeFen.Sql.SqlTable sqlTable = Query.GetStatement().GetTable();
      EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> sqlColumns = Query.GetStatement().GetColumns();
      ItemCollection<string> selectedColumns = new ItemCollection<string>();
      bool selectAll = false;
      // A wildcard column selects every column. Named columns are kept in lower case so they can
      // match the column names below. Other column kinds are ignored.
      foreach (EvdeFen.Sql.SqlColumn sqlColumn in sqlColumns) {
        if (sqlColumn is EvdeFen.Sql.SqlWildcardColumn)  {
          selectAll = true;
          continue;
        }
        if (sqlColumn is EvdeFen.Sql.SqlGeneralColumn) {
              selectedColumns.Add(StringHelper.ToLowerCase(sqlColumn.GetColumnName()));
        }
      }
      string table = args.GetVariable("table");
      TableInfoList tables = Connection.ListTablesAndViews(sqlTable.GetCatalog(),
                                                           sqlTable.GetSchema(),
                                                           table,
                                                           true);
      // The version view maps to its underlying list through originaltablename and
      // originaltableid. Any other table is refused.
      if (tables.Contains(table) && StringHelper.ToBool(tables.GetExtraInfo6(table, "isversionview"), false)) {
        RequestData.SetValue("originaltablename", tables.GetExtraInfo6(table, "originaltablename"));
        RequestData.SetValue("listid", tables.GetExtraInfo6(table, "originaltableid"));
        string id = args.GetVariable("id");
        ItemCollection<string> ids;
        // Without an id argument, every item's id is fetched first, and the versions query then
        // runs once per item.
        if (StringHelper.IsNullOrEmpty(id)) {
          ids = GetAllIds();
        }
        else {
          ids = new ItemCollection<string>();
          ids.Add(id);
        }
        QueryVersions(args,
                      sqlTable,
                      ids,
                      selectedColumns,
                      selectAll);
      }
      else {
        throw ErrorMessages.CreateError("SharePoint Exception", "The '{0}' table is not supported in REST API.",
                                        table);
      }
    }
    
    public string BuildDescription() {
      CamlStringBuilder builder = new CamlStringBuilder();
      builder.Append("<mirorel:info                     desc='Executes a stored procedure.'>");
      builder.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
      builder.Append("<output name='*'              desc='Entities may be returned with many values.' />");
      builder.Append("</mirorel:info>");
      return builder.ToString();
    }
    
    /// <summary>
    /// Sends the column list and runs the versions activity once for each item id. After each call,
    /// the results are written as rows before the next id starts.
    /// </summary>
    private void QueryVersions(CommandArguments args, EvdeFen.Sql.SqlTable sqlTable, ItemCollection<string> ids, ItemCollection<string> selectedColumns, bool selectAll) {
      var columnIndexes = new NameValueStore();
      NameValueStore internalNames = new NameValueStore();
      string edition = RequestData.GetValue("edition");
      // Edition values "sharepointonline" and "online" select ItemVersionsAction, and any other
      // value selects ItemVersionFieldsAction.
      bool isOnline = edition.Equals("sharepointonline") || edition.Equals("online");
      int columnIndex = 0;
      try {
        EvdeFen.Sql.ColumnInfo[] columns = ColumnProvider.GetColumns(Connection,
                                                                   sqlTable.GetCatalog(),
                                                                   sqlTable.GetSchema(),
                                                                   sqlTable.GetName());
        foreach (EvdeFen.Sql.ColumnInfo column in columns) {
          // A column's field name is its internal column name when one is set, otherwise its
          // display column name.
          string fieldName = StringHelper.Coalesce(column.GetExtraInfo("internalcolumnname"), column.GetColumnName());
          string internalName = StringHelper.ToLowerCase(fieldName);
          // A second column with the same lower-case internal name is stored with "_id" appended,
          // so both can be matched in results. For example, two "author" columns become "author"
          // and "author_id".
          if (internalNames.ContainsKey(internalName)) {
            internalName = internalName + "_id"; }
          internalNames.Put(internalName,
                            column.GetColumnName());
          columnIndexes.Put(column.GetColumnName(),
                            columnIndex);
          RequestData.SetValue("internalname#", internalName);
          // Every column is sent as an internalname# entry, but only selected columns (or all of
          // them, for a wildcard) are sent as fieldName# entries.
          if (selectAll) {
            RequestData.SetValue("fieldName#", fieldName);
          }
          else if (selectedColumns.Contains(column.GetColumnName().ToLower())) {
            RequestData.SetValue("fieldName#", fieldName);
          }
          ++columnIndex;
        }
      }
      catch (Exception error) {
        throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(error));
      }
      // columnIndexes and internalNames are built once and reused for every item id.
      for (int index = 0; index < ids.Size(); ++index) {
        RequestData.SetValue("itemid", ids.Get(index));
        // Clearing PendingErrors before each call keeps one item's results from being written
        // again with the next item.
        PendingErrors.Clear();
        if (isOnline) {
          args.CallWithCallback(new ItemVersionsAction(),
                                RequestData,
                                this);
        }
        else {
          args.CallWithCallback(new ItemVersionFieldsAction(),
                                RequestData,
                                this);
        }
        WriteRows(columnIndexes, internalNames);
      }
    }
    
    /// <summary>
    /// Turns each collected result into a row whose width is the table's column count. Values go to
    /// the position of the column whose internal name matches.
    /// </summary>
    private void WriteRows(NameValueStore columnIndexes, NameValueStore internalNames) {
      for (int index = 0; index < PendingErrors.Size(); ++index) {
        EventQueue row = new EventQueue();
        // Cells that no result value fills stay unset.
        row.Resize(columnIndexes.GetCount());
        Context.GetWorkItem().SetColumnMap(columnIndexes);
        PropertyBag item = (PropertyBag)PendingErrors.ItemAt(index);
        EventQueue names = item.GetNames("");
        for (int nameIndex = 0; nameIndex < names.Size(); ++nameIndex) {
          string name = (string)names.ValueAt(nameIndex);
          // The first four characters of each result name are dropped before it is compared with
          // the internal names recorded in QueryVersions.
          string internalName = TextHelper.Substring(name, 4);
          string columnName, value;
          if (internalNames.ContainsKey(internalName)) {
            columnName = (string)internalNames.Get(internalName);
            value = item.Get(name);
            // Null values are skipped, so their cells stay unset rather than being written as
            // null.
            if (value == null) {
              continue;
            }
            if (columnIndexes.ContainsKey(columnName)) {
              row.SetAt((int)columnIndexes.Get(columnName),
                        value);
            }
          }
        }
        // The row is set on the work item and pushed once per result, so each version becomes one
        // output row.
        Context.GetWorkItem().SetRow(row);
        Context.PushResult();
      }
    }
    
    public void CollectResult(BuilderState state) {
      PropertyBag result = state.GetResult();
      PendingErrors.Add(result);
    }
    
    /// <summary>
    /// Collects the ID of every item in the underlying list by running a list-items query that asks
    /// only for the ID field.
    /// </summary>
    private ItemCollection<string> GetAllIds() {
      // This rewrites list, fields and the first internalname entry in RequestData. It runs before
      // QueryVersions sets its own internalname entries.
      RequestData.SetValue("list", RequestData.GetValue("originaltablename"));
      RequestData.SetValue("fields", "ID");
      RequestData.SetValueAt("internalname", "ID", 0);
      IdCollector collector = new IdCollector();
      // The query runs with its own collector, so PendingErrors is not touched.
      Context.CallWithCallback(new ListItemsActivity(),
                               RequestData,
                               collector);
      return collector.GetIds();
    }
    
    /// <summary>
    /// Gathers the default value of each result it receives, which is the ID field requested by
    /// GetAllIds.
    /// </summary>
    sealed class IdCollector: ScriptSource {
      public void CollectResult(BuilderState state) {
        ids.Add(state.GetValue(""));
      }
      
      public ItemCollection<string> GetIds() {
        return ids;
      }
      
      private ItemCollection<string> ids = new ItemCollection<string>();
    }
  }
}
