/*
 * Runs named ".rsd" scripts through ExecuteAndCollect to answer transaction, catalog, schema,
 * table, column, index, procedure and parameter requests, turning each result row into the
 * matching metadata object. Most operations first test whether their script is available. When the
 * test fails, they throw, return null, or pass the call to InnerDataAccess, depending on the
 * method. Catalogs, schemas and procedures merge InnerDataAccess results with script rows. Tables,
 * views and columns use InnerDataAccess only when the script route yields null. ExecuteQuery sends
 * CREATE, DROP and ALTER TABLE to sys_tables.rsd handlers, and GetColumns and Connect can also
 * generate per-table schema files, guarded by the generatingSchemaFiles flag.
 */
using System;
using System.Collections;
using System.Data;
using EvdeFen.Sql;

namespace FacebookConnector {
  /// <summary>
  /// Instance state is only the generatingSchemaFiles flag; s_excludedColumns is static, so every
  /// instance shares it once InitExcludedColumns has filled it. Almost every method repeats the
  /// same availability test on its script name before choosing the script route or another one.
  /// </summary>
  class MetadataConnection : QueryExecutorBase {
    /// <summary>
    /// Filled lazily by InitExcludedColumns; these row fields become EvdeFen.Sql.ColumnInfo arguments, so they
    /// are kept out of the extra property list.
    /// </summary>
    private static string[] s_excludedColumns;
    /// <summary>
    /// True only while GetColumns or Connect is inside its schema-generation block. It is set
    /// before GenerateSchemaFilesOption.N() and cleared in the matching finally. A GetColumns or
    /// Connect call on this instance made during that work therefore skips generation instead of
    /// starting another round.
    /// </summary>
    private bool generatingSchemaFiles = false;

	/// <summary>
	/// Both arguments go straight to QueryExecutorBase and nothing else is set up;
	/// s_excludedColumns stays null until the first BuildColumns call.
	/// </summary>
	public MetadataConnection(IDataConnection connection, IDataAccess dataAccess)
	  : base(connection, dataAccess) {
	}

    /// <summary>
    /// Sends Verb GETAUTOCOMMIT to sys_transaction.rsd when the script passes the availability
    /// test, and otherwise asks InnerDataAccess. The answer comes from the autocommit field of the
    /// first returned row only, read through Strings.xj with true as its second argument.
    /// </summary>
    public override bool GetAutoCommit() {
      string scriptName = "sys_transaction.rsd";
      // Availability test used throughout: the script route is taken if Strings.u accepts
      // Strings.k(Connection.aM(), scriptName), or else if GetOrCreateSchema().x(scriptName) is
      // true. InnerDataAccess is consulted only when both fail.
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        NameValueTable input = new NameValueTable();
        input.O("Verb", "GETAUTOCOMMIT");
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        ResultList<IParameterBag> rows = ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
        // A null or empty result falls through to the final return true, not to InnerDataAccess,
        // because the else branch was never entered.
        if (rows != null && rows.H() > 0) {
          return Strings.xj(rows.RK(0).GetValue("autocommit"), true);
        }
      } else if (InnerDataAccess != null) {
        return InnerDataAccess.GetAutoCommit();
      }
      // Reached when the script returned no rows, or when the script is unavailable and
      // InnerDataAccess is null, so true is the default answer.
      return true;
    }

    /// <summary>
    /// Sends the flag as the literal string "true" or "false" under AutoCommit, together with Verb
    /// SETAUTOCOMMIT. When the script is unavailable and InnerDataAccess is null, the call does
    /// nothing and raises no error.
    /// </summary>
    public override void SetAutoCommit(bool IsAutoCommit) {
      string scriptName = "sys_transaction.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        NameValueTable input = new NameValueTable();
        input.O("Verb", "SETAUTOCOMMIT");
        input.O("AutoCommit", IsAutoCommit ? "true" : "false");
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        // The returned rows are not read; only an exception from ExecuteAndCollect reaches the
        // caller.
        ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
      } else if (InnerDataAccess != null) {
        InnerDataAccess.SetAutoCommit(IsAutoCommit);
      }
    }

    /// <summary>
    /// Same shape as SetAutoCommit with Verb BEGIN. The script route and the InnerDataAccess route
    /// exclude each other, so the wrapped data access never sees the call while the script is
    /// available.
    /// </summary>
    public override void BeginTransaction() {
      string scriptName = "sys_transaction.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        NameValueTable input = new NameValueTable();
        input.O("Verb", "BEGIN");
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
      } else if (InnerDataAccess != null) {
        InnerDataAccess.BeginTransaction();
      }
    }

    /// <summary>
    /// Sends Verb COMMIT by the same exclusive routing as BeginTransaction; nothing here checks
    /// that a transaction was begun first.
    /// </summary>
    public override void CommitTransaction() {
      string scriptName = "sys_transaction.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        NameValueTable input = new NameValueTable();
        input.O("Verb", "COMMIT");
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
      } else if (InnerDataAccess != null) {
        InnerDataAccess.CommitTransaction();
      }
    }

    /// <summary>
    /// Sends Verb ROLLBACK with the same routing. As with the other transaction verbs, the rows are
    /// ignored and AuthLevel.SELECTONLY is passed.
    /// </summary>
    public override void RollbackTransaction() {
      string scriptName = "sys_transaction.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        NameValueTable input = new NameValueTable();
        input.O("Verb", "ROLLBACK");
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
      } else if (InnerDataAccess != null) {
        InnerDataAccess.RollbackTransaction();
      }
    }

    /// <summary>
    /// Unlike the other transaction methods, no script is consulted. The value comes only from
    /// InnerDataAccess, and -1 is returned when there is none, even if SetIsolationLevel sent a
    /// level to sys_transaction.rsd.
    /// </summary>
    public override int GetIsolationLevel() {
      if(InnerDataAccess != null) {
        return InnerDataAccess.GetIsolationLevel();
      }
      return -1;
    }

    /// <summary>
    /// Translates a System.Data.IsolationLevel value into the phrase sent under IsolationLevel with
    /// Verb SETISOLATIONLEVEL; for example, (int)IsolationLevel.ReadCommitted becomes "READ
    /// COMMITTED". The translation happens only on the script route, and InnerDataAccess receives
    /// the raw integer.
    /// </summary>
    public override void SetIsolationLevel(int level) {
      string scriptName = "sys_transaction.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        NameValueTable input = new NameValueTable();
        input.O("Verb", "SETISOLATIONLEVEL");
        switch(level){
          case (int)System.Data.IsolationLevel.ReadUncommitted:
            input.O("IsolationLevel", "READ UNCOMMITTED");
            break;
          case (int)System.Data.IsolationLevel.ReadCommitted:
            input.O("IsolationLevel", "READ COMMITTED");
            break;
          // Unspecified shares the RepeatableRead case, so a caller passing Unspecified gets
          // REPEATABLE READ on the script route.
          case (int)System.Data.IsolationLevel.Unspecified:
          case (int)System.Data.IsolationLevel.RepeatableRead:
            input.O("IsolationLevel", "REPEATABLE READ");
            break;
          case (int)System.Data.IsolationLevel.Serializable:
            input.O("IsolationLevel", "SERIALIZABLE");
            break;
          // Any other level, such as Snapshot or Chaos, throws a FilterException before the script
          // runs, so nothing is sent.
          default:
            throw new FilterException("ConnectionException", MessageFormatter.H("Feature is not supported.", new object[0]));
        }
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
      } else if(InnerDataAccess != null) {
        InnerDataAccess.SetIsolationLevel(level);
      }
    }

    /// <summary>
    /// Has no body, so a reset changes no state of this class, including generatingSchemaFiles.
    /// </summary>
    public override void Reset() {
    }

    /// <summary>
    /// Collects InnerDataAccess catalogs first, then appends one CatalogInfo per sys_catalogs.rsd
    /// row, so wrapped catalogs come first in the returned array. If the script fails the
    /// availability test, the method throws even when InnerDataAccess has already supplied
    /// catalogs.
    /// </summary>
    public override CatalogInfo[] GetCatalogs() {
      ResultList<CatalogInfo> catalogs = new ResultList<CatalogInfo>();
      if (InnerDataAccess != null) {
        CatalogInfo[] innerCatalogs = InnerDataAccess.GetCatalogs();
        if (innerCatalogs != null) {
          foreach (CatalogInfo catalog in innerCatalogs) {
            catalogs.Add(catalog);
          }
        }
      }
      
      string scriptName = "sys_catalogs.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        // No input table is passed, so the script gets no filter. AuthLevel.ALL is used here,
        // where GetIndexes and the table lookups pass SELECTONLY.
        ResultList<IParameterBag> rows = ExecuteAndCollect(null, null, 0, scriptUri, null, 0, AuthLevel.ALL);
        if (rows != null) {
          using (RecordEnumerator<IParameterBag> enumerator = rows.P()) {
            while (enumerator.MoveNext()) {
              IParameterBag row = enumerator.Current;
              string catalogName = row.GetValue("BaseCatalogName");
              // Every non-null field of the row, BaseCatalogName included, goes into the property
              // list, because no exclusion array is passed.
              ResultList<string> properties = GetMetadataNameValueList(row, null);
              catalogs.Add(new CatalogInfo(catalogName, properties));
            }
          }
        }
      } else {
        throw MessageFormatter.ti("ConnectionException", "Invalid object name '{0}'.", new object[]{scriptName});
      }

      return (CatalogInfo[])catalogs.x(typeof(CatalogInfo));
    }

    /// <summary>
    /// Uses the same merge order as GetCatalogs: InnerDataAccess schemas first, then one SchemaInfo
    /// per sys_schemas.rsd row, and an error if the script is unavailable. The extra properties
    /// here are a NameValueTable from GetMetadataProperties rather than the flat list the other
    /// lookups use.
    /// </summary>
    public override SchemaInfo[] GetSchemas(string Catalog) {
      ResultList<SchemaInfo> schemas = new ResultList<SchemaInfo>();
      if (InnerDataAccess != null) {
        SchemaInfo[] innerSchemas = InnerDataAccess.GetSchemas(Catalog);
        if (innerSchemas != null) {
          foreach (SchemaInfo schema in innerSchemas) {
            schemas.Add(schema);
          }
        }
      }
      
      string scriptName = "sys_schemas.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        NameValueTable input = new NameValueTable();
        // A null Catalog leaves CatalogName out of the input entirely rather than sending an empty
        // value.
        if (Catalog != null) {
          input.O("CatalogName", Catalog);
        }
        ResultList<IParameterBag> rows = ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.ALL);
        if (rows != null) {
          using (RecordEnumerator<IParameterBag> enumerator = rows.P()) {
            while (enumerator.MoveNext()) {
              IParameterBag row = enumerator.Current;
              NameValueTable properties = GetMetadataProperties(row);
              schemas.Add(new SchemaInfo(row.GetValue("BaseCatalogName"), row.GetValue("BaseSchemaName"), properties));
            }
          }
        }
      } else {
        throw MessageFormatter.ti("ConnectionException", "Invalid object name '{0}'.", new object[]{scriptName});
      }
      return (SchemaInfo[])schemas.x(typeof(SchemaInfo));
    }

    /// <summary>
    /// GetTablesNative returns null only when sys_tables.rsd is unavailable. An empty array from
    /// the script is returned as is and does not trigger the fallback. The fallback calls
    /// InnerDataAccess.GetTables without TableTypes, and an empty array is the last resort.
    /// </summary>
    public override TableInfo[] GetTablesByTypes(string Catalog, string Schema, string Table, string[] TableTypes) {
      TableInfo[] tables = GetTablesNative(Catalog, Schema, Table, TableTypes);
      return tables != null ? tables : (InnerDataAccess != null ? InnerDataAccess.GetTables(Catalog, Schema, Table) : new TableInfo[0]);
    }

    /// <summary>
    /// Reads sys_tables.rsd and types every entry TABLE; the fallback rules match GetTablesByTypes.
    /// </summary>
    public override TableInfo[] GetTables(string Catalog, string Schema, string Table) {
      TableInfo[] tables = GetTablesViews(Catalog, Schema, Table, TableKind.TABLES);
      return tables != null ? tables : (InnerDataAccess != null ? InnerDataAccess.GetTables(Catalog, Schema, Table) : new TableInfo[0]);
    }

    /// <summary>
    /// Reads sys_views.rsd and types every entry VIEW. It falls back to InnerDataAccess.GetViews
    /// only when that script is unavailable.
    /// </summary>
    public override TableInfo[] GetViews(string Catalog, string Schema, string View) {
      TableInfo[] views = GetTablesViews(Catalog, Schema, View, TableKind.VIEWS);
      return views != null ? views : (InnerDataAccess != null ? InnerDataAccess.GetViews(Catalog, Schema, View) : new TableInfo[0]);
    }

    /// <summary>
    /// Returns the script's columns, or InnerDataAccess columns when GetColumnsNative returns null,
    /// and may first generate schema files for the tables seen. Null is replaced by an empty array
    /// at the end, so callers never receive null.
    /// </summary>
    public override EvdeFen.Sql.ColumnInfo[] GetColumns(string Catalog, string Schema, string Table) {
      EvdeFen.Sql.ColumnInfo[] columns = GetColumnsNative(Catalog, Schema, Table);
      if(null == columns && InnerDataAccess != null) {
        columns = InnerDataAccess.GetColumns(Catalog, Schema, Table);
      }
          
      // The flag is set inside the try, so the finally clears it and calls
      // GenerateSchemaFilesOption.T() even if N(), a property read or a generation step throws.
      if(!this.generatingSchemaFiles) {
        try {
          this.generatingSchemaFiles = true;
          QueryExecutorBase.GenerateSchemaFilesOption.N();
          String autogenerateSchemaFiles = Connection.GetConnectionProperty("GenerateSchemaFiles");
          bool ignore = Connection.tp("_ignore_generateschemafiles", false);
          // Generation runs only when Strings.xv accepts "OnUse" against the GenerateSchemaFiles
          // connection property and Connection.tp gives false for _ignore_generateschemafiles.
          if (Strings.xv("OnUse", autogenerateSchemaFiles) && !ignore) {
            // With no table named, the columns may span several tables, and one file is generated
            // per run of consecutive columns that share catalog, schema and table, compared
            // without case. For columns Orders.Id, Orders.Date and Items.Sku, the loop visits
            // Orders and then Items. A table whose columns reappear after another table's would be
            // visited again.
            if (Table == null) {
              String currentCatalog = null, currentSchema = null, currentTable = null;

              foreach (EvdeFen.Sql.ColumnInfo column in columns) {
                if (!Strings.EqualsIgnoreCase(currentTable, column.GetTableName()) || !Strings.EqualsIgnoreCase(currentSchema, column.GetSchemaName()) || !Strings.EqualsIgnoreCase(currentCatalog, column.GetCatalogName())) {
                  GenerateSchemaFile(column.GetCatalogName(), column.GetSchemaName(), column.GetTableName());
                  currentCatalog = column.GetCatalogName();
                  currentSchema = column.GetSchemaName();
                  currentTable = column.GetTableName();
                }
              }
            }
            else {
              // With a table named, only that table's file is considered, using the caller's
              // Catalog and Schema rather than the values on the returned columns.
              GenerateSchemaFile(Catalog, Schema, Table);
            }
          }
        } finally {
          QueryExecutorBase.GenerateSchemaFilesOption.T();
          this.generatingSchemaFiles = false;
        }
      }

      if(columns != null) {
        return columns;
      }
      
      return new EvdeFen.Sql.ColumnInfo[0];
    }

    /// <summary>
    /// Runs sys_indexes.rsd with any non-null Catalog, Schema and Table as filters and builds one
    /// IndexInfo per returned row, that is, one per indexed column. There is no InnerDataAccess
    /// fallback: an unavailable script raises UnsupportedFeatureException.
    /// </summary>
    public override IndexInfo[] GetIndexes(string Catalog, string Schema, string Table) {
      ResultList<IndexInfo> indexes = new ResultList<IndexInfo>();
      string scriptName = "sys_indexes.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        ResultList<IParameterBag> rows = null;
        NameValueTable input = new NameValueTable();
        if (Catalog != null) {
          input.O("CatalogName", Catalog);
        }
        if (Schema != null) {
          input.O("SchemaName", Schema);
        }
        if (Table != null) {
          input.O("TableName", Table);
        }
        try {
          rows = ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
        } catch (FilterException ex) {
          if (Connection.tc(DbOptions.CaseSensitive, false) && Strings.EqualsIgnoreCase("404", ex.u())) {
            throw MessageFormatter.y(ex.u(), ex.W() + "\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ex, new object[]{ ProviderSettings.DataSourceName });
          }
          throw;
        }

        // These two options decide whether row-level catalog and schema names may override the
        // connection defaults inside the loop.
        bool multipleSchemas = Connection.sl(DbOptions.SupportsMultipleSchemas);
        bool multipleCatalogs = Connection.sl(DbOptions.SupportsMultipleCatalogs);

        // indexCounts holds, for each index name, the last position handed out, and that position
        // becomes the column's place within the index. For rows PK(Id), PK(Line) and IX(Date), the
        // positions are 1, 2 and 1.
        SqlParserCache<string, int> indexCounts = new SqlParserCache<string, int>();
        int count = 0;
        using (RecordEnumerator<IParameterBag> enumerator = rows.P()) {
          while (enumerator.MoveNext()) {
            IParameterBag row = enumerator.Current;
            // Catalog and schema restart from the connection defaults on every row. They are
            // replaced by BaseCatalogName and BaseSchemaName only on multi-catalog or multi-schema
            // connections, and BaseSchemaName needs multiple-schema support specifically.
            String catalogName = Connection.GetCatalogName();
            String schemaName = Connection.GetSchemaName();

            if (multipleSchemas || multipleCatalogs) {
              if(row.GetValue("BaseCatalogName") != null) {
                catalogName = row.GetValue("BaseCatalogName");
              }
              if (multipleSchemas && row.GetValue("BaseSchemaName") != null) {
                schemaName = row.GetValue("BaseSchemaName");
              }
            }
            // Table is reassigned from the row, so a later row without TableName inherits the
            // previous row's table instead of the original argument.
            if(row.GetValue("TableName") != null) {
              Table = row.GetValue("TableName");
            }

            string columnName = row.GetValue("ColumnName");
            string indexName = row.GetValue("IndexName");
            int indexType = Strings.xY(row.GetValue("IndexType"), 3);
            bool isKey = Strings.xj(row.GetValue("IsKey"), false);
            bool isUnique = Strings.xj(row.GetValue("IsUnique"), false);

            // An unnamed index is named after its column, so column OrderDate becomes
            // OrderDate_Index. Two unnamed rows for the same column would therefore share one
            // counter.
            if(Strings.IsNullOrEmpty(indexName)) {
              indexName = columnName + "_Index";
            }
            if (indexCounts.Contains((object)indexName)) {
              count = indexCounts.H(indexName) + 1;
            }
            else {
              count = 1;
            }
            indexCounts.k(indexName, count);

            NameValueTable properties = new NameValueTable();
            // The stored count is passed as the column's position, so the first column of an index
            // gets 1 and the second gets 2.
            indexes.Add(new IndexInfo(GetCatalogOrDefault(catalogName), GetSchemaOrDefault(schemaName), Table, indexName, columnName, isUnique, isKey, indexType, "A", count, properties));
          }
        }
      } else {
        throw new UnsupportedFeatureException("Get_indexes is not supported.");
      }
      
      return (IndexInfo[])indexes.x(typeof(IndexInfo));
    }

    /// <summary>
    /// Lists procedures from sys_sps.rsd and then appends InnerDataAccess procedures, the reverse
    /// of the order in GetCatalogs. An unavailable script is not an error here: only the
    /// InnerDataAccess part is returned.
    /// </summary>
    public override SpInfo[] GetProcedures(string Catalog, string Schema, string Procedure) {
      ResultList<SpInfo> procedures = new ResultList<SpInfo>();
      string scriptName = "sys_sps.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        ResultList<IParameterBag> rows = null;
        NameValueTable input = new NameValueTable();
        if (Catalog != null) {
          input.O("CatalogName", Catalog);
        }
        if (Schema != null) {
          input.O("SchemaName", Schema);
        }
        if (Procedure != null) {
          input.O("ProcedureName", Procedure);
        }
        try {
          rows = ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
        } catch (FilterException ex) {
          if (Connection.tc(DbOptions.CaseSensitive, false) && Strings.EqualsIgnoreCase("404", ex.u())) {
            throw MessageFormatter.y(ex.u(), ex.W() + "\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ex, new object[]{ ProviderSettings.DataSourceName });
          }
          throw;
        }
        using (RecordEnumerator<IParameterBag> enumerator = rows.P()) {
          while (enumerator.MoveNext()) {
            IParameterBag row = enumerator.Current;
            string catalogName = row.GetValue("BaseCatalogName");
            string schemaName = row.GetValue("BaseSchemaName");
            string procedureName = row.GetValue("ProcedureName");
            string procedureType = row.GetValue("ProcedureType");
            // A null or empty ProcedureType is reported as PROCEDURE.
            if (Strings.IsNullOrEmpty(procedureType)) {
              procedureType = "PROCEDURE";
            }
            String description = row.GetValue("Description");
            // A row passes the catalog check when the requested Catalog or the row's catalog is
            // null, and otherwise only if StringHelper.C accepts the pair. The schema check works
            // the same way, and both must pass. Procedure is sent to the script but not checked
            // again here.
            bool catalogMatches = Catalog == null || catalogName == null ? true : StringHelper.C(Catalog, catalogName);
            bool schemaMatches = Schema == null || schemaName == null ? true : StringHelper.C(Schema, schemaName);
            if (catalogMatches && schemaMatches) {
              ResultList<string> properties = GetMetadataNameValueList(row, null);
              procedures.Add(new SpInfo(GetCatalogOrDefault(catalogName), GetSchemaOrDefault(schemaName), procedureName, procedureType, description, properties));
            }
          }
        }
      }

      if (InnerDataAccess != null) {
        SpInfo[] innerProcedures = InnerDataAccess.GetProcedures(Catalog, Schema, Procedure);
        if (innerProcedures != null) {
          foreach (SpInfo procedure in innerProcedures) {
            procedures.Add(procedure);
          }
        }
      }

      return (SpInfo[])procedures.x(typeof(SpInfo));
    }

    /// <summary>
    /// Returns parameters from sys_spparams.rsd when it passes the availability test, and otherwise
    /// InnerDataAccess parameters or an empty array. Unlike GetProcedures, the two sources are
    /// never combined.
    /// </summary>
    public override SpParameterInfo[] GetProcedureParameters(string Catalog, string Schema, string ProcedureName) {
      string scriptName = "sys_spparams.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        NameValueTable input = new NameValueTable();
        IParameterBag config = RowFactory.CreateRow();

        config.Set("description", "Stored procedure listing from sys script.");
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        if (ProcedureName != null) {
          input.O("ProcedureName", ProcedureName);
        }
        if (Catalog != null) {
          input.O("CatalogName", Catalog);
        }
        if (Schema != null) {
          input.O("SchemaName", Schema);
        }
        ResultList<IParameterBag> rows = null;
        try {
          rows = ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
        } catch (FilterException ex) {
          if (Connection.tc(DbOptions.CaseSensitive, false) && Strings.EqualsIgnoreCase("404", ex.u())) {
            throw MessageFormatter.y(ex.u(), ex.W() + "\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ex, new object[]{ ProviderSettings.DataSourceName });
          }
          throw;
        }

        // The ordinal counts kept rows from 0 across the whole result and is not reset for each
        // procedure, so parameters a and b of P1 and c of P2 get 0, 1 and 2.
        int ordinal = 0;
        ResultList<SpParameterInfo> parameters = new ResultList<SpParameterInfo>();
        using (RecordEnumerator<IParameterBag> enumerator = rows.P()) {
          while (enumerator.MoveNext()) {
            IParameterBag row = enumerator.Current;
            string catalogName = row.GetValue("BaseCatalogName");
            string schemaName = row.GetValue("BaseSchemaName");
            string proc = row.GetValue("ProcedureName");
            // Rows with a null or empty ProcedureName are skipped and use up no ordinal.
            if (!Strings.IsNullOrEmpty(proc)) {
              string parameterName = row.GetValue("ParameterName");
              string direction = row.GetValue("Direction");
              string dataTypeName = row.GetValue("DataTypeName");
              string columnSize = row.GetValue("ColumnSize");
              // A missing ColumnSize is sent as the string "2000"; NumericScale is passed on as
              // read, possibly null.
              if (Strings.IsNullOrEmpty(columnSize)) {
                columnSize = "2000";
              }
              string scale = row.GetValue("NumericScale");
              String description = row.GetValue("Description");
              bool isReq = Strings.xj(row.GetValue("IsRequired"), false);
              ResultList<string> properties = GetMetadataNameValueList(row, null);
              parameters.Add(ColumnDefinitionFactory.B(GetCatalogOrDefault(catalogName), GetSchemaOrDefault(schemaName), proc, parameterName, direction, isReq, dataTypeName, columnSize, scale, description, ordinal++, properties));
            }
          }
        }
        return (SpParameterInfo[])parameters.x(typeof(SpParameterInfo));
      } else {
        if(InnerDataAccess != null) {
          return InnerDataAccess.GetProcedureParameters(Catalog, Schema, ProcedureName);
        }
      }

      return new SpParameterInfo[0];
    }

    /// <summary>
    /// Sends CREATE, DROP and ALTER TABLE to the sys_tables.rsd handlers below, and every other
    /// statement to sys_data.rsd or sys_call.rsd through base.ExecuteQueryCore. Whenever the chosen
    /// route yields null, the query goes to InnerDataAccess, and null is returned if there is none.
    /// </summary>
    public override IResultSet ExecuteQuery(SQLQuery Query, QueryParameterCollection Parameters, int StreamBufferSize) {
      IResultSet result = null;

      SqlParser parser = Query.GetQuery();
      // DataTypeConverter.k is applied to the parsed query and parameters, with the datetime
      // format from DbOptions.SourceDatetimeStringFormat or SqlValue.DEFAULTDATETIMEFORMAT, unless
      // ExecutionFlags.x accepts StreamBufferSize.
      if(!ExecutionFlags.x(StreamBufferSize)) {
        DataTypeConverter.k(parser, Parameters, ConnectorConfiguration.optionBuilder.GetConfigAsString(DbOptions.SourceDatetimeStringFormat, SqlValue.DEFAULTDATETIMEFORMAT));
      }

      // The first statement kind found wins. Each DDL handler returns null when sys_tables.rsd is
      // unavailable, which sends the statement on to InnerDataAccess below.
      if (parser.GetCreateTable() != null) {
        result = this.ExecuteCreateTable(Query);
      }
      else if (parser.GetDrop() != null) {
        result = this.ExecuteDropTable(Query);
      }
      else if (parser.GetAlterTable() != null) {
        result = this.ExecuteAlterTable(Query);
      }
      else {
        int commandType = Query.GetCommandType();
        string tableName = QueryExecutorBase.GetQueryTableName(parser, commandType);

        // When SqlUtilities.IsDeletedTable matches the name, the result of
        // ColumnDefinitionFactory.C replaces it before it is sent as Table.
        if (SqlUtilities.IsDeletedTable(tableName)) {
          tableName = ColumnDefinitionFactory.C(tableName);  
        }
        
        // Command type 1 that is not a stored-procedure call goes to sys_data.rsd. Every other
        // command, including stored procedures of type 1, goes to sys_call.rsd.
        bool isDataQuery = commandType == 1 && !parser.IsStoredProcedure();
        string scriptUri;
        if (isDataQuery){
          scriptUri = Strings.k(Connection.aM(), "sys_data.rsd"); 
        }
        else{
          scriptUri = Strings.k(Connection.aM(), "sys_call.rsd");
        }
        NameValueTable input;
        // When DataTypeConverter.y is true, the script gets a fresh table carrying only Table.
        // Otherwise ParameterBuilder.C builds the input from the query and parameters, and if that
        // yields null, no Table entry is added.
        if (DataTypeConverter.y(Connection, Query)){
          input = new NameValueTable();
        }
        else{
          ParameterBuilder builder = new ParameterBuilder(Connection);
          input = builder.C(Query, Parameters);
        }
        if (input != null){
          input.O("Table", tableName);
        }
        
        result = base.ExecuteQueryCore(Query, Parameters, StreamBufferSize, scriptUri, input);
      }
      
      if(result == null) {
        if(InnerDataAccess != null) {
          result = InnerDataAccess.ExecuteQuery(Query, Parameters, StreamBufferSize);
        }
      }
      return result;
    }

    /// <summary>
    /// InnerDataAccess is tested first, and an exception from it ends the method. Next, a handler
    /// type from DbOptions.TestConnectionOp, when set, is created through Strings.Dw and run in a
    /// session context. Without one, sys_connect.rsd is executed, and if that script is unavailable
    /// an error with code 600 is thrown.
    /// </summary>
    public override void TestConnection() {
      if(InnerDataAccess != null) {
        InnerDataAccess.TestConnection();
      }

      Type handlerType = (Type)Connection.sC(DbOptions.TestConnectionOp);
      IRequestHandler handler = handlerType == null ? null : (IRequestHandler)Strings.Dw(handlerType);
      if (handler != null) {
        IRequestContext context = GetSession().G((QueryRequest)null, (RowCollectingOptions)null);
        context.wo(handler);
      }
      else {
        string scriptName = "sys_connect.rsd";
        if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
          string scriptUri = Strings.k(Connection.aM(), scriptName);
          ExecuteAndCollect(null, null, 0, scriptUri, null, 0, AuthLevel.ALL);
          return;
        }
        throw MessageFormatter.ti("600", "This provider does not support testing connections.", new object[0]);
      }
    }

    /// <summary>
    /// Connects InnerDataAccess first, then runs sys_connect.rsd only when UseConnectionPooling is
    /// on and the script is available; a missing script raises no error. Finally, schema files for
    /// all tables and views may be generated when GenerateSchemaFiles matches OnStart.
    /// </summary>
    public override void Connect() {
      if(InnerDataAccess != null) {
        InnerDataAccess.Connect();
      }

      bool useConnectionPooling = Connection.sl(DbOptions.UseConnectionPooling);
      if (useConnectionPooling) {
        string scriptName = "sys_connect.rsd";
        if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
          string scriptUri = Strings.k(Connection.aM(), scriptName);
          ExecuteAndCollect(null, null, 0, scriptUri, null, 0, AuthLevel.ALL);
        }
      }

      // Uses the same guard as GetColumns. GenerateSchemaFiles(null, null) asks Connection for all
      // tables and views, and the flag keeps any GetColumns or Connect call on this instance made
      // during that work from starting its own generation.
      if(!this.generatingSchemaFiles) {
        try {
          this.generatingSchemaFiles = true;
          QueryExecutorBase.GenerateSchemaFilesOption.N();
          String autogenerateSchemaFiles = Connection.GetConnectionProperty("GenerateSchemaFiles");
          bool ignore = Connection.tp("_ignore_generateschemafiles", false);
          if (Strings.xv("OnStart", autogenerateSchemaFiles) && !ignore){
            GenerateSchemaFiles(null, null);
          }
        } finally {
          QueryExecutorBase.GenerateSchemaFilesOption.T();
          this.generatingSchemaFiles = false;
        }
      }
    }

    /// <summary>
    /// InnerDataAccess is disconnected first, and its exceptions propagate. Exceptions from
    /// sys_disconnect.rsd, including those raised by the availability test, are caught and passed
    /// as message text to Connection.tY, so the caller never sees them.
    /// </summary>
    public override void Disconnect() {
      if(InnerDataAccess != null) {
        InnerDataAccess.Disconnect();
      }

      try {
        string scriptName = "sys_disconnect.rsd";
        if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
          string scriptUri = Strings.k(Connection.aM(), scriptName);
          NameValueTable input = new NameValueTable();
          // An empty input table and AuthLevel.NONE are used here, whereas the sys_connect.rsd
          // calls pass no input and AuthLevel.ALL.
          ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.NONE);
        }
      } catch (Exception ex) {
        Connection.tY(ErrorTextHelper.MessageOf(ex), 0);
      }
    } 

    /// <summary>
    /// Adds nothing to the base implementation and returns its result unchanged.
    /// </summary>
    protected override IResultSet ExecuteQueryCore(SQLQuery Query, QueryParameterCollection Parameters, int StreamBufferSize, string Script, NameValueTable Input) {
      IResultSet result = base.ExecuteQueryCore(Query, Parameters, StreamBufferSize, Script, Input);
      return result;
    }

    /// <summary>
    /// Turns metadata rows into EvdeFen.Sql.ColumnInfo with visible columns first. Hidden ones are appended
    /// afterwards, renumbered to follow them, and dropped entirely when includeHidden is false.
    /// </summary>
    internal EvdeFen.Sql.ColumnInfo[] BuildColumns(string Table, ResultList<IParameterBag> rows, bool includeHidden) {
      ResultList<EvdeFen.Sql.ColumnInfo> columns = new ResultList<EvdeFen.Sql.ColumnInfo>();
      ResultList<EvdeFen.Sql.ColumnInfo> hiddenColumns = new ResultList<EvdeFen.Sql.ColumnInfo>();
      int ordinal = 0;
      bool multipleSchemas = Connection.sl(DbOptions.SupportsMultipleSchemas);
      bool multipleCatalogs = Connection.sl(DbOptions.SupportsMultipleCatalogs);
      bool normalizeSchema = Connection.tp("Normalizeschema", false);
      String catalogName = Connection.GetCatalogName();
      String schemaName = Connection.GetSchemaName();
      bool upperCase = Connection.aY();
      // Each row describes one column. Visible columns are added in row order, while hidden ones
      // wait in hiddenColumns; when includeHidden is false, hidden rows are skipped before any
      // ColumnInfo is built.
      for(int i = 0; i < rows.H(); i++) {
        IParameterBag row = rows.RK(i);
        // The type name falls back to SystemDataType when DataTypeName is null or empty, and it
        // then passes through ResolveColumnType before typeCode and nativeType are derived from
        // it.
        string dataType = row.GetValue("DataTypeName");
        if (Strings.IsNullOrEmpty(dataType)) {
          dataType = row.GetValue("SystemDataType");
        }
        dataType = ResolveColumnType(dataType);
        string reference = row.GetValue("References");
        bool hasReference = !Strings.IsNullOrEmpty(reference);

        bool isKey = Strings.xj(row.GetValue("IsKey"), false);
        bool isReadOnly = Strings.xj(row.GetValue("IsReadOnly"), false);
        bool isDbGenerated = Strings.xj(row.GetValue("IsDBGenerated"), false);
        bool isAutoIncrement = Strings.xj(row.GetValue("IsAutoIncrement"), false);

        // Scale is looked up under NumericScale, then decimal_digits, then scale, taking the first
        // non-null value.
        string numericScale = row.GetValue("NumericScale");
        if (numericScale == null) {
          numericScale = row.GetValue("NumericScale");
        }
        if (numericScale == null) {
          numericScale = row.GetValue("decimal_digits");
        }
        if (numericScale == null) {
          numericScale = row.GetValue("scale");
        }
        string numericPrecision = null;
        int typeCode = ColumnDefinitionFactory.W(dataType);
        // Precision is read only for type codes that ColumnDefinitionFactory.E accepts; for the
        // rest, null is passed on.
        if(ColumnDefinitionFactory.E(typeCode)) {
          numericPrecision = row.GetValue("NumericPrecision");
          if (numericPrecision == null) {
            numericPrecision = row.GetValue("precision");
          }
        }
        // ColumnDefinitionFactory.B returns size, precision and scale in that order. Its last
        // argument is true for key columns and for columns with a References value.
        int[] sizes = ColumnDefinitionFactory.B((IDataConnection)Connection, typeCode, row.GetValue("ColumnSize"), numericPrecision, numericScale, isKey || hasReference);
        int columnSize = sizes[0];
        int columnPrecision = sizes[1];
        int columnScale = sizes[2];
        string nullable = row.GetValue("IsNullable");
        if (nullable == null) {
          nullable = row.GetValue("is_nullable");
        }
        // IsNullable, or is_nullable when that is absent, is read with !isKey as the fallback. A
        // key column with neither field is therefore not nullable, and any other column is
        // nullable.
        bool isNullable = Strings.xj(nullable, !isKey);

        string tableName;
        // The row's TableName is used only on multi-catalog or multi-schema connections, and an
        // empty one still falls back to the current Table value.
        if (multipleSchemas || multipleCatalogs) {
          tableName = row.GetValue("TableName");
          if (Strings.IsNullOrEmpty(tableName)) {
            tableName = Table;
          }
        }
        else {
          tableName = Table;
        }

        // IsOwnedByDB falls back to isReadOnly for key columns and to false for all others.
        bool isOwnedByDb = Strings.xj(row.GetValue("IsOwnedByDB"), isKey ? isReadOnly : false);
        bool isHidden = Strings.xj(row.GetValue("IsHidden"), false);
        // With the Normalizeschema connection property on, a column also becomes hidden when its
        // Normalized field is non-empty and Strings.xj(normalized, true) is false. An absent
        // Normalized field leaves the column visible.
        if (!isHidden && normalizeSchema) {
          string normalized = row.GetValue("Normalized");
          if (!(Strings.IsNullOrEmpty(normalized) || Strings.xj(normalized, true))) {
            isHidden = true;
          }
        }
        if (!includeHidden && isHidden) {
          continue;
        }

        string columnName = row.GetValue("ColumnName");
        // This upper-cased name is kept below; the row's ColumnName is reapplied only when
        // upper-casing is off.
        if(upperCase) {
          if(columnName != null) {
            columnName = columnName.ToUpper();
          }
          if(tableName != null) {
            tableName  = tableName.ToUpper();
          }
        }

        // catalogName and schemaName are set once before the loop and only overwritten here. A row
        // without BaseCatalogName or BaseSchemaName keeps the previous row's value, whereas
        // GetIndexes resets them for every row.
        if (multipleSchemas || multipleCatalogs) {
          if(row.GetValue("BaseCatalogName") != null) {
            catalogName = row.GetValue("BaseCatalogName");
          }
          if (multipleSchemas && row.GetValue("BaseSchemaName") != null) {
            schemaName = row.GetValue("BaseSchemaName");
          }
        }
        // Reassigning the parameter makes later rows without TableName reuse this table; the
        // EvdeFen.Sql.ColumnInfo below uses Table, not tableName.
        if(row.GetValue("TableName") != null) {
          Table = row.GetValue("TableName");
        }
        if (!upperCase && row.GetValue("ColumnName") != null) {
          columnName = row.GetValue("ColumnName");
        }


        // Visible columns are numbered 0, 1, 2 in order, and hidden columns get 0 here and are
        // renumbered after the loop. For rows V1, H1 and V2, the visible ones get 0 and 1, and H1
        // is re-created with 2.
        int columnOrdinal = 0;
        if(!isHidden) {
          columnOrdinal = ordinal++;
        }
        
        int nativeType = ColumnDefinitionFactory.d(dataType);
        string description = row.GetValue("Description");
        // The exclusion list keeps fields already carried by ColumnInfo arguments out of
        // properties. Fields not on it, such as SystemDataType, NumericPrecision, is_nullable or
        // Normalized, remain in the list.
        InitExcludedColumns();
        ResultList<string> properties = GetMetadataNameValueList(row, s_excludedColumns);

        EvdeFen.Sql.ColumnInfo column;
        if (isHidden) {
          column = new EvdeFen.Sql.ColumnInfo(0, catalogName, schemaName, Table, columnName, typeCode, nativeType, columnSize, columnPrecision, columnScale, isDbGenerated, isOwnedByDb, isHidden, isNullable, isReadOnly, isKey, isAutoIncrement, description, reference, properties);
          hiddenColumns.Add(column);
        }
        else {
          column = new EvdeFen.Sql.ColumnInfo(columnOrdinal++, catalogName, schemaName, Table, columnName, typeCode, nativeType, columnSize, columnPrecision, columnScale, isDbGenerated, isOwnedByDb, isHidden, isNullable, isReadOnly, isKey, isAutoIncrement, description, reference, properties);
          columns.Add(column);
        }
      }

      // re-append the hidden columns
      using (RecordEnumerator<EvdeFen.Sql.ColumnInfo> enumerator = hiddenColumns.P()) {
        while (enumerator.MoveNext()) {
          EvdeFen.Sql.ColumnInfo hidden = enumerator.Current;
          // ordinal continues from the number of visible columns, so hidden columns take the
          // positions after them, in the order they were read.
          EvdeFen.Sql.ColumnInfo copy = EvdeFen.Sql.ColumnInfo.CreateFrom(hidden, ordinal++, hidden.GetCatalogName(), hidden.GetSchemaName(), hidden.GetTableName(), hidden.GetTableAlias(), hidden.GetColumnName(),hidden.GetColumnAlias(),hidden.GetDataType(),hidden.GetBinaryDataType(),hidden.GetColumnSize(),hidden.GetPrecision(), hidden.GetScale(), hidden.GetIsDbGenerated(), hidden.GetIsOwnedByDB(), hidden.GetIsHidden(), hidden.GetIsNullable(), hidden.GetIsReadonly(), hidden.GetIsKey(),hidden.GetIsAutoIncrement(), hidden.GetDescription(), hidden.GetReference());
          columns.Add(copy);
        }
      }

      return (EvdeFen.Sql.ColumnInfo[])columns.x(typeof(EvdeFen.Sql.ColumnInfo));
    }

    /// <summary>
    /// Returns null only when sys_tablecolumns.rsd fails the availability test, which is what lets
    /// GetColumns fall back to InnerDataAccess. On the script route, hidden columns are always
    /// included.
    /// </summary>
    private EvdeFen.Sql.ColumnInfo[] GetColumnsNative(string Catalog, string Schema, string Table) {
      ResultList<IParameterBag> rows = new ResultList<IParameterBag>();
      
      string scriptName = "sys_tablecolumns.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        NameValueTable input = new NameValueTable();
        if (Table != null) {
          input.O("TableName", Table);
        }
        if (Catalog != null) {
          input.O("CatalogName", Catalog);
        }
        if (Schema != null) {
          input.O("SchemaName", Schema);
        }
        // rows starts empty, so the script runs unless Connection.aG() is true. In that case
        // BuildColumns receives no rows, and an empty array rather than null is returned, so
        // InnerDataAccess is not consulted.
        if (rows.H() == 0 && !Connection.aG()) {
          try {
            rows = ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
          } catch (FilterException ex) {
            if (Connection.tc(DbOptions.CaseSensitive, false) && Strings.EqualsIgnoreCase("404", ex.u())) {
              throw MessageFormatter.y(ex.u(), ex.W() + "\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ex, new object[]{ ProviderSettings.DataSourceName });
            }
            throw;
          }
        }
        return BuildColumns(Table, rows, true);
      }
      return null;
    }

    /// <summary>
    /// Returns null only when sys_tables.rsd is unavailable. Otherwise it returns the rows that
    /// pass the type, catalog and schema filters, each typed by its own TableType.
    /// </summary>
    private TableInfo[] GetTablesNative(string Catalog, string Schema, string Table, string[] tableTypes) {
      string scriptName = "sys_tables.rsd";
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        NameValueTable input = new NameValueTable();
        if (Catalog != null) {
          input.O("CatalogName", Catalog);
        }
        if (Schema != null) {
          input.O("SchemaName", Schema);
        }
        if (Table != null) {
          input.O("TableName", Table);
        }

        ResultList<IParameterBag> rows = null;
        ResultList<TableInfo> tables = new ResultList<TableInfo>();
        if (rows == null || rows.H() < 1) {
          try {
            rows = ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
          } catch (FilterException ex) {
            if (Connection.tc(DbOptions.CaseSensitive, false) && Strings.EqualsIgnoreCase("404", ex.u())) {
              throw MessageFormatter.y(ex.u(), ex.W() + "\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ex, new object[]{ ProviderSettings.DataSourceName });
            }
            throw;
          }
        }

        // Table names listed under DbOptions.ReplicationSkipGetDeleted are stored lower-cased, and
        // the lookup below uses Strings.vq(tableName) as its key.
        NameValueTable skipGetDeleted = new NameValueTable();
        foreach (string skipped in ConnectorConfiguration.optionBuilder.GetConfigAsStringArray(DbOptions.ReplicationSkipGetDeleted, new string[0])) {
          skipGetDeleted.O(skipped.ToLower(), true);
        }

        using (RecordEnumerator<IParameterBag> enumerator = rows.P()) {
          while (enumerator.MoveNext()) {
            IParameterBag row = enumerator.Current;
            string type = row.GetValue("TableType");
            // When tableTypes is given, a row is dropped if its TableType is null or empty or if
            // Strings.xf does not find it in tableTypes. A null tableTypes keeps all rows.
            if (tableTypes != null) {
              if (Strings.IsNullOrEmpty(type) || !Strings.xf(tableTypes, type))
                continue;
            }
            string catalogName = row.GetValue("BaseCatalogName");
            string schemaName = row.GetValue("BaseSchemaName");
            string tableName = row.GetValue("TableName");
            string info = row.GetValue("Description");
            bool hidden = Strings.xj(row.GetValue("IsHidden"), false);
            bool catalogMatches = Catalog == null || catalogName == null ? true : StringHelper.C(Catalog, catalogName);
            bool schemaMatches = Schema == null || schemaName == null ? true : StringHelper.C(Schema, schemaName);

            if (catalogMatches && schemaMatches) {
              // SupportGetDeleted defaults to true when absent and is forced to false for
              // skip-listed tables. The value is written back into the row before the property
              // list is built, so the list carries the final value.
              bool supportGetDeleted = Strings.xj(row.GetValue("SupportGetDeleted"), true);
              if (supportGetDeleted) {
                string key = Strings.vq(tableName);
                if(skipGetDeleted.ContainsKey(key)) {
                  supportGetDeleted = false;
                }
              }

              row.Set("SupportGetDeleted", supportGetDeleted ? "true" : "false");
              ResultList<string> properties = GetMetadataNameValueList(row, null);
              tables.Add(new TableInfo(GetCatalogOrDefault(catalogName), GetSchemaOrDefault(schemaName), tableName, type, null, info, hidden, properties));
            }
          }
        }
        return (TableInfo[])tables.x(typeof(TableInfo));
      }
      return null;
    }

    /// <summary>
    /// Shares the filtering and SupportGetDeleted handling of GetTablesNative but has no table-type
    /// filter. Every entry is stamped TABLE or VIEW according to kind, ignoring any TableType in
    /// the rows.
    /// </summary>
    private TableInfo[] GetTablesViews(string Catalog, string Schema, string Table, TableKind kind) {
      string scriptName;
      string type;
      if (kind == TableKind.VIEWS) {
        scriptName = "sys_views.rsd";
        type = "VIEW";
      }
      else {
        scriptName = "sys_tables.rsd";
        type = "TABLE";
      }
      if (Strings.u(Strings.k(Connection.aM(), scriptName)) || GetOrCreateSchema().x(scriptName)) {
        string scriptUri = Strings.k(Connection.aM(), scriptName);
        NameValueTable input = new NameValueTable();
        if (Catalog != null) {
          input.O("CatalogName", Catalog);
        }
        if (Schema != null) {
          input.O("SchemaName", Schema);
        }
        if (Table != null) {
          input.O("TableName", Table);
        }

        ResultList<IParameterBag> rows = null;
        ResultList<TableInfo> tables = new ResultList<TableInfo>();
        if (rows == null || rows.H() < 1) {
          try {
            rows = ExecuteAndCollect(null, null, 0, scriptUri, input, 0, AuthLevel.SELECTONLY);
          } catch (FilterException ex) {
            if (Connection.tc(DbOptions.CaseSensitive, false) && Strings.EqualsIgnoreCase("404", ex.u())) {
              throw MessageFormatter.y(ex.u(), ex.W() + "\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.", ex, new object[]{ ProviderSettings.DataSourceName });
            }
            throw;
          }
        }

        NameValueTable skipGetDeleted = new NameValueTable();
        foreach (string skipped in ConnectorConfiguration.optionBuilder.GetConfigAsStringArray(DbOptions.ReplicationSkipGetDeleted, new string[0])) {
          skipGetDeleted.O(skipped.ToLower(), true);
        }

        using (RecordEnumerator<IParameterBag> enumerator = rows.P()) {
          while (enumerator.MoveNext()) {
            IParameterBag row = enumerator.Current;
            string catalogName = row.GetValue("BaseCatalogName");
            string schemaName = row.GetValue("BaseSchemaName");
            string tableName = row.GetValue("TableName");
            string info = row.GetValue("Description");
            bool hidden = Strings.xj(row.GetValue("IsHidden"), false);
            bool catalogMatches = Catalog == null || catalogName == null ? true : StringHelper.C(Catalog, catalogName);
            bool schemaMatches = Schema == null || schemaName == null ? true : StringHelper.C(Schema, schemaName);

            if (catalogMatches && schemaMatches) {
              bool supportGetDeleted = Strings.xj(row.GetValue("SupportGetDeleted"), true);
              if (supportGetDeleted) {
                string key = Strings.vq(tableName);
                if(skipGetDeleted.ContainsKey(key)) {
                  supportGetDeleted = false;
                }
              }

              row.Set("SupportGetDeleted", supportGetDeleted ? "true" : "false");
              ResultList<string> properties = GetMetadataNameValueList(row, null);
              tables.Add(new TableInfo(GetCatalogOrDefault(catalogName), GetSchemaOrDefault(schemaName), tableName, type, null, info, hidden, properties));
            }
          }
        }
        return (TableInfo[])tables.x(typeof(TableInfo));
      }
      return null;
    }

    /// <summary>
    /// Returns null, which lets ExecuteQuery fall back to InnerDataAccess, when
    /// ContentLengthParser(scriptUri).E() and GetOrCreateSchema().x(scriptName) are both false.
    /// Otherwise the table name, the original SQL text and the column definitions go to
    /// sys_tables.rsd.
    /// </summary>
    private ExecutionResult ExecuteCreateTable(SQLQuery query) {
      SqlParser parser = query.GetQuery();

      string scriptName = "sys_tables.rsd";
      string scriptUri = Strings.k(Connection.aM(), scriptName);
      if (!new ContentLengthParser(scriptUri).E() && !GetOrCreateSchema().x(scriptName)) {
        return null;
      }

      SqlCreateTableStatement statement = parser.GetCreateTable();
      NameValueTable input = new NameValueTable();
      input.O("table", statement.GetTableName());
      input.O("query", parser.GetOriginal());
      AddTableDefinition(input, statement.GetColumnDefinitions(), false);

      // When Connection.se("create") is true, every check below is skipped, including whether the
      // table already exists.
      bool forced = false;
      if (Connection.se("create")) {
        forced = true;
      }

      if (!forced) {
        // Without that override, the first row of the parsed sys_tables.rsd must have an
        // info:methods value containing post, in any case, or the statement is rejected.
        IParameterBag row = ParseSchemaFile(scriptName, true).RK(0);
        String methods = row.GetValue("info:methods");
        if (methods == null || !methods.ToLower().Contains("post")) {
          throw MessageFormatter.ti("ExecuteException", "The query cannot be executed: [CREATE TABLE] is not supported.", new object[0]);
        }

        // The lookup passes null catalog and schema, whereas the DROP and ALTER checks pass the
        // statement's own. An existing table is accepted only under IF NOT EXISTS, which returns
        // an EmptyResult without running the script.
        TableInfoList existing = Connection.y((string)null, (string)null, statement.GetTableName());
        if (existing.x() > 0) {
          if (statement.GetCreateIfNotExists())
            return new EmptyResult();
          throw MessageFormatter.ti("ExecuteException", "The table [{0}] already exists.", new object[]{statement.GetTableName()});
        }
      }

      ExecuteAndCollect(new SQLQuery(parser, 1, (string)null, (string)null), null, 0, scriptName, input, 1, AuthLevel.INDEPENDENT);
      // RowsAffectedResult(0) is returned whatever the script did.
      return new RowsAffectedResult(0);
    }

    /// <summary>
    /// Mirrors ExecuteCreateTable for DROP TABLE: the same null return when the script is
    /// unavailable, an override through Connection.se("drop"), and a required delete entry in
    /// info:methods. No column definitions are sent.
    /// </summary>
    private ExecutionResult ExecuteDropTable(SQLQuery query) {
      SqlParser parser = query.GetQuery();

      string scriptName = "sys_tables.rsd";
      string scriptUri = Strings.k(Connection.aM(), scriptName);
      if (!new ContentLengthParser(scriptUri).E() && !GetOrCreateSchema().x(scriptName)) {
        return null;
      }

      SqlDropStatement statement = parser.GetDrop();
      NameValueTable input = new NameValueTable();
      input.O("table", statement.GetTableName());
      input.O("query", parser.GetOriginal());

      bool forced = false;
      if (Connection.se("drop")) {
        forced = true;
      }

      if (!forced) {
        IParameterBag row = ParseSchemaFile(scriptName, true).RK(0);
        String methods = row.GetValue("info:methods");
        if (methods == null || !methods.ToLower().Contains("delete")) {
          throw MessageFormatter.ti("ExecuteException", "The query cannot be executed: [DROP TABLE] is not supported.", new object[0]);
        }

        SqlTable table = statement.GetTable();
        TableInfoList existing = Connection.y(table.GetCatalog(), table.GetSchema(), table.GetName());
        // A missing table is accepted only under IF EXISTS, which returns an EmptyResult without
        // running the script; otherwise an error names the table.
        if (existing.x() <= 0) {
          if (statement.GetDropIfExist())
            return new EmptyResult();
          throw MessageFormatter.ti("ExecuteException", "The table [{0}] does not exist.", new object[]{statement.GetTableName()});
        }
      }

      ExecuteAndCollect(new SQLQuery(parser, 1, (string)null, (string)null), null, 0, scriptName, input, 3, AuthLevel.INDEPENDENT);
      return new RowsAffectedResult(0);
    }

    /// <summary>
    /// Handles ALTER TABLE the same way, with an override through Connection.se("alter") and merge
    /// required in info:methods. The action is sent as alteroption, along with the affected column
    /// definitions.
    /// </summary>
    private ExecutionResult ExecuteAlterTable(SQLQuery query) {
      SqlParser parser = query.GetQuery();
      string scriptName = "sys_tables.rsd";
      string scriptUri = Strings.k(Connection.aM(), scriptName);
      if (!new ContentLengthParser(scriptUri).E() && !GetOrCreateSchema().x(scriptName)) {
        return null;
      }
      SqlAlterTableStatement statement = parser.GetAlterTable();
      NameValueTable input = new NameValueTable();
      input.O("table", statement.GetTableName());
      input.O("query", parser.GetOriginal());
      AlterTableAction action = statement.GetAlterTableAction();
      // Only ADD, ALTER and DROP COLUMN set alteroption. Any other option leaves it out of the
      // input, and the statement still proceeds.
      switch(action.GetAlterOption()) {
        case SqlAlterOptions.ADD_COLUMN:
          input.O("alteroption", "ADD COLUMN"); break;  
        case SqlAlterOptions.ALTER_COLUMN:
          input.O("alteroption", "ALTER COLUMN"); break;
        case SqlAlterOptions.DROP_COLUMN:
          input.O("alteroption", "DROP COLUMN"); break;
      }
      AddTableDefinition(input, action.GetColumnDefinitions(), action.GetAlterOption() == SqlAlterOptions.DROP_COLUMN);

      bool forced = false;
      if (Connection.se("alter")) {
        forced = true;
      }

      if (!forced) {
        IParameterBag row = ParseSchemaFile(scriptName, true).RK(0);
        String methods = row.GetValue("info:methods");
        if (methods == null || !methods.ToLower().Contains("merge")) {
          throw MessageFormatter.ti("ExecuteException", "The query cannot be executed: [ALTER TABLE] is not supported.", new object[0]);
        }

        SqlTable table = statement.GetTable();
        TableInfoList existing = Connection.y(table.GetCatalog(), table.GetSchema(), table.GetName());
        // As with DROP TABLE, a missing table is accepted only when the statement has IF EXISTS,
        // returning an EmptyResult.
        if (existing.x() <= 0) {
          if (statement.HasIfExists())
            return new EmptyResult();
          throw MessageFormatter.ti("ExecuteException", "The table [{0}] does not exist.", new object[]{statement.GetTableName()});
        }
      }

      ExecuteAndCollect(new SQLQuery(parser, 1, (string)null, (string)null), null, 0, scriptName, input, 2, AuthLevel.INDEPENDENT);
      return new RowsAffectedResult(0);
    }

    /// <summary>
    /// Flattens column definitions into nine parallel lists under fixed lower-case keys, so index i
    /// in every list describes the same column. For columns id, a key, and name, columnname is [id,
    /// name] and iskey is ["true", "false"]. Flags become "true" or "false", other values are added
    /// as read, and a null collection adds no keys at all.
    /// </summary>
    private static void AddTableDefinition(NameValueTable Input, SqlCollection<SqlColumnDefinition> definitions, bool IgnoreDataTypes) {
      if (definitions != null) {
        ResultList<string> columnNames = new ResultList<string>();
        ResultList<string> dataTypes = new ResultList<string>();
        ResultList<string> providerDataTypes = new ResultList<string>();
        ResultList<string> keys = new ResultList<string>();
        ResultList<string> columnSizes = new ResultList<string>();
        ResultList<string> scales = new ResultList<string>();
        ResultList<string> nullables = new ResultList<string>();
        ResultList<string> defaults = new ResultList<string>();
        ResultList<string> autoIncrements = new ResultList<string>();
        foreach (SqlColumnDefinition definition in definitions) {
          columnNames.Add(definition.ColumnName);
          dataTypes.Add(definition.DataType);
          providerDataTypes.Add(definition.ProviderDataType);
          keys.Add(definition.IsKey ? "true" : "false");
          columnSizes.Add(definition.ColumnSize);
          scales.Add(definition.Scale);
          nullables.Add(definition.IsNullable ? "true" : "false");
          defaults.Add(definition.DefaultValue);
          autoIncrements.Add(definition.AutoIncrement ? "true" : "false");
        }

        Input.O("columnname", columnNames);
        Input.O("datatype", dataTypes);
        Input.O("rsbdatatype", providerDataTypes);
        Input.O("iskey", keys);
        Input.O("columnsize", columnSizes);
        Input.O("scale", scales);
        Input.O("isnullable", nullables);
        Input.O("columndefault", defaults);
        Input.O("autoincrement", autoIncrements);
      }
    }

    /// <summary>
    /// Copies each field named by row.iZ() into a new table, using row.hJ(name, 0) as the value and
    /// skipping null values. Nothing is excluded, and an empty row gives an empty table, never
    /// null.
    /// </summary>
    private static NameValueTable GetMetadataProperties(IParameterBag row) {
      NameValueTable properties = new NameValueTable();
      foreach (string name in row.iZ()) {
        if(row.hJ(name, 0) != null) {
          properties.O(name, row.hJ(name, 0));
        }
      }
      return properties;
    }

    /// <summary>
    /// Builds a flat list that alternates name and value; a row with Owner=dbo and Rows=10 gives
    /// [Owner, dbo, Rows, 10]. Names matching any excludeColumns entry without regard to case are
    /// left out, as are null values. Null is returned when the row has no fields, while a row whose
    /// fields are all excluded or null gives an empty list.
    /// </summary>
    private static ResultList<string> GetMetadataNameValueList(IParameterBag row, string[] excludeColumns) {
      // When row.wn() is true, the names come from the Hashtable returned by row.wt(), whose key
      // order is not defined, so the pairs may appear in any order. Otherwise the names come from
      // row.iZ().
      if (row.wn()) {
        System.Collections.Hashtable table = row.wt();
        if (table.Count > 0) {
          ResultList<string> properties = new ResultList<string>(table.Count * 2);
          foreach (string Key in table.Keys) {
            bool excluded = false;
            if (excludeColumns != null) {
              for(int i = 0;i < excludeColumns.Length; i++) {
                if (Strings.EqualsIgnoreCase(excludeColumns[i], Key)){
                  excluded = true;
                }
              }
            }
            if (excluded) {
              continue;
            }
            string value = row.hJ(Key, 0);
            if(value != null) {
              properties.Add(Key);
              properties.Add(value);
            }
          }
          return properties;
        }
      }
      else {
        string[] keys = row.iZ();
        if (keys.Length > 0) {
          ResultList<string> properties = new ResultList<string>(keys.Length * 2);
          foreach (string Key in keys) {
            bool excluded = false;
            if (excludeColumns != null) {
              for(int i = 0;i < excludeColumns.Length; i++) {
                if (Strings.EqualsIgnoreCase(excludeColumns[i], Key)){
                  excluded = true;
                }
              }
            }
            if (excluded) {
              continue;
            }
            string value = row.hJ(Key, 0);
            if(value != null) {
              properties.Add(Key);
              properties.Add(value);
            }
          }
          return properties;
        }
      }
      return null;
    }

    /// <summary>
    /// Fills s_excludedColumns on the first call; later calls find it non-null and return at once.
    /// The names cover the fields that BuildColumns passes as ColumnInfo arguments.
    /// </summary>
    private static void InitExcludedColumns() {
      if (s_excludedColumns == null) {
        s_excludedColumns = new string[]{"IsKey","IsReadOnly","IsDBGenerated","IsAutoIncrement","NumericScale","ColumnSize","IsNullable","TableName","IsOwnedByDB","IsHidden","ColumnName","BaseCatalogName","BaseSchemaName","Description","References","DataTypeName","decimal_digits","scale"};
      }
    }
    
    /// <summary>
    /// Writes "&lt;Table&gt;.rsd" by running CreateSchema.mirorel, unless the existing file is up to
    /// date. Failures are logged, never thrown.
    /// </summary>
    private void GenerateSchemaFile(string Catalog, string Schema, string Table) {
      string createScript = "CreateSchema";
      string schemaFile = Table + ".rsd";

      try {
        // If reading the current status throws, the exception is discarded and generation
        // continues, the same as for any status other than UpToDate.
        SchemaFileStatus status = ColumnDefinitionFactory.y(Connection.aM(), this.GetOrCreateSchema(), Table);
        if(status == SchemaFileStatus.UpToDate)
          return;
      }
      catch(Exception)
      {
        // nothing to do: can't read existing file
      }

      NameValueTable input = new NameValueTable();
      string FileName = "FileName";
      input.O("TableName", Table);
      input.O(FileName, Strings.k(Connection.aM(), schemaFile));
      // On multi-schema connections, an empty Schema is replaced by the schema connection property
      // before it is sent, and catalogs are handled the same way below. On other connections these
      // names are not sent.
      if (Connection.sl(DbOptions.SupportsMultipleSchemas)) {
        if(Strings.IsNullOrEmpty(Schema)) {
          Schema = Connection.GetConnectionProperty("schema");
        }
        input.O("SchemaName", Schema);
      }
      if (Connection.sl(DbOptions.SupportsMultipleCatalogs)) {
        if(Strings.IsNullOrEmpty(Catalog)) {
          Catalog = Connection.GetConnectionProperty("catalog");
        }
        input.O("CatalogName", Catalog);
      }
      try {
        // Runs CreateSchema.mirorel with TableName, FileName and any catalog or schema. A failure
        // goes through Strings.LT to Connection.tY instead of being thrown, so one table's failure
        // does not stop the GenerateSchemaFiles loop.
        ExecuteAndCollect(null, null, 0, createScript + ".mirorel", input, 1, AuthLevel.INDEPENDENT);
      }
      catch(Exception ex) {
        Connection.tY(Strings.LT(ex), 0);
      }
    }

    /// <summary>
    /// Lists all tables and views for the given catalog and schema through Connection, then
    /// generates a file for each entry whose type Strings.xv matches with TABLE or VIEW. A failure
    /// in either listing is passed to Connection.tY and leaves that array empty, so the other kind
    /// is still processed.
    /// </summary>
    private void GenerateSchemaFiles(string Catalog, string Schema) {
      TableInfo[] tables = new TableInfo[0];
      TableInfo[] views = new TableInfo[0];
      try {
        tables = Connection.GetTables(Catalog, Schema, null);
      }
      catch(Exception ex) {
        Connection.tY(ex, 0);
      }
      try {
        views = Connection.GetViews(Catalog, Schema, null);
      }
      catch(Exception ex){
        Connection.tY(ex, 0);
      }
      for (int i = 0; i < tables.Length; i++) {
        TableInfo table = tables[i];
        if (Strings.xv("TABLE", table.GetTableType())) {
          GenerateSchemaFile(table.GetCatalogName(), table.GetSchemaName(), table.GetTableName());
        }
      }
      for (int i = 0; i < views.Length; i++) {
        TableInfo view = views[i];
        if (Strings.xv("VIEW", view.GetTableType())) {
          GenerateSchemaFile(view.GetCatalogName(), view.GetSchemaName(), view.GetTableName());
        }
      }
    }
  }
}
