/*
 * Serves a fixed set of sys_ metadata tables (catalogs, schemas, tables, views, columns,
 * procedures, parameters, key columns, connection properties, SQL info and query statistics) as
 * results of SELECT statements. BuildTableMap answers with the column layout for a named table.
 * OpenResultSet reads filter values out of the statement's WHERE clause, fetches the matching
 * metadata through this.P and a few static sources, and wraps the rows in a PagedResultSet2. Each
 * layout, and the SQL info rows, is built once into a static list under SqlQueryTable.SyncRoot and
 * then shared by all instances. Rows are IDataNode2 entries whose names mirror the layout's column
 * names, so a layout and its reader must be changed together.
 */
namespace SharePointProvider
{
  using System;

  /// <summary>
  /// Derives from SqlQueryTable and picks its behaviour by table name. Only the static fields below
  /// carry state between calls, and each lazy fill of them happens inside a lock on
  /// SqlQueryTable.SyncRoot.
  /// </summary>
  internal sealed class MetadataTableProvider : SqlQueryTable
  {
    /// <summary>
    /// Cached SQL info rows, filled once by GetSqlInfoRows. ReadSqlInfo returns this same list when
    /// no filter applies, so every unfiltered result set shares it.
    /// </summary>
    private static ItemList<IDataNode2> sqlInfoRows;
    /// <summary>
    /// Column layouts, one per sys_ table, each built on the first call to its Get...Schema method
    /// and never rebuilt. The catalog, schema and table passed on that first call are the ones
    /// stored in the ColumnInfo entries, and every later caller gets those, whatever arguments it
    /// passes.
    /// </summary>
    private static ItemList<EvdeFen.Sql.ColumnInfo> catalogColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> schemaColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> tablesViewsColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> tablesColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> viewsColumns;
    /// <summary>
    /// Holds the same layout as viewColumnColumns, since both are filled by AddColumnsSchema, but
    /// the two are cached in separate fields.
    /// </summary>
    private static ItemList<EvdeFen.Sql.ColumnInfo> tableColumnColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> viewColumnColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> procedureColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> procedureParameterColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> keyColumnColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> connectionPropColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> sqlInfoColumns;
    private static ItemList<EvdeFen.Sql.ColumnInfo> queryStatsColumns;

    /// <summary>
    /// Returns a map with at most one entry, keyed by the lower-cased table name and holding the
    /// layout for the sys_ table that SplitHelper.D pairs with table. Branches are tried top to
    /// bottom and the first hit wins. A name that matches no branch yields an empty map.
    /// OpenResultSet picks its reader with CamlHelpers.mm on the statement's table name instead, so
    /// a new metadata table needs a branch in both methods plus a cached layout.
    /// </summary>
    protected internal override TypedHashtable<string, ColumnFilter> BuildTableMap(string catalog, string schema, string table, ItemList<EvdeFen.Sql.SqlJoin> joins)
    {
      TypedHashtable<string, ColumnFilter> tableMap = new TypedHashtable<string, ColumnFilter>();
      bool matched;

      if ((matched = SplitHelper.D(table, "sys_catalogs")) == true)
      {
        // The catalogs layout takes no arguments, so its single ColumnInfo carries null for
        // catalog, schema and table.
        tableMap.Put(table.ToLower(), GetCatalogsSchema());
      }
      else if ((matched = SplitHelper.D(table, "sys_schemas")) == true)
      {
        // Only the catalog is passed here; schema and table stay null in the schemas layout.
        tableMap.Put(table.ToLower(), GetSchemasSchema(catalog));
      }
      else if ((matched = SplitHelper.D(table, "sys_tables")) == true)
      {
        // The lower-cased table name is passed through as the table of every ColumnInfo in this
        // layout and in those below.
        tableMap.Put(table.ToLower(), GetTablesSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_views")) == true)
      {
        tableMap.Put(table.ToLower(), this.GetViewsSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_tablesviews")) == true)
      {
        tableMap.Put(table.ToLower(), this.GetTablesViewsSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_tablecolumns")) == true)
      {
        tableMap.Put(table.ToLower(), GetTableColumnsSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_viewcolumns")) == true)
      {
        tableMap.Put(table.ToLower(), GetViewColumnsSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_procedures")) == true)
      {
        tableMap.Put(table.ToLower(), this.GetProceduresSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_procedureparameters")) == true)
      {
        tableMap.Put(table.ToLower(), GetProcedureParametersSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_keycolumns")) == true)
      {
        tableMap.Put(table.ToLower(), GetKeyColumnsSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_connection_props")) == true)
      {
        tableMap.Put(table.ToLower(), this.GetConnectionPropsSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_sqlinfo")) == true)
      {
        tableMap.Put(table.ToLower(), GetSqlInfoSchema(catalog, schema, table.ToLower()));
      }
      else if ((matched = SplitHelper.D(table, "sys_querystats")) == true)
      {
        tableMap.Put(table.ToLower(), this.GetQueryStatsSchema(catalog, schema, table.ToLower()));
      }

      return tableMap;
    }

    /// <summary>
    /// Accepts only commands for which i.GetSelect() is non-null, and rejects anything else before
    /// any metadata is read. Filter values come from the WHERE clause through GetCriteriaValue,
    /// with this.N as the parameter list. The reader is then chosen by table name. The resulting
    /// rows, or an empty list when there are none, are wrapped in a PagedResultSet2 together with
    /// the statement, this.P and this command.
    /// </summary>
    protected internal override EvdeFen.Sql.IResultSet OpenResultSet()
    {

      bool matched;
      // A null select means the command is not a query; it throws what ErrorFactory.G builds from
      // status 400 and the message.
      if ((matched = ((Command)this).i.GetSelect() == null) == true)
      {
        throw ErrorFactory.G(400, ExceptionFactory.O("Only SELECT queries can be executed on metadata tables.", new object[0]));
      }
      EvdeFen.Sql.SqlQueryStatement query = ((Command)this).i.GetSelect();
      // TABLE_CAT, TABLE_SCHEM and TABLE_NAME are read up front for every table, even for readers
      // that ignore them. Each one is null when the WHERE clause gives no value for it.
      string catalog = GetCriteriaValue(query, "TABLE_CAT", this.N);
      string schema = GetCriteriaValue(query, "TABLE_SCHEM", this.N);
      string table = GetCriteriaValue(query, "TABLE_NAME", this.N);

      // TableName is a second column name accepted for the table filter. It is tried only when
      // TABLE_NAME yields null.
      if ((matched = table == null) == true)
      {
        table = GetCriteriaValue(query, "TableName", this.N);
      }

      // The whole WHERE clause is evaluated once here. With no clause, criteriaResult stays null
      // and the next check is skipped because GetCriteria() is null.
      object criteriaResult = query.GetCriteria() == null ? null : query.GetCriteria().Evaluate();
      ItemList<IDataNode2> rows = null;

      // A WHERE clause that evaluates to null or to false selects no rows. No reader runs, and
      // rows stays null, which becomes an empty list below. Any other value falls through to the
      // table branches, as does a statement with no clause.
      if ((matched = query.GetCriteria() != null && (criteriaResult == null || criteriaResult.Equals((object)false))) == true)
      {
      }
      else if ((matched = CamlHelpers.mm("sys_catalogs", query.GetTableName())) == true)
      {
        rows = ReadCatalogs();
      }
      else if ((matched = CamlHelpers.mm("sys_schemas", query.GetTableName())) == true)
      {
        rows = ReadSchemas(catalog);
      }
      else if ((matched = CamlHelpers.mm("sys_tables", query.GetTableName())) == true)
      {
        rows = ReadTables(catalog, schema, table);
      }
      else if ((matched = CamlHelpers.mm("sys_views", query.GetTableName())) == true)
      {
        rows = this.ReadViews(catalog, schema, table);
      }
      else if ((matched = CamlHelpers.mm("sys_tablesviews", query.GetTableName())) == true)
      {
        rows = this.ReadTablesAndViews(catalog, schema, table);
      }
      else if ((matched = CamlHelpers.mm("sys_tablecolumns", query.GetTableName())) == true)
      {
        // An IS_KEY filter that CamlHelpers.W reads as true (default false) picks mode 3, whose
        // rows ReadColumns limits with KeyColumnList.od. Otherwise mode 1 lists every column from
        // P.Y.
        string isKey = GetCriteriaValue(query, "IS_KEY", this.N);
        matched = CamlHelpers.W(isKey, false);
        rows = ReadColumns(catalog, schema, table, matched ? 3 : 1);
      }
      else if ((matched = CamlHelpers.mm("sys_viewcolumns", query.GetTableName())) == true)
      {
        // Same choice as for sys_tablecolumns; views share ReadColumns and its modes.
        string isKey = GetCriteriaValue(query, "IS_KEY", this.N);
        matched = CamlHelpers.W(isKey, false);
        rows = ReadColumns(catalog, schema, table, matched ? 3 : 1);
      }
      else if ((matched = CamlHelpers.mm("sys_procedures", query.GetTableName())) == true)
      {
        // Procedure tables filter on PROCEDURE_CAT and PROCEDURE_SCHEM, which overwrite the
        // TABLE_CAT and TABLE_SCHEM values read earlier.
        catalog = GetCriteriaValue(query, "PROCEDURE_CAT", this.N);
        schema = GetCriteriaValue(query, "PROCEDURE_SCHEM", this.N);
        string procedure = GetCriteriaValue(query, "PROCEDURE_NAME", this.N);
        rows = this.ReadProcedures(catalog, schema, procedure);
      }
      else if ((matched = CamlHelpers.mm("sys_procedureparameters", query.GetTableName())) == true)
      {
        catalog = GetCriteriaValue(query, "PROCEDURE_CAT", this.N);
        schema = GetCriteriaValue(query, "PROCEDURE_SCHEM", this.N);
        string procedure = GetCriteriaValue(query, "PROCEDURE_NAME", this.N);
        rows = ReadProcedureParameters(catalog, schema, procedure);
      }
      else if ((matched = CamlHelpers.mm("sys_keycolumns", query.GetTableName())) == true)
      {
        // Key columns always read from P.I, in mode 2 or 4. An IS_FOREIGNKEY filter that
        // CamlHelpers.W reads as true picks mode 4, where KeyColumnList.G decides which rows stay.
        string isForeignKey = GetCriteriaValue(query, "IS_FOREIGNKEY", this.N);
        matched = CamlHelpers.W(isForeignKey, false);
        rows = ReadColumns(catalog, schema, table, matched ? 4 : 2);
      }
      else if ((matched = CamlHelpers.mm("sys_connection_props", query.GetTableName())) == true)
      {
        // Connection properties come from the object that qTB.I() returns: its I() runs before h()
        // supplies the rows. None of the WHERE values read above are used here.
        Uc connectionProps = qTB.I();
        connectionProps.I();
        rows = connectionProps.h();
      }
      else if ((matched = CamlHelpers.mm("sys_sqlinfo", query.GetTableName())) == true)
      {
        // The raw condition is handed on, and ReadSqlInfo filters only on a single column
        // comparison.
        rows = ReadSqlInfo(query.GetCriteria());
      }
      else if ((matched = CamlHelpers.mm("sys_querystats", query.GetTableName())) == true)
      {
        // Query stats filter on ID and CONNECTION_ID, and either may be null when the WHERE clause
        // lacks it.
        string id = GetCriteriaValue(query, "ID", this.N);
        string connectionId = GetCriteriaValue(query, "CONNECTION_ID", this.N);
        rows = ReadQueryStats(connectionId, id);
      }

      // A null rows, from a false clause or an unmatched table name, becomes an empty list, so the
      // result set always has a list to page over.
      EvdeFen.Sql.IResultSet resultSet = new PagedResultSet2(rows == null ? new ItemList<IDataNode2>() : rows, (EvdeFen.Sql.SqlStatement)query, this.P, (Command)this);
      return resultSet;
    }

    /// <summary>
    /// Builds one row per string returned by P.v(), with only TABLE_CAT set. A null array gives an
    /// empty list rather than an error.
    /// </summary>
    private ItemList<IDataNode2> ReadCatalogs()
    {
      string[] catalogs = this.P.v();
      ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
      bool hasCatalogs;

      if ((hasCatalogs = catalogs != null) == true)
      {
        string[] catalogNames = catalogs;
        int index = 0;

        for (; index < (int)catalogNames.Length; index++)
        {
          string catalogName = catalogNames[(int)index];
          IDataNode2 row = DataRowFactory.C();
          row.AddEntry("TABLE_CAT", catalogName);
          rows.Add(row);
        }
      }

      ItemList<IDataNode2> result = rows;
      return result;
    }

    /// <summary>
    /// Builds one row per SchemaInfo returned by P.a(catalog), carrying its catalog and schema
    /// names. A null array yields no rows.
    /// </summary>
    private ItemList<IDataNode2> ReadSchemas(string catalog)
    {
      EvdeFen.Sql.SchemaInfo[] schemas = this.P.a(catalog);
      ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
      bool hasSchemas;

      if ((hasSchemas = schemas != null) == true)
      {
        EvdeFen.Sql.SchemaInfo[] schemaInfos = schemas;
        int index = 0;

        for (; index < (int)schemaInfos.Length; index++)
        {
          EvdeFen.Sql.SchemaInfo schemaInfo = schemaInfos[(int)index];
          IDataNode2 row = DataRowFactory.C();
          row.AddEntry("TABLE_CAT", schemaInfo.GetCatalogName());
          row.AddEntry("TABLE_SCHEM", schemaInfo.GetSchemaName());
          rows.Add(row);
        }
      }

      ItemList<IDataNode2> result = rows;
      return result;
    }

    /// <summary>
    /// Builds one row per entry of the ListMetadata from P.X, walking indexes 0 to k()-1. It copies
    /// catalog, schema, name, type and remark into the five columns of the tables layout.
    /// </summary>
    private ItemList<IDataNode2> ReadTables(string catalog, string schema, string table)
    {
      ListMetadata tables = this.P.X(catalog, schema, table);
      ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
      int index = 0;

      for (; index < tables.k(); index++)
      {
        IDataNode2 row = DataRowFactory.C();
        EvdeFen.Sql.TableInfo tableInfo = tables.F(index);
        row.AddEntry("TABLE_CAT", tableInfo.GetCatalogName());
        row.AddEntry("TABLE_SCHEM", tableInfo.GetSchemaName());
        row.AddEntry("TABLE_NAME", tableInfo.GetTableName());
        row.AddEntry("TABLE_TYPE", tableInfo.GetTableType());
        row.AddEntry("REMARKS", tableInfo.GetRemark());
        rows.Add(row);
      }

      ItemList<IDataNode2> result = rows;
      return result;
    }

    /// <summary>
    /// Same row shape as ReadTables but sourced from P.G. The views layout must therefore keep the
    /// same five column names.
    /// </summary>
    private ItemList<IDataNode2> ReadViews(string catalog, string schema, string table)
    {
      ListMetadata views = this.P.G(catalog, schema, table);
      ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
      int index = 0;

      for (; index < views.k(); index++)
      {
        IDataNode2 row = DataRowFactory.C();
        EvdeFen.Sql.TableInfo tableInfo = views.F(index);
        row.AddEntry("TABLE_CAT", tableInfo.GetCatalogName());
        row.AddEntry("TABLE_SCHEM", tableInfo.GetSchemaName());
        row.AddEntry("TABLE_NAME", tableInfo.GetTableName());
        row.AddEntry("TABLE_TYPE", tableInfo.GetTableType());
        row.AddEntry("REMARKS", tableInfo.GetRemark());
        rows.Add(row);
      }

      ItemList<IDataNode2> result = rows;
      return result;
    }

    /// <summary>
    /// Appends the P.X list and then the P.G list into one ListMetadata, optionally calls I() on
    /// it, and emits rows in the resulting order. Any TableInfo already emitted is skipped.
    /// Duplicates are found with ItemList.Contains, so an entry reported by both lists appears
    /// once, at its first position.
    /// </summary>
    private ItemList<IDataNode2> ReadTablesAndViews(string catalog, string schema, string table)
    {
      ListMetadata tables = this.P.X(catalog, schema, table);
      ListMetadata views = this.P.G(catalog, schema, table);
      ListMetadata combined = new ListMetadata();
      combined.q(tables);
      combined.q(views);
      bool flag;

      // SortTables defaults to true. When it is false, combined.I() is skipped and the order stays
      // as appended: the P.X entries first, then the P.G entries.
      if ((flag = AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true)) == true)
      {
        combined.I();
      }

      ItemList<EvdeFen.Sql.TableInfo> added = new ItemList<EvdeFen.Sql.TableInfo>();
      ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
      int index = 0;

      for (; index < combined.k(); index++)
      {
        IDataNode2 row = DataRowFactory.C();
        EvdeFen.Sql.TableInfo tableInfo = combined.F(index);

        // added records each TableInfo that got a row. For a repeat, the row created above is
        // simply never added.
        if ((flag = !added.Contains(tableInfo) == true))
        {
          row.AddEntry("TABLE_CAT", tableInfo.GetCatalogName());
          row.AddEntry("TABLE_SCHEM", tableInfo.GetSchemaName());
          row.AddEntry("TABLE_NAME", tableInfo.GetTableName());
          row.AddEntry("TABLE_TYPE", tableInfo.GetTableType());
          row.AddEntry("REMARKS", tableInfo.GetRemark());
          rows.Add(row);
          added.Add(tableInfo);
        }
      }

      ItemList<IDataNode2> result = rows;
      return result;
    }

    /// <summary>
    /// Mode 1 lists the P.Y columns, while modes 2, 3 and 4 list the P.I columns; modes 3 and 4
    /// keep only the indexes that KeyColumnList.od or KeyColumnList.G accept. Each kept column
    /// becomes one row in the shape of AddColumnsSchema. Columns with a reference also get
    /// IS_FOREIGNKEY and the REFERENCED_* entries that the key-columns layout declares.
    /// </summary>
    private ItemList<IDataNode2> ReadColumns(string catalog, string schema, string table, int mode)
    {
      ColumnFilter columns;
      bool matched;

      // Mode numbers come only from OpenResultSet: 1 or 3 for sys_tablecolumns and
      // sys_viewcolumns, 2 or 4 for sys_keycolumns. Because the test is mode >= 2, mode 3 reads
      // from P.I, not P.Y.
      if ((matched = mode >= 2) == true)
      {
        columns = this.P.I(catalog, schema, table);
      }
      else
      {
        columns = this.P.Y(catalog, schema, table);
      }

      // The PseudoColumns connection property and the table name go to ColumnBuilder.C. Its list
      // decides, through ColumnBuilder.n below, which pseudo columns are still reported.
      string pseudoColumnsProperty = this.P.GetConnectionProperty("PseudoColumns");
      ItemList<AliasEntry> pseudoColumns = ColumnBuilder.C(pseudoColumnsProperty, table);
      ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
      int index = 0;

      for (; index < columns.k(); index++)
      {
        IDataNode2 row = DataRowFactory.C();
        EvdeFen.Sql.ColumnInfo column = columns.b(index);
        // The IsPseudoColumn extra info is read by CamlHelpers.W with default false, so a column
        // without it counts as an ordinary column and is never skipped here.
        bool isPseudoColumn = CamlHelpers.W(column.GetExtraInfo("IsPseudoColumn"), false);

        // A pseudo column is dropped unless ColumnBuilder.n returns true for its name against the
        // list built above.
        if ((matched = isPseudoColumn && !ColumnBuilder.n(pseudoColumns, column.GetColumnName())) == true)
        {
          continue;
        }

        if ((matched = mode == 3) == true)
        {
          // This cast requires that P.I returned a KeyColumnList, and modes 3 and 4 only follow
          // the P.I branch above. index is the same position passed to columns.b, so the two
          // lookups refer to the same column.
          if ((matched = ((KeyColumnList)(object)columns).od(index)) == false)
          {
            continue;
          }
        }
        else if ((matched = mode == 4) == true)
        {
          if ((matched = ((KeyColumnList)(object)columns).G(index)) == false)
          {
            continue;
          }
        }

        row.AddEntry("TABLE_CAT", column.GetCatalogName());
        row.AddEntry("TABLE_SCHEM", column.GetSchemaName());
        row.AddEntry("TABLE_NAME", column.GetTableName());
        row.AddEntry("COLUMN_NAME", column.GetColumnName());
        // Numeric values are turned into strings with string.Concat, so each row holds text even
        // for columns the layout declares as int or boolean.
        row.AddEntry("DATA_TYPE", string.Concat((object)column.GetDataType()));
        row.AddEntry("TYPE_NAME", column.GetDataTypeName());

        // COLUMN_SIZE, DECIMAL_DIGITS, NUMERICPRECISION and NUMERICSCALE are added only for values
        // above -1. A value of -1 or lower leaves the entry out of the row altogether rather than
        // writing null.
        if ((matched = column.GetColumnSize() > -1) == true)
        {
          row.AddEntry("COLUMN_SIZE", string.Concat((object)column.GetColumnSize()));
        }

        // BUFFER_LENGTH and NUM_PREC_RADIX are fixed at "65535" and "10" for every column.
        row.AddEntry("BUFFER_LENGTH", "65535");

        if ((matched = column.GetScale() > -1) == true)
        {
          row.AddEntry("DECIMAL_DIGITS", string.Concat((object)column.GetScale()));
        }

        row.AddEntry("NUM_PREC_RADIX", "10");
        // Nullability is written twice: NULLABLE as "1" or "0", and IS_NULLABLE further down as
        // "YES" or "NO".
        row.AddEntry("NULLABLE", column.GetIsNullable() ? "1" : "0");
        row.AddEntry("REMARKS", column.GetDescription());
        row.AddEntry("COLUMN_DEF", null);
        row.AddEntry("SQL_DATA_TYPE", null);
        row.AddEntry("SQL_DATETIME_SUB", null);
        string charOctetLength = null;

        // CHAR_OCTET_LENGTH copies the column size only for data type codes 1 and 16 with a size
        // above -1; every other column gets null. For example, a type 1 column of size 255 gets
        // "255", while a type 16 column with size -1 gets null.
        switch (column.GetDataType())
        {
          case 1:
          case 16:

            if ((matched = column.GetColumnSize() > -1) == true)
            {
              charOctetLength = string.Concat((object)column.GetColumnSize());
            }

            break;
        }

        row.AddEntry("CHAR_OCTET_LENGTH", charOctetLength);
        row.AddEntry("ORDINAL_POSITION", string.Concat((object)column.GetOrdinal()));
        row.AddEntry("IS_NULLABLE", column.GetIsNullable() ? "YES" : "NO");
        row.AddEntry("SCOPE_CATALOG", null);
        row.AddEntry("SCOPE_SCHEMA", null);
        row.AddEntry("SCOPE_TABLE", null);
        row.AddEntry("SOURCE_DATA_TYPE", null);
        row.AddEntry("IS_AUTOINCREMENT", column.GetIsAutoIncrement() ? "YES" : "NO");
        row.AddEntry("IS_GENERATEDCOLUMN", column.GetIsDbGenerated() ? "YES" : "NO");
        row.AddEntry("IS_READONLY", string.Concat((object)column.GetIsReadonly()));
        row.AddEntry("IS_KEY", string.Concat((object)column.GetIsKey()));

        if ((matched = column.GetPrecision() > -1) == true)
        {
          row.AddEntry("NUMERICPRECISION", string.Concat((object)column.GetPrecision()));
        }

        if ((matched = column.GetScale() > -1) == true)
        {
          row.AddEntry("NUMERICSCALE", string.Concat((object)column.GetScale()));
        }

        row.AddEntry("IS_HIDDEN", string.Concat((object)column.GetIsHidden()));
        // When CamlHelpers.kn(reference) is true, none of IS_FOREIGNKEY or the REFERENCED_*
        // entries are written. Otherwise the reference is split into parts that fill them.
        string reference = column.GetReference();

        if ((matched = CamlHelpers.kn(reference)) == false)
        {
          row.AddEntry("IS_FOREIGNKEY", "true");
          string[] referenceParts = new string[0];

          try
          {
            // Any failure while parsing the reference becomes a ProviderException with an empty
            // message and ExceptionDescriber.W of the cause, which ends the whole read, not just
            // this row.
            referenceParts = CacheEligibility.b(new SqlLiteralFormatter(reference));
          }
          catch (System.Exception ex)
          {
            throw new ProviderException("", ExceptionDescriber.W(ex));
          }

          // The parts are assigned from the end: the last part is the column, then the table, the
          // schema and the catalog. Each partIndex-- tests the old value, and the index partIndex
          // + 1 uses that old value again. With four parts a, b, c, d: 3 gives d, 2 gives c, 1
          // gives b and 0 gives a. With two parts t, c only the column c and the table t are set;
          // the third test sees -1 and fails, and the fourth sees -2.
          int partIndex = referenceParts.Length - 1;

          if ((matched = partIndex-- > -1) == true)
          {
            row.AddEntry("REFERENCED_COLUMN_NNAME", referenceParts[partIndex + 1]);
          }

          if ((matched = partIndex-- > -1) == true)
          {
            row.AddEntry("REFERENCED_TABLE_NAME", referenceParts[partIndex + 1]);
          }

          if ((matched = partIndex-- > -1) == true)
          {
            row.AddEntry("REFERENCED_SCHEMA_NAME", referenceParts[partIndex + 1]);
          }

          if ((matched = partIndex-- > -1) == true)
          {
            row.AddEntry("REFERENCED_CATALOG_NAME", referenceParts[partIndex + 1]);
          }
        }

        rows.Add(row);
      }

      ItemList<IDataNode2> result = rows;
      return result;
    }

    /// <summary>
    /// Builds one row per SpInfo from P.n(catalog, schema, procedure). The layout's reserved1 to
    /// reserved3 columns get no entries. PROCEDURE_TYPE receives GetProcedureType() directly,
    /// without the string.Concat conversion used for numbers elsewhere.
    /// </summary>
    private ItemList<IDataNode2> ReadProcedures(string catalog, string schema, string procedure)
    {
      ProcedureInfoList procedures = this.P.n(catalog, schema, procedure);
      ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
      int index = 0;

      for (; index < procedures.k(); index++)
      {
        IDataNode2 row = DataRowFactory.C();
        EvdeFen.Sql.SpInfo procedureInfo = procedures.P(index);
        row.AddEntry("PROCEDURE_CAT", procedureInfo.GetCatalogName());
        row.AddEntry("PROCEDURE_SCHEM", procedureInfo.GetSchemaName());
        row.AddEntry("PROCEDURE_NAME", procedureInfo.GetProcedureName());
        row.AddEntry("REMARKS", procedureInfo.GetDescription());
        row.AddEntry("PROCEDURE_TYPE", procedureInfo.GetProcedureType());
        rows.Add(row);
      }

      ItemList<IDataNode2> result = rows;
      return result;
    }

    /// <summary>
    /// Builds one row per SpParameterInfo from parameters.s(index). PRECISION, LENGTH and SCALE are
    /// always written, whereas ReadColumns leaves out negative values. RADIX is fixed at "10", and
    /// COLUMN_DEF, SQL_DATA_TYPE, CHAR_OCTET_LENGTH and SPECIFIC_NAME are always null.
    /// SQL_DATETIME_SUB is declared in the layout but never gets an entry.
    /// </summary>
    private ItemList<IDataNode2> ReadProcedureParameters(string catalog, string schema, string procedure)
    {
      ColumnReader parameters = this.P.u(catalog, schema, procedure);
      ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
      int index = 0;

      for (; index < parameters.k(); index++)
      {
        IDataNode2 row = DataRowFactory.C();
        EvdeFen.Sql.SpParameterInfo parameterInfo = parameters.s(index);
        row.AddEntry("PROCEDURE_CAT", parameterInfo.GetCatalogName());
        row.AddEntry("PROCEDURE_SCHEM", parameterInfo.GetSchemaName());
        row.AddEntry("PROCEDURE_NAME", parameterInfo.GetProcedureName());
        row.AddEntry("COLUMN_NAME", parameterInfo.GetParameterName());
        row.AddEntry("COLUMN_TYPE", string.Concat((object)parameterInfo.GetParamType()));
        row.AddEntry("DATA_TYPE", string.Concat((object)parameterInfo.GetDataType()));
        row.AddEntry("TYPE_NAME", parameterInfo.GetDataTypeName());
        row.AddEntry("PRECISION", string.Concat((object)parameterInfo.GetPrecision()));
        row.AddEntry("LENGTH", string.Concat((object)parameterInfo.GetColumnSize()));
        row.AddEntry("SCALE", string.Concat((object)parameterInfo.GetScale()));
        row.AddEntry("RADIX", "10");
        row.AddEntry("NULLABLE", parameterInfo.GetIsNullable() ? "1" : "0");
        row.AddEntry("REMARKS", parameterInfo.GetDescription());
        row.AddEntry("COLUMN_DEF", null);
        row.AddEntry("SQL_DATA_TYPE", null);
        row.AddEntry("CHAR_OCTET_LENGTH", null);
        row.AddEntry("ORDINAL_POSITION", string.Concat((object)parameterInfo.GetOrdinal()));
        row.AddEntry("IS_NULLABLE", parameterInfo.GetIsNullable() ? "YES" : "NO");
        row.AddEntry("SPECIFIC_NAME", null);
        rows.Add(row);
      }

      ItemList<IDataNode2> result = rows;
      return result;
    }

    /// <summary>
    /// Both filters are passed to QueryStatSource.e as given, nulls included. Each returned
    /// QueryStatEntry becomes one row through CreateQueryStatRow, in array order.
    /// </summary>
    private ItemList<IDataNode2> ReadQueryStats(string connectionId, string id)
    {
      ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
      QueryStatEntry[] entries = QueryStatSource.e(connectionId, id);
      QueryStatEntry[] statEntries = entries;
      int index = 0;

      for (; index < (int)statEntries.Length; index++)
      {
        QueryStatEntry entry = statEntries[(int)index];
        rows.Add(CreateQueryStatRow(entry));
      }

      ItemList<IDataNode2> result = rows;
      return result;
    }

    /// <summary>
    /// IS_RUNNING is written in lower case as "true" or "false". START_TIME is null when entry.c is
    /// null, and otherwise is the string that entry.c.nn returns for the pattern "yyyy-MM-dd
    /// HH:mm:ss". AFFECTED_ROWS goes through string.Concat like other numbers. The layout declares
    /// START_TIME as timestamp, but the row holds this text.
    /// </summary>
    private static IDataNode2 CreateQueryStatRow(QueryStatEntry entry)
    {
      IDataNode2 row = DataRowFactory.C();
      row.AddEntry("ID", entry.s);
      row.AddEntry("CONNECTION_ID", entry.Q);
      row.AddEntry("SQL", entry.G);
      row.AddEntry("IS_RUNNING", entry.d ? "true" : "false");
      row.AddEntry("START_TIME", entry.c == null ? null : entry.c.nn("yyyy-MM-dd HH:mm:ss"));
      row.AddEntry("AFFECTED_ROWS", string.Concat((object)entry.ajl));
      IDataNode2 result = row;
      return result;
    }

    /// <summary>
    /// Builds the one-column catalogs layout lazily. The null check and the fill happen inside the
    /// same lock, so two first callers cannot both build it. Each call wraps the result of
    /// n(typeof(ColumnInfo)) on the cached list in a new ColumnFilter.
    /// </summary>
    private ColumnFilter GetCatalogsSchema()
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (catalogColumns == null)
        {
          catalogColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          // ordinal++ hands out 0, 1, 2 and so on in Add order, so the order of the Add calls is
          // the column order. The same holds for every layout below.
          catalogColumns.Add(ColumnBuilder.E(null, null, null, "TABLE_CAT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(catalogColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Stores the catalog given on the first call in both columns. Later calls with another catalog
    /// reuse those columns unchanged.
    /// </summary>
    private ColumnFilter GetSchemasSchema(string catalog)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (schemaColumns == null)
        {
          schemaColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          schemaColumns.Add(ColumnBuilder.E(catalog, null, null, "TABLE_CAT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          schemaColumns.Add(ColumnBuilder.E(catalog, null, null, "TABLE_SCHEM", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(schemaColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Uses the same five columns as the tables and views layouts, because ReadTablesAndViews
    /// writes the same row shape as ReadTables and ReadViews.
    /// </summary>
    private ColumnFilter GetTablesViewsSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (tablesViewsColumns == null)
        {
          tablesViewsColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          tablesViewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_CAT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          tablesViewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_SCHEM", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          tablesViewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          tablesViewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_TYPE", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          tablesViewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "REMARKS", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(tablesViewsColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Matches the views and tables-and-views layouts, except that REMARKS passes "true" as the
    /// tenth ColumnBuilder.E argument where the others pass null.
    /// </summary>
    private ColumnFilter GetTablesSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (tablesColumns == null)
        {
          tablesColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          tablesColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_CAT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          tablesColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_SCHEM", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          tablesColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          tablesColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_TYPE", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          tablesColumns.Add(ColumnBuilder.E(catalog, schema, table, "REMARKS", "512", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(tablesColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    private ColumnFilter GetViewsSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (viewsColumns == null)
        {
          viewsColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          viewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_CAT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          viewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_SCHEM", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          viewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          viewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_TYPE", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          viewsColumns.Add(ColumnBuilder.E(catalog, schema, table, "REMARKS", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(viewsColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Both column layouts come from AddColumnsSchema, so they stay identical; only the cache field
    /// differs.
    /// </summary>
    private ColumnFilter GetTableColumnsSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (tableColumnColumns == null)
        {
          tableColumnColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          AddColumnsSchema(tableColumnColumns, catalog, schema, table);
        }
      }

      ColumnFilter result = new ColumnFilter(tableColumnColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    private ColumnFilter GetViewColumnsSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (viewColumnColumns == null)
        {
          viewColumnColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          AddColumnsSchema(viewColumnColumns, catalog, schema, table);
        }
      }

      ColumnFilter result = new ColumnFilter(viewColumnColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Appends 29 columns with ordinals 0 to 28, covering every entry ReadColumns can write except
    /// IS_FOREIGNKEY and the REFERENCED_* names, which belong to the key-columns layout. The types
    /// given here describe the columns even though ReadColumns stores strings. The columns that
    /// pass "true" as the tenth argument are exactly those that ReadColumns writes as null or, for
    /// CHAR_OCTET_LENGTH, may write as null.
    /// </summary>
    private static void AddColumnsSchema(ItemList<EvdeFen.Sql.ColumnInfo> columns, string catalog, string schema, string table)
    {
      int ordinal = 0;
      columns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_CAT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_SCHEM", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "COLUMN_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "DATA_TYPE", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "TYPE_NAME", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "COLUMN_SIZE", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "BUFFER_LENGTH", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "DECIMAL_DIGITS", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "NUM_PREC_RADIX", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "NULLABLE", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "REMARKS", "1024", ordinal++, "string", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "COLUMN_DEF", "512", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "SQL_DATA_TYPE", "12", ordinal++, "int", false, true, "true", "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "SQL_DATETIME_SUB", "12", ordinal++, "int", false, true, "true", "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "CHAR_OCTET_LENGTH", "12", ordinal++, "int", false, true, "true", "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "ORDINAL_POSITION", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "IS_NULLABLE", "12", ordinal++, "string", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "SCOPE_CATALOG", "255", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "SCOPE_SCHEMA", "255", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "SCOPE_TABLE", "255", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "SOURCE_DATA_TYPE", "5", ordinal++, "int", false, true, "true", "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "IS_AUTOINCREMENT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "IS_GENERATEDCOLUMN", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "IS_READONLY", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "IS_KEY", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "NUMERICPRECISION", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "NUMERICSCALE", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
      columns.Add(ColumnBuilder.E(catalog, schema, table, "IS_HIDDEN", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
    }

    /// <summary>
    /// The table argument here is the lower-cased sys_procedures name from BuildTableMap. reserved1
    /// to reserved3 have size "0", and ReadProcedures never fills them.
    /// </summary>
    private ColumnFilter GetProceduresSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (procedureColumns == null)
        {
          procedureColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          procedureColumns.Add(ColumnBuilder.E(catalog, schema, table, "PROCEDURE_CAT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureColumns.Add(ColumnBuilder.E(catalog, schema, table, "PROCEDURE_SCHEM", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureColumns.Add(ColumnBuilder.E(catalog, schema, table, "PROCEDURE_NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureColumns.Add(ColumnBuilder.E(catalog, schema, table, "reserved1", "0", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureColumns.Add(ColumnBuilder.E(catalog, schema, table, "reserved2", "0", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureColumns.Add(ColumnBuilder.E(catalog, schema, table, "reserved3", "0", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureColumns.Add(ColumnBuilder.E(catalog, schema, table, "REMARKS", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureColumns.Add(ColumnBuilder.E(catalog, schema, table, "PROCEDURE_TYPE", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(procedureColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Declares twenty columns in the order ReadProcedureParameters writes them. Unlike
    /// AddColumnsSchema, every column here passes null as the tenth ColumnBuilder.E argument, even
    /// those the reader always sets to null.
    /// </summary>
    private ColumnFilter GetProcedureParametersSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (procedureParameterColumns == null)
        {
          procedureParameterColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "PROCEDURE_CAT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "PROCEDURE_SCHEM", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "PROCEDURE_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "COLUMN_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "COLUMN_TYPE", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "DATA_TYPE", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "TYPE_NAME", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "PRECISION", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "LENGTH", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "SCALE", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "RADIX", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "NULLABLE", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "REMARKS", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "COLUMN_DEF", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "SQL_DATA_TYPE", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "SQL_DATETIME_SUB", "32", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "CHAR_OCTET_LENGTH", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "ORDINAL_POSITION", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "IS_NULLABLE", "5", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          procedureParameterColumns.Add(ColumnBuilder.E(catalog, schema, table, "SPECIFIC_NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(procedureParameterColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Ten columns: the four identifying the column, then IS_KEY and IS_FOREIGNKEY, then the four
    /// REFERENCED_* names that ReadColumns derives from the reference. These names must match the
    /// entry names written in ReadColumns letter for letter, or the key-column values will not line
    /// up with the layout.
    /// </summary>
    private ColumnFilter GetKeyColumnsSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (keyColumnColumns == null)
        {
          keyColumnColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_CAT", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_SCHEM", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "TABLE_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "COLUMN_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "IS_KEY", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "IS_FOREIGNKEY", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "REFERENCED_CATALOG_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "REFERENCED_SCHEMA_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "REFERENCED_TABLE_NAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          keyColumnColumns.Add(ColumnBuilder.E(catalog, schema, table, "REFERENCED_COLUMN_NNAME", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(keyColumnColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Seven string columns for the sys_connection_props rows that come from qTB.I().h() in
    /// OpenResultSet.
    /// </summary>
    private ColumnFilter GetConnectionPropsSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (connectionPropColumns == null)
        {
          connectionPropColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          connectionPropColumns.Add(ColumnBuilder.E(catalog, schema, table, "NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          connectionPropColumns.Add(ColumnBuilder.E(catalog, schema, table, "SHORT_DESCRIPTION", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          connectionPropColumns.Add(ColumnBuilder.E(catalog, schema, table, "TYPE", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          connectionPropColumns.Add(ColumnBuilder.E(catalog, schema, table, "VALUES", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          connectionPropColumns.Add(ColumnBuilder.E(catalog, schema, table, "DEFAULT", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          connectionPropColumns.Add(ColumnBuilder.E(catalog, schema, table, "CATEGORY", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          connectionPropColumns.Add(ColumnBuilder.E(catalog, schema, table, "REQUIRED", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(connectionPropColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// NAME and VALUE match the two entries that CreateInfoRow writes for every SQL info row.
    /// </summary>
    private ColumnFilter GetSqlInfoSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (sqlInfoColumns == null)
        {
          sqlInfoColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          sqlInfoColumns.Add(ColumnBuilder.E(catalog, schema, table, "NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          sqlInfoColumns.Add(ColumnBuilder.E(catalog, schema, table, "VALUE", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(sqlInfoColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Six columns for the entries written by CreateQueryStatRow. ID is the only column here that
    /// passes true as the eighth ColumnBuilder.E argument. IS_RUNNING and AFFECTED_ROWS pass false
    /// as the ninth argument, where the other four pass true.
    /// </summary>
    private ColumnFilter GetQueryStatsSchema(string catalog, string schema, string table)
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (queryStatsColumns == null)
        {
          queryStatsColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
          int ordinal = 0;
          queryStatsColumns.Add(ColumnBuilder.E(catalog, schema, table, "ID", "255", ordinal++, "string", true, true, null, "", "", "", false, null, false));
          queryStatsColumns.Add(ColumnBuilder.E(catalog, schema, table, "CONNECTION_ID", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          queryStatsColumns.Add(ColumnBuilder.E(catalog, schema, table, "SQL", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
          queryStatsColumns.Add(ColumnBuilder.E(catalog, schema, table, "START_TIME", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
          queryStatsColumns.Add(ColumnBuilder.E(catalog, schema, table, "IS_RUNNING", "3", ordinal++, "boolean", false, false, null, "", "", "", false, null, false));
          queryStatsColumns.Add(ColumnBuilder.E(catalog, schema, table, "AFFECTED_ROWS", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
        }
      }

      ColumnFilter result = new ColumnFilter(queryStatsColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }

    /// <summary>
    /// Keeps the rows whose FindText(columnName) is non-null and matches value. When SplitHelper.D
    /// pairs op with "LIKE", the test is wy.F on the text and CamlHelpers.kV(value); when op equals
    /// "=" exactly, the test is SplitHelper.D on text and value. Any other operator, such as
    /// "&lt;&gt;" or "&gt;", keeps no rows, and a row lacking the column is never kept. Source
    /// order is preserved.
    /// </summary>
    private static ItemList<IDataNode2> FilterRows(string columnName, string op, string value, ItemList<IDataNode2> source)
    {
      ItemList<IDataNode2> filtered = new ItemList<IDataNode2>();
      ItemEnumerator<IDataNode2> enumerator = source.a();

      try
      {
        while (enumerator.MoveNext())
        {
          IDataNode2 row = enumerator.Current;
          string text = row.FindText(columnName);
          bool matched;

          if ((matched = text != null) == true)
          {
            bool isMatch = false;

            if ((matched = SplitHelper.D(op, "LIKE")) == true)
            {
              isMatch = wy.F(text, CamlHelpers.kV(value));
            }
            else if ((matched = op.Equals("=")) == true)
            {
              isMatch = SplitHelper.D(text, value);
            }

            if ((matched = isMatch) == true)
            {
              filtered.Add(row);
            }
          }
        }
      }
      finally
      {
        // The enumerator from source.a() is disposed here, even when a comparison throws.
        bool hasEnumerator;

        if ((hasEnumerator = enumerator != null) == true)
        {
          ((System.IDisposable)enumerator).Dispose();
        }
      }

      ItemList<IDataNode2> result = filtered;
      return result;
    }

    /// <summary>
    /// Filters the cached rows only when the whole condition is one SqlCriteria with a
    /// SqlGeneralColumn on the left and a non-null operator and right side. Any other shape,
    /// including no condition or a combined one, returns the cached list itself unfiltered. For
    /// WHERE NAME = 'COUNT', FilterRows runs with the resolved left name, "=" and the string value
    /// of the right side.
    /// </summary>
    private static ItemList<IDataNode2> ReadSqlInfo(EvdeFen.Sql.SqlConditionNode condition)
    {
      ItemList<IDataNode2> rows = GetSqlInfoRows();
      bool matched;

      if ((matched = condition is EvdeFen.Sql.SqlCriteria) == true)
      {
        EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)condition;

        if ((matched = criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && criteria.GetOperatorAsString() != null && criteria.GetRight() != null) == true)
        {
          ItemList<IDataNode2> filtered;

          try
          {
            // Evaluating the right side or comparing rows can throw. Such failures become a
            // ProviderException with an empty message and ExceptionDescriber.W of the cause.
            filtered = FilterRows(criteria.GetResolvedLeftName(), criteria.GetOperatorAsString(), criteria.GetRight().Evaluate().GetValueAsString(null), rows);
          }
          catch (System.Exception ex)
          {
            throw new ProviderException("", ExceptionDescriber.W(ex));
          }

          return filtered;
        }
      }

      return rows;
    }

    /// <summary>
    /// Builds the SQL info rows once, under SqlQueryTable.SyncRoot, from the IsSupported flags and
    /// the configuration. The list is never rebuilt, so later changes to those settings do not show
    /// up. Row order is the order of the Add calls below.
    /// </summary>
    private static ItemList<IDataNode2> GetSqlInfoRows()
    {

      lock (SqlQueryTable.SyncRoot)
      {
        if (sqlInfoRows == null)
        {
          sqlInfoRows = new ItemList<IDataNode2>();
          string aggregates = "";
          bool supported;

          // AGGREGATE_FUNCTIONS is an empty string, not "NO", when "aggs" is unsupported.
          if ((supported = IsSupported("aggs")) == true)
          {
            aggregates = "AVG, COUNT, MAX, MIN, SUM, DISTINCT";
          }

          sqlInfoRows.Add(CreateInfoRow("AGGREGATE_FUNCTIONS", aggregates));
          sqlInfoRows.Add(CreateInfoRow("COUNT", IsSupported("count") ? "YES" : "NO"));
          // The quote characters come from configuration and default to "[" and "]".
          sqlInfoRows.Add(CreateInfoRow("IDENTIFIER_QUOTE_OPEN_CHAR", AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.IdentifierOpenQuote, "[")));
          sqlInfoRows.Add(CreateInfoRow("IDENTIFIER_QUOTE_CLOSE_CHAR", AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.IdentifierCloseQuote, "]")));
          SqlTextBuilder2 operators = new SqlTextBuilder2();

          // GetSupportedOperators is called twice, once for the null test and once for the loop. A
          // null array leaves SUPPORTED_OPERATORS as whatever operators.ToString() gives for an
          // untouched builder.
          if ((supported = GetSupportedOperators() != null) == true)
          {
            string[] operatorNames = GetSupportedOperators();
            int index = 0;

            for (; index < operatorNames.Length; index++)
            {
              string operatorName = operatorNames[index];

              // The ", " separator goes in before a name only once operators.b() is above zero, so
              // no separator precedes the first name.
              if ((supported = operators.b() > 0) == true)
              {
                operators.fV(", ");
              }

              operators.fV(operatorName);
            }
          }

          sqlInfoRows.Add(CreateInfoRow("SUPPORTED_OPERATORS", operators.ToString()));
          string groupBy = "NO";

          // GROUP_BY is "NO" unless "groupby" is supported. It is then "NO_RELATION" or
          // "EQUALS_SELECT", with ", SQL_GB_COLLATE" appended when "groupbycollate" is also set.
          // For example, groupby plus groupbycollate without groupbynorelation gives
          // "EQUALS_SELECT, SQL_GB_COLLATE".
          if ((supported = IsSupported("groupby")) == true)
          {
            groupBy = "";

            if ((supported = IsSupported("groupbynorelation")) == true)
            {
              groupBy = "NO_RELATION";
            }
            else
            {
              groupBy = "EQUALS_SELECT";
            }

            if ((supported = IsSupported("groupbycollate")) == true)
            {
              groupBy += ", SQL_GB_COLLATE";
            }
          }

          sqlInfoRows.Add(CreateInfoRow("GROUP_BY", groupBy));
          string joinCapabilities = "";

          // When both "joins" and "joinsfull" are set, "joins" wins and the shorter LEFT, RIGHT,
          // FULL, INNER list is reported.
          if ((supported = IsSupported("joins")) == true)
          {
            joinCapabilities = "LEFT, RIGHT, FULL, INNER";
          }
          else if ((supported = IsSupported("joinsfull")) == true)
          {
            joinCapabilities = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
          }

          // With neither join flag set, OJ_CAPABILITIES and OUTER_JOINS are both "NO". Otherwise
          // OUTER_JOINS is "YES" and OJ_CAPABILITIES carries the list chosen above.
          sqlInfoRows.Add(CreateInfoRow("OJ_CAPABILITIES", IsSupported("joins") || IsSupported("joinsfull") ? joinCapabilities : "NO"));
          sqlInfoRows.Add(CreateInfoRow("OUTER_JOINS", IsSupported("joins") || IsSupported("joinsfull") ? "YES" : "NO"));
          string subqueries = "";

          // Same precedence as the joins: "subqueries" beats "subqueriesfull", and with neither
          // flag set SUBQUERIES is "NO".
          if ((supported = IsSupported("subqueries")) == true)
          {
            subqueries = "COMPARISON, EXISTS, IN";
          }
          else if ((supported = IsSupported("subqueriesfull")) == true)
          {
            subqueries = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
          }

          sqlInfoRows.Add(CreateInfoRow("SUBQUERIES", IsSupported("subqueries") || IsSupported("subqueriesfull") ? subqueries : "NO"));
          sqlInfoRows.Add(CreateInfoRow("STRING_FUNCTIONS", GetStringFunctions()));
          sqlInfoRows.Add(CreateInfoRow("NUMERIC_FUNCTIONS", GetNumericFunctions()));
          sqlInfoRows.Add(CreateInfoRow("TIMEDATE_FUNCTIONS", GetTimeDateFunctions()));
        }
      }

      ItemList<IDataNode2> result = sqlInfoRows;
      return result;
    }

    /// <summary>
    /// A configured StringFunctions value replaces the built-in list entirely. The pieces
    /// CamlHelpers.mP yields for ',' are trimmed, upper-cased and rejoined with "," and no space;
    /// for example, pieces " left" and "len " give "LEFT,LEN". When CamlHelpers.kn(configured) is
    /// true, the fixed default list is returned instead.
    /// </summary>
    private static string GetStringFunctions()
    {
      string configured = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.StringFunctions);
      bool isEmpty;

      if ((isEmpty = CamlHelpers.kn(configured)) == false)
      {
        SqlTextBuilder2 builder = new SqlTextBuilder2();
        string[] functions = CamlHelpers.mP(configured, ',');
        int index = 0;

        for (; index < functions.Length; index++)
        {
          string function = functions[index];
          string trimmed = function.Trim();

          // A comma goes in before a piece only once builder.b() is above zero, so the result
          // neither starts nor ends with a separator added here.
          if ((isEmpty = builder.b() > 0) == true)
          {
            builder.fV(",");
          }

          builder.fV(trimmed.ToUpper());
        }

        string result = builder.ToString();
        return result;
      }
      else
      {
        return "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
      }
    }

    /// <summary>
    /// Same handling as GetStringFunctions, applied to the NumericFunctions setting with its own
    /// default list.
    /// </summary>
    private static string GetNumericFunctions()
    {
      string configured = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.NumericFunctions);
      bool isEmpty;

      if ((isEmpty = CamlHelpers.kn(configured)) == false)
      {
        SqlTextBuilder2 builder = new SqlTextBuilder2();
        string[] functions = CamlHelpers.mP(configured, ',');
        int index = 0;

        for (; index < functions.Length; index++)
        {
          string function = functions[index];
          string trimmed = function.Trim();

          if ((isEmpty = builder.b() > 0) == true)
          {
            builder.fV(",");
          }

          builder.fV(trimmed.ToUpper());
        }

        string result = builder.ToString();
        return result;
      }
      else
      {
        return "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
      }
    }

    /// <summary>
    /// Same handling as GetStringFunctions, applied to the TimeDateFunctions setting with a
    /// four-name default list.
    /// </summary>
    private static string GetTimeDateFunctions()
    {
      string configured = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.TimeDateFunctions);
      bool isEmpty;

      if ((isEmpty = CamlHelpers.kn(configured)) == false)
      {
        SqlTextBuilder2 builder = new SqlTextBuilder2();
        string[] functions = CamlHelpers.mP(configured, ',');
        int index = 0;

        for (; index < functions.Length; index++)
        {
          string function = functions[index];
          string trimmed = function.Trim();

          if ((isEmpty = builder.b() > 0) == true)
          {
            builder.fV(",");
          }

          builder.fV(trimmed.ToUpper());
        }

        string result = builder.ToString();
        return result;
      }
      else
      {
        return "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
      }
    }

    /// <summary>
    /// Each row carries only NAME and VALUE, matching the sys_sqlinfo layout.
    /// </summary>
    private static IDataNode2 CreateInfoRow(string name, string value)
    {
      IDataNode2 row = DataRowFactory.C();
      row.AddEntry("NAME", name);
      row.AddEntry("VALUE", value);
      IDataNode2 result = row;
      return result;
    }

    /// <summary>
    /// Passes the feature key straight to qTB.F. The keys used in this class are aggs, count,
    /// groupby, groupbynorelation, groupbycollate, joins, joinsfull, subqueries and subqueriesfull.
    /// </summary>
    private static bool IsSupported(string feature)
    {
      bool supported = qTB.F(feature);
      return supported;
    }

    private static string[] GetSupportedOperators()
    {
      // Returns qTB.k() as is; GetSqlInfoRows checks it for null before use.
      string[] operators = qTB.k();
      return operators;
    }

    /// <summary>
    /// Finds the WHERE-clause value for a metadata column, allowing the query to refer to it by its
    /// select-list alias. The column name is tried first and the alias second, and null means no
    /// value was found.
    /// </summary>
    private string GetCriteriaValue(EvdeFen.Sql.SqlQueryStatement query, string name, ItemList<EvdeFen.Sql.QueryParameter> parameters)
    {
      string columnName = name;
      string alias = name;

      foreach (EvdeFen.Sql.SqlColumn column in query.GetColumns())
      {
        bool found;

        // The first select-list column whose alias or column name SplitHelper.D pairs with name
        // wins. With no match, columnName and alias both stay equal to name.
        if ((found = SplitHelper.D(name, column.GetAlias()) || SplitHelper.D(name, column.GetColumnName()) == true) == true)
        {
          columnName = column.GetColumnName();
          alias = column.GetAlias();
          break;
        }
      }

      string value = this.EvaluateColumnCriteria(query, columnName, parameters);
      bool useValue;
      string result;

      // The alias is tried only when the column-name lookup gave null and SplitHelper.D does not
      // pair the two names. For example, with SELECT TABLE_NAME AS tn, asking for TABLE_NAME sets
      // columnName to TABLE_NAME and alias to tn, and a null first result leads to a second lookup
      // under tn.
      if ((useValue = value != null || SplitHelper.D(columnName, alias)) == false)
      {
        result = this.EvaluateColumnCriteria(query, alias, parameters);
      }
      else
      {
        result = value;
      }

      return result;
    }

    /// <summary>
    /// The expression that TypeMapper.e returns for the WHERE clause and columnName decides the
    /// value, and a null expression gives null. An expression that CacheEligibility.s accepts is
    /// resolved by its parameter name in parameters. Anything else is evaluated directly, and its
    /// string form is returned.
    /// </summary>
    private string EvaluateColumnCriteria(EvdeFen.Sql.SqlQueryStatement query, string columnName, ItemList<EvdeFen.Sql.QueryParameter> parameters)
    {
      EvdeFen.Sql.SqlExpression expression = TypeMapper.e(query.GetCriteria(), columnName);
      bool matched;
      string result;

      if ((matched = expression == null) == true)
      {
        result = null;
      }
      else if ((matched = CacheEligibility.s(expression)) == true)
      {
        EvdeFen.Sql.QueryParameter parameter = TypeMapper.t(parameters, ((EvdeFen.Sql.SqlValueExpression)(object)expression).GetParameterName());

        // A parameter named in the query but absent from the collection throws what ErrorFactory.G
        // builds from status 400 and a message naming it.
        if ((matched = parameter == null) == true)
        {
          throw ErrorFactory.G(400, ExceptionFactory.O("Parameter {0} was not found in the parameter collection.", new object[1] { ((EvdeFen.Sql.SqlValueExpression)(object)expression).GetParameterName() }));
        }

        result = parameter.GetValueAsString();
      }
      else
      {
        EvdeFen.Sql.SqlValue value = expression.Evaluate();

        // An evaluated SQL NULL returns null, the same as having no filter, so a NULL value does
        // not narrow the read in any reader.
        if ((matched = value.GetValueType() == EvdeFen.Sql.SqlValueType.NULL) == true)
        {
          result = null;
        }
        else
        {
          result = value.GetValueAsString(null);
        }
      }

      return result;
    }
  }
}
