/*
 * Serves a fixed set of virtual sys_ tables (catalogs, schemas, tables, views, columns, keys,
 * procedures, indexes, connection properties, SQL capabilities, options, identity results, query
 * statistics, sync status and product information) by turning SELECT statements into calls on the
 * connection's metadata API. GetColumns picks a column list by table name; each list is built
 * lazily once and shared process-wide. ExecuteQuery reads filter values out of the WHERE clause,
 * dispatches on the table name to a Get...Rows builder and wraps the rows in a result set.
 * Wildcard name patterns are kept in instance fields during ExecuteQuery, so the builders can
 * apply them as LIKE filters after listing.
 */
using EvdeFen.Sql;
using System;

namespace RssDataProvider {
    /// <summary>
    /// Provides information about each user table, view, catalog and column.
    /// </summary>
   internal class MetadataDataAccess : ProxyIDataAccess, IQueryEvaluation
    { 
      /// <summary>
      /// Filter kind code passed to AddFilter together with a wildcard pattern and a column name.
      /// Every pattern filter in this class uses it, so all pattern matching on listed metadata
      /// goes through the result sets' own filter logic.
      /// </summary>
      private const int FILTER_LIKE = 5;

      /// <summary>
      /// Single lock guarding the lazy construction of all the static column lists below and of
      /// tablesViewsColumnMap. Being static, it serializes first-time builds across every instance.
      /// </summary>
      private static object sysTablesSync = new Object();
      /// <summary>
      /// Column definitions of each virtual table. Each is built on first request and then reused
      /// by all instances for the life of the process. Each list also fixes the column order that
      /// callers see.
      /// </summary>
      private static ItemList<ColumnInfo> SYS_CATALOGS;
      private static ItemList<ColumnInfo> SYS_SCHEMAS;
      private static ItemList<ColumnInfo> SYS_TABLESVIEWS;
      private static ItemList<ColumnInfo> SYS_TABLES;
      private static ItemList<ColumnInfo> SYS_VIEWS;
      private static ItemList<ColumnInfo> SYS_TABLECOLUMNS;
      private static ItemList<ColumnInfo> SYS_VIEWCOLUMNS;
      private static ItemList<ColumnInfo> SYS_PROCEDURES;
      private static ItemList<ColumnInfo> SYS_PROCEDUREPARAMETERS;
      private static ItemList<ColumnInfo> SYS_KEYCOLUMNS;
      private static ItemList<ColumnInfo> SYS_FOREIGNKEYS;
      private static ItemList<ColumnInfo> SYS_CONNECTION_PROPS;
      private static ItemList<ColumnInfo> SYS_SQLINFO;
      private static ItemList<ColumnInfo> SYS_QUERYSTATS;
      private static ItemList<ColumnInfo> SYS_SYNCSTATUS;
      private static ItemList<ColumnInfo> SYS_IDENTITY;
      private static ItemList<ColumnInfo> SYS_INDEXES;
      private static ItemList<ColumnInfo> SYS_OPTIONS;
      private static ItemList<ColumnInfo> SYS_INFORMATION;
      /// <summary>
      /// Maps each lowercased sys_tablesviews column name to its position. GetSysTablesViewsRows
      /// builds positional value rows against it, so GetSysTablesViews must have filled it before
      /// those rows are built.
      /// </summary>
      private static ClaimCollection tablesViewsColumnMap;

      /// <summary>
      /// Extra output columns, each parsed once from its Customized... option. Null means not yet
      /// parsed, while an empty list means parsed with nothing configured. They feed both the
      /// static column lists and the row builders, so both sides add the same extras in the same
      /// order.
      /// </summary>
      private static ItemList<ExtraColumn> customizedTableColumns;
      private static ItemList<ExtraColumn> customizedViewColumns;
      private static ItemList<ExtraColumn> customizedTables;
      private static ItemList<ExtraColumn> customizedViews;
      private static ItemList<ExtraColumn> customizedTablesViews;
      private static ItemList<ExtraColumn> customizedCatalogs;

      /// <summary>
      /// Raw name patterns read from the WHERE clause by ExecuteQuery and kept as instance state so
      /// the row builders can add LIKE filters. Every ExecuteQuery call overwrites them, so the
      /// builders see the values of the query currently being run.
      /// </summary>
      private string tableSchema = null;
      private string tableTable = null;
      private string tableColumn = null;
      /// <summary>
      /// Procedure name pattern, set by the sys_procedures and sys_procedureparameters branches
      /// just before their builders run.
      /// </summary>
      private string procedurePattern = null;

      /// <summary>
      /// Connection used for every metadata lookup. It is null when the connection given to the
      /// constructor is not an IQueryRequest and SetConnection has not replaced it.
      /// </summary>
      private IQueryRequest con;
      /// <summary>
      /// Optional source of type names for column listings; when absent, RSSTypes supplies the
      /// name.
      /// </summary>
      private IDataTypeExtension dte;

        /// <summary>
        /// Passes the connection to the base with a null second argument, then keeps its
        /// query-request view and its data type extension. If conn is not an IQueryRequest, both
        /// fields stay null.
        /// </summary>
        public MetadataDataAccess(IDataConnection conn) : base(conn, null) {
         if (conn is IQueryRequest) {
            con = (IQueryRequest)conn;
            dte = con.GetDataTypeExtension();
         }
        }

      /// <summary>
      /// Replaces the connection used for lookups when conn is an IQueryRequest and keeps the old
      /// one otherwise. The data type extension read in the constructor is not refreshed.
      /// </summary>
      public void SetConnection(IDataConnection conn) {
         if (conn is IQueryRequest) {
            this.con = (IQueryRequest)conn;
         }
      }

      /// <summary>
      /// Always returns a MetadataEvaluationResult wrapping the query. Whether the query is
      /// accepted is decided by that result object, not here.
      /// </summary>
      public IQueryEvaluationResult CanExecute(SQLQuery query) {
         return new MetadataEvaluationResult(query);
      }

      public IDataConnection GetConnection() {
         return con;
      }

        /// <summary>
        /// Delegates to the current connection's options.
        /// </summary>
        public override DbOption GetDbOption()
        {
            return con.GetDbOptions();
        }

      /// <summary>
      /// Pairs a column name shown in a sys_ table with the key looked up through GetExtraInfo on
      /// the listed catalog, table, view or column. ParseCustomizedColumns builds these from
      /// configuration.
      /// </summary>
      private sealed class ExtraColumn {
         public string OutputName;
         public string InfoKey;
         public ExtraColumn(string outputName, string infoKey) {
            OutputName = outputName;
            this.InfoKey = infoKey;
         }
         /// <summary>
         /// Compares output names only, ignoring case. Owner and OWNER count as the same column
         /// whatever their info keys.
         /// </summary>
         public bool Matches(ExtraColumn col) {
            return JsonText.EqualsIgnoreCase(OutputName, col.OutputName);
         }
      }

      /// <summary>
      /// Returns the column definitions of a virtual table, chosen by table name alone and ignoring
      /// case; catalog and schema play no part. Each branch builds its static list on first use, so
      /// calling this also prepares the customized column lists and tablesViewsColumnMap. An
      /// unknown name throws with a message naming the table.
      /// </summary>
      public override ColumnInfo[] GetColumns(String catalog, String schema, String table) {
         IRowReader rs;

         if ("sys_catalogs".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysCatalogs();
         }
         else if ("sys_schemas".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysSchemas();
         }
         else if ("sys_tables".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysTables();
         }
         else if ("sys_views".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysViews();
         }
         else if ("sys_tablesviews".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysTablesViews();
         }
         else if ("sys_tablecolumns".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysTableColumns();
         }
         else if ("sys_viewcolumns".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysViewColumns();
         }
         else if ("sys_procedures".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysProcedures();
         }
         else if ("sys_procedureparameters".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysProcedureParameters();
         }
         else if ("sys_keycolumns".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysKeyColumns();
         }
         else if ("sys_foreignkeys".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysForeignKeys();
         }
         else if ("sys_connection_props".Equals(table, StringComparison.OrdinalIgnoreCase) ||
            "sys_connection_properties".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysConnectionProps();
         }
         else if ("sys_sqlinfo".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysSQLInfo();
         } 
         else if ("sys_querystats".Equals(table, StringComparison.OrdinalIgnoreCase)) {
             rs = GetSysQueryStats();
         }
         else if ("sys_syncstatus".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysSyncStatus();
         } 
         else if ("sys_identity".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysIdentity();
         } 
         else if ("sys_indexes".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysIndexes();
         } 
         else if ("sys_options".Equals(table, StringComparison.OrdinalIgnoreCase)) {
            rs = GetSysOptions();
         } 
         else if ("sys_information".Equals(table, StringComparison.OrdinalIgnoreCase)) {
             rs = GetSysInformation();
         }
         else {
            // Any name not listed above is rejected here, so a new virtual table needs a branch
            // both here and in ExecuteQuery.
            throw new FtpException("", MessageFormatter.Format("The table [{0}] does not exist.", new object[] { table }));
         }

         return rs.GetColumns();
      }

      /// <summary>
      /// Runs a SELECT against a virtual table in four stages. It first checks that the statement
      /// is a SELECT, then resolves the columns and passes the statement to the analyzer and the
      /// visitor. Next it reads filter values from the WHERE clause, and finally it dispatches on
      /// the table name to a row builder. fetchSize is used only for the schema-only check. An
      /// unrecognized table name, or a criteria that evaluates to null or false, gives an empty
      /// result rather than an error.
      /// </summary>
      public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parms, int fetchSize)
      {
        SqlParser parser = query.GetQuery();
        // Anything other than a SELECT, such as an INSERT, is refused with a 400 invalid-query
        // error before any lookup.
        if (parser.GetSelect() == null)
        {
            throw ExceptionFactory.GetInvalidQuery(400, MessageFormatter.Format("Only SELECT queries can be executed on metadata tables.", new object[0]));
        }

        SqlQueryStatement stmt = parser.GetSelect();
        SqlTable table = stmt.GetTable();

        ColumnMap<string, IRowReader> columnsTable = new ColumnMap<string, IRowReader>();
        // GetColumns runs first. Besides rejecting unknown names, it builds static state the row
        // builders rely on, such as tablesViewsColumnMap and the customized column lists.
        if (table != null && !String.IsNullOrEmpty(table.GetName()))
        {
            ColumnInfo[] cols = GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
            // The columns are registered under the statement's lowercased table name, the form in
            // which the analyzer and visitor receive them.
            if (!String.IsNullOrEmpty(stmt.GetTableName()))
                columnsTable.Add(stmt.GetTableName().ToLower(), new IRowReader(cols));

            // The analyzer and visitor receive the connection, the parsed statement and the
            // resolved columns. They run only when the statement names a table.
            QueryAnalyzer ra = new QueryAnalyzer(con);
            ra.Compute(parser, columnsTable);

            MetadataQueryVisitor v = new MetadataQueryVisitor(con, ra, table.GetCatalog(), table.GetSchema(), table.GetName(), columnsTable);
            stmt.Accept(v);
        }

        // A schema-only fetch returns an empty row list here, before any provider call is made.
        if (FetchOptions.IsSchemaOnly(fetchSize))
        {
            return new RSSResultSet(new ItemList<IConnectionSettings2>(), stmt, con, null);
        }

        String column = null;
        String tableName = null;
        String schema = null;
        // IsPseudoColumn = true in the WHERE clause switches column listings to pseudo columns
        // only. When it is absent, it counts as false.
        bool isAll = JsonText.ToBoolean(GetLikelyValue(stmt, "IsPseudoColumn", parms), false);
        String catalog = GetLikelyValue(stmt, "CatalogName", parms);
        // The raw patterns are read with the addBeforeIfNotFound flag set and kept in fields for
        // the builders. The exact names used for listing are derived from them below.
        tableSchema = GetLikelyValue(stmt, "SchemaName", parms, true);
        tableTable = GetLikelyValue(stmt, "TableName", parms, true);
        tableColumn = GetLikelyValue(stmt, "ColumnName", parms, true);
        JsonBuilder sb = new JsonBuilder();

        // When no pattern value was found, the plain lookup supplies the exact schema. Otherwise a
        // value with wildcards becomes null, so the provider lists broadly and the LIKE filter on
        // tableSchema narrows the rows afterwards. A value without wildcards becomes the text
        // HasWildcards wrote into sb. Table and column names follow the same rule.
        if (tableSchema == null)
        {
            schema = GetLikelyValue(stmt, "SchemaName", parms);
        }
        else
        {
            schema = JsonText.HasWildcards(tableSchema, sb) ? null : sb.ToString();
        }
        if (tableTable == null)
        {
            tableName = GetLikelyValue(stmt, "TableName", parms);
        }
        else
        {
            tableName = JsonText.HasWildcards(tableTable, sb) ? null : sb.ToString();
        }
        if (tableColumn == null)
        {
            column = GetLikelyValue(stmt, "ColumnName", parms);
        }
        else
        {
            column = JsonText.HasWildcards(tableColumn, sb) ? null : sb.ToString();
        }

        // The criteria is evaluated once here. If it is present and evaluates to null or false, no
        // branch runs and rows stays null.
        object criteriaValue = stmt.GetCriteria() == null ? null : stmt.GetCriteria().Evaluate();
        ItemList<IConnectionSettings2> rows = null;

        if (stmt.GetCriteria() == null || (criteriaValue != null && !criteriaValue.Equals(false)))
        {
          // Table names are compared with the statement's table name, ignoring case. A name that
          // matches no branch leaves rows null.
          if ("sys_catalogs".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            // Passes the static customized catalog list, which stays null until GetSysCatalogs has
            // run in this process.
            rows = GetSysCatalogRows(customizedCatalogs);
          }
          else if ("sys_schemas".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            rows = GetSysSchemaRows(catalog);
          }
          else if ("sys_tables".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            // TableType may carry several values, so all of them are collected; the result is null
            // when the criteria gives none.
            string[] types = GetLikelyValues(stmt, "TableType", parms);
            rows = GetSysTableRows(catalog, schema, tableName, types, customizedTables);
          }
          else if ("sys_views".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            rows = GetSysViewRows(catalog, schema, tableName, customizedViews);
          }
          else if ("sys_tablesviews".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            rows = GetSysTablesViewsRows(catalog, schema, tableName);
          }
          else if ("sys_tablecolumns".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            String isKeyStr = GetLikelyValue(stmt, "IsKey", parms);
            bool isKey = JsonText.ToBoolean(isKeyStr, false);
            // IsKey = true selects mode 3, which fetches through GetColumnRecordSet and keeps only
            // key columns. Otherwise mode 1 lists every column, with extra info and pseudo
            // columns.
            rows = GetSysColumnRows(catalog, schema, tableName, column, (isKey ? 3 : 1), isAll, customizedTableColumns);
          }
          else if ("sys_viewcolumns".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            String isKeyStr = GetLikelyValue(stmt, "IsKey", parms);
            bool isKey = JsonText.ToBoolean(isKeyStr, false);
            // Same as sys_tablecolumns except that the view-column extras are added.
            rows = GetSysColumnRows(catalog, schema, tableName, column, (isKey ? 3 : 1), isAll, customizedViewColumns);
          }
          else if ("sys_indexes".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            rows = GetSysIndexRows(catalog, schema, tableName);
          }
          else if ("sys_procedures".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            // Catalog and schema are re-read with the plain lookup, replacing the values derived
            // above for this branch.
            catalog = GetLikelyValue(stmt, "CatalogName", parms);
            schema = GetLikelyValue(stmt, "SchemaName", parms);
            String procName = GetLikelyValue(stmt, "ProcedureName", parms);
            String procType = GetLikelyValue(stmt, "ProcedureType", parms);
            // The raw procedure name is stored as the pattern. If it has wildcards, the provider
            // gets null and the builder applies the pattern as a LIKE filter on ProcedureName.
            this.procedurePattern = procName;
            procName = (JsonText.HasWildcards(this.procedurePattern, sb) ? null : sb.ToString());
            rows = GetSysProcedureRows(catalog, schema, procName, procType);
          }
          else if ("sys_procedureparameters".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            catalog = GetLikelyValue(stmt, "CatalogName", parms);
            schema = GetLikelyValue(stmt, "SchemaName", parms);
            String procName = GetLikelyValue(stmt, "ProcedureName", parms);
            // The parameter name is read from the ColumnName field, the name
            // sys_procedureparameters uses for parameters.
            String paramName = GetLikelyValue(stmt, "ColumnName", parms);
            this.procedurePattern = procName;
            procName = (JsonText.HasWildcards(this.procedurePattern, sb) ? null : sb.ToString());
            rows = GetSysProcedureParamRows(catalog, schema, procName, paramName);
          }
          else if ("sys_keycolumns".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            // Mode selection: IsForeignKey = true gives 4 (imported foreign keys only) and wins
            // over IsKey. IsKey = true gives 3 (primary key columns only). Neither gives 2
            // (primary key columns followed by imported foreign keys).
            String isForeignKeyStr = GetLikelyValue(stmt, "IsForeignKey", parms);
            Boolean isForeignKey = JsonText.ToBoolean(isForeignKeyStr, false);
            int mode = 2;
            if (isForeignKey)
            {
              mode = 4;
            }
            else
            {
              String isKeyStr = GetLikelyValue(stmt, "IsKey", parms);
              Boolean isKey = JsonText.ToBoolean(isKeyStr, false);
              if (isKey)
              {
                mode = 3;
              }
            }

            rows = GetSysKeyColumnRows(catalog, schema, tableName, column, mode, isAll, null);
          }
          else if ("sys_foreignkeys".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            // Foreign keys default to mode 5 (imported). ForeignKeyType = FOREIGNKEY_TYPE_EXPORT,
            // compared ignoring case, switches to mode 6 (exported).
            int mode = 5;
            String foreignKeyType = GetLikelyValue(stmt, "ForeignKeyType", parms);
            if (JsonText.EqualsIgnoreCase("FOREIGNKEY_TYPE_EXPORT", foreignKeyType))
            {
              mode = 6;
            }

            rows = GetForeignKeyRows(catalog, schema, tableName, column, mode, isAll, null);
          }
          else if ("sys_connection_props".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase) ||
            "sys_connection_properties".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            // Starts from the provider's property metadata and fills Value only for properties the
            // connection lists. Rows named RTK, OAuthClientId or OAuthClientSecret (any case) stay
            // in the list but get no Value from the connection here.
            PropertyMetadata properties = ProviderInfo.GetPropertyMetadata();
            ItemList<String> connectionPropNames = con.ListConnectionPropertyNames();
            for (int i = 0; i < properties.GetCount(); i++)
            {
              String sensitiveName = JsonText.CheckNull(properties.GetRow(i).Get("PropertyName"));
              if (StringHelper.EqualsIgnoreCase(sensitiveName, "RTK") || StringHelper.EqualsIgnoreCase(sensitiveName, "OAuthClientId") || StringHelper.EqualsIgnoreCase(sensitiveName, "OAuthClientSecret"))
              {
                continue;
              }
              if (connectionPropNames.Contains(sensitiveName))
              {
                properties.GetRow(i).Add("Value", con.GetConnectionProperty(sensitiveName));
              }
            }
            // Then appends one Session row for each connection property whose lowercased name
            // starts with _persist_, skipping names that contain rtk, oauthclientid or
            // oauthclientsecret. The eleven values are positional and must follow the order of
            // PropertyMetadata.Columns. The value is read using the lowercased name.
            for (int i = 0; i < connectionPropNames.GetCount(); i++)
            {
              String name = connectionPropNames.Get(i).ToLower();
              if (name.StartsWith("_persist_"))
              {
                if (name.Contains("rtk") || name.Contains("oauthclientid") || name.Contains("oauthclientsecret"))
                {
                  continue;
                }
                ItemList<String> resultRow = new ItemList<string>();
                resultRow.Add(name);
                resultRow.Add("This is a session property, used to save information about this connection.");
                resultRow.Add("String");
                resultRow.Add(string.Empty);
                resultRow.Add(string.Empty);
                resultRow.Add("Session");
                resultRow.Add("false");
                resultRow.Add(con.GetConnectionProperty(name));
                resultRow.Add("True");
                resultRow.Add("True");
                resultRow.Add(name);
                properties.AddRow(resultRow.ToArray(), PropertyMetadata.Columns);
              }
            }
            // Sorting runs after both passes, so the appended session rows are ordered together
            // with the metadata rows.
            properties.Sort();
            rows = properties.ToRows();
          }
          else if ("sys_sqlinfo".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
            // The whole criteria goes to the builder, which applies a single column comparison
            // itself instead of reading values through GetLikelyValue.
            rows = GetSysSQLInfoRows(stmt.GetCriteria(), con);
          }
          else if ("sys_querystats".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
              // Either value may be null; both go to QueryCache.GetById unchanged.
              String Id = GetLikelyValue(stmt, "Id", parms);
              String connectionId = GetLikelyValue(stmt, "ConnectionId", parms);
              rows = GetSysQueryStatsRows(connectionId, Id);
          }
          else if ("sys_syncstatus".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
             // Query holds the text of a replicate statement used to filter pending operations.
             // When it is absent, nothing is parsed and Filter receives null.
             String replicateQuery = GetLikelyValue(stmt, "Query", parms);
             rows = GetSysSyncStatusRows(replicateQuery);
          }
          else if ("sys_identity".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
             rows = GetSysIdentityRows();
          }
          else if ("sys_options".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
             rows = GetSysOptionsRows(stmt.GetCriteria());
          }
          else if ("sys_information".Equals(stmt.GetTableName(), StringComparison.OrdinalIgnoreCase))
          {
             rows = GetSysInformationRows();
          }
        }

      // A null rows (no matching branch, or a null or false criteria) becomes an empty list, so
      // callers always get a result set.
      return new RSSResultSet(rows == null ? new ItemList<IConnectionSettings2>() : rows, stmt, con, null);
      }

      /// <summary>
      /// Builds one row per catalog from the connection and adds each extra column from the
      /// catalog's extra info. Any error from GetCatalogs is rethrown wrapped with its message. A
      /// null array gives an empty list.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysCatalogRows(ItemList<ExtraColumn> extraColumns)
      {
        CatalogInfo[] catalogs = null;
        try
        {
            catalogs = con.GetCatalogs();
        } catch (Exception e)
        {
            throw new FtpException("GetSchemas", JsonText.GetMessage(e), e);
        }

        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        if (catalogs != null)
        {
            foreach (CatalogInfo catalog in catalogs)
            {
                IConnectionSettings2 row = RowFactory.Create();
                row.Add("CatalogName", catalog.GetCatalogName());
                if (extraColumns != null)
                {
                    foreach (ExtraColumn col in extraColumns)
                    {
                        row.Add(col.OutputName, catalog.GetExtraInfo(col.InfoKey));
                    }
                }

                rows.Add(row);
            }
        }
        return rows;
    }

      /// <summary>
      /// Builds one row per schema of the given catalog, which may be null. Provider errors are
      /// rethrown wrapped, and a null array gives no rows.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysSchemaRows(string catalog)
      {
        SchemaInfo[] schemas = null;
        try
        {
            schemas = con.GetSchemas(catalog);
        } catch (Exception e)
        {
            throw new FtpException("GetCatalogs", JsonText.GetMessage(e), e);
        }

        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        if (schemas != null)
        {
            foreach (SchemaInfo schema in schemas)
            {
                IConnectionSettings2 row = RowFactory.Create();
                row.Add("CatalogName", schema.GetCatalogName());
                row.Add("SchemaName", schema.GetSchemaName());
                rows.Add(row);
            }
        }
        return rows;
    }

      /// <summary>
      /// Lists tables through the provider and turns each TableInfo into a row with five fixed
      /// fields plus the configured extras. Catalog/schema expansion comes from the connection
      /// config, and sorting from the global option builder; both default to true. When
      /// CustomizedTableTypes is configured globally, ListTablesExt replaces ListTables. The
      /// wildcard patterns saved by ExecuteQuery are applied after listing as LIKE filters on
      /// SchemaName and TableName.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysTableRows(String catalog, String schema, String table, String[] types, ItemList<ExtraColumn> extraColumns)
      {
        TableSelectOptions opts = new TableSelectOptions();
        opts.DBExpandCatalogsSchemas = con.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true);
        opts.isColumnMetadataSearch = false;
        opts.sortTablesList = ProviderRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SortTables, true);
        TableResultSet resultSet;
        try
        {
            if (ProviderRegistry.OptionBuilder.GetConfigAsObject(DbOptions.CustomizedTableTypes, null) != null)
            {
               resultSet = con.ListTablesExt(catalog, schema, table, types, opts);
            }
            else
            {
               resultSet = con.ListTables(catalog, schema, table, types, opts);
            }

        } catch (Exception e)
        {
            throw new FtpException("", JsonText.GetMessage(e), e);
        }

      // A filter is added only for a non-null pattern with wildcards. In the other case the exact
      // name has already been passed to the provider, so filtering again is not needed.
      if (JsonText.HasWildcards(tableSchema, null) && tableSchema != null)
      {
         resultSet.AddFilter(FILTER_LIKE, tableSchema, "SchemaName");
      }
      if (JsonText.HasWildcards(tableTable, null) && tableTable != null)
      {
         resultSet.AddFilter(FILTER_LIKE, tableTable, "TableName");
      }

      ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        for (int i = 0; i < resultSet.GetRows(); i++)
        {
            IConnectionSettings2 row = RowFactory.Create();
            TableInfo info = resultSet.GetTableInfo(i);

            row.Add("CatalogName", info.GetCatalogName());
            row.Add("SchemaName", info.GetSchemaName());
            row.Add("TableName", info.GetTableName());
            row.Add("TableType", info.GetTableType());
            row.Add("Description", info.GetRemark());

            if (extraColumns != null)
            {
                foreach (ExtraColumn col in extraColumns)
                {
                    row.Add(col.OutputName, info.GetExtraInfo(col.InfoKey));
                }
            }

            rows.Add(row);

        }
        return rows;
    }

      /// <summary>
      /// Reports the outcome of the last write on this connection. The Operation label comes from
      /// the parser's statement type. The Id comes from the table's first key column when one is
      /// found, and otherwise from a field named Id. Results held in LastIdentityInfo are used
      /// directly; otherwise a LastResultInfo query is run and its rows are read by column index.
      /// Missing identity info, or a failing LastResultInfo query, gives an empty list.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysIdentityRows()
      {
        LastIdentityInfo identity = con.GetLastIdentityInfo();
        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        if (identity == null)
        {
            return rows;
        }

        string keyColumn = GetKeyColumnName(identity.GetTable(), con);
        ItemList<IConnectionSettings2> results = identity.GetResults();
        string batch = identity.GetBatch();
        SqlParser parser = identity.GetParser();
        // UNKNOWN remains when there is no parser or when the statement is not INSERT, UPDATE,
        // DELETE or UPSERT.
        string operation = "UNKNOWN";
        if (parser != null)
        {
            if (parser.GetStatementType() == StatementType.INSERT)
            {
                operation = "INSERTED";
            }
            else if (parser.GetStatementType() == StatementType.UPDATE)
            {
                operation = "UPDATED";
            }
            else if (parser.GetStatementType() == StatementType.DELETE)
            {
                operation = "DELETED";
            }
            else if (parser.GetStatementType() == StatementType.UPSERT)
            {
                operation = "UPSERTED";
            }
        }

        if (results != null)
        {
            foreach (IConnectionSettings2 result in results)
            {
                IConnectionSettings2 row = RowFactory.Create();
                // With key column CustomerId, each row's Id is result.Get("CustomerId"). When no
                // key column was found, the field named Id is read instead.
                row.Add("Id", result.Get(JsonText.IsNullOrEmpty(keyColumn) ? "Id" : keyColumn));
                row.Add("Batch", batch);
                row.Add("Operation", operation);
                // Message is set only for rows whose Success is not true and whose ErrorMessage is
                // non-empty. For example, status 404 with message Not found gives 404:Not found,
                // while an empty status gives just FAILED.
                if (!JsonText.ToBoolean(result.Get("Success"), false))
                {
                    string message = result.Get("ErrorMessage");
                    string statusCode = result.Get("ErrorStatusCode");
                    if (!JsonText.IsNullOrEmpty(message))
                    {
                        row.Add("Message", JsonText.IsNullOrEmpty(statusCode) ? "FAILED" : statusCode + ":" + message);
                    }
                }
                rows.Add(row);
            }
        }
        else
        {
            // Fallback when LastIdentityInfo holds no results: the runner's LastResultInfo query
            // supplies them. If that query or reading its metadata throws, an empty list is
            // returned.
            InternalQueryRunner runner = con.GetQueryRunner();
            IResultSet rs;
            IRowReader metadata;
            try
            {
                rs = runner.Query("LastResultInfo");
                metadata = new IRowReader(rs.GetMetadata());
            }
            catch (Exception)
            {
                return rows;
            }

            try
            {
                int successIndex = metadata.GetColumnIndex("Success", null);
                int statusCodeIndex = metadata.GetColumnIndex("ErrorStatusCode", null);
                int messageIndex = metadata.GetColumnIndex("ErrorMessage", null);
                // When no key column is found, rows from this path get no Id field at all. The
                // path above instead falls back to an Id field.
                int idIndex = JsonText.IsNullOrEmpty(keyColumn) ? -1 : metadata.GetColumnIndex(keyColumn, null);
                while (rs.Next())
                {
                    IConnectionSettings2 row = RowFactory.Create();
                    if (idIndex > -1)
                    {
                        row.Add("Id", (string)rs.GetValue(idIndex, 16));
                    }
                    row.Add("Batch", batch);
                    row.Add("Operation", operation);
                    // Values are read by column index with the type codes shown and cast directly:
                    // Success to bool and the message fields to string. These casts rely on the
                    // LastResultInfo column types.
                    if (!(bool)rs.GetValue(successIndex, 3))
                    {
                        string message = (string)rs.GetValue(messageIndex, 16);
                        string statusCode = (string)rs.GetValue(statusCodeIndex, 16);
                        if (!JsonText.IsNullOrEmpty(message))
                        {
                            row.Add("Message", JsonText.IsNullOrEmpty(statusCode) ? "FAILED" : statusCode + ":" + message);
                        }
                    }
                    rows.Add(row);
                }
            }
            finally
            {
                // The result set is closed whatever happens in the loop. A failure while closing
                // is ignored, so it cannot replace an exception from the loop.
                try
                {
                    rs.Close();
                }
                catch (Exception)
                {
                }
            }
        }
        return rows;
    }

      /// <summary>
      /// Lists indexes for the given names and applies the schema and table wildcard patterns as
      /// LIKE filters. Flags and numbers become text through string concatenation, giving one row
      /// per entry of the provider's index list.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysIndexRows(String catalog, String schema, string table)
      {
        IndexResultSet indexResultSet = null;
        indexResultSet = con.ListIndexes(catalog, schema, table);

        if (JsonText.HasWildcards(tableSchema, null) && tableSchema != null)
        {
            indexResultSet.AddFilter(FILTER_LIKE, tableSchema, "SchemaName");
        }
        if (JsonText.HasWildcards(tableTable, null) && tableTable != null)
        {
            indexResultSet.AddFilter(FILTER_LIKE, tableTable, "TableName");
        }

        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        for (int i = 0; i < indexResultSet.GetRows(); i++)
        {
            IndexInfo index = indexResultSet.GetIndexInfo(i);
            IConnectionSettings2 row = RowFactory.Create();
            row.Add("CatalogName", index.GetCatalogName());
            row.Add("SchemaName", index.GetSchemaName());
            row.Add("TableName", index.GetTableName());
            row.Add("IndexName", index.GetIndexName());
            row.Add("ColumnName", index.GetColumnName());
            row.Add("IsUnique", "" + index.GetIsUnique());
            row.Add("IsPrimary", "" + index.GetIsprimary());
            row.Add("Type", "" + index.GetType());
            row.Add("SortOrder", index.GetSortOrder());
            row.Add("Ordinal_Position", "" + index.GetOrdinal());

            rows.Add(row);

        }
        return rows;
    }

      /// <summary>
      /// Lists views and converts each one the way GetSysTableRows converts tables, adding
      /// IsUpdateable. That flag is computed with the type forced to VIEW, so a view with no
      /// IsUpdateable extra info reports false.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysViewRows(String catalog, String schema, String table, ItemList<ExtraColumn> extraColumns)
      {
        TableResultSet resultSet = con.ListViews(catalog, schema, table);

      if (JsonText.HasWildcards(tableSchema, null) && tableSchema != null)
      {
         resultSet.AddFilter(FILTER_LIKE, tableSchema, "SchemaName");
      }
      if (JsonText.HasWildcards(tableTable, null) && tableTable != null)
      {
         resultSet.AddFilter(FILTER_LIKE, tableTable, "TableName");
      }

      ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        for (int i = 0; i < resultSet.GetRows(); i++)
        {
            IConnectionSettings2 row = RowFactory.Create();
            TableInfo info = resultSet.GetTableInfo(i);

            row.Add("CatalogName", info.GetCatalogName());
            row.Add("SchemaName", info.GetSchemaName());
            row.Add("TableName", info.GetTableName());
            row.Add("TableType", info.GetTableType());
            row.Add("Description", info.GetRemark());
            row.Add("IsUpdateable", IsUpdateable(info, "VIEW"));

            if (extraColumns != null)
            {
                foreach (ExtraColumn col in extraColumns)
                {
                    row.Add(col.OutputName, info.GetExtraInfo(col.InfoKey));
                }
            }

            rows.Add(row);

        }
        return rows;
    }

      /// <summary>
      /// Lists tables and views together and builds rows by position against tablesViewsColumnMap
      /// rather than by name. Sorting follows the connection's SortTables setting, which defaults
      /// to true.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysTablesViewsRows(String catalog, String schema, String table)
      {
        TableResultSet resultSet = null;
        resultSet = con.ListTables(catalog, schema, table, false);

      if (JsonText.HasWildcards(tableSchema, null) && tableSchema != null)
      {
         resultSet.AddFilter(FILTER_LIKE, tableSchema, "SchemaName");
      }
      if (JsonText.HasWildcards(tableTable, null) && tableTable != null)
      {
         resultSet.AddFilter(FILTER_LIKE, tableTable, "TableName");
      }

      if (con.GetConfigAsBoolean(DbOptions.SortTables, true))
      {
         resultSet.Sort();
      }

      ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        for (int i = 0; i < resultSet.GetRows(); i++)
        {
            // Values are appended in the column order GetSysTablesViews defined: six fixed fields,
            // then each table extra, then each view extra. Adding or reordering a column there
            // needs the same change here, or values land under the wrong names.
            ValueList resultRow = new ValueList(tablesViewsColumnMap.GetCount());
            TableInfo info = resultSet.GetTableInfo(i);

            resultRow.Add(info.GetCatalogName());
            resultRow.Add(info.GetSchemaName());
            resultRow.Add(info.GetTableName());
            resultRow.Add(info.GetTableType());
            resultRow.Add(info.GetRemark());
            resultRow.Add(IsUpdateable(info, null));
            // Only a type equal to TABLE, ignoring case, counts as a table. Any other type gets
            // the view extras and nulls in the table extra slots.
            bool isTable = JsonText.EqualsIgnoreCase("TABLE", info.GetTableType());

            // Both extra lists were filled by GetCustomizedTablesViews when GetSysTablesViews
            // built the column list, so their lengths match the map's extra slots.
            if (customizedTables != null)
            {
                foreach (ExtraColumn col in customizedTables)
                {
                    if (isTable)
                    {
                        resultRow.Add(info.GetExtraInfo(col.InfoKey));
                    }
                    else
                    {
                        resultRow.Add(null);
                    }
                }
            }
            if (customizedViews != null)
            {
                foreach (ExtraColumn col in customizedViews)
                {
                    if (isTable)
                    {
                        resultRow.Add(null);
                    }
                    else
                    {
                        resultRow.Add(info.GetExtraInfo(col.InfoKey));
                    }
                }
            }

            // Combines the positional values with the shared column map into a row.
            IConnectionSettings2 row = new MutableResultItem(new ResultItemSource("", new RowValueSet(false, tablesViewsColumnMap, resultRow, null)), true);
            rows.Add(row);

        }
        return rows;
    }

      /// <summary>
      /// Builds rows for sys_tablecolumns or sys_viewcolumns. Mode 2 or above reads columns through
      /// GetColumnRecordSet, which carries key information. Mode 1 asks for columns with extra info
      /// and pseudo columns, bypassing the cache. Fetch errors go to ShowException; if that
      /// returns, the loop runs over the reader created first. Rows are then narrowed by pattern,
      /// pseudo-column rules, key mode and exact column name.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysColumnRows(String catalog, String schema, String table, String column, int mode, bool isAll, ItemList<ExtraColumn> extraColumns)
      {
        IRowReader colRS = new IRowReader();
        if (mode >= 2)
        {
            try
            {
                colRS = con.GetColumnRecordSet(catalog, schema, table);
            }
            catch (Exception e)
            {
                con.ShowException(ErrorHandling.GetErrorMessage(e), 1);
            }
        }
        else
        {
            SelectOptions selectOpts = new SelectOptions();
            selectOpts.includeExtraInfo = true;
            selectOpts.useCache = false;
            selectOpts.isColMetaPseudoColumnsIncluded = true;
            // The API call status column is requested only when ShowAPICallColumn is enabled on
            // the connection.
            if (con.GetConfigAsBoolean("ShowAPICallColumn", false))
            {
                selectOpts.isColMetaCallColumnStatusIncluded = true;
            }
            try 
            {
                ColumnInfo[] cols = con.GetColumns(catalog, schema, table, selectOpts);
                colRS = new IRowReader(cols);
            }
            catch (Exception e) 
            {
                con.ShowException(ErrorHandling.GetErrorMessage(e), 1);
            }
        }
      // The wildcard patterns saved by ExecuteQuery become LIKE filters on the listing, one for
      // each name level that has a pattern.
      if (JsonText.HasWildcards(tableSchema, null) && tableSchema != null)
      {
         colRS.AddFilter(FILTER_LIKE, tableSchema, "SchemaName");
      }
      if (JsonText.HasWildcards(tableTable, null) && tableTable != null)
      {
         colRS.AddFilter(FILTER_LIKE, tableTable, "TableName");
      }
      if (JsonText.HasWildcards(tableColumn, null) && tableColumn != null)
      {
         colRS.AddFilter(FILTER_LIKE, tableColumn, "ColumnName");
      }

      // The PseudoColumns connection property lists which pseudo columns are exposed. MetaTools
      // turns it into the list for this table, which is matched below.
      string pseudoColumns = con.GetConnectionProperty("PseudoColumns");
      ItemList<PseudoColumnInfo> pseudoColumnList = MetaTools.GetPseudoColumns(pseudoColumns, table);

      ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        for (int i = 0; i < colRS.GetRows(); i++)
        {
            IConnectionSettings2 row = RowFactory.Create();
            ColumnInfo info = colRS.GetColumnInfo(i);
            bool isPseudoColumn = JsonText.ToBoolean(info.GetExtraInfo("IsPseudoColumn"), false);

            // isAll (IsPseudoColumn = true in the query) keeps only pseudo columns. Otherwise
            // ordinary columns are kept, and a pseudo column survives only when the PseudoColumns
            // property names it for this table.
            if (isAll)
            {
                if (!isPseudoColumn)
                {
                    continue;
                }
            }
            else
            {
                if (isPseudoColumn && !MetaTools.ContainsColumn(pseudoColumnList, info.GetColumnName()))
                {
                    continue;
                }
            }
            // Mode 3 relies on colRS coming from GetColumnRecordSet (mode 2 or above) because key
            // status is read through the IKeySource cast.
            if (mode == 3 && !((IKeySource)colRS).IsKeyColumn(i))
            {
               continue;
            }
            // An exact column name is set by ExecuteQuery only when no wildcard was given; it is
            // compared here ignoring case.
            if (column != null && !JsonText.EqualsIgnoreCase(column, colRS.GetColumnName(i)))
            {
               continue;
            }

            row.Add("CatalogName", info.GetCatalogName());
            row.Add("SchemaName", info.GetSchemaName());
            row.Add("TableName", info.GetTableName());
            row.Add("ColumnName", info.GetColumnName());

            // DataType is written as text. DataTypeName prefers the extension's name and falls
            // back to RSSTypes when there is no extension or it returns an empty name.
            int pType = info.GetDataType();
            row.Add("DataType", "" + pType);
            String typeName = null;
            if (dte != null)
            {
               typeName = dte.GetDataTypeName(info);
            }

            if (JsonText.IsNullOrEmpty(typeName))
            {
                typeName = RSSTypes.GetTypeName(pType);
            }
            row.Add("DataTypeName", typeName);
            // Size, scale and precision are written only when non-negative, so a value of -1
            // leaves the field out of the row.
            if (info.GetColumnSize() > -1)
            {
                row.Add("Length", "" + info.GetColumnSize());
            }
            if (info.GetScale() > -1)
            {
                row.Add("NumericScale", "" + info.GetScale());
            }
            row.Add("IsNullable", "" + info.GetIsNullable());
            row.Add("Description", info.GetDescription());
            row.Add("Ordinal", "" + info.GetOrdinal());
            row.Add("IsAutoIncrement", "" + info.GetIsAutoIncrement());
            row.Add("IsGeneratedColumn", "" + info.GetIsDbGenerated());
            row.Add("IsOwnedByDb", "" + info.GetIsOwnedByDB());
            row.Add("IsReadOnly", "" + info.GetIsReadonly());
            row.Add("IsKey", "" + info.GetIsKey());
            // PrimaryKeyName is copied from extra info only for key columns.
            if (info.GetIsKey() == true)
            {
               row.Add("PrimaryKeyName", info.GetExtraInfo("PrimaryKeyName"));
            }

            Boolean isarray = JsonText.ToBoolean(info.GetExtraInfo("IsArray"), false);
            row.Add("IsArray", isarray == true ? "true" : "false");
            row.Add("IsPseudoColumn", isPseudoColumn == true ? "true" : "false");
            if (info.GetPrecision() > -1)
            {
               row.Add("NumericPrecision", "" + info.GetPrecision());
            }

         // Extras come after the fixed fields, in the same list order AddColumnMetadataColumns
         // used when defining the columns.
         if (extraColumns != null)
         {
            foreach (ExtraColumn col in extraColumns)
            {
               row.Add(col.OutputName, info.GetExtraInfo(col.InfoKey));
            }
         }

            row.Add("IsHidden" , "" + info.GetIsHidden());

            // In mode 3 every remaining row is a key column, so the key flags are written out
            // explicitly.
            if (mode == 3)
            {
                row.Add("IsKey", "true");
                row.Add("IsForeignKey", "false");
            }

            rows.Add(row);

        }

        return rows;
    }

      /// <summary>
      /// Dispatches on the mode chosen in ExecuteQuery. Mode 4 gives imported foreign keys (passed
      /// on as 5), and mode 3 gives primary key columns. Any other mode returns primary key rows
      /// followed by imported foreign key rows in one list.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysKeyColumnRows(String catalog, String schema, String table, String column, int mode, bool isAll, ItemList<ExtraColumn> extraColumns)
      {
        if (mode == 4)
        {
            return GetForeignKeyRows(catalog, schema, table, column, 5, isAll, extraColumns);
        }
        else if (mode == 3)
        {
            return GetPrimaryColumnRows(catalog, schema, table);
        }
        else
        {
            ItemList<IConnectionSettings2> list = GetPrimaryColumnRows(catalog, schema, table);
            list.AddRange(GetForeignKeyRows(catalog, schema, table, column, 5, isAll, extraColumns));
            return list;
        }
    }

    /// <summary>
    /// Reads all columns through GetColumnRecordSet and keeps those flagged as key. Provider errors
    /// reach the caller unwrapped.
    /// </summary>
    private ItemList<IConnectionSettings2> GetPrimaryColumnRows(String catalog, String schema, String table)
    {
        IRowReader allColumns = con.GetColumnRecordSet(catalog, schema, table);
        IRowReader keyColumns = new IRowReader();
        foreach (ColumnInfo col in allColumns.GetColumns())
        {
            if (col.GetIsKey())
            {
                keyColumns.AddColumn(col);
            }
        }

        return GetKeyColumnRows(keyColumns.GetColumns());
    }

    /// <summary>
    /// Mode 6 calls GetForeignKeys with argument 2 and labels rows FOREIGNKEY_TYPE_EXPORT; every
    /// other mode calls it with 1 and labels them FOREIGNKEY_TYPE_IMPORT. Errors go to
    /// ShowException, and if that returns, the empty starting array gives no rows. The column,
    /// isAll and extraColumns arguments do not affect the result.
    /// </summary>
    private ItemList<IConnectionSettings2> GetForeignKeyRows(String catalog, String schema, String table, String column, int mode, bool isAll, ItemList<ExtraColumn> extraColumns)
    {
        ForeignKeyInfo[] fkeys = new ForeignKeyInfo[0];
        if (mode == 6)
        {
            try
            {
                fkeys = con.GetForeignKeys(catalog, schema, table, 2);
            }
            catch (Exception e)
            {
                con.ShowException(ErrorHandling.GetErrorMessage(e), 1);
            }
            return GetForeignKeyColumnRows(fkeys, "FOREIGNKEY_TYPE_EXPORT");
        }

        try
        {
            fkeys = con.GetForeignKeys(catalog, schema, table, 1);
        }
        catch (Exception e)
        {
            con.ShowException(ErrorHandling.GetErrorMessage(e), 1);
        }
        return GetForeignKeyColumnRows(fkeys, "FOREIGNKEY_TYPE_IMPORT");
    }

    /// <summary>
    /// Lists procedures for the given exact names, then narrows them. The schema and procedure
    /// patterns saved by ExecuteQuery become LIKE filters. A non-empty ProcedureType is also
    /// applied as a LIKE filter, so it may contain wildcards.
    /// </summary>
    private ItemList<IConnectionSettings2> GetSysProcedureRows(String catalog, String schema, string proc, String type)
    {
        ProcResultSet procResultSet = null;
        procResultSet = con.ListProcedures(catalog, schema, proc, false);

        if (JsonText.HasWildcards(tableSchema, null) && tableSchema != null)
        {
            procResultSet.AddFilter(FILTER_LIKE, tableSchema, "SchemaName");
        }
        if (JsonText.HasWildcards(procedurePattern, null) && procedurePattern != null)
        {
            procResultSet.AddFilter(FILTER_LIKE, procedurePattern, "ProcedureName");
        }
        if (!JsonText.IsNullOrEmpty(type))
        {
            procResultSet.AddFilter(FILTER_LIKE, type, "ProcedureType");
        }

        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        for (int i = 0; i < procResultSet.GetRows(); i++)
        {
            IConnectionSettings2 row = RowFactory.Create();
            SpInfo info = procResultSet.GetSpInfo(i);

            row.Add("CatalogName", info.GetCatalogName());
            row.Add("SchemaName", info.GetSchemaName());
            row.Add("ProcedureName", info.GetProcedureName());
            row.Add("Description", info.GetDescription());
            row.Add("ProcedureType", info.GetProcedureType());

            rows.Add(row);

        }
        return rows;
    }

      /// <summary>
      /// Lists parameters of the matching procedures and applies the saved schema, procedure and
      /// column patterns. A non-empty plain ColumnName value is added as a LIKE filter as well, so
      /// parameter names can be narrowed with or without wildcards.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysProcedureParamRows(String catalog, String schema, string proc, String column)
      {
          SpParameterResultSet paramResultSet = con.GetSpParameters(catalog, schema, proc);

          if (JsonText.HasWildcards(tableSchema, null) && tableSchema != null)
          {
              paramResultSet.AddFilter(FILTER_LIKE, tableSchema, "SchemaName");
          }
          if (JsonText.HasWildcards(procedurePattern, null) && procedurePattern != null)
          {
              paramResultSet.AddFilter(FILTER_LIKE, procedurePattern, "ProcedureName");
          }
          if (JsonText.HasWildcards(tableColumn, null) && tableColumn != null)
          {
              paramResultSet.AddFilter(FILTER_LIKE, tableColumn, "ColumnName");
          }
          if (!JsonText.IsNullOrEmpty(column))
          {
              paramResultSet.AddFilter(FILTER_LIKE, column, "ColumnName");
          }

        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        for (int i = 0; i < paramResultSet.GetRows(); i++)
        {
            IConnectionSettings2 row = RowFactory.Create();
            SpParameterInfo info = paramResultSet.GetSpParameterInfo(i);

            row.Add("CatalogName", info.GetCatalogName());
            row.Add("SchemaName", info.GetSchemaName());
            row.Add("ProcedureName", info.GetProcedureName());
            row.Add("ColumnName", info.GetParameterName());
            row.Add("Direction", "" + info.GetParamType());
            row.Add("DataType", "" + info.GetDataType());
            row.Add("DataTypeName", info.GetDataTypeName());
            row.Add("NumericPrecision", "" + info.GetPrecision());
            row.Add("Length", "" + info.GetColumnSize());
            // The key NumbericScale is spelled exactly as in the column list of
            // GetSysProcedureParameters; the two must stay identical for the value to land in that
            // column.
            row.Add("NumbericScale", "" + info.GetScale());
            row.Add("IsNullable", "" + info.GetIsNullable());
            row.Add("IsRequired", "" + info.GetIsRequired());
            Boolean isarray = JsonText.ToBoolean(info.GetExtraInfo("IsArray"), false);
            row.Add("IsArray", isarray == true ? "true" : "false");
            row.Add("Description", info.GetDescription());
            row.Add("Ordinal", "" + info.GetOrdinal());

            rows.Add(row);

        }
        return rows;
    }

      /// <summary>
      /// Returns one row for each SQLStats entry that QueryCache returns for the connection id and
      /// query id.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysQueryStatsRows(String connectionId, String Id)
      {
        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        foreach (SQLStats stats in QueryCache.GetById(connectionId, Id))
        {
            rows.Add(ConvertStats(stats));
        }
        return rows;
    }

    /// <summary>
    /// Lists pending replicate operations for this connection. A Query value is parsed as SQL and
    /// its replicate statement is passed to Filter; without a value, Filter gets null. Times use
    /// the format pattern shown, and LastModTime, LastRunTime, Info and Status are left out when
    /// null.
    /// </summary>
    private ItemList<IConnectionSettings2> GetSysSyncStatusRows(String query)
    {
        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        SqlReplicateStatement replicate = null;

        if (!JsonText.IsNullOrEmpty(query))
        {
            replicate = SqlParser.Parse(query).GetReplicate();
        }
        ReplicateOperations status = ReplicateOperations.GetPendingOperations(con, con.GetConnectionId());
        status.Filter(replicate);
        while (status.Next() == true)
        {
            IConnectionSettings2 row = RowFactory.Create();
            row.Add("ReplicateId", status.GetId());
            row.Add("Query", status.GetQuery());
            row.Add("Source", status.Source());
            row.Add("Destination", status.Destination());
            row.Add("Other", status.Option());
            if (status.ModTime() != null)
            {
                row.Add("LastModTime", status.ModTime().Format("yyyy-MM-dd'T'HH:mm:ssZ"));
            }
            if (status.GetRunTime() != null)
            {
                row.Add("LastRunTime", status.GetRunTime().Format("yyyy-MM-dd'T'HH:mm:ssZ"));
            }
            row.Add("AffectedRows", "" + status.GetAffectedRows());
            if (status.GetInfo() != null)
            {
                row.Add("Info", status.GetInfo());
            }
            if (status.GetStatus() != null)
            {
                row.Add("Status", status.GetStatus());
            }
            rows.Add(row);
        }

        return rows;
    }

    /// <summary>
    /// Turns one query's statistics into a sys_querystats row. StartTime is written as
    /// year-month-day hours:minutes:seconds, or null when unset, and IsRunning is written as true
    /// or false.
    /// </summary>
    private static IConnectionSettings2 ConvertStats(SQLStats stats)
    {
        IConnectionSettings2 row = RowFactory.Create();
        row.Add("Id", stats.id);
        row.Add("ConnectionId", stats.connectionId);
        row.Add("Sql", stats.sql);
        row.Add("IsRunning", stats.isRunning ? "true" : "false");
        row.Add("StartTime", stats.startTime == null ? null : stats.startTime.Format("yyyy-MM-dd HH:mm:ss"));
        row.Add("AffectedRows", "" + stats.rows);
        return row;
    }

      /// <summary>
      /// Builds the sys_catalogs column list once, under the shared lock: CatalogName, then one
      /// string column per customized catalog extra. Because the list is static, extras configured
      /// after the first call are not picked up.
      /// </summary>
      private IRowReader GetSysCatalogs()
      {
         lock (sysTablesSync)
         {
            if (SYS_CATALOGS == null)
            {
               SYS_CATALOGS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               // The first arguments give the virtual table's own catalog, schema and name. The
               // ordinal counter numbers columns in insertion order, starting at 0.
               SYS_CATALOGS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_catalogs", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               EnsureCustomizedCatalogs();
               if (customizedCatalogs != null)
               {
                  foreach (ExtraColumn col in customizedCatalogs)
                  {
                     SYS_CATALOGS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_catalogs", col.OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                  }
               }
            }
         }
         return new IRowReader(SYS_CATALOGS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Two fixed columns; schemas support no configured extras.
      /// </summary>
      private IRowReader GetSysSchemas()
      {
         lock (sysTablesSync)
         {
            if (SYS_SCHEMAS == null)
            {
               SYS_SCHEMAS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_SCHEMAS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_schemas", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_SCHEMAS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_schemas", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_SCHEMAS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Builds the sys_tablesviews columns and tablesViewsColumnMap together: six fixed columns,
      /// then table extras, then view extras. The map records each lowercased name against its
      /// ordinal, for example catalogname as 0 and isupdateable as 5. GetSysTablesViewsRows writes
      /// values in exactly this order.
      /// </summary>
      private IRowReader GetSysTablesViews()
      {
         lock (sysTablesSync)
         {
            if (SYS_TABLESVIEWS == null)
            {
               SYS_TABLESVIEWS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_TABLESVIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tablesviews", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_TABLESVIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tablesviews", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_TABLESVIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tablesviews", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_TABLESVIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tablesviews", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_TABLESVIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tablesviews", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_TABLESVIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tablesviews", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               customizedTablesViews = GetCustomizedTablesViews();
               if (customizedTablesViews != null)
               {
                  foreach (ExtraColumn col in customizedTablesViews)
                  {
                     SYS_TABLESVIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tablesviews", col.OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                  }
               }
               tablesViewsColumnMap = new ClaimCollection();
               // ordinal now equals the list length, so every column, extras included, gets a map
               // entry.
               for (int i = 0; i < ordinal; i++)
               {
                  tablesViewsColumnMap.Put(SYS_TABLESVIEWS.Get(i).GetColumnName().ToLower(), i);
               }
            }
         }
         return new IRowReader(SYS_TABLESVIEWS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Five fixed columns followed by the customized table extras. The row builder writes the
      /// same five fields before the extras.
      /// </summary>
      private IRowReader GetSysTables()
      {
         lock (sysTablesSync)
         {
            if (SYS_TABLES == null)
            {
               SYS_TABLES = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_TABLES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tables", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_TABLES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tables", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_TABLES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tables", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_TABLES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tables", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_TABLES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tables", "Description", "512", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
               EnsureCustomizedTables();
               if (customizedTables != null)
               {
                  foreach (ExtraColumn col in customizedTables)
                  {
                     SYS_TABLES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_tables", col.OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                  }
               }
            }
         }
         return new IRowReader(SYS_TABLES.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Six fixed columns, including IsUpdateable as a boolean, followed by the customized view
      /// extras.
      /// </summary>
      private IRowReader GetSysViews()
      {
         lock (sysTablesSync)
         {
            if (SYS_VIEWS == null)
            {
               SYS_VIEWS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_VIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_views", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_VIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_views", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_VIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_views", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_VIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_views", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_VIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_views", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_VIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_views", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               EnsureCustomizedViews();
               if (customizedViews != null)
               {
                  foreach (ExtraColumn col in customizedViews)
                  {
                     SYS_VIEWS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_views", col.OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                  }
               }
            }
         }
         return new IRowReader(SYS_VIEWS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Ten fixed columns, filled from ProviderInfo defaults by GetSysInformationRows, which
      /// returns a single row.
      /// </summary>
      private IRowReader GetSysInformation()
      {
         lock (sysTablesSync)
         {
            if (SYS_INFORMATION == null)
            {
               SYS_INFORMATION = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "Product", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "Version", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "Datasource", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "NodeId", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "HelpURL", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "License", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "Location", "4096", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "Environment", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "DataSyncVersion", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INFORMATION.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_information", "DataSyncCategory", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_INFORMATION.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Table and view column listings share one layout from AddColumnMetadataColumns; only the
      /// table name and the extras differ.
      /// </summary>
      private IRowReader GetSysTableColumns()
      {
         lock (sysTablesSync)
         {
            if (SYS_TABLECOLUMNS == null)
            {
               SYS_TABLECOLUMNS = new ItemList<ColumnInfo>();
               EnsureCustomizedTableColumns();
               AddColumnMetadataColumns(SYS_TABLECOLUMNS, "EvdeFen", "RSS", "sys_tablecolumns", customizedTableColumns);
            }
         }
         return new IRowReader(SYS_TABLECOLUMNS.ToArray(typeof(ColumnInfo)));
      }

      private IRowReader GetSysViewColumns()
      {
         lock (sysTablesSync)
         {
            if (SYS_VIEWCOLUMNS == null)
            {
               SYS_VIEWCOLUMNS = new ItemList<ColumnInfo>();
               EnsureCustomizedViewColumns();
               AddColumnMetadataColumns(SYS_VIEWCOLUMNS, "EvdeFen", "RSS", "sys_viewcolumns", customizedViewColumns);
            }
         }
         return new IRowReader(SYS_VIEWCOLUMNS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Defines the shared layout for column listings: nineteen fixed columns in a set order,
      /// ending with IsPseudoColumn as an extended column, then any extras as 255-length strings.
      /// These column names are the keys GetSysColumnRows writes.
      /// </summary>
      private static void AddColumnMetadataColumns(ItemList<ColumnInfo> columns, string catalog, string schema, string table, ItemList<ExtraColumn> extraColumns)
      {
         int ordinal = 0;
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "NumericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "Description", "1024", ordinal++, "string", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "IsAutoIncrement", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "IsGeneratedColumn", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "IsReadOnly", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "IsHidden", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
         columns.Add(MetaTools.CreateColumn(catalog, schema, table, "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
         // The IsPseudoColumn column is created with extra info IsPseudoColumn set to true, the
         // same key GetSysColumnRows reads to recognize pseudo columns.
         ClaimCollection pseudoColumnInfo = new ClaimCollection();
         pseudoColumnInfo.Put("IsPseudoColumn", "true");
         columns.Add(MetaTools.CreateExtendedColumn(catalog, schema, table, "IsPseudoColumn", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false, false, null, pseudoColumnInfo));
         if (extraColumns != null)
         {
            foreach (ExtraColumn col in extraColumns)
            {
               columns.Add(MetaTools.CreateColumn(catalog, schema, table, col.OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
      }

      /// <summary>
      /// Four string columns, matching the fields GetSysIdentityRows writes.
      /// </summary>
      private IRowReader GetSysIdentity()
      {
         lock (sysTablesSync)
         {
            if (SYS_IDENTITY == null)
            {
               SYS_IDENTITY = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_IDENTITY.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_identity", "Id", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_IDENTITY.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_identity", "Batch", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_IDENTITY.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_identity", "Operation", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_IDENTITY.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_identity", "Message", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_IDENTITY.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Type and Ordinal_Position are declared as short, although GetSysIndexRows supplies them as
      /// text built by concatenation.
      /// </summary>
      private IRowReader GetSysIndexes()
      {
         lock (sysTablesSync)
         {
            if (SYS_INDEXES == null)
            {
               SYS_INDEXES = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "IndexName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "ColumnName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "IsUnique", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "IsPrimary", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "Type", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "SortOrder", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_INDEXES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_indexes", "Ordinal_Position", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_INDEXES.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Five string columns, matching the fields GetSysProcedureRows writes.
      /// </summary>
      private IRowReader GetSysProcedures()
      {
         lock (sysTablesSync)
         {
            if (SYS_PROCEDURES == null)
            {
               SYS_PROCEDURES = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_PROCEDURES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedures", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDURES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedures", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDURES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedures", "ProcedureName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDURES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedures", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDURES.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedures", "ProcedureType", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_PROCEDURES.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Fifteen columns in the order GetSysProcedureParamRows writes them.
      /// </summary>
      private IRowReader GetSysProcedureParameters()
      {
         lock (sysTablesSync)
         {
            if (SYS_PROCEDUREPARAMETERS == null)
            {
               SYS_PROCEDUREPARAMETERS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "ProcedureName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "Direction", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "NumbericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "IsRequired", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_PROCEDUREPARAMETERS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_procedureparameters", "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_PROCEDUREPARAMETERS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Twelve columns shared by primary key and foreign key rows. Primary key rows leave the
      /// Referenced fields and ForeignKeyName empty.
      /// </summary>
      private IRowReader GetSysKeyColumns()
      {
         lock (sysTablesSync)
         {
            if (SYS_KEYCOLUMNS == null)
            {
               SYS_KEYCOLUMNS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_KEYCOLUMNS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_KEYCOLUMNS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// The same twelve columns as sys_keycolumns, kept as a separate static list.
      /// </summary>
      private IRowReader GetSysForeignKeys()
      {
         lock (sysTablesSync)
         {
            if (SYS_FOREIGNKEYS == null)
            {
               SYS_FOREIGNKEYS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_FOREIGNKEYS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_FOREIGNKEYS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Ten columns describing connection properties, filled from PropertyMetadata rows and the
      /// appended session rows.
      /// </summary>
      private IRowReader GetSysConnectionProps()
      {
         lock (sysTablesSync)
         {
            if (SYS_CONNECTION_PROPS == null)
            {
               SYS_CONNECTION_PROPS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "ShortDescription", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "Type", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "Values", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "Default", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "Category", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "Required", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "Value", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "IsSessionProperty", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_CONNECTION_PROPS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_connection_props", "IsSensitive", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_CONNECTION_PROPS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// NAME and VALUE in upper case; GetRowForFunctionLikeEvaluation writes these exact keys.
      /// </summary>
      private IRowReader GetSysSQLInfo()
      {
         lock (sysTablesSync)
         {
            if (SYS_SQLINFO == null)
            {
               SYS_SQLINFO = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_SQLINFO.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_sqlinfo", "NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_SQLINFO.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_sqlinfo", "VALUE", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_SQLINFO.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Six columns; IsRunning and AffectedRows differ from the others in their ninth argument.
      /// </summary>
      private IRowReader GetSysQueryStats()
      {
         lock (sysTablesSync)
         {
            if (SYS_QUERYSTATS == null)
            {
               SYS_QUERYSTATS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_QUERYSTATS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_querystats", "Id", "255", ordinal++, "string", true, true, null, "", "", "", false, null, false));
               SYS_QUERYSTATS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_querystats", "ConnectionId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_QUERYSTATS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_querystats", "Sql", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_QUERYSTATS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_querystats", "StartTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
               SYS_QUERYSTATS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_querystats", "IsRunning", "3", ordinal++, "boolean", false, false, null, "", "", "", false, null, false));
               SYS_QUERYSTATS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_querystats", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_QUERYSTATS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Ten columns for pending replicate operations; the builder fills them by name, not by
      /// position.
      /// </summary>
      private IRowReader GetSysSyncStatus()
      {
         lock (sysTablesSync)
         {
            if (SYS_SYNCSTATUS == null)
            {
               SYS_SYNCSTATUS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "ReplicateId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "Source", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "Destination", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "Query", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "LastModTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "LastRunTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "Status", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "Info", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
               SYS_SYNCSTATUS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_syncstatus", "Other", "4000", ordinal++, "string", true, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_SYNCSTATUS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Name and Value in mixed case; CreateNameValueRow writes these exact keys.
      /// </summary>
      private IRowReader GetSysOptions()
      {
         lock (sysTablesSync)
         {
            if (SYS_OPTIONS == null)
            {
               SYS_OPTIONS = new ItemList<ColumnInfo>();
               int ordinal = 0;
               SYS_OPTIONS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_options", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
               SYS_OPTIONS.Add(MetaTools.CreateColumn("EvdeFen", "RSS", "sys_options", "Value", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            }
         }
         return new IRowReader(SYS_OPTIONS.ToArray(typeof(ColumnInfo)));
      }

      /// <summary>
      /// Returns the name of the first column flagged as key for the table. It returns an empty
      /// string when the table is null, when no column is a key, or when the lookup throws.
      /// GetSysIdentityRows uses it to pick the Id field.
      /// </summary>
      public static string GetKeyColumnName(SqlTable table, IDataConnection connection)
      {
         string keyColumn = "";
         try
         {
            if (table != null)
            {
               ColumnInfo[] cols = connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
               foreach (ColumnInfo col in cols)
               {
                  if (col.GetIsKey())
                  {
                     keyColumn = col.GetColumnName();
                     break;
                  }
               }
            }
         }
         catch (Exception)
         {
         }
         return keyColumn;
      }

    /// <summary>
    /// Parses a customized-column option in which each value looks like OutputName = InfoKey. For
    /// example, Region=region_code gives output column Region, read from extra info region_code. A
    /// missing option gives an empty list. Extra tokens after the key, or any tokenizer failure,
    /// throw; entries with an empty name or key are dropped.
    /// </summary>
    private static ItemList<ExtraColumn> ParseCustomizedColumns(DbOptions option)
    {
        string[] values = ProviderRegistry.OptionBuilder.GetConfigAsStringArray(option);
        if (values == null)
        {
            return new ItemList<ExtraColumn>();
        }

        ItemList<ExtraColumn> columns = new ItemList<ExtraColumn>();
        foreach (string s in values)
        {
            SqlTokenizer strtok = new SqlTokenizer(s);
            try
            {
                String outputName = strtok.NextToken().Value;
                strtok.EnsureNextToken("=");
                String infoKey = strtok.NextToken().Value;
                if (!strtok.EOF())
                {
                    throw new FtpException("ParseReference", MessageFormatter.Format("CustomizedSysTableOrViewColumns value is invalid.", new object[0]));
                }
                if (!JsonText.IsNullOrEmpty(outputName) && !JsonText.IsNullOrEmpty(infoKey))
                {
                    columns.Add(new ExtraColumn(outputName, infoKey));
                }
            }
            catch (Exception e)
            {
                throw new FtpException("", JsonText.GetMessage(e), e);
            }
        }
        return columns;
    }

    /// <summary>
    /// Builds one row per foreign key column, with IsKey false and IsForeignKey true. When a key
    /// does not state the referenced catalog or schema, the connection's own catalog or schema name
    /// is used. fktype labels every row.
    /// </summary>
    private ItemList<IConnectionSettings2> GetForeignKeyColumnRows(ForeignKeyInfo[] fkeys, String fktype)
    {
        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        foreach (ForeignKeyInfo fkey in fkeys)
        {
            IConnectionSettings2 row = RowFactory.Create();

            row.Add("CatalogName", fkey.GetFkCatalogName());
            row.Add("SchemaName", fkey.GetFkSchemaName());
            row.Add("TableName", fkey.GetFkTableName());
            row.Add("ColumnName", fkey.GetFkColumnName());
            row.Add("IsKey", "false");
            row.Add("IsForeignKey", "true");
            row.Add("PrimaryKeyName", fkey.GetPkName());
            row.Add("ForeignKeyName", fkey.GetFkName());

            String referencedCatalogName = fkey.GetPkCatalogName();
            row.Add("ReferencedCatalogName", referencedCatalogName != null ? referencedCatalogName : con.GetCatalogName());
            String referencedSchemaName = fkey.GetPkSchemaName();
            row.Add("ReferencedSchemaName", referencedSchemaName != null ? referencedSchemaName : con.GetSchemaName());
            row.Add("ReferencedTableName", fkey.GetPkTableName());
            row.Add("ReferencedColumnName", fkey.GetPkColumnName());
            row.Add("ForeignKeyType", fktype);

            rows.Add(row);

        }
        return rows;
    }

    /// <summary>
    /// Builds one row per primary key column. PrimaryKeyName is added only when the extra info
    /// holds a non-empty value.
    /// </summary>
    private static ItemList<IConnectionSettings2> GetKeyColumnRows(ColumnInfo[] cols)
    {
        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        foreach (ColumnInfo col in cols)
        {
            IConnectionSettings2 row = RowFactory.Create();

            row.Add("CatalogName", col.GetCatalogName());
            row.Add("SchemaName", col.GetSchemaName());
            row.Add("TableName", col.GetTableName());
            row.Add("ColumnName", col.GetColumnName());
            row.Add("IsKey", "true");
            row.Add("IsForeignKey", "false");
            string keyName = col.GetExtraInfo("PrimaryKeyName");
            if (!JsonText.IsNullOrEmpty(keyName))
            {
                row.Add("PrimaryKeyName", keyName);
            }

            rows.Add(row);
        }
        return rows;
    }

      /// <summary>
      /// Keeps rows whose value in columnName matches str. LIKE (any case) goes through
      /// TextComparer.Like with the converted pattern, and = compares ignoring case. Any other
      /// operator, such as &lt;&gt;, keeps nothing. Rows with a null value in the column are always
      /// dropped.
      /// </summary>
      private static ItemList<IConnectionSettings2> FilterRows(string columnName, string oper, string str, ItemList<IConnectionSettings2> rows)
      {
         ItemList<IConnectionSettings2> retRows = new ItemList<IConnectionSettings2>();
         String value;
         bool add;
         foreach (IConnectionSettings2 row in rows)
         {
            value = row.Get(columnName);
            if (value != null)
            {
                add = false;
                if (StringHelper.EqualsIgnoreCase(oper, "LIKE")) {
                add = TextComparer.Like(value, JsonText.ReplaceLikePatternToStandardPattern(str));
                }
                else if (oper.Equals("=")) {
                add = StringHelper.EqualsIgnoreCase(value, str);
                }
                if (add) {
                retRows.Add(row);
                }
            }
         }

      return retRows;
    }

    /// <summary>
    /// Builds every SQL capability row, then applies the WHERE clause only when it is a single
    /// comparison of a column with a value, for example NAME = 'GROUP_BY'. Other criteria shapes,
    /// such as an AND of two comparisons, return every row unfiltered. Evaluation errors are
    /// rethrown wrapped.
    /// </summary>
    private ItemList<IConnectionSettings2> GetSysSQLInfoRows(SqlConditionNode criteria, IQueryRequest conn)
    {
        ItemList<IConnectionSettings2> rows = GetSqlInfoRows(conn);
        if (criteria is SqlCriteria)
        {
            SqlCriteria sqlCriteria = (SqlCriteria)criteria;
            if (sqlCriteria.GetLeft() is SqlGeneralColumn && sqlCriteria.GetOperatorAsString() != null && sqlCriteria.GetRight() != null)
            {
                try
                {
                   return FilterRows(sqlCriteria.GetResolvedLeftName(), sqlCriteria.GetOperatorAsString(), sqlCriteria.GetRight().Evaluate().GetValueAsString(null), rows);
                }
                catch (Exception e)
                {
                    throw new FtpException("", ErrorHandling.GetErrorMessage(e), e);
                }
            }
        }
        return rows;
    }

    /// <summary>
    /// Same single-comparison filtering as GetSysSQLInfoRows, applied to the configured option
    /// rows.
    /// </summary>
    private static ItemList<IConnectionSettings2> GetSysOptionsRows(SqlConditionNode criteria)
    {
        ItemList<IConnectionSettings2> rows = GetOptionRows();
        if (criteria is SqlCriteria)
        {
            SqlCriteria sqlCriteria = (SqlCriteria)criteria;
            if (sqlCriteria.GetLeft() is SqlGeneralColumn && sqlCriteria.GetOperatorAsString() != null && sqlCriteria.GetRight() != null)
            {
                try
                {
                    return FilterRows(sqlCriteria.GetResolvedLeftName(), sqlCriteria.GetOperatorAsString(), sqlCriteria.GetRight().Evaluate().GetValueAsString(null), rows);
                }
                catch (Exception e)
                {
                    throw new FtpException("", ErrorHandling.GetErrorMessage(e), e);
                }
            }
        }
        return rows;
    }

      /// <summary>
      /// Returns a single row of ProviderInfo default values under the ten sys_information column
      /// names.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSysInformationRows()
      {
        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        IConnectionSettings2 row = RowFactory.Create();
        row.Add("Product", ProviderInfo.GetDefaultValue("Product"));
        row.Add("Version", ProviderInfo.GetDefaultValue("Version"));
        row.Add("Datasource", ProviderInfo.GetDefaultValue("Datasource"));
        row.Add("NodeId", ProviderInfo.GetDefaultValue("NodeId"));
        row.Add("HelpURL", ProviderInfo.GetDefaultValue("HelpURL"));
        row.Add("License", ProviderInfo.GetDefaultValue("License"));
        row.Add("Location", ProviderInfo.GetDefaultValue("Location"));
        row.Add("Environment", ProviderInfo.GetDefaultValue("Environment"));
        row.Add("DataSyncVersion", ProviderInfo.GetDefaultValue("DataSyncVersion"));
        row.Add("DataSyncCategory", ProviderInfo.GetDefaultValue("DataSyncCategory"));
        rows.Add(row);
        return rows;
    }

      /// <summary>
      /// Produces NAME/VALUE rows describing the SQL support of this connection, mostly from
      /// boolean config flags and typed DbOptions values. Row order follows the order of the Add
      /// calls. DIALECT is the only row that can be missing.
      /// </summary>
      private ItemList<IConnectionSettings2> GetSqlInfoRows(IQueryRequest conn)
      {
        ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();
        string aggList = "";
        // AGGREGATE_FUNCTIONS is an empty string, not NO, when aggs is disabled.
        if (IsConfigEnabled("aggs")) {
          aggList = "AVG, COUNT, MAX, MIN, SUM, DISTINCT";
        }
        rows.Add(GetRowForFunctionLikeEvaluation("AGGREGATE_FUNCTIONS", aggList));
        rows.Add(GetRowForFunctionLikeEvaluation("COUNT", IsConfigEnabled("count") ? "YES" : "NO"));

        rows.Add(GetRowForFunctionLikeEvaluation("IDENTIFIER_QUOTE_OPEN_CHAR", con.GetConfigAsString(DbOptions.IdentifierOpenQuote, "[")));
        rows.Add(GetRowForFunctionLikeEvaluation("IDENTIFIER_QUOTE_CLOSE_CHAR", con.GetConfigAsString(DbOptions.IdentifierCloseQuote, "]")));

        // Operators from ProviderInfo.GetCachedNames are joined with a comma and a space; a null
        // list gives an empty string.
        JsonBuilder supportedOperators = new JsonBuilder();
        String[] ops = GetSupportedOperators();
        if (ops != null)
        {
            foreach (String s in ops)
            {
                if (supportedOperators.GetLength() > 0)
                {
                    supportedOperators.Append(", ");
                }
                supportedOperators.Append(s);
            }
        }
        rows.Add(GetRowForFunctionLikeEvaluation("SUPPORTED_OPERATORS", supportedOperators.ToString()));

        // GROUP_BY is NO when grouping is disabled. When enabled, it is NO_RELATION if
        // groupbynorelation is set and EQUALS_SELECT otherwise; groupbycollate appends ,
        // SQL_GB_COLLATE, giving for example EQUALS_SELECT, SQL_GB_COLLATE.
        String groupBy = "NO";
        if (IsConfigEnabled("groupby")) {
            groupBy = "";
        if (IsConfigEnabled("groupbynorelation")) {
            groupBy = "NO_RELATION";
        }
        else {
            groupBy = "EQUALS_SELECT";
        }
            if (IsConfigEnabled("groupbycollate"))
            {
            groupBy = groupBy + ", SQL_GB_COLLATE";
            }
        }
        rows.Add(GetRowForFunctionLikeEvaluation("GROUP_BY", groupBy));

        // joins takes precedence over joinsfull, so with both set OJ_CAPABILITIES is LEFT, RIGHT,
        // FULL, INNER. With neither set, it is NO and OUTER_JOINS is NO as well.
        String OJ_CAPABILITIES = "";
        if (IsConfigEnabled("joins")) {
        OJ_CAPABILITIES = "LEFT, RIGHT, FULL, INNER";
        }
        else {
        if (IsConfigEnabled("joinsfull")) {
            OJ_CAPABILITIES = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
        }
        }
        rows.Add(GetRowForFunctionLikeEvaluation("OJ_CAPABILITIES", IsConfigEnabled("joins") || IsConfigEnabled("joinsfull") ? OJ_CAPABILITIES : "NO"));
        rows.Add(GetRowForFunctionLikeEvaluation("OUTER_JOINS", IsConfigEnabled("joins") || IsConfigEnabled("joinsfull") ? "YES" : "NO"));

        // Subqueries follow the same precedence: the basic list wins over subqueriesfull, and
        // neither flag gives NO.
        String SQ_CAPABILITIES = "";
        if (IsConfigEnabled("subqueries")) {
          SQ_CAPABILITIES = "COMPARISON, EXISTS, IN";
        }
        else {
        if (IsConfigEnabled("subqueriesfull")) {
            SQ_CAPABILITIES = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
        }
        }
        rows.Add(GetRowForFunctionLikeEvaluation("SUBQUERIES", IsConfigEnabled("subqueries") || IsConfigEnabled("subqueriesfull") ? SQ_CAPABILITIES : "NO"));
        // Each function list comes from config when set, normalized by the helpers below, or from
        // the helper's built-in default.
        rows.Add(GetRowForFunctionLikeEvaluation("STRING_FUNCTIONS", GetStringFunctions(con.GetConfigAsString(DbOptions.StringFunctions))));
        rows.Add(GetRowForFunctionLikeEvaluation("NUMERIC_FUNCTIONS", GetNumericFunctions(con.GetConfigAsString(DbOptions.NumericFunctions))));
        rows.Add(GetRowForFunctionLikeEvaluation("TIMEDATE_FUNCTIONS", GetTimeDateFunctions(con.GetConfigAsString(DbOptions.TimeDateFunctions))));
        rows.Add(GetRowForFunctionLikeEvaluation("REPLICATION_SKIP_TABLES", con.GetConfigAsString(DbOptions.ReplicationSkipTables, null)));
        rows.Add(GetRowForFunctionLikeEvaluation("REPLICATION_TIMECHECK_COLUMNS", con.GetConfigAsString(DbOptions.ReplicationTimeCheckColumns, null)));
        rows.Add(GetRowForFunctionLikeEvaluation("IDENTIFIER_PATTERN", con.GetConfigAsString(DbOptions.IdentifierPattern, null)));
        rows.Add(GetRowForFunctionLikeEvaluation("SUPPORT_TRANSACTION", con.GetConfigAsBoolean(DbOptions.SupportTransaction, false) ? "YES" : "NO"));

        // DIALECT is reported only when the configured object is present and is not a Dialect
        // instance; it is then treated as a string.
        object dialect = con.GetConfigAsObject(DbOptions.Dialect);
        if (dialect != null && !(dialect is Dialect))
        {
            rows.Add(GetRowForFunctionLikeEvaluation("DIALECT", (String)dialect));
        }
        rows.Add(GetRowForFunctionLikeEvaluation("KEY_PROPERTIES", con.GetConfigAsString(DbOptions.KeyProperties, null)));
        rows.Add(GetRowForFunctionLikeEvaluation("SUPPORTS_MULTIPLE_SCHEMAS", con.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false) ? "YES" : "NO"));
        rows.Add(GetRowForFunctionLikeEvaluation("SUPPORTS_MULTIPLE_CATALOGS", con.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false) ? "YES" : "NO"));
        rows.Add(GetRowForFunctionLikeEvaluation("DataSyncVersion".ToUpper(), ProviderInfo.GetDefaultValue("DataSyncVersion")));
        rows.Add(GetRowForFunctionLikeEvaluation("DataSyncCategory".ToUpper(), ProviderInfo.GetDefaultValue("DataSyncCategory")));
        rows.Add(GetRowForFunctionLikeEvaluation("SUPPORTSENHANCEDSQL", IsEnhancedSql(conn) ? "true" : "false"));
        // YES when any of bulkinsert, bulkupdate or bulkdelete is enabled.
        rows.Add(GetRowForFunctionLikeEvaluation("SUPPORTS_BATCH_OPERATIONS",
          con.GetConfigAsBoolean("bulkinsert") ||
          con.GetConfigAsBoolean("bulkupdate") ||
          con.GetConfigAsBoolean("bulkdelete") ? "YES" : "NO"));
        rows.Add(GetRowForFunctionLikeEvaluation("SQL_CAP", GetSQLCap()));
        rows.Add(GetRowForFunctionLikeEvaluation("PREFERRED_CACHE_OPTIONS", (String)con.GetDbOption(DbOptions.PreferredCacheOptions)));
        rows.Add(GetRowForFunctionLikeEvaluation("ENABLE_EF_ADVANCED_QUERY", ProviderRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.EnableEFAdvancedQuery, false) ? "YES" : "NO"));
        return rows;
      }

    /// <summary>
    /// Lists every DbOptions member that has a value in the global option builder as a Name/Value
    /// row named after the enum member. Strings, booleans and ints use ToString, so a boolean shows
    /// True or False. String arrays are joined with commas and no spaces. Other value types and
    /// nulls are skipped.
    /// </summary>
    private static ItemList<IConnectionSettings2> GetOptionRows()
    {
        ItemList<IConnectionSettings2> options = new ItemList<IConnectionSettings2>();
        Array a = Enum.GetValues(typeof(DbOptions));
        if (a != null)
        {
            for (int i = 0; i < a.Length; i++)
            {
                DbOptions option = (DbOptions)a.GetValue(i);
                Object value = ProviderRegistry.OptionBuilder.GetConfigAsObject(option);
                if (value != null)
                {
                    if (value is String || value is Boolean || value is int)
                    {
                        options.Add(CreateNameValueRow(Enum.GetName(typeof(DbOptions), option), value.ToString()));
                    }
                    else if (value is String[])
                    {
                        JsonBuilder optionString = new JsonBuilder();
                        String[] stringArray = (String[])value;
                        for (int j = 0; j < stringArray.Length; j++)
                        {
                            if (j != 0)
                            {
                                optionString.Append(",");
                            }
                            optionString.Append(stringArray[j]);
                        }
                        options.Add(CreateNameValueRow(Enum.GetName(typeof(DbOptions), option), optionString.ToString()));
                    }
                }
            }
        }
        return options;
    }

    /// <summary>
    /// Walks the data access chain from the connection through GetNext and reports true if any link
    /// is an RxOpenSqlStatement. The walk runs to the end even after a match, and an exception from
    /// GetNext ends it.
    /// </summary>
    private static Boolean IsEnhancedSql(IQueryRequest conn)
    {
        Boolean isEnhanced = false;
        IDataAccess neededCapability = conn.GetDbAccess();
        while (neededCapability != null)
        {
            if (neededCapability is RxOpenSqlStatement)
            {
                isEnhanced = true;
            }

            try
            {
                neededCapability = neededCapability.GetNext();
            }
            catch (Exception)
            {
                neededCapability = null;
            }
        }
        return isEnhanced;
    }

    /// <summary>
    /// Normalizes a comma-separated list by trimming and uppercasing each entry and joining the
    /// entries with commas, so " left , Right" becomes LEFT,RIGHT. An empty or null setting returns
    /// the default list.
    /// </summary>
    private static String GetStringFunctions(String stringFunctions)
    {
        if (!JsonText.IsNullOrEmpty(stringFunctions))
        {
            JsonBuilder functionListBuilder = new JsonBuilder();
            string[] functionList = JsonText.ConvertToStringArray(stringFunctions, ',');
            for (int i = 0; i < functionList.Length; i++)
            {
                string function = functionList[i];
                string trimmedFunction = function.Trim();
                if (functionListBuilder.GetLength() > 0)
                {
                    functionListBuilder.Append(",");
                }
                functionListBuilder.Append(trimmedFunction.ToUpper());
            }
            return functionListBuilder.ToString();
        }
        else
        {
            return "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
        }
    }

    /// <summary>
    /// Same normalization as GetStringFunctions, with a default list of numeric functions.
    /// </summary>
    private static String GetNumericFunctions(String numericFunctions)
    {
        if (!JsonText.IsNullOrEmpty(numericFunctions))
        {
            JsonBuilder functionListBuilder = new JsonBuilder();
            string[] functionList = JsonText.ConvertToStringArray(numericFunctions, ',');
            for (int i = 0; i < functionList.Length; i++)
            {
                string function = functionList[i];
                string trimmedFunction = function.Trim();
                if (functionListBuilder.GetLength() > 0)
                {
                    functionListBuilder.Append(",");
                }
                functionListBuilder.Append(trimmedFunction.ToUpper());
            }
            return functionListBuilder.ToString();
        }
        else
        {
            return "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
        }
    }

    /// <summary>
    /// Same normalization as GetStringFunctions, with a default list of date and time functions.
    /// </summary>
    private static String GetTimeDateFunctions(String timeDateFunctions)
    {
        if (!JsonText.IsNullOrEmpty(timeDateFunctions))
        {
            JsonBuilder functionListBuilder = new JsonBuilder();
            string[] functionList = JsonText.ConvertToStringArray(timeDateFunctions, ',');
            for (int i = 0; i < functionList.Length; i++)
            {
                string function = functionList[i];
                string trimmedFunction = function.Trim();
                if (functionListBuilder.GetLength() > 0)
                {
                    functionListBuilder.Append(",");
                }
                functionListBuilder.Append(trimmedFunction.ToUpper());
            }
            return functionListBuilder.ToString();
        }
        else
        {
            return "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
        }
    }

      /// <summary>
      /// Builds a NAME/VALUE row for sys_sqlinfo; the keys match that table's upper-case column
      /// names.
      /// </summary>
      private static IConnectionSettings2 GetRowForFunctionLikeEvaluation(string NAME, string VALUE)
      {

            IConnectionSettings2 row = RowFactory.Create();
            row.Add("NAME", NAME);
            row.Add("VALUE", VALUE);
            return row;
      }

      /// <summary>
      /// Builds a Name/Value row for sys_options; the keys match that table's mixed-case column
      /// names.
      /// </summary>
      private static IConnectionSettings2 CreateNameValueRow(string name, string value)
      {
            IConnectionSettings2 row = RowFactory.Create();
            row.Add("Name", name);
            row.Add("Value", value);
            return row;
      }

       /// <summary>
       /// Reads a boolean flag by name from the connection's config.
       /// </summary>
       private bool IsConfigEnabled(string name)
       {
            return con.GetConfigAsBoolean(name);
       }

       private static string GetSQLCap()
       {
           return ProviderInfo.GetSupportedOperations();
       }

       /// <summary>
       /// Returns true or false as text. The default is false for VIEW and true otherwise, where
       /// the type is tableType if given and the info's own type if not. An IsUpdateable extra info
       /// value overrides the default: a TABLE without extra info gives true, and a VIEW with
       /// IsUpdateable = true also gives true.
       /// </summary>
       private static string IsUpdateable(TableInfo info, String tableType)
       {
        Boolean dupd;
        if (JsonText.IsNullOrEmpty(tableType))
        {
            tableType = info.GetTableType();
        }
        if (JsonText.EqualsIgnoreCase("VIEW", tableType))
        {
            dupd = false;
        }
        else
        {
            dupd = true;
        }
        return JsonText.ToBoolean(info.GetExtraInfo("IsUpdateable"), dupd) == true ? "true" : "false";
       }

       /// <summary>
       /// Supplies the names reported as SUPPORTED_OPERATORS, taken from ProviderInfo.
       /// </summary>
       private static string[] GetSupportedOperators()
       {
           return ProviderInfo.GetCachedNames();
       }

       /// <summary>
       /// Parses the table and view extras if needed and returns them concatenated, tables first.
       /// This order must match the value order in GetSysTablesViewsRows.
       /// </summary>
       private static ItemList<ExtraColumn> GetCustomizedTablesViews()
       {
        EnsureCustomizedTables();
        EnsureCustomizedViews();
        ItemList<ExtraColumn> columns = new ItemList<ExtraColumn>();
        foreach (ExtraColumn col in customizedTables)
        {
            columns.Add(col);
        }
        foreach (ExtraColumn col in customizedViews)
        {
            columns.Add(col);
        }
        return columns;
       }

       /// <summary>
       /// Each Ensure method parses its option once and caches the result, possibly empty, for the
       /// process. The column builders call them from inside the sysTablesSync lock.
       /// </summary>
       private static void EnsureCustomizedCatalogs()
       {
        if (customizedCatalogs == null)
        {
            customizedCatalogs = ParseCustomizedColumns(DbOptions.CustomizedSysCatalogs);
        }
       }

       private static void EnsureCustomizedTables()
       {
        if (customizedTables == null)
        {
            customizedTables = ParseCustomizedColumns(DbOptions.CustomizedSysTables);
        }
       }

       private static void EnsureCustomizedViews()
       {
        if (customizedViews == null)
        {
            customizedViews = ParseCustomizedColumns(DbOptions.CustomizedSysViews);
        }
       }

       private static void EnsureCustomizedTableColumns()
       {
        if (customizedTableColumns == null)
        {
            customizedTableColumns = ParseCustomizedColumns(DbOptions.CustomizedSysTableColumns);
        }
       }

       private static void EnsureCustomizedViewColumns()
       {
        if (customizedViewColumns == null)
        {
            customizedViewColumns = ParseCustomizedColumns(DbOptions.CustomizedSysViewColumns);
        }
       }

       /// <summary>
       /// Collects every value the WHERE clause gives for a column name, resolving parameters from
       /// parms. A missing parameter throws a 400 error naming it, and a SQL NULL gives a null
       /// entry. When no expression matches, the result is null rather than an empty array.
       /// </summary>
       private static String[] GetLikelyValues(SqlQueryStatement query, String name, QueryParameterCollection parms)
       {
        SqlExpression[] expr = CriteriaTools.GetSqlValueExpressions(query.GetCriteria(), name);
        if (expr == null || expr.Length == 0)
        {
            return null;
        }
        String[] values = new String[expr.Length];
        for (int i = 0; i < expr.Length; i++)
        {
            if (ExpressionTools.IsParameter(expr[i]))
            {
                QueryParameter parameter = CriteriaTools.GetParameter(parms, ((SqlValueExpression)expr[i]).GetParameterName());
                if (parameter == null)
                {
                    throw ExceptionFactory.GetInvalidQuery(400, MessageFormatter.Format("Parameter {0} was not found in the parameter collection.", new object[] { ((SqlValueExpression)expr[i]).GetParameterName() }));
                }
                values[i] = parameter.GetValueAsString();
            }
            else
            {
                SqlValue sqlValue = expr[i].Evaluate();
                if (sqlValue.GetValueType() == SqlValueType.NULL)
                {
                    values[i] = null;
                }
                else
                {
                    values[i] = sqlValue.GetValueAsString(null);
                }
            }
        }

        return values;
    }

    /// <summary>
    /// Shorthand for the lookup without addBeforeIfNotFound.
    /// </summary>
    private String GetLikelyValue(SqlQueryStatement query, String name, QueryParameterCollection parms)
    {
        return GetLikelyValue(query, name, parms, false);
    }

    /// <summary>
    /// Finds the WHERE value for a column, whether the query refers to it by name or by alias. For
    /// SELECT TableName AS tn, asking for TableName first looks up TableName in the criteria and,
    /// if nothing is found, retries with tn. A name that is not in the select list is looked up as
    /// given.
    /// </summary>
    private String GetLikelyValue(SqlQueryStatement query, String name, QueryParameterCollection parms, Boolean addBeforeIfNotFound)
    {
        String fname = name;
        String alias = name;
        foreach (SqlColumn nextColumn in query.GetColumns())
        {
            if (StringHelper.EqualsIgnoreCase(name, nextColumn.GetAlias()) || StringHelper.EqualsIgnoreCase(name, nextColumn.GetColumnName()))
            {
                fname = nextColumn.GetColumnName();
                alias = nextColumn.GetAlias();
                break;
            }
        }

        String sv = GetLikelyValueHelper(query, fname, parms, addBeforeIfNotFound);
        if (sv == null && !StringHelper.EqualsIgnoreCase(fname, alias))
        {
            return GetLikelyValueHelper(query, alias, parms, addBeforeIfNotFound);
        }
        else
        {
            return sv;
        }
    }

    /// <summary>
    /// Resolves the expression CriteriaTools picks for the name. No expression gives null, and a
    /// parameter is read from parms, throwing a 400 error naming it when missing. A literal is
    /// evaluated, with SQL NULL returned as null.
    /// </summary>
    private String GetLikelyValueHelper(SqlQueryStatement query, String name, QueryParameterCollection parms, Boolean addBeforeIfNotFound)
    {
        SqlExpression expr = CriteriaTools.GetLikelySqlExpression(query.GetCriteria(), name, addBeforeIfNotFound);
        QueryParameter parameter;
        if (expr == null)
        {
            return null;
        }
        else if (ExpressionTools.IsParameter(expr))
        {
            parameter = CriteriaTools.GetParameter(parms, ((SqlValueExpression)expr).GetParameterName());
            if (parameter == null)
            {
                throw ExceptionFactory.GetInvalidQuery(400, MessageFormatter.Format("Parameter {0} was not found in the parameter collection.", new object[] { ((SqlValueExpression)expr).GetParameterName() }));
            }
            return parameter.GetValueAsString();
        }
        else
        {
            SqlValue sqlValue = expr.Evaluate();
            if (sqlValue.GetValueType() == SqlValueType.NULL)
            {
                return null;
            }
            return sqlValue.GetValueAsString(null);
        }
    }
   }
}
