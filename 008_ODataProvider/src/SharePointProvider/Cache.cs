/*
 * Reads a table's column layout from the database and binds row values to it, and keeps a
 * per-table sync status record in a database table. TableSchemaReader builds its column list in
 * its constructor by trying three sources in turn: a catalog query, ADO.NET GetSchema for
 * SqlServerDialect connections, and finally the result set's own metadata. ReadRecords then
 * matches result fields to those columns by name and turns each value into a typed QueryArgument.
 * SyncStatusCache opens its own connection and creates the EVDEFEN_SYNC_STATUS table if it is
 * missing. It then reads, inserts, updates and deletes one row per table name through positional
 * p1..pn parameters.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;

using EvdeFen.Sql;


#pragma warning disable 1591

namespace SharePointProvider {

  /// <summary>
  /// Holds the schema columns of one table, each carrying the value of the current record, plus the
  /// typed arguments built from the last record read.
  /// </summary>
  internal class TableSchemaReader {
    private ItemList<SchemaColumn> columns; 
    private CacheManager cache;
    private bool truncateValues;
    /// <summary>
    /// Chains to the full constructor with no reader and no connection, so the schema comes from
    /// the catalog query or from the result set metadata.
    /// </summary>
    public TableSchemaReader(IResultSet resultSet, CacheManager cache, string tableName): this((IDataReader) null, resultSet, cache, (DbConnection) null, tableName) {}
    /// <summary>
    /// Set by any schema source that yields at least one row; while it stays false, ReadSchema
    /// falls back to the result set metadata.
    /// </summary>
    private bool found = false;
    /// <summary>
    /// Remembers which columns already logged a truncation warning, so the warning appears once per
    /// column name when truncation is on.
    /// </summary>
    private TypedHashtable<string,int> truncatedColumns = null;
    public TableSchemaReader(IDataReader reader, IResultSet resultSet, CacheManager cache, DbConnection connection, string tableName) {
      bool noCache = cache == null;
      if(!noCache){
        // Truncation stays off when there is no cache, so over-long text is then passed through
        // unchanged.
        truncateValues = cache.GetOptions().I();
      }
      this.cache = cache;
      this.resultSet = resultSet;
      this.reader = reader;
      this.tableName = tableName;
      truncatedColumns = new TypedHashtable<string,int>();
      this.connection = connection;
      // Must run last, because ReadSchema reads the cache, reader, result set, connection and
      // table name assigned above.
      ReadSchema();
    }
    private ItemList<QueryArgument> parameters;
    private string tableName;
    private IDataReader reader;
    /// <summary>
    /// Maps each result field index to a schema column position; it is built on the first
    /// ReadRecords call and reused for later records.
    /// </summary>
    private int[] columnOrder;
    private DbConnection connection;
    /// <summary>
    /// Fills the columns from the first source that yields rows. Failures are stored in error
    /// instead of being thrown at once, so the later sources still run. Any stored error is thrown
    /// at the end, even if a later source filled the columns.
    /// </summary>
    private void ReadSchema() {
      this.columns = new ItemList<SchemaColumn>();
      string columnName = null;
      Exception error = null;
      this.parameters = new ItemList<QueryArgument>();
      // A missing table name is replaced by the cache's change set name before any query is built.
      if (this.tableName == null) {
        this.tableName = cache.GetChangeSetName();
      }
      // The catalog query runs only with a cache and a table name, and only when the connection's
      // kA() result is not a SqlServerDialect; that dialect is handled through GetSchema below.
      bool readInformationSchema = (cache != null && this.tableName != null && !(cache.GetConnection().kA() is SqlServerDialect));
      if(readInformationSchema) {
        StringBuilder query = new StringBuilder();
        string schemaTable = "INFORMATION_SCHEMA.COLUMNS";
        string columnNameColumn = "COLUMN_NAME";
        string maxSizeColumn = "CHARACTER_MAXIMUM_LENGTH";
        string dataTypeColumn = "DATA_TYPE";
        string tableNameColumn = "TABLE_NAME";
        // Oracle keeps its catalog in USER_TAB_COLS, where names are stored in upper case and the
        // length column is DATA_LENGTH.
        if (cache.GetConnection().kA() is OracleProvider) {
          this.tableName = this.tableName.ToUpper();
          schemaTable = "USER_TAB_COLS";
          maxSizeColumn = "DATA_LENGTH";
        }else if (cache.GetConnection().kA() is MySqlProvider) {
          schemaTable = cache.GetConnection().C(schemaTable.ToLower());
          tableNameColumn = tableNameColumn.ToLower();
      } else {
          schemaTable = cache.GetConnection().C(schemaTable);
        }
        // Doubling single quotes keeps the name inside the SQL literal; for example O'Brien
        // becomes O''Brien.
        string escapedTableName = this.tableName.Replace("'", "''");
        if(cache.GetConnection().kA() is global::SqlServerDialect) {
          query.Append("PRAGMA table_info('").Append(escapedTableName).Append("')");
          columnNameColumn = "NAME"; dataTypeColumn = "TYPE";
        } else {
          // Gives, for example, SELECT * FROM <catalog table> WHERE <table name column> =
          // 'Orders'.
          query.Append("SELECT * FROM ").Append(schemaTable).Append(" WHERE ").Append(cache.GetConnection().C(tableNameColumn)).Append(" = '").Append(escapedTableName).Append("'");
        }
        bool opened = false;
        IDataReader schemaReader = null;
        try
        {
          // The connection is closed in the finally block only if it was opened here.
          if(cache.GetConnection().M()) { cache.OpenConnection(); opened = true; }
          schemaReader = cache.ExecuteReader(query.ToString(), CommandBehavior.SingleResult, new ItemList<QueryParameter>());
          while(schemaReader.Read()) {
            found = true;
            string name = (string) schemaReader[columnNameColumn];
            columnName = name;
            // Null, DBNull, or a long that is at most zero or above int.MaxValue means unbounded
            // (int.MaxValue). Other values go through their text: a decimal 4000 becomes 4000, and
            // text that does not parse becomes -1, which the next lines turn into int.MaxValue.
            int maxSize = (cache.GetConnection().kA() is global::SqlServerDialect || schemaReader[maxSizeColumn] == DBNull.Value || schemaReader[maxSizeColumn] == null || (schemaReader[maxSizeColumn] is long && (((long) schemaReader[maxSizeColumn]) > int.MaxValue || ((long) schemaReader[maxSizeColumn]) <= 0))) ? int.MaxValue : (int.TryParse(schemaReader[maxSizeColumn].ToString(), out int parsed) ? parsed : ((int) -1));
            if(maxSize == -1) {
              maxSize = int.MaxValue;
            }
            // MySQL rows that belong to information_schema still set found, but they are not added
            // as columns.
            bool include = !(cache.GetConnection().kA() is MySqlProvider) || !schemaReader["table_schema"].ToString().ToLower().Equals("information_schema");
            string typeName = (string) schemaReader[dataTypeColumn];
            // The column's type code is stored as the integer value of the DbType taken from the
            // catalog type name.
            DbType dbType = MapSqlType(cache, typeName);
            SchemaColumn column = new SchemaColumn(name, (int) dbType, maxSize, (object) null);
            column.SetDbType(dbType);
            if(include) {
              this.columns.Add(column);
            }
          }
        }catch (Exception ex) {
          error = ex;
        }finally
        {
          // Cleanup errors are swallowed so they cannot replace an error already stored from the
          // query.
          try {
            if(schemaReader != null) {
              schemaReader.Close();
            }
            if(opened) {
              cache.CloseConnection();
            }          }catch (Exception) {}
        }
      }
      // Taken before a connection is created, so only a connection created here is closed
      // afterwards. A caller's connection that is opened here is left open.
      bool ownsConnection = connection == null;
      if(cache != null && cache.GetConnection().kA() is SqlServerDialect) {
        if(connection == null) {
          // The connection is built from the connection's P() text with a space appended, using
          // the provider named by k().
          connection = DatabaseProvider.FromName(cache.GetConnection().k())
            .CreateConnection2(cache.GetConnection().P() + " ");
        }
        if(connection.State == System.Data.ConnectionState.Closed) {
          connection.Open();
        }
        try {
          // The restriction array follows the ADO.NET order catalog, schema, table, column, so
          // only the table name is filtered.
          DataTable schema = connection.GetSchema("Columns", new string[] { null, null, this.tableName, null });
          // ToTable on the sorted view gives rows in column ordinal order, so the columns are
          // added in table order.
          schema.DefaultView.Sort = "ORDINAL_POSITION ASC";
          schema = schema.DefaultView.ToTable();
          foreach (DataRow row in schema.Rows) {
            found = true;
            string name = row["COLUMN_NAME"].ToString();
            columnName = name;
            object size = row["CHARACTER_MAXIMUM_LENGTH"];
            // A missing size, zero or a negative size, or one above int.MaxValue is treated as
            // unbounded, as in the catalog branch.
            if(size == DBNull.Value || size == null || (long) size <= 0 || (long) size > int.MaxValue) {
              size = int.MaxValue;
            }
            size = Convert.ToInt32(size);
            SchemaColumn column = new SchemaColumn(name, GetDbTypeCode(int.Parse(row["DATA_TYPE"].ToString())), (int) size, null);
            // DATA_TYPE is an integer code here, mapped through the ad* constants; codes that are
            // not listed map to String.
            column.SetDbType(MapProviderType(int.Parse(row["DATA_TYPE"].ToString())));
            this.columns.Add(column);
          }
        } catch (Exception ex) {
          error = ex;
        }finally
        {
          // Only a connection created in this method is closed.
          if(ownsConnection && connection != null)
          {
            connection.Close();
          }
        }
      }
      // The result set metadata is used only when neither database source produced a row.
      if(!found && resultSet != null) {
        try {
          ReadColumnMetadata();
        } catch (Exception ex) {
          error = ex;
        }
      }
      // The source column is named only when at least one column row was reached before the
      // failure.
      if(error != null) {
        if(columnName != null && !columnName.Equals("")) {
          throw new ProviderException("500", $"Failed to read schema for table: [{this.tableName}]. Source column: [{columnName}]. Details: {StringUtil.GetExceptionMessage(error)}");
        } else {
          throw new ProviderException("500", $"Failed to read schema for table: [{this.tableName}]. Details: {StringUtil.GetExceptionMessage(error)}");
        }
      }
    }
    /// <summary>
    /// Returns the arguments of the most recent ReadRecords call; the same list object is cleared
    /// and refilled on each call.
    /// </summary>
    public ItemList<QueryArgument> GetRows() {
      return this.parameters;
    }
    public void ReadResultSet(IResultSet results) {
      ReadRecords(results, (IDataReader) null);
    }
    /// <summary>
    /// Copies one record into the schema columns, in schema order through columnOrder, and rebuilds
    /// parameters with one typed argument per matched field. Values come from results when it is
    /// given, and otherwise from dataReader.
    /// </summary>
    public void ReadRecords(IResultSet results, IDataReader dataReader) {
      // With neither source available, parameters keeps the previous record's arguments.
      if(results == null && (dataReader == null || dataReader.IsClosed)){
        return;
      }
      parameters.Clear();
      int fieldCount = results == null ? GetFieldCount(dataReader) : IdentifierQuoter.k(results);
      DbType dbType = DbType.String;
      // Example: columns [Id, Name, Title] and fields [Title, Id] give columnOrder [2, 0], because
      // Id (position 0) matches field 1 and Title (position 2) matches field 0. Names are compared
      // case-insensitively, and the first matching field wins.
      if(this.columnOrder == null) {
        this.columnOrder = new int[fieldCount];
        int position = 0;
        ItemEnumerator<SchemaColumn> enumerator = this.columns.a();
        try {
          while (enumerator.MoveNext()) {
            SchemaColumn column = enumerator.Current;
            for(int index=0;index < fieldCount; index++) {
              // GetColumnName2 and GetRecordValue take 1-based indexes and subtract one, which is
              // why index+1 is passed.
              string alias = results == null ? GetColumnName2(dataReader, index+1) : results.GetMetadata()[index].GetColumnAlias(); 
              if(column.GetName().ToLower().Equals(alias.ToLower())) {
                this.columnOrder[index] = position;
                break;
              }
            }
            position++;
          }
        } finally {
          if(enumerator != null) {
            ((IDisposable) enumerator).Dispose();
          }
        }
      }
      // Walks the result fields, not the schema, so schema columns that match no field get no
      // argument.
      for (int index = 0; index < this.columnOrder.Length; index++) {
        SchemaColumn column = this.columns.cf(this.columnOrder[index]);
        dbType = column.GetDbType();
        // Guards against a columnOrder built from an earlier, wider record when the current record
        // has fewer fields.
        if(index >=fieldCount) {
          break;
        }
        object value = "";
        if(results != null) {
          try {
            value = results.GetValue(index);
            if(value is DateTimeParser) {
              value = ((DateTimeParser)value).md();
            }
          }catch(Exception) {
            value = IdentifierQuoter.F(results, index);
            dbType = IdentifierQuoter.M(results, index);
          }
        }
        // Without results the value is read from dataReader, and the results branch above is
        // skipped.
        object fieldValue = (results == null) ? GetRecordValue(dataReader, index+1) : value;

        // DateTime values go through the dialect's ConvertParameterValue only when
        // cache.GetOptions().qv() is true.
        if(cache != null && cache.GetOptions().qv() && fieldValue != null && fieldValue is DateTime) {
          fieldValue = cache.GetConnection().kA().ConvertParameterValue(fieldValue, dbType);
        }
        column.SetValue(fieldValue);

        // Applies only when IsTextType accepts the column's type code and the value's text is
        // longer than the column's maximum length. With truncation on, the value is cut to the
        // maximum length and a warning is logged once per column. With truncation off, a warning
        // is logged for every record.
        if (IsTextType(column.GetProviderType()) && column.GetValue() != null && column.GetValue().ToString().Length > column.GetMaxLength()) {
          if(truncateValues) {
            column.SetValue(column.GetValue().ToString().Substring(0, column.GetMaxLength()));
            if(!truncatedColumns.ContainsKey(column.GetName())) {
              cache.LogMessage($"Warning: The size of data for the column '{column.GetName()}' with size '{column.GetValue().ToString().Length}' is too large for this column and will be truncated.'", 3);
              truncatedColumns.Put(column.GetName(), column.GetValue().ToString().Length);
            }
          } else {
            cache.LogMessage($"Warning: The size of data for the column '{column.GetName()}' with size '{column.GetValue().ToString().Length}' is too large for this column and may be truncated.'", 3);
          }
        }
        // The argument carries the column's stored DbType; the local dbType only feeds the date
        // conversion above.
        this.parameters.Add(new QueryArgument(column.GetDbType(), column.GetValue()));
      }
    }
    /// <summary>
    /// Tests the stored type code against a fixed set of six codes; a column that fails this test
    /// is never truncated.
    /// </summary>
    private bool IsTextType(int type) { 
      return type == 12 || type == 16
          || type == -9 || type == -16
          || type == -1 || type == -15;
    }

    /// <summary>
    /// Builds columns from the result set metadata. A size of zero or less becomes int.MaxValue,
    /// and no DbType is set on these columns.
    /// </summary>
    private void ReadColumnMetadata() {
      ColumnInfo[] metadata = resultSet.GetMetadata();
      found = metadata.Length > 0;
      if(found) {
        for(int index=0;index<metadata.Length;index++){
          int size = metadata[index].GetColumnSize();
          if(size <= 0) {
            size = int.MaxValue;
          }
          SchemaColumn column = new SchemaColumn(metadata[index].GetColumnName(), metadata[index].GetDataType(), size, null);
          this.columns.Add(column);
        }
      } else {
        // ReadSchema catches this and rethrows it inside its own "Failed to read schema" message.
        throw new ProviderException("500", "Unable to find table: [" + this.tableName+ "].");
      }
    }
    private IResultSet resultSet;
    /// <summary>
    /// The caller owns the returned reader and must close it; SyncStatusCache.GetStatus does this
    /// in its finally block.
    /// </summary>
    public static DbDataReader ExecuteQuery(DbConnection connection, string query) {
      DbCommand command = connection.CreateCommand(); command.CommandText = query;
      return command.ExecuteReader();
    }
    public object[] GetAllValues() {
      return GetValues(-1);
    }
    /// <summary>
    /// Returns the current column values. An amount of -1 means all values, and a larger amount
    /// leaves trailing nulls. Once columnOrder exists, values follow field order: with columnOrder
    /// [2, 0] and amount 1, only the Title value is returned.
    /// </summary>
    public object[] GetValues(int amount) {
      if(this.columns == null) {
        return null;
      }
      object[] values=new object[amount==-1 ? this.columns.e() : amount];
      int count = 0;
      if(this.columnOrder != null) {
        // Once a record has been read, the array is re-sized to the field count instead of the
        // schema column count.
        values=new object[amount==-1 ? this.columnOrder.Length : amount];
        foreach (int position in this.columnOrder) {
          if(amount != -1 && count >= amount) {
            break;
          }
          values[count++] = this.columns.cf(position).GetValue();
        }
      } else {
        ItemEnumerator<SchemaColumn> enumerator = this.columns.a();
        try {
          while (enumerator.MoveNext()) {
            SchemaColumn column = enumerator.Current;
            values[count++] = column.GetValue();
            if(amount != -1 && count >= amount) {
              break;
            }
          }
        } finally {
          if(enumerator != null) {
            ((IDisposable) enumerator).Dispose();
          }
        }
      }
      return values;
    }
    /// <summary>
    /// Returns the integer value of the DbType that MapProviderType picks, so it depends on DbType
    /// enum numbering.
    /// </summary>
    public int GetDbTypeCode(int colType) {
      int type = (int) MapProviderType(colType);
      return type;
    }
    private const int adSmallInt = 2;
    private const int adInteger = 3;
    private const int adSingle = 4;
    private const int adDouble = 5;
    private const int adCurrency = 6;
    private const int adDate = 7;
    private const int adBoolean = 11;
    private const int adDecimal = 14;
    private const int adUnsignedTinyInt = 17;
    private const int adBigInt = 20;
    private const int adChar = 129;
    private const int adWChar = 130;
    private const int adNumeric = 131;
    private const int adDBTimeStamp = 135;
    private const int adVarChar = 200;
    private const int adLongVarChar = 201;
    private const int adVarWChar = 202;
    private const int adLongVarWChar = 203;
    private const int adVarBinary = 204;
    private const int adLongVarBinary = 205;
    /// <summary>
    /// Maps ADO type codes to DbType; any code not listed, such as 0, stays String.
    /// </summary>
    public DbType MapProviderType(int colType) {
      DbType type = DbType.String;
      switch(colType) {
        case adChar: case adWChar: case adVarChar: case adLongVarChar: case adVarWChar: case adLongVarWChar: type = DbType.String; break;
        case adSmallInt: case adInteger: type = DbType.Int32; break;
        case adBigInt: type = DbType.Int64; break;
        case adSingle: case adDouble: type = DbType.Double; break;
        case adCurrency: type = DbType.Currency; break;
        case adDate: type = DbType.Date; break;
        case adDBTimeStamp: type = DbType.DateTime; break;
        case adBoolean: type = DbType.Boolean; break;
        case adDecimal: case adNumeric: type = DbType.Decimal; break;
        case adVarBinary: case adLongVarBinary: type = DbType.Binary; break;
        case adUnsignedTinyInt: type = DbType.Byte; break;
      }
      return type;
    }
    /// <summary>
    /// Converts the 1-based index to the reader's 0-based ordinal.
    /// </summary>
    public static object GetRecordValue(IDataReader d, int index) {
      index--;
      object res = d[index];
      return res;
    }
    public static string GetColumnName2(IDataReader d, int index) {
      index--;
      string colName = d.GetName(index);
      return colName;
    }
    public static int GetFieldCount(IDataReader d) {
      int cnt = d.FieldCount;
      return cnt;
    }
    /// <summary>
    /// Maps a catalog type name to DbType, ignoring case. c may be null, in which case
    /// Oracle-specific handling is skipped. Names that are not listed, such as char or nchar, map
    /// to Object.
    /// </summary>
    public static DbType MapSqlType(CacheManager c, string typeName) {
      string name = typeName.ToLower();
      bool isOracle = c != null && c.GetConnection().kA() is OracleProvider;
      // Drops a length or precision suffix, so "VARCHAR2(4000)" is matched as "varchar2".
      if(name.Contains("(")) {
        name = name.Substring(0, name.IndexOf("("));
      }
      DbType fallback=DbType.Object;
      
      if (name.Equals("int16") || name.Equals("tinyint") || name.Equals("smallint")) {
        return DbType.Int16;
      } else if (name.Equals("int32") || name.Equals("mediumint") || name.Equals("int") || (!isOracle && name.Equals("timestamp")) || name.Equals("number")) {
        return DbType.Int32;
      } else if (name.Equals("int64") || name.Equals("bigint")) {
        return DbType.Int64;
      } else if (name.Equals("uint16")) {
        return DbType.UInt16;
      } else if(name.Equals("uint32")) {
        return DbType.UInt32;
      } else if(name.Equals("uint64")) {
        return DbType.UInt64;
      } else if(name.Equals("single")) {
        return DbType.Single;
      } else if(name.Equals("double") || name.Equals("float")) {
        return DbType.Double;
      } else if(name.Equals("decimal")) {
        return DbType.Decimal;
      } else if(name.Equals("datetime") || name.Equals("date") || name.Equals("smalldatetime") || (isOracle && name.Equals("timestamp"))) {
        return DbType.DateTime;
      } else if(name.Equals("datetime2")) {
        return DbType.DateTime2;
      } else if(name.Equals("time")) {
        return DbType.Time;
      } else if(name.Equals("boolean") || name.Equals("bit")) {
        return DbType.Boolean;
      } else if(name.Equals("nvarchar") || name.Equals("tinytext")
          || name.Equals("text") || name.Equals("longtext")
          || name.Equals("mediumtext") || name.Equals("ntext") || name.Equals("character varying")
          || name.Equals("varchar2") || name.Equals("varchar") || name.Equals("clob")) {
          return DbType.String;
      } else if(name.Equals("binary") || name.Equals("varbinary") || name.Equals("image")) {
        return DbType.Binary;
      } else if(name.Equals("currency")) {
        return DbType.Currency;
      } else if(name.Equals("guid")) {
        return DbType.Guid;
      } else if(name.Equals("xml")) {
        return DbType.Xml;
      } else {
        return fallback;
      }
    }

    /// <summary>
    /// Holds one column's name, type code, maximum length and DbType, together with the value of
    /// the record being read; ReadRecords overwrites that value on each call.
    /// </summary>
    public sealed class SchemaColumn {
      public string GetName() { return this.name; }
      public int GetProviderType() { return this.providerType; }
      public int GetMaxLength() { return this.maxLength; }
      public object GetValue() { return value; }
      public void SetValue(object value) { this.value = value; }
      public SchemaColumn(string name, int providerType, int maxLength, object value) {
        this.name = name;
        this.providerType = providerType;
        this.maxLength = maxLength;
        this.value = value;
      }
      private string name;
      private int providerType;
      private int maxLength;
      private object value;
      public DbType GetDbType() { return this.dbType; }
      private DbType dbType;
      public void SetDbType(DbType dbType) { this.dbType = dbType; }
    }
  }
  /// <summary>
  /// Stores sync status rows (table name, two times, status and info) in EVDEFEN_SYNC_STATUS
  /// through a connection it opens itself.
  /// </summary>
  internal class SyncStatusCache {
    private DatabaseProvider provider;
    private DbConnection connection;
    private string providerName;
    private string connectionString;
    private string parameterPrefix;
    private bool connected;
    private string statusTable=""; 
    private string tableNameColumn = "TableName";
    private string lastModTimeColumn = "LastModTime";
    private string lastRunTimeColumn = "LastRunTime";
    private string statusColumn = "Status"; 
    private string infoColumn = "Info";
    /// <summary>
    /// Connects at once, so a bad provider name or connection string throws here.
    /// </summary>
    public SyncStatusCache(string providerName, string connectionString) {
      this.providerName = providerName;
      this.connectionString = connectionString;
      this.connected = false;
      Connect();
    }
    /// <summary>
    /// Does nothing while connected is true. Otherwise it resolves the provider, opens a
    /// connection, quotes the table and column names, and makes sure the status table exists. It
    /// throws if either the provider or the connection is missing.
    /// </summary>
    private bool Connect() {
      if(connected) {
        return true;
      }
      // A name that FromName does not know falls back to the ADO_NET kind, with the name passed on
      // as its connection name.
      if(!StringUtil.kn(providerName)) {
        provider = DatabaseProvider.FromName(providerName);
        if(provider == null) {
          provider = DatabaseProvider.FromKind(ProviderKind.ADO_NET);
          provider.SetConnectionName(providerName);
        }
      }
      if(provider != null && !StringUtil.kn(connectionString)) {
        try
        {
          // Pooling is first set to False through GetSettingValue; if that rewrite or connection
          // throws, the raw connection string is used instead.
          this.connection = (provider.CreateConnection2(GetSettingValue(connectionString, "Pooling", "False")));
        }catch(Exception) {
          this.connection = (provider.CreateConnection2(connectionString));  
        }
        connection.Open();
        // If the state is not Open, connected stays false, and the next Connect call builds a new
        // connection.
        this.connected = connection.State == System.Data.ConnectionState.Open;
      }
      if(this.connection == null || provider == null) {
        throw new Exception("Couldn't create a cache connection, please make sure you have set the cache settings properly.");
      }
      this.parameterPrefix = provider.GetParameterPrefix();
      // Identifiers are quoted once here, and every later query concatenates these quoted fields.
      statusTable = provider.GetRebuildOptions().QuoteIdentifier("EVDEFEN_SYNC_STATUS");
      this.tableNameColumn = provider.GetRebuildOptions().QuoteIdentifier(this.tableNameColumn);
      this.lastModTimeColumn = provider.GetRebuildOptions().QuoteIdentifier(this.lastModTimeColumn);
      this.lastRunTimeColumn = provider.GetRebuildOptions().QuoteIdentifier(this.lastRunTimeColumn);
      this.statusColumn = provider.GetRebuildOptions().QuoteIdentifier(this.statusColumn);
      this.infoColumn = provider.GetRebuildOptions().QuoteIdentifier(this.infoColumn);
      return EnsureStatusTable();
    }
    /// <summary>
    /// Probes with a WHERE 0=1 select that returns no rows; any exception, including a missing
    /// table, counts as "does not exist".
    /// </summary>
    private bool TableExists(string tableName) {
      if(this.connection == null || provider == null) {
        return false;
      }
      tableName = provider.GetRebuildOptions().QuoteIdentifier(tableName);
      string query = "SELECT * FROM " + tableName + " WHERE 0=1";
      DbDataReader result = null;
      bool exists;
      try
      {
        DbCommand command = this.connection.CreateCommand();
        command.CommandText = query;
        result = command.ExecuteReader();
       	exists = true;
      }catch(Exception) {
        exists = false;
      }finally
      {
        if(result != null) {
          result.Close();
        }
      }
      return exists;
    }
    /// <summary>
    /// Creates the status table with TableName as its primary key, so there is at most one status
    /// row per table name.
    /// </summary>
    private bool EnsureStatusTable() {
      if(this.connection == null || provider == null) {
        return false;
      }
      if(!TableExists("EVDEFEN_SYNC_STATUS")) {
        string query = $"CREATE TABLE {statusTable} ({this.tableNameColumn} {provider.GetStringType(250)}," +
          $" {this.lastModTimeColumn} {provider.GetDateTimeType()}, {this.lastRunTimeColumn} {provider.GetDateTimeType()}," +
          $" {this.statusColumn} {provider.GetStringType(1)}, {this.infoColumn} {provider.GetMaxStringType()},"+
          $" PRIMARY KEY ({this.tableNameColumn}))";
        return ExecuteCommand(query, new ItemList<NamedValue>());
      }
      return true;
    }
    /// <summary>
    /// Runs a non-query, binding values as p1, p2, … in list order. The NamedValue names are not
    /// used for binding, so placeholder order in the SQL must match list order. Any failure is
    /// rethrown with the query text.
    /// </summary>
    private bool ExecuteCommand(string query, ItemList<NamedValue> values) {
      try {
        DbCommand command = this.connection.CreateCommand();
        command.CommandText = query;
        for(int i=0;i<values.Count;i++) {
          DbParameter parameter = command.CreateParameter();
          // Values wrapped in DateTimeParser are replaced in the list itself with their md()
          // result before binding, and nulls are sent as DBNull.
          parameter.ParameterName = GetParameterName("p"+(i+1));
          if(values[i].Value is DateTimeParser) {
            values[i].Value = ((DateTimeParser)values[i].Value).md();
          }
          parameter.Value = values[i].Value == null ? DBNull.Value : values[i].Value;
          ConnectionWrapper.s(this.provider, parameter);
          command.Parameters.Add(parameter);
        }
        command.ExecuteNonQuery();
        return true;
      } catch (Exception ex) {
        throw new Exception($"Query: [{query}] failed. Details: {ex.Message}");
      }
    }
    /// <summary>
    /// When StringUtil.kn(tableName) is true, no WHERE clause is added, so every status row is
    /// deleted.
    /// </summary>
    public bool RemoveEntry(string tableName) {
      ItemList<NamedValue> values = new ItemList<NamedValue>();
      string query = StringUtil.kn(tableName) ? "DELETE FROM " + statusTable : "DELETE FROM " + statusTable + " WHERE " + this.tableNameColumn + " = " + GetParameterName("p1");
      if(!StringUtil.kn(tableName)) {
        values.Add(new NamedValue(this.tableNameColumn, tableName));
      }
      return this.ExecuteCommand(query, values);
    }
    private void AppendAssignment(SqlTextBuilder2 builder, ItemList<NamedValue> values, string name, object value) {
      AppendAssignment(builder, values, name, value, false);
    }
    /// <summary>
    /// Appends name=placeholder for a non-null value and records the value for binding; a null
    /// value adds nothing and so leaves that stored column unchanged.
    /// </summary>
    private void AppendAssignment(SqlTextBuilder2 builder, ItemList<NamedValue> values, string name, object value, bool first) {
      if(value == null) {
        return;
      }
      // first suppresses the separating comma, which keeps the WHERE key from being written as ",
      // TableName=…".
      if(!(builder.b() <= 0 || first)) {
        builder.fV(",");
      }
      values.Add(new NamedValue(name, value));
      builder.fV(name).fV("=").fV(GetParameterName("p" + (values.e())));
    }
    /// <summary>
    /// Inserts a row when GetStatus finds none for the table name, and otherwise updates only the
    /// non-null fields. It returns false when not connected or when hasValues is false; in the
    /// second case no SQL is run, although the lookup has already happened.
    /// </summary>
    public bool SaveStatus(SyncStatusEntry entry) {
      if(Connect()) {
        string query = "";
        // Requires a table name and at least one field to write, judged by null checks on the
        // times and StringUtil.kn on the strings.
        bool hasValues = (entry.LastModTime != null || entry.LastRunTime != null || !StringUtil.kn(entry.Status) || !StringUtil.kn(entry.Info)) && !StringUtil.kn(entry.TableName);
        ItemList<NamedValue> values = new ItemList<NamedValue>();
        // GetStatus returns null when no row exists, which selects the INSERT path.
        if(GetStatus(entry.TableName) == null) {
          query = "INSERT INTO " + statusTable + " (" + this.tableNameColumn + ", " + this.lastModTimeColumn + ", " + this.lastRunTimeColumn + ", " + this.statusColumn + ", " + this.infoColumn + ") VALUES (" + GetParameterName("p1") + "," + GetParameterName("p2") + "," + GetParameterName("p3") + "," + GetParameterName("p4") + "," + GetParameterName("p5") + ")";
          values.Add(new NamedValue(this.tableNameColumn, entry.TableName));
          values.Add(new NamedValue(this.lastModTimeColumn, entry.LastModTime));
          values.Add(new NamedValue(this.lastRunTimeColumn, entry.LastRunTime));
          values.Add(new NamedValue(this.statusColumn, entry.Status));
          values.Add(new NamedValue(this.infoColumn, entry.Info));
        } else {
          // Example: only LastRunTime and Status are set. values then holds LastRunTime, Status
          // and TableName in that order, and ExecuteCommand binds them as p1, p2 and p3.
          SqlTextBuilder2 builder = new SqlTextBuilder2();
          AppendAssignment(builder, values, this.lastModTimeColumn, entry.LastModTime);
          AppendAssignment(builder, values, this.lastRunTimeColumn, entry.LastRunTime);
          AppendAssignment(builder, values, this.statusColumn, entry.Status);
          AppendAssignment(builder, values, this.infoColumn, entry.Info);
          builder.fV(" WHERE ");
          // The key is added last, so its parameter follows all SET parameters.
          AppendAssignment(builder, values, this.tableNameColumn, entry.TableName, true);
          // The UPDATE … SET text goes to builder.a(0, …) only after the SET list and the WHERE
          // clause are built.
          builder.a(0, "UPDATE "+statusTable+" SET ");
          query = builder.ToString();
        }
        // Short-circuit evaluation means ExecuteCommand is never called when hasValues is false.
        return hasValues && this.ExecuteCommand(query, values);
      }
      return false;
    }
    public string GetParameterName(string name) {
      return StringUtil.mf(this.parameterPrefix, new string[] { name });
    }
    /// <summary>
    /// Returns the stored row for the table name, or null when there is none. The name is put in
    /// the SQL as a literal with doubled quotes, and a null name is searched as ''.
    /// </summary>
    public SyncStatusEntry GetStatus(string tableName) {
      SyncStatusEntry entry = new SyncStatusEntry(); entry.TableName = tableName;
      string query = "SELECT * FROM " + statusTable + " WHERE " + this.tableNameColumn + " ='" + (tableName ?? "").Replace("'", "''") + "'";
      DbDataReader result = null;
      try
      {
        result = (TableSchemaReader.ExecuteQuery(this.connection, query));
        if(result.Read()) {
          entry = ReadEntry(result);
        }else {
          entry = null;
        }
      }catch(Exception ex) {
        throw ex;
      }finally{
        if(result != null) {
          result.Close();
        }
      }
      return entry;
    }
    /// <summary>
    /// Builds an entry from the current row. Missing or empty values become "" for text and a
    /// default DateTime for times, and times are wrapped in DateTimeParser.
    /// </summary>
    private SyncStatusEntry ReadEntry(DbDataReader result) {
      SyncStatusEntry entry = new SyncStatusEntry();
      string info = (string)GetColumnValue(result, "Info", false);
      string status = (string)GetColumnValue(result, "Status", false);
      DateTime lastRunTime = (DateTime)GetColumnValue(result, "LastRunTime", true);
      DateTime lastModTime =  (DateTime)GetColumnValue(result, "LastModTime", true);
      string tableName = (string)GetColumnValue(result, "TableName", false);
      entry.Info = info;
      entry.Status = status;
      entry.LastRunTime = new DateTimeParser(lastRunTime);
      entry.LastModTime = new DateTimeParser(lastModTime);
      entry.TableName = tableName;
      return entry;
    }
    public bool CloseConnection() {
      if(this.connection != null) {
        try
        {
          this.connection.Close();
        }catch(Exception) {
          return false;
        }
      }
      return true;
    }
    /// <summary>
    /// Adjusts the column name's case for the provider. Null and empty values, including DBNull,
    /// whose ToString is empty, come back as "" or as a default DateTime when isDate is set.
    /// </summary>
    private object GetColumnValue(DbDataReader result, string column, bool isDate) {
      object res = null;
      if(provider.SupportsSchemaQualifiedNames()) {
        column = column.ToUpper();
      }
      // When both provider checks are true, the lower-case form wins, because it is applied
      // second.
      if(provider.SupportsOutputParameters()) {
        column = column.ToLower();
      }
      if(result[column] == null || result[column].ToString().Equals("")) {
        res = "";
        if(isDate) {
          res = (DateTime) new DateTime();
        }
      } else {
        res = result[column];
      }
      return res;
    }
    /// <summary>
    /// Rewrites settings with key set to value, comparing keys case-insensitively. With a url it
    /// appends name=value pairs as ?/&amp; query text; without one it writes connection-string
    /// pairs. Only keys already in settings are visited, so a key that is absent is not added.
    /// </summary>
    public static string ApplyUrlParameters(RequestParameters settings, string url, string key, string value) {
      bool hasUrl = url != null;
      SqlTextBuilder2 builder = new SqlTextBuilder2(hasUrl ? url : "");
      ConnectionStringWriter writer = new ConnectionStringWriter();
      KeyEnumerator keys = settings.q();
      bool first = true;
      while (keys.fo()) {
        string name = keys.fQ().ToString();
        string itemValue = name.ToLower().Equals(key.ToLower()) ? value : (string) settings.q((object) name);
        // A null or empty value drops the matching key, and all other keys are kept.
        if (!name.ToLower().Equals(key.ToLower()) || (value != null && !value.Equals(""))) {
          if(hasUrl) {
            builder.fV(first ? "?" : "&").fV(name).fV("=").fV(itemValue);
            first = false;
          } else {
            // The pattern matches one single or double quote at either end of the value.
            writer.e(name, StringUtil.M(itemValue, "^\"|\"$|^'|'$", ""));
          }
        }
      }
      return hasUrl ? builder.ToString() : writer.D();
    }
    /// <summary>
    /// CreateSettings leaves null in the holder, so ApplyUrlParameters returns connection-string
    /// text, not URL text.
    /// </summary>
    public static string GetSettingValue(string text, string key, string value) {
      string[] urlHolder = new string[] { null };
      var settings = CreateSettings(text, urlHolder);
      return ApplyUrlParameters(settings, urlHolder[0], key, value);
    }
    public static RequestParameters CreateSettings(string text, string[] urlHolder) {
      string url = null;
      RequestParameters settings = (TypeMapper.h(text));
      urlHolder[0] = url;
      return settings;
    }
    /// <summary>
    /// Pairs a column name with the value to bind; binding uses the value's list position, not
    /// Name.
    /// </summary>
    internal sealed class NamedValue {
      public string Name;
      public object Value;
      public NamedValue(string name, object value) {
        this.Name = name;
        this.Value = value;
      }
    }
    /// <summary>
    /// The default constructor gives empty strings and null times, which SaveStatus treats as
    /// fields not to write.
    /// </summary>
    public sealed class SyncStatusEntry {
      public SyncStatusEntry() : this("", (DateTimeParser) null, (DateTimeParser) null, "", "") {}
      public SyncStatusEntry(string tableName, DateTimeParser lastModTime, DateTimeParser lastRunTime, string status, string info) {
        this.TableName = tableName;
        this.LastModTime = lastModTime;
        this.LastRunTime = lastRunTime;
        this.Status = status;
        this.Info = info;
      }
      public string TableName;
      public DateTimeParser LastModTime;
      public DateTimeParser LastRunTime;
      public string Status;
      public string Info;
    }
  }
	/// <summary>
	/// Joins two string arrays in order (first, then second) and hands the combined array to
	/// JoinParts, which subclasses supply.
	/// </summary>
	internal abstract class SqlTextBuilder {
		public abstract string JoinParts(string[] parts);
		public string CombineParts(string[] first, string[] second) {
      var items=new ItemList<string>();
      if(first != null && first.Length > 0) {
        foreach (var part in first) {
          items.Add(part);
        } 
      }
      // Unlike first, second is not checked for null, so a null second array throws.
      if(second.Length > 0) {
        foreach (var part in second) {
          items.Add(part);	
        }
      }
      string[] combined = items.n(typeof(string));
			string str = JoinParts(combined);
			return str;
		}
	}
}
