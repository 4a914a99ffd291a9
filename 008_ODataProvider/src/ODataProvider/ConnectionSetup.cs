/*
 * Turns connection-string properties into request settings for SharePoint list operations and runs
 * several of those operations. ApplyConnectionProperties copies connection values into a request's
 * property set and picks an auth scheme; for SharePoint Online it reuses a persisted session
 * cookie or gets a new one. DocumentCopyOperation copies a document and can then read chosen
 * metadata columns from the source item and write them onto the copy. Its single callback uses a
 * flag to tell copy results apart from metadata rows. BatchOperation holds request state that
 * Initialize must fill first, turns a bulk insert, update or delete over a temporary table into
 * one indexed request, and records per-item update results. SchemaGenerator fetches a list's
 * columns and writes a schema script for that list inside a chosen folder.
 */
using EvdeFen.Sql;
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;

namespace ODataProvider {
  /// <summary>
  /// Stateless helpers that other commands call before sending a request, so that every request
  /// carries the same auth, site and cookie settings.
  /// </summary>
  internal class ConnectionSetup{
    /// <summary>
    /// Order matters here: the auth scheme is set first, then replaced with NONE when an auth
    /// cookie or access token is given, and the Online block at the end can set it again. For
    /// stsurl, user and password, a value already in properties wins over the connection's value.
    /// For url, ssodomain and most other keys, the connection's value overwrites whatever is there.
    /// An Online connection with no token, no cookie, no SSO and no user-plus-password throws
    /// before any request is sent.
    /// </summary>
    public static void ApplyConnectionProperties(CommandArguments args, BuilderState properties, SharePointConnection2 conn) {
      // Flags gathered while copying properties; the Online checks at the end rely on them, so
      // they must be set before that block runs.
      bool useSso = false;
      bool hasPassword = false;
      bool hasAccessToken = false;
      string authScheme = "";
      // The connection's url is stored under the key siteurl, always replacing any value already
      // present.
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("url"))) {
        properties.PutValue("siteurl", conn.GetConnectionProperty("url"));
      }
      // Fill-if-empty: an stsurl already supplied, for example from the command's own variables,
      // is kept and the connection value is only a fallback.
      if (StringHelper.IsNullOrEmpty(properties.GetValue("stsurl")) && !StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("stsurl"))) {
        properties.PutValue("stsurl", conn.GetConnectionProperty("stsurl"));
      }
      if (StringHelper.IsNullOrEmpty(properties.GetValue("user")) && !StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("user"))) {
        properties.PutValue("user", conn.GetConnectionProperty("user"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ssodomain"))) {
        properties.PutValue("ssodomain", conn.GetConnectionProperty("ssodomain"));
      }
      // The raw text is stored as given, while useSso holds its parsed form; text that does not
      // parse gives false through the default argument.
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("usesso"))) {
        properties.PutValue("usesso", conn.GetConnectionProperty("usesso"));
        useSso = StringHelper.ToBool(conn.GetConnectionProperty("usesso"), false);
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("authscheme"))) {
        // Upper-cased so that matching does not depend on case; KERBEROSDELEGATION is stored under
        // the scheme name PROPRIETARY.
        authScheme = conn.GetConnectionProperty("authscheme").ToUpper();
	    if (authScheme.Equals("KERBEROSDELEGATION")) {
		  authScheme = "PROPRIETARY";
	    }
        properties.PutValue("authscheme", authScheme);
        // SSO is only accepted with NTLM or NEGOTIATE. The check runs only when a scheme is given,
        // so usesso with no authscheme passes here.
        if (useSso && (!authScheme.Equals("NTLM") && !authScheme.Equals("NEGOTIATE"))) {
          throw ErrorMessages.CreateError("SharePoint Exception", "To perform Single Sign On, you must use the NTLM or NEGOTIATE Auth Scheme.", new object[0]);
        }
      }
      // A password already in properties counts as present and is not overwritten; otherwise the
      // connection's password is copied. Both paths set hasPassword for the Online check below.
      if (!StringHelper.IsNullOrEmpty(properties.GetValue("password"))) {
        hasPassword = true;
      } else {
        if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("password"))) {
          properties.PutValue("password", conn.GetConnectionProperty("password"));
          hasPassword = true;
        }
      }
      // An auth cookie or access token makes the request authenticate with that credential, so the
      // scheme is forced to NONE, replacing any scheme set above.
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("authcookie"))) {
        properties.PutValue("authscheme", "NONE");
		    properties.PutValue("cookies", conn.GetConnectionProperty("authcookie"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("accesstoken"))) {
        properties.PutValue("authscheme", "NONE");
		    properties.PutValue("accesstoken", conn.GetConnectionProperty("accesstoken"));
        hasAccessToken = true;
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("kerberostoken"))) {
        properties.PutValue("kerberostoken", conn.GetConnectionProperty("kerberostoken"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("kerberosspn"))) {
        properties.PutValue("kerberosspn", conn.GetConnectionProperty("kerberosspn"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("accesstoken"))) {
        properties.PutValue("accesstoken", conn.GetConnectionProperty("accesstoken"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("oauthclientid"))) {
        properties.PutValue("client_id", conn.GetConnectionProperty("oauthclientid"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("oauthclientsecret"))) {
        properties.PutValue("client_secret", conn.GetConnectionProperty("oauthclientsecret"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("callbackurl"))) {
        properties.PutValue("callbackurl", conn.GetConnectionProperty("callbackurl"));
      }
      // folderoption defaults to RecursiveAll when the connection gives none, so every request
      // carries a value for it.
      if (StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("folderoption"))) {
        properties.PutValue("folderoption", "RecursiveAll");
      } else {
        properties.PutValue("folderoption", conn.GetConnectionProperty("folderoption"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("usesystemsspi"))) {
        properties.PutValue("usesystemsspi", conn.GetConnectionProperty("usesystemsspi"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("usedisplaynames"))) {
        properties.PutValue("usedisplaynames", conn.GetConnectionProperty("usedisplaynames"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("createmultilookupidcolumns"))) {
        properties.PutValue("createmultilookupidcolumns", conn.GetConnectionProperty("createmultilookupidcolumns"));
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("_subsite"))) {
        properties.PutValue("_subsite", conn.GetConnectionProperty("_subsite"));
      }
      ColumnProvider.c(properties, conn);
      // A non-empty _userconnection value is passed on under the key ConnectionId.
      string userConnection = conn.GetConnectionProperty("_userconnection");
      if (!StringHelper.IsNullOrEmpty(userConnection)) {
        properties.PutValue("ConnectionId", userConnection);
      }
      if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("sharepointedition"))) {
        // Normalized to lower case with spaces removed, so "SharePoint Online", "sharepointonline"
        // and "Online" all reach the Online branch.
        string edition = conn.GetConnectionProperty("sharepointedition").ToLower();
        edition = edition.Replace(" ", "");
        properties.PutValue("edition", edition);
        if (edition.Equals("sharepointonline") || edition.Equals("online")) {
          // This reads the connection's own authscheme, not the upper-cased copy stored above. An
          // empty value or exactly "NTLM" becomes BASIC, and because this runs last it also
          // replaces a NONE set for a cookie or token.
          if (StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("authscheme")) || conn.GetConnectionProperty("authscheme").Equals("NTLM")) {
            properties.PutValue("authscheme", "BASIC");
          }
          // A session cookie is only needed when neither an access token nor an auth cookie was
          // supplied.
          if (!hasAccessToken && StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("authcookie"))) {
            // Without SSO, both a user and a password are required: the user must be set on the
            // connection, while the password may come from either source.
            if (!useSso && !(!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("user")) && hasPassword)) {
              throw ErrorMessages.CreateError("SharePoint Exception", "You must either set an auth cookie or specify a username and password to connect to SharePoint Online.", new object[0]);
            }
            // "old" means there is no stored expiry or it is at most 30 minutes away, so a new
            // session cookie is obtained. Otherwise the persisted cookie is reused.
            if (GetCookieExpiryState(args).Equals("old")) {
              // The new cookie and its expiry are put on the request and also persisted on the
              // connection as _persist_authcookie and _persist_expires. Later calls can then reuse
              // them until they near expiry.
              SessionCookieSetter cookieSetter = new SessionCookieSetter();
              cookieSetter.ApplySession(args, properties);
              try {
                properties.PutValue("cookies", cookieSetter.CookieValue);
                conn.SetConnectionProperty("_persist_authcookie", cookieSetter.CookieValue);
              } catch (Exception) {
                // A failure while storing the value is reported as a SharePoint error naming the
                // property and the value that could not be set.
                throw ErrorMessages.CreateError("SharePoint Exception", "Connection set property error, Property: {0} , Value: {1}", new object[]
                {
                  "_persist_authcookie",
                  cookieSetter.CookieValue
                });
              }
              try {
                properties.PutValue("expires", cookieSetter.Expires);
                conn.SetConnectionProperty("_persist_expires", cookieSetter.Expires);
              } catch (Exception) {
                throw ErrorMessages.CreateError("SharePoint Exception", "Connection set property error, Property: {0} , Value: {1}", new object[]
                {
                  "_persist_expires",
                  cookieSetter.Expires
                });
              }
            } else {
              // Reuses the cookie persisted by an earlier call; GetCookieExpiryState has already
              // confirmed its stored expiry is more than 30 minutes ahead.
              properties.PutValue("cookies", conn.GetConnectionProperty("_persist_authcookie"));
            }
          }
        }
      }
    }
      
    /// <summary>
    /// Reads the connection from the command context rather than taking it as a parameter. The
    /// stored expiry is compared as whole minutes since the Unix epoch. Example: with now at
    /// 1,000,000 minutes, an expiry of 1,000,045 gives 45 &gt; 30 and "new", while 1,000,030 gives
    /// exactly 30 and "old".
    /// </summary>
    public static string GetCookieExpiryState(CommandArguments args) {
      SharePointConnection2 connection = (SharePointConnection2)args.GetContextProperty("connection");
      // Defaults to "old", so a missing expiry always makes the caller fetch a fresh cookie.
      string state = "old";
      if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_persist_expires"))) {
        long expires = long.Parse(connection.GetConnectionProperty("_persist_expires"));
        // Current UTC time converted to minutes since 1970-01-01 and truncated to a whole number,
        // so it matches the unit of the stored expiry.
        long now = (long)TimeSpan.FromTicks(DateTime.UtcNow.Ticks - new DateTime(1970, 1, 1).Ticks).TotalMinutes;
        // The 30-minute margin renews the cookie before it lapses, rather than letting a request
        // fail on an expired session.
        if (expires - now > 30L) {
          state = "new";
        } else {
          state = "old";
        }
      }
      return state;
    }
  } internal class DocumentCopyOperation : ConnectionCommandBase, ScriptSource {
    /// <summary>
    /// The row delivered to the callback after the copy has finished; GetMetadataValues reads the
    /// chosen column values from it.
    /// </summary>
    private BuilderState metadataRow;
    private string documentId = "";
    /// <summary>
    /// Switches HandleResult between two roles. While false, rows are copy results pushed to the
    /// caller; once true, rows are kept as metadata from the later select.
    /// </summary>
    private bool copyCompleted = false;
    private CommandArguments context;
    private bool returnId = false;
    /// <summary>
    /// Callback for both requests made by this class. A copy result sets result on the context,
    /// records the new ID for the metadata update, and with ReturnID also exposes the item's
    /// identity fields, then pushes one output row.
    /// </summary>
    public void HandleResult(BuilderState row) {
      if (!this.copyCompleted) {
        ArgumentWrapper wrapper = (ArgumentWrapper)row;
        PropertyBag values = wrapper.O();
        this.context.SetProperty("result", values.m("result"));
        // documentId is captured even when ReturnID is off, because the later metadata update
        // needs the copied item's ID.
        this.documentId = values.m("ID");
        if (this.returnId) {
          this.context.SetProperty("ID", this.documentId);
          this.context.SetProperty("_dlc_DocId", values.m("_dlc_DocId"));
          this.context.SetProperty("_dlc_DocIdUrl", values.m("_dlc_DocIdUrl"));
          this.context.SetProperty("vti_author", values.m("vti_author"));
          this.context.SetProperty("vti_etag", values.m("vti_etag"));
          this.context.SetProperty("FileRef", values.m("FileRef"));
        }
        this.context.PushResult();
      } else {
        // Each metadata row replaces the previous one, so if several items match the name, only
        // the last row delivered is kept.
        this.metadataRow = row;
      }
    }
    public string GetOutputName() {
      string result = null;
      return result;
    }
    /// <summary>
    /// Copies the named document to another library. When MetadataName is given, it then reads
    /// those columns from the source item and writes them onto the copy. The state fields are per
    /// call, so the instance is reused only in sequence.
    /// </summary>
    public void CopyDocument(CommandArguments args) {
      this.context = args;
	    string library = args.GetVariable("library");
	    SharePointConnection2 connection = (SharePointConnection2)args.GetContextProperty("connection");
      // The subsite comes from the library path. For example, "sub/Docs" sets _subsite to "sub",
      // and ApplyConnectionProperties later copies it into requests.
      connection.SetConnectionProperty("_subsite", BatchOperation.GetParentPath(library));
      // Reset before the copy call so that rows returned by the copy are handled as copy results.
      this.copyCompleted = false;
      BuilderState request = SessionFactory.CreateSession();
      // ReturnID is also requested whenever metadata must be carried over, since the update needs
      // the new item's ID even if the caller did not ask for it.
      this.returnId = StringHelper.ToBool(args.GetVariable("ReturnID"),false);
      int metadataCount = args.GetVariableIndex("MetadataName");
      if (this.returnId || metadataCount > 0) {
        request.PutValue("ReturnID", "True");
      }
      string newLibrary = args.GetVariable("NewLibrary");
      string documentName = args.GetVariable("DocumentName");
      request.PutValue("Library", library);
      request.PutValue("list", library);
      request.PutValue("DocumentName", documentName);
      request.PutValue("NewDocumentName", args.GetVariable("NewDocumentName"));
      request.PutValue("NewLibrary", newLibrary);
      request.PutValue("NewList", newLibrary);
      request.PutValue("operationname", "spsCopyDocument");
      ((BusItemCaller)args).CallWithCallback((ConnectionCommandBase)new OperationExecutor(), request, (ScriptSource)this);
      // Set after the copy call returns, so rows from the metadata select below go to metadataRow
      // instead of being pushed as results.
      this.copyCompleted = true;
      if (metadataCount > 0) {
        ValueList<string> metadataNames = new ValueList<string>();
        // A single MetadataName may hold one column name or a <Values> list of names. If splitting
        // throws, the raw text is used as one name. Several indexed MetadataName variables are
        // each taken as one name.
        if (metadataCount == 1) {
          string metadataName = args.GetVariable("MetadataName");
          try {
            string[] array = BatchOperation.SplitValues(args, metadataName);
            for (int j = 0; j < array.Length; j++) {
              metadataNames.Add(array[j]);
            }
          } catch (Exception) {
            metadataNames.Add(metadataName);
          }
        } else {
          for (int i = 0; i < metadataCount; i++) {
            metadataNames.Add(args.GetVariableAt("MetadataName", i));
          }
        }
        // Values are read from the source library by document name and written to the copy by the
        // ID captured in HandleResult.
        StringDictionary<string, string> metadata = this.GetMetadataValues(args, library, metadataNames, documentName);
        // The subsite is switched to the target library's parent before the update, because the
        // update request takes its subsite from the connection.
        connection.SetConnectionProperty("_subsite", BatchOperation.GetParentPath(newLibrary));
        BatchOperation.UpdateListItem(args, newLibrary, metadata, this.documentId);
      }
    }
          
    /// <summary>
    /// Builds a SELECT of the given columns from the library's leaf table where Name equals the
    /// document name. It runs that query with this instance as the callback and reads each column
    /// from the row saved in metadataRow. If no row arrives, metadataRow is still null and the
    /// failure is rethrown as a SharePoint error.
    /// </summary>
    private StringDictionary<string, string> GetMetadataValues(CommandArguments args, string library, ValueList<string> columns, string documentName) {
      StringDictionary<string, string> result;
      try {
        BuilderState request = SessionFactory.CreateSession();
        // Only the last path segment names the table; for example "sub/Docs" queries the table
        // "Docs".
        string tableName = BatchOperation.GetLeafName(library);
        request.PutValue("operationname", "spsListItems");
        request.PutValue("table", tableName);
        // The statement is written in the SQLite dialect, then parsed and placed on the context as
        // "query" for the select handler to read.
        SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder("Sqlite");
        sqlBuilder.SetStatement(new SqlSelectStatement(null));
        SqlTable sqlTable = new SqlTable(tableName);
        SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
        using (ColumnEnumerator<string> enumerator = columns.b()) {
          while (enumerator.MoveNext()) {
            string item = enumerator.Current;
            sqlCollection.Add(new SqlGeneralColumn(item));
          }
        }
        sqlBuilder.SetTable(sqlTable);
        sqlBuilder.SetColumns(sqlCollection);
        // Matching is by Name alone, with the document name bound as a string value rather than
        // spliced into the SQL text.
        sqlBuilder.SetCriteria(new SqlCriteria(new SqlGeneralColumn("Name"), ComparisonType.EQUAL, new SqlValueExpression(new SqlValue(SqlValueType.STRING, documentName))));
        args.SetContextValue("query", SqlParser.Parse(sqlBuilder.Build()));
        ((BusItemCaller)args).CallWithCallback((ConnectionCommandBase)new SelectRouter(), request, (ScriptSource)this);
        StringDictionary<string, string> values = new StringDictionary<string, string>();
        // Columns are read in the order they were requested, one value each, from the single saved
        // row.
        using (ColumnEnumerator<string> enumerator2 = columns.b()) {
          while (enumerator2.MoveNext()) {
            string item2 = enumerator2.Current;
            values.O(item2, this.metadataRow.GetValue(item2));
          }
        }
        result = values;
      } catch (Exception ex) {
        throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(ex), new string[0]);
      }
      return result;
    }
  } internal class BatchOperation {
    /// <summary>
    /// Query parameters and a CAML builder that Initialize sets up for use by derived operations.
    /// </summary>
    protected internal EvdeFen.Sql.QueryParameterCollection QueryParameters;
    protected internal CamlQueryBuilder StateStore;
    /// <summary>
    /// Must run before ExecuteBatch or ProcessUpdateResponse. It builds RequestData from the
    /// command variables, takes the connection, query and parameters from the context, and applies
    /// the connection's auth and site settings.
    /// </summary>
    protected internal void Initialize(CommandArguments args) {
	    this.Context = args;
	    this.RequestData = args.CreateItem();
	    StringHelper.jL(args.GetVariables(), this.RequestData, false);
	    this.Connection = (SharePointConnection2)args.GetContextProperty("connection");
	    this.Query = (EvdeFen.Sql.SqlParser)args.GetContextProperty("query");
      this.QueryParameters = (EvdeFen.Sql.QueryParameterCollection)args.GetContextProperty("parameters");
      this.StateStore = new CamlQueryBuilder();
	    ConnectionSetup.ApplyConnectionProperties(args, this.RequestData, this.Connection);
	    // Every batch request asks for preauthentication.
	    this.RequestData.PutValue("preauthenticate", "true");
    }

    /// <summary>
    /// Runs one bulk operation whose rows sit in a temporary table named by the nested SELECT of an
    /// UPDATE, DELETE or INSERT. Any other operation name does nothing and returns false. The
    /// handler must be the operation type matching the name, because it is cast to read
    /// continueonerror.
    /// </summary>
    protected internal bool ExecuteBatch(string operationName, ScriptSource handler) {
      bool executed = false;
      EvdeFen.Sql.SqlQueryStatement sqlQueryStatement = null;
      string operation = "";
      // Each branch copies the handler's continueonerror onto this request when it is set, and
      // takes the inner SELECT whose table holds the batch rows.
      if (operationName.Equals("spsUpdate")) {
        operation = "update";
        if (!StringHelper.IsNullOrEmpty(((ListUpdateOperation)handler).RequestData.GetValue("continueonerror"))) {
          this.RequestData.PutValue("continueonerror", ((ListUpdateOperation)handler).RequestData.GetValue("continueonerror"));
        }
        sqlQueryStatement = this.Query.GetUpdate().GetSelect();
      } else {
        if (operationName.Equals("spsDelete")) {
          operation = "delete";
          if (!StringHelper.IsNullOrEmpty(((DeleteListItemOperation)handler).RequestData.GetValue("continueonerror"))) {
            this.RequestData.PutValue("continueonerror", ((DeleteListItemOperation)handler).RequestData.GetValue("continueonerror"));
          }
          sqlQueryStatement = this.Query.GetDelete().GetSelect();
        } else {
          if (operationName.Equals("spsInsert")) {
            operation = "insert";
            if (!StringHelper.IsNullOrEmpty(((InsertListItemOperation)handler).RequestData.GetValue("continueonerror"))) {
              this.RequestData.PutValue("continueonerror", ((InsertListItemOperation)handler).RequestData.GetValue("continueonerror"));
            }
            sqlQueryStatement = this.Query.GetInsert().GetSelect();
          }
        }
      }
      if (sqlQueryStatement != null) {
        executed = true;
        // When true, row values are read by the column name as written; otherwise they are read by
        // the SharePoint internal name.
        bool useDisplayNames = StringHelper.ToBool(this.Connection.GetConnectionProperty("UseDisplayNames"), false);
        string tempTable = "";
        tempTable = sqlQueryStatement.GetTableName();
        // Without a temporary table name there are no rows to send, so the operation stops here.
        if (tempTable.Equals("")) {
          throw new ClientException("Unable to determine the name of the temporary table used to perform the bulk operation!");
        }
        string listName = this.Query.GetStatement().GetTableName();
        SqlTable sqlTable = this.Query.GetStatement().GetTable();
        // Maps each lower-cased column name of the target table to its internal name and data
        // type, so that batch columns can be translated.
        NameValueStore columnMap = this.ReadColumnMap(sqlTable);
        ConnectionInfo connectionInfo = this.Connection.GetConnectionHelper();
        BuilderState[] columnsAndTypes;
        try {
          columnsAndTypes = connectionInfo.i(tempTable);
        } catch (Exception ex) {
          throw new CompileException("", ErrorFormatter.GetMessage(ex));
        }
        // When the table list knows the list, its internalname extra info replaces the name used
        // in the query. Otherwise the query's table name is sent unchanged.
        try {
          TableInfoList tables = new TableInfoList(this.Connection.GetTables(null, null, null));
          if (tables.e(listName)) {
            listName = tables.GetExtraInfo6(listName, "internaltablename");
          }
        } catch (Exception ex) {
          throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(ex), new string[0]);
        }
        this.RequestData.PutValue("List", listName);
        // ItemCount is the number of rows in the temporary table; each row becomes one indexed
        // item in the request.
        this.RequestData.PutValue("ItemCount",string.Concat(columnsAndTypes.Length));
        EventQueue fieldNames = new EventQueue();
        // Builds a grid of values: the fieldname and format entries describe each distinct field
        // once, and each field key holds one value per row index i.
        for (int i = 0; i < columnsAndTypes.Length; i++) {
          BuilderState row = columnsAndTypes[i];
          for (int j = 0; j < row.GetValues("*").Length; j++) {
            // Column names are lower-cased to match the keys written by ReadColumnMap. A batch
            // column that is not in the target table stops the whole batch.
            string columnName = row.GetValues("*")[j].ToString().ToLower();
            BatchOperation.ColumnMapping mapping = (BatchOperation.ColumnMapping)columnMap.r(columnName);
            if (mapping == null) {
              throw new ClientException("The '" + columnName + "' column is not found in table.");
            }
            // Names already seen are skipped, so a field that appears in every row is declared
            // only once.
            if (!fieldNames.Contains(mapping.InternalName.ToLower())) {
              this.RequestData.SetValueAt("fieldname", mapping.InternalName, fieldNames.F());
              this.RequestData.SetValueAt("format", string.Concat(mapping.DataType), fieldNames.F());
              fieldNames.Add(mapping.InternalName.ToLower());
            }
            string fieldKey = mapping.InternalName.ToLower();
            // The value for row i is stored under the lower-cased internal name, whichever name
            // was used to read it from the row.
            this.RequestData.SetValueAt(fieldKey, row.GetValue(useDisplayNames ? columnName : mapping.InternalName), i);
          }
        }
        // Cleared before the call so that only results from this batch are counted afterwards.
        this.PendingErrors.Clear();
        if (operation.Equals("insert")) {
          ((BusItemCaller)this.Context).CallWithCallback((ConnectionCommandBase)new AddListItemActivity(), this.RequestData, handler);
        } else {
          if (operation.Equals("update")) {
            // Update and delete take their item IDs from the per-row values, so itemid only
            // carries a placeholder.
            this.RequestData.PutValue("itemid", "placeholder");
            ((BusItemCaller)this.Context).CallWithCallback((ConnectionCommandBase)new UpdateListItem(), this.RequestData, handler);
          } else {
            if (operation.Equals("delete")) {
              this.RequestData.PutValue("itemid", "placeholder");
              ((BusItemCaller)this.Context).CallWithCallback((ConnectionCommandBase)new DeleteItemCall(), this.RequestData, handler);
            }
          }
        }
        if (this.PendingErrors.F() == 0) {
          throw new ClientException("Unable to process the batch operation!");
        }
        // Failures of this final call on the temporary table are ignored, so they do not mask the
        // batch's outcome.
        try {
          connectionInfo.d(tempTable);
        } catch (Exception) {
        }
      }
      return executed;
    }
          
    /// <summary>
    /// Parses the UpdateListItems response into one row per Result element and writes the rows to
    /// LastResultInfo with a single Id column definition. Only the first response's soapresponse
    /// text is read.
    /// </summary>
    protected internal void ProcessUpdateResponse(EventQueue responses) {
      ConnectionInfo connectionInfo = this.Connection.GetConnectionHelper();
      EvdeFen.Sql.ColumnInfo[] definition = new EvdeFen.Sql.ColumnInfo[]
      {
        new EvdeFen.Sql.ColumnInfo("Id", 16, 30)
      };
      // A failure of this first call is ignored; a failure of the next call, with the column
      // definition, is rethrown as a CompileException.
      try {
        connectionInfo.d("LastResultInfo");
      } catch (Exception) {
      }
      try {
        connectionInfo.q(definition);
      } catch (Exception ex) {
        throw new CompileException("", ErrorFormatter.GetMessage(ex));
      }
      string strSoapResponse = ((PropertyBag)responses.vS(0)).m("soapresponse");
      this.PendingErrors.Clear();
      NameValueStore pathMap = new NameValueStore();
      XmlItemReader reader = new XmlItemReader(this.Context);
      reader.SetCacheContent(true);
      // Each Result element's ID attribute, ErrorCode and ErrorText become the fields methodid,
      // errorcode and errortext of one item.
      pathMap.s("/Envelope/Body/UpdateListItemsResponse/UpdateListItemsResult/Results/Result@ID", "methodid");
      pathMap.s("/Envelope/Body/UpdateListItemsResponse/UpdateListItemsResult/Results/Result/ErrorCode", "errorcode");
      pathMap.s("/Envelope/Body/UpdateListItemsResponse/UpdateListItemsResult/Results/Result/ErrorText", "errortext");
      reader.SetRootPath(pathMap, "/Envelope/Body/UpdateListItemsResponse/UpdateListItemsResult/Results/Result", false);
      reader.FeedString(strSoapResponse);
      reader.FinishRow();
      ValueList<BuilderState> results = reader.GetItems();
      NameValueStore resultColumns = null;
      for (int i = 0; i < results.G(); i++) {
        BuilderState result = results.Cy(i);
        string methodId = result.GetValue("methodid");
        string errorCodeText = result.GetValue("errorcode");
        // Success is only the exact code 0x00000000; any other text, including an empty one, is a
        // failure.
        bool success = errorCodeText.Equals("0x00000000");
        // The 0x prefix is removed before the remaining text is converted to an int.
        if (errorCodeText.IndexOf("0x") == 0) {
          errorCodeText = TextHelper.Substring(errorCodeText, 2);
        }
        int errorCode = (int)ByteEncoding.XK(errorCodeText);
        string errorText = result.GetValue("errortext");
        string errorDescription = errorText;
        // The item ID is the part of the method ID before the first comma; for example "5,Update"
        // gives "5".
        string itemId = TextHelper.Substring(methodId, 0, methodId.IndexOf(","));
        BuilderState resultRow = SessionFactory.CreateSession();
        resultRow.SetReadOnly(true);
        EventQueue values = new EventQueue();
        // The column map is built once, on the first result, and shared by all rows; its positions
        // 0 to 4 must match the order in which values are added below.
        if (resultColumns == null) {
          int num = 0;
          resultColumns = new NameValueStore();
          resultColumns.s("Success", num++);
          resultColumns.s("ErrorStatusCode", num++);
          resultColumns.s("ErrorMessage", num++);
          resultColumns.s("ErrorDescription", num++);
          resultColumns.s("ID", num++);
        }
        // Values follow the map order: Success, ErrorStatusCode, ErrorMessage, ErrorDescription
        // and ID. Both error columns carry the same ErrorText.
        values.Add(string.Concat(success));
        values.Add(string.Concat(errorCode));
        values.Add(errorText);
        values.Add(errorDescription);
        values.Add(itemId);
        resultRow.SetColumnMap(resultColumns);
        resultRow.SetRow(values);
        try {
          connectionInfo.b("LastResultInfo", resultRow);
        } catch (Exception ex) {
          throw new CompileException("", ErrorFormatter.GetMessage(ex));
        }
      }
    }
          
    /// <summary>
    /// Keys are lower-cased column names and values are ColumnMapping objects holding the internal
    /// column name and data type. Any lookup failure is rethrown as a SharePoint error.
    /// </summary>
    protected internal NameValueStore ReadColumnMap(EvdeFen.Sql.SqlTable table) {
      NameValueStore columnMap = new NameValueStore();
      string name = table.GetName();
      string catalog = table.GetCatalog();
      string schema = table.GetSchema();
      try {
        EvdeFen.Sql.ColumnInfo[] array = ColumnProvider.n(this.Connection, catalog, schema, name);
        EvdeFen.Sql.ColumnInfo[] array2 = array;
        for (int i = 0; i < array2.Length; i++) {
          EvdeFen.Sql.ColumnInfo columnInfo = array2[i];
          string columnName = columnInfo.GetColumnName();
          BatchOperation.ColumnMapping value = new BatchOperation.ColumnMapping(columnInfo.GetExtraInfo("internalcolumnname"), columnInfo.GetDataType());
          columnMap.s(columnName.ToLower(), value);
        }
      } catch (Exception ex) {
        throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(ex), new string[0]);
      }
      return columnMap;
    }
    
    /// <summary>
    /// Keeps everything up to and including the first ";#" separator; for example "12;#Title"
    /// becomes "12;#". Null, empty and separator-free values come back unchanged.
    /// </summary>
    protected internal string TrimLookupValue(string value) {
      string result;
      if (StringHelper.IsNullOrEmpty(value)) {
        result = value;
      } else {
        int num = value.IndexOf(";#");
        if (num >= 0) {
          value = TextHelper.Substring(value, 0, num + 2);
        }
        result = value;
      }
      return result;
    }

    /// <summary>
    /// Returns the text after the last '/'; for example "sub/Docs" gives "Docs", and a path without
    /// '/' is returned unchanged.
    /// </summary>
    protected internal static string GetLeafName(string path) {
      string result;
      if (path.Contains("/")) {
        path = TextHelper.Substring(path, path.LastIndexOf('/') + 1, path.Length);
      }
      result = path;
      return result;
    }
          
    /// <summary>
    /// Returns the text before the last '/'; for example "a/b/Docs" gives "a/b". Null, empty or
    /// slash-free paths give "".
    /// </summary>
    protected internal static string GetParentPath(string path) {
      string result;
      if (!StringHelper.IsNullOrEmpty(path) && path.Contains("/")) {
        result = TextHelper.Substring(path, 0, path.LastIndexOf("/"));
      } else {
        result = "";
      }
      return result;
    }
    
    /// <summary>
    /// Sets the given column values on one item, identified by ID, in the library's leaf table. It
    /// builds a SQLite UPDATE with a string value per column and one criterion on ID, places the
    /// parsed query on the context, and runs it as an update. Each value also goes into the request
    /// under its column name.
    /// </summary>
    protected internal static void UpdateListItem(CommandArguments args, string library, StringDictionary<string, string> values, string itemId) {
      try {
        BuilderState request = SessionFactory.CreateSession();
        string tableName = BatchOperation.GetLeafName(library);
        request.PutValue("operationname", "spsUpdate");
        request.PutValue("ID", itemId);
        request.PutValue("library", library);
        request.PutValue("table", tableName);
        SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder("Sqlite");
        sqlBuilder.SetStatement(new SqlUpdateStatement(null));
        SqlTable sqlTable = new SqlTable(tableName);
        SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
        for (KeyEnumerator keys = values.b(); keys.Dn(); ) {
          string name = (string)keys.DS();
          request.PutValue(name, values.e(name));
          sqlCollection.Add(new SqlGeneralColumn(name, new SqlValueExpression(new SqlValue(SqlValueType.STRING, values.e(name)))));
        }
        sqlBuilder.SetTable(sqlTable);
        sqlBuilder.SetColumns(sqlCollection);
        // The item is matched by ID only, and the ID is bound as a string value.
        sqlBuilder.SetCriteria(new SqlCriteria(new SqlGeneralColumn("ID"), ComparisonType.EQUAL, new SqlValueExpression(new SqlValue(SqlValueType.STRING, itemId))));
        args.SetContextValue("query", SqlParser.Parse(sqlBuilder.Build()));
        ((BusItemCaller)args).CallWithInput((ConnectionCommandBase)new ListUpdateOperation(), request);
      } catch (Exception ex) {
        throw ErrorMessages.CreateError("SharePoint Exception", ErrorFormatter.GetMessage(ex), new string[0]);
      }
    }
      
    /// <summary>
    /// Null or empty input gives an empty array. Text not starting with &lt;VALUES&gt;, in any
    /// letter case, gives a one-element array. Otherwise each /Values/Value element becomes one
    /// entry, taken from the element's text value.
    /// </summary>
    protected internal static string[] SplitValues(CommandArguments args, string value) {
      string[] array;
      if (StringHelper.IsNullOrEmpty(value)) {
        array = new string[0];
      } else {
        if (!StringHelper.ToUpperCase(value).StartsWith("<VALUES>")) {
          array = new string[]
          {
            value
          };
        } else {
          XmlItemReader reader = new XmlItemReader(args);
          reader.ReadXmlPath(value, null, "/Values/Value", true);
          ValueList<BuilderState> items = reader.GetItems();
          int num = items.G();
          string[] array2 = new string[num];
          for (int i = 0; i < num; i++) {
            array2[i] = items.Cy(i).GetValue("_");
          }
          array = array2;
        }
      }
      return array;
    }
    
    /// <summary>
    /// Returns the name unchanged on first use and appends a running count afterwards; for example
    /// "Title", "Title", "Title" gives "Title", "Title2" and "Title3". The counts store is updated
    /// so it keeps the latest number for each name.
    /// </summary>
    protected internal static string MakeUniqueName(string name, NameValueStore counts) {
      string uniqueName = name;
      if (counts.ContainsKey(name)) {
        int num = (int)counts.r(name);
        num++;
        uniqueName += num;
        counts.Remove(name);
        counts.s(name, num);
      } else {
        counts.s(name, 1);
      }
      return uniqueName;
    }
    /// <summary>
    /// Result rows from the last batch call; ExecuteBatch clears them before each request.
    /// </summary>
    protected internal EventQueue PendingErrors = new EventQueue();
    protected internal CommandArguments Context = null;
    protected internal BuilderState RequestData = null;
    protected internal SharePointConnection2 Connection = null;
    protected internal SqlParser Query = null;
	  /// <summary>
	  /// Pairs a column's SharePoint internal name with its data type; ExecuteBatch sends the data
	  /// type as the field's format.
	  /// </summary>
	  internal sealed class ColumnMapping {
		  public string InternalName;
      public int DataType;
      public ColumnMapping(string internalName, int dataType) {
        this.InternalName = internalName;
        this.DataType = dataType;
      }
	  }
  } internal class SchemaGenerator : ConnectionCommandBase, ScriptSource {
    /// <summary>
    /// Columns are collected between the list-columns call and the writing of the schema; Execute
    /// resets the collection on each run.
    /// </summary>
    private CommandArguments context;
    private EventQueue columns = new EventQueue();
    /// <summary>
    /// Describes the command's inputs and outputs; the attribute text is written as-is, including
    /// its tab characters.
    /// </summary>
    public string GetDescriptorXml() {
	    CamlStringBuilder builder = new CamlStringBuilder();
	    builder.vQ("<mirorel:info                     \tdesc='Creates the schema for the tables specified at the location defined by the Location connection string property.'>");
	    builder.vQ("<input name='SchemaDirectory' desc='The directory where the schema file will be saved to.'/>");
	    builder.vQ("<input name='Table'           \tdesc='The name of the table to create the schemas for.' />");
	    builder.vQ("<input name='TableDescription' desc='An optional description of the table.'/>");
	    builder.vQ("<output name='Result' \t\t\tdesc='Returns Success or Failure.'/>");
	    builder.vQ("<output name='SchemaFile' \t\tdesc='The generated schema file.'/>");
	    builder.vQ("<output name='Columns' \t\tdesc='The number of columns found.'/>");
	    builder.vQ("</mirorel:info>");
	    string result = builder.ToString();
	    return result;
    }

	  /// <summary>
	  /// Fetches the list's columns with this instance as callback, then writes a schema script
	  /// named after the table in the schema directory. It throws if no directory or Location is
	  /// set, or if the resulting path leaves that directory. On success it sets result, schemafile
	  /// and the column count, and pushes a feed entry.
	  /// </summary>
	  public void Execute(CommandArguments args) {
	    this.context = args;
	    BuilderState request = args.CreateItem();
	    request.CopyFrom(args.GetVariables());
	    SharePointConnection2 connection = (SharePointConnection2)args.GetContextProperty("connection");
	    ConnectionSetup.ApplyConnectionProperties(args, request, connection);
	    string tableName = args.GetVariable("table");
	    request.PutValue("list", tableName);
	    // Reset before the call so that columns from an earlier run are not counted again.
	    this.columns = new EventQueue();
	    ((BusItemCaller)args).CallWithCallback((ConnectionCommandBase)new ListColumnsAction(), request, (ScriptSource)this);
      // A missing or empty TableDescription is replaced with a generated one containing the table
      // name.
      string description = this.context.GetVariable("TableDescription");
      bool noDescription = description == null || description.Equals("");
      if (noDescription) {
        description = "The SAP table " + tableName;
      }
      string schemaFile = "";
      // An explicit SchemaDirectory takes precedence over the connection's Location.
      bool hasSchemaDirectory = !StringHelper.IsNullOrEmpty(args.GetVariable("schemadirectory"));
      if (hasSchemaDirectory) {
        schemaFile = args.GetVariable("schemadirectory");
      } else {
        schemaFile = connection.GetLocation();
      }
      bool noLocation = StringHelper.IsNullOrEmpty(schemaFile);
      if (noLocation) {
        throw ErrorMessages.CreateError("SharePoint Exception", "You must specify the Location connection string property or specify the Schema Directory where the schema file will be written.", new object[0]);
      }
      // The separator is added only when missing, so that the file name is joined to the folder
      // path rather than glued to its last segment.
      bool needsSeparator = !schemaFile.EndsWith(PathInfo.O());
      if (needsSeparator) {
        schemaFile += PathInfo.O();
      }
      string schemaFolder = schemaFile;
      schemaFile = schemaFile + tableName + ".rsd";
      // The table name is part of the file path, so a name holding relative path segments could
      // resolve outside the folder; such paths are rejected before anything is written.
      if (!SchemaGenerator.IsInsideFolder(schemaFolder, schemaFile)) {
        throw ErrorMessages.CreateError("SharePoint Exception", "The schema file for the table {0} must be written inside the schema directory.", new object[]
        {
          tableName
        });
      }
      CamlStringBuilder builder = new CamlStringBuilder();
      builder.vQ("<api:script xmlns:api=\"http://apiscript.com/ns?v1\">\n\n");
      CamlStringBuilder header = builder;
      string[] array = new string[5];
      array[0] = "  <api:info title=\"";
      array[1] = tableName;
      array[2] = "\" description=\"";
      array[3] = description;
      array[4] = ".\">\n\n";
      header.vQ(string.Concat(array));
      // The paging input and its note are written once, just before the first non-key column.
      bool pagingWritten = false;
      for (int i = 0; i < this.columns.F(); i++) {
        string keyAttribute = "";
        SchemaGenerator.SchemaColumn column = (SchemaGenerator.SchemaColumn)this.columns.vJ(i);
        bool isKey = column.IsKey;
        // Key columns get key='true' through the closing quote of xs:type, which keeps the quoting
        // balanced.
        if (isKey) {
          keyAttribute = "' key='true";
        } else {
          bool needsPaging = !pagingWritten;
          if (needsPaging) {
            builder.vQ("    <input name='rows@next' xs:type='string' description='This is a system column used to page through the results in SharePoint.'/>\n\n\n");
            builder.vQ("    <!--You may add to or remove from the columns below.-->\n");
            pagingWritten = true;
          }
        }
        CamlStringBuilder line = builder;
        array = new string[10];
        array[0] = "    <attr name='";
        array[1] = StringHelper.jv(column.Name, false, true);
        array[2] = "' xs:type='";
        array[3] = column.GetXsType();
        array[4] = keyAttribute;
        array[5] = "' description='";
        // The column name stands in for an empty description.
        array[6] = column.Description.Equals("") ? column.Name : column.Description;
        array[7] = "' readonly='true' other='";
        array[8] = column.Type;
        array[9] = "'/>\n";
        line.vQ(string.Concat(array));
      }
      builder.vQ("  </api:info>\n\n\n\n");
      // The generated GET script lists the items of this list. It passes the query limit as
      // maxresults and the CAMLQuery input as the filter, and maps each output field under the sps
      // prefix.
      builder.vQ("<api:script method='GET'>\n");
      builder.vQ("  <api:set attr='operationname' value='spsListItems'/>\n");
      builder.vQ("  <api:set attr='list' value='" + tableName + "'/>\n");
      builder.vQ("  <api:set attr='maxresults' value=\"[_query.limit | def('')]\"/>\n");
      builder.vQ("  <api:set attr='filter' value=\"[_input.CAMLQuery | def('')]\"/>\n");
      builder.vQ("  <api:call op='" + "sharepointadoExecuteOperation" + "' output='outcol'>\n");
      builder.vQ("    <api:map from='outcol' to='toout' map='* = sps:*' />");
      builder.vQ("    <api:push item='toout'/>\n");
      builder.vQ("  </api:call>\n");
      builder.vQ("\n</api:script>\n\n\n");
      builder.vQ("</api:script>");
      // The script is written to the checked schema file path; the properties below are set only
      // after that call returns.
      StringHelper.M(this.context, builder.ToString(), schemaFile, false);
      this.context.SetProperty("result", "success");
      this.context.SetProperty("schemafile", schemaFile);
      this.context.SetProperty("columns", string.Concat(this.columns.F()));
      this.context.PushFeed("Schema: " + tableName + ".rsd", "The schema " + schemaFile + " was created.");
    }

    /// <summary>
    /// Both paths are resolved to full paths first, so relative segments are applied before
    /// comparing. A separator is added to the folder so that "C:\s" does not match "C:\s2\t.rsd".
    /// The comparison ignores letter case.
    /// </summary>
    private static bool IsInsideFolder(string folder, string file) {
      string basePath = Path.GetFullPath(folder);
      if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) && !basePath.EndsWith(Path.AltDirectorySeparatorChar.ToString())) {
        basePath += Path.DirectorySeparatorChar;
      }
      return Path.GetFullPath(file).StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Builds a schema column from one row's type, name, display name and isrequired values.
    /// isrequired defaults to false when it cannot be parsed, and the description is generated from
    /// the display name.
    /// </summary>
    public void AddColumn(BuilderState row) {
      SchemaGenerator.SchemaColumn column = new SchemaGenerator.SchemaColumn();
      column.Type = row.GetValue("type");
      column.Name = row.GetValue("name");
      column.DisplayName = row.GetValue("displayname");
      column.IsRequired = StringHelper.ToBool(row.GetValue("isrequired"), false);
      column.Description = "An automatically generated column representing the " + column.DisplayName + " field in SharePoint.";
      this.columns.Add(column);
    }

    /// <summary>
    /// One column of the generated schema. Its xs type is worked out from the SharePoint field type
    /// on first request and then kept.
    /// </summary>
    internal sealed class SchemaColumn {
      public bool IsKey = false;
      public bool IsRequired = false;
      public string Name;
      public string DisplayName;
      public string Type;
      public string Description;
      private string xsType = "";
      public SchemaColumn() {
      }
      /// <summary>
      /// An empty xsType means not yet resolved; the result is computed once and reused on later
      /// calls.
      /// </summary>
      public string GetXsType() {
        bool unresolved = "".Equals(this.xsType);
        if (unresolved) {
          this.ResolveXsType();
        }
        string result = this.xsType;
        return result;
      }
      /// <summary>
      /// Maps field types to xs types. AllDayEvent, Attachments, Boolean and Recurrence map to
      /// boolean. Counter, Integer, WorkflowEventType and ModStat map to integer. Number maps to
      /// double, Currency to decimal and DateTime to datetime. For example "Counter" gives
      /// "integer".
      /// </summary>
      private void ResolveXsType() {
        bool isBoolean = "AllDayEvent".Equals(this.Type) || "Attachments".Equals(this.Type) || "Boolean".Equals(this.Type) || "Recurrence".Equals(this.Type);
        if (isBoolean) {
          this.xsType = "boolean";
        } else {
          bool isInteger = "Counter".Equals(this.Type) || "Integer".Equals(this.Type) || "WorkflowEventType".Equals(this.Type) || "ModStat".Equals(this.Type);
          if (isInteger) {
            this.xsType = "integer";
          } else {
            bool isDouble = "Number".Equals(this.Type);
            if (isDouble) {
              this.xsType = "double";
            } else {
              bool isDecimal = "Currency".Equals(this.Type);
              if (isDecimal) {
                this.xsType = "decimal";
              } else {
                bool isDateTime = "DateTime".Equals(this.Type);
                if (isDateTime) {
                  this.xsType = "datetime";
                } else {
                  // Any other type, including a null Type, falls back to string.
                  this.xsType = "string";
                }
              }
            }
          }
        }
      }
	}
 }
}
