/*
 * Turns a parsed SQL UPDATE into OData write requests. An UPDATE without a SELECT source goes
 * through ExecuteInsert as one update request, and four known not-found messages are rethrown as
 * ConnectorFaultException. An UPDATE fed by a SELECT goes to ExecuteBatchUpdate, which reads the
 * source rows and writes one changeset part per row into a multipart batch body. After sending the
 * body it pairs each response with that row's identifiers by position and reports Success and
 * ErrorMessage. The HttpMethod field is shared state: when empty, the batch path fills it in.
 */
using System;
using System.Data.Common;
using System.Text;
using System.Linq;
using EvdeFen.Sql;
using EvdeFen;
using System.Text.RegularExpressions;

namespace ODataProvider {
  class ODataUpdateHandler: ODataRequestBuilder, ConnectionCommandBase {
    public void Process(CommandArguments args) {
      // Initialize runs first because ExecuteUpdate reads the query and connection properties
      // through state set up for this request.
      Initialize(args);

      this.ExecuteUpdate(args);
    }

    public void ExecuteUpdate(CommandArguments args) {
      EvdeFen.Sql.SqlParser parser = (EvdeFen.Sql.SqlParser)args.GetContextProperty("query");
      // True means the batch path: either there is no UPDATE, or the UPDATE takes its rows from a
      // SELECT. Only a plain UPDATE with no SELECT is sent as a single request.
      bool condition = parser.GetUpdate() == null || parser.GetUpdate().GetSelect() != null;
      if (!condition) {
        try {
          // The method is chosen by precedence: the UpdateHTTPMethod connection property first,
          // then the HttpMethod field, and otherwise no httpmethod value is set at all.
          condition = StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("UpdateHTTPMethod"));
          if (!condition) {
            RequestData.PutValue("httpmethod", Connection.GetConnectionProperty("UpdateHTTPMethod"));
          } else {
            condition = StringHelper.IsNullOrEmpty(HttpMethod);
            if (!condition) { RequestData.PutValue("httpmethod", HttpMethod); }
          }
          ExecuteInsert(args, ColumnMap, new DeleteOperation(), EntitySetName, "", EntityKind, "update");
        } catch (CompileException ex) {
          // Condition becomes false when the message contains any of the four phrases, so those
          // cases become a ConnectorFaultException and every other CompileException is rethrown.
          condition = !StringHelper.GetMessage(ex).Contains("Resource not found for the segment") && !StringHelper.GetMessage(ex).Contains("The specified entity does not exist.") && !StringHelper.GetMessage(ex).Contains("Resource could not be discovered.") && !StringHelper.GetMessage(ex).Contains("Id is malformed.");
          if (!condition) {
            throw new ConnectorFaultException(StringHelper.GetMessage(ex));
          }
          throw ex;
        }
      } else {
        ExecuteBatchUpdate(args);
      }
    }

    private void ExecuteBatchUpdate(CommandArguments args) {

      // The flag is stored as text, as "True" or "False", from bool.ToString.
      RequestData.PutValue("useidurl", UseIdUrl.ToString());
      EvdeFen.Sql.SqlParser parser = (EvdeFen.Sql.SqlParser)args.GetContextProperty("query");
      //the option needed to override batch IDs for reproducable tests
      Boolean useFixedIds = !StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("HTTPTestFile"));
      String batchId = useFixedIds ? "guid" : Guid.NewGuid().ToString();
      CamlStringBuilder batch = new CamlStringBuilder();
      // The batch and changeset boundaries must match the closing lines written after the loop, so
      // both ids are kept in variables.
      batch.vQ("--batch_" + batchId + "\r\n");

      String changesetId = useFixedIds ? "guid" : Guid.NewGuid().ToString();
      batch.vQ("Content-Type: multipart/mixed; boundary=changeset_" + changesetId + "\r\n\r\n");

      TableInfo table = ColumnProvider.Y(args, parser.GetStatement().GetTableName(), true);
      string sourceTblName = parser.GetUpdate().GetSelect().GetTable().GetName();
      string destTblName = table.GetTableName();
      String tableHRef = table.GetExtraInfo("other:TableHref");
      String host = TextHelper.Substring(tableHRef, tableHRef.IndexOf("://") + 3);
      bool condition = host.IndexOf("/") > -1;
      if (condition) {
        host = TextHelper.Substring(host, 0, host.IndexOf("/"));
      }
      double version = GetODataVersionNumber();
      string contentType = GetContentType(table);

      StringDictionary<String, ColumnMetadata> dictionary = new StringDictionary<String, ColumnMetadata>();
      StringDictionary<String, String> aliasMap = new StringDictionary<String, String>();
      NamedText connectionBuilder = new NamedText();
      this.LoadEntityMetadata(destTblName, args, dictionary, aliasMap, connectionBuilder);

      ConnectionInfo connectionInfo = Connection.u();
      BuilderState[] result = null;

      try {
        if (!StringHelper.IsNullOrEmpty(sourceTblName)) {
          result = connectionInfo.i(sourceTblName);
        }
      } catch (Exception ex) {
        throw new ClientException(ErrorFormatter.GetMessage(ex));
      }

      //Build the batch
      EventQueue batchArray = new EventQueue();

      condition = !StringHelper.IsNullOrEmpty(HttpMethod);
      // An unset method defaults to PATCH for OData version 3 and above and to PUT below that. The
      // connection property on the next lines overrides either choice, upper-cased, so "patch"
      // becomes "PATCH".
      if (!condition) { HttpMethod = GetODataVersionNumber() >= 3 ? "PATCH" : "PUT"; }
      condition = StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("UpdateHTTPMethod"));
      if (!condition) { HttpMethod = StringHelper.ToUpperCase(Connection.GetConnectionProperty("UpdateHTTPMethod")); }
      if (result.Length > 0) {
        // The key list comes from the first row and is reused for every row's payload.
        string[] keyArr = result[0].GetValues("*");
        for (int i = 0; i < result.Length; i++) {
          BuilderState row = result[i];
          string etag = EncodeEtag(row.GetValue("etag"));
          string entityPath = BuildKeyPredicate(dictionary, table, version, false, row, "");

          // Add the update operation to the batch
          batch.vQ("--changeset_" + changesetId + "\r\n");
          batch.vQ("Content-Type: application/http\r\nContent-Transfer-Encoding: binary\r\n\r\n");
          // Content-ID is 1-based, so the first row is 1 and row i is i + 1.
          batch.vQ(HttpMethod + " " + entityPath + this.GetUrlPrefix() + " HTTP/1.1\r\nHost: " + host +
            "\r\nAccept-Encoding: gzip, deflate" + "\r\nContent-Type: " + contentType + "\r\nContent-ID: " + (i + 1) + "\r\n");

          condition = UseCsrfToken;
          if (condition) {
            batch.vQ("Cookie: " + Connection.GetConnectionProperty("_sapcookie") + "\r\n");
            batch.vQ("X-CSRF-Token: " + Connection.GetConnectionProperty("_sapcsrftoken") + "\r\n");
          }

          condition = contentType.Equals("application/atom+xml");
          if (condition) {
            batch.vQ("accept: application/atom+xml,application/atomsvc+xml,application/xml\r\n");
          } else {
            batch.vQ("accept: application/json\r\n");
          }

          condition = UseETags;
          if (condition) {
            // With ETags on, a row with no etag sends "If-Match: *", which matches any version of
            // the entity.
            batch.vQ(StringHelper.IsNullOrEmpty(etag) ? "If-Match: *\r\n" : "If-Match: " + etag + "\r\n");
          }
          // One identifier set is queued per row, in row order. Index i of batchArray must line up
          // with results[i] later on. It holds either every alias key with its source column value
          // or a single Id holding the entity path.
          condition = UseIdUrl;
          if (!(condition)) {
            NameValueStore idents = new NameValueStore();
            KeyEnumerator keys = aliasMap.b();
            while (keys.Dn()) {
              string key = (string)keys.DS();
              string columnName = aliasMap.e(key);
              idents.s(key, row.GetValue(columnName));
            }
            batchArray.Add(idents);
          } else {
            NameValueStore idents = new NameValueStore();
            idents.s("Id", entityPath);
            batchArray.Add(idents);

          }
          string payload = this.SerializeEntity(result[i], contentType, version, connectionBuilder, dictionary, aliasMap, keyArr, "", "update");

          // The XML declaration is prepended only to non-empty XML payloads. JSON and empty
          // payloads go out as they are.
          condition = StringHelper.IsNullOrEmpty(payload) || !contentType.Contains("xml");
          if (!condition) {
            payload = "<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?>\r\n" + payload;
          }
          // The length counts UTF-8 bytes, not characters, so a payload of "é" gives a
          // Content-Length of 2.
          batch.vQ("Content-Length: " + StringHelper.ToUtf8Bytes(payload).Length + "\r\n");
          batch.vQ("\r\n" + payload + "\r\n\r\n");
        }
      }

      // The closing boundaries end with "--", which marks the end of the changeset first and then
      // of the batch.
      batch.vQ("--changeset_" + changesetId + "--\r\n\r\n");
      batch.vQ("--batch_" + batchId + "--\r\n");

      //Send the batch request
      RequestData.PutValue("batchid", batchId);
      RequestData.PutValue("postdata", batch.ToString());
      RequestData.PutValue("continueonerror", Connection.GetConnectionProperty("ContinueOnError"));
      AddODataVersionHeader(RequestData);
      RequestData.PutValue("parentType", "Singleton");
      BuilderState[] results = args.CallForItems(new ResetOperation(), RequestData);
      EvdeFen.Sql.ColumnInfo[] identColumns = null;
      string[] identcolumnnames = null;
      // The result columns mirror the identifiers queued per row: one column per alias key, or a
      // single Id column 2000 characters wide when entities are addressed by Id URL.
      condition = !UseIdUrl;
      if (condition) {
        identColumns = new EvdeFen.Sql.ColumnInfo[aliasMap.q()];
        identcolumnnames = new string[aliasMap.q()];

        KeyEnumerator cEnum = aliasMap.b();
        int index = 0;
        while (cEnum.Dn()) {
          string key = (string)cEnum.DS();
          identcolumnnames[index] = key;
          identColumns[index++] = new EvdeFen.Sql.ColumnInfo(aliasMap.e(key), 16, 255);
        }
      } else {
        identColumns = new EvdeFen.Sql.ColumnInfo[1];
        identcolumnnames = new string[1];
        identColumns[0] = new EvdeFen.Sql.ColumnInfo("Id", EvdeFen.Sql.ColumnInfo.DATA_TYPE_VARCHAR, 2000);
        identcolumnnames[0] = "id";
      }
      try {
        connectionInfo.d("LastResultInfo");
        connectionInfo.q(identColumns);
      } catch (Exception ex) {
        throw new ClientException(ErrorFormatter.GetMessage(ex));
      }
      // Each response is matched to its row's identifiers by index, relying on the responses
      // coming back in request order. Success is "True" exactly when error_message is empty.
      for (int i = 0; i < results.Length; i++) {
        NameValueStore idents = (NameValueStore)batchArray.vJ(i);
        BuilderState resultRow = Context.CreateItem();
        BuilderState response = results[i];
        String errorMessage = response.GetValue("error_message");
        resultRow.PutValue("ErrorMessage", errorMessage);
        resultRow.PutValue("Success", StringHelper.IsNullOrEmpty(errorMessage) ? "True" : "False");
        for (int index = 0; index < identcolumnnames.Length; index++) {
          if (!StringHelper.IsNullOrEmpty(identcolumnnames[index])) {
            resultRow.PutValue(identcolumnnames[index], (string)idents.r(identcolumnnames[index]));
          }
        }
        try {
          connectionInfo.b("LastResultInfo", resultRow);
        } catch (Exception ex) {
          throw new CompileException("", ErrorFormatter.GetMessage(ex));
        }
      }

      try {
        connectionInfo.d(sourceTblName);
      } catch (Exception ex) {
        throw new CompileException("", ErrorFormatter.GetMessage(ex));
      }
    }

    /// <summary>
    /// Returns a fixed XML descriptor that declares wildcard inputs and outputs plus an id output.
    /// </summary>
    public string GetInfoXml() {
      CamlStringBuilder info = new CamlStringBuilder();
      info.vQ("<mirorel:info                     " +
          "desc='Searches for an entity in QuickBooks given an object type and entity name.'>");
      info.vQ("<input name='*'               " +
          "desc='Inputs may vary for various operations.' />");
      info.vQ("<output name='id'             " +
          "desc='Id of the returned entity.' />");
      info.vQ("<output name='*'              " +
          "desc='Entities may be returned with many values.' />");
      info.vQ("</mirorel:info>");
      return info.ToString();
    }
    /// <summary>
    /// Passed to ExecuteInsert on the single-update path.
    /// </summary>
    internal StringDictionary<string, EvdeFen.Sql.ColumnInfo> ColumnMap = new StringDictionary<string, EvdeFen.Sql.ColumnInfo>();
    /// <summary>
    /// EntityKind and EntitySetName are passed to ExecuteInsert on the single-update path.
    /// </summary>
    protected internal string EntityKind = "";
    protected internal string EntitySetName = "";
    /// <summary>
    /// An empty value means the method is unset. The single-update path then sends no httpmethod,
    /// and the batch path fills it in.
    /// </summary>
    protected internal string HttpMethod = "";
  }
}
