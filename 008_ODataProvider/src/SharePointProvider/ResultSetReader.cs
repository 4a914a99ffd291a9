/*
 * Runs a select or union statement through a dispatch node and a join builder, and exposes the
 * resulting stage as a forward-only result set read page by page. Execute must come first: it
 * builds the stage and fetches the first page. After that, Next walks the buffered rows and asks
 * the stage for another page once the buffer is used up. Values are read from the current buffer
 * row, with optional type conversion against the column metadata.
 */
using System;
using EvdeFen.Sql;

namespace SharePointProvider {
   
    internal class ResultSetReader:IResultSet {
        private IJoinStage stage;

        private IDataConnection connection;

        private JoinFactory tables;
        
        private ItemList<QueryParameter> parameters;
        
        private int fetchSize;

        private int cacheSize;

        private int currentRow=0;

        internal ResultSetReader(IDataConnection cp, JoinFactory tables, ItemList<QueryParameter> arg) {
            connection=cp;
            this.tables=tables;
            this.parameters=arg;

            fetchSize=DefaultFetchSize;
            cacheSize=DefaultCacheSize;

            // A missing or non-numeric FETCHSIZE keeps the default of 10, and OPTCACHE likewise
            // keeps 10000.
            string size=this.connection.GetConnectionProperty(FetchSizeProperty);
            if (size!=null) {
                try {
                    fetchSize=Int32.Parse(size);
                } catch (Exception) {
                }
            }

            size=this.connection.GetConnectionProperty(CacheSizeProperty);
            if (size!=null) {
                try {
                    cacheSize=Int32.Parse(size);
                } catch (Exception) {
                }
            }
        }

        private DirectConnectionDispatch CreateDispatch() {
            DirectConnectionDispatch result=new DirectConnectionDispatch(connection);
            return result;
        }

        private JoinSelectBuilder CreateJoinBuilder(QueryContext query, bool union) {
            JoinSelectBuilder result = union? new UnionJoinSelectBuilder(connection, tables, query, fetchSize, cacheSize): new JoinSelectBuilder(connection, tables, query, fetchSize, cacheSize);
            return result;
        }

        private SqlClauseBuilder CreateSelectBuilder(SqlQueryStatement e) {
            SqlClauseBuilder result=new SqlClauseBuilder(connection, tables, (SqlSelectStatement)e, null);
            return result;
        }
        
        private UnionQueryBuilder CreateUnionBuilder(SqlQueryStatement b) {
            UnionQueryBuilder result=new UnionQueryBuilder(connection, tables, (SqlSelectUnionStatement)b, null);
            return result;
        }

        private object GetCell(int col) {
            // Returns null when there is no stage; otherwise currentRow must point inside the
            // current buffer.
            object result=stage==null? null: stage.GetBuffer().GetRows()[currentRow].Get(col).GetValue();
            return result;
        }

        private void Prepare() {
        }

        private void Release() {
            if (stage!=null) stage.Close();
            stage=null;
        }

        /// <summary>
        /// Fetch(true) loads the first page at once, so a later Next starts from a filled buffer.
        /// </summary>
        internal void Execute(SqlQueryStatement l, StatementGrouper con) {
            try {
                stage=Run(l, this.parameters, con);
                stage.Fetch(true);
            } catch (Exception e) {
                throw e;
            }
        }

        protected virtual IJoinStage Run(SqlQueryStatement query, ItemList<QueryParameter> parameters, StatementGrouper l) {
            IJoinStage result = null;
            Prepare();

            // The order matters: the query node is attached to the dispatch before parameters are
            // set on the dispatch result, and that result is then passed to the join builder that
            // produces the stage.
            DirectConnectionDispatch left = CreateDispatch();
            QueryNode<IDataConnection> right = CreateQueryNode(query);
            right.Attach<QueryContext>(left);
            left.GetResult().SetParameters(parameters, l);

            JoinSelectBuilder exp = CreateJoinBuilder(left.GetResult(), query is SqlSelectUnionStatement);
            right.Attach<IJoinStage>(exp);

            result = exp.GetResult();
            // Starts one before the first row, so the first Next moves to index 0.
            currentRow = RowStartIndex;
            return result;
        }

        private QueryNode<IDataConnection> CreateQueryNode(SqlQueryStatement query) {
            QueryNode<IDataConnection> result = query is SqlSelectUnionStatement? (QueryNode<IDataConnection>)CreateUnionBuilder(query): CreateSelectBuilder(query);
            return result;
        }

        private bool HasRows() {
            if (stage == null ) {
                return false;
            } else {
                // Also rewinds currentRow to before the first row.
                bool result=stage.GetBuffer().GetRows().Count>0;
                currentRow = RowStartIndex;
                return result;
            }
        }

        public bool Next() {
            if (stage==null) {
                return false;
            } else {
                // Example: with a buffer of 10 rows and currentRow 9, the move to 10 runs past the
                // buffer, so currentRow becomes 0 and the stage loads the next page. The return
                // value of Fetch says whether a page was loaded.
                currentRow++;
                int count=stage.GetBuffer().GetRows().Count;
                if (currentRow<count) {
                    return true;
                } else {
                    currentRow=RowStartIndex+1;
                    return stage.Fetch(false);
                }
            }
        }

        public void Close() {
            Release();
        }

        /// <summary>
        /// Moving backwards is never possible.
        /// </summary>
        public bool Previous() {                     
            return false;		
        }

        /// <summary>
        /// Only a jump to RowStartIndex is supported. It reloads from the first page and reports
        /// whether any row came back; any other row returns false.
        /// </summary>
        public bool Absolute(int row) {
            if (row==RowStartIndex) {
                stage.Fetch(true);
                return HasRows();
            } else {
                return false;
            }
        }
        
        public int GetColumnCount() {
            int result=stage.GetColumnCount();
            return result;
        }

        /// <summary>
        /// A null cell, or dataType -1, returns the value as stored. When the requested type
        /// matches the column's metadata type, a DateTime is wrapped in DateTimeParser. Otherwise
        /// the value is converted to text and parsed into the requested type using the column's
        /// scale.
        /// </summary>
        public object GetValue(int col, int dataType) {
            object obj = GetCell(col);

            if (obj==null) {
                return obj;
            } else if (dataType==-1) {
                return obj;
            }

            ColumnInfo[] cols=GetMetadata();
            if (dataType==cols[col].GetDataType()) {
                if (obj is DateTime) {
                    return new DateTimeParser((DateTime)obj);
                } else {
                    return obj;
                }
            } else {
                int scale=cols[col].GetScale();
                string value=Convert.ToString(obj);
                return ValueFormatter.ValueConverter.Parse(value, dataType, scale);
            }
        }

        public object GetValue(int col) {
            return GetCell(col);
        }

        public ColumnInfo[] GetMetadata() {
            ColumnInfo[] result=stage.GetColumns();
            return result;
        }

        public int GetRowsAffected() {
            int result=stage.GetRowsAffected();
            return result;
        }

        /// <summary>
        /// Like the other metadata and count accessors, this needs a stage, so Execute must have
        /// run.
        /// </summary>
        public void AddNextPageWatcher(INextPageWatcher watcher) {
            stage.AddNextPageWatcher(watcher);
        }

        /// <summary>
        /// The row index that means "before the first row" in the buffer.
        /// </summary>
        public static int RowStartIndex=-1;

        private static int DefaultFetchSize=10;

        private static int DefaultCacheSize=10000;

        private static string FetchSizeProperty="FETCHSIZE";

        private static string CacheSizeProperty="OPTCACHE";
    }
}
