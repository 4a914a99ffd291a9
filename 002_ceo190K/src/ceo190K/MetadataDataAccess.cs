/*
 * Answers SELECT queries on a fixed set of system tables, such as sys_tables, sys_tablecolumns,
 * sys_keycolumns and sys_sqlinfo, by turning connection metadata into rows. GetColumns picks a
 * column layout by table name. ExecuteQuery calls it first to check the query's columns, then
 * reads catalog, schema, table and column criteria from the WHERE clause and dispatches on the
 * same name to a row builder. Layouts and configured extra columns live in static fields, built
 * once under syncRoot and shared by every instance. The pattern fields are per-instance state set
 * in ExecuteQuery and read by the row builders, so each builder relies on values set earlier in
 * the same call.
 */
namespace ceo190K {
	using System;
	using System.Data;
	using System.Data.Common;
	using System.Linq;
	using EvdeFen.Sql;

	/// <summary>
	/// Each ExecuteQuery call rewrites the pattern fields and reads them again later in that call,
	/// so calls on one instance must not overlap. GetColumns and ExecuteQuery each hold their own
	/// chain of table names, and the two chains have to list the same system tables.
	/// </summary>
	internal class MetadataDataAccess : EvdeFen.Sql.ProxyIDataAccess, EvdeFen.Sql.IQueryEvaluation
	{
		/// <summary>
		/// Each static layout starts null and is filled once by its Get...Metadata method while
		/// syncRoot is held. After that it is shared by all instances and no code here rebuilds it,
		/// so later changes to the configured extra columns are not picked up by a layout that
		/// already exists.
		/// </summary>
		private static SimpleList<EvdeFen.Sql.ColumnInfo> catalogsColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> schemasColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> tablesViewsColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> tablesColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> viewsColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> tableColumnsColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> viewColumnsColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> proceduresColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> procedureParametersColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> keyColumnsColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> foreignKeysColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> connectionPropsColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> sqlInfoColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> queryStatsColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> syncStatusColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> identityColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> indexesColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> optionsColumns;

		private static SimpleList<EvdeFen.Sql.ColumnInfo> informationColumns;

		/// <summary>
		/// Maps each lower-cased sys_tablesviews column name to its position. It is set only
		/// together with tablesViewsColumns, and GetTablesViewsRows uses it to build positional
		/// rows whose values are matched by index.
		/// </summary>
		private static OrderedNameMap tablesViewsColumnIndex;

		/// <summary>
		/// The custom lists hold name and info-key pairs parsed from provider config by the Ensure
		/// helpers. Once parsed they are not null, because ParseExtraColumns returns an empty list
		/// when the config is absent. They stay null only until their Ensure helper first runs.
		/// </summary>
		private static SimpleList<ExtraColumn> customTableColumns;

		private static SimpleList<ExtraColumn> customViewColumns;

		private static SimpleList<ExtraColumn> customTables;

		private static SimpleList<ExtraColumn> customViews;

		/// <summary>
		/// This holds customTables followed by customViews and is set in GetTablesViewsMetadata to
		/// build the extra layout columns. GetTablesViewsRows reads the two source lists directly,
		/// in that same order, to fill the matching cells.
		/// </summary>
		private static SimpleList<ExtraColumn> customTablesViews;

		/// <summary>
		/// ExecuteQuery passes this to GetCatalogRows. It is filled only by GetCatalogsMetadata,
		/// which runs when GetColumns is called for sys_catalogs. If it is still null,
		/// GetCatalogRows adds no extra cells.
		/// </summary>
		private static SimpleList<ExtraColumn> customCatalogs;

		/// <summary>
		/// One lock guards the lazy build of every static layout and every custom list. Builders
		/// for different layouts therefore also wait on each other.
		/// </summary>
		private static object syncRoot = new object();

		/// <summary>
		/// The pattern fields hold the raw criterion text read with pattern matching on, and null
		/// means there was no such criterion. ExecuteQuery sets them before the dispatch, and the
		/// row builders filter their fetched listings with them.
		/// </summary>
		private string schemaPattern;

		private string tablePattern;

		private string columnPattern;

		/// <summary>
		/// This is set only in the sys_procedures and sys_procedureparameters branches. It is not
		/// cleared between queries, but both branches assign it before they call their row builder,
		/// so a builder never sees a value left from an earlier query.
		/// </summary>
		private string procedurePattern;

		/// <summary>
		/// This stays null when the constructor receives a connection of another type.
		/// GetConnection then returns null.
		/// </summary>
		private ExchangeDataConnection dataConnection;

		/// <summary>
		/// Fetched once in the constructor. GetColumnRows falls back to DataTypeNames.TypeName when
		/// it is null or when it returns an empty name.
		/// </summary>
		private EvdeFen.Sql.IDataTypeExtension dataTypeExtension;

		private static string foreignKeyNameFormat = "FK_{0}_{1}_REF_{2}_{3}";

		/// <summary>
		/// One configured extra column. Name becomes the column name in the layout and the cell
		/// name in each row, and InfoKey is the key passed to GetExtraInfo on the catalog, table or
		/// column info to fill that cell.
		/// </summary>
		private sealed class ExtraColumn
		{
			public string Name;
			public string InfoKey;
			public ExtraColumn(string name, string infoKey)
			{
				Name = name;
				InfoKey = infoKey;
			}
			/// <summary>
			/// Compares names only, and the info key is not part of the match.
			/// </summary>
			public bool NameEquals(ExtraColumn other)
			{
				bool equal = AL.EqualsIgnoreCase(Name, other.Name);
				if (equal)
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Only an ExchangeDataConnection connection is kept. Most members below use it without a null check, so any
		/// other connection type leaves them unusable.
		/// </summary>
		public MetadataDataAccess(EvdeFen.Sql.IDataConnection connection) : base(connection, null)
		{
			bool isNb = connection is ExchangeDataConnection;
			if (isNb)
			{
				this.dataConnection = (ExchangeDataConnection)connection;
				// The data type extension is taken only here, at construction, from the connection
				// passed in.
				this.dataTypeExtension = this.dataConnection.DataTypeExtension();
			}
		}
		
		/// <summary>
		/// Only the connection is replaced. dataTypeExtension keeps whatever the constructor set. A
		/// connection of another type is ignored, so the previous connection stays in place.
		/// </summary>
		public void SetConnection(EvdeFen.Sql.IDataConnection connection)
		{
			bool isNb = connection is ExchangeDataConnection;
			if (isNb)
			{
				this.dataConnection = (ExchangeDataConnection)connection;
			}
		}

		/// <summary>
		/// Every query is reported as executable here. Non-SELECT statements and unknown system
		/// tables are rejected later, by ExecuteQuery and GetColumns.
		/// </summary>
		public EvdeFen.Sql.IQueryEvaluationResult CanExecute(EvdeFen.Sql.SQLQuery query)
		{
			return new CompleteEvaluationResult(query);
		}

		/// <summary>
		/// Returns the typed connection. It is null if neither the constructor nor SetConnection
		/// received an ExchangeDataConnection.
		/// </summary>
		public EvdeFen.Sql.IDataConnection GetConnection()
		{
			return this.dataConnection;
		}

		public override EvdeFen.Sql.DbOption GetDbOption()
		{
			return this.dataConnection.BuildDbOption();
		}

		/// <summary>
		/// Catalog and schema are not used, and the table name alone picks a layout. Each
		/// Get...Metadata call wraps the cached static list in a new TableColumns, so callers do
		/// not share one wrapper object.
		/// </summary>
		public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table)
		{
			TableColumns metadata;

			// The names are all distinct, so the order of the tests does not change the outcome.
			// sys_tablesviews has its own layout, separate from sys_tables and sys_views.
			bool condition = AL.EqualsIgnoreCase("sys_catalogs", table);
			if (condition)
			{
				metadata = this.GetCatalogsMetadata();
			}
			else
			{
				condition = AL.EqualsIgnoreCase("sys_schemas", table);
				if (condition)
				{
					metadata = this.GetSchemasMetadata();
				}
				else
				{
					condition = AL.EqualsIgnoreCase("sys_tables", table);
					if (condition)
					{
						metadata = this.GetTablesMetadata();
					}
					else
					{
						condition = AL.EqualsIgnoreCase("sys_views", table);
						if (condition)
						{
							metadata = this.GetViewsMetadata();
						}
						else
						{
							condition = AL.EqualsIgnoreCase("sys_tablesviews", table);
							if (condition)
							{
								metadata = this.GetTablesViewsMetadata();
							}
							else
							{
								condition = AL.EqualsIgnoreCase("sys_tablecolumns", table);
								if (condition)
								{
									metadata = this.GetTableColumnsMetadata();
								}
								else
								{
									condition = AL.EqualsIgnoreCase("sys_viewcolumns", table);
									if (condition)
									{
										metadata = this.GetViewColumnsMetadata();
									}
									else
									{
										condition = AL.EqualsIgnoreCase("sys_procedures", table);
										if (condition)
										{
											metadata = this.GetProceduresMetadata();
										}
										else
										{
											condition = AL.EqualsIgnoreCase("sys_procedureparameters", table);
											if (condition)
											{
												metadata = this.GetProcedureParametersMetadata();
											}
											else
											{
												condition = AL.EqualsIgnoreCase("sys_keycolumns", table);
												if (condition)
												{
													metadata = this.GetKeyColumnsMetadata();
												}
												else
												{
													condition = AL.EqualsIgnoreCase("sys_foreignkeys", table);
													if (condition)
													{
														metadata = this.GetForeignKeysMetadata();
													}
													else
													{
														// Both table names are accepted and share the same
														// column layout.
														condition = AL.EqualsIgnoreCase("sys_connection_props", table) || AL.EqualsIgnoreCase("sys_connection_properties", table);
														if (condition)
														{
															metadata = this.GetConnectionPropsMetadata();
														}
														else
														{
															condition = AL.EqualsIgnoreCase("sys_sqlinfo", table);
															if (condition)
															{
																metadata = this.GetSqlInfoMetadata();
															}
															else
															{
																condition = AL.EqualsIgnoreCase("sys_querystats", table);
																if (condition)
																{
																	metadata = this.GetQueryStatsMetadata();
																}
																else
																{
																	condition = AL.EqualsIgnoreCase("sys_syncstatus", table);
																	if (condition)
																	{
																		metadata = this.GetSyncStatusMetadata();
																	}
																	else
																	{
																		condition = AL.EqualsIgnoreCase("sys_identity", table);
																		if (condition)
																		{
																			metadata = this.GetIdentityMetadata();
																		}
																		else
																		{
																			condition = AL.EqualsIgnoreCase("sys_indexes", table);
																			if (condition)
																			{
																				metadata = this.GetIndexesMetadata();
																			}
																			else
																			{
																				condition = AL.EqualsIgnoreCase("sys_options", table);
																				if (condition)
																				{
																					metadata = this.GetOptionsMetadata();
																				}
																				else
																				{
																					condition = AL.EqualsIgnoreCase("sys_information", table);
																					if (condition)
																					{
																						metadata = this.GetInformationMetadata();
																					}
																					else
																					{
																						// Any name not listed above is rejected, so a new
																						// system table needs a branch both here and in
																						// ExecuteQuery.
																						throw new OperationException("", XI.u("The table [{0}] does not exist.", table));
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

			// An unknown table has already thrown above, so metadata is always assigned when this
			// line is reached.
			return metadata.A();
		}

		/// <summary>
		/// The steps run in a fixed order. A non-SELECT statement is rejected, column references
		/// are checked against the layout, criteria are read, and then the rows for the named table
		/// are built and wrapped in a MetadataResultSet. Apart from the check below, maxRows does
		/// not limit how many rows this method builds.
		/// </summary>
		public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int maxRows)
		{
			EvdeFen.Sql.SqlParser parser = query.GetQuery();
			bool condition = parser.GetSelect() == null;
			if (condition)
			{
				throw RequestErrors.p(400, XI.u("Only SELECT queries can be executed on metadata tables."));
			}
			EvdeFen.Sql.SqlQueryStatement select = parser.GetSelect();
			EvdeFen.Sql.SqlTable table = select.GetTable();
			// Maps the lower-cased table name from the query to its layout. The resolver and the
			// column visitor below both use this map to check the column references in the query.
			TypedHashtable<string, TableColumns> tableMetadata = new TypedHashtable<string, TableColumns>();
			// With no named FROM table, no layout is loaded and no column check runs. Static state
			// such as tablesViewsColumnIndex then stays as earlier calls left it.
			condition = table != null && !AL.IsNullOrEmpty(table.GetName());
			if (condition)
			{
				// GetColumns throws for an unknown system table, so an unsupported name fails
				// here, before any criteria are read.
				EvdeFen.Sql.ColumnInfo[] columns = this.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
				condition = !AL.IsNullOrEmpty(select.GetTableName());
				if (condition)
				{
					// The metadata is keyed by the lower-cased table name as written in the query.
					tableMetadata.Put(select.GetTableName().ToLower(), new TableColumns(columns));
				}
				// The resolver is first given the parsed query and the layout map. Only then is it
				// handed to the visitor, which walks the SELECT statement.
				ColumnResolver resolver = new ColumnResolver(this.dataConnection);
				resolver.m(parser, tableMetadata);
				ColumnCheckVisitor visitor = new ColumnCheckVisitor(this.dataConnection, resolver, table.GetCatalog(), table.GetSchema(), table.GetName(), tableMetadata);
				select.Accept(visitor);
			}
			// When this check on maxRows holds, no rows are fetched at all. The resolver and
			// visitor above have still run over the statement.
			condition = FetchModes.T(maxRows);
			if (condition)
			{
				return new MetadataResultSet(new SimpleList<OperationItem>(), select, this.dataConnection, null);
			}
			// These start null, which means no restriction. They stay null unless a plain
			// criterion or a pattern without a wildcard supplies a name.
			string columnName = null;
			string tableName = null;
			string schemaName = null;
			bool includePseudoColumns = false;
			// A missing IsPseudoColumn criterion gives null here, and false is the fallback handed
			// to ParseBool. This flag switches GetColumnRows between listing only pseudo columns
			// and listing the others.
			includePseudoColumns = AL.ParseBool(this.GetCriteriaValue(select, "IsPseudoColumn", parameters), false);
			// CatalogName is always read as a plain value. Only the schema, table and column names
			// take part in pattern handling.
			string catalogName = this.GetCriteriaValue(select, "CatalogName", parameters);
			// Patterns are read with pattern matching on. When no pattern is found, the plain
			// criteria value for the same column is used below instead.
			this.schemaPattern = this.GetCriteriaValue(select, "SchemaName", parameters, true);
			this.tablePattern = this.GetCriteriaValue(select, "TableName", parameters, true);
			this.columnPattern = this.GetCriteriaValue(select, "ColumnName", parameters, true);
			// One TextBuilder is shared by every HasWildcard call in this method, and its text is
			// read right after each call.
			TextBuilder buffer = new TextBuilder();
			condition = this.schemaPattern == null;
			if (condition)
			{
				schemaName = this.GetCriteriaValue(select, "SchemaName", parameters);
			}
			else
			{
				// When the check on the pattern holds, null is passed down so the connection
				// returns everything. The row methods then narrow the result by the pattern
				// themselves. Otherwise the text gathered in buffer is used as an exact name.
				schemaName = AL.HasWildcard(this.schemaPattern, buffer) ? null : buffer.ToString();
			}

			// The table name follows the same rule as the schema. For example, with TableName LIKE
			// 'Acc%', tablePattern holds Acc%. If the HasWildcard check holds, tableName stays
			// null and GetTableRows narrows the listing by the pattern later.
			condition = this.tablePattern == null;
			if (condition)
			{
				tableName = this.GetCriteriaValue(select, "TableName", parameters);
			}
			else
			{
				tableName = AL.HasWildcard(this.tablePattern, buffer) ? null : buffer.ToString();
			}

			condition = this.columnPattern == null;
			if (condition)
			{
				columnName = this.GetCriteriaValue(select, "ColumnName", parameters);
			}
			else
			{
				columnName = AL.HasWildcard(this.columnPattern, buffer) ? null : buffer.ToString();
			}

			// The whole WHERE clause is evaluated here only to spot a clause that evaluates to
			// null or false. The real filtering is done by the criteria values read above and by
			// the row builders.
			object criteriaValue = select.GetCriteria() == null ? null : select.GetCriteria().Evaluate();
			SimpleList<OperationItem> rows = null;
			// A WHERE clause that evaluates to null or false skips every branch, so rows stays
			// null and an empty result is returned below. A query with no WHERE clause always
			// fetches.
			condition = select.GetCriteria() != null && (criteriaValue == null || criteriaValue.Equals(false));
			if (!condition)
			{
				condition = AL.EqualsIgnoreCase("sys_catalogs", select.GetTableName());
				if (condition)
				{
					rows = this.GetCatalogRows(customCatalogs);
				}
				else
				{
					condition = AL.EqualsIgnoreCase("sys_schemas", select.GetTableName());
					if (condition)
					{
						rows = this.GetSchemaRows(catalogName);
					}
					else
					{
						condition = AL.EqualsIgnoreCase("sys_tables", select.GetTableName());
						if (condition)
						{
							// TableType can match several values, for example the items of an IN
							// list, so all of them are collected. The array is null when the query
							// has no TableType criterion.
							string[] tableTypes = this.GetCriteriaValues(select, "TableType", parameters);
							rows = this.GetTableRows(catalogName, schemaName, tableName, tableTypes, customTables);
						}
						else
						{
							condition = AL.EqualsIgnoreCase("sys_views", select.GetTableName());
							if (condition)
							{
								// Views get no TableType filter. Only the catalog, schema and
								// table values, plus the patterns, narrow the listing.
								rows = this.GetViewRows(catalogName, schemaName, tableName, customViews);
							}
							else
							{
								condition = AL.EqualsIgnoreCase("sys_tablesviews", select.GetTableName());
								if (condition)
								{
									// No extra-column list is passed for sys_tablesviews, because
									// GetTablesViewsRows reads customTables and customViews
									// itself.
									rows = this.GetTablesViewsRows(catalogName, schemaName, tableName);
								}
								else
								{
									condition = AL.EqualsIgnoreCase("sys_tablecolumns", select.GetTableName());
									if (condition)
									{
										string isKeyValue = this.GetCriteriaValue(select, "IsKey", parameters);
										bool isKey = AL.ParseBool(isKeyValue, false);
										// Mode 3 keeps only key columns and loads them through the
										// key path. Mode 1 loads through the general path with the
										// options set in GetColumnRows.
										rows = this.GetColumnRows(catalogName, schemaName, tableName, columnName, isKey ? 3 : 1, includePseudoColumns, customTableColumns);
									}
									else
									{
										condition = AL.EqualsIgnoreCase("sys_viewcolumns", select.GetTableName());
										if (condition)
										{
											string isKeyValue = this.GetCriteriaValue(select, "IsKey", parameters);
											bool isKey = AL.ParseBool(isKeyValue, false);
											rows = this.GetColumnRows(catalogName, schemaName, tableName, columnName, isKey ? 3 : 1, includePseudoColumns, customViewColumns);
										}
										else
										{
											condition = AL.EqualsIgnoreCase("sys_indexes", select.GetTableName());
											if (condition)
											{
												rows = this.GetIndexRows(catalogName, schemaName, tableName);
											}
											else
											{
												condition = AL.EqualsIgnoreCase("sys_procedures", select.GetTableName());
												if (condition)
												{
													// Catalog and schema are read again as plain values,
													// so the schema name passed to the connection is
													// exact. schemaPattern, set earlier, still filters
													// the listing inside GetProcedureRows.
													catalogName = this.GetCriteriaValue(select, "CatalogName", parameters);
													schemaName = this.GetCriteriaValue(select, "SchemaName", parameters);
													string procedureName = this.GetCriteriaValue(select, "ProcedureName", parameters);
													string procedureType = this.GetCriteriaValue(select, "ProcedureType", parameters);
													// ProcedureName is read without pattern matching,
													// yet its raw value becomes procedurePattern. For
													// example, with ProcedureName = 'Get%', if the
													// HasWildcard check holds, procedureName becomes
													// null and GetProcedureRows filters by Get% instead.
													this.procedurePattern = procedureName;
													procedureName = AL.HasWildcard(this.procedurePattern, buffer) ? null : buffer.ToString();
													rows = this.GetProcedureRows(catalogName, schemaName, procedureName, procedureType);
												}
												else
												{
													condition = AL.EqualsIgnoreCase("sys_procedureparameters", select.GetTableName());
													if (condition)
													{
														catalogName = this.GetCriteriaValue(select, "CatalogName", parameters);
														schemaName = this.GetCriteriaValue(select, "SchemaName", parameters);
														string procedureName = this.GetCriteriaValue(select, "ProcedureName", parameters);
														// The parameter name comes from the ColumnName
														// criterion, matching the ColumnName cell of
														// sys_procedureparameters rows.
														string parameterName = this.GetCriteriaValue(select, "ColumnName", parameters);
														this.procedurePattern = procedureName;
														procedureName = AL.HasWildcard(this.procedurePattern, buffer) ? null : buffer.ToString();
														rows = this.GetProcedureParameterRows(catalogName, schemaName, procedureName, parameterName);
													}
													else
													{
														condition = AL.EqualsIgnoreCase("sys_keycolumns", select.GetTableName());
														if (condition)
														{
															string isForeignKeyValue = this.GetCriteriaValue(select, "IsForeignKey", parameters);
															bool isForeignKey = AL.ParseBool(isForeignKeyValue, false);
															// 2 returns primary-key rows followed by imported
															// foreign keys, 3 returns primary keys only and 4
															// returns foreign keys only. IsForeignKey is checked
															// first, so it wins when both flags are true.
															int keyType = 2;
															condition = !isForeignKey;
															if (condition)
															{
																string isKeyValue = this.GetCriteriaValue(select, "IsKey", parameters);
																bool isKey = AL.ParseBool(isKeyValue, false);
																condition = isKey;
																if (condition)
																{
																	keyType = 3;
																}
															}
															else
															{
																keyType = 4;
															}
															// The extra-column list passed here is null, so key
															// rows never carry configured extra cells.
															rows = this.GetKeyColumnRows(catalogName, schemaName, tableName, columnName, keyType, includePseudoColumns, null);
														}
														else
														{
															condition = AL.EqualsIgnoreCase("sys_foreignkeys", select.GetTableName());
															if (condition)
															{
																// 5 lists imported foreign keys. Only the exact
																// ForeignKeyType value FOREIGNKEY_TYPE_EXPORT
																// switches to 6, which lists exported ones.
																int keyType = 5;
																string foreignKeyType = this.GetCriteriaValue(select, "ForeignKeyType", parameters);
																condition = AL.EqualsIgnoreCase("FOREIGNKEY_TYPE_EXPORT", foreignKeyType);
																if (condition)
																{
																	keyType = 6;
																}
																// The extra-column list is null here as well, so
																// sys_foreignkeys rows carry no configured extra
																// cells.
																rows = this.GetForeignKeyRows(catalogName, schemaName, tableName, columnName, keyType, includePseudoColumns, null);
															}
															else
															{
																condition = AL.EqualsIgnoreCase("sys_connection_props", select.GetTableName()) || AL.EqualsIgnoreCase("sys_connection_properties", select.GetTableName());
																if (condition)
																{
																	// properties holds the rows returned by
																	// ProviderInfo.f(). The first loop fills their Value
																	// cells by index, and the second loop appends
																	// session rows afterwards, so the appended rows are
																	// not touched by the first loop.
																	ConnectionPropertyRows properties = ProviderInfo.f();
																	SimpleList<string> propertyNames = this.dataConnection.ListConnectionPropertyNames();
																	for (int index = 0; index < properties.B(); index++)
																	{
																		OperationItem property = properties.Y(index);
																		// The name passes through AL.PropertyKey before the
																		// skip test, and the same form is then used for the
																		// Contains lookup and for GetConnectionProperty.
																		string name = AL.PropertyKey(property.GetAttribute("PropertyName"));
																		// These three properties are skipped, so their Value
																		// column is never filled from the live connection.
																		condition = StringHelpers.EqualsIgnoreCase(name, "RTK") || StringHelpers.EqualsIgnoreCase(name, "OAuthClientId") || StringHelpers.EqualsIgnoreCase(name, "OAuthClientSecret");
																		if (condition)
																		{
																			continue;
																		}
																		condition = propertyNames.Contains(name);
																		if (condition)
																		{
																			// Only properties the connection lists get a Value
																			// here. The other rows keep whatever the rows from
																			// ProviderInfo.f() already held.
																			properties.Y(index).SetAttribute("Value", this.dataConnection.GetConnectionProperty(name));
																		}
																	}
																	// Session properties are not in the provider list,
																	// so this loop appends a new row for each qualifying
																	// name the connection reports.
																	for (int index = 0; index < propertyNames.Size(); index++)
																	{
																		// Names are lower-cased before the prefix test. A
																		// property named _PERSIST_Token therefore matches
																		// and is listed as _persist_token.
																		string name = propertyNames.Get(index).ToLower();
																		condition = name.StartsWith("_persist_");
																		if (condition)
																		{
																			// Matching here is by substring on the lower-cased
																			// name, so any session property containing one of
																			// these words is left out entirely.
																			condition = name.Contains("rtk") || name.Contains("oauthclientid") || name.Contains("oauthclientsecret");
																			if (condition)
																			{
																				continue;
																			}
																			// The first ten values follow the column order of
																			// GetConnectionPropsMetadata. Those columns are
																			// Name, ShortDescription, Type, Values, Default,
																			// Category, Required, Value, IsSessionProperty and
																			// IsSensitive.
																			SimpleList<string> sessionProperty = new SimpleList<string>();
																			sessionProperty.Add(name);
																			sessionProperty.Add("This is a session property, used to save information about this connection.");
																			sessionProperty.Add("String");
																			sessionProperty.Add("");
																			sessionProperty.Add("");
																			sessionProperty.Add("Session");
																			sessionProperty.Add("false");
																			sessionProperty.Add(this.dataConnection.GetConnectionProperty(name));
																			sessionProperty.Add("True");
																			sessionProperty.Add("True");
																			// The name is added a second time as an eleventh
																			// value, after the ten layout columns, and is passed
																			// to B together with ConnectionPropertyRows.U.
																			sessionProperty.Add(name);
																			properties.B(sessionProperty.ToArray(), ConnectionPropertyRows.U);
																		}
																	}
																	// The rows returned come from properties.L(), which
																	// is called only after both loops have changed
																	// properties.
																	properties.G();
																	rows = properties.L();
																}
																else
																{
																	condition = AL.EqualsIgnoreCase("sys_sqlinfo", select.GetTableName());
																	if (condition)
																	{
																		// The raw WHERE node is passed instead of values
																		// read from it, because GetSqlInfoRows applies its
																		// own filter for a single comparison.
																		rows = this.GetSqlInfoRows(select.GetCriteria(), this.dataConnection);
																	}
																	else
																	{
																		condition = AL.EqualsIgnoreCase("sys_querystats", select.GetTableName());
																		if (condition)
																		{
																			// Either criterion may be null. Both are passed
																			// unchanged to QueryStatLog.r, which picks the
																			// entries.
																			string id = this.GetCriteriaValue(select, "Id", parameters);
																			string connectionId = this.GetCriteriaValue(select, "ConnectionId", parameters);
																			rows = this.GetQueryStatsRows(connectionId, id);
																		}
																		else
																		{
																			condition = AL.EqualsIgnoreCase("sys_syncstatus", select.GetTableName());
																			if (condition)
																			{
																				// The Query criterion holds SQL text, which
																				// GetSyncStatusRows parses to get a REPLICATE
																				// statement. With no criterion, every replication is
																				// listed.
																				string syncQuery = this.GetCriteriaValue(select, "Query", parameters);
																				rows = this.GetSyncStatusRows(syncQuery);
																			}
																			else
																			{
																				condition = AL.EqualsIgnoreCase("sys_identity", select.GetTableName());
																				if (condition)
																				{
																					rows = this.GetIdentityRows();
																				}
																				else
																				{
																					condition = AL.EqualsIgnoreCase("sys_options", select.GetTableName());
																					if (condition)
																					{
																						// Option rows depend only on provider config and not
																						// on the connection, which is why GetOptionRows is
																						// static.
																						rows = GetOptionRows(select.GetCriteria());
																					}
																					else
																					{
																						condition = AL.EqualsIgnoreCase("sys_information", select.GetTableName());
																						if (condition)
																						{
																							rows = this.GetInformationRows();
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

			// Rows is null when the criteria ruled everything out or the table name matched no
			// branch; either way the caller gets an empty result, not an error.
			return new MetadataResultSet(rows ?? new SimpleList<OperationItem>(), select, this.dataConnection, null);
		}

		/// <summary>
		/// Builds one row per catalog and adds one cell per configured extra column, read through
		/// GetExtraInfo with its InfoKey. A connection failure is rethrown as an OperationException
		/// that keeps the original as its inner exception. A null catalog array gives an empty
		/// list.
		/// </summary>
		private SimpleList<OperationItem> GetCatalogRows(SimpleList<ExtraColumn> extraColumns)
		{
			EvdeFen.Sql.CatalogInfo[] catalogs = null;
			try
			{
				catalogs = this.dataConnection.Catalogs();
			}
			catch (System.Exception ex)
			{
				throw new OperationException("GetSchemas", AL.ErrorMessage(ex), ex);
			}

			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			bool condition = catalogs != null;
			if (condition)
			{
				foreach (EvdeFen.Sql.CatalogInfo catalog in catalogs)
				{
					OperationItem row = MetadataRows.NewRow();
					row.SetAttribute("CatalogName", catalog.GetCatalogName());
					condition = extraColumns != null;
					if (condition)
					{
						foreach (ExtraColumn extraColumn in extraColumns)
						{
							row.SetAttribute(extraColumn.Name, catalog.GetExtraInfo(extraColumn.InfoKey));
						}
					}
					rows.Add(row);
				}
			}
			return rows;
		}

		/// <summary>
		/// The catalog name may be null when the query has no CatalogName criterion, and it is
		/// passed to the connection unchanged. A null schema array gives an empty list.
		/// </summary>
		private SimpleList<OperationItem> GetSchemaRows(string catalogName)
		{
			EvdeFen.Sql.SchemaInfo[] schemas = null;
			try
			{
				schemas = this.dataConnection.Schemas(catalogName);
			}
			catch (System.Exception ex)
			{
				throw new OperationException("GetCatalogs", AL.ErrorMessage(ex), ex);
			}

			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			bool condition = schemas != null;
			if (condition)
			{
				foreach (EvdeFen.Sql.SchemaInfo schema in schemas)
				{
					OperationItem row = MetadataRows.NewRow();
					row.SetAttribute("CatalogName", schema.GetCatalogName());
					row.SetAttribute("SchemaName", schema.GetSchemaName());
					rows.Add(row);
				}
			}
			return rows;
		}

		/// <summary>
		/// The listing options are set before the fetch. ExpandCatalogSchemas comes from the
		/// connection with true as its default, SortTables comes from provider config with true as
		/// its default, and o is set to false on every call.
		/// </summary>
		private SimpleList<OperationItem> GetTableRows(string catalog, string schema, string table, string[] tableTypes, SimpleList<ExtraColumn> extraColumns)
		{
			TableListingOptions options = new TableListingOptions();
			options.j = this.dataConnection.OptionAsBoolean(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
			options.o = false;
			options.k = ExchangeProviderConfig.G.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true);
			TableListing tables;
			bool condition;
			try
			{
				// When CustomizedTableTypes is configured with any value, the customized listing
				// is used instead of the plain one. The config value itself is not read here.
				condition = ExchangeProviderConfig.G.GetConfigAsObject(EvdeFen.Sql.DbOptions.CustomizedTableTypes, null) == null;
				if (condition)
				{
					tables = this.dataConnection.Tables(catalog, schema, table, tableTypes, options);
				}
				else
				{
					tables = this.dataConnection.CustomizedTables(catalog, schema, table, tableTypes, options);
				}
			}
			catch (System.Exception ex)
			{
				// Connection errors surface as an OperationException with an empty operation name,
				// and the original error is kept as the inner exception.
				throw new OperationException("", AL.ErrorMessage(ex), ex);
			}

			// The pattern filter runs only when a pattern was given and the same check holds that
			// made ExecuteQuery pass a null name. That way, an unfiltered fetch is always narrowed
			// here.
			condition = !AL.HasWildcard(this.schemaPattern, null) || this.schemaPattern == null;
			if (!condition)
			{
				tables.j(5, this.schemaPattern, "SchemaName");
			}
			condition = !AL.HasWildcard(this.tablePattern, null) || this.tablePattern == null;
			if (!condition)
			{
				tables.j(5, this.tablePattern, "TableName");
			}
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			// Rows keep the order of the listing after filtering. Each row carries the five fixed
			// cells plus one cell per extra column, matching the layout built in
			// GetTablesMetadata.
			for (int i = 0; i < tables.B(); i++)
			{
				OperationItem row = MetadataRows.NewRow();
				EvdeFen.Sql.TableInfo info = tables.j(i);
				row.SetAttribute("CatalogName", info.GetCatalogName());
				row.SetAttribute("SchemaName", info.GetSchemaName());
				row.SetAttribute("TableName", info.GetTableName());
				row.SetAttribute("TableType", info.GetTableType());
				row.SetAttribute("Description", info.GetRemark());
				condition = extraColumns != null;
				if (condition)
				{
					foreach (ExtraColumn extraColumn in extraColumns)
					{
						row.SetAttribute(extraColumn.Name, info.GetExtraInfo(extraColumn.InfoKey));
					}
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Produces one row per written entry of the last write. Entries are read from memory when
		/// LastWrite holds them, and otherwise from the cached LastResultInfo set. Both paths fill
		/// Id, Batch, Operation and Message by the same rules, and every row shares the same Batch
		/// and Operation values.
		/// </summary>
		private SimpleList<OperationItem> GetIdentityRows()
		{
			// Describes the outcome of the last write. With no stored result, the table is empty.
			LastModification lastResult = this.dataConnection.LastWrite();
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			bool condition = lastResult != null;
			if (condition)
			{
				// This holds the first key column of the written table, or an empty string when
				// there is none.
				string keyColumn = GetFirstKeyColumn(lastResult.N(), this.dataConnection);
				SimpleList<OperationItem> entries = lastResult.u();
				string batch = lastResult.Q();
				EvdeFen.Sql.SqlParser statement = lastResult.D();
				// Operation stays UNKNOWN when there is no stored statement or when its type is
				// not INSERT, UPDATE, DELETE or UPSERT. The same label goes on every row.
				string operation = "UNKNOWN";
				condition = statement != null;
				if (condition)
				{
					condition = statement.GetStatementType() == EvdeFen.Sql.StatementType.INSERT;
					if (condition)
					{
						operation = "INSERTED";
					}
					else
					{
						condition = statement.GetStatementType() == EvdeFen.Sql.StatementType.UPDATE;
						if (condition)
						{
							operation = "UPDATED";
						}
						else
						{
							condition = statement.GetStatementType() == EvdeFen.Sql.StatementType.DELETE;
							if (condition)
							{
								operation = "DELETED";
							}
							else
							{
								condition = statement.GetStatementType() == EvdeFen.Sql.StatementType.UPSERT;
								if (condition)
								{
									operation = "UPSERTED";
								}
							}
						}
					}
				}


				condition = entries != null;
				if (condition)
				{
					foreach (OperationItem entry in entries)
					{
						OperationItem row = MetadataRows.NewRow();
						// Without a key column, the entry's own Id field is read.
						row.SetAttribute("Id", entry.GetAttribute(AL.IsNullOrEmpty(keyColumn) ? "Id" : keyColumn));
						row.SetAttribute("Batch", batch);
						row.SetAttribute("Operation", operation);
						// A Message is only set for a failed entry with a non-empty error message.
						// It is FAILED when there is no status code, and otherwise code:message,
						// for example 404:Not found.
						condition = !AL.ParseBool(entry.GetAttribute("Success"), false);
						if (condition)
						{
							string errorMessage = entry.GetAttribute("ErrorMessage");
							string errorStatusCode = entry.GetAttribute("ErrorStatusCode");
							condition = !AL.IsNullOrEmpty(errorMessage);
							if (condition)
							{
								string message = AL.IsNullOrEmpty(errorStatusCode) ? "FAILED" : $"{errorStatusCode}:{errorMessage}";
								row.SetAttribute("Message", message);
							}
						}
						rows.Add(row);
					}
				}
				else
				{
					// When no entries are held in memory, they are read from the cached
					// LastResultInfo set. If that set cannot be opened, the result is empty.
					CacheDatabase cache = this.dataConnection.GetCacheDatabase();
					EvdeFen.Sql.IResultSet resultSet;
					TableColumns metadata;
					try
					{
						// Opening the cached set and reading its layout share one try block, so a
						// failure at either step returns the still-empty list instead of throwing.
						resultSet = cache.A("LastResultInfo");
						metadata = new TableColumns(resultSet.GetMetadata());
					}
					catch (System.Exception)
					{
						return rows;
					}
					try
					{
						// Each column position is computed once before the loop and reused for
						// every record.
						int successIndex = metadata.u("Success", null);
						int statusCodeIndex = metadata.u("ErrorStatusCode", null);
						int messageIndex = metadata.u("ErrorMessage", null);
						// -1 means no key column, and then the Id cell is left unset.
						int keyIndex = AL.IsNullOrEmpty(keyColumn) ? -1 : metadata.u(keyColumn, null);
						while (resultSet.Next())
						{
							OperationItem row = MetadataRows.NewRow();
							condition = keyIndex > -1;
							if (condition)
							{
								row.SetAttribute("Id", (string)resultSet.GetValue(keyIndex, 16));
							}
							row.SetAttribute("Batch", batch);
							row.SetAttribute("Operation", operation);
							// Here Success is cast straight to bool, while the in-memory path
							// above parses the Success text.
							condition = !((bool)resultSet.GetValue(successIndex, 3));
							if (condition)
							{
								string errorMessage = (string)resultSet.GetValue(messageIndex, 16);
								string errorStatusCode = (string)resultSet.GetValue(statusCodeIndex, 16);
								condition = !AL.IsNullOrEmpty(errorMessage);
								if (condition)
								{
									string message = AL.IsNullOrEmpty(errorStatusCode) ? "FAILED" : $"{errorStatusCode}:{errorMessage}";
									row.SetAttribute("Message", message);
								}
							}
							rows.Add(row);
						}
					}
					finally
					{
						// A failure while closing is ignored, so it cannot hide the rows already
						// built or an earlier exception.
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

		/// <summary>
		/// Unlike the table and column listings, this fetch is not wrapped in a try, so a
		/// connection error propagates unchanged. Numeric and boolean fields are turned into text
		/// with string.Concat before they are set.
		/// </summary>
		private SimpleList<OperationItem> GetIndexRows(string catalog, string schema, string table)
		{
			IndexListing indexes = null;
			indexes = this.dataConnection.Indexes(catalog, schema, table);
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			bool condition = !AL.HasWildcard(this.schemaPattern, null) || this.schemaPattern == null;
			if (!condition)
			{
				indexes.j(5, this.schemaPattern, "SchemaName");
			}
			condition = !AL.HasWildcard(this.tablePattern, null) || this.tablePattern == null;
			if (!condition)
			{
				indexes.j(5, this.tablePattern, "TableName");
			}
			for (int i = 0; i < indexes.B(); i++)
			{
				EvdeFen.Sql.IndexInfo info = indexes.u(i);
				OperationItem row = MetadataRows.NewRow();
				row.SetAttribute("CatalogName", info.GetCatalogName());
				row.SetAttribute("SchemaName", info.GetSchemaName());
				row.SetAttribute("TableName", info.GetTableName());
				row.SetAttribute("IndexName", info.GetIndexName());
				row.SetAttribute("ColumnName", info.GetColumnName());
				row.SetAttribute("IsUnique", string.Concat(info.GetIsUnique()));
				row.SetAttribute("IsPrimary", string.Concat(info.GetIsprimary()));
				row.SetAttribute("Type", string.Concat(info.GetType()));
				row.SetAttribute("SortOrder", info.GetSortOrder());
				row.SetAttribute("Ordinal_Position", string.Concat(info.GetOrdinal()));
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// IsUpdateable is computed with VIEW passed as the type, so each row here defaults to
		/// false unless its extra info says otherwise, whatever type the listing reports.
		/// </summary>
		private SimpleList<OperationItem> GetViewRows(string catalog, string schema, string table, SimpleList<ExtraColumn> extraColumns)
		{
			TableListing views = this.dataConnection.Views(catalog, schema, table);
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			bool condition = !AL.HasWildcard(this.schemaPattern, null) || this.schemaPattern == null;
			if (!condition)
			{
				views.j(5, this.schemaPattern, "SchemaName");
			}
			condition = !AL.HasWildcard(this.tablePattern, null) || this.tablePattern == null;
			if (!condition)
			{
				views.j(5, this.tablePattern, "TableName");
			}
			for (int i = 0; i < views.B(); i++)
			{
				OperationItem row = MetadataRows.NewRow();
				EvdeFen.Sql.TableInfo info = views.j(i);
				row.SetAttribute("CatalogName", info.GetCatalogName());
				row.SetAttribute("SchemaName", info.GetSchemaName());
				row.SetAttribute("TableName", info.GetTableName());
				row.SetAttribute("TableType", info.GetTableType());
				row.SetAttribute("Description", info.GetRemark());
				row.SetAttribute("IsUpdateable", IsUpdateable(info, "VIEW"));
				condition = extraColumns != null;
				if (condition)
				{
					foreach (ExtraColumn extraColumn in extraColumns)
					{
						row.SetAttribute(extraColumn.Name, info.GetExtraInfo(extraColumn.InfoKey));
					}
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Fetches tables and views in one listing and builds positional rows against
		/// tablesViewsColumnIndex rather than the named rows used by the other builders.
		/// </summary>
		private SimpleList<OperationItem> GetTablesViewsRows(string catalog, string schema, string table)
		{
			TableListing tables = this.dataConnection.TablesAndViews(catalog, schema, table, false);
			bool condition = !AL.HasWildcard(this.schemaPattern, null) || this.schemaPattern == null;
			if (!condition)
			{
				tables.j(5, this.schemaPattern, "SchemaName");
			}
			condition = !AL.HasWildcard(this.tablePattern, null) || this.tablePattern == null;
			if (!condition)
			{
				tables.j(5, this.tablePattern, "TableName");
			}
			// Sorting here follows the connection's SortTables option and happens after filtering.
			// GetTableRows instead puts the provider-config SortTables value into its listing
			// options.
			condition = this.dataConnection.OptionAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true);
			if (condition)
			{
				tables.G();
			}
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			for (int i = 0; i < tables.B(); i++)
			{
				// tablesViewsColumnIndex is only set inside GetTablesViewsMetadata. ExecuteQuery
				// reaches this through GetColumns for a named table, which builds the index before
				// any row is made.
				ObjectList values = new ObjectList(tablesViewsColumnIndex.Size());
				EvdeFen.Sql.TableInfo info = tables.j(i);
				values.Add(info.GetCatalogName());
				values.Add(info.GetSchemaName());
				values.Add(info.GetTableName());
				values.Add(info.GetTableType());
				values.Add(info.GetRemark());
				// A TABLE row fills the customTables extras and leaves the customViews extras
				// null. Any other type does the reverse, so every row keeps the same width.
				values.Add(IsUpdateable(info, null));
				bool isTable = AL.EqualsIgnoreCase("TABLE", info.GetTableType());
				condition = customTables != null;
				if (condition)
				{
					foreach (ExtraColumn extraColumn in customTables)
					{
						condition = isTable;
						if (condition)
						{
							// For example, with a table extra Owner and a view extra Query, a
							// TABLE row ends with the owner value and then null, and a VIEW row
							// ends with null and then the query value.
							values.Add(info.GetExtraInfo(extraColumn.InfoKey));
						}
						else
						{
							values.Add(null);
						}
					}
				}
				condition = customViews != null;
				if (condition)
				{
					foreach (ExtraColumn extraColumn in customViews)
					{
						condition = isTable;
						if (condition)
						{
							values.Add(null);
						}
						else
						{
							values.Add(info.GetExtraInfo(extraColumn.InfoKey));
						}
					}
				}
				// Each value goes in by position against tablesViewsColumnIndex, so the order of
				// the Add calls above must match the column order built in GetTablesViewsMetadata.
				// That order is six fixed columns, then every customTables extra, then every
				// customViews extra. With 2 table extras and 1 view extra, each row carries 9
				// values.
				OperationItem row = new PublishedItem(new ItemView("", new PositionalRow(false, tablesViewsColumnIndex, values, null)), true);
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Mode 1 lists through Columns with listing options, and any mode of 2 or more loads
		/// AllColumns. ExecuteQuery passes only 1 or 3. A load failure is only logged, which leaves
		/// the empty TableColumns created at the start, so the filters and the loop see no columns.
		/// </summary>
		private SimpleList<OperationItem> GetColumnRows(string catalog, string schema, string table, string column, int mode, bool includePseudoColumns, SimpleList<ExtraColumn> extraColumns)
		{
			TableColumns columns = new TableColumns();
			bool condition = mode >= 2;
			if (condition)
			{
				try
				{
					columns = this.dataConnection.AllColumns(catalog, schema, table);
				}
				catch (System.Exception ex)
				{
					// Load failures are reported to the connection and not thrown, so the query
					// returns no rows instead of failing.
					this.dataConnection.WriteLog(ErrorMessages.FullMessage(ex), 1);
				}
			}
			else
			{
				// The flags P, Q and R get the same values on every call. n is turned on only when
				// the ShowAPICallColumn property is true on the connection.
				ColumnListingOptions options = new ColumnListingOptions();
				options.P = true;
				options.R = false;
				options.Q = true;
				condition = this.dataConnection.BoolProperty("ShowAPICallColumn", false);
				if (condition)
				{
					options.n = true;
				}
				try
				{
					EvdeFen.Sql.ColumnInfo[] list = this.dataConnection.Columns(catalog, schema, table, options);
					columns = new TableColumns(list);
				}
				catch (System.Exception ex)
				{
					this.dataConnection.WriteLog(ErrorMessages.FullMessage(ex), 1);
				}
			}
			condition = !AL.HasWildcard(this.schemaPattern, null) || this.schemaPattern == null;
			if (!condition)
			{
				columns.j(5, this.schemaPattern, "SchemaName");
			}
			condition = !AL.HasWildcard(this.tablePattern, null) || this.tablePattern == null;
			if (!condition)
			{
				columns.j(5, this.tablePattern, "TableName");
			}
			condition = !AL.HasWildcard(this.columnPattern, null) || this.columnPattern == null;
			if (!condition)
			{
				columns.j(5, this.columnPattern, "ColumnName");
			}
			// The PseudoColumns property is read from the connection on every call, and
			// MetadataColumns.PseudoColumns picks the entries for this table name. The table name
			// is null when no TableName criterion was given.
			string pseudoColumnsProperty = this.dataConnection.GetConnectionProperty("PseudoColumns");
			SimpleList<PseudoColumn> pseudoColumns = MetadataColumns.PseudoColumns(pseudoColumnsProperty, table);
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			// Each column must pass the pseudo-column rule, then the key rule in mode 3, then the
			// exact ColumnName rule, in that order, before any cell is written.
			for (int i = 0; i < columns.B(); i++)
			{
				OperationItem row = MetadataRows.NewRow();
				EvdeFen.Sql.ColumnInfo info = columns.N(i);
				bool isPseudoColumn = AL.ParseBool(info.GetExtraInfo("IsPseudoColumn"), false);
				// When pseudo columns are requested, only pseudo columns are returned. Otherwise
				// pseudo columns are dropped unless the PseudoColumns connection property lists
				// them for this table.
				condition = includePseudoColumns;
				if (condition)
				{
					condition = !isPseudoColumn;
					if (condition)
					{
						continue;
					}
				}
				else
				{
					condition = isPseudoColumn && !MetadataColumns.IsPseudoColumn(pseudoColumns, info.GetColumnName());
					if (condition)
					{
						continue;
					}
				}
				condition = mode == 3;
				if (condition)
				{
					// In key mode, a column that fails the key test on the loaded list is skipped,
					// even if it passed the pattern filters.
					condition = !columns.Jm(i);
					if (condition)
					{
						continue;
					}
				}
				// A plain ColumnName criterion is applied after the pattern filters, so a row must
				// satisfy both.
				condition = column != null;
				if (condition)
				{
					condition = !AL.EqualsIgnoreCase(column, columns.f(i));
					if (condition)
					{
						continue;
					}
				}
				row.SetAttribute("CatalogName", info.GetCatalogName());
				row.SetAttribute("SchemaName", info.GetSchemaName());
				row.SetAttribute("TableName", info.GetTableName());
				row.SetAttribute("ColumnName", info.GetColumnName());
				// DataType holds the numeric type code written as text. DataTypeName is derived
				// below.
				int dataType = info.GetDataType();
				row.SetAttribute("DataType", string.Concat(dataType));
				string dataTypeName = null;
				condition = this.dataTypeExtension != null;
				if (condition)
				{
					dataTypeName = this.dataTypeExtension.GetDataTypeName(info);
				}
				// The extension name is preferred. The type-code mapping is used when there is no
				// extension or it returns an empty name.
				condition = AL.IsNullOrEmpty(dataTypeName);
				if (condition)
				{
					dataTypeName = DataTypeNames.TypeName(dataType);
				}
				row.SetAttribute("DataTypeName", dataTypeName);
				// A size, scale or precision of -1 means unknown, and the cell is left unset
				// rather than written as -1.
				condition = info.GetColumnSize() > -1;
				if (condition)
				{
					row.SetAttribute("Length", string.Concat(info.GetColumnSize()));
				}
				condition = info.GetScale() > -1;
				if (condition)
				{
					row.SetAttribute("NumericScale", string.Concat(info.GetScale()));
				}
				row.SetAttribute("IsNullable", string.Concat(info.GetIsNullable()));
				row.SetAttribute("Description", info.GetDescription());
				row.SetAttribute("Ordinal", string.Concat(info.GetOrdinal()));
				row.SetAttribute("IsAutoIncrement", string.Concat(info.GetIsAutoIncrement()));
				row.SetAttribute("IsGeneratedColumn", string.Concat(info.GetIsDbGenerated()));
				row.SetAttribute("IsOwnedByDb", string.Concat(info.GetIsOwnedByDB()));
				row.SetAttribute("IsReadOnly", string.Concat(info.GetIsReadonly()));
				// string.Concat uses the bool's ToString, so IsKey and the other flags are written
				// as True or False, while IsArray and IsPseudoColumn are written in lower case. In
				// mode 3, IsKey is rewritten below as lower-case true.
				row.SetAttribute("IsKey", string.Concat(info.GetIsKey()));
				condition = info.GetIsKey();
				if (condition)
				{
					// PrimaryKeyName is set only for key columns, so non-key rows leave that cell
					// unset.
					row.SetAttribute("PrimaryKeyName", info.GetExtraInfo("PrimaryKeyName"));
				}
				bool isArray = AL.ParseBool(info.GetExtraInfo("IsArray"), false);
				row.SetAttribute("IsArray", isArray ? "true" : "false");
				row.SetAttribute("IsPseudoColumn", isPseudoColumn ? "true" : "false");
				condition = info.GetPrecision() > -1;
				if (condition)
				{
					row.SetAttribute("NumericPrecision", string.Concat(info.GetPrecision()));
				}
				condition = extraColumns != null;
				if (condition)
				{
					foreach (ExtraColumn extraColumn in extraColumns)
					{
						row.SetAttribute(extraColumn.Name, info.GetExtraInfo(extraColumn.InfoKey));
					}
				}
				row.SetAttribute("IsHidden", string.Concat(info.GetIsHidden()));
				// Key mode overwrites IsKey with true and adds IsForeignKey false, matching the
				// shape of the sys_keycolumns rows.
				if (mode == 3)
				{
					row.SetAttribute("IsKey", "true");
					row.SetAttribute("IsForeignKey", "false");
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// keyType 4 and the default 2 both ask GetForeignKeyRows for type 5, which gives imported
		/// keys. Only the sys_foreignkeys branch can pass 6, which gives exported keys, and this
		/// method never passes it.
		/// </summary>
		private SimpleList<OperationItem> GetKeyColumnRows(string catalog, string schema, string table, string column, int keyType, bool includePseudoColumns, SimpleList<ExtraColumn> extraColumns)
		{
			bool condition = keyType == 4;
			if (condition)
			{
				return this.GetForeignKeyRows(catalog, schema, table, column, 5, includePseudoColumns, extraColumns);
			}
			else
			{
				condition = keyType == 3;
				if (condition)
				{
					return this.GetPrimaryKeyRows(catalog, schema, table);
				}
				else
				{
					// Primary-key rows come first and foreign-key rows are appended after them.
					SimpleList<OperationItem> rows = this.GetPrimaryKeyRows(catalog, schema, table);
					rows.AddRange(this.GetForeignKeyRows(catalog, schema, table, column, 5, includePseudoColumns, extraColumns));
					return rows;
				}
			}
		}

		/// <summary>
		/// Errors from AllColumns are not caught here, unlike in GetColumnRows. The pattern fields
		/// are not applied, so only the exact names passed in narrow the result. Key columns keep
		/// the order of the loaded list, so a composite key gives one row per column in that order.
		/// </summary>
		private SimpleList<OperationItem> GetPrimaryKeyRows(string catalog, string schema, string table)
		{
			TableColumns columns = this.dataConnection.AllColumns(catalog, schema, table);
			TableColumns keyColumns = new TableColumns();
			EvdeFen.Sql.ColumnInfo[] list = columns.A();
			for (int i = 0; i < list.Length; i++)
			{
				EvdeFen.Sql.ColumnInfo info = list[i];
				bool condition = info.GetIsKey();
				if (condition)
				{
					keyColumns.E(info);
				}
			}
			return ToPrimaryKeyRows(keyColumns.A());
		}

		/// <summary>
		/// A keyType of 6 asks the connection with the value 2 and labels the rows
		/// FOREIGNKEY_TYPE_EXPORT. Any other keyType asks with 1 and labels them
		/// FOREIGNKEY_TYPE_IMPORT. The pattern fields are not applied to these rows.
		/// </summary>
		private SimpleList<OperationItem> GetForeignKeyRows(string catalog, string schema, string table, string column, int keyType, bool includePseudoColumns, SimpleList<ExtraColumn> extraColumns)
		{
			EvdeFen.Sql.ForeignKeyInfo[] foreignKeys = new EvdeFen.Sql.ForeignKeyInfo[0];
			bool condition = keyType == 6;
			if (condition)
			{
				try
				{
					foreignKeys = this.dataConnection.ForeignKeys(catalog, schema, table, 2);
				}
				catch (System.Exception ex)
				{
					this.dataConnection.WriteLog(ErrorMessages.FullMessage(ex), 1);
				}
				// Failures are reported and not thrown, so an empty array still produces a valid,
				// empty result.
				return ToForeignKeyRows(foreignKeys, "FOREIGNKEY_TYPE_EXPORT");
			}
			else
			{
				try
				{
					foreignKeys = this.dataConnection.ForeignKeys(catalog, schema, table, 1);
				}
				catch (System.Exception ex)
				{
					this.dataConnection.WriteLog(ErrorMessages.FullMessage(ex), 1);
				}
				return ToForeignKeyRows(foreignKeys, "FOREIGNKEY_TYPE_IMPORT");
			}
		}

		/// <summary>
		/// When ProcedureType is given, it is applied as one more filter on the listing, after the
		/// schema and procedure patterns. Each filter narrows what the one before left.
		/// </summary>
		private SimpleList<OperationItem> GetProcedureRows(string catalog, string schema, string procedure, string procedureType)
		{
			ProcedureListing procedures = this.dataConnection.Procedures(catalog, schema, procedure, false);
			// The schema pattern read at the start of ExecuteQuery still applies here.
			// ProcedureName is read without pattern matching and then treated as the pattern.
			bool condition = !AL.HasWildcard(this.schemaPattern, null) || this.schemaPattern == null;
			if (!condition)
			{
				procedures.j(5, this.schemaPattern, "SchemaName");
			}
			condition = !AL.HasWildcard(this.procedurePattern, null) || this.procedurePattern == null;
			if (!condition)
			{
				procedures.j(5, this.procedurePattern, "ProcedureName");
			}
			condition = !AL.IsNullOrEmpty(procedureType);
			if (condition)
			{
				procedures.j(5, procedureType, "ProcedureType");
			}
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			for (int i = 0; i < procedures.B(); i++)
			{
				OperationItem row = MetadataRows.NewRow();
				EvdeFen.Sql.SpInfo info = procedures.Q(i);
				row.SetAttribute("CatalogName", info.GetCatalogName());
				row.SetAttribute("SchemaName", info.GetSchemaName());
				row.SetAttribute("ProcedureName", info.GetProcedureName());
				row.SetAttribute("Description", info.GetDescription());
				row.SetAttribute("ProcedureType", info.GetProcedureType());
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Up to four filters apply in turn: the schema pattern, the procedure pattern, the column
		/// pattern and the plain parameter name. Unlike GetColumnRows, precision, length and scale
		/// are written even when they are negative.
		/// </summary>
		private SimpleList<OperationItem> GetProcedureParameterRows(string catalog, string schema, string procedure, string parameterName)
		{
			ProcedureParameterListing procedureParameters = this.dataConnection.ProcedureParameters(catalog, schema, procedure);
			bool condition = !AL.HasWildcard(this.schemaPattern, null) || this.schemaPattern == null;
			if (!condition)
			{
				procedureParameters.j(5, this.schemaPattern, "SchemaName");
			}
			condition = !AL.HasWildcard(this.procedurePattern, null) || this.procedurePattern == null;
			if (!condition)
			{
				procedureParameters.j(5, this.procedurePattern, "ProcedureName");
			}
			condition = !AL.HasWildcard(this.columnPattern, null) || this.columnPattern == null;
			if (!condition)
			{
				procedureParameters.j(5, this.columnPattern, "ColumnName");
			}
			// A plain parameter name criterion is applied after the column pattern, so both must
			// match.
			condition = !AL.IsNullOrEmpty(parameterName);
			if (condition)
			{
				procedureParameters.j(5, parameterName, "ColumnName");
			}
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			for (int i = 0; i < procedureParameters.B(); i++)
			{
				OperationItem row = MetadataRows.NewRow();
				EvdeFen.Sql.SpParameterInfo info = procedureParameters.x(i);
				row.SetAttribute("CatalogName", info.GetCatalogName());
				row.SetAttribute("SchemaName", info.GetSchemaName());
				row.SetAttribute("ProcedureName", info.GetProcedureName());
				row.SetAttribute("ColumnName", info.GetParameterName());
				row.SetAttribute("Direction", string.Concat(info.GetParamType()));
				row.SetAttribute("DataType", string.Concat(info.GetDataType()));
				row.SetAttribute("DataTypeName", info.GetDataTypeName());
				row.SetAttribute("NumericPrecision", string.Concat(info.GetPrecision()));
				row.SetAttribute("Length", string.Concat(info.GetColumnSize()));
				row.SetAttribute("NumbericScale", string.Concat(info.GetScale()));
				row.SetAttribute("IsNullable", string.Concat(info.GetIsNullable()));
				row.SetAttribute("IsRequired", string.Concat(info.GetIsRequired()));
				bool isArray = AL.ParseBool(info.GetExtraInfo("IsArray"), false);
				row.SetAttribute("IsArray", isArray ? "true" : "false");
				row.SetAttribute("Description", info.GetDescription());
				row.SetAttribute("Ordinal", string.Concat(info.GetOrdinal()));
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Builds one row per entry that QueryStatLog.r returns for the two criteria, in the order
		/// they are returned.
		/// </summary>
		private SimpleList<OperationItem> GetQueryStatsRows(string connectionId, string id)
		{
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			QueryStat[] stats = QueryStatLog.r(connectionId, id);
			foreach (QueryStat entry in stats)
			{
				rows.Add(ToQueryStatsRow(entry));
			}
			return rows;
		}

		/// <summary>
		/// The parsed statement is handed to status.I before the loop, and the loop runs while
		/// status.Q() is true. If the Query text does not parse, the exception from SqlParser.Parse
		/// is not caught here.
		/// </summary>
		private SimpleList<OperationItem> GetSyncStatusRows(string query)
		{
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			EvdeFen.Sql.SqlReplicateStatement replicate = null;
			// With no Query criterion, replicate stays null and the status for all replications is
			// listed.
			bool condition = !AL.IsNullOrEmpty(query);
			if (condition)
			{
				replicate = EvdeFen.Sql.SqlParser.Parse(query).GetReplicate();
			}
			ReplicationJobs status = ReplicationJobs.N(this.dataConnection, this.dataConnection.Id());
			status.I(replicate);
			while (status.Q())
			{
				OperationItem row = MetadataRows.NewRow();
				row.SetAttribute("ReplicateId", status.K());
				row.SetAttribute("Query", status.C());
				row.SetAttribute("Source", status.L());
				row.SetAttribute("Destination", status.Y());
				row.SetAttribute("Other", status.u());
				condition = status.B() != null;
				if (condition)
				{
					// Unset times, info and status are left out of the row, not written as empty
					// strings.
					row.SetAttribute("LastModTime", status.B().Format("yyyy-MM-dd'T'HH:mm:ssZ"));
				}
				condition = status.H() != null;
				if (condition)
				{
					row.SetAttribute("LastRunTime", status.H().Format("yyyy-MM-dd'T'HH:mm:ssZ"));
				}
				// AffectedRows is always set, as text, even when the time, info or status cells
				// are left out.
				row.SetAttribute("AffectedRows", string.Concat(status.T()));
				condition = status.x() != null;
				if (condition)
				{
					row.SetAttribute("Info", status.x());
				}
				condition = status.E() != null;
				if (condition)
				{
					row.SetAttribute("Status", status.E());
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// StartTime uses a format with a space between date and time, unlike the T-separated
		/// format used in sys_syncstatus rows.
		/// </summary>
		private static OperationItem ToQueryStatsRow(QueryStat stats)
		{
			OperationItem row = MetadataRows.NewRow();
			row.SetAttribute("Id", stats.P);
			row.SetAttribute("ConnectionId", stats.x);
			row.SetAttribute("Sql", stats.l);
			row.SetAttribute("IsRunning", stats.F ? "true" : "false");
			// A missing start time is written as null.
			row.SetAttribute("StartTime", stats.A == null ? null : stats.A.Format("yyyy-MM-dd HH:mm:ss"));
			row.SetAttribute("AffectedRows", string.Concat(stats.bgj));
			return row;
		}

		/// <summary>
		/// Builds the layout once, with CatalogName at ordinal 0 and then one string column per
		/// configured catalog extra. EnsureCustomCatalogs runs inside the lock, so customCatalogs
		/// is parsed at most once, together with the layout.
		/// </summary>
		private TableColumns GetCatalogsMetadata()
		{
			lock (syncRoot)
			{
				bool condition = catalogsColumns == null;
				if (condition)
				{
					catalogsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					catalogsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_catalogs", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					EnsureCustomCatalogs();
					condition = customCatalogs != null;
					if (condition)
					{
						foreach (ExtraColumn extraColumn in customCatalogs)
						{
							catalogsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_catalogs", extraColumn.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
				}
			}
			// The wrapper is built outside the lock from the finished list. Later calls find the
			// list non-null and skip the build.
			return new TableColumns(catalogsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Two fixed string columns and no configured extras. This matches the two cells
		/// GetSchemaRows sets.
		/// </summary>
		private TableColumns GetSchemasMetadata()
		{
			lock (syncRoot)
			{
				bool condition = schemasColumns == null;
				if (condition)
				{
					schemasColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					schemasColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_schemas", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					schemasColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_schemas", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(schemasColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// IsUpdateable is declared boolean with size 3 here, and GetTablesViewsRows fills it with
		/// the text true or false returned by IsUpdateable.
		/// </summary>
		private TableColumns GetTablesViewsMetadata()
		{
			lock (syncRoot)
			{
				bool condition = tablesViewsColumns == null;
				if (condition)
				{
					tablesViewsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					tablesViewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tablesviews", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tablesviews", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tablesviews", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tablesviews", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tablesviews", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesViewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tablesviews", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					// Table extras come before view extras, and GetTablesViewsRows adds its values
					// in that same order. Reordering one side without the other shifts every extra
					// column.
					customTablesViews = MergeTablesViewsColumns();
					condition = customTablesViews != null;
					if (condition)
					{
						foreach (ExtraColumn extraColumn in customTablesViews)
						{
							tablesViewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tablesviews", extraColumn.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
					// Keys are lower-cased column names mapped to their position. Position i runs
					// over every column added above, extras included, because ordinal counted all
					// of them.
					tablesViewsColumnIndex = new OrderedNameMap();
					// For example, with one table extra Owner and no view extras, ordinal ends at
					// 7. The map then holds catalogname 0, schemaname 1, tablename 2, tabletype 3,
					// description 4, isupdateable 5 and owner 6.
					for (int i = 0; i < ordinal; i++)
					{
						tablesViewsColumnIndex.Put(tablesViewsColumns.Get(i).GetColumnName().ToLower(), i);
					}
				}
			}
			return new TableColumns(tablesViewsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// sys_tables has no IsUpdateable column, unlike sys_views and sys_tablesviews, and
		/// GetTableRows writes no such cell.
		/// </summary>
		private TableColumns GetTablesMetadata()
		{
			lock (syncRoot)
			{
				bool condition = tablesColumns == null;
				if (condition)
				{
					tablesColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					tablesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tables", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tables", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tables", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					tablesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tables", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					// Only Description here is built with the value true in this argument, unlike
					// every other column.
					tablesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tables", "Description", "512", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
					EnsureCustomTables();
					condition = customTables != null;
					if (condition)
					{
						foreach (ExtraColumn extraColumn in customTables)
						{
							tablesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_tables", extraColumn.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
				}
			}
			return new TableColumns(tablesColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Six fixed columns, ending with IsUpdateable, then one string column per view extra.
		/// GetViewRows writes cells with the same names.
		/// </summary>
		private TableColumns GetViewsMetadata()
		{
			lock (syncRoot)
			{
				bool condition = viewsColumns == null;
				if (condition)
				{
					viewsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					viewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_views", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_views", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_views", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_views", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_views", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					viewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_views", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					EnsureCustomViews();
					condition = customViews != null;
					if (condition)
					{
						foreach (ExtraColumn extraColumn in customViews)
						{
							viewsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_views", extraColumn.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
						}
					}
				}
			}
			return new TableColumns(viewsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Ten fixed string columns, matching the ten cells GetInformationRows sets from
		/// ProviderInfo.
		/// </summary>
		private TableColumns GetInformationMetadata()
		{
			lock (syncRoot)
			{
				bool condition = informationColumns == null;
				if (condition)
				{
					informationColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "Product", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "Version", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "Datasource", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "NodeId", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "HelpURL", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "License", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "Location", "4096", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "Environment", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "DataSyncVersion", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					informationColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_information", "DataSyncCategory", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(informationColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// sys_tablecolumns and sys_viewcolumns share the column list built by AddColumnsMetadata.
		/// They differ only in the table name and the extra-column list passed in.
		/// </summary>
		private TableColumns GetTableColumnsMetadata()
		{
			lock (syncRoot)
			{
				bool condition = tableColumnsColumns == null;
				if (condition)
				{
					tableColumnsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					EnsureCustomTableColumns();
					AddColumnsMetadata(tableColumnsColumns, "EvdeFen", "Exchange", "sys_tablecolumns", customTableColumns);
				}
			}
			return new TableColumns(tableColumnsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		private TableColumns GetViewColumnsMetadata()
		{
			lock (syncRoot)
			{
				bool condition = viewColumnsColumns == null;
				if (condition)
				{
					viewColumnsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					EnsureCustomViewColumns();
					AddColumnsMetadata(viewColumnsColumns, "EvdeFen", "Exchange", "sys_viewcolumns", customViewColumns);
				}
			}
			return new TableColumns(viewColumnsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// The order of the calls sets the ordinals. Eighteen fixed columns take 0 to 17,
		/// IsPseudoColumn takes 18, and configured extras start at 19.
		/// </summary>
		private static void AddColumnsMetadata(SimpleList<EvdeFen.Sql.ColumnInfo> list, string catalog, string schema, string table, SimpleList<ExtraColumn> extraColumns)
		{
			int ordinal = 0;
			list.Add(MetadataColumns.Column(catalog, schema, table, "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "NumericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "Description", "1024", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "IsAutoIncrement", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "IsGeneratedColumn", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "IsReadOnly", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "IsHidden", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			list.Add(MetadataColumns.Column(catalog, schema, table, "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
			OrderedNameMap extraInfo = new OrderedNameMap();
			extraInfo.Put("IsPseudoColumn", "true");
			// Only this column carries IsPseudoColumn extra info, so row filtering in
			// GetColumnRows treats it as a pseudo column.
			list.Add(MetadataColumns.ColumnWithExtraInfo(catalog, schema, table, "IsPseudoColumn", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false, false, null, extraInfo));
			bool condition = extraColumns != null;
			if (condition)
			{
				foreach (ExtraColumn extraColumn in extraColumns)
				{
					list.Add(MetadataColumns.Column(catalog, schema, table, extraColumn.Name, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
		}

		/// <summary>
		/// Four string columns, matching the cells GetIdentityRows may set. Id and Message can be
		/// left unset on a row.
		/// </summary>
		private TableColumns GetIdentityMetadata()
		{
			lock (syncRoot)
			{
				bool condition = identityColumns == null;
				if (condition)
				{
					identityColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					identityColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_identity", "Id", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					identityColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_identity", "Batch", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					identityColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_identity", "Operation", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					identityColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_identity", "Message", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(identityColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Type and Ordinal_Position are declared short, and GetIndexRows writes them as text
		/// through string.Concat.
		/// </summary>
		private TableColumns GetIndexesMetadata()
		{
			lock (syncRoot)
			{
				bool condition = indexesColumns == null;
				if (condition)
				{
					indexesColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "IndexName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "ColumnName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "IsUnique", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "IsPrimary", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "Type", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "SortOrder", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					indexesColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_indexes", "Ordinal_Position", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(indexesColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Five string columns, matching the five cells GetProcedureRows sets on each row.
		/// </summary>
		private TableColumns GetProceduresMetadata()
		{
			lock (syncRoot)
			{
				bool condition = proceduresColumns == null;
				if (condition)
				{
					proceduresColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					proceduresColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedures", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					proceduresColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedures", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					proceduresColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedures", "ProcedureName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					proceduresColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedures", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					proceduresColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedures", "ProcedureType", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(proceduresColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Each name here matches a cell name written in GetProcedureParameterRows, NumbericScale
		/// included, so renaming only one side leaves that column without values.
		/// </summary>
		private TableColumns GetProcedureParametersMetadata()
		{
			lock (syncRoot)
			{
				bool condition = procedureParametersColumns == null;
				if (condition)
				{
					procedureParametersColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "ProcedureName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "Direction", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "NumbericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "IsRequired", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					procedureParametersColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_procedureparameters", "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(procedureParametersColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Twelve columns shared by primary-key rows from ToPrimaryKeyRows and foreign-key rows
		/// from ToForeignKeyRows. Primary-key rows leave the foreign-key name and referenced
		/// columns unset.
		/// </summary>
		private TableColumns GetKeyColumnsMetadata()
		{
			lock (syncRoot)
			{
				bool condition = keyColumnsColumns == null;
				if (condition)
				{
					keyColumnsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					keyColumnsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(keyColumnsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// The same twelve column names as the sys_keycolumns layout, kept in a separate static
		/// list for sys_foreignkeys.
		/// </summary>
		private TableColumns GetForeignKeysMetadata()
		{
			lock (syncRoot)
			{
				bool condition = foreignKeysColumns == null;
				if (condition)
				{
					foreignKeysColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					foreignKeysColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(foreignKeysColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Required is the only boolean column here. IsSessionProperty and IsSensitive are declared
		/// as strings, and the session rows built in ExecuteQuery write True in both.
		/// </summary>
		private TableColumns GetConnectionPropsMetadata()
		{
			lock (syncRoot)
			{
				bool condition = connectionPropsColumns == null;
				if (condition)
				{
					connectionPropsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "ShortDescription", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "Type", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "Values", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "Default", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "Category", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "Required", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "Value", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "IsSessionProperty", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					connectionPropsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_connection_props", "IsSensitive", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(connectionPropsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// NAME and VALUE are upper case to match the cell names used by SqlInfoRow and read by
		/// FilterRows.
		/// </summary>
		private TableColumns GetSqlInfoMetadata()
		{
			lock (syncRoot)
			{
				bool condition = sqlInfoColumns == null;
				if (condition)
				{
					sqlInfoColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					sqlInfoColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_sqlinfo", "NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					sqlInfoColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_sqlinfo", "VALUE", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(sqlInfoColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Id is the only column here built with true in the eighth argument. IsRunning and
		/// AffectedRows take false in the ninth argument, unlike the columns before them.
		/// </summary>
		private TableColumns GetQueryStatsMetadata()
		{
			lock (syncRoot)
			{
				bool condition = queryStatsColumns == null;
				if (condition)
				{
					queryStatsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					queryStatsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_querystats", "Id", "255", ordinal++, "string", true, true, null, "", "", "", false, null, false));
					queryStatsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_querystats", "ConnectionId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					queryStatsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_querystats", "Sql", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					queryStatsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_querystats", "StartTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
					queryStatsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_querystats", "IsRunning", "3", ordinal++, "boolean", false, false, null, "", "", "", false, null, false));
					queryStatsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_querystats", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(queryStatsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Other is built with true in the eighth argument, like Id in sys_querystats. Status, Info
		/// and AffectedRows take false in the ninth argument.
		/// </summary>
		private TableColumns GetSyncStatusMetadata()
		{
			lock (syncRoot)
			{
				bool condition = syncStatusColumns == null;
				if (condition)
				{
					syncStatusColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "ReplicateId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "Source", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "Destination", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "Query", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "LastModTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "LastRunTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "Status", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "Info", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
					syncStatusColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_syncstatus", "Other", "4000", ordinal++, "string", true, true, null, "", "", "", false, null, false));
				}
			}

			return new TableColumns(syncStatusColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Name and Value match the cells set by OptionRow.
		/// </summary>
		private TableColumns GetOptionsMetadata()
		{
			lock (syncRoot)
			{
				bool condition = optionsColumns == null;
				if (condition)
				{
					optionsColumns = new SimpleList<EvdeFen.Sql.ColumnInfo>();
					int ordinal = 0;
					optionsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_options", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
					optionsColumns.Add(MetadataColumns.Column("EvdeFen", "Exchange", "sys_options", "Value", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
				}
			}
			return new TableColumns(optionsColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
		}

		/// <summary>
		/// Returns the name of the first key column of the table. It returns an empty string when
		/// the table is null, has no key column or its columns cannot be read.
		/// </summary>
		public static string GetFirstKeyColumn(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.IDataConnection connection)
		{
			string keyColumn = "";
			try
			{
				bool condition = table != null;
				if (condition)
				{
					EvdeFen.Sql.ColumnInfo[] columns = connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
					// Only the first key column is taken, so a composite key yields just its first
					// column, in the order GetColumns returns.
					foreach (EvdeFen.Sql.ColumnInfo column in columns)
					{
						condition = column.GetIsKey();
						if (condition)
						{
							keyColumn = column.GetColumnName();
							break;
						}
					}
				}
			}
			catch (System.Exception)
			{
			}
			return keyColumn;
		}

		/// <summary>
		/// Each config entry has the form name=infoKey, for example Owner=owner_id. A missing
		/// config gives an empty list, never null. Trailing tokens throw, and entries with an empty
		/// side are skipped.
		/// </summary>
		private static SimpleList<ExtraColumn> ParseExtraColumns(EvdeFen.Sql.DbOptions option)
		{
			string[] values = ExchangeProviderConfig.G.GetConfigAsStringArray(option);
			bool condition = values == null;
			if (condition)
			{
				return new SimpleList<ExtraColumn>();
			}
			else
			{
				SimpleList<ExtraColumn> extraColumns = new SimpleList<ExtraColumn>();
				foreach (string value in values)
				{
					EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(value);
					try
					{
						// For example, the entry Owner = owner_id gives the tokens Owner, = and
						// owner_id. EnsureNextToken requires the = in second place.
						string name = tokenizer.NextToken().Value;
						tokenizer.EnsureNextToken("=");
						string infoKey = tokenizer.NextToken().Value;
						condition = !tokenizer.EOF();
						if (condition)
						{
							throw new OperationException("ParseReference", XI.u("CustomizedSysTableOrViewColumns value is invalid."));
						}
						condition = AL.IsNullOrEmpty(name) || AL.IsNullOrEmpty(infoKey);
						if (condition)
						{
							continue;
						}
						extraColumns.Add(new ExtraColumn(name, infoKey));
					}
					catch (System.Exception ex)
					{
						// Every error, including the trailing-token error thrown just above, is
						// wrapped again in an OperationException, so one bad entry stops the whole
						// parse.
						throw new OperationException("", AL.ErrorMessage(ex), ex);
					}
				}
				return extraColumns;
			}
		}

		/// <summary>
		/// The row's own catalog, schema, table and column come from the foreign-key side, and the
		/// Referenced cells come from the primary-key side. IsKey is always false, and
		/// ForeignKeyType records which listing produced the row.
		/// </summary>
		private SimpleList<OperationItem> ToForeignKeyRows(EvdeFen.Sql.ForeignKeyInfo[] foreignKeys, string foreignKeyType)
		{
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			foreach (EvdeFen.Sql.ForeignKeyInfo foreignKey in foreignKeys)
			{
				OperationItem row = MetadataRows.NewRow();
				row.SetAttribute("CatalogName", foreignKey.GetFkCatalogName());
				row.SetAttribute("SchemaName", foreignKey.GetFkSchemaName());
				row.SetAttribute("TableName", foreignKey.GetFkTableName());
				row.SetAttribute("ColumnName", foreignKey.GetFkColumnName());
				row.SetAttribute("IsKey", "false");
				row.SetAttribute("IsForeignKey", "true");
				row.SetAttribute("PrimaryKeyName", foreignKey.GetPkName());
				row.SetAttribute("ForeignKeyName", foreignKey.GetFkName());
				string referencedCatalog = foreignKey.GetPkCatalogName();
				// A missing referenced catalog or schema falls back to the current connection's
				// catalog or schema.
				row.SetAttribute("ReferencedCatalogName", referencedCatalog != null ? referencedCatalog : this.dataConnection.GetCatalogName());
				string referencedSchema = foreignKey.GetPkSchemaName();
				row.SetAttribute("ReferencedSchemaName", referencedSchema != null ? referencedSchema : this.dataConnection.GetSchemaName());
				row.SetAttribute("ReferencedTableName", foreignKey.GetPkTableName());
				row.SetAttribute("ReferencedColumnName", foreignKey.GetPkColumnName());
				row.SetAttribute("ForeignKeyType", foreignKeyType);
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// The foreign-key name and the Referenced cells stay unset. PrimaryKeyName is set only
		/// when the column's extra info holds a non-empty value.
		/// </summary>
		private static SimpleList<OperationItem> ToPrimaryKeyRows(EvdeFen.Sql.ColumnInfo[] columns)
		{
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			foreach (EvdeFen.Sql.ColumnInfo column in columns)
			{
				OperationItem row = MetadataRows.NewRow();
				row.SetAttribute("CatalogName", column.GetCatalogName());
				row.SetAttribute("SchemaName", column.GetSchemaName());
				row.SetAttribute("TableName", column.GetTableName());
				row.SetAttribute("ColumnName", column.GetColumnName());
				row.SetAttribute("IsKey", "true");
				row.SetAttribute("IsForeignKey", "false");
				string primaryKeyName = column.GetExtraInfo("PrimaryKeyName");
				bool condition = !AL.IsNullOrEmpty(primaryKeyName);
				if (condition)
				{
					row.SetAttribute("PrimaryKeyName", primaryKeyName);
				}
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// Only LIKE and = are handled, and any other operator matches nothing. Rows whose cell is
		/// null are always dropped.
		/// </summary>
		private static SimpleList<OperationItem> FilterRows(string columnName, string op, string value, SimpleList<OperationItem> rows)
		{
			SimpleList<OperationItem> filtered = new SimpleList<OperationItem>();
			foreach (OperationItem row in rows)
			{
				string cell = row.GetAttribute(columnName);
				bool condition = cell != null;
				if (condition)
				{
					bool matched = false;
					condition = StringHelpers.EqualsIgnoreCase(op, "LIKE");
					if (condition)
					{
						matched = LikeMatcher.IsMatch(cell, AL.LikeToRegex(value));
					}
					else
					{
						condition = op.Equals("=");
						if (condition)
						{
							matched = StringHelpers.EqualsIgnoreCase(cell, value);
						}
					}
					condition = matched;
					if (condition)
					{
						filtered.Add(row);
					}
				}
			}
			return filtered;
		}

		/// <summary>
		/// The comparison's column is resolved by GetResolvedLeftName, so the filter reads the NAME
		/// or VALUE cell named in the WHERE clause. For example, WHERE NAME = 'COUNT' keeps only
		/// the COUNT row. Evaluation errors are rethrown wrapped with the full message.
		/// </summary>
		private SimpleList<OperationItem> GetSqlInfoRows(EvdeFen.Sql.SqlConditionNode criteria, ExchangeDataConnection connection)
		{
			SimpleList<OperationItem> rows = this.BuildSqlInfoRows(connection);
			// Only a single column-to-value comparison is applied. Any other WHERE shape returns
			// all rows unfiltered.
			bool condition = criteria is EvdeFen.Sql.SqlCriteria;
			if (condition)
			{
				EvdeFen.Sql.SqlCriteria comparison = (EvdeFen.Sql.SqlCriteria)criteria;
				condition = comparison.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && comparison.GetOperatorAsString() != null && comparison.GetRight() != null;
				if (condition)
				{
					try
					{
						return FilterRows(comparison.GetResolvedLeftName(), comparison.GetOperatorAsString(), comparison.GetRight().Evaluate().GetValueAsString(null), rows);
					}
					catch (System.Exception ex)
					{
						throw new OperationException("", ErrorMessages.FullMessage(ex), ex);
					}
				}
			}

			return rows;
		}

		/// <summary>
		/// Uses the same filter shape as GetSqlInfoRows, applied to the Name and Value cells of the
		/// option rows.
		/// </summary>
		private static SimpleList<OperationItem> GetOptionRows(EvdeFen.Sql.SqlConditionNode criteria)
		{
			SimpleList<OperationItem> rows = BuildOptionRows();
			bool condition = criteria is EvdeFen.Sql.SqlCriteria;
			if (condition)
			{
				EvdeFen.Sql.SqlCriteria comparison = (EvdeFen.Sql.SqlCriteria)criteria;
				condition = comparison.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && comparison.GetOperatorAsString() != null && comparison.GetRight() != null;
				if (condition)
				{
					try
					{
						return FilterRows(comparison.GetResolvedLeftName(), comparison.GetOperatorAsString(), comparison.GetRight().Evaluate().GetValueAsString(null), rows);
					}
					catch (System.Exception ex)
					{
						throw new OperationException("", ErrorMessages.FullMessage(ex), ex);
					}
				}
			}

			return rows;
		}

		/// <summary>
		/// Always returns exactly one row. Each value comes from ProviderInfo.T, called with the
		/// column's own name.
		/// </summary>
		private SimpleList<OperationItem> GetInformationRows()
		{
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			OperationItem row = MetadataRows.NewRow();
			row.SetAttribute("Product", ProviderInfo.T("Product"));
			row.SetAttribute("Version", ProviderInfo.T("Version"));
			row.SetAttribute("Datasource", ProviderInfo.T("Datasource"));
			row.SetAttribute("NodeId", ProviderInfo.T("NodeId"));
			row.SetAttribute("HelpURL", ProviderInfo.T("HelpURL"));
			row.SetAttribute("License", ProviderInfo.T("License"));
			row.SetAttribute("Location", ProviderInfo.T("Location"));
			row.SetAttribute("Environment", ProviderInfo.T("Environment"));
			row.SetAttribute("DataSyncVersion", ProviderInfo.T("DataSyncVersion"));
			row.SetAttribute("DataSyncCategory", ProviderInfo.T("DataSyncCategory"));
			rows.Add(row);
			return rows;
		}

		/// <summary>
		/// The row order is fixed, and each NAME appears once. DIALECT is the exception: it is
		/// added only when the option holds a value that is not a Dialect object.
		/// </summary>
		private SimpleList<OperationItem> BuildSqlInfoRows(ExchangeDataConnection connection)
		{
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			string aggregateFunctions = "";
			// Each capability row reads the connection's own flags, so results differ per
			// connection.
			bool condition = this.IsSupported("aggs");
			if (condition)
			{
				aggregateFunctions = "AVG, COUNT, MAX, MIN, SUM, DISTINCT";
			}
			rows.Add(SqlInfoRow("AGGREGATE_FUNCTIONS", aggregateFunctions));
			rows.Add(SqlInfoRow("COUNT", this.IsSupported("count") ? "YES" : "NO"));
			// The quote characters default to [ and ] when the option is unset.
			rows.Add(SqlInfoRow("IDENTIFIER_QUOTE_OPEN_CHAR", this.dataConnection.OptionAsString(EvdeFen.Sql.DbOptions.IdentifierOpenQuote, "[")));
			rows.Add(SqlInfoRow("IDENTIFIER_QUOTE_CLOSE_CHAR", this.dataConnection.OptionAsString(EvdeFen.Sql.DbOptions.IdentifierCloseQuote, "]")));
			TextBuilder operators = new TextBuilder();
			condition = GetSupportedOperators() != null;
			if (condition)
			{
				foreach (string supportedOperator in GetSupportedOperators())
				{
					// Operators are joined with a comma and a space, unlike the function lists,
					// which use a bare comma.
					condition = operators.Length() > 0;
					if (condition)
					{
						operators.Append(", ");
					}
					operators.Append(supportedOperator);
				}
			}
			rows.Add(SqlInfoRow("SUPPORTED_OPERATORS", operators.ToString()));
			// The result is NO when grouping is unsupported. Otherwise it is NO_RELATION or
			// EQUALS_SELECT, with SQL_GB_COLLATE appended when that is supported.
			string groupBy = "NO";
			condition = this.IsSupported("groupby");
			if (condition)
			{
				// For example, with groupby and groupbycollate supported but not
				// groupbynorelation, the value becomes EQUALS_SELECT, SQL_GB_COLLATE.
				groupBy = "";
				condition = this.IsSupported("groupbynorelation");
				if (condition)
				{
					groupBy = "NO_RELATION";
				}
				else
				{
					groupBy = "EQUALS_SELECT";
				}
				condition = this.IsSupported("groupbycollate");
				if (condition)
				{
					groupBy += ", SQL_GB_COLLATE";
				}
			}
			rows.Add(SqlInfoRow("GROUP_BY", groupBy));
			string joinCapabilities = "";
			// The basic joins flag is checked first, so when both flags are set the shorter list
			// is reported. The subqueries row follows the same rule.
			condition = this.IsSupported("joins");
			if (condition)
			{
				joinCapabilities = "LEFT, RIGHT, FULL, INNER";
			}
			else
			{
				condition = this.IsSupported("joinsfull");
				if (condition)
				{
					joinCapabilities = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
				}
			}
			// OJ_CAPABILITIES and OUTER_JOINS each check both flags again rather than testing
			// joinCapabilities, so NO is written when neither flag is set.
			rows.Add(SqlInfoRow("OJ_CAPABILITIES", this.IsSupported("joins") || this.IsSupported("joinsfull") ? joinCapabilities : "NO"));
			rows.Add(SqlInfoRow("OUTER_JOINS", this.IsSupported("joins") || this.IsSupported("joinsfull") ? "YES" : "NO"));
			string subqueries = "";
			condition = this.IsSupported("subqueries");
			if (condition)
			{
				subqueries = "COMPARISON, EXISTS, IN";
			}
			else
			{
				condition = this.IsSupported("subqueriesfull");
				if (condition)
				{
					subqueries = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
				}
			}
			rows.Add(SqlInfoRow("SUBQUERIES", this.IsSupported("subqueries") || this.IsSupported("subqueriesfull") ? subqueries : "NO"));
			rows.Add(SqlInfoRow("STRING_FUNCTIONS", FormatStringFunctions(this.dataConnection.OptionAsList(EvdeFen.Sql.DbOptions.StringFunctions))));
			rows.Add(SqlInfoRow("NUMERIC_FUNCTIONS", FormatNumericFunctions(this.dataConnection.OptionAsList(EvdeFen.Sql.DbOptions.NumericFunctions))));
			rows.Add(SqlInfoRow("TIMEDATE_FUNCTIONS", FormatTimeDateFunctions(this.dataConnection.OptionAsList(EvdeFen.Sql.DbOptions.TimeDateFunctions))));
			// Options read with a null default can give a null VALUE cell, and the row is still
			// added.
			rows.Add(SqlInfoRow("REPLICATION_SKIP_TABLES", this.dataConnection.OptionAsString(EvdeFen.Sql.DbOptions.ReplicationSkipTables, null)));
			rows.Add(SqlInfoRow("REPLICATION_TIMECHECK_COLUMNS", this.dataConnection.OptionAsString(EvdeFen.Sql.DbOptions.ReplicationTimeCheckColumns, null)));
			rows.Add(SqlInfoRow("IDENTIFIER_PATTERN", this.dataConnection.OptionAsString(EvdeFen.Sql.DbOptions.IdentifierPattern, null)));
			rows.Add(SqlInfoRow("SUPPORT_TRANSACTION", this.dataConnection.OptionAsBoolean(EvdeFen.Sql.DbOptions.SupportTransaction, false) ? "YES" : "NO"));
			object dialect = this.dataConnection.OptionAsObject(EvdeFen.Sql.DbOptions.Dialect);
			// A dialect given as a Dialect object is not listed, and only other values are cast to
			// string.
			condition = dialect != null && !(dialect is EvdeFen.Sql.Dialect);
			if (condition)
			{
				rows.Add(SqlInfoRow("DIALECT", (string)dialect));
			}
			rows.Add(SqlInfoRow("KEY_PROPERTIES", this.dataConnection.OptionAsString(EvdeFen.Sql.DbOptions.KeyProperties, null)));
			rows.Add(SqlInfoRow("SUPPORTS_MULTIPLE_SCHEMAS", this.dataConnection.OptionAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false) ? "YES" : "NO"));
			rows.Add(SqlInfoRow("SUPPORTS_MULTIPLE_CATALOGS", this.dataConnection.OptionAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false) ? "YES" : "NO"));
			// Both names are built with ToUpper, which gives DATASYNCVERSION and DATASYNCCATEGORY.
			rows.Add(SqlInfoRow("DataSyncVersion".ToUpper(), ProviderInfo.T("DataSyncVersion")));
			rows.Add(SqlInfoRow("DataSyncCategory".ToUpper(), ProviderInfo.T("DataSyncCategory")));
			rows.Add(SqlInfoRow("SUPPORTSENHANCEDSQL", SupportsEnhancedSql(connection) ? "true" : "false"));
			rows.Add(SqlInfoRow("SUPPORTS_BATCH_OPERATIONS", this.dataConnection.HasCapability("bulkinsert") || this.dataConnection.HasCapability("bulkupdate") || this.dataConnection.HasCapability("bulkdelete") ? "YES" : "NO"));
			rows.Add(SqlInfoRow("SQL_CAP", GetSqlCapabilities()));
			// PreferredCacheOptions is cast straight to string, so the stored option must be a
			// string or null for this cast to succeed.
			rows.Add(SqlInfoRow("PREFERRED_CACHE_OPTIONS", (string)this.dataConnection.GetDbOption(EvdeFen.Sql.DbOptions.PreferredCacheOptions)));
			rows.Add(SqlInfoRow("ENABLE_EF_ADVANCED_QUERY", ExchangeProviderConfig.G.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.EnableEFAdvancedQuery, false) ? "YES" : "NO"));
			return rows;
		}

		private static SimpleList<OperationItem> BuildOptionRows()
		{
			SimpleList<OperationItem> rows = new SimpleList<OperationItem>();
			// Only string, bool and int values are listed, plus string arrays joined by a comma.
			// Other types and unset options are skipped.
			System.Array options = System.Enum.GetValues(typeof(EvdeFen.Sql.DbOptions));
			bool condition = options != null;
			if (condition)
			{
				for (int i = 0; i < options.Length; i++)
				{
					// Every DbOptions value is tried in turn, and each row is named after its enum
					// member through Enum.GetName.
					EvdeFen.Sql.DbOptions option = (EvdeFen.Sql.DbOptions)options.GetValue(i);
					object value = ExchangeProviderConfig.G.GetConfigAsObject(option);
					condition = value != null;
					if (condition)
					{
						condition = value is string || value is bool || value is int;
						if (condition)
						{
							rows.Add(OptionRow(System.Enum.GetName(typeof(EvdeFen.Sql.DbOptions), option), value.ToString()));
						}
						else
						{
							condition = value is string[];
							if (condition)
							{
								TextBuilder joined = new TextBuilder();
								string[] items = (string[])value;
								// For example, the array a, b, c becomes a,b,c with no spaces. An
								// empty array gives an empty Value.
								for (int j = 0; j < items.Length; j++)
								{
									condition = j != 0;
									if (condition)
									{
										joined.Append(",");
									}
									joined.Append(items[j]);
								}
								rows.Add(OptionRow(System.Enum.GetName(typeof(EvdeFen.Sql.DbOptions), option), joined.ToString()));
							}
						}
					}
				}
			}
			return rows;
		}

		/// <summary>
		/// Walks the whole access chain and is true if any link is EnhancedDataAccess.
		/// </summary>
		private static bool SupportsEnhancedSql(ExchangeDataConnection connection)
		{
			bool supported = false;
			EvdeFen.Sql.IDataAccess access = connection.DataAccessChain();
			while (access != null)
			{
				bool condition = access is EnhancedDataAccess;
				if (condition)
				{
					supported = true;
				}
				// A GetNext failure ends the walk and keeps what was found so far. A match does
				// not stop the loop early.
				try
				{
					access = access.GetNext();
				}
				catch (System.Exception)
				{
					break;
				}
			}
			return supported;
		}

		/// <summary>
		/// An empty setting gives the default list. Otherwise items are trimmed, upper-cased and
		/// joined without spaces, so " left , right" becomes LEFT,RIGHT.
		/// </summary>
		private static string FormatStringFunctions(string functions)
		{
			bool condition = AL.IsNullOrEmpty(functions);
			if (condition)
			{
				return "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
			}
			else
			{
				TextBuilder joined = new TextBuilder();
				string[] items = AL.SplitTrimmed(functions, ',');
				foreach (string item in items)
				{
					string name = item.Trim();
					condition = joined.Length() > 0;
					if (condition)
					{
						joined.Append(",");
					}
					joined.Append(name.ToUpper());
				}
				return joined.ToString();
			}
		}

		/// <summary>
		/// Uses the same rules as FormatStringFunctions, with its own default list of numeric
		/// functions.
		/// </summary>
		private static string FormatNumericFunctions(string functions)
		{
			bool condition = AL.IsNullOrEmpty(functions);
			if (condition)
			{
				return "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
			}
			else
			{
				TextBuilder joined = new TextBuilder();
				string[] items = AL.SplitTrimmed(functions, ',');
				foreach (string item in items)
				{
					string name = item.Trim();
					condition = joined.Length() > 0;
					if (condition)
					{
						joined.Append(",");
					}
					joined.Append(name.ToUpper());
				}
				return joined.ToString();
			}
		}

		/// <summary>
		/// Uses the same rules as FormatStringFunctions, with its own default list of time and date
		/// functions.
		/// </summary>
		private static string FormatTimeDateFunctions(string functions)
		{
			bool condition = AL.IsNullOrEmpty(functions);
			if (condition)
			{
				return "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
			}
			else
			{
				TextBuilder joined = new TextBuilder();
				string[] items = AL.SplitTrimmed(functions, ',');
				foreach (string item in items)
				{
					string name = item.Trim();
					condition = joined.Length() > 0;
					if (condition)
					{
						joined.Append(",");
					}
					joined.Append(name.ToUpper());
				}
				return joined.ToString();
			}
		}

		/// <summary>
		/// The cell names NAME and VALUE match GetSqlInfoMetadata and the columns FilterRows reads.
		/// </summary>
		private static OperationItem SqlInfoRow(string name, string value)
		{
			OperationItem row = MetadataRows.NewRow();
			row.SetAttribute("NAME", name);
			row.SetAttribute("VALUE", value);
			return row;
		}

		private static OperationItem OptionRow(string name, string value)
		{
			OperationItem row = MetadataRows.NewRow();
			row.SetAttribute("Name", name);
			row.SetAttribute("Value", value);
			return row;
		}

		private bool IsSupported(string capability)
		{
			return this.dataConnection.HasCapability(capability);
		}

		private static string GetSqlCapabilities()
		{
			return ProviderInfo.I();
		}

		/// <summary>
		/// Views default to not updateable and everything else to updateable, unless the table's
		/// IsUpdateable extra info says otherwise. A null tableType uses the table's own type.
		/// </summary>
		private static string IsUpdateable(EvdeFen.Sql.TableInfo table, string tableType)
		{
			bool condition = AL.IsNullOrEmpty(tableType);
			if (condition)
			{
				tableType = table.GetTableType();
			}
			condition = AL.EqualsIgnoreCase("VIEW", tableType);
			bool defaultValue;
			if (condition)
			{
				defaultValue = false;
			}
			else
			{
				defaultValue = true;
			}
			return AL.ParseBool(table.GetExtraInfo("IsUpdateable"), defaultValue) ? "true" : "false";
		}

		private static string[] GetSupportedOperators()
		{
			return ProviderInfo.C();
		}

		/// <summary>
		/// Both Ensure calls run first, so neither loop sees a null list. Table extras come first,
		/// then view extras. Names that appear in both lists are kept twice.
		/// </summary>
		private static SimpleList<ExtraColumn> MergeTablesViewsColumns()
		{
			EnsureCustomTables();
			EnsureCustomViews();
			SimpleList<ExtraColumn> merged = new SimpleList<ExtraColumn>();
			foreach (ExtraColumn extraColumn in customTables)
			{
				merged.Add(extraColumn);
			}
			foreach (ExtraColumn extraColumn in customViews)
			{
				merged.Add(extraColumn);
			}
			return merged;
		}

		/// <summary>
		/// These helpers do not lock on their own. They are called from the metadata builders while
		/// syncRoot is held.
		/// </summary>
		private static void EnsureCustomCatalogs()
		{
			bool condition = customCatalogs == null;
			if (condition)
			{
				customCatalogs = ParseExtraColumns(EvdeFen.Sql.DbOptions.CustomizedSysCatalogs);
			}
		}

		private static void EnsureCustomTables()
		{
			bool condition = customTables == null;
			if (condition)
			{
				customTables = ParseExtraColumns(EvdeFen.Sql.DbOptions.CustomizedSysTables);
			}
		}

		private static void EnsureCustomViews()
		{
			bool condition = customViews == null;
			if (condition)
			{
				customViews = ParseExtraColumns(EvdeFen.Sql.DbOptions.CustomizedSysViews);
			}
		}

		private static void EnsureCustomTableColumns()
		{
			bool condition = customTableColumns == null;
			if (condition)
			{
				customTableColumns = ParseExtraColumns(EvdeFen.Sql.DbOptions.CustomizedSysTableColumns);
			}
		}

		private static void EnsureCustomViewColumns()
		{
			bool condition = customViewColumns == null;
			if (condition)
			{
				customViewColumns = ParseExtraColumns(EvdeFen.Sql.DbOptions.CustomizedSysViewColumns);
			}
		}

		/// <summary>
		/// Returns one value per matching criterion, for example one per item of an IN list. It
		/// returns null when none is found.
		/// </summary>
		private string[] GetCriteriaValues(EvdeFen.Sql.SqlQueryStatement statement, string name, EvdeFen.Sql.QueryParameterCollection parameters)
		{
			EvdeFen.Sql.SqlExpression[] expressions = QueryHelpers.u(statement.GetCriteria(), name);
			bool condition = expressions == null || expressions.Length == 0;
			string[] result;
			if (condition)
			{
				result = null;
			}
			else
			{
				string[] values = new string[expressions.Length];
				for (int i = 0; i < expressions.Length; i++)
				{
					// A parameter reference is resolved from the collection, and a missing
					// parameter fails with a 400 error, the same as in EvaluateCriteria.
					condition = StatementParameters.Q(expressions[i]);
					if (condition)
					{
						EvdeFen.Sql.QueryParameter parameter = QueryHelpers.FindParameter(parameters, ((EvdeFen.Sql.SqlValueExpression)expressions[i]).GetParameterName());
						condition = parameter == null;
						if (condition)
						{
							throw RequestErrors.p(400, XI.u("Parameter {0} was not found in the parameter collection.", ((EvdeFen.Sql.SqlValueExpression)expressions[i]).GetParameterName()));
						}
						values[i] = parameter.GetValueAsString();
					}
					else
					{
						EvdeFen.Sql.SqlValue value = expressions[i].Evaluate();
						condition = value.GetValueType() == EvdeFen.Sql.SqlValueType.NULL;
						if (condition)
						{
							values[i] = null;
						}
						values[i] = value.GetValueAsString(null);
					}
				}
				result = values;
			}

			return result;
		}

		/// <summary>
		/// Reads a plain value with pattern matching turned off.
		/// </summary>
		private string GetCriteriaValue(EvdeFen.Sql.SqlQueryStatement statement, string name, EvdeFen.Sql.QueryParameterCollection parameters)
		{
			return this.GetCriteriaValue(statement, name, parameters, false);
		}

		/// <summary>
		/// The requested name is matched against select-list aliases and column names. The criteria
		/// are looked up by column name first, then by alias when that finds nothing.
		/// </summary>
		private string GetCriteriaValue(EvdeFen.Sql.SqlQueryStatement statement, string name, EvdeFen.Sql.QueryParameterCollection parameters, bool matchPattern)
		{
			string columnName = name;
			string alias = name;
			EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> enumerator = statement.GetColumns().GetEnumerator();
			bool condition;
			try
			{
				while (enumerator.MoveNext())
				{
					EvdeFen.Sql.SqlColumn column = enumerator.Current;
					// The first select-list column whose alias or column name equals the requested
					// name wins, and its names replace both lookup names. For example, with SELECT
					// TableName AS tn, a request for TableName looks up TableName first and then
					// tn.
					condition = !StringHelpers.EqualsIgnoreCase(name, column.GetAlias()) && !StringHelpers.EqualsIgnoreCase(name, column.GetColumnName());
					if (condition)
					{
						continue;
					}
					columnName = column.GetColumnName();
					alias = column.GetAlias();
					break;
				}
			}
			finally
			{
				// The enumerator is disposed even when MoveNext throws.
				enumerator.Dispose();
			}
			string value = EvaluateCriteria(statement, columnName, parameters, matchPattern);
			condition = value == null && !StringHelpers.EqualsIgnoreCase(columnName, alias);
			string result;
			if (condition)
			{
				result = EvaluateCriteria(statement, alias, parameters, matchPattern);
			}
			else
			{
				result = value;
			}

			return result;
		}

		/// <summary>
		/// Only the first comparison found for the name is used. matchPattern is passed on to
		/// QueryHelpers.FirstComparisonValue, which decides which comparisons count.
		/// </summary>
		private string EvaluateCriteria(EvdeFen.Sql.SqlQueryStatement statement, string name, EvdeFen.Sql.QueryParameterCollection parameters, bool matchPattern)
		{
			bool condition;
			EvdeFen.Sql.SqlExpression expression = QueryHelpers.FirstComparisonValue(statement.GetCriteria(), name, matchPattern);
			condition = expression == null;
			string result;
			if (condition)
			{
				result = null;
			}
			else
			{
				condition = StatementParameters.Q(expression);
				if (condition)
				{
					// A parameter reference with no matching parameter fails with a 400 error
					// instead of being treated as absent.
					EvdeFen.Sql.QueryParameter parameter = QueryHelpers.FindParameter(parameters, ((EvdeFen.Sql.SqlValueExpression)expression).GetParameterName());
					condition = parameter == null;
					if (condition)
					{
						throw RequestErrors.p(400, XI.u("Parameter {0} was not found in the parameter collection.", ((EvdeFen.Sql.SqlValueExpression)expression).GetParameterName()));
					}
					result = parameter.GetValueAsString();
				}
				else
				{
					EvdeFen.Sql.SqlValue value = expression.Evaluate();
					// A SQL NULL literal is returned as null, the same as no criterion.
					condition = value.GetValueType() == EvdeFen.Sql.SqlValueType.NULL;
					if (condition)
					{
						result = null;
					}
					else
					{
						result = value.GetValueAsString(null);
					}
				}
			}

			return result;
		}
	}
}
