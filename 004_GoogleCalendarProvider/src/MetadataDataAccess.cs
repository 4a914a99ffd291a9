/*
 * Serves the provider's system tables, such as sys_tables, sys_tablecolumns, sys_connection_props
 * and sys_sqlinfo, as read-only SELECT targets. GetColumns picks a fixed column layout for each
 * table name; each layout is built once into a static list under syncRoot and extended by column
 * mappings parsed from configuration. ExecuteQuery calls GetColumns first, and that call also
 * fills the static mapping lists and the tables-and-views ordinal map that the listing methods
 * read afterwards. ExecuteQuery then pulls filter values such as CatalogName, SchemaName and
 * TableName out of the WHERE clause and stores name patterns in instance fields. It then
 * dispatches on the table name to a List method, which asks the connection for metadata and turns
 * each item into a row keyed by column name, and the rows are wrapped in a ResultSetWriter with
 * the parsed statement.
 */
using System;
using System.Data;

namespace GoogleCalendarProvider
{
    /// <summary>
    /// The layouts, mapping lists and ordinal map are static and shared by every instance. The
    /// pattern fields, connection and dataTypeExtension are per instance, and the pattern fields
    /// are rewritten by each ExecuteQuery call.
    /// </summary>
    internal class MetadataDataAccess : EvdeFen.Sql.ProxyIDataAccess, EvdeFen.Sql.IQueryEvaluation
    {
        /// <summary>
        /// One column layout per system table, each built lazily by its Get...Columns method while
        /// syncRoot is held and reused on every later call. Null means not built yet. No code in
        /// this class resets these lists, so configuration read while building them, such as the
        /// mapping options, stays fixed once read.
        /// </summary>
        private static SimpleList<EvdeFen.Sql.ColumnInfo> catalogsColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> schemasColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> tablesViewsColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> tablesColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> viewsColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> tableColumnsColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> viewColumnsColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> proceduresColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> procedureParametersColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> keyColumnsColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> foreignKeysColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> connectionPropsColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> sqlInfoColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> queryStatsColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> syncStatusColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> identityColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> indexesColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> optionsColumns;
        private static SimpleList<EvdeFen.Sql.ColumnInfo> informationColumns;
        /// <summary>
        /// Maps each sys_tablesviews column name, lowercased, to its position.
        /// GetTablesViewsColumns builds it and ListTablesAndViews reads it to turn its positional
        /// value lists into rows, so it must exist before any sys_tablesviews rows are made.
        /// </summary>
        private static ObjectDictionary tablesViewsOrdinals;
        /// <summary>
        /// Each mapping list pairs an output column name with an extra-info key, as parsed by
        /// ParseColumnMappings. A list stays null until its Ensure method runs; after that it holds
        /// a list that may be empty, so each option is parsed at most once.
        /// </summary>
        private static SimpleList<ExtraColumnMapping> tableColumnMappings;
        private static SimpleList<ExtraColumnMapping> viewColumnMappings;
        private static SimpleList<ExtraColumnMapping> tableMappings;
        private static SimpleList<ExtraColumnMapping> viewMappings;
        /// <summary>
        /// Table mappings followed by view mappings, in that order. The mapping columns of
        /// sys_tablesviews are declared in this order, and ListTablesAndViews appends values in the
        /// same order.
        /// </summary>
        private static SimpleList<ExtraColumnMapping> tableViewMappings;
        /// <summary>
        /// Filled when the sys_catalogs layout is first built, and handed by ExecuteQuery to
        /// ListCatalogs.
        /// </summary>
        private static SimpleList<ExtraColumnMapping> catalogMappings;
        /// <summary>
        /// The one lock for every lazy layout build. Each Get...Columns enters it through Monitor
        /// and leaves it in a finally block, so a failing build still releases the lock.
        /// </summary>
        private static object syncRoot = new object();
        /// <summary>
        /// Name patterns read from the current query's WHERE clause by ExecuteQuery and read back
        /// by the List methods, so ExecuteQuery must assign them before it dispatches. The three
        /// column patterns are reassigned on every call; procedurePattern is assigned only in the
        /// two procedure branches.
        /// </summary>
        private string schemaPattern;
        private string tablePattern;
        private string columnPattern;
        private string procedurePattern;
        /// <summary>
        /// Assigned only when the given connection is a NativeConnection2; any other type leaves it
        /// as it was. Most methods here read it.
        /// </summary>
        private NativeConnection2 connection;
        /// <summary>
        /// Obtained once from connection.Ji() in the constructor. ListColumnRows asks it for a type
        /// name first and uses DataTypeNames when it is null or returns an empty name.
        /// </summary>
        private EvdeFen.Sql.IDataTypeExtension dataTypeExtension;

        /// <summary>
        /// Passes the connection and a null second argument to the base. A typed reference and the
        /// data-type extension are kept only for a NativeConnection2; for any other type both
        /// fields stay null.
        /// </summary>
        public MetadataDataAccess(EvdeFen.Sql.IDataConnection dataConnection) : base(dataConnection, null)
        {
            if (dataConnection is NativeConnection2)
            {
                connection = (NativeConnection2) dataConnection;
                dataTypeExtension = connection.Ji();
            }
        }

        /// <summary>
        /// Replaces only the connection reference. dataTypeExtension keeps the value the
        /// constructor got, and an argument that is not a NativeConnection2 changes nothing.
        /// </summary>
        public void SetConnection(EvdeFen.Sql.IDataConnection dataConnection)
        {
            if (dataConnection is NativeConnection2)
            {
                connection = (NativeConnection2) dataConnection;
            }
        }

        /// <summary>
        /// Returns a new MetadataEvaluationResult for the query without inspecting the query here.
        /// </summary>
        public EvdeFen.Sql.IQueryEvaluationResult CanExecute(EvdeFen.Sql.SQLQuery query)
        {
            return new MetadataEvaluationResult(query);
        }

        public EvdeFen.Sql.IDataConnection GetConnection()
        {
            return connection;
        }

        public override EvdeFen.Sql.DbOption GetDbOption()
        {
            return connection.WW();
        }

        /// <summary>
        /// Table names are compared with ConnectionStringUtil.EqualsIgnoreCase rather than ==.
        /// sys_connection_props and sys_connection_properties are two names for one layout. Any
        /// other name throws "does not exist".
        /// </summary>
        public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
            ColumnInfoCollection columns;
            // Each branch calls a getter that builds its static layout on first use and returns a
            // new ColumnInfoCollection over it. For sys_catalogs, sys_tables, sys_views,
            // sys_tablesviews, sys_tablecolumns and sys_viewcolumns, that first call also loads
            // the configured mapping lists that ExecuteQuery later passes to the List methods.
            if (ConnectionStringUtil.EqualsIgnoreCase("sys_catalogs", table))
            {
                columns = GetCatalogsColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_schemas", table))
            {
                columns = GetSchemasColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_tables", table))
            {
                columns = GetTablesColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_views", table))
            {
                columns = GetViewsColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_tablesviews", table))
            {
                columns = GetTablesViewsColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_tablecolumns", table))
            {
                columns = GetTableColumnsColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_viewcolumns", table))
            {
                columns = GetViewColumnsColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_procedures", table))
            {
                columns = GetProceduresColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_procedureparameters", table))
            {
                columns = GetProcedureParametersColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_keycolumns", table))
            {
                columns = GetKeyColumnsColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_foreignkeys", table))
            {
                columns = GetForeignKeysColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_connection_props", table) || ConnectionStringUtil.EqualsIgnoreCase("sys_connection_properties", table))
            {
                columns = GetConnectionPropsColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_sqlinfo", table))
            {
                columns = GetSqlInfoColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_querystats", table))
            {
                columns = GetQueryStatsColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_syncstatus", table))
            {
                columns = GetSyncStatusColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_identity", table))
            {
                columns = GetIdentityColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_indexes", table))
            {
                columns = GetIndexesColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_options", table))
            {
                columns = GetOptionsColumns();
            }
            else if (ConnectionStringUtil.EqualsIgnoreCase("sys_information", table))
            {
                columns = GetInformationColumns();
            }
            else
            {
                // Any name that matches none of the branches ends up here, and the message embeds
                // the name as given, so a request for sys_foo reports [sys_foo].
                throw new KeywordException("", MessageFormatter.Format("The table [{0}] does not exist.", new object[] { table }));
            }

            return columns.ToArray();
        }

        /// <summary>
        /// Runs a SELECT on one system table in three phases: resolve column references against the
        /// table's layout, read filter values out of the WHERE clause, then build rows with the
        /// List method for that table. Parameter markers in the WHERE clause are resolved by name
        /// against parameters, and mode decides whether rows are produced at all.
        /// </summary>
        public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int mode)
        {
            EvdeFen.Sql.SqlParser parser = query.GetQuery();
            // GetSelect() is null for anything other than a SELECT, which is rejected with code
            // 400 before any metadata is read.
            if (parser.GetSelect() == null)
            {
                throw MetadataErrors.Create(400, MessageFormatter.Format("Only SELECT queries can be executed on metadata tables.", new object[0]));
            }

            EvdeFen.Sql.SqlQueryStatement select = parser.GetSelect();
            EvdeFen.Sql.SqlTable table = select.GetTable();
            // Maps the statement's table name, lowercased, to its layout. The same map goes to the
            // resolver and to the visitor below.
            KeyedRows<string, ColumnInfoCollection> tableColumns = new KeyedRows<string, ColumnInfoCollection>();
            // This phase runs only when the FROM table has a name. GetColumns throws for an
            // unknown system table name, so an unsupported table fails here before anything is
            // listed. The call also builds the mapping lists and the ordinal map that the List
            // methods read later in this method.
            if (table != null && !ConnectionStringUtil.IsNullOrEmpty(table.GetName()))
            {
                EvdeFen.Sql.ColumnInfo[] columns = GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
                if (!ConnectionStringUtil.IsNullOrEmpty(select.GetTableName()))
                {
                    // Stored under the lowercased name, so sys_Tables and SYS_TABLES both use the
                    // key sys_tables.
                    tableColumns.Put(select.GetTableName().ToLower(), new ColumnInfoCollection(columns));
                }

                // The resolver's U runs over the parser with the column map before the visitor
                // walks the statement through Accept, so the visitor gets the map after U has seen
                // it.
                MetadataColumnResolver resolver = new MetadataColumnResolver(connection);
                resolver.U(parser, tableColumns);
                ColumnReferenceVisitor visitor = new ColumnReferenceVisitor(connection, resolver, table.GetCatalog(), table.GetSchema(), table.GetName(), tableColumns);
                select.Accept(visitor);
            }

            // In schema-only mode the column resolution above has already run, and an empty row
            // list is returned without asking the connection for any metadata.
            if (ExecutionModes.IsSchemaOnly(mode))
            {
                return new ResultSetWriter(new SimpleList<HttpHeaderSet>(), select, connection, null);
            }

            string columnName = null;
            string tableName = null;
            string schemaName = null;
            // A query is in pseudo-column mode when it filters IsPseudoColumn to a value ParseBool reads
            // as true. In that mode the column listings return only pseudo columns.
            bool pseudoColumns = ConnectionStringUtil.ParseBool(GetCriteriaValue(select, "IsPseudoColumn", parameters), false);
            // CatalogName is read here as an exact value and never as a pattern.
            string catalogName = GetCriteriaValue(select, "CatalogName", parameters);
            // These three lookups pass true for matchPattern to QueryHelper.FindMatchingValue. The
            // raw text is kept in the instance fields so the List methods can filter by it after
            // the connection call.
            schemaPattern = FindCriteriaValue(select, "SchemaName", parameters, true);
            tablePattern = FindCriteriaValue(select, "TableName", parameters, true);
            columnPattern = FindCriteriaValue(select, "ColumnName", parameters, true);
            TextBuffer buffer = new TextBuffer();
            // With no pattern found, the exact value is read instead. With a pattern, the result
            // of ConnectionStringUtil.MI decides: true passes null to the connection as the name
            // and leaves the stored pattern to the List method; false takes the buffer's text as
            // the exact name.
            if (schemaPattern == null)
            {
                schemaName = GetCriteriaValue(select, "SchemaName", parameters);
            }
            else
            {
                schemaName = ConnectionStringUtil.MI(schemaPattern, buffer) ? null : buffer.ToString();
            }

            if (tablePattern == null)
            {
                tableName = GetCriteriaValue(select, "TableName", parameters);
            }
            else
            {
                tableName = ConnectionStringUtil.MI(tablePattern, buffer) ? null : buffer.ToString();
            }

            if (columnPattern == null)
            {
                columnName = GetCriteriaValue(select, "ColumnName", parameters);
            }
            else
            {
                columnName = ConnectionStringUtil.MI(columnPattern, buffer) ? null : buffer.ToString();
            }

            // The whole WHERE condition is evaluated once. By the check below, listing is skipped
            // only when a condition exists and its value is null or false, which leaves rows null
            // and the result empty. A query with no WHERE clause always lists.
            object criteriaValue = select.GetCriteria() == null ? null : select.GetCriteria().Evaluate();
            SimpleList<HttpHeaderSet> rows = null;
            if (!(select.GetCriteria() != null && (criteriaValue == null || criteriaValue.Equals(false))))
            {
                // Dispatch compares the statement's table name, the same name used as the key of
                // tableColumns above.
                if (ConnectionStringUtil.EqualsIgnoreCase("sys_catalogs", select.GetTableName()))
                {
                    // catalogMappings was filled by the GetColumns call above. If that step was
                    // skipped the list is still null and no extra columns are added.
                    rows = ListCatalogs(catalogMappings);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_schemas", select.GetTableName()))
                {
                    rows = ListSchemas(catalogName);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_tables", select.GetTableName()))
                {
                    // TableType may give several values, so it is read with GetCriteriaValues; the
                    // result is null when the WHERE clause names none.
                    string[] tableTypes = GetCriteriaValues(select, "TableType", parameters);
                    rows = ListTables(catalogName, schemaName, tableName, tableTypes, tableMappings);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_views", select.GetTableName()))
                {
                    rows = ListViews(catalogName, schemaName, tableName, viewMappings);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_tablesviews", select.GetTableName()))
                {
                    rows = ListTablesAndViews(catalogName, schemaName, tableName);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_tablecolumns", select.GetTableName()))
                {
                    // An IsKey value that ParseBool reads as true (default false) selects key mode
                    // 3, which keeps only key columns; anything else selects mode 1.
                    string isKeyValue = GetCriteriaValue(select, "IsKey", parameters);
                    bool isKey = ConnectionStringUtil.ParseBool(isKeyValue, false);
                    rows = ListColumnRows(catalogName, schemaName, tableName, columnName, isKey ? 3 : 1, pseudoColumns, tableColumnMappings);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_viewcolumns", select.GetTableName()))
                {
                    string isKeyValue = GetCriteriaValue(select, "IsKey", parameters);
                    bool isKey = ConnectionStringUtil.ParseBool(isKeyValue, false);
                    rows = ListColumnRows(catalogName, schemaName, tableName, columnName, isKey ? 3 : 1, pseudoColumns, viewColumnMappings);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_indexes", select.GetTableName()))
                {
                    rows = ListIndexes(catalogName, schemaName, tableName);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_procedures", select.GetTableName()))
                {
                    // The procedure branches reread catalog and schema as exact values and replace
                    // the names derived above. schemaPattern from above still filters in
                    // ListProcedures.
                    catalogName = GetCriteriaValue(select, "CatalogName", parameters);
                    schemaName = GetCriteriaValue(select, "SchemaName", parameters);
                    string procedureName = GetCriteriaValue(select, "ProcedureName", parameters);
                    string procedureType = GetCriteriaValue(select, "ProcedureType", parameters);
                    // The exact ProcedureName value also serves as the stored pattern, and MI then
                    // decides whether it also becomes the exact name passed to the connection, as
                    // with the other patterns.
                    procedurePattern = procedureName;
                    procedureName = ConnectionStringUtil.MI(procedurePattern, buffer) ? null : buffer.ToString();
                    rows = ListProcedures(catalogName, schemaName, procedureName, procedureType);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_procedureparameters", select.GetTableName()))
                {
                    catalogName = GetCriteriaValue(select, "CatalogName", parameters);
                    schemaName = GetCriteriaValue(select, "SchemaName", parameters);
                    string procedureName = GetCriteriaValue(select, "ProcedureName", parameters);
                    // Parameter names come from the ColumnName criterion read as an exact value,
                    // apart from columnPattern, which ListProcedureParameters applies as well.
                    string parameterName = GetCriteriaValue(select, "ColumnName", parameters);
                    procedurePattern = procedureName;
                    procedureName = ConnectionStringUtil.MI(procedurePattern, buffer) ? null : buffer.ToString();
                    rows = ListProcedureParameters(catalogName, schemaName, procedureName, parameterName);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_keycolumns", select.GetTableName()))
                {
                    // Key mode choice: an IsForeignKey value read as true gives 4, foreign keys
                    // only; otherwise an IsKey value read as true gives 3, primary keys only;
                    // neither gives 2, both. For example, WHERE IsKey = 'true' with no
                    // IsForeignKey criterion gives 3.
                    string isForeignKeyValue = GetCriteriaValue(select, "IsForeignKey", parameters);
                    bool isForeignKey = ConnectionStringUtil.ParseBool(isForeignKeyValue, false);
                    int keyMode = 2;
                    if (isForeignKey)
                    {
                        keyMode = 4;
                    }
                    else
                    {
                        string isKeyValue = GetCriteriaValue(select, "IsKey", parameters);
                        bool isKey = ConnectionStringUtil.ParseBool(isKeyValue, false);
                        if (isKey)
                        {
                            keyMode = 3;
                        }
                    }

                    rows = ListKeyColumns(catalogName, schemaName, tableName, columnName, keyMode, pseudoColumns, null);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_foreignkeys", select.GetTableName()))
                {
                    // Import listing (5) is the default. Only a ForeignKeyType equal to
                    // FOREIGNKEY_TYPE_EXPORT, ignoring case, switches to 6; any other value, a
                    // misspelled one included, still lists imports.
                    int keyMode = 5;
                    String foreignKeyType = GetCriteriaValue(select, "ForeignKeyType", parameters);
                    if (ConnectionStringUtil.EqualsIgnoreCase("FOREIGNKEY_TYPE_EXPORT", foreignKeyType))
                    {
                        keyMode = 6;
                    }

                    rows = ListForeignKeys(catalogName, schemaName, tableName, columnName, keyMode, pseudoColumns, null);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_connection_props", select.GetTableName()) || ConnectionStringUtil.EqualsIgnoreCase("sys_connection_properties", select.GetTableName()))
                {
                    // Starts from the full property table built by ProviderSettings and fills
                    // Value only for properties the connection reports by name.
                    PropertyDescriptorTable properties = ProviderSettings.BuildPropertyTable();
                    SimpleList<string> propertyNames = connection.ListConnectionPropertyNames();
                    for (int i = 0; i < properties.g(); ++i)
                    {
                        HttpHeaderSet property = properties.f(i);
                        String name = ConnectionStringUtil.mJ(property.getValue("PropertyName"));
                        // These three names are skipped before the Value copy, so their Value cell
                        // is never filled from the connection, even when the connection has them
                        // set.
                        if (StringHelper2.EqualsIgnoreCase(name, "RTK") || StringHelper2.EqualsIgnoreCase(name, "OAuthClientId") || StringHelper2.EqualsIgnoreCase(name, "OAuthClientSecret"))
                        {
                            continue;
                        }

                        // Only names the connection lists get a Value; every other property keeps
                        // what the property table already holds.
                        if (propertyNames.Contains(name))
                        {
                            properties.f(i).setValue("Value", connection.GetConnectionProperty(name));
                        }
                    }

                    // A second pass adds a session row for each connection property whose
                    // lowercased name starts with _persist_; for example, _Persist_Token is listed
                    // as _persist_token. Names that contain rtk, oauthclientid or
                    // oauthclientsecret anywhere are left out.
                    for (int i = 0; i < propertyNames.K(); ++i)
                    {
                        string name = propertyNames.yO(i).ToLower();
                        if (name.StartsWith("_persist_"))
                        {
                            if (name.Contains("rtk") || name.Contains("oauthclientid") || name.Contains("oauthclientsecret"))
                            {
                                continue;
                            }

                            // The values are positional: the name, a fixed description, type
                            // String, two empty strings, category Session, required false, the
                            // connection's value looked up by the lowercased name, two True flags,
                            // and the name again.
                            SimpleList<String> values = new SimpleList<string>();
                            values.Add(name);
                            values.Add("This is a session property, used to save information about this connection.");
                            values.Add("String");
                            values.Add("");
                            values.Add("");
                            values.Add("Session");
                            values.Add("false");
                            values.Add(connection.GetConnectionProperty(name));
                            values.Add("True");
                            values.Add("True");
                            values.Add(name);
                            properties.x(values.ToArray(), PropertyDescriptorTable.v);
                        }
                    }

                    properties.Q();
                    rows = properties.f();
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_sqlinfo", select.GetTableName()))
                {
                    // Only the WHERE condition is passed. ListSqlInfo applies it as a single
                    // comparison to the rows it generates.
                    rows = ListSqlInfo(select.GetCriteria(), connection);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_querystats", select.GetTableName()))
                {
                    // Both ids come from exact criteria, may be null, and are passed to
                    // ProgressTracker.g as given.
                    string queryId = GetCriteriaValue(select, "Id", parameters);
                    string connectionId = GetCriteriaValue(select, "ConnectionId", parameters);
                    rows = ListQueryStats(connectionId, queryId);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_syncstatus", select.GetTableName()))
                {
                    // The Query criterion carries statement text that ListSyncStatus parses; an
                    // empty value means nothing is parsed.
                    string replicateQuery = GetCriteriaValue(select, "Query", parameters);
                    rows = ListSyncStatus(replicateQuery);
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_identity", select.GetTableName()))
                {
                    rows = ListIdentityRows();
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_options", select.GetTableName()))
                {
                    rows = ListOptions(select.GetCriteria());
                }
                else if (ConnectionStringUtil.EqualsIgnoreCase("sys_information", select.GetTableName()))
                {
                    rows = ListInformation();
                }
            }

            // A table that matched no branch, or a condition that evaluated to null or false, ends
            // here with an empty row list rather than null.
            return new ResultSetWriter(rows == null ? new SimpleList<HttpHeaderSet>() : rows, select, connection, null);
        }

        /// <summary>
        /// Builds one row per catalog returned by connection.Y(), with CatalogName plus one cell
        /// per mapping taken from the catalog's extra info under the mapping's ExtraInfoKey. A
        /// failing call is rethrown as KeywordException carrying the text from
        /// ConnectionStringUtil.On and the original as the inner exception. A null array gives no
        /// rows.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListCatalogs(SimpleList<ExtraColumnMapping> mappings)
        {
            EvdeFen.Sql.CatalogInfo[] catalogs = null;
            try
            {
                catalogs = connection.Y();
            }
            catch (Exception ex)
            {
                throw new KeywordException("GetSchemas", ConnectionStringUtil.On(ex), ex);
            }

            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            if (catalogs != null)
            {
                foreach (EvdeFen.Sql.CatalogInfo catalog in catalogs)
                {
                    HttpHeaderSet row = RowFactory.CreateRow();
                    row.setValue("CatalogName", catalog.GetCatalogName());
                    // For a configured entry Owner = OwnerKey, each row gets an Owner cell holding
                    // the catalog's extra info stored under OwnerKey.
                    if (mappings != null)
                    {
                        using (ItemEnumerator<ExtraColumnMapping> enumerator = mappings.L())
                        {
                            while (enumerator.MoveNext())
                            {
                                ExtraColumnMapping mapping = enumerator.Current;
                                row.setValue(mapping.ColumnName, catalog.GetExtraInfo(mapping.ExtraInfoKey));
                            }
                        }
                    }

                    rows.Add(row);
                }
            }

            return rows;
        }

        /// <summary>
        /// One row per schema holding its catalog and schema names. Failures are wrapped the same
        /// way as in ListCatalogs, and a null array gives no rows.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListSchemas(string catalogName)
        {
            EvdeFen.Sql.SchemaInfo[] schemas = null;
            try
            {
                schemas = connection.N(catalogName);
            }
            catch (Exception ex)
            {
                throw new KeywordException("GetCatalogs", ConnectionStringUtil.On(ex), ex);
            }

            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            if (schemas != null)
            {
                foreach (EvdeFen.Sql.SchemaInfo schema in schemas)
                {
                    HttpHeaderSet row = RowFactory.CreateRow();
                    row.setValue("CatalogName", schema.GetCatalogName());
                    row.setValue("SchemaName", schema.GetSchemaName());
                    rows.Add(row);
                }
            }

            return rows;
        }

        /// <summary>
        /// Asks the connection for tables by exact names and type list, narrows the collection with
        /// the stored patterns, and copies each table into a row: five fixed cells followed by the
        /// mapping cells.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListTables(string catalogName, string schemaName, string tableName, string[] tableTypes, SimpleList<ExtraColumnMapping> mappings)
        {
            TableListOptions options = new TableListOptions();
            // ExpandCatalogSchemas is read from the connection and Sort from configuration, each
            // with true passed alongside the option. IncludeHidden is false.
            options.ExpandCatalogSchemas = connection.Rj(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
            options.IncludeHidden = false;
            options.Sort = ProviderConfig.OptionsBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true);
            TableCollection tables;
            try
            {
                // A non-null CustomizedTableTypes configuration selects connection.i instead of
                // connection.T; both get the same arguments.
                if (ProviderConfig.OptionsBuilder.GetConfigAsObject(EvdeFen.Sql.DbOptions.CustomizedTableTypes, null) != null)
                {
                    tables = connection.i(catalogName, schemaName, tableName, tableTypes, options);
                }
                else
                {
                    tables = connection.T(catalogName, schemaName, tableName, tableTypes, options);
                }
            }
            catch (Exception ex)
            {
                // A failure from either call becomes a KeywordException with an empty first
                // argument, keeping the original as the inner exception.
                throw new KeywordException("", ConnectionStringUtil.On(ex), ex);
            }

            // Pattern filtering runs only when MI(schemaPattern, null) is true for a non-null
            // stored pattern. The same two-part check guards every pattern in the List methods
            // below.
            if (ConnectionStringUtil.MI(schemaPattern, null) && schemaPattern != null)
            {
                tables.p(5, schemaPattern, "SchemaName");
            }

            if (ConnectionStringUtil.MI(tablePattern, null) && tablePattern != null)
            {
                tables.p(5, tablePattern, "TableName");
            }

            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            for (int i = 0; i < tables.g(); ++i)
            {
                HttpHeaderSet row = RowFactory.CreateRow();
                EvdeFen.Sql.TableInfo info = tables.GetAt(i);
                row.setValue("CatalogName", info.GetCatalogName());
                row.setValue("SchemaName", info.GetSchemaName());
                row.setValue("TableName", info.GetTableName());
                row.setValue("TableType", info.GetTableType());
                row.setValue("Description", info.GetRemark());
                if (mappings != null)
                {
                    using (ItemEnumerator<ExtraColumnMapping> enumerator = mappings.L())
                    {
                        while (enumerator.MoveNext())
                        {
                            ExtraColumnMapping mapping = enumerator.Current;
                            row.setValue(mapping.ColumnName, info.GetExtraInfo(mapping.ExtraInfoKey));
                        }
                    }
                }

                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// Turns the object returned by connection.AA() into sys_identity rows: each result gives a
        /// row with the key value, the batch text, an operation name taken from the statement type,
        /// and a Message when it failed. With no such object the list is empty.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListIdentityRows()
        {
            CacheTableWriter lastResult = connection.AA();
            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            if (lastResult != null)
            {
                // The key column is the first key column of the statement's table, found by
                // FindPrimaryKeyColumn. It is empty when the table is null, has no key, or the
                // lookup throws.
                string keyColumn = FindPrimaryKeyColumn(lastResult.T(), connection);
                SimpleList<HttpHeaderSet> results = lastResult.a();
                string batch = lastResult.D();
                EvdeFen.Sql.SqlParser statement = lastResult.c();
                // INSERT, UPDATE, DELETE and UPSERT map to INSERTED, UPDATED, DELETED and
                // UPSERTED; a null statement or any other statement type stays UNKNOWN.
                string operation = "UNKNOWN";
                if (statement != null)
                {
                    if (statement.GetStatementType() == EvdeFen.Sql.StatementType.INSERT)
                    {
                        operation = "INSERTED";
                    }
                    else if (statement.GetStatementType() == EvdeFen.Sql.StatementType.UPDATE)
                    {
                        operation = "UPDATED";
                    }
                    else if (statement.GetStatementType() == EvdeFen.Sql.StatementType.DELETE)
                    {
                        operation = "DELETED";
                    }
                    else if (statement.GetStatementType() == EvdeFen.Sql.StatementType.UPSERT)
                    {
                        operation = "UPSERTED";
                    }
                }

                // There are two sources: the in-memory results list when it exists, otherwise the
                // LastResultInfo table read through the connection's query runner.
                if (results != null)
                {
                    using (ItemEnumerator<HttpHeaderSet> enumerator = results.L())
                    {
                        while (enumerator.MoveNext())
                        {
                            HttpHeaderSet result = enumerator.Current;
                            HttpHeaderSet row = RowFactory.CreateRow();
                            // Without a key column the cell named Id is read. With key column
                            // EventId, the result's EventId cell becomes this row's Id.
                            row.setValue("Id", result.getValue(ConnectionStringUtil.IsNullOrEmpty(keyColumn) ? "Id" : keyColumn));
                            row.setValue("Batch", batch);
                            row.setValue("Operation", operation);
                            // Failure text: when Success is not read as true and ErrorMessage is
                            // not empty, a status code gives code:message, so 404 and Not Found
                            // give 404:Not Found. An empty status code gives just FAILED, and an
                            // empty message gives no Message at all.
                            if (!ConnectionStringUtil.ParseBool(result.getValue("Success"), false))
                            {
                                string message = result.getValue("ErrorMessage");
                                string statusCode = result.getValue("ErrorStatusCode");
                                if (!ConnectionStringUtil.IsNullOrEmpty(message))
                                {
                                    String text = ConnectionStringUtil.IsNullOrEmpty(statusCode) ? "FAILED" : statusCode + ":" + message;
                                    row.setValue("Message", text);
                                }
                            }

                            rows.Add(row);
                        }
                    }
                }
                else
                {
                    MetadataQueryRunner executor = connection.S();
                    EvdeFen.Sql.IResultSet resultSet;
                    ColumnInfoCollection metadata;
                    try
                    {
                        // If the table cannot be read or its metadata cannot be wrapped, the empty
                        // list is returned instead of an error.
                        resultSet = executor.ReadTable("LastResultInfo");
                        metadata = new ColumnInfoCollection(resultSet.GetMetadata());
                    }
                    catch (Exception)
                    {
                        return rows;
                    }

                    try
                    {
                        int successIndex = metadata.FindColumnIndex("Success", null);
                        int statusCodeIndex = metadata.FindColumnIndex("ErrorStatusCode", null);
                        int messageIndex = metadata.FindColumnIndex("ErrorMessage", null);
                        // keyIndex stays -1 when there is no key column, and then no Id cell is
                        // written.
                        int keyIndex = ConnectionStringUtil.IsNullOrEmpty(keyColumn) ? -1 : metadata.FindColumnIndex(keyColumn, null);
                        while (resultSet.Next())
                        {
                            HttpHeaderSet row = RowFactory.CreateRow();
                            if (keyIndex > -1)
                            {
                                row.setValue("Id", (string) resultSet.GetValue(keyIndex, 16));
                            }

                            row.setValue("Batch", batch);
                            row.setValue("Operation", operation);
                            // The same failure-text rule as the in-memory path, reading the cells
                            // by column index.
                            if (!(bool) resultSet.GetValue(successIndex, 3))
                            {
                                string message = (string) resultSet.GetValue(messageIndex, 16);
                                string statusCode = (string) resultSet.GetValue(statusCodeIndex, 16);
                                if (!ConnectionStringUtil.IsNullOrEmpty(message))
                                {
                                    String text = ConnectionStringUtil.IsNullOrEmpty(statusCode) ? "FAILED" : statusCode + ":" + message;
                                    row.setValue("Message", text);
                                }
                            }

                            rows.Add(row);
                        }
                    }
                    finally
                    {
                        // Close runs even when reading fails, and any error from Close is
                        // swallowed, so it never replaces an exception thrown while reading.
                        try
                        {
                            resultSet.Close();
                        }
                        catch (Exception)
                        {
                            // ignored
                        }
                    }
                }
            }

            return rows;
        }

        /// <summary>
        /// One row per entry returned by connection.r, narrowed by the stored patterns. Unlike
        /// ListTables, errors from the connection are not wrapped and reach the caller as thrown.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListIndexes(string catalogName, string schemaName, string tableName)
        {
            IndexInfoCollection indexes = null;
            indexes = connection.r(catalogName, schemaName, tableName);
            if (ConnectionStringUtil.MI(schemaPattern, null) && schemaPattern != null)
            {
                indexes.p(5, schemaPattern, "SchemaName");
            }

            if (ConnectionStringUtil.MI(tablePattern, null) && tablePattern != null)
            {
                indexes.p(5, tablePattern, "TableName");
            }

            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            for (int i = 0; i < indexes.g(); ++i)
            {
                EvdeFen.Sql.IndexInfo index = indexes.GetAt(i);
                HttpHeaderSet row = RowFactory.CreateRow();
                row.setValue("CatalogName", index.GetCatalogName());
                row.setValue("SchemaName", index.GetSchemaName());
                row.setValue("TableName", index.GetTableName());
                row.setValue("IndexName", index.GetIndexName());
                row.setValue("ColumnName", index.GetColumnName());
                // Flags and numbers become text by string concatenation, so a true flag is written
                // as True with a capital T, and Type and Ordinal_Position become their decimal
                // text.
                row.setValue("IsUnique", index.GetIsUnique() + "");
                row.setValue("IsPrimary", index.GetIsprimary() + "");
                row.setValue("Type", index.GetType() + "");
                row.setValue("SortOrder", index.GetSortOrder());
                row.setValue("Ordinal_Position", index.GetOrdinal() + "");
                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// Like ListTables but fetched through connection.B with no type list. Each row also gets
        /// IsUpdateable computed with type VIEW, so a view reads false unless its extra info says
        /// otherwise.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListViews(string catalogName, string schemaName, string tableName, SimpleList<ExtraColumnMapping> mappings)
        {
            TableCollection views = connection.B(catalogName, schemaName, tableName);
            if (ConnectionStringUtil.MI(schemaPattern, null) && schemaPattern != null)
            {
                views.p(5, schemaPattern, "SchemaName");
            }

            if (ConnectionStringUtil.MI(tablePattern, null) && tablePattern != null)
            {
                views.p(5, tablePattern, "TableName");
            }

            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            for (int i = 0; i < views.g(); ++i)
            {
                HttpHeaderSet row = RowFactory.CreateRow();
                EvdeFen.Sql.TableInfo info = views.GetAt(i);
                row.setValue("CatalogName", info.GetCatalogName());
                row.setValue("SchemaName", info.GetSchemaName());
                row.setValue("TableName", info.GetTableName());
                row.setValue("TableType", info.GetTableType());
                row.setValue("Description", info.GetRemark());
                row.setValue("IsUpdateable", GetIsUpdateable(info, "VIEW"));
                if (mappings != null)
                {
                    using (ItemEnumerator<ExtraColumnMapping> enumerator = mappings.L())
                    {
                        while (enumerator.MoveNext())
                        {
                            ExtraColumnMapping mapping = enumerator.Current;
                            row.setValue(mapping.ColumnName, info.GetExtraInfo(mapping.ExtraInfoKey));
                        }
                    }
                }

                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// Builds positional rows for sys_tablesviews: values are appended in the column order
        /// fixed by GetTablesViewsColumns, then wrapped so cells can be read by name through
        /// tablesViewsOrdinals. The ordinal map and both mapping lists must already exist; the
        /// GetColumns call in ExecuteQuery builds them.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListTablesAndViews(string catalogName, string schemaName, string tableName)
        {
            TableCollection tables = connection.r(catalogName, schemaName, tableName, false);
            if (ConnectionStringUtil.MI(schemaPattern, null) && schemaPattern != null)
            {
                tables.p(5, schemaPattern, "SchemaName");
            }

            if (ConnectionStringUtil.MI(tablePattern, null) && tablePattern != null)
            {
                tables.p(5, tablePattern, "TableName");
            }

            // Sorted only when the SortTables option read through connection.Rj is true, after the
            // pattern filters have run.
            if (connection.Rj(EvdeFen.Sql.DbOptions.SortTables, true))
            {
                tables.Sort();
            }

            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            for (int i = 0; i < tables.g(); ++i)
            {
                // The values must follow the declared column order: the six fixed values, then one
                // per table mapping, then one per view mapping.
                CallbackList values = new CallbackList(tablesViewsOrdinals.U());
                EvdeFen.Sql.TableInfo info = tables.GetAt(i);
                values.Add(info.GetCatalogName());
                values.Add(info.GetSchemaName());
                values.Add(info.GetTableName());
                values.Add(info.GetTableType());
                values.Add(info.GetRemark());
                // Here IsUpdateable uses the row's own type, so a TABLE defaults to true and a
                // VIEW to false.
                values.Add(GetIsUpdateable(info, null));
                // Only a row whose type is exactly TABLE, as compared by EqualsIgnoreCase, counts as a table.
                // Every other type takes the view mapping values.
                bool isTable = ConnectionStringUtil.EqualsIgnoreCase("TABLE", info.GetTableType());
                // Every row gets a slot for each mapping of both kinds, so the value count always
                // matches the merged columns. With one table mapping Owner and one view mapping
                // Source, a TABLE row ends with its Owner value then null, and a VIEW row ends
                // with null then its Source value.
                if (tableMappings != null)
                {
                    using (ItemEnumerator<ExtraColumnMapping> enumerator = tableMappings.L())
                    {
                        while (enumerator.MoveNext())
                        {
                            ExtraColumnMapping mapping = enumerator.Current;
                            if (isTable)
                            {
                                values.Add(info.GetExtraInfo(mapping.ExtraInfoKey));
                            }
                            else
                            {
                                values.Add(null);
                            }
                        }
                    }
                }

                if (viewMappings != null)
                {
                    using (ItemEnumerator<ExtraColumnMapping> enumerator = viewMappings.L())
                    {
                        while (enumerator.MoveNext())
                        {
                            ExtraColumnMapping mapping = enumerator.Current;
                            if (isTable)
                            {
                                values.Add(null);
                            }
                            else
                            {
                                values.Add(info.GetExtraInfo(mapping.ExtraInfoKey));
                            }
                        }
                    }
                }

                HttpHeaderSet row = new ExecutionGate(new HttpResponseWriter("", new MetadataRowSource(false, tablesViewsOrdinals, values, null)), true);
                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// Produces sys_tablecolumns or sys_viewcolumns rows. Key mode 1 fetches columns through
        /// connection.c with options built here; mode 2 or more fetches through connection.p. The
        /// result is narrowed by patterns, pseudo-column rules, key mode and exact column name, and
        /// each remaining column is copied into a row.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListColumnRows(string catalogName, string schemaName, string tableName, string columnName, int keyMode, bool pseudoColumns, SimpleList<ExtraColumnMapping> mappings)
        {
            // Starts empty so that a failed fetch below still leaves an empty collection to loop
            // over instead of null.
            ColumnInfoCollection columns = new ColumnInfoCollection();
            if (keyMode >= 2)
            {
                try
                {
                    columns = connection.p(catalogName, schemaName, tableName);
                }
                catch (Exception ex)
                {
                    // A fetch error is passed to connection.RC with 1 and not rethrown; the method
                    // then carries on with the empty collection and returns no rows.
                    connection.RC(ExceptionMessages.MessageOf(ex), 1);
                }
            }
            else
            {
                ColumnListOptions options = new ColumnListOptions();
                // Pseudo columns are requested so they reach the filter below, which decides for
                // each query whether to keep them.
                options.PseudoColumns = true;
                options.IncludeHidden = false;
                options.ResolveTypes = true;
                // ApiCallColumn is set only when the ShowAPICallColumn connection setting, read
                // with false passed alongside, is true.
                if (connection.Rk("ShowAPICallColumn", false))
                {
                    options.ApiCallColumn = true;
                }

                try
                {
                    EvdeFen.Sql.ColumnInfo[] list = connection.c(catalogName, schemaName, tableName, options);
                    columns = new ColumnInfoCollection(list);
                }
                catch (Exception ex)
                {
                    connection.RC(ExceptionMessages.MessageOf(ex), 1);
                }
            }

            if (ConnectionStringUtil.MI(schemaPattern, null) && schemaPattern != null)
            {
                columns.p(5, schemaPattern, "SchemaName");
            }

            if (ConnectionStringUtil.MI(tablePattern, null) && tablePattern != null)
            {
                columns.p(5, tablePattern, "TableName");
            }

            if (ConnectionStringUtil.MI(columnPattern, null) && columnPattern != null)
            {
                columns.p(5, columnPattern, "ColumnName");
            }

            // The PseudoColumns connection property is given with the table name to
            // ColumnFilter.p. For each pseudo column, the resulting ColumnKey list is checked
            // through ColumnFilter.a below.
            string pseudoColumnsSetting = connection.GetConnectionProperty("PseudoColumns");
            SimpleList<ColumnKey> allowedPseudoColumns = ColumnFilter.p(pseudoColumnsSetting, tableName);
            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            for (int i = 0; i < columns.g(); ++i)
            {
                HttpHeaderSet row = RowFactory.CreateRow();
                EvdeFen.Sql.ColumnInfo column = columns.GetColumnAt(i);
                bool isPseudoColumn = ConnectionStringUtil.ParseBool(column.GetExtraInfo("IsPseudoColumn"), false);
                // In pseudo-column mode only pseudo columns remain. Otherwise a pseudo column
                // remains only when ColumnFilter.a accepts its name against that list, and
                // ordinary columns always remain.
                if (pseudoColumns)
                {
                    if (!isPseudoColumn)
                    {
                        continue;
                    }
                }
                else
                {
                    if (isPseudoColumn && !ColumnFilter.a(allowedPseudoColumns, column.GetColumnName()))
                    {
                        continue;
                    }
                }

                // Key mode 3 keeps only the columns the collection marks as keys at index i.
                if (keyMode == 3 && !columns.IsKeyAt(i))
                {
                    continue;
                }

                // An exact ColumnName criterion, when present, is compared ignoring case with the
                // string that columns.Add(i) returns.
                if (columnName != null && !ConnectionStringUtil.EqualsIgnoreCase(columnName, columns.Add(i)))
                {
                    continue;
                }

                row.setValue("CatalogName", column.GetCatalogName());
                row.setValue("SchemaName", column.GetSchemaName());
                row.setValue("TableName", column.GetTableName());
                row.setValue("ColumnName", column.GetColumnName());
                int dataType = column.GetDataType();
                row.setValue("DataType", dataType + "");
                string dataTypeName = null;
                // The type name comes from the connection's extension first, then from
                // DataTypeNames by the numeric type when the extension is absent or gives an empty
                // name.
                if (dataTypeExtension != null)
                {
                    dataTypeName = dataTypeExtension.GetDataTypeName(column);
                }

                if (ConnectionStringUtil.IsNullOrEmpty(dataTypeName))
                {
                    dataTypeName = DataTypeNames.GetName(dataType);
                }

                row.setValue("DataTypeName", dataTypeName);
                // Size, scale and precision are written only when they are zero or more; a value
                // of -1 leaves the cell unset.
                if (column.GetColumnSize() > -1)
                {
                    row.setValue("Length", column.GetColumnSize() + "");
                }

                if (column.GetScale() > -1)
                {
                    row.setValue("NumericScale", column.GetScale() + "");
                }

                row.setValue("IsNullable", column.GetIsNullable() + "");
                row.setValue("Description", column.GetDescription());
                row.setValue("Ordinal", column.GetOrdinal() + "");
                row.setValue("IsAutoIncrement", column.GetIsAutoIncrement() + "");
                row.setValue("IsGeneratedColumn", column.GetIsDbGenerated() + "");
                row.setValue("IsOwnedByDb", column.GetIsOwnedByDB() + "");
                row.setValue("IsReadOnly", column.GetIsReadonly() + "");
                row.setValue("IsKey", column.GetIsKey() + "");
                // PrimaryKeyName is copied only for key columns, from their extra info.
                if (column.GetIsKey())
                {
                    row.setValue("PrimaryKeyName", column.GetExtraInfo("PrimaryKeyName"));
                }

                bool isArray = ConnectionStringUtil.ParseBool(column.GetExtraInfo("IsArray"), false);
                row.setValue("IsArray", isArray ? "true" : "false");
                row.setValue("IsPseudoColumn", isPseudoColumn ? "true" : "false");
                if (column.GetPrecision() > -1)
                {
                    row.setValue("NumericPrecision", column.GetPrecision() + "");
                }

                // Each mapping cell takes the column's extra info under the mapping's
                // ExtraInfoKey, using the view or table mappings the caller passed.
                if (mappings != null)
                {
                    using (ItemEnumerator<ExtraColumnMapping> enumerator = mappings.L())
                    {
                        while (enumerator.MoveNext())
                        {
                            ExtraColumnMapping mapping = enumerator.Current;
                            row.setValue(mapping.ColumnName, column.GetExtraInfo(mapping.ExtraInfoKey));
                        }
                    }
                }

                row.setValue("IsHidden", column.GetIsHidden() + "");
                // In key mode 3 the key flags are forced to IsKey true and IsForeignKey false,
                // whatever the column reported.
                if (keyMode == 3)
                {
                    row.setValue("IsKey", "true");
                    row.setValue("IsForeignKey", "false");
                }

                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// Maps ExecuteQuery's key mode to listings: 4 gives imported foreign keys only, 3 gives
        /// primary keys only, and any other value, such as 2, gives primary keys followed by
        /// imported foreign keys. Foreign keys are always requested with mode 5 here, so
        /// sys_keycolumns never shows exported keys.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListKeyColumns(string catalogName, string schemaName, string tableName, string columnName, int keyMode, bool pseudoColumns, SimpleList<ExtraColumnMapping> mappings)
        {
            SimpleList<HttpHeaderSet> rows;
            if (keyMode == 4)
            {
                rows = ListForeignKeys(catalogName, schemaName, tableName, columnName, 5, pseudoColumns, mappings);
            }
            else if (keyMode == 3)
            {
                rows = ListPrimaryKeys(catalogName, schemaName, tableName);
            }
            else
            {
                SimpleList<HttpHeaderSet> keys = ListPrimaryKeys(catalogName, schemaName, tableName);
                keys.AddRange(ListForeignKeys(catalogName, schemaName, tableName, columnName, 5, pseudoColumns, mappings));
                rows = keys;
            }

            return rows;
        }

        /// <summary>
        /// Keeps every column that connection.p returns for the table and that is flagged as a key.
        /// Connection errors reach the caller here, unlike the ones caught in ListColumnRows.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListPrimaryKeys(string catalogName, string schemaName, string tableName)
        {
            ColumnInfoCollection columns = connection.p(catalogName, schemaName, tableName);
            ColumnInfoCollection keys = new ColumnInfoCollection();
            EvdeFen.Sql.ColumnInfo[] list = columns.ToArray();
            for (int i = 0; i < list.Length; ++i)
            {
                EvdeFen.Sql.ColumnInfo column = list[i];
                if (column.GetIsKey())
                {
                    keys.Add(column);
                }
            }

            return ToPrimaryKeyRows(keys.ToArray());
        }

        /// <summary>
        /// Mode 6 calls connection.x with 2 and labels the rows FOREIGNKEY_TYPE_EXPORT; any other
        /// mode calls it with 1 and labels them FOREIGNKEY_TYPE_IMPORT. A failure is passed to
        /// connection.RC, and the zero-length array then gives no rows.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListForeignKeys(string catalogName, string schemaName, string tableName, string columnName, int keyMode, bool pseudoColumns, SimpleList<ExtraColumnMapping> mappings)
        {
            EvdeFen.Sql.ForeignKeyInfo[] foreignKeys = new EvdeFen.Sql.ForeignKeyInfo[0];
            if (keyMode == 6)
            {
                try
                {
                    foreignKeys = connection.x(catalogName, schemaName, tableName, 2);
                }
                catch (Exception ex)
                {
                    connection.RC(ExceptionMessages.MessageOf(ex), 1);
                }

                return ToForeignKeyRows(foreignKeys, "FOREIGNKEY_TYPE_EXPORT");
            }
            else
            {
                try
                {
                    foreignKeys = connection.x(catalogName, schemaName, tableName, 1);
                }
                catch (Exception ex)
                {
                    connection.RC(ExceptionMessages.MessageOf(ex), 1);
                }

                return ToForeignKeyRows(foreignKeys, "FOREIGNKEY_TYPE_IMPORT");
            }
        }

        /// <summary>
        /// Fetches procedures by exact names, then narrows them by the schema pattern, the
        /// procedure pattern and, when given, the procedure type, each through p with 5 and the
        /// column name.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListProcedures(string catalogName, string schemaName, string procedureName, string procedureType)
        {
            ProcedureInfoCollection procedures = connection.L(catalogName, schemaName, procedureName, false);
            if (ConnectionStringUtil.MI(schemaPattern, null) && schemaPattern != null)
            {
                procedures.p(5, schemaPattern, "SchemaName");
            }

            if (ConnectionStringUtil.MI(procedurePattern, null) && procedurePattern != null)
            {
                procedures.p(5, procedurePattern, "ProcedureName");
            }

            // A non-empty ProcedureType goes through the same p call as the patterns but without
            // the MI check.
            if (!ConnectionStringUtil.IsNullOrEmpty(procedureType))
            {
                procedures.p(5, procedureType, "ProcedureType");
            }

            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            for (int i = 0; i < procedures.g(); ++i)
            {
                HttpHeaderSet row = RowFactory.CreateRow();
                EvdeFen.Sql.SpInfo info = procedures.GetAt(i);
                row.setValue("CatalogName", info.GetCatalogName());
                row.setValue("SchemaName", info.GetSchemaName());
                row.setValue("ProcedureName", info.GetProcedureName());
                row.setValue("Description", info.GetDescription());
                row.setValue("ProcedureType", info.GetProcedureType());
                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// The same flow for parameters fetched through connection.w, with columnPattern and the
        /// exact parameter name both applied to ColumnName. Unlike ListColumnRows, the numeric
        /// cells are written even when they are negative.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListProcedureParameters(string catalogName, string schemaName, string procedureName, string parameterName)
        {
            ParameterInfoCollection procedureParameters = connection.w(catalogName, schemaName, procedureName);
            if (ConnectionStringUtil.MI(schemaPattern, null) && schemaPattern != null)
            {
                procedureParameters.p(5, schemaPattern, "SchemaName");
            }

            if (ConnectionStringUtil.MI(procedurePattern, null) && procedurePattern != null)
            {
                procedureParameters.p(5, procedurePattern, "ProcedureName");
            }

            if (ConnectionStringUtil.MI(columnPattern, null) && columnPattern != null)
            {
                procedureParameters.p(5, columnPattern, "ColumnName");
            }

            if (!ConnectionStringUtil.IsNullOrEmpty(parameterName))
            {
                procedureParameters.p(5, parameterName, "ColumnName");
            }

            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            for (int i = 0; i < procedureParameters.g(); ++i)
            {
                HttpHeaderSet row = RowFactory.CreateRow();
                EvdeFen.Sql.SpParameterInfo info = procedureParameters.GetAt(i);
                row.setValue("CatalogName", info.GetCatalogName());
                row.setValue("SchemaName", info.GetSchemaName());
                row.setValue("ProcedureName", info.GetProcedureName());
                row.setValue("ColumnName", info.GetParameterName());
                row.setValue("Direction", info.GetParamType() + "");
                row.setValue("DataType", info.GetDataType() + "");
                row.setValue("DataTypeName", info.GetDataTypeName());
                row.setValue("NumericPrecision", info.GetPrecision() + "");
                row.setValue("Length", info.GetColumnSize() + "");
                row.setValue("NumbericScale", info.GetScale() + "");
                row.setValue("IsNullable", info.GetIsNullable() + "");
                row.setValue("IsRequired", info.GetIsRequired() + "");
                bool isArray = ConnectionStringUtil.ParseBool(info.GetExtraInfo("IsArray"), false);
                row.setValue("IsArray", isArray ? "true" : "false");
                row.setValue("Description", info.GetDescription());
                row.setValue("Ordinal", info.GetOrdinal() + "");
                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// One row per entry that ProgressTracker.g returns for the connection and query ids.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListQueryStats(string connectionId, string queryId)
        {
            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            QueryStatEntry[] stats = ProgressTracker.g(connectionId, queryId);
            foreach (QueryStatEntry stat in stats)
            {
                rows.Add(ToQueryStatRow(stat));
            }

            return rows;
        }

        /// <summary>
        /// Reads sync status entries through a SyncStatusReader built from the connection, narrowed
        /// by a parsed statement when one is given, and makes one row per entry while status.D()
        /// returns true.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListSyncStatus(string replicateQuery)
        {
            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            EvdeFen.Sql.SqlReplicateStatement replicate = null;
            if (!ConnectionStringUtil.IsNullOrEmpty(replicateQuery))
            {
                // Errors from SqlParser.Parse are not caught here and reach the caller.
                replicate = EvdeFen.Sql.SqlParser.Parse(replicateQuery).GetReplicate();
            }

            SyncStatusReader status = SyncStatusReader.x(connection, connection.FW());
            status.x(replicate);
            while (status.D())
            {
                HttpHeaderSet row = RowFactory.CreateRow();
                row.setValue("ReplicateId", status.T());
                row.setValue("Query", status.g());
                row.setValue("Source", status.U());
                row.setValue("Destination", status.Q());
                row.setValue("Other", status.L());
                // LastModTime, LastRunTime, Info and Status are written only when present.
                if (status.o() != null)
                {
                    row.setValue("LastModTime", status.o().sd("yyyy-MM-dd'T'HH:mm:ssZ"));
                }

                if (status.B() != null)
                {
                    row.setValue("LastRunTime", status.B().sd("yyyy-MM-dd'T'HH:mm:ssZ"));
                }

                // AffectedRows is always written, as text.
                row.setValue("AffectedRows", status.e() + "");
                if (status.c() != null)
                {
                    row.setValue("Info", status.c());
                }

                if (status.I() != null)
                {
                    row.setValue("Status", status.I());
                }

                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// Copies one entry. IsRunning becomes lowercase true or false, and StartTime stays null
        /// when absent; otherwise it is formatted with a pattern string that differs from the one
        /// sys_syncstatus uses.
        /// </summary>
        private static HttpHeaderSet ToQueryStatRow(QueryStatEntry stat)
        {
            HttpHeaderSet row = RowFactory.CreateRow();
            row.setValue("Id", stat.Id);
            row.setValue("ConnectionId", stat.ConnectionId);
            row.setValue("Sql", stat.Sql);
            row.setValue("IsRunning", stat.IsRunning ? "true" : "false");
            row.setValue("StartTime", stat.StartTime == null ? null : stat.StartTime.sd("yyyy-MM-dd HH:mm:ss"));
            row.setValue("AffectedRows", stat.AffectedRows + "");
            return row;
        }

        /// <summary>
        /// Builds the sys_catalogs layout once under syncRoot: CatalogName at ordinal 0, then one
        /// string column per catalog mapping at the following ordinals, so two mappings take 1 and
        /// 2. Later calls skip the build and only wrap the cached list.
        /// </summary>
        private ColumnInfoCollection GetCatalogsColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (catalogsColumns == null)
                {
                    catalogsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    catalogsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_catalogs", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    // Loading the mappings here is what makes catalogMappings available to
                    // ListCatalogs.
                    EnsureCatalogMappings();
                    if (catalogMappings != null)
                    {
                        using (ItemEnumerator<ExtraColumnMapping> enumerator = catalogMappings.L())
                        {
                            while (enumerator.MoveNext())
                            {
                                ExtraColumnMapping mapping = enumerator.Current;
                                catalogsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_catalogs", mapping.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(catalogsColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Two fixed columns, CatalogName and SchemaName, built once under syncRoot.
        /// </summary>
        private ColumnInfoCollection GetSchemasColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (schemasColumns == null)
                {
                    schemasColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    schemasColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_schemas", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    schemasColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_schemas", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(schemasColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Builds six fixed columns, then one per merged mapping, then the lowercase
        /// name-to-position map. These positions must match the order in which ListTablesAndViews
        /// appends values.
        /// </summary>
        private ColumnInfoCollection GetTablesViewsColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (tablesViewsColumns == null)
                {
                    tablesViewsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    tablesViewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tablesviews", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesViewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tablesviews", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesViewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tablesviews", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesViewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tablesviews", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesViewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tablesviews", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesViewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tablesviews", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    // Merging runs both Ensure methods, so this path also fills tableMappings and
                    // viewMappings.
                    tableViewMappings = MergeTableAndViewMappings();
                    if (tableViewMappings != null)
                    {
                        using (ItemEnumerator<ExtraColumnMapping> enumerator = tableViewMappings.L())
                        {
                            while (enumerator.MoveNext())
                            {
                                ExtraColumnMapping mapping = enumerator.Current;
                                tablesViewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tablesviews", mapping.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                            }
                        }
                    }

                    // ordinal now equals the column count, so every column gets an entry. With one
                    // table mapping and one view mapping, catalogname maps to 0 through
                    // isupdateable at 5, and the two mapping names map to 6 and 7.
                    tablesViewsOrdinals = new ObjectDictionary();
                    for (int i = 0; i < ordinal; ++i)
                    {
                        tablesViewsOrdinals.H(tablesViewsColumns.yO(i).GetColumnName().ToLower(), i);
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(tablesViewsColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Five fixed columns, then the table mappings. Description is the only fixed column here
        /// built with "true" in place of null at that argument. sys_tables has no IsUpdateable
        /// column, unlike sys_views.
        /// </summary>
        private ColumnInfoCollection GetTablesColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (tablesColumns == null)
                {
                    tablesColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    tablesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tables", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tables", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tables", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tables", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tables", "Description", "512", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
                    EnsureTableMappings();
                    if (tableMappings != null)
                    {
                        using (ItemEnumerator<ExtraColumnMapping> enumerator = tableMappings.L())
                        {
                            while (enumerator.MoveNext())
                            {
                                ExtraColumnMapping mapping = enumerator.Current;
                                tablesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_tables", mapping.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(tablesColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Six fixed columns including IsUpdateable, then one column per view mapping.
        /// </summary>
        private ColumnInfoCollection GetViewsColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (viewsColumns == null)
                {
                    viewsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    viewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_views", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_views", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_views", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_views", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_views", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_views", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    EnsureViewMappings();
                    if (viewMappings != null)
                    {
                        using (ItemEnumerator<ExtraColumnMapping> enumerator = viewMappings.L())
                        {
                            while (enumerator.MoveNext())
                            {
                                ExtraColumnMapping mapping = enumerator.Current;
                                viewsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_views", mapping.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(viewsColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Ten fixed columns, matching the ten cells ListInformation writes.
        /// </summary>
        private ColumnInfoCollection GetInformationColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (informationColumns == null)
                {
                    informationColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "Product", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "Version", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "Datasource", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "NodeId", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "HelpURL", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "License", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "Location", "4096", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "Environment", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "DataSyncVersion", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_information", "DataSyncCategory", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(informationColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Table-column mappings are loaded before AddColumnDefinitions so that the shared layout
        /// ends with them; ListColumnRows later fills those cells.
        /// </summary>
        private ColumnInfoCollection GetTableColumnsColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (tableColumnsColumns == null)
                {
                    tableColumnsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    EnsureTableColumnMappings();
                    AddColumnDefinitions(tableColumnsColumns, "EvdeFen", "GoogleCalendar", "sys_tablecolumns", tableColumnMappings);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(tableColumnsColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// The view counterpart: view-column mappings are loaded first so that AddColumnDefinitions
        /// can append them.
        /// </summary>
        private ColumnInfoCollection GetViewColumnsColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (viewColumnsColumns == null)
                {
                    viewColumnsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    EnsureViewColumnMappings();
                    AddColumnDefinitions(viewColumnsColumns, "EvdeFen", "GoogleCalendar", "sys_viewcolumns", viewColumnMappings);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(viewColumnsColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Appends the layout shared by both column tables: eighteen plain columns from CatalogName
        /// to IsArray, then IsPseudoColumn, then the mappings. Ordinals start at 0 and follow the
        /// append order.
        /// </summary>
        private static void AddColumnDefinitions(SimpleList<EvdeFen.Sql.ColumnInfo> columns, string catalog, string schema, string table, SimpleList<ExtraColumnMapping> mappings)
        {
            int ordinal = 0;
            columns.Add(ColumnFilter.B(catalog, schema, table, "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "NumericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "Description", "1024", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "IsAutoIncrement", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "IsGeneratedColumn", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "IsReadOnly", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "IsHidden", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFilter.B(catalog, schema, table, "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            // IsPseudoColumn is the only definition built through ColumnFilter.n, and it carries
            // extra info IsPseudoColumn set to true, the same key that ListColumnRows reads on
            // each source column.
            ObjectDictionary extraInfo = new ObjectDictionary();
            extraInfo.H("IsPseudoColumn", "true");
            columns.Add(ColumnFilter.n(catalog, schema, table, "IsPseudoColumn", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false, false, null, extraInfo));
            if (mappings != null)
            {
                using (ItemEnumerator<ExtraColumnMapping> enumerator = mappings.L())
                {
                    while (enumerator.MoveNext())
                    {
                        ExtraColumnMapping mapping = enumerator.Current;
                        columns.Add(ColumnFilter.B(catalog, schema, table, mapping.ColumnName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    }
                }
            }
        }

        /// <summary>
        /// Four string columns for the cells ListIdentityRows writes: Id, Batch, Operation and
        /// Message.
        /// </summary>
        private ColumnInfoCollection GetIdentityColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (identityColumns == null)
                {
                    identityColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    identityColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_identity", "Id", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    identityColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_identity", "Batch", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    identityColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_identity", "Operation", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    identityColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_identity", "Message", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(identityColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Ten columns for ListIndexes. Type and Ordinal_Position are declared short, while the
        /// rows hold their text.
        /// </summary>
        private ColumnInfoCollection GetIndexesColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (indexesColumns == null)
                {
                    indexesColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "IndexName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "ColumnName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "IsUnique", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "IsPrimary", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "Type", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "SortOrder", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexesColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_indexes", "Ordinal_Position", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(indexesColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Five columns for the cells ListProcedures writes.
        /// </summary>
        private ColumnInfoCollection GetProceduresColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (proceduresColumns == null)
                {
                    proceduresColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    proceduresColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedures", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    proceduresColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedures", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    proceduresColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedures", "ProcedureName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    proceduresColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedures", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    proceduresColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedures", "ProcedureType", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(proceduresColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Fifteen columns. Cells are set by name in ListProcedureParameters, so each key written
        /// there must match one of these names exactly.
        /// </summary>
        private ColumnInfoCollection GetProcedureParametersColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (procedureParametersColumns == null)
                {
                    procedureParametersColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "ProcedureName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "Direction", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "NumbericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "IsRequired", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParametersColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_procedureparameters", "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(procedureParametersColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Twelve columns for both kinds of key row. Primary-key rows leave ForeignKeyName and the
        /// Referenced cells unset.
        /// </summary>
        private ColumnInfoCollection GetKeyColumnsColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (keyColumnsColumns == null)
                {
                    keyColumnsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(keyColumnsColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// The same twelve names, in the same order as GetKeyColumnsColumns, cached in a separate
        /// list.
        /// </summary>
        private ColumnInfoCollection GetForeignKeysColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (foreignKeysColumns == null)
                {
                    foreignKeysColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeysColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(foreignKeysColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Ten columns, used for both sys_connection_props and sys_connection_properties, which
        /// GetColumns routes here.
        /// </summary>
        private ColumnInfoCollection GetConnectionPropsColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (connectionPropsColumns == null)
                {
                    connectionPropsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "ShortDescription", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "Type", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "Values", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "Default", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "Category", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "Required", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "Value", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "IsSessionProperty", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_connection_props", "IsSensitive", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(connectionPropsColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// NAME and VALUE in capitals, matching the keys CreateSqlInfoRow writes.
        /// </summary>
        private ColumnInfoCollection GetSqlInfoColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (sqlInfoColumns == null)
                {
                    sqlInfoColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    sqlInfoColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_sqlinfo", "NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    sqlInfoColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_sqlinfo", "VALUE", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(sqlInfoColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Six columns matching the cells ToQueryStatRow writes.
        /// </summary>
        private ColumnInfoCollection GetQueryStatsColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (queryStatsColumns == null)
                {
                    queryStatsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    queryStatsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_querystats", "Id", "255", ordinal++, "string", true, true, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_querystats", "ConnectionId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_querystats", "Sql", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_querystats", "StartTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_querystats", "IsRunning", "3", ordinal++, "boolean", false, false, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_querystats", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(queryStatsColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Ten columns. ListSyncStatus sets cells by name, so the order here need not match the
        /// order in which rows are written.
        /// </summary>
        private ColumnInfoCollection GetSyncStatusColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (syncStatusColumns == null)
                {
                    syncStatusColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "ReplicateId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "Source", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "Destination", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "Query", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "LastModTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "LastRunTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "Status", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "Info", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_syncstatus", "Other", "4000", ordinal++, "string", true, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(syncStatusColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Name and Value, matching the keys CreateOptionRow writes.
        /// </summary>
        private ColumnInfoCollection GetOptionsColumns()
        {
            System.Threading.Monitor.Enter(syncRoot);
            try
            {
                if (optionsColumns == null)
                {
                    optionsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                    int ordinal = 0;
                    optionsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_options", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    optionsColumns.Add(ColumnFilter.B("EvdeFen", "GoogleCalendar", "sys_options", "Value", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncRoot);
            }

            return new ColumnInfoCollection(optionsColumns.p(typeof(EvdeFen.Sql.ColumnInfo)));
        }

        /// <summary>
        /// Returns the name of the first column flagged as a key, asking the given connection for
        /// the table's columns. A null table, a table with no key column, or any exception gives an
        /// empty string, so callers test for empty rather than null. Columns Id (key) and Summary
        /// give Id.
        /// </summary>
        public static string FindPrimaryKeyColumn(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.IDataConnection dataConnection)
        {
            string keyColumn = "";
            try
            {
                if (table == null)
                {
                    return keyColumn;
                }

                EvdeFen.Sql.ColumnInfo[] columns = dataConnection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
                foreach (EvdeFen.Sql.ColumnInfo column in columns)
                {
                    if (column.GetIsKey())
                    {
                        keyColumn = column.GetColumnName();
                        break;
                    }
                }
            }
            catch (Exception)
            {
                // ignored
            }

            return keyColumn;
        }

        /// <summary>
        /// Reads the option as a string array with entries of the form name = key; Owner = OwnerKey
        /// yields ColumnName Owner and ExtraInfoKey OwnerKey. A missing option gives an empty list,
        /// which is what stops the Ensure methods from parsing twice. Extra tokens after the key
        /// throw, entries with an empty name or key are skipped, and any exception inside the loop
        /// is rethrown as KeywordException.
        /// </summary>
        private static SimpleList<ExtraColumnMapping> ParseColumnMappings(EvdeFen.Sql.DbOptions option)
        {
            string[] entries = ProviderConfig.OptionsBuilder.GetConfigAsStringArray(option);
            SimpleList<ExtraColumnMapping> mappings = new SimpleList<ExtraColumnMapping>();
            if (entries == null)
            {
                return mappings;
            }

            foreach (string entry in entries)
            {
                EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(entry);
                try
                {
                    string columnName = tokenizer.NextToken().Value;
                    tokenizer.EnsureNextToken("=");
                    string extraInfoKey = tokenizer.NextToken().Value;
                    if (!tokenizer.EOF())
                    {
                        throw new KeywordException("ParseReference", MessageFormatter.Format("CustomizedSysTableOrViewColumns value is invalid.", new Object[0]));
                    }

                    if (!(ConnectionStringUtil.IsNullOrEmpty(columnName) || ConnectionStringUtil.IsNullOrEmpty(extraInfoKey)))
                    {
                        mappings.Add(new ExtraColumnMapping(columnName, extraInfoKey));
                    }
                }
                catch (Exception ex)
                {
                    throw new KeywordException("", ConnectionStringUtil.On(ex), ex);
                }
            }

            return mappings;
        }

        /// <summary>
        /// One row per foreign key, with IsKey false and IsForeignKey true. A null referenced
        /// catalog or schema falls back to the connection's own catalog or schema name, and the
        /// type label passed in is copied to ForeignKeyType on every row.
        /// </summary>
        private SimpleList<HttpHeaderSet> ToForeignKeyRows(EvdeFen.Sql.ForeignKeyInfo[] foreignKeys, string foreignKeyType)
        {
            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            foreach (EvdeFen.Sql.ForeignKeyInfo foreignKey in foreignKeys)
            {
                HttpHeaderSet row = RowFactory.CreateRow();
                row.setValue("CatalogName", foreignKey.GetFkCatalogName());
                row.setValue("SchemaName", foreignKey.GetFkSchemaName());
                row.setValue("TableName", foreignKey.GetFkTableName());
                row.setValue("ColumnName", foreignKey.GetFkColumnName());
                row.setValue("IsKey", "false");
                row.setValue("IsForeignKey", "true");
                row.setValue("PrimaryKeyName", foreignKey.GetPkName());
                row.setValue("ForeignKeyName", foreignKey.GetFkName());
                string referencedCatalog = foreignKey.GetPkCatalogName();
                row.setValue("ReferencedCatalogName", referencedCatalog != null ? referencedCatalog : connection.GetCatalogName());
                string referencedSchema = foreignKey.GetPkSchemaName();
                row.setValue("ReferencedSchemaName", referencedSchema != null ? referencedSchema : connection.GetSchemaName());
                row.setValue("ReferencedTableName", foreignKey.GetPkTableName());
                row.setValue("ReferencedColumnName", foreignKey.GetPkColumnName());
                row.setValue("ForeignKeyType", foreignKeyType);
                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// One row per key column, with IsKey true and IsForeignKey false. PrimaryKeyName is
        /// written only when the column's extra info holds a non-empty value, and the Referenced
        /// cells stay unset.
        /// </summary>
        private static SimpleList<HttpHeaderSet> ToPrimaryKeyRows(EvdeFen.Sql.ColumnInfo[] keys)
        {
            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            foreach (EvdeFen.Sql.ColumnInfo key in keys)
            {
                HttpHeaderSet row = RowFactory.CreateRow();
                row.setValue("CatalogName", key.GetCatalogName());
                row.setValue("SchemaName", key.GetSchemaName());
                row.setValue("TableName", key.GetTableName());
                row.setValue("ColumnName", key.GetColumnName());
                row.setValue("IsKey", "true");
                row.setValue("IsForeignKey", "false");
                string primaryKeyName = key.GetExtraInfo("PrimaryKeyName");
                if (!ConnectionStringUtil.IsNullOrEmpty(primaryKeyName))
                {
                    row.setValue("PrimaryKeyName", primaryKeyName);
                }

                rows.Add(row);
            }

            return rows;
        }

        /// <summary>
        /// Supports only LIKE and =, both through StringHelper2.f and LikeMatcher.IsMatch. Any other operator, or
        /// a null cell, drops the row.
        /// </summary>
        private static SimpleList<HttpHeaderSet> FilterRows(string columnName, string comparison, string value, SimpleList<HttpHeaderSet> rows)
        {
            SimpleList<HttpHeaderSet> matches = new SimpleList<HttpHeaderSet>();
            using (ItemEnumerator<HttpHeaderSet> enumerator = rows.L())
            {
                while (enumerator.MoveNext())
                {
                    HttpHeaderSet row = enumerator.Current;
                    string cell = row.getValue(columnName);
                    if (cell == null)
                    {
                        continue;
                    }

                    bool matched = false;
                    if (StringHelper2.EqualsIgnoreCase(comparison, "LIKE"))
                    {
                        // LIKE is recognised ignoring case, and the value passes through
                        // ConnectionStringUtil.mE before LikeMatcher compares it with the cell.
                        matched = LikeMatcher.IsMatch(cell, ConnectionStringUtil.mE(value));
                    }
                    else if (comparison.Equals("="))
                    {
                        // The = operator text must match exactly, but the cell comparison ignores
                        // case, so NAME = 'count' keeps the COUNT row.
                        matched = StringHelper2.EqualsIgnoreCase(cell, value);
                    }

                    if (matched)
                    {
                        matches.Add(row);
                    }
                }
            }

            return matches;
        }

        /// <summary>
        /// Builds every SQL-info row, then applies the WHERE clause only when it is a single
        /// SqlCriteria with a general column on the left, an operator and a right side. Any other
        /// condition shape returns all the rows.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListSqlInfo(EvdeFen.Sql.SqlConditionNode condition, NativeConnection2 nativeConnection)
        {
            SimpleList<HttpHeaderSet> rows = BuildSqlInfoRows(nativeConnection);
            if (condition is EvdeFen.Sql.SqlCriteria)
            {
                EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria) condition;
                if (criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && criteria.GetOperatorAsString() != null && criteria.GetRight() != null)
                {
                    try
                    {
                        // The left side's resolved name picks the cell and the right side is
                        // evaluated to text; any error from the evaluation or the filter is
                        // rethrown as KeywordException.
                        return FilterRows(criteria.GetResolvedLeftName(), criteria.GetOperatorAsString(), criteria.GetRight().Evaluate().GetValueAsString(null), rows);
                    }
                    catch (Exception ex)
                    {
                        throw new KeywordException("", ExceptionMessages.MessageOf(ex), ex);
                    }
                }
            }

            return rows;
        }

        /// <summary>
        /// The same single-comparison filtering as ListSqlInfo, applied to the option rows.
        /// </summary>
        private static SimpleList<HttpHeaderSet> ListOptions(EvdeFen.Sql.SqlConditionNode condition)
        {
            SimpleList<HttpHeaderSet> rows = BuildOptionRows();
            if (condition is EvdeFen.Sql.SqlCriteria)
            {
                EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria) condition;
                if (criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && criteria.GetOperatorAsString() != null && criteria.GetRight() != null)
                {
                    try
                    {
                        return FilterRows(criteria.GetResolvedLeftName(), criteria.GetOperatorAsString(), criteria.GetRight().Evaluate().GetValueAsString(null), rows);
                    }
                    catch (Exception ex)
                    {
                        throw new KeywordException("", ExceptionMessages.MessageOf(ex), ex);
                    }
                }
            }

            return rows;
        }

        /// <summary>
        /// A single row whose ten cells come from ProviderSettings.GetProviderValue, each looked up
        /// under the column's own name.
        /// </summary>
        private SimpleList<HttpHeaderSet> ListInformation()
        {
            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            HttpHeaderSet row = RowFactory.CreateRow();
            row.setValue("Product", ProviderSettings.GetProviderValue("Product"));
            row.setValue("Version", ProviderSettings.GetProviderValue("Version"));
            row.setValue("Datasource", ProviderSettings.GetProviderValue("Datasource"));
            row.setValue("NodeId", ProviderSettings.GetProviderValue("NodeId"));
            row.setValue("HelpURL", ProviderSettings.GetProviderValue("HelpURL"));
            row.setValue("License", ProviderSettings.GetProviderValue("License"));
            row.setValue("Location", ProviderSettings.GetProviderValue("Location"));
            row.setValue("Environment", ProviderSettings.GetProviderValue("Environment"));
            row.setValue("DataSyncVersion", ProviderSettings.GetProviderValue("DataSyncVersion"));
            row.setValue("DataSyncCategory", ProviderSettings.GetProviderValue("DataSyncCategory"));
            rows.Add(row);
            return rows;
        }

        /// <summary>
        /// Emits name/value rows in a fixed order, built from connection feature checks through
        /// SupportsFeature, connection options, and provider settings. Rows are emitted even when
        /// their value is empty or null.
        /// </summary>
        private SimpleList<HttpHeaderSet> BuildSqlInfoRows(NativeConnection2 nativeConnection)
        {
            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            string aggregates = "";
            // Without the aggs feature the row is still emitted, with an empty value.
            if (SupportsFeature("aggs"))
            {
                aggregates = "AVG, COUNT, MAX, MIN, SUM, DISTINCT";
            }

            rows.Add(CreateSqlInfoRow("AGGREGATE_FUNCTIONS", aggregates));
            rows.Add(CreateSqlInfoRow("COUNT", SupportsFeature("count") ? "YES" : "NO"));
            // [ and ] are passed to connection.RV alongside the two quote options.
            rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_OPEN_CHAR", connection.RV(EvdeFen.Sql.DbOptions.IdentifierOpenQuote, "[")));
            rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_CLOSE_CHAR", connection.RV(EvdeFen.Sql.DbOptions.IdentifierCloseQuote, "]")));
            TextBuffer operators = new TextBuffer();
            // GetSupportedOperators is called twice, once for the null check and once for the
            // loop. The items are joined with a comma and a space.
            if (GetSupportedOperators() != null)
            {
                foreach (string op in GetSupportedOperators())
                {
                    if (operators.J() > 0)
                    {
                        operators.Append(", ");
                    }

                    operators.Append(op);
                }
            }

            rows.Add(CreateSqlInfoRow("SUPPORTED_OPERATORS", operators.ToString()));
            // GROUP_BY is NO without groupby. Otherwise it is NO_RELATION when groupbynorelation
            // is set and EQUALS_SELECT when it is not, plus ", SQL_GB_COLLATE" with
            // groupbycollate. For example, groupby and groupbycollate without groupbynorelation
            // give EQUALS_SELECT, SQL_GB_COLLATE.
            string groupBy = "NO";
            if (SupportsFeature("groupby"))
            {
                groupBy = "";
                if (SupportsFeature("groupbynorelation"))
                {
                    groupBy = "NO_RELATION";
                }
                else
                {
                    groupBy = "EQUALS_SELECT";
                }

                if (SupportsFeature("groupbycollate"))
                {
                    groupBy += ", SQL_GB_COLLATE";
                }
            }

            rows.Add(CreateSqlInfoRow("GROUP_BY", groupBy));
            string joins = "";
            // joins is checked first, so when both joins and joinsfull are set the shorter LEFT,
            // RIGHT, FULL, INNER list is reported. With neither, OJ_CAPABILITIES and OUTER_JOINS
            // are NO.
            if (SupportsFeature("joins"))
            {
                joins = "LEFT, RIGHT, FULL, INNER";
            }
            else if (SupportsFeature("joinsfull"))
            {
                joins = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
            }

            rows.Add(CreateSqlInfoRow("OJ_CAPABILITIES", SupportsFeature("joins") || SupportsFeature("joinsfull") ? joins : "NO"));
            rows.Add(CreateSqlInfoRow("OUTER_JOINS", SupportsFeature("joins") || SupportsFeature("joinsfull") ? "YES" : "NO"));
            string subqueries = "";
            // The same precedence applies here: subqueries wins over subqueriesfull, and with
            // neither the row reads NO.
            if (SupportsFeature("subqueries"))
            {
                subqueries = "COMPARISON, EXISTS, IN";
            }
            else if (SupportsFeature("subqueriesfull"))
            {
                subqueries = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
            }

            rows.Add(CreateSqlInfoRow("SUBQUERIES", SupportsFeature("subqueries") || SupportsFeature("subqueriesfull") ? subqueries : "NO"));
            // The function lists come from connection options through ii and are normalised by the
            // Format methods, which supply a built-in list when an option is empty.
            rows.Add(CreateSqlInfoRow("STRING_FUNCTIONS", FormatStringFunctions(connection.ii(EvdeFen.Sql.DbOptions.StringFunctions))));
            rows.Add(CreateSqlInfoRow("NUMERIC_FUNCTIONS", FormatNumericFunctions(connection.ii(EvdeFen.Sql.DbOptions.NumericFunctions))));
            rows.Add(CreateSqlInfoRow("TIMEDATE_FUNCTIONS", FormatTimeDateFunctions(connection.ii(EvdeFen.Sql.DbOptions.TimeDateFunctions))));
            rows.Add(CreateSqlInfoRow("REPLICATION_SKIP_TABLES", connection.RV(EvdeFen.Sql.DbOptions.ReplicationSkipTables, null)));
            rows.Add(CreateSqlInfoRow("REPLICATION_TIMECHECK_COLUMNS", connection.RV(EvdeFen.Sql.DbOptions.ReplicationTimeCheckColumns, null)));
            rows.Add(CreateSqlInfoRow("IDENTIFIER_PATTERN", connection.RV(EvdeFen.Sql.DbOptions.IdentifierPattern, null)));
            rows.Add(CreateSqlInfoRow("SUPPORT_TRANSACTION", connection.Rj(EvdeFen.Sql.DbOptions.SupportTransaction, false) ? "YES" : "NO"));
            object dialect = connection.ij(EvdeFen.Sql.DbOptions.Dialect);
            // DIALECT is added only for a non-null option value that is not a Dialect object, and
            // that value is then cast to string.
            if (!(dialect == null || dialect is EvdeFen.Sql.Dialect))
            {
                rows.Add(CreateSqlInfoRow("DIALECT", (string) dialect));
            }

            rows.Add(CreateSqlInfoRow("KEY_PROPERTIES", connection.RV(EvdeFen.Sql.DbOptions.KeyProperties, null)));
            rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_SCHEMAS", connection.Rj(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false) ? "YES" : "NO"));
            rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_CATALOGS", connection.Rj(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false) ? "YES" : "NO"));
            rows.Add(CreateSqlInfoRow("DataSyncVersion".ToUpper(), ProviderSettings.GetProviderValue("DataSyncVersion")));
            rows.Add(CreateSqlInfoRow("DataSyncCategory".ToUpper(), ProviderSettings.GetProviderValue("DataSyncCategory")));
            // True when any data access in the connection's chain implements IEnhancedSqlAccess.
            // It is written as lowercase true or false, unlike the YES/NO rows.
            rows.Add(CreateSqlInfoRow("SUPPORTSENHANCEDSQL", SupportsEnhancedSql(nativeConnection) ? "true" : "false"));
            // YES when any one of bulkinsert, bulkupdate or bulkdelete is supported.
            rows.Add(CreateSqlInfoRow("SUPPORTS_BATCH_OPERATIONS", connection.iy("bulkinsert") || connection.iy("bulkupdate") || connection.iy("bulkdelete") ? "YES" : "NO"));
            rows.Add(CreateSqlInfoRow("SQL_CAP", GetSqlCapabilities()));
            // The option value is cast directly to string.
            rows.Add(CreateSqlInfoRow("PREFERRED_CACHE_OPTIONS", (string) connection.GetDbOption(EvdeFen.Sql.DbOptions.PreferredCacheOptions)));
            rows.Add(CreateSqlInfoRow("ENABLE_EF_ADVANCED_QUERY", ProviderConfig.OptionsBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.EnableEFAdvancedQuery, false) ? "YES" : "NO"));
            return rows;
        }

        /// <summary>
        /// Makes one Name/Value row for each DbOptions value whose configured value is non-null and
        /// of a handled type. Strings, bools and ints use ToString, so a bool shows as True or
        /// False. String arrays are joined with commas and no spaces, so a and b give a,b. A value
        /// of any other type produces no row.
        /// </summary>
        private static SimpleList<HttpHeaderSet> BuildOptionRows()
        {
            SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
            System.Array options = Enum.GetValues(typeof(EvdeFen.Sql.DbOptions));
            if (options != null)
            {
                for (int i = 0; i < options.Length; ++i)
                {
                    EvdeFen.Sql.DbOptions option = (EvdeFen.Sql.DbOptions) options.GetValue(i);
                    object value = ProviderConfig.OptionsBuilder.GetConfigAsObject(option);
                    if (value == null)
                    {
                        continue;
                    }

                    if (value is string || value is bool || value is int)
                    {
                        rows.Add(CreateOptionRow(Enum.GetName(typeof(EvdeFen.Sql.DbOptions), option), value.ToString()));
                    }
                    else if (value is string[])
                    {
                        TextBuffer buffer = new TextBuffer();
                        string[] values = (string[]) value;
                        for (int j = 0; j < values.Length; ++j)
                        {
                            if (j != 0)
                            {
                                buffer.Append(",");
                            }

                            buffer.Append(values[j]);
                        }

                        rows.Add(CreateOptionRow(Enum.GetName(typeof(EvdeFen.Sql.DbOptions), option), buffer.ToString()));
                    }
                }
            }

            return rows;
        }

        /// <summary>
        /// Walks the whole chain of data accesses. A GetNext that throws ends the walk.
        /// </summary>
        private static bool SupportsEnhancedSql(NativeConnection2 nativeConnection)
        {
            bool supported = false;
            EvdeFen.Sql.IDataAccess access = nativeConnection.GetDataAccess();
            while (access != null)
            {
                // The walk continues after a match; supported only ever changes from false to
                // true.
                if (access is IEnhancedSqlAccess)
                {
                    supported = true;
                }

                try
                {
                    access = access.GetNext();
                }
                catch (Exception)
                {
                    access = null;
                }
            }

            return supported;
        }

        /// <summary>
        /// Null or empty input returns a built-in list. Otherwise each piece that
        /// ConnectionStringUtil.IW yields for the comma separator is trimmed and uppercased, and
        /// the pieces are joined with commas and no spaces, so left and " ltrim" give LEFT,LTRIM.
        /// </summary>
        private static string FormatStringFunctions(string functions)
        {
            if (ConnectionStringUtil.IsNullOrEmpty(functions))
            {
                return "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
            }

            TextBuffer buffer = new TextBuffer();
            foreach (string function in ConnectionStringUtil.IW(functions, ','))
            {
                string name = function.Trim();
                if (buffer.J() > 0)
                {
                    buffer.Append(",");
                }

                buffer.Append(name.ToUpper());
            }

            return buffer.ToString();
        }

        /// <summary>
        /// The same normalisation as FormatStringFunctions, with a built-in list of numeric
        /// functions for empty input.
        /// </summary>
        private static string FormatNumericFunctions(string functions)
        {
            if (ConnectionStringUtil.IsNullOrEmpty(functions))
            {
                return "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
            }

            TextBuffer buffer = new TextBuffer();
            foreach (string function in ConnectionStringUtil.IW(functions, ','))
            {
                string name = function.Trim();
                if (buffer.J() > 0)
                {
                    buffer.Append(",");
                }

                buffer.Append(name.ToUpper());
            }

            return buffer.ToString();
        }

        /// <summary>
        /// The same normalisation again, with a short built-in date and time list for empty input.
        /// </summary>
        private static string FormatTimeDateFunctions(string functions)
        {
            if (ConnectionStringUtil.IsNullOrEmpty(functions))
            {
                return "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
            }

            TextBuffer buffer = new TextBuffer();
            foreach (string function in ConnectionStringUtil.IW(functions, ','))
            {
                string name = function.Trim();
                if (buffer.J() > 0)
                {
                    buffer.Append(",");
                }

                buffer.Append(name.ToUpper());
            }

            return buffer.ToString();
        }

        private static HttpHeaderSet CreateSqlInfoRow(string name, string value)
        {
            HttpHeaderSet row = RowFactory.CreateRow();
            row.setValue("NAME", name);
            row.setValue("VALUE", value);
            return row;
        }

        private static HttpHeaderSet CreateOptionRow(string name, string value)
        {
            HttpHeaderSet row = RowFactory.CreateRow();
            row.setValue("Name", name);
            row.setValue("Value", value);
            return row;
        }

        /// <summary>
        /// Each check goes to connection.iy by feature name. BuildSqlInfoRows asks for some names
        /// several times, and nothing is cached here.
        /// </summary>
        private bool SupportsFeature(string feature)
        {
            return connection.iy(feature);
        }

        private static string GetSqlCapabilities()
        {
            return ProviderSettings.GetSupportedFeatures();
        }

        /// <summary>
        /// With no type given, the row's own type is used. Views default to false and every other
        /// type to true, and an IsUpdateable extra-info value overrides that default when ParseBool
        /// reads it. A TABLE with no extra info gives true; a VIEW whose extra info holds true
        /// gives true.
        /// </summary>
        private static string GetIsUpdateable(EvdeFen.Sql.TableInfo info, string tableType)
        {
            if (ConnectionStringUtil.IsNullOrEmpty(tableType))
            {
                tableType = info.GetTableType();
            }

            bool defaultValue = !ConnectionStringUtil.EqualsIgnoreCase("VIEW", tableType);
            return ConnectionStringUtil.ParseBool(info.GetExtraInfo("IsUpdateable"), defaultValue) ? "true" : "false";
        }

        private static string[] GetSupportedOperators()
        {
            return ProviderSettings.GetComparisonOperators();
        }

        /// <summary>
        /// Returns a new list of the table mappings followed by the view mappings. This order fixes
        /// the order of the mapping columns in sys_tablesviews and must match ListTablesAndViews.
        /// Both Ensure calls run first, so neither source list is null, and duplicate names are
        /// kept.
        /// </summary>
        private static SimpleList<ExtraColumnMapping> MergeTableAndViewMappings()
        {
            EnsureTableMappings();
            EnsureViewMappings();
            SimpleList<ExtraColumnMapping> merged = new SimpleList<ExtraColumnMapping>();
            using (ItemEnumerator<ExtraColumnMapping> enumerator = tableMappings.L())
            {
                while (enumerator.MoveNext())
                {
                    merged.Add(enumerator.Current);
                }
            }

            using (ItemEnumerator<ExtraColumnMapping> enumerator = viewMappings.L())
            {
                while (enumerator.MoveNext())
                {
                    merged.Add(enumerator.Current);
                }
            }

            return merged;
        }

        /// <summary>
        /// Each Ensure method parses its option at most once and caches the result, possibly empty,
        /// in a static field. They take no lock themselves; the layout getters call them while
        /// holding syncRoot.
        /// </summary>
        private static void EnsureCatalogMappings()
        {
            if (catalogMappings == null)
            {
                catalogMappings = ParseColumnMappings(EvdeFen.Sql.DbOptions.CustomizedSysCatalogs);
            }
        }

        /// <summary>
        /// Table mappings come from CustomizedSysTables and feed both sys_tables and
        /// sys_tablesviews.
        /// </summary>
        private static void EnsureTableMappings()
        {
            if (tableMappings == null)
            {
                tableMappings = ParseColumnMappings(EvdeFen.Sql.DbOptions.CustomizedSysTables);
            }
        }

        /// <summary>
        /// View mappings come from CustomizedSysViews and feed both sys_views and sys_tablesviews.
        /// </summary>
        private static void EnsureViewMappings()
        {
            if (viewMappings == null)
            {
                viewMappings = ParseColumnMappings(EvdeFen.Sql.DbOptions.CustomizedSysViews);
            }
        }

        /// <summary>
        /// Table-column mappings come from CustomizedSysTableColumns and feed sys_tablecolumns.
        /// </summary>
        private static void EnsureTableColumnMappings()
        {
            if (tableColumnMappings == null)
            {
                tableColumnMappings = ParseColumnMappings(EvdeFen.Sql.DbOptions.CustomizedSysTableColumns);
            }
        }

        /// <summary>
        /// View-column mappings come from CustomizedSysViewColumns and feed sys_viewcolumns.
        /// </summary>
        private static void EnsureViewColumnMappings()
        {
            if (viewColumnMappings == null)
            {
                viewColumnMappings = ParseColumnMappings(EvdeFen.Sql.DbOptions.CustomizedSysViewColumns);
            }
        }

        /// <summary>
        /// Returns every value the WHERE clause gives for the column, in the order
        /// QueryHelper.CollectMatchingValues returns them, or null when there are none. Expressions
        /// accepted by TableNameParser.v are read as named parameters, and a name missing from
        /// parameters throws a 400 error. Other expressions are evaluated, and SQL NULL gives a
        /// null entry.
        /// </summary>
        private string[] GetCriteriaValues(EvdeFen.Sql.SqlQueryStatement statement, string columnName, EvdeFen.Sql.QueryParameterCollection parameters)
        {
            EvdeFen.Sql.SqlExpression[] expressions = QueryHelper.CollectMatchingValues(statement.GetCriteria(), columnName);
            if (expressions == null || expressions.Length == 0)
            {
                return null;
            }

            string[] values = new string[expressions.Length];
            for (int i = 0; i < expressions.Length; ++i)
            {
                if (TableNameParser.v(expressions[i]))
                {
                    EvdeFen.Sql.QueryParameter parameter = QueryHelper.FindParameterByName(parameters, ((EvdeFen.Sql.SqlValueExpression) expressions[i]).GetParameterName());
                    if (parameter == null)
                    {
                        throw MetadataErrors.Create(400, MessageFormatter.Format("Parameter {0} was not found in the parameter collection.", new object[] { ((EvdeFen.Sql.SqlValueExpression) expressions[i]).GetParameterName() }));
                    }

                    values[i] = parameter.GetValueAsString();
                }
                else
                {
                    EvdeFen.Sql.SqlValue value = expressions[i].Evaluate();
                    if (value.GetValueType() == EvdeFen.Sql.SqlValueType.NULL)
                    {
                        values[i] = null;
                    }
                    else
                    {
                        values[i] = value.GetValueAsString(null);
                    }
                }
            }

            return values;
        }

        private String GetCriteriaValue(EvdeFen.Sql.SqlQueryStatement statement, string columnName, EvdeFen.Sql.QueryParameterCollection parameters)
        {
            return FindCriteriaValue(statement, columnName, parameters, false);
        }

        /// <summary>
        /// Lets a criterion use either the column name or its alias from the select list. The first
        /// select column whose alias or name equals the requested name, ignoring case, supplies
        /// both. The underlying name is tried first, and the alias only when that gives null and
        /// differs, so for SELECT TableName AS T ... WHERE T = 'x', asking for TableName tries
        /// TableName and, on null, tries T.
        /// </summary>
        private string FindCriteriaValue(EvdeFen.Sql.SqlQueryStatement statement, string columnName, EvdeFen.Sql.QueryParameterCollection parameters, bool matchPattern)
        {
            string name = columnName;
            string alias = columnName;
            EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> enumerator = statement.GetColumns().GetEnumerator();
            try
            {
                while (enumerator.MoveNext())
                {
                    EvdeFen.Sql.SqlColumn column = enumerator.Current;
                    if (StringHelper2.EqualsIgnoreCase(columnName, column.GetAlias()) || StringHelper2.EqualsIgnoreCase(columnName, column.GetColumnName()))
                    {
                        name = column.GetColumnName();
                        alias = column.GetAlias();
                        break;
                    }
                }
            }
            finally
            {
                // The enumerator is disposed in the finally block even when a match breaks out of
                // the loop early.
                if (enumerator != null)
                {
                    enumerator.Dispose();
                }
            }

            string value = EvaluateCriteria(statement, name, parameters, matchPattern);
            if (value != null || StringHelper2.EqualsIgnoreCase(name, alias))
            {
                return value;
            }

            return EvaluateCriteria(statement, alias, parameters, matchPattern);
        }

        /// <summary>
        /// Finds one value for the column through QueryHelper.FindMatchingValue, passing
        /// matchPattern on. A parameter expression is resolved by name, and a missing parameter
        /// throws a 400 error. A literal is evaluated, and SQL NULL returns null, the same as a
        /// missing criterion, so callers cannot tell the two apart.
        /// </summary>
        private string EvaluateCriteria(EvdeFen.Sql.SqlQueryStatement statement, string columnName, EvdeFen.Sql.QueryParameterCollection parameters, bool matchPattern)
        {
            EvdeFen.Sql.SqlExpression expression = QueryHelper.FindMatchingValue(statement.GetCriteria(), columnName, matchPattern);
            if (expression == null)
            {
                return null;
            }

            if (TableNameParser.v(expression))
            {
                EvdeFen.Sql.QueryParameter parameter = QueryHelper.FindParameterByName(parameters, ((EvdeFen.Sql.SqlValueExpression) expression).GetParameterName());
                if (parameter == null)
                {
                    throw MetadataErrors.Create(400, MessageFormatter.Format("Parameter {0} was not found in the parameter collection.", new object[] { ((EvdeFen.Sql.SqlValueExpression) expression).GetParameterName() }));
                }

                return parameter.GetValueAsString();
            }

            EvdeFen.Sql.SqlValue value = expression.Evaluate();
            if (value.GetValueType() == EvdeFen.Sql.SqlValueType.NULL)
            {
                return null;
            }

            return value.GetValueAsString(null);
        }

        /// <summary>
        /// Pairs an output column name with the extra-info key whose value fills that column in
        /// each row.
        /// </summary>
        private sealed class ExtraColumnMapping
        {
            public String ColumnName;
            public String ExtraInfoKey;

            public ExtraColumnMapping(String columnName, String extraInfoKey)
            {
                ColumnName = columnName;
                ExtraInfoKey = extraInfoKey;
            }

            /// <summary>
            /// Compares ColumnName only, ignoring case; ExtraInfoKey plays no part.
            /// </summary>
            public bool Matches(ExtraColumnMapping other)
            {
                return ConnectionStringUtil.EqualsIgnoreCase(ColumnName, other.ColumnName);
            }
        }
    }
}
