/*
 * Adapts the shared database provider to one data source. It reports no catalogs or schemas and
 * reads column metadata by querying a fields system table. Paging is added as OFFSET/FETCH text in
 * BuildQuery, and limit and offset are disabled in the rebuild options. Binary columns are read in
 * chunks, values pass through unconverted, and alter requests lose the type-change option.
 */
using System;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;
namespace ODataProvider {
 internal class FileMakerDataProvider : DatabaseProviderBase {
  /// <summary>
  /// Database and Server are listed as the required connection properties.
  /// </summary>
  public override SchemaDescriptor GetSchemaDescriptor() {
   schemaDescriptor=base.GetSchemaDescriptor();
   string[] properties=new string[2];
   properties[0]="Database";
   properties[1]="Server";
   schemaDescriptor.requiredProperties=properties;
   return schemaDescriptor;
  }
  public override EvdeFen.Sql.CatalogInfo[] GetCatalogs() {
   return new EvdeFen.Sql.CatalogInfo[0];
  }
  public override EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {
   return new EvdeFen.Sql.SchemaInfo[0];
  }
  public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table) {
   // Columns whose field class is Summary or Calculated are reported as read-only (1); all others
   // get 0.
   string sql="SELECT ROWID, TableName as TABLE_NAME, FieldName as COLUMN_NAME, FieldType as DATA_TYPE, CASE FieldClass WHEN 'Summary' THEN 1 WHEN 'Calculated' THEN 1 ELSE 0 END AS ISREADONLY FROM FileMaker_Fields";
   if (table!=null) {
    // Single quotes in the table name are doubled, so the name stays one string literal. A null
    // table lists the columns of every table.
    sql+=" WHERE TableName = '"+table.Replace("'","''")+"'";
   }
   QueryCursor cursor=ExecuteQuery(sql,new EvdeFen.Sql.QueryParameterCollection());
   return ReadColumns(cursor,new ValueList<string>(),catalog,schema,table);
  }
  public override string BuildQuery(EvdeFen.Sql.SqlStatement statement) {
   if (statement is EvdeFen.Sql.SqlSelectStatement) {
    EvdeFen.Sql.SqlSelectStatement select=statement as EvdeFen.Sql.SqlSelectStatement;
    EvdeFen.Sql.SqlBuilder builder=EvdeFen.Sql.SqlBuilder.CreateBuilder(settings.GetDialect());
    builder.SetBuildOptions(buildOptions);
    builder.SetStatement(select);
    string sql=builder.Build();
    // Example: offset 20 and limit 10 give "... OFFSET 20 ROWS FETCH FIRST 10 ROWS ONLY", with
    // OFFSET placed before FETCH.
    if (select.GetLimitExpr()!=null&&select.GetOffsetExpr()!=null) {
     return StringHelper.Format("{0} OFFSET {1} ROWS FETCH FIRST {2} ROWS ONLY",new string[] {sql,select.GetOffset().ToString(),select.GetLimit().ToString()});
    }
    if (select.GetLimitExpr()!=null) {
     return StringHelper.Format("{0} FETCH FIRST {1} ROWS ONLY",new string[] {sql,select.GetLimit().ToString()});
    }
    if (select.GetOffsetExpr()!=null) {
     return StringHelper.Format("{0} OFFSET {1} ROWS",new string[] {sql,select.GetOffset().ToString()});
    }
   }
   // Statements other than selects use the base builder unchanged.
   return base.BuildQuery(statement);
  }
  public override AlterResult AlterColumns(EvdeFen.Sql.IResultSet resultSet, EvdeFen.Sql.SqlTable table, ColumnFlags flags) {
   ColumnFlags options=flags.Clone();
   // -33 has every bit set except 32, so the AND clears only option 32. This happens when IsSet(1)
   // and HasOption(32) both hold, and a warning is logged.
   if (options.IsSet(1)&&options.HasOption(32)) {
    options.Value&=-33;
    Log(DatabaseProviderBase.WarningLevel,"","The column data type alteration is disabled.",null);
   }
   return base.AlterColumns(resultSet,table,options);
  }
  protected internal override ValueList<EvdeFen.Sql.MetaInfo> BuildMetadata(System.Data.IDataReader reader, EvdeFen.Sql.SqlStatement statement) {
   int count=reader.FieldCount;
   ValueList<EvdeFen.Sql.MetaInfo> result=new ValueList<EvdeFen.Sql.MetaInfo>();
   for (int n=0;n<count;n++) {
    string tableName=null,alias=null;
    // Table names are filled in only when the statement's column count matches the reader's, so
    // column n of the statement is field n of the reader.
    if (statement!=null&&statement.GetColumns()!=null&&statement.GetColumns().Size()==count) {
     EvdeFen.Sql.SqlTable source=DatabaseProviderBase.GetColumnTable(statement,n);
     if (source!=null) {
      tableName=source.GetName();
      alias=tableName;
     }
    }
    string name=reader.GetName(n);
    int dataType;
    try {
     System.Type fieldType=reader.GetFieldType(n);
     dataType=(int)ColumnProvider.GetDataType(fieldType);
    }
    catch(System.Exception) {
     // An unmappable field type falls back to code 1, the same code MapDataType returns for binary
     // and container names, which ReadValue reads as bytes.
     dataType=1;
    }
    result.Add(new EvdeFen.Sql.MetaInfo(-1,"","",tableName,alias,name,name,dataType,0,2000,0,0,false,false,false,true,true,false,false,null,null,null));
   }
   return result;
  }
  protected internal override int MapDataType(string typeName) {
   // Case-insensitive prefix match, so "VARCHAR(255)" also matches. Unknown names get the same
   // code 16.
   if (StringHelper.StartsWith(typeName,"varchar",true)) {
    return 16;
   }
   if (StringHelper.EqualsIgnoreCase("decimal",typeName)) {
    return 8;
   }
   if (StringHelper.EqualsIgnoreCase("date",typeName)) {
    return 5;
   }
   if (StringHelper.EqualsIgnoreCase("time",typeName)) {
    return 17;
   }
   if (StringHelper.EqualsIgnoreCase("timestamp",typeName)) {
    return 6;
   }
   if (StringHelper.EqualsIgnoreCase("binary",typeName)||StringHelper.EqualsIgnoreCase("container",typeName)) {
    return 1;
   }
   return 16;
  }
  protected internal override string GetProductName() {
   return "FileMaker";
  }
  protected internal override CommandBuilder CreateCommandBuilder(string catalog, string schema, StringDictionary<string,string> properties) {
   return CommandBuilder.Create(DatabaseProviderBase.DefaultBuilderKind);
  }
  protected internal override RowBuilder CreateRowBuilder() {
   return new RowBuilder(this,false,false);
  }
  protected internal override object ReadValue(System.Data.IDataReader reader, int ordinal, int dataType) {
   if (dataType==1) {
    try {
     System.IO.MemoryStream buffer=new System.IO.MemoryStream();
     byte[] chunk=new byte[4096];
     long offset=0L;
     // Read in 4096-byte chunks until GetBytes returns 0, e.g. 10000 bytes arrive as 4096, 4096
     // and 1808.
     long read=reader.GetBytes(ordinal,offset,chunk,0,4096);
     while (read>0L) {
      buffer.Write(chunk,0,(int)read);
      offset+=read;
      read=reader.GetBytes(ordinal,offset,chunk,0,4096);
     }
     return buffer.ToArray();
    }
    catch(System.Exception) {
     // A failure on a null field yields null; other failures fall through to base.ReadValue.
     if (reader.IsDBNull(ordinal)) {
      return null;
     }
    }
   }
   return base.ReadValue(reader,ordinal,dataType);
  }
  protected internal override string BuildConnectionString(StringDictionary<string,string> properties) {
   return null;
  }
  protected internal override object ConvertValue(object value, int sourceType, int targetType) {
   return value;
  }
  protected internal override EvdeFen.Sql.RebuildOptions GetRebuildOptions() {
   EvdeFen.Sql.RebuildOptions options=base.GetRebuildOptions();
   // "?" becomes the parameter name pattern.
   options.SetParaNamePattern("?");
   options.SetUseLimit(false);
   options.SetUseOffset(false);
   return options;
  }
 }
}
