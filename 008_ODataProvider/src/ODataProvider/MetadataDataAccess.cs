/*
 * Answers SELECT queries against a fixed set of metadata tables such as sys_tables,
 * sys_tablecolumns, sys_procedures, sys_connection_props and sys_sqlinfo, and hands back the rows
 * as a MetadataResultSet. GetColumns maps a table name to its column layout. The layouts are built
 * once, stored in static fields under the shared syncRoot lock, and reused by every instance.
 * ExecuteQuery first asks GetColumns for the layout, then pulls name filters and flags out of the
 * WHERE criteria and dispatches on the table name to one row builder. Each builder asks the
 * connection for catalogs, tables, columns, keys, procedures or status and writes each item as a
 * row of named string values. Name filters are held in instance fields between ExecuteQuery and
 * the builders. Optional override lists read from configuration add extra columns, and their
 * values come from each item's extra info.
 */
using System;
using System.Linq;
using System.Data;
using EvdeFen.Sql;
using ResultRow = ODataProvider.PropertyBag;
using IRowBuilder = ODataProvider.ArgumentWrapper;

namespace ODataProvider {
	/// <summary>
	/// Works fully only over the connection type its constructor and SetConnection cast to. With
	/// any other connection the connection field stays null, and GetDbOption, ExecuteQuery and
	/// every row builder dereference it.
	/// </summary>
	internal class MetadataDataAccess : EvdeFen.Sql.ProxyIDataAccess, EvdeFen.Sql.IQueryEvaluation {

		/// <summary>
		/// Column layouts, one per metadata table, shared by all instances. Each stays null until
		/// its Get...Columns method first runs under syncRoot, and it is then reused for the life
		/// of the process. Column positions come from a running counter, so the order of the Add
		/// calls is the ordinal order reported to callers.
		/// </summary>
		private static ValueList<EvdeFen.Sql.ColumnInfo> catalogColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> schemaColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> tablesViewsColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> tableColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> viewColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> tableColumnColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> viewColumnColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> procedureColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> procedureParameterColumns;
		/// <summary>
		/// The key column and foreign key layouts are built with identical column lists.
		/// GetKeyColumnRows merges primary and foreign key rows, so both kinds of row share one
		/// shape.
		/// </summary>
		private static ValueList<EvdeFen.Sql.ColumnInfo> keyColumnColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> foreignKeyColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> connectionPropColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> sqlInfoColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> queryStatsColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> syncStatusColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> identityColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> indexColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> optionColumns;
		private static ValueList<EvdeFen.Sql.ColumnInfo> informationColumns;
		/// <summary>
		/// Maps each lower-cased sys_tablesviews column name to its position. It is filled in
		/// GetTablesViewsColumns at the same time as the layout. GetTablesViewsRows reads it for
		/// every row, so that builder needs the layout to have been built first. ExecuteQuery does
		/// this by calling GetColumns before dispatching.
		/// </summary>
		private static ColumnIndexMap tablesViewsColumnIndex;
		/// <summary>
		/// Custom column overrides, each pairing an output column name with a source key into an
		/// item's extra info. Each list stays null until its Load method runs. After that it is
		/// never null, because LoadCustomColumns returns an empty list when the configuration has
		/// no entry.
		/// </summary>
		private static ValueList<ColumnOverride> customTableColumns;
		private static ValueList<ColumnOverride> customViewColumns;
		private static ValueList<ColumnOverride> customTables;
		private static ValueList<ColumnOverride> customViews;
		/// <summary>
		/// The table overrides followed by the view overrides. It gives sys_tablesviews its extra
		/// columns in the same order that GetTablesViewsRows writes their values.
		/// </summary>
		private static ValueList<ColumnOverride> customTablesViews;
		private static ValueList<ColumnOverride> customCatalogs;

		/// <summary>
		/// Raw filter text taken from the WHERE clause by the most recent ExecuteQuery call, read
		/// with the operator ignored. The row builders read these fields to decide whether a
		/// listing needs narrowing again by pattern. A builder therefore sees whatever ExecuteQuery
		/// last stored, and the procedure filter is only refreshed for the two procedure tables.
		/// </summary>
		private string schemaNameFilter;
		private string tableNameFilter;
		private string columnNameFilter;
		private string procedureNameFilter;
		private SharePointConnection2 connection;
		/// <summary>
		/// Taken from the connection once in the constructor. SetConnection swaps the connection
		/// but does not refresh this extension. When it is null, GetColumnRows falls back to
		/// TypeNameMapper for type names.
		/// </summary>
		private EvdeFen.Sql.IDataTypeExtension dataTypeExtension;

		public MetadataDataAccess(EvdeFen.Sql.IDataConnection conn) : base(conn, null) {
			if (conn is SharePointConnection2)
			{
				connection = (SharePointConnection2)conn;
				this.dataTypeExtension = connection.GetDataTypeExtension();
			}
		}

		/// <summary>
		/// Replaces the connection only when the new one is of the cast type. Any other connection
		/// is ignored and the previous one stays in use, together with the data type extension
		/// captured at construction.
		/// </summary>
		public void SetConnection(IDataConnection conn) {
			if (conn is SharePointConnection2) 
			{
				connection = (SharePointConnection2)conn;
			}
		}

		/// <summary>
		/// Builds a new MetadataTablesEvaluation for every query. Whether the query can be run is
		/// decided inside that object, not here.
		/// </summary>
		public EvdeFen.Sql.IQueryEvaluationResult CanExecute(EvdeFen.Sql.SQLQuery query) {
			return new MetadataTablesEvaluation(query);
		}
		
		public EvdeFen.Sql.IDataConnection GetConnection() {
			return connection;
		}

		/// <summary>
		/// Delegates to the connection, so calling it on an instance built over another connection
		/// type dereferences a null field.
		/// </summary>
		public override EvdeFen.Sql.DbOption GetDbOption() {
			return connection.GetDbOptionBuilder();
		}
		
		/// <summary>
		/// The table to describe arrives in the third parameter. ExecuteQuery passes catalog,
		/// schema and name in that order, and the first two parameters are not consulted. For
		/// example, GetColumns(null, null, "SYS_TABLES") matches "sys_tables" case-insensitively.
		/// It returns the five fixed sys_tables columns plus one string column for each configured
		/// table override.
		/// </summary>
		public override EvdeFen.Sql.ColumnInfo[] GetColumns(string schemaName, string tableName, string tableType) 
		{
			ColumnCollection tableColumnList;
			if (StringHelper.EqualsIgnoreCase("sys_catalogs", tableType)) {
				tableColumnList = GetCatalogColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_schemas", tableType)) {
				tableColumnList = GetSchemaColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_tables", tableType)) {
				tableColumnList = GetTableColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_views", tableType)) {
				tableColumnList = GetViewColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_tablesviews", tableType)) {
				tableColumnList = GetTablesViewsColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_tablecolumns", tableType)) {
				tableColumnList = this.GetTableColumnColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_viewcolumns", tableType)) {
				tableColumnList = GetViewColumnColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_procedures", tableType)) {
				tableColumnList = GetProcedureColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_procedureparameters", tableType)) {
				tableColumnList = GetProcedureParameterColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_keycolumns", tableType)) {
				tableColumnList = GetKeyColumnColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_foreignkeys", tableType)) {
				tableColumnList = GetForeignKeyColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_connection_props", tableType) || StringHelper.EqualsIgnoreCase("sys_connection_properties", tableType)) {
				tableColumnList = GetConnectionPropColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_sqlinfo", tableType)) {
				tableColumnList = GetSqlInfoColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_querystats", tableType)) {
				tableColumnList = GetQueryStatsColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_syncstatus", tableType)) {
				tableColumnList = GetSyncStatusColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_identity", tableType)) {
				tableColumnList = GetIdentityColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_indexes", tableType)) {
				tableColumnList = GetIndexColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_options", tableType)) {
				tableColumnList = GetOptionColumns();
			} else if (StringHelper.EqualsIgnoreCase("sys_information", tableType)) {
				tableColumnList = GetInformationColumns();
			} else {
				// Any table type not listed here is reported as a missing table. Names are
				// compared through EqualsIgnoreCase, and sys_connection_props and sys_connection_properties
				// share one layout.
				throw new CompileException("", ErrorFactory2.Format("The table [{0}] does not exist.", tableType));
			}

			return tableColumnList.W();
		}


		/// <summary>
		/// Runs only SELECT statements, in four stages. It resolves the FROM table's layout and
		/// lets a visitor walk the statement. It reads the filter criteria. It dispatches on the
		/// statement's table name to a row builder. It wraps the rows in a MetadataResultSet. A
		/// table name that passes GetColumns but matches no branch below leaves the row list null,
		/// which becomes an empty result. A WHERE clause that evaluates to false or null does the
		/// same.
		/// </summary>
		public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection queryParams, int cursorType)
		{
			EvdeFen.Sql.SqlParser queryParser = query.GetQuery();
			// Any statement without a SELECT part, such as an INSERT aimed at a metadata table, is
			// rejected here with status 400 before any layout or listing work.
			if (queryParser.GetSelect() == null)
			{
				throw ExceptionFactory.CreateExceptionWithText(400, ErrorFactory2.Format("Only SELECT queries can be executed on metadata tables.", new object[0]));
			}
			EvdeFen.Sql.SqlQueryStatement select = queryParser.GetSelect();
			EvdeFen.Sql.SqlTable fromTable = select.GetTable();
			// Maps the lower-cased table name used in the statement to a resolver over that
			// table's layout. FormulaRegistry and MetadataQueryVisitor both receive this map, so
			// the statement's column references are checked against the metadata table's own
			// columns.
			StringDictionary<string, ColumnResolver> hashtable = new StringDictionary<string, ColumnResolver>();
			if (fromTable != null && !StringHelper.IsNullOrEmpty(fromTable.GetName()))
			{
				// An unknown table name throws a CompileException here, before the visitor runs
				// and before any connection listing is made. This call also builds the static
				// layout and loads the custom overrides that the row builders below read.
				EvdeFen.Sql.ColumnInfo[] columns = GetColumns(fromTable.GetCatalog(), fromTable.GetSchema(), fromTable.GetName());
				if (!StringHelper.IsNullOrEmpty(select.GetTableName()))
				{
					hashtable.O(select.GetTableName().ToLower(), new ColumnResolver(columns));
				}
				FormulaRegistry formulas = new FormulaRegistry(connection);
				formulas.BuildFromParser(queryParser, hashtable);
				MetadataQueryVisitor visitor = new MetadataQueryVisitor(connection, formulas, fromTable.GetCatalog(), fromTable.GetSchema(), fromTable.GetName(), hashtable);
				select.Accept(visitor);
			}
			// When ConnectionModes.a accepts the cursor type, an empty result set over the
			// statement is returned at once. No criteria are read and the connection is never
			// asked for metadata.
			if (ConnectionModes.a(cursorType))
			{
				return new MetadataResultSet(new ValueList<BuilderState>(), select, connection, (ResultOptions)null);
			}
			string columnName = null;
			string tableName = null;
			string schemaName = null;
			bool pseudoColumns = false;
			// Only a value that ToBool reads as true turns on pseudo column mode. False is the
			// fallback passed in, and in that mode the column builders return only pseudo columns.
			pseudoColumns = StringHelper.ToBool(this.GetCriteriaValue(select, "IsPseudoColumn", queryParams), false);
			string catalogName = this.GetCriteriaValue(select, "CatalogName", queryParams);
			// The three raw filters are read with ignoreOperator set to true, while the plain
			// values below use GetCriteriaValue, which passes false. The stored raw text lets the
			// row builders narrow a listing by pattern even when the name handed to the connection
			// is null.
			schemaNameFilter = this.ResolveCriteriaValue(select, "SchemaName", queryParams, true);
			tableNameFilter = this.ResolveCriteriaValue(select, "TableName", queryParams, true);
			columnNameFilter = this.ResolveCriteriaValue(select, "ColumnName", queryParams, true);
			TextBuilder stringBuilder = new TextBuilder();
			// With no raw filter the plain criteria value is used. Otherwise, when IsLikePattern reports true
			// the name passed to the listing stays null, and when it reports false the text IsLikePattern
			// wrote to the builder is used instead.
			if (schemaNameFilter == null)
			{
				schemaName = this.GetCriteriaValue(select, "SchemaName", queryParams);
			}
			else
			{
				// The same TextBuilder is passed to IsLikePattern for the schema, table, column and procedure
				// names. This relies on each call leaving only its own result in the builder
				// before ToString is read.
				schemaName = (StringHelper.IsLikePattern(schemaNameFilter, stringBuilder) ? null : stringBuilder.ToString());
			}

			if (tableNameFilter == null)
			{
				tableName = this.GetCriteriaValue(select, "TableName", queryParams);
			}
			else
			{
				tableName = (StringHelper.IsLikePattern(tableNameFilter, stringBuilder) ? null : stringBuilder.ToString());
			}

			if (columnNameFilter == null)
			{
				columnName = this.GetCriteriaValue(select, "ColumnName", queryParams);
			}
			else {
				columnName = (StringHelper.IsLikePattern(columnNameFilter, stringBuilder) ? null : stringBuilder.ToString());
			}
			// The whole WHERE clause is evaluated once. A result of null or of boolean false skips
			// every listing call, so a criterion that can never hold costs no round trip to the
			// connection.
			object obj = (select.GetCriteria() == null) ? null : select.GetCriteria().Evaluate();
			ValueList<BuilderState> rows = null;
			
			if(select.GetCriteria() != null && (obj == null || obj.Equals(false))) 
			{
				rows = null;
			}
			else if (StringHelper.EqualsIgnoreCase("sys_catalogs", select.GetTableName()))
			{
				// customCatalogs was loaded when GetColumns built the catalog layout above. That
				// is why the override columns written into each row line up with the layout's
				// extra columns.
				rows = GetCatalogRows(customCatalogs);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_schemas", select.GetTableName()))
			{
				rows = GetSchemaRows(catalogName);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_tables", select.GetTableName()))
			{
				// Every TableType value in the criteria is collected, for example each member of
				// an IN list, or null when there is none. That set is handed to the table listing
				// as the type filter.
				string[] tableTypes = this.GetCriteriaValues(select, "TableType", queryParams);
				rows = GetTableRows(catalogName, schemaName, tableName, tableTypes, customTables);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_views", select.GetTableName()))
			{
				rows = GetViewRows(catalogName, schemaName, tableName, customViews);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_tablesviews", select.GetTableName()))
			{
				rows = GetTablesViewsRows(catalogName, schemaName, tableName);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_tablecolumns", select.GetTableName()))
			{
				string isKeyText = this.GetCriteriaValue(select, "IsKey", queryParams);
				bool isKey = StringHelper.ToBool(isKeyText, false);
				// Type 3 asks GetColumnRows for primary key columns only and forces IsKey to
				// "true" on every row. Type 1 lists all columns. For example, WHERE IsKey = 'true'
				// yields type 3.
				int type = isKey ? 3 : 1;
				rows = this.GetColumnRows(catalogName, schemaName, tableName, columnName, type, pseudoColumns, customTableColumns);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_viewcolumns", select.GetTableName()))
			{
				string isKeyText = this.GetCriteriaValue(select, "IsKey", queryParams);
				bool isKey = StringHelper.ToBool(isKeyText, false);
				int type = isKey ? 3 : 1;
				rows = this.GetColumnRows(catalogName, schemaName, tableName, columnName, type, pseudoColumns, customViewColumns);
			}

			else if (StringHelper.EqualsIgnoreCase("sys_indexes", select.GetTableName()))
			{
				rows = GetIndexRows(catalogName, schemaName, tableName);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_procedures", select.GetTableName()))
			{
				// Catalog and schema are read again as plain criteria. The pattern-derived schema
				// name from above is not used for procedures. The procedure filter field takes the
				// plain value, read with the operator respected, unlike the other raw filters.
				catalogName = this.GetCriteriaValue(select, "CatalogName", queryParams);
				schemaName = this.GetCriteriaValue(select, "SchemaName", queryParams);
				string procedureName = this.GetCriteriaValue(select, "ProcedureName", queryParams);
				string pType = this.GetCriteriaValue(select, "ProcedureType", queryParams);
				procedureNameFilter = procedureName;
				procedureName = StringHelper.IsLikePattern(procedureNameFilter, stringBuilder) ? null : stringBuilder.ToString();
				rows = GetProcedureRows(catalogName, schemaName, procedureName, pType);
			}
			
			else if (StringHelper.EqualsIgnoreCase("sys_procedureparameters", select.GetTableName()))
			{
				catalogName = this.GetCriteriaValue(select, "CatalogName", queryParams);
				schemaName = this.GetCriteriaValue(select, "SchemaName", queryParams);
				string procedureName = this.GetCriteriaValue(select, "ProcedureName", queryParams);
				// Parameter names are filtered through the ColumnName criterion, because the
				// parameter rows expose the parameter name in a column called ColumnName.
				string parameterName = this.GetCriteriaValue(select, "ColumnName", queryParams);
				procedureNameFilter = procedureName;
				procedureName = StringHelper.IsLikePattern(procedureNameFilter, stringBuilder) ? null : stringBuilder.ToString();
				rows = this.GetProcedureParameterRows(catalogName, schemaName, procedureName, parameterName);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_keycolumns", select.GetTableName()))
			{
				// Selects the key listing: 4 when IsForeignKey is true, otherwise 3 when IsKey is
				// true, otherwise 2. In GetKeyColumnRows, 4 lists imported foreign keys, 3 lists
				// primary keys, and 2 lists both, with the primary keys first.
				string isKeyText = this.GetCriteriaValue(select, "IsForeignKey", queryParams);
				bool isForeignKey = StringHelper.ToBool(isKeyText, false);
				int type = 2;
				if (isForeignKey)
				{
					type = 4;
				}
				else
				{
					isKeyText = this.GetCriteriaValue(select, "IsKey", queryParams);
					bool isKey = StringHelper.ToBool(isKeyText, false);
					if (isKey)
					{
						type = 3;
					}
				}
				rows = this.GetKeyColumnRows(catalogName, schemaName, tableName, columnName, type, pseudoColumns, null);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_foreignkeys", select.GetTableName()))
			{
				// Defaults to 5, which lists imported foreign keys. Only a ForeignKeyType of
				// FOREIGNKEY_TYPE_EXPORT, compared case-insensitively, switches to 6 and the
				// exported listing. Any other text stays on imported keys.
				int type = 5;
				string foreignKeyType = this.GetCriteriaValue(select, "ForeignKeyType", queryParams);
				if (StringHelper.EqualsIgnoreCase("FOREIGNKEY_TYPE_EXPORT", foreignKeyType))
				{
					type = 6;
				}
				rows = this.GetForeignKeyRows(catalogName, schemaName, tableName, columnName, type, pseudoColumns, null);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_connection_props", select.GetTableName()) || StringHelper.EqualsIgnoreCase("sys_connection_properties", select.GetTableName()))
			{
				// Starts from the static property metadata and writes the current value into each
				// row whose lower-cased name appears in the connection's property list. Rows named
				// RTK, OAuthClientId or OAuthClientSecret are passed over, so they never receive a
				// value from the connection.
				ConnectionPropertyTable propertyTable = ConnectionProperties.GetPropertyMetadata();
				ValueList<string> propertyNames = connection.ListConnectionPropertyNames();
				for (int i = 0; i < propertyTable.e(); i++)
				{
					BuilderState propertyRow = propertyTable.h(i);
					string propertyName = StringHelper.ToLowerCase(propertyRow.GetValue("PropertyName"));
					if (StringHelper.e(propertyName, "RTK") || StringHelper.e(propertyName, "OAuthClientId") || StringHelper.e(propertyName, "OAuthClientSecret")) { continue; }
					if (propertyNames.Contains(propertyName))
					{
						propertyTable.h(i).PutValue("Value", connection.GetConnectionProperty(propertyName));
					}
				}
				// Every connection property whose lower-cased name starts with _persist_ is added
				// as an extra row. Names containing rtk, oauthclientid or oauthclientsecret are
				// left out. The values are handed over in a fixed positional order, so a change to
				// the property table's columns needs the same change to this list.
				for (int j = 0; j < propertyNames.G(); j++)
				{
					string sessionName = propertyNames.Cy(j).ToLower();
					if (sessionName.StartsWith("_persist_"))
					{
						if (sessionName.Contains("rtk") || sessionName.Contains("oauthclientid") || sessionName.Contains("oauthclientsecret")) { continue; }
						ValueList<string> values = new ValueList<string>();
						values.Add(sessionName);
						values.Add("This is a session property, used to save information about this connection.");
						values.Add("String");
						values.Add("");
						values.Add("");
						values.Add("Session");
						values.Add("false");
						values.Add(connection.GetConnectionProperty(sessionName));
						values.Add("True");
						values.Add("True");
						values.Add(sessionName);
                        propertyTable.e(values.O(), ConnectionPropertyTable.r);
					}
				}
				propertyTable.G();
				rows = propertyTable.h();
			}
			else if (StringHelper.EqualsIgnoreCase("sys_sqlinfo", select.GetTableName()))
			{
				// The whole WHERE node is passed on, because GetSqlInfoRows applies its own simple
				// filter to the rows it builds.
				rows = this.GetSqlInfoRows(select.GetCriteria(), connection);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_querystats", select.GetTableName()))
			{
				// Both filters are optional strings. They are handed to the running-query registry
				// with the connection id first.
				string idStr = this.GetCriteriaValue(select, "Id", queryParams);
				string conIDStr = this.GetCriteriaValue(select, "ConnectionId", queryParams);
				rows = this.GetQueryStatsRows(conIDStr, idStr);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_syncstatus", select.GetTableName()))
			{
				// The Query criterion, when present, is parsed as a statement so that status can
				// be reported for that replication only.
				string queryText = this.GetCriteriaValue(select, "Query", queryParams);
				rows = GetSyncStatusRows(queryText);
			}
			else if (StringHelper.EqualsIgnoreCase("sys_identity", select.GetTableName()))
			{
				rows = GetIdentityRows();
			}
			else if (StringHelper.EqualsIgnoreCase("sys_options", select.GetTableName()))
			{
				rows = GetOptionRows(select.GetCriteria());
			}
			else if (StringHelper.EqualsIgnoreCase("sys_information", select.GetTableName()))
			{
				rows = GetInformationRows();
			}
			// Returns a MetadataResultSet unless a step above throws. A null row list becomes an
			// empty one.
			return new MetadataResultSet(rows == null ? new ValueList<BuilderState>() : rows, select, connection, (ResultOptions)null);
		}

		/// <summary>
		/// Any error from the catalog listing is rethrown as a CompileException carrying the
		/// original message and cause. A null catalog array gives an empty list. Each override adds
		/// a column whose value is the catalog's extra info under the source key. For example, the
		/// entry "Owner = owner_id" puts GetExtraInfo("owner_id") into column Owner.
		/// </summary>
		private ValueList<BuilderState> GetCatalogRows(ValueList<ColumnOverride> customizedCatalogColumns)
		{
			EvdeFen.Sql.CatalogInfo[] catalogs = null;
			try
			{
				catalogs = connection.ListCatalogs();
			}
			catch (System.Exception exception)
			{
				throw new CompileException("GetSchemas", StringHelper.GetMessage(exception), exception);
			}
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			if (catalogs != null)
			{
				EvdeFen.Sql.CatalogInfo[] array = catalogs;
				foreach (EvdeFen.Sql.CatalogInfo catalogInfo in array)
				{
					BuilderState row = SessionFactory.CreateSession();
					row.PutValue("CatalogName", catalogInfo.GetCatalogName());
					if (customizedCatalogColumns != null)
					{
						ItemEnumerator<ColumnOverride> enumerator = customizedCatalogColumns.b();
						try
						{
							while (enumerator.MoveNext())
							{
								ColumnOverride current = enumerator.Current;
								row.PutValue(current.OutputName, catalogInfo.GetExtraInfo(current.SourceName));
							}
						}
						finally
						{
							if (enumerator != null)
							{
								((System.IDisposable)enumerator).Dispose();
							}
						}
					}
					rows.Add(row);
				}
			}
			return rows;
		}

		/// <summary>
		/// The catalog argument comes from the CatalogName criterion and may be null. Listing
		/// errors are wrapped in a CompileException. A null schema array gives an empty list.
		/// </summary>
		private ValueList<BuilderState> GetSchemaRows(string catalogPattern)
		{
			EvdeFen.Sql.SchemaInfo[] schemas = null;
			try
			{
				schemas = connection.ListSchemas(catalogPattern);
			}
			catch (System.Exception exception)
			{
				throw new CompileException("GetCatalogs", StringHelper.GetMessage(exception), exception);
			}
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			if (schemas != null)
			{
				EvdeFen.Sql.SchemaInfo[] array = schemas;
				foreach (EvdeFen.Sql.SchemaInfo schemaInfo in array)
				{
					BuilderState row = SessionFactory.CreateSession();
					row.PutValue("CatalogName", schemaInfo.GetCatalogName());
					row.PutValue("SchemaName", schemaInfo.GetSchemaName());
					rows.Add(row);
				}
			}
			return rows;
		}

		/// <summary>
		/// Reads the ExpandCatalogSchemas option from the connection and the SortTables setting
		/// from configuration, both with true as the fallback, and puts them into the listing
		/// options. When the CustomizedTableTypes setting exists, the listing goes through
		/// ListTableInfosWithInfo instead of ListTablesOfTypes. Errors from either call are wrapped
		/// in a CompileException.
		/// </summary>
		private ValueList<BuilderState> GetTableRows(string catalogPattern, string schemaPattern, string tablePattern, string[] tableTypes, ValueList<ColumnOverride> customizedTableColumns)
		{
			ListingOptions dbQueryOption = new ListingOptions();
			dbQueryOption.y = connection.GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
			dbQueryOption.I = false;
			dbQueryOption.x = ConfigAccess.v.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true);
			
			TableInfoList tables;
			try
			{
				if (ConfigAccess.v.GetConfigAsObject(EvdeFen.Sql.DbOptions.CustomizedTableTypes, null) != null)
				{
					tables = connection.ListTableInfosWithInfo(catalogPattern, schemaPattern, tablePattern, tableTypes, dbQueryOption);
				}
				else
				{
					tables = connection.ListTablesOfTypes(catalogPattern, schemaPattern, tablePattern, tableTypes, dbQueryOption);
				}
			}
			catch (System.Exception exception)
			{
				throw new CompileException("", StringHelper.GetMessage(exception), exception);
			}
			// The raw filter is applied again only when IsLikePattern returns true for it with no builder,
			// that is, in the cases where a null name was passed to the listing call.
			if (StringHelper.IsLikePattern(schemaNameFilter, null) && schemaNameFilter != null)
			{
				tables.s(5, schemaNameFilter, "SchemaName");
			}
			if (StringHelper.IsLikePattern(tableNameFilter, null) && tableNameFilter != null)
			{
				tables.s(5, tableNameFilter, "TableName");
			}
			// Each table becomes one row of the five fixed values plus one value per table
			// override. The keys match the sys_tables layout built in GetTableColumns.
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			for (int i = 0; i < tables.e(); i++)
			{
				BuilderState row = SessionFactory.CreateSession();
				EvdeFen.Sql.TableInfo tableInfo = tables.GetTableInfo(i);
				row.PutValue("CatalogName", tableInfo.GetCatalogName());
				row.PutValue("SchemaName", tableInfo.GetSchemaName());
				row.PutValue("TableName", tableInfo.GetTableName());
				row.PutValue("TableType", tableInfo.GetTableType());
				row.PutValue("Description", tableInfo.GetRemark());
				if (customizedTableColumns != null)
				{
					ItemEnumerator<ColumnOverride> enumerator = customizedTableColumns.b();
					try
					{
						while (enumerator.MoveNext())
						{
							ColumnOverride current = enumerator.Current;
							row.PutValue(current.OutputName, tableInfo.GetExtraInfo(current.SourceName));
						}
					}
					finally
					{
						if (enumerator != null)
						{
							((System.IDisposable)enumerator).Dispose();
						}
					}
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Describes the outcome of the last write recorded in the connection's schema cache. It
		/// returns no rows when the connection has no cache. The Id value is read from the first
		/// key column of the written table, or from a field named Id when no key column is found.
		/// The Operation value comes from the cached statement type and stays UNKNOWN for anything
		/// other than insert, update, delete or upsert.
		/// </summary>
		private ValueList<BuilderState> GetIdentityRows()
		{
			MetadataStore identityResult = connection.GetSchemaCache();
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			if (identityResult != null)
			{
				string lastRowID = FindPrimaryKeyColumn(identityResult.q(), connection);
				ValueList<BuilderState> resultList = identityResult.W();
				string batch = identityResult.u();
				SqlParser sql = identityResult.h();
				string operation = "UNKNOWN";
				if (sql != null)
				{
					if (sql.GetStatementType() == EvdeFen.Sql.StatementType.INSERT)
					{
						operation = "INSERTED";
					}
					else if (sql.GetStatementType() == EvdeFen.Sql.StatementType.UPDATE)
					{
						operation = "UPDATED";
					}
					else if (sql.GetStatementType() == EvdeFen.Sql.StatementType.DELETE)
					{
						operation = "DELETED";
					}
					else if (sql.GetStatementType() == EvdeFen.Sql.StatementType.UPSERT)
					{
						operation = "UPSERTED";
					}
				}
				// When the cache holds a result list, each entry becomes one row. Otherwise the
				// rows are read from the LastResultInfo result set.
				if (resultList != null)
				{
					ItemEnumerator<BuilderState> enumerator = resultList.b();
					try
					{
						while (enumerator.MoveNext())
						{
							BuilderState result = enumerator.Current;
							BuilderState row = SessionFactory.CreateSession();
							row.PutValue("Id", result.GetValue((StringHelper.IsNullOrEmpty(lastRowID)) ? "Id" : lastRowID));
							row.PutValue("Batch", batch);
							row.PutValue("Operation", operation);
							// A Message is written only for a failed entry that has an error
							// message. It is the status code and message joined by a colon, or
							// FAILED when there is no status code. For example, code 404 with
							// message "Not found" gives "404:Not found". Successful entries and
							// failures without a message carry no Message.
							if (!StringHelper.ToBool(result.GetValue("Success"), false))
							{
								string errorMessage = result.GetValue("ErrorMessage");
								string errorStatusCode = result.GetValue("ErrorStatusCode");
								if (!StringHelper.IsNullOrEmpty(errorMessage))
								{
									string message = (!StringHelper.IsNullOrEmpty(errorStatusCode)) ? (errorStatusCode + ":" + errorMessage) : "FAILED";
									row.PutValue("Message", message);
								}
							}
							rows.Add(row);
						}
					}
					finally
					{
						if (enumerator != null)
						{
							((System.IDisposable)enumerator).Dispose();
						}
					}
				}
				else
				{
					ConnectionInfo helper = connection.GetConnectionHelper();
					IResultSet iResultSet;
					ColumnCollection resultInfo;
					try
					{
						// If the LastResultInfo result set or its metadata cannot be obtained, the
						// empty row list is returned instead of an error.
						iResultSet = helper.W("LastResultInfo");
						resultInfo = new ColumnCollection(iResultSet.GetMetadata());
					}
					catch (System.Exception)
					{
						return rows;
					}
					try
					{
						int index = resultInfo.W("Success", (string)null);
						int index2 = resultInfo.W("ErrorStatusCode", (string)null);
						int index3 = resultInfo.W("ErrorMessage", (string)null);
						// The three indexes come from resultInfo.W for the names Success,
						// ErrorStatusCode and ErrorMessage. num stays -1 when no key column name
						// was found, and then no Id value is written.
						int num = (StringHelper.IsNullOrEmpty(lastRowID)) ? -1 : resultInfo.W(lastRowID, (string)null);
						while (iResultSet.Next())
						{
							BuilderState row = SessionFactory.CreateSession();
							if (num > -1)
							{
								row.PutValue("Id", (string)iResultSet.GetValue(num, 16));
							}
							row.PutValue("Batch", batch);
							row.PutValue("Operation", operation);
							if (!(bool)iResultSet.GetValue(index, 3))
							{
								string errorMessage = (string)iResultSet.GetValue(index3, 16);
								string errorStatusCode = (string)iResultSet.GetValue(index2, 16);
								if (!StringHelper.IsNullOrEmpty(errorMessage))
								{
									string message = (!StringHelper.IsNullOrEmpty(errorStatusCode)) ? (errorStatusCode + ":" + errorMessage) : "FAILED";
									row.PutValue("Message", message);
								}
							}
							rows.Add(row);
						}
					}
					finally
					{
						// Errors from closing the result set are swallowed, so a close failure
						// never hides the rows already built or an error thrown by the loop.
						try
						{
							iResultSet.Close();
						}
						catch (System.Exception)
						{
						}
					}
				}
			}
			return rows;
		}

		/// <summary>
		/// Unlike the table and catalog builders, errors from the index listing are not caught or
		/// wrapped here. The raw schema and table filters can narrow the result again. Numeric and
		/// flag values are turned into text by concatenating them with an empty string.
		/// </summary>
		private ValueList<BuilderState> GetIndexRows(string catalogPattern, string schemaPattern, string tablePattern)
		{
			IndexCollection indexes = null;
			indexes = connection.ListIndexes(catalogPattern, schemaPattern, tablePattern);
			if (StringHelper.IsLikePattern(schemaNameFilter, null) && schemaNameFilter != null)
			{
				indexes.s(5, schemaNameFilter, "SchemaName");
			}
			if (StringHelper.IsLikePattern(tableNameFilter, null) && tableNameFilter != null)
			{
				indexes.s(5, tableNameFilter, "TableName");
			}
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			for (int i = 0; i < indexes.e(); i++)
			{
				EvdeFen.Sql.IndexInfo indexInfo = indexes.V(i);
				BuilderState row = SessionFactory.CreateSession();
				row.PutValue("CatalogName", indexInfo.GetCatalogName());
				row.PutValue("SchemaName", indexInfo.GetSchemaName());
				row.PutValue("TableName", indexInfo.GetTableName());
				row.PutValue("IndexName", indexInfo.GetIndexName());
				row.PutValue("ColumnName", indexInfo.GetColumnName());
				row.PutValue("IsUnique", indexInfo.GetIsUnique() + "");
				row.PutValue("IsPrimary", indexInfo.GetIsprimary() + "");
				row.PutValue("Type", indexInfo.GetType() + "");
				row.PutValue("SortOrder", indexInfo.GetSortOrder());
				row.PutValue("Ordinal_Position", indexInfo.GetOrdinal() + "");
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Each view row carries an IsUpdateable value computed with the type forced to VIEW. The
		/// default is false unless the view's extra info says otherwise. The view overrides loaded
		/// by GetViewColumns add their columns after IsUpdateable.
		/// </summary>
		private ValueList<BuilderState> GetViewRows(string catalogPattern, string schemaPattern, string tablePattern, ValueList<ColumnOverride> customizedViewColumns)
		{
			TableInfoList views = connection.ListViews(catalogPattern, schemaPattern, tablePattern);
			if (StringHelper.IsLikePattern(schemaNameFilter, null) && schemaNameFilter != null)
			{
				views.s(5, schemaNameFilter, "SchemaName");
			}
			if (StringHelper.IsLikePattern(tableNameFilter, null) && tableNameFilter != null)
			{
				views.s(5, tableNameFilter, "TableName");
			}
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			for (int i = 0; i < views.e(); i++)
			{
				BuilderState row = SessionFactory.CreateSession();
				EvdeFen.Sql.TableInfo tableInfo = views.GetTableInfo(i);
				row.PutValue("CatalogName", tableInfo.GetCatalogName());
				row.PutValue("SchemaName", tableInfo.GetSchemaName());
				row.PutValue("TableName", tableInfo.GetTableName());
				row.PutValue("TableType", tableInfo.GetTableType());
				row.PutValue("Description", tableInfo.GetRemark());
				row.PutValue("IsUpdateable", GetIsUpdateable(tableInfo, "VIEW"));
				if (customizedViewColumns != null)
				{
					ItemEnumerator<ColumnOverride> enumerator = customizedViewColumns.b();
					try
					{
						while (enumerator.MoveNext())
						{
							ColumnOverride current = enumerator.Current;
							row.PutValue(current.OutputName, tableInfo.GetExtraInfo(current.SourceName));
						}
					}
					finally
					{
						if (enumerator != null)
						{
							((System.IDisposable)enumerator).Dispose();
						}
					}
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Builds positional rows instead of named ones. Each row's values must appear in the exact
		/// order of the sys_tablesviews layout: six fixed values, then one per table override, then
		/// one per view override. This builder relies on GetTablesViewsColumns having filled
		/// tablesViewsColumnIndex and the override lists.
		/// </summary>
		private ValueList<BuilderState> GetTablesViewsRows(string catalogPattern, string schemaPattern, string tablePattern)
		{
			TableInfoList tablesAndViews = connection.ListTablesAndViews(catalogPattern, schemaPattern, tablePattern, false);
			if (StringHelper.IsLikePattern(schemaNameFilter, null) && schemaNameFilter != null)
			{
				tablesAndViews.s(5, schemaNameFilter, "SchemaName");
			}
			if (StringHelper.IsLikePattern(tableNameFilter, null) && tableNameFilter != null)
			{
				tablesAndViews.s(5, tableNameFilter, "TableName");
			}
			// Sorting here is controlled by the connection's SortTables option, while GetTableRows
			// reads the same option from configuration.
			if (connection.GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SortTables, true))
			{
				tablesAndViews.G();
			}
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			for (int i = 0; i < tablesAndViews.e(); i++)
			{
				ObjectList2 values = new ObjectList2(tablesViewsColumnIndex.e());
				EvdeFen.Sql.TableInfo tableInfo = tablesAndViews.GetTableInfo(i);
				values.Add(tableInfo.GetCatalogName());
				values.Add(tableInfo.GetSchemaName());
				values.Add(tableInfo.GetTableName());
				values.Add(tableInfo.GetTableType());
				values.Add(tableInfo.GetRemark());
				// The type argument is null, so the updateable default follows each item's own
				// type: false for VIEW and true for every other type.
				values.Add(GetIsUpdateable(tableInfo, null));
				// Only an item whose type is TABLE, compared case-insensitively, receives table
				// override values. Every other type, including VIEW, gets null there and receives
				// view override values instead. This keeps every row the same length whatever its
				// type.
				bool isTable = StringHelper.EqualsIgnoreCase("TABLE", tableInfo.GetTableType());
				if (customTables != null)
				{
					ItemEnumerator<ColumnOverride> enumerator = customTables.b();
					try
					{
						while (enumerator.MoveNext())
						{
							ColumnOverride current = enumerator.Current;
							if (isTable)
							{
								values.Add(tableInfo.GetExtraInfo(current.SourceName));
							}
							else
							{
								values.Add(null);
							}
						}
					}
					finally
					{
						if (enumerator != null)
						{
							((System.IDisposable)enumerator).Dispose();
						}
					}
				}
				if (customViews != null)
				{
					ItemEnumerator<ColumnOverride> enumerator = customViews.b();
					try
					{
						while (enumerator.MoveNext())
						{
							ColumnOverride current = enumerator.Current;
							if (isTable)
							{
								values.Add(null);
							}
							else
							{
								values.Add(tableInfo.GetExtraInfo(current.SourceName));
							}
						}
					}
					finally
					{
						if (enumerator != null)
						{
							((System.IDisposable)enumerator).Dispose();
						}
					}
				}
				// The values and the shared name-to-position map are wrapped together, so columns
				// are looked up by name through the map rather than stored under keys.
				BuilderState item = new IRowBuilder(new ResultRow("", new RowSourceOptions(false, tablesViewsColumnIndex, values, (ObjectList2)null)), true);
				rows.Add(item);
			}
			return rows;
		}

		/// <summary>
		/// Type 2 or higher lists primary key columns. Lower types list all columns with the query
		/// options set, and the API call column is added when ShowAPICallColumn is true. A listing
		/// error is only written to the log, leaving the collection empty, so a failing table
		/// yields zero rows instead of an error.
		/// </summary>
		private ValueList<BuilderState> GetColumnRows(string catalogPattern, string schemaPattern, string tablePattern, string columnPattern, int type, bool pseudoColumns, ValueList<ColumnOverride> customizedColumns)
		{
			ColumnCollection columns = new ColumnCollection();
			if (type >= 2)
			{
				try
				{
					columns = connection.ListPrimaryKeys(catalogPattern, schemaPattern, tablePattern);
				}
				catch (System.Exception ex)
				{
					connection.WriteLog(StringHelper.GetMessage(ex), 1);
				}
			}
			else
			{
				ColumnQueryOptions dbQueryOption = new ColumnQueryOptions();
				dbQueryOption.e = true;
				dbQueryOption.X = false;
				dbQueryOption.v = true;
				if (connection.GetBoolProperty("ShowAPICallColumn", false))
				{
					dbQueryOption.B = true;
				}
				try
				{
					EvdeFen.Sql.ColumnInfo[] cols = connection.ListColumnInfos(catalogPattern, schemaPattern, tablePattern, dbQueryOption);
					columns = new ColumnCollection(cols);
				}
				catch (System.Exception ex2)
				{
					connection.WriteLog(StringHelper.GetMessage(ex2), 1);
				}
			}
			// The same raw-filter check as in the other builders, extended to the column name,
			// narrows the collection before any row is built.
			if (StringHelper.IsLikePattern(schemaNameFilter, null) && schemaNameFilter != null)
			{
				columns.s(5, schemaNameFilter, "SchemaName");
			}
			if (StringHelper.IsLikePattern(tableNameFilter, null) && tableNameFilter != null)
			{
				columns.s(5, tableNameFilter, "TableName");
			}
			if (StringHelper.IsLikePattern(columnNameFilter, null) && columnNameFilter != null)
			{
				columns.s(5, columnNameFilter, "ColumnName");
			}
			// The pseudo column settings come from the PseudoColumns connection property and the
			// table pattern. They decide which pseudo columns stay visible when pseudo column mode
			// is off.
			string connectionProperty = connection.GetConnectionProperty("PseudoColumns");
			ValueList<PseudoColumnSetting> pseudoColumnsList = ColumnInfoFactory.Uk(connectionProperty, tablePattern);
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			for (int i = 0; i < columns.e(); i++)
			{
				BuilderState row = SessionFactory.CreateSession();
				EvdeFen.Sql.ColumnInfo columnInfo = columns.e(i);
				bool isPseudoColumn = StringHelper.ToBool(columnInfo.GetExtraInfo("IsPseudoColumn"), false);
				// With pseudo column mode on, every ordinary column is skipped. With it off, a
				// pseudo column is kept only when ColumnInfoFactory.Uo accepts its name against
				// the settings built above.
				if (pseudoColumns)
				{
					if (!isPseudoColumn)
					{
						continue;
					}
				}
				else if (isPseudoColumn && !ColumnInfoFactory.Uo(pseudoColumnsList, columnInfo.GetColumnName()))
				{
					continue;
				}
				// For type 3, positions for which the collection's gi returns false are skipped,
				// so only marked columns reach the key listing.
				if (type == 3 && !((ColumnSetMarker)(object)columns).gi(i))
				{
					continue;
				}
				// A column name pattern compares with EqualsIgnoreCase against the name stored in the collection
				// at position i.
				if (columnPattern != null && !StringHelper.EqualsIgnoreCase(columnPattern, columns.i(i)))
				{ 
					continue;
				}
				row.PutValue("CatalogName", columnInfo.GetCatalogName());
				row.PutValue("SchemaName", columnInfo.GetSchemaName());
				row.PutValue("TableName", columnInfo.GetTableName());
				row.PutValue("ColumnName", columnInfo.GetColumnName());
				int dataType = columnInfo.GetDataType();
				row.PutValue("DataType", dataType + "");
				string dataTypeName = null;
				if (dataTypeExtension != null)
				{
					dataTypeName = dataTypeExtension.GetDataTypeName(columnInfo);
				}
				// A type name from the data type extension wins. The numeric mapping is used only
				// when there is no extension or it returns an empty name.
				if (StringHelper.IsNullOrEmpty(dataTypeName))
				{
					dataTypeName = TypeNameMapper.P(dataType);
				}
				row.PutValue("DataTypeName", dataTypeName);
				// Size, scale and precision are written only when they are greater than -1. A
				// column reported with size -1 therefore has no Length value at all, rather than
				// the text "-1".
				if (columnInfo.GetColumnSize() > -1)
				{
					row.PutValue("Length", columnInfo.GetColumnSize() + "");
				}
				if (columnInfo.GetScale() > -1)
				{
					row.PutValue("NumericScale", columnInfo.GetScale() + "");
				}
				row.PutValue("IsNullable", columnInfo.GetIsNullable() + "");
				row.PutValue("Description", columnInfo.GetDescription());
				row.PutValue("Ordinal", columnInfo.GetOrdinal() + "");
				row.PutValue("IsAutoIncrement", columnInfo.GetIsAutoIncrement() + "");
				row.PutValue("IsGeneratedColumn", columnInfo.GetIsDbGenerated() + "");
				row.PutValue("IsOwnedByDb", columnInfo.GetIsOwnedByDB() + "");
				row.PutValue("IsReadOnly", columnInfo.GetIsReadonly() + "");
				row.PutValue("IsKey", columnInfo.GetIsKey() + "");
				if (columnInfo.GetIsKey())
				{
					row.PutValue("PrimaryKeyName", columnInfo.GetExtraInfo("PrimaryKeyName"));
				}
				bool isArray = StringHelper.ToBool(columnInfo.GetExtraInfo("IsArray"), false);
				row.PutValue("IsArray", isArray ? "true" : "false");
				row.PutValue("IsPseudoColumn", isPseudoColumn ? "true" : "false");
				if (columnInfo.GetPrecision() > -1)
				{
					row.PutValue("NumericPrecision", columnInfo.GetPrecision() + "");
				}
				// Override values are written after most fixed fields, so an override whose output
				// name matches a fixed column such as Description replaces it. IsHidden and, for
				// type 3, IsKey and IsForeignKey are written afterwards and cannot be replaced
				// this way.
				if (customizedColumns != null)
				{
					ItemEnumerator<ColumnOverride> enumerator = customizedColumns.b();
					try
					{
						while (enumerator.MoveNext())
						{
							ColumnOverride current = enumerator.Current;
							row.PutValue(current.OutputName, columnInfo.GetExtraInfo(current.SourceName));
						}
					}
					finally
					{
						if (enumerator != null)
						{
							((System.IDisposable)enumerator).Dispose();
						}
					}
				}
				row.PutValue("IsHidden", columnInfo.GetIsHidden() + "");
				// In the key listing IsKey is forced to "true" and IsForeignKey to "false". This
				// replaces the value taken from the column itself.
				if (type == 3)
				{
					row.PutValue("IsKey", "true");
					row.PutValue("IsForeignKey", "false");
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// For type 4, imported foreign key rows are returned. For type 3, primary key rows are
		/// returned. Any other type returns the primary key rows with the imported foreign key rows
		/// passed to rows.W, so primary keys come first. The foreign key call always passes 5, so
		/// this path never lists exported keys.
		/// </summary>
		private ValueList<BuilderState> GetKeyColumnRows(string catalogPattern, string schemaPattern, string tablePattern, string columnPattern, int type, bool pseudoColumns, ValueList<ColumnOverride> customizedColumns)
		{
			if (type == 4)
			{
				return GetForeignKeyRows(catalogPattern, schemaPattern, tablePattern, columnPattern, 5, pseudoColumns, customizedColumns);
			}
			if (type == 3)
			{
				return GetPrimaryKeyRows(catalogPattern, schemaPattern, tablePattern);
			}
			ValueList<BuilderState> rows = GetPrimaryKeyRows(catalogPattern, schemaPattern, tablePattern);
			rows.W(GetForeignKeyRows(catalogPattern, schemaPattern, tablePattern, columnPattern, 5, pseudoColumns, customizedColumns));
			return rows;
		}

		/// <summary>
		/// Only columns whose IsKey flag is set survive. Listing errors are not caught here, unlike
		/// in GetColumnRows, so they reach the caller.
		/// </summary>
		private ValueList<BuilderState> GetPrimaryKeyRows(string catalogPattern, string schemaPattern, string tablePattern)
		{
			ColumnCollection columns = connection.ListPrimaryKeys(catalogPattern, schemaPattern, tablePattern);
			ColumnCollection keyColumns = new ColumnCollection();
			EvdeFen.Sql.ColumnInfo[] array = columns.W();
			foreach (EvdeFen.Sql.ColumnInfo columnInfo in array)
			{
				if (columnInfo.GetIsKey())
				{
					keyColumns.Y(columnInfo);
				}
			}
			return CreatePrimaryKeyRows(keyColumns.W());
		}

		/// <summary>
		/// Type 6 asks the connection for exported keys with direction 2. Every other type asks for
		/// imported keys with direction 1. A listing error is logged and leaves the empty array, so
		/// the result is an empty row list rather than an exception.
		/// </summary>
		private ValueList<BuilderState> GetForeignKeyRows(string catalogPattern, string schemaPattern, string tablePattern, string columnPattern, int type, bool pseudoColumns, ValueList<ColumnOverride> customizedColumns)
		{
			var foreignKeys = new EvdeFen.Sql.ForeignKeyInfo[0];
			if (type == 6)
			{
				try
				{
					foreignKeys = connection.ListForeignKeys(catalogPattern, schemaPattern, tablePattern, 2);
				}
				catch (System.Exception ex)
				{
					connection.WriteLog(StringHelper.GetMessage(ex), 1);
				}
				return this.CreateForeignKeyRows(foreignKeys, "FOREIGNKEY_TYPE_EXPORT");
			}
			try
			{
				foreignKeys = connection.ListForeignKeys(catalogPattern, schemaPattern, tablePattern, 1);
			}
			catch (System.Exception ex)
			{
				connection.WriteLog(StringHelper.GetMessage(ex), 1);
			}
			return this.CreateForeignKeyRows(foreignKeys, "FOREIGNKEY_TYPE_IMPORT");
		}
		
		/// <summary>
		/// Narrowing happens in three stages: the raw schema filter, the procedure filter set by
		/// ExecuteQuery, and then a non-empty ProcedureType value, which is also used as a match
		/// pattern.
		/// </summary>
		private ValueList<BuilderState> GetProcedureRows(string catalogPattern, string schemaPattern, string procedurePattern, string pType)
		{
			StoredProcedureList procedures = connection.ListProceduresSorted(catalogPattern, schemaPattern, procedurePattern, false);
			if (StringHelper.IsLikePattern(schemaNameFilter, null) && schemaNameFilter != null)
			{
				procedures.s(5, schemaNameFilter, "SchemaName");
			}
			if (StringHelper.IsLikePattern(procedureNameFilter, null) && procedureNameFilter != null)
			{
				procedures.s(5, procedureNameFilter, "ProcedureName");
			}
			if (!StringHelper.IsNullOrEmpty(pType))
			{
				procedures.s(5, pType, "ProcedureType");
			}
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			for (int i = 0; i < procedures.e(); i++)
			{
				BuilderState row = SessionFactory.CreateSession();
				EvdeFen.Sql.SpInfo spInfo = procedures.GetProcedure(i);
				row.PutValue("CatalogName", spInfo.GetCatalogName());
				row.PutValue("SchemaName", spInfo.GetSchemaName());
				row.PutValue("ProcedureName", spInfo.GetProcedureName());
				row.PutValue("Description", spInfo.GetDescription());
				row.PutValue("ProcedureType", spInfo.GetProcedureType());
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Both the raw ColumnName filter from ExecuteQuery and the plain parameter name argument
		/// can narrow the list, one after the other. A query filtering by ColumnName may therefore
		/// apply the same text twice.
		/// </summary>
		private ValueList<BuilderState> GetProcedureParameterRows(string catalogPattern, string schemaPattern, string procedurePattern, string columnPattern)
		{
			StoredProcedureParameterList spColumns = connection.ListProcedureParametersRaw(catalogPattern, schemaPattern, procedurePattern);
			if (StringHelper.IsLikePattern(schemaNameFilter, null) && schemaNameFilter != null)
			{
				spColumns.s(5, schemaNameFilter, "SchemaName");
			}
			if (StringHelper.IsLikePattern(procedureNameFilter, null) && procedureNameFilter != null)
			{
				spColumns.s(5, procedureNameFilter, "ProcedureName");
			}
			if (StringHelper.IsLikePattern(columnNameFilter, null) && columnNameFilter != null)
			{
				spColumns.s(5, columnNameFilter, "ColumnName");
			}
			if (!StringHelper.IsNullOrEmpty(columnPattern))
			{
				spColumns.s(5, columnPattern, "ColumnName");
			}
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			for (int i = 0; i < spColumns.e(); i++)
			{
				BuilderState row = SessionFactory.CreateSession();
				EvdeFen.Sql.SpParameterInfo spParameterInfo = spColumns.GetParameter(i);
				row.PutValue("CatalogName", spParameterInfo.GetCatalogName());
				row.PutValue("SchemaName", spParameterInfo.GetSchemaName());
				row.PutValue("ProcedureName", spParameterInfo.GetProcedureName());
				row.PutValue("ColumnName", spParameterInfo.GetParameterName());
				row.PutValue("Direction", spParameterInfo.GetParamType() + "");
				row.PutValue("DataType", spParameterInfo.GetDataType() + "");
				row.PutValue("DataTypeName", spParameterInfo.GetDataTypeName());
				row.PutValue("NumericPrecision", spParameterInfo.GetPrecision() + "");
				row.PutValue("Length", spParameterInfo.GetColumnSize() + "");
				// The scale is written under the key NumbericScale, which is the spelling used by
				// the sys_procedureparameters layout, so the row value and the layout column
				// match.
				row.PutValue("NumbericScale", spParameterInfo.GetScale() + "");
				row.PutValue("IsNullable", spParameterInfo.GetIsNullable() + "");
				row.PutValue("IsRequired", spParameterInfo.GetIsRequired() + "");
				bool isArray = StringHelper.ToBool(spParameterInfo.GetExtraInfo("IsArray"), false);
				row.PutValue("IsArray", isArray ? "true" : "false");
				row.PutValue("Description", spParameterInfo.GetDescription());
				row.PutValue("Ordinal", spParameterInfo.GetOrdinal() + "");
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Each running query returned by the registry becomes one row through CreateQueryStatsRow.
		/// An empty array gives an empty list.
		/// </summary>
		private ValueList<BuilderState> GetQueryStatsRows(string concurrentConnID, string idStr)
		{
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			RunningQuery[] runningQueries = RunningQueryRegistry.m(concurrentConnID, idStr);
			RunningQuery[] array = runningQueries;
			foreach (RunningQuery runningQuery in array)
			{
				rows.Add(CreateQueryStatsRow(runningQuery));
			}
			return rows;
		}

		/// <summary>
		/// With no Query text, null is handed to the status object in place of a parsed replicate
		/// statement. The loop then builds one row per step for as long as status.W() returns true.
		/// Both times use the ISO-style format, and each is written only when present. Info and
		/// Status are likewise written only when they are non-null.
		/// </summary>
		private ValueList<BuilderState> GetSyncStatusRows(string queryText)
		{
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			EvdeFen.Sql.SqlReplicateStatement replicate = null;
			ReplicationStatus status;
			if (!StringHelper.IsNullOrEmpty(queryText))
			{
				replicate = EvdeFen.Sql.SqlParser.Parse(queryText).GetReplicate();
			}
			status = ReplicationStatus.K(this.connection, this.connection.GetCacheOptions());
			status.O(replicate);
			while (status.W())
			{
				BuilderState row = SessionFactory.CreateSession();
				row.PutValue("ReplicateId", status.e());
				row.PutValue("Query", status.m());
				row.PutValue("Source", status.r());
				row.PutValue("Destination", status.j());
				row.PutValue("Other", status.G());
				if (status.s() != null)
				{
					row.PutValue("LastModTime", status.s().Z("yyyy-MM-dd'T'HH:mm:ssZ"));
				}
				if (status.Y() != null)
				{
					row.PutValue("LastRunTime", status.Y().Z("yyyy-MM-dd'T'HH:mm:ssZ"));
				}
				row.PutValue("AffectedRows", status.h() + "");
				if (status.c() != null)
				{
					row.PutValue("Info", status.c());
				}
				if (status.N() != null)
				{
					row.PutValue("Status", status.N());
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// StartTime uses a space-separated format without a zone, unlike the T-separated format
		/// with zone used by the sync status rows. The running flag is written as lower-case "true"
		/// or "false".
		/// </summary>
		private static BuilderState CreateQueryStatsRow(RunningQuery qry)
		{
			BuilderState row = SessionFactory.CreateSession();
			row.PutValue("Id", qry.E);
			row.PutValue("ConnectionId", qry.n);
			row.PutValue("Sql", qry.M);
			row.PutValue("IsRunning", qry.bid ? "true" : "false");
			row.PutValue("StartTime", (qry.g == null) ? null : qry.g.Z("yyyy-MM-dd HH:mm:ss"));
			row.PutValue("AffectedRows", qry.bie + "");
			return row;
		}

		/// <summary>
		/// Builds the catalog layout once under syncRoot. CatalogName takes position 0 and the
		/// overrides follow in configured order. For example, two catalog overrides get positions 1
		/// and 2. Loading the overrides inside the lock ensures the layout and GetCatalogRows see
		/// the same list.
		/// </summary>
		private ColumnCollection GetCatalogColumns()
		{
			lock (syncRoot)
			{
				if (catalogColumns == null)
				{
					catalogColumns = new ValueList<ColumnInfo>();
					int num = 0;
					catalogColumns.Add(CreateColumn("sys_catalogs", "CatalogName", "255", num++, "string", false, true, null));
					LoadCustomCatalogs();
					if (customCatalogs != null)
					{
						ItemEnumerator<ColumnOverride> enumerator = customCatalogs.b();
						try
						{
							while (enumerator.MoveNext())
							{
								ColumnOverride current = enumerator.Current;
								catalogColumns.Add(CreateColumn("sys_catalogs", current.OutputName, "255", num++, "string", false, true, null));
							}
						}
						finally
						{
							if (enumerator != null)
							{
								((System.IDisposable)enumerator).Dispose();
							}
						}
					}
				}
			}
			return new ColumnCollection(catalogColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		private ColumnCollection GetSchemaColumns()
		{
			lock (syncRoot)
			{
				if (schemaColumns == null)
				{
					schemaColumns = new ValueList<ColumnInfo>();
					int num = 0;
					schemaColumns.Add(CreateColumn("sys_schemas", "CatalogName", "255", num++, "string", false, true, null));
					schemaColumns.Add(CreateColumn("sys_schemas", "SchemaName", "255", num++, "string", false, true, null));
				}
			}
			return new ColumnCollection(schemaColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Six fixed columns come first, then one string column for each merged table or view
		/// override. After that every column name is lower-cased into tablesViewsColumnIndex. For
		/// example, with one table override Owner and one view override Kind, the map holds owner
		/// at 6 and kind at 7, which is where GetTablesViewsRows places their values.
		/// </summary>
		private ColumnCollection GetTablesViewsColumns()
		{
			lock (syncRoot)
			{
				if (tablesViewsColumns == null)
				{
					tablesViewsColumns = new ValueList<ColumnInfo>();
					int num = 0;
					tablesViewsColumns.Add(CreateColumn("sys_tablesviews", "CatalogName", "255", num++, "string", false, true, null));
					tablesViewsColumns.Add(CreateColumn("sys_tablesviews", "SchemaName", "255", num++, "string", false, true, null));
					tablesViewsColumns.Add(CreateColumn("sys_tablesviews", "TableName", "512", num++, "string", false, true, null));
					tablesViewsColumns.Add(CreateColumn("sys_tablesviews", "TableType", "255", num++, "string", false, true, null));
					tablesViewsColumns.Add(CreateColumn("sys_tablesviews", "Description", "512", num++, "string", false, true, null));
					tablesViewsColumns.Add(CreateColumn("sys_tablesviews", "IsUpdateable", "3", num++, "boolean", false, true, null));
					customTablesViews = MergeCustomTablesViews();
					if (customTablesViews != null)
					{
						ItemEnumerator<ColumnOverride> enumerator = customTablesViews.b();
						try
						{
							while (enumerator.MoveNext())
							{
								ColumnOverride current = enumerator.Current;
								tablesViewsColumns.Add(CreateColumn("sys_tablesviews", current.OutputName, "255", num++, "string", false, true, null));
							}
						}
						finally
						{
							if (enumerator != null)
							{
								((System.IDisposable)enumerator).Dispose();
							}
						}
					}
					tablesViewsColumnIndex = new ColumnIndexMap();
					for (int i = 0; i < num; i++)
					{
						tablesViewsColumnIndex.s(tablesViewsColumns.Cy(i).GetColumnName().ToLower(), (object)i);
					}
				}
			}
			return new ColumnCollection(tablesViewsColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// The Description column is the only sys_tables column built with a non-null extra
		/// argument, the text "true". Loading the table overrides here also prepares the list that
		/// GetTableRows and GetTablesViewsRows read.
		/// </summary>
		private ColumnCollection GetTableColumns()
		{
			lock (syncRoot)
			{
				if (tableColumns == null)
				{
					tableColumns = new ValueList<ColumnInfo>();
					int num = 0;
					tableColumns.Add(CreateColumn("sys_tables", "CatalogName", "255", num++, "string", false, true, null));
					tableColumns.Add(CreateColumn("sys_tables", "SchemaName", "255", num++, "string", false, true, null));
					tableColumns.Add(CreateColumn("sys_tables", "TableName", "512", num++, "string", false, true, null));
					tableColumns.Add(CreateColumn("sys_tables", "TableType", "255", num++, "string", false, true, null));
					tableColumns.Add(CreateColumn("sys_tables", "Description", "512", num++, "string", false, true, "true"));
					LoadCustomTables();
					if (customTables != null)
					{
						ItemEnumerator<ColumnOverride> enumerator = customTables.b();
						try
						{
							while (enumerator.MoveNext())
							{
								ColumnOverride current = enumerator.Current;
								tableColumns.Add(CreateColumn("sys_tables", current.OutputName, "255", num++, "string", false, true, null));
							}
						}
						finally
						{
							if (enumerator != null)
							{
								((System.IDisposable)enumerator).Dispose();
							}
						}
					}
				}
			}
			return new ColumnCollection(tableColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Adds an IsUpdateable boolean column after the five fixed columns that sys_tables also
		/// has. The view overrides come after it.
		/// </summary>
		private ColumnCollection GetViewColumns()
		{
			lock (syncRoot)
			{
				if (viewColumns == null)
				{
					viewColumns = new ValueList<ColumnInfo>();
					int num = 0;
					viewColumns.Add(CreateColumn("sys_views", "CatalogName", "255", num++, "string", false, true, null));
					viewColumns.Add(CreateColumn("sys_views", "SchemaName", "255", num++, "string", false, true, null));
					viewColumns.Add(CreateColumn("sys_views", "TableName", "512", num++, "string", false, true, null));
					viewColumns.Add(CreateColumn("sys_views", "TableType", "255", num++, "string", false, true, null));
					viewColumns.Add(CreateColumn("sys_views", "Description", "512", num++, "string", false, true, null));
					viewColumns.Add(CreateColumn("sys_views", "IsUpdateable", "3", num++, "boolean", false, true, null));
					LoadCustomViews();
					if (customViews != null)
					{
						ItemEnumerator<ColumnOverride> enumerator = customViews.b();
						try
						{
							while (enumerator.MoveNext())
							{
								ColumnOverride current = enumerator.Current;
								viewColumns.Add(CreateColumn("sys_views", current.OutputName, "255", num++, "string", false, true, null));
							}
						}
						finally
						{
							if (enumerator != null)
							{
								((System.IDisposable)enumerator).Dispose();
							}
						}
					}
				}
			}
			return new ColumnCollection(viewColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Ten fixed string columns whose names match the keys GetInformationRows writes into its
		/// single row.
		/// </summary>
		private ColumnCollection GetInformationColumns()
		{
			lock (syncRoot)
			{
				if (informationColumns == null)
				{
					informationColumns = new ValueList<ColumnInfo>();
					int num = 0;
					informationColumns.Add(CreateColumn("sys_information", "Product", "255", num++, "string", false, true, null));
					informationColumns.Add(CreateColumn("sys_information", "Version", "255", num++, "string", false, true, null));
					informationColumns.Add(CreateColumn("sys_information", "Datasource", "255", num++, "string", false, true, null));
					informationColumns.Add(CreateColumn("sys_information", "NodeId", "512", num++, "string", false, true, null));
					informationColumns.Add(CreateColumn("sys_information", "HelpURL", "255", num++, "string", false, true, null));
					informationColumns.Add(CreateColumn("sys_information", "License", "512", num++, "string", false, true, null));
					informationColumns.Add(CreateColumn("sys_information", "Location", "4096", num++, "string", false, true, null));
					informationColumns.Add(CreateColumn("sys_information", "Environment", "255", num++, "string", false, true, null));
					informationColumns.Add(CreateColumn("sys_information", "DataSyncVersion", "255", num++, "string", false, true, null));
					informationColumns.Add(CreateColumn("sys_information", "DataSyncCategory", "255", num++, "string", false, true, null));
				}
			}
			return new ColumnCollection(informationColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// The override list is loaded before AddColumnColumns runs, so its extra columns are
		/// counted into the same position sequence.
		/// </summary>
		private ColumnCollection GetTableColumnColumns()
		{
			lock (syncRoot)
			{
				if (tableColumnColumns == null)
				{
					tableColumnColumns = new ValueList<ColumnInfo>();
					LoadCustomTableColumns();
					AddColumnColumns(tableColumnColumns, "EvdeFen", "SharePoint", "sys_tablecolumns", customTableColumns);
				}
			}
			return new ColumnCollection(tableColumnColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		private ColumnCollection GetViewColumnColumns()
		{
			lock (syncRoot)
			{
				if (viewColumnColumns == null)
				{
					viewColumnColumns = new ValueList<ColumnInfo>();
					LoadCustomViewColumns();
					AddColumnColumns(viewColumnColumns, "EvdeFen", "SharePoint", "sys_viewcolumns", customViewColumns);
				}
			}
			return new ColumnCollection(viewColumnColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		
		/// <summary>
		/// Appends the nineteen standard column-listing columns at positions 0 to 18 and then one
		/// string column per override, starting at position 19. IsPseudoColumn is built through the
		/// factory's C overload, which also receives a map holding IsPseudoColumn set to true. The
		/// category and source names are passed in, not fixed, unlike in CreateColumn.
		/// </summary>
		private static void AddColumnColumns(ValueList<EvdeFen.Sql.ColumnInfo> columns, 
								string category_name,
								string source_name,
								string table_name,
								ValueList<ColumnOverride> custom_column ) 
		{
			int position = 0;
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "CatalogName", "255", position++,
				"string", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "SchemaName", "255", position++, 
				"string", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "TableName", "512", position++,
				"string", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "ColumnName", "512", position++,
				"string", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "DataType", "12", position++, 
				"int", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "DataTypeName", "32", position++,
				"string", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "Length", "12", position++, 
				"int", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "NumericScale", "5", position++, 
				"int", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "IsNullable", "3", position++, 
				"boolean", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "Description", "1024", position++, 
				"string", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "Ordinal", "12", position++, 
				"int", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "IsAutoIncrement", "255", position++, 
				"string", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "IsGeneratedColumn", "255", position++, 
				"string", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "IsReadOnly", "3", position++, 
				"boolean", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "IsKey", "3", position++, 
				"boolean", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "NumericPrecision", "12", position++, 
				"int", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "IsHidden", "3", position++, 
				"boolean", false, true, null, "", "", "", false, null, false));
			columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, "IsArray", "3", position++, 
				"boolean", false, true, null, "", "", "", false, null, false));
			ColumnIndexMap dictionaryList = new ColumnIndexMap();
			dictionaryList.s("IsPseudoColumn", "true");
			columns.Add(ColumnInfoFactory.C(category_name, source_name, table_name, "IsPseudoColumn", "3", position++, 
				"boolean", false, true, null, "", "", "", false, null, false, false, null, dictionaryList));
			if (custom_column != null)
			{
				ItemEnumerator<ColumnOverride> enumerator = custom_column.b();
				try
				{
					while (enumerator.MoveNext())
					{
						ColumnOverride current = enumerator.Current;
						columns.Add(ColumnInfoFactory.o(category_name, source_name, table_name, current.OutputName, "255", position++,
							"string", false, true, null, "", "", "", false, null, false));
					}
				}
				finally
				{
					if (enumerator != null)
					{
						((System.IDisposable)enumerator).Dispose();
					}
				}
			}
		}

		/// <summary>
		/// Four string columns matching the Id, Batch, Operation and Message keys that
		/// GetIdentityRows writes.
		/// </summary>
		private ColumnCollection GetIdentityColumns()
		{
			lock (syncRoot)
			{
				if (identityColumns == null)
				{
					identityColumns = new ValueList<ColumnInfo>();
					int num = 0;
					identityColumns.Add(CreateColumn("sys_identity", "Id", "255", num++, "string", false, true, null));
					identityColumns.Add(CreateColumn("sys_identity", "Batch", "255", num++, "string", false, true, null));
					identityColumns.Add(CreateColumn("sys_identity", "Operation", "255", num++, "string", false, true, null));
					identityColumns.Add(CreateColumn("sys_identity", "Message", "255", num++, "string", false, true, null));
				}
			}
			return new ColumnCollection(identityColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Type and Ordinal_Position are declared short, while GetIndexRows writes every value as
		/// text.
		/// </summary>
		private ColumnCollection GetIndexColumns()
		{
			lock (syncRoot)
			{
				if (indexColumns == null)
				{
					indexColumns = new ValueList<ColumnInfo>();
					int num = 0;
					indexColumns.Add(CreateColumn("sys_indexes", "CatalogName", "255", num++, "string", false, true, null));
					indexColumns.Add(CreateColumn("sys_indexes", "SchemaName", "255", num++, "string", false, true, null));
					indexColumns.Add(CreateColumn("sys_indexes", "TableName", "512", num++, "string", false, true, null));
					indexColumns.Add(CreateColumn("sys_indexes", "IndexName", "255", num++, "string", false, true, null));
					indexColumns.Add(CreateColumn("sys_indexes", "ColumnName", "255", num++, "string", false, true, null));
					indexColumns.Add(CreateColumn("sys_indexes", "IsUnique", "3", num++, "boolean", false, true, null));
					indexColumns.Add(CreateColumn("sys_indexes", "IsPrimary", "3", num++, "boolean", false, true, null));
					indexColumns.Add(CreateColumn("sys_indexes", "Type", "12", num++, "short", false, true, null));
					indexColumns.Add(CreateColumn("sys_indexes", "SortOrder", "255", num++, "string", false, true, null));
					indexColumns.Add(CreateColumn("sys_indexes", "Ordinal_Position", "12", num++, "short", false, true, null));
				}
			}
			return new ColumnCollection(indexColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		private ColumnCollection GetProcedureColumns()
		{
			lock (syncRoot)
			{
				if (procedureColumns == null)
				{
					procedureColumns = new ValueList<ColumnInfo>();
					int num = 0;
					procedureColumns.Add(CreateColumn("sys_procedures", "CatalogName", "255", num++, "string", false, true, null));
					procedureColumns.Add(CreateColumn("sys_procedures", "SchemaName", "255", num++, "string", false, true, null));
					procedureColumns.Add(CreateColumn("sys_procedures", "ProcedureName", "255", num++, "string", false, true, null));
					procedureColumns.Add(CreateColumn("sys_procedures", "Description", "512", num++, "string", false, true, null));
					procedureColumns.Add(CreateColumn("sys_procedures", "ProcedureType", "512", num++, "string", false, true, null));
				}
			}
			return new ColumnCollection(procedureColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// The scale column is named NumbericScale, matching the key that GetProcedureParameterRows
		/// writes.
		/// </summary>
		private ColumnCollection GetProcedureParameterColumns()
		{
			lock (syncRoot)
			{
				if (procedureParameterColumns == null)
				{
					procedureParameterColumns = new ValueList<ColumnInfo>();
					int num = 0;
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "CatalogName", "255", num++, "string", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "SchemaName", "255", num++, "string", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "ProcedureName", "512", num++, "string", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "ColumnName", "512", num++, "string", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "Direction", "12", num++, "int", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "DataType", "12", num++, "int", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "DataTypeName", "32", num++, "string", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "NumericPrecision", "12", num++, "int", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "Length", "12", num++, "int", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "NumbericScale", "5", num++, "int", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "IsNullable", "3", num++, "boolean", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "IsRequired", "3", num++, "boolean", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "IsArray", "3", num++, "boolean", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "Description", "512", num++, "string", false, true, null));
					procedureParameterColumns.Add(CreateColumn("sys_procedureparameters", "Ordinal", "12", num++, "int", false, true, null));
				}
			}
			return new ColumnCollection(procedureParameterColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}
		
		
		private ColumnCollection GetKeyColumnColumns()
		{
			lock (syncRoot)
			{
				if (keyColumnColumns == null)
				{
					keyColumnColumns = new ValueList<ColumnInfo>();
					int num = 0;
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "CatalogName", "255", num++, "string", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "SchemaName", "255", num++, "string", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "TableName", "512", num++, "string", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "ColumnName", "512", num++, "string", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "IsKey", "3", num++, "boolean", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "IsForeignKey", "3", num++, "boolean", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "PrimaryKeyName", "255", num++, "string", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "ForeignKeyName", "255", num++, "string", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "ReferencedCatalogName", "512", num++, "string", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "ReferencedSchemaName", "512", num++, "string", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "ReferencedTableName", "512", num++, "string", false, true, null));
					keyColumnColumns.Add(CreateColumn("sys_keycolumns", "ReferencedColumnName", "512", num++, "string", false, true, null));
				}
			}
			return new ColumnCollection(keyColumnColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Uses the sys_keycolumns table name and the same twelve columns as the key column layout,
		/// so both tables expose one row shape.
		/// </summary>
		private ColumnCollection GetForeignKeyColumns()
		{
			lock (syncRoot)
			{
				if (foreignKeyColumns == null)
				{
					foreignKeyColumns = new ValueList<ColumnInfo>();
					int num = 0;
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "CatalogName", "255", num++, "string", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "SchemaName", "255", num++, "string", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "TableName", "512", num++, "string", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "ColumnName", "512", num++, "string", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "IsKey", "3", num++, "boolean", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "IsForeignKey", "3", num++, "boolean", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "PrimaryKeyName", "255", num++, "string", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "ForeignKeyName", "255", num++, "string", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "ReferencedCatalogName", "512", num++, "string", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "ReferencedSchemaName", "512", num++, "string", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "ReferencedTableName", "512", num++, "string", false, true, null));
					foreignKeyColumns.Add(CreateColumn("sys_keycolumns", "ReferencedColumnName", "512", num++, "string", false, true, null));
				}
			}
			return new ColumnCollection(foreignKeyColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Ten columns describing connection properties. The session rows added in ExecuteQuery
		/// fill the same table.
		/// </summary>
		private ColumnCollection GetConnectionPropColumns()
		{
			lock (syncRoot)
			{
				if (connectionPropColumns == null)
				{
					connectionPropColumns = new ValueList<ColumnInfo>();
					int num = 0;
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "Name", "255", num++, "string", false, true, null));
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "ShortDescription", "2000", num++, "string", false, true, null));
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "Type", "255", num++, "string", false, true, null));
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "Values", "2000", num++, "string", false, true, null));
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "Default", "2000", num++, "string", false, true, null));
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "Category", "255", num++, "string", false, true, null));
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "Required", "3", num++, "boolean", false, true, null));
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "Value", "255", num++, "string", false, true, null));
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "IsSessionProperty", "255", num++, "string", false, true, null));
					connectionPropColumns.Add(CreateColumn("sys_connection_props", "IsSensitive", "255", num++, "string", false, true, null));
				}
			}
			return new ColumnCollection(connectionPropColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Upper-case NAME and VALUE match the keys written by CreateSqlInfoRow. FilterRows looks
		/// rows up by the resolved criteria column name, so these names also decide which filters
		/// can match.
		/// </summary>
		private ColumnCollection GetSqlInfoColumns()
		{
			lock (syncRoot)
			{
				if (sqlInfoColumns == null)
				{
					sqlInfoColumns = new ValueList<ColumnInfo>();
					int num = 0;
					sqlInfoColumns.Add(CreateColumn("sys_sqlinfo", "NAME", "255", num++, "string", false, true, null));
					sqlInfoColumns.Add(CreateColumn("sys_sqlinfo", "VALUE", "2000", num++, "string", false, true, null));
				}
			}
			return new ColumnCollection(sqlInfoColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Id is the only key column. IsRunning and AffectedRows are the only columns built with
		/// the read-only argument set to false.
		/// </summary>
		private ColumnCollection GetQueryStatsColumns()
		{
			lock (syncRoot)
			{
				if (queryStatsColumns == null)
				{
					queryStatsColumns = new ValueList<ColumnInfo>();
					int num = 0;
					queryStatsColumns.Add(CreateColumn("sys_querystats", "Id", "255", num++, "string", true, true, null));
					queryStatsColumns.Add(CreateColumn("sys_querystats", "ConnectionId", "255", num++, "string", false, true, null));
					queryStatsColumns.Add(CreateColumn("sys_querystats", "Sql", "255", num++, "string", false, true, null));
					queryStatsColumns.Add(CreateColumn("sys_querystats", "StartTime", "255", num++, "timestamp", false, true, null));
					queryStatsColumns.Add(CreateColumn("sys_querystats", "IsRunning", "3", num++, "boolean", false, false, null));
					queryStatsColumns.Add(CreateColumn("sys_querystats", "AffectedRows", "255", num++, "long", false, false, null));
				}
			}
			return new ColumnCollection(queryStatsColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Other is declared as the key column, and Status, Info and AffectedRows are not
		/// read-only.
		/// </summary>
		private ColumnCollection GetSyncStatusColumns()
		{
			lock (syncRoot)
			{
				if (syncStatusColumns == null)
				{
					syncStatusColumns = new ValueList<ColumnInfo>();
					int num = 0;
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "ReplicateId", "255", num++, "string", false, true, null));
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "Source", "4000", num++, "string", false, true, null));
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "Destination", "4000", num++, "string", false, true, null));
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "Query", "4000", num++, "string", false, true, null));
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "LastModTime", "255", num++, "timestamp", false, true, null));
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "LastRunTime", "255", num++, "timestamp", false, true, null));
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "Status", "255", num++, "string", false, false, null));
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "Info", "255", num++, "string", false, false, null));
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "AffectedRows", "255", num++, "long", false, false, null));
					syncStatusColumns.Add(CreateColumn("sys_syncstatus", "Other", "4000", num++, "string", true, true, null));
				}
			}
			return new ColumnCollection(syncStatusColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		private ColumnCollection GetOptionColumns()
		{
			lock (syncRoot)
			{
				if (optionColumns == null)
				{
					optionColumns = new ValueList<ColumnInfo>();
					int num = 0;
					optionColumns.Add(CreateColumn("sys_options", "Name", "255", num++, "string", false, true, null));
					optionColumns.Add(CreateColumn("sys_options", "Value", "2000", num++, "string", false, true, null));
				}
			}
			return new ColumnCollection(optionColumns.Y(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Returns the name of the first column with the IsKey flag set on the given table. It
		/// returns the empty string when the table is null, when no key column exists, or when the
		/// column lookup throws, since every exception is swallowed here. Callers treat the empty
		/// string as the signal to fall back.
		/// </summary>
		public static string FindPrimaryKeyColumn(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.IDataConnection conn)
		{
			string result = "";
			try
			{
				if (table != null)
				{
					EvdeFen.Sql.ColumnInfo[] columns = conn.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
					EvdeFen.Sql.ColumnInfo[] array = columns;
					foreach (EvdeFen.Sql.ColumnInfo columnInfo in array)
					{
						if (columnInfo.GetIsKey())
						{
							result = columnInfo.GetColumnName();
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

		/// <summary>
		/// Each configuration entry must be exactly "OutputName = SourceName". For example, "Owner
		/// = owner_id" gives an override writing GetExtraInfo("owner_id") into column Owner. An
		/// entry with more tokens, or without the equals sign, fails, and every failure is rethrown
		/// as a CompileException. Entries with an empty name on either side are dropped. A missing
		/// setting yields an empty list.
		/// </summary>
		private static ValueList<ColumnOverride> LoadCustomColumns(EvdeFen.Sql.DbOptions customizedOption)
		{
			string[] configAsStringArray = ConfigAccess.v.GetConfigAsStringArray(customizedOption);
			if (configAsStringArray == null)
			{
				return new ValueList<ColumnOverride>();
			}
			ValueList<ColumnOverride> overrides = new ValueList<ColumnOverride>();
			foreach (string s in configAsStringArray)
			{
				EvdeFen.Sql.SqlTokenizer sqlTokenizer = new EvdeFen.Sql.SqlTokenizer(s);
				try
				{
					string outputName = sqlTokenizer.NextToken().Value;
					sqlTokenizer.EnsureNextToken("=");
					string sourceName = sqlTokenizer.NextToken().Value;
					if (!sqlTokenizer.EOF())
					{
						throw new CompileException("ParseReference", ErrorFactory2.Format("CustomizedSysTableOrViewColumns value is invalid.", new object[0]));
					}
					if (!StringHelper.IsNullOrEmpty(outputName) && !StringHelper.IsNullOrEmpty(sourceName))
					{
						overrides.Add(new ColumnOverride(outputName, sourceName));
					}
				}
				catch (System.Exception exception)
				{
					throw new CompileException("", StringHelper.GetMessage(exception), exception);
				}
			}
			return overrides;
		}

		/// <summary>
		/// Each key becomes a row with IsKey "false" and IsForeignKey "true". When the referenced
		/// catalog or schema is null, the connection's own catalog or schema name is used in its
		/// place. The import or export label passed in is stored as ForeignKeyType.
		/// </summary>
		private ValueList<BuilderState> CreateForeignKeyRows(EvdeFen.Sql.ForeignKeyInfo[] foreignkeys, string foreignKeyType)
		{
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			EvdeFen.Sql.ForeignKeyInfo[] array = foreignkeys;
			foreach (EvdeFen.Sql.ForeignKeyInfo foreignKeyInfo in array)
			{
				BuilderState row = SessionFactory.CreateSession();
				row.PutValue("CatalogName", foreignKeyInfo.GetFkCatalogName());
				row.PutValue("SchemaName", foreignKeyInfo.GetFkSchemaName());
				row.PutValue("TableName", foreignKeyInfo.GetFkTableName());
				row.PutValue("ColumnName", foreignKeyInfo.GetFkColumnName());
				row.PutValue("IsKey", "false");
				row.PutValue("IsForeignKey", "true");
				row.PutValue("PrimaryKeyName", foreignKeyInfo.GetPkName());
				row.PutValue("ForeignKeyName", foreignKeyInfo.GetFkName());
				string pkCatalogName = foreignKeyInfo.GetPkCatalogName();
				row.PutValue("ReferencedCatalogName", (pkCatalogName != null) ? pkCatalogName : connection.GetCatalogName());
				string pkSchemaName = foreignKeyInfo.GetPkSchemaName();
				row.PutValue("ReferencedSchemaName", (pkSchemaName != null) ? pkSchemaName : connection.GetSchemaName());
				row.PutValue("ReferencedTableName", foreignKeyInfo.GetPkTableName());
				row.PutValue("ReferencedColumnName", foreignKeyInfo.GetPkColumnName());
				row.PutValue("ForeignKeyType", foreignKeyType);
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// PrimaryKeyName is written only when the column's extra info has a non-empty value, so
		/// keys without a name leave that field unset.
		/// </summary>
		private static ValueList<BuilderState> CreatePrimaryKeyRows(EvdeFen.Sql.ColumnInfo[] columns)
		{
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			EvdeFen.Sql.ColumnInfo[] array = columns;
			foreach (EvdeFen.Sql.ColumnInfo columnInfo in array)
			{
				BuilderState row = SessionFactory.CreateSession();
				row.PutValue("CatalogName", columnInfo.GetCatalogName());
				row.PutValue("SchemaName", columnInfo.GetSchemaName());
				row.PutValue("TableName", columnInfo.GetTableName());
				row.PutValue("ColumnName", columnInfo.GetColumnName());
				row.PutValue("IsKey", "true");
				row.PutValue("IsForeignKey", "false");
				string extraInfo = columnInfo.GetExtraInfo("PrimaryKeyName");
				if (!StringHelper.IsNullOrEmpty(extraInfo))
				{
					row.PutValue("PrimaryKeyName", extraInfo);
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Builds a new list and leaves the cached rows untouched. Rows with a null value in the
		/// filter column are always dropped. LIKE goes through PatternMatcher and equality uses
		/// StringHelper.e. Any other operator, for example &lt;&gt;, matches nothing, and the
		/// result is empty.
		/// </summary>
		private static ValueList<BuilderState> FilterRows(string colName, string opStr, string value, ValueList<BuilderState> cached_res)
		{
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			ItemEnumerator<BuilderState> enumerator = cached_res.b();
			try
			{
				while (enumerator.MoveNext())
				{
					BuilderState current = enumerator.Current;
					string text = current.GetValue(colName);
					if (text != null)
					{
						bool matches = false;
						if (StringHelper.e(opStr, "LIKE"))
						{
							matches = PatternMatcher.G(text, StringHelper.GA(value));
						}
						else if (opStr.Equals("="))
						{
							matches = StringHelper.e(text, value);
						}
						if (matches)
						{
							rows.Add(current);
						}
					}
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((System.IDisposable)enumerator).Dispose();
				}
			}
			return rows;
		}

		/// <summary>
		/// Only a single comparison filters the rows, and it needs a SqlGeneralColumn on the left,
		/// an operator and a right side. For any other shape of condition, or no condition, every
		/// row is returned unfiltered. Errors while evaluating the right side are rethrown as
		/// CompileExceptions.
		/// </summary>
		private ValueList<BuilderState> GetSqlInfoRows(EvdeFen.Sql.SqlConditionNode conNode, SharePointConnection2 iConnection)
		{
			ValueList<BuilderState> rows = this.BuildSqlInfoRows(iConnection);
			if (conNode is EvdeFen.Sql.SqlCriteria)
			{
				EvdeFen.Sql.SqlCriteria sqlCriteria = (EvdeFen.Sql.SqlCriteria)conNode;
				if (sqlCriteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && sqlCriteria.GetOperatorAsString() != null && sqlCriteria.GetRight() != null)
				{
					try
					{
						string resolvedLeftName = sqlCriteria.GetResolvedLeftName();
						string operatorAsString = sqlCriteria.GetOperatorAsString();
						EvdeFen.Sql.SqlValue sqlValue = sqlCriteria.GetRight().Evaluate();
						return FilterRows(resolvedLeftName, operatorAsString, sqlValue.GetValueAsString(null), rows);
					}
					catch (System.Exception ex)
					{
						throw new CompileException("", StringHelper.GetMessage(ex), ex);
					}
				}
			}
			return rows;
		}

		/// <summary>
		/// Filters exactly as GetSqlInfoRows does, but over the configuration option rows, which
		/// are keyed Name and Value.
		/// </summary>
		private static ValueList<BuilderState> GetOptionRows(EvdeFen.Sql.SqlConditionNode conNode)
		{
			ValueList<BuilderState> rows = BuildOptionRows();
			if (conNode is EvdeFen.Sql.SqlCriteria)
			{
				EvdeFen.Sql.SqlCriteria sqlCriteria = (EvdeFen.Sql.SqlCriteria)conNode;
				if (sqlCriteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && sqlCriteria.GetOperatorAsString() != null && sqlCriteria.GetRight() != null)
				{
					try
					{
						string resolvedLeftName = sqlCriteria.GetResolvedLeftName();
						string operatorAsString = sqlCriteria.GetOperatorAsString();
						EvdeFen.Sql.SqlValue sqlValue = sqlCriteria.GetRight().Evaluate();
						return FilterRows(resolvedLeftName, operatorAsString, sqlValue.GetValueAsString(null), rows);
					}
					catch (System.Exception ex)
					{
						throw new CompileException("", StringHelper.GetMessage(ex), ex);
					}
				}
			}
			return rows;
		}

		/// <summary>
		/// Returns exactly one row, filled from the static connection properties and not from this
		/// instance's connection.
		/// </summary>
		private ValueList<BuilderState> GetInformationRows()
		{
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			BuilderState row = SessionFactory.CreateSession();
			row.PutValue("Product", ConnectionProperties.GetConnectionProperty("Product"));
			row.PutValue("Version", ConnectionProperties.GetConnectionProperty("Version"));
			row.PutValue("Datasource", ConnectionProperties.GetConnectionProperty("Datasource"));
			row.PutValue("NodeId", ConnectionProperties.GetConnectionProperty("NodeId"));
			row.PutValue("HelpURL", ConnectionProperties.GetConnectionProperty("HelpURL"));
			row.PutValue("License", ConnectionProperties.GetConnectionProperty("License"));
			row.PutValue("Location", ConnectionProperties.GetConnectionProperty("Location"));
			row.PutValue("Environment", ConnectionProperties.GetConnectionProperty("Environment"));
			row.PutValue("DataSyncVersion", ConnectionProperties.GetConnectionProperty("DataSyncVersion"));
			row.PutValue("DataSyncCategory", ConnectionProperties.GetConnectionProperty("DataSyncCategory"));
			rows.Add(row);
			return rows;
		}

		/// <summary>
		/// Builds the capability rows in a fixed order, with most flags read through IsSupported.
		/// Identifier quotes default to square brackets when the options are unset. The row count
		/// varies by one, because DIALECT appears only when that option holds a non-null value that
		/// is not a Dialect object. The cast to string requires that value to be a string.
		/// </summary>
		private ValueList<BuilderState> BuildSqlInfoRows(SharePointConnection2 iConnection)
		{
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			string aggregateFunctions = "";
			if (IsSupported("aggs"))
			{
				aggregateFunctions = "AVG, COUNT, MAX, MIN, SUM, DISTINCT";
			}
			rows.Add(CreateSqlInfoRow("AGGREGATE_FUNCTIONS", aggregateFunctions));
			rows.Add(CreateSqlInfoRow("COUNT", IsSupported("count") ? "YES" : "NO"));
			rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_OPEN_CHAR", connection.GetDbOptionStringOr(EvdeFen.Sql.DbOptions.IdentifierOpenQuote, "[")));
			rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_CLOSE_CHAR", connection.GetDbOptionStringOr(EvdeFen.Sql.DbOptions.IdentifierCloseQuote, "]")));
			TextBuilder stringBuilder = new TextBuilder();
			// The supported operators are joined with a comma and a space. When
			// GetSupportedOperators returns null, the row holds the empty text of the unused
			// builder.
			if (GetSupportedOperators() != null)
			{
				string[] array = GetSupportedOperators();
				foreach (string value in array)
				{
					if (stringBuilder.X() > 0)
					{
						stringBuilder.vQ(", ");
					}
					stringBuilder.vQ(value);
				}
			}
			rows.Add(CreateSqlInfoRow("SUPPORTED_OPERATORS", stringBuilder.ToString()));
			// GROUP_BY is NO unless groupby is enabled. In that case it is NO_RELATION or
			// EQUALS_SELECT, and SQL_GB_COLLATE is appended when groupbycollate is also enabled.
			// For example, groupby and groupbycollate without groupbynorelation give
			// "EQUALS_SELECT, SQL_GB_COLLATE".
			string groupBy = "NO";
			if (IsSupported("groupby"))
			{
				groupBy = "";
				if (IsSupported("groupbynorelation"))
				{
					groupBy = "NO_RELATION";
				}
				else
				{
					groupBy = "EQUALS_SELECT";
				}
				if (IsSupported("groupbycollate"))
				{
					groupBy += ", SQL_GB_COLLATE";
				}
			}
			rows.Add(CreateSqlInfoRow("GROUP_BY", groupBy));
			string joinCapabilities = "";
			// joins is tested before joinsfull, so when both are enabled the shorter LEFT, RIGHT,
			// FULL, INNER list is reported. The subquery rows below follow the same precedence.
			if (IsSupported("joins"))
			{
				joinCapabilities = "LEFT, RIGHT, FULL, INNER";
			}
			else if (IsSupported("joinsfull"))
			{
				joinCapabilities = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
			}
			rows.Add(CreateSqlInfoRow("OJ_CAPABILITIES", (IsSupported("joins") || IsSupported("joinsfull")) ? joinCapabilities : "NO"));
			rows.Add(CreateSqlInfoRow("OUTER_JOINS", (IsSupported("joins") || IsSupported("joinsfull")) ? "YES" : "NO"));
			string subqueries = "";
			if (IsSupported("subqueries"))
			{
				subqueries = "COMPARISON, EXISTS, IN";
			}
			else if (IsSupported("subqueriesfull"))
			{
				subqueries = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
			}
			rows.Add(CreateSqlInfoRow("SUBQUERIES", (IsSupported("subqueries") || IsSupported("subqueriesfull")) ? subqueries : "NO"));
			rows.Add(CreateSqlInfoRow("STRING_FUNCTIONS", FormatStringFunctions(connection.GetDbOptionString(EvdeFen.Sql.DbOptions.StringFunctions))));
			rows.Add(CreateSqlInfoRow("NUMERIC_FUNCTIONS", FormatNumericFunctions(connection.GetDbOptionString(EvdeFen.Sql.DbOptions.NumericFunctions))));
			rows.Add(CreateSqlInfoRow("TIMEDATE_FUNCTIONS", FormatTimeDateFunctions(connection.GetDbOptionString(EvdeFen.Sql.DbOptions.TimeDateFunctions))));
			rows.Add(CreateSqlInfoRow("REPLICATION_SKIP_TABLES", connection.GetDbOptionStringOr(EvdeFen.Sql.DbOptions.ReplicationSkipTables, null)));
			rows.Add(CreateSqlInfoRow("REPLICATION_TIMECHECK_COLUMNS", connection.GetDbOptionStringOr(EvdeFen.Sql.DbOptions.ReplicationTimeCheckColumns, null)));
			rows.Add(CreateSqlInfoRow("IDENTIFIER_PATTERN", connection.GetDbOptionStringOr(EvdeFen.Sql.DbOptions.IdentifierPattern, null)));
			rows.Add(CreateSqlInfoRow("SUPPORT_TRANSACTION", connection.GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportTransaction, false) ? "YES" : "NO"));
			object obj = connection.GetDbOptionObject(EvdeFen.Sql.DbOptions.Dialect);
			if (obj != null && !(obj is EvdeFen.Sql.Dialect))
			{
				rows.Add(CreateSqlInfoRow("DIALECT", (string)obj));
			}
			rows.Add(CreateSqlInfoRow("KEY_PROPERTIES", connection.GetDbOptionStringOr(EvdeFen.Sql.DbOptions.KeyProperties, null)));
			rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_SCHEMAS", connection.GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false) ? "YES" : "NO"));
			rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_CATALOGS", connection.GetDbOptionBoolOr(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false) ? "YES" : "NO"));
			rows.Add(CreateSqlInfoRow("DataSyncVersion".ToUpper(), ConnectionProperties.GetConnectionProperty("DataSyncVersion")));
			rows.Add(CreateSqlInfoRow("DataSyncCategory".ToUpper(), ConnectionProperties.GetConnectionProperty("DataSyncCategory")));
			rows.Add(CreateSqlInfoRow("SUPPORTSENHANCEDSQL", SupportsEnhancedSql(iConnection) ? "true" : "false"));
			rows.Add(CreateSqlInfoRow("SUPPORTS_BATCH_OPERATIONS", (connection.IsBulkKeywordEnabled("bulkinsert") || connection.IsBulkKeywordEnabled("bulkupdate") || connection.IsBulkKeywordEnabled("bulkdelete")) ? "YES" : "NO"));
			rows.Add(CreateSqlInfoRow("SQL_CAP", GetSqlCapabilities()));
			// The preferred cache option is cast straight to string, so this option must hold a
			// string or null for the row to be built.
			rows.Add(CreateSqlInfoRow("PREFERRED_CACHE_OPTIONS", (string)connection.GetDbOption(EvdeFen.Sql.DbOptions.PreferredCacheOptions)));
			rows.Add(CreateSqlInfoRow("ENABLE_EF_ADVANCED_QUERY", ConfigAccess.v.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.EnableEFAdvancedQuery, false) ? "YES" : "NO"));
			return rows;
		}

		/// <summary>
		/// Walks every DbOptions value and reads its configured object. Strings, booleans and ints
		/// become text through ToString, so a boolean appears as True or False. A string array is
		/// joined with bare commas, so {"a", "b"} becomes "a,b". Options that are null or of any
		/// other type produce no row.
		/// </summary>
		private static ValueList<BuilderState> BuildOptionRows()
		{
			ValueList<BuilderState> rows = new ValueList<BuilderState>();
			System.Array values = System.Enum.GetValues(typeof(EvdeFen.Sql.DbOptions));
			if (values != null)
			{
				for (int i = 0; i < values.Length; i++)
				{
					EvdeFen.Sql.DbOptions dbOption = (EvdeFen.Sql.DbOptions)values.GetValue(i);
					object configAsObject = ConfigAccess.v.GetConfigAsObject(dbOption);
					if (configAsObject != null)
					{
						if (configAsObject is string || configAsObject is bool || configAsObject is int)
						{
							rows.Add(CreateOptionRow(System.Enum.GetName(typeof(EvdeFen.Sql.DbOptions), dbOption), configAsObject.ToString()));
						}
						else if (configAsObject is string[])
						{
							TextBuilder stringBuilder = new TextBuilder();
							string[] array = (string[])configAsObject;
							for (int j = 0; j < array.Length; j++)
							{
								if (j != 0)
								{
									stringBuilder.vQ(",");
								}
								stringBuilder.vQ(array[j]);
							}
							rows.Add(CreateOptionRow(System.Enum.GetName(typeof(EvdeFen.Sql.DbOptions), dbOption), stringBuilder.ToString()));
						}
					}
				}
			}
			return rows;
		}

		private static bool SupportsEnhancedSql(SharePointConnection2 iConnection)
		{
			bool result = false;
			EvdeFen.Sql.IDataAccess dataAccess = iConnection.GetDataAccess();
			// This walks the whole chain of data accesses. Any WrappedDataAccess in the chain
			// makes the result true, and an error from GetNext ends the walk.
			while (dataAccess != null)
			{
				if (dataAccess is WrappedDataAccess)
				{
					result = true;
				}
				try
				{
					dataAccess = dataAccess.GetNext();
				}
				catch (System.Exception)
				{
					dataAccess = null;
				}
			}
			return result;
		}

		/// <summary>
		/// Falls back to the fixed string function list when the option is empty.
		/// </summary>
		private static string FormatStringFunctions(string functions)
		{
			return FormatFunctionList(functions, "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING");
		}

		private static string FormatNumericFunctions(string functions)
		{
			return FormatFunctionList(functions, "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN");
		}

		private static string FormatTimeDateFunctions(string functions)
		{
			return FormatFunctionList(functions, "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR");
		}

		/// <summary>
		/// An empty or null list yields the default text unchanged. Otherwise each name from
		/// StringHelper.Uw is trimmed, upper-cased and joined with a single comma and no space. The
		/// result therefore has the same shape as the default lists.
		/// </summary>
		private static string FormatFunctionList(string functions, string defaultFunctions)
		{
			if (StringHelper.IsNullOrEmpty(functions))
			{
				return defaultFunctions;
			}
			TextBuilder builder = new TextBuilder();
			string[] names = StringHelper.Uw(functions, ',');
			foreach (string name in names)
			{
				string trimmed = name.Trim();
				if (builder.X() > 0)
				{
					builder.vQ(",");
				}
				builder.vQ(trimmed.ToUpper());
			}
			return builder.ToString();
		}

		/// <summary>
		/// Keys are upper-case NAME and VALUE to match the sys_sqlinfo layout, while
		/// CreateOptionRow uses Name and Value for sys_options.
		/// </summary>
		private static BuilderState CreateSqlInfoRow(string name, string value)
		{
			BuilderState row = SessionFactory.CreateSession();
			row.PutValue("NAME", name);
			row.PutValue("VALUE", value);
			return row;
		}

		private static BuilderState CreateOptionRow(string name, string value)
		{
			BuilderState row = SessionFactory.CreateSession();
			row.PutValue("Name", name);
			row.PutValue("Value", value);
			return row;
		}

		/// <summary>
		/// Every capability flag, such as groupby or joins, is answered by the connection's bulk
		/// keyword check for that keyword.
		/// </summary>
		private bool IsSupported(string optName)
		{
			bool result = connection.IsBulkKeywordEnabled(optName);
			return result;
		}

		private static string GetSqlCapabilities() 
		{
			string result = ConnectionProperties.GetSupportedKeywords();
			return result;
		}
		
		/// <summary>
		/// The default depends on the type: false for VIEW and true for anything else. When
		/// tableType is empty, the table's own type is used. An IsUpdateable extra value that
		/// ToBool reads as a boolean replaces the default. For example, a table whose extra info
		/// holds no IsUpdateable reports "true".
		/// </summary>
		private static string GetIsUpdateable(EvdeFen.Sql.TableInfo table, string tableType)
		{
			bool defaultValue;
			if (StringHelper.IsNullOrEmpty(tableType))
			{
				tableType = table.GetTableType();
			}
			if (StringHelper.EqualsIgnoreCase("VIEW", tableType)){defaultValue = false; } else { defaultValue = true; }
			string result = (StringHelper.ToBool(table.GetExtraInfo("IsUpdateable"), defaultValue) ? "true" : "false");
			return result;
		}
		
		private static string[] GetSupportedOperators() 
		{
			string[] result = ConnectionProperties.GetOperators();
			return result;
		}

		/// <summary>
		/// Loads both override lists before reading them, so neither can be null here. Table
		/// overrides come first and view overrides second. GetTablesViewsRows writes values in this
		/// same order, so changing it would shift every custom column.
		/// </summary>
		private static ValueList<ColumnOverride> MergeCustomTablesViews()
		{
			LoadCustomTables();
			LoadCustomViews();
			ValueList<ColumnOverride> merged = new ValueList<ColumnOverride>();
			ItemEnumerator<ColumnOverride> enumerator = customTables.b();
			try
			{
				while (enumerator.MoveNext())
				{
					ColumnOverride current = enumerator.Current;
					merged.Add(current);
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((System.IDisposable)enumerator).Dispose();
				}
			}
			enumerator = customViews.b();
			try
			{
				while (enumerator.MoveNext())
				{
					ColumnOverride current = enumerator.Current;
					merged.Add(current);
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((System.IDisposable)enumerator).Dispose();
				}
			}
			return merged;
		}

		/// <summary>
		/// None of the Load methods takes the lock itself. They run from layout builders that
		/// already hold syncRoot, so each list is read from configuration only once.
		/// </summary>
		private static void LoadCustomCatalogs()
		{
			if (customCatalogs == null)
			{
				customCatalogs = LoadCustomColumns(EvdeFen.Sql.DbOptions.CustomizedSysCatalogs);
			}
		}

		private static void LoadCustomTables()
		{
			if (customTables == null)
			{
				customTables = LoadCustomColumns(EvdeFen.Sql.DbOptions.CustomizedSysTables);
			}
		}

		private static void LoadCustomViews()
		{
			if (customViews == null)
			{
				customViews = LoadCustomColumns(EvdeFen.Sql.DbOptions.CustomizedSysViews);
			}
		}

		private static void LoadCustomTableColumns()
		{
			if (customTableColumns == null)
			{
				customTableColumns = LoadCustomColumns(EvdeFen.Sql.DbOptions.CustomizedSysTableColumns);
			}
		}

		private static void LoadCustomViewColumns()
		{
			if (customViewColumns == null)
			{
				customViewColumns = LoadCustomColumns(EvdeFen.Sql.DbOptions.CustomizedSysViewColumns);
			}
		}

		/// <summary>
		/// Wraps the factory call with fixed category and source names and default values for the
		/// trailing arguments, so every built-in layout column differs only in table, name, size,
		/// position, type, key and read-only flags, and extra.
		/// </summary>
		private static EvdeFen.Sql.ColumnInfo CreateColumn(string table, string columnName, string dataSize, int position, string dataType, bool isKey, bool isReadOnly, string extra)
		{
			EvdeFen.Sql.ColumnInfo result = ColumnInfoFactory.o("EvdeFen", "SharePoint", table, columnName, dataSize, position, dataType, isKey, isReadOnly, extra, "", "", "", false, null, false);
			return result;
		}
		
		/// <summary>
		/// Collects every value of the named criterion. Parameter markers are looked up by name in
		/// the supplied collection, and a missing parameter throws with status 400. Other
		/// expressions are evaluated to their string value. No match at all returns null instead of
		/// an empty array.
		/// </summary>
		private string[] GetCriteriaValues(EvdeFen.Sql.SqlQueryStatement select, string indexName, EvdeFen.Sql.QueryParameterCollection parameters)
		{
			EvdeFen.Sql.SqlExpression[] indexedInExpressions = ColumnInfoProvider.e(select.GetCriteria(), indexName);
			if (indexedInExpressions == null || indexedInExpressions.Length == 0)
			{
				return null;
			}
			string[] values = new string[indexedInExpressions.Length];
			for (int i = 0; i < indexedInExpressions.Length; i++)
			{
				if (ValueExpressionHelper.Y(indexedInExpressions[i]))
				{
					EvdeFen.Sql.QueryParameter queryParameter = ColumnInfoProvider.u(parameters, ((EvdeFen.Sql.SqlValueExpression)(object)indexedInExpressions[i]).GetParameterName());
					if (queryParameter == null)
					{
						throw ExceptionFactory.CreateExceptionWithText(400, ErrorFactory2.Format("Parameter {0} was not found in the parameter collection.", ((EvdeFen.Sql.SqlValueExpression)(object)indexedInExpressions[i]).GetParameterName()));
					}
					values[i] = queryParameter.GetValueAsString();
				}
				else
				{
					EvdeFen.Sql.SqlValue sqlValue = indexedInExpressions[i].Evaluate();
					values[i] = sqlValue.GetValueAsString(null);
				}
			}
			return values;
		}

		/// <summary>
		/// Reads a criterion value with the operator taken into account, unlike the raw filters,
		/// which pass true to ignore it.
		/// </summary>
		private string GetCriteriaValue(EvdeFen.Sql.SqlQueryStatement select, string indexName, EvdeFen.Sql.QueryParameterCollection parameters)
		{
			string result = ResolveCriteriaValue(select, indexName, parameters, false);
			return result;
		}

		/// <summary>
		/// Lets a criterion be written against a select-list alias or the underlying column. The
		/// first select column whose alias or name matches through StringHelper.e supplies both
		/// names. The column name is tried first and the alias second. For example, with SELECT
		/// TableName AS tn and indexName tn, TableName is looked up first and tn only if that
		/// yields null.
		/// </summary>
		private string ResolveCriteriaValue(EvdeFen.Sql.SqlQueryStatement select, string indexName, EvdeFen.Sql.QueryParameterCollection parameters, bool ignoreOperator)
		{
			string columnName = indexName;
			string alias = indexName;
			EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> enumerator = select.GetColumns().GetEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					EvdeFen.Sql.SqlColumn current = enumerator.Current;
					if (StringHelper.e(indexName, current.GetAlias()) || StringHelper.e(indexName, current.GetColumnName()))
					{
						columnName = current.GetColumnName();
						alias = current.GetAlias();
						break;
					}
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((System.IDisposable)enumerator).Dispose();
				}
			}
			string value = GetIndexedValue(select, columnName, parameters, ignoreOperator);
			if (value == null && !StringHelper.e(columnName, alias))
			{
				return GetIndexedValue(select, alias, parameters, ignoreOperator);
			}
			return value;
		}

		/// <summary>
		/// Returns null when no matching criterion exists or when it evaluates to SQL NULL. A
		/// parameter marker is resolved through the parameter collection and throws a 400 error
		/// when the parameter is missing. Any other expression is evaluated and returned as a
		/// string.
		/// </summary>
		private string GetIndexedValue(EvdeFen.Sql.SqlQueryStatement select, string indexName, EvdeFen.Sql.QueryParameterCollection parameters, bool ignoreOperator)
		{
			EvdeFen.Sql.SqlExpression indexedExpression = ColumnInfoProvider.G(select.GetCriteria(), indexName, ignoreOperator);
			if (indexedExpression == null)
			{
				return null;
			}
			if (ValueExpressionHelper.Y(indexedExpression))
			{
				EvdeFen.Sql.QueryParameter queryParameter = ColumnInfoProvider.u(parameters, ((EvdeFen.Sql.SqlValueExpression)(object)indexedExpression).GetParameterName());
				if (queryParameter == null)
				{
					throw ExceptionFactory.CreateExceptionWithText(400, ErrorFactory2.Format("Parameter {0} was not found in the parameter collection.", ((EvdeFen.Sql.SqlValueExpression)(object)indexedExpression).GetParameterName()));
				}
				return queryParameter.GetValueAsString();
			}
			EvdeFen.Sql.SqlValue sqlValue = indexedExpression.Evaluate();
			if (sqlValue.GetValueType() == EvdeFen.Sql.SqlValueType.NULL)
			{
				return null;
			}
			return sqlValue.GetValueAsString(null);
		}

		/// <summary>
		/// One lock shared by all instances. It guards the lazy construction of every static layout
		/// and override list.
		/// </summary>
		private static object syncRoot = new object();
		
		/// <summary>
		/// Pairs the column name that appears in a metadata table with the key used to read the
		/// value from an item's extra info. Both are set once from a parsed configuration entry.
		/// </summary>
		private sealed class ColumnOverride
		{
			public ColumnOverride(string outputName, string sourceName)
			{
				OutputName = outputName;
				SourceName = sourceName;
			}

			public string OutputName;
			public string SourceName;
		}
	}

}
