/*
 * Inserts OData entities for a SQL INSERT statement. A plain INSERT goes through ExecuteInsert
 * with ColumnMap, EntityName and ObjectType. An INSERT with a nested SELECT is handled by
 * RunBatchInsert, which builds one multipart batch with a POST part per source row, each carrying
 * a serialized entity and its byte length. The batch goes out in one CallForItems call, and each
 * result becomes a LastResultInfo row whose id or key values are read from the response itself.
 * Subclasses such as InsertEntityDirect adjust the flags and URL before calling RunInsert.
 */
namespace ODataProvider {
    using System;
    using EvdeFen.Sql;
    using System.Text;
    internal class InsertEntity : ODataRequestBuilder, ConnectionCommandBase {
        public void Execute(CommandArguments args) {
            this.Initialize(args);
            this.RunInsert(args);
        }
        public void RunInsert(CommandArguments args) {
            this.RequestData.PutValue("useidurl", this.UseIdUrl.ToString());
            SqlParser parser = (SqlParser)args.GetContextProperty("query");
            // Only an INSERT with a nested SELECT is batched; any other form becomes a single
            // insert in "insert" mode.
            bool flag = parser.GetInsert() != null && parser.GetInsert().GetSelect() != null;
            if (!flag) {
                this.ExecuteInsert(args, this.ColumnMap, new ItemOperation(), this.EntityName, this.ObjectType, "", "insert");
            } else {
                this.RunBatchInsert(args);
            }
        }
        private void RunBatchInsert(CommandArguments args) {
            SqlParser parser = (SqlParser)args.GetContextProperty("query");
            // With HTTPTestFile set, both boundary ids are the literal "guid", giving a repeatable
            // body; otherwise fresh Guids are used.
            bool flag = !StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("HTTPTestFile"));
            string batchId = flag ? "guid" : System.Guid.NewGuid().ToString();
            CamlStringBuilder body = new CamlStringBuilder();
            body.vQ("--batch_" + batchId + "\r\n");
            string changesetId = flag ? "guid" : System.Guid.NewGuid().ToString();
            body.vQ("Content-Type: multipart/mixed; boundary=changeset_" + changesetId + "\r\n\r\n");
            EvdeFen.Sql.TableInfo table = ColumnProvider.Y(args, parser.GetStatement().GetTableName(), true);
            string sourceTable = parser.GetInsert().GetSelect().GetTable().GetName();
            string tableName = table.GetTableName();
            // StringHelper.IfEmpty chooses between the batch_tablehref request value and the
            // table's TableHref. The chosen href feeds both the POST URL and the Host header.
            string tableHref = StringHelper.IfEmpty(this.RequestData.GetValue("batch_tablehref"), table.GetExtraInfo("other:TableHref"));
            string host = TextHelper.Substring(tableHref, tableHref.IndexOf("://") + 3);
            flag = host.IndexOf("/") > -1;
            if (flag) {
                host = TextHelper.Substring(host, 0, host.IndexOf("/"));
            }
            double version = this.GetODataVersionNumber();
            string contentType = this.GetContentType(table);
            StringDictionary<string, ColumnMetadata> columns = new StringDictionary<string, ColumnMetadata>();
            StringDictionary<string, string> keyColumns = new StringDictionary<string, string>();
            NamedText namedText = new NamedText();
            // LoadEntityMetadata receives the table name and three empty collections. Their
            // contents are then passed to SerializeEntity for every row, and keyColumns also
            // shapes the result columns.
            this.LoadEntityMetadata(tableName, args, columns, keyColumns, namedText);
            ConnectionInfo connectionInfo = this.Connection.u();
            BuilderState[] rows;
            try {
                rows = StringHelper.IsNullOrEmpty(sourceTable) ? null : connectionInfo.i(sourceTable);
            } catch (Exception ex) {
                throw new ClientException(ErrorFormatter.GetMessage(ex));
            }

            flag = rows.Length > 0;
            if (flag) {
                string[] fieldNames = rows[0].GetNames();
                int index = 0;
                while (index < rows.Length) {
                    body.vQ("--changeset_" + changesetId + "\r\n");
                    body.vQ("Content-Type: application/http\r\nContent-Transfer-Encoding: binary\r\n\r\n");
                    // The POST targets the table href rather than a key. The URL prefix is
                    // appended to the Host value as well, and AppendSlash adds a "/" after the
                    // prefix in the URL.
                    body.vQ("POST " + tableHref + this.GetUrlPrefix() + (this.AppendSlash ? "/" : "") + " HTTP/1.1\r\nHost: " + host + this.GetUrlPrefix() + "\r\nAccept-Encoding: gzip, deflate\r\nContent-Type: " + contentType + "\r\nContent-ID: " + (index + 1) + "\r\n");
                    flag = this.UseCsrfToken;
                    if (flag) {
                        body.vQ("Cookie: " + this.Connection.GetConnectionProperty("_sapcookie") + "\r\n");
                        body.vQ("X-CSRF-Token: " + this.Connection.GetConnectionProperty("_sapcsrftoken") + "\r\n");
                    }

                    // Only a content type of exactly application/atom+xml gets the Atom accept
                    // list; anything else asks for JSON.
                    flag = contentType.Equals("application/atom+xml");
                    if (flag) {
                        body.vQ("accept: application/atom+xml,application/atomsvc+xml,application/xml\r\n");
                    } else {
                        body.vQ("accept: application/json\r\n");
                    }

                    string payload = this.SerializeEntity(rows[index], contentType, version, namedText, columns, keyColumns, fieldNames, "", "insert");
                    // The XML declaration is prepended only to a non-empty payload whose content
                    // type contains "xml".
                    flag = StringHelper.IsNullOrEmpty(payload) || !contentType.Contains("xml");
                    if (!flag) {
                        payload = "<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?>\r\n" + payload;
                    }

                    // The length is taken from the value returned by StringHelper.ToUtf8Bytes, not from the
                    // string's character count.
                    body.vQ("Content-Length: " + StringHelper.ToUtf8Bytes(payload).Length + "\r\n");
                    // The blank line separates the part headers from the payload, and the payload
                    // is followed by a blank line before the next boundary.
                    body.vQ("\r\n" + payload + "\r\n\r\n");
                    index++;
                }
            }

            body.vQ("--changeset_" + changesetId + "--\r\n\r\n");
            body.vQ("--batch_" + batchId + "--\r\n");
            this.RequestData.PutValue("batchid", batchId);
            this.RequestData.PutValue("postdata", body.ToString());
            this.RequestData.PutValue("continueonerror", this.Connection.GetConnectionProperty("ContinueOnError"));
            this.AddODataVersionHeader(this.RequestData);
            this.RequestData.PutValue("parentType", "Singleton");
            BuilderState[] results = args.CallForItems(new ResetOperation(), this.RequestData);
            EvdeFen.Sql.ColumnInfo[] resultColumns = null;
            string[] resultFields = null;
            // Under UseIdUrl the Id column is read from the result's entry:id field. Otherwise
            // each key column is read from "properties:" plus the key name.
            flag = this.UseIdUrl;
            if (flag) {
                resultColumns = new EvdeFen.Sql.ColumnInfo[1];
                resultFields = new string[1];
                resultColumns[0] = new EvdeFen.Sql.ColumnInfo("Id", EvdeFen.Sql.ColumnInfo.DATA_TYPE_VARCHAR, 2000);
                resultFields[0] = "entry:id";
            } else {
                resultColumns = new EvdeFen.Sql.ColumnInfo[keyColumns.q()];
                resultFields = new string[keyColumns.q()];
                KeyEnumerator enumerator = keyColumns.b();
                int position = 0;
                while (enumerator.Dn()) {
                    string key = (string)enumerator.DS();
                    resultFields[position] = "properties:" + key;
                    resultColumns[position++] = new EvdeFen.Sql.ColumnInfo(keyColumns.e(key), 16, 255);
                }
            }

            try {
                connectionInfo.d("LastResultInfo");
                connectionInfo.q(resultColumns);
            } catch (Exception ex) {
                throw new CompileException("", ErrorFormatter.GetMessage(ex));
            }

            // Unlike the delete path, results are not paired with source rows. Every value here
            // comes from the result itself and is stored under its result column's name.
            int resultIndex = 0;
            while (resultIndex < results.Length) {
                BuilderState result = results[resultIndex];
                BuilderState resultRow = this.Context.CreateItem();
                string errorMessage = result.GetValue("error_message");
                resultRow.PutValue("ErrorMessage", errorMessage);
                resultRow.PutValue("Success", StringHelper.IsNullOrEmpty(errorMessage) ? "True" : "False");

                int index = 0;
                while (index < resultFields.Length) {
                    flag = StringHelper.IsNullOrEmpty(resultFields[index]);
                    if (!flag) {
                        resultRow.PutValue(resultColumns[index].GetColumnName(), result.GetValue(resultFields[index]));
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
                // sourceTable is passed here after all result rows are written. A failure surfaces
                // as a CompileException.
                connectionInfo.d(sourceTable);
            } catch (Exception ex) {
                throw new CompileException("", ErrorFormatter.GetMessage(ex));
            }
        }
        /// <summary>
        /// Returns fixed XML text built only from literal fragments.
        /// </summary>
        public string GetServiceInfo() {
            CamlStringBuilder builder = new CamlStringBuilder();
            builder.vQ("<mirorel:info                     desc='Searches for an entity in QuickBooks given an object type and entity name.'>");
            builder.vQ("<input name='*'               desc='Inputs may vary for various operations.' />");
            builder.vQ("<output name='id'             desc='Id of the returned entity.' />");
            builder.vQ("<output name='*'              desc='Entities may be returned with many values.' />");
            builder.vQ("</mirorel:info>");
            return builder.ToString();
        }

        /// <summary>
        /// Passed unchanged to ExecuteInsert on the single-row path; nothing in this class fills
        /// it.
        /// </summary>
        internal StringDictionary<string, EvdeFen.Sql.ColumnInfo> ColumnMap = new StringDictionary<string, EvdeFen.Sql.ColumnInfo>();
        protected internal string ObjectType = "";
        protected internal string EntityName = "";
        /// <summary>
        /// When true, the batch POST URL ends with "/" after the URL prefix; InsertEntityDirect
        /// sets it to false.
        /// </summary>
        protected internal bool AppendSlash = true;
    }
}
