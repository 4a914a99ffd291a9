/*
 * Answers the sys_* metadata virtual tables, such as catalogs, tables, columns, keys, procedures,
 * connection properties, SQL capabilities and options, giving both their column layout and their
 * rows. GetColumns maps a table name to a column list that is built once per process under a
 * shared lock and then copied into a new ColumnSet per call. ExecuteQuery takes a SELECT,
 * registers those columns with the query, reads filter values from the WHERE clause and dispatches
 * to a Get* builder that queries the connection and turns its results into rows for a
 * MetadataResultSet. Extra custom columns come lazily from configuration. ExecuteQuery stores the
 * raw schema, table, column and procedure filters in instance fields that the builders read, so
 * the builders depend on it setting them first.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace GoogleSheets
{
    /// <summary>
    /// This class is used to query metadata objects.
    /// </summary>
    internal class MetadataDataAccess : ProxyIDataAccess, IQueryEvaluation
    {
        /// <summary>
        /// One lock guards the lazy creation of every static column list below and of the custom
        /// column specs. These lists are static, so they are shared by every instance and every
        /// thread, and each Sys_* method checks and fills its list only while holding this lock.
        /// </summary>
        private static Object columnsLock = new Object();

        /// <summary>
        /// Cached column layouts, one per metadata table, each created on first use by its Sys_*
        /// method; the shown code never resets them to null. Ordinals inside each list follow the
        /// order of the Add calls, and any custom columns always come after the fixed ones.
        /// </summary>
        private static ExpressionList<ColumnInfo> catalogColumns;
        private static ExpressionList<ColumnInfo> schemaColumns;
        private static ExpressionList<ColumnInfo> tablesViewsColumns;
        private static ExpressionList<ColumnInfo> tableColumns;
        private static ExpressionList<ColumnInfo> viewColumns;
        private static ExpressionList<ColumnInfo> tableColumnColumns;
        private static ExpressionList<ColumnInfo> viewColumnColumns;
        private static ExpressionList<ColumnInfo> procedureColumns;
        private static ExpressionList<ColumnInfo> procedureParameterColumns;
        private static ExpressionList<ColumnInfo> keyColumnColumns;
        private static ExpressionList<ColumnInfo> foreignKeyColumns;
        private static ExpressionList<ColumnInfo> connectionPropertyColumns;
        private static ExpressionList<ColumnInfo> sqlInfoColumns;
        private static ExpressionList<ColumnInfo> queryStatsColumns;
        private static ExpressionList<ColumnInfo> syncStatusColumns;
        private static ExpressionList<ColumnInfo> identityColumns;
        private static ExpressionList<ColumnInfo> indexColumns;
        private static ExpressionList<ColumnInfo> optionColumns;
        private static ExpressionList<ColumnInfo> informationColumns;

        /// <summary>
        /// Maps each lower-cased sys_tablesviews column name to its position in the layout.
        /// Sys_TablesViews fills it, and GetTablesViews uses it to build positional rows, so it
        /// stays null until Sys_TablesViews has run at least once in the process.
        /// </summary>
        private static ObjectMap tablesViewsColumnIndex;

        /// <summary>
        /// Extra output columns per metadata table, parsed from configuration by the Initialize*
        /// methods or, for customTableViewColumns, by Sys_TablesViews. Once parsed they are
        /// non-null but may be empty. Before that they are null, and the builders that receive them
        /// skip their custom-column loops and add no extra entries.
        /// </summary>
        private static ExpressionList<ExtraColumnSpec> customTableColumnColumns;
        private static ExpressionList<ExtraColumnSpec> customViewColumnColumns;
        private static ExpressionList<ExtraColumnSpec> customTableColumns;
        private static ExpressionList<ExtraColumnSpec> customViewColumns;
        private static ExpressionList<ExtraColumnSpec> customTableViewColumns;
        private static ExpressionList<ExtraColumnSpec> customCatalogColumns;

        /// <summary>
        /// Filter values that ExecuteQuery reads through GetColumnValueRemoveObjectQualifier with
        /// its flag set. The builders read these fields, not their parameters, for a second, local
        /// filtering step. procedure is set only by the two procedure branches of ExecuteQuery, so
        /// at other times it holds whatever an earlier query left in it.
        /// </summary>
        private string schema;
        private string table;
        private string column;
        private string procedure;
        /// <summary>
        /// Stays null when the constructor received something other than a ConnectionHandle. The
        /// members of this class call it directly, so they expect a ConnectionHandle to have been
        /// supplied.
        /// </summary>
        private ConnectionHandle connection;
        /// <summary>
        /// Optional source of data type names. The column-listing GetColumns falls back to
        /// DataTypeNames when this is null or when it returns an empty name for a column.
        /// </summary>
        private IDataTypeExtension dataTypeExtension;

        /// <summary>
        /// Creates a new instance of this class.
        /// </summary>
        /// <param name="connection">connection to the data provider.</param>
        public MetadataDataAccess(IDataConnection connection)
            : base(connection, null)
        {
            // Only a ConnectionHandle is kept. For any other connection type both fields stay
            // null, while the base class still receives the original object together with a null
            // second argument.
            if (connection is ConnectionHandle)
            {
                this.connection = (ConnectionHandle)connection;
                dataTypeExtension = this.connection.GetDataTypeExtension();
            }
        }

        /// <summary>
        /// Sets the <see cref="IDataConnection"/> instance used by this <see cref="IDataAccess"/> implementation.
        /// </summary>
        /// <param name="value">The <see cref="IDataConnection"/> instance to use.</param>
        public void SetConnection(IDataConnection value)
        {
            // The handle is replaced only when the new value is a ConnectionHandle, and any other
            // value is ignored. dataTypeExtension is not looked up again here, so it keeps
            // whatever the constructor obtained.
            if (value is ConnectionHandle)
            {
                this.connection = (ConnectionHandle)value;
            }
        }

        #region IQueryEvaluator Members

        /// <summary>
        /// Determines whether or not the metadata virtual table can be queried using the provided query object;
        /// </summary>
        /// <param name="sqlQuery">The query to be executed.</param>
        /// <returns>An instance of <see cref="IQueryEvaluationResult"/> that provides the details on whether or not
        /// the query can be handled.</returns>
        public IQueryEvaluationResult CanExecute(SQLQuery sqlQuery)
        {
            // No check is done at this level. The result object is built from the query and alone
            // carries the decision about whether and how the query can be handled.
            IQueryEvaluationResult result = new MetadataEvaluationResult(sqlQuery);
            return result;
        }

        /// <summary>
        /// Gets the <see cref="IDataConnection"/> instance used by this <see cref="IDataAccess"/> implementation.
        /// </summary>
        /// <returns>An <see cref="IDataConnection"/> instance.</returns>
        public IDataConnection GetConnection()
        {
            // Returns the typed handle, which is null when the constructor got a connection of
            // another type, even though the base class holds that connection.
            return connection;
        }
        #endregion

        /// <summary>
        /// Gets an instance of <see cref="DbOption"/> describing the capabilities of the query handler.
        /// </summary>
        /// <returns>An instance of <see cref="DbOption"/> object.</returns>
        public override DbOption GetDbOption()
        {
            // The option set comes from the connection itself, so the metadata handler advertises
            // exactly what the connection reports.
            DbOption result = connection.GetPoemOption();
            return result;
        }

        /// <summary>
        /// Gets an array of instance of Column class describing the columns of the metadata table.
        /// </summary>
        /// <param name="catalog">The catalog to which the target metadata object belongs.</param>
        /// <param name="schema">The schema to which the target metadata object belongs.</param>
        /// <param name="table">The name of the target metadata object.</param>
        /// <returns>An instance of Column[] describing the columns of the queried metadata object.</returns>
        public override ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
            ColumnSet result;

            // Names are compared case-insensitively, so SYS_TABLES and sys_tables yield the same
            // layout. The catalog and schema arguments take no part in choosing the layout.
            if (ErrorContext.EqualsIC("sys_catalogs", table))
            {
                result = Sys_Catalogs();
            }
            else if (ErrorContext.EqualsIC("sys_schemas", table))
            {
                result = Sys_Schemas();
            }
            else if (ErrorContext.EqualsIC("sys_tables", table))
            {
                result = Sys_Tables();
            }
            else if (ErrorContext.EqualsIC("sys_views", table))
            {
                result = Sys_Views();
            }
            else if (ErrorContext.EqualsIC("sys_tablesviews", table))
            {
                result = Sys_TablesViews();
            }
            else if (ErrorContext.EqualsIC("sys_tablecolumns", table))
            {
                result = Sys_TableColumns();
            }
            else if (ErrorContext.EqualsIC("sys_viewcolumns", table))
            {
                result = Sys_ViewColumns();
            }
            else if (ErrorContext.EqualsIC("sys_procedures", table))
            {
                result = Sys_Procedures();
            }
            else if (ErrorContext.EqualsIC("sys_procedureparameters", table))
            {
                result = Sys_ProcedureParameters();
            }
            else if (ErrorContext.EqualsIC("sys_keycolumns", table))
            {
                result = Sys_KeyColumns();
            }
            else if (ErrorContext.EqualsIC("sys_foreignkeys", table))
            {
                result = Sys_ForeignKeys();
            }
            else if (ErrorContext.EqualsIC("sys_connection_props", table) || ErrorContext.EqualsIC("sys_connection_properties", table))
            {
                result = Sys_Connection_Properties();
            }
            else if (ErrorContext.EqualsIC("sys_sqlinfo", table))
            {
                result = Sys_SQLInfo();
            }
            else if (ErrorContext.EqualsIC("sys_querystats", table))
            {
                result = Sys_QueryStats();
            }
            else if (ErrorContext.EqualsIC("sys_syncstatus", table))
            {
                result = Sys_SyncStatus();
            }
            else if (ErrorContext.EqualsIC("sys_identity", table))
            {
                result = Sys_Identity();
            }
            else if (ErrorContext.EqualsIC("sys_indexes", table))
            {
                result = Sys_Indexes();
            }
            else if (ErrorContext.EqualsIC("sys_options", table))
            {
                result = Sys_Options();
            }
            else if (ErrorContext.EqualsIC("sys_information", table))
            {
                result = Sys_Information();
            }
            else
                throw new ApiException("",
                    MessageFormatter.Format("The table [{0}] does not exist.",
                        new object[] { table }));

            // Unknown table names never reach this line, because the last else throws an
            // ApiException that names the table. Each branch above returns a new ColumnSet built
            // from a cached list, and it is converted to an array here.
            ColumnInfo[] columns = result.ToArray();
            return columns;
        }

        /// <summary>
        /// Executes the provided query against the metadata virtual table and returns the results set.
        /// </summary>
        /// <param name="sqlQuery">The query to be executed.</param>
        /// <param name="parameters">The parameters to query.</param>
        /// <param name="maxRows">The execution mode of the query.</param>
        /// <returns>An instance of <see cref="IResultSet"/> containing the data.</returns>
        public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int maxRows)
        {
            // Only SELECT statements are allowed. Anything else fails with a 400-coded error
            // before any connection call or any visitor runs.
            SqlParser query = sqlQuery.GetQuery();
            if (query.GetSelect() == null)
                throw MetadataErrorFactory.Create(400, MessageFormatter.Format("Only SELECT queries can be executed on metadata tables.", new object[0]));
            SqlQueryStatement select = query.GetSelect();
            SqlTable sqlTable = select.GetTable();
            // The mapping is keyed by the lower-cased table name as written in the query, so the
            // column visitors can resolve references to it. It stays empty when the statement has
            // no table name.
            KeyIndexMap<string, ColumnSet> mapping = new KeyIndexMap<string, ColumnSet>();
            // Column registration and rewriting happen only when the statement names a table in
            // its FROM part. For a table-less SELECT, these steps are skipped entirely.
            if (sqlTable != null && !ErrorContext.IsEmpty(sqlTable.GetName()))
            {
                // Asking for the layout here also runs the matching Sys_* method. That parses the
                // custom column lists and builds tablesViewsColumnIndex, which the builders below
                // rely on. An unknown table name throws at this point.
                ColumnInfo[] columns = GetColumns(sqlTable.GetCatalog(), sqlTable.GetSchema(), sqlTable.GetName());
                if (!ErrorContext.IsEmpty(select.GetTableName()))
                {
                    mapping.Put(select.GetTableName().ToLower(), new ColumnSet(columns));
                }

                // FindColumns fills the builder from the query and the mapping. The rewrite
                // visitor is given that builder, so it must be created after FindColumns, and it
                // runs over the statement before any WHERE values are read below.
                ResultMapBuilder columnsVisitor = new ResultMapBuilder(connection);
                columnsVisitor.FindColumns(query, mapping);
                ColumnRewriteVisitor preprocessVisitor = new ColumnRewriteVisitor(connection, columnsVisitor, sqlTable.GetCatalog(), sqlTable.GetSchema(), sqlTable.GetName(), mapping);
                select.Accept(preprocessVisitor);
            }

            IResultSet rs = null;
            // In schema-only mode no builder is called. The result set gets an empty row list and
            // the statement, so the caller sees the shape of the result without any data request
            // reaching the connection.
            if (ExecutionModes.IsSchemaOnly(maxRows))
            {
                rs = new MetadataResultSet(new ExpressionList<Item>(), select, (IConnectionHost)connection, (ResultTypeFilter)null);
            }
            else
            {
                String columnCtx = null;
                String tableCtx = null;
                String schemaCtx = null;
                bool isPseudoColumn = false;

                // IsPseudoColumn falls back to false when the WHERE clause gives no value for it
                // or when its value does not convert to a boolean.
                isPseudoColumn = ErrorContext.ToBoolean(GetColumnValue(select, "IsPseudoColumn", parameters), false);

                String catalogCtx = GetColumnValue(select, "CatalogName", parameters);
                // Schema, table and column are stored in fields for the builders' local filtering.
                // The *Ctx locals derived from them below are what the builders pass to the
                // connection.
                schema = GetColumnValueRemoveObjectQualifier(select, "SchemaName", parameters, true);
                table = GetColumnValueRemoveObjectQualifier(select, "TableName", parameters, true);
                column = GetColumnValueRemoveObjectQualifier(select, "ColumnName", parameters, true);

                // Receives the text that OneLevelUnwrap writes. The same builder is reused for the
                // schema, table and column values in turn.
                TextBuilder ckWord = new TextBuilder();
                // When no value was found for the column, the plain lookup without the flag is
                // used instead. When a value was found, OneLevelUnwrap decides: a true result
                // sends null to the connection, and the raw value is applied later through
                // ApplyFilter on the stored field; a false result sends the text written into
                // ckWord.
                if (schema == null)
                {
                    schemaCtx = GetColumnValue(select, "SchemaName", parameters);
                }
                else
                {
                    schemaCtx = ErrorContext.OneLevelUnwrap(schema, ckWord) ? null : ckWord.ToString();
                }
                if (table == null)
                {
                    tableCtx = GetColumnValue(select, "TableName", parameters);
                }
                else
                {
                    tableCtx = ErrorContext.OneLevelUnwrap(table, ckWord) ? null : ckWord.ToString();
                }
                if (column == null)
                {
                    columnCtx = GetColumnValue(select, "ColumnName", parameters);
                }
                else
                {
                    columnCtx = ErrorContext.OneLevelUnwrap(column, ckWord) ? null : ckWord.ToString();
                }

                // The WHERE clause is evaluated once as a whole. Rows are built only when there is
                // no WHERE clause, or when its evaluation is non-null and not equal to false. A
                // null or false result skips every builder and leaves values null, which later
                // becomes an empty result set.
                Object whereClauseEvaluation = select.GetCriteria() == null ? null : select.GetCriteria().Evaluate();
                ExpressionList<Item> values = null;
                if (select.GetCriteria() == null || (whereClauseEvaluation != null && !whereClauseEvaluation.Equals(false)))
                {
                    // The statement's table name is compared case-insensitively against each
                    // supported metadata table. A name matching none of them leaves values null.
                    if (ErrorContext.EqualsIC("sys_catalogs", select.GetTableName()))
                    {
                        // customCatalogColumns has a value only after Sys_Catalogs has run. When
                        // the FROM part names sys_catalogs, GetColumns above has already run it.
                        values = GetCatalogs(customCatalogColumns);
                    }
                    else if (ErrorContext.EqualsIC("sys_schemas", select.GetTableName()))
                    {
                        values = GetSchemas(catalogCtx);
                    }
                    else if (ErrorContext.EqualsIC("sys_tables", select.GetTableName()))
                    {
                        // Unlike the single-value lookups, GetWhereValues returns every value
                        // found for TableType in the WHERE clause, or null when there is none. The
                        // whole array goes to GetTables unchanged.
                        String[] getTypes = GetWhereValues(select, "TableType", parameters);
                        values = GetTables(catalogCtx, schemaCtx, tableCtx, getTypes, customTableColumns);
                    }
                    else if (ErrorContext.EqualsIC("sys_views", select.GetTableName()))
                    {
                        values = GetViews(catalogCtx, schemaCtx, tableCtx, customViewColumns);
                    }
                    else if (ErrorContext.EqualsIC("sys_tablesviews", select.GetTableName()))
                    {
                        values = GetTablesViews(catalogCtx, schemaCtx, tableCtx);
                    }
                    else if (ErrorContext.EqualsIC("sys_tablecolumns", select.GetTableName()))
                    {
                        String vIsKey = GetColumnValue(select, "IsKey", parameters);
                        bool isKey = ErrorContext.ToBoolean(vIsKey, false);
                        // A true IsKey value selects mode 3, which keeps only key columns.
                        // Otherwise mode 1 lists the columns through the connection's detailed
                        // listing.
                        values = GetColumns(catalogCtx, schemaCtx, tableCtx, columnCtx, isKey ? 3 : 1, isPseudoColumn, customTableColumnColumns);
                    }
                    else if (ErrorContext.EqualsIC("sys_viewcolumns", select.GetTableName()))
                    {
                        String vIsKey = GetColumnValue(select, "IsKey", parameters);
                        bool isKey = ErrorContext.ToBoolean(vIsKey, false);
                        values = GetColumns(catalogCtx, schemaCtx, tableCtx, columnCtx, isKey ? 3 : 1, isPseudoColumn, customViewColumnColumns);
                    }
                    else if (ErrorContext.EqualsIC("sys_indexes", select.GetTableName()))
                    {
                        values = GetIndexes(catalogCtx, schemaCtx, tableCtx);
                    }
                    else if (ErrorContext.EqualsIC("sys_procedures", select.GetTableName()))
                    {
                        // The procedure branches read catalog and schema again with the plain
                        // lookup. This replaces the schemaCtx derived above, so the schema value
                        // goes to the connection without the OneLevelUnwrap step.
                        catalogCtx = GetColumnValue(select, "CatalogName", parameters);
                        schemaCtx = GetColumnValue(select, "SchemaName", parameters);
                        String procedureCtx = GetColumnValue(select, "ProcedureName", parameters);
                        String typeCtx = GetColumnValue(select, "ProcedureType", parameters);
                        // The raw procedure name is kept in the field for the local filter in
                        // GetProcedures or GetParameters. What goes to the connection follows the
                        // same OneLevelUnwrap rule used for schema and table.
                        procedure = procedureCtx;
                        procedureCtx = ErrorContext.OneLevelUnwrap(procedure, ckWord) ? null : ckWord.ToString();
                        values = GetProcedures(catalogCtx, schemaCtx, procedureCtx, typeCtx);
                    }
                    else if (ErrorContext.EqualsIC("sys_procedureparameters", select.GetTableName()))
                    {
                        catalogCtx = GetColumnValue(select, "CatalogName", parameters);
                        schemaCtx = GetColumnValue(select, "SchemaName", parameters);
                        String procedureCtx = GetColumnValue(select, "ProcedureName", parameters);
                        // The parameter-name filter uses the plain ColumnName lookup.
                        // GetParameters applies it on top of any filter taken from the stored
                        // column field.
                        String columnCtx2 = GetColumnValue(select, "ColumnName", parameters);
                        procedure = procedureCtx;
                        procedureCtx = ErrorContext.OneLevelUnwrap(procedure, ckWord) ? null : ckWord.ToString();
                        values = GetParameters(catalogCtx, schemaCtx, procedureCtx, columnCtx2);
                    }
                    else if (ErrorContext.EqualsIC("sys_keycolumns", select.GetTableName()))
                    {
                        // The mode is chosen by priority: a true IsForeignKey gives 4 (foreign
                        // keys only), otherwise a true IsKey gives 3 (primary keys only), and
                        // otherwise 2 (both). For example, IsForeignKey = true together with IsKey
                        // = true still yields 4, because IsKey is not read in that case.
                        String isForeignKeyCtx = GetColumnValue(select, "IsForeignKey", parameters);
                        bool isForeignKey = ErrorContext.ToBoolean(isForeignKeyCtx, false);
                        int importType = 2;
                        if (isForeignKey)
                            importType = 4;
                        else
                        {
                            String isKeyCtx = GetColumnValue(select, "IsKey", parameters);
                            bool isKey = ErrorContext.ToBoolean(isKeyCtx, false);
                            if (isKey)
                                importType = 3;
                        }
                        values = GetKeyColumns(catalogCtx, schemaCtx, tableCtx, columnCtx, importType, isPseudoColumn, null);
                    }
                    else if (ErrorContext.EqualsIC("sys_foreignkeys", select.GetTableName()))
                    {
                        // The import listing (5) is the default. Only a ForeignKeyType equal to
                        // FOREIGNKEY_TYPE_EXPORT, ignoring case, switches to the export listing
                        // (6).
                        int importType = 5;
                        String fktypeCtx = GetColumnValue(select, "ForeignKeyType", parameters);
                        if (ErrorContext.EqualsIC("FOREIGNKEY_TYPE_EXPORT", fktypeCtx))
                            importType = 6;
                        values = GetForeignKeys(catalogCtx, schemaCtx, tableCtx, columnCtx, importType, isPseudoColumn, null);
                    }
                    else if (ErrorContext.EqualsIC("sys_connection_props", select.GetTableName()) || ErrorContext.EqualsIC("sys_connection_properties", select.GetTableName()))
                    {
                        // Rows start from the provider's property metadata. The names list comes
                        // from the connection and decides which metadata rows get a Value entry.
                        PropertyMetadataSet properties = ProviderSettings.GetPropertyMetadata();
                        ExpressionList<string> names = connection.ListConnectionPropertyNames();

                        for (int r = 0; r < properties.Count(); r++)
                        {
                            Item row = properties.GetRow(r);
                            String name = ErrorContext.ToSafeString(row.GetEntry("PropertyName"));
                            // Rows for RTK, OAuthClientId and OAuthClientSecret stay in the result
                            // but never receive a Value entry, whether or not the connection has
                            // them set.
                            if (StringHelper.EqualsIgnoreCase(name, "RTK") || StringHelper.EqualsIgnoreCase(name, "OAuthClientId") || StringHelper.EqualsIgnoreCase(name, "OAuthClientSecret")) continue;
                            if (names.Contains(name)) properties.GetRow(r).AddEntry("Value", connection.GetConnectionProperty(name));
                        }

                        // Connection property names starting with _persist_ have no metadata row,
                        // so one row is synthesized for each of them. Names that contain rtk,
                        // oauthclientid or oauthclientsecret are left out entirely.
                        for (int i = 0; i < names.GetCount(); i++)
                        {
                            String name = names.ItemAt(i).ToLower();
                            if (name.StartsWith("_persist_"))
                            {
                                if (name.Contains("rtk") || name.Contains("oauthclientid") || name.Contains("oauthclientsecret")) continue;

                                // The eleven values are added in the order named by the trailing
                                // comments. Both the Name and PropertyName values are the
                                // lower-cased name produced above.
                                ExpressionList<string> vrow = new ExpressionList<string>();
                                vrow.Add(name);         //Name
                                vrow.Add("This is a session property, used to save information about this connection.");    //ShortDescription
                                vrow.Add("String");     //Type
                                vrow.Add("");           //Values
                                vrow.Add("");           //Default
                                vrow.Add("Session");    //Category
                                vrow.Add("false");      //Required
                                vrow.Add(connection.GetConnectionProperty(name));    //Value
                                vrow.Add("True");       //IsSessionProperty
                                vrow.Add("True");       //IsSensitive
                                vrow.Add(name);         //PropertyName

                                properties.AddRow(vrow.ToArray(), PropertyMetadataSet.DefaultFlags);
                            }
                        }
                        // Complete runs only after every row has been updated or added, and
                        // GetRows is read after it.
                        properties.Complete();

                        values = properties.GetRows();
                    }
                    else if (ErrorContext.EqualsIC("sys_sqlinfo", select.GetTableName()))
                    {
                        // GetSQLInfo receives the raw criteria because it filters its own
                        // generated rows, instead of using the column-value lookups.
                        values = GetSQLInfo(select.GetCriteria(), connection);
                    }
                    else if (ErrorContext.EqualsIC("sys_querystats", select.GetTableName()))
                    {
                        // Either filter may be null when the WHERE clause does not give it, and it
                        // is passed to GetStatistics unchanged.
                        String idCtx = GetColumnValue(select, "Id", parameters);
                        String connectIdCtx = GetColumnValue(select, "ConnectionId", parameters);
                        values = GetStatistics(connectIdCtx, idCtx);
                    }
                    else if (ErrorContext.EqualsIC("sys_syncstatus", select.GetTableName()))
                    {
                        String queryCtx = GetColumnValue(select, "Query", parameters);
                        values = GetSyncs(queryCtx);
                    }
                    else if (ErrorContext.EqualsIC("sys_identity", select.GetTableName()))
                    {
                        // Identities need no filter values; they always describe the connection's
                        // last batch.
                        values = GetIdentities();
                    }
                    else if (ErrorContext.EqualsIC("sys_options", select.GetTableName()))
                    {
                        values = GetOptions(select.GetCriteria());
                    }
                    else if (ErrorContext.EqualsIC("sys_information", select.GetTableName()))
                    {
                        values = GetInformation();
                    }
                }

                // A null values, caused by no matching table or a skipped WHERE evaluation,
                // becomes an empty list, so a result set object is returned in every case.
                rs = new MetadataResultSet(values == null ? new ExpressionList<Item>() : values, select, (IConnectionHost)connection, (ResultTypeFilter)null);
            }

            return rs;
        }

        /// <summary>
        /// Returns one row for each existing catalog.
        /// </summary>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetCatalogs(ExpressionList<ExtraColumnSpec> customCols)
        {
            CatalogInfo[] catalogs = null;
            try
            {
                // Any exception from the connection is rewrapped as an ApiException that carries
                // the message and the original exception as its inner exception.
                catalogs = connection.GetCatalogs();
            }
            catch (System.Exception e)
            {
                throw new ApiException("GetSchemas", ErrorContext.GetMessage(e), e);
            }

            ExpressionList<Item> results = new ExpressionList<Item>();

            // A null array from the connection yields an empty list rather than an error.
            if (catalogs != null)
            {
                for (int index = 0; index < catalogs.Length; index++)
                {
                    CatalogInfo catalog = catalogs[index];
                    Item row = ApiRequestFactory.CreateRow();
                    row.AddEntry("CatalogName", catalog.GetCatalogName());

                    // Each configured spec reads the catalog's extra info under SourceKey and
                    // writes it as OutputName. For the spec Owner=OwnerKey, each row gets an entry
                    // Owner holding the value stored under OwnerKey.
                    if (customCols != null)
                    {
                        for (int i = 0; i < customCols.GetCount(); i++)
                        {
                            ExtraColumnSpec c = customCols.ItemAt(i);
                            row.AddEntry(c.OutputName, catalog.GetExtraInfo(c.SourceKey));
                        }
                    }

                    results.Add(row);
                }
            }
            return results;
        }


        /// <summary>
        /// Returns one row for each combination of catalog/schema in the datasource.
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetSchemas(String catalogName)
        {
            SchemaInfo[] catalogs = null;
            try
            {
                // The local named catalogs holds schema entries. A null catalogName is passed
                // through unchanged, and each entry returned becomes one row with its catalog and
                // schema names.
                catalogs = connection.GetSchemas(catalogName);
            }
            catch (System.Exception e)
            {
                throw new ApiException("GetCatalogs", ErrorContext.GetMessage(e), e);
            }

            ExpressionList<Item> results = new ExpressionList<Item>();

            if (catalogs != null)
            {
                for (int index = 0; index < catalogs.Length; index++)
                {
                    SchemaInfo catalog = catalogs[index];
                    Item row = ApiRequestFactory.CreateRow();
                    row.AddEntry("CatalogName", catalog.GetCatalogName());
                    row.AddEntry("SchemaName", catalog.GetSchemaName());

                    results.Add(row);
                }
            }
            return results;
        }

        private ExpressionList<Item> GetTables(String catalogName, String schemaName, String tableName, String[] tableTypes, ExpressionList<ExtraColumnSpec> customCols)
        {
            // expandCatalogSchemas is read from the connection's configuration, while sort comes
            // from the global optionBuilder; both default to true. limit is always off for this
            // listing.
            TableListOptions opts = new TableListOptions();
            opts.expandCatalogSchemas = connection.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true);
            opts.limit = false;
            opts.sort = ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(DbOptions.SortTables, true);

            TableInfoList tables = null;
            try
            {
                // When the CustomizedTableTypes setting has any value, the customized-type listing
                // replaces the plain one. Both listings receive the same filters and options.
                if (ConnectorConfiguration.optionBuilder.GetConfigAsObject(DbOptions.CustomizedTableTypes, (object)null) != null)
                {
                    tables = connection.GetTablesOfCustomizedTypes(catalogName, schemaName, tableName, tableTypes, opts);
                }
                else
                {
                    tables = connection.GetTables(catalogName, schemaName, tableName, tableTypes, opts);
                }
            }
            catch (System.Exception e)
            {
                // Connection failures are rewrapped with an empty source name, keeping the
                // original exception as the inner exception.
                throw new ApiException("", ErrorContext.GetMessage(e), e);
            }

            // These local filters use the stored schema and table fields, not the parameters. They
            // run only when OneLevelUnwrap reports true for a non-null value, which is also the
            // case in which ExecuteQuery passed null for that name to the connection.
            if (ErrorContext.OneLevelUnwrap(schema, null) && schema != null)
                tables.ApplyFilter(5, schema, "SchemaName");
            if (ErrorContext.OneLevelUnwrap(table, null) && table != null)
                tables.ApplyFilter(5, table, "TableName");

            ExpressionList<Item> results = new ExpressionList<Item>();

            // Each table becomes one row with five fixed entries, followed by one entry per custom
            // table column.
            for (int index = 0; index < tables.Count(); index++)
            {
                Item row = ApiRequestFactory.CreateRow();
                TableInfo tableInfo = tables.GetTable(index);
                row.AddEntry("CatalogName", tableInfo.GetCatalogName());
                row.AddEntry("SchemaName", tableInfo.GetSchemaName());
                row.AddEntry("TableName", tableInfo.GetTableName());
                row.AddEntry("TableType", tableInfo.GetTableType());
                row.AddEntry("Description", tableInfo.GetRemark());

                if (customCols != null)
                {
                    for (int i = 0; i < customCols.GetCount(); i++)
                    {
                        ExtraColumnSpec c = customCols.ItemAt(i);
                        row.AddEntry(c.OutputName, tableInfo.GetExtraInfo(c.SourceKey));
                    }
                }

                results.Add(row);
            }
            return results;
        }

        /// <summary>
        /// Returns the identities affected by the last batch executed on the connection.
        /// </summary>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetIdentities()
        {
            // Only the connection's last batch is reported. When there is no batch, the result is
            // an empty list.
            BatchInfo batch = connection.GetLastBatch();
            ExpressionList<Item> results = new ExpressionList<Item>();

            if (batch != null)
            {
                // The name of the first key column of the batch's table is used to find each row's
                // Id. An empty name makes the in-memory path read the Id entry instead, and makes
                // the reader path omit Id.
                String keyColumn = FindKeyColumnName(batch.GetTable(), connection);
                ExpressionList<Item> idResults = batch.GetResults();
                String batchId = batch.GetBatchId();
                SqlParser query = batch.GetQuery();
                // UNKNOWN remains when the batch has no query, or when its statement type is none
                // of the four listed.
                String queryType = "UNKNOWN";
                if (query != null)
                {
                    if (query.GetStatementType() == StatementType.INSERT)
                    {
                        queryType = "INSERTED";
                    }
                    else if (query.GetStatementType() == StatementType.UPDATE)
                    {
                        queryType = "UPDATED";
                    }
                    else if (query.GetStatementType() == StatementType.DELETE)
                    {
                        queryType = "DELETED";
                    }
                    else if (query.GetStatementType() == StatementType.UPSERT)
                    {
                        queryType = "UPSERTED";
                    }
                }

                // In-memory results are used when the batch carries them. Otherwise, the
                // connection's result-info reader is asked for LastResultInfo.
                if (idResults != null)
                {
                    for (int i = 0; i < idResults.GetCount(); i++)
                    {
                        Item idResult = idResults.ItemAt(i);
                        Item row = ApiRequestFactory.CreateRow();
                        // Id is taken from the key column when one is known, else from the entry
                        // named Id.
                        row.AddEntry("Id", idResult.GetEntry(ErrorContext.IsEmpty(keyColumn) ? "Id" : keyColumn));
                        row.AddEntry("Batch", batchId);
                        row.AddEntry("Operation", queryType);
                        // A Message is added only for rows that did not succeed and have a
                        // non-empty error message. With status 404 and message Not found it is
                        // 404:Not found; with an empty status it is just FAILED.
                        if (!ErrorContext.ToBoolean(idResult.GetEntry("Success"), false))
                        {
                            String errorMessage = idResult.GetEntry("ErrorMessage");
                            String errorStatus = idResult.GetEntry("ErrorStatusCode");
                            if (!ErrorContext.IsEmpty(errorMessage))
                            {
                                String errorMsg = ErrorContext.IsEmpty(errorStatus) ? "FAILED" : errorStatus + ":" + errorMessage;
                                row.AddEntry("Message", errorMsg);
                            }
                        }
                        results.Add(row);
                    }
                }
                else
                {
                    ResultInfoReader pagedReader = connection.GetResultInfoReader();
                    IResultSet res;
                    ColumnSet resultsMetadata;
                    try
                    {
                        // Any failure opening the reader or reading its metadata returns the rows
                        // gathered so far, which is an empty list at this point.
                        res = pagedReader.Execute("LastResultInfo");
                        resultsMetadata = new ColumnSet(res.GetMetadata());
                    }
                    catch (System.Exception)
                    {
                        return results;
                    }
                    try
                    {
                        // Column positions are looked up once before the loop, and the same
                        // positions are then used for every row.
                        int successColumn = resultsMetadata.IndexOf("Success", null);
                        int errorStatusColumn = resultsMetadata.IndexOf("ErrorStatusCode", null);
                        int errorMessageColumn = resultsMetadata.IndexOf("ErrorMessage", null);
                        // -1 marks that no key column is known, and rows then get no Id entry.
                        int idColumn = ErrorContext.IsEmpty(keyColumn) ? -1 : resultsMetadata.IndexOf(keyColumn, null);
                        while (res.Next())
                        {
                            Item row = ApiRequestFactory.CreateRow();
                            if (idColumn > -1)
                                row.AddEntry("Id", (string)res.GetValue(idColumn, 16));
                            row.AddEntry("Batch", batchId);
                            row.AddEntry("Operation", queryType);
                            // Only rows whose Success value is false get the same Message rule as
                            // the in-memory path.
                            if (!(bool)res.GetValue(successColumn, 3))
                            {
                                String errorMessage = (string)res.GetValue(errorMessageColumn, 16);
                                String errorStatus = (string)res.GetValue(errorStatusColumn, 16);
                                if (!ErrorContext.IsEmpty(errorMessage))
                                {
                                    String errorMsg = ErrorContext.IsEmpty(errorStatus) ? "FAILED" : errorStatus + ":" + errorMessage;
                                    row.AddEntry("Message", errorMsg);
                                }
                            }
                            results.Add(row);
                        }
                    }
                    finally
                    {
                        // The reader is closed on every exit from the loop. Errors from Close are
                        // ignored so they cannot replace the loop's own result or exception.
                        try
                        {
                            res.Close();
                        }
                        catch (System.Exception)
                        {
                        }
                    }
                }
            }

            return results;
        }

        /// <summary>
        /// Returns one row for each index column in a catalog/schema/tableName
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <param name="schemaName">The schema pattern to limit which entries to return, null to not limit</param>
        /// <param name="tableName">The table pattern to limit which entries to return, null to not limit</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetIndexes(String catalogName, String schemaName, String tableName)
        {
            IndexInfoList indexes = null;
            // Errors from the connection are not caught here, so they propagate to ExecuteQuery's
            // caller.
            indexes = connection.GetIndexes(catalogName, schemaName, tableName);

            // Same local filtering as GetTables, using the stored schema and table fields.
            if (ErrorContext.OneLevelUnwrap(schema, null) && schema != null)
                indexes.ApplyFilter(5, schema, "SchemaName");
            if (ErrorContext.OneLevelUnwrap(table, null) && table != null)
                indexes.ApplyFilter(5, table, "TableName");

            ExpressionList<Item> results = new ExpressionList<Item>();
            for (int index = 0; index < indexes.Count(); index++)
            {
                IndexInfo idx = indexes.GetIndex(index);
                Item row = ApiRequestFactory.CreateRow();

                row.AddEntry("CatalogName", idx.GetCatalogName());
                row.AddEntry("SchemaName", idx.GetSchemaName());
                row.AddEntry("TableName", idx.GetTableName());
                row.AddEntry("IndexName", idx.GetIndexName());
                row.AddEntry("ColumnName", idx.GetColumnName());
                // Booleans and numbers are turned into text with Convert.ToString, so a true value
                // becomes True.
                row.AddEntry("IsUnique", Convert.ToString(idx.GetIsUnique()));
                row.AddEntry("IsPrimary", Convert.ToString(idx.GetIsprimary()));
                row.AddEntry("Type", Convert.ToString(idx.GetType()));
                row.AddEntry("SortOrder", idx.GetSortOrder());
                row.AddEntry("Ordinal_Position", Convert.ToString(idx.GetOrdinal()));
                results.Add(row);
            }
            return results;
        }

        /// <summary>
        /// Returns view-related information about each view in a catalog/schema.
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <param name="schemaName">The schema pattern to limit which entries to return, null to not limit</param>
        /// <param name="tableName">The view pattern to limit which entries to return, null to not limit</param>
        /// <param name="customCols">The column descriptions for the 'CustomizedSysViews' config value</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetViews(String catalogName, String schemaName, String tableName, ExpressionList<ExtraColumnSpec> customCols)
        {
            // Views are requested directly. Unlike GetTables, connection errors are not wrapped
            // here.
            TableInfoList tables = connection.GetViews(catalogName, schemaName, tableName);

            if (ErrorContext.OneLevelUnwrap(schema, null) && schema != null)
                tables.ApplyFilter(5, schema, "SchemaName");
            if (ErrorContext.OneLevelUnwrap(table, null) && table != null)
                tables.ApplyFilter(5, table, "TableName");

            ExpressionList<Item> results = new ExpressionList<Item>();

            for (int index = 0; index < tables.Count(); index++)
            {
                Item row = ApiRequestFactory.CreateRow();
                TableInfo tableInfo = tables.GetTable(index);
                row.AddEntry("CatalogName", tableInfo.GetCatalogName());
                row.AddEntry("SchemaName", tableInfo.GetSchemaName());
                row.AddEntry("TableName", tableInfo.GetTableName());
                row.AddEntry("TableType", tableInfo.GetTableType());
                row.AddEntry("Description", tableInfo.GetRemark());
                // The type is forced to VIEW, so IsUpdateable is false unless the view's extra
                // info says otherwise.
                row.AddEntry("IsUpdateable", GetIsUpdateable(tableInfo, "VIEW"));

                if (customCols != null)
                {
                    for (int i = 0; i < customCols.GetCount(); i++)
                    {
                        ExtraColumnSpec c = customCols.ItemAt(i);
                        row.AddEntry(c.OutputName, tableInfo.GetExtraInfo(c.SourceKey));
                    }
                }

                results.Add(row);
            }
            return results;
        }

        /// <summary>
        /// Returns one row for each table and view in a catalog/schema.
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <param name="schemaName">The schema pattern to limit which entries to return, null to not limit</param>
        /// <param name="tableName">The table pattern to limit which entries to return, null to not limit</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetTablesViews(String catalogName, String schemaName, String tableName)
        {
            // The combined listing is filtered locally the same way as GetTables.
            TableInfoList tables = connection.GetTablesAndViews(catalogName, schemaName, tableName, false);

            if (ErrorContext.OneLevelUnwrap(schema, null) && schema != null)
                tables.ApplyFilter(5, schema, "SchemaName");
            if (ErrorContext.OneLevelUnwrap(table, null) && table != null)
                tables.ApplyFilter(5, table, "TableName");

            // SortTables defaults to true here, and the value is read from the connection's
            // configuration.
            if (connection.GetConfigAsBoolean(DbOptions.SortTables, true))
                tables.Sort();

            ExpressionList<Item> results = new ExpressionList<Item>();

            for (int index = 0; index < tables.Count(); index++)
            {
                // Rows are positional: values must be added in the same order as the columns
                // declared in Sys_TablesViews, because tablesViewsColumnIndex maps column names to
                // these positions.
                ObjectList row = new ObjectList(tablesViewsColumnIndex.Count());
                TableInfo tableInfo = tables.GetTable(index);
                row.Add(tableInfo.GetCatalogName());
                row.Add(tableInfo.GetSchemaName());
                row.Add(tableInfo.GetTableName());
                row.Add(tableInfo.GetTableType());
                row.Add(tableInfo.GetRemark());
                row.Add(GetIsUpdateable(tableInfo, null));

                // For a row whose type is TABLE, table custom columns get values and view custom
                // columns get null; for any other type it is the reverse. Each row therefore holds
                // one slot for every custom column of both kinds.
                bool isTable = ErrorContext.EqualsIC("TABLE", tableInfo.GetTableType());
                if (customTableColumns != null)
                {
                    for (int i = 0; i < customTableColumns.GetCount(); i++)
                    {
                        ExtraColumnSpec c = customTableColumns.ItemAt(i);
                        row.Add(isTable ? tableInfo.GetExtraInfo(c.SourceKey) : null);
                    }
                }
                if (customViewColumns != null)
                {
                    for (int i = 0; i < customViewColumns.GetCount(); i++)
                    {
                        ExtraColumnSpec c = customViewColumns.ItemAt(i);
                        row.Add(isTable ? null : tableInfo.GetExtraInfo(c.SourceKey));
                    }
                }
                // The row is wrapped together with the shared name-to-position map, rather than
                // built from named entries as in the other builders.
                results.Add(new ResultRowSet(new ResultRowName("", new RowDefinition(false, tablesViewsColumnIndex, row, (ObjectList)null)), true));
            }
            return results;
        }

        /// <summary>
        /// Returns one row for each column of the matching tables.
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <param name="schemaName">The schema pattern to limit which entries to return, null to not limit</param>
        /// <param name="tableName">The table pattern to limit which entries to return, null to not limit</param>
        /// <param name="columnName">The column pattern to limit which results to return, null to not limit.</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetColumns(String catalogName, String schemaName, String tableName, String columnName, int options, bool includePseudoColumns, ExpressionList<ExtraColumnSpec> customCols)
        {
            ColumnSet columns = new ColumnSet();
            // Mode 1 (any value below 2) uses the connection's detailed listing with pseudo
            // columns requested. Modes 2 and above use GetColumnSet, and the key test for mode 3
            // below works on that set.
            if (options < 2)
            {
                ColumnQueryOptions cOpts = new ColumnQueryOptions();
                cOpts.enhancedSQL = true;
                cOpts.getColumns = false;
                cOpts.pseudo = true;

                // ShowAPICallColumn is off by default, and enabling it only sets one more flag on
                // the listing request.
                if (connection.BoolConfig("ShowAPICallColumn", false))
                {
                    cOpts.showAPICall = true;
                }

                // A failed listing is logged and leaves columns as the empty set created above, so
                // the query returns no rows instead of failing.
                try
                {
                    ColumnInfo[] infos = connection.GetColumns(catalogName, schemaName, tableName, cOpts);
                    columns = new ColumnSet(infos);
                }
                catch (System.Exception e)
                {
                    connection.LogError(ChecksumException.GetStackTrace(e), 1);
                }
            }
            else
            {
                try
                {
                    columns = connection.GetColumnSet(catalogName, schemaName, tableName);
                }
                catch (System.Exception e)
                {
                    connection.LogError(ChecksumException.GetStackTrace(e), 1);
                }
            }

            // Beyond schema and table, the stored column field is also applied as a local filter
            // when OneLevelUnwrap reports true for it.
            if (ErrorContext.OneLevelUnwrap(schema, null) && schema != null)
                columns.ApplyFilter(5, schema, "SchemaName");
            if (ErrorContext.OneLevelUnwrap(table, null) && table != null)
                columns.ApplyFilter(5, table, "TableName");
            if (ErrorContext.OneLevelUnwrap(column, null) && column != null)
                columns.ApplyFilter(5, column, "ColumnName");

            // The PseudoColumns connection property is parsed for this table. In the default case
            // it decides which pseudo columns are exposed.
            String pcs = connection.GetConnectionProperty("PseudoColumns");
            ExpressionList<PseudoColumnInfo> pc = ColumnFactory.ParsePseudoColumns(pcs, tableName);

            ExpressionList<Item> results = new ExpressionList<Item>();

            for (int index = 0; index < columns.Count(); index++)
            {
                Item row = ApiRequestFactory.CreateRow();

                ColumnInfo columnInfo = columns.GetColumn(index);

                bool isPseudoColumn = ErrorContext.ToBoolean(columnInfo.GetExtraInfo("IsPseudoColumn"), false);
                // With includePseudoColumns set, only pseudo columns are kept. Otherwise a pseudo
                // column is kept only if PseudoColumns lists it for this table. For example, with
                // PseudoColumns empty, a normal column passes and every pseudo column is skipped.
                if (includePseudoColumns)
                {
                    if (!isPseudoColumn) continue;
                }
                else if (isPseudoColumn && !ColumnFactory.ContainsPseudoColumn(pc, columnInfo.GetColumnName()))
                    continue;

                // Mode 3 keeps only the columns that the set reports as keys at that position.
                if (options == 3 && !((ColumnSetFilter)(object)columns).IsKeyAt(index))
                {
                    continue;
                }
                // A non-null columnName must match exactly, ignoring case. With a null columnName,
                // every column remaining after the filters above is kept.
                if (columnName != null && !ErrorContext.EqualsIC(columnName, columns.GetColumnName(index)))
                {
                    continue;
                }

                row.AddEntry("CatalogName", columnInfo.GetCatalogName());
                row.AddEntry("SchemaName", columnInfo.GetSchemaName());
                row.AddEntry("TableName", columnInfo.GetTableName());
                row.AddEntry("ColumnName", columnInfo.GetColumnName());

                int datatype = columnInfo.GetDataType();

                row.AddEntry("DataType", Convert.ToString(datatype));

                // The extension's name wins. DataTypeNames derives a name from the numeric type
                // only when the extension is absent or returns an empty name.
                String datatypeName = null;

                if (dataTypeExtension != null)
                {
                    datatypeName = dataTypeExtension.GetDataTypeName(columnInfo);
                }

                if (ErrorContext.IsEmpty(datatypeName))
                {
                    datatypeName = DataTypeNames.GetName(datatype);
                }

                row.AddEntry("DataTypeName", datatypeName);

                // Length, NumericScale and NumericPrecision are written only when their value is 0
                // or more; -1 leaves the entry out of the row.
                if (columnInfo.GetColumnSize() > -1)
                    row.AddEntry("Length", Convert.ToString(columnInfo.GetColumnSize()));
                if (columnInfo.GetScale() > -1)
                    row.AddEntry("NumericScale", Convert.ToString(columnInfo.GetScale()));
                row.AddEntry("IsNullable", Convert.ToString(columnInfo.GetIsNullable()));
                row.AddEntry("Description", columnInfo.GetDescription());
                row.AddEntry("Ordinal", Convert.ToString(columnInfo.GetOrdinal()));
                row.AddEntry("IsAutoIncrement", Convert.ToString(columnInfo.GetIsAutoIncrement()));
                row.AddEntry("IsGeneratedColumn", Convert.ToString(columnInfo.GetIsDbGenerated()));
                row.AddEntry("IsOwnedByDb", Convert.ToString(columnInfo.GetIsOwnedByDB()));
                row.AddEntry("IsReadOnly", Convert.ToString(columnInfo.GetIsReadonly()));
                row.AddEntry("IsKey", Convert.ToString(columnInfo.GetIsKey()));
                // PrimaryKeyName is copied from the column's extra info only for key columns.
                if (columnInfo.GetIsKey())
                {
                    row.AddEntry("PrimaryKeyName", columnInfo.GetExtraInfo("PrimaryKeyName"));
                }
                // IsArray and IsPseudoColumn are written as lower-case true or false, unlike the
                // Convert.ToString values above.
                bool isArray = ErrorContext.ToBoolean(columnInfo.GetExtraInfo("IsArray"), false);
                row.AddEntry("IsArray", isArray ? "true" : "false");
                row.AddEntry("IsPseudoColumn", isPseudoColumn ? "true" : "false");
                if (columnInfo.GetPrecision() > -1)
                    row.AddEntry("NumericPrecision", Convert.ToString(columnInfo.GetPrecision()));

                // Custom columns read the column's extra info under each SourceKey and write it as
                // each OutputName.
                if (customCols != null)
                {
                    for (int i = 0; i < customCols.GetCount(); i++)
                    {
                        ExtraColumnSpec c = customCols.ItemAt(i);
                        row.AddEntry(c.OutputName, columnInfo.GetExtraInfo(c.SourceKey));
                    }
                }

                row.AddEntry("IsHidden", Convert.ToString(columnInfo.GetIsHidden()));
                // In mode 3 the key flags are written as fixed values, matching the key-only
                // filter above.
                if (options == 3)
                {
                    row.AddEntry("IsKey", "true");
                    row.AddEntry("IsForeignKey", "false");
                }

                results.Add(row);
            }
            return results;
        }

        /// <summary>
        /// Returns the primary key and/or foreign key columns of one table.
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <param name="schemaName">The schema pattern to limit which entries to return, null to not limit</param>
        /// <param name="tableName">The table pattern to limit which entries to return, null to not limit</param>
        /// <param name="columnName">The column pattern to limit which results to return, null to not limit.</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetKeyColumns(String catalogName, String schemaName, String tableName, String columnName, int options, bool includePseudoColumns, ExpressionList<ExtraColumnSpec> customCols)
        {
            ExpressionList<Item> result;
            // Mode 4 returns imported foreign keys only, mode 3 returns primary keys only, and any
            // other mode returns the primary keys followed by the imported foreign keys.
            if (options == 4)
            {
                result = GetForeignKeys(catalogName, schemaName, tableName, columnName, 5, includePseudoColumns, customCols);
            }
            else if (options == 3)
            {
                result = GetPrimaryKeys(catalogName, schemaName, tableName);
            }
            else
            {
                result = GetPrimaryKeys(catalogName, schemaName, tableName);
                // Primary key rows come first; foreign key rows are appended to the same list.
                result.AddRange((ICollection<Item>)GetForeignKeys(catalogName, schemaName, tableName, columnName, 5, includePseudoColumns, customCols));
            }
            return result;
        }

        /// <summary>
        /// Returns the primary key columns of one table.
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <param name="schemaName">The schema pattern to limit which entries to return, null to not limit</param>
        /// <param name="tableName">The table pattern to limit which entries to return, null to not limit</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetPrimaryKeys(String catalogName, String schemaName, String tableName)
        {
            // Errors from GetColumnSet are not caught here, unlike in the column listing, so they
            // reach the caller.
            ColumnSet columns = connection.GetColumnSet(catalogName, schemaName, tableName);
            ColumnSet keys = new ColumnSet();
            ColumnInfo[] infos = columns.ToArray();
            // Only columns flagged as keys are kept, in the order the set lists them.
            for (int r = 0; r < infos.Length; r++)
            {
                if (infos[r].GetIsKey())
                {
                    keys.Add(infos[r]);
                }
            }

            return OnlyPrimaryKeyRows(keys.ToArray());
        }

        /// <summary>
        /// Returns the foreign key constraints that reference or are referenced by one table's columns. 
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <param name="schemaName">The schema pattern to limit which entries to return, null to not limit</param>
        /// <param name="tableName">The table pattern to limit which entries to return, null to not limit</param>
        /// <param name="columnName">The column pattern to limit which results to return, null to not limit.</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetForeignKeys(String catalogName, String schemaName, String tableName, String columnName, int options, bool includePseudoColumns, ExpressionList<ExtraColumnSpec> customCols)
        {
            ForeignKeyInfo[] keys = new ForeignKeyInfo[0];
            ExpressionList<Item> result;
            // Mode 6 asks the connection for listing kind 2 and labels the rows
            // FOREIGNKEY_TYPE_EXPORT. Any other mode uses kind 1 and FOREIGNKEY_TYPE_IMPORT.
            if (options == 6)
            {
                try
                {
                    keys = connection.GetForeignKeys(catalogName, schemaName, tableName, 2);
                }
                catch (System.Exception e)
                {
                    // A failure is logged and leaves keys as the empty array, so the result is an
                    // empty list.
                    connection.LogError(ChecksumException.GetStackTrace(e), 1);
                }
                result = OnlyForeignKeyRows(keys, "FOREIGNKEY_TYPE_EXPORT");
            }
            else
            {
                try
                {
                    keys = connection.GetForeignKeys(catalogName, schemaName, tableName, 1);
                }
                catch (System.Exception e)
                {
                    connection.LogError(ChecksumException.GetStackTrace(e), 1);
                }
                result = OnlyForeignKeyRows(keys, "FOREIGNKEY_TYPE_IMPORT");
            }
            return result;
        }

        /// <summary>
        /// Returns the name and other info about the stored procedures in the specified catalog/schema
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <param name="schemaName">The schema pattern to limit which entries to return, null to not limit</param>
        /// <param name="procedureName">The procedure pattern to limit which entries to return, null to not limit</param>
        /// <param name="procedureType">The procedure type to limit which entries to return, null to not limit</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetProcedures(String catalogName, String schemaName, String procedureName, String procedureType)
        {
            ProcedureInfoList procedures = connection.GetProcedures(catalogName, schemaName, procedureName, false);

            // The stored schema and procedure fields filter locally, like the table builders. A
            // non-empty procedureType is applied as given, since ExecuteQuery never unwraps it.
            if (ErrorContext.OneLevelUnwrap(schema, null) && schema != null)
                procedures.ApplyFilter(5, schema, "SchemaName");
            if (ErrorContext.OneLevelUnwrap(procedure, null) && procedure != null)
                procedures.ApplyFilter(5, procedure, "ProcedureName");
            if (!ErrorContext.IsEmpty(procedureType))
                procedures.ApplyFilter(5, procedureType, "ProcedureType");

            ExpressionList<Item> results = new ExpressionList<Item>();

            // Each procedure becomes one row with five entries, in the same order as the
            // Sys_Procedures layout.
            for (int index = 0; index < procedures.Count(); index++)
            {
                Item row = ApiRequestFactory.CreateRow();
                SpInfo sp = procedures.GetProcedure(index);

                row.AddEntry("CatalogName", sp.GetCatalogName());
                row.AddEntry("SchemaName", sp.GetSchemaName());
                row.AddEntry("ProcedureName", sp.GetProcedureName());
                row.AddEntry("Description", sp.GetDescription());
                row.AddEntry("ProcedureType", sp.GetProcedureType());

                results.Add(row);
            }
            return results;
        }

        /// <summary>
        /// Returns the parameters/return values for the specified catalog/schema/procedure/column
        /// </summary>
        /// <param name="catalogName">The catalog pattern to limit which entries to return, null to not limit</param>
        /// <param name="schemaName">The schema pattern to limit which entries to return, null to not limit</param>
        /// <param name="procedureName">The procedure pattern to limit which entries to return, null to not limit</param>
        /// <param name="columnName">The column pattern to limit which results to return, null to not limit.</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetParameters(String catalogName, String schemaName, String procedureName, String columnName)
        {
            // The stored schema, procedure and column fields filter locally first. The plain
            // ColumnName value from the WHERE clause is then applied as one more filter whenever
            // it is non-empty.
            ParameterInfoList parms = connection.GetProcedureParameters(catalogName, schemaName, procedureName);

            if (ErrorContext.OneLevelUnwrap(schema, null) && schema != null)
                parms.ApplyFilter(5, schema, "SchemaName");
            if (ErrorContext.OneLevelUnwrap(procedure, null) && procedure != null)
                parms.ApplyFilter(5, procedure, "ProcedureName");
            if (ErrorContext.OneLevelUnwrap(column, null) && column != null)
                parms.ApplyFilter(5, column, "ColumnName");
            if (!ErrorContext.IsEmpty(columnName))
                parms.ApplyFilter(5, columnName, "ColumnName");

            ExpressionList<Item> results = new ExpressionList<Item>();

            for (int index = 0; index < parms.Count(); index++)
            {
                Item row = ApiRequestFactory.CreateRow();

                SpParameterInfo param = parms.GetParameter(index);

                row.AddEntry("CatalogName", param.GetCatalogName());
                row.AddEntry("SchemaName", param.GetSchemaName());
                row.AddEntry("ProcedureName", param.GetProcedureName());
                // The parameter's name is written under ColumnName, the name that the
                // Sys_ProcedureParameters layout uses.
                row.AddEntry("ColumnName", param.GetParameterName());

                // Direction holds the numeric parameter type converted to text.
                row.AddEntry("Direction", Convert.ToString(param.GetParamType()));
                row.AddEntry("DataType", Convert.ToString(param.GetDataType()));
                row.AddEntry("DataTypeName", param.GetDataTypeName());

                row.AddEntry("NumericPrecision", Convert.ToString(param.GetPrecision()));
                row.AddEntry("Length", Convert.ToString(param.GetColumnSize()));
                // The entry name is the same as the column declared in Sys_ProcedureParameters, so
                // the two must change together.
                row.AddEntry("NumbericScale", Convert.ToString(param.GetScale()));
                row.AddEntry("IsNullable", Convert.ToString(param.GetIsNullable()));
                row.AddEntry("IsRequired", Convert.ToString(param.GetIsRequired()));

                bool isArray = ErrorContext.ToBoolean(param.GetExtraInfo("IsArray"), false);
                row.AddEntry("IsArray", isArray ? "true" : "false");

                row.AddEntry("Description", param.GetDescription());
                row.AddEntry("Ordinal", Convert.ToString(param.GetOrdinal()));

                results.Add(row);
            }
            return results;
        }

        /// <summary>
        /// Rows come from the process-wide QueryStatsRepository, not from the connection. Each
        /// RunningQuery becomes one row through ToDataRow.
        /// </summary>
        private ExpressionList<Item> GetStatistics(String connectionId, String id)
        {
            ExpressionList<Item> results = new ExpressionList<Item>();

            RunningQuery[] stats = QueryStatsRepository.GetQueries(connectionId, id);
            for (int i = 0; i < stats.Length; i++)
            {
                results.Add(ToDataRow(stats[i]));
            }
            return results;
        }

        private ExpressionList<Item> GetSyncs(string query)
        {
            ExpressionList<Item> results = new ExpressionList<Item>();

            SqlReplicateStatement rep = null;
            // A non-empty Query value is parsed as SQL, and its replicate statement becomes the
            // filter; with no value, Populate receives null.
            if (!ErrorContext.IsEmpty(query))
                rep = SqlParser.Parse(query).GetReplicate();

            // The status manager is obtained for this connection and its handle, filled once, and
            // then read row by row with Next.
            ReplicationStatus manager = ReplicationStatus.Get(connection, connection.GetHandle());
            manager.Populate(rep);

            while (manager.Next())
            {
                Item row = ApiRequestFactory.CreateRow();
                row.AddEntry("ReplicateId", manager.GetReplicateId());
                row.AddEntry("Query", manager.GetQuery());
                row.AddEntry("Source", manager.GetSource());
                row.AddEntry("Destination", manager.GetDestination());
                row.AddEntry("Other", manager.GetOther());
                // Timestamps are added only when present, formatted in UTC with the
                // yyyy-MM-dd'T'HH:mm:ssZ pattern. Info and Status are likewise left out when null.
                if (manager.GetLastModTime() != null)
                    row.AddEntry("LastModTime", manager.GetLastModTime().ToUTCString("yyyy-MM-dd'T'HH:mm:ssZ"));
                if (manager.GetLastRunTime() != null)
                    row.AddEntry("LastRunTime", manager.GetLastRunTime().ToUTCString("yyyy-MM-dd'T'HH:mm:ssZ"));
                row.AddEntry("AffectedRows", Convert.ToString(manager.GetAffectedRows()));
                if (manager.GetInfo() != null)
                    row.AddEntry("Info", manager.GetInfo());
                if (manager.GetStatus() != null)
                    row.AddEntry("Status", manager.GetStatus());

                results.Add(row);
            }
            return results;
        }

        /// <summary>
        /// Builds one sys_querystats row. IsRunning is written as lower-case true or false, and
        /// StartTime uses the yyyy-MM-dd HH:mm:ss pattern in UTC, or null when missing.
        /// </summary>
        private static Item ToDataRow(RunningQuery stat)
        {
            Item row = ApiRequestFactory.CreateRow();
            row.AddEntry("Id", stat.Id);
            row.AddEntry("ConnectionId", stat.ConnectionId);
            row.AddEntry("Sql", stat.Sql);
            row.AddEntry("IsRunning", stat.IsRunning ? "true" : "false");
            row.AddEntry("StartTime", stat.StartTime == null ? null : stat.StartTime.ToUTCString("yyyy-MM-dd HH:mm:ss"));
            row.AddEntry("AffectedRows", Convert.ToString(stat.AffectedRows));

            return row;
        }

        private ColumnSet Sys_Catalogs()
        {
            // Each Sys_* method builds its column list once under columnsLock. Later calls copy
            // the cached list into a new ColumnSet.
            lock (columnsLock)
            {
                if (catalogColumns == null)
                {
                    catalogColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    catalogColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_catalogs", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    // Custom catalog specs must be parsed before the loop below reads them.
                    // GetCatalogs depends on the same parse, because it reads customCatalogColumns
                    // directly.
                    InitializeSysCatalogsColumnNames();
                    if (customCatalogColumns != null)
                    {
                        for (int i = 0; i < customCatalogColumns.GetCount(); i++)
                        {
                            // Custom columns continue the ordinal count after CatalogName, so the
                            // first custom column gets ordinal 1.
                            catalogColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_catalogs", customCatalogColumns.ItemAt(i).OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                        }
                    }
                }
            }
            ColumnSet result = new ColumnSet(catalogColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Two fixed columns, matching the two entries that GetSchemas writes.
        /// </summary>
        private ColumnSet Sys_Schemas()
        {
            lock (columnsLock)
            {
                if (schemaColumns == null)
                {
                    schemaColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    schemaColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_schemas", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    schemaColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_schemas", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(schemaColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        private ColumnSet Sys_TablesViews()
        {
            lock (columnsLock)
            {
                if (tablesViewsColumns == null)
                {
                    tablesViewsColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    tablesViewsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tablesviews", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesViewsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tablesviews", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesViewsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tablesviews", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesViewsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tablesviews", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tablesViewsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tablesviews", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    // The first six columns must stay in this order, because GetTablesViews adds
                    // its values by position.
                    tablesViewsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tablesviews", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));

                    // GetCommonTableViewColumns also parses the table and view custom lists, which
                    // GetTablesViews later reads on its own.
                    customTableViewColumns = GetCommonTableViewColumns();
                    if (customTableViewColumns != null)
                    {
                        for (int i = 0; i < customTableViewColumns.GetCount(); i++)
                        {
                            tablesViewsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tablesviews", customTableViewColumns.ItemAt(i).OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                        }
                    }

                    // The index is built from the final ordinal count. With no custom columns,
                    // ordinal is 6 and the map sends catalogname to 0 through isupdateable to 5.
                    tablesViewsColumnIndex = new ObjectMap();
                    for (int i = 0; i < ordinal; i++)
                    {
                        tablesViewsColumnIndex.Put(tablesViewsColumns.ItemAt(i).GetColumnName().ToLower(), i);
                    }
                }
            }
            ColumnSet result = new ColumnSet(tablesViewsColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        private ColumnSet Sys_Tables()
        {
            lock (columnsLock)
            {
                if (tableColumns == null)
                {
                    tableColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    tableColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tables", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tableColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tables", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tableColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tables", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tableColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tables", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    tableColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tables", "Description", "512", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
                    // The table custom specs must be parsed before the loop below reads them;
                    // GetTables and GetTablesViews read the same list.
                    InitializeSysTablesColumnNames();
                    if (customTableColumns != null)
                    {
                        for (int i = 0; i < customTableColumns.GetCount(); i++)
                        {
                            tableColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_tables", customTableColumns.ItemAt(i).OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                        }
                    }
                }
            }
            ColumnSet result = new ColumnSet(tableColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        private ColumnSet Sys_Views()
        {
            lock (columnsLock)
            {
                if (viewColumns == null)
                {
                    viewColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    viewColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_views", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_views", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_views", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_views", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_views", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    viewColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_views", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    // Same pattern as Sys_Tables, with one added IsUpdateable column before any
                    // custom columns.
                    InitializeSysViewsColumnNames();
                    if (customViewColumns != null)
                    {
                        for (int i = 0; i < customViewColumns.GetCount(); i++)
                        {
                            viewColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_views", customViewColumns.ItemAt(i).OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                        }
                    }
                }
            }
            ColumnSet result = new ColumnSet(viewColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Ten fixed columns, whose names match the entries GetInformation writes from the provider
        /// settings.
        /// </summary>
        private ColumnSet Sys_Information()
        {
            lock (columnsLock)
            {
                if (informationColumns == null)
                {
                    informationColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "Product", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "Version", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "Datasource", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "NodeId", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "HelpURL", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "License", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "Location", "4096", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "Environment", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "DataSyncVersion", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    informationColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_information", "DataSyncCategory", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(informationColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        private ColumnSet Sys_TableColumns()
        {
            lock (columnsLock)
            {
                if (tableColumnColumns == null)
                {
                    tableColumnColumns = new ExpressionList<ColumnInfo>();
                    // The custom list must be parsed before AddColumnDefinitions appends it; the
                    // column builder reads the same list for sys_tablecolumns.
                    InitializeSysTableColumnsColumnNames();
                    AddColumnDefinitions(tableColumnColumns, "EvdeFen", "GoogleSheets", "sys_tablecolumns", customTableColumnColumns);
                }
            }
            ColumnSet result = new ColumnSet(tableColumnColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        private ColumnSet Sys_ViewColumns()
        {
            lock (columnsLock)
            {
                if (viewColumnColumns == null)
                {
                    viewColumnColumns = new ExpressionList<ColumnInfo>();
                    // Same order requirement as Sys_TableColumns, using the view custom specs.
                    InitializeSysViewColumnsColumnNames();
                    AddColumnDefinitions(viewColumnColumns, "EvdeFen", "GoogleSheets", "sys_viewcolumns", customViewColumnColumns);
                }
            }
            ColumnSet result = new ColumnSet(viewColumnColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Shared by the table-column and view-column layouts. It adds 19 fixed columns with
        /// ordinals 0 to 18, then one string column per custom spec starting at ordinal 19.
        /// </summary>
        private static void AddColumnDefinitions(ExpressionList<ColumnInfo> columns, string catalog, string schema, string table, ExpressionList<ExtraColumnSpec> customCols)
        {
            int ordinal = 0;
            columns.Add(ColumnFactory.Create(catalog, schema, table, "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "NumericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "Description", "1024", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "IsAutoIncrement", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "IsGeneratedColumn", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "IsReadOnly", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "IsHidden", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            columns.Add(ColumnFactory.Create(catalog, schema, table, "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            // Only the IsPseudoColumn column carries extra info marking itself as a pseudo column;
            // it is created through CreateWithExtraInfo for that reason.
            ObjectMap extraInfo = new ObjectMap();
            extraInfo.Put("IsPseudoColumn", "true");
            columns.Add(ColumnFactory.CreateWithExtraInfo(catalog, schema, table, "IsPseudoColumn", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false, false, null, extraInfo));

            if (customCols != null)
            {
                for (int i = 0; i < customCols.GetCount(); i++)
                {
                    columns.Add(ColumnFactory.Create(catalog, schema, table, customCols.ItemAt(i).OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
        }

        /// <summary>
        /// Four columns, named after the entries that GetIdentities writes.
        /// </summary>
        private ColumnSet Sys_Identity()
        {
            lock (columnsLock)
            {
                if (identityColumns == null)
                {
                    identityColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    identityColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_identity", "Id", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    identityColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_identity", "Batch", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    identityColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_identity", "Operation", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    identityColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_identity", "Message", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(identityColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Ten columns, in the order of the entries that GetIndexes writes.
        /// </summary>
        private ColumnSet Sys_Indexes()
        {
            lock (columnsLock)
            {
                if (indexColumns == null)
                {
                    indexColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "IndexName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "ColumnName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "IsUnique", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "IsPrimary", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "Type", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "SortOrder", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    indexColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_indexes", "Ordinal_Position", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(indexColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Five columns, in the order of the entries that GetProcedures writes.
        /// </summary>
        private ColumnSet Sys_Procedures()
        {
            lock (columnsLock)
            {
                if (procedureColumns == null)
                {
                    procedureColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    procedureColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedures", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedures", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedures", "ProcedureName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedures", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedures", "ProcedureType", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(procedureColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Fifteen columns, named after the entries that GetParameters writes, including
        /// NumbericScale.
        /// </summary>
        private ColumnSet Sys_ProcedureParameters()
        {
            lock (columnsLock)
            {
                if (procedureParameterColumns == null)
                {
                    procedureParameterColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "ProcedureName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "Direction", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "NumbericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "IsRequired", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    procedureParameterColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_procedureparameters", "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(procedureParameterColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Sys_KeyColumns and Sys_ForeignKeys declare the same twelve names in the same order.
        /// These are the names used by the entries that OnlyPrimaryKeyRows and OnlyForeignKeyRows
        /// write.
        /// </summary>
        private ColumnSet Sys_KeyColumns()
        {
            lock (columnsLock)
            {
                if (keyColumnColumns == null)
                {
                    keyColumnColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    keyColumnColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(keyColumnColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        private ColumnSet Sys_ForeignKeys()
        {
            lock (columnsLock)
            {
                if (foreignKeyColumns == null)
                {
                    foreignKeyColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    foreignKeyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(foreignKeyColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Ten columns. The session rows synthesized in ExecuteQuery supply values in this order,
        /// followed by a trailing PropertyName.
        /// </summary>
        private ColumnSet Sys_Connection_Properties()
        {
            lock (columnsLock)
            {
                if (connectionPropertyColumns == null)
                {
                    connectionPropertyColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "ShortDescription", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "Type", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "Values", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "Default", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "Category", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "Required", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "Value", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "IsSessionProperty", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    connectionPropertyColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_connection_props", "IsSensitive", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(connectionPropertyColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// NAME and VALUE are upper-case, matching the entries written by GetSysSQLInfoDataRow.
        /// </summary>
        private ColumnSet Sys_SQLInfo()
        {
            lock (columnsLock)
            {
                if (sqlInfoColumns == null)
                {
                    sqlInfoColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    sqlInfoColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_sqlinfo", "NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    sqlInfoColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_sqlinfo", "VALUE", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(sqlInfoColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Six columns, named after the entries that ToDataRow writes.
        /// </summary>
        private ColumnSet Sys_QueryStats()
        {
            lock (columnsLock)
            {
                if (queryStatsColumns == null)
                {
                    queryStatsColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    queryStatsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_querystats", "Id", "255", ordinal++, "string", true, true, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_querystats", "ConnectionId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_querystats", "Sql", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_querystats", "StartTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_querystats", "IsRunning", "3", ordinal++, "boolean", false, false, null, "", "", "", false, null, false));
                    queryStatsColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_querystats", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(queryStatsColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Ten columns, named after the entries that GetSyncs writes.
        /// </summary>
        private ColumnSet Sys_SyncStatus()
        {
            lock (columnsLock)
            {
                if (syncStatusColumns == null)
                {
                    syncStatusColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "ReplicateId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "Source", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "Destination", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "Query", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "LastModTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "LastRunTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "Status", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "Info", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
                    syncStatusColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_syncstatus", "Other", "4000", ordinal++, "string", true, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(syncStatusColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Name and Value, matching the entries that GetOption writes.
        /// </summary>
        private ColumnSet Sys_Options()
        {
            lock (columnsLock)
            {
                if (optionColumns == null)
                {
                    optionColumns = new ExpressionList<ColumnInfo>();
                    int ordinal = 0;
                    optionColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_options", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                    optionColumns.Add(ColumnFactory.Create("EvdeFen", "GoogleSheets", "sys_options", "Value", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            ColumnSet result = new ColumnSet(optionColumns.ToTypedArray(typeof(ColumnInfo)));
            return result;
        }

        /// <summary>
        /// Gets the name of the first key column of a table.
        /// </summary>
        /// <param name="table">The table to inspect.</param>
        /// <param name="connection">The connection used to list the columns.</param>
        /// <returns>The key column name, or an empty string if there is none.</returns>
        public static string FindKeyColumnName(SqlTable table, IDataConnection connection)
        {
            string result = "";
            try
            {
                // The first column flagged as a key wins, so a table with several key columns
                // reports only the first one. Any exception from the listing is swallowed, and the
                // result is then the empty string.
                if (table != null)
                {
                    ColumnInfo[] columns = connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
                    for (int i = 0; i < columns.Length; i++)
                    {
                        if (columns[i].GetIsKey())
                        {
                            result = columns[i].GetColumnName();
                            break;
                        }
                    }
                }
            }
            catch (System.Exception)
            {
            }
            return result;
        }

        private static ExpressionList<ExtraColumnSpec> ParseCustomColumns(DbOptions option)
        {
            //[metadata name]=[datasource name],...
            String[] columns = ConnectorConfiguration.optionBuilder.GetConfigAsStringArray(option);
            ExpressionList<ExtraColumnSpec> customCols;
            // A missing setting gives an empty list rather than null. Because of that, the
            // Initialize* methods parse each setting at most once per process.
            if (columns == null)
                customCols = new ExpressionList<ExtraColumnSpec>();
            else
            {
                customCols = new ExpressionList<ExtraColumnSpec>();
                foreach (String c in columns)
                {
                    // Each entry must be exactly three tokens: a name, an equals sign and a value.
                    // For Owner=OwnerKey the spec gets OutputName Owner and SourceKey OwnerKey.
                    SqlTokenizer tokenizer = new SqlTokenizer(c);
                    try
                    {
                        String name = tokenizer.NextToken().Value;
                        tokenizer.EnsureNextToken("=");
                        String value = tokenizer.NextToken().Value;
                        // Tokens left after the value make the entry invalid.
                        if (!tokenizer.EOF())
                            throw new ApiException("ParseReference", MessageFormatter.Format("CustomizedSysTableOrViewColumns value is invalid.", new object[0]));
                        // Entries whose name or value is empty are skipped silently.
                        if (!ErrorContext.IsEmpty(name) && !ErrorContext.IsEmpty(value))
                            customCols.Add(new ExtraColumnSpec(name, value));
                    }
                    catch (System.Exception e)
                    {
                        // Every failure, including the invalid-value error above, is rewrapped in
                        // a new ApiException that keeps the cause, so one bad entry aborts parsing
                        // of the whole setting.
                        throw new ApiException("", ErrorContext.GetMessage(e), e);
                    }
                }
            }

            return customCols;
        }

        private ExpressionList<Item> OnlyForeignKeyRows(ForeignKeyInfo[] keys, string foreignKeyType)
        {
            ExpressionList<Item> results = new ExpressionList<Item>();
            for (int i = 0; i < keys.Length; i++)
            {
                ForeignKeyInfo key = keys[i];
                Item row = ApiRequestFactory.CreateRow();
                row.AddEntry("CatalogName", key.GetFkCatalogName());
                row.AddEntry("SchemaName", key.GetFkSchemaName());
                row.AddEntry("TableName", key.GetFkTableName());
                row.AddEntry("ColumnName", key.GetFkColumnName());
                row.AddEntry("IsKey", "false");
                row.AddEntry("IsForeignKey", "true");
                row.AddEntry("PrimaryKeyName", key.GetPkName());
                row.AddEntry("ForeignKeyName", key.GetFkName());
                String pkCatalog = key.GetPkCatalogName();
                // When the key gives no referenced catalog or schema, the connection's own catalog
                // and schema names are used in its place.
                row.AddEntry("ReferencedCatalogName", pkCatalog != null ? pkCatalog : connection.GetCatalogName());
                String pkSchema = key.GetPkSchemaName();
                row.AddEntry("ReferencedSchemaName", pkSchema != null ? pkSchema : connection.GetSchemaName());
                row.AddEntry("ReferencedTableName", key.GetPkTableName());
                row.AddEntry("ReferencedColumnName", key.GetPkColumnName());
                row.AddEntry("ForeignKeyType", foreignKeyType);
                results.Add(row);
            }
            return results;
        }

        private static ExpressionList<Item> OnlyPrimaryKeyRows(ColumnInfo[] keys)
        {
            ExpressionList<Item> results = new ExpressionList<Item>();
            for (int i = 0; i < keys.Length; i++)
            {
                ColumnInfo key = keys[i];
                Item row = ApiRequestFactory.CreateRow();
                row.AddEntry("CatalogName", key.GetCatalogName());
                row.AddEntry("SchemaName", key.GetSchemaName());
                row.AddEntry("TableName", key.GetTableName());
                row.AddEntry("ColumnName", key.GetColumnName());
                row.AddEntry("IsKey", "true");
                row.AddEntry("IsForeignKey", "false");
                String primaryKeyName = key.GetExtraInfo("PrimaryKeyName");
                // PrimaryKeyName is added only when the column's extra info gives a non-empty
                // name.
                if (!ErrorContext.IsEmpty(primaryKeyName))
                    row.AddEntry("PrimaryKeyName", primaryKeyName);
                results.Add(row);
            }
            return results;
        }

        /// <summary>
        /// Keeps rows whose entry for columnName matches. LIKE uses LikeMatcher with the value
        /// turned into a pattern, = compares ignoring case, and any other operator matches nothing.
        /// Rows with no entry are dropped. For example, = with COUNT keeps the row whose NAME is
        /// COUNT.
        /// </summary>
        private static ExpressionList<Item> FilterRows(String columnName, String op, String value, ExpressionList<Item> rows)
        {
            ExpressionList<Item> results = new ExpressionList<Item>();
            for (int i = 0; i < rows.GetCount(); i++)
            {
                Item row = rows.ItemAt(i);
                String rowValue = row.GetEntry(columnName);
                if (rowValue != null)
                {
                    bool matches = false;
                    if (StringHelper.EqualsIgnoreCase(op, "LIKE"))
                    {
                        matches = LikeMatcher.IsMatch(rowValue, ErrorContext.ToLikePattern(value));
                    }
                    else if (op.Equals("="))
                    {
                        matches = StringHelper.EqualsIgnoreCase(rowValue, value);
                    }
                    if (matches)
                        results.Add(row);
                }
            }
            return results;
        }

        private ExpressionList<Item> GetSQLInfo(SqlConditionNode criteria, ConnectionHandle handle)
        {
            ExpressionList<Item> results = GetSQLInfoDataRows(handle);
            // Only a criteria node that is a single SqlCriteria, with a column on the left and
            // both an operator and a right side, is used to filter. Any other criteria returns
            // every row.
            if (criteria is SqlCriteria)
            {
                SqlCriteria crit = (SqlCriteria)criteria;
                if (crit.GetLeft() is SqlGeneralColumn && crit.GetOperatorAsString() != null && crit.GetRight() != null)
                {
                    try
                    {
                        // The right side is evaluated to a string before filtering, and any
                        // failure is rewrapped with the stack trace text as its message.
                        return FilterRows(crit.GetResolvedLeftName(), crit.GetOperatorAsString(), crit.GetRight().Evaluate().GetValueAsString(null), results);
                    }
                    catch (System.Exception e)
                    {
                        throw new ApiException("", ChecksumException.GetStackTrace(e), e);
                    }
                }
            }

            return results;
        }

        private static ExpressionList<Item> GetOptions(SqlConditionNode criteria)
        {
            // Same filtering rule as GetSQLInfo, applied to the option rows; this version is
            // static and needs no connection.
            ExpressionList<Item> results = GetOptions();
            if (criteria is SqlCriteria)
            {
                SqlCriteria crit = (SqlCriteria)criteria;
                if (crit.GetLeft() is SqlGeneralColumn && crit.GetOperatorAsString() != null && crit.GetRight() != null)
                {
                    try
                    {
                        return FilterRows(crit.GetResolvedLeftName(), crit.GetOperatorAsString(), crit.GetRight().Evaluate().GetValueAsString(null), results);
                    }
                    catch (System.Exception e)
                    {
                        throw new ApiException("", ChecksumException.GetStackTrace(e), e);
                    }
                }
            }

            return results;
        }

        /// <summary>
        /// Always a single row, whose values are the provider's default settings under the same
        /// names as the columns.
        /// </summary>
        private ExpressionList<Item> GetInformation()
        {
            ExpressionList<Item> results = new ExpressionList<Item>();

            Item row = ApiRequestFactory.CreateRow();
            row.AddEntry("Product", ProviderSettings.GetDefaultSetting("Product"));
            row.AddEntry("Version", ProviderSettings.GetDefaultSetting("Version"));
            row.AddEntry("Datasource", ProviderSettings.GetDefaultSetting("Datasource"));
            row.AddEntry("NodeId", ProviderSettings.GetDefaultSetting("NodeId"));
            row.AddEntry("HelpURL", ProviderSettings.GetDefaultSetting("HelpURL"));
            row.AddEntry("License", ProviderSettings.GetDefaultSetting("License"));
            row.AddEntry("Location", ProviderSettings.GetDefaultSetting("Location"));
            row.AddEntry("Environment", ProviderSettings.GetDefaultSetting("Environment"));
            row.AddEntry("DataSyncVersion", ProviderSettings.GetDefaultSetting("DataSyncVersion"));
            row.AddEntry("DataSyncCategory", ProviderSettings.GetDefaultSetting("DataSyncCategory"));
            results.Add(row);

            return results;
        }

        /// <summary>
        /// Returns the SQL capabilities of the provider.
        /// </summary>
        /// <param name="handle">The connection used to look up the processing chain.</param>
        /// <returns>An list of rows</returns>
        private ExpressionList<Item> GetSQLInfoDataRows(ConnectionHandle handle)
        {
            ExpressionList<Item> results = new ExpressionList<Item>();
            String aggregates = "";
            // The aggregate list is reported only when the connection supports aggs; otherwise the
            // value is empty.
            if (this.BoolConfig("aggs"))
            {
                aggregates = "AVG, COUNT, MAX, MIN, SUM, DISTINCT";
            }
            results.Add(GetSysSQLInfoDataRow("AGGREGATE_FUNCTIONS", aggregates));
            results.Add(GetSysSQLInfoDataRow("COUNT", this.BoolConfig("count") ? "YES" : "NO"));
            results.Add(GetSysSQLInfoDataRow("IDENTIFIER_QUOTE_OPEN_CHAR", connection.GetConfigAsString(DbOptions.IdentifierOpenQuote, "[")));
            results.Add(GetSysSQLInfoDataRow("IDENTIFIER_QUOTE_CLOSE_CHAR", connection.GetConfigAsString(DbOptions.IdentifierCloseQuote, "]")));
            TextBuilder sb = new TextBuilder();
            // Each separator from the provider is joined with a comma and a space, and an empty
            // string is reported when there are none.
            if (GetSupportedOperatorsFromPoem() != null)
            {
                String[] supportedOperators = GetSupportedOperatorsFromPoem();
                foreach (String supportedOperator in supportedOperators)
                {
                    if (sb.GetLength() > 0)
                    {
                        sb.Append(", ");
                    }
                    sb.Append(supportedOperator);
                }
            }
            results.Add(GetSysSQLInfoDataRow("SUPPORTED_OPERATORS", sb.ToString()));
            String returnSTR2 = "NO";
            // Without groupby support the value is NO. With it, the value is NO_RELATION or
            // EQUALS_SELECT, and groupbycollate appends one more item; for example groupby plus
            // groupbycollate gives EQUALS_SELECT, SQL_GB_COLLATE.
            if (this.BoolConfig("groupby"))
            {
                returnSTR2 = "";
                if (this.BoolConfig("groupbynorelation"))
                {
                    returnSTR2 = "NO_RELATION";
                }
                else
                {
                    returnSTR2 = "EQUALS_SELECT";
                }
                if (this.BoolConfig("groupbycollate"))
                {
                    returnSTR2 = returnSTR2 + ", SQL_GB_COLLATE";
                }
            }
            results.Add(GetSysSQLInfoDataRow("GROUP_BY", returnSTR2));
            String returnSTR3 = "";
            // joins is checked before joinsfull, so when both are supported the shorter list is
            // reported.
            if (this.BoolConfig("joins"))
            {
                returnSTR3 = "LEFT, RIGHT, FULL, INNER";
            }
            else if (this.BoolConfig("joinsfull"))
            {
                returnSTR3 = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
            }
            results.Add(GetSysSQLInfoDataRow("OJ_CAPABILITIES", this.BoolConfig("joins") || this.BoolConfig("joinsfull") ? returnSTR3 : "NO"));
            results.Add(GetSysSQLInfoDataRow("OUTER_JOINS", this.BoolConfig("joins") || this.BoolConfig("joinsfull") ? "YES" : "NO"));
            String returnSTR = "";
            // subqueries is checked before subqueriesfull in the same way as the join lists.
            if (this.BoolConfig("subqueries"))
            {
                returnSTR = "COMPARISON, EXISTS, IN";
            }
            else if (this.BoolConfig("subqueriesfull"))
            {
                returnSTR = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
            }
            results.Add(GetSysSQLInfoDataRow("SUBQUERIES", this.BoolConfig("subqueries") || this.BoolConfig("subqueriesfull") ? returnSTR : "NO"));
            // Each function list comes from configuration and is normalized, or is replaced by a
            // built-in default when the setting is empty.
            results.Add(GetSysSQLInfoDataRow("STRING_FUNCTIONS", EnumStringFunctions(connection.GetConfigAsString(DbOptions.StringFunctions))));
            results.Add(GetSysSQLInfoDataRow("NUMERIC_FUNCTIONS", EnumNumericFunctions(connection.GetConfigAsString(DbOptions.NumericFunctions))));
            results.Add(GetSysSQLInfoDataRow("TIMEDATE_FUNCTIONS", EnumTimeDateFunctions(connection.GetConfigAsString(DbOptions.TimeDateFunctions))));
            results.Add(GetSysSQLInfoDataRow("REPLICATION_SKIP_TABLES", connection.GetConfigAsString(DbOptions.ReplicationSkipTables, null)));
            results.Add(GetSysSQLInfoDataRow("REPLICATION_TIMECHECK_COLUMNS", connection.GetConfigAsString(DbOptions.ReplicationTimeCheckColumns, null)));
            results.Add(GetSysSQLInfoDataRow("IDENTIFIER_PATTERN", connection.GetConfigAsString(DbOptions.IdentifierPattern, null)));
            results.Add(GetSysSQLInfoDataRow("SUPPORT_TRANSACTION", connection.GetConfigAsBoolean(DbOptions.SupportTransaction, false) ? "YES" : "NO"));
            // DIALECT is reported only when the setting is set and is not a Dialect object.
            Object str2 = connection.GetConfigAsObject(DbOptions.Dialect);
            if (str2 != null && !(str2 is Dialect))
                results.Add(GetSysSQLInfoDataRow("DIALECT", (String)str2));
            results.Add(GetSysSQLInfoDataRow("KEY_PROPERTIES", connection.GetConfigAsString(DbOptions.KeyProperties, null)));
            results.Add(GetSysSQLInfoDataRow("SUPPORTS_MULTIPLE_SCHEMAS", connection.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false) ? "YES" : "NO"));
            results.Add(GetSysSQLInfoDataRow("SUPPORTS_MULTIPLE_CATALOGS", connection.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false) ? "YES" : "NO"));
            results.Add(GetSysSQLInfoDataRow("DataSyncVersion".ToUpper(), ProviderSettings.GetDefaultSetting("DataSyncVersion")));
            results.Add(GetSysSQLInfoDataRow("DataSyncCategory".ToUpper(), ProviderSettings.GetDefaultSetting("DataSyncCategory")));
            // Walks the connection's processing chain to find out whether an enhanced SQL layer is
            // present.
            results.Add(GetSysSQLInfoDataRow("SUPPORTSENHANCEDSQL", SupportsEnhancedSQL(handle) ? "true" : "false"));

            // Batch support is YES when any one of bulk insert, update or delete is supported.
            results.Add(GetSysSQLInfoDataRow("SUPPORTS_BATCH_OPERATIONS", connection.HasSupport("bulkinsert") || connection.HasSupport("bulkupdate") || connection.HasSupport("bulkdelete") ? "YES" : "NO"));
            results.Add(GetSysSQLInfoDataRow("SQL_CAP", GetPoemOptionString()));
            results.Add(GetSysSQLInfoDataRow("PREFERRED_CACHE_OPTIONS", (String)connection.GetDbOption(DbOptions.PreferredCacheOptions)));
            results.Add(GetSysSQLInfoDataRow("ENABLE_EF_ADVANCED_QUERY", ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(DbOptions.EnableEFAdvancedQuery, false) ? "YES" : "NO"));
            return results;
        }

        /// <summary>
        /// Returns the configured options and their current values.
        /// </summary>
        /// <returns>An list of rows</returns>
        private static ExpressionList<Item> GetOptions()
        {
            ExpressionList<Item> results = new ExpressionList<Item>();

            // Every DbOptions value is visited, and options with no configured value are skipped.
            Array options = Enum.GetValues(typeof(DbOptions));
            if (options != null)
            {
                for (int i = 0; i < options.Length; i++)
                {
                    DbOptions option = (DbOptions)options.GetValue(i);
                    Object val = ConnectorConfiguration.optionBuilder.GetConfigAsObject(option);
                    if (val != null)
                    {
                        // Strings, booleans and integers are written with ToString, so a true
                        // value becomes True; values of other types are skipped.
                        if ((val is String) || (val is bool) || (val is int))
                        {
                            results.Add(GetOption(Enum.GetName(typeof(DbOptions), option), val.ToString()));
                        }
                        else if (val is String[])
                        {
                            // String arrays are joined with commas and no spaces, so a value of a
                            // and b becomes a,b.
                            TextBuilder str = new TextBuilder();
                            String[] vals = (String[])val;
                            for (int j = 0; j < vals.Length; j++)
                            {
                                if (j != 0)
                                {
                                    str.Append(",");
                                }
                                str.Append(vals[j]);
                            }
                            results.Add(GetOption(Enum.GetName(typeof(DbOptions), option), str.ToString()));
                        }
                    }
                }
            }

            return results;
        }

        private static bool SupportsEnhancedSQL(ConnectionHandle handle)
        {
            bool result = false;
            // Follows GetNext from the head until it returns null or throws. The result turns true
            // as soon as any layer is an EnhancedDataAccess, and the walk still continues to the
            // end.
            IDataAccess access = handle.GetHead();
            while (access != null)
            {
                if (access is EnhancedDataAccess)
                {
                    result = true;
                }
                try
                {
                    access = access.GetNext();
                }
                catch (System.Exception)
                {
                    access = null;
                }
            }
            return result;
        }

        private static String EnumStringFunctions(String functions)
        {
            String result;
            // Configured names are trimmed, upper-cased and joined with commas; for example " len,
            // trim " becomes LEN,TRIM. An empty setting returns the default list.
            if (!ErrorContext.IsEmpty(functions))
            {
                TextBuilder sb = new TextBuilder();
                foreach (String function in ErrorContext.Split(functions, ','))
                {
                    String name = function.Trim();
                    if (sb.GetLength() > 0)
                    {
                        sb.Append(",");
                    }
                    sb.Append(name.ToUpper());
                }
                result = sb.ToString();
            }
            else
            {
                result = "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
            }
            return result;
        }

        private static String EnumNumericFunctions(String functions)
        {
            String result;
            // Same normalization as EnumStringFunctions, with a default list of numeric functions.
            if (!ErrorContext.IsEmpty(functions))
            {
                TextBuilder sb = new TextBuilder();
                foreach (String function in ErrorContext.Split(functions, ','))
                {
                    String name = function.Trim();
                    if (sb.GetLength() > 0)
                    {
                        sb.Append(",");
                    }
                    sb.Append(name.ToUpper());
                }
                result = sb.ToString();
            }
            else
            {
                result = "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
            }
            return result;
        }

        private static String EnumTimeDateFunctions(String functions)
        {
            String result;
            // Same normalization as EnumStringFunctions, with a default list of date and time
            // functions.
            if (!ErrorContext.IsEmpty(functions))
            {
                TextBuilder sb = new TextBuilder();
                foreach (String function in ErrorContext.Split(functions, ','))
                {
                    String name = function.Trim();
                    if (sb.GetLength() > 0)
                    {
                        sb.Append(",");
                    }
                    sb.Append(name.ToUpper());
                }
                result = sb.ToString();
            }
            else
            {
                result = "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
            }
            return result;
        }

        /// <summary>
        /// Entry names are upper-case NAME and VALUE, matching the Sys_SQLInfo layout; FilterRows
        /// reads them back by the column name given in the criteria.
        /// </summary>
        private static Item GetSysSQLInfoDataRow(String Name, String Value)
        {
            Item row = ApiRequestFactory.CreateRow();
            row.AddEntry("NAME", Name);
            row.AddEntry("VALUE", Value);
            return row;
        }

        private static Item GetOption(String name, String value)
        {
            Item row = ApiRequestFactory.CreateRow();
            row.AddEntry("Name", name);
            row.AddEntry("Value", value);
            return row;
        }

        /// <summary>
        /// Capability flags are read through connection.HasSupport, not from configuration
        /// settings.
        /// </summary>
        private bool BoolConfig(string propertyName)
        {
            bool result = connection.HasSupport(propertyName);
            return result;
        }

        private static String GetPoemOptionString()
        {
            String result = ProviderSettings.GetSupportedOperations();
            return result;
        }

        /// <summary>
        /// An empty tableType falls back to the table's own type. Views default to not updateable
        /// and every other type to updateable, unless the IsUpdateable extra info parses to a
        /// boolean; for example a TABLE with no extra info yields true.
        /// </summary>
        private static String GetIsUpdateable(TableInfo table, string tableType)
        {
            if (ErrorContext.IsEmpty(tableType))
                tableType = table.GetTableType();
            bool defaut;
            if (ErrorContext.EqualsIC("VIEW", tableType))
                defaut = false;
            else
                defaut = true;
            string result = ErrorContext.ToBoolean(table.GetExtraInfo("IsUpdateable"), defaut) ? "true" : "false";
            return result;
        }

        private static String[] GetSupportedOperatorsFromPoem()
        {
            String[] resultArray = ProviderSettings.GetKeyValueSeparators();
            return resultArray;
        }

        /// <summary>
        /// Called from Sys_TablesViews while columnsLock is held. Both custom lists are parsed
        /// first, because the loops below read their counts; the result starts with the table
        /// specs, followed by the view specs.
        /// </summary>
        private static ExpressionList<ExtraColumnSpec> GetCommonTableViewColumns()
        {
            InitializeSysTablesColumnNames();
            InitializeSysViewsColumnNames();

            ExpressionList<ExtraColumnSpec> customCols = new ExpressionList<ExtraColumnSpec>();
            for (int i = 0; i < customTableColumns.GetCount(); i++)
            {
                customCols.Add(customTableColumns.ItemAt(i));
            }

            for (int i = 0; i < customViewColumns.GetCount(); i++)
            {
                ExtraColumnSpec c1 = customViewColumns.ItemAt(i);
                for (int j = 0; j < customCols.GetCount(); j++)
                {
                    if (customCols.ItemAt(j).HasSameName(c1))
                        continue;
                }
                customCols.Add(c1);
            }

            return customCols;
        }

        /// <summary>
        /// Each Initialize* method parses its setting only while its field is null. Because
        /// ParseCustomColumns never returns null, each setting is read once per process, always by
        /// callers that hold columnsLock.
        /// </summary>
        private static void InitializeSysCatalogsColumnNames()
        {
            if (customCatalogColumns == null)
                customCatalogColumns = ParseCustomColumns(DbOptions.CustomizedSysCatalogs);
        }

        private static void InitializeSysTablesColumnNames()
        {
            if (customTableColumns == null)
                customTableColumns = ParseCustomColumns(DbOptions.CustomizedSysTables);
        }

        private static void InitializeSysViewsColumnNames()
        {
            if (customViewColumns == null)
                customViewColumns = ParseCustomColumns(DbOptions.CustomizedSysViews);
        }

        private static void InitializeSysTableColumnsColumnNames()
        {
            if (customTableColumnColumns == null)
                customTableColumnColumns = ParseCustomColumns(DbOptions.CustomizedSysTableColumns);
        }

        private static void InitializeSysViewColumnsColumnNames()
        {
            if (customViewColumnColumns == null)
                customViewColumnColumns = ParseCustomColumns(DbOptions.CustomizedSysViewColumns);
        }

        /// <summary>
        /// Gathers every value that the WHERE clause gives for columnName, or returns null when
        /// there is none. Parameter references are resolved from the collection, and an unknown
        /// parameter name raises a 400-coded error.
        /// </summary>
        private String[] GetWhereValues(SqlQueryStatement select, String columnName, QueryParameterCollection parameters)
        {
            SqlExpression[] columns = SqlApiHelpers.CollectMatchingValues(select.GetCriteria(), columnName);
            if (columns == null || columns.Length == 0)
            {
                return null;
            }
            String[] results = new String[columns.Length];

            for (int i = 0; i < columns.Length; i++)
            {
                if (ExpressionTest.IsParameter(columns[i]))
                {
                    QueryParameter parameter = SqlApiHelpers.FindParameterByName(parameters, ((SqlValueExpression)columns[i]).GetParameterName());
                    if (parameter == null)
                    {
                        throw MetadataErrorFactory.Create(400, MessageFormatter.Format("Parameter {0} was not found in the parameter collection.", new object[] { ((SqlValueExpression)columns[i]).GetParameterName() }));
                    }
                    results[i] = parameter.GetValueAsString();
                }
                else
                {
                    // Values that are not parameters are evaluated in place and turned into
                    // strings.
                    SqlValue val = columns[i].Evaluate();
                    results[i] = val.GetValueAsString(null);
                }
            }
            return results;
        }

        /// <summary>
        /// The plain lookup, with the flag of GetColumnValueRemoveObjectQualifier turned off.
        /// </summary>
        private String GetColumnValue(SqlQueryStatement select, String columnName, QueryParameterCollection parameters)
        {
            String result = GetColumnValueRemoveObjectQualifier(select, columnName, parameters, false);
            return result;
        }

        private String GetColumnValueRemoveObjectQualifier(SqlQueryStatement select, String columnName, QueryParameterCollection parameters, bool removeObjectQualifier)
        {
            String resultColumnName = columnName;
            String columnAlias = columnName;
            // When a select-list column matches the name by alias or by column name, ignoring
            // case, its real column name is searched first. Without a match, the name is searched
            // as given.
            foreach (SqlColumn selectColumn in select.GetColumns())
            {
                if (StringHelper.EqualsIgnoreCase(columnName, selectColumn.GetAlias()) || StringHelper.EqualsIgnoreCase(columnName, selectColumn.GetColumnName()))
                {
                    resultColumnName = selectColumn.GetColumnName();
                    columnAlias = selectColumn.GetAlias();
                    break;
                }
            }
            String columnValue = FindColumnValue(select, resultColumnName, parameters, removeObjectQualifier);
            // The alias is tried only when the real name found nothing and differs from it. For
            // SELECT TableName AS T, a search for T looks for TableName first and then for T.
            if (columnValue == null && !StringHelper.EqualsIgnoreCase(resultColumnName, columnAlias))
            {
                return FindColumnValue(select, columnAlias, parameters, removeObjectQualifier);
            }

            return columnValue;
        }

        private String FindColumnValue(SqlQueryStatement select, String columnName, QueryParameterCollection parameters, bool removeObjectQualifier)
        {
            // Returns null when the criteria give no value for the column.
            SqlExpression exp = SqlApiHelpers.FindMatchingCriteriaValue(select.GetCriteria(), columnName, removeObjectQualifier);
            if (exp == null)
                return null;
            // Parameter references are resolved by name, and a parameter missing from the
            // collection fails with a 400-coded error.
            if (ExpressionTest.IsParameter(exp))
            {
                QueryParameter parameter = SqlApiHelpers.FindParameterByName(parameters, ((SqlValueExpression)exp).GetParameterName());
                if (parameter == null)
                {
                    throw MetadataErrorFactory.Create(400, MessageFormatter.Format("Parameter {0} was not found in the parameter collection.", new object[] { ((SqlValueExpression)exp).GetParameterName() }));
                }
                return parameter.GetValueAsString();
            }
            SqlValue val = exp.Evaluate();
            // A literal SQL NULL is reported as null, the same as an absent value.
            if (val.GetValueType() != SqlValueType.NULL)
                return val.GetValueAsString(null);
            return null;

        }

        /// <summary>
        /// One configured extra column: OutputName is the column name in the metadata result, and
        /// SourceKey is the extra-info key its value is read from.
        /// </summary>
        private sealed class ExtraColumnSpec
        {
            public ExtraColumnSpec(String outputName, String sourceKey)
            {
                this.OutputName = outputName;
                this.SourceKey = sourceKey;
            }
            public String OutputName;
            public String SourceKey;

            /// <summary>
            /// Compares only output names, ignoring case; source keys are not part of the
            /// comparison.
            /// </summary>
            public bool HasSameName(ExtraColumnSpec obj)
            {
                bool result;
                if (ErrorContext.EqualsIC(this.OutputName, obj.OutputName))
                {
                    result = true;
                }
                else
                    result = false;
                return result;
            }
        }
    }
}
