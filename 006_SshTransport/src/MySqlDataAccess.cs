/*
 * Gives MySQL access over one client connection built from an IDataConnection's properties, with
 * optional SSH settings, for transaction control, schema metadata, query execution and batches.
 * Connect creates and configures that connection, and nearly every other member checks it first
 * and throws while it is null; Disconnect closes it. Metadata methods build INFORMATION_SCHEMA or
 * SHOW DATABASES queries, read each row by column position, and report database names as catalogs
 * or as schemas depending on ProtocolHelper.IsEnabled. ExecuteQuery reuses a prepared statement,
 * runs plain SQL, or calls a stored procedure whose parameters are matched by name. The batch
 * methods group consecutive identical statements and return one update count per parameter set.
 */
namespace SshTransport
{
	using System;
	using EvdeFen.Sql;
	using System.Collections;
	using System.Collections.Generic;
	using System.Text;

	internal class MySqlDataAccess : IDataAccess, IBatchOperationMgr, IRelationalDataAccess, NativeDataAccess
	{
		/// <summary>
		/// Supplies connection properties to CreateConnection and is used for column lookups after
		/// inserts; set once by the constructor.
		/// </summary>
		private IDataConnection dataConnection;
		/// <summary>
		/// Null until Connect succeeds and again after Disconnect; nearly every public operation
		/// throws "The connection is not open." while it is null.
		/// </summary>
		private MySqlClientConnection connection;
		private DbOption dbOption;
		/// <summary>
		/// Batch queue, created on the first AddBatch; each entry holds one prepared statement plus
		/// every parameter set added to it in a row.
		/// </summary>
		private ParameterCollection<ResponseReader> batchEntries;
		/// <summary>
		/// Counts parameter sets, not entries: three AddBatch calls with the same SQL make one
		/// entry but a count of 3, which sizes the ExecuteBatch result.
		/// </summary>
		private int batchCount = 0;

		public MySqlDataAccess(IDataConnection dataConnection)
		{
			this.dataConnection = dataConnection;
		}

		/// <summary>
		/// Builds the option object on the first call and returns the same cached instance
		/// afterwards.
		/// </summary>
		public DbOption GetDbOption()
		{
			if (this.dbOption == null)
			{
				this.dbOption = MySqlProviderConfig.OptionBuilder.Build();
			}

			return this.dbOption;
		}

		/*
		 * Transaction Manager
		 */
		public bool GetAutoCommit()
		{
			// The same guard opens each connection-bound method, so calls made before Connect fail
			// at once instead of reaching the session.
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			try 
			{
				// Reads the session flag from the server rather than caching it, so a change made
				// by any earlier SQL on this connection is seen.
				QueryContext ms = new QueryContext("SELECT @@session.autocommit", 1, this.connection);

				MySqlResultSet dr = ms.ExecuteQuery();
				// True only when the first row holds the integer 1; a result with no rows is
				// reported as false.
				if (dr.Next())
				{
					return (1 == (int)dr.GetValue(0, SqlValueType.INTEGER));
				}
				else
				{
					return false;
				}
			} 
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}

		public void SetAutoCommit(bool newValue)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			try 
			{
				// Only "1" or "0" is concatenated into the statement, so the SQL text can take no
				// other value.
				QueryContext ms = new QueryContext("SET autocommit=" + (newValue ? "1" : "0"), 1, this.connection);
				ms.ExecuteUpdate();
			} 
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}

		public void BeginTransaction()
		{

			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			try
			{
				// Sent as plain SQL on the shared connection, so the transaction covers later
				// statements run on this.connection.
				QueryContext ms = new QueryContext("BEGIN", 1, this.connection);
				ms.ExecuteUpdate();
			}
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}

		public void CommitTransaction()
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			try
			{
				QueryContext ms = new QueryContext("COMMIT", 1, this.connection);
				ms.ExecuteUpdate();
			}
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}

		public void RollbackTransaction()
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			try
			{
				QueryContext ms = new QueryContext("ROLLBACK", 1, this.connection);
				ms.ExecuteUpdate();
			}
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}
		
		public int GetIsolationLevel()
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			return -1;
		}

		public void SetIsolationLevel(int newValue)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			String level;

			switch(newValue)
			{
				// Maps System.Data.IsolationLevel values onto MySQL level names; Unspecified falls
				// through to REPEATABLE READ, and any other value, such as Chaos or Snapshot,
				// reaches the default branch and throws.
				case (int)System.Data.IsolationLevel.ReadUncommitted:
					level = "READ UNCOMMITTED";
					break;
				case (int)System.Data.IsolationLevel.ReadCommitted:
					level = "READ COMMITTED";
					break;
				case (int)System.Data.IsolationLevel.RepeatableRead:
				case (int)System.Data.IsolationLevel.Unspecified:
					level = "REPEATABLE READ";
					break;
				case (int)System.Data.IsolationLevel.Serializable:
					level = "SERIALIZABLE";
					break;
				default:			
					throw new SerializationException("DataContext", MessageFormatter.y("Feature is not supported.", new object[] { "" }));
			}

			try 
			{
				// SESSION scope makes the level apply to every later transaction on this
				// connection.
				QueryContext ms = new QueryContext("SET SESSION TRANSACTION ISOLATION LEVEL " + level, 1, this.connection);
				ms.ExecuteUpdate();
			} 
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}

		public void Reset()
		{

		}

		public CatalogInfo[] GetCatalogs()
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			// In this mode databases are reported as schemas by GetSchemas, so no catalogs are
			// listed here.
			if (ProtocolHelper.IsEnabled)
			{
				// only supports database, not catalog
				return new CatalogInfo[0];
			}
			else
			{
				return GetCatalogs_Internal();
			}
		}

		public SchemaInfo[] GetSchemas(String catalog)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}
			
			ParameterCollection<SchemaInfo> catalogInfo = new ParameterCollection<SchemaInfo>();

			// The reverse of GetCatalogs: each database from SHOW DATABASES becomes a schema with
			// a null catalog, and outside this mode the list is empty.
			if (ProtocolHelper.IsEnabled)
			{
				CatalogInfo[] catalogs = GetCatalogs_Internal();
				CatalogInfo e;
				for (int i = 0 ; i < catalogs.Length ; i++)
				{
					e = catalogs[i];
					catalogInfo.Add(new SchemaInfo(null, e.GetCatalogName(), null));
				}

				return catalogInfo.ToArray(typeof(SchemaInfo));
			}
			else
			{
				return new SchemaInfo[0];
			}
		}

		public TableInfo[] GetTables(String catalog, String schema, String table)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			// The caller's schema or catalog argument is used depending on the mode, falling back
			// to the connection's current database when it is null; the table argument is not
			// used.
			String schemaName = ProtocolHelper.IsEnabled ? schema : catalog;
			if (schemaName == null)
			{
				schemaName = this.connection.GetDatabaseName();
			}

			StringBuilder buffer = new StringBuilder();
			buffer.Append("SELECT TABLE_CATALOG AS `catalog`, TABLE_SCHEMA AS `schema`, TABLE_NAME AS `name` FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='BASE TABLE'");
			// An empty name adds no filter, so base tables from every visible database are
			// returned.
			if (!SecurityHelpers.IsNullOrEmpty(schemaName))
			{
				// The name is put into a quoted SQL literal after EscapeLiteral doubles its quotes
				// and backslashes.
				buffer.Append(" AND TABLE_SCHEMA = '").Append(EscapeLiteral(schemaName)).Append("' ");
			}

			// Column 1 of the SELECT is TABLE_SCHEMA, which holds the database name that is then
			// placed as catalog or schema.
			int CatalogIndex = 1;
			int NameIndex = 2;

			QueryContext ms = new QueryContext(buffer.ToString(), 1, this.connection);
			try 
			{
				MySqlResultSet dr = ms.ExecuteQuery();
				ParameterCollection<TableInfo> tableInfo = new ParameterCollection<TableInfo>();

				String dbName;
				String catalogName;
				String schemaName1;
				String name;
				TableInfo tInfo;
				// Each row becomes a TableInfo of kind "TABLE"; in schema mode the database name
				// goes into the schema slot and the catalog is null, otherwise the other way
				// round.
				while (dr.Next())
				{			
					dbName = (String)dr.GetValue(CatalogIndex, SqlValueType.STRING);
					if (ProtocolHelper.IsEnabled)
					{
						catalogName = null;
						schemaName1 = dbName;
					}
					else
					{
						catalogName = dbName;
						schemaName1 = null;
					}

					name = (String)dr.GetValue(NameIndex, SqlValueType.STRING);
					tInfo = new TableInfo(catalogName, schemaName1, name, "TABLE", null, null, false, null);
					tableInfo.Add(tInfo);			
				}

				return tableInfo.ToArray(typeof(TableInfo));
			}
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}

		public TableInfo[] GetViews(String catalog, String schema, String table)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			// Same schema resolution as GetTables: the mode picks the argument, and a null falls
			// back to the current database.
			String schemaName = ProtocolHelper.IsEnabled ? schema : catalog;
			if (schemaName == null)
			{
				schemaName = this.connection.GetDatabaseName();
			}

			StringBuilder buffer = new StringBuilder();
			buffer.Append("select TABLE_CATALOG AS `catalog`, TABLE_SCHEMA AS `schema`, TABLE_NAME AS `name`, IS_UPDATABLE, VIEW_DEFINITION AS definition FROM INFORMATION_SCHEMA.VIEWS");
			if (!SecurityHelpers.IsNullOrEmpty(schemaName))
			{
				// Views are filtered only by database; the table argument is not used in the
				// query.
				buffer.Append(" WHERE TABLE_SCHEMA = '").Append(EscapeLiteral(schemaName)).Append("' ");
			}

			int CatalogIndex = 1;
			int NameIndex = 2;
			int UpdatableIndex = 3;
			int DefinitionIndex = 4;
			
			QueryContext ms = new QueryContext(buffer.ToString(), 1, this.connection);
			try 
			{
				MySqlResultSet dr = ms.ExecuteQuery();
				ParameterCollection<TableInfo> tableInfo = new ParameterCollection<TableInfo>();

				String dbName;
				String catalogName;
				String schemaName1;
				String name;
				TableInfo tInfo;
				while (dr.Next())
				{			
					// Reads the database name from column 1 and the view name from column 2 by
					// position, so the SELECT column order must stay as written.
					dbName = (String)dr.GetValue(CatalogIndex, SqlValueType.STRING);
					if (ProtocolHelper.IsEnabled)
					{
						catalogName = null;
						schemaName1 = dbName;
					}
					else
					{
						catalogName = dbName;
						schemaName1 = null;
					}

					name = (String)dr.GetValue(NameIndex, SqlValueType.STRING);
					tInfo = new TableInfo(catalogName, schemaName1, name, "VIEW", null, null, false, null);
					tableInfo.Add(tInfo);			
				}

				return tableInfo.ToArray(typeof(TableInfo));
			}
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}
		
		public ColumnInfo[] GetColumns(String catalog, String schema, String table)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}
	 
			// A null schema or catalog falls back to the current database, so an unqualified table
			// name is looked up there.
			String schemaName = ProtocolHelper.IsEnabled ? schema : catalog;
			if (schemaName == null)
			{
				schemaName = this.connection.GetDatabaseName();
			}
	 
			// Set in every branch of the type switch below, so each column carries its own value
			// rather than one left from the previous row.
			int decimalDigits = -1;
	 
			StringBuilder buffer = new StringBuilder();
			buffer
			    .Append("SELECT "
			    + "c.TABLE_SCHEMA AS `catalogname`, "
			    + "c.TABLE_NAME AS `tablename`, "
			    + "c.COLUMN_NAME AS `columnname`, "
			    + "c.DATA_TYPE AS `datatype`, "
			    + "c.COLUMN_TYPE AS `columntype`, "
			    + "c.IS_NULLABLE, "
			    + "c.COLUMN_KEY, "
			    + "c.CHARACTER_MAXIMUM_LENGTH as `columnsize`, "
			    + "c.NUMERIC_PRECISION as `precision`, "
			    + "c.NUMERIC_SCALE as `scale`, "
			    + "c.EXTRA as `extra`, "
			+ "c.COLUMN_COMMENT as `description` ") ;
			buffer.Append("FROM INFORMATION_SCHEMA.COLUMNS c  ")  ;
			buffer.Append("WHERE ");  
			// The table filter is always present; a null table is escaped to null and appends
			// nothing, giving TABLE_NAME = ''.
			buffer.Append("c.TABLE_NAME = '").Append(EscapeLiteral(table)).Append("' ");  
	  		if (!SecurityHelpers.IsNullOrEmpty(schemaName))
			{
				buffer.Append("AND c.TABLE_SCHEMA = '").Append(EscapeLiteral(schemaName)).Append("' ");
			}
			// Ordering by ORDINAL_POSITION makes the pos counter below follow the table's column
			// order.
			buffer.Append(" ORDER BY c.ORDINAL_POSITION");

			 
			// These positions follow the SELECT list above, from 0 for TABLE_SCHEMA to 11 for
			// COLUMN_COMMENT; both must change together.
			int CatalogIndex = 0;  
			int TableIndex = 1;  
			int ColumnIndex = 2;  
			int IntTypeIndex = 3;  
			int TextTypeIndex = 4;  
			int NullableIndex = 5;  
			int PrimaryKeyIndex = 6;  
			int LenIndex = 7;  
			int PrecisionIndex = 8;  
			int ScaleIndex = 9;  
			int AttributeIndex = 10;  
			int DescriptionIndex = 11;  
	 
			QueryContext ms = new QueryContext(buffer.ToString(), 1, this.connection);
			
			MySqlResultSet dr = null;
			try 
			{              
			    dr = ms.ExecuteQuery();  
			  
			    ParameterCollection<ColumnInfo> columnInfo = new ParameterCollection<ColumnInfo>();
			    int pos = 0;   
			    // One-element array that PacketParser.GetTypeCode fills for each column; the
			    // string-type branches read it to choose the buffer length.
			    bool[] binaryFlag = new bool[1];
			  
			    String columnName;  
			    String columnTypeName;  
			    int columnSize;  
			    int bufferLength;  
			    int dataPrecision;  
			    bool unsigned;  
			    String remarks;  
			    bool autoInc;  
			    bool primaryKey;  
			    while (dr.Next())
			    {  
					// The upper-cased DATA_TYPE picks the type code that drives the switch, while
					// the lower-cased copy in sDataType is attached to the column under
					// "SystemDataType".
					columnTypeName = ((String)dr.GetValue(IntTypeIndex, SqlValueType.STRING)).ToUpper();
					int mySqlDataTypeID = PacketParser.GetTypeCode(columnTypeName, binaryFlag);
					String tempDataType = ((String)dr.GetValue(TextTypeIndex, SqlValueType.STRING)).ToUpper();
					String sDataType = (columnTypeName);
					// Signedness comes from COLUMN_TYPE, the full type text, because DATA_TYPE
					// alone does not contain UNSIGNED.
					if(tempDataType.IndexOf("UNSIGNED",0) <= -1)
						unsigned = false;
					else
						unsigned = true;
					sDataType = sDataType.ToLower();
					columnName = (String)dr.GetValue(ColumnIndex, SqlValueType.STRING);
					// A column is nullable when IS_NULLABLE matches "YES" and part of the primary
					// key when COLUMN_KEY matches "PRI".
					bool nullable = SecurityHelpers.MatchesWildcard("YES", (String)dr.GetValue(NullableIndex, SqlValueType.STRING));  
					primaryKey = SecurityHelpers.MatchesWildcard("PRI", (String)dr.GetValue(PrimaryKeyIndex, SqlValueType.STRING));    
					String tableName = (String)dr.GetValue(TableIndex, SqlValueType.STRING);  
					String catalogValue = (String)dr.GetValue(CatalogIndex, SqlValueType.STRING);
					String catalogName;
					String schemaName1;
					// Database names go into the schema slot in schema mode and the catalog slot
					// otherwise, as in the other metadata methods.
					if (ProtocolHelper.IsEnabled)
					{
						catalogName = null;
						schemaName1 = catalogValue;
					}
					else
					{
						catalogName = catalogValue;
						schemaName1 = null;
					}
	
				// Each case fixes bufferLength, dataPrecision, columnSize and decimalDigits; the
				// integer-like cases take a fixed digit count and add one for a signed column, so
				// a signed code 1 column gets 3 + 1 = 4.
				switch(mySqlDataTypeID)
			    {  
			      case 1:  
					  bufferLength = 2;  
					  dataPrecision = 3;  
					  if(!unsigned)  
					    dataPrecision++;  
					   // Column size comes from NUMERIC_PRECISION; when it is missing or not a
					   // number ParseInt gives -1.
					   columnSize = SecurityHelpers.ParseInt((String)dr.GetValue(PrecisionIndex, SqlValueType.STRING), -1);  
					   decimalDigits = 0;  
					break;  
			      case 2:  
					  bufferLength = 10;  
					  dataPrecision = 5;  
					  if(!unsigned)  
					    dataPrecision++;  
					   columnSize = SecurityHelpers.ParseInt((String)dr.GetValue(PrecisionIndex, SqlValueType.STRING), -1);  
					   decimalDigits = 0;  
					break;  
			      case 9:  
					  bufferLength = 11;  
					  dataPrecision = 7;  
					  if(!unsigned)  
					    dataPrecision++;  
					   columnSize = SecurityHelpers.ParseInt((String)dr.GetValue(PrecisionIndex, SqlValueType.STRING), -1);  
					   decimalDigits = 0;  
					break;  
			      case 3:  
					  bufferLength = 11;  
					  dataPrecision = 10;  
					  // Unlike the other integer cases this one sets 11 directly rather than
					  // incrementing, which gives the same result of 10 + 1.
					  if(!unsigned)  
					    dataPrecision = 11;  
					   columnSize = SecurityHelpers.ParseInt((String)dr.GetValue(PrecisionIndex, SqlValueType.STRING), -1);  
					   decimalDigits = 0;  
					break;  
			      case 16:  
					  bufferLength = 12;  
					  // Precision comes straight from NUMERIC_PRECISION and no scale is reported.
					  columnSize = dataPrecision = SecurityHelpers.ParseInt((String)dr.GetValue(PrecisionIndex, SqlValueType.STRING), -1);  
					  decimalDigits = -1;  
					break;  
			      case 8:  
					  bufferLength = 12;  
					  dataPrecision = 19;  
					  if(!unsigned)  
					    dataPrecision++;  
					   columnSize = SecurityHelpers.ParseInt((String)dr.GetValue(PrecisionIndex, SqlValueType.STRING), -1);  
					   decimalDigits = 0;  
					break;  
			      case 4:  
					  bufferLength = 15;  
					  columnSize = dataPrecision = SecurityHelpers.ParseInt((String)dr.GetValue(PrecisionIndex, SqlValueType.STRING), -1);  
					  // These cases also read NUMERIC_SCALE, so a column with precision 10 and
					  // scale 2 gets dataPrecision 10 and decimalDigits 2.
					  decimalDigits = SecurityHelpers.ParseInt((String)dr.GetValue(ScaleIndex, SqlValueType.STRING), -1);  
					break;  
			      case 5:  
					  bufferLength = 8;  
					  columnSize = dataPrecision = SecurityHelpers.ParseInt((String)dr.GetValue(PrecisionIndex, SqlValueType.STRING), -1);  
					  decimalDigits = SecurityHelpers.ParseInt((String)dr.GetValue(ScaleIndex, SqlValueType.STRING), -1);  
					break;  
			      case 0: //decimal-type
			      case 246: //decimal-type
					  bufferLength = 7;  
					  columnSize = dataPrecision = SecurityHelpers.ParseInt((String)dr.GetValue(PrecisionIndex, SqlValueType.STRING), -1);  
					  decimalDigits = SecurityHelpers.ParseInt((String)dr.GetValue(ScaleIndex, SqlValueType.STRING), -1);  
					break;  
			      case 10:  
			      case 14:  
					  bufferLength = 5;  
					  // Fixed sizes with no lookup: these codes always report size and precision
					  // 10, while the next case reports -1 for all three.
					  columnSize = dataPrecision = 10;  
					  decimalDigits = -1;  
					break;  
			      case 13:  
					  bufferLength = 5;  
					  columnSize = dataPrecision = decimalDigits = -1;  
					break;  
			      case 7:  
			      case 12:
			      case 17:
			      case 18:
					  bufferLength = 6;  
					  columnSize = dataPrecision = 19;  
					  decimalDigits = -1;  
					break;  
			      case 11:  
			      case 19:  
					  bufferLength = 17;  
					  columnSize = dataPrecision = 8;  
					  decimalDigits = -1;  
					break;  
			      case 254: 
					  // String lengths come from CHARACTER_MAXIMUM_LENGTH; the binary flag set by
					  // GetTypeCode gives bufferLength 1, otherwise 16.
					  bufferLength = binaryFlag[0] ? 1 : 16;  
					  columnSize = dataPrecision = SecurityHelpers.ParseInt((String)dr.GetValue(LenIndex, SqlValueType.STRING), -1);  
					  decimalDigits = -1;  
					break;  
			      case 15: // VARCHAR
			      case 253:  
					  bufferLength = binaryFlag[0] ? 1 : 16;  
					  columnSize = dataPrecision = SecurityHelpers.ParseInt((String)dr.GetValue(LenIndex, SqlValueType.STRING), -1);  
					  decimalDigits = -1;  
					break;  
			      case 249:  
					  bufferLength = binaryFlag[0] ? 1 : 16;  
					  columnSize = dataPrecision = SecurityHelpers.ParseInt((String)dr.GetValue(LenIndex, SqlValueType.STRING), -1);  
					  decimalDigits = -1;  
					break;  
			      case 250:  
			      case 251:  
			      case 252:  
					  bufferLength = binaryFlag[0] ? 1 : 16;  
					  // A failed read or parse is caught and treated as -1 so the fallback below
					  // applies.
					  try 
					  {  
					       columnSize = dataPrecision = SecurityHelpers.ParseInt((String)dr.GetValue(LenIndex, SqlValueType.STRING), -1);  
					  } 
					  catch (Exception) 
					  {  
					       columnSize = dataPrecision = -1;  
					  }  
					  // A missing or negative length becomes 2147483647, int.MaxValue, so these
					  // columns are reported as unbounded.
					  if(columnSize <= -1)  
					  {  
					       columnSize = dataPrecision = 2147483647;  
					  }  
					  decimalDigits = -1; 
					break;  
			      case 247:  
			      case 248:  
					  bufferLength = 16;  
					  columnSize = dataPrecision = SecurityHelpers.ParseInt((String)dr.GetValue(LenIndex, SqlValueType.STRING), -1); ;  
					  decimalDigits = -1;  
					break;  
			      case 255:  
					  bufferLength = 1;  
					  columnSize = dataPrecision = 25;  
					  decimalDigits = -1;  
					break;  
			      // Unknown type codes report zero size and precision rather than failing the
			      // whole column list.
			      default:  
					  bufferLength = 13;  
					  dataPrecision = 0;  
					  columnSize = 0;  
					  decimalDigits = -1;  
					break;  
			    }  
			  
			    autoInc = false;  
			    String extra = (String)dr.GetValue(AttributeIndex, SqlValueType.STRING);  
			    // EXTRA may hold several comma-separated attributes; the column is auto-increment
			    // as soon as one of them matches AUTO_INCREMENT.
			    String[] parts = SecurityHelpers.SplitTrimmed(extra, ",");  
			    if(parts != null)  
			    {  
			      String[] values = parts;  
			      int index = 0;  
			      while (index < values.Length)  
			      {  
			        String p = values[index];  
			        if(SecurityHelpers.MatchesWildcard("AUTO_INCREMENT", p))  
			        {  
			          autoInc = true;  
			          break; 
			        }  
			        index++;  
			      }  
			    }  
			  
			    remarks = (String)dr.GetValue(DescriptionIndex, SqlValueType.STRING);
				// Passes the lower-cased DATA_TYPE as a name/value pair under "SystemDataType"
				// with the ColumnInfo.
				IList<String> tmp = new List<String>();
				tmp.Add("SystemDataType");
				tmp.Add(sDataType);
				// pos increases once per row, numbering the columns from 0 in ORDINAL_POSITION
				// order.
				ColumnInfo cInfo = new ColumnInfo(pos++,
										catalogName,
										schemaName1,
										tableName,
										columnName,
										bufferLength,
										0,
										dataPrecision,
										columnSize,
										decimalDigits,
										false,
										false,
										false,
										nullable,
										false,
										primaryKey,
										autoInc,
										remarks,
										null,
										tmp);
				columnInfo.Add(cInfo);
			    }  
				return columnInfo.ToArray(typeof(ColumnInfo));
			}
	        catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
			finally
			{
				// Closes the reader whether the loop finishes or throws, so the connection is
				// ready for the next query.
				if (dr != null) {dr.Close();}
			}
		}

		public IndexInfo[] GetIndexes(String catalog, String schema, String table)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			// A null schema or catalog falls back to the current database, as in GetColumns.
			String schemaName = ProtocolHelper.IsEnabled ? schema : catalog;
			if (schemaName == null)
			{
				schemaName = this.connection.GetDatabaseName();
			}

			StringBuilder buffer = new StringBuilder();
			// Returns one row per index column; TABLE_SCHEMA is reported as TABLE_CAT and the
			// fixed values 3 and 0 fill TYPE and PAGES.
			buffer.Append("SELECT `TABLE_SCHEMA` AS `TABLE_CAT`, NULL AS `TABLE_SCHEM`, `TABLE_NAME`, `NON_UNIQUE`, NULL AS `INDEX_QUALIFIER`, `INDEX_NAME`, 3 AS `TYPE`, `SEQ_IN_INDEX` AS `ORDINAL_POSITION`, `COLUMN_NAME`, `COLLATION` AS `ASC_OR_DESC`, `CARDINALITY`, 0 AS `PAGES`, NULL AS `FILTER_CONDITION` FROM `INFORMATION_SCHEMA`.`STATISTICS` ");
			buffer.Append("WHERE ").Append("`TABLE_NAME` = '").Append(EscapeLiteral(table)).Append("' ");
			if (!SecurityHelpers.IsNullOrEmpty(schemaName))
			{
				buffer.Append("AND `TABLE_SCHEMA` = '").Append(EscapeLiteral(schemaName)).Append("' ");
			}
			// Rows come back with unique indexes first (NON_UNIQUE 0), then grouped by index name
			// with each index's columns in SEQ_IN_INDEX order.
			buffer.Append("ORDER BY `NON_UNIQUE`, `INDEX_NAME`, `SEQ_IN_INDEX`");

			// These positions must match the SELECT list above, from 0 for TABLE_CAT to 12 for
			// FILTER_CONDITION.
			int CatalogIndex = 0;
			int SchemaIndex = 1;
			int TableIndex = 2;
			int NonUniqueIndex = 3;
			int IndexQualifierIndex = 4;
			int IndexNameIndex = 5;
			int TypeIndex = 6;
			int OrdinalPositionIndex = 7;
			int ColumnNameIndex = 8;
			int ASCOrDESCIndex = 9;
			int CardinalityIndex = 10;
			int PagesIndex = 11;
			int FilterConditionIndex = 12;

			MySqlResultSet dr = null;
			ParameterCollection<IndexInfo> indexInfo = new ParameterCollection<IndexInfo>();
			QueryContext ms = new QueryContext(buffer.ToString(), 1, this.connection);
			try 
			{
				dr = ms.ExecuteQuery();
				String catalogN;
				String schemaN;
				String tableName;
				Boolean nonUnique;
				String indexQualifier;
				String indexName;
				Int32 type;
				Int32 ordinalPosition;
				String columnName;
				String ascOrDesc;
				Int32 cardinality;
				Int32 pages;
				String filterCondition;
				IndexInfo iInfo;
				while (dr.Next())
				{
					catalogN = (String)dr.GetValue(CatalogIndex, SqlValueType.STRING);
					schemaN = (String)dr.GetValue(SchemaIndex, SqlValueType.STRING);
					tableName = (String)dr.GetValue(TableIndex, SqlValueType.STRING);
					nonUnique = true;
					// A NON_UNIQUE value that is missing or not a number parses to the default 0
					// and so counts as unique.
					if (SecurityHelpers.ParseInt((String)dr.GetValue(NonUniqueIndex, SqlValueType.STRING), 0) == 0)
					{
						nonUnique = false;
					}
					indexQualifier = (String)dr.GetValue(IndexQualifierIndex, SqlValueType.STRING);
					indexName = (String)dr.GetValue(IndexNameIndex, SqlValueType.STRING);
					Boolean primary = false;
					// An index counts as the primary key when its name matches "PRIMARY", the name
					// MySQL gives the primary key index.
					if (SecurityHelpers.MatchesWildcard(indexName, "PRIMARY"))
					{
						primary = true;
					}
					// TYPE is the constant 3 from the query, which is also the fallback if it
					// fails to parse.
					type = SecurityHelpers.ParseInt((String)dr.GetValue(TypeIndex, SqlValueType.STRING), 3);
					ordinalPosition = SecurityHelpers.ParseInt((String)dr.GetValue(OrdinalPositionIndex, SqlValueType.STRING), 0);
					columnName = (String)dr.GetValue(ColumnNameIndex, SqlValueType.STRING);
					ascOrDesc = (String)dr.GetValue(ASCOrDESCIndex, SqlValueType.STRING);
					cardinality = SecurityHelpers.ParseInt((String)dr.GetValue(CardinalityIndex, SqlValueType.STRING), 0);
					pages = SecurityHelpers.ParseInt((String)dr.GetValue(PagesIndex, SqlValueType.STRING), 0);
					filterCondition = (String)dr.GetValue(FilterConditionIndex, SqlValueType.STRING);
					iInfo = new IndexInfo(catalogN,
					                      schemaN,
					                      tableName,
					                      indexName,
					                      columnName,
					                      (!nonUnique),
					                      primary,
					                      type,
					                      ascOrDesc,
					                      ordinalPosition,
					                      null);
					indexInfo.Add(iInfo);					
				}
			}
			catch(SerializationException e) { throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e)); }
			finally
			{
				if (dr != null) {dr.Close();}
			}

			// ToArray is called without a type argument here, unlike the other metadata methods.
			return indexInfo.ToArray();
		}

		/// <summary>
		/// Returns an array containing the stored procedures in a particular catalog or schema.
		/// </summary>
		public SpInfo[] GetProcedures(String catalog, String schema, String spName)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			// A null schema or catalog falls back to the current database, so procedures of that
			// database are listed.
			String schemaName = ProtocolHelper.IsEnabled ? schema : catalog;
			if (schemaName == null)
			{
				schemaName = this.connection.GetDatabaseName();
			}

			StringBuilder buffer = new StringBuilder();
			// The ROUTINE_TYPE filter leaves out functions; only procedures are returned.
			buffer.Append("SELECT routine_name as name, routine_schema as `schema`, routine_type as type, routine_catalog as catalog FROM INFORMATION_SCHEMA.Routines WHERE ROUTINE_TYPE='PROCEDURE'");
			if (!SecurityHelpers.IsNullOrEmpty(schemaName))
			{
				buffer.Append(" AND routine_schema = '").Append(EscapeLiteral(schemaName)).Append("' ");
			}

			// Positions follow the SELECT: column 0 is the routine name, 1 the database and 2 the
			// routine type.
			int SchemaIndex = 1;
			int NameIndex = 0;
			int TypeIndex = 2;

			QueryContext ms = new QueryContext(buffer.ToString(), 1, this.connection);
			try
			{
				MySqlResultSet dr = ms.ExecuteQuery();
				ParameterCollection<SpInfo> spInfo = new ParameterCollection<SpInfo>();
					
				String spSchemaOrCatalog;
				String catalogName;
				String schemaName1;
				String name;
				String spType;
				SpInfo sInfo;
			    while (dr.Next())
				{
					spSchemaOrCatalog = (String)dr.GetValue(SchemaIndex, SqlValueType.STRING);
					if (ProtocolHelper.IsEnabled)
					{
						catalogName = null;
						schemaName1 = spSchemaOrCatalog;
					}
					else
					{
						catalogName = spSchemaOrCatalog;
						schemaName1 = null;
					}

					name    = (String)dr.GetValue(NameIndex, SqlValueType.STRING);
					spType   = (String)dr.GetValue(TypeIndex, SqlValueType.STRING);
					sInfo = new SpInfo(catalogName, schemaName1, name, spType, null, null);
					spInfo.Add(sInfo);				   
				}

				return spInfo.ToArray(typeof(SpInfo));
			}				
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}

		public SpParameterInfo[] GetProcedureParameters(String catalog, String schema, String procedure)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			// Resolves the database the same way as the other metadata methods before asking the
			// connection for the parameter list.
			String schemaName = ProtocolHelper.IsEnabled ? schema : catalog;
			if (schemaName == null)
			{
				schemaName = this.connection.GetDatabaseName();
			}

			try
			{	
				ParameterCollection<SpParameterInfo> paramInfo = new ParameterCollection<SpParameterInfo>();

            	// The parameter list comes from the client connection rather than a SELECT built
            	// here, using the database and procedure as a SqlTable.
            	ObjectList<StatementParameter> infoList = this.connection.GetProcedureParameters(new SqlTable(schemaName, null, procedure), "PROCEDURE");
				int count = 0;

				String dbName = schemaName;
				String dbCatName;
				String dbSchName;
				String paramFullName;
				StatementParameter info;
				IEnumerator iterator = infoList.GetEnumerator();
				try
				{
				    while (iterator.MoveNext())
					{
		              	info = (StatementParameter) iterator.Current;

						paramFullName = info.GetName();
						// In schema mode the resolved database becomes the schema and the catalog
						// is null, otherwise the reverse; the value is the same for every
						// parameter.
						if (ProtocolHelper.IsEnabled)
						{
							dbCatName = null;
							dbSchName = dbName;
						}
						else
						{
							dbCatName = dbName;
							dbSchName = null;
						}

						String procedureName = procedure;
						Int32 returnParamType = 1;
						// Renumbers the driver's parameter direction into the codes named in the
						// trailing comments; a direction matching no case keeps the input code 1.
						switch(info.GetDirection())
						{
							case 1:
								returnParamType = 1; //SQL_PARAM_INPUT;
								break;
							case 3:
								returnParamType = 2; //SQL_PARAM_INPUT_OUTPUT;
								break;
							case 2:
								returnParamType = 4; //SQL_PARAM_OUTPUT;
								break;
							case 6:
								returnParamType = 5; //SQL_RETURN_VALUE;
								break;
						}

						Int32 mySqlFieldType = PacketParser.GetDataTypeOfTypeCode(info.GetDataType());
						String tName = info.GetTypeName();
						String tTypeFor = info.GetCharacterSet();
						String tPrecision = info.GetCollation();
						String tScale = info.GetOptions();
						// Passes the parameter's type name, character set, collation and options
						// to GetColumnDimensions; elements 0, 1 and 2 of the result are used as
						// type, column size and decimal digits.
						Int32[] dInfo = ProtocolHelper.GetColumnDimensions(tName, tTypeFor, tPrecision, tScale);
						Int32 dType = dInfo[0];
			              	Int32 dColumnSize = dInfo[1];
			              	Int32 dDecimalDigits = dInfo[2];

						// Each parameter gets an ordinal counting from 0 and a full name of the
						// form "procedure.parameter".
						SpParameterInfo pInfo = new SpParameterInfo(count++, procedure + "." + paramFullName, dbCatName, dbSchName, procedureName, paramFullName, returnParamType, mySqlFieldType, 
																 dType, dColumnSize, dDecimalDigits, true, false, tName, null, null);
						paramInfo.Add(pInfo);
					}
				}
				finally
				{
					// The non-generic enumerator is disposed by hand when it supports IDisposable,
					// which is what a foreach loop would do.
					IDisposable disposable = iterator as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}

				return paramInfo.ToArray(typeof(SpParameterInfo));
			}
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}


		/*
		 * Executors
		 */
		public IResultSet PrepareQuery(SQLQuery query)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}
			
			IResultSet resultSet = null;
			StatementType type = query.GetQuery().GetStatementType();
			// Only INSERT, UPDATE and DELETE are prepared on the server; any other statement type
			// returns null and is run from its SQL text by ExecuteQuery.
			if ((type == StatementType.INSERT || type == StatementType.UPDATE || type == StatementType.DELETE))
			{
				// Prepare
				String sql = query.GetQuery().GetOriginal();
				try
				{
					QueryContext ms = new QueryContext(sql, 1, this.connection);
					resultSet = ms.Prepare();
				}
				catch (SerializationException e) { throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e)); }
			}

			return resultSet;
		}

		/// <summary>
		/// Executes the passed query.
		/// </summary>
		public IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int resultSetType)
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}
	
			MySqlClientConnection dbManager = null;
	        // When the flag is set, each call opens a fresh cacheable connection with its settings
	        // applied; otherwise the shared connection is used. Only the plain-SQL path below runs
	        // on dbManager.
	        if (this.connection.GetStateFlag())
	        {
				dbManager = CreateConnection(this, true);
		        dbManager.ApplyConnectionSettings();
	        }
	        else
	        {
	        	dbManager = this.connection;
	        }

			// When a previously prepared result is found, the result will be re-used
			if (query.IsPrepared())
			{
				MySqlResultSet preparedResult = (MySqlResultSet)query.GetPreparedResult();
				if (preparedResult != null)
				{
					bool isInsert = (query.GetQuery().GetInsert() != null);
					ColumnInfo[] columns = preparedResult.GetColumnInfos();
					MySqlResultSchema resultSet = (MySqlResultSchema)this.ExecutePreparedStatement(preparedResult.GetPosition(), parameters, (isInsert) ? query.GetQuery().GetInsert().GetTable() : null, columns);
					// On the first insert with a generated id, the loaded columns are stored on
					// the prepared result so later executions pass them in and skip the GetColumns
					// lookup.
					if (isInsert && columns == null && resultSet != null)
					{
						preparedResult.SetColumnInfos(resultSet.K());
					}

					return resultSet;
				}
			}

			String sql = query.GetQuery().GetOriginal();

			// Without a parsed statement the original SQL text is run as given; with one, the
			// result type decides how the SQL is rebuilt.
			if (query.GetQuery().GetStatement() != null)
			{
				if (resultSetType == ResultSetTypes.TYPE_EMPTY)
				{
					SqlBuilder builder = SqlBuilder.CreateBuilder("MySQL");
					builder.SetStatement(query.GetQuery().GetStatement());
					// The condition 0 = 1 matches no rows, so the query returns its columns with
					// an empty result.
					builder.SetCriteria(new SqlCriteria(new SqlValueExpression(SqlValueType.NUMBER, "0"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.NUMBER, "1")));
					sql = builder.Build();
				}
				else if (resultSetType == ResultSetTypes.TYPE_COUNT)
				{
					SqlBuilder builder = SqlBuilder.CreateBuilder("MySQL");
					builder.SetStatement(query.GetQuery().GetStatement());
					// Limits the rebuilt statement to one row.
					builder.SetLimitOrTop(new SqlValueExpression(SqlValueType.NUMBER, "1"), null);
					sql = builder.Build();
				}
				else if (SecurityHelpers.ParseBool(this.dataConnection.GetConnectionProperty("QueryPassthrough"), false))
				{
						sql = query.GetQuery().GetOriginal();
				}
				else
				{
					// The default rebuilds the parsed statement in MySQL syntax.
					SqlBuilder builder = SqlBuilder.CreateBuilder("MySQL");
					builder.SetStatement(query.GetQuery().GetStatement());
					sql = builder.Build();
				}
			}
			
			try 
			{
				if (!query.GetQuery().IsStoredProcedure())
				{
					QueryContext ms = new QueryContext(sql, 1, dbManager);
					this.BindParameters(ms, parameters);
					StatementType type = query.GetQuery().GetStatementType();
					// Inserts run through ExecuteQuery so the reply gives both the affected row
					// count and the generated id.
					if (type == StatementType.INSERT)
					{
						MySqlResultSet dr = ms.ExecuteQuery();
						
						int affectedRows = dr.GetRowsAffected();
						String lastInsertId = null;
						if (dr.GetLastInsertId() != null)
						{
							lastInsertId = dr.GetLastInsertId().ToString();
						}
						
						ColumnInfoSet columns = null;
						// The table's columns are loaded only when a generated id exists and the
						// statement has an insert target, so inserts without an id skip the
						// lookup.
						if (lastInsertId != null && query.GetQuery().GetInsert() != null)
						{
							SqlTable table = query.GetQuery().GetInsert().GetTable();
							columns = new ColumnInfoSet(this.dataConnection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName()));
						}

						return new MySqlResultSchema(affectedRows, columns, lastInsertId);
					}
					else if ((type == StatementType.UPDATE) || (type == StatementType.DELETE) || IsSetupStatement(query))
					{
						int affectedRows = ms.ExecuteUpdate();
						return new MySqlResultSchema(affectedRows);
					}
					else 
					{
						ms.SetStatementType(type);
						return ms.ExecuteQuery();
					}
				}
				else if (query.GetQuery().IsStoredProcedure() && query.GetQuery().GetStatement() != null)
				{
					// A parsed procedure call takes the procedure from the statement's table and
					// is run on the shared connection; the 4 passed to QueryContext here differs
					// from the 1 used for plain SQL.
					SqlTable table = query.GetQuery().GetStatement().GetTable();
					QueryContext ms = new QueryContext(table.GetFullName('`'), 4, this.connection);
					ObjectList<StatementParameter> parameterInfos = this.connection.GetProcedureParameters(table, "PROCEDURE");
					int parameterCount = (parameterInfos == null ? 0 : parameterInfos.GetCount());
					int statementParamCount = (parameters == null ? 0 : parameters.Size());
					// The supplied values must match the procedure's declared parameters one for
					// one: a procedure with 3 parameters called with 2 values throws before
					// anything is sent.
					if (parameterCount != statementParamCount)
					{
						throw new SerializationException("DataContext", "The number of parameter names and values do not match.");
					}
	
					this.BindProcedureParameters(ms, parameterInfos, parameters);
					return ms.ExecuteQuery();
				}
				else
				{
					// Without a parsed statement the procedure name is taken from the raw SQL
					// text, such as a {CALL ...} form, with the same count check.
					SqlTable procedureTable = this.GetCallStatementSqlTable(sql);
					QueryContext ms = new QueryContext(procedureTable.GetFullName('`'), 4, this.connection);
					ObjectList<StatementParameter> parameterInfos = this.connection.GetProcedureParameters(procedureTable, "PROCEDURE");
					int parameterCount = (parameterInfos == null ? 0 : parameterInfos.GetCount());
					int statementParamCount = (parameters == null ? 0 : parameters.Size());
					if (parameterCount != statementParamCount)
					{
						throw new SerializationException("DataContext", "The number of parameter names and values do not match.");
					}
	
					this.BindProcedureParameters(ms, parameterInfos, parameters);
					return ms.ExecuteQuery();
				}
			} 
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}

		/// <summary> 
		/// Tests the connection. If the test fails an exception is thrown.
		/// </summary>
		public void TestConnection()
		{
			MySqlClientConnection dbManager = null;
			try 
			{
				// Uses a separate, non-cacheable connection and closes it in finally, so testing
				// never touches this.connection.
				dbManager = CreateConnection(this, false);
				dbManager.ApplyConnectionSettings();
			} 
			finally 
			{
				if (dbManager != null) {dbManager.Close();}
			}
		}

		/// <summary>
		/// Connects to the specified resource.
		/// </summary>
		public void Connect()
		{
			// Calling Connect twice without Disconnect throws rather than replacing the open
			// connection.
			if (this.connection != null)
			{
				throw new SerializationException("DataContext", "The connection is already open.");
			}

			try 
			{
				this.connection = CreateConnection(this, false);
				this.connection.ApplyConnectionSettings();
			} 
			catch(SerializationException e)
			{
				// A partly opened connection is closed if applying its settings fails, and the
				// field is cleared so Connect can be called again.
				if (this.connection != null) {this.connection.Close();}
				this.connection = null;
				throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));
			}
		}

		/// <summary>
		/// Disconnects the specified resource.
		/// </summary>
		public void Disconnect()
		{
			// Safe to call when not connected; the field is cleared either way so Connect can run
			// again.
			if (this.connection != null)
			{
				this.connection.Close();
			}
			this.connection = null;
		}

		public IDataAccess GetNext()
		{
			IDataAccess dataAccess = null;
			return dataAccess;
		}

		/*
		 * Batch Operations
		 * --------------------------------------------------------------------------
		 */

		/// <summary>
		/// Add SQL statement to the batch.
		/// </summary>
		public void AddBatch(SqlParser parser)
		{
			AddBatch(parser, null);
		}

		/// <summary>
		/// Add SQL statement to the batch.
		/// </summary>
		public void AddBatch(SqlParser parser, QueryParameterCollection parameters)
		{
			// The queue is created on the first call and reused after ClearBatch, which empties it
			// without discarding it.
			if (this.batchEntries == null)
			{
				this.batchEntries = new ParameterCollection<ResponseReader>();
			}

			// Only the last entry is compared, so statements A, A, B give two entries (A with 2
			// sets, B with 1), while A, B, A gives three.
			ResponseReader record = (this.batchEntries.GetCount() > 0) ? this.batchEntries.GetAt(this.batchEntries.GetCount() - 1) : null;
			SqlParser lastParser = (record == null) ? null : record.GetParser();

			if (lastParser == null || !SecurityHelpers.MatchesWildcard(lastParser.GetOriginal(), parser.GetOriginal()))
			{
				SqlBuilder builder = SqlBuilder.CreateBuilder("MySQL");
				RebuildOptions options = RebuildOptions.MySQL.Clone();
				// The statement is rebuilt in MySQL syntax with "?" as the parameter marker and
				// prepared once for all parameter sets added to this entry.
				options.SetParaNamePattern("?");
				builder.SetBuildOptions(options);
				String sql = builder.Build(parser.GetStatement());

				QueryContext ms = new QueryContext(sql, 1, this.connection);
				record = new ResponseReader(ms, parser);
				this.batchEntries.Add(record);
			}

			// A null parameter collection is still recorded as a set, so AddBatch(parser) counts
			// as one execution.
			record.AddParameterSet(parameters);
			this.batchCount++;
		}

		/// <summary>
		/// Clears the batch.
		/// </summary>
		public void ClearBatch()
		{
			if (this.batchEntries == null)
			{
				return;
			}
			else
			{
				this.batchEntries.Clear();
				this.batchCount = 0;
			}
		}

		/// <summary>
		/// Execute SQL Batch statement.
		/// </summary>
		/// <returns></returns>
		public Int32[] ExecuteBatch()
		{
			// Before any AddBatch call the result is an empty array; an existing but cleared queue
			// also gives an empty array.
			if (this.batchEntries == null)
			{
				return new Int32[0];
			}

			try 
			{
				foreach(ResponseReader batch in this.batchEntries)
				{
					QueryContext statement = batch.GetStatement();
					// Parameters are cleared before each entry runs its stored parameter sets; the
					// first SerializationException stops the loop and is rewrapped.
					statement.ClearParameters();
					statement.ExecuteBatch(batch);
				}
			} 
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}

			// Flattens the update counts in the order the sets were added: entries A with 2 sets
			// and B with 1 give [A0, A1, B0], sized by batchCount.
			int idx = 0;
			int[] result = new int[this.batchCount];
			ResponseReader record;
			for (int batchIndex = 0 ; batchIndex < this.batchEntries.GetCount() ; batchIndex++)
			{
				record = this.batchEntries.GetAt(batchIndex);
				for (int i = 0 ; i < record.GetParameterSetCount() ; i++)
				{
					result[idx + i] = record.GetUpdateCount(i);
				}
				idx += record.GetParameterSetCount();
			}

			return result;
		}

		/// <summary>
		/// Returns the affected rows for the specified batch.
		/// </summary>
		public Int32 GetBatchAffectedRows(Int32 index)
		{
			if (this.batchEntries == null)
			{
				return 0;
			}

			// Maps a flat index onto an entry: with entries of 2 and 1 sets, index 2 skips the
			// first entry (2 - 2 = 0) and reads set 0 of the second. Out-of-range indexes give 0.
			if (index > -1 && index < this.batchCount)
			{
				int i = 0;
				int num = index;
				while (i < this.batchEntries.GetCount())
				{
					if (num < this.batchEntries.GetAt(i).GetParameterSetCount())
					{
						return this.batchEntries.GetAt(i).GetUpdateCount(num);
					}
					num -= this.batchEntries.GetAt(i).GetParameterSetCount();
					i++;
				}
			}

			return 0;
		}

		/// <summary>
		/// Returns the error generated by the specified batch.
		/// </summary>
		/// <param name="index"></param>
		/// <returns></returns>
		public System.Exception GetBatchError(Int32 index)
		{
			if (this.batchEntries == null)
			{
				return null;
			}

			// Uses the same flat-index walk as GetBatchAffectedRows; indexes outside 0 to
			// batchCount - 1 return null.
			if (index > -1 && index < this.batchCount)
			{
				int i = 0;
				int item = index;
				while (i < this.batchEntries.GetCount())
				{
					if (item < this.batchEntries.GetAt(i).GetParameterSetCount())
					{
						return this.batchEntries.GetAt(i).GetError(item);
					}
					item -= this.batchEntries.GetAt(i).GetParameterSetCount();
					i++;
				}
			}

			return null;
		}
		
		/// <summary>
		/// Gets the number of batches in the batch queue.
		/// </summary>
		/// <returns></returns>
		public int GetBatchCount()
		{
			// Counts parameter sets added since the last ClearBatch, not distinct statements.
			return this.batchCount;
		}

		/// <summary>
		/// Returns the data connection.
		/// </summary>
		/// <returns></returns>
		private IDataConnection GetDataConnection()
		{
			return this.dataConnection;
		}

		private CatalogInfo[] GetCatalogs_Internal()
		{
			if (this.connection == null)
			{
				throw new SerializationException("DataContext", "The connection is not open.");
			}

			// SHOW DATABASES returns one database name per row in column 0; these names become
			// catalogs, or schemas through GetSchemas.
			QueryContext ms = new QueryContext("SHOW DATABASES", 1, this.connection);

			try 
			{
				MySqlResultSet dr = ms.ExecuteQuery();
				ParameterCollection<String> catalogNames = new ParameterCollection<String>(); 
						
				String d;
				while (dr.Next())
				{
					d = (String)dr.GetValue(0, SqlValueType.STRING);
					catalogNames.Add(d);		
				}
		
				return CatalogInfo.Build(catalogNames.ToArray(typeof(String)));
			} 
			catch(SerializationException e) {throw new SerializationException("DataContext", CryptoWrapException.GetMessage(e));}
		}

		/// <summary>
		/// Executes the prepared statement and returns its result.
		/// </summary>
		private IResultSet ExecutePreparedStatement(Int32 fieldCount, QueryParameterCollection parameters, SqlTable table, ColumnInfo[] columns)
		{
			// Sends the execute request directly through the session's messenger instead of a
			// QueryContext, encoding parameters with the session's result encoding.
			CharsetMap c = this.connection.GetSession();
			MySqlMessenger clientPacket = c.GetMessenger();

			BinaryWriterBase packet = new MemoryBinaryWriter();

			try 
			{
				PacketParser.WriteExecute(packet, fieldCount, parameters, c.GetResultEncoding());
				
				byte[] packetData = PacketParser.FramePacket(packet.ToArray(), 0);
				ResponsePackets preparedStmtPacket = clientPacket.SendRequest(packetData, true);
	
				// A missing reply is reported as a SerializationException with the Statement
				// source.
				if (preparedStmtPacket == null)
				{
					throw new SerializationException("Statement", "No expected response packet from server.");
				}
	
				byte[] data = preparedStmtPacket.ReadNext(true);
				// Only the first packet of the reply is read: a field count of 0 is parsed as an
				// OK packet and 255 as an error packet; any other value ends with a null result.
				Int32 type = PacketParser.GetFieldCount(data);
				if (type == 0)
				{
					OkPacket sqlOkPacket = PacketParser.ReadOkPacket(new ByteArrayReader(data), c.GetServerCapabilities(), c.GetClientEncoding());
	
					// Only a positive generated id carries columns and the id; otherwise just the
					// affected row count is returned.
					if (sqlOkPacket.GetLastInsertId() > 0)
					{
						// Columns are loaded through the data connection only when an insert
						// target is known and the caller has none cached.
						if (table != null && columns == null)
						{
							// Automatically load columns
							columns = this.dataConnection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
						}
						return new MySqlResultSchema(sqlOkPacket.GetAffectedRows(), (columns == null) ? null : new ColumnInfoSet(columns), "" + sqlOkPacket.GetLastInsertId());
					}
					else
					{
						return new MySqlResultSchema(sqlOkPacket.GetAffectedRows());
					}
				}
				else if (type == 255)
				{
					ErrorPacket sqlErrPacket = PacketParser.ReadErrorPacket(new ByteArrayReader(data), c.GetServerCapabilities(), c.GetClientEncoding());
					// This one server error code is raised as ServerException; every other error
					// packet becomes a SerializationException with its display text.
					if (sqlErrPacket.GetErrorCode() == 1053)
					{
						throw new ServerException("Statement", sqlErrPacket.GetMessage());
					}
					else
					{
						throw new SerializationException("Statement", sqlErrPacket.ToDisplayString());
					}
				}
			} 
			catch(SerializationException e) {throw new SerializationException("Statement", SecurityHelpers.GetMessage(e));}

			return null;
		}

		private void BindParameters(QueryContext ms, QueryParameterCollection parameters)
		{
			if (parameters != null)
			{
				foreach(QueryParameter p in parameters)
				{
					// A return-value parameter is registered as output and gets no value; every
					// other parameter is bound with a MySQL field type chosen from its data type.
					if (p.GetDirection() == QueryParameter.RETURN_VALUE)
					{
						ms.AddOutputParameter(p.GetName());
					}
					else
					{
						String sa = p.GetValueAsString();
						int fieldType = FieldType.UNDEFINED;

						// A null value keeps FieldType.UNDEFINED and is bound as null.
						if (sa != null)
						{
							int dataType = p.GetDataType();
							if (dataType == SqlValueType.BOOLEAN)
							{
								fieldType = FieldType.BIT;
							}
							else if (dataType == SqlValueType.BYTE)
							{
								fieldType = FieldType.BYTE;
							}
							else if (dataType == SqlValueType.SHORT)
							{
								fieldType = FieldType.SMALLINT;
							}
							else if (dataType == SqlValueType.INTEGER)
							{
								fieldType = FieldType.INT;
							}
							else if (dataType == SqlValueType.LONG)
							{
								fieldType = FieldType.BIGINT;
							}
							else if (dataType == SqlValueType.DATE)
							{
								// Dates are bound untyped but reformatted, so any text
								// DateTimeHelper can parse is sent as "yyyy-MM-dd HH:mm:ss".
								sa = DateTimeHelper.Parse(sa).Format("yyyy-MM-dd HH:mm:ss");
							}
							else if (dataType == SqlValueType.BLOB || dataType == SqlValueType.CLOB)
							{
								fieldType = FieldType.BLOB;
								// Binary and character large objects are wrapped in MySQL's X'...'
								// literal form and typed as BLOB.
								sa = "X'" + sa + "'";
							}
						}

						ms.BindParameter(p.GetName(), fieldType, sa);
					}
				}
			}
		}

		private void BindProcedureParameters(QueryContext ms, ObjectList<StatementParameter> callableStatementParameters, QueryParameterCollection parameters)
		{
			if (parameters != null)
			{
				// Relies on the caller's check that both lists have the same length, since
				// supplied parameters are read by the procedure's parameter count.
				int count = (callableStatementParameters == null) ? 0 : callableStatementParameters.GetCount();
				MultiValueMap<String, int> paramName2Index = new MultiValueMap<String, int>();
				for (int i = 0 ; i < count ; i++)
				{
					String name = parameters.Get(i).GetName();
					// Keys are upper-cased so names match without regard to case; a later
					// duplicate name is stored under the same key.
					paramName2Index.Put(name.ToUpper(), i);
				}

				int index;
				for (index = 0 ; index < count ; index++)
				{
					StatementParameter info = callableStatementParameters.GetAt(index);
					// Direction 2 parameters are only registered as outputs, and the supplied
					// value at that position is not read.
					if (info.GetDirection() == 2)
					{
						ms.AddOutputParameter(info.GetName());
					}
					else
					{
						String paramName = info.GetName();
						// Values are matched by name first and by position otherwise: a procedure
						// (a, b) called with [B=5, A=7] gets a = 7 and b = 5.
						int spIndex = index;
						if (paramName2Index != null && paramName2Index.ContainsKey(paramName.ToUpper()))
						{
							spIndex = paramName2Index.Get(paramName.ToUpper());
						}
						QueryParameter param = parameters.Get(spIndex);
						String val = param.GetValueAsString();
						int fieldType = FieldType.UNDEFINED;

						if (val != null)
						{
							// The field type comes from the procedure's declared type name, not
							// from the supplied value's data type as in BindParameters.
							String dataType = info.GetTypeName();
							if (PathHelpers.EqualsIgnoreCase(dataType, "BOOLEAN"))
							{
								fieldType = FieldType.BIT;
							}
							else if (PathHelpers.EqualsIgnoreCase(dataType, "DATETIME"))
							{
								val = DateTimeHelper.Parse(val).Format("yyyy-MM-dd HH:mm:ss");
							}
						}

						// An INOUT parameter (direction 3) keeps its direction, so the call passes its
						// value in and reads it back.
						ms.BindParameter(info.GetName(), fieldType, val, info.GetDirection());
					}
				}
			}
		}

		/// <summary>
		/// Creates the client connection from the connection properties.
		/// </summary>
		private static MySqlClientConnection CreateConnection(MySqlDataAccess me, bool cacheable)
		{
			IDataConnection dataConnection = me.GetDataConnection();

			String hostName = dataConnection.GetConnectionProperty("server");

			if (SecurityHelpers.IsNullOrEmpty(hostName))
			{
				hostName = dataConnection.GetConnectionProperty("host");
			}

			if (SecurityHelpers.IsNullOrEmpty(hostName))
			{
				hostName = "127.0.0.1";
			}

			int port = SecurityHelpers.ParseInt(dataConnection.GetConnectionProperty("port"), 3306);
			String schemaName = dataConnection.GetConnectionProperty("database");
			String userName = dataConnection.GetConnectionProperty("user");
			String password = dataConnection.GetConnectionProperty("password");
			Boolean useSSH = SecurityHelpers.ParseBool(dataConnection.GetConnectionProperty("UseSSH"), false);
			String sshHostName = dataConnection.GetConnectionProperty("SSHServer");
			Int32 sshPort = SecurityHelpers.ParseInt(dataConnection.GetConnectionProperty("SSHPort"), 22);
			String sshUserName = dataConnection.GetConnectionProperty("SSHUser");
			String sshPassword = dataConnection.GetConnectionProperty("SSHPassword");
			String sshFingerPrint = dataConnection.GetConnectionProperty("SSHServerFingerPrint");
			MySqlClientConnection dbManager = new MySqlClientConnection(dataConnection, hostName, port, schemaName, userName, password, useSSH,
				sshHostName, sshPort, sshUserName, sshPassword, sshFingerPrint, cacheable);

			// Every connection property, including those read above, is also passed to SetOption,
			// so settings not listed here still reach the client connection.
			foreach (String propertyName in dataConnection.ListConnectionPropertyNames())
			{
				dbManager.SetOption(propertyName, dataConnection.GetConnectionProperty(propertyName));
			}

			return dbManager;
		}

		// Extracts the schema and procedure names, using the current database
		// as the default schema.

		private SqlTable GetCallStatementSqlTable(String sql)
		{
			SqlTokenizer tokenizer = new SqlTokenizer(sql);
			
			// skip the opening curly brace
			SqlToken token = tokenizer.LookaheadToken2();
			// Lookahead lets the brace and CALL keyword be skipped only when present, so both
			// "{CALL db.proc(?)}" and "db.proc(?)" are read the same way.
			if(token.Equals("{"))
			{
				tokenizer.NextToken();
				token = tokenizer.LookaheadToken2();
			}
			
			// skip the opening "CALL"
			if(token.Equals("CALL"))
				tokenizer.NextToken();
			
			String[] names = SqlTableParser.y(tokenizer);
            // Names element 1 is preferred as the schema, falling back to element 0, and element 2
            // is the procedure; with no schema the current database is used.
            String schemaName = names[1] != null ? names[1] : names[0];
            String spName = names[2];
            if (schemaName == null)
            {
                schemaName = this.connection.GetDatabaseName();
            }
            return new SqlTable(schemaName, null, spName);
        }

        private bool IsSetupStatement(SQLQuery query)
		{
			if (query != null && (query.GetQuery() != null))
			{
				// A statement counts as setup when its first token is SET; a tokenizer failure is
				// swallowed and counts as not setup.
				SqlTokenizer tokenizer = new SqlTokenizer(query.GetQuery().GetOriginal());
				try 
				{
					if (tokenizer.NextToken().Value.Equals("SET"))
					{
						return true;
					}
				} 
				catch(System.Exception) {}
			}

			return false;
		}

		private static String EscapeLiteral(String value)
		{
			if (value == null)
			{
				return null;
			}

			// Doubles backslashes and single quotes so a value fits inside a quoted literal:
			// O'Brien\x becomes O''Brien\\x; null stays null.
			return value.Replace("\\", "\\\\").Replace("'", "''");
		}

		public IResultSet GetRelationalCatalogs(String database) { IResultSet resultSet = null; return resultSet; }
		public IResultSet GetRelationalUsers(String database) { IResultSet resultSet = null; return resultSet; }

		public ForeignKeyInfo[] GetForeignKeys(String catalog, String schema, String table, int relation)
		{
			ForeignKeyCollector keyLinkedList = new ForeignKeyCollector();
			String query = null;
			// Relation 2 lists keys by the table they reference; any other value lists the given
			// table's own foreign keys, leaving out the PRIMARY constraint and rows without a
			// referenced table.
			if (relation == 2)
			{
				query = "SELECT \n    TABLE_SCHEMA AS PKTABLE_CAT,\n    'def' AS PKTABLE_SCHEM,\n    REFERENCED_TABLE_NAME AS PKTABLE_NAME,\n    REFERENCED_COLUMN_NAME AS PKCOLUMN_NAME,\n    TABLE_SCHEMA AS FKTABLE_CAT,\n    'def' AS FKTABLE_SCHEM,\n    TABLE_NAME AS FKTABLE_NAME,\n    COLUMN_NAME AS FKCOLUMN_NAME,\n    ORDINAL_POSITION AS KEY_SEQ,\n    0 AS UPDATE_RULE,\n    3 AS UPDATE_RULE,\n    CONSTRAINT_NAME AS FK_NAME,\n    7 AS DEFERRABILITY\nFROM\n    information_schema.KEY_COLUMN_USAGE\nWHERE\n    (TABLE_SCHEMA = {0} OR {0} IS NULL)\n        AND (REFERENCED_TABLE_NAME = {1} OR {1} IS NULL)";
			}
			else
			{
				query = "SELECT \n    TABLE_SCHEMA AS PKTABLE_CAT,\n    'def' AS PKTABLE_SCHEM,\n    REFERENCED_TABLE_NAME AS PKTABLE_NAME,\n    REFERENCED_COLUMN_NAME AS PKCOLUMN_NAME,\n    TABLE_SCHEMA AS FKTABLE_CAT,\n    'def' AS FKTABLE_SCHEM,\n    TABLE_NAME AS FKTABLE_NAME,\n    COLUMN_NAME AS FKCOLUMN_NAME,\n    ORDINAL_POSITION AS KEY_SEQ,\n    0 AS UPDATE_RULE,\n    3 AS UPDATE_RULE,\n    CONSTRAINT_NAME AS FK_NAME,\n    7 AS DEFERRABILITY\nFROM\n    information_schema.KEY_COLUMN_USAGE\nWHERE\n    (TABLE_SCHEMA = {0}\n        OR {0} IS NULL)\n        AND (TABLE_NAME = {1} OR {1} IS NULL)\n        AND CONSTRAINT_NAME != 'PRIMARY'\n        AND REFERENCED_TABLE_NAME IS NOT NULL";
			}

			// No fallback to the current database applies here, so a null schema or table becomes
			// NULL in the query, the "OR NULL IS NULL" branch matches every row, and that filter
			// drops.
			String schemaName = ProtocolHelper.IsEnabled ? schema : catalog;
			QueryContext statement = new QueryContext(SecurityHelpers.FormatTemplate(query, new String[] { (schemaName == null ? "NULL" : "'" + EscapeLiteral(schemaName) + "'"), (table == null ? "NULL" : "'" + EscapeLiteral(table) + "'") }), 1, this.connection);
			MySqlResultSet resultSet = statement.ExecuteQuery();
					
			while (resultSet.Next())
			{
				String pkName = null;
				// Values are read by position in the SELECT: 0 and 4 are the table databases, 2
				// and 3 the referenced table and column, 6 and 7 the referencing table and column,
				// 11 the constraint name.
				String pkTabCat = (String)resultSet.ReadColumnValue(0, SqlValueType.STRING);
				String fkName = null;
				String fkTabCat = (String)resultSet.ReadColumnValue(4, SqlValueType.STRING);
				String pkTabName = (String)resultSet.ReadColumnValue(2, SqlValueType.STRING);
				String pkColName = (String)resultSet.ReadColumnValue(3, SqlValueType.STRING);
				String fkTabName = (String)resultSet.ReadColumnValue(6, SqlValueType.STRING);
				String fkColName = (String)resultSet.ReadColumnValue(7, SqlValueType.STRING);
				String pkConstraintName = null;
				String fkConstraintName = (String)resultSet.ReadColumnValue(11, SqlValueType.STRING);
				// Deferrability is fixed at 7, the constant the query selects, and the primary-key
				// and foreign-key name slots stay null.
				int fkDeferrability = 7;

				ForeignKeyInfo keyInfo = new ForeignKeyInfo(pkName, pkTabCat, pkTabName, pkColName, fkName, fkTabCat, 
				fkTabName, fkColName, pkConstraintName, fkConstraintName, fkDeferrability);
				keyLinkedList.Add(keyInfo);
			}

			// Closed after the loop finishes; an exception while reading rows skips this close.
			resultSet.Close();

			return keyLinkedList.ToArray();
		}
	}
}
