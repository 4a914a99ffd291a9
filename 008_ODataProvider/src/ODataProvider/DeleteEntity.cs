/*
 * Deletes OData entities for a SQL DELETE statement. A plain DELETE removes one entity, addressed
 * by EntityId or by a key predicate, through ExecuteUpdateWithRetry and reports one affected row.
 * A DELETE with a nested SELECT reads the rows of a source table and builds one multipart batch,
 * with a DELETE part per row inside a single changeset. It sends that batch in one CallForItems
 * call and writes one outcome row per result into LastResultInfo, pairing results with the stored
 * key values by position. Execute calls Initialize before RunDelete, and DeleteEntityWithApiUrl
 * keeps that order.
 */
namespace ODataProvider {
    using System;
    using EvdeFen.Sql;
    using System.Text;
    using System.Web;
    internal class DeleteEntity : ODataRequestBuilder, ConnectionCommandBase {
        public void Execute(CommandArguments args) {
            this.Initialize(args);
            this.RunDelete(args);
        }
        public void RunDelete(CommandArguments args) {
            // UseIdUrl is stored in RequestData as the text "True" or "False" from bool.ToString.
            this.RequestData.PutValue("useidurl", this.UseIdUrl.ToString());
            SqlParser parser = (SqlParser)args.GetContextProperty("query");
            TableInfo table = ColumnProvider.Y(args, parser.GetStatement().GetTableName(), true);
            // The batch path is taken only when the DELETE clause exists and carries a nested
            // SELECT; any other statement deletes a single entity.
            bool flag = parser.GetDelete() != null && parser.GetDelete().GetSelect() != null;
            if (!flag) {
                string keyUrl;
                // With a null column map, the key predicate is built for the table with
                // RequestData passed as the value source and the OData version number choosing the
                // format.
                keyUrl = this.BuildKeyPredicate((StringDictionary<string, ColumnMetadata>)(null), table, this.GetODataVersionNumber(), false, this.RequestData, "");
                // A non-empty EntityId wins. The computed key predicate is used only when EntityId
                // is null or empty, and empty is its default.
                this.RequestData.PutValue("id", StringHelper.IsNullOrEmpty(this.EntityId) ? keyUrl : this.EntityId);
                this.AddODataVersionHeader(this.RequestData);
                this.AddFormatHeader(this.RequestData, table);
                try {
                    this.ExecuteUpdateWithRetry(new ListOperation(), (ScriptSource)(null));
                } catch (CompileException ex) {
                    // flag becomes false when the message contains any of the four not-found
                    // texts. Those errors are rethrown as ConnectorFaultException with the same
                    // message, and every other CompileException is rethrown unchanged.
                    flag = !StringHelper.GetMessage(ex).Contains("Resource not found for the segment") && !StringHelper.GetMessage(ex).Contains("The specified entity does not exist.") && !StringHelper.GetMessage(ex).Contains("Resource could not be discovered.") && !StringHelper.GetMessage(ex).Contains("Id is malformed.");
                    if (!flag) {
                        throw new ConnectorFaultException(StringHelper.GetMessage(ex));
                    } else {
                        throw ex;
                    }
                }
                // Reached only when the request did not throw, so the affected row count is
                // reported as the fixed value 1.
                args.SetProperty("@affectedrows", "1");
                args.PushResult();
            } else {
                bool testMode = !StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("HTTPTestFile"));
                // When the HTTPTestFile connection property is set, both boundary ids are the
                // literal text "guid", so the body is identical on every run. Otherwise each id is
                // a fresh Guid.
                string batchId = testMode ? "guid" : System.Guid.NewGuid().ToString();
                CamlStringBuilder body = new CamlStringBuilder();
                body.vQ("--batch_" + batchId + "\r\n");
                string changesetId = testMode ? "guid" : System.Guid.NewGuid().ToString();
                body.vQ("Content-Type: multipart/mixed; boundary=changeset_" + changesetId + "\r\n\r\n");
                string tableName = table.GetTableName();
                string tableHref = table.GetExtraInfo("other:TableHref");
                string sourceTable = parser.GetDelete().GetSelect().GetTable().GetName();
                string host = TextHelper.Substring(tableHref, tableHref.IndexOf("://") + 3);
                flag = host.IndexOf("/") > -1;
                if (flag) {
                    host = TextHelper.Substring(host, 0, host.IndexOf("/"));
                }

                StringDictionary<string, ColumnMetadata> columns = new StringDictionary<string, ColumnMetadata>();
                NameValueStore keyColumns = new NameValueStore();
                // Columns whose metadata marks them as keys are the only ones handed to
                // keyColumns, as an internal name and column name pair. Every kept column is
                // handed to columns with its lowercased name, and that map is passed to
                // BuildKeyPredicate for each source row.
                EvdeFen.Sql.ColumnInfo[] columnInfos = ColumnProvider.W(args, table.GetCatalogName(), table.GetSchemaName(), tableName);
                int index = 0;
                while (index < columnInfos.Length) {
                    ColumnMetadata column = new ColumnMetadata();
                    column.Name = columnInfos[index].GetColumnName();
                    column.InternalColumnName = columnInfos[index].GetExtraInfo("other:internalcolumnname");
                    // Columns whose internal name starts with "EvdeFen." are skipped and so never
                    // take part in key matching or key output.
                    flag = column.InternalColumnName.StartsWith("EvdeFen.");
                    if (!flag) {
                        column.DataType = columnInfos[index].GetDataType();
                        column.InternalDataType = columnInfos[index].GetExtraInfo("other:internaldatatype");
                        column.SchemaNamespace = columnInfos[index].GetExtraInfo("other:schemanamespace");
                        column.IsKey = columnInfos[index].GetIsKey();
                        flag = column.IsKey;
                        if (flag) {
                            keyColumns.s(column.InternalColumnName, column.Name);
                        }

                        columns.O(column.Name.ToLower(), column);
                    }

                    index++;
                }

                ConnectionInfo connectionInfo = this.Connection.u();
                BuilderState[] rows;
                try {
                    // An empty source table name leaves rows null. Any exception from reading the
                    // source table surfaces as a ClientException with a formatted message.
                    rows = StringHelper.IsNullOrEmpty(sourceTable) ? null : connectionInfo.i(sourceTable);
                } catch (Exception ex) {
                    throw new ClientException(ErrorFormatter.GetMessage(ex));
                }

                EventQueue keyValuesList = new EventQueue();
                flag = rows.Length > 0;
                if (flag) {
                    string[] allFields = rows[0].GetValues("*");
                    index = 0;
                    while (index < rows.Length) {
                        BuilderState row = rows[index];
                        // Each source row supplies its own key values. The resulting predicate is
                        // both the DELETE target and, under UseIdUrl, the value reported as Id.
                        string keyUrl = this.BuildKeyPredicate(columns, table, this.GetODataVersionNumber(), false, row, "");
                        string etag = row.GetValue("etag");
                        body.vQ("--changeset_" + changesetId + "\r\n");
                        body.vQ("Content-Type: application/http\r\nContent-Transfer-Encoding: binary\r\n\r\n");
                        // Content-ID is the 1-based row position, so the third row gets
                        // Content-ID: 3. The key predicate comes before the URL prefix in the
                        // request line.
                        body.vQ("DELETE " + keyUrl + this.GetUrlPrefix() + " HTTP/1.1\r\nHost: " + host + "\r\nAccept-Encoding: gzip, deflate\r\nContent-ID: " + (index + 1) + "\r\n");
                        // Under UseCsrfToken, every part repeats the cookie and CSRF token held in
                        // the connection properties.
                        flag = this.UseCsrfToken;
                        if (flag) {
                            body.vQ("Cookie: " + this.Connection.GetConnectionProperty("_sapcookie") + "\r\n");
                            body.vQ("X-CSRF-Token: " + this.Connection.GetConnectionProperty("_sapcsrftoken") + "\r\n");
                        }

                        flag = this.UseETags;
                        if (flag) {
                            // Under UseETags, a row's etag value becomes If-Match, and a row
                            // without one gets If-Match: * instead.
                            body.vQ(!StringHelper.IsNullOrEmpty(etag) ? "If-Match: " + etag + "\r\n" : "If-Match: *\r\n");
                        }

                        // keyValuesList receives exactly one entry per source row, in row order.
                        // Under UseIdUrl the entry holds the predicate under "Id"; otherwise it
                        // holds the row's value for each key column under that column's internal
                        // name.
                        flag = this.UseIdUrl;
                        if (flag) {
                            NameValueStore idValues = new NameValueStore();
                            idValues.s("Id", keyUrl);
                            keyValuesList.Add(idValues);
                        } else {
                            NameValueStore keyValues = new NameValueStore();
                            KeyEnumerator keyEnumerator = keyColumns.i();
                            while (keyEnumerator.Dn()) {
                                string internalName = (string)keyEnumerator.DS();
                                string columnName = (string)keyColumns.r(internalName);
                                keyValues.s(internalName, row.GetValue(columnName));
                            }

                            keyValuesList.Add(keyValues);
                        }

                        body.vQ("\r\n\r\n");
                        index++;
                    }
                }

                // These closing boundaries end the batch. When rows is empty, the batch holds no
                // changeset parts at all.
                body.vQ("--changeset_" + changesetId + "--\r\n\r\n");
                body.vQ("--batch_" + batchId + "--\r\n");
                this.RequestData.PutValue("batchid", batchId);
                this.RequestData.PutValue("postdata", body.ToString());
                // The ContinueOnError connection property travels with the batch, and the batch id
                // is passed separately from the body text.
                this.RequestData.PutValue("continueonerror", this.Connection.GetConnectionProperty("ContinueOnError"));
                this.AddODataVersionHeader(this.RequestData);
                this.RequestData.PutValue("parentType", "Singleton");
                BuilderState[] results = args.CallForItems(new ResetOperation(), this.RequestData);
                EvdeFen.Sql.ColumnInfo[] resultColumns = null;
                string[] resultFields = null;
                // The result columns follow the UseIdUrl choice. With it, there is one varchar Id
                // column of length 2000 read from "id". Without it, there is one column per key
                // column, with type code 16 and length 255, keyed by internal name.
                flag = this.UseIdUrl;
                if (flag) {
                    resultColumns = new EvdeFen.Sql.ColumnInfo[1];
                    resultFields = new string[1];
                    resultColumns[0] = new EvdeFen.Sql.ColumnInfo("Id", EvdeFen.Sql.ColumnInfo.DATA_TYPE_VARCHAR, 2000);
                    resultFields[0] = "id";
                } else {
                    resultColumns = new EvdeFen.Sql.ColumnInfo[keyColumns.e()];
                    resultFields = new string[keyColumns.e()];
                    KeyEnumerator enumerator = keyColumns.i();
                    int position = 0;
                    while (enumerator.Dn()) {
                        string internalName = (string)enumerator.DS();
                        resultFields[position] = internalName;
                        resultColumns[position++] = new EvdeFen.Sql.ColumnInfo((string)keyColumns.r(internalName), 16, 255);
                    }
                }

                // These calls take LastResultInfo and resultColumns before any result row is
                // written. Any exception from them surfaces as a ClientException.
                try {
                    connectionInfo.d("LastResultInfo");
                    connectionInfo.q(resultColumns);
                } catch (Exception ex) {
                    throw new ClientException(ErrorFormatter.GetMessage(ex));
                }

                int resultIndex = 0;
                while (resultIndex < results.Length) {
                    // Result i is matched with the values stored for source row i, so the results
                    // must come back in the same order as the batch parts.
                    NameValueStore values = (NameValueStore)keyValuesList.vJ(resultIndex);
                    BuilderState row = results[resultIndex];
                    BuilderState resultRow = this.Context.CreateItem();
                    string errorMessage = row.GetValue("error_message");
                    resultRow.PutValue("ErrorMessage", errorMessage);
                    // Success is "True" exactly when the result carries no error_message.
                    resultRow.PutValue("Success", StringHelper.IsNullOrEmpty(errorMessage) ? "True" : "False");

                    index = 0;
                    // Each result field name serves both as the output key and as the lookup key
                    // into the stored values; empty names are skipped.
                    while (index < resultFields.Length) {
                        flag = StringHelper.IsNullOrEmpty(resultFields[index]);
                        if (!flag) {
                            resultRow.PutValue(resultFields[index], (string)values.r(resultFields[index]));
                        }

                        index++;
                    }

                    try {
                        connectionInfo.b("LastResultInfo", resultRow);
                    } catch (Exception ex) {
                        throw new CompileException("", ErrorFormatter.GetMessage(ex));
                    }

                    resultIndex++;
                }

                try {
                    // sourceTable is passed here only after every result row has been written. A
                    // failure surfaces as a CompileException.
                    connectionInfo.d(sourceTable);
                } catch (Exception ex) {
                    throw new CompileException("", ErrorFormatter.GetMessage(ex));
                }
            }
        }
        /// <summary>
        /// Returns fixed XML text built only from literal fragments.
        /// </summary>
        public string GetServiceInfo() {
            CamlStringBuilder builder = new CamlStringBuilder();
            builder.vQ("<mirorel:info                     desc='Searches for an entity given an object type and entity name.'>");
            builder.vQ("<input name='*'               desc='Inputs may vary for various operations.' />");
            builder.vQ("<output name='id'             desc='Id of the returned entity.' />");
            builder.vQ("<output name='*'              desc='Entities may be returned with many values.' />");
            builder.vQ("</mirorel:info>");
            return builder.ToString();
        }

        /// <summary>
        /// When non-empty, replaces the computed key predicate as the request id on the
        /// single-entity path.
        /// </summary>
        protected internal string EntityId = "";


        public DeleteEntity() {
        }
    }
}
