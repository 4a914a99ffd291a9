/*
 * Exposes the rows of an engine query result through the forward-only IResultSet cursor. Execute
 * builds the result with BuildResult and places the cursor before the first row. Next walks the
 * rows of the page the result currently holds and asks the result for another page once that page
 * is used up. GetValue reads from the row under the cursor and converts it with the primary
 * evaluation settings, so QueryContext must be initialized first. After Close, the metadata and
 * count accessors cannot be used.
 */
namespace ODataProvider {
    using System;
    using EvdeFen.Sql;
    
    class ResultSetReader : IResultSet {
        /// <summary>
        /// The position before the first row; a new page restarts the cursor at StartIndex + 1,
        /// which is 0.
        /// </summary>
        public static int StartIndex = -1;

        private IQueryResult engineRd = null;

        private IDataConnection conn = null;
        private ExecutionContext executionContext;
        private String dateFormat;
        private int cursor = 0;

        /** Flag indicating that 'next' needs to be advanced before returning any results. */
        private bool beforeFirst = true;

        internal ResultSetReader(IDataConnection conn, ExecutionContext executionContext) {
            this.conn = conn;
            this.executionContext = executionContext;
        }
        
        private Cbl bootstraps() {
            Cbl b = new Cbl(this.conn);
            return b;
        }
        
        private Cbx executesFirsts(BindContext engineRs, bool isUnion) {
            Cbx ds = isUnion ? new Cbb(this.conn, executionContext, engineRs) : new Cbx(this.conn, executionContext, engineRs);
            return ds;
        }

        private NameHelper selectsFirsts(SqlQueryStatement query, ConditionWriter AEParamBlock) {
            NameHelper cq = new NameHelper(this.conn, executionContext, (SqlSelectStatement)query, null, AEParamBlock);
            return cq;
        }
        
        private Cbe unionsFirsts(SqlQueryStatement query, ConditionWriter AEParamBlock) {
            Cbe cq = new Cbe(this.conn, executionContext, (SqlSelectUnionStatement)query, null, AEParamBlock);
            return cq;
        }
        
        private object getValFromRow(int num) {
            // Reads column num of the row at the cursor within the current page; returns null once
            // the result has been released.
            object result = (engineRd == null) ? null : engineRd.Ik().It().get_Item(cursor).Cy(num).Cx();
            return result;
        }

        private String getDateFormat() {
            if (dateFormat != null) return dateFormat;
            // Computed once and cached for the life of the reader.
            dateFormat = QueryContext.SettingsFor(true).O().DateTimeFormat.ShortDatePattern;
            return dateFormat;
        }

        private void closeFetch() {
        }

        private void stopReading() {
            // IH(true) runs before the reference is dropped; a second call does nothing because
            // engineRd is then null.
            if (engineRd != null)
                engineRd.IH(true);
            engineRd = null;
        }
        
        internal void Execute(SqlQueryStatement query, QueryParameterCollection parameters,
            int paramsType, PushdownAnalyzer selector, CriteriaValueCache updateableState, SqlTable impliedTable) {
            try {
                engineRd = BuildResult(query, parameters, selector, updateableState, impliedTable, paramsType);
                firstEngine();
            } catch(Exception e) {
                throw e;
            }
        }
        
        protected virtual IQueryResult BuildResult(SqlQueryStatement query, QueryParameterCollection parameters,
            PushdownAnalyzer selector, CriteriaValueCache updateableState, SqlTable impliedTable, int paramsType) {
            IQueryResult result = null;
            closeFetch();
            // The order of these steps is fixed. The builder tree for the select or union first
            // visits the Cbl. The Cbl's context then receives the QueryContext and the updateable
            // state through gy. Only after that is the second stage created from the same context
            // and visited by the builder tree, and its Qg() is returned.
            Cbl bl = bootstraps();
            ConditionWriter AEParamBlock = new QueryContext(parameters, paramsType, impliedTable, selector);
            SubQueryBuilder<IDataConnection> firstsWriter = createFirsts(query, AEParamBlock);
            firstsWriter.IR(bl);
            bl.Qg().gy(AEParamBlock, updateableState);
            Cbx ds = executesFirsts(bl.Qg(), query is SqlSelectUnionStatement);
            firstsWriter.IR(ds);
            result = ds.Qg();
            IQueryResult c = result;
            return c;
        }
        
        private SubQueryBuilder<IDataConnection> createFirsts(SqlQueryStatement query, ConditionWriter AEParamBlock) {
            SubQueryBuilder<IDataConnection> cw = (query is SqlSelectUnionStatement)
                ? (SubQueryBuilder<IDataConnection>)unionsFirsts(query, AEParamBlock)
                : selectsFirsts(query, AEParamBlock);
            return cw;
        }
        
        private bool firstEngine() {
            bool result;
            if (engineRd == null) return false;
            // Resets to before the first row, so the next call to nextEngine passes true to ID.
            this.cursor = StartIndex;
            this.beforeFirst = true;
            result = true;
            return result;
        }
        
        private int engineLength() {
            Ckl currResult = engineRd == null ? null : engineRd.Ik();
            int result = currResult == null ? 0 : currResult.It().get_Count();
            return result;
        }

        /// <summary>
        /// Restarts at index 0 of a new page and reports whether the result supplied one.
        /// beforeFirst is true only on the first page request after a reset.
        /// </summary>
        private bool nextEngine() {
            cursor = StartIndex + 1;
            bool wasBeforeFirst = beforeFirst;
            this.beforeFirst = false;
            bool result = engineRd.ID(wasBeforeFirst);
            return result;
        }
        
        public bool Next() {
            // Logging happens before the null check and shows the cursor before it advances.
            if (QueryContext.IsLogging()) {
                int size = engineLength();
                QueryContext.Log("ExecRS.Cursor: " + (cursor + 1) + " of " + size);
            }
            
            if (engineRd == null) {
                return false;
            }
            int len = engineRd.Ik().It().get_Count();
            this.cursor = this.cursor + 1;

            // With a 3-row page after a reset, the cursor moves from -1 to 0, 1 and 2, each
            // returning true. The fourth call gives 3, which is not below 3, so nextEngine
            // decides.
            bool result = ((cursor < len) || nextEngine());
            return result;
        }
        
        /// <summary>
        /// The cursor only moves forward.
        /// </summary>
        public bool Previous() {
            bool result = false;
            return result;
        }
        
        public ColumnInfo[] GetMetadata() {
            ColumnInfo[] result = engineRd.IR();
            return result;
        }

        public void Close() {
            stopReading();
        }
        
        public int GetRowsAffected() {
            int result = engineRd.IM();
            return result;
        }

        /// <summary>
        /// Only StartIndex is accepted, and it resets the cursor as Execute does; any other row
        /// gives false.
        /// </summary>
        public bool Absolute(int row) {
            bool result;
            if (row == StartIndex) {
                result = firstEngine();
            } else result = false;
            return result;
        }
        
        public int GetColumnCount() {
            int result = engineRd.Iy();
            return result;
        }
            
        public object GetValue(int columnNum) {
            object result = GetValue(columnNum, GetMetadata()[columnNum].GetDataType());
            return result;
        }
        
        public object GetValue(int columnNum, int newType) {
            object val = getValFromRow(columnNum);
            if (val == null) {
                return val;
            }
            bool asDate = val is DateTime;
            if (asDate) val = new DateTimeParser((DateTime)val);
            // Type code -99 asks for the raw value, with only the date kind applied from the
            // column's own type.
            if (newType == -99) {
                if (asDate) QueryContext.ApplyDateKind((DateTimeParser)val, GetMetadata()[columnNum].GetDataType());
                return val;
            }
            ColumnInfo[] metas = GetMetadata();
            int dt = metas[columnNum].GetDataType();
            if (asDate) QueryContext.ApplyDateKind((DateTimeParser)val, dt);
            if (newType == dt)
                return val;
            String temp;
            // Otherwise the value is first formatted as a string. Type 17 uses HH:mm:ss.fff when
            // Ph() is positive and HH:mm:ss otherwise, type 5 uses the cached short date pattern,
            // and any other type goes through Jw.
            if (dt == 17) {
                String timeFormat = (((DateTimeParser)val).Ph() > 0) ? "HH:mm:ss.fff" : "HH:mm:ss";
                temp = QueryContext.SettingsFor(true).j(val, timeFormat);
            }
            else if (dt == 5)
                temp = QueryContext.SettingsFor(true).j(val, getDateFormat());
            else
                temp = QueryContext.SettingsFor(true).Jw(val);
            // Type code 16 takes that string as it is; other codes are converted from it using the
            // column's scale.
            if (newType == 16)
                return temp;
            int dlen = metas[columnNum].GetScale();
            return QueryContext.SettingsFor(true).h(temp, newType, dlen);
        }

        public void AddNextPageWatcher(INextPageWatcher npw) {
            this.engineRd.IJ(npw);
        }
    }
}
