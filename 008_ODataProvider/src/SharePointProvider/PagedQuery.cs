/*
 * Holds one page of a query's results and links it to the page after it. Rows are read lazily on
 * the first GetRows or RowCount call, which drains the request handle. Rows marked as schema rows
 * are split off to build column information, and the rest are kept as data rows. For query modes 0
 * and 4 a RowSink is exposed through GetPageHandler, and each record it receives may carry a
 * "rows@next" token. A new token re-runs the same query with that token added to a copy of the
 * request parameters, and the result becomes NextPage. A query-backed page needs SetReader before
 * its rows are read.
 */
using System;

using EvdeFen.Sql;

namespace SharePointProvider
{
    internal class PagedQuery
    {
        private DataAccessBase dataAccess;
        private EvdeFen.Sql.SQLQuery query;
        private ItemList<EvdeFen.Sql.QueryParameter> parameters;
        private object state;
        private RequestParameters requestParameters;
        /// <summary>
        /// Only modes 0 and 4 get a RowSink, so only those pages can fetch a following page.
        /// </summary>
        private int queryMode;
        private RowSink rowSink;
        /// <summary>
        /// Only stored here; it is set from outside through SetRowOffset.
        /// </summary>
        private long rowOffset;
        private ColumnFilter columns;
        private ItemList<IDataNode2> rows;
        private bool includeSchema;
        /// <summary>
        /// Null until SetReader is called; EnsureLoaded reads from it without a null check.
        /// </summary>
        private RequestHandle reader;
        /// <summary>
        /// The token that fetched this page, compared in CheckNextPage so a record repeating it
        /// does not fetch the same page again.
        /// </summary>
        private string continuationToken;
        private EvdeFen.Sql.INextPageWatcher nextPageWatcher;
        /// <summary>
        /// Stays null until the first qualifying token arrives; once set, CheckNextPage stops
        /// fetching from this page.
        /// </summary>
        private PagedQuery nextPage;
        /// <summary>
        /// Guards EnsureLoaded so the reader is drained at most once.
        /// </summary>
        private bool loaded;

        public PagedQuery(DataAccessBase dataAccess, EvdeFen.Sql.SQLQuery query, ItemList<EvdeFen.Sql.QueryParameter> parameters, object state, RequestParameters requestParameters, int queryMode)
        {
            this.dataAccess = dataAccess;
            this.query = query;
            this.parameters = parameters;
            this.state = state;
            this.requestParameters = requestParameters;
            this.queryMode = queryMode;
			
            if (queryMode == 0 ||
                queryMode == 4)
            {
                this.rowSink = new RowSink(this);
            }
            else
            {
                this.rowSink = null;
            }
			
            this.columns = null;
            this.rows = null;
            // The page reads schema rows when StringUtil.kn rejects the configured
            // ResultsIncludeSchema string.
            this.includeSchema = !StringUtil.kn(AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.ResultsIncludeSchema));
            this.reader = null;
            this.continuationToken = null;
            this.nextPageWatcher = null;
            this.loaded = false;
        }

        /// <summary>
        /// Builds an already loaded page from given rows, so EnsureLoaded returns at once and never
        /// touches the null query or reader.
        /// </summary>
        public PagedQuery(ItemList<IDataNode2> rows)
        {
            this.dataAccess = null;
            this.query = null;
            this.parameters = null;
            this.state = null;
            this.requestParameters = null;
            this.queryMode = 0;
            this.columns = null;
            this.rows = rows;
            this.includeSchema = false;
            this.reader = null;
            this.continuationToken = null;
            this.rowSink = null;
            this.nextPageWatcher = null;
            this.loaded = true;
        }

        public EvdeFen.Sql.SQLQuery Query()
        {
            EvdeFen.Sql.SQLQuery result = this.query;
            return result;
        }

        public string ContinuationToken()
        {
            string result = this.continuationToken;
            return result;
        }

        public long RowOffset()
        {
            long result = this.rowOffset;
            return result;
        }

        public ItemList<IDataNode2> GetRows()
        {
            this.EnsureLoaded();
            ItemList<IDataNode2> result = this.rows;
            return result;
        }

        /// <summary>
        /// Returns 0 when the rows list is null, which can happen on a page built from a null list.
        /// </summary>
        public int RowCount()
        {
            this.EnsureLoaded();
            int result;
            if (this.rows == null)
            {
                result = 0;
            }
            else
            {
                result = this.rows.e();
            }
            return result;
        }

        public PagedQuery NextPage()
        {
            PagedQuery result = this.nextPage;
            return result;
        }

        internal void SetRowOffset(long offset)
        {
            this.rowOffset = offset;
        }

        internal void SetReader(RequestHandle reader)
        {
            this.reader = reader;
        }

        internal RequestContext GetPageHandler()
        {
            RequestContext result = this.rowSink;
            return result;
        }

        private void EnsureLoaded()
        {
            if (this.loaded)
            {
                return;
            }
			
            // Set before reading, so if reading throws partway, later calls return the rows
            // collected so far instead of reading again.
            this.loaded = true;
            // The table comes from the parsed statement when there is one. For command type 4 it
            // is built from the original query text. Otherwise it is a table named DUMMY.
            EvdeFen.Sql.SqlTable table = null;
            if (this.query.GetQuery().GetStatement() != null)
            {
                table = this.query.GetQuery().GetStatement().GetTable();
            }
            else
            {
                if (this.query.GetCommandType() == 4)
                {
                    table = new EvdeFen.Sql.SqlTable(this.query.GetQuery().GetOriginal());
                }
            }
			
            if (table == null)
            {
                table = new EvdeFen.Sql.SqlTable("DUMMY");
            }
			
            ItemList<IDataNode2> schemaRows = new ItemList<IDataNode2>();
            this.rows = new ItemList<IDataNode2>();
            bool readSchema = this.includeSchema;
            string tableName = null;
            // Reads rows while P() is false and I(-1) is true, taking each row from y().
            while (!this.reader.P() &&
                this.reader.I(-1))
            {
                IDataNode2 row = this.reader.y();
                // A schema row carries "@isschema". Only the first such row's TableName is kept.
                if (readSchema &&
                    row.FindText("@isschema") != null)
                {
                    if (tableName == null)
                    {
                        tableName = row.FindText("TableName");
                    }
                    schemaRows.Add(row);
                }
                else
                {
                    // Schema reading turns off at the first data row that follows a schema row.
                    // For example, S,S,D,S yields two schema rows and the data rows D,S. Data rows
                    // before any schema row leave it on.
                    if (readSchema &&
                        schemaRows.e() > 0)
                    {
                        readSchema = false;
                    }
                    this.rows.Add(row);
                }
            }
			
            // When kn holds for the collected name, the table chosen above supplies it.
            if (StringUtil.kn(tableName))
            {
                tableName = table.GetName();
            }
			
            this.columns = BuildColumns(this.dataAccess.GetConnection(), tableName, schemaRows);
        }

        private void CheckNextPage(DataRecord record)
        {
            // Fetches only when no next page exists yet and the token is non-null, non-empty and
            // different from this page's own token.
            if (this.nextPage == null &&
                record != null)
            {
                string token = record.s("rows@next");
                if (token != null &&
                    !"".Equals(token) &&
                    (this.continuationToken == null ||
                    !token.Equals(this.continuationToken)))
                {
                    this.FetchNextPage(token);
                }
            }
        }

        private void FetchNextPage(string token)
        {
            try
            {
                if (this.nextPageWatcher != null)
                {
                    EvdeFen.Sql.INextPageWatcher watcher = this.nextPageWatcher;
                    // The watcher is notified before the query runs.
                    watcher.OnNextPage();
                }
				
                // The copy keeps the token out of this page's own parameters.
                RequestParameters nextParameters = PagedQuery.CopyParameters(this.requestParameters);
                nextParameters.W("rows@next", token);
                this.nextPage = this.dataAccess.ExecuteQueryWithRetry(this.query, this.parameters, 0, this.state, nextParameters, this.queryMode, FetchMode.NextPage);
                // Recording the token on the new page stops its own records from fetching that
                // page again.
                this.nextPage.continuationToken = token;
            }
            catch (System.Exception ex)
            {
                // Any failure is logged and rethrown as a ProviderException with an empty message.
                this.Log("Error: " + StringUtil.GetExceptionMessage(ex), 0);
                throw new ProviderException("", ExceptionDescriber.W(ex));
            }
        }

        private void Log(string message, int level)
        {
            // Messages are written only when the connection is a SharePointConnection2 and are
            // dropped otherwise.
            EvdeFen.Sql.IDataConnection connection = this.dataAccess.GetConnection();
            if (connection is SharePointConnection2)
            {
                ((SharePointConnection2) connection).WriteLog(message, level);
            }
        }

        /// <summary>
        /// Pairs each built ColumnInfo at position i with schema row i. It rebuilds the column with
        /// i as its ordinal and the row's BaseColumnName, falling back to the built column name
        /// when that is absent. For example, a schema row with BaseColumnName "Title" under alias
        /// "T" yields a column named Title with alias T. No schema rows give an empty filter.
        /// </summary>
        private static ColumnFilter BuildColumns(EvdeFen.Sql.IDataConnection connection, string tableName, ItemList<IDataNode2> schemaRows)
        {
            MetadataSqlAccess metadata;
            if (schemaRows != null &&
                schemaRows.e() > 0)
            {
                metadata = new MetadataSqlAccess(null);
                metadata.SetConnection(connection);
                EvdeFen.Sql.ColumnInfo[] infos = metadata.BuildColumnInfos(tableName, schemaRows, false);
                EvdeFen.Sql.ColumnInfo[] result = new EvdeFen.Sql.ColumnInfo[infos.Length];
                for (int index = 0; index < infos.Length; index++)
                {
                    EvdeFen.Sql.ColumnInfo info = infos[index];
                    string baseColumnName = schemaRows.cf(index).FindText("BaseColumnName");
                    if (baseColumnName == null)
                    {
                        baseColumnName = info.GetColumnName();
                    }
					
                    result[index] = new EvdeFen.Sql.ColumnInfo(index, info.GetTableName(), info.GetTableAlias(), baseColumnName, info.GetColumnAlias(), info);
                }
				
                return new ColumnFilter(result);
            }
			
            return new ColumnFilter( new EvdeFen.Sql.ColumnInfo[0]);
        }

        private static RequestParameters CopyParameters(RequestParameters source)
        {
            // A null source yields an empty parameter set, so FetchNextPage can always add the
            // token.
            if (source == null)
            {
                return new RequestParameters();
            }
			
            RequestParameters copy = new RequestParameters();
            // Copies each key and value into a new set, so the two sets have separate entries.
            for (KeyEnumerator keys = source.q(); keys.fo(); )
            {
                object key = keys.fQ();
                copy.W(key, source.q(key));
            }
			
            return copy;
        }

        /// <summary>
        /// Passed to the request as its context; each record it receives goes to the owning page's
        /// CheckNextPage.
        /// </summary>
        internal sealed class RowSink : RequestContext
        {
            private PagedQuery owner;

            public RowSink(PagedQuery owner)
            {
                this.owner = owner;
            }

            public void HandleRow(SessionSettings settings, DataRecord record)
            {
                this.owner.CheckNextPage(record);
            }
        }
    }
}
