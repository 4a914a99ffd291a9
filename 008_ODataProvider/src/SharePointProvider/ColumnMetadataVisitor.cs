/*
 * Attaches column metadata to every column of a parsed SQL statement by walking the query tree as
 * an ISqlQueryVisitor. Visit(SqlStatement) records the statement that later column visits read, so
 * it must come before them. Each Visit(SqlColumn) then finds the column's table, looks up its
 * ColumnFilter in a map keyed by lower-cased table name, builds a ColumnInfo through the resolver
 * that matches the column kind, and finishes in ApplyColumnMetadata, which settles the original
 * name and the formula and constant flags. Sub-query columns reuse the same visitor on the inner
 * query. Static helpers build SELECT text from a key list or a ColumnFilter.
 */
using System;

using EvdeFen.Sql;

namespace SharePointProvider {
  internal class ColumnMetadataVisitor
    : ISqlQueryVisitor {
    /// <summary>
    /// Read for the "defaultcolumnsize" property, and required to be non-null before internal
    /// column names can replace original names.
    /// </summary>
    private SharePointConnection2 connection;

    /// <summary>
    /// Supplies formulas and constant values keyed by column alias; when null, formula and constant
    /// columns get no metadata and Visit(SqlColumn) throws "Unrecognized column".
    /// </summary>
    private IFormulaResolver resolver;

    private string secondaryName;
    private String catName;
    /// <summary>
    /// Table used for unqualified columns and passed with the two names above to ColumnBuilder for
    /// generated columns.
    /// </summary>
    private String initTableName;

    /// <summary>
    /// Keys are compared after ToLower, so entries added with upper-case keys are never found.
    /// </summary>
    private TypedHashtable<String, ColumnFilter> initSchema;

    /// <summary>
    /// Statement whose columns are being visited; swapped while a sub-query is visited and restored
    /// afterward.
    /// </summary>
    private SqlStatement stmt;

    /// <summary>
    /// Maps a lower-cased alias to an original name; a hit overrides the name taken from the
    /// ColumnInfo before the internal-name check runs.
    /// </summary>
    private TypedHashtable<string,string> originalNameCache = new TypedHashtable<string, string>();

    /// <summary>
    /// Takes a ready-made table map; callers should key it by lower-cased table name to match the
    /// lookups.
    /// </summary>
    public ColumnMetadataVisitor(SharePointConnection2 conn, IFormulaResolver resolver, string schema, string cat, string initTableName, TypedHashtable<String, ColumnFilter> initSchema) {
      this.connection = conn;
      this.resolver = resolver;
      this.secondaryName = schema;
      this.catName = cat;
      this.initTableName = initTableName;
      this.initSchema = initSchema;
    }

    /// <summary>
    /// Builds a one-entry map from a single filter, taking the table name from the filter's first
    /// column and keeping "dummy" when there are no columns, the name is empty, or reading it
    /// throws ProviderException.
    /// </summary>
    public ColumnMetadataVisitor(SharePointConnection2 conn, IFormulaResolver resolver, ColumnFilter data) {
      this.connection = conn;
      this.resolver = resolver;
      this.secondaryName = null;
      this.catName = null;
      this.initTableName = "dummy";
      {
        if(data.GetColumnCount() > 0) {
          try {
            String name = data.GetTableName(0);
            if(!CamlHelpers.IsNullOrEmpty(name)) {
              this.initTableName = name;
            }
          }
          catch(ProviderException e) {
            // This is the case where the ColumnFilter does not have a proper table name.
          }
        }
      }
      this.initSchema = new TypedHashtable<String, ColumnFilter>();
      // Lower-cased so the key matches the ToLower lookups in Visit and ResolveJoinColumn.
      this.initSchema.Put(initTableName.ToLower(), data);
    }

    /// <summary>
    /// Brackets every key of the node and joins them with commas, so keys A and B with table T give
    /// "SELECT [A], [B] FROM [T]"; a null node throws.
    /// </summary>
    public static SqlParser BuildSchemaQuery(IDataNode2 data, string tableName) {
      SqlParser result;
      if(data != null) {
        SqlTextBuilder2 b = new SqlTextBuilder2();
        foreach(var name in data.ListKeys()) {
          // A separator is added only once the builder holds text, so the first column has no
          // leading comma.
          if(b.GetLength() > 0) {
            b.Append(", ");
          }
          b.Append("[").Append(name).Append("]");
        }
        result = SqlParser.Parse("SELECT " + b.ToString() + " FROM [" + tableName + "]");
      }
      else {
        throw ExceptionFactory.CreateException("MetadataSchemaMgr", "Unable to get schema.", new object[0]);
      }
      return result;
    }

    /// <summary>
    /// Builds the same SELECT with no statement, so columns are never prefixed with a table alias.
    /// </summary>
    public static SqlParser BuildSelect(ColumnFilter data, string tableName, bool aliasColumnOnly) {
      return BuildSelectWithAliases(data, tableName, aliasColumnOnly, null);
    }

    public static SqlParser BuildSelectWithAliases(ColumnFilter data, string tableName, bool aliasColumnOnly, SqlStatement stmt) {
      SqlParser result;
      if(!data.IsEmpty()) {
        SqlTextBuilder2 b = new SqlTextBuilder2();
        for(int i = 0; i < data.GetColumnCount(); i++) {
          // With aliasColumnOnly set, columns without an alias are skipped; otherwise every column
          // is emitted.
          if(!aliasColumnOnly || (aliasColumnOnly && data.HasAlias(i))) {
            if(b.GetLength() > 0) {
              b.Append(", ");
            }

            // get the column with table alias if possible
            if(stmt != null && !CamlHelpers.IsNullOrEmpty(data.GetTableName(i))) {
              SqlTable table = stmt.GetResolvedTable(data.GetTableName(i));
              if(table != null) {
                b.Append("[").Append(table.GetAlias()).Append("].");
              }
            }

            // get the column name
            string originalName = data.GetColumnName(i);
            string alias = data.GetAlias(i);
            b.Append("[").Append(originalName).Append("]");
            // The comparison is case-sensitive, so a column Title with alias title still gets " AS
            // [title]"; identical names get no AS clause.
            if(!originalName.Equals(alias)) {
              b.Append(" AS [").Append(alias).Append("]");
            }
          }
        }
        result = SqlParser.Parse("SELECT " + b.ToString() + " FROM [" + tableName + "]");
      }
      else {
        throw ExceptionFactory.CreateException("MetadataSchemaMgr", "Unable to get schema.", new object[0]);
      }
      return result;
    }

    /// <summary>
    /// Selects every column, aliases included, from a table literally named DUMMY.
    /// </summary>
    public static SqlParser BuildDummySelect(ColumnFilter data) {
      return BuildSelect(data, "DUMMY", false);
    }

    #region "ISqlQueryVisitor methods"

    /*************************************************************************
     * Methods in ISqlQueryVisitor interface
     *************************************************************************/

    public void Visit(SqlTable table) {
    }

    /// <summary>
    /// Must run before any column is visited, since Visit(SqlColumn) and the helpers dereference
    /// stmt.
    /// </summary>
    public void Visit(SqlStatement node) {
      this.stmt = node;
    }

    public void Visit(SqlColumn column) {
      //
      // determine table name for this column
      //
      string tableName = column == null ? null : column.GetTableName();
      if(CamlHelpers.IsNullOrEmpty(tableName)) {
        tableName = this.initTableName;
      }

      // The column's position in the statement becomes the ordinal passed to the resolvers.
      int index = this.stmt.GetColumns().IndexOf(column);
      ColumnFilter schemaData = null;
      if(!CamlHelpers.IsNullOrEmpty(tableName)) {
        // When the name resolves to a table in the statement, that table's valid name replaces it
        // before the lower-cased map lookup.
        SqlTable table = this.stmt.GetResolvedTable(tableName);
        if(table != null) {
          tableName = table.GetValidName();
        }
        string tName = tableName.ToLower();
        if(initSchema != null && initSchema.ContainsKey(tName)) {
          schemaData = initSchema.Get(tName);
        }
      }

      // General columns need schema data for their table; without it the visit fails with "Unable
      // to retrieve columns".
      if(column is SqlGeneralColumn) {
        if(schemaData != null) {
          // Statements that are not selects, and selects with at least one join, resolve through
          // the whole table map because the column may belong to a table other than the first;
          // plain selects use the single filter found above.
          if(!(this.stmt is SqlSelectStatement) || (((SqlSelectStatement)this.stmt).GetJoins() != null
            && ((SqlSelectStatement)this.stmt).GetJoins().Size() > 0)) {
            this.ResolveJoinColumn(index, column, this.initSchema);
          }
          else {
            ResolveGeneralColumn(index, column, schemaData);
          }
        }
        else {
          throw ExceptionFactory.CreateException("MetadataSchemaMgr", "Unable to retrieve columns for table [{0}].", tableName);
        }
      }
      else if(column is SqlFormulaColumn) {
        this.ResolveFormulaColumn(index, column, schemaData);
      }
      else if(column is SqlConstantColumn) {
        this.ResolveConstantColumn(index, column);
      }
      else if(column is SqlOperationColumn) {
        this.ResolveOperationColumn(index, column);
      }
      else if(column is SqlSubQueryColumn) {
        // The inner query's own Visit(SqlStatement) overwrites stmt, so the outer statement is
        // saved and restored in finally; any failure inside is rewrapped as ProviderException.
        SqlSubQueryExpression subQuery = (SqlSubQueryExpression)((SqlSubQueryColumn)column).GetExpr();
        if(subQuery != null) {
          // recursive call to resolve queries inside this one
          SqlStatement outerStmt = this.stmt;
          try {
            subQuery.GetQuery().Accept(this);
          }
          catch(Exception e) {
            throw new ProviderException("", ExceptionDescriber.Describe(e));
          }
          finally {
            this.stmt = outerStmt;
          }
        }
        // always make the max column size big so we can not fail
        column.SetMetadata(new SqlColumnMeta(new ColumnInfo(column.GetColumnName(), column.GetAlias(), -1, 2000)));
      }

      // Reached with no metadata when the resolver knows no formula or constant for the alias,
      // when ResolveJoinColumn finds no map entry, or for a column kind not handled above.
      if(column.GetMetadata() == null) {
        throw ExceptionFactory.CreateException("MetadataSchemaMgr", "Unrecognized column [{0}] in query for table [{1}].",
                                        column.GetColumnName(), tableName);
      }

      this.ApplyColumnMetadata(column, schemaData);
    }

    public void Visit(SqlConditionNode node) {
    }

    #endregion

    #region "Helper Methods"

    /*************************************************************************
     * Helper methods
     *************************************************************************/
    private void ApplyColumnMetadata(SqlColumn column, ColumnFilter nativeTableMetaData) {
      // Later steps override earlier ones: name from the ColumnInfo, then the alias cache, then
      // the native internal name, then the alias for formulas, then the alias when the source
      // resolves aliases.
      SqlColumnMeta meta = column.GetMetadata();
      meta.OriginalName = meta.GetInfo().GetColumnName();
      string columnAlias = column.GetAlias();
      if(CamlHelpers.IsNullOrEmpty(meta.OriginalName)) {
        meta.OriginalName = "";
      }
      if(CamlHelpers.IsNullOrEmpty(columnAlias)) {
        columnAlias = "";
      }
      // The lower-cased alias is the key for both the cache and the resolver lookups below.
      columnAlias = columnAlias.ToLower();
      if(originalNameCache.GetCount() > 0 && originalNameCache.ContainsKey(columnAlias)) {
        meta.OriginalName = originalNameCache.Get(columnAlias);
      }

      // If there is identical aliased column in native table, use the internal
      // name to query the native table directly. This is to deal with the special
      // case where you need to fetch information from the native table for those columns whose
      // aliases have been replaced with internal names.

      string nativeTableName = meta.GetInfo().GetTableName();
      // Columns whose info carries no table name fall back to the statement's table.
      if(CamlHelpers.IsNullOrEmpty(nativeTableName)) {
        nativeTableName = this.stmt.GetTableName();
      }
      // Internal-name replacement needs a connection, a table name and the UseInternalName option,
      // and is skipped for tables whose names start with "sys_" in any case.
      if(this.connection != null && !CamlHelpers.IsNullOrEmpty(nativeTableName)
          && AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.UseInternalName)) {
        if(!nativeTableName.ToLower().StartsWith("sys_")) {
          // only tables that do not start with 'SYS_' can use the "internalcolumnname" replacement.
          if(nativeTableMetaData != null && nativeTableMetaData.ContainsColumn(meta.OriginalName)) {
            string internalName = nativeTableMetaData.GetColumnExtraInfo(meta.OriginalName, "internalcolumnname");
            if(!CamlHelpers.IsNullOrEmpty(internalName)) {
              meta.OriginalName = internalName;
            }
          }
        }
      }

      // associate meta with authored columns, constants and formulas
      if(this.resolver != null) {
        // A found formula is marked for evaluation unless its function runs on the server, which
        // would evaluate it twice.
        meta.Formula = resolver.GetFormula(columnAlias);
        if(meta.Formula != null) {
          meta.EvaluateFormula = true;
          IFunction func = meta.Formula.GetFunction();
          if(func != null) {
            if(func.IsEvaluatedOnServer()) {
              // if the function can be evaluated, no need to for the formula interceptor to evaluate it
              // or else, we'd be evaluating the same formula twice
              meta.EvaluateFormula = false;
            }
          }
        }
        else {
          meta.EvaluateFormula = false;
        }

        // A constant parsed from the alias is attached and flagged for evaluation; with no
        // constant the flag is cleared.
        meta.SqlConstant = this.resolver.ParseValue(columnAlias);
        if(meta.SqlConstant != null) {
          meta.EvaluateConstant = true;
        }
        else {
          meta.EvaluateConstant = false;
        }
        if(meta.Formula != null) {
          // Formula columns keep their lower-cased alias as the name, overriding any internal name
          // set above.
          meta.OriginalName = columnAlias; // save original alias as ColumnName
        }
      }

      // if the source resolves the alias and the table is a multi-row table - then the meta data has 
      // to have the columns alias as the column name
      if(AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.SourceResolvesAliases, false)
           && this.stmt != null && !ColumnBuilder.IsSingleRowTable(this.stmt.GetTableName())) {
        // Only columns with an alias are renamed here, and only when SourceResolvesAliases is on
        // (default off) and the statement's table is not a single-row table.
        if(column.HasAlias()) {
          meta.OriginalName = columnAlias;
        }
      }
    }

    /// <summary>
    /// A column found in the native filter gets full info with the statement ordinal, native table
    /// name, table alias and native column name; otherwise only its name and alias are recorded.
    /// </summary>
    private void ResolveGeneralColumn(int ordinal, SqlColumn column, ColumnFilter nativeTableMetaData) {
      String columnName = column.GetColumnName();
      String tableAlias = null;
      SqlTable table = column.GetTable();
      if(table != null) {
        tableAlias = table.GetAlias();
      }
      if(nativeTableMetaData != null && nativeTableMetaData.ContainsColumn(columnName)) {
        var columninfo = nativeTableMetaData.GetColumn(columnName);
        // native source
        column.SetMetadata(new SqlColumnMeta(new ColumnInfo(ordinal, columninfo.GetTableName(),
                                          tableAlias, columninfo.GetColumnName(), column.GetAlias(), columninfo)));
      }
      else {
        column.SetMetadata(new SqlColumnMeta(new ColumnInfo(columnName, column.GetAlias())));
      }
    }

    /// <summary>
    /// Repeats the table resolution from Visit per column; if the table is not in the map, no
    /// metadata is set and Visit then throws "Unrecognized column".
    /// </summary>
    private void ResolveJoinColumn(int ordinal, SqlColumn column, TypedHashtable<string, ColumnFilter> schemaData) {
      string tableName = column.GetTableName();
      if(CamlHelpers.IsNullOrEmpty(tableName)) {
        tableName = this.initTableName;
      }
      SqlTable table = this.stmt.GetResolvedTable(tableName);
      if(table != null) {
        tableName = table.GetValidName();
      }
      string tName = tableName.ToLower();
      String tableAlias = null;
      SqlTable sqlTable = column.GetTable();
      if(sqlTable != null) {
        tableAlias = sqlTable.GetAlias();
      }
      ColumnFilter nativeTableMetaData;
      if(schemaData != null && schemaData.ContainsKey(tName)) {
        nativeTableMetaData = schemaData.Get(tName);
        String columnName = column.GetColumnName();
        if(nativeTableMetaData != null && nativeTableMetaData.ContainsColumn(columnName)) {
          var columninfo = nativeTableMetaData.GetColumn(columnName);
          // Join queries copy every native field, keeping the native ordinal rather than the
          // statement position, and pass true in place of one copied flag.
          if(this.stmt != null && this.stmt.IsJoinQuery()) {
            ColumnInfo i = new ColumnInfo(columninfo.GetOrdinal(), columninfo.GetId(),
                columninfo.GetCatalogName(), columninfo.GetSchemaName(),
                columninfo.GetTableName(), tableAlias,
                columninfo.GetColumnName(), column.GetAlias(),
                columninfo.GetDataType(), columninfo.GetColumnSize(), columninfo.GetPrecision(),
                columninfo.GetScale(), columninfo.GetDataTypeName(),
                columninfo.GetIsDbGenerated(), columninfo.GetIsOwnedByDB(),
                columninfo.GetIsHidden(), true, columninfo.GetIsReadonly(),
                columninfo.GetIsKey(), columninfo.GetIsAutoIncrement(),
                columninfo.GetDescription(), columninfo.GetReference(),
                columninfo.GetExtraInfo());
            // native source
            column.SetMetadata(new SqlColumnMeta(i));
          }
          else {
            // native source
            column.SetMetadata(new SqlColumnMeta(new ColumnInfo(ordinal, columninfo.GetTableName(),
                                              tableAlias, columninfo.GetColumnName(), column.GetAlias(), columninfo)));
          }
        }
        else {
          // A column missing from its table still gets bare name and alias info, so the visit does
          // not fail.
          column.SetMetadata(new SqlColumnMeta(new ColumnInfo(columnName, column.GetAlias())));
        }
      }
    }

    private void ResolveFormulaColumn(int ordinal, SqlColumn column, ColumnFilter nativeTableMetaData) {
      // Unlike ApplyColumnMetadata, the alias is passed as written, not lower-cased.
      IFormula formula = this.resolver == null ? null : this.resolver.GetFormula(column.GetAlias());
      if(formula != null) {
        IFunction theFunction = formula.GetFunction();
        // Size starts from the connection default and scale from "6"; native info or CAST
        // arguments may replace either.
        string columnSize = "" + GetDefaultColumnSize();
        ColumnInfo columninfo = null;
        RequestParameters customInfo = new RequestParameters();
        // The lookup uses the alias with no table name; a match supplies the size and any
        // InternalTableName extra info.
        if(nativeTableMetaData != null && nativeTableMetaData.ContainsColumn(null, column.GetAlias())) {
          // Table name defaults to null here to force using the alias to look
          // up the column. This is because we've aliased the original columns
          columninfo = nativeTableMetaData.GetColumn(null, column.GetAlias());
          columnSize = "" + columninfo.GetColumnSize();
          string internalTableName = columninfo.GetExtraInfo("InternalTableName");
          if(!CamlHelpers.IsNullOrEmpty(internalTableName)) {
            customInfo.Set("InternalTableName", internalTableName);
          }
        }
        string defaultColumnSize = "6";
        bool isKey = false;
        int dataType = theFunction.GetReturnDataType(); // * wrong if the function can operate on more than 1 data type (DateAdd)
        // Operands are filled by position, index 1 as a string and indexes 2 and 3 as ints with -1
        // when absent, so four parameters whose third and fourth evaluate to 10 and 2 give size
        // "10" and scale "2".
        if(theFunction is CastFunction) {
          SqlFormulaColumn fc = (SqlFormulaColumn)column;
          SqlCollection<SqlExpression> parameters = fc.GetParameters();
          object[] operands = new object[parameters.Size()];
          try {
            if(parameters.Size() >= 2) {
              operands[1] = parameters.Get(1).Evaluate().GetValueAsString(null);
            }
            if(parameters.Size() >= 3) {
              operands[2] = parameters.Get(2).Evaluate().GetValueAsInt(-1);
            }
            if(parameters.Size() >= 4) {
              operands[3] = parameters.Get(3).Evaluate().GetValueAsInt(-1);
            }
            dataType = CastFunction.GetTargetDataType(operands);
            int precision = CastFunction.GetPrecision(operands);
            if(precision > -1) {
              columnSize = "" + precision;
            }
            int scale = CastFunction.GetScale(operands);
            if(scale > -1) {
              defaultColumnSize = "" + scale;
            }
          }
          catch(Exception e) {
            throw new ProviderException("", ExceptionDescriber.Describe(e));
          }

          // The key flag comes from the native column named by the formula column's first
          // parameter.
          SqlColumn c = (SqlColumn)(formula.GetColumn().GetParameters().Get(0));
          if(nativeTableMetaData != null && nativeTableMetaData.ContainsColumn(c.GetColumnName())) {
            isKey = nativeTableMetaData.IsKeyColumn(c.GetColumnName());
          }
        }
        else if(theFunction is ConcatFunction) {
          // Concat on string or concat on double?
          SqlCollection<SqlExpression> parameters = ((SqlFormulaColumn)column).GetParameters();
          // The operator of the first parameter picks between two data type codes: CONCAT gives
          // 16, any other operator gives 8.
          if(parameters != null && parameters.Size() > 0 && parameters.Get(0) is SqlOperationExpression) {
            SqlOperationExpression op = ((SqlOperationExpression)parameters.Get(0));
            if(op.GetOperator() == SqlOperationType.CONCAT) {
              dataType = 16;
            }
            else {
              dataType = 8;
            }
          }
        }
        else if(theFunction is CaseFunction) {
          // If the result type cannot be worked out, the fixed code 16 is used instead of failing
          // the visit.
          try {
            dataType = CaseFunction.GetResultDataType((SqlFormulaColumn)column, this.initSchema, nativeTableMetaData);
          }
          catch(Exception e) {
            dataType = 16;
          }
        }
        else if(dataType == -1
              && (theFunction is global::AggregateFunction || theFunction is AggregateFunction)) {
          /** The objective of this else-if block is to map the function output type
           * to the relevant table column metadata (otherwise all these columns show
           * as strings).
          **/
          SqlFormulaColumn fc = (SqlFormulaColumn)column;
          // Aggregates with no fixed return type take the type of a constant argument or of the
          // native column they wrap; otherwise the type stays -1.
          SqlCollection<SqlExpression> parameters = fc.GetParameters();
          if(parameters.Size() > 0) {
            SqlExpression expr = parameters.Get(0);
            if(expr is SqlValueExpression) {
              SqlValue constant = ((SqlValueExpression)expr).Evaluate();
              dataType = constant.GetDataType();
            }
            else if(expr is SqlGeneralColumn) {
              SqlGeneralColumn gColumn = (SqlGeneralColumn)expr;
              if(nativeTableMetaData != null && nativeTableMetaData.ContainsColumn(gColumn.GetColumnName())) {
                dataType = nativeTableMetaData.GetColumnDataType(gColumn.GetColumnName());
              }
            }
          }
        }

        String dataTypeName;
        // A type still at -1 falls back to the native column's type, else to the
        // "DATA_TYPE_NOT_SPECIFIED" name.
        if(dataType == -1) {
          // this can only happen when function has multiple return types
          if(columninfo != null && columninfo.GetDataType() != -1) {
            dataTypeName = ColumnBuilder.GetDataTypeName(columninfo.GetDataType());
          }
          else {
            dataTypeName = "DATA_TYPE_NOT_SPECIFIED";
          }
        }
        else {
          dataTypeName = ColumnBuilder.GetDataTypeName(dataType);
        }
        ColumnInfo info = ColumnBuilder.CreateColumnInfo(secondaryName, catName, initTableName, column.GetColumnName(), columnSize, -1, dataTypeName,
                      isKey, true, null, "This column is automatically generated and maps to the formula "
                      + theFunction.GetName(), null, defaultColumnSize, false, null, false);
        String alias = column.GetAlias();
        // The generated info is rewrapped to carry the statement ordinal and the query alias, then
        // again to attach the custom extra info.
        info = new ColumnInfo(ordinal, null, null, info.GetColumnName(), alias, info);
        info = new ColumnInfo(info, customInfo);

        column.SetMetadata(new SqlColumnMeta(info));
      }
    }

    private void ResolveConstantColumn(int ordinal, SqlColumn column) {
      // A number that TypeMapper.ParseInt accepts is typed "int", one that makes it throw is typed
      // "double", booleans are "bool", and anything else is "string".
      SqlValue constant = this.resolver == null ? null : this.resolver.ParseValue(column.GetAlias());
      if(constant != null) {
        String dataTypeName = "string";
        if(constant.GetValueType() == SqlValueType.NUMBER) {
          try {
            TypeMapper.ParseInt(constant.GetValueAsString(null));
            dataTypeName = "int";
          }
          catch(Exception e) {
            dataTypeName = "double";
          }
        }
        else if(constant.GetValueType() == SqlValueType.BOOLEAN) {
          dataTypeName = "bool";
        }

        ColumnInfo info = ColumnBuilder.CreateGeneratedColumnInfo(secondaryName, catName, initTableName, column.GetAlias(), -1, dataTypeName,
          false, true, "This column ia automatically generated and maps to a constant.");
        column.SetMetadata(new SqlColumnMeta(info));
      }
    }

    private void ResolveOperationColumn(int ordinal, SqlColumn column) {
      // The expression is cast straight to an operation; CONCAT gives code 16 and every other
      // operator gives 8, as in the concat case of formula columns.
      SqlOperationExpression op = ((SqlOperationExpression)((SqlOperationColumn)column).GetExpr());
      int dataType;
      if(op.GetOperator() == SqlOperationType.CONCAT) {
        dataType = 16;
      }
      else {
        dataType = 8;
      }
      string dataTypeName = ColumnBuilder.GetDataTypeName(dataType);
      ColumnInfo info = ColumnBuilder.CreateGeneratedColumnInfo(secondaryName, catName, initTableName, column.GetAlias(), -1, dataTypeName,
          false, false, "This column ia automatically generated and maps to a operation column.");
      column.SetMetadata(new SqlColumnMeta(info));
    }

    private int GetDefaultColumnSize() {
      // An absent or empty property gives 2000; the connection must be non-null when a formula
      // column reaches this call.
      string theConnectionPropValue = this.connection.GetConnectionProperty("defaultcolumnsize");
      if(theConnectionPropValue == null || theConnectionPropValue.Length == 0) {
        theConnectionPropValue = "2000";
      }
      return TypeMapper.ParseInt(theConnectionPropValue);
    }

    #endregion
  }
}
