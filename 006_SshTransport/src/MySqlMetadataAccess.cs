/*
 * Answers SELECT queries on virtual system tables such as sys_tables, sys_tablecolumns,
 * sys_keycolumns and sys_sqlinfo, building the rows from the wrapped connection's listings,
 * settings and session state. GetColumns returns each table's column definition. Each definition
 * is built once under a shared lock and kept in static fields, together with customized columns
 * parsed from configuration. ExecuteQuery calls GetColumns first and reads names and LIKE patterns
 * from the WHERE clause into locals and instance fields. It then dispatches to a builder that
 * lists objects, filters them by those patterns and turns them into MetadataRows. Several builders
 * read static state that only the GetColumns step fills.
 */
namespace SshTransport {
using System;
using System.Collections.Generic;

using EvdeFen.Sql;
	
/// <summary>
/// Acts both as a data access, through ProxyIDataAccess, and as an IQueryEvaluation. The static
/// fields are per-table column definitions and customized-column lists. They are shared by every
/// instance and filled lazily on first request. The instance fields are the connection handle, an
/// optional data type extension, and the LIKE patterns of the query that ExecuteQuery is currently
/// answering.
/// </summary>
internal class MySqlMetadataAccess : ProxyIDataAccess, IQueryEvaluation
{
	// static definition for sys_catalogs
	static private ParameterCollection<ColumnInfo> catalogsColumns;

	// static definition for sys_schemas
	static private ParameterCollection<ColumnInfo> schemasColumns;

	// static definition for sys_tablesviews
	static private ParameterCollection<ColumnInfo> tablesViewsColumns;

	// static definition for sys_tables
	static private ParameterCollection<ColumnInfo> tablesColumns;

	// static definition for sys_views
	static private ParameterCollection<ColumnInfo> viewsColumns;

	// static definition for sys_tablecolumns
	static private ParameterCollection<ColumnInfo> tableColumnsColumns;

	// static definition for sys_viewcolumns
	static private ParameterCollection<ColumnInfo> viewColumnsColumns;

	// static definition for sys_procedures
	static private ParameterCollection<ColumnInfo> proceduresColumns;

	// static definition for sys_procedureparameters
	static private ParameterCollection<ColumnInfo> procedureParametersColumns;

	// static definition for sys_keycolumns
	static private ParameterCollection<ColumnInfo> keyColumnsColumns;

	// static definition for sys_foreignkeys
	static private ParameterCollection<ColumnInfo> foreignKeysColumns;

	// static definition for sys_connection_props
	static private ParameterCollection<ColumnInfo> connectionPropsColumns;

	// static definition for sys_sqlinfo
	static private ParameterCollection<ColumnInfo> sqlInfoColumns;

	// static definition for sys_querystats
	static private ParameterCollection<ColumnInfo> queryStatsColumns;

	// static definition for sys_syncstatus
	static private ParameterCollection<ColumnInfo> syncStatusColumns;

	// static definition for sys_identity
	static private ParameterCollection<ColumnInfo> identityColumns;

	// static definition for sys_indexes
	static private ParameterCollection<ColumnInfo> indexesColumns;

	// static definition for sys_options
	static private ParameterCollection<ColumnInfo> optionsColumns;

	// static definition for sys_information
	static private ParameterCollection<ColumnInfo> informationColumns;

	// ordinals of the sys_tablesviews columns by lower case name
	static private NameMap tablesViewsColumnIndex;

	// customized columns of sys_tablecolumns
	static private ParameterCollection<ColumnOverride> customTableColumns;

	// customized columns of sys_viewcolumns
	static private ParameterCollection<ColumnOverride> customViewColumns;

	// customized columns of sys_tables
	static private ParameterCollection<ColumnOverride> customTables;

	// customized columns of sys_views
	static private ParameterCollection<ColumnOverride> customViews;

	// customized columns of sys_tablesviews
	static private ParameterCollection<ColumnOverride> customTablesViews;

	// customized columns of sys_catalogs
	static private ParameterCollection<ColumnOverride> customCatalogs;

	/// <summary>
	/// Holds the SchemaName LIKE value of the current query, or null. ExecuteQuery assigns it
	/// before calling any builder. The table, view, index, column and procedure builders then
	/// post-filter their listings with it, but only when it is non-null and contains a LIKE
	/// wildcard.
	/// </summary>
	private string schemaNamePattern;
	/// <summary>
	/// Holds the TableName LIKE value, set and applied the same way as the schema pattern. It
	/// narrows tables, views, indexes and columns. For sys_viewcolumns it is also applied inside
	/// GetColumnRows to the columns of each listed view.
	/// </summary>
	private string tableNamePattern;
	/// <summary>
	/// Holds the ColumnName LIKE value. GetColumnRows filters column names with it, and
	/// GetProcedureParameters filters parameter names with it, because sys_procedureparameters
	/// exposes those names under ColumnName.
	/// </summary>
	private string columnNamePattern;
	/// <summary>
	/// Holds the ProcedureName LIKE value used by GetProcedures and GetProcedureParameters.
	/// ExecuteQuery assigns it after the three table-related patterns and after the exact schema,
	/// table and column names are resolved.
	/// </summary>
	private string procedureNamePattern;
	/// <summary>
	/// Set only when the connection passed in is a DataConnectionHandle. Every listing, setting and
	/// property read in this class goes through it, so a non-handle connection leaves it null and
	/// later calls have nothing to read from.
	/// </summary>
	private DataConnectionHandle connection;
	/// <summary>
	/// Built from the handle only in the constructor, and SetConnection leaves it as is. When it is
	/// null, or when it returns an empty name, GetColumnRows takes the type name from
	/// DataTypeNames.b instead.
	/// </summary>
	private IDataTypeExtension dataTypeExtension;

	// lock object used to lazy load the static columns.
	static private object syncRoot = new object();
	static private string foreignKeyNameFormat = "FK_{0}_{1}_REF_{2}_{3}";

	/// <summary>
	/// Passes the connection and null to the base constructor. Only a DataConnectionHandle fills
	/// the connection and the data type extension. Any other IDataConnection leaves both fields
	/// null.
	/// </summary>
	public MySqlMetadataAccess(IDataConnection dataConnection) : base((IDataConnection)dataConnection, null)
	{
		bool isHandle = dataConnection is DataConnectionHandle;
		if (isHandle)
		{
			this.connection = (DataConnectionHandle)((IDataConnection)dataConnection);
			this.dataTypeExtension = this.connection.CreateDataTypeExtension();
		}
	}

	/// <summary>
	/// Swaps the handle used by later queries. A non-handle argument is ignored and the previous
	/// handle is kept. The data type extension built by the constructor is not recreated, so type
	/// names still come from the extension of the first handle.
	/// </summary>
	public void SetConnection(IDataConnection dataConnection)
	{
		bool isHandle = dataConnection is DataConnectionHandle;
		if (isHandle)
		{
			this.connection = (DataConnectionHandle)((IDataConnection)dataConnection);
		}
	}

	/// <summary>
	/// Returns a new MetadataQueryEvaluation for every query. This method makes no check of its
	/// own, so whether the query is accepted is left to that object.
	/// </summary>
	public IQueryEvaluationResult CanExecute(SQLQuery query)
	{
		IQueryEvaluationResult result = new MetadataQueryEvaluation(query);
		return result;
	}

	/// <summary>
	/// Returns the stored handle, which is null when neither the constructor nor SetConnection
	/// received a DataConnectionHandle.
	/// </summary>
	public IDataConnection GetConnection()
	{
		IDataConnection result = this.connection;
		return result;
	}

	/// <summary>
	/// Delegates to the handle's BuildOptions. With a null handle the call raises a
	/// NullReferenceException before any option is read.
	/// </summary>
	public override DbOption GetDbOption()
	{
		DbOption result = connection.BuildOptions();
		return result;
	}

	// <summary>
	// Get the metadata of the available columns in the given system table
	// </summary>
	// <param name="catalog">The catalog name</param>
	// <param name="schema">The schema name</param>
	// <param name="tableName">The system table name</param>
	// <returns>
	// The columns available for the given system table.
	// </returns>
	public override ColumnInfo[] GetColumns(string catalog, string schema, string tableName)
	{
		// Only tableName decides the result; catalog and schema are not read. The names are tried
		// in a fixed order, and the first MatchesWildcard hit selects the getter for that system
		// table. Each getter builds its static definition on first use and afterwards wraps the
		// cached list.
		ColumnInfoSet columns;
		bool matches = SecurityHelpers.MatchesWildcard("sys_catalogs", tableName);
		if (matches)
		{
			columns = this.GetCatalogsMetadata();
		}
		else
		{
			matches = SecurityHelpers.MatchesWildcard("sys_schemas", tableName);
			if (matches)
			{
				columns = this.GetSchemasMetadata();
			}
			else
			{
				matches = SecurityHelpers.MatchesWildcard("sys_tables", tableName);
				if (matches)
				{
					columns = this.GetTablesMetadata();
				}
				else
				{
					matches = SecurityHelpers.MatchesWildcard("sys_views", tableName);
					if (matches)
					{
						columns = this.GetViewsMetadata();
					}
					else
					{
						matches = SecurityHelpers.MatchesWildcard("sys_tablesviews", tableName);
						if (matches)
						{
							columns = this.GetTablesViewsMetadata();
						}
						else
						{
							matches = SecurityHelpers.MatchesWildcard("sys_tablecolumns", tableName);
							if (matches)
							{
								columns = this.GetTableColumnsMetadata();
							}
							else
							{
								matches = SecurityHelpers.MatchesWildcard("sys_viewcolumns", tableName);
								if (matches)
								{
									columns = this.GetViewColumnsMetadata();
								}
								else
								{
									matches = SecurityHelpers.MatchesWildcard("sys_procedures", tableName);
									if (matches)
									{
										columns = this.GetProceduresMetadata();
									}
									else
									{
										matches = SecurityHelpers.MatchesWildcard("sys_procedureparameters", tableName);
										if (matches)
										{
											columns = this.GetProcedureParametersMetadata();
										}
										else
										{
											matches = SecurityHelpers.MatchesWildcard("sys_keycolumns", tableName);
											if (matches)
											{
												columns = this.GetKeyColumnsMetadata();
											}
											else
											{
												matches = SecurityHelpers.MatchesWildcard("sys_foreignkeys", tableName);
												if (matches)
												{
													columns = this.GetForeignKeysMetadata();
												}
												else
												{
													// Two spellings select the same definition:
													// sys_connection_props and
													// sys_connection_properties. ExecuteQuery accepts
													// the same pair when it dispatches to the row
													// builder.
													matches = SecurityHelpers.MatchesWildcard("sys_connection_props", tableName) || SecurityHelpers.MatchesWildcard("sys_connection_properties", tableName);
													if (matches)
													{
														columns = this.GetConnectionPropsMetadata();
													}
													else
													{
														matches = SecurityHelpers.MatchesWildcard("sys_sqlinfo", tableName);
														if (matches)
														{
															columns = this.GetSqlInfoMetadata();
														}
														else
														{
															matches = SecurityHelpers.MatchesWildcard("sys_querystats", tableName);
															if (matches)
															{
																columns = this.GetQueryStatsMetadata();
															}
															else
															{
																matches = SecurityHelpers.MatchesWildcard("sys_syncstatus", tableName);
																if (matches)
																{
																	columns = this.GetSyncStatusMetadata();
																}
																else
																{
																	matches = SecurityHelpers.MatchesWildcard("sys_identity", tableName);
																	if (matches)
																	{
																		columns = this.GetIdentityMetadata();
																	}
																	else
																	{
																		matches = SecurityHelpers.MatchesWildcard("sys_indexes", tableName);
																		if (matches)
																		{
																			columns = this.GetIndexesMetadata();
																		}
																		else
																		{
																			matches = SecurityHelpers.MatchesWildcard("sys_options", tableName);
																			if (matches)
																			{
																				columns = this.GetOptionsMetadata();
																			}
																			else
																			{
																				matches = SecurityHelpers.MatchesWildcard("sys_information", tableName);
																				if (matches)
																				{
																					columns = this.GetInformationMetadata();
																				}
																				else
																				{
																					// Any name not listed above ends here. For tableName
																					// sys_foo the message reads "The table [sys_foo]
																					// does not exist." and no partial result is
																					// returned.
																					string source = "";
																					string format = "The table [{0}] does not exist.";
																					object[] arguments = new object[1];
																					arguments[0] = tableName;
																					throw new SerializationException(source, MessageFormatter.y(format, arguments));
																				}
																			}
																		}
																	}
																}
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
		}
		ColumnInfo[] result;
		// The ColumnInfoSet is new on each call, built over the cached static list, and its
		// contents are returned as an array.
		result = columns.ToArray();
		return result;
	}

	// <summary>
	// Evaluates queries on metadata. Returns information about tables and columns in ResultSet.
	// </summary>
	// <param name="query">The SQLQuery class contains information about SQL query.</param>
	// <param name="parameters">The parameters of type QueryParameterCollection class contains parameters that are used to execute the query involving metadata.</param>
	// <returns>The ResultSet containing MetaData of the queried table</returns>
	public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int flags)
	{
		SqlParser parser = query.GetQuery();
		// Rejects every statement that is not a SELECT, with the error built by ErrorFactory.c and
		// 400. This check runs before the connection is touched.
		bool check = parser.GetSelect() == null;
		if (check)
		{
			throw ErrorFactory.c(400, MessageFormatter.y("Only SELECT queries can be executed on metadata tables.", new object[0]));
		}
		SqlQueryStatement statement = parser.GetSelect();
		SqlTable table = statement.GetTable();
		MultiValueMap<string, ColumnInfoSet> tableColumns = new MultiValueMap<string, ColumnInfoSet>();
		// Column definitions are resolved only when the FROM table has a non-empty name. That
		// GetColumns call also fills the static customized-column lists and the sys_tablesviews
		// name index, which the row builders read later. It throws for an unknown system table, so
		// no rows are built for one.
		check = table != null && !SecurityHelpers.IsNullOrEmpty(table.GetName());
		if (check)
		{
			ColumnInfo[] columns = GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
			check = !SecurityHelpers.IsNullOrEmpty(statement.GetTableName());
			if (check)
			{
				// The map is keyed by the statement's table name in lower case, so SYS_Tables is
				// stored as sys_tables. When the statement reports no table name, the map stays
				// empty.
				tableColumns.Put(statement.GetTableName().ToLower(), new ColumnInfoSet(columns));
			}
			// The translator and the ColumnReferenceVisitor receive the same connection and column
			// map. The translator's X pass over the parser runs before the visitor walks the
			// statement.
			CriteriaTranslator translator = new CriteriaTranslator((IDataConnection)this.connection);
			translator.X(parser, tableColumns);
			ColumnReferenceVisitor visitor = new ColumnReferenceVisitor((IDataConnection)this.connection, translator, table.GetCatalog(), table.GetSchema(), table.GetName(), tableColumns);
			statement.Accept(visitor);
		}
		// When QueryFlags.i reports true for flags, nothing is listed and the result is an empty
		// row collection paired with the statement. Otherwise the criteria are read and the rows
		// are built.
		check = !QueryFlags.i(flags);
		IResultSet result;
		if (!check)
		{
			result = new ResultSetWrapper(new ParameterCollection<MetadataRow>(), (EvdeFen.Sql.SqlStatement)statement, this.connection, (ResultSetContext)null);
		}
		else
		{
			string columnName = null;
			string tableName = null;
			string schemaName = null;
			bool includePseudoColumns = false;
			// An IsPseudoColumn value in the WHERE clause switches column listings to pseudo
			// columns only. A missing or unparsable value counts as false.
			includePseudoColumns = SecurityHelpers.ParseBool(this.GetCriteriaValue(statement, "IsPseudoColumn", parameters), false);
			string catalogName = this.GetCriteriaValue(statement, "CatalogName", parameters);
			// The lookups with acceptPattern true are kept in instance fields so that the builders
			// can apply them later as LIKE filters. When none is found, the field is null and the
			// plain lookup below supplies the exact name instead.
			this.schemaNamePattern = this.GetCriteriaValue(statement, "SchemaName", parameters, true);
			this.tableNamePattern = this.GetCriteriaValue(statement, "TableName", parameters, true);
			this.columnNamePattern = this.GetCriteriaValue(statement, "ColumnName", parameters, true);
			TextBuffer buffer = new TextBuffer();
			// With no pattern, the exact name comes from an ordinary criteria lookup. With a
			// pattern, HasLikeWildcard decides the outcome. If it reports a wildcard, null is
			// passed to the listing, the source returns everything, and FilterLike narrows the
			// result afterwards. If it reports none, the text it wrote into buffer becomes the
			// exact name.
			check = this.schemaNamePattern == null;
			if (check)
			{
				schemaName = this.GetCriteriaValue(statement, "SchemaName", parameters);
			}
			else
			{
				schemaName = SecurityHelpers.HasLikeWildcard(this.schemaNamePattern, buffer) ? null : buffer.ToString();
			}
			
			check = this.tableNamePattern == null;
			if (check)
			{
				tableName = this.GetCriteriaValue(statement, "TableName", parameters);
			}
			else
			{
				tableName = SecurityHelpers.HasLikeWildcard(this.tableNamePattern, buffer) ? null : buffer.ToString();
			}
			
			check = this.columnNamePattern == null;
			if (check)
			{
				columnName = this.GetCriteriaValue(statement, "ColumnName", parameters);
			}
			else
			{
				columnName = SecurityHelpers.HasLikeWildcard(this.columnNamePattern, buffer) ? null : buffer.ToString();
			}
			// As for the tables: a LIKE value is a pattern, an equal one the name itself ('_' and all).
			this.procedureNamePattern = this.GetCriteriaValue(statement, "ProcedureName", parameters, true);
			// Makes the same three-way choice as for the table-related names in one expression. No
			// pattern gives the plain lookup, a pattern with a wildcard gives null, and a pattern
			// without one gives the buffer text.
			string procedureName = this.procedureNamePattern == null ? this.GetCriteriaValue(statement, "ProcedureName", parameters) : SecurityHelpers.HasLikeWildcard(this.procedureNamePattern, buffer) ? null : buffer.ToString();
			
			// The whole WHERE clause is evaluated up front. If it evaluates to null or false,
			// every builder is skipped, rows stays null, and an empty result is returned. Without
			// a WHERE clause the builders always run.
			object criteriaValue = statement.GetCriteria() == null ? null : statement.GetCriteria().Evaluate();
			ParameterCollection<MetadataRow> rows = null;
			check = statement.GetCriteria() != null && (criteriaValue == null || criteriaValue.Equals((object)false));
			if (!check)
			{
				// Dispatches on the statement's table name in the same order GetColumns uses. A
				// name that matches none of the branches leaves rows null, and that becomes an
				// empty result below.
				check = SecurityHelpers.MatchesWildcard("sys_catalogs", statement.GetTableName());
				if (check)
				{
					// Passes the static customCatalogs list, which only GetCatalogsMetadata fills.
					// When the list is still null, the rows carry CatalogName alone.
					rows = this.GetCatalogs(customCatalogs);
				}
				else
				{
					check = SecurityHelpers.MatchesWildcard("sys_schemas", statement.GetTableName());
					if (check)
					{
						rows = this.GetSchemas(catalogName);
					}
					else
					{
						check = SecurityHelpers.MatchesWildcard("sys_tables", statement.GetTableName());
						if (check)
						{
							// TableType may yield several values, and they are all handed to the
							// listing as its type list. The value is null when the criteria names
							// no table type.
							string[] tableTypes = this.GetCriteriaValues(statement, "TableType", parameters);
							rows = this.GetTables(catalogName, schemaName, tableName, tableTypes, customTables);
						}
						else
						{
							check = SecurityHelpers.MatchesWildcard("sys_views", statement.GetTableName());
							if (check)
							{
								// Views are listed by the resolved names and narrowed by the
								// patterns. No type list applies to them.
								rows = this.GetViews(catalogName, schemaName, tableName, customViews);
							}
							else
							{
								check = SecurityHelpers.MatchesWildcard("sys_tablesviews", statement.GetTableName());
								if (check)
								{
									// No customized-column list is passed here. GetTablesAndViews
									// reads the static sys_tables and sys_views lists and the
									// shared name index itself.
									rows = this.GetTablesAndViews(catalogName, schemaName, tableName);
								}
								else
								{
									check = SecurityHelpers.MatchesWildcard("sys_tablecolumns", statement.GetTableName());
									if (check)
									{
										// IsKey = true selects key type 3. GetColumnRows then
										// lists through ListColumnSet and keeps only the entries
										// ColumnFilter.m accepts. Otherwise type 1 lists through
										// ListColumns with request options.
										string isKey = this.GetCriteriaValue(statement, "IsKey", parameters);
										bool keyOnly = SecurityHelpers.ParseBool(isKey, false);
										rows = this.GetColumnRows(catalogName, schemaName, tableName, columnName, keyOnly ? 3 : 1, includePseudoColumns, customTableColumns);
									}
									else
									{
										check = SecurityHelpers.MatchesWildcard("sys_viewcolumns", statement.GetTableName());
										if (check)
										{
											string isKey = this.GetCriteriaValue(statement, "IsKey", parameters);
											bool keyOnly = SecurityHelpers.ParseBool(isKey, false);
											// The rows of each view are appended in the order
											// ListViews returns the views. The catalog and schema
											// of the query, not those of the view, are passed to
											// every GetColumnRows call along with the view's own
											// name.
											rows = new ParameterCollection<MetadataRow>();
											// The columns of the views of the name or pattern (none: of every view), not of the tables.
											foreach (TableInfo view in connection.ListViews(catalogName, schemaName, tableName)) rows.AddRange(this.GetColumnRows(catalogName, schemaName, view.GetTableName(), columnName, keyOnly ? 3 : 1, includePseudoColumns, customViewColumns));
										}
										else
										{
											check = SecurityHelpers.MatchesWildcard("sys_indexes", statement.GetTableName());
											if (check)
											{
												// Index rows use the resolved names and the schema
												// and table patterns. Neither the column name nor
												// the column pattern is applied to indexes.
												rows = this.GetIndexes(catalogName, schemaName, tableName);
											}
											else
											{
												check = SecurityHelpers.MatchesWildcard("sys_procedures", statement.GetTableName());
												if (check)
												{
													// Catalog and schema are read again with the plain
													// lookup, which replaces the values resolved above.
													// The SchemaName pattern field still narrows the
													// procedure listing afterwards.
													catalogName = this.GetCriteriaValue(statement, "CatalogName", parameters);
													schemaName = this.GetCriteriaValue(statement, "SchemaName", parameters);
													string procedureType = this.GetCriteriaValue(statement, "ProcedureType", parameters);
													rows = this.GetProcedures(catalogName, schemaName, procedureName, procedureType);
												}
												else
												{
													check = SecurityHelpers.MatchesWildcard("sys_procedureparameters", statement.GetTableName());
													if (check)
													{
														catalogName = this.GetCriteriaValue(statement, "CatalogName", parameters);
														schemaName = this.GetCriteriaValue(statement, "SchemaName", parameters);
														// Parameter names are read from the ColumnName
														// criteria, because the sys_procedureparameters
														// definition exposes them as ColumnName.
														string parameterName = this.GetCriteriaValue(statement, "ColumnName", parameters);
														rows = this.GetProcedureParameters(catalogName, schemaName, procedureName, parameterName);
													}
													else
													{
														check = SecurityHelpers.MatchesWildcard("sys_keycolumns", statement.GetTableName());
														if (check)
														{
															string isForeignKey = this.GetCriteriaValue(statement, "IsForeignKey", parameters);
															bool foreignKeyOnly = SecurityHelpers.ParseBool(isForeignKey, false);
															// Picks the key type. IsForeignKey = true gives 4,
															// foreign keys only, and wins over IsKey. IsKey =
															// true gives 3, primary keys only. Neither gives 2,
															// primary keys followed by foreign keys. So WHERE
															// IsKey = 'true' AND IsForeignKey = 'true' gives 4.
															int keyType = 2;
															check = foreignKeyOnly;
															if (check)
															{
																keyType = 4;
															}
															else
															{
																string isKey = this.GetCriteriaValue(statement, "IsKey", parameters);
																bool keyOnly = SecurityHelpers.ParseBool(isKey, false);
																check = keyOnly;
																if (check)
																{
																	keyType = 3;
																}
															}
															
															// Key rows receive no customized columns, since null
															// is passed for the override list.
															rows = this.GetKeyColumns(catalogName, schemaName, tableName, columnName, keyType, includePseudoColumns, null);
														}
														else
														{
															check = SecurityHelpers.MatchesWildcard("sys_foreignkeys", statement.GetTableName());
															if (check)
															{
																// Foreign keys default to type 5. GetForeignKeys
																// lists type 5 with direction 1 and labels the rows
																// FOREIGNKEY_TYPE_IMPORT. A ForeignKeyType matching
																// FOREIGNKEY_TYPE_EXPORT switches to 6, which is
																// listed with direction 2.
																int keyType = 5;
																string foreignKeyType = this.GetCriteriaValue(statement, "ForeignKeyType", parameters);
																check = SecurityHelpers.MatchesWildcard("FOREIGNKEY_TYPE_EXPORT", foreignKeyType);
																if (check)
																{
																	keyType = 6;
																}
																rows = this.GetForeignKeys(catalogName, schemaName, tableName, columnName, keyType, includePseudoColumns, (ParameterCollection<ColumnOverride>)null);
															}
															else
															{
																check = SecurityHelpers.MatchesWildcard("sys_connection_props", statement.GetTableName()) || SecurityHelpers.MatchesWildcard("sys_connection_properties", statement.GetTableName());
																if (check)
																{
																	// Starts from the full property metadata list and
																	// fills the Value cell only for names the connection
																	// reports in its own property list. RTK,
																	// OAuthClientId and OAuthClientSecret, compared
																	// without case, never receive a value here, but
																	// their rows stay in the list.
																	ConnectionPropertyList properties = ProviderConfig.BuildPropertyMetadata();
																	ParameterCollection<string> propertyNames = this.connection.ListConnectionPropertyNames();
																	for (int index = 0; index < properties.GetCount(); index++)
																	{
																		MetadataRow property = properties.GetAt(index);
																		string propertyName = SecurityHelpers.ToInvariantString(property.GetText("PropertyName"));
																		check = !PathHelpers.EqualsIgnoreCase(propertyName, "RTK") && !PathHelpers.EqualsIgnoreCase(propertyName, "OAuthClientId") && !PathHelpers.EqualsIgnoreCase(propertyName, "OAuthClientSecret");
																		if (check)
																		{
																			check = propertyNames.Contains(propertyName);
																			if (check)
																			{
																				properties.GetAt(index).SetValue("Value", this.connection.GetConnectionProperty(propertyName));
																			}
																		}
																	}
																	// Adds session properties, whose lower-cased names
																	// start with _persist_. Names containing rtk,
																	// oauthclientid or oauthclientsecret are left out.
																	// Each row is eleven values passed by position with
																	// ConnectionPropertyList.Fields. The lower-cased
																	// name appears first and last and is also the key
																	// used to read the current value.
																	for (int index = 0; index < propertyNames.GetCount(); index++)
																	{
																		string propertyName = propertyNames.GetAt(index).ToLower();
																		check = propertyName.StartsWith("_persist_");
																		if (check)
																		{
																			check = propertyName.Contains("rtk") || propertyName.Contains("oauthclientid") || propertyName.Contains("oauthclientsecret");
																			if (check)
																			{
																				continue;
																			}

																			ParameterCollection<string> row = new ParameterCollection<string>();
																			row.Add(propertyName);
																			row.Add("This is a session property, used to save information about this connection.");
																			row.Add("String");
																			row.Add("");
																			row.Add("");
																			row.Add("Session");
																			row.Add("false");
																			row.Add(this.connection.GetConnectionProperty(propertyName));
																			row.Add("True");
																			row.Add("True");
																			row.Add(propertyName);
																			properties.AddRecord(row.ToArray(), ConnectionPropertyList.Fields);
																		}
																	}
																	// TrimExcess runs only after every record has been
																	// added, and then the list is converted to rows.
																	properties.TrimExcess();
																	rows = properties.ToRows();
																}
																else
																{
																	check = SecurityHelpers.MatchesWildcard("sys_sqlinfo", statement.GetTableName());
																	if (check)
																	{
																		// The whole WHERE node is passed. GetSqlInfo filters
																		// on one simple comparison at most and otherwise
																		// returns every capability row.
																		rows = this.GetSqlInfo(statement.GetCriteria(), this.connection);
																	}
																	else
																	{
																		check = SecurityHelpers.MatchesWildcard("sys_querystats", statement.GetTableName());
																		if (check)
																		{
																			// Both values are optional.
																			// QueryStatSource.GetEntries receives them as found,
																			// with null for each one the criteria lacks.
																			string id = this.GetCriteriaValue(statement, "Id", parameters);
																			string connectionId = this.GetCriteriaValue(statement, "ConnectionId", parameters);
																			rows = this.GetQueryStats(connectionId, id);
																		}
																		else
																		{
																			check = SecurityHelpers.MatchesWildcard("sys_syncstatus", statement.GetTableName());
																			if (check)
																			{
																				// Query is the text of a replication statement.
																				// GetSyncStatus parses it and uses the parsed
																				// statement to narrow the status listing.
																				string replicateQuery = this.GetCriteriaValue(statement, "Query", parameters);
																				rows = this.GetSyncStatus(replicateQuery);
																			}
																			else
																			{
																				check = SecurityHelpers.MatchesWildcard("sys_identity", statement.GetTableName());
																				if (check)
																				{
																					// Identity rows come from the last batch kept on the
																					// connection, and the WHERE clause plays no part in
																					// them.
																					rows = this.GetIdentities();
																				}
																				else
																				{
																					check = SecurityHelpers.MatchesWildcard("sys_options", statement.GetTableName());
																					if (check)
																					{
																						// sys_options rows are built from the provider's
																						// configuration and narrowed by one simple
																						// comparison at most.
																						rows = GetOptions(statement.GetCriteria());
																					}
																					else
																					{
																						check = SecurityHelpers.MatchesWildcard("sys_information", statement.GetTableName());
																						if (check)
																						{
																							rows = this.GetInformation();
																						}
																					}
																				}
																			}
																		}
																	}
																}
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			// A null rows, either because no branch matched or because the criteria evaluated to
			// false, becomes an empty collection. The wrapper therefore always gets a collection.
			ResultSetWrapper wrapper = new ResultSetWrapper((rows == null) ? new ParameterCollection<MetadataRow>() : rows, (EvdeFen.Sql.SqlStatement)statement, this.connection, (ResultSetContext)null);
			result = wrapper;
		}
		return result;
	}

	// Gets a metadata of the Catalogs as a list of rows.
	private ParameterCollection<MetadataRow> GetCatalogs(ParameterCollection<ColumnOverride> customColumns) {
		// Any exception from ListCatalogs is rethrown as a SerializationException that carries its
		// message and keeps it as the inner exception. A null listing yields an empty collection.
		// Each customized column writes extra info into a cell named by Name, read under the key
		// Value. So an override Owner=OwnerKey sets the Owner cell to GetExtraInfo("OwnerKey").
		CatalogInfo[] catalogs = null;
		try{
			catalogs = connection.ListCatalogs();
		}catch(System.Exception ex){
			throw new SerializationException("GetSchemas", SecurityHelpers.GetMessage(ex), ex);
		}
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		bool check = catalogs != null;
		if (check) {
			CatalogInfo[] items = catalogs;
			for (int index = 0; index < items.Length; index++) {
				CatalogInfo catalog = items[index];
				MetadataRow row = RowFactory.Create();
				row.SetValue("CatalogName", catalog.GetCatalogName());
				check = customColumns != null;
				if (check) {
					// The cursor is disposed in finally even when GetExtraInfo throws. Every
					// customized-column loop in this class repeats the same pattern.
					RowCursor<ColumnOverride> cursor = customColumns.GetCursor();
					try {
						while (cursor.MoveNext()) {
							ColumnOverride custom = cursor.get_Current();
							row.SetValue(custom.Name, catalog.GetExtraInfo(custom.Value));
						}
					} finally {
						check = cursor == null;
						if(!check) {
							((IDisposable)cursor).Dispose();
						}
					}
				}
				rows.Add(row);
			}
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Returns the metadata of the Schemas.
	private ParameterCollection<MetadataRow> GetSchemas(string catalog) {
		// Lists the schemas of the given catalog, passing null through to ListSchemas unchanged.
		// Failures are wrapped the same way as in GetCatalogs, a null listing gives an empty
		// collection, and only CatalogName and SchemaName are filled.
		SchemaInfo[] schemas = null;
		try{
			schemas = connection.ListSchemas(catalog);
		}catch(System.Exception ex){
			throw new SerializationException("GetCatalogs", SecurityHelpers.GetMessage(ex), ex);
		}
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		bool check = schemas != null;
		if (check) {
			SchemaInfo[] items = schemas;
			for (int index = 0; index < items.Length; index++) {
				SchemaInfo schema = items[index];
				MetadataRow row = RowFactory.Create();
				row.SetValue("CatalogName", schema.GetCatalogName());
				row.SetValue("SchemaName", schema.GetSchemaName());
				rows.Add(row);
			}
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// <summary>
	// Returns the metadata of the Tables according to table types.
	// </summary>
	// <param name="catalog">
	// The catalog name with filter. 
	// </param>
	// <param name="schema">
	// The schema name with filter. 
	// </param>
	// <param name="tableName">
	// The table name with filter. 
	// </param>
	// <param name="tableTypes">
	// The types of tables to return.
	// </param>
	// <returns>
	// The list of tables names available for a given table of a given schema.
	// </returns>
	private ParameterCollection<MetadataRow> GetTables(string catalog, string schema, string tableName, string[] tableTypes, ParameterCollection<ColumnOverride> customColumns)
	{
		// Fills the listing options. The first takes the connection's ExpandCatalogSchemas
		// setting, the second is fixed to false, and the third takes the option builder's
		// SortTables setting. Both settings default to true.
		TableQueryOptions options = new TableQueryOptions();
		options.p = connection.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true);
		options.g = false;
		options.K = MySqlProviderConfig.OptionBuilder.GetConfigAsBoolean(DbOptions.SortTables, true);
		TableSet tables;
		try
		{
			// Any non-null CustomizedTableTypes setting routes the call to ListCustomTables with
			// the same arguments instead of ListTables. A failure in either is wrapped in a
			// SerializationException with an empty source.
			bool noCustomTypes = MySqlProviderConfig.OptionBuilder.GetConfigAsObject(DbOptions.CustomizedTableTypes, (object)null) == null;
			if (!noCustomTypes)
			{
				tables = connection.ListCustomTables(catalog, schema, tableName, tableTypes, options);
			}
			else
			{
				tables = connection.ListTables(catalog, schema, tableName, tableTypes, options);
			}
		}
		catch (System.Exception ex)
		{
			throw new SerializationException("", SecurityHelpers.GetMessage(ex), ex);
		}
		// Post-filtering applies only when a pattern exists and contains a LIKE wildcard. For
		// TableName LIKE 'Acc%', ExecuteQuery passed null as tableName, so the listing returns
		// every table and FilterLike keeps only the names matching Acc%.
		bool check = !SecurityHelpers.HasLikeWildcard(this.schemaNamePattern, null) || this.schemaNamePattern == null;
		if (!check)
		{
			tables.FilterLike(5, this.schemaNamePattern, "SchemaName");
		}
		check = !SecurityHelpers.HasLikeWildcard(this.tableNamePattern, null) || this.tableNamePattern == null;
		if (!check)
		{
			tables.FilterLike(5, this.tableNamePattern, "TableName");
		}
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		for (int index = 0; index < tables.GetCount(); index++)
		{
			MetadataRow row = RowFactory.Create();
			TableInfo info = tables.GetAt(index);
			row.SetValue("CatalogName", info.GetCatalogName());
			row.SetValue("SchemaName", info.GetSchemaName());
			row.SetValue("TableName", info.GetTableName());
			row.SetValue("TableType", info.GetTableType());
			row.SetValue("Description", info.GetRemark());
			// Customized sys_tables columns are written by name after the five fixed cells, each
			// with the table's extra info for the override's key.
			check = customColumns != null;
			if (check)
			{
				RowCursor<ColumnOverride> cursor = customColumns.GetCursor();
				try
				{
					while (cursor.MoveNext())
					{
						ColumnOverride custom = cursor.get_Current();
						row.SetValue(custom.Name, info.GetExtraInfo(custom.Value));
					}
				}
				finally
				{
					check = cursor == null;
					if (!check)
					{
						((IDisposable)cursor).Dispose();
					}
				}
			}
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// <summary>
	// Returns the identities of the rows affected by the last batch operation.
	// </summary>
	private ParameterCollection<MetadataRow> GetIdentities()
	{
		// When the connection holds no last batch, an empty collection is returned.
		TransactionBatch batch = connection.GetLastBatch();
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		if (batch != null)
		{
			// The first key column of the batch's table names the result field to read as Id. When
			// that lookup fails or the table has no key, the name is an empty string.
			string keyColumn = FirstKeyColumnName(batch.GetTable(), (IDataConnection)this.connection);
			ParameterCollection<MetadataRow> results = batch.GetResults();
			string batchId = batch.GetBatchId();
			SqlParser batchQuery = batch.GetQuery();
			// The batch statement type maps to INSERTED, UPDATED, DELETED or UPSERTED. A missing
			// query, or any other statement type, leaves UNKNOWN.
			string operation = "UNKNOWN";
			bool check = batchQuery != null;
			if (check)
			{
				check = batchQuery.GetStatementType() == StatementType.INSERT;
				if (check)
				{
					operation = "INSERTED";
				}
				else
				{
					check = batchQuery.GetStatementType() == StatementType.UPDATE;
					if (check)
					{
						operation = "UPDATED";
					}
					else
					{
						check = batchQuery.GetStatementType() == StatementType.DELETE;
						if (check)
						{
							operation = "DELETED";
						}
						else
						{
							check = batchQuery.GetStatementType() == StatementType.UPSERT;
							if (check)
							{
								operation = "UPSERTED";
							}
						}
					}
				}
			}
			// Per-row results come from one of two sources: the batch's own result rows when it
			// has them, otherwise the connection's LastResultInfo result set.
			check = results != null;
			if (check)
			{
				RowCursor<MetadataRow> cursor = results.GetCursor();
				try
				{
					while (cursor.MoveNext())
					{
						MetadataRow resultRow = cursor.get_Current();
						MetadataRow row = RowFactory.Create();
						// With an empty key column name, the result row's Id field is read
						// instead.
						row.SetValue("Id", resultRow.GetText(SecurityHelpers.IsNullOrEmpty(keyColumn) ? "Id" : keyColumn));
						row.SetValue("Batch", batchId);
						row.SetValue("Operation", operation);
						// Only failed rows get a Message, and only when ErrorMessage is non-empty.
						// Status code 404 with message Not found gives 404:Not found, and an empty
						// status code gives FAILED. A Success value that is missing or unparsable
						// counts as a failure.
						check = SecurityHelpers.ParseBool(resultRow.GetText("Success"), false);
						if (!check)
						{
							string errorMessage = resultRow.GetText("ErrorMessage");
							string statusCode = resultRow.GetText("ErrorStatusCode");
							check = SecurityHelpers.IsNullOrEmpty(errorMessage);
							if (!check)
							{
								string message = SecurityHelpers.IsNullOrEmpty(statusCode) ? ("FAILED") : (statusCode + ":" + errorMessage);
								row.SetValue("Message", message);
							}
						}
						rows.Add(row);
					}
				}
				finally
				{
					check = cursor == null;
					if (!check)
					{
						((IDisposable)cursor).Dispose();
					}
				}
			}
			else
			{
				// If the LastResultInfo result or its metadata cannot be obtained, the empty
				// collection is returned instead of raising an error.
				ExecutionInfoReader reader = connection.GetExecutionInfo();
				IResultSet resultSet;
				ColumnInfoSet metadata;
				try
				{
					resultSet = reader.GetResult("LastResultInfo");
					metadata = new ColumnInfoSet(resultSet.GetMetadata());
				}
				catch (System.Exception)
				{
					return rows;
				}
				try
				{
					// Column positions are looked up once, by name. The key position is -1 when no
					// key column is known, and then no Id cell is written.
					int successIndex = metadata.IndexOfColumn("Success", (string)null);
					int statusCodeIndex = metadata.IndexOfColumn("ErrorStatusCode", (string)null);
					int errorMessageIndex = metadata.IndexOfColumn("ErrorMessage", (string)null);
					int keyIndex = SecurityHelpers.IsNullOrEmpty(keyColumn) ? -1 : metadata.IndexOfColumn(keyColumn, (string)null);
					while (resultSet.Next())
					{
						MetadataRow row = RowFactory.Create();
						check = keyIndex > -1;
						if (check)
						{
							row.SetValue("Id", (string)resultSet.GetValue(keyIndex, 16));
						}
						row.SetValue("Batch", batchId);
						row.SetValue("Operation", operation);
						// The Success cell is cast straight to bool, and the same Message rule as
						// above applies.
						check = (bool)resultSet.GetValue(successIndex, 3);
						if (!check)
						{
							string errorMessage = (string)resultSet.GetValue(errorMessageIndex, 16);
							string statusCode = (string)resultSet.GetValue(statusCodeIndex, 16);
							check = SecurityHelpers.IsNullOrEmpty(errorMessage);
							if (!check)
							{
								string message = SecurityHelpers.IsNullOrEmpty(statusCode) ? ("FAILED") : (statusCode + ":" + errorMessage);
								row.SetValue("Message", message);
							}
						}
						rows.Add(row);
					}
				}
				finally
				{
					// Close is attempted even when reading failed. Errors from Close are ignored,
					// so they cannot replace an exception thrown from the loop.
					try
					{
						resultSet.Close();
					}
					catch (System.Exception)
					{
					}
				}
			}
		}
		return rows;
	}

	// <summary>
	// Get the metadata of the Index
	// </summary>
	// <param name="catalog">
	// The catalog name with filter. 
	// </param>
	// <param name="schema">
	// The schema name with filter. 
	// </param>
	// <param name="tableName">
	// The table name with filter. 
	// </param>
	// <returns>
	// The list of description of Index
	// </returns>
	private ParameterCollection<MetadataRow> GetIndexes(string catalog, string schema, string tableName)
	{
		// Unlike GetTables, errors from ListIndexes are not caught here and reach the caller
		// unchanged.
		IndexInfoSet indexes = null;
		indexes = connection.ListIndexes(catalog, schema, tableName);
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		bool check = !SecurityHelpers.HasLikeWildcard(this.schemaNamePattern, null) || this.schemaNamePattern == null;
		if (!check)
		{
			indexes.FilterLike(5, this.schemaNamePattern, "SchemaName");
		}
		check = !SecurityHelpers.HasLikeWildcard(this.tableNamePattern, null) || this.tableNamePattern == null;
		if (!check)
		{
			indexes.FilterLike(5, this.tableNamePattern, "TableName");
		}
		for (int index = 0; index < indexes.GetCount(); index++)
		{
			MetadataRow row = RowFactory.Create();
			IndexInfo info = indexes.GetAt(index);
			row.SetValue("CatalogName", info.GetCatalogName());
			row.SetValue("SchemaName", info.GetSchemaName());
			row.SetValue("TableName", info.GetTableName());
			row.SetValue("IndexName", info.GetIndexName());
			row.SetValue("ColumnName", info.GetColumnName());
			// The flags, type and ordinal are stored as text by concatenating them with an empty
			// string, which uses each value's default string form.
			row.SetValue("IsUnique", "" + info.GetIsUnique());
			row.SetValue("IsPrimary", "" + info.GetIsprimary());
			row.SetValue("Type", "" + info.GetType());
			row.SetValue("SortOrder", info.GetSortOrder());
			row.SetValue("Ordinal_Position", "" + info.GetOrdinal());
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// <summary>
	// Returns the metadata of the Views.
	// </summary>
	// <param name="catalog">
	// The catalog name with filter. 
	// </param>
	// <param name="schema">
	// The schema name with filter. 
	// </param>
	// <param name="viewName">
	// The view name with filter. 
	// </param>
	// <returns>
	// The list of views names available for a given catalog and schema name.
	// </returns>
	private ParameterCollection<MetadataRow> GetViews(string catalog, string schema, string viewName, ParameterCollection<ColumnOverride> customColumns)
	{
		// Views are listed for the resolved names and narrowed by the schema and table patterns,
		// as in GetTables. Errors from ListViews propagate unwrapped.
		TableSet views = connection.ListViews(catalog, schema, viewName);
		bool check = !SecurityHelpers.HasLikeWildcard(this.schemaNamePattern, null) || this.schemaNamePattern == null;
		if (!check)
		{
			views.FilterLike(5, this.schemaNamePattern, "SchemaName");
		}
		check = !SecurityHelpers.HasLikeWildcard(this.tableNamePattern, null) || this.tableNamePattern == null;
		if (!check)
		{
			views.FilterLike(5, this.tableNamePattern, "TableName");
		}
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		for (int index = 0; index < views.GetCount(); index++)
		{
			MetadataRow row = RowFactory.Create();
			TableInfo info = views.GetAt(index);
			row.SetValue("CatalogName", info.GetCatalogName());
			row.SetValue("SchemaName", info.GetSchemaName());
			row.SetValue("TableName", info.GetTableName());
			row.SetValue("TableType", info.GetTableType());
			row.SetValue("Description", info.GetRemark());
			// IsUpdateable is computed with the type forced to VIEW, so it reads false unless the
			// view's extra info says otherwise.
			row.SetValue("IsUpdateable", GetIsUpdateable(info, "VIEW"));
			check = customColumns != null;
			if (check)
			{
				RowCursor<ColumnOverride> cursor = customColumns.GetCursor();
				try
				{
					while (cursor.MoveNext())
					{
						ColumnOverride custom = cursor.get_Current();
						row.SetValue(custom.Name, info.GetExtraInfo(custom.Value));
					}
				}
				finally
				{
					check = cursor == null;
					if (!check)
					{
						((IDisposable)cursor).Dispose();
					}
				}
			}
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// <summary>
	// Returns the metadata of the Tables and Views.
	// </summary>
	// <param name="catalog">
	// The catalog name with filter. 
	// </param>
	// <param name="schema">
	// The schema name with filter. 
	// </param>
	// <param name="tableName">
	// The table or view name with filter. 
	// </param>
	// <returns>
	// The list of tables and views available for a given catalog and schema name.
	// </returns>
	private ParameterCollection<MetadataRow> GetTablesAndViews(string catalog, string schema, string tableName)
	{
		// Depends on tablesViewsColumnIndex, which GetTablesViewsMetadata builds when GetColumns
		// runs inside ExecuteQuery. The values of each row are positional and must follow that
		// index's order.
		TableSet tables = connection.ListTablesAndViews(catalog, schema, tableName, false);
		bool check = !SecurityHelpers.HasLikeWildcard(this.schemaNamePattern, null) || this.schemaNamePattern == null;
		if (!check)
		{
			tables.FilterLike(5, this.schemaNamePattern, "SchemaName");
		}
		check = !SecurityHelpers.HasLikeWildcard(this.tableNamePattern, null) || this.tableNamePattern == null;
		if (!check)
		{
			tables.FilterLike(5, this.tableNamePattern, "TableName");
		}
		// The list is sorted by name when the connection's SortTables setting is true, which is
		// the default.
		check = !connection.GetConfigAsBoolean(DbOptions.SortTables, true);
		if (!check)
		{
			tables.SortByName();
		}
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		for (int index = 0; index < tables.GetCount(); index++)
		{
			// The values are positional: the six fixed cells, then one cell per customized
			// sys_tables column, then one per customized sys_views column. This is the same order
			// in which MergeCustomTablesViews built the definition.
			ObjectList2 values = new ObjectList2(tablesViewsColumnIndex.GetCount());
			TableInfo info = tables.GetAt(index);
			values.Add(info.GetCatalogName());
			values.Add(info.GetSchemaName());
			values.Add(info.GetTableName());
			values.Add(info.GetTableType());
			values.Add(info.GetRemark());
			values.Add(GetIsUpdateable(info, null));
			// Rows whose type matches TABLE fill the sys_tables custom cells and leave the view
			// ones null; every other row does the reverse. With customTables {A} and customViews
			// {B}, a TABLE row ends in extra(A), null, and a VIEW row ends in null, extra(B).
			bool isTable = SecurityHelpers.MatchesWildcard("TABLE", info.GetTableType());
			check = customTables != null;
			if (check)
			{
				RowCursor<ColumnOverride> cursor = customTables.GetCursor();
				try
				{
					while (cursor.MoveNext())
					{
						ColumnOverride custom = cursor.get_Current();
						check = isTable;
						if (check)
						{
							values.Add(info.GetExtraInfo(custom.Value));
						}
						else
						{
							values.Add(null);
						}
					}
				}
				finally
				{
					check = cursor == null;
					if (!check)
					{
						((IDisposable)cursor).Dispose();
					}
				}
			}
			check = customViews != null;
			if (check)
			{
				RowCursor<ColumnOverride> cursor = customViews.GetCursor();
				try
				{
					while (cursor.MoveNext())
					{
						ColumnOverride custom = cursor.get_Current();
						check = isTable;
						if (check)
						{
							values.Add(null);
						}
						else
						{
							values.Add(info.GetExtraInfo(custom.Value));
						}
					}
				}
				finally
				{
					check = cursor == null;
					if (!check)
					{
						((IDisposable)cursor).Dispose();
					}
				}
			}
			// Each row is a RowProxy over a RowValueSet indexed by the shared name map, instead of
			// a RowFactory row filled by name.
			RowProxy row = new RowProxy(new MetadataRowSource("", new RowValueSet(false, tablesViewsColumnIndex, values, (ObjectList2)null)), true);
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// <summary>
	// Returns the metadata of the Columns.
	// </summary>
	// <param name="catalog">
	// The catalog name with filter. 
	// </param>
	// <param name="schema">
	// The schema name with filter. 
	// </param>
	// <param name="tableName">
	// The table name with filter. 
	// </param>
	// <param name="columnName">
	// The column name with filter. 
	// </param>
	// <returns>
	// The list of columns names available for a given table of a given schema and data types.
	// </returns>
	private ParameterCollection<MetadataRow> GetColumnRows(string catalog, string schema, string tableName, string columnName, int keyType, bool includePseudoColumns, ParameterCollection<ColumnOverride> customColumns)
	{
		// Starts from an empty set, so a listing failure is only logged and produces no rows
		// rather than an exception.
		ColumnInfoSet columns = new ColumnInfoSet();
		// Key types 2 and above list through ListColumnSet. Type 1 lists through ListColumns with
		// request options, and sets one more option when the ShowAPICallColumn property is true.
		bool check = keyType >= 2;
		if (check)
		{
			try
			{
				columns = connection.ListColumnSet(catalog, schema, tableName);
			}
			catch (System.Exception ex)
			{
				connection.LogError(CryptoWrapException.GetMessage(ex), 1);
			}
		}
		else
		{
			ColumnRequestOptions options = new ColumnRequestOptions();
			options.J = true;
			options.E = false;
			options.X = true;
			check = connection.GetBooleanProperty("ShowAPICallColumn", false);
			if (check)
			{
				options.u = true;
			}
			try
			{
				ColumnInfo[] columnInfos = connection.ListColumns(catalog, schema, tableName, options);
				columns = new ColumnInfoSet(columnInfos);
			}
			catch (System.Exception ex)
			{
				connection.LogError(CryptoWrapException.GetMessage(ex), 1);
			}
		}
		check = !SecurityHelpers.HasLikeWildcard(this.schemaNamePattern, null) || this.schemaNamePattern == null;
		if (!check)
		{
			columns.FilterLike(5, this.schemaNamePattern, "SchemaName");
		}
		check = !SecurityHelpers.HasLikeWildcard(this.tableNamePattern, null) || this.tableNamePattern == null;
		if (!check)
		{
			columns.FilterLike(5, this.tableNamePattern, "TableName");
		}
		check = !SecurityHelpers.HasLikeWildcard(this.columnNamePattern, null) || this.columnNamePattern == null;
		if (!check)
		{
			columns.FilterLike(5, this.columnNamePattern, "ColumnName");
		}
		// The pseudo-column rules come from the PseudoColumns connection property for this table
		// name. When tableName is null, because of a LIKE pattern or no table criteria, the rules
		// are computed for null.
		string pseudoColumns = connection.GetConnectionProperty("PseudoColumns");
		var pseudoColumnRules = ColumnDefinitionFactory.GetPseudoColumns(pseudoColumns, tableName);
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		for (int index = 0; index < columns.GetCount(); index++)
		{
			MetadataRow row = RowFactory.Create();
			ColumnInfo column = columns.GetAt(index);
			bool isPseudoColumn = SecurityHelpers.ParseBool(column.GetExtraInfo("IsPseudoColumn"), false);
			// With includePseudoColumns, only pseudo columns are returned. Without it, ordinary
			// columns are returned together with the pseudo columns that the PseudoColumns rules
			// name, and a pseudo column the rules do not name is dropped.
			check = includePseudoColumns;
			if (check)
			{
				check = isPseudoColumn;
				if (!check)
				{
					continue;
				}
			}
			else
			{
				check = !isPseudoColumn || ColumnDefinitionFactory.NamesColumn(pseudoColumnRules, column.GetColumnName());
				if (!check)
				{
					continue;
				}
			}

			// For key type 3, a column is kept only when ColumnFilter.m accepts its index in the
			// set.
			check = keyType == 3;
			if (check)
			{
				check = ((ColumnFilter)columns).m(index);
				if (!check)
				{
					continue;
				}
			}

			// An exact column name from the criteria is checked with MatchesWildcard, after the
			// pattern filter has already run.
			check = columnName != null;
			if (check)
			{
				check = SecurityHelpers.MatchesWildcard(columnName, columns.GetColumnName(index));
				if (!check)
				{
					continue;
				}
			}

			row.SetValue("CatalogName", column.GetCatalogName());
			row.SetValue("SchemaName", column.GetSchemaName());
			row.SetValue("TableName", column.GetTableName());
			row.SetValue("ColumnName", column.GetColumnName());
			int dataType = column.GetDataType();
			row.SetValue("DataType", "" + dataType);
			string dataTypeName = null;
			// The data type extension's name is used when present. A null or empty name falls back
			// to DataTypeNames.b of the numeric type.
			check = this.dataTypeExtension != null;
			if (check)
			{
				dataTypeName = this.dataTypeExtension.GetDataTypeName(column);
			}
			check = SecurityHelpers.IsNullOrEmpty(dataTypeName);
			if (check)
			{
				dataTypeName = DataTypeNames.b(dataType);
			}
			row.SetValue("DataTypeName", dataTypeName);
			// Size, scale and precision are written only when they are greater than -1. A value of
			// -1 or below leaves the cell unset.
			check = column.GetColumnSize() > -1;
			if (check)
			{
				row.SetValue("Length", "" + column.GetColumnSize());
			}
			check = column.GetScale() > -1;
			if (check)
			{
				row.SetValue("NumericScale", "" + column.GetScale());
			}
			row.SetValue("IsNullable", "" + column.GetIsNullable());
			row.SetValue("Description", column.GetDescription());
			row.SetValue("Ordinal", "" + column.GetOrdinal());
			row.SetValue("IsAutoIncrement", "" + column.GetIsAutoIncrement());
			row.SetValue("IsGeneratedColumn", "" + column.GetIsDbGenerated());
			row.SetValue("IsOwnedByDb", "" + column.GetIsOwnedByDB());
			row.SetValue("IsReadOnly", "" + column.GetIsReadonly());
			row.SetValue("IsKey", "" + column.GetIsKey());
			// PrimaryKeyName is read from extra info only for columns flagged as keys.
			check = column.GetIsKey();
			if (check)
			{
				row.SetValue("PrimaryKeyName", column.GetExtraInfo("PrimaryKeyName"));
			}
			bool isArray = SecurityHelpers.ParseBool(column.GetExtraInfo("IsArray"), false);
			row.SetValue("IsArray", isArray ? "true" : "false");
			row.SetValue("IsPseudoColumn", isPseudoColumn ? "true" : "false");
			check = column.GetPrecision() > -1;
			if (check)
			{
				row.SetValue("NumericPrecision", "" + column.GetPrecision());
			}
			check = customColumns != null;
			if (check)
			{
				RowCursor<ColumnOverride> cursor = customColumns.GetCursor();
				try
				{
					while (cursor.MoveNext())
					{
						ColumnOverride custom = cursor.get_Current();
						row.SetValue(custom.Name, column.GetExtraInfo(custom.Value));
					}
				}
				finally
				{
					check = cursor == null;
					if (!check)
					{
						((IDisposable)cursor).Dispose();
					}
				}
			}
			row.SetValue("IsHidden", "" + column.GetIsHidden());
			// Key type 3 overwrites IsKey with true and sets IsForeignKey to false, the same
			// values FormatPrimaryKeys writes for primary key rows.
			check = keyType == 3;
			if (check)
			{
				row.SetValue("IsKey", "true");
				row.SetValue("IsForeignKey", "false");
			}
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// <summary>
	// Returns the metadata of the key columns.
	// </summary>
	// <param name="catalog">
	// The catalog name with filter. 
	// </param>
	// <param name="schema">
	// The schema name with filter. 
	// </param>
	// <param name="tableName">
	// The table name with filter. 
	// </param>
	// <param name="columnName">
	// The column name with filter. 
	// </param>
	// <param name="keyType">
	// Identifies whether primary keys, foreign keys or both are returned.
	// </param>
	// <returns>
	// The description available for a given table of a given schema and data types.
	// </returns>
	private ParameterCollection<MetadataRow> GetKeyColumns(string catalog, string schema, string tableName, string columnName, int keyType, bool includePseudoColumns, ParameterCollection<ColumnOverride> customColumns)
	{
		// Type 4 returns imported foreign keys only and type 3 primary keys only. Any other value
		// returns primary keys followed by imported foreign keys in one collection.
		ParameterCollection<MetadataRow> result;
		bool check = keyType == 4;
		if (check)
		{
			result = this.GetForeignKeys(catalog, schema, tableName, columnName, 5, includePseudoColumns, customColumns);
		}
		else
		{
			check = keyType == 3;
			if (check)
			{
				result = this.GetPrimaryKeys(catalog, schema, tableName);
			}
			else
			{
				ParameterCollection<MetadataRow> keys = this.GetPrimaryKeys(catalog, schema, tableName);
				keys.AddRange((ICollection<MetadataRow>)this.GetForeignKeys(catalog, schema, tableName, columnName, 5, includePseudoColumns, customColumns));
				result = keys;
			}
		}
		return result;
	}

	// Returns the keycolumns metadata. Primary keys only
	private ParameterCollection<MetadataRow> GetPrimaryKeys(string catalog, string schema, string tableName)
	{
		// Keeps the columns whose IsKey flag is set, in listing order. Errors from ListColumnSet
		// are not caught here.
		ColumnInfoSet columns = connection.ListColumnSet(catalog, schema, tableName);
		ColumnInfoSet keys = new ColumnInfoSet();
		ColumnInfo[] items = columns.ToArray();
		for (int index = 0; index < items.Length; index++)
		{
			ColumnInfo column = items[index];
			bool isKey = column.GetIsKey();
			if (isKey)
			{
				keys.Add(column);
			}
		}
		ParameterCollection<MetadataRow> result = FormatPrimaryKeys(keys.ToArray());
		return result;
	}

	// Returns foreign keys metadata
	private ParameterCollection<MetadataRow> GetForeignKeys(string catalog, string schema, string tableName, string columnName, int keyType, bool includePseudoColumns, ParameterCollection<ColumnOverride> customColumns)
	{
		// Starts from an empty array, so a failing ListForeignKeys is logged and an empty
		// collection is returned. Only type 6 lists direction 2; every other type, including 5,
		// lists direction 1.
		ForeignKeyInfo[] foreignKeys = new ForeignKeyInfo[0];
		ParameterCollection<MetadataRow> result;
		bool isExport = keyType == 6;
		if (isExport)
		{
			try{
				foreignKeys = connection.ListForeignKeys(catalog, schema, tableName, 2);
			}catch(System.Exception ex){
				connection.LogError(CryptoWrapException.GetMessage(ex), 1);
			}

			result = this.FormatForeignKeys(foreignKeys, "FOREIGNKEY_TYPE_EXPORT");
		}
		else
		{
			try{
				foreignKeys = connection.ListForeignKeys(catalog, schema, tableName, 1);
			}catch(System.Exception ex){
				connection.LogError(CryptoWrapException.GetMessage(ex), 1);
			}
			result = this.FormatForeignKeys(foreignKeys, "FOREIGNKEY_TYPE_IMPORT");
		}
		return result;
	}

	// Gets a metadata of the Procedures as a list of rows.
	private ParameterCollection<MetadataRow> GetProcedures(string catalog, string schema, string procedureName, string procedureType) {
		// Lists procedures with the last flag false. The schema and procedure name patterns are
		// applied next, and then the ProcedureType value as a LIKE filter when one is given.
		ProcedureSet procedures = connection.ListProcedures(catalog, schema, procedureName, false);
		bool check = !SecurityHelpers.HasLikeWildcard(this.schemaNamePattern, null) || this.schemaNamePattern == null;
		if (!check) {
			procedures.FilterLike(5, this.schemaNamePattern, "SchemaName");
		}
		check = !SecurityHelpers.HasLikeWildcard(this.procedureNamePattern, null) || this.procedureNamePattern == null;
		if (!check) {
			procedures.FilterLike(5, this.procedureNamePattern, "ProcedureName");
		}
		check = !SecurityHelpers.IsNullOrEmpty(procedureType);
		if (check) {
			procedures.FilterLike(5, procedureType, "ProcedureType");
		}
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		for (int index = 0; index < procedures.GetCount(); index++) {
			MetadataRow row = RowFactory.Create();
			SpInfo info = procedures.GetAt(index);
			row.SetValue("CatalogName", info.GetCatalogName());
			row.SetValue("SchemaName", info.GetSchemaName());
			row.SetValue("ProcedureName", info.GetProcedureName());
			row.SetValue("Description", info.GetDescription());
			row.SetValue("ProcedureType", info.GetProcedureType());
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Gets a metadata of the SP parameters as a list of rows.
	private ParameterCollection<MetadataRow> GetProcedureParameters(string catalog, string schema, string procedureName, string parameterName) {
		// Filters in four steps: the schema pattern, the procedure pattern, the column pattern
		// against parameter names, and, when given, the exact parameter name. The last step also
		// goes through FilterLike.
		ParameterCollection procedureParameters = connection.ListProcedureParameters(catalog, schema, procedureName);
		bool check = !SecurityHelpers.HasLikeWildcard(this.schemaNamePattern, null) || this.schemaNamePattern == null;
		if (!check) {
			procedureParameters.FilterLike(5, this.schemaNamePattern, "SchemaName");
		}
		check = !SecurityHelpers.HasLikeWildcard(this.procedureNamePattern, null) || this.procedureNamePattern == null;
		if (!check) {
			procedureParameters.FilterLike(5, this.procedureNamePattern, "ProcedureName");
		}
		check = !SecurityHelpers.HasLikeWildcard(this.columnNamePattern, null) || this.columnNamePattern == null;
		if (!check) {
			procedureParameters.FilterLike(5, this.columnNamePattern, "ColumnName");
		}
		check = !SecurityHelpers.IsNullOrEmpty(parameterName);
		if (check) {
			procedureParameters.FilterLike(5, parameterName, "ColumnName");
		}
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		for (int index = 0; index < procedureParameters.GetCount(); index++) {
			MetadataRow row = RowFactory.Create();
			SpParameterInfo info = procedureParameters.GetAt(index);
			row.SetValue("CatalogName", info.GetCatalogName());
			row.SetValue("SchemaName", info.GetSchemaName());
			row.SetValue("ProcedureName", info.GetProcedureName());
			row.SetValue("ColumnName", info.GetParameterName());
			row.SetValue("Direction", "" + info.GetParamType());
			row.SetValue("DataType", "" + info.GetDataType());
			row.SetValue("DataTypeName", info.GetDataTypeName());
			row.SetValue("NumericPrecision", "" + info.GetPrecision());
			row.SetValue("Length", "" + info.GetColumnSize());
			// The cell is named NumbericScale, the same name GetProcedureParametersMetadata gives
			// the column. Both names must change together.
			row.SetValue("NumbericScale", "" + info.GetScale());
			row.SetValue("IsNullable", "" + info.GetIsNullable());
			row.SetValue("IsRequired", "" + info.GetIsRequired());
			bool isArray = SecurityHelpers.ParseBool(info.GetExtraInfo("IsArray"), false);
			row.SetValue("IsArray", isArray ? "true" : "false");
			row.SetValue("Description", info.GetDescription());
			row.SetValue("Ordinal", "" + info.GetOrdinal());
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Returns the statistics of the executed queries.
	private ParameterCollection<MetadataRow> GetQueryStats(string connectionId, string id)
	{
		// Each entry from QueryStatSource becomes one row through ToQueryStatRow, in the order
		// returned.
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		QueryStatEntry[] stats = QueryStatSource.GetEntries(connectionId, id);
		for (int index = 0; index < stats.Length; index++)
		{
			QueryStatEntry entry = stats[index];
			rows.Add(ToQueryStatRow(entry));
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Returns the metadata of the Replication Queries.
	private ParameterCollection<MetadataRow> GetSyncStatus(string query)
	{
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		SqlReplicateStatement replicate = null;
		bool check = SecurityHelpers.IsNullOrEmpty(query);
		if (!check)
		{
			// A non-empty query text is parsed and its replicate statement taken. An empty text
			// leaves null, which is passed to status.O before iteration.
			replicate = SqlParser.Parse(query).GetReplicate();
		}
		ReplicateStatus status = ReplicateStatus.Read(this.connection, this.connection.GetReplicationHandle());
		status.O(replicate);
		// Rows are read while status.w returns true. The timestamps, Info and Status are written
		// only when present.
		while (status.w())
		{
			MetadataRow row = RowFactory.Create();
			row.SetValue("ReplicateId", status.j());
			row.SetValue("Query", status.q());
			row.SetValue("Source", status.S());
			row.SetValue("Destination", status.D());
			row.SetValue("Other", status.m());
			check = status.G() != null;
			if (check)
			{
				// Timestamps use the pattern yyyy-MM-dd'T'HH:mm:ssZ, unlike the space-separated
				// pattern used for query stats.
				row.SetValue("LastModTime", status.G().Format("yyyy-MM-dd'T'HH:mm:ssZ"));
			}
			check = status.f() != null;
			if (check)
			{
				row.SetValue("LastRunTime", status.f().Format("yyyy-MM-dd'T'HH:mm:ssZ"));
			}
			row.SetValue("AffectedRows", "" + status.c());
			check = status.O() != null;
			if (check)
			{
				row.SetValue("Info", status.O());
			}
			check = status.r() != null;
			if (check)
			{
				row.SetValue("Status", status.r());
			}
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Formats the statistics of one query as a row.
	private static MetadataRow ToQueryStatRow(QueryStatEntry entry)
	{
		// Copies the entry's members into the row. StartTime is formatted as yyyy-MM-dd HH:mm:ss,
		// or left null when absent, and IsRunning becomes true or false.
		MetadataRow row = RowFactory.Create();
		row.SetValue("Id", entry.O);
		row.SetValue("ConnectionId", entry.u);
		row.SetValue("Sql", entry.bci);
		row.SetValue("IsRunning", entry.bcj ? "true" : "false");
		row.SetValue("StartTime", entry.D == null ? null : entry.D.Format("yyyy-MM-dd HH:mm:ss"));
		row.SetValue("AffectedRows", "" + entry.I);
		MetadataRow result = row;
		return result;
	}

	// Returns the sys_catalogs metadata
	private ColumnInfoSet GetCatalogsMetadata()
	{
		// Lazy initialization under syncRoot: the first caller builds the list and later callers
		// reuse it. EnsureCustomCatalogs is reached only during that first build.
		lock (syncRoot)
		{
			bool isMissing = catalogsColumns == null;
			if (isMissing)
			{
				catalogsColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				// Ordinals count up from 0 in insertion order. The customized columns follow the
				// fixed ones as strings of size 255.
				catalogsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_catalogs", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				EnsureCustomCatalogs();
				isMissing = customCatalogs != null;
				if (isMissing)
				{
					RowCursor<ColumnOverride> cursor = customCatalogs.GetCursor();
					try
					{
						while (cursor.MoveNext())
						{
							ColumnOverride custom = cursor.get_Current();
							catalogsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_catalogs", custom.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
					finally
					{
						isMissing = cursor == null;
						if (!isMissing)
						{
							((IDisposable)cursor).Dispose();
						}
					}
				}
			}
		}
		// Each call wraps the cached definitions in a new ColumnInfoSet outside the lock. The list
		// is not modified after the first build.
		ColumnInfoSet result = new ColumnInfoSet(catalogsColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_schemas metadata
	private ColumnInfoSet GetSchemasMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = schemasColumns == null;
			if (isMissing)
			{
				schemasColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				schemasColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_schemas", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				schemasColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_schemas", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(schemasColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_tablesviews metadata
	private ColumnInfoSet GetTablesViewsMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = tablesViewsColumns == null;
			if (isMissing)
			{
				tablesViewsColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				tablesViewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tablesviews", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				tablesViewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tablesviews", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				tablesViewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tablesviews", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				tablesViewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tablesviews", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				tablesViewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tablesviews", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				tablesViewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tablesviews", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				// The customized columns here are the sys_tables list followed by the sys_views
				// list, the order that GetTablesAndViews relies on when it fills positional
				// values.
				customTablesViews = MergeCustomTablesViews();
				isMissing = customTablesViews != null;
				if (isMissing)
				{
					RowCursor<ColumnOverride> cursor = customTablesViews.GetCursor();
					try
					{
						while (cursor.MoveNext())
						{
							ColumnOverride custom = cursor.get_Current();
							tablesViewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tablesviews", custom.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
					finally
					{
						isMissing = cursor == null;
						if (!isMissing)
						{
							((IDisposable)cursor).Dispose();
						}
					}
				}
				// Maps each lower-cased column name to its ordinal, and ordinal now equals the
				// column count. Six fixed columns plus one table override and one view override
				// give eight entries, from catalogname at 0 to the view override at 7.
				tablesViewsColumnIndex = new NameMap();
				for (int index = 0; index < ordinal; index++)
				{
					tablesViewsColumnIndex.Put(tablesViewsColumns.GetAt(index).GetColumnName().ToLower(), (object)index);
				}
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(tablesViewsColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_tables metadata
	private ColumnInfoSet GetTablesMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = tablesColumns == null;
			if (isMissing)
			{
				tablesColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				tablesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tables", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				tablesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tables", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				tablesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tables", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				tablesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tables", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				tablesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tables", "Description", "512", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
				// The customized sys_tables list is loaded here, inside the lock, and stays loaded
				// for the life of the process.
				EnsureCustomTables();
				isMissing = customTables != null;
				if (isMissing)
				{
					RowCursor<ColumnOverride> cursor = customTables.GetCursor();
					try
					{
						while (cursor.MoveNext())
						{
							ColumnOverride custom = cursor.get_Current();
							tablesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_tables", custom.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
					finally
					{
						isMissing = cursor == null;
						if (!isMissing)
						{
							((IDisposable)cursor).Dispose();
						}
					}
				}
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(tablesColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_views metadata
	private ColumnInfoSet GetViewsMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = viewsColumns == null;
			if (isMissing)
			{
				viewsColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				viewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_views", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				viewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_views", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				viewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_views", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				viewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_views", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				viewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_views", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				viewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_views", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				EnsureCustomViews();
				isMissing = customViews != null;
				if (isMissing)
				{
					RowCursor<ColumnOverride> cursor = customViews.GetCursor();
					try
					{
						while (cursor.MoveNext())
						{
							ColumnOverride custom = cursor.get_Current();
							viewsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_views", custom.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
					finally
					{
						isMissing = cursor == null;
						if (!isMissing)
						{
							((IDisposable)cursor).Dispose();
						}
					}
				}
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(viewsColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_information metadata
	private ColumnInfoSet GetInformationMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = informationColumns == null;
			if (isMissing)
			{
				// Ten fixed string columns, whose names are the cells GetInformation fills from
				// the provider's default values.
				informationColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "Product", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "Version", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "Datasource", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "NodeId", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "HelpURL", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "License", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "Location", "4096", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "Environment", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "DataSyncVersion", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				informationColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_information", "DataSyncCategory", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(informationColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_tablecolumns metadata
	private ColumnInfoSet GetTableColumnsMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = tableColumnsColumns == null;
			if (isMissing)
			{
				// The column layout is shared through AddColumnsMetadata, with the customized
				// sys_tablecolumns columns appended.
				tableColumnsColumns = new ParameterCollection<ColumnInfo>();
				EnsureCustomTableColumns();
				AddColumnsMetadata(tableColumnsColumns, "EvdeFen", "MySQL", "sys_tablecolumns", customTableColumns);
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(tableColumnsColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_viewcolumns metadata
	private ColumnInfoSet GetViewColumnsMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = viewColumnsColumns == null;
			if (isMissing)
			{
				// Same layout as sys_tablecolumns, but with the customized sys_viewcolumns columns
				// appended.
				viewColumnsColumns = new ParameterCollection<ColumnInfo>();
				EnsureCustomViewColumns();
				AddColumnsMetadata(viewColumnsColumns, "EvdeFen", "MySQL", "sys_viewcolumns", customViewColumns);
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(viewColumnsColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Insert metadata into "table" based on parameters.
	private static void AddColumnsMetadata(ParameterCollection<ColumnInfo> table, string catalog, string schema, string tableName, ParameterCollection<ColumnOverride> customColumns)
	{
		// Appends nineteen fixed columns and then one string column per override. GetColumnRows
		// sets its cells by name, so it does not depend on this order.
		int ordinal = 0;
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "NumericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "Description", "1024", ordinal++, "string", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "IsAutoIncrement", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "IsGeneratedColumn", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "IsReadOnly", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "IsHidden", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
		table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
		// Only IsPseudoColumn is created through CreateWithExtraInfo, with extra info
		// IsPseudoColumn set to true.
		NameMap extraInfo = new NameMap();
		extraInfo.Put("IsPseudoColumn", "true");
		table.Add(ColumnDefinitionFactory.CreateWithExtraInfo(catalog, schema, tableName, "IsPseudoColumn", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false, false, null, extraInfo));
		bool check = customColumns != null;
		if (check)
		{
			RowCursor<ColumnOverride> cursor = customColumns.GetCursor();
			try
			{
				while (cursor.MoveNext())
				{
					ColumnOverride custom = cursor.get_Current();
					table.Add(ColumnDefinitionFactory.Create(catalog, schema, tableName, custom.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			finally
			{
				check = cursor == null;
				if (!check)
				{
					((IDisposable)cursor).Dispose();
				}
			}
		}
	}

	// Returns the sys_identity meta data.
	private ColumnInfoSet GetIdentityMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = identityColumns == null;
			if (isMissing)
			{
				// Four string columns, matching the cells GetIdentities writes: Id, Batch,
				// Operation and Message.
				identityColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				identityColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_identity", "Id", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				identityColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_identity", "Batch", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				identityColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_identity", "Operation", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				identityColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_identity", "Message", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(identityColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_indexes metadata
	private ColumnInfoSet GetIndexesMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = indexesColumns == null;
			if (isMissing)
			{
				// Ten columns, matching the cells GetIndexes writes.
				indexesColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "IndexName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "ColumnName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "IsUnique", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "IsPrimary", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "Type", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "SortOrder", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				indexesColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_indexes", "Ordinal_Position", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(indexesColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_procedures metadata
	private ColumnInfoSet GetProceduresMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = proceduresColumns == null;
			if (isMissing)
			{
				// Five columns, matching the cells GetProcedures writes.
				proceduresColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				proceduresColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedures", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				proceduresColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedures", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				proceduresColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedures", "ProcedureName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				proceduresColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedures", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				proceduresColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedures", "ProcedureType", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(proceduresColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_procedureparameters metadata
	private ColumnInfoSet GetProcedureParametersMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = procedureParametersColumns == null;
			if (isMissing)
			{
				// Fifteen columns, matching the cells GetProcedureParameters writes, including the
				// NumbericScale name.
				procedureParametersColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "ProcedureName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "Direction", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "NumbericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "IsRequired", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				procedureParametersColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_procedureparameters", "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(procedureParametersColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_keycolumns metadata
	private ColumnInfoSet GetKeyColumnsMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = keyColumnsColumns == null;
			if (isMissing)
			{
				// Twelve columns laid out like the foreign key definition, so primary key rows and
				// foreign key rows from GetKeyColumns fit one table.
				keyColumnsColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				keyColumnsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(keyColumnsColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_foreignkeys metadata.
	private ColumnInfoSet GetForeignKeysMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = foreignKeysColumns == null;
			if (isMissing)
			{
				// The same twelve columns as sys_keycolumns, built with sys_keycolumns as their
				// table name.
				foreignKeysColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				foreignKeysColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(foreignKeysColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_connection_props metadata.
	private ColumnInfoSet GetConnectionPropsMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = connectionPropsColumns == null;
			if (isMissing)
			{
				// Ten columns describing connection properties, used by the rows that ExecuteQuery
				// builds from ConnectionPropertyList.
				connectionPropsColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "ShortDescription", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "Type", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "Values", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "Default", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "Category", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "Required", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "Value", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "IsSessionProperty", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				connectionPropsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_connection_props", "IsSensitive", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(connectionPropsColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_sqlinfo metadata.
	private ColumnInfoSet GetSqlInfoMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = sqlInfoColumns == null;
			if (isMissing)
			{
				// NAME and VALUE, the two cells that CreateSqlInfoRow writes.
				sqlInfoColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				sqlInfoColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_sqlinfo", "NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				sqlInfoColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_sqlinfo", "VALUE", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(sqlInfoColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_querystats metadata.
	private ColumnInfoSet GetQueryStatsMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = queryStatsColumns == null;
			if (isMissing)
			{
				queryStatsColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				// Six columns, matching the cells ToQueryStatRow writes.
				queryStatsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_querystats", "Id", "255", ordinal++, "string", true, true, null, "", "", "", false, null, false));
				queryStatsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_querystats", "ConnectionId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				queryStatsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_querystats", "Sql", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				queryStatsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_querystats", "StartTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
				queryStatsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_querystats", "IsRunning", "3", ordinal++, "boolean", false, false, null, "", "", "", false, null, false));
				queryStatsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_querystats", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(queryStatsColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_syncstatus metadata.
	private ColumnInfoSet GetSyncStatusMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = syncStatusColumns == null;
			if (isMissing)
			{
				// Ten columns matching the cells GetSyncStatus writes. The order here differs from
				// the order in which those cells are set.
				syncStatusColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "ReplicateId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "Source", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "Destination", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "Query", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "LastModTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "LastRunTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "Status", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "Info", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
				syncStatusColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_syncstatus", "Other", "4000", ordinal++, "string", true, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(syncStatusColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Returns the sys_options metadata.
	private ColumnInfoSet GetOptionsMetadata()
	{
		lock (syncRoot)
		{
			bool isMissing = optionsColumns == null;
			if (isMissing)
			{
				// Name and Value, the two cells that CreateOptionRow writes.
				optionsColumns = new ParameterCollection<ColumnInfo>();
				int ordinal = 0;
				optionsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_options", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				optionsColumns.Add(ColumnDefinitionFactory.Create("EvdeFen", "MySQL", "sys_options", "Value", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			}
		}
		ColumnInfoSet result = new ColumnInfoSet(optionsColumns.ToArray(typeof(ColumnInfo)));
		return result;
	}

	// Gets the primary key column for the given table.
	public static string FirstKeyColumnName(SqlTable table, IDataConnection dataConnection)
	{
		// Returns the name of the first column, in the connection's order, whose IsKey flag is
		// set. A null table, a table without a key column, or any exception during the lookup
		// gives an empty string, which GetIdentities treats as "read Id".
		string keyColumn = "";
		try{
			bool check = table != null;
			if (check)
			{
				ColumnInfo[] columns = dataConnection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
				foreach (ColumnInfo column in columns)
				{
					check = column.GetIsKey();
					if (check)
					{
						keyColumn = column.GetColumnName();
						break;
					}
				}
			}
		}catch(System.Exception){
		}
		string result = keyColumn;
		return result;
	}

	// Parses the "Name=Value" entries of the given option into customized columns.
	private static ParameterCollection<ColumnOverride> ParseColumnOverrides(DbOptions option) {
		// Reads the option as a string array. A null array gives an empty but non-null collection,
		// which the Ensure methods then treat as loaded.
		string[] entries = MySqlProviderConfig.OptionBuilder.GetConfigAsStringArray(option);
		bool check = entries == null;
		ParameterCollection<ColumnOverride> result;
		if (check) {
			result = new ParameterCollection<ColumnOverride>();
		} else {
			ParameterCollection<ColumnOverride> overrides = new ParameterCollection<ColumnOverride>();
			foreach (string entry in entries) {
				// Each entry must be exactly a name, an equals sign and a value. Owner=OwnerKey
				// yields Name Owner and Value OwnerKey, while a trailing token fails the EOF
				// check. Any failure is rethrown inside a SerializationException, so one bad entry
				// fails the whole load.
				SqlTokenizer tokenizer = new SqlTokenizer(entry);
				try {
					string name = tokenizer.NextToken().Value;
					tokenizer.EnsureNextToken("=");
					string value = tokenizer.NextToken().Value;
					check = tokenizer.EOF();
					if (!check) {
						throw new SerializationException("ParseReference", MessageFormatter.y("CustomizedSysTableOrViewColumns value is invalid.", new object[0]));
					}
					// Entries whose name or value is empty are skipped without an error.
					check = SecurityHelpers.IsNullOrEmpty(name) || SecurityHelpers.IsNullOrEmpty(value);
					if (!check) {
						overrides.Add(new ColumnOverride(name, value));
					}
				} catch (System.Exception ex) {
					throw new SerializationException("", SecurityHelpers.GetMessage(ex), ex);
				}
			}
			result = overrides;
		}
		return result;
	}

	// Format of the given foreign key.
	private ParameterCollection<MetadataRow> FormatForeignKeys(ForeignKeyInfo[] foreignKeys, string foreignKeyType)
	{
		// Every row gets IsKey false, IsForeignKey true and the given direction label.
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		for (int index = 0; index < foreignKeys.Length; index++)
		{
			ForeignKeyInfo foreignKey = foreignKeys[index];
			MetadataRow row = RowFactory.Create();
			row.SetValue("CatalogName", foreignKey.GetFkCatalogName());
			row.SetValue("SchemaName", foreignKey.GetFkSchemaName());
			row.SetValue("TableName", foreignKey.GetFkTableName());
			row.SetValue("ColumnName", foreignKey.GetFkColumnName());
			row.SetValue("IsKey", "false");
			row.SetValue("IsForeignKey", "true");
			row.SetValue("PrimaryKeyName", foreignKey.GetPkName());
			row.SetValue("ForeignKeyName", foreignKey.GetFkName());
			string referencedCatalog = foreignKey.GetPkCatalogName();
			// A null referenced catalog or schema falls back to the connection's current catalog
			// or schema name.
			row.SetValue("ReferencedCatalogName", referencedCatalog != null ? referencedCatalog : connection.GetCatalogName());
			string referencedSchema = foreignKey.GetPkSchemaName();
			row.SetValue("ReferencedSchemaName", referencedSchema != null ? referencedSchema : connection.GetSchemaName());
			row.SetValue("ReferencedTableName", foreignKey.GetPkTableName());
			row.SetValue("ReferencedColumnName", foreignKey.GetPkColumnName());
			row.SetValue("ForeignKeyType", foreignKeyType);
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Format of the given primary key.
	private static ParameterCollection<MetadataRow> FormatPrimaryKeys(ColumnInfo[] columns)
	{
		// Rows follow the key-column layout. PrimaryKeyName is set only when the column's extra
		// info carries a non-empty value.
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		for (int index = 0; index < columns.Length; index++)
		{
			ColumnInfo column = columns[index];
			MetadataRow row = RowFactory.Create();
			row.SetValue("CatalogName", column.GetCatalogName());
			row.SetValue("SchemaName", column.GetSchemaName());
			row.SetValue("TableName", column.GetTableName());
			row.SetValue("ColumnName", column.GetColumnName());
			row.SetValue("IsKey", "true");
			row.SetValue("IsForeignKey", "false");
			string primaryKeyName = column.GetExtraInfo("PrimaryKeyName");
			bool isEmpty = SecurityHelpers.IsNullOrEmpty(primaryKeyName);
			if (!isEmpty)
			{
				row.SetValue("PrimaryKeyName", primaryKeyName);
			}
			rows.Add(row);
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Returns the rows whose column value matches the given value with the given operator.
	private static ParameterCollection<MetadataRow> FilterRows(string columnName, string operatorName, string value, ParameterCollection<MetadataRow> rows)
	{
		// Rows whose cell is null never match. LIKE, in any case, turns the value into a regex
		// with LikeToRegex and tests the cell with LikeMatcher.i. = compares without case, so NAME
		// = 'count' keeps the COUNT row. Any other operator matches nothing.
		ParameterCollection<MetadataRow> matches = new ParameterCollection<MetadataRow>();
		RowCursor<MetadataRow> cursor = rows.GetCursor();
		try
		{
			while (cursor.MoveNext())
			{
				MetadataRow row = cursor.get_Current();
				string cellValue = row.GetText(columnName);
				bool check = cellValue != null;
				if (check)
				{
					bool isMatch = false;
					check = PathHelpers.EqualsIgnoreCase(operatorName, "LIKE");
					if (check)
					{
						isMatch = LikeMatcher.i(cellValue, SecurityHelpers.LikeToRegex(value));
					}
					else
					{
						check = operatorName.Equals("=");
						if (check)
						{
							isMatch = PathHelpers.EqualsIgnoreCase(cellValue, value);
						}
					}
					check = isMatch;
					if (check)
					{
						matches.Add(row);
					}
				}
			}
		}
		finally
		{
			bool isNull = cursor == null;
			if (!isNull)
			{
				((IDisposable)cursor).Dispose();
			}
		}
		ParameterCollection<MetadataRow> result = matches;
		return result;
	}

	// Returns the sys_sqlinfo rows filtered by the given criteria.
	private ParameterCollection<MetadataRow> GetSqlInfo(SqlConditionNode criteria, DataConnectionHandle dataConnection)
	{
		// All capability rows are built first, then at most one filter applies. It applies only to
		// a SqlCriteria with a SqlGeneralColumn on the left, an operator and a right side. Other
		// criteria shapes return every row, and evaluation errors are wrapped in a
		// SerializationException.
		ParameterCollection<MetadataRow> rows = BuildSqlInfo(dataConnection);
		bool check = criteria is SqlCriteria;
		if (check)
		{
			SqlCriteria condition = (SqlCriteria)criteria;
			check = condition.GetLeft() is SqlGeneralColumn && condition.GetOperatorAsString() != null && condition.GetRight() != null;
			if (check)
			{
				try
				{
					rows = FilterRows(condition.GetResolvedLeftName(), condition.GetOperatorAsString(), condition.GetRight().Evaluate().GetValueAsString((string)null), rows);
				}catch(System.Exception ex){
					throw new SerializationException("", CryptoWrapException.GetMessage(ex), ex);
				}
			}
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Returns the sys_options rows filtered by the given criteria.
	private static ParameterCollection<MetadataRow> GetOptions(SqlConditionNode criteria)
	{
		// Works the same way as GetSqlInfo: one simple comparison at most narrows the option rows,
		// and any other criteria shape returns all of them.
		ParameterCollection<MetadataRow> rows = GetOptionValues();
		bool check = criteria is SqlCriteria;
		if (check)
		{
			SqlCriteria condition = (SqlCriteria)criteria;
			check = condition.GetLeft() is SqlGeneralColumn && condition.GetOperatorAsString() != null && condition.GetRight() != null;
			if (check)
			{
				try
				{
					rows = FilterRows(condition.GetResolvedLeftName(), condition.GetOperatorAsString(), condition.GetRight().Evaluate().GetValueAsString((string)null), rows);
				}catch(System.Exception ex){
					throw new SerializationException("", CryptoWrapException.GetMessage(ex), ex);
				}
			}
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Returns the sys_information metadata.
	private ParameterCollection<MetadataRow> GetInformation()
	{
		// Builds a single row whose ten cells are the provider's default values, matching
		// GetInformationMetadata.
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		MetadataRow row = RowFactory.Create();
		row.SetValue("Product", ProviderConfig.GetDefaultValue("Product"));
		row.SetValue("Version", ProviderConfig.GetDefaultValue("Version"));
		row.SetValue("Datasource", ProviderConfig.GetDefaultValue("Datasource"));
		row.SetValue("NodeId", ProviderConfig.GetDefaultValue("NodeId"));
		row.SetValue("HelpURL", ProviderConfig.GetDefaultValue("HelpURL"));
		row.SetValue("License", ProviderConfig.GetDefaultValue("License"));
		row.SetValue("Location", ProviderConfig.GetDefaultValue("Location"));
		row.SetValue("Environment", ProviderConfig.GetDefaultValue("Environment"));
		row.SetValue("DataSyncVersion", ProviderConfig.GetDefaultValue("DataSyncVersion"));
		row.SetValue("DataSyncCategory", ProviderConfig.GetDefaultValue("DataSyncCategory"));
		rows.Add(row);
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Returns the SQL capabilities of the data source.
	private ParameterCollection<MetadataRow> BuildSqlInfo(DataConnectionHandle dataConnection)
	{
		// The rows follow a fixed order. Capability words are checked against the connection's
		// keywords through HasCapability.
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		string aggregates = "";
		bool check = this.HasCapability("aggs");
		if (check)
		{
			aggregates = "AVG, COUNT, MAX, MIN, SUM, DISTINCT";
		}
		rows.Add(CreateSqlInfoRow("AGGREGATE_FUNCTIONS", aggregates));
		rows.Add(CreateSqlInfoRow("COUNT", this.HasCapability("count") ? "YES" : "NO"));
		// The identifier quotes default to [ and ] when the connection configures none.
		rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_OPEN_CHAR", connection.GetConfigAsString(DbOptions.IdentifierOpenQuote, "[")));
		rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_CLOSE_CHAR", connection.GetConfigAsString(DbOptions.IdentifierCloseQuote, "]")));
		TextBuffer operators = new TextBuffer();
		// The operators are joined with a comma and a space. A null operator array leaves the
		// value empty.
		check = GetSupportedOperators() != null;
		if (check)
		{
			foreach (string op in GetSupportedOperators())
			{
				check = operators.Length() > 0;
				if (check)
				{
					operators.Append(", ");
				}
				operators.Append(op);
			}
		}
		rows.Add(CreateSqlInfoRow("SUPPORTED_OPERATORS", operators.ToString()));
		// GROUP_BY is NO without groupby. Otherwise it is NO_RELATION when groupbynorelation is
		// present, else EQUALS_SELECT, with ", SQL_GB_COLLATE" appended when groupbycollate is
		// present. So groupby and groupbycollate alone give EQUALS_SELECT, SQL_GB_COLLATE.
		string groupBy = "NO";
		check = this.HasCapability("groupby");
		if (check)
		{
			groupBy = "";
			check = this.HasCapability("groupbynorelation");
			if (check)
			{
				groupBy = "NO_RELATION";
			}
			else
			{
				groupBy = "EQUALS_SELECT";
			}
			
			check = this.HasCapability("groupbycollate");
			if (check)
			{
				groupBy += ", SQL_GB_COLLATE";
			}
		}
		rows.Add(CreateSqlInfoRow("GROUP_BY", groupBy));
		string joins = "";
		// joins takes precedence over joinsfull when both are present. OJ_CAPABILITIES and
		// OUTER_JOINS read NO when neither is.
		check = this.HasCapability("joins");
		if (check)
		{
			joins = "LEFT, RIGHT, FULL, INNER";
		}
		else
		{
			check = this.HasCapability("joinsfull");
			if (check)
			{
				joins = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
			}
		}
		rows.Add(CreateSqlInfoRow("OJ_CAPABILITIES", (this.HasCapability("joins") || this.HasCapability("joinsfull")) ? joins : "NO"));
		rows.Add(CreateSqlInfoRow("OUTER_JOINS", (this.HasCapability("joins") || this.HasCapability("joinsfull")) ? "YES" : "NO"));
		string subqueries = "";
		// subqueries takes precedence over subqueriesfull in the same way, and SUBQUERIES reads NO
		// when neither is present.
		check = this.HasCapability("subqueries");
		if (check)
		{
			subqueries = "COMPARISON, EXISTS, IN";
		}
		else
		{
			check = this.HasCapability("subqueriesfull");
			if (check)
			{
				subqueries = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
			}
		}
		rows.Add(CreateSqlInfoRow("SUBQUERIES", (this.HasCapability("subqueries") || this.HasCapability("subqueriesfull")) ? subqueries : "NO"));
		// The function lists come from configuration and are normalized by the Format helpers,
		// which fall back to built-in lists when the setting is empty.
		rows.Add(CreateSqlInfoRow("STRING_FUNCTIONS", FormatStringFunctions(connection.GetConfigAsString(DbOptions.StringFunctions))));
		rows.Add(CreateSqlInfoRow("NUMERIC_FUNCTIONS", FormatNumericFunctions(connection.GetConfigAsString(DbOptions.NumericFunctions))));
		rows.Add(CreateSqlInfoRow("TIMEDATE_FUNCTIONS", FormatTimeDateFunctions(connection.GetConfigAsString(DbOptions.TimeDateFunctions))));
		rows.Add(CreateSqlInfoRow("REPLICATION_SKIP_TABLES", connection.GetConfigAsString(DbOptions.ReplicationSkipTables, null)));
		rows.Add(CreateSqlInfoRow("REPLICATION_TIMECHECK_COLUMNS", connection.GetConfigAsString(DbOptions.ReplicationTimeCheckColumns, null)));
		rows.Add(CreateSqlInfoRow("IDENTIFIER_PATTERN", connection.GetConfigAsString(DbOptions.IdentifierPattern, null)));
		rows.Add(CreateSqlInfoRow("SUPPORT_TRANSACTION", connection.GetConfigAsBoolean(DbOptions.SupportTransaction, false) ? "YES" : "NO"));
		// DIALECT is added only when the option holds a non-null value that is not a Dialect
		// instance, and that value is cast to string.
		object dialect = connection.GetConfigAsObject(DbOptions.Dialect);
		check = dialect == null || dialect is Dialect;
		if (!check)
		{
			rows.Add(CreateSqlInfoRow("DIALECT", (string)dialect));
		}
		rows.Add(CreateSqlInfoRow("KEY_PROPERTIES", connection.GetConfigAsString(DbOptions.KeyProperties, null)));
		rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_SCHEMAS", connection.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false) ? "YES" : "NO"));
		rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_CATALOGS", connection.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false) ? "YES" : "NO"));
		rows.Add(CreateSqlInfoRow("DataSyncVersion".ToUpper(), ProviderConfig.GetDefaultValue("DataSyncVersion")));
		rows.Add(CreateSqlInfoRow("DataSyncCategory".ToUpper(), ProviderConfig.GetDefaultValue("DataSyncCategory")));
		// Reports whether a NativeDataAccess appears anywhere in the connection's data access
		// chain.
		rows.Add(CreateSqlInfoRow("SUPPORTSENHANCEDSQL", SupportsEnhancedSql(dataConnection) ? "true" : "false"));
		// Batch support reads YES when any of bulkinsert, bulkupdate or bulkdelete is a keyword.
		rows.Add(CreateSqlInfoRow("SUPPORTS_BATCH_OPERATIONS", (connection.HasKeyword("bulkinsert") || connection.HasKeyword("bulkupdate") || connection.HasKeyword("bulkdelete")) ? "YES" : "NO"));
		rows.Add(CreateSqlInfoRow("SQL_CAP", GetSqlCapabilities()));
		rows.Add(CreateSqlInfoRow("PREFERRED_CACHE_OPTIONS", (string)connection.GetDbOption(DbOptions.PreferredCacheOptions)));
		rows.Add(CreateSqlInfoRow("ENABLE_EF_ADVANCED_QUERY", MySqlProviderConfig.OptionBuilder.GetConfigAsBoolean(DbOptions.EnableEFAdvancedQuery, false) ? "YES" : "NO"));
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Returns the option values.
	private static ParameterCollection<MetadataRow> GetOptionValues()
	{
		// Walks every DbOptions member and emits a row for each option that has a value. Strings,
		// booleans and ints use ToString, so a bool reads True or False. String arrays are joined
		// with commas, so {"a","b"} gives a,b. Values of any other type are left out.
		ParameterCollection<MetadataRow> rows = new ParameterCollection<MetadataRow>();
		Array options = System.Enum.GetValues(typeof(DbOptions));
		bool check = options != null;
		if (check)
		{
			for (int index = 0; index < options.Length; index++)
			{
				DbOptions option = (DbOptions)options.GetValue(index);
				object value = MySqlProviderConfig.OptionBuilder.GetConfigAsObject(option);
				check = value != null;
				if (check)
				{
					check = value is string || value is bool || value is int;
					if (check)
					{
						rows.Add(CreateOptionRow(System.Enum.GetName(typeof(DbOptions), option), value.ToString()));
					}
					else
					{
						check = value is string[];
						if (check)
						{
							TextBuffer buffer = new TextBuffer();
							string[] items = (string[])value;
							for (int itemIndex = 0; itemIndex < items.Length; itemIndex++)
							{
								check = itemIndex > 0;
								if (check)
								{
									buffer.Append(",");
								}
								buffer.Append(items[itemIndex]);
							}
							rows.Add(CreateOptionRow(System.Enum.GetName(typeof(DbOptions), option), buffer.ToString()));
						}
					}
				}
			}
		}
		ParameterCollection<MetadataRow> result = rows;
		return result;
	}

	// Returns whether the data access chain of the connection contains the native data access.
	private static bool SupportsEnhancedSql(DataConnectionHandle dataConnection)
	{
		// Follows GetNext to the end of the chain and sets the result when any link is a
		// NativeDataAccess. An exception from GetNext stops the walk and keeps what was found so
		// far.
		bool supported = false;
		IDataAccess access = dataConnection.GetDataAccess();
		while (access != null)
		{
			bool isNative = access is NativeDataAccess;
			if (isNative)
			{
				supported = true;
			}
			try
			{
				access = access.GetNext();
			}catch(System.Exception){
				access = null;
			}
		}
		bool result = supported;
		return result;
	}

	// Filter sys_sqlinfo to restrict the return capabilities.
	private static string FormatStringFunctions(string functions)
	{
		// Splits on commas, trims, upper-cases and rejoins with commas and no spaces, so " left ,
		// Right" gives LEFT,RIGHT. A null or empty setting gives the default list.
		bool isEmpty = SecurityHelpers.IsNullOrEmpty(functions);
		string result;
		if (!isEmpty)
		{
			TextBuffer buffer = new TextBuffer();
			string[] items = SecurityHelpers.Split(functions, ',');
			foreach (string item in items)
			{
				string name = item.Trim();
				bool hasItems = buffer.Length() > 0;
				if (hasItems)
				{
					buffer.Append(",");
				}
				buffer.Append(name.ToUpper());
			}
			result = buffer.ToString();
		}
		else
		{
			result = "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
		}
		return result;
	}

	// Filter sys_sqlinfo to restrict the return capabilities.
	private static string FormatNumericFunctions(string functions)
	{
		// Same normalization as for string functions, with a default list of numeric functions.
		bool isEmpty = SecurityHelpers.IsNullOrEmpty(functions);
		string result;
		if (!isEmpty)
		{
			TextBuffer buffer = new TextBuffer();
			string[] items = SecurityHelpers.Split(functions, ',');
			foreach (string item in items)
			{
				string name = item.Trim();
				bool hasItems = buffer.Length() > 0;
				if (hasItems)
				{
					buffer.Append(",");
				}
				buffer.Append(name.ToUpper());
			}
			result = buffer.ToString();
		}
		else
		{
			result = "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
		}
		return result;
	}

	// Filter sys_sqlinfo to restrict the return capabilities.
	private static string FormatTimeDateFunctions(string functions)
	{
		// Same normalization, with a short default list of date and time functions.
		bool isEmpty = SecurityHelpers.IsNullOrEmpty(functions);
		string result;
		if (!isEmpty)
		{
			TextBuffer buffer = new TextBuffer();
			string[] items = SecurityHelpers.Split(functions, ',');
			foreach (string item in items)
			{
				string name = item.Trim();
				bool hasItems = buffer.Length() > 0;
				if (hasItems)
				{
					buffer.Append(",");
				}
				buffer.Append(name.ToUpper());
			}
			result = buffer.ToString();
		}
		else
		{
			result = "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
		}
		return result;
	}

	// Formats given feature.
	private static MetadataRow CreateSqlInfoRow(string name, string value)
	{
		// Writes the two cells of a sys_sqlinfo row under the upper-case names NAME and VALUE, the
		// column names of that definition.
		MetadataRow row = RowFactory.Create();
		row.SetValue("NAME", name);
		row.SetValue("VALUE", value);
		MetadataRow result = row;
		return result;
	}

	// Formats given option.
	private static MetadataRow CreateOptionRow(string name, string value)
	{
		// Writes the two cells of a sys_options row under Name and Value.
		MetadataRow row = RowFactory.Create();
		row.SetValue("Name", name);
		row.SetValue("Value", value);
		MetadataRow result = row;
		return result;
	}

	// Whether the capabilities string contains a capability.
	private bool HasCapability(string capability)
	{
		// A thin wrapper over the connection's keyword check, used for every capability word in
		// BuildSqlInfo.
		bool result = connection.HasKeyword(capability);
		return result;
	}

	// Returns the SQL capabilities value.
	private static string GetSqlCapabilities()
	{
		// SQL_CAP reports the provider's whole keyword string unchanged.
		string result = ProviderConfig.GetKeywords();
		return result;
	}

	// Returns a string indicating whether the specified table or view is updatable.
	private static string GetIsUpdateable(TableInfo info, string tableType)
	{
		// The default comes from the type: VIEW gives false and anything else true. A null or
		// empty tableType uses the table's own type. Extra info IsUpdateable overrides the default
		// when it parses, so a table with IsUpdateable=false yields false, as does a view without
		// extra info.
		bool defaultValue;
		bool check = SecurityHelpers.IsNullOrEmpty(tableType);
		if (check)
		{
			tableType = info.GetTableType();
		}
		check = SecurityHelpers.MatchesWildcard("VIEW", tableType);
		if (check)
		{
			defaultValue = false;
		}
		else
		{
			defaultValue = true;
		}
		
		string result = SecurityHelpers.ParseBool(info.GetExtraInfo("IsUpdateable"), defaultValue) ? "true" : "false";
		return result;
	}

	// Returns the supported comparison operators.
	private static string[] GetSupportedOperators()
	{
		// Returns the provider's comparison operator list. BuildSqlInfo handles a null result by
		// leaving the value empty.
		string[] result = ProviderConfig.GetComparisonOperators();
		return result;
	}

	// Returns the customized columns of sys_tables followed by those of sys_views.
	private static ParameterCollection<ColumnOverride> MergeCustomTablesViews()
	{
		// sys_tables
		EnsureCustomTables();

		// sys_views
		EnsureCustomViews();

		// Both lists are loaded first, so neither cursor starts from null. The merged list is a
		// new collection of the same ColumnOverride objects, with table entries first.
		ParameterCollection<ColumnOverride> merged = new ParameterCollection<ColumnOverride>();
		RowCursor<ColumnOverride> cursor = customTables.GetCursor();
		try
		{
			while (cursor.MoveNext())
			{
				ColumnOverride custom = cursor.get_Current();
				merged.Add(custom);
			}
		}
		finally
		{
			bool isNull = cursor == null;
			if (!isNull)
			{
				((IDisposable)cursor).Dispose();
			}
		}

		cursor = customViews.GetCursor();
		try
		{
			while (cursor.MoveNext())
			{
				ColumnOverride custom = cursor.get_Current();
				merged.Add(custom);
			}
		}
		finally
		{
			bool isNull = cursor == null;
			if (!isNull)
			{
				((IDisposable)cursor).Dispose();
			}
		}

		ParameterCollection<ColumnOverride> result = merged;
		return result;
	}

	// Call this before accessing customCatalogs
	private static void EnsureCustomCatalogs()
	{
		// Loads the list only once. Any non-null list, even an empty one, counts as loaded. No
		// lock is taken here; every call shown happens inside the syncRoot lock.
		bool isLoaded = customCatalogs != null;
		if (!isLoaded)
		{
			customCatalogs = ParseColumnOverrides(DbOptions.CustomizedSysCatalogs);
		}
	}

	// Call this before accessing customTables
	private static void EnsureCustomTables()
	{
		// Loads the sys_tables overrides once, the same way as for catalogs.
		bool isLoaded = customTables != null;
		if (!isLoaded)
		{
			customTables = ParseColumnOverrides(DbOptions.CustomizedSysTables);
		}
	}

	// Call this before accessing customViews
	private static void EnsureCustomViews()
	{
		// Loads the sys_views overrides once, the same way as for catalogs.
		bool isLoaded = customViews != null;
		if (!isLoaded)
		{
			customViews = ParseColumnOverrides(DbOptions.CustomizedSysViews);
		}
	}

	// Call this before accessing customTableColumns
	private static void EnsureCustomTableColumns()
	{
		// Loads the sys_tablecolumns overrides once, the same way as for catalogs.
		bool isLoaded = customTableColumns != null;
		if (!isLoaded)
		{
			customTableColumns = ParseColumnOverrides(DbOptions.CustomizedSysTableColumns);
		}
	}

	// Call this before accessing customViewColumns
	private static void EnsureCustomViewColumns()
	{
		// Loads the sys_viewcolumns overrides once, the same way as for catalogs.
		bool isLoaded = customViewColumns != null;
		if (!isLoaded)
		{
			customViewColumns = ParseColumnOverrides(DbOptions.CustomizedSysViewColumns);
		}
	}

	// Returns the values given for a column in the criteria.
	private string[] GetCriteriaValues(SqlQueryStatement statement, string columnName, QueryParameterCollection parameters)
	{
		// Collects every expression the criteria gives for columnName, and returns null when there
		// is none. Parameter references are resolved from parameters and must exist there;
		// otherwise an error built by ErrorFactory.c with 400 names the parameter. Other
		// expressions are evaluated to their string value.
		SqlExpression[] expressions = ParameterResolver.P(statement.GetCriteria(), columnName);
		bool check = expressions == null || expressions.Length == 0;
		string[] result;
		if (check)
		{
			result = null;
		}
		else
		{
			string[] values = new string[expressions.Length];
			for (int index = 0; index < expressions.Length; index++)
			{
				check = SqlTableParser.E(expressions[index]);
				if (check)
				{
					QueryParameter parameter = ParameterResolver.j(parameters, ((SqlValueExpression)expressions[index]).GetParameterName());
					check = parameter == null;
					if (check)
					{
						throw ErrorFactory.c(400, MessageFormatter.y("Parameter {0} was not found in the parameter collection.", new object[] {
						((SqlValueExpression)expressions[index]).GetParameterName()}));
					}
					values[index] = parameter.GetValueAsString();
				}
				else
				{
					SqlValue value = expressions[index].Evaluate();
					values[index] = value.GetValueAsString((string)null);
				}
			}
			result = values;
		}
		return result;
	}

	// Returns the specific column value from the query.
	private string GetCriteriaValue(SqlQueryStatement statement, string columnName, QueryParameterCollection parameters)
	{
		// Plain lookup: the same alias resolution with pattern acceptance turned off.
		string result = this.GetCriteriaValue(statement, columnName, parameters, false);
		return result;
	}
    
	// Returns the specific column value from the query, resolving the column's alias.
	private string GetCriteriaValue(SqlQueryStatement statement, string columnName, QueryParameterCollection parameters, bool acceptPattern)
	{
		// Resolves the column against the query's select list. When columnName matches a selected
		// column's alias or name, that column's name and alias are both used. For SELECT TableName
		// AS T, TableName is tried first, and T is tried only when no value is found and the alias
		// differs from the name.
		string name = columnName;
		string alias = columnName;
		SqlCollectionEnum<SqlColumn> enumerator = statement.GetColumns().GetEnumerator();
		try
		{
			while (enumerator.MoveNext())
			{
				SqlColumn column = enumerator.Current;
				bool isMatch = PathHelpers.EqualsIgnoreCase(columnName, column.GetAlias()) || PathHelpers.EqualsIgnoreCase(columnName, column.GetColumnName());
				if (isMatch)
				{
					name = column.GetColumnName();
					alias = column.GetAlias();
					break;
				}
			}
		}
		finally
		{
			bool isNull = enumerator == null;
			if (!isNull)
			{
				((IDisposable)enumerator).Dispose();
			}
		}
		string value = this.FindCriteriaValue(statement, name, parameters, acceptPattern);
		bool found = value != null || PathHelpers.EqualsIgnoreCase(name, alias);
		string result;
		if (!found)
		{
			result = this.FindCriteriaValue(statement, alias, parameters, acceptPattern);
		}
		else
		{
			result = value;
		}
		return result;
	}
	
	// Returns the column value from the criteria.
	private string FindCriteriaValue(SqlQueryStatement statement, string columnName, QueryParameterCollection parameters, bool acceptPattern)
	{
		// ParameterResolver.O finds the criteria expression for the column, with acceptPattern
		// passed through. A parameter reference resolves to the parameter's string value and must
		// exist in parameters. A literal SQL NULL gives null, and any other value gives its string
		// form.
		SqlExpression expression = ParameterResolver.O(statement.GetCriteria(), columnName, acceptPattern);
		bool check = expression == null;
		string value;
		if (check)
		{
			value = null;
		}
		else
		{
			check = SqlTableParser.E(expression);
			if (check)
			{
				QueryParameter parameter = ParameterResolver.j(parameters, ((SqlValueExpression)expression).GetParameterName());
				check = parameter == null;
				if (check)
				{
					throw ErrorFactory.c(400, MessageFormatter.y("Parameter {0} was not found in the parameter collection.", new object[] {
					((SqlValueExpression)expression).GetParameterName()}));
				}
				value = parameter.GetValueAsString();
			}
			else
			{
				SqlValue sqlValue = expression.Evaluate();
				check = sqlValue.GetValueType() == SqlValueType.NULL;
				if (check)
				{
					value = null;
				}
				else
				{
					value = sqlValue.GetValueAsString((string)null);
				}
			}
		}
		string result = value;
		return result;
	}
    
	/// <summary>
	/// Pairs the output name of a customized system table column, Name, with the extra-info key
	/// whose value fills it, Value, as parsed from a Name=Value option entry.
	/// </summary>
	private sealed class ColumnOverride
	{
		// <summary>
		// The name of a customized system table or view column.
		// </summary>
		public string Name;

		// <summary>
		// The extra information key read for the column value.
		// </summary>
		public string Value;

		// <summary>
		// Constructs a new column override.
		// </summary>
		// <param name="name">The name of the column.</param>
		// <param name="value">The value of the column.</param>
		public ColumnOverride(string name, string value)
		{
			Name = name;
			Value = value;
		}

		/// <summary>
		/// True when the other override's name matches this one's Name through MatchesWildcard,
		/// with this Name as the pattern.
		/// </summary>
		public bool MatchesName(ColumnOverride other)
		{
			bool result;
			bool check = SecurityHelpers.MatchesWildcard(Name, other.Name);
			if (check)
			{
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}
	}
}

}
