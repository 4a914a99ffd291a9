/*
 * Shared base for query executors. Subclasses implement transactions, metadata and ExecuteQuery,
 * while this class supplies the common path from a parsed SQL query to a result set.
 * ExecuteQueryCore maps the statement kind to a command code, translates the query and picks a
 * reader (sliced, combined, parallel or paged). A configuration flag then decides whether
 * CreateResultSet or CreateQueryResult builds the result. Both builders take rows and field
 * descriptions from the reader, derive a SELECT whose metadata describes the columns, and wrap
 * everything in a PagedResultSet; batch statements yield only an affected-row count. One lazily
 * created ExecutionSession serves every request, and helpers build schema file paths and keep flat
 * name/value pair lists.
 */
using System;
using System.Data;


using HttpResponse = System.Net.HttpWebResponse;

using EvdeFen.Sql;
using EvdeFen;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Net;
using System.Linq;

namespace FacebookConnector
{
    /// <summary>
    /// Utility functions and constants.
    /// </summary>
    abstract class QueryExecutorBase : IQueryEvaluation, INextPageWatcher, ITableProvider, IDataAccess
{
        
        /// <summary>
        /// Left to each concrete executor: transaction control, catalog, schema, table, column,
        /// index and procedure metadata, the public ExecuteQuery entry point and the connection
        /// lifecycle. ExecuteQueryCore below is the shared protected path an implementation can
        /// route ExecuteQuery through.
        /// </summary>
        public abstract bool GetAutoCommit();
        public abstract void SetAutoCommit(bool autoCommit);
        public abstract void BeginTransaction();
        public abstract void CommitTransaction();
        public abstract void RollbackTransaction();
        public abstract int GetIsolationLevel();
        public abstract void SetIsolationLevel(int level);
        public abstract void Reset();
        public abstract CatalogInfo[] GetCatalogs();
        public abstract SchemaInfo[] GetSchemas(String catalog);
        public abstract TableInfo[] GetTables(String catalog, String schema, String tableName);
        public abstract TableInfo[] GetViews(String catalog, String schema, String viewName);
        public abstract EvdeFen.Sql.ColumnInfo[] GetColumns(String catalog, String schema, String tableName);
        public abstract IndexInfo[] GetIndexes(String catalog, String schema, String tableName);
        public abstract SpInfo[] GetProcedures(String catalog, String schema, String procedureName);
        public abstract SpParameterInfo[] GetProcedureParameters(String catalog, String schema, String procedureName);
        public abstract IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int timeoutMs);
        public abstract void TestConnection();   // attempt to open connection
        public abstract void Connect();   // actually open the connection, if unopened
        public abstract void Disconnect();         // disconnect from server


        #region Class Data

        private int useInternalFloat = -1;
        /// <summary>List of types to ignore passed via IgnoreTypes connection property, typically for unsupported types.</summary>
        private ResultList<String> ignoreList = null;
        /// <summary>
        /// Cache for GetOrCreateSchema. It is filled on the first call and reused afterwards, so a
        /// later change to the connection's schema name is not reflected.
        /// </summary>
        private PreferenceStore schemaStore;
        /// <summary>Connection to data source.</summary>
        protected internal ConnectionSession Connection;
        /// <summary>
        /// Next data access in the chain; it may be null. PrepareQuery and GetTablesByTypes
        /// delegate to it and return null when it cannot serve them.
        /// </summary>
        protected internal IDataAccess InnerDataAccess;

        #endregion

        /// <summary>
        /// The connection is cast to ConnectionSession, so passing any other IDataConnection throws
        /// InvalidCastException; SetConnection applies the same cast.
        /// </summary>
        protected internal QueryExecutorBase(IDataConnection connection, IDataAccess next) {
            this.Connection = (ConnectionSession) connection;
            InnerDataAccess = next;
        }
        public virtual void SetConnection (IDataConnection connection) { 
            this.Connection = (ConnectionSession) connection;
        }

        /// <summary>
        /// CreateQueryResult reads the results-include-schema setting from this object, which comes
        /// from Connection.XJ().
        /// </summary>
        public DbOption GetDbOption () {
            DbOption option = Connection.XJ();

            return option;
        }

        public IDataAccess GetNext () {

            IDataAccess next = InnerDataAccess;

            return next;
        }

        /// <summary>
        /// Delegates only when the inner access also implements ITableProvider. A null inner access
        /// fails the is-test too, so the caller gets null rather than an exception.
        /// </summary>
        public virtual TableInfo[] GetTablesByTypes (String catalog, String schema, String tableName, String[] types) {

            TableInfo[] tables;

            if ( InnerDataAccess is ITableProvider ) {

                tables = ((ITableProvider) InnerDataAccess).GetTablesByTypes(catalog, schema, tableName, types);

            }
            else {

                tables = null;
            }
            return tables;
        }

        public virtual IResultSet PrepareQuery(SQLQuery query) {

            IResultSet result;
            
            if ( InnerDataAccess != null ) {

                result = InnerDataAccess.PrepareQuery(query);
            }
            else {

                result = null;
            }

            return result;
        }
        /// <summary>
        /// CreateResultSet registers this instance as a page watcher, so each later page that is a
        /// PagedResultSet gets a NextPageToken row appended; other page objects are ignored.
        /// </summary>
        public virtual void OnNextPage (Object page) {
            PagedResultSet resultSet;
            if ( page is PagedResultSet ) {
                resultSet = (PagedResultSet) page;
                AddNextPageTokenRow(resultSet);  
            }
        }
        /// <summary>
        /// Nothing is done when a page ends.
        /// </summary>
        public void OnPageEnd (EvdeFen.Sql.PageInfo pageInfo) {}

        
        public ResultList<IParameterBag> ParseSchemaFile(String tableName, bool rsd) {
            NameValueTable headers = new NameValueTable();
            headers.O("@info", "1");

            String path = GetSchemaPath(tableName, rsd);
            QueryRequest request = QueryRequest.d(path, headers);
            ExecutionSession executionSession = GetSession();
            RowCollectingOptions options = new RowCollectingOptions();

            ExecutionPlan plan = executionSession.G((String)request.W());
            if ( plan != null ) {
                IRequestContext context = executionSession.G(request, options);
                executionSession.F(context, plan);
            }
            ResultList<IParameterBag> rows = options.A();
            return rows;  
        }

        /// <summary>
        /// The capability check is delegated to the evaluator returned by Connection.vo().
        /// </summary>
        public virtual IQueryEvaluationResult CanExecute (SQLQuery query) {
            IQueryEvaluation evaluation = Connection.vo();
            IQueryEvaluationResult result = evaluation.CanExecute(query);
            return result;
        }
        public IDataConnection GetConnection () {

            IDataConnection connection = Connection;

            return connection;
        }

        /**
         * <summary> Converts a table name into the path of its RSD or MIROREL file. </summary>
         *
         * <param name="tableName"> the table name. </param>
         * <param name="rsd"> whether the RSD extension is used instead of MIROREL. </param>
         * <returns> String filename </returns>
         */

        protected internal String GetSchemaPath (string tableName, bool rsd) {

            String path;
            // A name that already contains a dot is treated as a file name with its own extension,
            // so no .rsd or .mirorel suffix is added.
            if ( tableName.IndexOf('.') >= 0 ) {

                path = CombinePath(Connection.aM(), tableName);
            }
            else {

                // Example: if Connection.aM() returns "/schemas", table "Posts" gives
                // "/schemas/Posts.rsd" when rsd is true and "/schemas/Posts.mirorel" otherwise,
                // while "Posts.rsd" is combined unchanged.
                path = CombinePath(Connection.aM(), tableName) + (rsd ? ".rsd" : ".mirorel");
            }

            return path;
        }

        /*!i*
        * <summary> Gets the name of the table or procedure that a query targets.</summary>
        *
        * <param name="parser"> the parsed query. </param>
        * <param name="commandType"> the command type of the query </param>
        * <returns> String table or procedure name </returns>
        */

        protected internal static String GetQueryTableName (EvdeFen.Sql.SqlParser parser, int commandType) {

        String name;

        // Command type 4 marks a call-style command. The stored procedure name is tried first,
        // then the EXEC target, and only then the raw third word of the original text.
        if ( commandType == 4 ) {
            if ( parser.GetCallable() != null ) {
                name = parser.GetCallable().GetSPName();
            }
            else {

            if ( parser.GetExec() != null ) {

                name = parser.GetExec().GetTableName();
            }
            else {
                /* For these commands we take the third token of the statement as the name. */

                EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(parser.GetOriginal());

                String[] tokens = SqlHelper.Words(tokenizer);

                // A statement with fewer than three words gives an empty name rather than an index
                // error.
                if ( tokens.Length >= 3 ) {

                    name = tokens[2];
                }
                else {

                    name = "";
                }
            }
            }
        }
        else {
            /* This is a single table statement of some sort. Get the table name of the statement. */

            if ( parser.GetStatement() != null ) {

                name = parser.GetStatement().GetTableName();
            }
            else {

                name = "";
            }
        }

        return name;
        }
        // Determine the type of a field, falling back to string for ignored types.
        /*!i*
         * 
         * <param name="fieldType"> The type of the column </param>
         * 
         * <returns> The type of the field as a string</returns>
         */
        protected internal String ResolveColumnType (String fieldType) {

            // The ignore list is built once, on the first call, from the lower-cased IgnoreTypes
            // connection property; later calls reuse it even if the property changes.
            String resolvedType = fieldType;

            if ( ignoreList == null ) {

                ignoreList = new ResultList<String>();

                String ignoreTypes = this.Connection.GetConnectionProperty("ignoretypes");

                // A null or empty property adds nothing to the list.
                if ( ignoreTypes != null && !ignoreTypes.Equals("") ) {

                    ignoreTypes = ignoreTypes.ToLower();

                    try {

                        String[] types = Strings.LD(ignoreTypes, ',');
                        for ( int index = 0; index < types.Length; index++  ) {
                            ignoreList.Add(types[index]);
                        }
                    }
                    catch ( Exception ex ) {

                    // A failure while splitting the property is handed to MessageFormatter.y,
                    // together with the lowered value, and the exception it returns is thrown.
                    throw MessageFormatter.y("InvalidConnectionProperty", "Incorrect value for the connection property Ignore Types. It must be a comma-separated string of types. The following value was provided: [{0}].", ex, ignoreTypes);
                    }

                }
                 

            }

            // Only the field side is lowered here because the list entries were lowered when it
            // was built. A "*" entry turns every type into string, and an entry "blob" turns
            // fieldType "BLOB" into "string", while unmatched types pass through.
            if (ignoreList.H() > 0 && (ignoreList.Contains("*") || (fieldType != null && ignoreList.Contains(fieldType.ToLower())))) {

                /* fallback the converting ignoring types to string type */
                resolvedType = "string";
            }


            // A null fieldType that no rule replaced still resolves to "string", so this method
            // never returns null.
            if (resolvedType == null) {

                resolvedType = "string";
            }

        
            String result = resolvedType;
            return result;
        }

        /// <summary>Use the connection schema as the namespace.</summary>
        protected internal PreferenceStore GetOrCreateSchema() {

            String name;
            
            // When Connection.sl reports SupportsMultipleSchemas, the fixed name "Facebook" is
            // used. Otherwise the connection's schema name is used, falling back to "Facebook"
            // when that is null or empty.
            if ( schemaStore == null ) {

                if ( Connection.sl(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas) ) {

                    name = "Facebook";
                }
                else {

                    name = Connection.GetSchemaName();

                    if ( Strings.IsNullOrEmpty(name) ) {

                        name = "Facebook";
                    }
                }
                schemaStore = PreferenceStore.O(name);
            }

            PreferenceStore store = schemaStore;

            return store;
        }


        /*!i*
         * <summary> 
         * Executes a query and creates an IResultSet from the response it gets.
         * </summary>
         * <param name="query"> the SQL query being executed</param> 
         * <param name="queryArgs"> objects to be substituted for the special '?' symbol in the query.</param>
         * <param name="depth"> the execution depth</param>
         * <param name="requestKey"> the key passed on to the request</param>
         * <param name="headers"> the request headers</param>
         * <returns> a ResultSet with information about the query and any response it might have</returns>
         */
        protected virtual IResultSet ExecuteQueryCore(SQLQuery query, EvdeFen.Sql.QueryParameterCollection queryArgs, int depth, String requestKey, NameValueTable headers)
        {
            // Maps the statement to the code handed to the readers: 1 for INSERT or UPSERT, 2 for
            // UPDATE or MERGE, 3 for DELETE, 4 for GETDELETED and 0 otherwise. The 0 case covers
            // command type 4, stored procedures and any other kind; e.g. an UPSERT gives 1. The
            // input command type and this code are separate scales, so a command type 4 query maps
            // to 0.
            int cmdType = 0;
            if ((query.GetCommandType() == 4)
                    || query.GetQuery().IsStoredProcedure()) {
                cmdType = 0;
            }
            else if (query.GetQuery().GetStatementType() == EvdeFen.Sql.StatementType.UPDATE 
                || query.GetQuery().GetStatementType() == EvdeFen.Sql.StatementType.MERGE) {
                cmdType = 2;
            }
            else if (query.GetQuery().GetStatementType() == EvdeFen.Sql.StatementType.INSERT
                || query.GetQuery().GetStatementType() == EvdeFen.Sql.StatementType.UPSERT) {
                cmdType = 1;
            }
            else if (query.GetQuery().GetStatementType() == EvdeFen.Sql.StatementType.DELETE) {
                cmdType = 3;
            }
            else if (query.GetQuery().GetStatementType() == EvdeFen.Sql.StatementType.GETDELETED) {
                cmdType = 4;
            } 
        
            ResultSource response = null;
  
            try {

		        // Only the readers get the query translated with the connection's column metadata.
		        // The result builders receive the untranslated query, so table names and parser
		        // state come from the caller's SQL.
		        ColumnMetadata visitor = Connection.Xs();

		        SQLQuery translated = DataTypeConverter.A(query, visitor);

		        // A slicer from the QuerySlicer option may split the translated query. A null or
		        // empty slice array falls back to a single reader, while any non-empty array, even
		        // with one slice, goes to SlicedQueryReader.
		        IQuerySlicer slicer = (IQuerySlicer)this.Connection.sC(DbOptions.QuerySlicer);

                if ( slicer == null ) {

                    response = CreateReader(translated, queryArgs, depth, cmdType, requestKey, headers);
                    
                }
                else {

                    SQLQuery[] slices = slicer.SplitQuery(Connection, translated);

                    if ( slices != null && slices.Length > 0 ) {

                        response = new SlicedQueryReader(this, slices, queryArgs, depth, cmdType, requestKey, headers);
                    }
                    else {

                        response = CreateReader(translated, queryArgs, depth, cmdType, requestKey, headers);
                    }
                }

                // The UseNewResultSetPolicy flag, false by default, selects CreateResultSet;
                // otherwise CreateQueryResult builds the result.
                if ( ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.UseNewResultSetPolicy, false)) {

                    return CreateResultSet(query, depth, response);
                }
                else {

                    return CreateQueryResult(query, depth, response);
                }

            }
            catch ( Exception ) {
                // Cleanup the response in case of error.
                if ( response != null ) {

                    response.eK();
                }
                // A bare throw rethrows the same exception with its original stack trace after the
                // response is cleaned up.
                throw;
            }

            
        }

        /// <summary>
        /// Builds the result under the older policy. The target table comes from the parsed
        /// statement or, for command type 4, from the third word of the original text. affected
        /// starts at 1 and becomes 0 only when the response key is missing.
        /// </summary>
        protected internal ExecutionResult CreateQueryResult(EvdeFen.Sql.SQLQuery query, int depth, ResultSource response) {


            EvdeFen.Sql.SqlParser parser = query.GetQuery();
            EvdeFen.Sql.SqlTable table = null;
            int affected = 1;

   
            if (parser.GetStatement() != null) {

                table = parser.GetStatement().GetTable();

            }
            else if (query.GetCommandType() == 4) {

                EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(parser.GetOriginal());

                    String[] tokens = SqlHelper.Words(tokenizer);

                if (tokens.Length >= 3) {

                    table = new EvdeFen.Sql.SqlTable(tokens[2]);
                }
            }

            if ( table == null) {

                table = new EvdeFen.Sql.SqlTable("DUMMY"); // shouldn't actually happen if validation was done.
            }

            // Read before the rows so that a missing response key can clear it; the empty value
            // then keeps the FullSchema branch from being taken.
            String includeSchema = GetDbOption().GetResultsIncludeSchema();

            ResultList<IParameterBag> rows;
        
            try {

                rows = response.eX();

            }
            catch ( ResponseKeyNotFoundException ) {

                // With ThrowsKeyNotFound off, the default checked through Connection.tp, a missing
                // key becomes an empty row list instead of an error.
                if ( this.Connection.tp("ThrowsKeyNotFound", false)) {
                    throw;
                }
                rows = new ResultList<IParameterBag>();
                includeSchema = "";
                affected = 0;
             
            }


            bool hasDynamicSchema = DataTypeConverter.y(this.Connection, query);
            bool usesResponseColumns = DataTypeConverter.F(query, this.Connection);

            // A SELECT, GETDELETED or XML statement, or either flag above, leads to a
            // column-metadata result set. Anything else becomes a batch count or a plain
            // rows-affected result.
            if( parser.GetSelect() != null || parser.GetGetDeleted() != null || parser.GetXml() != null || usesResponseColumns || hasDynamicSchema) {
                // Build the metadata from what is passed in, in case it is dynamic/changes columns.

                EvdeFen.Sql.ISqlQueryVisitor visitor = null;
                ResultList<IParameterBag> fields = response.eU();

                // The test is true when includeSchema is non-empty or the schema is dynamic. With
                // fields present, a dynamic schema forces "FullSchema"; with no fields,
                // includeSchema is cleared so the metadata path is used. For example, "" plus a
                // dynamic schema and fields gives "FullSchema", and "FullSchema" with no fields
                // gives null.
                if( !( Strings.IsNullOrEmpty(includeSchema) && !hasDynamicSchema) ) {
		            if (fields != null) {

			            if(hasDynamicSchema) {
				            includeSchema = "FullSchema";
			            }

		            }
		            else {
			            includeSchema = null;
		            }
                }

                EvdeFen.Sql.SqlParser resultParser;

                if( Strings.IsNullOrEmpty(includeSchema)) {
                    SqlParserCache<string, ColumnMetadata> columnMap;

		            if (usesResponseColumns) {
			            ColumnMetadata responseColumns = response.ep();


			            // When responseColumns.x() returns 0, a RowsAffectedResult of 0 is
			            // returned instead of a result set.
			            if(responseColumns.x() == 0)
				            return new RowsAffectedResult(0);

			            columnMap = new SqlParserCache<string, ColumnMetadata>();

			            // The response columns become the only columnMap entry, keyed by the
			            // lower-cased table name.
			            columnMap.k(table.GetName().ToLower(), responseColumns);

			
			            resultParser = MetadataVisitor.l( responseColumns, table.GetName(), false);	
		            }
		            else {
			            // Otherwise column metadata comes from the connection for the parsed
			            // statement, and SELECT * is expanded into explicit columns from it.
			            columnMap = this.Connection.l(parser.GetStatement());

			            // Based on the incoming columns from the response, build new SQL.
			            if (parser.GetSelect() != null && parser.GetSelect().IsAsteriskQuery()) {
				            resultParser = SqlSelectBuilder.F(parser, columnMap, null);
			            }														
			            else if(parser.GetGetDeleted() != null) {
				            // For GETDELETED, the first row's DELETEBY value names the key
				            // columns, and each name from Strings.DN is bracketed and joined with
				            // ", ". If DN returns id and created, the query becomes SELECT [id],
				            // [created] FROM [Posts]. Without a DELETEBY value, the SELECT is
				            // generated from the table's column metadata.
				            TextBuilder keyColumns = new TextBuilder();

				            if( rows.H() > 0) {
					            String deleteBy = rows.RK(0).GetValue("DELETEBY");
					            if(!Strings.IsNullOrEmpty(deleteBy)) {

                                    string[] columnNames = Strings.DN(deleteBy, true, ',');

						            for(int index = 0; index < columnNames.Length; index++) {
							            String columnName = columnNames[index];
							            if(keyColumns.W() > 0) {
								            keyColumns.Append(", ");
							            }
							            keyColumns.Append("[").Append(columnName).Append("]");
						            }
					            }
				            }

				            String tableName = table.GetName();

				            if(keyColumns.W() > 0) {
					            resultParser = EvdeFen.Sql.SqlParser.Parse("SELECT " + keyColumns.ToString() + " FROM [" + tableName + "]");
				            }
				            else {
					            resultParser = MetadataVisitor.X(columnMap.H(tableName.ToLower()), tableName, true, parser.GetStatement());
				            }
			            }
                        else {
				            resultParser = parser;
			            }
		            }

                    // The formula builder is primed with the original parser before the
                    // MetadataVisitor is created over columnMap for the target table.
                    FormulaBuilder builder = new FormulaBuilder(this.Connection);
                    builder.E(parser, null);
		            visitor = new MetadataVisitor(this.Connection, builder, table.GetCatalog(), table.GetSchema(), table.GetName(), columnMap);

                } else if( StringHelper.C(includeSchema, "FullSchema")) {

                    // FullSchema describes the columns from the response rows and fields
                    // themselves, and the SELECT is generated from SchemaSqlVisitor.b().
                    visitor = new SchemaSqlVisitor(this.Connection, table.GetName(), rows, fields);
                    resultParser = MetadataVisitor.X(((SchemaSqlVisitor)visitor).b(), table.GetName(), false, parser.GetStatement());
                } else {

                    // Any other non-empty includeSchema value is rejected as an unsupported
                    // keyword.
                    throw new FilterException ("", "Keyword not supported: '" + includeSchema + "'");
                }

                // The visitor only runs on a SELECT statement.
                if(resultParser.GetSelect() != null) {
		            resultParser.GetSelect().Accept(visitor);
	            }	

                // When the connection has no setting, full column names for joins default to false
                // and table aliases as prefixes default to true.
                bool fullColumnNames = this.Connection.tc(DbOptions.ADOOpsFullColumnNameForJoins, false) ;
                bool aliasAsPrefix = this.Connection.tc(DbOptions.ADOOpsTableAliasAsPrefix, true) ;

                bool isJoin = parser.GetStatement() != null && parser.GetStatement().IsJoinQuery();
                // The result set is built over the generated statement, with the rows and the
                // response attached and no ADO statement.
                PagedResultSet resultSet = new PagedResultSet(resultParser.GetStatement(), (IConnectionContext)this.Connection, (AdoStatement)null);
                resultSet.r(rows);
                resultSet.A(response);
                resultSet.j(-1);
                resultSet.H(ExecutionFlags.q(depth));
                resultSet.u(fullColumnNames);
                resultSet.G(aliasAsPrefix);
                resultSet.x(isJoin);


                resultSet.H();
                return resultSet;

            } else if( DataTypeConverter.Vh(parser.GetStatement())) {
                // No Select of Returned fields, but we are doing a batch update (multiple update/inserts). 

                IInternalQueryRunner runner = this.Connection.l();
                // Batch path: the connection's internal runner exposes LastResultInfo, and each
                // row whose Success value is the boolean true counts once, so Success values true,
                // false, true give 2.
                IResultSet resultInfo = runner.F("LastResultInfo");

                ColumnMetadata metadata = new ColumnMetadata(resultInfo.GetMetadata());
                int successIndex = metadata.x("Success", null);

                int succeeded = 0;
                while (resultInfo.Next()) {
                    Object value = resultInfo.GetValue(successIndex, 3);
                    if(value is bool) {
                        bool success = (bool) value;
                        if(success) { succeeded++; }                    
                    }
                }


                // A batch returns no rows, only the success count.
                return new RowsAffectedResult ((ResultList<IParameterBag>) null, succeeded);

            }
            else {
                // No Select or Returned fields.
                return new RowsAffectedResult (rows.H() <= 0 ? null : rows, affected);
         
            }

        }
        protected internal EvdeFen.Sql.IResultSet CreateResultSet(EvdeFen.Sql.SQLQuery query, int depth, ResultSource response) {

            EvdeFen.Sql.SqlParser parser = query.GetQuery();
            EvdeFen.Sql.SqlTable table = this.GetQueryTable(parser, query.GetCommandType());


            int affected = -1;

            if ( table == null) {

                table = new EvdeFen.Sql.SqlTable("DUMMY"); // shouldn't actually happen if validation was done.
            }


            ResultList<IParameterBag> rows = null;

            try {

                rows = response.eX();
            }
            catch ( ResponseKeyNotFoundException ) {

                // With ThrowsKeyNotFound off, a missing key gives empty rows. For INSERT, UPDATE
                // and DELETE the count is also set to 0, while other statements keep -1.
                if ( Connection.tp("ThrowsKeyNotFound", false)) {
                    throw;
                }
                rows = new ResultList<IParameterBag>();
                if ( parser.GetStatement() != null && (parser.GetUpdate() != null || parser.GetInsert() != null || parser.GetDelete() != null) ) {
                    affected = 0;
                }
            }

            // Batch statements return here with only their summed count and skip column metadata
            // entirely.
            PagedResultSet batchResult = GetBatchResult(parser.GetStatement(), table, query.GetBatchId());

            if ( batchResult != null ) {
                return batchResult;
            }

            ResultList<IParameterBag> fields = response.eU();

            // A first row carrying @affectedrows is a count rather than data: its value goes
            // through Strings.xY with -1 as the fallback argument, and the row is dropped so it is
            // not returned with the others.
            if ( rows != null && rows.H() > 0) {
                String affectedRows = rows.RK(0).GetValue("@affectedrows");
                if ( !Strings.IsNullOrEmpty(affectedRows) ) {
                    affected = Strings.xY(affectedRows, -1);
                    rows.RemoveAt(0);
                }
            }

            SqlParserCache<string, ColumnMetadata> columnMap = null;
            EvdeFen.Sql.SqlQueryStatement select;
            EvdeFen.Sql.ISqlQueryVisitor visitor = null;

   
            // Columns come from the first source that applies: response fields, the SELECT (with *
            // expanded from connection metadata), GETDELETED key columns, response columns when
            // DataTypeConverter.F allows them, and finally none.
            if ( fields != null && fields.H() > 0) {
                visitor = new SchemaSqlVisitor(this.Connection, table.GetName(), rows, fields);
                select = MetadataVisitor.X(((SchemaSqlVisitor)visitor).b(), table.GetName(), false, parser.GetStatement()).GetSelect();
            }
            else if ( parser.GetSelect() != null) {
                columnMap = this.Connection.l(parser.GetStatement());

                if ( parser.GetSelect().IsAsteriskQuery()) {
                    select = SqlSelectBuilder.F(parser, columnMap, null).GetSelect();
                }
                else {

                    select = parser.GetSelect();
                }
            }
            else if(parser.GetGetDeleted() != null) {
                columnMap = this.Connection.l(parser.GetStatement());

    				// Same DELETEBY handling as in CreateQueryResult: the bracketed key names form
    				// the SELECT, or the table metadata does when DELETEBY is empty.
    				TextBuilder keyColumns = new TextBuilder();

    				if( rows.H() > 0) {
    					String deleteBy = rows.RK(0).GetValue("DELETEBY");
    					if(!Strings.IsNullOrEmpty(deleteBy)) {

                            string[] columnNames = Strings.DN(deleteBy, true, ',');

    						for(int index = 0; index < columnNames.Length; index++) {
    							String columnName = columnNames[index];
    							if(keyColumns.W() > 0) {
    								keyColumns.Append(", ");
    							}
    							keyColumns.Append("[").Append(columnName).Append("]");
    						}
    					}
    				}

    				String tableName = table.GetName();

                if(keyColumns.W() > 0) {
    					select = EvdeFen.Sql.SqlParser.Parse("SELECT " + keyColumns.ToString() + " FROM [" + tableName + "]").GetSelect();
    				}
    				else {
    					select = MetadataVisitor.X(columnMap.H(tableName.ToLower()), tableName, true, parser.GetStatement()).GetSelect();
    				}

                }
            else {
                if ( DataTypeConverter.F(query, this.Connection) ) {
                    ColumnMetadata responseColumns = response.ep();

                    // Non-empty response columns become the only columnMap entry, keyed by the
                    // lower-cased table name; otherwise there is no SELECT.
                    if ( responseColumns.x() > 0) {
                        columnMap = new SqlParserCache<string, ColumnMetadata>();
                        columnMap.k(table.GetName().ToLower(), responseColumns);

                        select = MetadataVisitor.l(responseColumns, table.GetName(), false).GetSelect();
                    }
                    else {
                        select = null;
                    }

                }


                else { // no selected column, no returned fields (underived)

                    // With neither a SELECT nor response columns, the count is recorded as batch
                    // info for the table and batch id, and the result set carries no rows.
                    RecordBatchInfo(table, rows, affected, query.GetBatchId());
                    select = null;
                    rows = null;
                }
            }

            // A MetadataVisitor is made only when no SchemaSqlVisitor exists, so the fields path
            // keeps its own visitor.
            if ( select != null && visitor == null) {
                //the regular select and query path.
                FormulaBuilder builder = new FormulaBuilder(this.Connection);
                builder.E(parser, null);
                
                visitor = new MetadataVisitor(this.Connection, builder, table.GetCatalog(), table.GetSchema(), table.GetName(), columnMap);

            }

            if(select != null && visitor != null) {
                select.Accept(visitor);
            }



            bool fullColumnNames = this.Connection.tc(DbOptions.ADOOpsFullColumnNameForJoins, false) ;
            bool aliasAsPrefix = this.Connection.tc(DbOptions.ADOOpsTableAliasAsPrefix, true) ;
            bool isJoin = parser.GetStatement() != null && parser.GetStatement().IsJoinQuery();

            
            // select can still be null here, which gives a result set without a statement.
            PagedResultSet resultSet = new PagedResultSet((EvdeFen.Sql.SqlStatement)select, (IConnectionContext)this.Connection, (AdoStatement)null);

            
            resultSet.r(rows);
            resultSet.A(response);
            resultSet.j(affected);
            resultSet.H(ExecutionFlags.q(depth));
            resultSet.u(fullColumnNames);
            resultSet.G(aliasAsPrefix);
            resultSet.x(isJoin);
            // Registering this instance makes OnNextPage run for later pages.
            resultSet.AddNextPageWatcher(this);

            // With ShowAPICallColumn on, the first page gets its NextPageToken row now; later
            // pages get theirs through OnNextPage.
            if ( this.Connection.tp("ShowAPICallColumn", false)) {
                AddNextPageTokenRow(resultSet);
            }

            resultSet.H();
            

            return resultSet;

        }
        /// <summary>
        /// Appends one row whose NextPageToken comes from the object returned by resultSet.O();
        /// nothing is added when that object is null.
        /// </summary>
        private void AddNextPageTokenRow (PagedResultSet resultSet) {

            ResultSource metaInf = resultSet.O();
            if ( metaInf != null ) {

                IParameterBag row = RowFactory.CreateRow();
                row.Set("NextPageToken", metaInf.eg());

                resultSet.N(row);
            }

        }



        // For batch statements, sums up the affected rows of the last result info
        // and returns an empty result set carrying that count; otherwise returns null.
        private PagedResultSet GetBatchResult(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.SqlTable table, String batchId) {
            // For each result row, an int AffectedRows value is added to the total. When that
            // column is absent or not an int, a true Success value adds 1 instead. For example,
            // AffectedRows values 3 and 2 give 5, while rows without the column but with Success
            // true, true give 2.
            if ( DataTypeConverter.Vh(statement) ) {

                IInternalQueryRunner runner = this.Connection.l();
                IResultSet resultInfo = runner.F("LastResultInfo");

                ColumnMetadata metadata = new ColumnMetadata(resultInfo.GetMetadata());
                int successIndex = metadata.x("Success", null);
                int affectedIndex = metadata.x("AffectedRows", null);

                int total =0;

                while (resultInfo.Next()) {
                    // Starting from a plain object makes the int test fail when there is no
                    // AffectedRows column, which sends that row to the Success fallback.
                    Object affectedValue = new Object();
                    if(affectedIndex >= 0) {
                        affectedValue = resultInfo.GetValue(affectedIndex, 11);
                    }

                    if(affectedValue is int) {
                        total += (int) affectedValue;
                    } else if(successIndex >= 0) {

                        Object successValue = resultInfo.GetValue(successIndex, 3);
                        if(successValue is bool) {

                            bool success = (bool) successValue;
                            if(success) { total++; }
                          
                        }
                    }
                }

                // The returned set has no rows, statement or connection, only the total, which is
                // also recorded as batch info for the table.
                PagedResultSet result = new PagedResultSet((ResultList<IParameterBag>)null, (EvdeFen.Sql.SqlStatement)null, (IConnectionContext)null, (AdoStatement)null);
                result.j(total);
                RecordBatchInfo(table, null, total, batchId);
                return result;
            }
            else {

                return null;
            }
        }

        /// <summary>
        /// cmdType here is the query's command type, not the code from ExecuteQueryCore. For 4 the
        /// table is the third word of the original text, as in GetQueryTableName, and it falls back
        /// to DUMMY otherwise.
        /// </summary>
        private EvdeFen.Sql.SqlTable GetQueryTable(EvdeFen.Sql.SqlParser parser, int cmdType) {

            EvdeFen.Sql.SqlTable table;

            if (cmdType == 4) {
                EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(parser.GetOriginal());

                String[] tokens = SqlHelper.Words(tokenizer);

                if (tokens.Length >= 3) {

                    table = new EvdeFen.Sql.SqlTable(tokens[2]);
                    
                }
                else {
                    table = new EvdeFen.Sql.SqlTable("DUMMY"); // shouldn't actually happen if validation was done.
                }
            }
            else {
                if (parser.GetStatement() != null) {

                    table = parser.GetStatement().GetTable();

                }
                else {

                    table = new EvdeFen.Sql.SqlTable("DUMMY"); // shouldn't actually happen if validation was done.
            }
            }
            return table;
          
        }
        /// <summary>
        /// The table, batch id, rows and count go to the BatchInfo object returned by
        /// Connection.vv().
        /// </summary>
        private void RecordBatchInfo(EvdeFen.Sql.SqlTable table, ResultList<IParameterBag> rows, int affected, String batchId) {


            BatchInfo batchInfo = this.Connection.vv();
            batchInfo.N(table, batchId, rows, affected);

        }
        /// <summary>
        /// Runs one request synchronously and returns its rows. The request becomes a context in
        /// the shared session, and CreateDataRequest wraps it; since that method is virtual, a
        /// subclass's request type is used. A RequestRunner then executes it, and when failures.H()
        /// is positive the first recorded failure is thrown instead of returning rows.
        /// </summary>
        protected internal ResultList<IParameterBag> ExecuteAndCollect(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection queryArgs, int depth, Object target, NameValueTable headers, int commandType, AuthLevel level) {

            
            RowCollectingOptions options = new RowCollectingOptions();

            QueryRequest request = new QueryRequest(query, queryArgs, depth, target, commandType, level, headers);

            ExecutionSession executionSession = GetSession();

            IRequestContext context = executionSession.G(request, options);

            
            
            IDataRequest dataRequest = CreateDataRequest(context, target, headers);
            RequestRunner runner = new RequestRunner(this.Connection, dataRequest);

            runner.eD();

            ResultList<RequestFailure> failures = runner.W();
            if ( failures.H() > 0 ) {

                throw failures.RK(0);
            }


            ResultList<IParameterBag> rows = dataRequest.ea();
            return rows;

        }

        protected internal String GetCatalogOrDefault(String catalog) {

            String result;

            // Only null is replaced by the connection's catalog; an empty string is passed through
            // as given.
            if ( catalog == null ) {
                catalog = this.Connection.GetCatalogName();
            }
            result = catalog;
            return result;
        }

        /// <summary>Use the connection schema when no schema is given.</summary>
        protected internal String GetSchemaOrDefault(String schema) {

            String result;

            // As with catalogs, only null falls back to the connection's schema name; an empty
            // name is kept.
            if ( schema == null ) {
                schema = this.Connection.GetSchemaName();
            }
            result = schema;
            return result;
        }

        /// <summary>Combines a base path and a relative path.</summary>
        protected internal static String CombinePath(String basePath, String relativePath) {

            String combined;

            String path = basePath;

            // One trailing slash is dropped, and then a trailing db.rsc. For example, "/data/"
            // with "Posts.rsd" gives "/data/Posts.rsd", and "db.rsc" leaves an empty base, so the
            // result is just "Posts.rsd". A relative path that starts with "/" is appended
            // directly.
            if ( path.EndsWith("/") ) {
                path = path.Substring(0, path.Length - 1);
            }

            if ( path.EndsWith("db.rsc") ) {
                path = path.Substring(0, path.Length - "db.rsc".Length);
            }

            if ( relativePath.StartsWith("/") ) {
                combined = path + relativePath;
            }
            else
            if ( !Strings.IsNullOrEmpty(path) ) {
                combined = path + "/" + relativePath;
            }
            else {
                combined = relativePath;
            }
            return combined;
        }


        /// <summary>Helper to store the value of a column, overwrite if it already exists.</summary>
        protected internal static void AddOrUpdatePair(ResultList<string> pairs, String name, String value) {


            // Empty names and values are ignored, so an existing value cannot be cleared through
            // this method.
            if (Strings.IsNullOrEmpty(name) || Strings.IsNullOrEmpty(value)) {
                return;
            }

            if ( pairs == null ) {
                pairs = new ResultList<string>();
            }

            // Pairs are stored flat as name, value, so the value slot is index + 1. A new pair is
            // appended name first to keep that layout.
            int index = FindKeyIndex(pairs, name);

            if ( index > -1 ) {
                pairs.V(index + 1, value);
            }
            else {
                pairs.Add(name);
                pairs.Add(value);
            }
        }

        /// <summary>Get the index of a column in the map.
        /// Index is 0-based, every count in the map represents a number pair (columnName, columnValue).</summary>
        protected internal static int FindKeyIndex(ResultList<string> pairs, String name) {

            int count = pairs.H();

            // Steps by two so that only name slots, at indexes 0, 2, 4 and so on, are compared,
            // ignoring case under ordinal rules; the name's index or -1 is returned.
            for ( int index = 0; index < count; index += 2 ) {

                String key = pairs.RK(index);
                if ( name.Equals(key, StringComparison.OrdinalIgnoreCase) ) {

                    return index;
                }
            }


            return -1;
        }

        public virtual IDataRequest CreateDataRequest(IRequestContext context, Object retObj, NameValueTable headers)
        {
            
            
            // The default is a SyncDataRequest on the shared session; because this method is
            // virtual, ExecuteAndCollect runs whatever type a subclass returns.
            IDataRequest request = new SyncDataRequest(GetSession(), context, retObj, headers);
            return request;
        }
        internal virtual IDataRequest CreateHttpRequest(IRequestContext context, Object retObj, EvdeFen.Sql.SQLQuery query, NameValueTable headers, RequestOptions options)
        {
            IDataRequest request;
            // Both request types are built on the shared session with the same context, return
            // object, headers and options.
            if ( ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.UseNewHttpApi, false) ) {
                request = new LegacyHttpRequest(GetSession(), context, retObj, headers, options);
            }
            else {
                request = new HttpRequest2(GetSession(), context, retObj, headers, query, options);
            }
            return request;
        }

        
        internal PagedReader CreatePagedReader(EvdeFen.Sql.SQLQuery query, QueryRequest request) {

            // The paging mode comes from the PagingMode option, with PagingMode.L when unset. When
            // mode.S returns PagingMode.H, a server-paged reader is made with no row collector;
            // otherwise a client-paged reader gets a fresh RowCollectingOptions.
            PagingMode mode = (PagingMode) this.Connection.d(DbOptions.PagingMode, PagingMode.L);
            if ( mode.S(this.Connection, query) == PagingMode.H ) {
                IRequestContext context = GetSession().G(request, (RowCollectingOptions)null);
                return new ServerPagedReader(this, this.Connection, context, request.u(), request.A(), request.W(), request.y());
            }

            RowCollectingOptions options = new RowCollectingOptions();
            IRequestContext pagedContext = GetSession().G(request, options);
            return new ClientPagedReader(this, this.Connection, pagedContext, request.u(), request.A(), request.W(), request.y());
        }

        internal ResultSource CreateReader(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection queryArgs, int depth, int cmdType, String requestKey, NameValueTable headers) {

            // Every reader request is made with AuthLevel.LoaderForRowElement.
            QueryRequest request = new QueryRequest(query, queryArgs, depth, requestKey, cmdType, AuthLevel.LoaderForRowElement, headers);

            // Client-side paging needs both the ClientPagingMode option and the
            // UseClientSidePaging property. Without an offset, CombinedReader joins the paged
            // reader and a server-paged reader that has its own context.
            if ( this.Connection.sl(DbOptions.ClientPagingMode) && this.Connection.tp("UseClientSidePaging", false) ) {
  
                EvdeFen.Sql.SqlQueryStatement select = query.GetQuery().GetSelect();
                if (select != null && select.GetOffset() > 0) {
                    // Not currently handle ".next()" method for offset.
                    return CreatePagedReader(query, request);
                }
                PagedReader firstReader = CreatePagedReader(query, request);
                IRequestContext context = GetSession().G(request, (RowCollectingOptions)null);
                PagedReader serverReader = new ServerPagedReader(this, this.Connection, context, request.u(), request.A(), request.W(), request.y());
                return new CombinedReader(firstReader, serverReader);
            }
            else if (this.Connection.x(DbOptions.ParallelLevel, 0) > 0
                    && this.Connection.S("ParallelLevel", 0) > 1) {
                // Parallel reading needs the ParallelLevel option to be positive and the
                // ParallelLevel property to exceed 1, so a property of 1 falls through to the
                // single paged reader.
                IRequestContext context = GetSession().G(request, (RowCollectingOptions)null);
                return new ParallelReader(this, this.Connection, context, request.u(), request.A(), request.E(), request.W(), request.y(), request.G());
            }

            return CreatePagedReader(query, request);
        }


 #region Helper methods
        /// <summary>
        /// Created on first use with this connection and executor, then reused by ParseSchemaFile,
        /// ExecuteAndCollect, the data requests and the readers.
        /// </summary>
        internal ExecutionSession GetSession() {

            ExecutionSession result;
            if ( session == null ) {
                session = new ExecutionSession(this.Connection, this);
            }
            result = session;
            return result;
        }
        private ExecutionSession session;
        internal static ConfigOption GenerateSchemaFilesOption = new ConfigOption(1, "GenerateSchemaFiles");
 #endregion
    }

    /// <summary>
    /// Holds the table name, schema kind, column and name list for one column schema entry, exposed
    /// both as public fields and as matching get and set methods. The defaults are an empty table
    /// name, SchemaKind.IR, and a null column and name list.
    /// </summary>
    internal class ColumnSchemaOptions : ColumnSchemaBase
    {
        
    public String GetTableName() {
        String tableName = this.TableName;
        return tableName;
    }
    public SchemaKind GetKind() {
        SchemaKind kind = Kind;
        return kind;
    }
    public EvdeFen.Sql.ColumnInfo GetColumn() {
        EvdeFen.Sql.ColumnInfo column = Column;
        return column;
    }
    public ResultList<string> GetNames() {
        ResultList<string> names = Names;
        return names;
    }
    public void SetTableName( String tableName ) {
        this.TableName = tableName;
    }
    public void SetKind( SchemaKind kind ) {
        Kind = kind;
    }
    public void SetColumn( EvdeFen.Sql.ColumnInfo column ) {
        Column = column;
    }
    public void SetNames( ResultList<string> names ) {
        Names = names;
    }

        
        public String TableName = "";
        public SchemaKind Kind =
            SchemaKind.IR;
        public EvdeFen.Sql.ColumnInfo Column = null;
        public ResultList<string> Names = null;
        
    }

}
