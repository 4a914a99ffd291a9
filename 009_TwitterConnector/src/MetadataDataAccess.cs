/*
 * Answers SELECT queries against a fixed set of sys_* metadata tables by turning them into calls
 * on the live connection. ExecuteQuery parses the statement and builds the target table's column
 * layout through GetColumns. It then binds and validates the query's columns and reads filter
 * values such as catalog, schema, table and column names out of the WHERE clause. Finally it
 * dispatches on the table name to a row builder. Column layouts are built once into static lists
 * under syncRoot, with extra columns taken from configuration as CustomColumnMapping pairs.
 * Wildcard name patterns are kept in instance fields that the row builders read, so ExecuteQuery
 * must set them before any builder runs.
 */
using System;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace Twitter.Connector {
#pragma warning disable 0168
#pragma warning disable 0219
    /// <summary>
    /// Serves every sys_* table through one class: per-call state is the bound ConnectionInfo plus
    /// the last query's name patterns, while column layouts and custom-column mappings are static
    /// and shared by every instance in the process.
    /// </summary>
    internal class MetadataDataAccess : ProxyIDataAccess, IQueryEvaluation {
        /// <summary>
        /// Passes the connection and a null second argument to the base proxy. Only a
        /// ConnectionInfo is kept; any other IDataConnection leaves connection and
        /// dataTypeExtension null, and most members here dereference connection without a check, so
        /// callers are expected to pass a ConnectionInfo.
        /// </summary>
        public MetadataDataAccess(IDataConnection t) : base(t, null) {
            if (t is ConnectionInfo) {
                this.connection = (ConnectionInfo) t;
                this.dataTypeExtension = this.connection.DataTypeExtension();
            }
        }

        /// <summary>
        /// Cached column layouts, one per sys table. Each stays null until its Get...Metadata
        /// method first runs, is then filled once under syncRoot, and is reused for the life of the
        /// process by all instances.
        /// </summary>
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysCatalogsColumns = null;
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysSchemasColumns = null;
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysTablesViewsColumns = null;
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysTablesColumns = null;
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysViewsColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysTableColumnsColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysViewColumnsColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysProceduresColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysProcedureParametersColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysKeyColumnsColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysForeignKeysColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysConnectionPropsColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysSqlInfoColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysQueryStatsColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysSyncStatusColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysIdentityColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysIndexesColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysOptionsColumns = null; 
        private static IResultSink<EvdeFen.Sql.ColumnInfo> sysInformationColumns = null;
        /// <summary>
        /// The single lock that guards lazy construction of every cached layout above and of the
        /// custom mapping lists and tablesViewsColumnIndex that are built alongside them.
        /// </summary>
        private static object syncRoot = new object();

        private static string foreignKeyNameFormat = "FK_{0}_{1}_REF_{2}_{3}";
        /// <summary>
        /// Maps each sys_tablesviews column name, lowercased, to its position.
        /// GetTablesViewsMetadata builds it together with the layout, and GetTablesViewsRows uses
        /// its count to size each positional row and shares it with every PositionalRow it creates.
        /// </summary>
        private static ItemBag tablesViewsColumnIndex = null;
        /// <summary>
        /// Parsed custom-column mappings from configuration, one list per sys table. The Ensure...
        /// methods fill them lazily. customTablesViews is the union of table and view mappings and
        /// is only set by GetTablesViewsMetadata.
        /// </summary>
        private static IResultSink<CustomColumnMapping> customTableColumns = null;
        private static IResultSink<CustomColumnMapping> customViewColumns = null;
        private static IResultSink<CustomColumnMapping> customTables = null; 
        private static IResultSink<CustomColumnMapping> customViews = null; 
        private static IResultSink<CustomColumnMapping> customTablesViews = null; 
        private static IResultSink<CustomColumnMapping> customCatalogs = null;

        /// <summary>
        /// Name patterns taken from the current query's criteria. ExecuteQuery overwrites the first
        /// three on every non-schema-only call. procedureNamePattern is only assigned in the
        /// procedure branches, so it keeps its previous value on other queries run through the same
        /// instance.
        /// </summary>
        private string schemaNamePattern = null; 
        private string tableNamePattern = null; 
        private string columnNamePattern = null;
        private string procedureNamePattern = null;

        private ConnectionInfo connection = null;
        /// <summary>
        /// Optional per-connection type naming hook; when null, GetColumnRows falls back to the
        /// generic DataTypeNames.Of mapping.
        /// </summary>
        private IDataTypeExtension dataTypeExtension = null;


        /// <summary>
        /// Rebinds the connection only when given a ConnectionInfo, otherwise leaves the old one in
        /// place. dataTypeExtension is not refreshed here and keeps whatever the constructor
        /// obtained.
        /// </summary>
        public void SetConnection(IDataConnection dataConnection) {
            if (dataConnection is ConnectionInfo) {
                this.connection = (ConnectionInfo)dataConnection;
            }
        }


        /// <summary>
        /// Performs no inspection of its own. Every query gets a MetadataEvaluationResult wrapper,
        /// and any decision about whether it can run is made by that type.
        /// </summary>
        public IQueryEvaluationResult CanExecute(SQLQuery query) {
            IQueryEvaluationResult ret = new MetadataEvaluationResult(query);

            return ret;
        }

        /// <summary>
        /// Returns the stored ConnectionInfo, or null when neither the constructor nor
        /// SetConnection received one.
        /// </summary>
        public IDataConnection GetConnection() {
            IDataConnection ret = this.connection;

            return ret;
        }

        /// <summary>
        /// Delegates straight to the connection's option set; throws if no ConnectionInfo was ever
        /// bound.
        /// </summary>
        public override DbOption GetDbOption() {
            DbOption ret = this.connection.Options();

            return ret;
        }


        /// <summary>
        /// Maps a sys table name to its column layout. Catalog and schema are not consulted; only
        /// the table name is matched, case-insensitively, so "SYS_Tables" picks GetTablesMetadata.
        /// Besides returning the layout, the call builds the static custom mapping lists on first
        /// use, and the row builders later depend on those lists.
        /// </summary>
        public override ColumnInfo[] GetColumns(string catalog, string schema, string table) {
            ColumnSource metadataFormatter = null;
            ColumnInfo[] ret = null;
            // Metadata Tables

            if (StringHelper.EqualsIgnoreCase("sys_catalogs", table)) {
                metadataFormatter = GetCatalogsMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_schemas", table)) {
                metadataFormatter = GetSchemasMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_tables", table)) {
                metadataFormatter = GetTablesMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_views", table)) {
                metadataFormatter = GetViewsMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_tablesviews", table)) {
                metadataFormatter = GetTablesViewsMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_tablecolumns", table)) {
                metadataFormatter = GetTableColumnsMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_viewcolumns", table)) {
                metadataFormatter = GetViewColumnsMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_procedures", table)) {
                metadataFormatter = GetProceduresMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_procedureparameters", table)) {
                metadataFormatter = GetProcedureParametersMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_keycolumns", table)) {
                metadataFormatter = GetKeyColumnsMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_foreignkeys", table)) {
                metadataFormatter = GetForeignKeysMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_connection_props", table)
                || StringHelper.EqualsIgnoreCase("sys_connection_properties", table)) {
                metadataFormatter = GetConnectionPropsMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_sqlinfo", table)) {
                metadataFormatter = GetSqlInfoMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_querystats", table)) {
                metadataFormatter = GetQueryStatsMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_syncstatus", table)) {
                metadataFormatter = GetSyncStatusMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_identity", table)) {
                metadataFormatter = GetIdentityMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_indexes", table)) {
                metadataFormatter = GetIndexesMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_options", table)) {
                metadataFormatter = GetOptionsMetadata();
            } else if (StringHelper.EqualsIgnoreCase("sys_information", table)) {
                metadataFormatter = GetInformationMetadata();
            } else {
                // Unknown names, including null, stop here with a ConnectorException, so
                // ExecuteQuery never reaches row building for a table this class does not serve.
                throw new ConnectorException("", MessageFormatter2.V("The table [{0}] does not exist.", new object[] { table }));
            }
            // Each call wraps the cached layout in a fresh ColumnSource, so callers get their own
            // array and not the shared static list.
            ret = metadataFormatter.ToArray();

            return ret;
        }

        /// <summary>
        /// Runs a metadata query in a fixed order: reject non-SELECTs, build and bind the layout,
        /// stop early for schema-only requests, read criteria values, and only then build rows. The
        /// resultMask is consulted only for the schema-only test.
        /// </summary>
        public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection param, int resultMask) {
            SqlParser parser = query.GetQuery();
            // Only a SELECT is accepted. Anything else fails with a MetadataErrors error carrying
            // code 400 before any table lookup happens.
            if (parser.GetSelect() == null) {
                throw MetadataErrors.Create(400, MessageFormatter2.V("Only SELECT queries can be executed on metadata tables.", new object[0]));
            }

            SqlQueryStatement stmt = parser.GetSelect();
            SqlTable t = stmt.GetTable();
            // Column sources keyed by the lowercased table name as written in the statement, which
            // is the name the resolver and validator look up while binding.
            IndexTable<string, ColumnSource> formatters = new IndexTable<string, ColumnSource>();

            // Binding and validation only happen when the statement names a table; a FROM-less
            // statement skips straight to the schema-only check and the criteria reading.
            if (t != null && !StringHelper.IsNullOrEmpty(t.GetName())) {
                // Must run before row building: besides supplying the layout, it fills
                // customTables, customViews, customTablesViews and tablesViewsColumnIndex, which
                // GetTableRows, GetViewRows and GetTablesViewsRows read without building them.
                ColumnInfo[] cols = GetColumns(t.GetCatalog(), t.GetSchema(), t.GetName());

                if (!StringHelper.IsNullOrEmpty(stmt.GetTableName())) {
                    formatters.Add(stmt.GetTableName().ToLower(), new ColumnSource(cols));
                }

                // The resolver first binds column references in the parsed query to the layout in
                // formatters; the validator then walks the statement against the same formatters
                // and the named table.
                MetadataColumnResolver binder = new MetadataColumnResolver(this.connection);
                binder.Bind(parser, formatters);

                MetadataColumnValidator visitor = new MetadataColumnValidator(connection, binder, t.GetCatalog(), t.GetSchema(), t.GetName(), formatters);
                stmt.Accept(visitor);
            }
            // When ExecutionModes.IsSchemaOnly accepts the mask, an empty result shaped by the statement is returned
            // before any criteria values are read or rows are built.
            if (ExecutionModes.IsSchemaOnly(resultMask)) {
                return new MetadataResultSet(new IResultSink<ExecutionContext2>(), stmt, this.connection, null);
            }

            string colname = null;
            string tbname = null;
            string scname = null;
            bool isUnMapped = false;
            // The IsPseudoColumn criterion is parsed as a boolean that defaults to false. When
            // true, GetColumnRows returns only pseudo columns, and it is also passed into the
            // key-column builders.
            isUnMapped = StringHelper.ParseBoolean(this.GetCriteriaValue((SqlQueryStatement)stmt, "IsPseudoColumn", param), false);
            string catalog = this.GetCriteriaValue((SqlQueryStatement)stmt, "CatalogName", param);
            // The three name criteria are read with IsRemoteQuery set to true, which is passed
            // through to ColumnResolver.GetColumnValue. The raw results, which may contain
            // wildcards, stay in the instance fields for the row builders to filter with.
            schemaNamePattern = this.ResolveCriteriaValue((SqlQueryStatement)stmt, "SchemaName", param, true);
            tableNamePattern = this.ResolveCriteriaValue((SqlQueryStatement)stmt, "TableName", param, true);
            columnNamePattern = this.ResolveCriteriaValue((SqlQueryStatement)stmt, "ColumnName", param, true);

            // A single builder is reused by the three wildcard checks. When a pattern has no
            // wildcards, the exact name is taken from what HasWildcards left in the builder. When
            // it has wildcards, the exact name becomes null and the connection is asked for
            // everything, with the pattern applied later by Filter.
            var stringbuilder = new TextBuilder();
            if (schemaNamePattern != null) {
                scname = StringHelper.HasWildcards(schemaNamePattern, stringbuilder) ? null : stringbuilder.ToString();
            } else {
                scname = GetCriteriaValue((SqlQueryStatement)stmt, "SchemaName", param);
            }
            if (tableNamePattern != null) {
                tbname = StringHelper.HasWildcards(tableNamePattern, stringbuilder) ? null : stringbuilder.ToString();
            } else {
                tbname = GetCriteriaValue((SqlQueryStatement)stmt, "TableName", param);
            }
            if (columnNamePattern != null) {
                colname = StringHelper.HasWildcards(columnNamePattern, stringbuilder) ? null : stringbuilder.ToString();
            } else {
                colname = GetCriteriaValue((SqlQueryStatement)stmt, "ColumnName", param);
            }

            // The criteria are evaluated once, up front. Rows are built when there is no WHERE
            // clause, or when the evaluation is non-null and not false. A WHERE clause that
            // evaluates to false or null therefore yields an empty result without touching the
            // connection.
            object result = (stmt.GetCriteria() != null) ? stmt.GetCriteria().Evaluate() : null;

            IResultSink<ExecutionContext2> rows = null;
            if (stmt.GetCriteria() == null || (result != null && !result.Equals(false))) {
                if (StringHelper.EqualsIgnoreCase("sys_catalogs", stmt.GetTableName())) {
                    // The catalog branch reads no criteria; it lists all catalogs and appends any
                    // custom catalog columns configured through customCatalogs.
                    rows = GetCatalogRows(customCatalogs);
                } else if (StringHelper.EqualsIgnoreCase("sys_schemas", stmt.GetTableName())) {
                    rows = GetSchemaRows(catalog);
                } else if (StringHelper.EqualsIgnoreCase("sys_tables", stmt.GetTableName())) {
                    // TableType can hold several values, for example from an IN list, so every
                    // value is collected; GetCriteriaValues returns null when the column is not
                    // constrained.
                    var types = this.GetCriteriaValues(stmt, "TableType", param);
                    rows = GetTableRows(catalog, scname, tbname, types, customTables);
                } else if (StringHelper.EqualsIgnoreCase("sys_views", stmt.GetTableName())) {
                    rows = this.GetViewRows(catalog, scname, tbname, customViews);
                } else if (StringHelper.EqualsIgnoreCase("sys_tablesviews", stmt.GetTableName())) {
                    rows = GetTablesViewsRows(catalog, scname, tbname);
                } else if (StringHelper.EqualsIgnoreCase("sys_tablecolumns", stmt.GetTableName())) {
                    // IsKey selects the key type passed to GetColumnRows: true gives 3 (key
                    // columns only, read through TableColumns), anything else gives 1 (all columns
                    // read through Columns with pseudo-column options).
                    var tmp = GetCriteriaValue((SqlQueryStatement)stmt, "IsKey", param);
                    var isKey = StringHelper.ParseBoolean(tmp, false);
                    rows = GetColumnRows(catalog, scname, tbname, colname, isKey ? 3 : 1, isUnMapped, customTableColumns);
                } else if (StringHelper.EqualsIgnoreCase("sys_viewcolumns", stmt.GetTableName())) {
                    var tmp = GetCriteriaValue((SqlQueryStatement)stmt, "IsKey", param);
                    var isKey = StringHelper.ParseBoolean(tmp, false);
                    rows = GetColumnRows(catalog, scname, tbname, colname, isKey ? 3 : 1, isUnMapped, customViewColumns);
                } else if (StringHelper.EqualsIgnoreCase("sys_indexes", stmt.GetTableName())) {
                    rows = this.GetIndexRows(catalog, scname, tbname);
                } else if (StringHelper.EqualsIgnoreCase("sys_procedures", stmt.GetTableName())) {
                    // Procedure queries re-read catalog and schema with IsRemoteQuery false,
                    // replacing the values read above. The procedure name is kept raw in
                    // procedureNamePattern for later filtering and reduced to an exact name only
                    // when it has no wildcards.
                    catalog = GetCriteriaValue((SqlQueryStatement)stmt, "CatalogName", param);
                    scname = GetCriteriaValue((SqlQueryStatement)stmt, "SchemaName", param);
                    var spname = GetCriteriaValue((SqlQueryStatement)stmt, "ProcedureName", param);
                    var stype = GetCriteriaValue((SqlQueryStatement)stmt, "ProcedureType", param);

                    procedureNamePattern = spname;
                    spname = StringHelper.HasWildcards(procedureNamePattern, stringbuilder) ? null : stringbuilder.ToString();

                    rows = this.GetProcedureRows(catalog, scname, spname, stype);
                } else if (StringHelper.EqualsIgnoreCase("sys_procedureparameters", stmt.GetTableName())) {
                    catalog = GetCriteriaValue((SqlQueryStatement)stmt, "CatalogName", param);
                    scname = GetCriteriaValue((SqlQueryStatement)stmt, "SchemaName", param);
                    var spname = GetCriteriaValue((SqlQueryStatement)stmt, "ProcedureName", param);
                    // The parameter name is read as an exact value and later applied as an extra
                    // filter on ColumnName, in addition to any wildcard columnNamePattern.
                    var pname = GetCriteriaValue((SqlQueryStatement)stmt, "ColumnName", param);

                    procedureNamePattern = spname;
                    spname = StringHelper.HasWildcards(procedureNamePattern, stringbuilder) ? null : stringbuilder.ToString();

                    rows = this.GetProcedureParameterRows(catalog, scname, spname, pname);
                } else if (StringHelper.EqualsIgnoreCase("sys_keycolumns", stmt.GetTableName())) {
                    var tmp = GetCriteriaValue((SqlQueryStatement)stmt, "IsForeignKey", param);
                    var isFK = StringHelper.ParseBoolean(tmp, false);

                    // Key type codes used below: 2 means primary plus imported foreign keys, 3
                    // means primary keys only, 4 means imported foreign keys. IsForeignKey is
                    // checked first, so IsForeignKey = true with IsKey = true still yields 4.
                    int keyType = 2;
                    if (isFK) {
                        keyType = 4;
                    } else {
                        var tmp2 = GetCriteriaValue((SqlQueryStatement)stmt, "IsKey", param);
                        var isKey = StringHelper.ParseBoolean(tmp2, false);
                        if (isKey) {
                            keyType = 3;
                        }
                    }

                    rows = GetKeyColumnRows(catalog, scname, tbname, colname, keyType, isUnMapped, null);
                } else if (StringHelper.EqualsIgnoreCase("sys_foreignkeys", stmt.GetTableName())) {
                    // Foreign key listing defaults to 5 (imported keys). Only the exact text
                    // FOREIGNKEY_TYPE_EXPORT, compared without case, switches it to 6 (exported
                    // keys).
                    int keyType = 5;
                    var tmp2 = GetCriteriaValue((SqlQueryStatement)stmt, "ForeignKeyType", param);
                    if (StringHelper.EqualsIgnoreCase("FOREIGNKEY_TYPE_EXPORT", tmp2)) {
                        keyType = 6;
                    }
                    rows = GetForeignKeyRows(catalog, scname, tbname, colname, keyType, isUnMapped, null);
                } else if (StringHelper.EqualsIgnoreCase("sys_connection_props", stmt.GetTableName())
                    || StringHelper.EqualsIgnoreCase("sys_connection_properties", stmt.GetTableName())) {
                    // Starts from the provider's full property catalogue and overlays current
                    // values for properties this connection has set. Values are looked up by the
                    // lowercased property name.
                    PropertyMetadataCollection vals = ProviderInfo.GetConnectionProperties();
                    IResultSink<string> propNames = this.connection.ListConnectionPropertyNames();
                    for (int i = 0; i < vals.Count(); i++) {
                        var name = StringHelper.ToLower(vals.Get(i).GetValue("PropertyName"));
                        // strip RTK or oauth values
                        if (StringHelper2.EqualsIgnoreCase(name, "RTK") || StringHelper2.EqualsIgnoreCase(name, "OAuthClientId") || StringHelper2.EqualsIgnoreCase(name, "OAuthClientSecret")) {
                            // A skipped property is not removed; its row stays in vals with
                            // whatever Value the catalogue already held, because only the SetValue
                            // below is bypassed.
                            continue;
                        }
                        if (propNames.Contains(name)) {
                            vals.Get(i).SetValue("Value", this.connection.GetConnectionProperty(name));
                        }
                    }

                    // Adds one row for every connection property whose lowercased name starts with
                    // _persist_, other than those whose names contain the stripped credential
                    // names.
                    for (int i = 0; i < propNames.Count(); i++) {
                        var name = propNames.Get(i).ToLower();
                        if (name.StartsWith("_persist_")) {
                            if (name.Contains("rtk") || name.Contains("oauthclientid") || name.Contains("oauthclientsecret")) {
                                continue;
                            }
                            // Eleven cells are appended positionally. The property name fills both
                            // the first and the last cell, the current connection value fills the
                            // eighth, and the rest are fixed text such as the description, type
                            // String and category Session.
                            var arr = new IResultSink<string>();
                            arr.Add(name);
                            arr.Add("This is a session property, used to save information about this connection.");
                            arr.Add("String");
                            arr.Add("");
                            arr.Add("");
                            arr.Add("Session");
                            arr.Add("false");
                            arr.Add(this.connection.GetConnectionProperty(name));
                            arr.Add("True");
                            arr.Add("True");
                            arr.Add(name);
                            vals.AddRow(arr.ToArray(), PropertyMetadataCollection.AppendMode);
                        }
                    }

                    // vals.SortByPropertyName() runs after the session rows have been appended, so it covers those
                    // rows too.
                    vals.SortByPropertyName();

                    // The sorted collection is handed over as the row list; the
                    // connection-property layout from GetConnectionPropsMetadata has the matching
                    // column names.
                    rows = vals.GetRows();
                } else if (StringHelper.EqualsIgnoreCase("sys_sqlinfo", stmt.GetTableName())) {
                    // The raw criteria are passed down so a single simple condition such as NAME =
                    // 'COUNT' can narrow the fixed list of rows.
                    rows = this.GetSqlInfoRows(stmt.GetCriteria(), this.connection);
                } else if (StringHelper.EqualsIgnoreCase("sys_querystats", stmt.GetTableName())) {
                    // Both filters are exact values and may be null, in which case
                    // QueryStatsRegistry.Find decides what a missing filter matches.
                    var id = GetCriteriaValue((SqlQueryStatement)stmt, "Id", param);
                    var connid = GetCriteriaValue((SqlQueryStatement)stmt, "ConnectionId", param);
                    rows = GetQueryStatsRows(connid, id);
                } else if (StringHelper.EqualsIgnoreCase("sys_syncstatus", stmt.GetTableName())) {
                    // The Query criterion is SQL text; GetSyncStatusRows parses it into a
                    // replicate statement that narrows the listed jobs.
                    var syncQuery = GetCriteriaValue((SqlQueryStatement)stmt, "Query", param);
                    rows = this.GetSyncStatusRows(syncQuery);
                } else if (StringHelper.EqualsIgnoreCase("sys_identity", stmt.GetTableName())) {
                    rows = this.GetIdentityRows();
                } else if (StringHelper.EqualsIgnoreCase("sys_options", stmt.GetTableName())) {
                    rows = GetOptionRows(stmt.GetCriteria());
                } else if (StringHelper.EqualsIgnoreCase("sys_information", stmt.GetTableName())) {
                    rows = GetInformationRows();
                }
            }

            // rows is still null when the criteria evaluated to false or null, or when the table
            // name matched no branch; an empty list is substituted so the result set is always
            // created with a list and the statement's shape.
            return new MetadataResultSet(
                (rows != null) ? rows : new IResultSink<ExecutionContext2>(),
                stmt, this.connection, null);
        }

        /// <summary>
        /// Lists every catalog the connection reports. Failures from the connection are rethrown as
        /// ConnectorException with the original as inner exception, and a null array gives an empty
        /// list.
        /// </summary>
        private IResultSink<ExecutionContext2> GetCatalogRows(IResultSink<CustomColumnMapping> customizedCols) {
            CatalogInfo[] catalogs = null;
            try {
                catalogs = this.connection.Catalogs();
            } catch (Exception e) {
                throw new ConnectorException("GetSchemas", StringHelper.GetMessage(e), e);
            }

            IResultSink<ExecutionContext2> ret = new IResultSink<ExecutionContext2>();
            if (catalogs != null) {
                foreach (CatalogInfo info in catalogs) {
                    ExecutionContext2 col = MetadataRows.NewRow();
                    col.SetValue("CatalogName", info.GetCatalogName());
                    // Each custom mapping adds one cell named by its OutputName, filled from the
                    // catalog's extra info under ExtraInfoKey; a missing key yields whatever
                    // GetExtraInfo returns for it.
                    if (customizedCols != null) {
                        foreach (CustomColumnMapping map in customizedCols) {
                            col.SetValue(map.OutputName, info.GetExtraInfo(map.ExtraInfoKey));
                        }
                    }
                    ret.Add(col);
                }
            }
            return ret;
        }

        /// <summary>
        /// Lists schemas of the given catalog, which may be null when the query set no CatalogName.
        /// Connection errors are wrapped the same way as in GetCatalogRows.
        /// </summary>
        private IResultSink<ExecutionContext2> GetSchemaRows(string catalog) {
            SchemaInfo[] schemas = null;
            try {
                schemas = this.connection.Schemas(catalog);
            } catch (Exception e) {
                throw new ConnectorException("GetCatalogs", StringHelper.GetMessage(e), e);
            }

            IResultSink<ExecutionContext2> ret = new IResultSink<ExecutionContext2>();
            if (schemas != null) {
                foreach (SchemaInfo info in schemas) {
                    ExecutionContext2 col = MetadataRows.NewRow();
                    col.SetValue("CatalogName", info.GetCatalogName());
                    col.SetValue("SchemaName", info.GetSchemaName());
                    ret.Add(col);
                }
            }
            return ret;
        }

        /// <summary>
        /// Parses the custom catalog columns at most once, since ParseCustomColumns returns a list
        /// and never null. Its only caller here runs it while holding syncRoot.
        /// </summary>
        private static void EnsureCustomCatalogs() {
            if (customCatalogs == null) {
                customCatalogs = ParseCustomColumns(DbOptions.CustomizedSysCatalogs);
            }
        }

        /// <summary>
        /// Asks the connection for tables matching the exact names and types, then narrows by
        /// wildcard patterns. Hidden tables are excluded. Catalog-schema expansion comes from the
        /// connection option, and table sorting comes from the global configuration; both default
        /// to true.
        /// </summary>
        private IResultSink<ExecutionContext2> GetTableRows(string catalog, string scname, string tbname, string[] tableTypes, IResultSink<CustomColumnMapping> customizedCols) {
            var filter = new TableListOptions();
            filter.ExpandCatalogSchemas = this.connection.OptionAsBoolean(DbOptions.ExpandCatalogSchemas, true);
            filter.IncludeHidden = false;
            filter.SortTables = TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsBoolean(DbOptions.SortTables, true);

            TableList tables = null;
            try {
                // When a custom table-type setting exists in the global configuration, table
                // listing goes through TablesOfCustomTypes so those types are honoured; otherwise
                // the standard Tables call is used with the same arguments.
                if (TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsObject(DbOptions.CustomizedTableTypes, null) != null) {
                    tables = this.connection.TablesOfCustomTypes(catalog, scname, tbname, tableTypes, filter);
                } else {
                    tables = this.connection.Tables(catalog, scname, tbname, tableTypes, filter);
                }
            } catch (Exception e) {
                throw new ConnectorException(VI.BVr("", 22268), StringHelper.GetMessage(e), e);
            }

            // Filter mode 5 applies a wildcard pattern to the named field. The pattern is applied
            // only when it actually contains wildcards, because an exact name was already passed
            // to the connection.
            if (StringHelper.HasWildcards(this.schemaNamePattern, null) && this.schemaNamePattern != null) {
                tables.Filter(5, this.schemaNamePattern, "SchemaName");
            }
            if (StringHelper.HasWildcards(this.tableNamePattern, null) && this.tableNamePattern != null) {
                tables.Filter(5, this.tableNamePattern, "TableName");
            }

            var ret = new IResultSink<ExecutionContext2>();
            // Each table becomes one row with five fixed cells followed by one cell per custom
            // mapping, in the same order as the sys_tables layout.
            for (int i = 0; i < tables.Count(); i++) {
                ExecutionContext2 col = MetadataRows.NewRow();
                var info = tables.Get(i);
                col.SetValue("CatalogName", info.GetCatalogName());
                col.SetValue("SchemaName", info.GetSchemaName());
                col.SetValue("TableName", info.GetTableName());
                col.SetValue("TableType", info.GetTableType());
                col.SetValue("Description", info.GetRemark());
                if (customizedCols != null) {
                    foreach (CustomColumnMapping map in customizedCols) {
                        col.SetValue(map.OutputName, info.GetExtraInfo(map.ExtraInfoKey));
                    }
                }
                ret.Add(col);
            }
            return ret;
        }

        /// <summary>
        /// Reports the outcome of the most recent write on this connection: one row per affected
        /// record with its key, batch id, operation and any error. No last write yields an empty
        /// list.
        /// </summary>
        private IResultSink<ExecutionContext2> GetIdentityRows() {
            LastWrite history = this.connection.GetLastWrite();

            IResultSink<ExecutionContext2> ret = new IResultSink<ExecutionContext2>();
            if (history != null) {
                // Looks up the first key column of the written table. An empty result makes the
                // row loop fall back to a column literally named Id.
                string key = GetPrimaryKeyColumnName(history.Table(), this.connection);
                IResultSink<ExecutionContext2> rows = history.Rows();
                string batch = history.BatchId();
                SqlParser parser = history.Statement();

                // Operation text comes from the statement type: INSERT, UPDATE, DELETE and UPSERT
                // map to past-tense labels, and any other type or a missing statement leaves
                // UNKNOWN.
                string operation = "UNKNOWN";
                if (parser != null) {
                    if (parser.GetStatementType() == EvdeFen.Sql.StatementType.INSERT) {
                        operation = "INSERTED";
                    } else if (parser.GetStatementType() == EvdeFen.Sql.StatementType.UPDATE) {
                        operation = "UPDATED";
                    } else if (parser.GetStatementType() == EvdeFen.Sql.StatementType.DELETE) {
                        operation = "DELETED";
                    } else if (parser.GetStatementType() == EvdeFen.Sql.StatementType.UPSERT) {
                        operation = "UPSERTED";
                    }
                }

                if (rows != null) {
                    foreach (ExecutionContext2 row in rows) {
                        ExecutionContext2 col = MetadataRows.NewRow();
                        // With key "TweetId", for example, each row's Id comes from that cell;
                        // with no key column found it comes from the row's Id cell instead.
                        col.SetValue("Id", row.GetValue(StringHelper.IsNullOrEmpty(key) ? "Id" : key));
                        col.SetValue("Batch", batch);
                        col.SetValue("Operation", operation);
                        // A Message is written only when Success does not parse as true and an
                        // error message exists: "FAILED" when no status code is present, otherwise
                        // code and message joined by a colon, for example "E1" and "bad" give
                        // "E1:bad".
                        if (!StringHelper.ParseBoolean(row.GetValue("Success"), false)) {
                            string errstr = row.GetValue("ErrorMessage");
                            string errcode = row.GetValue("ErrorStatusCode");
                            if (!StringHelper.IsNullOrEmpty(errstr)) {
                                string msg = StringHelper.IsNullOrEmpty(errcode) ? "FAILED" : errcode + ":" + errstr;
                                col.SetValue("Message", msg);
                            }
                        }
                        ret.Add(col);
                    }
                } else {
                    // Without in-memory rows, the results are read from a LastResultInfo table
                    // through the query runner. If that table cannot be opened or described, the
                    // method returns the empty list without raising an error.
                    MetadataQueryRunner stmt = this.connection.QueryRunner();
                    IResultSet reader;
                    ColumnSource meta;
                    try {
                        reader = stmt.ReadTable("LastResultInfo");
                        meta = new ColumnSource(reader.GetMetadata());
                    } catch (Exception e) {
                        return ret;
                    }
                    try {
                        int success = meta.IndexOfColumn("Success", null);
                        int errorCode = meta.IndexOfColumn("ErrorStatusCode", null);
                        int errorMessage = meta.IndexOfColumn("ErrorMessage", null);
                        // The Id column index is -1 when no key column was found, in which case
                        // rows are produced without an Id cell.
                        int id = StringHelper.IsNullOrEmpty(key) ? -1 : meta.IndexOfColumn(key, null);
                        while (reader.Next()) {
                            ExecutionContext2 col = MetadataRows.NewRow();
                            if (id > -1) {
                                col.SetValue("Id", (string)reader.GetValue(id, 16));
                            }
                            col.SetValue("Batch", batch);
                            col.SetValue("Operation", operation);
                            if (!(bool)reader.GetValue(success, 3)) {
                                string errstr = (string)reader.GetValue(errorMessage, 16);
                                string errcode = (string)reader.GetValue(errorCode, 16);
                                if (!StringHelper.IsNullOrEmpty(errstr)) {
                                    string msg = StringHelper.IsNullOrEmpty(errcode) ? "FAILED" : errcode + ":" + errstr;
                                    col.SetValue("Message", msg);
                                }
                            }
                            ret.Add(col);
                        }
                    } finally {
                        // Closing errors are swallowed so they cannot replace an exception already
                        // thrown from the read loop.
                        try {
                            reader.Close();
                        } catch (Exception e) {
                        }
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Lists index entries for the exact names, then applies wildcard patterns. Connection
        /// errors are not caught here and propagate to ExecuteQuery's caller. Booleans and numbers
        /// are written as text by string concatenation.
        /// </summary>
        private IResultSink<ExecutionContext2> GetIndexRows(string catalog, string scname, string tbname) {
            IndexList indexes = null;
            indexes = this.connection.Indexes(catalog, scname, tbname);

            if (StringHelper.HasWildcards(this.schemaNamePattern, null) && this.schemaNamePattern != null) {
                indexes.Filter(5, this.schemaNamePattern, "SchemaName");
            }
            if (StringHelper.HasWildcards(this.tableNamePattern, null) && this.tableNamePattern != null) {
                indexes.Filter(5, this.tableNamePattern, "TableName");
            }

            var ret = new IResultSink<ExecutionContext2>();
            for (int i = 0; i < indexes.Count(); i++) {
                ExecutionContext2 col = MetadataRows.NewRow();
                EvdeFen.Sql.IndexInfo index = indexes.Get(i);
                col.SetValue("CatalogName", index.GetCatalogName());
                col.SetValue("SchemaName", index.GetSchemaName());
                col.SetValue("TableName", index.GetTableName());
                col.SetValue("IndexName", index.GetIndexName());
                col.SetValue("ColumnName", index.GetColumnName());
                col.SetValue("IsUnique", "" + index.GetIsUnique());
                col.SetValue("IsPrimary", "" + index.GetIsprimary());
                col.SetValue("Type", "" + index.GetType());
                col.SetValue("SortOrder", index.GetSortOrder());
                col.SetValue("Ordinal_Position", "" + index.GetOrdinal());

                ret.Add(col);
            }
            return ret;
        }

        /// <summary>
        /// Views get IsUpdateable computed with the type forced to VIEW, so it defaults to false
        /// unless the view's extra info says otherwise.
        /// </summary>
        private IResultSink<ExecutionContext2> GetViewRows(string catalog, string scname, string tbname, IResultSink<CustomColumnMapping> customizedCols) {
            TableList views = null;
            views = this.connection.Views(catalog, scname, tbname); 

            if (StringHelper.HasWildcards(this.schemaNamePattern, null) && this.schemaNamePattern != null) {
                views.Filter(5, this.schemaNamePattern, "SchemaName");
            }
            if (StringHelper.HasWildcards(this.tableNamePattern, null) && this.tableNamePattern != null) {
                views.Filter(5, this.tableNamePattern, "TableName");
            }

            var ret = new IResultSink<ExecutionContext2>();
            for (int i = 0; i < views.Count(); i++) {
                ExecutionContext2 col = MetadataRows.NewRow();
                TableInfo info = views.Get(i);
                col.SetValue("CatalogName", info.GetCatalogName());
                col.SetValue("SchemaName", info.GetSchemaName());
                col.SetValue("TableName", info.GetTableName());
                col.SetValue("TableType", info.GetTableType());
                col.SetValue("Description", info.GetRemark());
                col.SetValue("IsUpdateable", GetIsUpdateable(info, "VIEW"));
                if (customizedCols != null) {
                    foreach (CustomColumnMapping map in customizedCols) {
                        col.SetValue(map.OutputName, info.GetExtraInfo(map.ExtraInfoKey));
                    }
                }
                ret.Add(col);
            }
            return ret;
        }

        /// <summary>
        /// Builds combined table and view rows as positional arrays that line up with the
        /// sys_tablesviews layout. It depends on GetTablesViewsMetadata having already filled
        /// tablesViewsColumnIndex, customTables, customViews and customTablesViews. Sorting follows
        /// the connection's SortTables option, which defaults to true.
        /// </summary>
        private IResultSink<ExecutionContext2> GetTablesViewsRows(string catalog, string scname, string tbname) {
            TableList views = null;
            views = this.connection.TablesAndViews(catalog, scname, tbname, false);

            if (StringHelper.HasWildcards(this.schemaNamePattern, null) && this.schemaNamePattern != null) {
                views.Filter(5, this.schemaNamePattern, "SchemaName");
            }
            if (StringHelper.HasWildcards(this.tableNamePattern, null) && this.tableNamePattern != null) {
                views.Filter(5, this.tableNamePattern, "TableName");
            }

            if (this.connection.OptionAsBoolean(DbOptions.SortTables, true)) {
                views.Sort();
            }

            var ret = new IResultSink<ExecutionContext2>();
            for (int i = 0; i < views.Count(); i++) {
                var col = new ItemList(tablesViewsColumnIndex.Count());
                var info = views.Get(i);
                // The six fixed cells must stay in the same order as the fixed columns added in
                // GetTablesViewsMetadata, because cells are matched by position and not by name.
                col.Add(info.GetCatalogName());
                col.Add(info.GetSchemaName());
                col.Add(info.GetTableName());
                col.Add(info.GetTableType());
                col.Add(info.GetRemark());
                col.Add(GetIsUpdateable(info, null));

                var isTable = StringHelper.EqualsIgnoreCase("TABLE", info.GetTableType());
                // Custom columns follow in layout order: first every table mapping, then view
                // mappings not already covered by name. For a table-mapped column, a table row
                // reads its own key while a view row reads the view mapping with the same name,
                // via GetExtraInfoByName.
                if (customTables != null) {
                    foreach (CustomColumnMapping map in customTables) {
                        col.Add(isTable ? info.GetExtraInfo(map.ExtraInfoKey) : GetExtraInfoByName(info, customViews, map));
                    }
                }
                if (customViews != null) {
                    foreach (CustomColumnMapping map in customViews) {
                        // With tables [A=x] and views [a=y, B=z], customTablesViews is [A=x, B=z].
                        // The view mapping a=y is skipped here because its column A was already
                        // filled above. B gets null for tables and the z key for views.
                        if (customTablesViews != null && !customTablesViews.Contains(map)) {
                            continue;
                        }
                        col.Add(isTable ? null : info.GetExtraInfo(map.ExtraInfoKey));
                    }
                }

                // Wraps the cell list in a positional row that shares the static name-to-index
                // map, so all rows resolve column names the same way.
                RecordAdapter row = new RecordAdapter(new Item("", new PositionalRow(false, tablesViewsColumnIndex, col, null)), true);
                ret.Add(row);
            }
            return ret;
        }

        /// <summary>
        /// Returns the extra info of the first mapping whose OutputName matches the target's,
        /// ignoring case, read through that mapping's own key. Returns null when no mapping matches
        /// or the list is null.
        /// </summary>
        private static string GetExtraInfoByName(TableInfo info, IResultSink<CustomColumnMapping> mappings, CustomColumnMapping target) {
            if (mappings != null) {
                foreach (CustomColumnMapping map in mappings) {
                    if (map.IsSameName(target)) {
                        return info.GetExtraInfo(map.ExtraInfoKey);
                    }
                }
            }
            return null;
        }

        private static void EnsureCustomTables() {
            if (customTables == null) {
                customTables = ParseCustomColumns(DbOptions.CustomizedSysTables);
            }
        }

        private static void EnsureCustomViews() {
            if (customViews == null) {
                customViews = ParseCustomColumns(DbOptions.CustomizedSysViews);
            }
        }

        private static void EnsureCustomTableColumns() {
            if (customTableColumns == null) {
                customTableColumns = ParseCustomColumns(DbOptions.CustomizedSysTableColumns);
            }
        }

        private static void EnsureCustomViewColumns() {
            if (customViewColumns == null) {
                customViewColumns = ParseCustomColumns(DbOptions.CustomizedSysViewColumns);
            }
        }

        /// <summary>
        /// Lists columns for the key type chosen by ExecuteQuery. Key types 2 and above read
        /// TableColumns; type 1 reads Columns with resolved types and pseudo columns included. A
        /// connection failure is logged at level 1 and leaves an empty source, so the query returns
        /// no rows instead of failing.
        /// </summary>
        private IResultSink<ExecutionContext2> GetColumnRows(string catalog, string scname, string tbname, string colname, int keyType, bool isUnMapped, IResultSink<CustomColumnMapping> customizedCols) {
            ColumnSource cols = new ColumnSource();
            if (keyType >= 2) {
                try {
                    cols = this.connection.TableColumns(catalog, scname, tbname);
                } catch (Exception e) {
                    this.connection.WriteLog(ErrorFormatter.GetExceptionMessage(e), 1);
                }
            } else {
                ColumnListOptions description = new ColumnListOptions();
                description.ResolvedTypes = true;
                description.IncludeHidden = false;
                description.PseudoColumns = true;
                // The API call column is only listed when the connection property
                // ShowAPICallColumn is true; it defaults to false.
                if (this.connection.GetBooleanProperty("ShowAPICallColumn", false)) {
                    description.ApiCallColumn = true;
                }
                try {
                    ColumnInfo[] columnInfos = this.connection.Columns(catalog, scname, tbname, description);
                    cols = new ColumnSource(columnInfos);
                } catch (Exception e) {
                    this.connection.WriteLog(ErrorFormatter.GetExceptionMessage(e), 1);
                }
            }
            if (StringHelper.HasWildcards(this.schemaNamePattern, null) && this.schemaNamePattern != null) {
                cols.Filter(5, this.schemaNamePattern, "SchemaName");
            }
            if (StringHelper.HasWildcards(this.tableNamePattern, null) && this.tableNamePattern != null) {
                cols.Filter(5, this.tableNamePattern, "TableName");
            }
            if (StringHelper.HasWildcards(this.columnNamePattern, null) && this.columnNamePattern != null) {
                cols.Filter(5, this.columnNamePattern, "ColumnName");
            }

            // The PseudoColumns connection property is turned into the pseudo column names that
            // apply to this table, so that ordinary listings show only the pseudo columns the user
            // enabled.
            var pseudoStr = this.connection.GetConnectionProperty("PseudoColumns");
            var pseudoColumns = ColumnFactory.PseudoColumnPairs(pseudoStr, tbname);

            IResultSink<ExecutionContext2> ret = new IResultSink<ExecutionContext2>();
            for (int index = 0; index < cols.GetCount(); index++) {
                ExecutionContext2 col = MetadataRows.NewRow();
                ColumnInfo col2 = cols.GetAt(index);

                // filter check, columns
                var isPsuedoColumn = StringHelper.ParseBoolean(col2.GetExtraInfo("IsPseudoColumn"), false);
                // With IsPseudoColumn requested, only pseudo columns pass. Otherwise pseudo
                // columns pass only when the PseudoColumns property names them, and regular
                // columns always pass.
                if (isUnMapped) {
                    if (!isPsuedoColumn) {
                        continue;
                    }
                } else {
                    if (isPsuedoColumn && !ColumnFactory.IsPseudoColumn(pseudoColumns, col2.GetColumnName())) {
                        continue;
                    }
                }
                if (keyType == 3 && !cols.IsKeyAt(index)) {
                    continue;
                }
                // An exact column name from the query, compared without case. It is null when the
                // name had wildcards, in which case the Filter call above has already narrowed the
                // list.
                if (colname != null && !StringHelper.EqualsIgnoreCase(colname, cols.GetColumnName(index))) {
                    continue;
                }
                col.SetValue("CatalogName", col2.GetCatalogName());
                col.SetValue("SchemaName", col2.GetSchemaName());
                col.SetValue("TableName", col2.GetTableName());
                col.SetValue("ColumnName", col2.GetColumnName());
                var datatype = col2.GetDataType();
                col.SetValue("DataType", "" + datatype);
                string datatypename = null;
                // The extension's type name wins; an empty or missing one falls back to the
                // generic name for the numeric data type code.
                if (this.dataTypeExtension != null) {
                    datatypename = this.dataTypeExtension.GetDataTypeName(col2);
                }
                if (StringHelper.IsNullOrEmpty(datatypename)) {
                    datatypename = DataTypeNames.Of(datatype);
                }
                col.SetValue("DataTypeName", datatypename);
                // A size, scale or precision of -1 marks an unknown value, so that cell is left
                // unset instead of written as -1.
                if (col2.GetColumnSize() > -1) {
                    col.SetValue("Length", "" + col2.GetColumnSize());
                }
                if (col2.GetScale() > -1) {
                    col.SetValue("NumericScale", "" + col2.GetScale());
                }
                col.SetValue("IsNullable", "" + col2.GetIsNullable());
                col.SetValue("Description", col2.GetDescription());
                col.SetValue("Ordinal", "" + col2.GetOrdinal());
                col.SetValue("IsAutoIncrement", "" + col2.GetIsAutoIncrement());
                col.SetValue("IsGeneratedColumn", "" + col2.GetIsDbGenerated());
                col.SetValue("IsOwnedByDb", "" + col2.GetIsOwnedByDB());
                col.SetValue("IsReadOnly", "" + col2.GetIsReadonly());

                col.SetValue("IsKey", "" + col2.GetIsKey());
                if (col2.GetIsKey()) {
                    col.SetValue("PrimaryKeyName", col2.GetExtraInfo("PrimaryKeyName"));
                }
                var isArray = StringHelper.ParseBoolean(col2.GetExtraInfo("IsArray"), false);
                col.SetValue("IsArray", isArray ? "true" : "false");
                col.SetValue("IsPseudoColumn", isPsuedoColumn ? "true" : "false");
                if (col2.GetPrecision() > -1) {
                    col.SetValue("NumericPrecision", "" + col2.GetPrecision());
                }
                // Custom column cells are read from the column's extra info by mapping key. They
                // are written after the fixed cells, which mirrors their place at the end of the
                // layout from AddColumnMetadata.
                if (customizedCols != null) {
                    foreach (CustomColumnMapping map in customizedCols) {
                        col.SetValue(map.OutputName, col2.GetExtraInfo(map.ExtraInfoKey));
                    }
                }

                col.SetValue("IsHidden", "" + col2.GetIsHidden());

                // For key-only listings, IsKey is overwritten with "true" after the general value
                // was written, and IsForeignKey is set to "false".
                if (keyType == 3) {
                    col.SetValue("IsKey", "true");
                    col.SetValue("IsForeignKey", "false");
                }
                ret.Add(col);
            }

            return ret;
        }

        /// <summary>
        /// Routes by key type. 4 returns imported foreign keys only, 3 returns primary keys only,
        /// and any other value returns primary key rows followed by imported foreign key rows.
        /// Foreign keys are always requested with type 5, which selects imported keys.
        /// </summary>
        private IResultSink<ExecutionContext2> GetKeyColumnRows(string catalog, string scname, string tbname, string colname, int keyType, bool isUnMapped, IResultSink<CustomColumnMapping> customizedCols) {
            IResultSink<ExecutionContext2> keys = null;
            if (keyType == 4) {
                return GetForeignKeyRows(catalog, scname, tbname, colname, 5, isUnMapped, customizedCols);
            }
            if (keyType == 3) {
                return GetPrimaryKeyRows(catalog, scname, tbname);
            } else {
                keys = GetPrimaryKeyRows(catalog, scname, tbname);
                keys.AddAll(GetForeignKeyRows(catalog, scname, tbname, colname, 5, isUnMapped, customizedCols));
                return keys;
            }
        }

        /// <summary>
        /// Reads the table's columns and keeps those flagged as keys; connection errors propagate,
        /// unlike in GetColumnRows and GetForeignKeyRows.
        /// </summary>
        private IResultSink<ExecutionContext2> GetPrimaryKeyRows(string catalog, string scname, string tbname) {
            ColumnSource cols = this.connection.TableColumns(catalog, scname, tbname);
            ColumnSource pkcols = new ColumnSource();
            var colDescs = cols.ToArray();
            for (int i = 0; i < colDescs.Length; i++) {
                var col = colDescs[i];
                if (col.GetIsKey()) {
                    pkcols.Add(col);
                }
            }

            IResultSink<ExecutionContext2> ret = BuildPrimaryKeyRows(pkcols.ToArray());
            return ret;
        }

        /// <summary>
        /// Creates one sys_keycolumns row per key column with fixed flags IsKey true and
        /// IsForeignKey false. PrimaryKeyName is set only when the column's extra info holds a
        /// non-empty name.
        /// </summary>
        private static IResultSink<ExecutionContext2> BuildPrimaryKeyRows(ColumnInfo[] pkcols) {
            IResultSink<ExecutionContext2> ret = new IResultSink<ExecutionContext2>();
            foreach (var col in pkcols) {
                ExecutionContext2 row = MetadataRows.NewRow();
                row.SetValue("CatalogName", col.GetCatalogName());
                row.SetValue("SchemaName", col.GetSchemaName());
                row.SetValue("TableName", col.GetTableName());
                row.SetValue("ColumnName", col.GetColumnName());
                row.SetValue("IsKey", "true");
                row.SetValue("IsForeignKey", "false");

                var pkName = col.GetExtraInfo("PrimaryKeyName");
                if (!StringHelper.IsNullOrEmpty(pkName)) {
                    row.SetValue("PrimaryKeyName", pkName);
                }

                ret.Add(row);
            }

            return ret;
        }

        /// <summary>
        /// Key type 6 asks the connection for exported keys with direction argument 2; anything
        /// else asks for imported keys with 1. Failures are logged and the empty starting array
        /// gives an empty result.
        /// </summary>
        private IResultSink<ExecutionContext2> GetForeignKeyRows(string catalog, string scname, string tbname, string colname, int keyType, bool isUnMapped, IResultSink<CustomColumnMapping> customizedCols) {
            EvdeFen.Sql.ForeignKeyInfo[] columns = new EvdeFen.Sql.ForeignKeyInfo[0];
            IResultSink<ExecutionContext2> ret = null;
            if (keyType == 6) {
                try {
                    columns = this.connection.ForeignKeys(catalog, scname, tbname, 2);
                } catch (Exception e) {
                    this.connection.WriteLog(ErrorFormatter.GetExceptionMessage(e), 1);
                }
                ret = this.BuildForeignKeyRows(columns, "FOREIGNKEY_TYPE_EXPORT");
            } else {
                try {
                    columns = this.connection.ForeignKeys(catalog, scname, tbname, 1);
                } catch (Exception e) {
                    this.connection.WriteLog(ErrorFormatter.GetExceptionMessage(e), 1);
                }
                ret = this.BuildForeignKeyRows(columns, "FOREIGNKEY_TYPE_IMPORT");
            }

            return ret;
        }

        /// <summary>
        /// The Fk* getters describe the column that holds the reference and the Pk* getters
        /// describe the referenced column. A null referenced catalog or schema is replaced with the
        /// connection's current catalog or schema name.
        /// </summary>
        private IResultSink<ExecutionContext2> BuildForeignKeyRows(EvdeFen.Sql.ForeignKeyInfo[] columns, string fktype) {
            IResultSink<ExecutionContext2> ret = new IResultSink<ExecutionContext2>();
            foreach (EvdeFen.Sql.ForeignKeyInfo col in columns) {
                ExecutionContext2 row = MetadataRows.NewRow();

                row.SetValue("CatalogName", col.GetFkCatalogName());
                row.SetValue("SchemaName", col.GetFkSchemaName());
                row.SetValue("TableName", col.GetFkTableName());
                row.SetValue("ColumnName", col.GetFkColumnName());
                row.SetValue("IsKey", "false");
                row.SetValue("IsForeignKey", "true");
                row.SetValue("PrimaryKeyName", col.GetPkName());
                row.SetValue("ForeignKeyName", col.GetFkName());
                var pkCatalog = col.GetPkCatalogName();
                row.SetValue("ReferencedCatalogName", (pkCatalog != null) ? pkCatalog : this.connection.GetCatalogName());
                var pkSchema = col.GetPkSchemaName();
                row.SetValue("ReferencedSchemaName", (pkSchema != null) ? pkSchema : this.connection.GetSchemaName());
                row.SetValue("ReferencedTableName", col.GetPkTableName());
                row.SetValue("ReferencedColumnName", col.GetPkColumnName());
                row.SetValue("ForeignKeyType", fktype);

                ret.Add(row);
            }

            return ret;
        }

        /// <summary>
        /// Lists procedures for the exact names, then applies wildcard patterns. The procedure type
        /// is applied with the same mode-5 filter, so a type value with wildcards matches as a
        /// pattern.
        /// </summary>
        private IResultSink<ExecutionContext2> GetProcedureRows(string catalog, string scname, string spname, string ptype) {
            IResultSink<ExecutionContext2> rows = null;
            ProcedureList procs = this.connection.Procedures(catalog, scname, spname, false);
            if (StringHelper.HasWildcards(this.schemaNamePattern, null) && this.schemaNamePattern != null) {
                procs.Filter(5, this.schemaNamePattern, "SchemaName");
            }
            if (StringHelper.HasWildcards(this.procedureNamePattern, null) && this.procedureNamePattern != null) {
                procs.Filter(5, this.procedureNamePattern, "ProcedureName");
            }
            if (!StringHelper.IsNullOrEmpty(ptype)) {
                procs.Filter(5, ptype, "ProcedureType");
            }
            rows = new IResultSink<ExecutionContext2>();
            for (int i = 0; i < procs.Count(); i++) {
                ExecutionContext2 col = MetadataRows.NewRow();
                EvdeFen.Sql.SpInfo row = procs.Get(i);
                col.SetValue("CatalogName", row.GetCatalogName());
                col.SetValue("SchemaName", row.GetSchemaName());
                col.SetValue("ProcedureName", row.GetProcedureName());
                col.SetValue("Description", row.GetDescription());
                col.SetValue("ProcedureType", row.GetProcedureType());
                rows.Add(col);
            }
            return rows;
        }

        /// <summary>
        /// Lists parameters of matching procedures. Wildcard patterns for schema, procedure and
        /// column are applied first, then the exact parameter name, if any, as a further filter on
        /// ColumnName.
        /// </summary>
        private IResultSink<ExecutionContext2> GetProcedureParameterRows(string catalog, string scname, string spname, string pname) {
            ProcedureParameterList aprams = this.connection.ProcedureParameters(catalog, scname, spname);
            if (StringHelper.HasWildcards(this.schemaNamePattern, null) && this.schemaNamePattern != null) {
                aprams.Filter(5, this.schemaNamePattern, "SchemaName");
            }
            if (StringHelper.HasWildcards(this.procedureNamePattern, null) && this.procedureNamePattern != null) {
                aprams.Filter(5, this.procedureNamePattern, "ProcedureName");
            }
            if (StringHelper.HasWildcards(this.columnNamePattern, null) && this.columnNamePattern != null) {
                aprams.Filter(5, this.columnNamePattern, "ColumnName");
            }
            if (!StringHelper.IsNullOrEmpty(pname)) {
                aprams.Filter(5, pname, "ColumnName");
            }
            IResultSink<ExecutionContext2> rows = new IResultSink<ExecutionContext2>();
            for (int i = 0; i < aprams.Count(); i++) {
                ExecutionContext2 col = MetadataRows.NewRow();
                EvdeFen.Sql.SpParameterInfo row = aprams.Get(i);
                col.SetValue("CatalogName", row.GetCatalogName());
                col.SetValue("SchemaName", row.GetSchemaName());
                col.SetValue("ProcedureName", row.GetProcedureName());
                col.SetValue("ColumnName", row.GetParameterName());
                col.SetValue("Direction", "" + row.GetParamType());
                col.SetValue("DataType", "" + row.GetDataType());
                col.SetValue("DataTypeName", row.GetDataTypeName());
                col.SetValue("NumericPrecision", "" + row.GetPrecision());
                col.SetValue("Length", "" + row.GetColumnSize());
                // The cell name NumbericScale must stay identical to the column of that name in
                // GetProcedureParametersMetadata, or the value is not matched to the column.
                col.SetValue("NumbericScale", "" + row.GetScale());
                col.SetValue("IsNullable", "" + row.GetIsNullable());
                col.SetValue("IsRequired", "" + row.GetIsRequired());
                var isArray = StringHelper.ParseBoolean(row.GetExtraInfo("IsArray"), false);
                col.SetValue("IsArray", isArray ? "true" : "false");
                col.SetValue("Description", row.GetDescription());
                col.SetValue("Ordinal", "" + row.GetOrdinal());
                rows.Add(col);
            }
            return rows;
        }

        /// <summary>
        /// Builds one row for each task returned by QueryStatsRegistry.Find for the given connection id and task id.
        /// </summary>
        private IResultSink<ExecutionContext2> GetQueryStatsRows(string connectionId, string id) {
            IResultSink<ExecutionContext2> rows = new IResultSink<ExecutionContext2>();

            QueryStatsEntry[] tasks = QueryStatsRegistry.Find(connectionId, id);

            foreach (var task in tasks) {
                rows.Add(BuildQueryStatsRow(task));
            }

            return rows;
        }

        /// <summary>
        /// Times use a 24-hour pattern without a time zone; a null StartTime is written as null,
        /// and IsRunning as lowercase text.
        /// </summary>
        private static ExecutionContext2 BuildQueryStatsRow(QueryStatsEntry task) {
            ExecutionContext2 col = MetadataRows.NewRow();
            col.SetValue("Id", task.Id);
            col.SetValue("ConnectionId", task.ConnectionId);
            col.SetValue("Sql", task.Sql);
            col.SetValue("IsRunning", task.Running ? "true" : "false");
            col.SetValue("StartTime", (task.StartTime == null) ? null : task.StartTime.Format("yyyy-MM-dd HH:mm:ss"));
            col.SetValue("AffectedRows", "" + task.RowsAffected);
            return col;
        }

        /// <summary>
        /// Lists replication jobs. A non-empty Query criterion is parsed as SQL and its replicate
        /// part narrows the listing; otherwise a null selection is passed to
        /// ReplicationStatus.Select.
        /// </summary>
        private IResultSink<ExecutionContext2> GetSyncStatusRows(string query) {
            IResultSink<ExecutionContext2> rows = new IResultSink<ExecutionContext2>();

            SqlReplicateStatement parsed = null;
            if (!StringHelper.IsNullOrEmpty(query)) {
                SqlParser parser = EvdeFen.Sql.SqlParser.Parse(query);
                parsed = parser.GetReplicate();
            }

            ReplicationStatus task = ReplicationStatus.Open(this.connection, this.connection.ReplicationCache());
            task.Select(parsed);

            while (task.Next()) {
                ExecutionContext2 col = MetadataRows.NewRow();
                col.SetValue("ReplicateId", task.ReplicateId());
                col.SetValue("Query", task.Query());
                col.SetValue("Source", task.Source());
                col.SetValue("Destination", task.Destination());
                col.SetValue("Other", task.Other());
                // Times use an ISO-style pattern with a zone offset. LastModTime, LastRunTime,
                // Info and Status are only written when present, so missing values stay unset.
                if (task.LastModTime() != null) {
                    col.SetValue("LastModTime", task.LastModTime().Format("yyyy-MM-dd'T'HH:mm:ssZ"));
                }
                if (task.LastRunTime() != null) {
                    col.SetValue("LastRunTime", task.LastRunTime().Format("yyyy-MM-dd'T'HH:mm:ssZ"));
                }
                col.SetValue("AffectedRows", "" + task.AffectedRows());
                if (task.Info() != null) {
                    col.SetValue("Info", task.Info());
                }
                if (task.Status() != null) {
                    col.SetValue("Status", task.Status());
                }
                rows.Add(col);
            }

            return rows;
        }

        /// <summary>
        /// First caller builds the layout while holding syncRoot: the fixed CatalogName column,
        /// then one string column per custom catalog mapping, each with the next ordinal from
        /// count. Later callers skip straight to copying the cached list.
        /// </summary>
        private ColumnSource GetCatalogsMetadata() {
            lock (syncRoot) {
                if (sysCatalogsColumns == null) {
                    sysCatalogsColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysCatalogsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_catalogs", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    EnsureCustomCatalogs();
                    if (customCatalogs != null) {
                        foreach (CustomColumnMapping map in customCatalogs) {
                            sysCatalogsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_catalogs", map.OutputName, "255", count++, "string", false, true, null, "", "", "", false, null, false));
                        }
                    }
                }
            }

            // Reading the static list outside the lock relies on it never being modified after the
            // build above completes.
            ColumnSource ret = new ColumnSource(sysCatalogsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        private ColumnSource GetSchemasMetadata() {
            lock (syncRoot) {
                if (sysSchemasColumns == null) {
                    sysSchemasColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysSchemasColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_schemas", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysSchemasColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_schemas", "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysSchemasColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Builds the sys_tablesviews layout and, in the same locked step, customTablesViews and
        /// the name-to-position index. GetTablesViewsRows cannot run until this has happened once
        /// in the process.
        /// </summary>
        private ColumnSource GetTablesViewsMetadata() {
            lock (MetadataDataAccess.syncRoot) {
                if (sysTablesViewsColumns == null) {
                    sysTablesViewsColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    var count = 0;

                    sysTablesViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tablesviews", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysTablesViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tablesviews", "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysTablesViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tablesviews", "TableName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysTablesViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tablesviews", "TableType", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysTablesViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tablesviews", "Description", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysTablesViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tablesviews", "IsUpdateable", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));

                    // Merges table and view mappings by name, so a name configured for both tables
                    // and views produces a single column.
                    customTablesViews = GetTablesViewsCustomColumns();
                    if (customTablesViews != null) {
                        foreach (CustomColumnMapping map in customTablesViews) {
                            sysTablesViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tablesviews", map.OutputName, "255", count++, "string", false, true, null, "", "", "", false, null, false));
                        }
                    }

                    // count covers the six fixed columns plus every merged custom column, so the
                    // index holds exactly one lowercased entry per layout column.
                    tablesViewsColumnIndex = new ItemBag();
                    for (int i = 0; i < count; i++) {
                        tablesViewsColumnIndex.Add(sysTablesViewsColumns.Get(i).GetColumnName().ToLower(), i);
                    }
                }
            }

            ColumnSource ret = new ColumnSource(sysTablesViewsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Five fixed columns, then any custom table mappings. EnsureCustomTables runs here, inside
        /// the lock, which also prepares customTables for GetTableRows.
        /// </summary>
        private ColumnSource GetTablesMetadata() {
            lock (syncRoot) {
                if (sysTablesColumns == null) {
                    sysTablesColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysTablesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tables", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysTablesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tables", "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysTablesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tables", "TableName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysTablesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tables", "TableType", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysTablesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tables", "Description", "512", count++, "string", false, true, "true", "", "", "", false, null, false));

                    EnsureCustomTables();
                    if (customTables != null) {
                        foreach (CustomColumnMapping map in customTables) {
                            sysTablesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_tables", map.OutputName, "255", count++, "string", false, true, null, "", "", "", false, null, false));
                        }
                    }
                }
            }

            ColumnSource ret = new ColumnSource(sysTablesColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Six fixed columns including IsUpdateable, then custom view mappings; calling
        /// EnsureCustomViews here also prepares customViews for GetViewRows and GetTablesViewsRows.
        /// </summary>
        private ColumnSource GetViewsMetadata() {
            lock (syncRoot) {
                if (sysViewsColumns == null) {
                    sysViewsColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_views", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_views", "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_views", "TableName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_views", "TableType", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_views", "Description", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_views", "IsUpdateable", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));

                    EnsureCustomViews();
                    if (customViews != null) {
                        foreach (CustomColumnMapping map in customViews) {
                            sysViewsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_views", map.OutputName, "255", count++, "string", false, true, null, "", "", "", false, null, false));
                        }
                    }
                }
            }

            ColumnSource ret = new ColumnSource(sysViewsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Ten fixed string columns for sys_information; their names must match the cells
        /// GetInformationRows sets.
        /// </summary>
        private ColumnSource GetInformationMetadata() {
            lock (syncRoot) {
                if (sysInformationColumns == null) {
                    sysInformationColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "Product", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "Version", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "Datasource", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "NodeId", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "HelpURL", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "License", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "Location", "4096", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "Environment", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "DataSyncVersion", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysInformationColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_information", "DataSyncCategory", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysInformationColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// The custom table-column mappings are parsed before the shared layout builder runs so
        /// that their columns are appended after the fixed ones.
        /// </summary>
        private ColumnSource GetTableColumnsMetadata() {
            lock (syncRoot) {
                if (sysTableColumnsColumns == null) {
                    sysTableColumnsColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    EnsureCustomTableColumns();
                    AddColumnMetadata(sysTableColumnsColumns, "EvdeFen", "Twitter", "sys_tablecolumns", customTableColumns);
                }
            }
            ColumnSource ret = new ColumnSource(sysTableColumnsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Same layout as sys_tablecolumns but under the view-column table name and with the
        /// view-column custom mappings.
        /// </summary>
        private ColumnSource GetViewColumnsMetadata() {
            lock (syncRoot) {
                if (sysViewColumnsColumns == null) {
                    sysViewColumnsColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    EnsureCustomViewColumns();
                    AddColumnMetadata(sysViewColumnsColumns, "EvdeFen", "Twitter", "sys_viewcolumns", customViewColumns);
                }
            }
            ColumnSource ret = new ColumnSource(sysViewColumnsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Shared column-listing layout: eighteen fixed columns with ordinals 0 to 17, then
        /// IsPseudoColumn at 18, then custom mapping columns from 19 upward. GetColumnRows writes
        /// cells by these names.
        /// </summary>
        private static void AddColumnMetadata(IResultSink<EvdeFen.Sql.ColumnInfo> cols, string catalog, string schema, string tablename, IResultSink<CustomColumnMapping> customizedCols) {
            int count = 0;

            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "TableName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "ColumnName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "DataType", "12", count++, "int", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "DataTypeName", "32", count++, "string", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "Length", "12", count++, "int", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "NumericScale", "5", count++, "int", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "IsNullable", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "Description", "1024", count++, "string", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "Ordinal", "12", count++, "int", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "IsAutoIncrement", "255", count++, "string", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "IsGeneratedColumn", "255", count++, "string", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "IsReadOnly", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "IsKey", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "NumericPrecision", "12", count++, "int", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "IsHidden", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
            cols.Add(ColumnFactory.Column(catalog, schema, tablename, "IsArray", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));

            var customizedMetadata = new ItemBag();
            // IsPseudoColumn carries extra info marking it as a pseudo column itself. For that
            // reason it is built with ColumnFactory.ColumnWithExtraInfo rather than ColumnFactory.Column.
            customizedMetadata.Add("IsPseudoColumn", "true");
            cols.Add(ColumnFactory.ColumnWithExtraInfo(catalog, schema, tablename, "IsPseudoColumn", "3", count++, "boolean", false, true, null, "", "", "", false, null, false, false, null, customizedMetadata));

            if (customizedCols != null) {
                foreach (CustomColumnMapping map in customizedCols) {
                    cols.Add(ColumnFactory.Column(catalog, schema, tablename, map.OutputName, "255", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
        }

        /// <summary>
        /// Four string columns matching the cells GetIdentityRows sets: Id, Batch, Operation and
        /// Message.
        /// </summary>
        private ColumnSource GetIdentityMetadata() {
            lock (syncRoot) {
                if (sysIdentityColumns == null) {
                    sysIdentityColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysIdentityColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_identity", "Id", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysIdentityColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_identity", "Batch", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysIdentityColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_identity", "Operation", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysIdentityColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_identity", "Message", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysIdentityColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Ten columns whose names match the cells GetIndexRows writes, including Ordinal_Position.
        /// </summary>
        private ColumnSource GetIndexesMetadata() {
            lock (syncRoot) {
                if (sysIndexesColumns == null) {
                    sysIndexesColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "TableName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "IndexName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "ColumnName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "IsUnique", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "IsPrimary", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "Type", "12", count++, "short", false, true, null, "", "", "", false, null, false));
                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "SortOrder", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysIndexesColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_indexes", "Ordinal_Position", "12", count++, "short", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysIndexesColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        private ColumnSource GetProceduresMetadata() {
            lock (syncRoot) {
                if (sysProceduresColumns == null) {
                    sysProceduresColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysProceduresColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedures", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProceduresColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedures", "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProceduresColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedures", "ProcedureName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProceduresColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedures", "Description", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProceduresColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedures", "ProcedureType", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysProceduresColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Fifteen columns whose names must match GetProcedureParameterRows exactly, including the
        /// NumbericScale spelling.
        /// </summary>
        private ColumnSource GetProcedureParametersMetadata() {
            lock (syncRoot) {
                if (sysProcedureParametersColumns == null) {
                    sysProcedureParametersColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "ProcedureName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "ColumnName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "Direction", "12", count++, "int", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "DataType", "12", count++, "int", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "DataTypeName", "32", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "NumericPrecision", "12", count++, "int", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "Length", "12", count++, "int", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "NumbericScale", "5", count++, "int", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "IsNullable", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "IsRequired", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "IsArray", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "Description", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysProcedureParametersColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_procedureparameters", "Ordinal", "12", count++, "int", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysProcedureParametersColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Twelve columns shared by primary and foreign key rows; primary key rows leave the
        /// foreign key and referenced columns unset.
        /// </summary>
        private ColumnSource GetKeyColumnsMetadata() {
            lock (syncRoot) {
                if (sysKeyColumnsColumns == null) {
                    sysKeyColumnsColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "TableName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ColumnName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "IsKey", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "IsForeignKey", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "PrimaryKeyName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ForeignKeyName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ReferencedCatalogName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ReferencedSchemaName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ReferencedTableName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysKeyColumnsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ReferencedColumnName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysKeyColumnsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Same twelve columns as the key-column layout; BuildForeignKeyRows fills all of them
        /// except through ForeignKeyType, which is written as a row cell only.
        /// </summary>
        private ColumnSource GetForeignKeysMetadata() {
            lock (syncRoot) {
                if (sysForeignKeysColumns == null) {
                    sysForeignKeysColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "CatalogName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "SchemaName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "TableName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ColumnName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "IsKey", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "IsForeignKey", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "PrimaryKeyName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ForeignKeyName", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ReferencedCatalogName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ReferencedSchemaName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ReferencedTableName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysForeignKeysColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_keycolumns", "ReferencedColumnName", "512", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysForeignKeysColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Ten columns for the connection-property listing; rows come from
        /// PropertyMetadataCollection and not from per-cell SetValue calls in this class.
        /// </summary>
        private ColumnSource GetConnectionPropsMetadata() {
            lock (syncRoot) {
                if (sysConnectionPropsColumns == null) {
                    sysConnectionPropsColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "Name", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "ShortDescription", "2000", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "Type", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "Values", "2000", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "Default", "2000", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "Category", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "Required", "3", count++, "boolean", false, true, null, "", "", "", false, null, false));
                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "Value", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "IsSessionProperty", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysConnectionPropsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_connection_props", "IsSensitive", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysConnectionPropsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Two columns, NAME and VALUE, the names that CreateSqlInfoRow writes and that FilterRows
        /// compares against.
        /// </summary>
        private ColumnSource GetSqlInfoMetadata() {
            lock (MetadataDataAccess.syncRoot) {
                if (sysSqlInfoColumns == null) {
                    sysSqlInfoColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysSqlInfoColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_sqlinfo", "NAME", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysSqlInfoColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_sqlinfo", "VALUE", "2000", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysSqlInfoColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        private ColumnSource GetQueryStatsMetadata() {
            lock (MetadataDataAccess.syncRoot) {
                if (sysQueryStatsColumns == null) {
                    sysQueryStatsColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysQueryStatsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_querystats", "Id", "255", count++, "string", true, true, null, "", "", "", false, null, false));
                    sysQueryStatsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_querystats", "ConnectionId", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysQueryStatsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_querystats", "Sql", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysQueryStatsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_querystats", "StartTime", "255", count++, "timestamp", false, true, null, "", "", "", false, null, false));
                    sysQueryStatsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_querystats", "IsRunning", "3", count++, "boolean", false, false, null, "", "", "", false, null, false));
                    sysQueryStatsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_querystats", "AffectedRows", "255", count++, "long", false, false, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysQueryStatsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        private ColumnSource GetSyncStatusMetadata() {
            lock (MetadataDataAccess.syncRoot) {
                if (sysSyncStatusColumns == null) {
                    sysSyncStatusColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "ReplicateId", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "Source", "4000", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "Destination", "4000", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "Query", "4000", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "LastModTime", "255", count++, "timestamp", false, true, null, "", "", "", false, null, false));
                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "LastRunTime", "255", count++, "timestamp", false, true, null, "", "", "", false, null, false));
                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "Status", "255", count++, "string", false, false, null, "", "", "", false, null, false));
                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "Info", "255", count++, "string", false, false, null, "", "", "", false, null, false));
                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "AffectedRows", "255", count++, "long", false, false, null, "", "", "", false, null, false));
                    sysSyncStatusColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_syncstatus", "Other", "4000", count++, "string", true, true, null, "", "", "", false, null, false));
                }
            }

            ColumnSource ret = new ColumnSource(sysSyncStatusColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Two columns, Name and Value, matching CreateOptionRow.
        /// </summary>
        private ColumnSource GetOptionsMetadata() {
            lock (MetadataDataAccess.syncRoot) {
                if (sysOptionsColumns == null) {
                    sysOptionsColumns = new IResultSink<EvdeFen.Sql.ColumnInfo>();
                    int count = 0;

                    sysOptionsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_options", "Name", "255", count++, "string", false, true, null, "", "", "", false, null, false));
                    sysOptionsColumns.Add(ColumnFactory.Column("EvdeFen", "Twitter", "sys_options", "Value", "2000", count++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSource ret = new ColumnSource(sysOptionsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
            return ret;
        }

        /// <summary>
        /// Pairs an output column name with the extra-info key read from each metadata item to fill
        /// that column. Built only from configuration by ParseCustomColumns.
        /// </summary>
        private sealed class CustomColumnMapping {
            public CustomColumnMapping(string column, string connprop) {
                OutputName = column;
                ExtraInfoKey = connprop;
            }

            /// <summary>
            /// Two mappings count as duplicates when their output names match under
            /// StringHelper.EqualsIgnoreCase. Extra-info keys are not compared.
            /// </summary>
            public bool IsSameName(MetadataDataAccess.CustomColumnMapping t) {
                bool ret;
                var eq = StringHelper.EqualsIgnoreCase(OutputName, t.OutputName);    
                if (eq) {
                    ret = true;
                } else {
                    ret = false;
                }
                return ret;
            }

            public string OutputName;
            public string ExtraInfoKey;
        }

        /// <summary>
        /// Reads a string-array option and turns each entry of the form name = key into a mapping.
        /// For example "Owner = OwnerKey" gives OutputName Owner and ExtraInfoKey OwnerKey. A
        /// missing option yields an empty list and never null.
        /// </summary>
        private static IResultSink<CustomColumnMapping> ParseCustomColumns(EvdeFen.Sql.DbOptions option) {
            var val = TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsStringArray(option);

            IResultSink<CustomColumnMapping> ret;
            if (val == null) {
                ret = new IResultSink<CustomColumnMapping>();
            } else {
                ret = new IResultSink<CustomColumnMapping>();
                foreach (var v in val) {
                    var strtk = new EvdeFen.Sql.SqlTokenizer(v);
                    try {
                        var tb1 = strtk.NextToken().Value;
                        strtk.EnsureNextToken("=");
                        var tb2 = strtk.NextToken().Value; 
                        // Trailing tokens after the key are rejected, but the catch below rewraps
                        // this exception, so callers see the outer ConnectorException with this
                        // one as inner cause.
                        if (!strtk.EOF()) {
                            throw new ConnectorException("ParseReference", MessageFormatter2.V("CustomizedSysTableOrViewColumns value is invalid.", new object[0]));
                        }
                        // An entry with an empty name or key side is dropped silently and not
                        // reported.
                        if (!(StringHelper.IsNullOrEmpty(tb1) || StringHelper.IsNullOrEmpty(tb2))) {
                            ret.Add(new CustomColumnMapping(tb1, tb2));
                        }
                    } catch (Exception e) {
                        throw new ConnectorException(VI.BVr("", 22268), StringHelper.GetMessage(e), e);
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Returns the name of the first column flagged as key, or an empty string when the table
        /// is null, has no key, or the column lookup throws.
        /// </summary>
        public static string GetPrimaryKeyColumnName(SqlTable table, IDataConnection connection) {
            string key = "";
            try {
                if (table != null) {
                    ColumnInfo[] cols = connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
                    foreach (var col in cols) {
                        if (col.GetIsKey()) {
                            key = col.GetColumnName();
                            break;
                        }
                    }
                }
            } catch (Exception e) {
            }
            return key;
        }

        /// <summary>
        /// Keeps rows whose cell in the named column matches. LIKE is converted to a pattern first,
        /// and = compares without case. Any other operator matches nothing, so the result is empty.
        /// Rows with a null cell are dropped. For example NAME LIKE 'SUPPORT%' keeps
        /// SUPPORTED_OPERATORS and SUPPORT_TRANSACTION.
        /// </summary>
        private static IResultSink<ExecutionContext2> FilterRows(string columnName, string op, string value, IResultSink<ExecutionContext2> rows) {
            var ret = new IResultSink<ExecutionContext2>();
            foreach (ExecutionContext2 row in rows) {
                string cell = row.GetValue(columnName);
                if (cell == null) {
                    continue;
                }
                bool matches = false;
                if (StringHelper2.EqualsIgnoreCase(op, "LIKE")) {
                    matches = LikePattern.Matches(cell, StringHelper.ToLikePattern(value));
                } else if (op.Equals("=")) {
                    matches = StringHelper2.EqualsIgnoreCase(cell, value);
                }
                if (matches) {
                    ret.Add(row);
                }
            }
            return ret;
        }

        /// <summary>
        /// Only a single condition with a plain column on the left, an operator and a right-hand
        /// value narrows the rows. Any other criteria shape returns the full list, already gated by
        /// ExecuteQuery's overall evaluation.
        /// </summary>
        private IResultSink<ExecutionContext2> GetSqlInfoRows(SqlConditionNode criteria, ConnectionInfo conn) {
            var rows = BuildSqlInfoRows(conn);
            if (criteria is SqlCriteria) {
                var condition = (SqlCriteria)criteria;
                if (condition.GetLeft() is SqlGeneralColumn && condition.GetOperatorAsString() != null && condition.GetRight() != null) {
                    try {
                        return FilterRows(condition.GetResolvedLeftName(), condition.GetOperatorAsString(), condition.GetRight().Evaluate().GetValueAsString(), rows);
                    } catch (Exception e) {
                        throw new ConnectorException("", ErrorFormatter.GetExceptionMessage(e), e);
                    }
                }
            }
            return rows;
        }

        /// <summary>
        /// Same single-condition filtering as GetSqlInfoRows, applied to the option rows.
        /// </summary>
        private static IResultSink<ExecutionContext2> GetOptionRows(SqlConditionNode criteria) {
            var rows = BuildOptionRows();
            if (criteria is SqlCriteria) {
                var condition = (SqlCriteria)criteria;
                if (condition.GetLeft() is SqlGeneralColumn && condition.GetOperatorAsString() != null && condition.GetRight() != null) {
                    try {
                        return FilterRows(condition.GetResolvedLeftName(), condition.GetOperatorAsString(), condition.GetRight().Evaluate().GetValueAsString(), rows);
                    } catch (Exception e) {
                        throw new ConnectorException("", ErrorFormatter.GetExceptionMessage(e), e);
                    }
                }
            }
            return rows;
        }

        /// <summary>
        /// Produces exactly one row, each cell taken from ProviderInfo under the same name as its
        /// column.
        /// </summary>
        private IResultSink<ExecutionContext2> GetInformationRows() {
            var rows = new IResultSink<ExecutionContext2>();
            ExecutionContext2 row = MetadataRows.NewRow();
            row.SetValue("Product", ProviderInfo.GetConnectionValue("Product"));
            row.SetValue("Version", ProviderInfo.GetConnectionValue("Version"));
            row.SetValue("Datasource", ProviderInfo.GetConnectionValue("Datasource"));
            row.SetValue("NodeId", ProviderInfo.GetConnectionValue("NodeId"));
            row.SetValue("HelpURL", ProviderInfo.GetConnectionValue("HelpURL"));
            row.SetValue("License", ProviderInfo.GetConnectionValue("License"));
            row.SetValue("Location", ProviderInfo.GetConnectionValue("Location"));
            row.SetValue("Environment", ProviderInfo.GetConnectionValue("Environment"));
            row.SetValue("DataSyncVersion", ProviderInfo.GetConnectionValue("DataSyncVersion"));
            row.SetValue("DataSyncCategory", ProviderInfo.GetConnectionValue("DataSyncCategory"));
            rows.Add(row);
            return rows;
        }

        /// <summary>
        /// Builds the capability list in a fixed order, one NAME/VALUE row per entry, from
        /// connection features, connection options, global configuration and provider info. Quote
        /// characters default to [ and ].
        /// </summary>
        private IResultSink<ExecutionContext2> BuildSqlInfoRows(ConnectionInfo conn) {
            var rows = new IResultSink<ExecutionContext2>();

            string aggregates = "";
            if (this.SupportsCapability("aggs")) {
                aggregates = "AVG, COUNT, MAX, MIN, SUM, DISTINCT";
            }
            rows.Add(CreateSqlInfoRow("AGGREGATE_FUNCTIONS", aggregates));
            rows.Add(CreateSqlInfoRow("COUNT", this.SupportsCapability("count") ? "YES" : "NO"));
            rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_OPEN_CHAR", this.connection.OptionAsString(DbOptions.IdentifierOpenQuote, "[")));
            rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_CLOSE_CHAR", this.connection.OptionAsString(DbOptions.IdentifierCloseQuote, "]")));

            var operators = new TextBuilder();
            if (GetOperators() != null) {
                foreach (string op in GetOperators()) {
                    if (operators.Length() > 0) {
                        operators.Append(", ");
                    }
                    operators.Append(op);
                }
            }
            rows.Add(CreateSqlInfoRow("SUPPORTED_OPERATORS", operators.ToString()));

            // GROUP_BY is NO unless the groupby feature is present. With groupby and
            // groupbycollate but not groupbynorelation the value is "EQUALS_SELECT,
            // SQL_GB_COLLATE".
            string groupBy = "NO";
            if (this.SupportsCapability("groupby")) {
                if (this.SupportsCapability("groupbynorelation")) {
                    groupBy = "NO_RELATION";
                } else {
                    groupBy = "EQUALS_SELECT";
                }
                if (this.SupportsCapability("groupbycollate")) {
                    groupBy += ", SQL_GB_COLLATE";
                }
            }
            rows.Add(CreateSqlInfoRow("GROUP_BY", groupBy));

            // When both join features are reported, the joins list wins over joinsfull because it
            // is tested first; the same precedence applies to the subquery features below.
            string joins = "";
            if (this.SupportsCapability("joins")) {
                joins = "LEFT, RIGHT, FULL, INNER";
            } else if (this.SupportsCapability("joinsfull")) {
                joins = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
            }
            bool supportsJoins = this.SupportsCapability("joins") || this.SupportsCapability("joinsfull");
            rows.Add(CreateSqlInfoRow("OJ_CAPABILITIES", supportsJoins ? joins : "NO"));
            rows.Add(CreateSqlInfoRow("OUTER_JOINS", supportsJoins ? "YES" : "NO"));

            string subqueries = "";
            if (this.SupportsCapability("subqueries")) {
                subqueries = "COMPARISON, EXISTS, IN";
            } else if (this.SupportsCapability("subqueriesfull")) {
                subqueries = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
            }
            bool supportsSubqueries = this.SupportsCapability("subqueries") || this.SupportsCapability("subqueriesfull");
            rows.Add(CreateSqlInfoRow("SUBQUERIES", supportsSubqueries ? subqueries : "NO"));

            rows.Add(CreateSqlInfoRow("STRING_FUNCTIONS", FormatStringFunctions(this.connection.OptionAsList(DbOptions.StringFunctions))));
            rows.Add(CreateSqlInfoRow("NUMERIC_FUNCTIONS", FormatNumericFunctions(this.connection.OptionAsList(DbOptions.NumericFunctions))));
            rows.Add(CreateSqlInfoRow("TIMEDATE_FUNCTIONS", FormatTimeDateFunctions(this.connection.OptionAsList(DbOptions.TimeDateFunctions))));
            rows.Add(CreateSqlInfoRow("REPLICATION_SKIP_TABLES", this.connection.OptionAsString(DbOptions.ReplicationSkipTables, null)));
            rows.Add(CreateSqlInfoRow("REPLICATION_TIMECHECK_COLUMNS", this.connection.OptionAsString(DbOptions.ReplicationTimeCheckColumns, null)));
            rows.Add(CreateSqlInfoRow("IDENTIFIER_PATTERN", this.connection.OptionAsString(DbOptions.IdentifierPattern, null)));
            rows.Add(CreateSqlInfoRow("SUPPORT_TRANSACTION", this.connection.OptionAsBoolean(DbOptions.SupportTransaction, false) ? "YES" : "NO"));

            // A dialect is only reported when the option holds something other than a Dialect
            // object; that value is cast to string for the row.
            object dialect = this.connection.OptionAsObject(DbOptions.Dialect);
            if (dialect != null && !(dialect is Dialect)) {
                rows.Add(CreateSqlInfoRow("DIALECT", (string)dialect));
            }

            rows.Add(CreateSqlInfoRow("KEY_PROPERTIES", this.connection.OptionAsString(DbOptions.KeyProperties, null)));
            rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_SCHEMAS", this.connection.OptionAsBoolean(DbOptions.SupportsMultipleSchemas, false) ? "YES" : "NO"));
            rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_CATALOGS", this.connection.OptionAsBoolean(DbOptions.SupportsMultipleCatalogs, false) ? "YES" : "NO"));
            rows.Add(CreateSqlInfoRow("DataSyncVersion".ToUpper(), ProviderInfo.GetConnectionValue("DataSyncVersion")));
            rows.Add(CreateSqlInfoRow("DataSyncCategory".ToUpper(), ProviderInfo.GetConnectionValue("DataSyncCategory")));
            rows.Add(CreateSqlInfoRow("SUPPORTSENHANCEDSQL", SupportsEnhancedSql(conn) ? "true" : "false"));
            // Batch support is reported when any one of bulk insert, update or delete is
            // supported.
            bool supportsBatch = this.connection.SupportsFeature("bulkinsert") || this.connection.SupportsFeature("bulkupdate") || this.connection.SupportsFeature("bulkdelete");
            rows.Add(CreateSqlInfoRow("SUPPORTS_BATCH_OPERATIONS", supportsBatch ? "YES" : "NO"));
            rows.Add(CreateSqlInfoRow("SQL_CAP", GetSqlCapabilities()));
            rows.Add(CreateSqlInfoRow("PREFERRED_CACHE_OPTIONS", (string)this.connection.GetDbOption(DbOptions.PreferredCacheOptions)));
            rows.Add(CreateSqlInfoRow("ENABLE_EF_ADVANCED_QUERY", TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsBoolean(DbOptions.EnableEFAdvancedQuery, false) ? "YES" : "NO"));

            return rows;
        }

        /// <summary>
        /// Emits a row for every DbOptions value that has a configured value. Strings, booleans and
        /// ints are written with ToString, so true becomes "True". String arrays are joined with
        /// commas and no spaces. Values of any other type are omitted.
        /// </summary>
        private static IResultSink<ExecutionContext2> BuildOptionRows() {
            var rows = new IResultSink<ExecutionContext2>();
            Array options = Enum.GetValues(typeof(DbOptions));
            if (options != null) {
                for (int i = 0; i < options.Length; i++) {
                    var option = (DbOptions)options.GetValue(i);
                    object value = TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsObject(option);
                    if (value == null) {
                        continue;
                    }
                    if (value is string || value is bool || value is int) {
                        rows.Add(CreateOptionRow(Enum.GetName(typeof(DbOptions), option), value.ToString()));
                    } else if (value is string[]) {
                        var text = new TextBuilder();
                        string[] items = (string[])value;
                        for (int j = 0; j < items.Length; j++) {
                            if (j != 0) {
                                text.Append(",");
                            }
                            text.Append(items[j]);
                        }
                        rows.Add(CreateOptionRow(Enum.GetName(typeof(DbOptions), option), text.ToString()));
                    }
                }
            }
            return rows;
        }

        /// <summary>
        /// Walks the data access chain from a freshly created head via GetNext and reports true if
        /// any link is an ExpressionDataAccess. An exception while advancing ends the walk and
        /// keeps the answer found so far.
        /// </summary>
        private static bool SupportsEnhancedSql(ConnectionInfo conn) {
            bool ret = false;
            IDataAccess access = conn.CreateDataAccess();
            while (access != null) {
                if (access is ExpressionDataAccess) {
                    ret = true;
                }
                try {
                    access = access.GetNext();
                } catch (Exception e) {
                    break;
                }
            }
            return ret;
        }

        /// <summary>
        /// An empty option returns the default list unchanged. Otherwise each comma-separated item
        /// is trimmed and uppercased, so " left , right" becomes "LEFT,RIGHT".
        /// </summary>
        private static string FormatStringFunctions(string functions) {
            if (StringHelper.IsNullOrEmpty(functions)) {
                return "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
            }
            var ret = new TextBuilder();
            foreach (string function in StringHelper.Split(functions, ',')) {
                if (ret.Length() > 0) {
                    ret.Append(",");
                }
                ret.Append(function.Trim().ToUpper());
            }
            return ret.ToString();
        }

        /// <summary>
        /// Same normalisation as FormatStringFunctions, with the numeric default list used when the
        /// option is empty.
        /// </summary>
        private static string FormatNumericFunctions(string functions) {
            if (StringHelper.IsNullOrEmpty(functions)) {
                return "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
            }
            var ret = new TextBuilder();
            foreach (string function in StringHelper.Split(functions, ',')) {
                if (ret.Length() > 0) {
                    ret.Append(",");
                }
                ret.Append(function.Trim().ToUpper());
            }
            return ret.ToString();
        }

        /// <summary>
        /// Same normalisation again; an empty option falls back to the four date and time
        /// functions.
        /// </summary>
        private static string FormatTimeDateFunctions(string functions) {
            if (StringHelper.IsNullOrEmpty(functions)) {
                return "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
            }
            var ret = new TextBuilder();
            foreach (string function in StringHelper.Split(functions, ',')) {
                if (ret.Length() > 0) {
                    ret.Append(",");
                }
                ret.Append(function.Trim().ToUpper());
            }
            return ret.ToString();
        }

        private static ExecutionContext2 CreateSqlInfoRow(string name, string value) {
            ExecutionContext2 row = MetadataRows.NewRow();
            row.SetValue("NAME", name);
            row.SetValue("VALUE", value);
            return row;
        }

        private static ExecutionContext2 CreateOptionRow(string name, string value) {
            ExecutionContext2 row = MetadataRows.NewRow();
            row.SetValue("Name", name);
            row.SetValue("Value", value);
            return row;
        }

        private bool SupportsCapability(string opt) {
            bool ret = this.connection.SupportsFeature(opt);
            return ret;
        }

        private static string GetSqlCapabilities() {
            string ret = ProviderInfo.GetSupportedFeatures();
            return ret;
        }

        /// <summary>
        /// The type defaults to the item's own type when none is given. VIEW starts as false and
        /// anything else as true, and a parseable IsUpdateable extra info overrides that default.
        /// For example a TABLE with extra info "false" gives "false".
        /// </summary>
        private static string GetIsUpdateable(TableInfo Info, string ttype) {
            bool utype;
            if ((StringHelper.IsNullOrEmpty(ttype))) {
                ttype = Info.GetTableType();
            }

            if ((StringHelper.EqualsIgnoreCase("VIEW", ttype))) {
                utype = false;
            } else {
                utype = true;
            }

            var Utype = (StringHelper.ParseBoolean(Info.GetExtraInfo("IsUpdateable"), utype)) ? "true" : "false";

            return Utype;
        }

        private static string[] GetOperators() {
            var ops = ProviderInfo.GetSupportedOperators();
            return ops;
        }

        /// <summary>
        /// Table mappings go first in their configured order. A view mapping is added only when no
        /// mapping already in the list has the same output name, so on a name clash the table
        /// mapping wins.
        /// </summary>
        private static IResultSink<CustomColumnMapping> GetTablesViewsCustomColumns() {
            EnsureCustomTables();
            EnsureCustomViews();

            var ret = new IResultSink<CustomColumnMapping>();
            foreach (var mapping in customTables) {
                ret.Add(mapping);
            }
            foreach (var mapping in customViews) {
                var sames = false;
                foreach (var existing in ret) {
                    if (mapping.IsSameName(existing)) {
                        sames = true;
                    }
                }
                if (!sames) {
                    ret.Add(mapping);
                }
            }

            return ret;
        }

        /// <summary>
        /// Collects every value the criteria give for one column, such as each item of an IN list.
        /// Returns null when the column is not constrained. Parameter references are resolved by
        /// name, and a missing parameter raises a 400 error.
        /// </summary>
        private string[] GetCriteriaValues(SqlQueryStatement select, string columnName, QueryParameterCollection parameters) {

            var expressions = ColumnResolver.GetColumnValues(select.GetCriteria(), columnName);

            if (expressions == null || expressions.Length == 0) {
                return null;
            }

            var values = new string[expressions.Length];
            for (int j = 0; j < expressions.Length; j++) {
                if (ParameterExpressions.IsParameter(expressions[j])) {
                    QueryParameter queryParameter = ColumnResolver.FindParameter(parameters, ((SqlValueExpression)expressions[j]).GetParameterName());
                    if (queryParameter == null) {
                        throw MetadataErrors.Create(400, MessageFormatter2.V("Parameter {0} was not found in the parameter collection.", new object[] { ((SqlValueExpression)expressions[j]).GetParameterName() }));
                    }
                    values[j] = queryParameter.GetValueAsString();
                    continue;
                }

                var tmp = expressions[j].Evaluate();
                if (tmp.GetValueType() == SqlValueType.NULL) {
                    values[j] = null;
                }
                values[j] = tmp.GetValueAsString();

            }
            return values;
        }

        /// <summary>
        /// Single-value lookup with IsRemoteQuery false; used for flags and exact names.
        /// </summary>
        private string GetCriteriaValue(SqlQueryStatement select, string columnName, QueryParameterCollection parameters) {
            string value = ResolveCriteriaValue(select, columnName, parameters, false);

            return value;
        }

        /// <summary>
        /// Lets criteria refer to a column by its select-list alias. With SELECT TableName AS tn
        /// ... WHERE tn = 'x', a lookup for TableName first tries TableName and then tries tn.
        /// Without a matching select item both names stay as given and only one attempt is made.
        /// </summary>
        private string ResolveCriteriaValue(SqlQueryStatement select, string columnName, QueryParameterCollection parameters, bool IsRemoteQuery) {
            string realColumn = columnName;
            string resolvedColumn = columnName;
            foreach (var col in select.GetColumns()) {
                if (StringHelper2.EqualsIgnoreCase(columnName, col.GetAlias()) || StringHelper2.EqualsIgnoreCase(columnName, col.GetColumnName())) {
                    realColumn = col.GetColumnName();
                    resolvedColumn = col.GetAlias();
                    break;
                }
            }

            var value = EvaluateCriteriaValue(select, realColumn, parameters, IsRemoteQuery);
            if (value == null && !StringHelper2.EqualsIgnoreCase(realColumn, resolvedColumn)) {
                return EvaluateCriteriaValue(select, resolvedColumn, parameters, IsRemoteQuery);
            }
            return value;
        }

        /// <summary>
        /// Returns the literal or bound parameter value for one column in the criteria as text. SQL
        /// NULL and an unconstrained column both give null, and an unknown parameter name raises a
        /// 400 error.
        /// </summary>
        private string EvaluateCriteriaValue(SqlQueryStatement select, string columnName, QueryParameterCollection parameters, bool IsRemoteQuery) {
            var expr = ColumnResolver.GetColumnValue(select.GetCriteria(), columnName, IsRemoteQuery);
            if (expr == null) {
                return null;
            }

            if (ParameterExpressions.IsParameter(expr)) {
                QueryParameter queryParameter = ColumnResolver.FindParameter(parameters, ((SqlValueExpression)expr).GetParameterName());
                if (queryParameter == null) {
                    throw MetadataErrors.Create(400, MessageFormatter2.V("Parameter {0} was not found in the parameter collection.", new object[] { ((SqlValueExpression)expr).GetParameterName() }));
                }
                return queryParameter.GetValueAsString();
            }

            SqlValue tmp = expr.Evaluate();

            if (tmp.GetValueType() == SqlValueType.NULL) {
                return null;
            }
            return tmp.GetValueAsString();
        }
    }
#pragma warning restore 0219
#pragma warning restore 0168

}
